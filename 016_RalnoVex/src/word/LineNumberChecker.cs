/*
 * Grades one encoded check on line numbering in the student document. Score parses encodeStr into
 * the private fields and dispatches on ObjType. chkparagraph reads a body paragraph's text or its
 * suppress-line-numbers mark, and chklinenumber reads the line numbering settings of the
 * body-level section. Both pass the value they read to compare for an exact match, log errMsg on
 * failure and leave a reason in err. An unknown ObjType returns false with err empty.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using DocumentFormat.OpenXml.Packaging;
using WP = DocumentFormat.OpenXml.Wordprocessing;
using DocumentFormat.OpenXml;

namespace RalnoVex.word
{
    class LineNumberChecker
    {
        WordprocessingDocument Stu_doc;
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
        /// <summary>
        /// Entry 0 marks a failed paragraph check, entry 1 a failed line numbering check, and the
        /// last entry a missing object or property.
        /// </summary>
        string[] errs = { "文件內容錯誤", "行號設定錯誤", "找不到物件屬性" };
        string topic = "第WP802題:";
        public LineNumberChecker(WordprocessingDocument s)
        {
            Stu_doc = s;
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

            switch (ObjType.ToLower())
            {
                case "paragraph_index":
                    ischecked = chkparagraph();
                    break;
                case "section_linenumber":
                    ischecked = chklinenumber();
                    break;

                default:
                    break;
            }

            return ischecked;
        }

        private bool chklinenumber()
        {
            try
            {
                // Takes the first SectionProperties directly under the body, which holds the final
                // section's settings. A missing sectPr or lnNumType throws into the catch.
                WP.LineNumberType lnum = Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<WP.SectionProperties>().GetFirstChild<WP.LineNumberType>();
                string checkdata = "";
                // Property names other than countby and restart leave checkdata empty.
                switch (PropertyName.Trim().ToLower())
                {
                    case "countby":
                        checkdata = lnum.CountBy.Value.ToString();
                        break;
                    case "restart":
                        // A document without the restart attribute throws on .Value and is
                        // reported as a missing value.
                        checkdata = lnum.Restart.Value.ToString();
                        break;
                    default:
                        break;
                }
                bool ischecked = compare(checkdata.Trim(), ObjData.Trim());
                if (!ischecked)
                {
                    err = errs[1];
                }
                return ischecked;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                // errs.Length - 1 selects the last entry, which is index 2 here.
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private bool chkparagraph()
        {
            bool ischecked = false;
            try
            {
                // Only paragraphs directly under the body are counted, so paragraphs inside tables
                // do not shift the index.
                List<WP.Paragraph> paragraphs = (Stu_doc.MainDocumentPart.Document.Body.Elements<WP.Paragraph>().ToList());
                // objIndex is zero-based. A non-numeric value or an index past the end throws into
                // the catch.
                WP.Paragraph target = paragraphs[Convert.ToInt32(objIndex)];
                string checkdata = "";
                if (PropertyName.ToLower().Trim() == "innertext")
                {
                    checkdata = target.InnerText;
                }
                else if (PropertyName.ToLower().Trim() == "suppresslinenumbers")
                {
                    // For indexes above 1, paragraph 0 must itself carry a w:suppressLineNumbers
                    // mark before the target is examined; if paragraph 0 has no mark, the access
                    // throws and is reported as a missing value.
                    if (Convert.ToInt32(objIndex) > 1)
                    {
                        if (paragraphs[0].ParagraphProperties.SuppressLineNumbers.Prefix.ToString() == "w")
                        {
                            // A target without the mark yields "[null]" and a target with it
                            // yields its prefix "w". For example, objIndex "3" with the mark on
                            // paragraph 0 but not on paragraph 3 gives "[null]".
                            if (target.ParagraphProperties.SuppressLineNumbers == null)
                                checkdata = "[null]";
                            else
                                checkdata = target.ParagraphProperties.SuppressLineNumbers.Prefix.ToString();
                        }
                        else
                        {
                            // checkdata stays empty on this path, so the compare below still runs,
                            // and a failed result then sets err to entry 0 after the try.
                            err = errs[1];
                            ischecked = false;
                        }
                    }
                    else
                    {
                        // Indexes 0 and 1 skip the check on paragraph 0. A target with no
                        // paragraph properties throws into the catch.
                        if (target.ParagraphProperties.SuppressLineNumbers == null)
                            checkdata = "[null]";
                        else
                            checkdata = target.ParagraphProperties.SuppressLineNumbers.Prefix.ToString();
                    }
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
        /// Only mode "1" is handled, as an exact case-sensitive match; any other mode returns false
        /// with no log line.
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
