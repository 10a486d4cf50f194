/*
 * Grades cell merging and cell formatting in a student workbook against one encoded answer line.
 * Score splits encodeStr on '|' into instance fields, looks up the worksheet by name, and sends
 * cell_merge to the merge check and the border, font, fill and alignment types to the format
 * check. The format check follows each cell's style index into the stylesheet's CellFormats, then
 * through that format's border, font and fill ids to their entries, and compares one property per
 * cell. Results come back as the bool, a category in err and messages in log, so log and encodeStr
 * must be set before Score.
 */
using System;
using System.Linq;
using System.IO;
using System.Windows.Forms;

using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using B = DocumentFormat.OpenXml.Spreadsheet;
using Spire.Pdf;
using RalnoVex.excel;

namespace RalnoVex.excel
{
    /// <summary>
    /// 格式化儲存格
    /// </summary>
    class MergeAndFormatChecker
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
        /// The catch blocks use errs.Length - 1, so the last entry must stay the not-found
        /// category; the format check picks entries 1 to 4 according to the object type.
        /// </summary>
        string[] errs = { "合併設定錯誤", "儲存格對齊錯誤", "儲存格外框錯誤", "儲存格字型設定錯誤", "儲存格填滿色彩錯誤", "找不到物件屬性" };
        string topic = "第EX105題:";             //題目名稱

        public MergeAndFormatChecker(SpreadsheetDocument s)
        {
            Stu_doc = s;
        }

        /// <summary>
        /// 格式化儲存格
        /// </summary>
        /// <returns>回傳比對結果是否正確</returns>
        public bool Score()
        {
            bool anw = false;

            // Same positional layout as the other checkers: 0 question number, 3 compare mode, 5
            // sheet name, 6 cell list, 7 object type, 8 property, 9 expected value. Fewer than ten
            // fields throws here, outside any catch.
            _StrScore = encodeStr.Split('|');
            lineNum = _StrScore[0].Trim() + ".";                        //題號
            Compare = _StrScore[3].Trim();                              //全部比對
            SheetType = _StrScore[4].Trim();                            //工作表類型
            SheetName = _StrScore[5].Trim();                            //工作表名稱
            ObjType = _StrScore[7].Trim();                              //物件類型
            CellAddress = _StrScore[6].Trim();                          //物件所在位置
            PropertyName = _StrScore[8].Trim();                         //標題名稱
            ObjData = _StrScore[9].Trim();                              //物件內容
            Stu_ws = exfunc.GetStusheet(SheetName, Stu_doc);            //工作表          
            err = "";

            if (ObjType.Trim().ToLower() == "cell_merge")               //合併儲存格
            {
                anw = chkcellmerge();
            }
            else if (ObjType.Trim().ToLower().StartsWith("cell_border") || ObjType.Trim().ToLower() == "cell_font" || ObjType.Trim().ToLower() == "cell_fill" || ObjType.Trim().ToLower() == "cell_alignment")
            {
                // Any object type starting with cell_border gets here, but only the four side
                // names have a case below; any other suffix leaves the read value empty for the
                // comparison.
                anw = chkcellformat();
            }
            // An unmatched object type returns false with err empty and nothing logged.
            return anw;
        }

