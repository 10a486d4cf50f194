/*
 * Grades one cell of a workbook against a '|'-separated rule that is assigned to encodeStr before
 * Score is called. Score parses the rule into fields, finds the named worksheet through exfunc,
 * and sends the work to a formula check or a displayed-text check. Both checks read one value from
 * the cell and pass it to compare, which uses the rule's mode field to decide between an exact
 * match and a '^'-separated list of alternatives. On failure the checks set err to an entry of
 * errs and write a line to log, so log must be open before scoring.
 */
using System;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System.IO;

namespace RalnoVex.excel
{
    internal class CellScorer
    {
        private SpreadsheetDocument Stu_doc;

        //解析字串
        private string Compare = "";
        private string SheetType = "";
        private string SheetName = "";
        private string PropertyName = "";
        private string ObjType = "";
        private string CellAddress = "";
        private string ObjData = "";
        private string lineNum = "";
        /// <summary>
        /// Fields of the split rule that are read here: 0 line label, 3 compare mode, 4 sheet type,
        /// 5 sheet name, 6 cell address, 7 object type, 8 property, 9 expected value.
        /// </summary>
        private string[] _StrScore;
        //除錯訊息
        public string encodeStr = "", errMsg = "", err = "";
        public StreamWriter log;
        private Worksheet Stu_ws;
        private string[] errs = new string[] {"儲存格公式設定錯誤","儲存格內容錯誤","找不到物件屬性"};
        private string topic = "第EX401題:";
        public CellScorer(SpreadsheetDocument s)
        {
            Stu_doc = s;
        }

        public Boolean Score()
        {
            Boolean Falg = false;
            
            // The rule needs at least ten fields. This parsing sits outside any try, so a shorter
            // rule throws IndexOutOfRangeException out of Score.
            _StrScore = encodeStr.Split('|');
            lineNum = _StrScore[0].Trim() + ".";
            Compare = _StrScore[3].Trim();
            SheetType = _StrScore[4].Trim();
            SheetName = _StrScore[5].Trim();
            ObjType = _StrScore[7].Trim();
            CellAddress = _StrScore[6].Trim();
            PropertyName = _StrScore[8].Trim();
            ObjData = _StrScore[9].Trim();


            // No null check is made here; a missing sheet makes Stu_ws null, and the dereference
            // inside the chosen check lands in that check's catch.
            Stu_ws = exfunc.GetStusheet(SheetName, Stu_doc);
            // Any other object type, or a "cell" rule whose property is not "text", returns false
            // without setting err or writing to log.
            if (ObjType.Trim().ToLower() == "cell_formula")
                Falg = chkcellformula();
            else if (ObjType.Trim().ToLower() == "cell" && PropertyName.ToLower().Trim() == "text")
            {
                Falg = chkcelltext();

            }
            return Falg;
        }

        private bool chkcellformula()
        {
            
                try
                {
                    Boolean Flag = false;//回傳值

                    // A missing cell, or a cell with no formula, makes the property read below
                    // throw, and the catch reports it as a null value.
                    Cell c = exfunc.GetCell(Stu_ws.GetFirstChild<SheetData>(),CellAddress);

                    String res = "";


                    // An unrecognised property leaves res empty, so the result depends only on
                    // whether the expected value is also empty.
                    switch (PropertyName.ToLower().Trim())
                    {
                        case "innertext":
                            res = c.CellFormula.Text.Trim();
                            break;
                        case "sharedindex":
                            res = c.CellFormula.SharedIndex.Value.ToString().Trim();
                            break;
                        case "formulatype":
                            res = c.CellFormula.FormulaType.Value.ToString().Trim();
                            break;
                        
                    }
                    Flag = compare(res.Trim(), ObjData.Trim());
                    if (!Flag)
                    {
                        err = errs[1];
                    }
                    return Flag;
                }
                catch
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName +
                             "錯誤，因為空值";
                    err = errs[errs.Length - 1];
                    log.WriteLine(errMsg);
                    return false;
                }

        }
        private bool chkcelltext()
        {
            try
            {
                Boolean Flag = false;//回傳值

                Cell c = exfunc.GetCell(Stu_ws.GetFirstChild<SheetData>(), CellAddress);

                // Only the raw cell value is read, not the cell's formula, so a formula cell is
                // graded on its cached result.
                String innertext = c.CellValue.Text.ToString();
                // For shared strings the stored value is an index into the workbook's table; for
                // example "3" selects the fourth shared item, and that item's InnerText is used.
                if (c.DataType != null && c.DataType.Value == CellValues.SharedString)
                    innertext = Stu_doc.WorkbookPart.SharedStringTablePart.SharedStringTable.ChildElements[int.Parse(innertext)].InnerText;
                Flag = compare(innertext.Trim(), ObjData.Trim());
                if (!Flag)
                {
                    err = errs[0];
                }
                return Flag;

            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private Boolean compare(String s, String a)
        {
            Boolean Flag = false;
            // Mode "1" is an ordinal, case-sensitive equality test. Any mode other than "1" or "2"
            // returns false and logs nothing.
            if (Compare == "1")
            {
                if (s.Equals(a))
                {
                    Flag = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName +
                             "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            else if (Compare == "2")
            {
                // The alternatives come from the ObjData field rather than the parameter a; every
                // caller passes the trimmed ObjData, so the two hold the same value.
                String[] Arr = ObjData.Trim().Split('^');
                if (exfunc.CheckStringExist(s, Arr, true) == false)
                {
                    log.WriteLine(lineNum + topic + ObjType + "." + PropertyName +
                               "錯誤，因比對錯誤");
                    Flag = false;
                }
                else
                {
                    Flag = true;
                }
            }

            return Flag;
        }
    }

}
