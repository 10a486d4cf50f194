/*
 * Scores one check of an Excel exercise on a student workbook. With encodeStr and log set, Score
 * splits the '|'-separated rule into instance fields and dispatches on the object type. "cell"
 * rules compare the raw or shared-string text of each listed cell with a parallel comma-separated
 * expected value. "cell_formula" rules compare one cell's formula text. Mismatches set err from
 * errs and log a message, and exceptions in either checker are logged and mapped to the last errs
 * entry.
 */
using System;
using System.Linq;

namespace RalnoVex.excel
{
    class Exercise205Scorer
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
        private string[] errs = new string[] { "儲存格內容錯誤","儲存格公式設定錯誤", "找不到物件屬性" };

        private string topic = "第EX205題:";

        public Exercise205Scorer(DocumentFormat.OpenXml.Packaging.SpreadsheetDocument s)
        {
            this.Stu_doc = s;
        }

        public bool Score()
        {
            bool b = false;

            // Fields by position: 0 line number, 3 compare mode, 5 sheet, 6 addresses, 7 object
            // type, 8 property, 9 expected value. Fewer than ten throws outside any try.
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

            err = "";
            // Only "cell" and "cell_formula" are scored; any other type returns false with err
            // left empty.
            if ((ObjType.Trim().ToLower() == "cell"))
                b = chkcelltext();
            else if (ObjType.Trim().ToLower() == "cell_formula")
                b = chkcellformula();

            return b;
        }

        /// <summary>
        /// 取得儲存格公式的值
        /// </summary>
        /// <returns>bool</returns>
        private bool chkcellformula()
        {
            try
            {
                DocumentFormat.OpenXml.Spreadsheet.SheetData sd = Stu_ws.GetFirstChild<DocumentFormat.OpenXml.Spreadsheet.SheetData>();

                // CellAddress is passed whole, not split on commas, so one cell is checked.
                DocumentFormat.OpenXml.Spreadsheet.Cell c = exfunc.GetCell(sd, CellAddress);
                string t = "";
                // Formula text is stored without a leading '=', so a cell showing =SUM(A1:A3)
                // holds SUM(A1:A3), and ObjData must match that form. Any property other than
                // innertext leaves t empty.
                if (PropertyName.ToLower().Trim() == "innertext")
                    t = c.CellFormula.Text.Trim();

                // writeErr is true, so a mode 1 mismatch logs both strings. A cell with no formula
                // throws on CellFormula, and the catch reports it.
                bool rs = compare(t.Trim(), ObjData.Trim(), true);
                if (!rs)
                    err = errs[1];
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
        private bool chkcelltext()
        {
            try
            {
                DocumentFormat.OpenXml.Spreadsheet.SheetData sd = Stu_ws.GetFirstChild<DocumentFormat.OpenXml.Spreadsheet.SheetData>();

                // Addresses and expected values are parallel comma lists: "A1,A2" is checked
                // pairwise against "5,6". Too few values makes the index throw into the catch.
                string[] caddr = CellAddress.Split(',');
                string[] tobjdata = ObjData.Split(',');

                int tobjdataidx = -1;
                string strerr = "";
                foreach (string addr in caddr)
                {
                    tobjdataidx += 1;
                    DocumentFormat.OpenXml.Spreadsheet.Cell c = exfunc.GetCell(sd, addr);
                    string t = "";
                    // textvalue reads CellValue as a zero-based shared-string index: a stored "0"
                    // selects the first SharedStringTable item.
                    if (PropertyName.ToLower().Trim() == "text")
                        t = c.CellValue.Text.ToString();
                    else if (PropertyName.ToLower().Trim() == "textvalue")
                    {
                        string index = c.CellValue.Text.ToString();
                        t = ((DocumentFormat.OpenXml.Spreadsheet.SharedStringItem)Stu_doc.WorkbookPart.SharedStringTablePart.SharedStringTable.ElementAt(Convert.ToInt32(index))).Text.Text.ToString();
                    }

                    if (!compare(t.Trim(), tobjdata[tobjdataidx].ToString(), false))
                        strerr += "," + addr;
                }

                // Failing addresses gather as ",A1,A2", and the leading comma is dropped before
                // logging.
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
            // Mode "1" is an exact match. Mode "2" accepts any '^'-separated alternative in a and
            // only logs when writeErr is set. Other modes return false.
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
