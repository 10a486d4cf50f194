/*
 * Grades one answer-key line for exercise EX402 against a student's spreadsheet. The caller sets
 * encodeStr and log, then calls Score. Score splits encodeStr on '|' into the shared fields and
 * dispatches on the object type to a check of a cell formula, a cell value or a defined name. Each
 * check reads from Stu_doc or Stu_ws and passes strings to compare. On failure it sets err to an
 * entry of errs and writes errMsg to log, so the caller gets a bool plus a reason.
 */
using System;
using System.Collections.Generic;
using System.Linq;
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
    class Exercise402Scorer
    {
        SpreadsheetDocument Stu_doc; //應檢測的文件
        Worksheet Stu_ws; //學生工作表
        /// <summary>
        /// Holds the split encodeStr; index 0 is the line number and indexes 3 to 9 feed the fields
        /// below, while 1 and 2 are not read here.
        /// </summary>
        string[] _StrScore;//分數設計
        /// <summary>
        /// Must be assigned by the caller before Score, since every failure path writes to it.
        /// </summary>
        public System.IO.StreamWriter log;
        /// <summary>
        /// Mode used by compare: "1" for exact equality, "2" for a '^'-separated list passed to
        /// exfunc.CheckStringExist; any other value makes every comparison return false.
        /// </summary>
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
        /// The last entry is the reason for any exception caught in a check, reached through
        /// errs.Length - 1.
        /// </summary>
        string[] errs = { "儲存格公式設定錯誤", "儲存格內容錯誤", "名稱設定錯誤", "找不到物件屬性" };//定義錯誤
        string topic = "第EX402題:";
        public Exercise402Scorer(SpreadsheetDocument s)
        {
            Stu_doc = s;
        }
        public bool Score()
        {
            bool result = false;
            // encodeStr needs at least ten '|'-separated fields, or the indexing below throws out
            // of Score, which has no catch.
            _StrScore = encodeStr.Split('|');
            lineNum = _StrScore[0].Trim() + ".";
            Compare = _StrScore[3].Trim();
            SheetType = _StrScore[4].Trim();
            SheetName = _StrScore[5].Trim();
            ObjType = _StrScore[7].Trim();
            CellAddress = _StrScore[6].Trim();
            PropertyName = _StrScore[8].Trim();
            ObjData = _StrScore[9].Trim();
            // Cleared before dispatch, so an unknown object type returns false with an empty
            // reason.
            err = "";

            // Object types match case-insensitively; only the two cell checks load a sheet,
            // because defined names are read from the workbook part.
            if (ObjType.Trim().ToLower() == "cell_formula")
            {
                Stu_ws = exfunc.GetStusheet(SheetName, Stu_doc);
                result = chkcellformula();
            }
            else if (ObjType.Trim().ToLower() == "cell")
            {
                Stu_ws = exfunc.GetStusheet(SheetName, Stu_doc);
                result = chkcelltext();
            }
            else if (ObjType.Trim().ToLower() == "definedname")
            {
                result = chkdefinedname();
            }
            return result;
        }

        private bool chkdefinedname()
        {
            try
            {
                bool result = false;
                // If the workbook has no DefinedNames element this is null, and the next line
                // throws into the catch, which reports a null value.
                DefinedNames names =Stu_doc.WorkbookPart.Workbook.DefinedNames;
                DefinedName n = names.GetFirstChild<DefinedName>();
                // Matches by substring, so CellAddress "Total" would pick both "Total" and
                // "TotalTax", giving two matches and the not-found branch.
                IEnumerable<DefinedName> label =
                    ((DefinedNames)Stu_doc.WorkbookPart.Workbook.DefinedNames).Descendants<DefinedName>().Where(
                    d => d.Name.Value.ToString().Contains(CellAddress));

                if (label.ToList().Count == 1)
                {
                    // The inner text of a defined name is its reference formula; any other
                    // PropertyName leaves result false.
                    if (PropertyName.ToLower().Trim() == "innertext")
                    {
                        string val = label.First().InnerText;
                        result= compare(val.Trim(), ObjData.Trim(), true);
                    }
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為找不到名稱";
                    log.WriteLine(errMsg);
                }

                // Set after either branch, so a wrong value, a property other than innertext and a
                // missing name all report the name error.
                if (!result) err = errs[2];
                return result;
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
                // Addresses and answers pair by position: with CellAddress "B2,B3" and ObjData
                // "5,7", B2 must match "5" and B3 "7". Fewer answers than addresses throws into
                // the catch.
                string[] cs = CellAddress.Split(',');
                string[] ksec = ObjData.Split(',');
                int cnt = -1;
                string str = "";
                foreach (string s in cs)
                {
                    cnt++;
                    Cell c = exfunc.GetCell(d, s);
                    string val = "";
                    // CellValue is the stored value, which for a shared-string cell is an index
                    // into the shared string table; any property other than text compares an empty
                    // string.
                    if (PropertyName.ToLower().Trim() == "text")
                    {
                        val = c.CellValue.Text.ToString();
                    }
                    // Mismatches gather with a leading comma, so ",B3,B5" becomes "B3,B5" after
                    // Substring(1) in the message.
                    if (!compare(val.Trim(), ksec[cnt].ToString(), false))
                    { str = str + "," + s; }

                }
                if (str != "")
                {
                    errMsg = lineNum + topic + ObjType + "之" + str.Substring(1) + "比對錯誤";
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
        private bool chkcellformula()
        {
            try
            {
                bool result = true;
                SheetData d = Stu_ws.GetFirstChild<SheetData>();

                string val = "";
                // A colon marks a range, and every cell in it must carry the one formula given in
                // ObjData.
                if (CellAddress.IndexOf(":") > -1)
                {
                    int firstRowNum = exfunc.GetRowIndex(CellAddress.Substring(0, CellAddress.IndexOf(":")));
                    int lastRowNum = exfunc.GetRowIndex(CellAddress.Substring(CellAddress.IndexOf(":")));
                    int fColumn = exfunc.GetColumnNumber(exfunc.GetColumnName(CellAddress.Substring(0, CellAddress.IndexOf(":"))));
                    int lColumn = exfunc.GetColumnNumber(exfunc.GetColumnName(CellAddress.Substring(CellAddress.IndexOf(":"))));
                    // Rows are filtered by index and then cells by column number, so only cells
                    // inside both bounds are compared.
                    IEnumerable<Row> rows = Stu_ws.Descendants<Row>().Where(r => r.RowIndex.Value >= firstRowNum && r.RowIndex.Value <= lastRowNum);
                    string str = "";
                    int visited = 0;
                    foreach (Row r in rows)
                    {
                        foreach (Cell c in r.Elements<Cell>())
                        {
                            int cNum = exfunc.GetColumnNumber(exfunc.GetColumnName(c.CellReference.Value));
                            if (cNum >= fColumn && cNum <= lColumn)
                            {
                                visited++;
                                // A cell without a formula throws here and ends the whole check in
                                // the catch.
                                val = c.CellFormula.Text.Trim();
                                result = compare(val.Trim(), ObjData.Trim(), false);
                                if (!result)
                                { str = str + "," + c.CellReference.Value.ToString(); }
                            }
                        }
                    }
                    // Cells absent from the XML are never visited; a range over rows 2 to 4 and
                    // columns 1 to 2 expects 3 × 2 = 6 visits, and fewer adds the whole range to
                    // the error list.
                    if (visited < (lastRowNum - firstRowNum + 1) * (lColumn - fColumn + 1))
                    { str = str + "," + CellAddress; }
                    if (str != "")
                    {
                        errMsg = lineNum + topic + ObjType + "之" + str.Substring(1) + "比對錯誤";
                        err = errs[0];
                        log.WriteLine(errMsg); return false;
                    }
                    else
                    { return true; }                   
                }
                else
                {
                    Cell c = exfunc.GetCell(d, CellAddress);
                    val = c.CellFormula.Text.Trim();
                    // The single-cell path passes writeErr true, so compare logs the actual and
                    // expected text itself.
                    result = compare(val.Trim(), ObjData.Trim(), true);
                    if (!result) err = errs[0];
                    return result;
                }

                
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
        /// Returns true when s matches a under the mode in Compare; writeErr decides whether a
        /// mismatch is logged, so list checks can log one combined message instead.
        /// </summary>
        private bool compare(string s, string a, bool writeErr)
        {
            bool result = false;
            if (Compare == "1")
            {
                // Ordinal, case-sensitive equality.
                if (s.Equals(a)) result = true;
                else if(writeErr)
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
