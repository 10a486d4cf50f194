/*
 * Scores one formatting requirement of a spreadsheet against a pipe-delimited instruction in
 * encodeStr. Score splits that instruction into fields, finds the worksheet in the
 * SpreadsheetDocument given to the constructor, and sends control by object type to one of four
 * checks: column width, number format, merged range or cell text. Each check reads the actual
 * value from the OpenXML parts and hands it to compare, which applies the comparison mode taken
 * from the instruction. The outcome is the bool result, a category in err picked from errs by
 * position, and a detailed errMsg written to log. encodeStr and log must both be set before Score
 * runs.
 */
using System;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml;
using System.Windows.Forms;
using System.IO;

namespace RalnoVex.excel
{
    /// <summary>
    /// All parsed fields live on the instance and are overwritten by each Score call, so one
    /// instance handles one instruction at a time.
    /// </summary>
    class SheetFormatChecker
    {
        SpreadsheetDocument Stu_doc;
        Worksheet Stu_ws;

        /// <summary>
        /// Fields of encodeStr by position: 0 line number, 3 comparison mode, 4 sheet type, 5 sheet
        /// name, 6 cell address, 7 object type, 8 property name, 9 expected data, and an optional
        /// 10 tolerance.
        /// </summary>
        private string[] _StrScore;
        public StreamWriter log;
        /// <summary>
        /// Comparison mode code read by compare: "1" exact, "2" and "4" list membership, "3"
        /// numeric within a tolerance.
        /// </summary>
        string Compare = "";
        string SheetType = "";
        string SheetName = "";
        string PropertyName = "";
        string ObjType = "";
        string CellAddress = "";
        string ObjData = "";
        string lineNum = "";
        /// <summary>
        /// Tolerance text used only by mode "3", set only when the instruction has an eleventh
        /// field.
        /// </summary>
        string buffer = "";
        public string encodeStr = "";

        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// Checks pick entries by index (0 merge, 1 format, 2 width, 3 content), and every catch
        /// uses the last entry, so the order must be kept.
        /// </summary>
        private string[] errs = new string[] {
         "合併設定錯誤" ,               //mergespell
         "儲存格格式設定錯誤" ,                 //style
         "欄寬設定錯誤" ,               //width
         "儲存格內容錯誤" ,               //content
         "找不到物件屬性"
         };
        private String topic = "第EX103題:";

        public SheetFormatChecker(SpreadsheetDocument s)
        {
            Stu_doc = s;
        }

        /// <summary>
        /// Parsing has no try block, so an instruction with fewer than ten fields throws out of
        /// Score instead of returning false.
        /// </summary>
        public bool Score()
        {
            bool ret = false;
            _StrScore = encodeStr.Split('|');
            lineNum = _StrScore[0].Trim() + ".";
            Compare = _StrScore[3].Trim();
            SheetType = _StrScore[4].Trim();
            SheetName = _StrScore[5].Trim();
            ObjType = _StrScore[7].Trim();
            CellAddress = _StrScore[6].Trim();
            PropertyName = _StrScore[8].Trim();
            ObjData = _StrScore[9].Trim();
            // Cleared so a category from an earlier call does not carry over into this result.
            err = "";
            if (_StrScore.Length > 10) { buffer = _StrScore[10]; }
            Stu_ws = exfunc.GetStusheet(SheetName, Stu_doc);
            // A missing sheet is logged and returns false, but err stays empty here.
            if (Stu_ws == null)
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為找不到工作表";
                log.WriteLine(errMsg);
                return false;
            }
            // Object types that match no branch return false with no message; the column branch
            // also requires the property columnwidth.
            if (ObjType.Trim().ToLower() == "column" && PropertyName.ToLower().Trim() == "columnwidth")
                ret = chkcolumnwidth();
            else if (ObjType.Trim().ToLower() == "cell_format")
                ret = chknumberformat();
            else if (ObjType.Trim().ToLower() == "cell_merge")
                ret = chkcellmerge();
            else if (ObjType.Trim().ToLower() == "cell")
                ret = chkcelltext();
            return ret;
        }

