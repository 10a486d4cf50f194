/*
 * Grades one encoded check against a slide transition stored inside an AlternateContent element.
 * It reads either the Fallback or the Choice branch, depending on the property asked for. The
 * caller assigns encodeStr and log and then calls Score. Score parses the pipe-separated fields
 * into instance state that chkaltercontent and compare both read. The bool result says pass or
 * fail, and errMsg, err and the log hold the reason for a failure.
 */
using System;
using System.IO;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Drawing;
using DocumentFormat.OpenXml.Presentation;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Wordprocessing;
namespace RalnoVex.PowerPoint
{
    class AlternateTransitionChecker
    {
        private PresentationDocument Stu_doc;
        /// <summary>
        /// Log
        /// </summary>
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
        /// <summary>
        /// err gets errs[0] when a value read from the slide does not match, and the last entry
        /// when reading the XML throws.
        /// </summary>
        string[] errs = new string[] { "轉場設定錯誤", "找不到物件屬性" };
        private string topic = "第PP402題:";

        /// <summary>
        /// 初始化
        /// </summary>
        public AlternateTransitionChecker(PresentationDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            bool rtn = false;
            // Fields used: 0 is the line number, 3 the compare mode, 4 the slide index, 5 the
            // object type, 6 the property name and 7 the expected value. Fewer than eight fields,
            // or a non-numeric slide index, throws out of Score because this parsing is outside
            // any try.
            string[] ss = encodeStr.Split('|');
            this.lineNum = ss[0].Trim()+".";
            this.Compare = ss[3].Trim();
            this.SlideIdx = ss[4].Trim();
            this.ObjType = ss[5].Trim();
            this.PropertyName = ss[6].Trim();
            this.ObjData = ss[7].Trim();
            var slidePart = pptfunc.getSlidePart3(this.Stu_doc.PresentationPart, Convert.ToInt32(SlideIdx));
            // Any object type not starting with altercontent returns false without setting err or
            // writing to the log.
            if (this.ObjType.Trim().StartsWith("altercontent"))
            {
                rtn = chkaltercontent(slidePart);
            }
            return rtn;
        }
        private bool chkaltercontent(DocumentFormat.OpenXml.Packaging.SlidePart sp)
        {
            try
            {
                var result = false;
                // The Fallback transition is fetched before the switch. A slide without that
                // chain, or a null slide part, therefore throws into the catch even for the prism
                // cases, which read the Choice branch instead.
                var ac = sp.Slide.GetFirstChild<DocumentFormat.OpenXml.AlternateContent>().GetFirstChild<DocumentFormat.OpenXml.AlternateContentFallback>().GetFirstChild<DocumentFormat.OpenXml.Presentation.Transition>();
                var val = "";
                switch (this.PropertyName.Trim().ToLower())
                {
                    case "name":
                        val = ac.GetFirstChild<SoundAction>().StartSoundAction.Sound.Name.Value.ToString();
                        result = compare(val.Trim(), ObjData.Trim());
                        break;
                    case "prismtransition":
                        // Only tests whether the Choice transition's inner XML mentions p14:prism.
                        // The answer becomes "[null]" or "[not null]", so ObjData can require
                        // either one.
                        if (sp.Slide.GetFirstChild<DocumentFormat.OpenXml.AlternateContent>().GetFirstChild<DocumentFormat.OpenXml.AlternateContentChoice>().GetFirstChild<DocumentFormat.OpenXml.Presentation.Transition>().InnerXml.IndexOf("p14:prism") == -1)
                        {
                            val = "[null]";
                        }
                        else
                        {
                            val = "[not null]";
                        }
                        result = compare(val.Trim(), ObjData.Trim());
                        break;
                    case "prismtransitiontype":
                        // Quotes are stripped before the substring search, so an attribute written
                        // x="y" in the XML is matched by ObjData x=y. This case skips compare and
                        // ignores the compare mode.
                        if (sp.Slide.GetFirstChild<DocumentFormat.OpenXml.AlternateContent>().GetFirstChild<DocumentFormat.OpenXml.AlternateContentChoice>().GetFirstChild<DocumentFormat.OpenXml.Presentation.Transition>().InnerXml.Replace("\"", "").IndexOf(this.ObjData.Trim()) > -1)
                        {
                            result = true;
                        }
                        else
                        {
                            errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為找不到" + this.ObjData;
                            log.WriteLine(errMsg);
                        }
                        break;
                    case "advanceaftertime":
                        val = ac.AdvanceAfterTime.Value.ToString();
                        result = compare(val.Trim(), ObjData.Trim());
                        break;
                    // An unrecognised property leaves result false, so err is set below but
                    // nothing is logged.
                    default:
                        break;
                }
                if (!result)
                {
                    err = errs[0];
                }
                return result;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }
        
        private bool compare(string s, string a)
        {
            var retback = false;
            // Only mode "1" is handled: exact, case-sensitive string equality. Any other mode
            // returns false and logs nothing.
            if (this.Compare == "1")
            {
                if (s.Equals(a))
                {
                    retback = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            return retback;
        }
    }
}
