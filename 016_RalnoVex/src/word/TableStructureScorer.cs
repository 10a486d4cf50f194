/*
 * Scores the first table of a student's Word document against one encoded requirement: row count,
 * grid column count, one grid column's width, a row's text, or whether the first row is marked as
 * a repeating header. Score parses encodeStr into instance fields and dispatches on ObjType. Each
 * checker reads one value as a string and calls compare with ObjData. Exceptions inside a checker
 * are logged and set err to errs[1]; mismatches set it to errs[0].
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;
using DocumentFormat.OpenXml.Packaging;

namespace RalnoVex.word
{   //檢查表格格式
    class TableStructureScorer
    {
        /// <summary>
        /// The student document; only the first Table of its body is checked.
        /// </summary>
        WordprocessingDocument Stu_doc;
        /// <summary>
        /// Needs to be set before Score, since catch blocks and mismatches log to it.
        /// </summary>
        public StreamWriter log;

        string Compare = "";//比較方式
        string ObjType = "";//word物件種類
        string ObjData = "";
        string PropertyName = "";//屬性名稱
        /// <summary>
        /// Zero-based index: the grid column for the width check, the row for the text check.
        /// </summary>
        string objIndex = "";
        string lineNum = "";//題號

        public string encodeStr = "";//題目設定字串
        public string errMsg = "";
        public string err = "";

        string[] errs = { "表格欄寬設定錯誤" ,"找不到物件屬性"};
        string topic = "第WP502題:";

        public TableStructureScorer(WordprocessingDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            //分析題目要求
            string[] pattern = encodeStr.Split('|');
            // Fields 0 and 3 to 7 are read, so encodeStr needs at least eight '|'-separated
            // fields.
            lineNum = pattern[0].Trim()+ ".";            
            Compare = pattern[3].Trim();
            objIndex = pattern[4].Trim();
            ObjType = pattern[5].Trim();
            ObjData = pattern[6].Trim();           
            PropertyName = pattern[7].Trim();

            bool rtn = false;
            err = "";

            // Any ObjType outside these five leaves rtn false and err empty.
            if (ObjType.ToLower() == "table_rows" || ObjType.ToLower() == "table_cols" 
                || ObjType.ToLower() == "table_col")
            {
                rtn = chktable();              
            }
            else if (ObjType.ToLower() == "table_row")
            {
                rtn = chktabledata();
            }
            else if (ObjType.ToLower() == "table_header")
            {
                rtn = chktableheader();
            }
            return rtn;
        }

        private bool  chktableheader()
        {
            try
            {
                //檢查表格格式
                Table tb = Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<Table>();
              
                // A table with no rows makes tbrow[0] throw, which is handled as a missing
                // property.
                var tbrow = tb.Elements<TableRow>().ToList();
                //檢查第一列資料
                TableRow  tg = tbrow[0];

                // Starts as "[null]" so a first row without trPr counts as having no header mark;
                // only a tblHeader child yields "[not null]". ObjData is therefore expected to be
                // one of these two markers.
                string n = "[null]";

                if (tg.TableRowProperties != null)
                {
                    if (tg.TableRowProperties.GetFirstChild<TableHeader>() == null)
                    {
                        n = "[null]";                      
                    }
                    else
                    {
                        n = "[not null]";
                    }
                }

                // This checker sets err and returns inside the try, so a mismatch never reaches
                // the catch.
                bool cmp = compare(n.Trim(), ObjData.Trim());
                if (cmp == false)
                {
                    err = errs[0];
                }
                return cmp;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[1];
                log.WriteLine(errMsg);

                return false;
            }
        }
      

        private bool chktable()
        {
            bool rtn = false;
            try
            {
                //檢查表格格式
                Table tb = Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<Table>();

                // Count checks accept only "longcount"; other property names skip every branch and
                // end in errs[0].
                if (ObjType.ToLower().Trim() == "table_rows" && PropertyName.ToLower().Trim() == "longcount")
                {
                    string n = tb.Elements<TableRow>().LongCount().ToString();
                    rtn = compare(n.Trim(), ObjData.Trim());
                }
                else if (ObjType.ToLower().Trim() == "table_cols" && PropertyName.ToLower().Trim() == "longcount")
                {

                    TableGrid tg = tb.GetFirstChild<TableGrid>();
                    var o = tg.Elements<GridColumn>().ToList();
                    string n = o.Count.ToString();

                  
                    rtn = compare(n.Trim(), ObjData.Trim());
                }
                else if (ObjType.ToLower().Trim() == "table_col" && PropertyName.ToLower().Trim() == "width")
                {

                    TableGrid tg = tb.GetFirstChild<TableGrid>();
                    var all = tg.Elements<GridColumn>().ToList();

                    // The raw w attribute of gridCol is compared as text in the units the file
                    // stores; objIndex "1" on a grid of 2000 and 3000 yields "3000". A gridCol
                    // without w, or an index past the grid, throws into the catch.
                    string n = all[Convert.ToInt32(objIndex)].Width.Value.ToString();

                    rtn = compare(n.Trim(), ObjData.Trim());
                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[1];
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
                Table tb = Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<Table>();
                var tbrows = tb.Elements<TableRow>().ToList();               

                if (PropertyName.ToLower().Trim() == "innertext")
                {
                    // InnerText concatenates every cell's text without separators, so ObjData must
                    // be the row's text run together.
                    string n = tbrows[Convert.ToInt32(objIndex)].InnerText;               
                    rtn=compare(n.Trim(), ObjData.Trim());
                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[1];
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

            // Only mode "1" compares, by exact ordinal equality; any other mode returns false
            // silently.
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
