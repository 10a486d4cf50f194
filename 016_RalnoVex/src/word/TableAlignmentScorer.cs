/*
 * Scores the first table in a student's Word document against one requirement encoded in
 * encodeStr. The requirement can be the row count, the grid column count, whether column widths
 * match, a row's text, or the table's justification and width type. Score splits the requirement
 * into instance fields and dispatches on ObjType to one checker. Each checker reads a value from
 * the Open XML tree as a string and hands it to compare together with the expected ObjData. An
 * exception inside a checker is logged and sets err to the missing-property entry, while a plain
 * mismatch sets err to errs[0].
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;
using DocumentFormat.OpenXml.Packaging;

namespace RalnoVex.word
{   //檢查表格對齊
    class TableAlignmentScorer
    {
        /// <summary>
        /// The opened student document; every checker looks only at the first Table in its body.
        /// </summary>
        WordprocessingDocument Stu_doc;
        /// <summary>
        /// Must be assigned before Score runs, because both the catch blocks and failed comparisons
        /// write a line to it.
        /// </summary>
        public StreamWriter log;

        /// <summary>
        /// Comparison mode taken from field 3; compare only acts on "1", so any other value makes
        /// every check return false without logging.
        /// </summary>
        string Compare = "";//比較方式
        string ObjType = "";//word物件種類
        string ObjData = "";
        string PropertyName = "";//屬性名稱
        /// <summary>
        /// Zero-based row index from field 4, parsed with Convert.ToInt32 by chktabledata.
        /// </summary>
        string objIndex = "";
        string lineNum = "";//題號

        /// <summary>
        /// The requirement as '|'-separated fields. Score reads fields 0 and 3 to 7, so it needs at
        /// least eight fields, or the indexing throws from Score itself, outside any try.
        /// </summary>
        public string encodeStr = "";//題目設定字串
        public string errMsg = "";
        /// <summary>
        /// Short failure reason, reset to empty by Score and set to one of errs by the checkers.
        /// </summary>
        public string err = "";

        string[] errs = { "表格對齊設定錯誤", "找不到物件屬性" };
        string topic = "第WP503題:";

        public TableAlignmentScorer(WordprocessingDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            //分析題目要求
            string[] pattern = encodeStr.Split('|');
            // For "5|a|b|1|0|table_rows|4|LongCount" this gives lineNum "5.", Compare "1",
            // objIndex "0", ObjType "table_rows", ObjData "4" and PropertyName "LongCount"; fields
            // 1 and 2 are not read.
            lineNum = pattern[0].Trim() + ".";
            Compare = pattern[3].Trim();
            objIndex = pattern[4].Trim();
            ObjType = pattern[5].Trim();
            ObjData = pattern[6].Trim();
            PropertyName = pattern[7].Trim();

            bool rtn = false;
            err = "";

            // The exact names are tested first because "table_rows" also starts with "table_row"
            // and would otherwise reach chktabledata. An ObjType matching no branch leaves rtn
            // false and err empty.
            if (ObjType.ToLower() == "table_rows" || ObjType.ToLower() == "table_cols" 
                || ObjType.ToLower() == "table_colwd")
            {
                rtn = chktable();
            }
            else if (ObjType.ToLower().StartsWith("table_row"))
            {
                rtn = chktabledata();
            }
            else if (ObjType.ToLower().StartsWith("table_tbprop"))
            {
                rtn = chktableprop();
            }
            return rtn;
        }

        private bool chktable()
        {
            bool rtn = false;
            try
            {
                //檢查表格格式
                Table tb = Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<Table>();
                string n = "";

                // When PropertyName is not "longcount", neither count branch runs, n stays empty
                // and compare checks ObjData against the empty string.
                if (ObjType.ToLower().Trim() == "table_rows" && PropertyName.ToLower().Trim() == "longcount")
                {
                    n = tb.Elements<TableRow>().LongCount().ToString();
                }
                else if (ObjType.ToLower().Trim() == "table_cols" && PropertyName.ToLower().Trim() == "longcount")
                {

                    // Columns are counted from the gridCol definitions of tblGrid, not from the
                    // cells of any row.
                    TableGrid tg = tb.GetFirstChild<TableGrid>();
                    var o = tg.Elements<GridColumn>().ToList();
                    n = o.Count.ToString();
                }
                else if (ObjType.ToLower().Trim() == "table_colwd")
                {

                    TableGrid tg = tb.GetFirstChild<TableGrid>();
                    var o = tg.Elements<GridColumn>().ToList();
                    // Needs at least three grid columns; fewer makes o[2] throw into the catch.
                    // Widths 2000, 3000, 2000 give "[equal]" through o[0] and o[2], while 1000,
                    // 2000, 3000 give "[not equal]". The Count guard keeps a three-column grid
                    // from reaching o[3].
                    if (o[0].Width.Value.ToString() == o[1].Width.Value.ToString()
                          || o[1].Width.Value.ToString() == o[2].Width.Value.ToString()
                          || o[0].Width.Value.ToString() == o[2].Width.Value.ToString()
                          || (o.Count > 3 && o[1].Width.Value.ToString() == o[3].Width.Value.ToString()))
                    {
                        n = "[equal]";
                    }
                    else
                    {
                        n = "[not equal]";
                    }
                }

                rtn = compare(n.Trim(), ObjData.Trim());
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                // With two entries this is errs[1], the missing-property reason.
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);

                return false;
            }

            // Reached only when nothing threw, so false here means a mismatch or a Compare mode
            // other than "1".
            if (rtn == false)
            {
                err = errs[0];
            }
            return rtn;
        }

        private bool chktableprop()
        {
            bool rtn = false;
            try
            {
                //檢查表格格式
                Table tb = Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<Table>();
                string n = "";

                switch (ObjType.ToLower().Trim())
                {
                    case "table_tbprop_just":
                        if (PropertyName.ToLower().Trim() == "val")
                        {
                            // Throws when the table has no tblPr or no jc child, which the catch
                            // reports as a missing property.
                            n = tb.GetFirstChild<TableProperties>().TableJustification.Val.ToString();
                        }
                        break;

                    case "table_tbprop_width":
                        if (PropertyName.ToLower().Trim() == "type")
                        {
                            n = tb.GetFirstChild<TableProperties>().TableWidth.Type.Value.ToString();
                        }
                        break;
                }
                rtn = compare(n.Trim(), ObjData.Trim());
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err=errs[1];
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

              
                // InnerText joins the text of all cells with no separator, so ObjData must be the
                // concatenated row text; any other PropertyName leaves rtn false.
                if (PropertyName.ToLower().Trim() == "innertext")
                {
                    string n = row.InnerText ;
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
        //比較是否相同
        private bool compare(string s, string a)
        {
            bool rtn = false;

            // Exact, case-sensitive match of two strings already trimmed by the caller. A mismatch
            // logs a line such as "5.第WP503題:table_rows.LongCount錯誤，因為3不等於4", giving the actual
            // value before the expected one.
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
