/*
 * Scores one text check on a chosen slide of a student's presentation. Score parses encodeStr,
 * looks up the slide through pptfunc.getSlidePart3, and passes that slide part to either a
 * named-textbox check or a whole-slide text check. Both checks feed the student text into compare,
 * which supports exact and substring modes and logs mismatches. The caller must set log and
 * encodeStr first, then read the bool result together with err and errMsg.
 */
using System;

namespace RalnoVex.PowerPoint
{

    internal class Ppt102Scorer
    {
        DocumentFormat.OpenXml.Packaging.PresentationDocument Stu_doc;

        public System.IO.StreamWriter log;
        private string Compare = "";
        private string ObjGet = "";
        private string ObjData = "";
        private string SlideIdx = "";
        private string ObjType = "";
        private string PropertyName = "";
        private string ObjIndex = "";
        private string lineNum = "";
        private string ObjName = "";
        /// <summary>
        /// Needs at least eight pipe-separated fields. A ninth field, when present, becomes ObjName
        /// for textbox lookups.
        /// </summary>
        public string encodeStr = "";
        public string errMsg = "";
        
        public string err = "";
        /// <summary>
        /// err uses index 0 for a wrong value and the last entry for a missing slide, a missing
        /// shape or an exception.
        /// </summary>
        private string[] errs = new string[] { "投影片設定錯誤","找不到物件屬性" };
        private string topic="第PP102題:";
        
        public Ppt102Scorer(DocumentFormat.OpenXml.Packaging.PresentationDocument s)
        {
            this.Stu_doc = s;
        }
        /// <summary>
        /// 檢查
        /// </summary>
        public bool Score()
        {
            bool res = false;
            string[] arrData = encodeStr.Split('|');
            lineNum = arrData[0].Trim() + ".";
            Compare = arrData[3].Trim();

            SlideIdx = arrData[4].Trim();
            ObjType = arrData[5].Trim();
            PropertyName = arrData[6].Trim();
            ObjData = arrData[7].Trim();
            if (arrData.Length >= 9) ObjName = arrData[8].Trim();
            // SlideIdx goes through Convert.ToInt32 outside any try, so a non-numeric field throws
            // out of Score.
            var sp = pptfunc.getSlidePart3(Stu_doc.PresentationPart, Convert.ToInt32(SlideIdx));
            if (sp == null)
            {
                log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到投影片");
                err = errs[1];
                return false;
            }
            // Reset before dispatch. An ObjType matching neither branch returns false with err
            // left empty.
            err = "";
            if (ObjType.Trim().ToLower() == "textbox_byname")
            {
                res = chktextbox(sp);
            }
            else if (ObjType.Trim().ToLower() == "slide_text")
            {
                res = chkslide(sp);
            }
            return res;
        }

        private bool chktextbox(DocumentFormat.OpenXml.Packaging.SlidePart sp)
        {
            try
            {
                bool res = false;
                // ObjName stays empty when encodeStr has only eight fields, and the lookup is then
                // made with an empty name.
                var shape = pptfunc.getShapeByName(sp, ObjName);
                if (shape != null)
                {
                    if (PropertyName.Trim().ToLower() == "innertext")
                    {
                        // InnerText joins the text of all descendants of the shape, so text split
                        // across runs is compared as one string.
                        string thisVal = shape.InnerText;
                        res =compare(thisVal.Trim(), ObjData.Trim());
                    }
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                    err = errs[1];
                    log.WriteLine(errMsg);
                }
                // This also runs after the null-shape branch, so err ends as errs[0] there; only
                // the catch leaves the last entry.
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
        private bool chkslide(DocumentFormat.OpenXml.Packaging.SlidePart sp)
        {
            try
            {
                bool res = false;
                if (PropertyName.Trim().ToLower() == "innertext")
                {
                    // Slide.InnerText joins every text node on the slide with no separators.
                    // ObjData must match that joined form, or be a substring of it in mode "2".
                    string thisVal = sp.Slide.InnerText;
                    res =compare(thisVal.Trim(), ObjData.Trim());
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
        private bool compare(string stuData, string ansData)
        {
            bool res = false;
            // Mode "1" needs exact equality. Mode "2" needs ansData to be a substring of stuData:
            // for example, stuData "Hello World" with ansData "World" passes. Other modes return
            // false silently.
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
            }else if(Compare=="2")
            {
                if (stuData.Contains(ansData))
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
