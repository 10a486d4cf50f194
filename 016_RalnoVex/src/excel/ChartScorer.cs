/*
 * Grades a 3-D pie chart on one worksheet against a '|'-separated rule that is assigned to
 * encodeStr before Score is called. Score parses the rule's fields, resolves the sheet through
 * exfunc, and picks a check by object type: chart type, series content, anchor position or title.
 * Each check reads the first chart part, or the first two-cell anchor of the sheet's drawing,
 * takes one value and compares it with the rule's expected value. Failures set err from errs and
 * write a line to log, which must already be open.
 */
using System;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System.IO;
using DocumentFormat.OpenXml.Drawing.Spreadsheet;
using ToMarker = DocumentFormat.OpenXml.Drawing.Spreadsheet.ToMarker;
using FromMarker = DocumentFormat.OpenXml.Drawing.Spreadsheet.FromMarker;
using DocumentFormat.OpenXml.Drawing.Charts;

namespace RalnoVex.excel
{

    internal class ChartScorer
    {
        private SpreadsheetDocument Stu_doc;

        //解析字串
        private string Compare = "";
        private string SheetType = "";
        private string SheetName = "";
        private string PropertyName = "";
        private string ObjType = "";
        private string CellAddress = "";
        private string ObjData = "";
        private string lineNum = "";
        /// <summary>
        /// Fields of the split rule that are read here: 0 line label, 3 compare mode, 4 sheet type,
        /// 5 sheet name, 6 cell address, 7 object type, 8 property, 9 expected value.
        /// </summary>
        private string[] _StrScore;
        //除錯訊息
        public string encodeStr = "", errMsg = "", err = "";
        public StreamWriter log;

        private Worksheet Stu_ws;
        private string[] errs = new string[] { "圖表類型設定錯誤", "圖表資料來源錯誤", "圖表位置設定錯誤", "圖表標題設定錯誤", "找不到物件屬性" };
        private string topic = "第EX305題:";
        public ChartScorer(SpreadsheetDocument s)
        {
            Stu_doc = s;
        }

        public Boolean Score()
        {
            Boolean Falg = false;
            
            // At least ten fields are required; this parsing is not guarded, so a short rule
            // throws out of Score.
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
            if (Stu_ws == null)
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName +
                         "錯誤，因為找不到工作表";
                // For this path err gets a literal message instead of an errs entry.
                err = "因為找不到工作表";
                log.WriteLine(errMsg);
                return false;
            }
            // Location rules match by prefix because the suffix (_topleft or _bottomright) selects
            // the anchor corner inside chkchartlocation. Unmatched object types return false
            // without setting err.
            if (ObjType.Trim().ToLower() == "chart_c")
                Falg = chkchartype();
            else if (ObjType.Trim().ToLower() == "chart_series")
            {
                Falg = chkchartseries();

            }
            else if (ObjType.Trim().ToLower().StartsWith("chart_location"))
            {
                Falg = chkchartlocation();
            }
            else if (ObjType.Trim().ToLower() == "chart_title")
                Falg = chkcharttitle();

            return Falg;
        }

