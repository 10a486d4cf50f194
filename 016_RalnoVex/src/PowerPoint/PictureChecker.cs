/*
 * Grades one encoded check on a slide's pictures: the position of a named picture, or whether a
 * picture's embedded content contains an expected fragment. Score parses encodeStr, fetches the
 * slide and dispatches on the object type. Position checks go through compare and the compare
 * mode. Content checks look up the picture's embedded part through pptfunc.getbase64FromStream and
 * search it for ObjData as a substring. On failure the reason is left in errMsg, err and the log.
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
    class PictureChecker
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

        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// Index 0 is used for every failure of a named picture, and the last entry when reading
        /// throws. picture_em failures write literal text to err instead.
        /// </summary>
        string[] errs = new string[] { "音訊設定錯誤", "圖片設定錯誤", "找不到物件屬性" };
        private string topic = "第PP304題:";

        /// <summary>
        /// 初始化
        /// </summary>
        public PictureChecker(PresentationDocument s)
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
                log.WriteLine(lineNum + this.topic + ObjData + "." + PropertyName + "錯誤,因為找不到投影片");
                err = errs[2];
                return false;
            }
            err = "";
            // A prefix test, so any type beginning with picture_byname is routed here. picture_em
            // must match exactly, and other types return false.
            if (this.ObjType.Trim().ToLower().StartsWith("picture_byname"))
            {
                rtn = chkpicturebyname(slidePart);
            }
            else if (this.ObjType.Trim().ToLower() == "picture_em")
            {
                rtn = chkpictureem(slidePart);
            }
            return rtn;
        }
        /// <summary>
        /// This method has no try. A picture without a blip fill or embed id throws out of Score to
        /// its caller.
        /// </summary>
        private bool chkpictureem(DocumentFormat.OpenXml.Packaging.SlidePart sp)
        {
            var result = false;
            var ps = sp.Slide.CommonSlideData.ShapeTree.Elements<DocumentFormat.OpenXml.Presentation.Picture>().ToList();
            // Pictures are scanned in shape-tree order and the first content match passes. For
            // example, if the first picture's content is empty, the check fails before the second
            // picture is looked at, even if that one would match.
            foreach (var p in ps)
            {
                var pid = p.GetFirstChild<DocumentFormat.OpenXml.Presentation.BlipFill>().Blip.Embed.Value.ToString();
                var embedstr = pptfunc.getbase64FromStream(sp, pid);

                if (embedstr != "")
                {
                    if (embedstr.IndexOf(this.ObjData.Trim()) > -1)
                    {
                        return true;
                    }
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為找不到檔案內容";
                    err = "因為找不到檔案內容";
                    log.WriteLine(errMsg);
                    return false;
                }

            }
            // result is never set true in the loop, so reaching here means nothing matched,
            // including a slide with no pictures.
            if (!result)
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為檔案內容比對錯誤";
                err = "因為檔案內容比對錯誤";
                log.WriteLine(errMsg);
            }
            return result;
        }
        private bool chkpicturebyname(DocumentFormat.OpenXml.Packaging.SlidePart sp)
        {
            try
            {
                var result = false;
                var p=pptfunc.getPictureByName1(sp, ObjName);
                var rtn = "";
                // An unrecognised property leaves result false. err is then set to errs[0] below,
                // without a log line.
                switch(this.PropertyName.Trim().ToLower()){
                    case "left":
                        // The offset is in EMUs, 914400 per inch, and must match ObjData exactly
                        // in mode "1".
                        rtn = p.ShapeProperties.Transform2D.Offset.X.Value.ToString();
                        result = compare(rtn.Trim(), ObjData.Trim());
                        break;
                    case "top":
                        rtn = p.ShapeProperties.Transform2D.Offset.Y.Value.ToString();
                        result = compare(rtn.Trim(), ObjData.Trim());
                        break;
                    // Passes when ObjData occurs anywhere in the embedded content string. Compare
                    // is ignored, and both failure paths return before the common err assignment.
                    case "innertext":
                        var pid = p.GetFirstChild<DocumentFormat.OpenXml.Presentation.BlipFill>().Blip.Embed.Value.ToString();
                        var embedstr = pptfunc.getbase64FromStream(sp, pid);
                        if (embedstr != "")
                        {
                            if (embedstr.IndexOf(this.ObjData.Trim()) > -1)
                            {
                                return true;
                            }
                            else
                            {
                                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為檔案內容比對錯誤";
                                err = errs[0];
                                log.WriteLine(errMsg);
                                return false;
                            }
                        }
                        else
                        {
                            errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為找不到檔案內容";
                            err = errs[0];
                            log.WriteLine(errMsg);
                            return false;
                        }
                }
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
