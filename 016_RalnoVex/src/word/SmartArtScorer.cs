/*
 * Checks a SmartArt graphic in a student's Word document: its frame position, its size, its aspect
 * lock and the preset geometry of one drawn shape. Score parses the pipe-separated encodeStr and
 * dispatches on the lowercased ObjType to one checker. Three checkers start from the body element
 * at objIndex and its first run's anchored drawing. chkdrawing instead reads the first persisted
 * diagram layout part. Each checker reduces the property to text for compare; a mismatch sets err,
 * and an exception logs a missing-value message with errs[2].
 */
using System;
using System.IO;
using System.Linq;

using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using DocumentFormat.OpenXml.Drawing.Wordprocessing;
using Anchor = DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Drawing;
using DocumentFormat.OpenXml.Drawing.Diagrams;
using Run = DocumentFormat.OpenXml.Wordprocessing.Run;
using NonVisualGraphicFrameDrawingProperties = DocumentFormat.OpenXml.Drawing.Wordprocessing.NonVisualGraphicFrameDrawingProperties;


namespace RalnoVex.word {
    class SmartArtScorer {
        private WordprocessingDocument Stu_doc;
        private string Compare = "";
        private string ObjType = "";
        private string ObjData = "";
        private string PropertyName = "";
        private string objIndex = "";
        private string lineNum = "";
        /// <summary>
        /// Pipe-separated rule: 0 line, 3 mode, 4 index, 5 type, 6 expected value, 7 property. At
        /// least eight fields are needed, or Score throws uncaught.
        /// </summary>
        public string encodeStr = "";
        public string errMsg = "";
        public StreamWriter log;
        public string err = "";
        private string[] errs = { "SmartArt設定錯誤", "版面配置設定錯誤", "找不到物件屬性" };
        private string topic = "第WP604題:";
        public SmartArtScorer(WordprocessingDocument s) {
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
            bool ret = false;
            err = "";
            // The last character, h or v, tells chkparundrawhv which position element to read.
            if (ObjType.ToLower() == "paragraph_index_run_draw_h" || ObjType.ToLower() == "paragraph_index_run_draw_v") {
                ret = this.chkparundrawhv(ObjType.ToLower().Substring(ObjType.Length - 1, 1));
            } else if (ObjType.ToLower() == "paragraph_index_run_draw_ex") {
                ret = this.chkparundrawex();
            } else if (ObjType.ToLower() == "paragraph_index_run_draw_np_gl") {
                ret = this.chkparundrawnpgl();
            } else if (ObjType.ToLower().StartsWith("drawing_sp")) {
                ret = this.chkdrawing();
            }
            // A type matching no branch returns false with err empty and nothing logged.
            return ret;
        }

        private bool chkdrawing() {
            try {
                // Only the first persisted layout part is read. If there is none, the index throws
                // into the catch.
                DiagramPersistLayoutPart dplp = Stu_doc.MainDocumentPart.Document.MainDocumentPart.DiagramPersistLayoutParts.ToList()[0];
                string s = "";
                // Only a single digit works: drawing_sp2 gives m = 2, the third shape. A non-digit
                // throws FormatException, and a shape past the end of the list also throws; both
                // are caught below.
                int m = Convert.ToInt32(ObjType.ToLower().Substring(ObjType.Length - 1, 1));
                PresetGeometry p = dplp.Drawing.ShapeTree.Elements<DocumentFormat.OpenXml.Office.Drawing.Shape>().ToList()[m].ShapeProperties.GetFirstChild<PresetGeometry>();
                // Any other property leaves s empty, which passes only against an empty ObjData.
                if (PropertyName.Trim().ToLower() == "preset") {
                    s = p.Preset.Value.ToString();
                }
                bool ret = compare(s.Trim(), ObjData.Trim());
                if (!ret)
                    err = errs[0];
                return ret;
            } catch {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[2];
                log.WriteLine(errMsg);
                return false;
            }


        }

        private bool chkparundrawnpgl() {
            bool ret = false;
            try {
                // objIndex picks a body child by position. Its first run must hold an anchored
                // drawing, or the chain below throws into the catch.
                Drawing d = Stu_doc.MainDocumentPart.Document.Body.ElementAt(Convert.ToInt32(objIndex)).GetFirstChild<Run>().GetFirstChild<Drawing>();
                Anchor anchor = d.Anchor;
                string s = "";
                GraphicFrameLocks gfl = null;
                NonVisualGraphicFrameDrawingProperties nvgfdp = anchor.GetFirstChild<NonVisualGraphicFrameDrawingProperties>();
                if (PropertyName.ToLower().Trim() == "nochangeaspect") {
                    gfl = nvgfdp.GraphicFrameLocks;
                    // bool.ToString gives True or False, so ObjData must use that capitalisation.
                    bool b = (bool)gfl.NoChangeAspect.Value;
                    s = b.ToString();
                    ret = compare(s.Trim(), ObjData.Trim());
                }
            } catch {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[2];
                log.WriteLine(errMsg);
                return false;
            }
            // This is also reached when the property is not nochangeaspect, failing with errs[0]
            // and no log line.
            if (!ret)
                err = errs[0];
            return ret;
        }

        private bool chkparundrawex() {
            try {
                Drawing d = Stu_doc.MainDocumentPart.Document.Body.ElementAt(Convert.ToInt32(objIndex)).GetFirstChild<Run>().GetFirstChild<Drawing>();
                string s = "";
                if (PropertyName.ToLower().Trim() == "cx") {
                    // The size is in EMUs, compared as text. A 1-inch width is 914400, so ObjData
                    // must be 914400.
                    s = d.Anchor.Extent.Cx.Value.ToString();
                } else if (PropertyName.ToLower().Trim() == "cy") {
                    s = d.Anchor.Extent.Cy.Value.ToString();
                }
                bool ret = compare(s.Trim(), ObjData.Trim());
                if (!ret)
                    err = errs[0];
                return ret;
            } catch {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[2];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private bool chkparundrawhv(string hv) {
            try {
                Drawing d = Stu_doc.MainDocumentPart.Document.Body.ElementAt(Convert.ToInt32(objIndex)).GetFirstChild<Run>().GetFirstChild<Drawing>();
                string s = "";
                if (hv == "h") {
                    if (PropertyName.ToLower().Trim() == "relativefrom") {
                        s = d.Anchor.HorizontalPosition.RelativeFrom.Value.ToString();
                    } else if (PropertyName.ToLower().Trim() == "horizontalalignment") {
                        // Text is the alignment word inside the position element, such as center.
                        // It only exists when the frame is aligned rather than offset, so its
                        // absence throws into the catch.
                        s = d.Anchor.HorizontalPosition.HorizontalAlignment.Text;
                    }
                } else if (hv == "v") {
                    if (PropertyName.ToLower().Trim() == "relativefrom") {
                        s = d.Anchor.VerticalPosition.RelativeFrom.Value.ToString();
                    } else if (PropertyName.ToLower().Trim() == "verticalalignment") {
                        s = d.Anchor.VerticalPosition.VerticalAlignment.Text;
                    }
                }
                bool ret = compare(s.Trim(), ObjData.Trim());
                // Position mismatches use errs[1], while the other checkers report mismatches with
                // errs[0].
                if (!ret)
                    err = errs[1];
                return ret;

            } catch {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[2];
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
