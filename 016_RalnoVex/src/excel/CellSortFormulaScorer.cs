/*
 * Scores one check against a student's spreadsheet, driven by a pipe-separated rule in encodeStr.
 * Score splits the rule into fields, fetches the named worksheet through exfunc.GetStusheet, and
 * routes by object type to the sort, cell-value or cell-formula check. Each check reads one value
 * from the OpenXML tree and passes it to compare, which applies the rule's comparison mode. The
 * result comes back as a bool, while err and errMsg hold the failure category and the detail line
 * that is also written to log, so log must be set before Score runs.
 */
namespace RalnoVex.excel
{
    using DocumentFormat.OpenXml;
    using DocumentFormat.OpenXml.Packaging;
    using DocumentFormat.OpenXml.Spreadsheet;
    using System;
    using System.IO;
    using System.Linq;

    internal class CellSortFormulaScorer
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
        /// <summary>
        /// Checks pick an entry from this array by index, and every catch block takes the last
        /// entry, so that entry must stay last when categories are added.
        /// </summary>
        private string[] errs = new string[] { "儲存格公式設定錯誤", "儲存格內容錯誤", "儲存格格式設定錯誤", "找不到物件屬性" };
        private string topic = "第EX504題:";

        public CellSortFormulaScorer(SpreadsheetDocument s)
        {
            this.Stu_doc = s;
        }

