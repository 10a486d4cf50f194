/*
 * Scores pivot-table settings and cell values on a student's worksheet, using a pipe-separated
 * rule in encodeStr. Score parses the positional fields and resolves the worksheet; if the
 * worksheet is null it stops with a logged message. Otherwise, object types starting with pivot go
 * to chkpivot and cell goes to chkcelltext. chkpivot walks from the sheet to its first pivot table
 * part and that part's cache definition to read one setting. Both checks finish in compare and, on
 * failure, set err and write errMsg to log.
 */
namespace RalnoVex.excel
{
    using DocumentFormat.OpenXml;
    using DocumentFormat.OpenXml.Packaging;
    using DocumentFormat.OpenXml.Spreadsheet;
    using System;
    using System.IO;
    using System.Linq;

    internal class PivotTableScorer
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
        /// Checks index this array directly, and the catch blocks take the last entry, so that
        /// entry must stay last.
        /// </summary>
        private string[] errs = new string[] { "樞紐分析表設定錯誤", "儲存格內容錯誤", "找不到物件屬性" };
        private string topic = "第EX505題:";

        public PivotTableScorer(SpreadsheetDocument s)
        {
            this.Stu_doc = s;
        }

        /// <summary>
        /// Compares a comma list of cells with a comma list of expected values, matched by
        /// position. A mismatch list such as ,B4,C4 loses its leading comma before it is logged. A
        /// shorter expected list throws into the catch.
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
                        // The cell holds an index into the shared string table, so a value of 2
                        // reads the third item. A rich-text item has no plain Text element and
                        // throws into the catch.
                        string temp = cell.CellValue.Text.ToString();
                        a =
                            ((SharedStringItem)Enumerable.ElementAt<OpenXmlElement>(this.Stu_doc.WorkbookPart.SharedStringTablePart.SharedStringTable,
                                                                 Convert.ToInt32(temp))).Text.Text.ToString();
                    }
                    if (!this.compare(a.Trim(), comparedata[i], false))
                    {
                        err = err + "," + add;
                    }
                }
                if (err != "")
                {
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

        private bool chkpivot()
        {
            bool returnvalue;
            try
            {
                // Looks the sheet up by name in the workbook's sheet list, because pivot tables
                // belong to the WorksheetPart reached through the sheet's relationship id, not to
                // the Worksheet element. First throws when no sheet has that name or the part
                // holds no pivot table, and only the first pivot table is ever inspected.
                System.Collections.Generic.IEnumerable<Sheet> ss =
                    from s in this.Stu_doc.WorkbookPart.Workbook.Sheets.Descendants<Sheet>()
                    where (string)s.Name == this.SheetName
                    select s;
                PivotTablePart pt = Enumerable.First<PivotTablePart>(((WorksheetPart)this.Stu_doc.WorkbookPart.GetPartById(Enumerable.First<Sheet>(ss).Id)).PivotTableParts);
                if ((pt == null))
                {
                    this.errMsg = this.lineNum + this.topic + this.ObjType + "." + this.PropertyName + "錯誤，因為空值";
                    this.err = this.errs[0];
                    this.log.WriteLine(this.errMsg);
                    return false;
                }
                string rfvalue = "";
                string fld;
                switch (ObjType.ToLower().Trim())
                {
                    // Reads the cache source type, which for a range-based pivot table is
                    // worksheet.
                    case "pivot_chdef_src":
                    {
                        if ((this.PropertyName.ToLower().Trim() == "type"))
                        {
                            rfvalue = pt.PivotTableCacheDefinitionPart.PivotCacheDefinition.CacheSource.Type.Value.ToString();
                        }
                        break;
                    }
                    // For a worksheet source, reads the ref range that feeds the cache, such as
                    // A1:D50.
                    case "pivot_chdef_src_w":
                    {
                        if ((this.PropertyName.ToLower().Trim() == "reference"))
                        {
                            rfvalue =
                                pt
                                    .PivotTableCacheDefinitionPart
                                    .PivotCacheDefinition
                                    .CacheSource
                                    .WorksheetSource
                                    .Reference.Value.ToString();
                        }
                        break;
                    }
                    case "pivot_chdef_src_w_sheet":
                    {
                        if ((this.PropertyName.ToLower().Trim() == "sheet"))
                        {
                            rfvalue =
                                pt
                                    .PivotTableCacheDefinitionPart.PivotCacheDefinition
                                    .CacheSource
                                    .WorksheetSource
                                    .Sheet.Value.ToString();
                        }
                        break;
                    }
                    // CellAddress is reused as a zero-based position in the row fields. The
                    // field's index points into the cache fields, and that cache field's name is
                    // returned: position 1 holding x=3 yields the fourth cache field's name. An
                    // index of -2, which the format uses for the Values field, makes ElementAt
                    // throw into the catch.
                    case "pivot_def_rf_src":
                    {
                        if ((this.PropertyName.ToLower().Trim() == "name"))
                        {
                            fld =
                                ((Field)Enumerable.ElementAt<OpenXmlElement>(pt.PivotTableDefinition.RowFields, Convert.ToInt32(this.CellAddress))).Index.Value.ToString();
                            rfvalue =
                                ((CacheField)Enumerable.ElementAt<OpenXmlElement>(pt.PivotTableCacheDefinitionPart.PivotCacheDefinition.CacheFields, Convert.ToInt32(fld))).Name.Value.ToString();
                        }
                        break;
                    }
                    // Same lookup over the column fields, but this case runs whatever the property
                    // name is.
                    case "pivot_def_ff_src":
                    {
                        fld = ((Field)Enumerable.ElementAt<OpenXmlElement>(pt.PivotTableDefinition.ColumnFields, Convert.ToInt32(this.CellAddress))).Index.Value.ToString();
                        rfvalue =
                            ((CacheField)Enumerable.ElementAt<OpenXmlElement>(pt.PivotTableCacheDefinitionPart.PivotCacheDefinition.CacheFields, Convert.ToInt32(fld))).Name.Value.ToString();
                        break;
                    }
                    // A data field names its source column through its fld attribute, which is
                    // also a cache field index, so fld=2 returns the third cache field's name.
                    case "pivot_def_df_src":
                    {
                        if ((this.PropertyName.ToLower().Trim() == "name"))
                        {
                            fld = ((DataField)Enumerable.ElementAt<OpenXmlElement>(pt.PivotTableDefinition.DataFields, Convert.ToInt32(this.CellAddress))).Field.Value.ToString();
                            rfvalue = ((CacheField)Enumerable.ElementAt<OpenXmlElement>(pt.PivotTableCacheDefinitionPart.PivotCacheDefinition.CacheFields, Convert.ToInt32(fld))).Name.Value.ToString();
                        }
                        break;
                    }
                    // Returns the data field's own caption, such as Sum of Sales, rather than the
                    // source column name.
                    case "pivot_def_df":
                    {
                        if ((this.PropertyName.ToLower().Trim() == "name"))
                        {
                            rfvalue = ((DataField)Enumerable.ElementAt<OpenXmlElement>(pt.PivotTableDefinition.DataFields, Convert.ToInt32(this.CellAddress))).Name.Value.ToString();
                        }
                        break;
                    }
                }
                // An unknown pivot object type or property leaves rfvalue empty, so the comparison
                // runs against an empty string. A mismatch sets errs[0].
                bool returnvalue1 = this.compare(rfvalue.Trim(), this.ObjData.Trim(), true);
                if (!returnvalue1)
                {
                    this.err = this.errs[0];
                }
                returnvalue = returnvalue1;
            }
            catch
            {
                this.errMsg = this.lineNum + this.topic + this.ObjType + "." + this.PropertyName + "錯誤，因為空值";
                this.err = this.errs[this.errs.Length - 1];
                this.log.WriteLine(this.errMsg);
                returnvalue = false;
            }
            return returnvalue;
        }

        /// <summary>
        /// Only mode 1, an exact case-sensitive match, can pass. Passing false for writeErr
        /// suppresses the log line, so chkcelltext can report all bad cells in one message.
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
            return returnvalue;
        }

        /// <summary>
        /// Fields are read by position: 0 line number, 3 mode, 5 sheet name, 6 cell address or
        /// field position, 7 object type, 8 property, 9 expected value. A rule with fewer than ten
        /// fields throws here, outside any catch.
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
            if (this.Stu_ws == null)
            {
                this.errMsg = this.lineNum + this.topic + this.ObjType + "." + this.PropertyName + "錯誤，因為找不到工作表";
                // This err text is assigned directly rather than taken from errs.
                this.err = "因為找不到工作表";
                this.log.WriteLine(this.errMsg);
                return false;
            }
            else if ((this.ObjType.Trim().ToLower().StartsWith("pivot")))
            {
                returnvalue = this.chkpivot();
            }
            else if ((this.ObjType.Trim().ToLower() == "cell"))
            {
                returnvalue = this.chkcelltext();
            }
            return returnvalue;
        }
    }
}
