/*
 * Grades one answer-key line for exercise EX405 against one or more cells of a student's
 * worksheet. Score splits encodeStr on '|' and loads the named sheet, stopping early with its own
 * reason when that sheet is null. It then dispatches to a formula check or a value check. Both
 * checks walk a comma-separated address list, collect the addresses that fail compare and log them
 * in one message, setting err from errs. Both checks call compare with logging off, so that
 * combined message is the only mismatch line logged.
 */
using System;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Wordprocessing;
using D = DocumentFormat.OpenXml.Drawing;
using Shape = DocumentFormat.OpenXml.Presentation.Shape;
using DocumentFormat.OpenXml.Validation;
using DocumentFormat.OpenXml.Office.Word;
using A = DocumentFormat.OpenXml.Office.Drawing;

namespace RalnoVex.excel
{
    class Exercise405Scorer
    {
        SpreadsheetDocument Stu_doc; //應檢測的文件
        Worksheet Stu_ws; //學生工作表
        string[] _StrScore;//分數設計
        public System.IO.StreamWriter log;
        private string Compare = ""; //比對方式
        private string SheetType = ""; //工作表種類
        private string SheetName = ""; //工作表名稱
        private string PropertyName = ""; //屬性名稱
        private string ObjType = ""; //比對類型
        private string CellAddress = ""; //儲存格位置
        private string ObjData = ""; //比對答案
        private string lineNum = "";
        public string encodeStr = "";
        public string errMsg = ""; //錯誤
        public string err = ""; //錯誤原因
        /// <summary>
        /// errs.Length - 1 selects the not-found entry at index 2 for exceptions.
        /// </summary>
        string[] errs = { "儲存格公式設定錯誤", "儲存格內容錯誤", "找不到物件屬性" };//定義錯誤
        string topic = "第EX405題:";
        public Exercise405Scorer(SpreadsheetDocument s)
        {
            Stu_doc = s;
        }
        public bool Score()
        {
            bool result = false;
            // Score reads indexes 0 and 3 to 9 with no catch, so a line with fewer than ten fields
            // throws to the caller.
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
            // A null sheet is reported here with a reason outside errs, before err is cleared for
            // the checks.
            if (Stu_ws == null)
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為找不到工作表";
                err = "找不到工作表";
                log.WriteLine(errMsg);
                return false;
            }
            err = "";
            if (ObjType.Trim().ToLower() == "cell_formula")
            {
                result = chkcellformula();
            }
            else if (ObjType.Trim().ToLower() == "cell")
            {
                result = chkcelltext();
            }
            return result;
        }
        private bool chkcellformula()
        {
            try
            {
                SheetData d = Stu_ws.GetFirstChild<SheetData>();
                // Every listed cell is compared with the same ObjData: with "C2,C3" both must hold
                // the answer.
                string[] cs = CellAddress.Split(',');
                string str = "";
                foreach (string s in cs)
                {
                    Cell c = exfunc.GetCell(d, s);
                    string strval = "";
                    // innertext compares the formula text and formulatype the formula's type
                    // attribute. A missing formula or type attribute throws into the catch, and
                    // any other property compares an empty string.
                    switch (PropertyName.ToLower().Trim())
                    {
                        case "innertext":
                            strval = c.CellFormula.Text.Trim();
                            break;
                        case "formulatype":
                            strval = c.CellFormula.FormulaType.Value.ToString().Trim();
                            break;
                    }
                    if (!compare(strval.Trim(), ObjData.Trim(), false))
                    { str = str + "," + s; }
                }
                if (str != "")
                {
                    // The collected list starts with a comma, stripped by Substring(1), so ",C3"
                    // logs as C3 followed by the property name.
                    errMsg = lineNum + topic + ObjType + "之" + str.Substring(1) + PropertyName + "比對錯誤";
                    err = errs[0];
                    log.WriteLine(errMsg);
                    return false;
                }
                else
                { return true; }

            }
            catch (Exception ex)
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private bool chkcelltext()
        {
            try
            {
                SheetData d = Stu_ws.GetFirstChild<SheetData>();
                string[] cs = CellAddress.Split(',');
                // Answers pair with addresses by position; fewer answers than addresses throws
                // into the catch.
                string[] ksec = ObjData.Split(',');
                int cnt = -1;
                string str = "";
                foreach (string s in cs)
                {
                    cnt++;
                    Cell c = exfunc.GetCell(d, s);
                    // Only the text property compares anything; with any other property no address
                    // is collected and the method returns true.
                    if (PropertyName.ToLower().Trim() == "text")
                    {
                        string val = c.CellValue.Text.ToString();
                        if (!compare(val.Trim(), ksec[cnt].ToString().Trim(), false))
                        { str = str + "," + s; }
                    }

                }
                if (str != "")
                {
                    errMsg = lineNum + topic + ObjType + "之" + str.Substring(1) + PropertyName + "比對錯誤";
                    err = errs[1];
                    log.WriteLine(errMsg); return false;
                }
                else
                { return true; }
            }
            catch (Exception ex)
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }
        /// <summary>
        /// writeErr controls logging of a single mismatch; mode "1" is ordinal equality, mode "2"
        /// tests s against a split on '^' through exfunc.CheckStringExist, and other modes return
        /// false.
        /// </summary>
        private bool compare(string s, string a, bool writeErr)
        {
            bool result = false;
            if (Compare == "1")
            {
                if (s.Equals(a)) result = true;
                else if (writeErr)
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            else if (Compare == "2")
            {
                string[] strexs = a.Trim().Split('^');
                if (!exfunc.CheckStringExist(s, strexs, true))
                {
                    if (writeErr)
                    {
                        log.WriteLine(lineNum + topic + ObjType + "." + PropertyName + "錯誤，因比對錯誤");
                        result = false;
                    }
                }
                else result = true;
            }
            return result;
        }
    }
}
