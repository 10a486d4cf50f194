/*
 * Grades one encoded check on a slide's transition: blinds direction, advance time, duration or
 * sound name. Score parses encodeStr and delegates to chkaltercontent, which fetches the slide,
 * finds its transition through getTransition and compares one property with the expected value.
 * getTransition prefers the Choice branch of an AlternateContent element and otherwise uses a
 * plain transition child. On failure the reason is recorded in errMsg, err and the log.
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
    class TransitionChecker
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
        /// Index 0 reports a mismatch, and the last entry a missing slide or an unreadable value.
        /// </summary>
        string[] errs = new string[] { "轉場設定錯誤", "找不到物件屬性" };
        private string topic = "第PP401題:";

        /// <summary>
        /// 初始化
        /// </summary>
        public TransitionChecker(PresentationDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            // Fields used: 0 line number, 3 compare mode, 4 slide index, 5 object type, 6
            // property, 7 expected value. Fewer than eight fields throws here, outside any try.
            string[] ss = encodeStr.Split('|');
            this.lineNum = ss[0].Trim()+".";
            this.Compare = ss[3].Trim();
            this.SlideIdx = ss[4].Trim();
            this.ObjType = ss[5].Trim();
            this.PropertyName = ss[6].Trim();
            this.ObjData = ss[7].Trim();
            return chkaltercontent();
        }
        private bool chkaltercontent()
        {
            // A non-numeric slide index throws here, before the try below.
            var slidePart = pptfunc.getSlidePart3(this.Stu_doc.PresentationPart, Convert.ToInt32(SlideIdx));
            if (slidePart == null)
            {
                log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到投影片");
                err = errs[1];
                return false;
            }
            try
            {
                // With no transition on the slide, t is null. Every property read then throws into
                // the catch.
                var t = getTransition(slidePart);
                var val = "";
                switch (this.PropertyName.Trim().ToLower())
                {
                    case "direction":
                        // Only a blinds transition yields a direction; any other transition type
                        // throws into the catch.
                        val = t.GetFirstChild<DocumentFormat.OpenXml.Presentation.BlindsTransition>().Direction.Value.ToString();
                        break;
                    case "advancetime":
                        val = t.AdvanceAfterTime.Value.ToString();
                        break;
                    case "duration":
                        val = t.Duration.Value.ToString();
                        break;
                    case "name":
                        val = t.GetFirstChild<SoundAction>().StartSoundAction.Sound.Name.Value.ToString();
                        break;
                }
                var result = compare(val.Trim(), ObjData.Trim());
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
        private Transition getTransition(DocumentFormat.OpenXml.Packaging.SlidePart sp)
        {
            Transition tt = null;
            // When an AlternateContent is present, only its Choice branch is read and a
            // Fallback-only layout throws later. Without one, a direct transition child is used.
            var ac = sp.Slide.GetFirstChild<DocumentFormat.OpenXml.AlternateContent>();
            if (ac == null)
            {
                tt = sp.Slide.GetFirstChild<Transition>();
            }
            else
            {
                tt = ac.GetFirstChild<DocumentFormat.OpenXml.AlternateContentChoice>().GetFirstChild<Transition>();

            }
            return tt;
        }
        private bool compare(string s, string a)
        {
             var retback = false;
             // Only mode "1", exact string equality, can pass. Any other mode returns false and
             // logs nothing.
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
