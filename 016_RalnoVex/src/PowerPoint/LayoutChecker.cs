/*
 * Grades one encoded check on which layout a slide uses, or on the image content of a named
 * picture. Score parses encodeStr into fields and fetches the slide. For an exact object type of
 * picture_byname or slidelayout it calls the matching chk method; other types return false with
 * err left empty. On failure the reason is written to errMsg, err and the log.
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
    class LayoutChecker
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
        private string ObjName = "";
        private string lineNum = "";

        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// Index 0 reports a layout mismatch, 1 a picture mismatch, and the last entry a missing
        /// slide or an unreadable value.
        /// </summary>
        string[] errs = new string[] { "版面配置設定錯誤", "圖片設定錯誤", "找不到物件屬性" };
        private string topic = "第PP305題:";

        /// <summary>
        /// 初始化
        /// </summary>
        public LayoutChecker(PresentationDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            bool rtn = false;
            // Fields used: 0 line number, 3 compare mode, 4 slide index, 5 object type, 6
            // property, 7 expected value and optional 8 picture name. Fewer than eight fields
            // throws here, outside any try.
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
            var slidePart = pptfunc.getSlidePart3(this.Stu_doc.PresentationPart, Convert.ToInt32(SlideIdx));
            if (slidePart == null)
            {
                // A missing slide fails with errs[2], the same entry the catch blocks use.
                log.WriteLine(this.lineNum + this.topic + ObjData + "." + PropertyName + "錯誤,因為找不到投影片");
                err = errs[2];
                return false;
            }
            // Cleared so an earlier call's error does not survive a passing check.
            err = "";
            switch (this.ObjType.Trim().ToLower())
            {
                case "picture_byname":
                    rtn = chkpicture(slidePart);
                    break;
                case "slidelayout":
                    rtn = chklayout(slidePart);
                    break;
                default:
                    break;
            }
            return rtn;
        }
        private bool chklayout(DocumentFormat.OpenXml.Packaging.SlidePart sp)
        {
            try
            {
                var rtn = "";
                // Only the name property is read; any other property compares an empty rtn.
                if (this.PropertyName.Trim().ToLower() == "name")
                {
                    // Reads the name stored on the layout part's common slide data.
                    rtn = sp.SlideLayoutPart.SlideLayout.CommonSlideData.Name.Value.ToString();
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
        private bool chkpicture(DocumentFormat.OpenXml.Packaging.SlidePart sp)
        {
            try
            {
                var result = false;
                var p = pptfunc.getPictureByName1(sp, ObjName);
                // The blip's embed value is a relationship id. getbase64FromStream uses it to turn
                // the related image part into the string searched below.
                var pid = p.GetFirstChild<DocumentFormat.OpenXml.Presentation.BlipFill>().Blip.Embed.Value.ToString();
                var embedstr = pptfunc.getbase64FromStream(sp, pid);
                // A substring test: the check passes when ObjData occurs anywhere in that string.
                // Compare is not consulted.
                if (embedstr.IndexOf(this.ObjData.Trim()) > -1)
                {
                    return true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為圖片內容錯誤";
                    err = errs[1];
                    log.WriteLine(errMsg);
                    return result;
                }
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
