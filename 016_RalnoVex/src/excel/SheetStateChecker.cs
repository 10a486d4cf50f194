/*
 * Grades sheet-level and cell-level settings of a student workbook against one encoded answer
 * line: cell text, sheet protection flags, a sheet's position in the workbook, and the
 * hidden-formula protection of cells. Score splits encodeStr on '|' into instance fields, resolves
 * the worksheet by name and stops early when none is found, then dispatches on the object type.
 * Each check reads those fields, turns the value it finds into a string and passes it through
 * compare, reporting through the bool result, err and log. log and encodeStr must be set before
 * Score.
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
    /// 鎖定和隱藏公式
    /// </summary>
    class SheetStateChecker
    {
        SpreadsheetDocument Stu_doc;//Excel文件
        Worksheet Stu_ws;           //工作表
        string[] _StrScore;         //分割答案
        string Compare = "";        //比對是否要完全符合
        string SheetType = "";      //工作表類型
        string SheetName = "";      //工作表名稱
        string PropertyName = "";   //標題名稱
        string ObjType = "";        //物件類型
        string CellAddress = "";    //物件所在位置
        string ObjData = "";        //物件內容
        string lineNum = "";                    //題號
        public StreamWriter log;                //建立錯誤訊息檔
        public string encodeStr = "";           //編碼後的字串
        public string errMsg = "";              //錯誤訊息
        public string err = "";                 //錯誤提示
        /// <summary>
        /// Most catch blocks take the last entry through errs.Length - 1, but the hidden-cell
        /// check's catch uses entry 1.
        /// </summary>
        string[] errs = { "保護工作表設定錯誤", "儲存格隱藏設定錯誤", "找不到物件屬性" };
        string topic = "第EX202題:";             //題目名稱

        public SheetStateChecker(SpreadsheetDocument s)
        {
            Stu_doc = s;
        }

        /// <summary>
        /// 鎖定和隱藏公式
        /// </summary>
        /// <returns>回傳比對結果是否正確</returns>
        public bool Score()
        {
            bool anw = false;

            // Positional layout: 0 question number, 3 compare mode, 5 sheet name, 6 cell list or
            // sheet position, 7 object type, 8 property, 9 expected data. Nine fields are enough
            // here; with only nine, ObjData keeps the value from an earlier call on this instance,
            // or stays empty.
            _StrScore = encodeStr.Split('|');
            lineNum = _StrScore[0].Trim() + ".";                        //題號
            Compare = _StrScore[3].Trim();                              //全部比對
            SheetType = _StrScore[4].Trim();                            //工作表類型
            SheetName = _StrScore[5].Trim();                            //工作表名稱
            ObjType = _StrScore[7].Trim();                              //物件類型
            CellAddress = _StrScore[6].Trim();                          //物件所在位置
            PropertyName = _StrScore[8].Trim();                         //標題名稱
            if (_StrScore.Length >= 10)
            {
                ObjData = _StrScore[9].Trim();                          //物件內容
            }
            
            Stu_ws = exfunc.GetStusheet(SheetName, Stu_doc);            //工作表
            err = "";

            // A missing sheet is reported with its own message, and err gets literal text instead
            // of an errs entry.
            if (Stu_ws == null)
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為找不到工作表";
                log.WriteLine(errMsg);
                err = "因為找不到工作表";
                return false;
            }

            // Unknown object types fall to default and return false, with err empty and nothing
            // logged.
            switch (ObjType.Trim().ToLower())
            {
                case "cell":                                            //儲存格內容
                    anw = chkcelltext();
                    break;
                case "sheetprotect":                                    //工作表保護
                    anw = chksheetprotect();
                    break;
                case "sheet_position":                                  //活頁簿工作表編號
                    anw = chksheetposition();
                    break;
                case "cell_hidden":
                    anw = chkcellhidden();
                    break;
                default:
                    break;
            }
            return anw;
        }

        /// <summary>
        /// 鎖定和隱藏公式
        /// </summary>
        /// <returns>回傳比對結果是否正確</returns>
        private bool chkcellhidden()
        {
            try
            {
                SheetData sd = Stu_ws.GetFirstChild<SheetData>();
                string[] cus = CellAddress.Split(',');   //位置
                string allerr = "";
                // Loaded once before the loop, so each cell can index the list directly by its
                // style index.
                List<CellFormat> cfs = Stu_doc.WorkbookPart.WorkbookStylesPart.Stylesheet.CellFormats.Elements<CellFormat>().ToList();

                // A style index past the end of the list throws into the catch and ends the loop.
                foreach (string cu in cus)
                {
                    //讀取儲存格
                    Cell c = exfunc.GetCell(sd, cu);

                    //讀取格式
                    CellFormat celfm = cfs[c.StyleIndex != null ? Convert.ToInt32(c.StyleIndex.Value) : 0];
                    // A cell without StyleIndex uses format 0. The cell counts as hidden only when
                    // its format has a Protection element with Hidden set to true, and any missing
                    // part means not hidden. The resulting string is "True" or "False", and
                    // ObjData must match that case.
                    bool hide = celfm.Protection != null && celfm.Protection.Hidden != null && celfm.Protection.Hidden.Value;
                    if (!compare(hide.ToString(), ObjData.Trim(), false))
                    {
                        allerr = allerr + "," + cu;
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
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                // Unlike the other catches, this one reports the hidden-setting category rather
                // than the not-found category.
                err = errs[1];
                log.WriteLine(errMsg);
                return false;
            }
            
        }

        /// <summary>
        /// 判斷活頁簿工作表編號
        /// </summary>
        /// <returns>比對結果是否相同</returns>
        private bool chksheetposition()
        {
            try
            {
                bool ans = false;
                // Sheets are taken in workbook order, and the zero-based position is compared with
                // the cell-address field. Example: sheets "Data" and "Summary" with SheetName
                // "Summary" give i = 1, so CellAddress must be "1".
                var sheets1 = Stu_doc.WorkbookPart.Workbook.Sheets.Elements<Sheet>().ToList();
                for (int i = 0; i < sheets1.Count(); i++) //逐一比對工作表名稱
                {
                    if (sheets1[i].Name == SheetName)
                    {
                        ans = compare(i.ToString(), CellAddress.Trim(), true);
                        // Stops at the first sheet with this name; if no sheet matches, ans stays
                        // false and nothing is logged.
                        break;
                    }
                }

                if (!ans)
                {
                    err = errs[0];
                }

                return ans;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length-1];
                log.WriteLine(errMsg);
                return false;
            }

        }
        

        /// <summary>
        /// 判斷工作表保護
        /// </summary>
        /// <returns>比對結果是否相同</returns>
        private bool chksheetprotect()
        {
            try
            {
                // A sheet without a SheetProtection element gives null here, and each case below
                // then yields "False" instead of throwing.
                SheetProtection SP = Stu_ws.GetFirstChild<SheetProtection>();//可以鎖定、取消鎖定
                string str = "";
                switch (PropertyName.ToLower().Trim())
                {
                    case "sheet":                                   //鎖定工作表
                        // An absent attribute also counts as false, so protection has to be
                        // explicitly enabled to give "True".
                        bool sheet = SP != null && SP.Sheet != null && SP.Sheet.Value;
                        str = sheet.ToString();
                        break;
                    case "objects":                                 //鎖定物件
                        bool obj = SP != null && SP.Objects != null && SP.Objects.Value;
                        str = obj.ToString();
                        break;
                    case "scenarios":                               //鎖定方案
                        bool sn = SP != null && SP.Scenarios != null && SP.Scenarios.Value;
                        str = sn.ToString();
                        break;
                }

                // An unknown property name leaves str empty, and that empty string is compared;
                // with writeErr true, a mismatch logs both values.
                bool anw = compare(str.Trim(), ObjData.Trim(), true);
                if (!anw)
                {
                    err = errs[0];
                }
                return anw;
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
        /// 讀取 cell 儲存格的文字
        /// </summary>
        /// <returns>比對結果是否相同</returns>
        private bool chkcelltext()
        {
            //參考資料 https://msdn.microsoft.com/zh-tw/library/office/hh298524.aspx

            //cell 中的文字是存在【SharedStringTablePart】中，
            //【SharedStringTablePart】又是【Workbook】的子步驟，
            //原本要取得【SharedStringTablePart】需要先依序取得【Workbook】->【SharedStringTablePart】，
            //但是，【SharedStringTablePart】有提供 WorkbookPart 的屬性讓我們直接呼叫，故我們直接列呼叫此屬性。
            try
            {
                SheetData sd = Stu_ws.GetFirstChild<SheetData>();
                // Addresses and expected values are paired by position: the i-th cell in
                // CellAddress is checked against the i-th entry in ObjData. For example, "B2,B3"
                // with "Apple,Pear" checks B2 for Apple. Fewer values than cells throws into the
                // catch, and entries are not trimmed one by one, so a space after a comma becomes
                // part of the expected text.
                string[] cus = CellAddress.Split(',');   //位置
                string[] strs = ObjData.Split(',');      //內容
                int i = -1;
                string allerr = "";

                foreach (string cu in cus)
                {
                    i++;
                    Cell xCell = exfunc.GetCell(sd, cu);
                    string cellText = "";
                    switch (PropertyName.ToLower().Trim())
                    {
                        case "text":
                            // text compares the raw stored value, which for a shared-string cell
                            // is its index rather than the displayed words; a cell without a
                            // CellValue throws into the catch.
                            cellText = xCell.CellValue.Text.ToString();             //取出儲存格中的值
                            break;
                        case "textvalue":
                            string si = xCell.CellValue.Text.ToString();           //取出儲存格中的值
                            // textvalue treats the stored value as a zero-based position in the
                            // shared string table.
                            var key = Stu_doc.WorkbookPart.SharedStringTablePart.SharedStringTable.ElementAt(Convert.ToInt32(si));
                            // Reads only the item's direct Text element; an item built from
                            // formatted runs has none and throws into the catch.
                            cellText = ((SharedStringItem)key).Text.Text.ToString();
                            break;
                    }
                    // An unknown property leaves cellText empty for the comparison, and mismatches
                    // are gathered and logged together below.
                    if (!compare(cellText.Trim(), strs[i].ToString(), false))       //比較儲存格值
                    {
                        allerr = allerr + "," + cu;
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
            // Only mode "1" can return true, using ordinal, case-sensitive equality; any other
            // mode fails every check.
            if (Compare == "1")
            {
                if (s.Equals(a))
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
