/*
 * Grades character shading and the Word 2010 text shadow of one run against a pipe-separated rule.
 * Score sends the "paragraph_index_run_shading" type to chkpararunshading and any type starting
 * with "paragraph_index_run_shadow14" to chkpararunshadow14. Both checks address the run as "p,r":
 * p counts direct Paragraph children of Body, and r counts direct Run children of that paragraph.
 * Both read one attribute as text and pass it to compare.
 */
using System;
using System.IO;
using System.Linq;

using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using A = DocumentFormat.OpenXml.Drawing;
using D = DocumentFormat.OpenXml.Drawing.Diagrams;
using DC = DocumentFormat.OpenXml.Drawing.Charts;
using DDW = DocumentFormat.OpenXml.Drawing.Wordprocessing;
using DGM = DocumentFormat.OpenXml.Office2010.Drawing.Diagram;
using DOCX = DocumentFormat.OpenXml.Wordprocessing;
using System.Windows.Forms;

namespace RalnoVex.word
{
    class RunShadingChecker
    {
        private WordprocessingDocument Stu_doc;

        public StreamWriter log;
        string Compare = "", ObjType = "", ObjData = "", PropertyName = "", objIndex = "", lineNum = "";
        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// Index 0 is used for shadow mismatches, index 1 for shading mismatches and index 2 for a
        /// missing element or value.
        /// </summary>
        string[] errs = new string[] { "文字設定錯誤", "網底設定錯誤", "找不到物件屬性" };
        string topic = "第WP205題:";

        public RunShadingChecker(WordprocessingDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            string[] strSplit_encode = encodeStr.Split('|');
            lineNum = strSplit_encode[0].Trim() + ".";
            Compare = strSplit_encode[3].Trim();
            objIndex = strSplit_encode[4].Trim();
            ObjType = strSplit_encode[5].Trim();
            ObjData = strSplit_encode[6].Trim();
            PropertyName = strSplit_encode[7].Trim();
            bool result = false;

            err = "";
            if (ObjType.ToLower() == "paragraph_index_run_shading")
            {
                result = chkpararunshading();
            }
            else if (ObjType.ToLower().StartsWith("paragraph_index_run_shadow14"))
            {
                result = chkpararunshadow14();
            }
            return result;
        }

        private bool chkpararunshading()
        {
            bool result_status = false;
            try
            {
                string[] strSplit_index = objIndex.Split(',');
                // r counts only Run elements, so paragraph properties and other children are not
                // included in the numbering.
                Run run = Stu_doc.MainDocumentPart.Document.Body.Elements<Paragraph>().ToList()[Convert.ToInt32(strSplit_index[0].ToString())].Elements<Run>().ToList()[Convert.ToInt32(strSplit_index[1].ToString())];
                string result = "";
                if (PropertyName.ToLower().Trim() == "fill")
                {
                    // The fill text is compared exactly as stored and is case-sensitive, so
                    // "FFFF00" does not match "ffff00".
                    result = run.RunProperties.Shading.Fill.Value.ToString();
                }
                else if (PropertyName.ToLower().Trim() == "color")
                {
                    result = run.RunProperties.Shading.Color.Value.ToString();
                }
                // Any property name other than fill or color compares "" with ObjData.
                result_status = compare(result.Trim(), ObjData.Trim());
                if (!result_status)
                {
                    err = errs[1];
                }
            }
            catch
            {
                errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[2];
                log.WriteLine(errMsg);
                return false;
            }
            return result_status;
        }

        private bool chkpararunshadow14()
        {
            bool result_status = false;
            try
            {
                string[] strSplit_index = objIndex.Split(',');
                Run run = Stu_doc.MainDocumentPart.Document.Body.Elements<Paragraph>().ToList()[Convert.ToInt32(strSplit_index[0].ToString())].Elements<Run>().ToList()[Convert.ToInt32(strSplit_index[1].ToString())];
                string result = "";
                switch (PropertyName.ToLower().Trim())
                {
                    case "horizontalscalingfactor":
                        // The shadow attributes are integers compared as decimal text.
                        // DirectionAngle uses sixtieth-thousandths of a degree, so 45 degrees is
                        // "2700000".
                        result = run.RunProperties.Shadow14.HorizontalScalingFactor.Value.ToString();
                        break;
                    case "verticalscalingfactor":
                        result = run.RunProperties.Shadow14.VerticalScalingFactor.Value.ToString();
                        break;
                    case "blurradius":
                        result = run.RunProperties.Shadow14.BlurRadius.Value.ToString();
                        break;
                    case "distancefromtext":
                        result = run.RunProperties.Shadow14.DistanceFromText.Value.ToString();
                        break;
                    case "directionangle":
                        result = run.RunProperties.Shadow14.DirectionAngle.Value.ToString();
                        break;
                    case "alpha":
                        // The alpha value is read only from an RGB hex shadow colour. A shadow
                        // using another colour model throws here and is reported as missing.
                        result = run.RunProperties.Shadow14.RgbColorModelHex.GetFirstChild<DocumentFormat.OpenXml.Office2010.Word.Alpha>().Val.ToString();
                        break;
                }

                // An absent shadow or attribute throws before this point and goes to the catch
                // rather than to compare.
                result_status = compare(result.Trim(), ObjData.Trim());
                if (!result_status)
                {
                    err = errs[0];
                }
            }
            catch
            {
                errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[2];
                log.WriteLine(errMsg);
                return false;
            }
            return result_status;
        }

        /// <summary>
        /// Only mode "1" (exact, case-sensitive) can pass. Any other mode returns false with no
        /// message.
        /// </summary>
        private bool compare(string s, string a)
        {
            bool result = false;
            if (Compare == "1")
            {
                if (s.Equals(a))
                    result = true;
                else
                {
                    errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            return result;
        }
    }
}
