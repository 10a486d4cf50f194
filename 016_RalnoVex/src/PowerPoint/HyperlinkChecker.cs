/*
 * Grades one encoded check on a slide's text box position or size, on a click-hyperlink action, or
 * on the URI of a part related to the slide. Score parses the pipe-separated encodeStr into
 * instance fields, fetches the slide, clears err and dispatches on the object type to one chk
 * method. Each chk method reads one value and hands it to compare, which matches it against the
 * expected string according to the compare mode. On failure the reason is left in errMsg, err and
 * the log, and the caller must set log before calling Score.
 */
using System;
using System.Linq;
using System.IO;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Drawing;
using DocumentFormat.OpenXml.Presentation;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Wordprocessing;
namespace RalnoVex.PowerPoint
{
    class HyperlinkChecker
    {
        private PresentationDocument Stu_doc;
        /// <summary>
        /// Log
        /// </summary>
		public StreamWriter log;
        private string Compare = "";
        private string ObjData = "";
        private string SlideIdx = "";
        private string ObjType = "";
        private string PropertyName = "";
        private string ObjIndex = "";
        private string ObjName = "";
        private string lineNum = "";

        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// Index 0 reports a text box mismatch, 1 a hyperlink mismatch or a missing slide, and the
        /// last entry a value that could not be read.
        /// </summary>
        string[] errs = new string[] { "按鈕設定錯誤", "超連結設定錯誤", "找不到物件屬性" };
        private string topic = "第PP303題:";

        /// <summary>
        /// 初始化
        /// </summary>
        public HyperlinkChecker(PresentationDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            bool rtn = false;
            // Fields used: 0 line number, 3 compare mode, 4 slide index, 5 object type, 6
            // property, 7 expected value and, optionally, 8 shape name. Fewer than eight fields
            // throws here, outside any try.
            string[] ss = encodeStr.Split('|');
            this.lineNum = ss[0].Trim()+".";
            this.Compare = ss[3].Trim();
            this.SlideIdx = ss[4].Trim();
            this.ObjType = ss[5].Trim();
            this.PropertyName = ss[6].Trim();
            this.ObjData = ss[7].Trim();
            // When field 8 is absent, ObjName keeps its empty default for the shape lookup.
            if (ss.Length >= 9)
            {
                this.ObjName = ss[8].Trim();
            }
            var slidePart = pptfunc.getSlidePart3(this.Stu_doc.PresentationPart, Convert.ToInt32(SlideIdx));
            // A missing slide fails with errs[1] before any chk method runs.
            if (slidePart == null)
            {
                log.WriteLine(lineNum + "第303題" + ObjData + "." + PropertyName + "錯誤,因為找不到投影片");
                err = errs[1];
                return false;
            }
            // Cleared here so a reused checker does not keep an earlier call's error when this
            // check passes.
            err = "";
            // The exact test comes first, so a type such as textbox_byname_hp_p0 fails it and
            // reaches the prefix test below. Types matching none of the branches return false.
            if (this.ObjType.Trim().ToLower() == "textbox_byname")
            {
                rtn = chktextbox(slidePart);
            }
            else if (this.ObjType.Trim().ToLower().StartsWith("textbox_byname_hp"))
            {
                rtn = chktextboxhp(slidePart);
            }
            else if (this.ObjType.Trim().ToLower().StartsWith("hyperlink"))
            {
                rtn = chkhyperlink(slidePart);
            }
            return rtn;
        }
        private bool chkhyperlink(DocumentFormat.OpenXml.Packaging.SlidePart sp)
        {
            try
            {
                // The object type is split on underscores; for example, hyperlink_0 gives pn[1] =
                // "0". A type with no underscore throws and ends in the catch.
                var pn = this.ObjType.Split('_');
                var rtn = "";
                if( pn[1].ToString()=="0"){
                    // Takes the URI of the first entry in the slide part's related parts, and a
                    // slide with no related parts throws into the catch. Any suffix other than 0
                    // leaves rtn empty for the comparison.
                    rtn = sp.Parts.ToList()[0].OpenXmlPart.Uri.ToString();
                }
                var result = compare(rtn.Trim(), ObjData.Trim());
                if (!result)
                {
                    err = errs[1];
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
        private bool chktextboxhp(DocumentFormat.OpenXml.Packaging.SlidePart sp)
        {
            try
            {
                var sp1 = pptfunc.getShapeByName1(sp, ObjName);
                var rtn = "";
                // Any other type that reached this method through the prefix test leaves rtn
                // empty.
                switch(this.ObjType.Trim().ToLower()){
                    case "textbox_byname_hp":
                        // Reads the action attribute of the click hyperlink set on the shape
                        // itself.
                        rtn = sp1.NonVisualShapeProperties.NonVisualDrawingProperties.HyperlinkOnClick.Action.Value.ToString();
                        break;

                    case "textbox_byname_hp_p0":
                        // Reads the click hyperlink from the first run of the first paragraph
                        // only, so a link on later text is not seen.
                        rtn = sp1.TextBody.GetFirstChild<DocumentFormat.OpenXml.Drawing.Paragraph>().GetFirstChild<DocumentFormat.OpenXml.Drawing.Run>().RunProperties.GetFirstChild<DocumentFormat.OpenXml.Drawing.HyperlinkOnClick>().Action.Value.ToString();
                        break;
                }
                var result = compare(rtn.Trim(), ObjData.Trim());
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
        private bool chktextbox(DocumentFormat.OpenXml.Packaging.SlidePart sp)
        {
            try
            {
                var sp1 = pptfunc.getShapeByName1(sp, ObjName);
                var rtn = "";
                // An unknown property leaves rtn empty for the comparison.
                switch(this.PropertyName.Trim().ToLower()){                   
                    case "left":
                        // Offsets and extents are in EMUs, 914400 per inch, so ObjData must use
                        // the same unit; a left edge at one inch is 914400.
                        rtn = sp1.ShapeProperties.Transform2D.Offset.X.Value.ToString();
                        break;
                    case "top":
                        rtn = sp1.ShapeProperties.Transform2D.Offset.Y.Value.ToString();
                        break;
                    case "width":
                        rtn = sp1.ShapeProperties.Transform2D.Extents.Cx.Value.ToString();
                        break;
                    case "height":
                        rtn = sp1.ShapeProperties.Transform2D.Extents.Cy.Value.ToString();
                        break ;
                    default:
                        break;
                }
                var result = compare(rtn.Trim(), ObjData.Trim());
                if (!result)
                {
                    err = errs[0];
                }
                return result;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length-1];
                log.WriteLine(errMsg);
                return false;

            }
        }
        private bool compare(string s, string a)
        {
            var retback = false;
            // Only mode "1", exact string equality, can pass. Any other mode returns false with
            // nothing logged.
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
