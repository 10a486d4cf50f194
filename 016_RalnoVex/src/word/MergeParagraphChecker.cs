/*
 * Grades one encoded text check on a paragraph of either the student document or the second
 * document held in Mail_doc. Score parses encodeStr, presets err for the chosen document and calls
 * chkparagraph. chkparagraph reads the indexed paragraph's text, rewrites '?' markers in the
 * expected text into merge-field chevrons and compares exactly. A passing check clears err, and an
 * unknown ObjType returns false with err empty.
 */
using System;
using System.Linq;
using System.IO;
using DocumentFormat.OpenXml.Packaging;
using WP = DocumentFormat.OpenXml.Wordprocessing;
using DocumentFormat.OpenXml;

namespace RalnoVex.word
{
    class MergeParagraphChecker
    {
        WordprocessingDocument Stu_doc;
        /// <summary>
        /// Second document, used when ObjType is "mail_paragraph_index".
        /// </summary>
        WordprocessingDocument Mail_doc;
        public StreamWriter log;
        private string Compare = "";
        private string ObjType = "";
        private string ObjData = "";
        private string PropertyName = "";
        private string objIndex = "";
        private string lineNum = ""; //題號

        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        string[] errs = { "合併欄位錯誤", "合併結果錯誤", "找不到物件屬性" };
        string topic = "第WP701題:";
        public MergeParagraphChecker(WordprocessingDocument s, WordprocessingDocument m)
        {
            Stu_doc = s;
            Mail_doc = m;
        }

        public bool Score()
        {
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
                // err is set before the check so a plain mismatch keeps this reason; chkparagraph
                // clears it on success or replaces it with the missing-object entry on an
                // exception.
                err = errs[0];
                ischecked = chkparagraph(Stu_doc);
            }
            else if (ObjType.ToLower() == "mail_paragraph_index")
            {
                err = errs[1];
                ischecked = chkparagraph(Mail_doc);
            }
            return ischecked;
        }

        private bool chkparagraph(WordprocessingDocument doc)
        {
            bool ischecked = false;
            try
            {
                // Property names other than innertext skip the check and return false with the
                // preset err.
                if (PropertyName.Trim().ToLower() == "innertext")
                {
                    string checkdata = ((doc.MainDocumentPart.Document.Body.Elements<WP.Paragraph>().ToList())[Convert.ToInt32(objIndex)]).InnerText;

                    // The added space lets a final '?' match the "? " rule below. For example,
                    // "Dear ?Name?" becomes "Dear ?Name? ", then "Dear «Name? ", then "Dear «Name»
                    // ", and trims to "Dear «Name»".
                    if(ObjData.EndsWith("?"))
                    {
                        ObjData += " ";
                    }
                    // Only a '?' after a space becomes « and only a '?' before a space becomes ».
                    // ObjData is overwritten in the field, and Score reloads it from encodeStr on
                    // each call.
                    ObjData = ObjData.Replace(" ?", " «");
                    ObjData = ObjData.Replace("? ", "» ");

                    // Double quotes are removed from the document text before comparing.
                    checkdata = checkdata.Replace("\"", "");
                    ischecked = compare(checkdata.Trim(), ObjData.Trim());

                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[2];
                log.WriteLine(errMsg);
                return false;
            }
            if (ischecked)
            {
                err = "";
            }
            return ischecked;
        }

        /// <summary>
        /// Only mode "1" is handled, as an exact match; any other mode returns false without
        /// logging.
        /// </summary>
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

            return re;
        }
    }
}
