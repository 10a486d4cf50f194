/*
 * Grades defined names and data validation rules against a pipe-delimited rule in encodeStr. Score
 * reads the fields and routes "definedname" to chkdefinedname and "cell_validation" to
 * chkcellvalidation. compare accepts an exact match in mode "1" or any of several '^'-separated
 * values in mode "2". Failures set err and usually write errMsg to log.
 */
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.IO;
using System.Linq;

namespace RalnoVex.excel
{
    class ValidationNameScorer
    {
        private SpreadsheetDocument Stu_doc;
        private Worksheet Stu_ws;
        private string[] _StrScore;
        public System.IO.StreamWriter log;
        private string Compare = "", SheetType = "", SheetName = "", PropertyName = "", ObjType = "", CellAddress = "",ObjData="", lineNum="";
        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        string[] errs = { "名稱設定錯誤", "資料驗證設定錯誤", "找不到物件屬性" };
        private string topic = "第EX502題:";
        public ValidationNameScorer(SpreadsheetDocument s)
        {
            Stu_doc = s;

        }
        public Boolean Score()
        {
            Boolean Score = false;


            // A rule with fewer than ten fields throws here, outside any catch.
            _StrScore = this.encodeStr.Split('|');
            this.lineNum = _StrScore[0].Trim() + ".";
            Compare = _StrScore[3].Trim();
            SheetType = _StrScore[4].Trim();
            SheetName = _StrScore[5].Trim();
            ObjType = _StrScore[7].Trim();
            CellAddress = _StrScore[6].Trim();
            PropertyName = _StrScore[8].Trim();
            ObjData = _StrScore[9].Trim();
            this.err = "";


            // Defined names live at workbook level, so only the validation branch looks up a
            // worksheet. Any other ObjType returns false with err empty.
            if (this.ObjType.Trim().ToLower() == "definedname")
            {
                
                Score = chkdefinedname();
               
            }
            else if (this.ObjType.Trim().ToLower() == "cell_validation")
            {
                // A null sheet is not tested here; it makes chkcellvalidation throw and report a
                // missing value.
                Stu_ws = exfunc.GetStusheet(SheetName, Stu_doc);
                Score = chkcellvalidation();
            }
            return Score;
        }
        private bool chkcellvalidation()
        {
            try
            {
                // Matches a validation only when its sqref text equals CellAddress exactly.
                // "A1:A10" does not match a rule covering "A1:A10 C1", and no match makes First
                // throw into the catch.
                var row = from rows in Stu_ws.GetFirstChild<DataValidations>().Descendants<DataValidation>() where (string)rows.SequenceOfReferences.InnerText == CellAddress select rows;
                string find = "";
                if (PropertyName.ToLower().Trim() == "type")
                {
                    find = row.First().Type.Value.ToString();
                }
                else if (PropertyName.ToLower().Trim() == "formula1")
                {
                    find = row.First().Formula1.InnerText;
                }
                Boolean score = compare(find.Trim(), this.ObjData.Trim());
                if (score == false)
                {
                    this.err = errs[1];
                }
                return score;
            }
            catch
            {
                this.errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                this.err = errs[errs.Length - 1];
                
                log.WriteLine(errMsg);
                return false;
            }
        }
        private bool chkdefinedname()
        {
            try
            {
                Boolean find = false;
                // Name matching is a substring test, and exactly one hit is required. CellAddress
                // "Price" fails if both "Price" and "PriceList" exist.
                var row = from rows in Stu_doc.WorkbookPart.Workbook.DefinedNames.Descendants<DefinedName>() where rows.Name.Value.ToString().Contains(CellAddress) select rows;
                // Too many hits, no hit or another PropertyName leaves find false, giving errs[0]
                // with no log line.
                if (row.ToList().Count == 1 && PropertyName.ToLower().Trim() == "innertext")
                {
                    string dn_s = row.First().InnerText;
                    find = compare(dn_s.Trim(), ObjData.Trim());
                }
                if (find == false)
                {
                    this.err = errs[0];
                }
                return find;
            }
            catch
            {
                this.errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                this.err = errs[errs.Length - 1];
               
                log.WriteLine(errMsg);
                return false;
            }
        }
        /// <summary>
        /// Mode "1" needs case-sensitive equality and logs both values on mismatch.
        /// </summary>
        private Boolean compare(string s, string a)
        {
            Boolean compare = false;
            if (Compare == "1")
            {
                if (s.Equals(a))
                {
                    compare = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            else if (Compare == "2")
            {
                // Mode "2" ignores a and takes the alternatives from ObjData, so "list^List"
                // allows either; the test is delegated to exfunc.CheckStringExist.
                string[] tmp = ObjData.Trim().Split('^');
                
                if (!exfunc.CheckStringExist(s, tmp, true))
                {
                    log.WriteLine(lineNum + topic + ObjType + "." + PropertyName + "錯誤，因比對錯誤");
                    compare = false;
                }
                else
                {
                    compare = true;
                }

            }

            return compare;
        }


    }
}
