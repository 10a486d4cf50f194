/*
 * Scores one check against a student's PowerPoint file. The check is described by a '|'-separated
 * spec string set in encodeStr. Score splits the spec into fields, finds the first custom show in
 * the presentation and dispatches on ObjType: the show's name or slide count, the entry at a given
 * position of its slide list, or the custom show reference in the show properties. Each check
 * reads one value as a string and passes it, with the expected value, to compare, which logs a
 * mismatch. Callers set encodeStr and log before Score, then read errMsg and err for the message
 * and its category.
 */
using System;
using System.Linq;
using System.IO;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Presentation;
using DocumentFormat.OpenXml;
using RalnoVex.PowerPoint;

namespace RalnoVex.PowerPoint
{
    class ShowSettingScorer604
    {
        /// <summary>
        /// Student document under test; the checks only read from it.
        /// </summary>
        private PresentationDocument Stu_doc;
        public StreamWriter log;
        /// <summary>
        /// Comparison mode taken from field 3 of the spec; compare checks values only when it is
        /// "1".
        /// </summary>
        private string Compare = "";
        private string ObjData = "";
        private string SlideIdx = "";
        private string ObjType = "";
        private string PropertyName = "";
        private string lineNum = "";
        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// Categories assigned to err: index 0 for show-property mismatches, index 1 for
        /// custom-show problems, and the last entry for values that could not be read.
        /// </summary>
        private string[] errs = { "投影片放映設定錯誤", "自訂放映設定錯誤", "找不到物件屬性" };
        private string topic = "第PP604題:";

        public ShowSettingScorer604(PresentationDocument s)
        {
            Stu_doc = s;
        }

