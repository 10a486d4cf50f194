/*
 * Checks the reflection effect on an anchored picture in a student's Word document. Score parses
 * encodeStr, and when getObjecFirst is set with a non-empty objectString it locates the picture's
 * run with getRun. It then passes that run to chkanchorpic. chkanchorpic walks from the run
 * through the drawing's graphic to the picture's effect list. It compares one reflection attribute
 * as text through compare, or for distance tests that the attribute is absent.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using DocumentFormat.OpenXml.Drawing.Wordprocessing;
using Anchor = DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Drawing;
using DocumentFormat.OpenXml.Drawing.Pictures;
using Run = DocumentFormat.OpenXml.Wordprocessing.Run;
using Paragraph = DocumentFormat.OpenXml.Wordprocessing.Paragraph;
using Picture = DocumentFormat.OpenXml.Drawing.Pictures.Picture;


namespace RalnoVex.word {
    class PictureAnchorScorer {
        private WordprocessingDocument Stu_doc;
        private string Compare = "";
        private string ObjType = "";
        private string ObjData = "";
        private string PropertyName = "";
        private string objIndex = "";
        private string lineNum = "";
        public string encodeStr = "";
        public string errMsg = "";
        public StreamWriter log;
        /// <summary>
        /// Comma-separated locator. Token 0 is the lookup kind and token 2 is the exact description
        /// of the wanted picture.
        /// </summary>
        public string objectString = "";
        public bool getObjecFirst = false;
        private Run run;
        public string err = "";
        /// <summary>
        /// Index 0 is set when a reflection value does not match, and index 1 when the run or a
        /// property cannot be read.
        /// </summary>
        private string[] errs = { "圖片設定錯誤", "找不到物件屬性" };
        private string topic = "第WP603題:";
        public PictureAnchorScorer(WordprocessingDocument s) {
            Stu_doc = s;
        }

        public bool Score() {
            string[] ary = encodeStr.Split('|');
            lineNum = ary[0].Trim() + ".";
            Compare = ary[3].Trim();
            objIndex = ary[4].Trim();
            ObjType = ary[5].Trim();
            ObjData = ary[6].Trim();
            PropertyName = ary[7].Trim();
            // A ninth field, when present, overrides the index from field 4.
            if (ary.Length > 8)
                objIndex = ary[8].Trim();
            bool ret = false;
            err = "";
            // Without a locator, Score returns false with nothing logged.
            if (getObjecFirst && objectString != "") {
                Run run = this.getRun();
                if (run == null) {
                    errMsg = lineNum + topic + "錯誤，找不到段落屬性";
                    err = errs[1];
                    log.WriteLine(errMsg);
                    return false;
                }
                ret = this.chkanchorpic(run);
            }
            return ret;
        }

        
      
        private Run getRun() {
            string[] objarray = objectString.Split(',');
            if (objarray[0] == "pa_drawing_anchor_docprop") {
                // Only the second body element is searched, and it must be a Paragraph or this
                // cast throws outside any try.
                Paragraph paragraph = (Paragraph)Stu_doc.MainDocumentPart.Document.Body.ElementAt(1);
                IEnumerable<Run> lstRuns = paragraph.Elements<Run>();
                foreach (Run r in lstRuns) {
                    try {
                        Anchor a = r.GetFirstChild<Drawing>().GetFirstChild<Anchor>();
                        DocProperties dp = a.GetFirstChild<DocProperties>();
                        // This is a whole-text match after trimming: the description Logo picture
                        // does not match the token Logo.
                        if (dp.Description.Value.ToString().Trim().Equals(objarray[2].ToString()))
                            return r;

                    } catch {
                        continue;
                    }
                }
            }
            return null;
        }

        private bool chkanchorpic(Run r) {
            try {
                bool ret = false;
                string s = "";
                if (ObjType.ToLower().Trim() == "pa_drawing_anchor_pic_ref") {
                    // Any missing link in this chain throws and is reported by the catch below
                    // with errs[1].
                    EffectList effectList = r.GetFirstChild<Drawing>().GetFirstChild<Anchor>().GetFirstChild<Graphic>().GraphicData.GetFirstChild<Picture>().ShapeProperties.GetFirstChild<EffectList>();
                    switch (PropertyName.ToLower().Trim()) {
                        case "startopacity":
                            // The value is compared as a decimal string, so ObjData 50000 matches
                            // a stored 50000.
                            s = effectList.Reflection.StartOpacity.Value.ToString();
                            ret = compare(s.Trim(), ObjData.Trim());
                            break;
                        case "endposition":
                            s = effectList.Reflection.EndPosition.Value.ToString();
                            ret = compare(s.Trim(), ObjData.Trim());
                            break;
                        case "blurradius":
                            s = effectList.Reflection.BlurRadius.Value.ToString();
                            ret = compare(s.Trim(), ObjData.Trim());
                            break;
                        case "distance":
                            // Only the expectation null is tested. Any other ObjData leaves ret
                            // false without a log line.
                            if (ObjData.Trim() == "null")
                                if (effectList.Reflection.Distance == null) {
                                    ret = true;
                                    // This break leaves the switch with a pass, since no
                                    // comparison through compare applies here.
                                    break;
                                } else {
                                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為距離不是空值";
                                    log.WriteLine(errMsg);
                                }
                            break;
                    }
                }
                // Unknown types or properties also end here, failing with errs[0].
                if (!ret)
                    err = errs[0];
                return ret;
            } catch {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[1];
                log.WriteLine(errMsg);
                return false;
            }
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
