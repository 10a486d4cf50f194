/*
 * Scores the first table of a student's Word document on one encoded requirement: the text of a
 * given row (to verify sort order), whether a row carries a repeat-header mark, or the column span
 * of a row's first cell. Score parses encodeStr into instance fields. It routes "table_row" to
 * chktabledata and both "table_row_header" and "table_row_prop" to chktablerow, which then
 * branches again on ObjType. The values read become strings compared with ObjData by compare.
 * Exceptions are logged and mapped to the missing-property entry, and mismatches to the
 * sort-result entry.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;
using DocumentFormat.OpenXml.Packaging;

namespace RalnoVex.word
{   //檢查表格排序、指定列重複首列與儲存格跨欄數
    class TableRowOrderScorer
    {
        WordprocessingDocument Stu_doc;
        /// <summary>
        /// Must be assigned before Score, as failures and mismatches are written to it.
        /// </summary>
        public StreamWriter log;

        string Compare = "";//比較方式
        string ObjType = "";//word物件種類
        string ObjData = "";
        string PropertyName = "";//屬性名稱
        /// <summary>
        /// Zero-based row index used by both row checks.
        /// </summary>
        string objIndex = "";
        string lineNum = "";//題號

        public string encodeStr = "";//題目設定字串
        public string errMsg = "";
        public string err = "";

        string[] errs = { "排序結果錯誤" ,"找不到物件屬性"};
        string topic = "第WP504題:";

        public TableRowOrderScorer(WordprocessingDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            //分析題目要求
            string[] pattern = encodeStr.Split('|');
            lineNum = pattern[0].Trim() + ".";            
            Compare = pattern[3].Trim();
            objIndex = pattern[4].Trim();
            ObjType = pattern[5].Trim();
            ObjData = pattern[6].Trim();           
            PropertyName = pattern[7].Trim();

            bool rtn = false;
            err = "";

            // Any other ObjType leaves rtn false and err empty.
            if (ObjType.ToLower() == "table_row")
            {
                rtn = chktabledata();
            }
            else if (ObjType.ToLower() == "table_row_header")
            {
                rtn = chktablerow();
            }
            else if (ObjType.ToLower() == "table_row_prop")
            {
                rtn = chktablerow();
            }
            return rtn;
        }

        private bool  chktablerow()
        {
            bool rtn = false;
            try
            {
                string n = "";
               
                //檢查表格格式
                Table tb = Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<Table>();
                // An out-of-range or non-numeric objIndex throws here and is reported as a missing
                // property.
                TableRow tg = tb.Elements<TableRow>().ToList()[Convert.ToInt32(objIndex)];

                if (ObjType.ToLower() == "table_row_header" && PropertyName.ToLower().Trim() == "localname")
                {
                   // LocalName is the fixed element name, tblHeader in the schema, so ObjData must
                   // hold that name. A row without trPr or without the header mark throws instead
                   // of producing a value.
                   n= tg.TableRowProperties.GetFirstChild<TableHeader>().LocalName.ToString();
   
                }
                else if (ObjType.ToLower() == "table_row_prop" && PropertyName.ToLower().Trim() == "gridspan")
                {
                    // Only the row's first cell is inspected. A first cell without gridSpan
                    // throws, so a cell spanning one column is reported as a missing property
                    // rather than as a span of 1.
                    var tg2 = tg.GetFirstChild<TableCell>().TableCellProperties.GridSpan;
                    n = tg2.Val.ToString();
                }
      
                // Unmatched PropertyName values leave n empty, so ObjData is compared with the
                // empty string.
                rtn = compare(n.Trim(), ObjData.Trim());   
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                
                log.WriteLine(errMsg);

                return false;
            }

            if (rtn == false)
            {
                err = errs[0];
            }
            return rtn;
        }
      

        private bool  chktabledata()
        {
            bool rtn = false;
            try
            {
                //檢查表格格式
                TableRow  row = Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<Table>().Elements<TableRow>().ToList()[Convert.ToInt32(objIndex)];

              
                if (PropertyName.ToLower().Trim() == "innertext")
                {                 
                    // Cell texts are joined without separators, so a sort is verified one row at a
                    // time against that row's expected concatenated text.
                    string n = row.InnerText ;
                    rtn = compare(n.Trim(), ObjData.Trim());
                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);

                return false;
            }

            if (rtn == false)
            {
                err = errs[0];
            }

            return rtn;
        }
        //比較是否相同
        private bool compare(string s, string a)
        {
            bool rtn = false;

            // Supports only mode "1", an exact ordinal match, and logs the actual and then the
            // expected value on mismatch.
            if (Compare == "1")
            {
              
                if (s.Equals(a))
                {
                   rtn = true;
                }
                else
                {
                    errMsg = lineNum +topic+ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            return rtn;
        }
    }
}
