/*
 * Scores one transition property of a slide (its inner XML, duration or blinds direction) against
 * an expected value from the pipe-delimited encodeStr. Score parses the fields and finds the
 * slide. chkslideshowtransition reads the Transition inside the slide's first AlternateContent
 * choice and passes the chosen text to compare, which supports exact and substring matching. log
 * must be set before Score, and err holds an entry of errs after a failure.
 */
using System;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Presentation;
using DocumentFormat.OpenXml;
using System.IO;

namespace RalnoVex.PowerPoint
{
    class SlideTransitionChecker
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
        private string lineNum = "";
        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        private string[] errs = { "轉場設定錯誤", "找不到物件屬性"};

        private string topic = "第PP403題:";

        public SlideTransitionChecker(PresentationDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            // Fewer than eight fields makes the indexing below throw outside any try block, so the
            // exception reaches the caller.
            string[] afterencode = encodeStr.Split('|');
            lineNum = afterencode[0].Trim() + ".";
            Compare = afterencode[3].Trim();
            SlideIdx = afterencode[4].Trim();
            ObjType = afterencode[5].Trim();
            PropertyName = afterencode[6].Trim();
            ObjData = afterencode[7].Trim();

            // A non-numeric slide field makes Convert.ToInt32 throw here, also outside any try
            // block.
            SlidePart slide = pptfunc.getSlidePart3(Stu_doc.PresentationPart, Convert.ToInt32(SlideIdx));
            if (slide == null)
            {
                log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到投影片");
                err = errs[1];
                return false;
            }

            return chkslideshowtransition(slide);
        }

        private bool chkslideshowtransition(SlidePart sp)
        {
            try
            {
                Transition t = sp.Slide.GetFirstChild<AlternateContent>().GetFirstChild<AlternateContentChoice>().GetFirstChild<Transition>();
                string infostr = "";
                if (PropertyName.Trim().ToLower() == "innerxml")
                {
                    // InnerXml holds only the child elements, not the Transition's own attributes,
                    // so this reads the effect element while duration reads an attribute.
                    infostr = t.InnerXml;
                }
                else if (PropertyName.Trim().ToLower() == "duration")
                {
                    infostr = t.Duration;
                }
                else if (PropertyName.Trim().ToLower() == "direction")
                {
                    // Only a blinds effect is read; any other transition type has no
                    // BlindsTransition child, so this throws and the catch reports the not-found
                    // case.
                    infostr = t.GetFirstChild<BlindsTransition>().Direction.Value.ToString();
                }

                // An unlisted property name leaves infostr empty, which passes only against an
                // empty expected value.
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

        //比對
        private bool compare(string s, string a)
        {
            bool r = false;
            // Mode 1 is ordinal equality and mode 2 an ordinal substring test; any other mode
            // returns false without a log line.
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
