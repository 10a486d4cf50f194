/*
 * Grades one line of a scoring spec for chart and picture tasks on a student's worksheet. Score
 * parses the '|'-separated encodeStr, finds the sheet with exfunc.GetStusheet, clears err and
 * sends control to one checker, chosen by the object type. The chart checks read only the first
 * chart part of the sheet's drawing and the first Bar3DChart inside it, while the picture check
 * finds pictures by their description text. Each checker reports through its return value, the
 * public err field and log, and mode "2" comparisons are passed on to exfunc.CheckStringExist.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

// Open XML
using System.IO;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Drawing.Charts;
using DocumentFormat.OpenXml.Drawing.Spreadsheet;
using ToMarker = DocumentFormat.OpenXml.Drawing.Spreadsheet.ToMarker;
using FromMarker = DocumentFormat.OpenXml.Drawing.Spreadsheet.FromMarker;
using Picture = DocumentFormat.OpenXml.Drawing.Spreadsheet.Picture;

namespace RalnoVex.excel
{
    class Excel303Scorer
    {
        SpreadsheetDocument Stu_doc;// 開啟的檔案
        Worksheet Stu_ws;           // 開啟的sheet
        string[] _StrScore;         // 比對配分表

        public StreamWriter log;
        /// <summary>
        /// Only "1" and "2" are handled in compare; any other value yields false with no log entry.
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
        /// Needs at least ten '|'-separated fields; Score indexes up to field 9 outside any try
        /// block.
        /// </summary>
        public string encodeStr = ""; //配分行解密後

        public string errMsg = ""; // Log Msg
        public string err = "";    // 得分內容錯誤
        /// <summary>
        /// Catch blocks and the missing-sheet path use the last entry.
        /// </summary>
        string[] errs = new string[] { "圖表類型設定錯誤", "圖表內容設定錯誤", "圖表位置設定錯誤", "連結設定錯誤", "找不到物件屬性" };
        string topic = "第EX303題:";

        #region "CSF工作表"
        /// <summary>
        /// 建構子
        /// </summary>
        /// <param name="s">客戶文件</param>
        public Excel303Scorer(SpreadsheetDocument s)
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
            // Field 0 plus "." becomes the prefix of every log message, for example "7.".
            lineNum = _StrScore[0].Trim() + ".";
            Compare = _StrScore[3].Trim();
            SheetType = _StrScore[4].Trim();
            SheetName = _StrScore[5].Trim();
            ObjType = _StrScore[7].Trim();
            // For pictures this field is compared against the picture's description text rather
            // than used as a cell reference.
            CellAddress = _StrScore[6].Trim();
            PropertyName = _StrScore[8].Trim();
            ObjData = _StrScore[9].Trim();
            Stu_ws = exfunc.GetStusheet(SheetName, Stu_doc);

            if (Stu_ws == null)
            {
                this.errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為找不到工作表";
                log.WriteLine(this.errMsg);
                this.err = errs[4];
                return false;
            }
            #region "讀取不同物件"
            // Checkers set err only on failure paths, so clearing it here stops a value left by an
            // earlier call from surviving a pass.
            this.err = "";
            if (ObjType.Trim().ToLower() == "chart_c")
            {
                result = chkchartype();
            }
            else if (ObjType.Trim().ToLower() == "chart_series")
            {
                result = chkchartseries();
            }
            else if (ObjType.Trim().ToLower().StartsWith("chart_location"))
            {
                result = chkchartlocation();
            }
            else if (ObjType.Trim().ToLower().StartsWith("picture_des") )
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
                bool result = false;
                // Every two-cell anchor in the drawing is collected; anchors that hold charts or
                // shapes have no Picture child and are skipped.
                List<TwoCellAnchor> lT_Anchor = Stu_ws.WorksheetPart.DrawingsPart.WorksheetDrawing.Descendants<TwoCellAnchor>().ToList();
                foreach (TwoCellAnchor A in lT_Anchor)
                {
                    Picture oC_Picture = A.GetFirstChild<Picture>();
                    if (oC_Picture == null)
                        continue;
                    NonVisualDrawingProperties oC_NVDP = oC_Picture.GetFirstChild<NonVisualPictureProperties>().GetFirstChild<NonVisualDrawingProperties>();
                    // A description that is absent throws and lands in the catch. When several
                    // pictures match, result reflects the last one checked. When none match, the
                    // method returns false without logging, and err stays "" because Score cleared
                    // it.
                    if (oC_NVDP.Description.Value.ToString() == this.CellAddress)
                    {
                        switch (PropertyName.ToLower().Trim())
                        {                            
                            case "hyperlinkonclick":
                                // Only the "[not null]" marker is understood here; any other
                                // ObjData leaves result false without a log entry.
                                if (this.ObjData.Trim() == "[not null]")
                                {
                                    if (oC_NVDP.HyperlinkOnClick == null)
                                    {
                                        log.WriteLine(lineNum + topic + ObjType + "." + PropertyName + "錯誤，因找不到超連結");
                                        result = false;
                                        this.err = errs[3];
                                        // Returning at once means later matching pictures cannot
                                        // overturn this failure.
                                        return result;
                                    }
                                    else
                                        result = true;
                                }
                                break;
                            case "embed":
                                // Embed is the relationship id of the image part, compared as text
                                // against ObjData.
                                String item = oC_Picture.GetFirstChild<BlipFill>().Blip.Embed.Value.ToString();
                                result = compare(item.Trim(), ObjData.Trim());
                                if (!result)
                                    this.err = errs[3];
                                break;
                        }
                    }
                }
                return result;
            }
            catch {
                this.errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                this.err = errs[errs.Length - 1];
                log.WriteLine(this.errMsg);
                return false;
            }
        }
        #endregion

        #region "BELVIFEN3.0-9 圖表"
        /// <summary>
        /// 圖表類型
        /// </summary>
        private bool chkchartype()
        {
            try 
            {
                bool bResult = false;
                // First throws when the sheet's drawing has no chart part; that exception and a
                // missing drawing part are both caught below.
                DocumentFormat.OpenXml.Drawing.Charts.Chart oC = Stu_ws.WorksheetPart.DrawingsPart.ChartParts.First().ChartSpace.GetFirstChild<DocumentFormat.OpenXml.Drawing.Charts.Chart>();
                if (PropertyName.Trim().ToLower() == "charttype")
                {
                    // For charttype only the presence of a 3-D bar chart is tested, and ObjData is
                    // not used.
                    if (oC.GetFirstChild<PlotArea>().GetFirstChild<Bar3DChart>() == null)
                    {
                        log.WriteLine(lineNum + topic + ObjType + "." + PropertyName + "錯誤，因找不到圖表");
                        this.err = errs[0];
                        bResult = false;
                    }
                    else
                        bResult = true;
                }
                else if (PropertyName.Trim().ToLower() == "chartgroup")
                {
                    // A missing Bar3DChart or grouping element throws here and becomes the generic
                    // error in the catch.
                    String item = oC.GetFirstChild<PlotArea>().GetFirstChild<Bar3DChart>().BarGrouping.Val.ToString();
                    bResult = compare(item.Trim(), ObjData.Trim());
                    if (!bResult)
                        this.err = errs[0];
                }               

                return bResult;
            }
            catch 
            {
                this.errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                this.err = errs[errs.Length - 1];
                log.WriteLine(this.errMsg);
                return false;
            }
        }

        /// <summary>
        /// 數列的內容
        /// </summary>
        /// <returns></returns>
        private bool chkchartseries()
        {
            try
            {
                bool bResult = false;
                // Any link in this chain that is missing throws before the null check below is
                // reached; only a missing Bar3DChart itself reaches the "chart not found" branch.
                Bar3DChart ob = Stu_ws.WorksheetPart.DrawingsPart.ChartParts.First().ChartSpace.GetFirstChild<DocumentFormat.OpenXml.Drawing.Charts.Chart>().GetFirstChild<PlotArea>().GetFirstChild<Bar3DChart>();
                if (ob != null)
                {
                    BarChartSeries os = ob.GetFirstChild<BarChartSeries>();
                    if (os != null)
                    {
                        // Properties other than innertext leave bResult false without logging or
                        // setting err.
                        if (PropertyName.ToLower().Trim() == "innertext")
                        {
                            // Every '^'-separated piece must occur somewhere in the series'
                            // InnerText, which joins all descendant text. ObjData "Q1^250" passes
                            // only when both substrings appear, and an empty ObjData passes
                            // because IndexOf("") is 0.
                            string[] sItem = ObjData.Trim().Split('^');
                            String item = ((OpenXmlElement)os).InnerText;
                            foreach (String ss in sItem)
                            {
                                // The loop stops at the first missing piece, so a true value set
                                // for earlier pieces is replaced by false.
                                if (item.IndexOf(ss) == -1)
                                {
                                    log.WriteLine(lineNum + topic + ObjType + "." + PropertyName + "錯誤，因找不到" + ss);
                                    bResult = false;
                                    this.err = errs[1];
                                    break;
                                }
                                else
                                    bResult = true;
                            }
                        }
                    }
                    else
                    {
                        log.WriteLine(lineNum + topic + ObjType + "." + PropertyName + "錯誤，因找不到數列");
                        this.err = errs[1];
                        bResult = false;
                    }
                }
                else
                {
                    log.WriteLine(lineNum + topic + ObjType + "." + PropertyName + "錯誤，因找不到圖表");
                    this.err = errs[0];
                    bResult = false;
                }
                return bResult;

            }
            catch 
            {
                this.errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                this.err = errs[errs.Length - 1];
                log.WriteLine(this.errMsg);
                return false;
            }
        }

        /// <summary>
        /// 圖表位置
        /// </summary>
        private bool chkchartlocation()
        {
            bool bResult = false;
            try 
            {
                String item = "";
                if (ObjType.ToLower().Trim() == "chart_location_topleft")
                {
                    // The first anchor containing a chart reference is taken, so with several
                    // charts only the first in document order is checked; First throws if none
                    // exists.
                    FromMarker fm = Stu_ws.WorksheetPart.DrawingsPart.WorksheetDrawing.Elements<TwoCellAnchor>().First(a => a.Descendants<DocumentFormat.OpenXml.Drawing.Charts.ChartReference>().Any()).GetFirstChild<FromMarker>();
                    if (PropertyName.ToLower().Trim() == "rowid")
                    {
                        // The row and column ids are zero-based text, so a chart whose top-left
                        // cell is B3 gives rowid "2" and columnid "1".
                        item = fm.RowId.Text.ToString();
                    }
                    else if (PropertyName.ToLower().Trim() == "columnid")
                    {
                        item = fm.ColumnId.Text.ToString();
                    }
                }
                else if (ObjType.ToLower().Trim() == "chart_location_bottomright")
                {
                    ToMarker tm = Stu_ws.WorksheetPart.DrawingsPart.WorksheetDrawing.Elements<TwoCellAnchor>().First(a => a.Descendants<DocumentFormat.OpenXml.Drawing.Charts.ChartReference>().Any()).GetFirstChild<ToMarker>();
                    if (PropertyName.ToLower().Trim() == "rowid")
                    {
                        item = tm.RowId.Text.ToString();
                    }
                    else if (PropertyName.ToLower().Trim() == "columnid")
                    {
                        item = tm.ColumnId.Text.ToString();
                    }
                }
                // An unrecognised PropertyName leaves item empty, so the result depends only on
                // what compare does with "".
                bResult = compare(item.Trim(), ObjData.Trim());
                if (!bResult)
                    this.err = errs[2];
            }
            catch 
            {
                this.errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                this.err = errs[errs.Length - 1];
                log.WriteLine(this.errMsg);
                return false;
            }
            return bResult;
        }
        #endregion

        #region "共通功能"
        /// <summary>
        /// 依比對方式比對實作結果與比對資料
        /// </summary>
        private bool compare(string s, string a)
        {
            bool result = false;
            // Mode 1 is an ordinal, case-sensitive whole-string match between the trimmed values.
            if (Compare == "1")
            {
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
                // Mode 2 ignores parameter a and re-reads ObjData, splitting it on '^'. The
                // outcome is whatever exfunc.CheckStringExist returns for those pieces, with its
                // third argument set to true. This branch writes nothing to errMsg.
                string[] ss = ObjData.Trim().Split('^');
                if (!exfunc.CheckStringExist(s, ss, true))
                {
                    log.WriteLine(lineNum + topic + ObjType + "." + PropertyName + "錯誤，因比對錯誤");
                    result = false;
                }
                else
                    result = true;
            }
            return result;
        }
        #endregion
    }
}
