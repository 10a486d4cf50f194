/*
 * Scores one text check on a slide of a PowerPoint answer, configured by the pipe-separated
 * encodeStr spec. Score parses the fields, fetches the slide, resets err and dispatches to
 * chktextbox for a named shape or chkslide for the whole slide's text. Both pass their string to
 * compare, which supports exact matching (mode "1") and substring matching (mode "2"). Callers set
 * log and encodeStr first; err and errMsg then report the outcome. ObjName keeps its previous
 * value when a spec has no ninth field.
 */
using System;
using System.Linq;

using System.Windows.Forms;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Drawing;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Validation;
using DocumentFormat.OpenXml.Presentation;
using System.IO;
namespace RalnoVex.PowerPoint
{
    class SlideTextScorer103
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
        /// chkslide reports index 0, chktextbox index 1, and catch blocks and a missing slide
        /// report the last entry.
        /// </summary>
        string[] errs = new string[] { "投影片設定錯誤", "頁尾設定錯誤", "找不到物件屬性" };
        string topic = "第PP103題:";
        public SlideTextScorer103(PresentationDocument s)
        {
            this.Stu_doc = s;
        }
        public bool Score()
        {
            bool rZ = default(bool);
            rZ = false;
            // Fields: 0 line number, 3 compare mode, 4 slide index, 5 object type, 6 property, 7
            // expected value, optional 8 object name. A spec with fewer than eight fields throws
            // here, uncaught.
            string[] encarr = encodeStr.Split('|');
            lineNum = encarr[0].Trim() + ".";
            Compare = encarr[3].Trim();
            SlideIdx = encarr[4].Trim();
            ObjType = encarr[5].Trim();
            PropertyName = encarr[6].Trim();
            ObjData = encarr[7].Trim();
            if (encarr.Length >= 9)
                ObjName = encarr[8].Trim();
            SlidePart sp = pptfunc.getSlidePart3(Stu_doc.PresentationPart, Convert.ToInt32(SlideIdx));
            if (sp == null)
            {
                log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到投影片");
                err = errs[2];
                return false;
            }
            // err is cleared only once the slide exists, so the missing-slide path keeps errs[2].
            err = "";
            switch ((ObjType.Trim().ToLower() ?? ""))
            {
                case "textbox_byname":
                    {
                        rZ = chktextbox(sp);
                        break;
                    }

                case "slide_text":
                    {
                        rZ = chkslide(sp);
                        break;
                    }
            }

            return rZ;
        }
        private bool chktextbox(SlidePart sp)
        {
            try 
            {
                bool rZ = default(bool);
                rZ = false;
                string txt = "";
                if (PropertyName.Trim().ToLower() == "innertext")
                {
                    // A missing shape makes InnerText throw, and the catch reports it.
                    txt = pptfunc.getShapeByName(sp, ObjName).InnerText;
                    rZ = compare(txt.Trim(), ObjData.Trim());
                }
                else if (PropertyName.Trim().ToLower() == "exist")
                {
                    // The reference is whatever getSlidePart3 returns for index 1; a shape absent
                    // from that slide always yields "[not null]".
                    if (pptfunc.getShapeByName1(pptfunc.getSlidePart3(Stu_doc.PresentationPart,1), ObjName) != null)
                    {//此文字方塊原來存在
                        if (pptfunc.getShapeByName1(sp, ObjName) == null)
                        {//但現在被移除
                            txt = "[null]";
                        }
                        else
                        {
                            txt = "[not null]";
                        }
                    }
                    else
                    {
                        txt = "[not null]";
                    }
                    rZ = compare(txt.Trim(), ObjData.Trim());
                }
                // An unrecognised property leaves rZ false and sets errs[1] without logging.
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
        private bool chkslide(SlidePart sp)
        {
            try
            {
                bool rZ = default(bool);
                rZ = false;
                string txt = "";
                if (PropertyName.Trim().ToLower() == "innertext")
                {
                    // Slide.InnerText joins all text on the slide with no separators, so a title
                    // "Hello" and body "World" read "HelloWorld". Mode "2" lets a single fragment
                    // such as "World" match.
                    txt = sp.Slide.InnerText;
                    rZ = compare(txt.Trim(), ObjData.Trim());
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
        /// Modes other than "1" and "2" return false without logging.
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
            else if (Compare == "2")
            {
                // Mode "2" passes when s contains a as an ordinal substring, so an empty ObjData
                // always passes. The failure message uses the same "not equal" wording as mode
                // "1".
                if (s.Contains(a))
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
