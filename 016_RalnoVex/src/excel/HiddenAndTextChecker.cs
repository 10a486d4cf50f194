/*
 * Grades one encoded answer line against a student workbook. Score splits encodeStr on '|' into
 * instance fields, looks up the named worksheet and sends the object type to either the
 * column-hidden check or the cell-text check. Both checks read that shared state and report in
 * three ways: the bool result, a short category in err, and lines written to log, with errMsg
 * holding the last logged message. log and encodeStr must be assigned before Score, because Score
 * parses encodeStr first and failure paths write to log. Every pass goes through compare, which
 * only succeeds in exact-match mode "1".
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Windows.Forms;

using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Spire.Pdf;
using RalnoVex.excel;

namespace RalnoVex.excel
{
    /// <summary>
    /// 欄位隱藏與儲存格文字
    /// </summary>
    class HiddenAndTextChecker
    {
        SpreadsheetDocument Stu_doc;            //Excel文件
        Worksheet Stu_ws;                       //工作表
        string[] _StrScore;                     //分割答案
        string Compare = "";                    //比對是否要完全符合
        string SheetType = "";                  //工作表類型
        string SheetName = "";                  //工作表名稱
        string PropertyName = "";               //標題名稱
        string ObjType = "";                    //物件類型
        string CellAddress = "";                //物件所在位置
        string ObjData = "";                    //物件內容
        string lineNum = "";                    //題號
        public StreamWriter log;                //建立錯誤訊息檔
        public string encodeStr = "";           //編碼後的字串
        public string errMsg = "";              //錯誤訊息
        public string err = "";                 //錯誤提示
        /// <summary>
        /// The catch blocks pick the last entry through errs.Length - 1, so any new category must
        /// be inserted before it.
        /// </summary>
        string[] errs = { "隱藏設定錯誤", "儲存格內容錯誤", "找不到物件屬性" };
        string topic = "第EX201題:";             //題目名稱

        public HiddenAndTextChecker(SpreadsheetDocument s)
        {
            Stu_doc = s;
        }

        /// <summary>
        /// 欄位隱藏與儲存格文字
        /// </summary>
        /// <returns>回傳比對結果是否正確</returns>
        public bool Score()
        {
            bool anw = false;

            // Fields by position: 0 question number, 3 compare mode, 4 sheet type, 5 sheet name, 6
            // cell address, 7 object type, 8 property name, 9 expected data; fields 1 and 2 are
            // not read. At least ten fields are required, since a shorter string throws here,
            // outside any catch.
            _StrScore = encodeStr.Split('|');
            lineNum = _StrScore[0].Trim() + ".";                        //題號
            Compare = _StrScore[3].Trim();                              //全部比對
            SheetType = _StrScore[4].Trim();                            //工作表類型
            SheetName = _StrScore[5].Trim();                            //工作表名稱
            ObjType = _StrScore[7].Trim();                              //物件類型
            CellAddress = _StrScore[6].Trim();                          //物件所在位置
            PropertyName = _StrScore[8].Trim();                         //標題名稱
            ObjData = _StrScore[9].Trim();                              //物件內容            
            // Resolved before dispatch because both checks read Stu_ws.
            Stu_ws = exfunc.GetStusheet(SheetName, Stu_doc);            //工作表
            // Cleared on each call because the checks only set err on failure, so a passing call
            // must not keep an earlier category.
            err = "";
            
            // An object type that matches neither branch leaves anw false, with nothing logged and
            // err empty.
            if (ObjType.Trim().ToLower() == "column_hidden")            //欄位
            {
                anw = chkcolumnhidden();
            }

            if (ObjType.Trim().ToLower() == "cell")                     //儲存格
            {
                anw = chkcelltext();
            }

            return anw;
        }

        /// <summary>
        /// 欄位是否隱藏
        /// </summary>
        /// <returns>回傳比對結果是否正確</returns>
        private bool chkcolumnhidden()
        {
            bool bl = false;//bl為函數最後return值
            try
            {
                // Here CellAddress holds a column number, not an A1 reference, and only a <col>
                // entry whose Min equals it matches. For example, "3" finds an entry with Min=3
                // but not a range that starts at 2. A sheet without a Columns element, with no
                // matching entry or with a non-numeric address throws into the catch.
                Column c = (from s in ((Columns)Stu_ws.GetFirstChild<Columns>()).Elements<Column>()
                    where s.Min == Convert.ToInt32(CellAddress.ToString())
                        select s).First();     //指定的欄位

                // Expected data "null" means the column must carry no Hidden attribute at all, so
                // a present attribute fails even when its value is false.
                if (PropertyName.ToLower().Trim() == "hidden" && ObjData.ToLower().Trim() == "null")
                {
                    if (c.Hidden != null)
                    {
                        log.WriteLine(lineNum + topic + ObjType + "." + PropertyName + "錯誤，因欄位隱藏錯誤");
                        err = errs[0];
                        bl = false;
                    }else
                    {
                        bl = true;
                    }
                }
                else if (PropertyName.ToLower().Trim() == "value")
                {
                    // Hidden is read without a null check, so a column without the attribute lands
                    // in the catch. The bool prints as "True" or "False", and compare is
                    // case-sensitive, so ObjData must use that exact form.
                    bool cellHidden = c.Hidden.Value;
                    string sc = cellHidden.ToString();
                    bl = compare(sc.Trim(), ObjData.Trim(), true);                                   //比較隱藏設定                    
                    if (!bl)
                    {
                        err = errs[0];
                    }

                }
                // Any other property name arrives here with bl false, err still empty and nothing
                // logged.
                return bl;
            }
            catch
            {
                // Reached by any exception above, with the last errs entry as the category.
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
            
        }


        /// <summary>
        /// 讀取 Excel 儲存格的文字，將當列的值表示於儲存格文字後方
        /// </summary>
        /// <returns>比對結果是否相同</returns>
        private bool chkcelltext()
        {
            //參考資料 https://msdn.microsoft.com/zh-tw/library/office/hh298524.aspx       
            try
            {
                // Only a range such as "A2:A10" is handled; a single address returns false at
                // once, without logging or setting err.
                if (CellAddress.IndexOf(":") > -1)
                {
                    // The start part is the text before the colon, while the end part is taken
                    // from the colon onward and passed unchanged to the same helpers.
                    int firstRowNum = exfunc.GetRowIndex(CellAddress.Substring(0, CellAddress.IndexOf(":")));
                    int lastRowNum = exfunc.GetRowIndex(CellAddress.Substring(CellAddress.IndexOf(":")));
                    string firstColName = exfunc.GetColumnName(CellAddress.Substring(0, CellAddress.IndexOf(":")));
                    string lastColName = exfunc.GetColumnName(CellAddress.Substring(CellAddress.IndexOf(":")));
                    int firstColNumber = exfunc.GetColumnNumber(firstColName);
                    int lastColNumber = exfunc.GetColumnNumber(lastColName);


                    // Iterate through the rows
                    IEnumerable<Row> rows =
                        from r in Stu_ws.Descendants<Row>()
                        where r.RowIndex.Value >= firstRowNum && r.RowIndex.Value <= lastRowNum
                        select r;
                    // Collects failing references as ",A3,A7", and Substring(1) later drops the
                    // leading comma.
                    string allerr = "";

                    foreach (Row r in rows)
                    {
                        // Iterate through the cells of the row.
                        foreach (Cell c in r.Elements<Cell>())
                        {
                            // Only cells whose reference starts with "A" are checked, which also
                            // includes columns such as AA, and only when the rule is text with
                            // data "[rownumber-1]". Any other rule inspects nothing and the method
                            // returns true. Example: A5 must read "4" and A1 must read "0".
                            if (c.CellReference.Value.ToString().StartsWith("A") && PropertyName.ToLower().Trim() == "text" && ObjData.ToLower().Trim() == "[rownumber-1]")
                            {
                                string cellText = c.InnerText.Trim();                                   //儲存格的文字內容
                                // writeErr is false, so mismatches are not logged one by one; they
                                // are gathered into a single message below.
                                if (!compare(cellText.Trim(), (r.RowIndex - 1).ToString(), false))       //比較儲存格值
                                {
                                    allerr = allerr + "," + c.CellReference.Value.ToString();
                                }
                            }

                        }
                    }

                    if (allerr != "")
                    {
                        errMsg = lineNum + topic + ObjType + "之" + allerr.Substring(1) + "比對錯誤";
                        err = errs[1];
                        log.WriteLine(errMsg);
                        return false;
                    }
                    else
                    {
                        return true;
                    }
                }
                else
                {
                    return false;
                }
                
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// 判斷是否完全符合
        /// </summary>
        /// <param name="s">細胞字串</param>
        /// <param name="a">答案字串</param>
        /// <param name="writeErr">寫入錯誤訊息</param>
        /// <returns>比對結果</returns>
        private bool compare(string s, string a, bool writeErr)
        {
            bool ans = false;
            // Only mode "1" can return true: the strings must be equal by ordinal, case-sensitive
            // comparison, and any other mode makes every check fail. With writeErr set, a mismatch
            // logs both values.
            if (Compare == "1")
            {
                if (s == a)
                {
                    ans = true;
                }
                else
                {
                    if (writeErr)
                    {
                        errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                        log.WriteLine(errMsg);
                    }
                }
            }
            return ans;
        }
    }
}
