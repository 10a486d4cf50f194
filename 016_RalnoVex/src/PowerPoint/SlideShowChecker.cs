/*
 * Grades slide-show looping and the alternate-content transition settings of one slide against an
 * expected value from a pipe-delimited encodeStr. Score parses the fields that the other methods
 * share and requires the indexed slide to exist. It then routes by ObjType to chkpresentpropshow
 * or chkaltercontent; both end in compare, which logs mismatches. log and encodeStr must be set
 * before Score.
 */
using System;
using System.IO;
using System.Data.Odbc;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml;
using System.Windows.Forms;
using DocumentFormat.OpenXml.Presentation;
using DocumentFormat.OpenXml.Drawing;
 namespace RalnoVex.PowerPoint
{
    class SlideShowChecker
    {
        PresentationDocument Stu_doc;
        public StreamWriter log = null;
        string Compare = "", ObjData = "", SlideIdx = "";
        string ObjType = "", PropertyName = "", lineNum = "";
        public string encodeStr = "", errMsg = "", err = "";
        string[] errs = {"投影片放映設定錯誤", "轉場設定錯誤",
        "找不到物件屬性"};

        string topic = "第PP601題:";

        public SlideShowChecker(PresentationDocument s)
        {
            Stu_doc = s;
        }

        /// <summary>
        /// Unlike the readers below, Score has no try block, so too few fields, a non-numeric
        /// SlideIdx or a failing slide lookup throw to the caller. The slide must exist even for
        /// the loop check, which does not read the slide.
        /// </summary>
        public bool Score()
        {
            bool r = false;
            string[] Var;
            Var = encodeStr.Split('|');
            lineNum = Var[0].Trim() + ".";
            Compare = Var[3].Trim();
            SlideIdx = Var[4].Trim();
            ObjType = Var[5].Trim();
            PropertyName = Var[6].Trim();
            ObjData = Var[7].Trim();

            SlidePart sp = pptfunc.getSlidePart3(Stu_doc.PresentationPart,
                Convert.ToInt32(SlideIdx));
            if (sp == null)
            {
                log.WriteLine(lineNum + topic + ObjData + "." +
                    PropertyName + "錯誤,因為找不到投影片");
                err = errs[1];
                return false;
            }

            if (ObjType.Trim().ToLower() == "present_prop_show")
            {
                r = chkpresentpropshow();
            }
            else if (ObjType.Trim().ToLower().StartsWith("altercontent"))
            {
                r = chkaltercontent(sp);
            }
            // An ObjType that matches neither branch returns false without logging or setting err.
            return r;
        }

        /// <summary>
        /// bool.ToString gives "True" or "False", so ObjData must use that capitalization to match.
        /// A PropertyName other than "loop" leaves sign false and sets err without logging.
        /// </summary>
        private bool chkpresentpropshow()
        {

            try
            {
                bool sign = false;
                if (PropertyName.Trim().ToLower() == "loop")
                {
                    bool b = Stu_doc.PresentationPart.PresentationPropertiesPart
                        .PresentationProperties.ShowProperties.Loop.Value;
                    string objGet = b.ToString();
                    sign = compare(objGet.Trim(), ObjData.Trim());
                }
                if (!sign)
                {
                    err = errs[0];
                }
                return sign;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName +
                    "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// Reads the first AlternateContent directly under the slide. "requires" returns the
        /// Requires attribute of its first Choice, and "advanceaftertime" the AdvanceAfterTime of
        /// the Transition inside its Fallback. A missing element throws into the catch.
        /// </summary>
        private bool chkaltercontent(DocumentFormat.OpenXml.Packaging.SlidePart sp)
        {
            try
            {
                DocumentFormat.OpenXml.AlternateContent ac =
               sp.Slide.GetFirstChild<DocumentFormat.OpenXml.AlternateContent>();
                string res = "";

                if (PropertyName.Trim().ToLower() == "requires")
                {
                    res = ac.GetFirstChild<DocumentFormat.OpenXml.AlternateContentChoice>().
                    Requires.Value.ToString();
                }
                else if (PropertyName.Trim().ToLower() == "advanceaftertime")
                {
                    res = ac.GetFirstChild<DocumentFormat.OpenXml.AlternateContentFallback>().
                    GetFirstChild<DocumentFormat.OpenXml.Presentation.Transition>().AdvanceAfterTime.Value.ToString();
                }

                bool b = compare(res.Trim(), ObjData.Trim());
                if (!b)
                {
                    err = errs[1];
                }
                return b;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName +
                    "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// Mode "1" is an ordinal, case-sensitive equality check that logs both values on a
        /// mismatch; other modes return false without logging.
        /// </summary>
        private bool compare(string s, string a)
        {
            bool sign = false;
            if (Compare == "1")
            {
                if (s.Equals(a))
                {
                    sign = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName +
                        "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            return sign;
        }
    }
}