        /// <summary>
        /// 合併儲存格
        /// </summary>
        /// <returns>比對結果是否相同</returns>
        private bool chkcellmerge()
        {
            try
            {
                bool b = false;
                MergeCells mergeCells = Stu_ws.WorksheetPart.Worksheet.GetFirstChild<MergeCells>();
                // Prefers the merge whose reference equals the expected range and otherwise falls
                // back to the sheet's first merge, so without an exact match the comparison fails
                // and logs that first range. Example: expected "A1:C1" with merges "B2:D2" and
                // "A1:C1" passes; with only "B2:D2" it logs that B2:D2 does not equal A1:C1. A
                // sheet without MergeCells throws into the catch.
                MergeCell mergeCell1 = mergeCells.Elements<MergeCell>().FirstOrDefault(m => m.Reference != null && m.Reference.Value.Trim() == ObjData.Trim()) ?? mergeCells.GetFirstChild<MergeCell>();
                // Only the reference property is compared; any other property leaves b false and
                // sets the merge category.
                if (PropertyName.ToLower().Trim() == "reference")
                {                    
                    string sc = mergeCell1.Reference.Value.ToString();
                    b = compare(sc.Trim(), ObjData.Trim(), true);
                }
                if (!b)
                {
                    err = errs[0];
                }
                return b;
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
        /// 格式化儲存格
        /// </summary>
        /// <returns>比對結果是否相同</returns>
        private bool chkcellformat()
        {
            try
            {
                SheetData sd = Stu_ws.GetFirstChild<SheetData>();
                // CellAddress is a comma-separated list such as "B2,C4". Every cell is checked and
                // failures are collected, instead of stopping at the first one.
                string[] cus = CellAddress.Split(',');   //位置
                string allerr = "";
                foreach (string cu in cus)
                {
                    // The cell must have a StyleIndex; a missing cell or index throws into the
                    // catch and ends the whole check.
                    string id1 = exfunc.GetCell(sd, cu).StyleIndex.Value.ToString();
                    // ElementAt walks the CellFormats children in order, so the style index is a
                    // zero-based position in that list.
                    CellFormat fm = (CellFormat)Stu_doc.WorkbookPart.WorkbookStylesPart.Stylesheet.CellFormats.ElementAt(Convert.ToInt32(id1));
                    string sc = "";
                    string id2 = fm.BorderId.Value.ToString();           //取得儲存格"邊框"
                    // Border, font and fill entries are looked up for every cell whatever the
                    // object type, so a missing id or list for any of them also sends a font or
                    // alignment check to the catch.
                    Border bs = (Border)Stu_doc.WorkbookPart.WorkbookStylesPart.Stylesheet.Borders.ElementAt(Convert.ToInt32(id2));
                    string id3 = fm.FontId.Value.ToString();             //取得儲存格"字型"
                    string id4 = fm.FillId.Value.ToString();             //取得儲存格"填滿色彩"
                    Fill fill = (Fill)Stu_doc.WorkbookPart.WorkbookStylesPart.Stylesheet.Fills.ElementAt(Convert.ToInt32(id4));
                    Font font = (Font)Stu_doc.WorkbookPart.WorkbookStylesPart.Stylesheet.Fonts.ElementAt(Convert.ToInt32(id3));
                    // Each case sets err to its category before the comparison, and err is cleared
                    // only when every cell passes, so after a failure it names the category. A
                    // property name that a case does not handle leaves sc empty, and that empty
                    // string is compared.
                    switch (ObjType.ToLower().Trim())
                    {
                        case "cell_border_left":            //儲存格外框_左
                            if (PropertyName.ToLower().Trim() == "style")
                            {
                                // The side elements, colours and alignment in these cases are read
                                // without null checks, so a stylesheet that omits one throws into
                                // the catch and is reported as not found rather than as a
                                // mismatch.
                                sc = bs.LeftBorder.Style.Value.ToString();  //邊框線條樣式
                            }
                            else if (PropertyName.ToLower().Trim() == "colorindex")
                            {
                                // The indexed palette number prints as an unsigned decimal
                                // integer, so ObjData must be that number.
                                sc = bs.LeftBorder.Color.Indexed.Value.ToString();  //邊框線條色碼
                            }
                            err = errs[2];
                            break;
                        case "cell_border_right":           //儲存格外框_右
                            if (PropertyName.ToLower().Trim() == "style")
                            {
                                sc = bs.RightBorder.Style.Value.ToString();  //邊框線條樣式
                            }
                            else if (PropertyName.ToLower().Trim() == "colorindex")
                            {
                                sc = bs.RightBorder.Color.Indexed.Value.ToString();  //邊框線條色碼
                            }
                            err = errs[2];
                            break;
                        case "cell_border_top":             //儲存格外框_上
                            if (PropertyName.ToLower().Trim() == "style")
                            {
                                sc = bs.TopBorder.Style.Value.ToString();  //邊框線條樣式
                            }
                            else if (PropertyName.ToLower().Trim() == "colorindex")
                            {
                                sc = bs.TopBorder.Color.Indexed.Value.ToString();  //邊框線條色碼
                            }
                            err = errs[2];
                            break;
                        case "cell_border_bottom":          //儲存格外框_下                    
                            if (PropertyName.ToLower().Trim() == "style")
                            {
                                sc = bs.BottomBorder.Style.Value.ToString();  //邊框線條樣式
                            }
                            else if (PropertyName.ToLower().Trim() == "colorindex")
                            {
                                sc = bs.BottomBorder.Color.Indexed.Value.ToString();  //邊框線條色碼
                            }
                            err = errs[2];
                            break;
                        case "cell_font":                   //儲存格字型
                            if (PropertyName.ToLower().Trim() == "size")
                            {
                                // Taken as the stylesheet's own text, so "11" and "11.0" count as
                                // different values.
                                sc = font.FontSize.Val.ToString();    //字型大小
                            }
                            err = errs[3];
                            break;
                        case "cell_fill":                   //儲存格填滿色彩
                            if (PropertyName.ToLower().Trim() == "foregroundcolor")
                            {
                                // The foreground colour is compared as its raw Rgb hex text; a
                                // fill without an Rgb attribute throws into the catch.
                                sc = fill.PatternFill.ForegroundColor.Rgb.Value.ToString();     //填滿色彩
                            }
                            err = errs[4];
                            break;
                        case "cell_alignment":              //儲存格對齊 
                            if (PropertyName.ToLower().Trim() == "horizontal")
                            {
                                // Alignment is read from the cell format itself, not from a
                                // separate list, and a format without an Alignment element throws
                                // into the catch.
                                sc = fm.Alignment.Horizontal.Value.ToString();                  //水平對齊方式
                            }
                            else if (PropertyName.ToLower().Trim() == "vertical")
                            {
                                sc = fm.Alignment.Vertical.Value.ToString();                    //垂直對齊方式
                            }
                            err = errs[1];
                            break;
                    }

                    // writeErr is false, so mismatches per cell are only gathered; for example,
                    // failing B2 and C4 give the message part "B2,C4".
                    if (!compare(sc.Trim(), ObjData.Trim(), false))
                    {
                        allerr = allerr + "," + cu;
                    }
                }

                if (allerr != "")
                {
                    errMsg = lineNum + topic + ObjType + "之" + allerr.Substring(1) + "比對錯誤";
                    log.WriteLine(errMsg);
                    return false;
                }
                else
                {
                    // Clears the category set in the switch, because a full pass must report no
                    // error.
                    err = "";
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
            // Only mode "1" can return true, using ordinal case-sensitive equality; any other mode
            // fails every check. Only the merge check passes writeErr true, so it is the only
            // caller that logs the differing values here.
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
