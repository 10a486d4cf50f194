/*
 * Scores one check of an Excel exercise on a student workbook. After encodeStr and log are set,
 * Score splits the '|'-separated rule into instance fields. If the named sheet is not found, it
 * logs a message and fails at once; otherwise it dispatches on the object type. "cell" rules
 * compare the raw or shared-string text of each listed cell with a matching comma-separated
 * expected value. "cell_format" rules compare the custom number format code of the cells present
 * in a range. Each checker gathers failing addresses, logs them once and sets err from errs, and
 * exceptions fall to the last errs entry.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using RalnoVex;

namespace RalnoVex.excel
{
    class Exercise204Scorer
    {
        private DocumentFormat.OpenXml.Packaging.SpreadsheetDocument Stu_doc;
        private DocumentFormat.OpenXml.Spreadsheet.Worksheet Stu_ws;
        private string[] _StrScore;

        public System.IO.StreamWriter log;
        private string Compare = "";
        private string SheetType = "";
        private string SheetName = "";
        private string PropertyName = "";
        private string ObjType = "";
        private string CellAddress = "";
        private string ObjData = "";
        private string lineNum = "";

        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        private string[] errs = new string[] { "儲存格內容錯誤","儲存格格式設定錯誤", "找不到物件屬性" };

        private string topic = "第EX204題:";

        public Exercise204Scorer(DocumentFormat.OpenXml.Packaging.SpreadsheetDocument s)
        {
            this.Stu_doc = s;
        }

        public bool Score()
        {
            bool b = false;

            // Fields by position: 0 line number, 3 compare mode, 5 sheet, 6 addresses, 7 object
            // type, 8 property, 9 expected value. Fewer than ten fields throws here, outside any
            // try.
            _StrScore = encodeStr.Split('|');

            lineNum = _StrScore[0].Trim() + ".";
            Compare = _StrScore[3].Trim();
            SheetType = _StrScore[4].Trim();
            SheetName = _StrScore[5].Trim();
            ObjType = _StrScore[7].Trim();
            CellAddress = _StrScore[6].Trim();
            PropertyName = _StrScore[8].Trim();
            ObjData = _StrScore[9].Trim();
            Stu_ws = exfunc.GetStusheet(SheetName, Stu_doc);
            // A missing sheet sets err to a fixed message rather than an errs entry.
            if (Stu_ws == null)
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為找不到工作表";
                err = "因為找不到工作表";
                log.WriteLine(errMsg);
                return false;
            }
            // Object types other than "cell" and "cell_format" return false; err is only written
            // on failure paths.
            if ((ObjType.Trim().ToLower() == "cell"))
                b = chkcelltext();
            else if (ObjType.Trim().ToLower() == "cell_format")
                b = chkcellformat();
            return b;
        }

        /// <summary>
        /// 檢測儲存格格式的值
        /// </summary>
        /// <returns>bool</returns>
        private bool chkcellformat()
        {
            try
            {
                // Only a range such as "B2:D5" is scored; a single-cell address returns false
                // without logging or setting err.
                if (CellAddress.IndexOf(":") > -1)
                {
                    // The first corner is the text before ':'; its row and column numbers are the
                    // lower bounds of the scan.
                    int firstRowNum = exfunc.GetRowIndex(CellAddress.Substring(0, CellAddress.IndexOf(":")));
                    int lastRowNum = exfunc.GetRowIndex(CellAddress.Substring(CellAddress.IndexOf(":")));
                    int firstColNum = exfunc.GetColumnNumber(exfunc.GetColumnName(CellAddress.Substring(0, CellAddress.IndexOf(":"))));
                    int lastColNum = exfunc.GetColumnNumber(exfunc.GetColumnName(CellAddress.Substring(CellAddress.IndexOf(":"))));

                    // Rows are filtered by RowIndex, and only cells present in the XML are
                    // visited, so an empty cell inside the range is never checked.
                    IEnumerable<DocumentFormat.OpenXml.Spreadsheet.Row> rows = Stu_ws.Descendants<DocumentFormat.OpenXml.Spreadsheet.Row>().Where(r => r.RowIndex.Value >= firstRowNum && r.RowIndex.Value <= lastRowNum);
                    string ad = "";
                    foreach (DocumentFormat.OpenXml.Spreadsheet.Row row in rows)
                        foreach (DocumentFormat.OpenXml.Spreadsheet.Cell cell in row.Elements<DocumentFormat.OpenXml.Spreadsheet.Cell>())
                        {
                            int colNum = exfunc.GetColumnNumber(exfunc.GetColumnName(cell.CellReference.Value));
                            // Cells outside the column bounds are skipped; for B2:D5 a cell in
                            // column E of row 3 is passed over. Property names other than
                            // numberformat check nothing, so the range passes.
                            if (colNum >= firstColNum && colNum <= lastColNum)
                                if (PropertyName.ToLower().Trim() == "numberformat")
                                {
                                    object obj = Stu_doc.WorkbookPart.WorkbookStylesPart.Stylesheet.CellFormats.ElementAt(Convert.ToInt32(cell.StyleIndex.Value));
                                    // The cell format's NumberFormatId is matched against custom
                                    // numbering formats only; a built-in id finds none and yields
                                    // an empty string.
                                    DocumentFormat.OpenXml.Spreadsheet.NumberingFormat nf = Stu_doc.WorkbookPart.WorkbookStylesPart.Stylesheet.NumberingFormats == null ? null : Stu_doc.WorkbookPart.WorkbookStylesPart.Stylesheet.NumberingFormats.Elements<DocumentFormat.OpenXml.Spreadsheet.NumberingFormat>().Where(i => i.NumberFormatId.Value == ((DocumentFormat.OpenXml.Spreadsheet.CellFormat)obj).NumberFormatId.Value).FirstOrDefault();
                                    string t = nf == null ? "" : nf.FormatCode.Value.ToString();
                                    if (!compare(t.Trim(), ObjData.Trim(), false))
                                        ad += "," + cell.CellReference.Value.ToString();
                                }

                        }
                    // Failures collect as ",B2,C4", and Substring(1) trims the leading comma for
                    // the log.
                    if (ad != "")
                    {
                        errMsg = lineNum + topic + ObjType + "之" + ad.Substring(1) + PropertyName + "比對錯誤";
                        err = errs[1];
                        log.WriteLine(errMsg);
                        return false;
                    }
                    return true;
                }
                else
                    return false;
            }
            catch
            {//產生例外
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }

        }

        /// <summary>
        /// 取得儲存格物件的值
        /// </summary>
        /// <returns>bool</returns>
        private bool chkcelltext()
        {
            try
            {
                DocumentFormat.OpenXml.Spreadsheet.SheetData sd = Stu_ws.GetFirstChild<DocumentFormat.OpenXml.Spreadsheet.SheetData>();

                // Addresses and expected values are parallel comma lists: the n-th address is
                // compared with the n-th value, e.g. "A1,A2" with "10,20". A shorter value list
                // makes the index throw, and the catch reports it.
                string[] caddr = CellAddress.Split(',');
                string[] tobjdata = ObjData.Split(',');

                int tobjdataidx = -1;
                string strerr = "";
                foreach (string addr in caddr)
                {
                    tobjdataidx += 1;
                    DocumentFormat.OpenXml.Spreadsheet.Cell c = exfunc.GetCell(sd, addr);
                    string t = "";
                    // text compares the raw stored value. textvalue treats it as a zero-based
                    // shared-string index, so a stored "3" reads the fourth SharedStringTable
                    // item. Any other property leaves t empty.
                    if (PropertyName.ToLower().Trim() == "text")
                        t = c.CellValue.Text.ToString();
                    else if (PropertyName.ToLower().Trim() == "textvalue")
                    {
                        string index = c.CellValue.Text.ToString();
                        t = ((DocumentFormat.OpenXml.Spreadsheet.SharedStringItem)Stu_doc.WorkbookPart.SharedStringTablePart.SharedStringTable.ElementAt(Convert.ToInt32(index))).Text.Text.ToString();
                    }

                    // The expected value is passed untrimmed, so a space after a comma in ObjData
                    // makes a mode 1 match fail.
                    if (!compare(t.Trim(), tobjdata[tobjdataidx].ToString(), false))
                        strerr += "," + addr;
                }

                if (strerr != "")
                {
                    errMsg = lineNum + topic + ObjType + "之" + strerr.Substring(1) + "比對錯誤";
                    err = errs[0];
                    log.WriteLine(errMsg);
                    return false;
                }
                else
                    return true;
            }
            catch
            {//產生例外
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private bool compare(string s, string a, bool writeErr)
        {
            bool b = false;
            // Mode "1" is an exact match, mode "2" accepts any '^'-separated alternative in a, and
            // other modes return false.
            if (Compare == "1")
            {
                if (s == a)
                    b = true;
                else
                   if (writeErr)
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            else if (Compare == "2")
            {
                string[] arrStr = a.Trim().Split('^');

                // In mode 2 a mismatch is logged whatever writeErr is, so each failing cell also
                // writes its own line before the summary.
                if (!exfunc.CheckStringExist(s, arrStr, true))
                {
                    log.WriteLine(lineNum + topic + ObjType + "." + PropertyName + "錯誤，因比對錯誤");
                    b = false;
                }
                else
                    b = true;
            }
            return b;
        }
    }
}
