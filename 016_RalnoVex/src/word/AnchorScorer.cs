/*
 * Scores one property of an anchored (floating) picture in a student's Word document against an
 * expected value. The caller sets encodeStr, objectString, getObjecFirst and log, then calls
 * Score. Score parses the pipe-separated rule into the private fields, finds the picture's run
 * with getRun and hands it to chkanchor. chkanchor turns the chosen anchor setting into text for
 * compare. A failure writes a detailed errMsg to log and sets err to one of the short messages in
 * errs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using DocumentFormat.OpenXml.Drawing.Wordprocessing;
using DocumentFormat.OpenXml;

namespace RalnoVex.word {
    class AnchorScorer {
        private WordprocessingDocument Stu_doc;
        /// <summary>
        /// Score fills these from encodeStr, and chkanchor and compare read them, so Score must
        /// parse the current rule before any check runs.
        /// </summary>
        private string Compare = "";
        private string ObjType = "";
        private string ObjData = "";
        private string PropertyName = "";
        private string objIndex = "";
        private string lineNum = "";
        /// <summary>
        /// Pipe-separated rule. Field 0 is the line number, 3 the compare mode, 4 the object index,
        /// 5 the object type, 6 the expected value and 7 the property name. An optional field 8
        /// replaces the index, and fields 1 and 2 are not read.
        /// </summary>
        public string encodeStr = "";
        public string errMsg = "";
        /// <summary>
        /// Must be assigned before Score reaches any failure path, because every logged failure
        /// calls WriteLine on it.
        /// </summary>
        public StreamWriter log;
        /// <summary>
        /// Comma-separated locator. getRun reads token 0 as the lookup kind and token 2 as the text
        /// to look for in a picture's description.
        /// </summary>
        public string objectString = "";
        public bool getObjecFirst = false;
        public string err = "";
        /// <summary>
        /// By index: 0 is set for a wrong width, 1 for wrong overlap or behind-text flags, 2 for a
        /// wrong position, and 3 when the run or a property cannot be read.
        /// </summary>
        private string[] errs = { "圖片大小設定錯誤", "文繞圖設計錯誤", "圖片位置設定錯誤", "找不到物件屬性" };
        private string topic = "第WP601題:";
        public AnchorScorer(WordprocessingDocument s) {
            Stu_doc = s;
        }

        public bool Score() {

            // Fewer than eight fields makes the indexing below throw, and nothing here catches it.
            // For example, 7|a|b|1|0|pa_drawing_anchor|True|behinddoc gives lineNum 7., Compare 1,
            // ObjData True and PropertyName behinddoc.
            string[] ary = encodeStr.Split('|');
            lineNum = ary[0].Trim() + ".";
            Compare = ary[3].Trim();
            objIndex = ary[4].Trim();
            ObjType = ary[5].Trim();
            ObjData = ary[6].Trim();
            PropertyName = ary[7].Trim();
            if (ary.Length > 8)
                objIndex = ary[8].Trim();
            bool ret = false;

            // Without a locator no lookup happens, so Score returns false with nothing logged and
            // err unchanged.
            if (getObjecFirst && objectString != "") {
                Run run = this.getRun();
                if (run == null) {
                    errMsg = lineNum + topic + "錯誤，找不到段落屬性";
                    err = errs[3];
                    log.WriteLine(errMsg);
                    return false;
                }
                ret = this.chkanchor(run);
            }
         
            return ret;
        }

        
        private Run getRun() {
            string[] objarray = objectString.Split(',');
            // Only the pa_drawing_anchor_docprop kind is handled. Any other kind yields null,
            // which Score reports as a missing paragraph.
            if (objarray[0] == "pa_drawing_anchor_docprop") {
                // Only the first body element is searched, and it must be a Paragraph or this cast
                // throws outside any try.
                Paragraph paragraph = (Paragraph)Stu_doc.MainDocumentPart.Document.Body.ElementAt(0);
                IEnumerable<Run> lstRuns = paragraph.Elements<Run>();
                foreach (Run r in lstRuns) {
                    // A run lacking a drawing, an anchor, DocProperties or a description throws
                    // here and is skipped, so the first matching run wins. With fewer than three
                    // tokens in objectString, every run is skipped the same way and null is
                    // returned.
                    try {
                        Anchor a = r.GetFirstChild<Drawing>().GetFirstChild<Anchor>();
                        DocProperties dp = a.GetFirstChild<DocProperties>();
                        // This is a substring match after trimming: the description Logo picture 1
                        // matches the token picture.
                        if (dp.Description.Value.ToString().Trim().Contains(objarray[2].ToString()))
                            return r;
                    } catch {
                        continue;
                    }
                }
            }
            return null;
        }

        private bool chkanchor(Run r) {
            bool ret = false;
            Anchor anchor = null;
            Extent extent = null;
            err = "";
            try {
                // An unknown object type or property name leaves ret false, with err empty and
                // nothing logged.
                switch (ObjType.ToLower()) {
                    case "pa_drawing_anchor":
                        anchor = r.GetFirstChild<Drawing>().GetFirstChild<Anchor>();
                        if (PropertyName.Trim().ToLower() == "allowoverlap") {
                            // bool.ToString gives True or False, so ObjData must use that
                            // capitalisation.
                            bool b = (bool)anchor.AllowOverlap.Value;
                            string ss = b.ToString();
                            ret = compare(ss.Trim(), ObjData.Trim());
                            if (!ret)
                                err = errs[1];
                        }
                        else if (PropertyName.Trim().ToLower() == "behinddoc") {
                            bool b = (bool)anchor.BehindDoc.Value;
                            string ss = b.ToString();
                            ret = compare(ss.Trim(), ObjData.Trim());
                            if (!ret)
                                err = errs[1];
                        }

                        break;
                    case "pa_drawing_anchor_extent":
                        anchor = r.GetFirstChild<Drawing>().GetFirstChild<Anchor>();
                        extent = anchor.GetFirstChild<Extent>();
                        if (PropertyName.Trim().ToLower() == "cx") {
                            // The width is in EMUs and is compared as a decimal string. A 2-inch
                            // picture is 1828800, so ObjData must be exactly 1828800.
                            long i = extent.Cx.Value;
                            string ss = i.ToString();
                            ret = compare(ss.Trim(), ObjData.Trim());
                            if (!ret)
                                err = errs[0];
                        }
                        break;
                    case "pa_drawing_anchor_horizontalposition":
                        anchor = r.GetFirstChild<Drawing>().GetFirstChild<Anchor>();
                        if (PropertyName.Trim().ToLower() == "relativefrom") {
                            string s = anchor.HorizontalPosition.RelativeFrom.Value.ToString();
                            ret = compare(s.Trim(), ObjData.Trim());
                            if (!ret)
                                err = errs[2];
                        }
                        else if (PropertyName.Trim().ToLower() == "innertext") {
                            // InnerText joins the text of the position's children, such as an
                            // offset or an alignment word.
                            string s = anchor.HorizontalPosition.InnerText;
                            ret = compare(s.Trim(), ObjData.Trim());
                            if (!ret)
                                err = errs[2];
                        }
                        break;
                    case "pa_drawing_anchor_vertivalposition":
                        anchor = r.GetFirstChild<Drawing>().GetFirstChild<Anchor>();
                        if (PropertyName.Trim().ToLower() == "relativefrom") {
                            string s = anchor.VerticalPosition.RelativeFrom.Value.ToString();
                            ret = compare(s.Trim(), ObjData.Trim());
                            if (!ret)
                                err = errs[2];
                        }
                        else if (PropertyName.Trim().ToLower() == "innertext") {
                            string s = anchor.VerticalPosition.InnerText;
                            ret = compare(s.Trim(), ObjData.Trim());
                            if (!ret)
                                err = errs[2];
                        }
                        break;
                }
            } catch {
                // Any element or attribute missing on the paths above throws and is reported here
                // with errs[3].
                errMsg = lineNum + topic + ObjType + "錯誤，因為空值";
                err = errs[3];
                log.WriteLine(errMsg);
                return false;
            }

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
