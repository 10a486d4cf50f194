/*
 * Scores print setup on a student's workbook from a pipe-separated rule in encodeStr. It covers
 * the print area stored as a defined name, and a worksheet's page margins, centering and odd-page
 * header. Score clears err, parses the positional fields, and routes definedname to
 * chkdefinedname, which reads only the workbook. Pagesetup types go to chkpagesetup after the
 * worksheet is fetched. Both paths end in compare, which supports exact and substring matching.
 */
namespace RalnoVex.excel
{
    using DocumentFormat.OpenXml.Packaging;
    using DocumentFormat.OpenXml.Spreadsheet;
    using System;
    using System.IO;
    using System.Linq;

    internal class PrintSetupScorer
    {
        private string[] _StrScore;
        public StreamWriter log;
        private SpreadsheetDocument Stu_doc;
        private Worksheet Stu_ws;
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
        private string[] errs = new string[] { "列印範圍設定錯誤", "頁首設定錯誤", "找不到物件屬性" };
        private string topic = "第EX602題:";

        public PrintSetupScorer(SpreadsheetDocument s)
        {
            this.Stu_doc = s;
        }
        /// <summary>
        /// Reads one attribute from the worksheet's pageMargins, printOptions or headerFooter
        /// element, chosen by object type and property name. A missing element or attribute throws
        /// on the dereference, and the catch sets the last errs entry. Any mismatch, whichever case
        /// produced it, sets errs[1].
        /// </summary>
        private bool chkpagesetup()
        {
            try
            {
                string v = "";
                switch (this.ObjType.ToLower().Trim())
                {
                    case "pagesetup_margin":
                        {
                            PageMargins rfmg = (this.Stu_ws).GetFirstChild<PageMargins>();
                            if ((this.PropertyName.ToLower().Trim() == "left"))
                            {
                                // Margins are doubles, and ToString uses the current culture: 0.75
                                // prints as 0.75 under a dot-decimal culture but as 0,75 under a
                                // comma-decimal one, and ObjData has to match that form.
                                v = rfmg.Left.Value.ToString();
                            }
                            else if ((this.PropertyName.ToLower().Trim() == "right"))
                            {
                                v = rfmg.Right.Value.ToString();
                            }
                            else if ((this.PropertyName.ToLower().Trim() == "top"))
                            {
                                v = rfmg.Top.Value.ToString();
                            }
                            else if ((this.PropertyName.ToLower().Trim() == "bottom"))
                            {
                                v = rfmg.Bottom.Value.ToString();
                            }
                            else if ((this.PropertyName.ToLower().Trim() == "header"))
                            {
                                v = rfmg.Header.Value.ToString();
                            }
                            break;
                        }
                    case "pagesetup_center":
                        {
                            PrintOptions rfpo = (this.Stu_ws).GetFirstChild<PrintOptions>();
                            if ((this.PropertyName.ToLower().Trim() == "horizontalcentered"))
                            {
                                // Boolean attributes print as True or False, so a mode 1 rule must
                                // expect exactly True or False.
                                v = rfpo.HorizontalCentered.Value.ToString();
                            }
                            else if ((this.PropertyName.ToLower().Trim() == "verticalcentered"))
                            {
                                v = rfpo.VerticalCentered.Value.ToString();
                            }
                            break;
                        }
                    case "pagesetup_oddheader":
                        {
                            HeaderFooter rfhf = (this.Stu_ws).GetFirstChild<HeaderFooter>();
                            if ((this.PropertyName.ToLower().Trim() == "text"))
                            {
                                // The header text keeps its section codes, such as &C, so mode 3's
                                // substring test lets a rule match only the wording.
                                v = (rfhf).OddHeader.Text.ToString();
                            }
                            break;
                        }
                }
                bool returnvalue = this.compare(v.Trim(), this.ObjData.Trim());
                if (!returnvalue)
                {
                    this.err = this.errs[1];
                }
                return returnvalue;
            }
            catch
            {
                this.errMsg = this.lineNum + this.topic + this.ObjType + "." + this.PropertyName + "錯誤，因為空值";
                this.err = this.errs[this.errs.Length - 1];
                this.log.WriteLine(this.errMsg);
                return false;
            }
        }

