/*
 * Grades a line chart or a cell comment on one worksheet against a '|'-separated rule that is
 * placed in encodeStr before Score runs. Score parses the fields, resolves the sheet through
 * exfunc, and sends comment rules straight to chkcomment. All other rules take the first chart
 * part of the sheet's drawing and pass its Chart element to a check chosen by the object type.
 * Each check pulls one value from the chart XML and hands it to compare, which tests for exact
 * equality or containment depending on the mode field. Failures set err from errs and write a line
 * to the log writer, which must already be open.
 */
using System;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System.IO;
using DocumentFormat.OpenXml.Drawing.Charts;

namespace RalnoVex.excel
{
   
    internal class ChartAndCommentScorer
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
        /// 5 sheet name, 6 cell address (an index for marker rules), 7 object type, 8 property, 9
        /// expected value.
        /// </summary>
        private string[] _StrScore;
        //除錯訊息
        public string encodeStr = "", errMsg = "", err = "";
        public StreamWriter log;
        private Worksheet Stu_ws;
        private string[] errs = new string[] {"圖表類型設定錯誤","圖表資料來源錯誤","圖表標題錯誤","註解文字錯誤","找不到物件屬性"};
        private string topic = "第EX304題:";
        public ChartAndCommentScorer(SpreadsheetDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            Boolean Flag = false;//回傳值

            // At least ten fields are needed. This parsing runs before the try, so a short rule
            // throws out of Score instead of being logged.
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
            // A missing sheet is reported with errs[2] and stops scoring before any chart access.
            if (Stu_ws == null)
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName +
                         "錯誤，因為找不到工作表";
                err = errs[2];
                log.WriteLine(errMsg);
                return false;
            }
            try
            {
                // Comment rules return here, before the chart lookup, so a sheet with comments but
                // no chart can still be graded.
                if (ObjType.Trim().ToLower() == "cell_comment")
                    return chkcomment();
                // First() throws when the drawing has no chart parts, and a missing drawing part
                // gives a null dereference. Both go to the catch below and are reported as a null
                // value.
                ChartPart p = Stu_ws.WorksheetPart.DrawingsPart.ChartParts.First();
                if (p == null)
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName +
                             "錯誤，因為找不到圖表";
                    err = "因為找不到圖表";
                    log.WriteLine(errMsg);
                    return false;
                }
                Chart ct = p.ChartSpace.GetFirstChild<Chart>();
                // Object types that match no case, such as "chart_title" with a different
                // property, leave Flag false.
                switch(ObjType.Trim().ToLower())
                {
                    case "chart_c":
                        Flag = chkchartype(ct);
                        break;
                    case "chart_series":
                        Flag = chkchartseries(ct);
                        break;
                    case "chart_maker":
                        Flag = chkchartmarker(ct);
                        break;
                    case "chart_title":
                        Flag = chkcharttitle(ct);
                        break;
                    case "cell_comment":
                        Flag = chkcomment();
                        break;
                    
                }
                if(ObjType.Trim().ToLower() == "chart_c")
                    Flag = chkchartype(ct);
                else if(ObjType.Trim().ToLower() == "chart_series")
                {
                    Flag = chkchartseries(ct);

                }
                else if(ObjType.Trim().ToLower().StartsWith("chart_maker"))
                {
                    Flag = chkchartmarker(ct);
                }
                else if (ObjType.Trim().ToLower().StartsWith("chart_title"))
                {
                    Flag = chkcharttitle(ct);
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
        /// The sheet's comments part must exist; without it the dereference throws, and the catch
        /// reports a null value with the last errs entry.
        /// </summary>
        private bool chkcomment()
        {
            try
            {
                Boolean Flag = false;//回傳值

                foreach (Comment c in Stu_ws.WorksheetPart.WorksheetCommentsPart.Comments.CommentList.Elements<Comment>().ToList())
                {
                    // References are matched case-insensitively against the rule's cell address,
                    // for example "b2" matches "B2". Only the first matching comment is compared.
                    if (c.Reference.Value.ToString().ToLower() == CellAddress.ToLower())
                    {
                        String innertext = c.CommentText.InnerText.ToString();
                        Flag = compare(innertext.Trim(), ObjData.Trim());
                        break;
                    }
                }
                // No matching comment, and a comparison that fails, both end here with errs[3].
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

        private bool chkchartmarker(Chart ct)
        {
            try
            {

                // For marker rules the cell-address field holds a zero-based series index. For
                // example "1" picks the second LineChartSeries under the first LineChart. A
                // non-numeric value or an index out of range throws into the catch.
                DocumentFormat.OpenXml.Drawing.Charts.LineChartSeries d = ct.GetFirstChild<PlotArea>().GetFirstChild<LineChart>().Descendants<DocumentFormat.OpenXml.Drawing.Charts.LineChartSeries>().ToList()[Convert.ToInt32(CellAddress)];
                String res = "";

                // A property other than size or symbol leaves res empty for the comparison.
                if (PropertyName.ToLower().Trim() == "size")
                {
                    res = d.Marker.Size.Val.ToString();
                }
                else if (PropertyName.ToLower().Trim() == "symbol")
                {
                    res = d.Marker.Symbol.Val.ToString();
                }
                Boolean Flag = compare(res.Trim(), ObjData.Trim());
                if(!Flag)
                {
                    err = errs[1];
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

        private bool chkcharttitle(Chart ct)
        {
            try
            {
                Boolean Flag = false;//回傳值

                // Only the "charttext" property is checked; any other property falls through with
                // Flag false and errs[2].
                if (PropertyName.ToLower().Trim() == "charttext")
                {
                    // InnerText joins the text of every run in the title, so a title split across
                    // several runs is compared as one string.
                    var cy = ct.Title.ChartText.InnerText;
                    Flag = compare(cy.Trim(), ObjData.Trim());
                }
                if (!Flag)
                {
                    err = errs[2];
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

        private bool chkchartype(Chart ct)
        {
            try
            {
                Boolean Flag = false;//回傳值

                // For "charttype" the expected value is not consulted; the rule passes whenever
                // the plot area contains a LineChart.
                if (PropertyName.Trim().ToLower() == "charttype")
                {
                    if (ct.GetFirstChild<PlotArea>().GetFirstChild<LineChart>() == null)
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
                else if (PropertyName.Trim().ToLower() == "grouping")
                {
                    // Grouping is compared through its string form; a chart with no grouping
                    // element throws into the catch.
                    String ch = ct.GetFirstChild<PlotArea>().GetFirstChild<LineChart>().Grouping.Val.ToString();
                    Flag = compare(ch.Trim(), ObjData.Trim());
                    if (!Flag)
                    {
                        err = errs[0];
                    }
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

        private bool chkchartseries(Chart ct)
        {
            try
            {
                Boolean Flag = false;//回傳值

                // Only the first LineChart and its first series are examined; any other series are
                // ignored.
                LineChart l = ct.GetFirstChild<PlotArea>().GetFirstChild<LineChart>();
                if (l != null)
                {
                    LineChartSeries c1 = l.GetFirstChild<LineChartSeries>();
                    if (c1 != null)
                    {
                        if (PropertyName.ToLower().Trim() == "innertext")
                        {
                            // InnerText concatenates every text node under the series, such as
                            // formula references and cached labels and values, so the search below
                            // matches fragments of any of them.
                            String ys = c1.InnerText;

                            // Every '^'-separated piece must occur somewhere in that text. For
                            // example "$A$2^Sales" needs both pieces, and the first missing piece
                            // stops the loop with errs[1]. An empty piece always matches, because
                            // IndexOf("") is 0.
                            foreach (string s in ObjData.Trim().Split('^'))
                            {
                                if (ys.IndexOf(s) == -1)
                                {
                                    log.WriteLine(lineNum + topic + ObjType + "." + PropertyName +
                                              "錯誤，因找不到" + s);
                                    Flag = false;
                                    err = errs[1];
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
                // Mode "2" passes when the actual text contains the expected text; for example
                // actual "Total Sales" contains expected "Sales". Modes other than "1" or "2"
                // return false silently.
                if (s.Contains(a))
                {
                    Flag = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName +
                             "錯誤，因為" + s + "沒有包含" + a;
                    log.WriteLine(errMsg);
                }
            }

            return Flag;
        }
    }
}
