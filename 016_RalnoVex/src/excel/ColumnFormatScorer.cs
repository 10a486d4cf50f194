/*
 * Grades one answer-key line against a student workbook for column widths and cell number formats.
 * Score splits the pipe-delimited encodeStr into fields, looks up the sheet, and dispatches on the
 * object type to chkcolumnwidth or chknumberformat. Both read actual values from the OpenXML parts
 * and test each one with compare. A result comes back as a bool, while a failure leaves a label in
 * err and a line written to log through errMsg. encodeStr and log must be set before Score is
 * called, and every call overwrites the parsed fields.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Packaging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

namespace RalnoVex.excel
{
    public class ColumnFormatScorer
    {
        private SpreadsheetDocument Stu_doc; //32
        private Worksheet Stu_ws; //32
        /// <summary>
        /// Holds the fields of the most recent encodeStr; Score fills the named fields below from
        /// fixed positions in it.
        /// </summary>
        private string[] _StrScore; //32
        public StreamWriter log ;
        private string Compare = ""; //32
        private string SheetType = ""; //32 物件所在的SHEET
        private string SheetName = ""; //32
        private string PropertyName = ""; //32
        private string ObjType = ""; //32
        private string CellAddress = ""; //32
        private string ObjData = ""; //32
        private string lineNum = ""; //32
        /// <summary>
        /// Tolerance for the numeric comparison in mode "3", taken untrimmed from an optional
        /// eleventh field; it stays empty when the line has only ten fields.
        /// </summary>
        private string buffer = ""; //32
        public string encodeStr = ""; //32
        public string errMsg = "";  //32
        public string err = "";  //32
        /// <summary>
        /// Failure labels copied into err: index 0 for width failures, 1 for format failures, and
        /// the last one whenever a check catches an exception.
        /// </summary>
        private string[] errs = new string[] { "欄寬設定錯誤", "儲存格格式設定錯誤", "找不到物件屬性" };
        private string topic = "第EX101題:";
        //建構子
        public ColumnFormatScorer(SpreadsheetDocument s) { Stu_doc = s; }
        //比對主程式
        public bool Score()
        {
            bool tmpscore = false; //32
            // Field positions are 0 line number, 3 comparison mode, 4 sheet type, 5 sheet name, 6
            // cell address or column range, 7 object type, 8 property name and 9 expected value. A
            // line with fewer than ten fields throws IndexOutOfRangeException here, and Score does
            // not catch it.
            _StrScore = this.encodeStr.Split('|'); //32
            this.lineNum = _StrScore[0].Trim() + "."; //32
            this.Compare = _StrScore[3].Trim(); //32
            this.SheetType = _StrScore[4].Trim(); //32
            this.SheetName = _StrScore[5].Trim(); //32
            this.ObjType = _StrScore[7].Trim(); //32
            this.CellAddress = _StrScore[6].Trim(); //32
            this.PropertyName = _StrScore[8].Trim(); //32 
            this.ObjData = _StrScore[9].Trim();  //32
            if (_StrScore.Length > 10) {this.buffer = _StrScore[10]; }//32 
            Stu_ws = exfunc.GetStusheet(SheetName, Stu_doc); 
            // Clearing err keeps a label from an earlier call from surviving a passing check.
            this.err = "";
            // Other object types, and a column line whose property is not columnwidth, fall
            // through with false and an empty err.
            if (ObjType.Trim().ToLower() == "column")
            {
                //欄寬
                if (PropertyName.ToLower().Trim() == "columnwidth") { tmpscore = chkcolumnwidth(); }
               
            }
            else if (ObjType.Trim().ToLower() == "cell_format")
            {
                //儲存格格式
                tmpscore = chknumberformat();
            }
            return tmpscore;
 
        }
        /// <summary>
        /// Checks every Column element that lies wholly inside the numeric column range in
        /// CellAddress against ObjData. It fails if any one mismatches or if none is found.
        /// </summary>
        private Boolean chkcolumnwidth()
        {
            try
            {
               Boolean flag = false;
               //CellAddress =2-16
                if (CellAddress.IndexOf("-") < 0) CellAddress = CellAddress + "-" + CellAddress;
                if (CellAddress.IndexOf("-") > 0)
                {
                    // Non-numeric bounds make Convert.ToInt32 throw, which lands in the catch
                    // below.
                    int firstColumn = Convert.ToInt32(CellAddress.Substring(0, CellAddress.IndexOf("-")));
                    int lastColumn = Convert.ToInt32(CellAddress.Substring(CellAddress.IndexOf("-") + 1));
                    // Only Column elements fully inside the range are taken. For "2-16", one with
                    // Min 3 and Max 4 is kept, while one with Min 1 and Max 3 is skipped even
                    // though it overlaps.
                    IEnumerable<Column> columns =
                    from r in Stu_ws.Descendants<Column>()
                    where r.Min.Value >= firstColumn && r.Max.Value<=lastColumn
                    select r;
                    // This local shadows the err field and collects the Max index of each failing
                    // column.
                    string err = "";
                    // flag starts true only when some column falls in the range. With none it
                    // stays false, and the errs[0] label is set further down.
                    if (columns.Count()>0)
                    {     flag = true;      }
                    foreach (Column c in columns)
                    {
                        string tmpXml = c.Width.ToString();
                        // flag ends as the last column's result, so the pass or fail decision
                        // rests on the collected list rather than on flag. A Column without Width
                        // throws here and goes to the catch.
                        flag = this.compare(tmpXml.Trim(), ObjData.Trim(), false);
                        if (!flag) { err = err+"," + c.Max.Value.ToString();}
                        
                    }
                    if (err != "") { 
                        // Drops the leading comma: failures in columns with Max 3 and 5 build
                        // ",3,5", which is reported as "3,5".
                        err = err.Substring(1);
                        this.errMsg = this.lineNum + this.topic + this.ObjType + "之" + err + this.PropertyName + "比對錯誤";
                        log.WriteLine(errMsg);
                        this.err = this.errs[0];
                        return false; 
                    }
                }
                
                if (!flag) { this.err = this.errs[0]; }
                return flag;
            }
            catch
            {
                //計算報錯誤原因
                errMsg = this.lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                // Any exception, such as a bad range, a missing Width or an unparsable tolerance
                // in compare, is reported with the last errs label.
                this.err = this.errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
            
        }
        /// <summary>
        /// Checks the number format code of each existing cell in an A1-style range such as "B2:C3"
        /// against ObjData and collects the references that fail.
        /// </summary>
        private Boolean chknumberformat()
        {
            try
            {
                bool flag = false;
                // Any other property returns false without setting err.
                if (PropertyName.ToLower().Trim() == "numberformat")
                {
                    string err="";
                    if (this.CellAddress.IndexOf(":") > -1)
                    {
                        int firstRowNum = exfunc.GetRowIndex(CellAddress.Substring(0, CellAddress.IndexOf(":")));
                        int lastRowNum = exfunc.GetRowIndex(CellAddress.Substring(CellAddress.IndexOf(":")));
                        int firstColumn = exfunc.GetColumnNumber(exfunc.GetColumnName(CellAddress.Substring(0,CellAddress.IndexOf(":"))));
                        int lastColumn = exfunc.GetColumnNumber(exfunc.GetColumnName(CellAddress.Substring(CellAddress.IndexOf(":"))));
                        // Rows are filtered by row index and cells by column number, so "B2:C3"
                        // visits B2, C2, B3 and C3. Cells absent from the sheet XML are never
                        // checked.
                        IEnumerable<Row> rows =
                           from r in Stu_ws.Descendants<Row>()
                           where r.RowIndex.Value >= firstRowNum && r.RowIndex.Value <= lastRowNum
                           select r;
                        foreach (Row rowt in rows)
                        {
                            //查找 column
                            foreach (Cell CellT in rowt.Elements<Cell>())
                            {
                                int colNum=exfunc.GetColumnNumber(exfunc.GetColumnName(CellT.CellReference.Value));
                                if (colNum>=firstColumn && colNum <= lastColumn)
                                {
                                    if (PropertyName.ToLower().Trim() == "numberformat")
                                    {
                                        var stl = Stu_doc.WorkbookPart.WorkbookStylesPart.Stylesheet; //2
                                        // StyleIndex selects the cell's CellFormat by position in
                                        // the stylesheet. A cell without a StyleIndex throws and
                                        // is reported through the catch.
                                        var f = stl.CellFormats.ElementAt((int)CellT.StyleIndex.Value);
                                        // The format code comes from the custom NumberingFormat
                                        // that shares the CellFormat's NumberFormatId. An id with
                                        // no custom entry, such as a built-in format, is compared
                                        // as an empty string.
                                        NumberingFormat nf = stl.NumberingFormats == null ? null : stl.NumberingFormats.Elements<NumberingFormat>().Where(i => i.NumberFormatId.Value == ((CellFormat)f).NumberFormatId.Value).FirstOrDefault();
                                        string nuf = nf == null ? "" : nf.FormatCode.Value;
                                        // writeErr is false, so compare logs nothing here and all
                                        // reporting happens after the scan.
                                        flag = this.compare(nuf.Trim(), ObjData.Trim(), false);
                                        if (!flag)
                                        {
                                            err = err + "," + CellT.CellReference.Value.ToString();
                                        }
                                    }

                                }
                            }//foreach (Cell CellT in rowt)
                        }

                    }//if (this.CellAddress.IndexOf(":") > -1)
                    if (err != "")
                    {
                        // Failing references are joined the same way as in the column check,
                        // giving for example "B2,C3".
                        err = err.Substring(1);
                        this.errMsg = this.lineNum + this.topic + this.ObjType + "之" + err + this.PropertyName + "比對錯誤";
                        log.WriteLine(errMsg);
                        this.err = this.errs[1];
                        return false;
                    }
  
                    return true;
                       
                }
                return flag;
            }
            catch {

                this.errMsg = this.lineNum + this.topic + this.ObjType + "." + this.PropertyName + "錯誤，因為空值";
                this.err = this.errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
            
        }

        /// <summary>
        /// Compares the actual value s with the expected value a according to the Compare mode. Any
        /// mode other than "3", "2" or "4" returns false.
        /// </summary>
        private Boolean compare(string s, string a, Boolean writeErr)
        {
            Boolean flag=false;
                //比對數值
                if (this.Compare == "3")
                {
                    Double score = Convert.ToDouble(s);
                    Double ans = Convert.ToDouble(a);
                    if ((ans > score + Convert.ToDouble(buffer)) || (ans < score - Convert.ToDouble(buffer)))
                    {
                        flag = false;
                        if (writeErr)
                        {
                            this.errMsg = lineNum + this.topic + ObjType + "." + PropertyName + "錯誤，因為" + score.ToString() + "加減緩衝值" + buffer + "小於或大於" + ans.ToString();
                            this.log.WriteLine(errMsg); 
                        }

                    }
                    else { flag = true; }
                }
                else if (this.Compare == "2")
                {
                    //查表
                    string[] tmp = ObjData.Trim().Split('^');
                    // Modes "2" and "4" split ObjData itself, not the a argument, on '^' into
                    // accepted values. They differ only in the last flag given to
                    // exfunc.CheckStringExist.
                    if (!exfunc.CheckStringExist(s, tmp, true))
                    {
                        if (writeErr)
                        {
                            this.log.WriteLine(lineNum + this.topic + ObjType + "." + PropertyName + "錯誤，因比對錯誤");
                            flag = false;
                        }
                    }
                    else { flag = true; }

                }
                else if (this.Compare == "4")
                {
                    if (!exfunc.CheckStringExist(s, ObjData.Trim().Split('^'), false))
                    {
                        if (writeErr)
                        {
                            this.log.WriteLine(lineNum + this.topic + ObjType + "." + PropertyName + "錯誤，因比對錯誤");
                            flag = false;
                        }
                    }
                    else { flag = true; }
                }
            

            return flag;
        }
        
    }
}
