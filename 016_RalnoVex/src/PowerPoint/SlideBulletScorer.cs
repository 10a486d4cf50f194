/*
 * Checks the bullets of the fixed-name body shape on one numbered slide. Score parses encodeStr
 * and finds the slide. "body_pbullet*" types go to chkpbullet and "body_bullet*" types go to
 * chkbullet. chkbullet reads one bullet property of a chosen paragraph and compares it with
 * ObjData. chkpbullet compares the bullet size, or searches the paragraph's picture-bullet image
 * bytes, as Base64, for ObjData. Each check catches its own exceptions and reports them through
 * log and err.
 */
using DocumentFormat.OpenXml.Packaging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using DocumentFormat.OpenXml.Presentation;
using DocumentFormat.OpenXml.Drawing;
using Shape = DocumentFormat.OpenXml.Presentation.Shape;

/// <summary>
/// 第204題檢查
/// </summary>
/// 
namespace RalnoVex.PowerPoint
{
    class SlideBulletScorer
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
        /// Not read in this class, since no ninth field is parsed.
        /// </summary>
        string ObjIndex = "";
        string lineNum = "";
        /// <summary>
        /// errs[0] is set on a mismatch in chkbullet, and the last entry is used by the catch
        /// paths.
        /// </summary>
        string[] errs = { "項目符號設定錯誤", "找不到物件屬性" };
        //錯誤代碼
        string topic = "第PP204題:";
        /// <summary>
        /// Reads only indexes 0 and 3 to 7. No ninth field is used here.
        /// </summary>
        public string encodeStr = ""; //第幾題(2位數)|是否為比對數值(1位數)|比較大小(1位數)|標準值|投影片編號(*為全部)|物件種類(shape|seriesline|picture|textbox|chart) item物件就是取Index

        public string errMsg = "";  //錯誤訊息
        public string err = "";   //找不到物件屬性, 

        public SlideBulletScorer(PresentationDocument s)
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

            // Convert.ToInt32 throws on a non-numeric slide field. Score does not test the result
            // for null before passing it on.
            var slidePart = RalnoVex.PowerPoint.pptfunc.getSlidePart3(Stu_doc.PresentationPart, Convert.ToInt32(SlideIdx));

            // Unknown object types return false with err left as it was.
            if (ObjType.Trim().ToLower().StartsWith("body_pbullet"))
            {
                isCorrect = chkpbullet(slidePart);
            }
            else if (ObjType.Trim().ToLower().StartsWith("body_bullet"))
            {
                isCorrect = chkbullet(slidePart);
            }

            return isCorrect;
        }

        private bool chkbullet(SlidePart sp)
        {
            try
            {
                // Looks up the shape by the fixed name given here, then lists its paragraphs.
                List<Paragraph> paragraphs = RalnoVex.PowerPoint.pptfunc.getShapeByName1(sp, "內容版面配置區").TextBody.Elements<Paragraph>().ToList();
                Paragraph par = null;
                string target = "";
                // The suffix p0 to p3 picks the paragraph. An unmatched suffix leaves par null, so
                // any listed property throws and is reported by the catch.
                switch (ObjType.Trim().ToLower())
                {
                    case "body_bullet_p0":
                        par = paragraphs[0];
                        break;
                    case "body_bullet_p1":
                        par = paragraphs[1];
                        break;
                    case "body_bullet_p2":
                        par = paragraphs[2];
                        break;
                    case "body_bullet_p3":
                        par = paragraphs[3];
                        break;
                }

                switch (PropertyName.Trim().ToLower())
                {
                    case "bulletsize":
                        target = par.ParagraphProperties.GetFirstChild<BulletSizePercentage>().Val.ToString();
                        break;
                    case "typeface":
                        target = par.ParagraphProperties.GetFirstChild<BulletFont>().Typeface.Value.ToString();
                        break;
                    case "pitchfamily":
                        target = par.ParagraphProperties.GetFirstChild<BulletFont>().PitchFamily.Value.ToString();
                        break;
                    case "charset":
                        // Encodes the bullet character as little-endian UTF-32 and keeps only the
                        // first byte, the low byte of the code point. For example, "•" (U+2022)
                        // gives "34", unlike the full code point used elsewhere.
                        target = System.Text.Encoding.GetEncoding("utf-32").GetBytes(par.ParagraphProperties.GetFirstChild<CharacterBullet>().Char.Value.ToString())[0].ToString();
                        break;
                }

                bool isCorrect = compare(target.Trim(), ObjData.Trim());

                if (isCorrect == false)
                {
                    err = errs[0];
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

        private bool chkpbullet(SlidePart sp)
        {
            try
            {
                bool isCorrect = false;

                Shape sh = RalnoVex.PowerPoint.pptfunc.getShapeByName1(sp, "內容版面配置區");
                string img_id = "";

                List<Paragraph> paragraphs = sh.TextBody.Elements<Paragraph>().ToList();
                Paragraph par =null;
                // Only p0 to p2 are recognised here. Other suffixes leave par null.
                switch (ObjType.Trim().ToLower())
                {
                    case "body_pbullet_p0":
                        par = paragraphs[0];
                        break;
                    case "body_pbullet_p1":
                        par = paragraphs[1];
                        break;
                    case "body_pbullet_p2":
                        par = paragraphs[2];
                        break;
                }

                // A property other than "bulletsize" or "innertext" skips both branches and ends
                // in the failure block below.
                if (PropertyName.Trim().ToLower() == "bulletsize")
                {
                    string a = par.ParagraphProperties.GetFirstChild<BulletSizePercentage>().Val.ToString();
                    isCorrect = compare(a.Trim(), ObjData.Trim());
                }
                else if (PropertyName.Trim().ToLower() == "innertext")
                {
                    // Relationship id of the picture bullet's embedded image.
                    img_id = par.ParagraphProperties.GetFirstChild<PictureBullet>().Blip.Embed.Value.ToString();

                    // Finds the slide image part with that id and returns true as soon as its
                    // Base64 text contains ObjData.
                    foreach (ImagePart part in sp.ImageParts)
                    {
                        if (sp.GetIdOfPart(part) == img_id)
                        {
                            MemoryStream ms = new MemoryStream();
                            part.GetStream().CopyTo(ms);
                            byte[] imgBytes = ms.ToArray();
                            if (Convert.ToBase64String(imgBytes).IndexOf(ObjData.Trim()) > -1)
                            {
                                return true;
                            }
                        }
                    }

                }
                // Reached on every failure, including a bullet-size mismatch that compare has
                // already logged, so that case writes two log lines.
                if (isCorrect == false)
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為找不到圖檔";
                    err = "找不到圖檔";
                    log.WriteLine(errMsg);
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