        /// <summary>
        /// Returns true only when the selected check passes. An ObjType that matches none of the
        /// branches returns false and leaves err and errMsg untouched.
        /// </summary>
        public bool Score()
        {
            bool correct = false;
            // Fields 0 and 3 to 7 are used. The split happens outside the try, so a spec with
            // fewer than eight fields throws to the caller. Example:
            // "3|a|b|1|0|customshow|count|4" gives lineNum "3.", Compare "1", ObjType
            // "customshow", PropertyName "count" and ObjData "4".
            string[] chkfmt = encodeStr.Split('|');

            lineNum = chkfmt[0].Trim() + ".";
            Compare = chkfmt[3].Trim();
            SlideIdx = chkfmt[4].Trim();
            ObjType = chkfmt[5].Trim();
            PropertyName = chkfmt[6].Trim();
            ObjData = chkfmt[7].Trim();

            try
            {
                // A missing presentation part or custom show list throws here and ends in the
                // catch below; a list with no custom show gives null and takes the branch that
                // follows.
                var csshow = Stu_doc.PresentationPart.Presentation.CustomShowList.GetFirstChild<CustomShow>();

                if (csshow == null)
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為找不到自訂投影片放映";
                    err = errs[1];
                    log.WriteLine(errMsg);
                    return false;
                }


                // The exact names are tested before the customshow_s prefix. ObjType is lowered on
                // each test, so case does not matter.
                if (ObjType.Trim().ToLower() == "customshow" || ObjType.Trim().ToLower() == "customshow_list")
                {
                    correct = chkcustomshow(csshow);
                }
                else if (ObjType.Trim().ToLower().StartsWith("customshow_s"))
                {
                    correct = chkcustomshowlist(csshow);
                }
                else if (ObjType.Trim().ToLower().StartsWith("showpr_cr"))
                {
                    correct = chkshow();
                }

                return correct;
            }
            catch
            {
                // The check methods catch their own exceptions, so this mostly handles failures
                // while locating the custom show.
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1]; //"找不到物件屬性"
                log.WriteLine(errMsg);
                return false;
            }

        }

        /// <summary>
        /// Only ObjType "showpr_cr" reads a value. Any other type starting with showpr_cr compares
        /// an empty string against ObjData.
        /// </summary>
        private bool chkshow()
        {
            try
            {
                var csshowprs = Stu_doc.PresentationPart.PresentationPropertiesPart.PresentationProperties.ShowProperties;
                string stuData = "";

                if (ObjType.Trim().ToLower() == "showpr_cr") //自訂放映參考
                {
                    // Reads the numeric id of the first custom show reference as text. A missing
                    // reference or show-properties element throws and is reported as unreadable.
                    stuData = csshowprs.GetFirstChild<CustomShowReference>().Id.Value.ToString();
                }

                bool correct = compare(stuData.Trim(), ObjData.Trim());

                if (!correct)
                {
                    err = errs[0]; //"投影片放映設定錯誤"
                }

                return correct;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1]; //"找不到物件屬性"
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// Checks a property of the given custom show chosen by PropertyName. "name" reads its
        /// name; "count" reads the number of child elements in its slide list, e.g. four slide
        /// entries give "4". Any other name compares an empty string.
        /// </summary>
        private bool chkcustomshow(CustomShow cs)
        {
            try
            {
                string stuData = "";

                switch (PropertyName.Trim().ToLower())
                {
                    case "name": //自訂放映名稱
                        stuData = cs.Name.Value.ToString();
                        break;
                    case "count": //自訂放映計數
                        stuData = cs.SlideList.ChildElements.Count.ToString();
                        break;
                }

                bool correct = compare(stuData.Trim(), ObjData.Trim());

                if (!correct)
                {
                    err = errs[1]; //"自訂放映設定錯誤"
                }

                return correct;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1]; //"找不到物件屬性"
                log.WriteLine(errMsg);
                return false;
            }

        }

        /// <summary>
        /// ObjType customshow_s0 to customshow_s5 select the entry at position 0 to 5 of the slide
        /// list and compare its Id. A list shorter than the requested position throws from
        /// ElementAt and ends in the catch.
        /// </summary>
        private bool chkcustomshowlist(CustomShow cs)
        {
            try
            {
                string stuData = "";

                switch (ObjType.Trim().ToLower())
                {
                    case "customshow_s0": //自訂放映投影片1
                        stuData = ((SlideListEntry)cs.SlideList.ElementAt(0)).Id.Value.ToString();
                        break;
                    case "customshow_s1": //自訂放映投影片2
                        stuData = ((SlideListEntry)cs.SlideList.ElementAt(1)).Id.Value.ToString();
                        break;
                    case "customshow_s2": //自訂放映投影片3
                        stuData = ((SlideListEntry)cs.SlideList.ElementAt(2)).Id.Value.ToString();
                        break;
                    case "customshow_s3": //自訂放映投影片4
                        stuData = ((SlideListEntry)cs.SlideList.ElementAt(3)).Id.Value.ToString();
                        break;
                    case "customshow_s4": //自訂放映投影片5
                        stuData = ((SlideListEntry)cs.SlideList.ElementAt(4)).Id.Value.ToString();
                        break;
                    case "customshow_s5": //自訂放映投影片6
                        stuData = ((SlideListEntry)cs.SlideList.ElementAt(5)).Id.Value.ToString();
                        break;
                }

                bool correct = compare(stuData.Trim(), ObjData.Trim());

                if (!correct)
                {
                    err = errs[1]; //"自訂放映設定錯誤"
                }

                return correct;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1]; //"找不到物件屬性"
                log.WriteLine(errMsg);
                return false;
            }

        }

        /// <summary>
        /// Returns true only when Compare is "1" and the strings are equal by ordinal,
        /// case-sensitive comparison. A mismatch writes errMsg and logs it. Any other Compare value
        /// returns false without a message.
        /// </summary>
        private bool compare(string s, string a)
        {
            bool ret = false;
            if (Compare == "1")
            {
                if (s.Equals(a))
                {
                    ret = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }

            return ret;
        }

    }
}
