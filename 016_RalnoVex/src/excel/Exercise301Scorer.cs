/*
 * Scores one chart check of an Excel exercise on a student workbook. After encodeStr and log are
 * set, Score splits the '|'-separated rule into instance fields and dispatches on the object type.
 * Every check reads the sheet's drawings part and takes its first chart part or first two-cell
 * anchor, so only the first chart on the sheet is examined. The checks cover whether that chart is
 * a radar chart and its radar style, whether the first radar series contains each expected piece
 * of text, and the chart's top-left or bottom-right anchor cell. Failures set err from errs and
 * log a message.
 */
using System;
using System.Linq;
using A = DocumentFormat.OpenXml.Drawing;
using Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet;
using C = DocumentFormat.OpenXml.Drawing.Charts;

namespace RalnoVex.excel
{
    class Exercise301Scorer
    {
        private DocumentFormat.OpenXml.Packaging.SpreadsheetDocument Stu_doc;
        private DocumentFormat.OpenXml.Spreadsheet.Worksheet Stu_ws;
        private string[] _StrScore;

        public System.IO.StreamWriter log;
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
        private string[] errs = new string[] { "圖表類型設定錯誤", "圖表資料來源錯誤", "圖表位置設定錯誤", "找不到物件屬性" };

        private string topic = "第EX301題:";

        public Exercise301Scorer(DocumentFormat.OpenXml.Packaging.SpreadsheetDocument s)
        {
            this.Stu_doc = s;
        }

        public bool Score()
        {
            bool b = false;

            // Fields by position: 0 line number, 3 compare mode, 5 sheet, 6 cell address, 7 object
            // type, 8 property, 9 expected value. Fewer than ten throws outside any try.
            _StrScore = encodeStr.Split('|');

            lineNum = _StrScore[0].Trim() + ".";
            Compare = _StrScore[3].Trim();
            SheetType = _StrScore[4].Trim();
            SheetName = _StrScore[5].Trim();
            ObjType = _StrScore[7].Trim();
            CellAddress = _StrScore[6].Trim();
            PropertyName = _StrScore[8].Trim();
            ObjData = _StrScore[9].Trim();
            Stu_ws = exfunc.GetStusheet(SheetName, Stu_doc);

            err = "";
            
            if ((ObjType.Trim().ToLower() == "chart_c"))//如果是圖表
                b = chkchartype();
            else if ((ObjType.Trim().ToLower() == "chart_series"))//如果是圖表
                b = chkchartseries();
            else if ((ObjType.Trim().ToLower().StartsWith("chart_location")))//如果是圖表
                b = chkchartlocation();

            return b;
        }


