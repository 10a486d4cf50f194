/*
 * Checks a picture or video on one numbered slide of a student presentation. Score parses
 * encodeStr into fields and finds the slide with getSlidePart3, failing with errs[2] when it is
 * missing. It then sends video checks to chkvideo and every "picture_*" check through chkpicture
 * to one of four sub-checks. Position and size find the picture by its name, read its Transform2D
 * offset or extents and compare the EMU value as text. The title check matches alt-text
 * descriptions, and the z-order check looks at a shape-tree child at a given index. Failures are
 * reported through log, err and errMsg.
 */
using DocumentFormat.OpenXml.Packaging;
using System;
using System.Linq;
using System.IO;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Drawing;
using DocumentFormat.OpenXml.Presentation;
using Picture = DocumentFormat.OpenXml.Presentation.Picture;

/// <summary>
/// 第301題檢查
/// </summary>
namespace RalnoVex.PowerPoint
{
    class PictureScorer
    {
        private PresentationDocument Stu_doc;
        /// <summary>
        /// Must be set before Score, since every failure path writes to it.
        /// </summary>
        public StreamWriter log;
        string Compare = "";
        string ObjGet = "";
        string ObjData = "";
        string SlideIdx = "";
        string ObjType = "";
        string PropertyName = "";
        /// <summary>
        /// Filled from the optional ninth field. chkposition and chksize treat it as a picture
        /// name, while chkpicturezorder parses it as a child index in the shape tree.
        /// </summary>
        string ObjIndex = "";
        string lineNum = "";
        /// <summary>
        /// Index 1 is the general picture failure and the last entry is used by the catch paths.
        /// </summary>
        string[] errs = { "視訊設定錯誤", "影片設定錯誤", "找不到物件屬性" };
        //錯誤代碼
        string topic = "第PP301題:";
        /// <summary>
        /// Reads indexes 0 and 3 to 8. Fields 1 and 2 are not read here.
        /// </summary>
        public string encodeStr = ""; //第幾題(2位數)|是否為比對數值(1位數)|比較大小(1位數)|標準值|投影片編號(*為全部)|物件種類(shape|seriesline|picture|textbox|chart) item物件就是取Index

        public string errMsg = "";  //錯誤訊息
        public string err = "";   //找不到物件屬性, 

        public PictureScorer(PresentationDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            bool isCorrect = false;
            string[] target = encodeStr.Split('|');
            lineNum = target[0].Trim() + ".";
            Compare = target[3].Trim();  //比什麼數值 1:相等 2:大於 3:小於
            SlideIdx = target[4].Trim();
            ObjType = target[5].Trim();
            PropertyName = target[6].Trim();
            ObjData = target[7].Trim();

            if (target.Length >= 9)
            {
                ObjIndex = target[8].Trim();
            }

            // Convert.ToInt32 throws on a non-numeric slide field such as "*", and Score does not
            // catch it.
            var slidePart = RalnoVex.PowerPoint.pptfunc.getSlidePart3(Stu_doc.PresentationPart, Convert.ToInt32(SlideIdx));

            if (slidePart == null)
            {
                log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到投影片");
                err = errs[2];
                return false;
            }

            // Dispatch by object type. Anything other than "video" or a "picture" prefix returns
            // false and leaves err unchanged.
            if (ObjType.Trim().ToLower() == "video")
            {
                isCorrect = chkvideo(slidePart);
            }
            else if (ObjType.Trim().ToLower().StartsWith("picture"))
            {
                isCorrect = chkpicture(slidePart);
            }
            return isCorrect;
        }

        private bool chkvideo(SlidePart sp)
        {
            bool isCorrect = false;
            try
            {
                // Here ObjData holds the picture name, matched without regard to case, rather than
                // an expected value.
                for (int i = 0; i <= sp.Slide.CommonSlideData.ShapeTree.Elements<Picture>().Count(); i++)
                {
                    if (((string)(sp.Slide.CommonSlideData.ShapeTree.Elements<Picture>().ElementAt(i).NonVisualPictureProperties.NonVisualDrawingProperties.Name)).Trim().ToLower() == ObjData.Trim().ToLower())
                    {
                        // Requires a videoFile element whose link attribute holds a relationship
                        // id. An absent element throws, and the catch reports it.
                        if (sp.Slide.CommonSlideData.ShapeTree.Elements<Picture>().ElementAt(i).NonVisualPictureProperties.ApplicationNonVisualDrawingProperties.GetFirstChild<VideoFromFile>().Link.Value != null)
                        {
                            isCorrect = true;
                            return isCorrect;
                        }
                        else
                        {
                            log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到播放檔");
                            // Sets a literal text instead of an errs entry.
                            err = "找不到播放檔";
                        }
                    }
                }
            }
            catch
            {
                log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到播放檔");
                err = errs[errs.Length - 1];
            }

            return isCorrect;
        }

        private bool chkpicture(SlidePart sp)
        {
            bool isCorrect = false;
            // An unknown picture subtype leaves isCorrect false.
            switch (ObjType.Trim().ToLower())
            {
                case "picture_position":
                    isCorrect = chkposition(sp);
                    break;
                case "picture_size":
                    isCorrect = chksize(sp);
                    break;
                case "picture_title":
                    isCorrect = chkpicturetitle(sp);
                    break;
                case "picture_zorder":
                    isCorrect = chkpicturezorder(sp);
                    break;
            }
            // Any failure overwrites err with errs[1], replacing the more specific text that the
            // sub-checks and their catches set.
            if (isCorrect == false)
            {
                err = errs[1];
            }
            return isCorrect;
        }

