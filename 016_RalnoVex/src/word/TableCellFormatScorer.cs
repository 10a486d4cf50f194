/*
 * Scores the first table of a student's Word document against one encoded requirement: row or
 * grid-column count, a cell's vertical or paragraph alignment, or a cell's shading colour or fill.
 * Score parses encodeStr into instance fields and then picks one checker by ObjType. The cell
 * checkers find their cell through getTablecell, using a "row,column" pair held in objIndex. Every
 * checker turns the value it reads into a string and passes it to compare against ObjData. An
 * exception in a checker is logged and sets err to the last errs entry, while a mismatch picks the
 * table, alignment or shading entry.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;
using DocumentFormat.OpenXml.Packaging;

namespace RalnoVex.word
{   //檢查表格列欄數、對齊(水平、垂直)、網底顏色
    class TableCellFormatScorer
    {
        /// <summary>
        /// The student document; all checks read the first Table of its body.
        /// </summary>
        WordprocessingDocument Stu_doc;
        /// <summary>
        /// Must be set before Score is called, since catch blocks and mismatches write to it.
        /// </summary>
        public StreamWriter log;

        string Compare = "";//比較方式
        string ObjType = "";//word物件種類
        string ObjData = "";
        string PropertyName = "";//屬性名稱
        /// <summary>
        /// Zero-based cell address written as "row,column"; for example, "1,2" is the third cell of
        /// the second row. Field 8 replaces field 4 when present.
        /// </summary>
        string objIndex = "";
        string lineNum = "";//題號

        public string encodeStr = "";//題目設定字串
        public string errMsg = "";
        public string err = "";

        /// <summary>
        /// The last entry is the missing-property reason used by every catch; the first three match
        /// the table, alignment and shading checkers in that order.
        /// </summary>
        string[] errs = { "表格設定錯誤","對齊設定錯誤","網底顏色設定錯誤", "找不到物件屬性" };
        string topic = "第WP505題:";

        public TableCellFormatScorer(WordprocessingDocument s)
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

            // With nine or more fields, field 8 overrides field 4, so "…|Fill|1,0" addresses row
            // 1, column 0 whatever field 4 holds.
            if (pattern.Length > 8)
            {
                objIndex = pattern[8].Trim();
            }

            bool rtn = false;
            err = "";

            // ObjType values other than the five handled here leave rtn false and err empty.
            if (ObjType.ToLower() == "table_rows" || ObjType.ToLower() == "table_cols")
            {
                rtn = chktable();
            }
            else if (ObjType.ToLower() == "table_cell_shading")
            {
                rtn = chktablecell();
            }
            else if (ObjType.ToLower() == "table_cell" || ObjType.ToLower() == "table_cell_prop_just")
            {
                rtn = chktablecellalign();
            }
            return rtn;
        }

        private bool chktablecellalign()
        {
            bool rtn = false;
            try
            {
                Table tb = Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<Table>();
                // An objIndex without a comma makes cellindex[1] throw, which is reported as a
                // missing property.
                string[] cellindex = objIndex.Split(',');
                TableCell cell = getTablecell(tb, cellindex[0].Trim(), cellindex[1].Trim());

                string n = "";
              
                // "tablecellverticalalignment" reads tcPr/vAlign; "val" reads the jc of the cell's
                // first paragraph only, so later paragraphs in the cell are not checked.
                if (PropertyName.ToLower().Trim() == "tablecellverticalalignment")
                {
                    n = cell.TableCellProperties.TableCellVerticalAlignment.Val.ToString();
                }
                else if (PropertyName.ToLower().Trim() == "val")
                {
                    n = cell.GetFirstChild<Paragraph>().ParagraphProperties.Justification.Val.ToString();
                }

                // An unrecognised PropertyName leaves n empty, and the check then compares ObjData
                // with the empty string.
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
                err = errs[1];
            }
            return rtn;
        }

        /// <summary>
        /// Walks the rows of the body's first table and returns the cell whose zero-based row and
        /// column positions equal r and c; r "1" and c "2" return the third tc of the second tr.
        /// Returns null when either index is out of range, and the caller's next dereference then
        /// throws into its catch. Cells are counted as tc elements, so a cell spanning several grid
        /// columns still counts once.
        /// </summary>
        private TableCell getTablecell(Table t,string r,string c)
        {
            List<TableRow> rows = Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<Table>().Elements<TableRow>().ToList<TableRow>();

            for(int i = 0; i <= rows.ToList<TableRow>().Count - 1; i++)
            {
                if (i == Convert.ToInt32(r))
                {
                    List<TableCell> rowc = rows[i].Elements<TableCell>().ToList<TableCell>();
                    for (int j = 0; j <= rowc.ToList<TableCell>().Count - 1; j++)
                    {
                        if (j == Convert.ToInt32(c))
                        {
                            return rowc[j];
                        }
                    }
                }
            }
            return null; 
        }

        private bool chktablecell()
        {
            bool rtn = false;
            try
            {
                Table tb = Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<Table>();
                string[] cellindex = objIndex.Split(',');
                TableCell cell = getTablecell(tb, cellindex[0].Trim(), cellindex[1].Trim());

                string n = "";
               
                if (PropertyName.ToLower().Trim() == "color")
                {
                    // Shading attributes are compared as their raw text, so ObjData must match the
                    // stored value's case exactly. A cell without shd, or without the attribute,
                    // throws and is reported as a missing property.
                    n = cell.TableCellProperties.Shading.Color.Value.ToString();
                }
                else if (PropertyName.ToLower().Trim() == "fill")
                {
                    n = cell.TableCellProperties.Shading.Fill.Value.ToString();
                }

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
                // Set only after a clean read, so a wrong colour is reported as a shading error,
                // distinct from a missing property.
                err = errs[2];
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

                // Only the "longcount" property is handled; other combinations leave rtn false and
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

            // Only mode "1" is supported: an ordinal equality test. A mismatch is logged with the
            // actual value first, followed by the expected one.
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
