/*
 * Scores one check of a PowerPoint answer against an expected value, configured by a
 * pipe-separated spec in encodeStr. Score parses the spec into fields, then picks either a slide
 * (non-negative index) or the first slide master (negative index), and dispatches on the object
 * type to chktextbox or chkbg. Both checkers pass their extracted string through compare, which
 * reads the same fields. Callers set log and encodeStr before Score; afterwards err holds a short
 * failure category and errMsg the last logged message. Every parsed field is overwritten on each
 * Score call except ObjName, which is set only when the spec has a ninth field.
 */
using System;
using System.Linq;
using System.Windows.Forms;

using DocumentFormat.OpenXml.Drawing;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Presentation;
using Shape = DocumentFormat.OpenXml.Presentation.Shape;
using System.IO;
using DocumentFormat.OpenXml;

namespace RalnoVex.PowerPoint
{
    class BackgroundScorer104
    {
        PresentationDocument Stu_doc;
        public StreamWriter log;
        string Compare = "";
        string ObjGet = "";
        string ObjData = "";
        string SlideIdx = "";
        string ObjType = "";
        string PropertyName = "";
        string ObjIndex = "";
        string lineNum = "";
        string ObjName = "";

        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// Entry order matters: chkbg reports index 0, chktextbox index 1, and every catch block
        /// and the missing-slide path report the last entry.
        /// </summary>
        string[] errs = new string[] { "背景設定錯誤", "頁尾設定錯誤", "找不到物件屬性" };
        string topic = "第PP104題:";
        public BackgroundScorer104(PresentationDocument s)
        {
            this.Stu_doc = s;
        }
        public bool Score()
        {
            bool rZ = default(bool);
            rZ = false;
            // Spec fields by index are 0 line number, 3 compare mode, 4 slide index, 5 object
            // type, 6 property name, 7 expected data and optional 8 object name; fields 1 and 2
            // are not read. For example "7|x|y|1|2|textbox_byname|innertext|Hello|Title 1" sets
            // lineNum to "7.", Compare to "1", SlideIdx to "2" and ObjName to "Title 1". A spec
            // with fewer than eight fields throws here, outside any catch.
            string[] encarr = encodeStr.Split('|');
            lineNum = encarr[0].Trim() + ".";
            Compare = encarr[3].Trim();
            SlideIdx = encarr[4].Trim();
            ObjType = encarr[5].Trim();
            PropertyName = encarr[6].Trim();
            ObjData = encarr[7].Trim();
            if (encarr.Length >= 9)
                ObjName = encarr[8].Trim();
            SlidePart sp = default(SlidePart);
            SlideMasterPart sm = default(SlideMasterPart);
            // A negative slide index selects the slide master instead of a slide; a non-numeric
            // index makes Convert.ToInt32 throw.
            if (Convert.ToInt32(SlideIdx) >= 0)
            {
                sp = pptfunc.getSlidePart3(Stu_doc.PresentationPart, Convert.ToInt32(SlideIdx));
                if (sp == null)
                {
                    log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到投影片");
                    err = errs[2];
                    return false;
                }
                // Only "textbox_byname" is handled for slides; any other type leaves rZ false and
                // does not set err.
                switch ((ObjType.Trim().ToLower() ?? ""))
                {
                    case "textbox_byname":
                        {
                            rZ = chktextbox(sp);
                            break;
                        }
                }
            }
            else
            {
                // Only the first slide master is examined.
                sm = Stu_doc.PresentationPart.SlideMasterParts.ElementAt(0);
                if (sm == null)
                {
                    log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到母片");
                    err = "找不到母片";
                    return false;
                }
                switch ((ObjType.Trim().ToLower() ?? ""))
                {
                    case "slidemaster_bg":
                        {
                            rZ = chkbg(sm);
                            break;
                        }
                }
            }
            return rZ;
        }
        private bool chktextbox(SlidePart sp)
        {
            try
            {
                bool rZ = default(bool);
                // sh may be null here: for "innertext" that throws inside the try and lands in the
                // catch, while "exist" tests for null explicitly.
                Shape sh = pptfunc.getShapeByName1(sp, ObjName);
                string txt = "";
                switch ((PropertyName.Trim().ToLower() ?? ""))
                {
                    case "innertext":
                        {
                            txt = sh.TextBody.InnerText;
                            break;
                        }

                    case "exist":
                        {
                            // The named shape is first looked up on the slide that getSlidePart3
                            // returns for index 1. If it is present there, the result is "[null]"
                            // when the target slide lacks it and "[not null]" when the target
                            // slide has it; if it is absent there, the result is "[not null]". So
                            // an ObjData of "[null]" passes only when the shape is on that
                            // reference slide but not on the target slide.
                            if (pptfunc.getShapeByName1(pptfunc.getSlidePart3(Stu_doc.PresentationPart, 1), ObjName) != null)
                                if (sh == null) { txt = "[null]"; }
                                else
                                { txt = "[not null]"; }
                            else
                            { txt = "[not null]"; }
                            break;
                        }
                }
                // An unrecognised property leaves txt empty, so the check passes only when ObjData
                // is also empty under mode "1".
                rZ = compare(txt.Trim(), ObjData.Trim());
                if (!rZ)
                    err = errs[1];
                return rZ;
            }catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }
        private bool chkbg(SlideMasterPart mp)
        {
            try
            {
                bool rZ = false;
                // Reads the picture fill of the master's background; a missing Background,
                // BackgroundProperties or BlipFill throws and is reported by the catch.
                DocumentFormat.OpenXml.Drawing.BlipFill bf = mp.SlideMaster.CommonSlideData.Background.BackgroundProperties.GetFirstChild<DocumentFormat.OpenXml.Drawing.BlipFill>();
                if (PropertyName.Trim().ToLower() == "rotatewithshape")
                {
                    // bool.ToString yields "True" or "False", so ObjData must use exactly that
                    // capitalisation to pass the ordinal Equals in compare.
                    rZ = bf.RotateWithShape.Value;
                    string s = rZ.ToString();
                    rZ = compare(s.Trim(), ObjData.Trim());
                }
                else if (PropertyName.Trim().ToLower() == "innertext")
                {
                    // Finds the image part whose relationship id equals the blip's embed id,
                    // encodes its bytes as Base64 and searches that text for ObjData. A match
                    // returns true directly, bypassing compare and the Compare mode. An empty
                    // ObjData matches any such image, because IndexOf with an empty string returns
                    // 0.
                    string embId = bf.Blip.Embed.Value.ToString();
                    foreach (ImagePart i in mp.ImageParts)
                    {
                        if (mp.GetIdOfPart(i) == embId)
                        {
                            MemoryStream ms = new MemoryStream();
                            i.GetStream().CopyTo(ms);
                            byte[] b = ms.ToArray();
                            if (Convert.ToBase64String(b).IndexOf(ObjData.Trim()) > -1)
                                return true;
                        }
                    }
                }
                if (!rZ)
                    err = errs[0];
                return rZ;
            }catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }
        /// <summary>
        /// Only mode "1" (exact, case-sensitive equality) can succeed; any other Compare value
        /// returns false without logging. A mismatch logs both strings.
        /// </summary>
        private bool compare(string s, string a)
        {
            bool rZ = default(bool);
            rZ = false;
            if (Compare == "1")
            {
                if (s.Equals(a))
                    rZ = true;
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            return rZ;
        }
    }
}
