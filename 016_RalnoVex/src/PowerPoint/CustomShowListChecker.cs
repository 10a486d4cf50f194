/*
 * Grades the first custom show of a presentation, up to seven of its slide entries, and the custom
 * show referenced by the show settings, against an expected value from a pipe-delimited encodeStr.
 * Score parses the fields that the other methods share and requires a custom show to exist. It
 * then dispatches on ObjType to chkcustomshow, chkcustomshowlist or chkshow, each of which ends in
 * compare. Results go to log, errMsg and err, so log and encodeStr must be set before Score.
 */
using System;
using System.IO;
using System.Data.Odbc;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml;
using System.Windows.Forms;
using DocumentFormat.OpenXml.Presentation;
using DocumentFormat.OpenXml.Drawing;
 namespace RalnoVex.PowerPoint
{
    class CustomShowListChecker
    {
        PresentationDocument Stu_doc;
        public StreamWriter log = null;
        string Compare = "", ObjData = "";
        string SlideIdx = "", ObjType = "";
        string PropertyName = "", lineNum = "";
        public string encodeStr = "", errMsg = "", err = "";
        /// <summary>
        /// errs[0] marks a show-properties mismatch, errs[1] a missing or mismatched custom show,
        /// and the last entry a missing element or a thrown exception.
        /// </summary>
        string[] errs = {"投影片放映設定錯誤", "自訂放映設定錯誤",
        "找不到物件屬性"};
        string topic = "第PP603題:";

        public CustomShowListChecker(PresentationDocument s)
        {
            Stu_doc = s;
        }

        /// <summary>
        /// Fields 0 and 3 to 7 of encodeStr fill lineNum, Compare, SlideIdx, ObjType, PropertyName
        /// and ObjData. Fewer than eight fields throw before the try block and reach the caller.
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

            try
            {
                // A presentation without a custom show list throws here and is caught below; a
                // list with no custom show logs and sets errs[1].
                CustomShow cs = Stu_doc.PresentationPart.Presentation.CustomShowList
                .GetFirstChild<CustomShow>();
                if (cs == null)
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName +
                    "錯誤，因為找不到自訂投影片放映";
                    err = errs[1];
                    log.WriteLine(errMsg);
                    return false;
                }
                // Only ObjType values that start with "showpr_cr" reach chkshow, and only once a
                // custom show exists; an unmatched type returns false without logging.
                if (ObjType.Trim().ToLower() == "customshow" ||
                    ObjType.Trim().ToLower() == "customshow_list")
                {
                    r = chkcustomshow(cs);
                }
                else if (ObjType.Trim().ToLower().StartsWith("customshow_s"))
                {
                    r = chkcustomshowlist(cs);
                }
                else if (ObjType.Trim().ToLower().StartsWith("showpr_cr"))
                {
                    r = chkshow();
                }
                return r;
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
        /// Returns the id of the CustomShowReference in ShowProperties, compared as text with
        /// ObjData. A missing properties part or a missing reference throws into the catch.
        /// </summary>
        private bool chkshow()
        {
            try
            {
                DocumentFormat.OpenXml.Presentation.
                ShowProperties sp = Stu_doc.PresentationPart.
                PresentationPropertiesPart.PresentationProperties.ShowProperties;
                
                string res = "";
                if (ObjType.Trim().ToLower() == "showpr_cr")
                {
                    res = sp.GetFirstChild<CustomShowReference>().Id.Value.ToString();
                }

                bool b = compare(res.Trim(), ObjData.Trim());
                if (!b)
                {
                    err = errs[0];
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
        /// "name" reads the show name and "count" the number of child elements in its slide list.
        /// Any other property name compares an empty string, which matches only an empty ObjData.
        /// </summary>
        private bool chkcustomshow(CustomShow cs)
        {
            try
            {
                string res = "";
                switch (PropertyName.Trim().ToLower())
                {
                    case "name":
                        res = cs.Name.Value.ToString();
                        break;
                    case "count":
                        res = cs.SlideList.ChildElements.Count.ToString();
                        break;
                }//switch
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
        /// customshow_s0 to customshow_s6 select index 0 to 6 of the slide list's children, cast
        /// the child to SlideListEntry and read its relationship id. For a three-slide show,
        /// customshow_s2 reads the last entry, while customshow_s3 throws
        /// ArgumentOutOfRangeException and is caught below.
        /// </summary>
        private bool chkcustomshowlist(CustomShow cs)
        {
            try
            {
                string res = "";

                switch (ObjType.Trim().ToLower())
                {
                    case "customshow_s0":
                        res = ((SlideListEntry)cs.SlideList
                        .ElementAt<DocumentFormat.OpenXml.OpenXmlElement>(0)).Id.Value.ToString();
                        break;
                    case "customshow_s1":
                        res = ((SlideListEntry)cs.SlideList
                       .ElementAt<DocumentFormat.OpenXml.OpenXmlElement>(1)).Id.Value.ToString();
                        break;
                    case "customshow_s2":
                        res = ((SlideListEntry)cs.SlideList
                       .ElementAt<DocumentFormat.OpenXml.OpenXmlElement>(2)).Id.Value.ToString();
                        break;
                    case "customshow_s3":
                        res = ((SlideListEntry)cs.SlideList
                       .ElementAt<DocumentFormat.OpenXml.OpenXmlElement>(3)).Id.Value.ToString();
                        break;
                    case "customshow_s4":
                        res = ((SlideListEntry)cs.SlideList
                       .ElementAt<DocumentFormat.OpenXml.OpenXmlElement>(4)).Id.Value.ToString();
                        break;
                    case "customshow_s5":
                        res = ((SlideListEntry)cs.SlideList
                       .ElementAt<DocumentFormat.OpenXml.OpenXmlElement>(5)).Id.Value.ToString();
                        break;
                     case "customshow_s6":
                        res = ((SlideListEntry)cs.SlideList
                       .ElementAt<DocumentFormat.OpenXml.OpenXmlElement>(6)).Id.Value.ToString();
                        break;
                }//switch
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
        /// Mode "1" is an ordinal, case-sensitive equality test that logs both values on a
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
