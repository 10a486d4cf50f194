/*
 * Grades one encoded check on the student document's page size or orientation, or on paragraph
 * text in the student document or Mail_doc. Score parses encodeStr and dispatches on ObjType.
 * chkpagesetup reads the body-level section's page size, and chkparagraph reads an indexed
 * paragraph's text with double quotes removed. Both pass the value to compare for exact matching
 * (mode "1") or contains-all matching (mode "2"). The paragraph branches preset err and clear it
 * on success, while the page setup branch sets err only on failure; an unknown ObjType returns
 * false with err empty.
 */
using System;
using System.Linq;
using System.IO;
using WP = DocumentFormat.OpenXml.Wordprocessing;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml;

namespace RalnoVex.word
{
    class PageSetupChecker
    {
        WordprocessingDocument Stu_doc;
        WordprocessingDocument Mail_doc;
        public StreamWriter log;
        public bool getObjecFirst = false;
        private string Compare = "";
        private string ObjType = "";
        private string ObjData = "";
        private string PropertyName = "";
        private string objIndex = "";
        private string lineNum = ""; //題號

        public string encodeStr = "";
        public string errMsg = "";
        public string objectString = "";
        public string err = "";
        /// <summary>
        /// Entry 0 is used for failed page setup checks as well as student paragraph mismatches,
        /// entry 1 for Mail_doc mismatches, and the last entry for exceptions.
        /// </summary>
        string[] errs = { "合併欄位錯誤", "合併結果錯誤", "找不到物件屬性" };
        string topic = "第WP704題:";
        public PageSetupChecker(WordprocessingDocument s, WordprocessingDocument m )
        {
            Stu_doc = s;
            Mail_doc = m;
        }

        public bool Score()
        {
            // The field layout is 0 question number, 3 compare mode, 4 paragraph index, 5 object
            // type, 6 expected value and 7 property name; at least eight fields are required.
            string[] reader = encodeStr.Split('|');
            lineNum = reader[0].Trim() + ".";
            Compare = reader[3].Trim();
            objIndex = reader[4].Trim();

            ObjType = reader[5].Trim();

            ObjData = reader[6].Trim();
            PropertyName = reader[7].Trim();

            bool ischecked = false;
            err = "";

            if (ObjType.ToLower() == "paragraph_index")
            {
                err = errs[0];
                ischecked = chkparagraph(Stu_doc);
            }
            else if (ObjType.ToLower() == "mail_paragraph_index")
            {
                err = errs[1];
                ischecked = chkparagraph(Mail_doc);
            }
            else if (ObjType.ToLower() == "pagesetup")
            {
                ischecked = chkpagesetup();
            }

            return ischecked;
        }

        private bool chkpagesetup()
        {
            bool ischecked = false;
            try
            {
                // The body's first direct SectionProperties child holds the final section's
                // settings. A missing sectPr or pgSz throws into the catch and is reported as a
                // missing value.
                WP.PageSize pagesetup = Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<WP.SectionProperties>().GetFirstChild<WP.PageSize>();
                string checkdata = "";
                switch (PropertyName.Trim().ToLower())
                {
                    case "pagewidth":
                        // Width and height come out as the stored whole numbers, in twentieths of
                        // a point, so ObjData must be written in those units.
                        checkdata = pagesetup.Width.Value.ToString();
                        break;
                    case "pageheight":
                        checkdata = pagesetup.Height.Value.ToString();
                        break;
                    case "orient":
                        // A missing orient attribute is read as portrait, the WordprocessingML
                        // default, so a portrait answer passes for a page that never set
                        // orientation.
                        checkdata = pagesetup.Orient == null ? WP.PageOrientationValues.Portrait.ToString() : pagesetup.Orient.Value.ToString();
                        break;

                    default:
                        // Unknown property names leave checkdata empty, which matches only an
                        // empty expected value.
                        break;
                }
                ischecked = compare(checkdata.Trim(), ObjData.Trim());

            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
            if (!ischecked)
            {
                err = errs[0];
            }
            return ischecked;
        }

        /// <summary>
        /// Property names other than innertext skip the check and keep the err that Score preset.
        /// </summary>
        private bool chkparagraph(WordprocessingDocument doc)
        {
            bool ischecked = false;
            try
            {
                if (PropertyName.Trim().ToLower() == "innertext")
                {
                    // objIndex counts direct body paragraphs from 0, and a bad index throws into
                    // the catch.
                    string checkdata = ((doc.MainDocumentPart.Document.Body.Elements<WP.Paragraph>().ToList())[Convert.ToInt32(objIndex)]).InnerText;

                    checkdata = checkdata.Replace("\"", "");

                    ischecked = compare(checkdata.Trim(), ObjData.Trim());

                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
            if (ischecked)
            {
                err = "";
            }
            return ischecked;
        }

        private bool compare(string s, string a)
        {
            bool re = false;
            if (Compare == "1")
            {
                if (s.Equals(a))
                {
                    re = true;
                    
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            else if (Compare == "2")
            {
                // For example, in mode "2" a "Dear^Name" matches s "Dear Name," because each piece
                // appears in it. On the first absent piece, the message is logged and the loop
                // stops with false.
                string[] answerwords = a.Split('^');   //Split（）： 提供一個字元陣列做為分隔符號，用來使字串分割成字串陣列，若要將字元分為並存於陣列中，只需將該陣列傳遞給此方法即可。

                foreach (string answer in answerwords)
                {
                    if (!s.Contains(answer))
                    {
                        errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不包含" + a;
                        log.WriteLine(errMsg);
                        re = false;
                        break;
                    }
                    // re becomes true after each piece is found and the break leaves it false on a
                    // miss, so true means every piece was found. An empty a still yields true,
                    // because its single empty piece is contained.
                    re = true;
                }
            }


            return re;
        }
    }
}