        private bool chkpicturetitle(SlidePart sp)
        {
            bool isCorrect = false;
            //先取得 objectname 的xml 位置
            foreach (Picture pic in sp.Slide.CommonSlideData.ShapeTree.Descendants<Picture>())
            {
                try
                {
                    // Succeeds only when PropertyName is "description" and the alt text equals
                    // ObjData exactly. Pictures with no description throw and are skipped by the
                    // empty catch.
                    if (pic.NonVisualPictureProperties.NonVisualDrawingProperties.Description.Value.ToString() == ObjData.Trim() && PropertyName.ToLower().Trim() == "description")
                    {
                        return true;
                    }
                }
                catch
                {

                }
            }
            if (isCorrect == false)
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為找不到圖片";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
            }
            return isCorrect;
        }

        private bool chkposition(SlidePart sp)
        {
            try
            {
                string target = "";
                // For position checks the ninth field is the picture name.
                string picname = ObjIndex.Trim();
                target = getPosition(sp, picname, PropertyName.Trim().ToLower());

                return compare(target.Trim(), ObjData.Trim());
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private bool chkpicturezorder(SlidePart sp)
        {
            try
            {
                bool isCorrect = false;
                // The index counts every child of the shape tree, including its leading group
                // properties elements. For example, "3" selects the fourth child. The cast throws
                // if that child is not a Picture, and the catch reports it.
                Picture p = (Picture)(sp.Slide.CommonSlideData.ShapeTree.ElementAt(Convert.ToInt32(ObjIndex)));
                if (p.NonVisualPictureProperties.NonVisualDrawingProperties.Description.Value.ToString() == ObjData.Trim())
                {
                    isCorrect = true;
                }
                else
                {
                    log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為圖片位置錯誤");
                    err = errs[2];
                }
                return isCorrect;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private bool chksize(SlidePart sp)
        {
            try
            {
                string target = "";
                // Lowercased here and again inside getSize, so the name match ignores case.
                string picname = ObjIndex.Trim().ToLower();
                target = getSize(sp, picname, PropertyName.Trim().ToLower());

                return compare(target.Trim(), ObjData.Trim());
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// Scans every top-level picture without stopping, so the last picture with a matching name
        /// wins. No match, or a pos other than "top" or "left", returns an empty string.
        /// </summary>
        private string getPosition(SlidePart sp, string picname, string pos)
        {
            string position = "";
            int picCount = sp.Slide.CommonSlideData.ShapeTree.Elements<Picture>().Count();

            for (int i = 0; i <= picCount - 1; i++)
            {
                if (((string)(sp.Slide.CommonSlideData.ShapeTree.Elements<Picture>().ElementAt(i).NonVisualPictureProperties.NonVisualDrawingProperties.Name)).Trim().ToLower() == picname.Trim().ToLower())
                {
                    // A picture with no Transform2D or Offset throws here, and the exception
                    // reaches chkposition's catch.
                    Offset offset = sp.Slide.CommonSlideData.ShapeTree.Elements<Picture>().ElementAt(i).ShapeProperties.GetFirstChild<Transform2D>().GetFirstChild<Offset>();
                    if (pos == "top")
                    {
                        position = ((Int64Value)offset.Y).Value.ToString();
                    }
                    else if (pos == "left")
                    {
                        position = ((Int64Value)offset.X).Value.ToString();
                    }
                }
            }
            return position;
        }
        /// <summary>
        /// Same scan as getPosition, with the last match winning. "height" reads Cy and "width"
        /// reads Cx, both in EMUs, so a 1-inch-high picture yields "914400".
        /// </summary>
        private string getSize(SlidePart sp, string picname, string pos)
        {
            string size = "";
            int picCount = sp.Slide.CommonSlideData.ShapeTree.Elements<Picture>().Count();

            for (int i = 0; i <= picCount - 1; i++)
            {
                if (((string)(sp.Slide.CommonSlideData.ShapeTree.Elements<Picture>().ElementAt(i).NonVisualPictureProperties.NonVisualDrawingProperties.Name)).Trim().ToLower() == picname.Trim().ToLower())
                {
                    Extents Ext = sp.Slide.CommonSlideData.ShapeTree.Elements<Picture>().ElementAt(i).ShapeProperties.GetFirstChild<Transform2D>().GetFirstChild<Extents>();
                    if (pos == "height")
                    {
                        size = ((Int64Value)Ext.Cy).Value.ToString();
                    }
                    else if (pos == "width")
                    {
                        size = ((Int64Value)Ext.Cx).Value.ToString();
                    }
                }
            }
            return size;
        }

        /// <summary>
        /// Only mode "1" (exact string equality) is implemented. Other Compare values return false
        /// without logging.
        /// </summary>
        private bool compare(string s, string a)
        {
            bool Is_equal = false;
            if (Compare == "1")
            {
                if (s.Equals(a))//相等
                {
                    Is_equal = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            return Is_equal;
        }
    }
}
