/*
 * Scores one check on a single slide of a PowerPoint answer, configured by the pipe-separated
 * encodeStr spec. Score parses the fields, fetches the slide, resets err and dispatches by object
 * type to chkshape, chkpicture or chklayout. Each checker reads one property into a string and
 * hands it to compare, which uses the Compare, lineNum, ObjType and PropertyName fields that Score
 * set. Callers set log and encodeStr before Score; afterwards err names the failure category and
 * errMsg the last logged message. ObjName keeps its previous value when a spec lacks a ninth
 * field.
 */
using System;
using System.Windows.Forms;

using DocumentFormat.OpenXml.Drawing;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Presentation;
using Picture = DocumentFormat.OpenXml.Presentation.Picture;
using Shape = DocumentFormat.OpenXml.Presentation.Shape;
using System.IO;
using DocumentFormat.OpenXml;

namespace RalnoVex.PowerPoint
{
    class LayoutShapeScorer105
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
        /// chklayout and chkpicture report index 0, chkshape reports index 1, and catch blocks and
        /// a missing slide report the last entry.
        /// </summary>
        string[] errs = new string[] { "版面配置設定錯誤", "標題設定錯誤", "找不到物件屬性" };
        string topic = "第PP105題:";
        public LayoutShapeScorer105(PresentationDocument s)
        {
            this.Stu_doc = s;
        }
        public bool Score()
        {
            bool rZ = default(bool);
            rZ = false;
            // Field layout: 0 line number, 3 compare mode, 4 slide index, 5 object type, 6
            // property, 7 expected value, optional 8 object name. A spec with fewer than eight
            // fields throws here, uncaught.
            string[] encarr = encodeStr.Split('|');
            lineNum = encarr[0].Trim() + ".";
            Compare = encarr[3].Trim();
            SlideIdx = encarr[4].Trim();
            ObjType = encarr[5].Trim();
            PropertyName = encarr[6].Trim();
            ObjData = encarr[7].Trim();
            if (encarr.Length >= 9)
                ObjName = encarr[8].Trim();
            // There is no negative-index branch: the index goes straight to getSlidePart3, and a
            // non-numeric value throws.
            SlidePart sp = pptfunc.getSlidePart3(Stu_doc.PresentationPart, Convert.ToInt32(SlideIdx));
            if (sp == null)
            {
                log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到投影片");
                err = errs[2];
                return false;
            }
            // err is cleared only after the slide is found, so a missing slide keeps errs[2].
            err = "";
            switch ((ObjType.Trim().ToLower() ?? ""))
            {
                // Any type beginning with "shape_byname", for example "shape_byname_title", goes
                // to chkshape. The other cases need an exact match, and an unmatched type returns
                // false with err empty.
                case var @case when @case.StartsWith("shape_byname"):
                    {
                        rZ = chkshape(sp);
                        break;
                    }

                case "picture_byname_pas":
                    {
                        rZ = chkpicture(sp);
                        break;
                    }

                case "slidelayout":
                    {
                        rZ = chklayout(sp);
                        break;
                    }
            }

            return rZ;
        }
        private bool chklayout(SlidePart sp)
        {
            try 
            { 
            bool rZ = default(bool);
            string lname = "";
            if (PropertyName.Trim().ToLower() == "name")
                lname = sp.SlideLayoutPart.SlideLayout.CommonSlideData.Name.Value.ToString();
            rZ = compare(lname.Trim(), ObjData.Trim());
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
        private bool chkpicture(SlidePart sp)
        {
            try
            {
                bool rZ = default(bool);
                string Result = "";
                Picture p = pptfunc.getPictureByName1(sp, ObjName);
                if (PropertyName.Trim().ToLower() == "size")
                {
                    // The size comes from the picture's placeholder element. A picture that is not
                    // a placeholder, or has no size attribute, throws into the catch.
                    Result = p.NonVisualPictureProperties.ApplicationNonVisualDrawingProperties.PlaceholderShape.Size.Value.ToString();
                }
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
        private bool chkshape(SlidePart sp)
        {
            try
            {
                bool rZ = default(bool);
                Shape sh = pptfunc.getShapeByName1(sp, ObjName);
                // A missing shape returns false without setting err, so err stays empty from the
                // reset in Score.
                if (sh == null)
                {
                    log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到圖片");
                    return false;
                }
                string Result = "";
                switch (PropertyName.Trim().ToLower())
                {
                    case "innertext":
                        {
                            // This is the InnerText of the whole shape, meaning the text of all
                            // its runs joined together.
                            Result = sh.InnerText;
                            break;
                        }

                    case "fontsize":
                        {
                            // The font size comes from the first run of the first paragraph only.
                            // DrawingML stores it in hundredths of a point, so 24 pt reads "2400".
                            // A missing run or an unset sz attribute throws into the catch.
                            Result = sh.TextBody.GetFirstChild<Paragraph>().GetFirstChild<Run>().RunProperties.FontSize.Value.ToString();
                            break;
                        }

                    case "bold":
                        {
                            // Bold comes from the same first run and is rendered as "True" or
                            // "False".
                            Result = sh.TextBody.GetFirstChild<Paragraph>().GetFirstChild<Run>().RunProperties.Bold.Value.ToString();
                            break;
                        }

                    case "size":
                        {
                            Result = sh.NonVisualShapeProperties.ApplicationNonVisualDrawingProperties.PlaceholderShape.Size.Value.ToString();
                            break;
                        }
                }
                // An unrecognised property compares an empty string, so it passes only when
                // ObjData is empty too.
                rZ = compare(Result.Trim(), ObjData.Trim());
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
