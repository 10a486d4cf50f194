/*
 * Grades one encoded check on a named text box or on the first graphic frame's embedded OLE
 * object. Score parses the pipe-separated encodeStr, including an optional tolerance, and
 * dispatches on the object type. The chosen chk method reads a single value as a string and passes
 * it to compare. compare supports exact matching in mode "1" and a plus-or-minus tolerance range
 * in mode "2". On failure the reason is recorded in errMsg, err and the log.
 */
using System;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Drawing;
using DocumentFormat.OpenXml.Presentation;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Wordprocessing;
namespace RalnoVex.PowerPoint
{
    class ShapeAttributeChecker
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
        private string ObjName = "";
        private string lineNum = "";
        /// <summary>
        /// Tolerance for mode "2", taken from optional field 9. It must parse as an integer when
        /// that mode is used.
        /// </summary>
        private string buffer = "";

        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// Index 0 reports a graphic frame mismatch, 1 a text box mismatch, and the last entry a
        /// value that could not be read.
        /// </summary>
        string[] errs = new string[] { "物件設定錯誤", "圖案設定錯誤", "找不到物件屬性" };
        private string topic = "第PP302題:";

        /// <summary>
        /// 初始化
        /// </summary>
        public ShapeAttributeChecker(PresentationDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            bool rtn = false;
            // Fields used: 0 line number, 3 compare mode, 4 slide index, 5 object type, 6
            // property, 7 expected value, 8 optional shape name and 9 optional tolerance. Fewer
            // than eight fields throws here, outside any try.
            string[] ss = encodeStr.Split('|');
            this.lineNum = ss[0].Trim()+".";
            this.Compare = ss[3].Trim();
            this.SlideIdx = ss[4].Trim();
            this.ObjType = ss[5].Trim();
            this.PropertyName = ss[6].Trim();
            this.ObjData = ss[7].Trim();
            if (ss.Length >= 9)
            {
                this.ObjName = ss[8].Trim();
            }
            if (ss.Length >= 10)
            {
                buffer = ss[9].Trim();
            }
            // The slide part is passed on unchecked. Both chk methods use it inside their try
            // blocks, so a failure there ends in their catch. Types matching neither branch return
            // false.
            var slidePart = pptfunc.getSlidePart3(this.Stu_doc.PresentationPart, Convert.ToInt32(SlideIdx));
            if (this.ObjType.Trim().ToLower() == "textbox_byname")
            {
                rtn = chktextbox(slidePart);
            }
            else if (this.ObjType.Trim().ToLower().StartsWith("graphic"))
            {
                rtn = chkgraphic(slidePart);
            }
            return rtn;
        }
        private bool chktextbox(DocumentFormat.OpenXml.Packaging.SlidePart sp)
        {
            try
            {
                var result = false;
                var shape = pptfunc.getShapeByName(sp, ObjName);
                var rtn = "";
                switch (this.PropertyName.Trim().ToLower())
                {
                    case "innertext":
                        // InnerText joins the text of every run without paragraph separators.
                        rtn = shape.TextBody.InnerText;
                        break;
                    case "left":
                        rtn = shape.ShapeProperties.Transform2D.Offset.X.Value.ToString();
                        break;
                    case "top":
                        rtn = shape.ShapeProperties.Transform2D.Offset.Y.Value.ToString();
                        break;
                    case "width":
                        rtn = shape.ShapeProperties.Transform2D.Extents.Cx.Value.ToString();
                        break;
                    case "height":
                        rtn = shape.ShapeProperties.Transform2D.Extents.Cy.Value.ToString();
                        break;
                    // The only case that accepts a null shape; ObjData "[null]" checks that no
                    // such shape exists. Every other case dereferences the shape and falls into
                    // the catch when it is missing.
                    case "exist":
                        if (shape == null)
                        {
                            rtn = "[null]";
                        }
                        else
                        {
                            rtn = "[not null]";
                        }
                        break;
                    default:
                        break;
                }
                result = compare(rtn.Trim(), ObjData.Trim());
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
        private bool chkgraphic(DocumentFormat.OpenXml.Packaging.SlidePart sp)
        {
            try
            {
                // Only the first graphic frame in the shape tree is examined.
                var gf = sp.Slide.CommonSlideData.ShapeTree.GetFirstChild<DocumentFormat.OpenXml.Presentation.GraphicFrame>();
                // The OLE object is read from the Choice branch of the AlternateContent inside the
                // frame's graphic data.
                var ac = gf.Graphic.GraphicData.GetFirstChild<DocumentFormat.OpenXml.AlternateContent>().GetFirstChild<DocumentFormat.OpenXml.AlternateContentChoice>();
                var rtn = "";
                switch (this.PropertyName.Trim().ToLower())
                {
                    case "progid":
                        rtn = ac.GetFirstChild<DocumentFormat.OpenXml.Presentation.OleObject>().ProgId.Value.ToString();
                        break;
                    case "name":
                        rtn = ac.GetFirstChild<DocumentFormat.OpenXml.Presentation.OleObject>().Name.Value.ToString();
                        break;

                    case "left":
                        // Position comes from the frame's own transform, in EMUs.
                        rtn = gf.Transform.Offset.X.Value.ToString();
                        break;
                    case "top":
                        rtn = gf.Transform.Offset.Y.Value.ToString();
                        break;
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
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;

            }
        }
        private bool compare(string s, string a)
        {
            var retback = false;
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
            // A separate if rather than else-if, but Compare holds one value, so at most one mode
            // runs. Any other mode returns false with nothing logged.
            if (this.Compare == "2")
            {
                // Builds the inclusive range a - buffer to a + buffer. For example, a = 100 and
                // buffer = 10 accept s from 90 to 110, so 95 passes and 120 fails. A non-integer
                // s, a or buffer makes Convert.ToInt32 throw into the caller's catch.
                int b = Convert.ToInt32(buffer) + Convert.ToInt32(a);
                int c = Convert.ToInt32(a) - Convert.ToInt32(buffer);
                if (Convert.ToInt32(s) >= c && Convert.ToInt32(s) <= b)
                {
                    retback = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "超出" + a + "加減" + buffer + "緩衝值";
                    log.WriteLine(errMsg);
                }
            }
            return retback;
        }

    }
}
