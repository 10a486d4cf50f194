/*
 * Checks one setting of a chart, or of the inline drawing holding it, in a student's Word
 * document. Score parses the pipe-separated encodeStr into private fields. It sends
 * paragraph_index_docprop rules to chkparagraph, which reads the drawing's name, and
 * chartspace_chart rules to chkchartspace, which reads the first chart part. Both checkers turn
 * the value into text and call compare. A mismatch sets err while compare logs the detail, and a
 * thrown exception logs a missing-value message with errs[2].
 */
using System;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml.Drawing.Charts;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Drawing.Wordprocessing;
using DocumentFormat.OpenXml;
using Drawing = DocumentFormat.OpenXml.Wordprocessing.Drawing;
using Run = DocumentFormat.OpenXml.Wordprocessing.Run;




namespace RalnoVex.word {
    class ChartScorer {
        private WordprocessingDocument Stu_doc;
        private string Compare = "";
        private string ObjType = "";
        private string ObjData = "";
        private string PropertyName = "";
        private string objIndex = "";
        private string lineNum = "";
        /// <summary>
        /// Pipe-separated rule with the same field positions as the anchor rules: 0 line, 3 mode, 4
        /// index, 5 type, 6 expected value, 7 property. There is no optional ninth field.
        /// </summary>
        public string encodeStr = "";
        public string errMsg = "";
        public StreamWriter log;
        public string err = "";
        private string[] errs = { "圖表設定錯誤", "文件內容錯誤", "找不到物件屬性" };
        private string topic = "第WP602題:";
        public ChartScorer(WordprocessingDocument s) {
            Stu_doc = s;
        }

        public bool Score() {
            // At least eight fields are needed, or the indexing below throws uncaught.
            string[] ary = encodeStr.Split('|');
            lineNum = ary[0].Trim() + ".";
            Compare = ary[3].Trim();
            objIndex = ary[4].Trim();
            ObjType = ary[5].Trim();
            ObjData = ary[6].Trim();
            PropertyName = ary[7].Trim();
            
            bool ret = false;
            err = "";
            // A rule matching neither branch returns false, with err empty and nothing logged.
            if(ObjType.ToLower() == "paragraph_index_docprop")
                ret = this.chkparagraph();
            else if (ObjType.ToLower().StartsWith("chartspace_chart"))//避免出現不同版本的chart->改用startWith
                ret = this.chkchartspace();

            return ret;
        }

        private bool chkparagraph() {
            bool ret = false;

            try {
                // objIndex picks a body child by position, so 3 means the fourth child. A
                // non-numeric index or one past the end throws and is caught below. The drawing
                // must be inline for the DocProperties lookup to succeed.
                Drawing d = Stu_doc.MainDocumentPart.Document.Body.ElementAt(Convert.ToInt32(objIndex)).GetFirstChild<Run>().GetFirstChild<Drawing>();
                DocProperties dp = d.GetFirstChild<Inline>().GetFirstChild<DocProperties>();
                if (PropertyName.ToLower().Trim() == "name") {
                    string s = dp.Name.Value.ToString();
                    ret = compare(s.Trim(), ObjData.Trim());
                }
            } catch {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[2];
                log.WriteLine(errMsg);
                return false;
            }
            // This is also reached when PropertyName is not name. No comparison runs, so the rule
            // fails with errs[1] and no log line.
            if (!ret)
                err = errs[1];
            return ret;
        }

        private bool chkchartspace() {
            bool ret = false;
            try {
                // Only the first chart part is examined. When the document has no chart part,
                // First throws into the catch.
                Chart c = Stu_doc.MainDocumentPart.ChartParts.First().ChartSpace.GetFirstChild<Chart>();
                string s = "";
                // These labels must match ObjType exactly, unlike the lowercased prefix test in
                // Score. An unmatched type or property leaves s empty, so the rule passes only
                // when ObjData is empty too.
                switch (ObjType) {
                    case "chartspace_chart_view3d":
                        View3D view = c.GetFirstChild<View3D>();
                        switch (PropertyName.ToLower().Trim()) {
                            case "rotatex":
                                s = view.RotateX.Val.ToString();
                                break;
                            case "rotatey":
                                s = view.RotateY.Val.ToString();
                                break;
                            case "depthpercent":
                                s = view.DepthPercent.Val.ToString();
                                break;
                        }
                        break;
                    case "chartspace_chart_bar3dchart":
                        Bar3DChart b3d = c.GetFirstChild<PlotArea>().GetFirstChild<Bar3DChart>();
                        if (PropertyName.ToLower().Trim() == "bargrouping")
                            s = b3d.BarGrouping.Val.ToString();
                        break;
                    case "chartspace_chart_barchartseries":
                        // Reads the first series of the first 3-D bar chart in the plot area.
                        BarChartSeries bcs = c.GetFirstChild<PlotArea>().GetFirstChild<Bar3DChart>().GetFirstChild<BarChartSeries>();
                        if (PropertyName.ToLower().Trim() == "invertifnegative")
                            s = bcs.InvertIfNegative.Val.ToString();
                        else if (PropertyName.ToLower().Trim() == "order")
                            s = bcs.Order.Val.ToString();
                        break;
                    case "chartspace_chart_barchartseriesdlbsv":
                        // Reads the show-value flag of that same series' data labels.
                        ShowValue sv = c.GetFirstChild<PlotArea>().GetFirstChild<Bar3DChart>().GetFirstChild<BarChartSeries>().GetFirstChild<DataLabels>().GetFirstChild<ShowValue>();
                        if (PropertyName.ToLower().Trim() == "val")
                            s = sv.Val.ToString();
                        break;
                }
                ret = compare(s.Trim(), ObjData.Trim());
            } catch {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[2];
                log.WriteLine(errMsg);
                return false;
            }
            if (!ret)
                err = errs[0];
            return ret;
        }

        private bool compare(string s, string a) {
            bool ret = false;
            // Mode 1, an exact case-sensitive match, is the only mode handled. Any other mode
            // returns false without logging.
            if (Compare == "1") {
                if (s.Equals(a))
                    ret = true;
                else {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }


            return ret;
        }
    }
}