        /// <summary>
        /// Compares the formula text of the cell at CellAddress with ObjData. Only the property
        /// name innertext reads the formula; any other name leaves text empty, so the comparison
        /// runs against an empty string. A cell without a formula throws on CellFormula, and the
        /// catch then sets the last errs entry instead of errs[0].
        /// </summary>
        private bool chkcellformula()
        {
            try
            {
                string text = "";
                Cell cell = exfunc.GetCell((this.Stu_ws).GetFirstChild<SheetData>(), this.CellAddress);
                if (((this.PropertyName.ToLower().Trim() == "innertext")))
                {
                    text = cell.CellFormula.Text.Trim();
                }
                bool result = this.compare(text.Trim(), this.ObjData.Trim(), true);
                if (!result)
                {
                    this.err = this.errs[0];
                }
                return result;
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
        /// Reads a sort reference from the worksheet's SortState. cell_sort takes the state's own
        /// ref range, and cell_sort_sc takes the ref of its first sort condition. A sheet with no
        /// SortState throws on the dereference and ends in the catch. A mismatch sets errs[2].
        /// </summary>
        private bool chksort()
        {
            bool result;

            try
            {
                SortState rfsort = this.Stu_ws.GetFirstChild<SortState>();
                string rfvalue = "";
                if (this.ObjType.Trim().ToLower() == "cell_sort")
                {
                    if ((this.PropertyName.Trim().ToLower() == "reference"))
                    {
                        rfvalue = rfsort.Reference.Value.ToString();
                    }
                }
                else if (this.ObjType.Trim().ToLower() == "cell_sort_sc")
                {
                    if ((this.PropertyName.Trim().ToLower() == "reference"))
                    {
                        rfvalue = rfsort.GetFirstChild<SortCondition>().Reference.Value.ToString();
                    }
                }
                bool returnvalue = this.compare(rfvalue.Trim(), this.ObjData.Trim(), true);
                if (!returnvalue)
                {
                    this.err = this.errs[2];
                }
                result = returnvalue;
            }
            catch
            {
                this.errMsg = this.lineNum + this.topic + this.ObjType + "." + this.PropertyName + "錯誤，因為空值";
                this.err = this.errs[this.errs.Length - 1];
                this.log.WriteLine(this.errMsg);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Checks several cells in one rule. CellAddress and ObjData are comma lists matched by
        /// position, so A2,A3 against 10,20 compares A2 with 10 and A3 with 20. Entries are not
        /// trimmed after the split, so a space after a comma becomes part of the expected value. If
        /// ObjData has fewer entries than CellAddress, the indexing throws into the catch.
        /// </summary>
        private bool chkcelltext()
        {
            try
            {
                SheetData sheetdata = this.Stu_ws.GetFirstChild<SheetData>();
                string[] celladd = this.CellAddress.Split(new char[]
                                                              {
                                                                  ','
                                                              });
                string[] comparedata = this.ObjData.Split(new char[]
                                                              {
                                                                  ','
                                                              });
                int i = -1;
                string err = "";
                foreach (string add in celladd)
                {
                    i++;
                    Cell cell = exfunc.GetCell(sheetdata, add);
                    string a = "";
                    if ((this.PropertyName.ToLower().Trim() == "text"))
                    {
                        a = cell.CellValue.Text.ToString();
                    }
                    else if ((this.PropertyName.ToLower().Trim() == "textvalue"))
                    {
                        // For textvalue, the stored value is an index into the shared string
                        // table, so a cell value of 3 selects the fourth item. Text.Text needs an
                        // item with a plain text element; a rich-text item has none and throws
                        // into the catch.
                        string temp = cell.CellValue.Text.ToString();
                        a =
                            ((SharedStringItem)Enumerable.ElementAt<OpenXmlElement>(this.Stu_doc.WorkbookPart.SharedStringTablePart.SharedStringTable,
                                                                 Convert.ToInt32(temp))).Text.Text.ToString();
                    }
                    // Because writeErr is false, mismatches are not logged one at a time; failing
                    // addresses are collected and reported in a single line below.
                    if (!this.compare(a.Trim(), comparedata[i], false))
                    {
                        err = err + "," + add;
                    }
                }
                if (err != "")
                {
                    // The collected list looks like ,A2,A5, so Substring(1) drops its leading
                    // comma.
                    this.errMsg = this.lineNum + this.topic + this.ObjType + "之" + err.Substring(1) + this.PropertyName + "比對錯誤";
                    this.err = this.errs[1];
                    this.log.WriteLine(this.errMsg);
                    return false;
                }
                return true;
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
        /// Mode 1 needs an exact, case-sensitive match. Mode 2 splits the expected value into
        /// alternatives on ^, such as A1:B9^A1:C9, and passes when exfunc.CheckStringExist reports
        /// s among them. Any other mode returns false without logging. When writeErr is true a
        /// failure is logged, but only mode 1 also fills errMsg.
        /// </summary>
        private bool compare(string s, string a, bool writeErr)
        {
            bool returnvalue = false;
            if (this.Compare == "1")
            {
                if (s.Equals(a))
                {
                    returnvalue = true;
                }
                else if (writeErr)
                {
                    this.errMsg = this.lineNum + this.topic + ObjType + "." + this.PropertyName + "錯誤，因為" + s + "不等於" + a;
                    this.log.WriteLine(this.errMsg);
                }
            }
            else if (this.Compare == "2")
            {
                string[] objData = a.Trim().Split(new char[]
                                                           {
                                                               '^'
                                                           });
                if ((exfunc.CheckStringExist(s, objData, true) == false))
                {
                    if (writeErr)
                    {
                        this.log.WriteLine(this.lineNum + this.topic + ObjType + "." + this.PropertyName + "錯誤，因比對錯誤");
                        returnvalue = false;
                    }
                }
                else
                {
                    returnvalue = true;
                }
            }
            return returnvalue;
        }

        /// <summary>
        /// encodeStr fields are read by position: 0 line number, 3 mode, 4 sheet type, 5 sheet
        /// name, 6 cell address, 7 object type, 8 property name, 9 expected data. A rule with fewer
        /// than ten fields throws out of this method, because the indexing sits outside any try.
        /// </summary>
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
            this.Stu_ws = exfunc.GetStusheet(this.SheetName, this.Stu_doc);
            // StartsWith sends both cell_sort and cell_sort_sc to chksort. An object type that
            // matches no branch returns false without logging and without setting err.
            if ((this.ObjType.Trim().ToLower().StartsWith("cell_sort")))
            {
                returnvalue = this.chksort();
            }
            else if ((this.ObjType.Trim().ToLower() == "cell"))
            {
                returnvalue = this.chkcelltext();
            }
            else if ((this.ObjType.Trim().ToLower() == "cell_formula"))
            {
                returnvalue = this.chkcellformula();
            }
            return returnvalue;
        }
    }
}
