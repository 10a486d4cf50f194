/*
 * Scores one check of the title text style on the first slide master of a PowerPoint answer,
 * configured by the pipe-separated encodeStr spec. Score parses the fields and, by object type,
 * calls chktitlestyle for bold or East Asian typeface, or chktitle for paragraph alignment. Both
 * read level 1 of the master's title style and pass the string to compare. chktextbox reads the
 * same kinds of properties from a named shape's own list style in a given layout part. Score does
 * not clear err first, so err keeps any earlier value unless a checker sets it.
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
    class TitleStyleScorer202
    {
        PresentationDocument Stu_doc;
        public StreamWriter log;
        string Compare = "";
        string ObjData = "";
        string SlideIdx = "";
        string ObjType = "";
        string PropertyName = "";
        string lineNum = "";
        string ObjName = "";
        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// Mismatches report index 0; catch blocks report the last entry.
        /// </summary>
        string[] errs = new string[] { "母片設定錯誤", "找不到物件屬性" };
        string topic = "第PP202題:";
        public TitleStyleScorer202(PresentationDocument s)
        {
            this.Stu_doc = s;
        }
        public bool Score()
        {
            bool rZ = default(bool);
            rZ = false;
            // Fields: 0 line number, 3 compare mode, 4 slide index (parsed but not used), 5 object
            // type, 6 property, 7 expected value, optional 8 object name. A spec with fewer than
            // eight fields throws here, uncaught.
            string[] encarr = encodeStr.Split('|');
            lineNum = encarr[0].Trim() + ".";
            Compare = encarr[3].Trim();
            SlideIdx = encarr[4].Trim();
            ObjType = encarr[5].Trim();
            PropertyName = encarr[6].Trim();
            ObjData = encarr[7].Trim();
            if (encarr.Length >= 9)
                ObjName = encarr[8].Trim();
            // Any other object type returns false without touching err.
            if (ObjType.Trim().ToLower() == "titlestyle")
            {
                rZ = chktitlestyle();
            }
            else if (ObjType.Trim().ToLower() == "textbox_byname")
            {
                // Only the first slide master is checked.
                SlideMasterPart mp = Stu_doc.PresentationPart.SlideMasterParts.ElementAt(0);
                if (mp == null)
                {
                    log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到母片");
                    err = "找不到母片";
                    log.WriteLine(errMsg);
                    return false;
                }
                rZ = chktitle(mp);
            }

            return rZ;
        }
        private bool chktitlestyle()
        {
            try
            {
                // ToList()[0] fetches the same first master that ElementAt(0) does elsewhere.
                TitleStyle t = Stu_doc.PresentationPart.SlideMasterParts.ToList()[0].SlideMaster.TextStyles.TitleStyle;
                string Result = "";
                DefaultRunProperties defRP = t.Level1ParagraphProperties.GetFirstChild<DefaultRunProperties>();
                switch (PropertyName.Trim().ToLower())
                {
                    case "bold":
                        {
                            // bool.ToString gives "True" or "False", which is matched
                            // case-sensitively.
                            Result = defRP.Bold.Value.ToString();
                            break;
                        }
                    case "typeface":
                        {
                            // This reads the typeface of the East Asian font in the default run
                            // properties.
                            Result = defRP.GetFirstChild<EastAsianFont>().Typeface.Value.ToString();
                            break;
                        }
                }
                // An unrecognised property leaves Result empty, so the check passes only when
                // ObjData is empty.
                bool rZ = compare(Result.Trim(), ObjData.Trim());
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
        private bool chktitle(SlideMasterPart sm)
        {
            // There is no try here: a master without text styles, a title style or level-1
            // properties throws to the caller of Score.
            Level1ParagraphProperties l = sm.SlideMaster.TextStyles.TitleStyle.Level1ParagraphProperties;
            string Result = "";
            // A missing algn attribute leaves Result empty, so an empty ObjData passes and any
            // other value fails.
            if (PropertyName.Trim().ToLower() == "alignment" && l.Alignment != null)
            {
                Result = l.Alignment.Value.ToString();
            }
            bool rZ = compare(Result.Trim(), ObjData.Trim());
            if (!rZ)
                err = errs[0];
            return rZ;
        }
        /// <summary>
        /// Looks the shape up by name in the given layout part and reads from the shape's own list
        /// style rather than the master's. A missing shape logs and returns false with errs[0],
        /// while missing style elements throw into the catch.
        /// </summary>
        private bool chktextbox(SlideLayoutPart sm)
        {
            try
            {
                bool rZ = false;
                Shape sh = pptfunc.getShapeByNameInLayout(sm, ObjName);
                string Result = "";
                if (sh != null)
                {
                    switch (PropertyName.Trim().ToLower())
                    {
                        case "alignment":
                            {
                                TextAlignmentTypeValues t = sh.TextBody.ListStyle.Level1ParagraphProperties.Alignment.Value;
                                Result = t.ToString();
                                break;
                            }

                        case "bold":
                            {
                                // Bold and typeface both come from the default run properties of
                                // level 1 of the shape's list style.
                                bool b = sh.TextBody.ListStyle.Level1ParagraphProperties.GetFirstChild<DefaultRunProperties>().Bold.Value;
                                Result = b.ToString();
                                break;
                            }

                        case "typeface":
                            {
                                Result = sh.TextBody.ListStyle.Level1ParagraphProperties.GetFirstChild<DefaultRunProperties>().GetFirstChild<EastAsianFont>().Typeface.Value.ToString();
                                break;
                            }
                    }
                    rZ = compare(Result.Trim(), ObjData.Trim());
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                    log.WriteLine(errMsg);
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
        /// Only mode "1" (ordinal equality) can pass; any other mode returns false without logging.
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