        /// <summary>
        /// 檢查圖表類型
        /// </summary>
        /// <returns>bool</returns>
        private bool chkchartype()
        {
            try
            {
                bool b = false;
                // A sheet without a drawings part or chart makes this line throw, and the catch
                // reports it with the last errs entry.
                C.Chart c = Stu_ws.WorksheetPart.DrawingsPart.ChartParts.First().ChartSpace.GetFirstChild<C.Chart>();

                if (PropertyName.Trim().ToLower() == "charttype")
                {
                    // charttype only tests for a RadarChart element in the plot area; ObjData is
                    // not compared.
                    if (c.GetFirstChild<C.PlotArea>().GetFirstChild<C.RadarChart>() == null)
                    {
                        log.WriteLine(lineNum + topic + ObjType + "." + PropertyName + "錯誤，因找不到雷達圖");
                        err = errs[0];
                        b = false;
                    }
                    else
                        b = true;
                }
                else if (PropertyName.Trim().ToLower() == "chartstyle")
                {
                    // A missing RadarChart or RadarStyle throws here and is reported by the catch;
                    // the style value is compared in its ToString form.
                    string t = c.GetFirstChild<C.PlotArea>().GetFirstChild<C.RadarChart>().RadarStyle.Val.ToString();
                    b = compare(t.Trim(), ObjData.Trim());
                    if (!b)
                        err = errs[0];
                }
                return b;
            }
            catch
            {//產生例外
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// 檢查圖表的數列
        /// </summary>
        /// <returns></returns>
        private bool chkchartseries()
        {
            try
            {
                bool b = false;
                C.RadarChart chart = Stu_ws.WorksheetPart.DrawingsPart.ChartParts.First().ChartSpace.GetFirstChild<C.Chart>().GetFirstChild<C.PlotArea>().GetFirstChild<C.RadarChart>();

                if (chart != null)
                {
                    C.RadarChartSeries cdata = chart.GetFirstChild<C.RadarChartSeries>();
                    if (cdata != null)
                    {
                        // Only innertext is checked; another property leaves b false without
                        // setting err.
                        if (PropertyName.ToLower().Trim() == "innertext")
                        {
                            // InnerText joins all text inside the series, such as its formulas and
                            // cached values, so each expected piece only needs to appear somewhere
                            // in it.
                            string s = cdata.InnerText;
                            string[] v = ObjData.Trim().Split('^');
                            // Every '^'-separated piece must occur: with ObjData
                            // "Sheet1!$A$2^Sheet1!$B$3:$F$3", the loop logs and stops at the first
                            // missing one. An empty ObjData yields one empty piece, which is
                            // always found.
                            foreach (string vi in v)
                                if (s.IndexOf(vi) == -1)
                                {
                                    log.WriteLine(lineNum + topic + ObjType + "." + PropertyName + "錯誤，因找不到" + vi);
                                    err = errs[1];
                                    b = false;
                                    break;
                                }
                                else
                                    b = true;

                        }
                    }
                    else
                    {
                        log.WriteLine(lineNum + topic + ObjType + "." + PropertyName + "錯誤，因找不到數列");
                        err = errs[errs.Length - 1];
                        b = false;
                    }
                }
                else
                {
                    log.WriteLine(lineNum + topic + ObjType + "." + PropertyName + "錯誤，因找不到雷達圖");
                    // errs[3] is the last entry, the same one the catch uses.
                    err = errs[3];
                    b = false;
                }
                return b;
            }
            catch
            {//產生例外
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// 取得圖表位置
        /// </summary>
        /// <returns>bool</returns>
        private bool chkchartlocation()
        {
            try
            {
                bool b = false;
                // The inner and outer catch blocks report the same way, so any failure reading the
                // anchor ends in the last errs entry.
                try
                {
                    string p = "";
                    if (ObjType.ToLower().Trim() == "chart_location_topleft")
                    {
                        // The from-marker is the anchor's top-left cell. Its row and column ids
                        // are zero-based, so a chart starting at C5 gives column "2" and row "4".
                        DocumentFormat.OpenXml.Drawing.Spreadsheet.FromMarker fm = Stu_ws.WorksheetPart.DrawingsPart.WorksheetDrawing.GetFirstChild<DocumentFormat.OpenXml.Drawing.Spreadsheet.TwoCellAnchor>().GetFirstChild<DocumentFormat.OpenXml.Drawing.Spreadsheet.FromMarker>();
                        if (PropertyName.ToLower().Trim() == "rowid")
                            p = fm.RowId.Text.ToString();
                        else if (PropertyName.ToLower().Trim() == "columnid")
                            p = fm.ColumnId.Text.ToString();
                    }
                    else if (ObjType.ToLower().Trim() == "chart_location_bottomright")
                    {
                        // The to-marker holds the bottom-right corner cell, with the same
                        // zero-based ids.
                        DocumentFormat.OpenXml.Drawing.Spreadsheet.ToMarker tm = Stu_ws.WorksheetPart.DrawingsPart.WorksheetDrawing.GetFirstChild<DocumentFormat.OpenXml.Drawing.Spreadsheet.TwoCellAnchor>().GetFirstChild<DocumentFormat.OpenXml.Drawing.Spreadsheet.ToMarker>();
                        if (PropertyName.ToLower().Trim() == "rowid")
                            p = tm.RowId.Text.ToString();
                        else if (PropertyName.ToLower().Trim() == "columnid")
                            p = tm.ColumnId.Text.ToString();
                    }
                    // An object type or property name not matched above leaves p empty, which in
                    // mode 1 matches only an empty ObjData.
                    b = compare(p.Trim(), ObjData.Trim());
                    if (!b)
                        err = errs[2];
                }
                catch
                {//產生例外
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                    err = errs[errs.Length - 1];
                    log.WriteLine(errMsg);
                    return false;
                }
                return b;
            }
            catch
            {//產生例外
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private bool compare(string s, string a)
        {
            bool b = false;
            // Only mode "1" is handled here: an exact match that always logs a mismatch. Any other
            // compare mode makes every check that uses compare fail.
            if (Compare == "1")
            {
                if (s.Equals(a))
                    b = true;
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            return b;
        }
    }
}