        private bool chkcharttitle()
        {
            try
            {
                Boolean Flag = false;//回傳值

                if (PropertyName.ToLower().Trim() == "charttext")
                {
                    // The title comes from the first chart part; with no drawing or no chart, the
                    // access throws into the catch.
                    var ct = Stu_ws.WorksheetPart.DrawingsPart.ChartParts.First().ChartSpace.GetFirstChild<Chart>().Title.ChartText.InnerText;
                    Flag = compare(ct.Trim(), ObjData.Trim());
                }
                if (!Flag)
                {
                    err = errs[3];
                }
                return Flag;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName +
                         "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }

        }
        private bool chkchartype()
        {
            try
            {
                Boolean Flag = false;//回傳值
                Chart ct = Stu_ws.WorksheetPart.DrawingsPart.ChartParts.First().ChartSpace.GetFirstChild<Chart>();
                // Only the expected value "Pie3DChart" is checked; any other expected value
                // returns false without setting err or logging.
                if (ObjData.Trim() == "Pie3DChart")
                {
                    if (ct.GetFirstChild<PlotArea>().GetFirstChild<Pie3DChart>() == null)
                    {
                        log.WriteLine(lineNum + topic + ObjType + "." + PropertyName +
                           "錯誤，因找不到圖表");
                        err = errs[0];
                        Flag = false;
                    }
                    else
                    {
                        Flag = true;
                    }
                }
                return Flag;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }
        private bool chkchartseries()
        {
            try
            {
                Boolean Flag = false;//回傳值

                // Only the first Pie3DChart in the plot area and its first series are examined.
                Pie3DChart c = Stu_ws.WorksheetPart.DrawingsPart.ChartParts.First().ChartSpace.GetFirstChild<Chart>().GetFirstChild<PlotArea>().GetFirstChild<Pie3DChart>();
                if (c != null)
                {
                    PieChartSeries d = c.GetFirstChild<PieChartSeries>();
                    if (d != null)
                    {
                        if (PropertyName.ToLower().Trim() == "innertext")
                        {
                            String ys = d.InnerText;

                            // Every '^'-separated piece must appear in the series InnerText, which
                            // joins references, labels and cached values. The first missing piece
                            // stops the check with errs[1]; an empty piece always matches.
                            foreach (string s in ObjData.Trim().Split('^'))
                            {
                                if (ys.IndexOf(s) == -1)
                                {
                                    log.WriteLine(lineNum + topic + ObjType + "." + PropertyName +
                                              "錯誤，因找不到" + s);
                                    err = errs[1];
                                    Flag = false;
                                    break;
                                }
                                else
                                    Flag = true;
                            }

                        }
                    }
                    else
                    {
                        log.WriteLine(lineNum + topic + ObjType + "." + PropertyName +
                              "錯誤，因找不到數列");
                        err = errs[1];
                        Flag = false;
                    }
                }
                else
                {
                    log.WriteLine(lineNum + topic + ObjType + "." + PropertyName +
                              "錯誤，因找不到圖表");
                    err = errs[0];
                    Flag = false;
                }
                return Flag;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName +
                         "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }
        /// <summary>
        /// Reads the position of the first two-cell anchor in the sheet's drawing, so the expected
        /// value must use DrawingML's zero-based indexes. For example, a chart whose top-left
        /// corner is in cell B3 has ColumnId "1" and RowId "2".
        /// </summary>
        private Boolean chkchartlocation()
        {
            Boolean Flag = false;
            try
            {
                String rs = "";

                // An object type with another suffix, or a property other than rowid or columnid,
                // leaves rs empty for the comparison.
                if(ObjType.ToLower().Trim()=="chart_location_topleft")
                {
                    FromMarker f = Stu_ws.WorksheetPart.DrawingsPart.WorksheetDrawing.GetFirstChild<TwoCellAnchor>().GetFirstChild<FromMarker>();
                    if (PropertyName.ToLower().Trim() == "rowid")
                    {
                        rs = f.RowId.Text.ToString();
                    }
                    else if (PropertyName.ToLower().Trim() == "columnid")
                    {
                        rs = f.ColumnId.Text.ToString();
                    }

                }
                else if(ObjType.ToLower().Trim()=="chart_location_bottomright")
                {
                    ToMarker t1 = Stu_ws.WorksheetPart.DrawingsPart.WorksheetDrawing.GetFirstChild<TwoCellAnchor>().GetFirstChild<ToMarker>();
                    if (PropertyName.ToLower().Trim() == "rowid")
                    {
                        rs = t1.RowId.Text.ToString();
                    }
                    else if (PropertyName.ToLower().Trim() == "columnid")
                    {
                        rs = t1.ColumnId.Text.ToString();
                    }
                }
                // A mismatch sets errs[2]. A missing drawing, anchor or marker throws first and is
                // reported as a null value instead.
                Flag = compare(rs.Trim(), ObjData.Trim());
                if(!Flag)
                {
                    err = errs[2];
                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
            return Flag;
        }

        private Boolean compare(String s, String a)
        {
            Boolean Flag = false;
            if (Compare == "1")
            {
                if (s == a)
                {
                    Flag = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName +
                             "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            else if (Compare == "2")
            {
                // The '^'-separated alternatives come from ObjData and are checked by
                // exfunc.CheckStringExist. Modes other than "1" or "2" return false without
                // logging.
                String[] Arr = ObjData.Trim().Split('^');
                if (exfunc.CheckStringExist(s, Arr, true) == false)
                {
                    log.WriteLine(lineNum + topic + ObjType + "." + PropertyName +
                               "錯誤，因比對錯誤");
                    Flag = false;
                }
                else
                {
                    Flag = true;
                }
            }

            return Flag;
        }
    }
}