        private bool chkcelltext()
        {
            try
            {
                SheetData sh = Stu_ws.GetFirstChild<SheetData>();
                Cell c = exfunc.GetCell(sh, CellAddress);
                String s = "";
                if (PropertyName.ToLower().Trim() == "textvalue")
                {
                    // The cell value is taken as an index into the shared string table, for
                    // example "3" selects the fourth shared string; any property other than
                    // textvalue leaves s empty.
                    string si = c.CellValue.Text.ToString();
                    s = ((SharedStringItem)(Stu_doc.WorkbookPart.SharedStringTablePart.SharedStringTable.ElementAt(Convert.ToInt32(si)))).Text.Text.ToString();
                }
                // A literal backslash-n in the expected data becomes a real newline so that
                // multi-line cell text can match.
                ObjData = ObjData.Replace(@"\n", "\n");
                bool ret = compare(s.Trim(), ObjData.Trim(), true);
                if (ret == false)
                    err = errs[3];

                return ret;
            }
            catch
            {
                // Any exception, such as a missing cell, a null CellValue or a non-numeric index,
                // is reported as an empty value.
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private bool chkcellmerge()
        {
            try
            {
                bool ret = false;
                MergeCells mcs = Stu_ws.WorksheetPart.Worksheet.GetFirstChild<MergeCells>();
                // Takes the merge whose reference matches the expected data under the current
                // mode, falling back to the first merge so that the comparison below logs the real
                // reference; a sheet without MergeCells throws into the catch.
                MergeCell c = mcs.Elements<MergeCell>().FirstOrDefault(m => m.Reference != null && compare(m.Reference.Value.Trim(), ObjData.Trim(), false)) ?? mcs.GetFirstChild<MergeCell>();
                if (PropertyName.ToLower().Trim() == "reference")
                {
                    string s = c.Reference.Value.ToString();
                    ret = compare(s.Trim(), ObjData.Trim(), true);
                }
                if (ret == false)
                    err = errs[0];
                return ret;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }

        }

        private bool chkcolumnwidth()
        {
            try
            {
                bool ret = false;
                // A single column such as "3" becomes "3-3", so the range parsing below handles
                // both forms.
                if (CellAddress.IndexOf("-") < 0) CellAddress = CellAddress + "-" + CellAddress;
                if (CellAddress.IndexOf("-") > 0)
                {
                    // Columns are given as 1-based numbers, not letters: "2-4" gives 2 and 4.
                    int firstColumn = Convert.ToInt32(CellAddress.Substring(0, CellAddress.IndexOf("-")));
                    int lastColumn = Convert.ToInt32(CellAddress.Substring(CellAddress.IndexOf("-") + 1));
                    // Keeps only Column elements lying wholly inside the range; a definition
                    // spanning columns 1 to 5 is not matched by "2-4".
                    var c = from r in Stu_ws.Descendants<Column>()
                            where (long)r.Min.Value >= firstColumn && !((long)r.Max.Value > lastColumn)
                            select r;

                    string s = "";
                    // With no matching columns ret stays false, which leads to the general message
                    // below instead of a per-column list.
                    if (c.Count() > 0) ret = true;
                    foreach (Column cl in c)
                    {
                        string cw = cl.Width.ToString();
                        // In mode "3", width 12.4 against expected 12 with buffer 0.5 passes, and
                        // 12.6 fails; ret is overwritten for each column, so the collected list
                        // decides failure.
                        ret = compare(cw.Trim(), ObjData.Trim(), false);
                        if (ret == false) { s = s + "," + cl.Max.Value.ToString(); }
                    }
                    if (s != "")
                    {
                        // Drops the leading comma, so failing columns 2 and 4 are reported as
                        // "2,4" by their Max value.
                        s = s.Substring(1);
                        errMsg = lineNum + topic + ObjType + "之" + s + PropertyName + "比對錯誤";
                        log.WriteLine(errMsg);
                        err = errs[2];
                        return false;
                    }
                    if (ret == false)
                    {
                        errMsg = lineNum + topic + ObjType + "之" + PropertyName + "比對錯誤";
                        log.WriteLine(errMsg);
                    }
                }
                if (ret == false)
                    err = errs[2];
                return ret;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private bool chknumberformat()
        {
            try
            {
                bool ret = true;
                // Only a colon range is inspected; a single address skips the check and returns
                // true.
                if (CellAddress.IndexOf(":") > -1)
                {
                    int firstRowNum = exfunc.GetRowIndex(CellAddress.Substring(0, CellAddress.IndexOf(":")));
                    int lastRowNum = exfunc.GetRowIndex(CellAddress.Substring(CellAddress.IndexOf(":")));
                    int firstColumn = exfunc.GetColumnNumber(exfunc.GetColumnName(CellAddress.Substring(0, CellAddress.IndexOf(":"))));
                    int lastColumn = exfunc.GetColumnNumber(exfunc.GetColumnName(CellAddress.Substring(CellAddress.IndexOf(":"))));
                    // Rows are filtered by the inclusive row bounds, and cells in them are then
                    // filtered by column number.
                    var rows = from r in Stu_ws.Descendants<Row>()
                               where (long)r.RowIndex.Value >= firstRowNum && !((long)r.RowIndex.Value > lastRowNum)
                               select r;
                    string s = "";
                    foreach (Row r in rows)
                    {
                        foreach (Cell c in r.Elements<Cell>())
                        {
                            int cnum = exfunc.GetColumnNumber(exfunc.GetColumnName(c.CellReference.Value));
                            if (cnum >= firstColumn && cnum <= lastColumn)
                            {
                                if (PropertyName.ToLower().Trim() == "numberformat")
                                {
                                    // StyleIndex indexes CellFormats; a cell with no StyleIndex
                                    // throws and is caught as an empty value.
                                    object cfi = Stu_doc.WorkbookPart.WorkbookStylesPart.Stylesheet.CellFormats.ElementAt((int)c.StyleIndex.Value);
                                    // No NumberingFormats element, or no entry with the cell's
                                    // format id, gives an empty format code to compare.
                                    NumberingFormat nf = Stu_doc.WorkbookPart.WorkbookStylesPart.Stylesheet.NumberingFormats == null ? null : (from i in Stu_doc.WorkbookPart.WorkbookStylesPart.Stylesheet.NumberingFormats.Elements<NumberingFormat>()
                                                  where i.NumberFormatId.Value == ((CellFormat)cfi).NumberFormatId.Value
                                                  select i).FirstOrDefault();
                                    string nfi = nf == null ? "" : nf.FormatCode.Value;
                                    ret = compare(nfi.Trim(), ObjData.Trim(), false);
                                    if (ret == false) { s = s + "," + c.CellReference.Value.ToString(); }
                                }
                            }
                        }
                    }
                    if (s != "")
                    {
                        s = s.Substring(1);
                        errMsg = lineNum + topic + ObjType + "之" + s + PropertyName + "比對錯誤";
                        log.WriteLine(errMsg);
                        err = errs[1];
                        return false;
                    }
                    else
                        return true;
                }
                else
                {
                    if (ret == false)
                        err = errs[1];
                    return ret;
                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// s is the actual value and a the expected one; an unknown mode returns false, and
        /// writeErr only controls logging.
        /// </summary>
        private bool compare(string s, string a, bool writeErr)
        {
            bool ret = false;
            if (Compare == "1")
            {
                if (s == a)
                    ret = true;
                else
                    if (writeErr)
                    {
                        errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                        log.WriteLine(errMsg);
                    }
            }
            else if (Compare == "3")
            {
                double S1 = Convert.ToDouble(s);
                double S2 = Convert.ToDouble(a);
                if ((S2 > S1 + Convert.ToDouble(buffer)) || (S2 < S1 - Convert.ToDouble(buffer)))
                {
                    ret = false;
                    if (writeErr)
                    {
                        errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + S1.ToString() + "加減緩衝值" + buffer + "小於或大於" + S2.ToString();
                        log.WriteLine(errMsg);
                    }
                }
                else
                    ret = true;
            }
            else if (Compare == "2")
            {
                // Modes "2" and "4" ignore a and test s against ObjData split on '^', for example
                // "red^blue"; they differ only in the flag passed to CheckStringExist.
                string[] _objData = ObjData.Trim().Split('^');
                if (!exfunc.CheckStringExist(s, _objData, true))
                {
                    if (writeErr)
                    {
                        log.WriteLine(lineNum + topic + ObjType + "." + PropertyName + "錯誤，因比對錯誤");
                        ret = false;
                    }
                }
                else
                    ret = true;
            }
            else if (Compare == "4")
            {
                string[] _objData = ObjData.Trim().Split('^');
                if (!exfunc.CheckStringExist(s, _objData, false))
                {
                    if (writeErr)
                    {
                        log.WriteLine(lineNum + topic + ObjType + "." + PropertyName + "錯誤，因比對錯誤");
                        ret = false;
                    }
                }
                else
                    ret = true;
            }
            return ret;
        }
    }
}