        /// <summary>
        /// Finds defined names that contain CellAddress as a substring and needs exactly one. When
        /// several sheets define a print area, all of them match and the check fails. A wrong count
        /// writes no log line here; it only sets errs[0].
        /// </summary>
        private bool chkdefinedname()
        {
            try
            {
                bool returnvalue = false;
                DefinedName dn = this.Stu_doc.WorkbookPart.Workbook.DefinedNames.GetFirstChild<DefinedName>();
                var rng = from d in this.Stu_doc.WorkbookPart.Workbook.DefinedNames.Descendants<DefinedName>()
                          where d.Name.Value.ToString().Contains(this.CellAddress)
                          select d;
                if (rng.ToList<DefinedName>().Count == 1)
                {
                    if ((this.PropertyName.ToLower().Trim() == "innertext"))
                    {
                        string v = Enumerable.First<DefinedName>(rng).InnerText;
                        returnvalue = this.compare(v.Trim(), this.ObjData.Trim());
                    }
                }
                if (!returnvalue)
                {
                    this.err = this.errs[0];
                }
                return returnvalue;
            }
            catch
            {
                this.errMsg = this.lineNum + this.topic + this.ObjType + "." + this.PropertyName + "錯誤，因為空值";
                this.err = this.errs[this.errs.Length - 1];
                this.log.WriteLine(this.errMsg);
                return false;
            }
        }

        /// <summary>
        /// Mode 1 is an exact, case-sensitive match. Mode 3 passes when the student's value
        /// contains the expected text, so a header of &amp;CSales Report contains Sales Report.
        /// Other modes fail without logging.
        /// </summary>
        private bool compare(string s, string a)
        {
            bool returnvalue = false;
            if (this.Compare == "1")
            {
                if (s.Equals(a))
                {
                    returnvalue = true;
                }
                else
                {
                    this.errMsg = this.lineNum + this.topic + ObjType + "." + this.PropertyName + "錯誤，因為" + s + "不等於" + a;
                    this.log.WriteLine(this.errMsg);
                }
            }
            else if ((this.Compare == "3"))       //文字字串檢查
            {
                if (s.Contains(a))
                {
                    returnvalue = true;
                }
                else
                {
                    this.errMsg = this.lineNum + this.topic + ObjType + "." + this.PropertyName + "錯誤，因為" + s + "不等於" + a;
                    this.log.WriteLine(this.errMsg);
                }
            }
            return returnvalue;
        }

        public bool Score()
        {
            bool returnvalue = false;
            this._StrScore = this.encodeStr.Split(new char[]
                                                  {
                                                      '|'
                                                  });
            this.lineNum = this._StrScore[0].Trim() + ".";
            this.Compare = this._StrScore[3].Trim();
            this.SheetType = this._StrScore[4].Trim();
            this.SheetName = this._StrScore[5].Trim();
            this.ObjType = this._StrScore[7].Trim();
            this.CellAddress = this._StrScore[6].Trim();
            this.PropertyName = this._StrScore[8].Trim();
            this.ObjData = this._StrScore[9].Trim();
            // Clearing err means a passing check leaves it empty instead of holding a message from
            // an earlier Score call on the same instance.
            this.err = "";
            if (this.ObjType.Trim().ToLower() == "definedname")
            {
                returnvalue = this.chkdefinedname();
            }
            else if ((this.ObjType.Trim().ToLower().StartsWith("pagesetup")))
            {
                // The worksheet is fetched only on this path, since defined names are read at
                // workbook level.
                this.Stu_ws = exfunc.GetStusheet(this.SheetName, this.Stu_doc);
                returnvalue = this.chkpagesetup();
            }
            return returnvalue;
        }
    }
}
