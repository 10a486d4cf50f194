/*
 * Scores one check of an Excel exercise against a student workbook opened with the Open XML SDK.
 * The caller sets encodeStr and log, then calls Score, which splits the '|'-separated rule into
 * instance fields and dispatches on the object type. Cell rules compare each listed cell's custom
 * number format code or hidden-protection flag, and sheet-protection rules compare one
 * SheetProtection attribute written as "True" or "False". Both go through compare, whose mode
 * comes from the rule. A failure sets err from errs, writes to log and returns false, and
 * exceptions map to the last errs entry.
 */
using System;
using System.Linq;

namespace RalnoVex.excel
{
    class Exercise203Scorer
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
        private string[] errs = new string[] { "保護工作表設定錯誤", "儲存格格式設定錯誤", "找不到物件屬性" };

        private string topic = "第EX203題:";

        public Exercise203Scorer(DocumentFormat.OpenXml.Packaging.SpreadsheetDocument s)
        {
            this.Stu_doc = s;
        }

        public bool Score()
        {
            bool b = false;

            // Fields by position: 0 line number, 3 compare mode, 5 sheet name, 6 cell address
            // list, 7 object type, 8 property name, 9 expected value; 1 and 2 are not read. Fewer
            // than ten fields makes an index below throw outside any try.
            _StrScore = encodeStr.Split('|');

            // The trailing dot turns the number into a message prefix, e.g. "12" becomes "12." in
            // every logged line.
            lineNum = _StrScore[0].Trim() + ".";
            Compare = _StrScore[3].Trim();
            SheetType = _StrScore[4].Trim();
            SheetName = _StrScore[5].Trim();
            ObjType = _StrScore[7].Trim();
            CellAddress = _StrScore[6].Trim();
            PropertyName = _StrScore[8].Trim();
            ObjData = _StrScore[9].Trim();
            Stu_ws = exfunc.GetStusheet(SheetName, Stu_doc);

            err = "";
            // Only "cell" and "sheetprotect" are scored; any other object type returns false
            // without setting err or logging.
            if ((ObjType.Trim().ToLower() == "cell"))
                b = chkcell();
            else if (ObjType.Trim().ToLower() == "sheetprotect")
                b = chksheetprotect();


            return b;
        }

        /// <summary>
        /// 檢測工作表保護項目的值
        /// </summary>
        /// <returns>bool</returns>
        private bool chksheetprotect()
        {
            try
            {
                DocumentFormat.OpenXml.Spreadsheet.SheetProtection sp = Stu_ws.GetFirstChild<DocumentFormat.OpenXml.Spreadsheet.SheetProtection>();
                string t = "";
                // Each branch turns a missing SheetProtection element or attribute into false, so
                // t is "True" or "False" from bool.ToString(), and ObjData must use that
                // capitalisation in mode 1; an unknown property name leaves t empty.
                if (PropertyName.ToLower().Trim() == "sheet")
                    t = (sp != null && sp.Sheet != null && sp.Sheet.Value).ToString();
                else if (PropertyName.ToLower().Trim() == "objects")
                    t = (sp != null && sp.Objects != null && sp.Objects.Value).ToString();
                else if (PropertyName.ToLower().Trim() == "scenarios")
                    t = (sp != null && sp.Scenarios != null && sp.Scenarios.Value).ToString();
                // writeErr is true here, so a mode 1 mismatch logs both values before err is set.
                bool rs = compare(t.Trim(), ObjData.Trim(), true);
                if (!rs)
                    err = errs[0];
                return rs;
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
        private bool chkcell()
        {
            try
            {
                // CellAddress is a comma list of single cells, e.g. "B2,C3", each checked on its
                // own.
                string[] caddr = CellAddress.Split(',');

                DocumentFormat.OpenXml.Spreadsheet.SheetData sd = Stu_ws.GetFirstChild<DocumentFormat.OpenXml.Spreadsheet.SheetData>();
                string s = "";

                foreach (string addr in caddr)
                {
                    DocumentFormat.OpenXml.Spreadsheet.Cell c = exfunc.GetCell(sd, addr);
                    string t = "";
                    // A cell without a style index uses cell format 0, the workbook default.
                    DocumentFormat.OpenXml.Spreadsheet.CellFormat cf = (DocumentFormat.OpenXml.Spreadsheet.CellFormat)Stu_doc.WorkbookPart.WorkbookStylesPart.Stylesheet.CellFormats.ElementAt(c.StyleIndex != null ? Convert.ToInt32(c.StyleIndex.Value) : 0);
                    if (PropertyName.ToLower().Trim() == "numberformat")
                    {
                        // Only custom formats listed in NumberingFormats are found; a built-in
                        // format id has no entry there, so t becomes empty.
                        DocumentFormat.OpenXml.Spreadsheet.NumberingFormat nf = Stu_doc.WorkbookPart.WorkbookStylesPart.Stylesheet.NumberingFormats == null ? null : Stu_doc.WorkbookPart.WorkbookStylesPart.Stylesheet.NumberingFormats.Elements<DocumentFormat.OpenXml.Spreadsheet.NumberingFormat>().Where(i => i.NumberFormatId.Value == cf.NumberFormatId.Value).FirstOrDefault();
                        t = nf == null ? "" : nf.FormatCode.Value.ToString();
                        if (!compare(t.Trim(), ObjData.Trim(), false))
                            s += "," + addr;
                    }
                    else if (PropertyName.ToLower().Trim() == "hidden")
                    {
                        bool b = cf.Protection != null && cf.Protection.Hidden != null && cf.Protection.Hidden.Value;
                        t = b.ToString();
                        if (!compare(t.Trim(), ObjData.Trim(), false))
                            s += "," + addr;
                    }
                }

                // Failing addresses collect as ",B2,C3"; Substring(1) drops the leading comma so
                // the log names "B2,C3".
                if (s != "")
                {
                    errMsg = lineNum + topic + ObjType + "之" + s.Substring(1) + PropertyName + "比對錯誤";
                    err = errs[1];
                    log.WriteLine(errMsg);
                    return false;
                }
                else
                    return true;
            }
            catch { //產生例外
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }

        }

        private bool compare(string s, string a, bool writeErr)
        {
            bool b = false;
            // Mode "1" is an exact ordinal match, mode "2" accepts any '^'-separated alternative,
            // and any other mode returns false.
            if (Compare == "1")
            {
                if (s.Equals(a))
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
                // Mode 2 splits ObjData rather than a; every caller here passes ObjData.Trim() as
                // a, so the alternatives are the same list.
                string[] arrStr = ObjData.Trim().Split('^');

                if (!exfunc.CheckStringExist(s, arrStr, true))
                {
                    if (writeErr)
                    {
                        log.WriteLine(lineNum + topic + ObjType + "." + PropertyName + "錯誤，因比對錯誤");
                        b = false;
                    }
                }
                else
                    b = true;
            }
            return b;
        }
    }

}
