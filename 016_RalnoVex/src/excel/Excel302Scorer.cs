/*
 * Grades one line of a scoring spec against a student's workbook by reading a single value for a
 * cell, a hyperlink or a picture. Score splits the '|'-separated encodeStr into fields and finds
 * the named worksheet with exfunc.GetStusheet. It then sends control to one checker, which digs
 * the value out of the Open XML tree and passes it to compare. The outcome comes back as the
 * return value plus the public err and errMsg fields, and failure messages are written to log.
 * Callers must set encodeStr and log before calling Score, and each call overwrites the parsed
 * fields.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System.Windows.Forms;

// Open XML
using System.IO;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Drawing.Charts;
using DocumentFormat.OpenXml.Drawing.Spreadsheet;
using Picture = DocumentFormat.OpenXml.Drawing.Spreadsheet.Picture;

namespace RalnoVex.excel
{
    class Excel302Scorer
    {
        SpreadsheetDocument Stu_doc;// 開啟的檔案
        Worksheet Stu_ws;           // 開啟的sheet
        string[] _StrScore;         // 比對配分表

        public StreamWriter log;
        /// <summary>
        /// compare knows only "1" (whole string must match) and "2" (substring); any other value
        /// makes compare return false without writing to log.
        /// </summary>
        string Compare = "";       // 比對方式 1.完整比對  2.包含即可
        string SheetType = "";     // 工作表類別
        string SheetName = "";     // 工作表名稱
        string PropertyName = "";  // 物件屬性名稱
        string ObjType = "";       // 比對物件類別
        string CellAddress = "";   // 儲存格座標
        string ObjData = "";       // 比對資料
        string lineNum = "";       // 比對配分行
        /// <summary>
        /// Must hold at least ten '|'-separated fields, or the indexing in Score throws outside any
        /// try block; fields 1 and 2 are never read.
        /// </summary>
        public string encodeStr = ""; //配分行解密後

        public string errMsg = ""; // Log Msg
        public string err = "";    // 得分內容錯誤

        // 錯誤類別
        string[] errs = new string[] {"超連結設定錯誤","儲存格內容設定錯誤","圖片設定錯誤","圖片位置錯誤","找不到物件屬性" };
        /// <summary>
        /// Sits between lineNum and ObjType in every message, so a failure reads like
        /// "5.第EX302題:cell.textvalue錯誤…".
        /// </summary>
        string topic = "第EX302題:";

        #region "CSF工作表"
        /// <summary>
        /// 建構子
        /// </summary>
        /// <param name="s">客戶文件</param>
        public Excel302Scorer(SpreadsheetDocument s)
        {
            this.Stu_doc = s;
        }

        /// <summary>
        /// 開始比對
        /// </summary>
        /// <returns></returns>
        public bool Score()
        {
            bool result = false;
            // 拆解比配分
            _StrScore = encodeStr.Split('|');
            // The trailing "." turns field 0, for example "5", into the prefix "5." used in every
            // log line.
            lineNum = _StrScore[0].Trim() + ".";
            Compare = _StrScore[3].Trim();
            SheetType = _StrScore[4].Trim();
            SheetName = _StrScore[5].Trim();
            ObjType = _StrScore[7].Trim();
            // Field 6 serves two purposes: chkcelltext passes it to exfunc.GetCell as a cell
            // reference, while chkhyperlink and chkpicture parse it as a zero-based child index.
            CellAddress = _StrScore[6].Trim();
            PropertyName = _StrScore[8].Trim();
            ObjData = _StrScore[9].Trim();
            Stu_ws = exfunc.GetStusheet(SheetName, Stu_doc);

            // With no sheet nothing further can be checked, so the line fails before any checker
            // runs.
            if (Stu_ws == null)
            {
                this.errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為找不到工作表";
                this.err = errs[3];
                log.WriteLine(this.errMsg);
                return false;
            }
            #region "讀取不同物件"
            // Object types are matched case-insensitively; an unmatched type returns false and
            // leaves err and the log untouched.
            if (ObjType.Trim().ToLower() == "cell")
            {
                result = chkcelltext();
            }
            else if (ObjType.Trim().ToLower() == "hyperlink")
            {
                result = chkhyperlink();
            }
            else if (ObjType.Trim().ToLower().StartsWith("picture"))
            {
                result = chkpicture();
            }
            #endregion
            return result;
        }
        #endregion

        #region "BELVIFEN3.0-6 圖片"
        /// <summary>
        /// 圖片比對
        /// </summary>
        private bool chkpicture()
        {
            try {
                // ElementAt counts every child of WorksheetDrawing, not just pictures, so "0"
                // means the first anchor; a child of another anchor type fails the cast and lands
                // in the catch.
                TwoCellAnchor oT_Anchor = (TwoCellAnchor)Stu_ws.WorksheetPart.DrawingsPart.WorksheetDrawing.ElementAt(Convert.ToInt32(this.CellAddress));
                Picture oC_Picture = oT_Anchor.GetFirstChild<Picture>();
                String item = "";
                // For an unlisted PropertyName, item stays "", which passes only when ObjData is
                // also empty or the mode is "2".
                switch (ObjType.ToLower().Trim())
                {
                    case "picture_prop":
                        // err is set before comparing and cleared on a match, so it survives only
                        // when the comparison fails.
                        this.err = errs[2];
                        if (PropertyName.ToLower().Trim() == "description")
                            item = oC_Picture.GetFirstChild<NonVisualPictureProperties>().GetFirstChild<NonVisualDrawingProperties>().Description.ToString();
                        break;
                    case "picture_from":
                        this.err = errs[3];
                        if (PropertyName.ToLower().Trim() == "columnid")
                            item = oT_Anchor.FromMarker.ColumnId.Text.ToString();
                        else if (PropertyName.ToLower().Trim() == "rowid")
                            item = oT_Anchor.FromMarker.RowId.Text.ToString();
                        break;
                    case "picture_to":
                        this.err = errs[3];
                        if (PropertyName.ToLower().Trim() == "columnid")
                            item = oT_Anchor.ToMarker.ColumnId.Text.ToString();
                        else if (PropertyName.ToLower().Trim() == "rowid")
                            item = oT_Anchor.ToMarker.RowId.Text.ToString();
                        break;
                }
                bool r = compare(item.Trim(), ObjData.Trim());
                if (r)
                    this.err = "";
                return r;
            }
            catch {
                this.errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                this.err = errs[errs.Length - 1];
                log.WriteLine(this.errMsg);
                return false;
            }
        }
        #endregion

        #region "BELVIFEN3.0-7 超連結"
        /// <summary>
        /// 超連結比對
        /// </summary>
        /// <returns></returns>
        private bool chkhyperlink()
        {
            try
            {
                Hyperlink hp = (Hyperlink)Stu_ws.GetFirstChild<Hyperlinks>().ElementAt(Convert.ToInt32(this.CellAddress));
                String item = "";
                if (PropertyName.ToLower().Trim() == "reference")
                {
                    item = hp.Reference.Value.ToString();
                }
                else if (PropertyName.ToLower().Trim() == "uri")
                {
                    // The hyperlink's r:id is matched against the sheet's hyperlink relationships
                    // to get the target URI; First throws if none matches, and that is caught
                    // below.
                    item = Stu_ws.WorksheetPart.HyperlinkRelationships.Where(h => h.Id.ToString() == hp.Id.Value.ToString()).First().Uri.ToString();
                }
                bool r = compare(item.Trim(), ObjData.Trim());
                if (!r)
                    this.err = errs[0];
                return r;
            }
            catch
            {
                this.errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                this.err = errs[errs.Length - 1];
                log.WriteLine(this.errMsg);
                return false;
            }
        }
        #endregion

        #region "BELVIFEN3.0-8 儲存格與文字"
        /// <summary>
        /// 儲存格與文字比對
        /// </summary>
        /// <returns></returns>
        private bool chkcelltext()
        {
            try
            {
                Cell oC_Cell = exfunc.GetCell(Stu_ws.GetFirstChild<SheetData>(), this.CellAddress);
                String item = "";
                if (PropertyName.ToLower().Trim() == "textvalue")
                {
                    String sst = oC_Cell.CellValue.Text.ToString();
                    // The cell value is always treated as an index into the shared string table
                    // without checking the cell type; for example "3" selects the fourth item.
                    SharedStringItem ssi = (SharedStringItem)Stu_doc.WorkbookPart.SharedStringTablePart.SharedStringTable.ElementAt(Convert.ToInt32(sst));
                    IEnumerable<Run> oi_Run = ssi.Descendants<Run>();
                    // A rich-text item stores its text in runs, so the runs are joined; runs "Hel"
                    // and "lo" give "Hello".
                    if (oi_Run.ToList().Count == 0)
                        item = ssi.Text.Text.ToString();
                    else {           // 有多個文字
                        foreach (Run r in oi_Run)
                        {
                            item += r.Text.Text.ToString();
                        }
                    }
                }

                // Both sides are trimmed, so leading or trailing spaces in the cell never affect
                // the result.
                bool result = compare(item.Trim(), ObjData.Trim());
                if (!result)
                    this.err = errs[1];
                return result;
            }
            catch
            {
                this.errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                this.err = errs[errs.Length - 1];
                log.WriteLine(this.errMsg);
                return false;
            }
        }
        #endregion

        #region "共通功能"
        /// <summary>
        /// 依比對方式比對實作結果與比對資料
        /// </summary>
        /// <param name="s"> 實作結果 </param>
        /// <param name="a"> 比對資料 </param>
        private bool compare(string s, string a)
        {
            bool result = false;
            if (Compare == "1")
            {
                // string.Equals is ordinal and case-sensitive here, so "Total" does not equal
                // "total".
                if (s.Equals(a))
                {
                    result = true;
                }
                else {
                    this.errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(this.errMsg);
                }
            }
            else if (Compare == "2")
            {
                // Contains is ordinal; an empty expected value always matches.
                if (s.Contains(a))
                {
                    result = true;
                }
                else {
                    this.errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不包含" + a;
                    log.WriteLine(this.errMsg);
                }
            }
            return result;
        }
        #endregion
    }
}
