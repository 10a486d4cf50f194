/*
 * Checks the bullet formatting of one paragraph inside a shape on one slide. Score parses
 * encodeStr, takes the shape name from the ninth field and finds the slide. For "shape_byname*"
 * object types, chkshape finds the shape by name, getParagraph picks a paragraph from the ObjType
 * suffix, and one bullet property is read as text and compared with ObjData. When the result is
 * false and no more specific err was set, Score fills err by question number.
 */
using DocumentFormat.OpenXml.Packaging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using DocumentFormat.OpenXml.Presentation;
using DocumentFormat.OpenXml.Drawing;
using Shape = DocumentFormat.OpenXml.Presentation.Shape;

/// <summary>
/// 第205題檢查
/// </summary>
/// 
namespace RalnoVex.PowerPoint
{
    class ShapeBulletScorer
    {
        private PresentationDocument Stu_doc;
        public StreamWriter log;
        string Compare = "";
        string ObjGet = "";
        string ObjData = "";
        string SlideIdx = "";
        string ObjType = "";
        string PropertyName = "";
        /// <summary>
        /// Not used by this class. The shape name is held in ObjName instead.
        /// </summary>
        string ObjIndex = "";
        string lineNum = "";
        /// <summary>
        /// Filled from the optional ninth field. It stays empty when the field is absent.
        /// </summary>
        string ObjName = "";
        /// <summary>
        /// errs[0] and errs[1] are chosen by question number in Score, and the last entry is used
        /// by the catch.
        /// </summary>
        string[] errs = { "項目符號設定錯誤", "項目編號設定錯誤",  "找不到物件屬性" };
        //錯誤代碼
        string topic = "第PP205題:";
        /// <summary>
        /// Reads indexes 0 and 3 to 8. Fields 1 and 2 are not read here.
        /// </summary>
        public string encodeStr = ""; //第幾題(2位數)|是否為比對數值(1位數)|比較大小(1位數)|標準值|投影片編號(*為全部)|物件種類(shape|seriesline|picture|textbox|chart) item物件就是取Index

        public string errMsg = "";  //錯誤訊息
        public string err = "";   //找不到物件屬性, 

        public ShapeBulletScorer(PresentationDocument s)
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
                ObjName = target[8].Trim();
            }
            // Convert.ToInt32 throws on a non-numeric slide field, and Score does not catch it.
            var slidePart = RalnoVex.PowerPoint.pptfunc.getSlidePart3(Stu_doc.PresentationPart, Convert.ToInt32(SlideIdx));  //取得使用者的投影片
            if (slidePart == null)
            {
                log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到投影片");
                err = "找不到投影片";
                return false;
            }

            // Any other object type leaves isCorrect false and falls through to the default error
            // below.
            if (ObjType.Trim().ToLower().StartsWith("shape_byname"))
            {
                isCorrect = chkshape(slidePart);
            }

            if (isCorrect == false)
            {
                // Strips the trailing dot from lineNum and parses the question number. For
                // example, "07." gives 7 and selects errs[1], while "12." gives 12 and selects
                // errs[0]. This runs only while err is still empty, so texts set by chkshape are
                // kept.
                if (Convert.ToInt32(lineNum.Substring(0, lineNum.Length - 1)) <= 9 && err == "")
                {
                    err = errs[1];
                }
                else if (Convert.ToInt32(lineNum.Substring(0, lineNum.Length - 1)) > 9 && err == "")
                {
                    err = errs[0];
                }
            }

            return isCorrect;
        }

        private Paragraph getParagraph(Shape s)
        {
            // The third underscore segment chooses the paragraph. For example, "shape_byname_pa2"
            // gives "pa2", the third paragraph.
            string[] para_str = ObjType.Split('_');

            List<Paragraph> paragraphs = s.TextBody.Elements<Paragraph>().ToList();
            // Fewer than three segments, or fewer paragraphs than requested, throws. chkshape's
            // catch reports it.
            switch (para_str[2].ToString())
            {
                case "pa0":
                    return paragraphs[0];
                case "pa1":
                    return paragraphs[1];
                case "pa2":
                    return paragraphs[2];
                case "pa3":
                    return paragraphs[3];
                default:
                    return null;
            }
        }

        private bool chkshape(SlidePart sp)
        {
            try
            {
                Shape sh = RalnoVex.PowerPoint.pptfunc.getShapeByName1(sp, ObjName);//指定shape的名稱
                if (sh == null)
                {
                    log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到圖片");
                    err = "因為找不到圖片";
                    return false;
                }
                // A null result means the suffix was not pa0 to pa3.
                Paragraph para = getParagraph(sh);
                if (para == null)
                {
                    log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到段落");
                    err = "因為找不到段落";
                    return false;
                }
                
                string target = "";
                // An unlisted property leaves target empty, so compare fails unless ObjData is
                // also empty.
                switch (PropertyName.Trim().ToLower())
                {
                    case "type":
                        target = para.ParagraphProperties.GetFirstChild<AutoNumberedBullet>().Type.Value.ToString();
                        break;
                    case "typeface":
                        target = para.ParagraphProperties.GetFirstChild<BulletFont>().Typeface.Value.ToString();
                        break;
                    case "pitchfamily":
                        target = para.ParagraphProperties.GetFirstChild<BulletFont>().PitchFamily.Value.ToString();
                        break;
                    case "charset":
                        target = para.ParagraphProperties.GetFirstChild<CharacterBullet>().Char.Value.ToString();
                        // Turns the bullet character into the decimal value of its first UTF-16
                        // code unit. For example, "•" (U+2022) gives "8226".
                        target = Convert.ToInt32( target[0]).ToString();
                        break;
                    case "bulletsize":
                        BulletSizePercentage bp = para.ParagraphProperties.GetFirstChild<BulletSizePercentage>();
                        // When no size element exists, the text "[null]" is compared, so ObjData
                        // "[null]" checks that no explicit size was set.
                        if (bp == null)
                        {
                            target = "[null]";
                        }
                        else
                        {
                            target = bp.Val.ToString();
                        }
                        break;
                }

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
        /// Only mode "1" (exact equality) is implemented. Other Compare values return false without
        /// logging.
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
