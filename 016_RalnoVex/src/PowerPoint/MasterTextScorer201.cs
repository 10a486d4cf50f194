/*
 * Scores one check against the first slide master of a PowerPoint answer, driven by the
 * pipe-separated encodeStr spec. Score parses fields 0 and 3 to 7, resets err, sends
 * "textstyle_level" to chktextstyle and both font types to chkmasterfont. These read a level-1
 * property from the master's body or title text style and pass it to compare. The slide index is
 * parsed but never used for lookup. Callers set log and encodeStr before calling Score.
 */
using System;
using System.Windows.Forms;

using DocumentFormat.OpenXml.Drawing;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Presentation;
using System.Linq;
using System.IO;
using DocumentFormat.OpenXml;

namespace RalnoVex.PowerPoint
{
    class MasterTextScorer201
    {
        PresentationDocument Stu_doc;
        public StreamWriter log;
        string Compare = "";
        string ObjGet = "";
        string ObjData = "";
        string SlideIdx = "";
        string ObjType = "";
        string PropertyName = "";
        string lineNum = "";
        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// Ordinary mismatches report index 0; catch blocks report the last entry.
        /// </summary>
        string[] errs = new string[] { "母片設定錯誤", "找不到物件屬性" };
        string topic = "第PP201題:";
        public MasterTextScorer201(PresentationDocument s)
        {
            this.Stu_doc = s;
        }
        public bool Score()
        {
            bool rZ = default(bool);
            rZ = false;
            // Fields used: 0 line number, 3 compare mode, 4 slide index, 5 object type, 6
            // property, 7 expected value. A spec with fewer than eight fields throws here,
            // uncaught.
            string[] encarr = encodeStr.Split('|');
            lineNum = encarr[0].Trim() + ".";
            Compare = encarr[3].Trim();
            SlideIdx = encarr[4].Trim();
            ObjType = encarr[5].Trim();
            PropertyName = encarr[6].Trim();
            ObjData = encarr[7].Trim();
            err = "";
            // An unmatched type returns false with err left empty.
            switch ((ObjType.Trim().ToLower() ?? ""))
            {
                case "textstyle_level":
                    {
                        rZ = chktextstyle();
                        break;
                    }

                case "textbox_textframe_textrange_font":
                    {
                        rZ = chkmasterfont();
                        break;
                    }

                // Colour checks share chkmasterfont with the other font checks; the property name,
                // not the type, selects what is read.
                case "textbox_textframe_textrange_font_color":
                    {
                        rZ = chkmasterfont();
                        break;
                    }
            }

            return rZ;
        }
        private bool chktextstyle()
        {
            try
            {
                bool rZ = false;
                string lname = "";
                // Only "leftmargin" is checked; any other property leaves rZ false and sets
                // errs[0] without logging.
                if (PropertyName.Trim().ToLower() == "leftmargin")
                {
                    // marL is stored in EMUs (914400 per inch), so a half-inch margin reads
                    // "457200". A master without a body style or level-1 margin throws into the
                    // catch, as does a presentation with no slide master.
                    lname = Stu_doc.PresentationPart.SlideMasterParts.ElementAt(0).SlideMaster.TextStyles.BodyStyle.Level1ParagraphProperties.LeftMargin.Value.ToString();
                    rZ = compare(lname.Trim(), ObjData.Trim());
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
        private bool chkmasterfont()
        {
            string Result = "";
            try
            {
                if (PropertyName.Trim().ToLower() == "size")
                {
                    // All four properties come from the default run properties of the title
                    // style's level 1. sz is in hundredths of a point, so 44 pt reads "4400".
                    Result = Stu_doc.PresentationPart.SlideMasterParts.ElementAt(0).SlideMaster.TextStyles.TitleStyle.Level1ParagraphProperties.GetFirstChild<DefaultRunProperties>().FontSize.Value.ToString();
                }
                else if (PropertyName.Trim().ToLower() == "bold")
                {
                    Result = Stu_doc.PresentationPart.SlideMasterParts.ElementAt(0).SlideMaster.TextStyles.TitleStyle.Level1ParagraphProperties.GetFirstChild<DefaultRunProperties>().Bold.Value.ToString();
                }
                else if (PropertyName.Trim().ToLower() == "namefareast")
                {
                    // This reads the typeface of the East Asian font element.
                    Result = Stu_doc.PresentationPart.SlideMasterParts.ElementAt(0).SlideMaster.TextStyles.TitleStyle.Level1ParagraphProperties.GetFirstChild<DefaultRunProperties>().GetFirstChild<EastAsianFont>().Typeface.Value.ToString();
                }
                else if (PropertyName.Trim().ToLower() == "rgb")
                {
                    // This reads the hex sRGB value of a solid fill, six hex digits such as
                    // "FF0000". A fill given as a scheme colour has no RgbColorModelHex, so it
                    // throws into the catch.
                    Result = Stu_doc.PresentationPart.SlideMasterParts.ElementAt(0).SlideMaster.TextStyles.TitleStyle.Level1ParagraphProperties.GetFirstChild<DefaultRunProperties>().GetFirstChild<SolidFill>().RgbColorModelHex.Val.ToString();
                }
                bool rZ = false;
                // An unrecognised property leaves Result empty, so the check passes only when
                // ObjData is empty as well.
                rZ = compare(Result.Trim(), ObjData.Trim());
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
        /// Only mode "1" (ordinal equality) can pass; other modes return false silently.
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
