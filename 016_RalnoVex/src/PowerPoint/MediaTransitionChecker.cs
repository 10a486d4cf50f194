/*
 * Scores a media or transition property on one slide from a pipe-delimited instruction that may
 * carry a ninth field naming a picture. Score parses encodeStr, finds the slide, clears err and
 * dispatches on ObjType to chkpicturebyname, chkalternate or chktimeau. Each reads one value and
 * checks it against ObjData, through compare or, for picture content, through a substring search
 * of the encoded image. On failure each sets err to an entry of errs. log must be set before Score
 * is called, because failures write to it.
 */
using System;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Presentation;
using Picture = DocumentFormat.OpenXml.Presentation.Picture;
using DocumentFormat.OpenXml.Drawing;
using DocumentFormat.OpenXml;
using System.IO;

namespace RalnoVex.PowerPoint
{
    class MediaTransitionChecker
    {
        PresentationDocument Stu_doc;
        public StreamWriter log;

        private string Compare = "";
        private string ObjGet = "";
        private string ObjData = "";
        private string SlideIdx = "";
        private string ObjType = "";
        private string PropertyName = "";
        private string ObjIndex = "";
        /// <summary>
        /// Keeps its previous value when a later instruction has only eight fields, since Score
        /// assigns it only when a ninth field exists.
        /// </summary>
        private string ObjName = "";
        private string lineNum = "";
        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// Index 2 is the last entry and is what errs.Length - 1 picks in every catch block.
        /// </summary>
        private string[] errs = { "轉場設定錯誤", "視訊設定錯誤", "找不到物件屬性"};

        private string topic = "第PP404題:";

        public MediaTransitionChecker(PresentationDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            bool r = false;
            string[] afterencode = encodeStr.Split('|');
            lineNum = afterencode[0].Trim() + ".";
            Compare = afterencode[3].Trim();
            SlideIdx = afterencode[4].Trim();
            ObjType = afterencode[5].Trim();
            PropertyName = afterencode[6].Trim();
            ObjData = afterencode[7].Trim();
            if (afterencode.Length >= 9)
            {
                ObjName = afterencode[8].Trim();
            }

            // A non-numeric slide field makes Convert.ToInt32 throw here, outside any try block.
            SlidePart slide = pptfunc.getSlidePart3(Stu_doc.PresentationPart, Convert.ToInt32(SlideIdx));
            if (slide == null)
            {
                log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到投影片");
                err = errs[2];
                return false;
            }

            // Reset here so that, when no ObjType branch matches, the false result leaves err
            // empty instead of holding an earlier call's value; that path writes no log line.
            err = "";
            // StartsWith lets types with a suffix after picture_byname or altercontent reach the
            // same check, while timing_au must match exactly after lowercasing.
            if (ObjType.Trim().ToLower().StartsWith("picture_byname"))
            {
                r = chkpicturebyname(slide);
            }
            else if (ObjType.Trim().ToLower().StartsWith("altercontent"))
            {
                r = chkalternate(slide);
            }
            else if (ObjType.Trim().ToLower() == "timing_au")
            {
                r = chktimeau(slide);
            }
            return r;
        }

        private bool chktimeau(SlidePart sp)
        {
            try
            {
                bool r = false;
                // Takes the first Audio element directly under the root parallel node's child
                // list; if it is absent, the next access throws and is caught.
                Audio a = sp.Slide.Timing.TimeNodeList.ParallelTimeNode.CommonTimeNode.ChildTimeNodeList.GetFirstChild<Audio>();
                if (PropertyName.Trim().ToLower() == "repeatcount")
                {
                    string cs = a.CommonMediaNode.CommonTimeNode.RepeatCount.Value.ToString();
                    r = compare(cs.Trim(), ObjData.Trim());
                }
                // Any property other than repeatcount leaves r false and sets errs[1] without a
                // log line.
                if (!r)
                {
                    err = errs[1];
                }
                return r;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private bool chkalternate(SlidePart sp)
        {
            try
            {
                Transition t = sp.Slide.GetFirstChild<AlternateContent>().GetFirstChild<AlternateContentChoice>().GetFirstChild<Transition>();
                string infostr = "";
                switch (PropertyName.Trim().ToLower())
                {
                    case "advanceaftertime":
                        // The attribute converts implicitly to string; when it is absent, control
                        // ends in the catch below.
                        infostr = t.AdvanceAfterTime;
                        break;
                    case "innerxml":
                        infostr = t.InnerXml;
                        break;
                }
                bool rs = compare(infostr.Trim(), ObjData.Trim());
                if (!rs)
                {
                    err = errs[0];
                }
                return rs;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private bool chkpicturebyname(SlidePart sp)
        {
            try
            {
                bool r = false;
                Picture p = pptfunc.getPictureByName1(sp, ObjName);
                string infostr = "";
                switch (PropertyName.Trim().ToLower())
                {
                    case "action":
                        // Casts the click hyperlink to the base HyperlinkType to read its action
                        // text; a picture without a click hyperlink throws and is caught.
                        infostr = ((HyperlinkType)p.NonVisualPictureProperties.NonVisualDrawingProperties.HyperlinkOnClick).Action;
                        r = compare(infostr.Trim(), ObjData.Trim());
                        break;
                    case "innertext":
                        // Embed holds the relationship id of the picture's image, which
                        // pptfunc.getbase64FromStream receives together with the slide.
                        string picId = p.GetFirstChild<DocumentFormat.OpenXml.Presentation.BlipFill>().Blip.Embed;
                        string base64 = pptfunc.getbase64FromStream(sp, picId);
                        if (base64 != "")
                        {
                            // Matches by substring of the encoded text and returns directly, so
                            // the Compare mode is ignored for this property and a mismatch sets
                            // errs[0].
                            if (base64.IndexOf(ObjData.Trim()) > -1)
                            {
                                return true;
                            }
                            else
                            {
                                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為檔案內容比對錯誤";
                                err = errs[0];
                                log.WriteLine(errMsg);
                                return false;
                            }
                        }
                        // An empty encoded result falls through with r false, giving errs[1] and
                        // no log line.
                        break;

                }

                if (!r)
                {
                    err = errs[1];
                }
                return r;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        //比對
        private bool compare(string s, string a)
        {
            bool r = false;
            // Mode 1 is ordinal equality and mode 2 an ordinal substring test; any other mode
            // returns false without logging.
            if (Compare == "1") //必須完全一樣
            {
                if (s.Equals(a))
                {
                    r = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            else if (Compare == "2") //包含
            {
                if (s.Contains(a))
                {
                    r = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            return r;
        }
    }
}
