/*
 * Checks the first slide master of a student presentation against one expected value packed into a
 * pipe-separated string. The caller sets encodeStr and log and then calls Score. Score parses the
 * fields into instance state and picks one of three checks by the object type: the title font, the
 * body bullet size or the picture bullet. Every check returns a bool. On failure it writes a line
 * to log, puts a short text in err and may put a fuller text in errMsg. Exceptions from absent XML
 * elements are caught inside the checks, but not in Score's own parsing.
 */
using DocumentFormat.OpenXml.Packaging;
using System;
using System.Linq;
using System.IO;
using DocumentFormat.OpenXml.Presentation;
using DocumentFormat.OpenXml.Drawing;
/// <summary>
/// 第203題範本檢查
/// </summary>
namespace RalnoVex.PowerPoint
{
    class MasterStyleScorer
    {
        private PresentationDocument Stu_doc;
        /// <summary>
        /// Must be assigned before Score runs, because every failure path writes to it.
        /// </summary>
        public StreamWriter log;
        string Compare = "";
        /// <summary>
        /// Optional ninth field of encodeStr. When it is blank, chkpbullet sets it to ObjData, and
        /// the value then stays on the instance for later calls.
        /// </summary>
        string jpg = "";
        string ObjData = "";
        string SlideIdx = "";
        string ObjType = "";
        string PropertyName = "";
        string ObjIndex = "";
        string lineNum = "";
        /// <summary>
        /// Value mismatches set errs[0]. The catch blocks use the last entry, which with two
        /// entries is the same as errs[1].
        /// </summary>
        string[] errs = { "母片設定錯誤", "找不到物件屬性" };
        //錯誤代碼
        string topic = "第PP203題:";
        /// <summary>
        /// Score reads indexes 0 and 3 to 7, plus 8 when present, so a string with fewer than eight
        /// fields throws from Score. Fields 1 and 2 are not read here.
        /// </summary>
        public string encodeStr = ""; //第幾題(2位數)|是否為比對數值(1位數)|比較大小(1位數)|標準值|投影片編號(*為全部)|物件種類(shape|seriesline|picture|textbox|chart) item物件就是取Index

        public string errMsg = "";  //錯誤訊息
        /// <summary>
        /// Only assigned on failure and never reset, so a reused instance keeps the previous text.
        /// </summary>
        public string err = "";   //找不到物件屬性, 

        public MasterStyleScorer(PresentationDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            bool isCorrect = false;
            string[] target = encodeStr.Split('|');
            // For example, the field "07" gives "07.", which begins every logged message.
            lineNum = target[0].Trim() + ".";
            Compare = target[3].Trim();  //比什麼數值 1:相等 2:大於 3:小於
            SlideIdx = target[4].Trim();
            ObjType = target[5].Trim();
            PropertyName = target[6].Trim();
            ObjData = target[7].Trim();

            if (target.Length > 8)
            {
                jpg = target[8];
            }

            // Only the first slide master is examined. If there is none, ElementAt throws, and no
            // catch in this class handles it.
            SlideMasterPart masterPart = Stu_doc.PresentationPart.SlideMasterParts.ElementAt(0);

            // Unknown object types leave isCorrect false and err untouched. Because "body_pbullet"
            // does not start with "body_bullet", the two prefix tests never overlap.
            if (ObjType.Trim().ToLower() == "title_font")
            {
                isCorrect = chktitlefont(masterPart);
            }

            else if (ObjType.Trim().ToLower().StartsWith("body_bullet"))
            {
                isCorrect = chkbullet(masterPart);
            }
            else if (ObjType.Trim().ToLower().StartsWith("body_pbullet"))
            {
                isCorrect = chkpbullet(masterPart);
            }
            return isCorrect;
        }

        private bool chktitlefont(SlideMasterPart sp)
        {
            try
            {
                bool isCorrect = false;
                // Only the "typeface" property is handled. Any other name skips the read, so the
                // method returns false with errs[0] and writes no log line.
                if (PropertyName.Trim().ToLower() == "typeface")
                {
                    // Reads the East Asian typeface of the level-1 title paragraph defaults. If
                    // any element in the chain is absent, the exception lands in the catch below.
                    string target = sp.SlideMaster.TextStyles.TitleStyle.Level1ParagraphProperties
                    .GetFirstChild<DefaultRunProperties>().GetFirstChild<EastAsianFont>().Typeface.Value.ToString();
                    isCorrect = compare(target.Trim(), ObjData.Trim());
                }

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

        private bool chkbullet(SlideMasterPart sp)
        {
            try
            {
                bool isCorrect = false;

                BodyStyle bs = sp.SlideMaster.TextStyles.BodyStyle;
                string target = "";
                // The size check runs only after the level-1 picture bullet passes chkpbullet. If
                // it fails, chkpbullet has already logged and set err, and the method returns
                // false.
                if (chkpbullet(sp))
                {
                    switch (ObjType.Trim().ToLower())
                    {
                        // The suffix l1 to l5 selects the body level. An unmatched suffix leaves
                        // target empty, so compare fails unless ObjData is also empty.
                        case "body_bullet_l1":
                            target=bs.Level1ParagraphProperties.GetFirstChild<BulletSizePercentage>().Val.ToString();
                            break;
                        case "body_bullet_l2":
                            target = bs.Level2ParagraphProperties.GetFirstChild<BulletSizePercentage>().Val.ToString();
                            break;
                        case "body_bullet_l3":
                            target = bs.Level3ParagraphProperties.GetFirstChild<BulletSizePercentage>().Val.ToString();
                            break;
                        case "body_bullet_l4":
                            target = bs.Level4ParagraphProperties.GetFirstChild<BulletSizePercentage>().Val.ToString();
                            break;
                        case "body_bullet_l5":
                            target = bs.Level5ParagraphProperties.GetFirstChild<BulletSizePercentage>().Val.ToString();
                            break;
                    }

                    isCorrect = compare(target.Trim(), ObjData.Trim());
                    if (isCorrect == false)
                    {
                        err = errs[0];
                    }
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

        private bool chkpbullet(SlideMasterPart sp)
        {
            try
            {
                bool isCorrect = false;

                BodyStyle bs = sp.SlideMaster.TextStyles.BodyStyle;
                string img_id = "";

                // Always reads level 1, whatever level ObjType names. The value is the
                // relationship id of the embedded bullet image.
                img_id = bs.Level1ParagraphProperties.GetFirstChild<PictureBullet>().Blip.Embed.Value.ToString();

                // The helper's string result for that image part is then searched for the expected
                // fragment.
                string imgStr = RalnoVex.PowerPoint.pptfunc.getbase64FromStream1(sp, img_id);

                if (jpg == "")
                {
                    jpg = ObjData;
                }

                // Plain substring match. An empty fragment makes IndexOf return 0, so it matches
                // any image.
                if (imgStr.IndexOf(jpg.Trim()) > -1)
                {
                    return true;
                }

                if (isCorrect == false)
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為找不到圖檔";
                    err = errs[errs.Length - 1];
                    log.WriteLine(errMsg);
                }
                return isCorrect;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                // With two entries, errs[1] is the same as errs[errs.Length - 1] used in the other
                // catches.
                err = errs[1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// Only comparison mode "1" (exact, case-sensitive equality) is implemented. Any other
        /// Compare value returns false and writes no log line.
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
