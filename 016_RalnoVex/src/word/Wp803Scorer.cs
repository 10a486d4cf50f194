/*
 * Checks header and footer content of a student's Word document for one task record. Score parses
 * encodeStr and dispatches on ObjType, either to a footer-text check over all footer parts or to a
 * check on the VML picture shape in a chosen header part. Both routes pass student values to
 * compare, whose writeErr flag decides whether a mismatch is logged. Each route sets err from errs
 * when it ends false. log and encodeStr must be set before Score is called.
 */
using System;
using System.Linq;

namespace RalnoVex.word
{
    /// <summary>
    /// 自訂文件>頁首頁尾
    /// </summary>
    class Wp803Scorer
    {
        DocumentFormat.OpenXml.Packaging.WordprocessingDocument Stu_doc;
        public System.IO.StreamWriter log;
        private string Compare = "";
        private string ObjType = "";
        private string ObjData = "";
        private string PropertyName = "";
        private string objIndex = "";
        private string lineNum = "";

        /// <summary>
        /// Field order differs from the PowerPoint scorers: index 4 is objIndex, 6 is ObjData and 7
        /// is PropertyName.
        /// </summary>
        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// errs[0] is for footer failures, errs[1] for header picture failures, and the last entry
        /// for exceptions.
        /// </summary>
        private string[] errs = new string[] { "頁尾設定錯誤", "圖片浮水印設定錯誤", "找不到物件屬性" };
        private string topic = "第WP803題:";

        public Wp803Scorer(DocumentFormat.OpenXml.Packaging.WordprocessingDocument s)
        {
            this.Stu_doc = s;
        }
        public bool Score()
        {
            string[] arrData = encodeStr.Split('|');
            lineNum = arrData[0].Trim() + ".";

            Compare = arrData[3].Trim();
            objIndex = arrData[4].Trim();
            ObjType = arrData[5].Trim();
            ObjData = arrData[6].Trim();

            PropertyName = arrData[7].Trim();
            bool res = false;
            err = "";
            // The footer check needs an exact match. The header check uses a prefix match, so both
            // header_run_shape and header_run_shape_imgdata reach chkheadershape.
            if (ObjType.ToLower() == "footer_all_run")
            {
                res = chkfooterallrun();
            }
            else if (ObjType.ToLower().StartsWith("header_run_shape"))
            {
                res = chkheadershape();
            }
            return res;
        }


        private bool chkfooterallrun()
        {
            bool res = false;
            try
            {
                var footerparts = Stu_doc.MainDocumentPart.FooterParts;
                string innertext = "";
                // Tries each footer part in turn. After the loop, res holds the result for the
                // part that matched or, with no match, for the last part checked.
                foreach (DocumentFormat.OpenXml.Packaging.FooterPart fp in footerparts)
                {
                    // Only the direct Run children of the footer's first paragraph are read. A
                    // footer without a paragraph throws into the catch and fails the whole check.
                    var runs = fp.Footer.GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.Paragraph>().Elements<DocumentFormat.OpenXml.Wordprocessing.Run>();
                    innertext = "";
                    foreach (DocumentFormat.OpenXml.Wordprocessing.Run r in runs)
                    {
                        // Text is gathered only when PropertyName is innertext; otherwise
                        // innertext stays empty for every footer.
                        if (PropertyName.ToLower().Trim() == "innertext") innertext += r.InnerText;
                    }
                    // writeErr is false, so non-matching footers are not logged one by one; a
                    // single message is logged after the loop.
                    res = compare(innertext.Trim(), ObjData.Trim(), false);
                    if (res == true)
                    {
                        // A text match also needs the paragraph to hold exactly seven runs; the
                        // count is compared as a string.
                        if (runs.Count().ToString() != "7")
                        {
                            res = false;
                        }
                        // Breaks on the first text match whether or not the run count passes, so
                        // later footers are not tried.
                        break;
                    }
                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length-1];
                log.WriteLine(errMsg);
                return false;
            }
            // Logged once for any false outcome that does not go through the catch, including a
            // document with no footer parts.
            if (res == false)
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為找不到頁碼";
                log.WriteLine(errMsg);
                err = errs[0];
            }
            return res;

        }
        private bool chkheadershape()
        {
            bool res = false;
            try
            {
                // objIndex is a zero-based position among the header parts; an index past the end
                // throws into the catch.
                var hp = Stu_doc.MainDocumentPart.HeaderParts.ElementAt(Convert.ToInt32(objIndex));
                // Walks the first paragraph, its first run, that run's Picture and the VML shape
                // inside it. Any missing link throws into the catch.
                var sh = hp.Header.GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.Paragraph>().GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.Run>().GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.Picture>().GetFirstChild<DocumentFormat.OpenXml.Vml.Shape>();
                var shapeType = sh.GetFirstChild<DocumentFormat.OpenXml.Vml.ImageData>();
                string thisVal = "";
                // Three combinations are recognised. Any other ObjType and PropertyName pair
                // leaves res false and sets errs[1] without logging.
                if (ObjType.ToLower().Trim() == "header_run_shape" && PropertyName.ToLower().Trim() == "style")
                {
                    thisVal = sh.Style.Value.ToString();
                    res = compare(thisVal.Trim(), ObjData.Trim(),true);
                }
                else if (ObjType.ToLower().Trim() == "header_run_shape_imgdata" && PropertyName.ToLower().Trim() == "title")
                {
                    thisVal = shapeType.Title.Value.ToString();
                    res = compare(thisVal.Trim(), ObjData.Trim(),true);
                }
                else if (ObjType.ToLower().Trim() == "header_run_shape_imgdata" && PropertyName.ToLower().Trim() == "blacklevel"&& ObjData== "null")
                {
                    if(shapeType.BlackLevel!=null)
                    {
                        res = false;
                        errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為背景未刷淡";
                        log.WriteLine(errMsg);
                    }
                    else
                    {
                        res = true;
                    }
                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
            if (res == false)
            {
                err = errs[1];
            }
            return res;
            
        }
        private bool compare(string stuData,string ansData,bool writeErr)
        {
            bool res = false;
            if (Compare == "1")
            {
                if (stuData.Equals(ansData))
                {
                    res = true;
                }
                else
                {
                    if(writeErr== true)
                    {
                        errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + stuData + "不等於" + ansData;
                        log.WriteLine(errMsg);
                    }
                    
                }
            }
            else if (Compare == "2")
            {
                // Every '^'-separated piece of ansData must occur in stuData. For stuData "Page 3
                // of 9" and ansData "Page^of", both pieces occur and res is true; for
                // "Page^total", the second piece fails and the loop stops with res false. An empty
                // ansData gives one empty piece, which every string contains.
                string[] arr = ansData.Split('^');
                foreach (string s in arr)
                {
                    if (stuData.Contains(s) == false)
                    {
                        if (writeErr == true)
                        {
                            errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + stuData + "不包含" + ansData;
                            log.WriteLine(errMsg);
                        }
                        res = false;
                        break;
                    }
                    res = true;
                }

            }
            return res;
        }
    }
}
