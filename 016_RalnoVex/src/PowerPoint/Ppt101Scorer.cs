/*
 * Scores one check of a PowerPoint task record against a student's presentation. The caller sets
 * log and encodeStr, then calls Score, which splits encodeStr into fields and routes by ObjType to
 * either the slide-size check or a background check on the first slide part. Both checks read the
 * fields that Score fills (Compare, ObjData, PropertyName, lineNum) and pass the student value to
 * compare, which writes mismatches to log. The result comes back as a bool; errMsg holds the last
 * message built and err holds the errs entry for the failure kind.
 */
using System;
using System.Linq;

namespace RalnoVex.PowerPoint { 

    public class Ppt101Scorer
    {
        /// <summary>
        /// Student presentation given to the constructor; every check reads from it and none writes
        /// to it.
        /// </summary>
        DocumentFormat.OpenXml.Packaging.PresentationDocument Stu_doc;

        /// <summary>
        /// Must be assigned before Score runs, because failure paths call WriteLine on it,
        /// including inside the catch blocks.
        /// </summary>
        public System.IO.StreamWriter log;
        private string Compare = "";
        private string ObjGet = "";
        private string ObjData = "";
        private string SlideIdx = "";
        private string ObjType = "";

        private string PropertyName = "";
        private string lineNum = "";
        /// <summary>
        /// Pipe-separated task record. Score reads fields 0 and 3 to 7, so it needs at least eight
        /// fields.
        /// </summary>
        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// Failure kinds for err: index 0 for a slide-size mismatch, 1 for a background mismatch,
        /// and the last entry for any exception caught in a check.
        /// </summary>
        private string[] errs = new string[] { "版面設定錯誤", "背景設定錯誤", "找不到物件屬性" };
        private string topic = "第PP101題:";

        public Ppt101Scorer(DocumentFormat.OpenXml.Packaging.PresentationDocument s)
        {
            this.Stu_doc = s;
        }
        /// <summary>
        /// 檢查
        /// </summary>
        public bool Score()
        {
            bool res = false;
            // For "5|a|b|1|0|pagesetup|type|X", lineNum becomes "5.", Compare "1", ObjType
            // "pagesetup", PropertyName "type" and ObjData "X". A record with fewer than eight
            // fields throws here, outside any catch.
            string[] arrData = encodeStr.Split('|');
            lineNum = arrData[0].Trim() + ".";
            Compare = arrData[3].Trim();

            SlideIdx = arrData[4].Trim();
            ObjType = arrData[5].Trim();
            PropertyName = arrData[6].Trim();
            ObjData = arrData[7].Trim();

            // The two tests are independent prefix matches. An ObjType matching neither leaves res
            // false without setting err or logging.
            if (ObjType.Trim().ToLower().StartsWith("pagesetup"))
            {
                res = chkPagesetup();
            }
            if (ObjType.Trim().ToLower().StartsWith("background"))
            {
                res = chkbackground();
            }
            return res;
        }

        private bool chkPagesetup()
        {
            try
            {
                bool res = false;
                // Only PropertyName "type" is compared; any other name leaves res false and sets
                // errs[0]. A missing SlideSize or Type throws into the catch.
                var ss = Stu_doc.PresentationPart.Presentation.SlideSize;
                string thisVal = "";
                if (PropertyName.ToLower().Trim() == "type")
                {
                    thisVal = ss.Type.Value.ToString();
                    res = compare(thisVal.Trim(), ObjData.Trim());
                }
                if (res == false)
                {
                    err = errs[0];
                }
                return res;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length-1];
                log.WriteLine(errMsg);
                return false;
            }
        }
        private bool chkbackground()
        {
            try
            {
                bool res = false;
                // The blip fill on the first slide part's background is resolved before the
                // switch. A slide without background properties therefore throws into the catch
                // for every case, including the jpg case, which does not use this value.
                var background = Stu_doc.PresentationPart.SlideParts.ElementAt(0).Slide.CommonSlideData.Background.BackgroundProperties.GetFirstChild<DocumentFormat.OpenXml.Drawing.BlipFill>(); ;
                string thisVal = "";
                DocumentFormat.OpenXml.Drawing.Stretch fill;
                switch (ObjType.Trim().ToLower())
                {
                    case "background_fill_blip":
                        if (PropertyName.ToLower().Trim() == "embed")
                        {
                            // Compares the relationship id stored in the blip's Embed attribute
                            // with ObjData.
                            thisVal = background.GetFirstChild<DocumentFormat.OpenXml.Drawing.Blip>().Embed.Value.ToString();
                            res = compare(thisVal.Trim(), ObjData.Trim());
                        }
                        break;
                    case "background_fill_rectangle":
                        // Only top and bottom are read. For any other PropertyName, thisVal stays
                        // empty and is compared as an empty string.
                        fill = background.GetFirstChild<DocumentFormat.OpenXml.Drawing.Stretch>();
                        if (PropertyName.ToLower().Trim() == "top")
                        {
                            thisVal = fill.FillRectangle.Top.Value.ToString();
                        }
                        else if (PropertyName.ToLower().Trim() == "bottom")
                        {
                            thisVal = fill.FillRectangle.Bottom.Value.ToString();
                        }
                        res = compare(thisVal.Trim(), ObjData.Trim());
                        break;
                    case "background_fill_jpg":
                        res = false;
                        // errMsg is preset to the not-found message, so it is logged only when no
                        // image matches.
                        errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為找不到圖片";
                        // Walks the first slide part's image parts. The check passes when ObjData
                        // appears anywhere in the Base64 text of an image's bytes.
                        var imgs = Stu_doc.PresentationPart.SlideParts.ElementAt(0).ImageParts;
                        foreach (DocumentFormat.OpenXml.Packaging.ImagePart ip in imgs)
                        {
                            byte[] imageData;
                            using (System.IO.Stream imgStream = ip.GetStream())
                            using (System.IO.MemoryStream ms = new System.IO.MemoryStream())
                            {
                                imgStream.CopyTo(ms);
                                imageData = ms.ToArray();
                            }

                            string base64Output = Convert.ToBase64String(imageData);
                            if (base64Output.IndexOf(ObjData.Trim()) > -1)
                            {
                                errMsg = "";
                                // Returns at once and skips the err assignment below.
                                return true;
                            }
                        }
                        if (errMsg != "")
                        {
                            log.WriteLine(errMsg);
                        }
                        break;
                    default:
                        break;
                }
                if (res == false)
                {
                err = errs[1];
                }
                return res;

            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length-1];
                log.WriteLine(errMsg);
                return false;
            }
        }
        private bool compare(string stuData, string ansData)
        {
            bool res = false;
            // Only Compare "1" (exact, case-sensitive equality) can return true. Any other mode
            // returns false without logging.
            if (Compare == "1")
            {
                if (stuData.Equals(ansData))
                {
                    res = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + stuData + "不等於" + ansData;
                    log.WriteLine(errMsg);
                }
            }
            return res;
        }
    }
}
