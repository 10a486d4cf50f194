/*
 * Grades one item of a spreadsheet answer from a pipe-delimited rule in encodeStr. Score reads the
 * fields, checks that the worksheet resolves, and sends ObjTypes starting with "pivot" to chkpivot
 * and "cell" to chkcelltext. Both checks hand the read value and ObjData to compare. They report
 * failure through err, errMsg and log, so log must be assigned before Score runs.
 */
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.IO;
using System.Linq;

namespace RalnoVex.excel
{
    class PivotCellScorer
    {
        private SpreadsheetDocument Stu_doc;
        private Worksheet Stu_ws;
        private string[] _StrScore;
        public System.IO.StreamWriter log;
        private string Compare = "", SheetType = "", SheetName = "", PropertyName = "", ObjType = "", CellAddress = "",ObjData="", lineNum="";
        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// The last entry is the fallback for exceptions; errs[0] marks pivot mismatches and
        /// errs[1] cell text mismatches.
        /// </summary>
        string[] errs = {"樞紐分析表設定錯誤","儲存格內容錯誤","找不到物件屬性" };
        private string topic = "第EX501題:";
        public PivotCellScorer(SpreadsheetDocument s)
        {
            Stu_doc = s;

        }
        public Boolean Score()
        {
            Boolean Score = false;


            // Fields 0, 3, 5, 6, 7, 8 and 9 hold line number, compare mode, sheet, address, object
            // type, property and expected value. Fewer than ten fields throws outside any catch.
            _StrScore = this.encodeStr.Split('|');
            this.lineNum = _StrScore[0].Trim() + ".";
            Compare = _StrScore[3].Trim();
            SheetType = _StrScore[4].Trim();
            SheetName = _StrScore[5].Trim();
            ObjType = _StrScore[7].Trim();
            CellAddress = _StrScore[6].Trim();

            PropertyName = _StrScore[8].Trim();
            ObjData = _StrScore[9].Trim();
            Stu_ws = exfunc.GetStusheet(SheetName, Stu_doc);
            if (Stu_ws == null)
            {
                //如果沒有該工作表
                this.errMsg = lineNum + topic + ObjType+"."+PropertyName + "錯誤，因為找不到工作表";
                // This literal equals the last errs entry. err is never cleared by Score, so a
                // reused instance keeps an earlier category on success.
                this.err = "找不到物件屬性";
               
                log.WriteLine(errMsg);
                return false;
            }
            if (this.ObjType.Trim().ToLower().StartsWith ("pivot"))
            {
                Score = chkpivot();
            }else if (ObjType.Trim().ToLower() == "cell")
            {

                Score = chkcelltext();
            }
          
            // An ObjType matching neither branch returns false with no message.
            return Score;
        }

        private bool chkpivot()
        {
            try
            {
                var row = from rows in Stu_doc.WorkbookPart.Workbook.Sheets.Descendants<Sheet>() where (string)rows.Name == SheetName select rows;
               
                // Grades only the first pivot table on the named sheet, reached by following the
                // sheet entry's relationship id; a sheet with none throws into the catch.
                PivotTablePart pp = ((WorksheetPart)Stu_doc.WorkbookPart.GetPartById(row.First().Id)).PivotTableParts.First();
                string data = "";
                // An ObjType and PropertyName pair not listed leaves data empty for the
                // comparison.
                switch (this.ObjType.ToLower().Trim())
                {
                    case "pivot_chdef_src":
                        if (this.PropertyName.ToLower().Trim() == "type")
                        {
                            data = pp.PivotTableCacheDefinitionPart.PivotCacheDefinition.CacheSource.Type.Value.ToString();
                        }
                        break;
                    case "pivot_chdef_src_w":
                        if (this.PropertyName.ToLower().Trim() == "reference")
                        {
                            data = pp.PivotTableCacheDefinitionPart.PivotCacheDefinition.CacheSource.WorksheetSource.Reference.Value.ToString();

                        }
                        else if (this.PropertyName.ToLower().Trim() == "sheet")
                        {
                            data = pp.PivotTableCacheDefinitionPart.PivotCacheDefinition.CacheSource.WorksheetSource.Sheet.Value.ToString();

                        }
                        break;
                    case "pivot_chdef_fd":
                        if (this.PropertyName.ToLower().Trim() == "name")
                        {
                            // For these cases the position comes from an eleventh field,
                            // _StrScore[10], not CellAddress; a rule without it throws into the
                            // catch. With "1", the second cache field's name is compared.
                            data = ((CacheField)pp.PivotTableCacheDefinitionPart.PivotCacheDefinition.CacheFields.ElementAt(Convert.ToInt32(_StrScore[10].Trim()))).Name.Value.ToString();

                        }
                        break;
                    case "pivot_def_rf":
                        if (this.PropertyName.ToLower().Trim() == "index")
                        {
                            // Reads the Index attribute of the row field at the zero-based
                            // position in _StrScore[10], naming which cache field that row uses.
                            data = ((Field)pp.PivotTableDefinition.RowFields.ElementAt(Convert.ToInt32(_StrScore[10].Trim()))).Index.ToString();

                        }
                        break;
                }

                // Case-sensitive comparison; on mismatch compare has already logged both values.
                Boolean score = compare(data.Trim(), this.ObjData.Trim(), true);
                if(score==false)
                {
                    this.err = errs[0];
                }
                return score;
            }
            catch
            {
                this.errMsg = lineNum + topic + ObjType + "." + PropertyName+ "錯誤，因為空值";
                this.err = errs[errs.Length-1];
                
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// CellAddress and ObjData are comma-separated lists paired by position: "B3,C3" with
        /// "East,West" checks B3 against East and C3 against West.
        /// </summary>
        private bool chkcelltext()
        {
            try
            {
                SheetData sd = Stu_ws.GetFirstChild<SheetData>();
                string[] cellAddress = this.CellAddress.Split(',');
                string[] cellData = this.ObjData.Split(',');
                int index = -1;
                // Local collector of failing addresses; it shadows the err field.
                string err = "";
                foreach (string a in cellAddress)
                {
                    index++;
                    Cell c = exfunc.GetCell(sd, a);
                    string cellText = "";
                    if (this.PropertyName.ToLower().Trim() == "text")
                    {
                        cellText = c.CellValue.Text.ToString();
                    }
                    else if (this.PropertyName.ToLower().Trim() == "textvalue")
                    {
                        string i = c.CellValue.Text.ToString();
                        // textvalue treats the stored value as a zero-based shared string index
                        // and compares that item's text.
                        cellText = ((SharedStringItem)Stu_doc.WorkbookPart.SharedStringTablePart.SharedStringTable.ElementAt(Convert.ToInt32(i))).Text.Text.ToString();
                    }

                    // Missing expected entries throw into the catch. writeErr is false, so
                    // failures are gathered instead of logged one by one.
                    if (!compare(cellText.Trim(), cellData[index].ToString(), false))
                    {
                        err = err + "," + a;
                    }
                }
                if (err != "")
                {
                    // Substring(1) strips the first comma, so ",B3,C3" becomes "B3,C3".
                    errMsg = lineNum + topic + ObjType + "之" + err.Substring(1) + PropertyName + "比對錯誤";
                    this.err = errs[1];
                    log.WriteLine(errMsg);
                    return false;
                }
                else
                {
                    return true;
                }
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
        /// Only mode "1" can return true; other modes return false silently.
        /// </summary>
        private Boolean compare(string s, string a,bool writeErr)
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
                    if(writeErr)
                    { 
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                    }
                }
            }
            return compare;
        }

    }
}
