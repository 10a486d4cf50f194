/*
 * Checks the exact text of an indexed paragraph in the student document. For ObjType
 * "paragraph_index" and PropertyName "text1", chkparagraph turns "??" in the expected text into a
 * right single quotation mark, then compares the paragraph's trimmed text against it. A mismatch
 * sets err to entry 0 and an exception sets entry 1, and errMsg is logged in both cases.
 */
using System;
using System.Linq;
using System.IO;
using DocumentFormat.OpenXml.Packaging;
using WP = DocumentFormat.OpenXml.Wordprocessing;
using DocumentFormat.OpenXml;

namespace RalnoVex.word
{
    class ParagraphTextChecker
    {
        WordprocessingDocument Stu_doc;
        WordprocessingDocument Answer_doc;
        public StreamWriter log;
        private string Compare = "";
        private string ObjType = "";
        private string ObjData = "";
        private string PropertyName = "";
        private string buffer = "";
        private string objIndex = "";
        private string lineNum = ""; //題號

        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        string[] errs = { "文字設定錯誤", "找不到物件屬性" };
        string topic = "第WP801題:";
        public ParagraphTextChecker(WordprocessingDocument s)
        {
            Stu_doc = s;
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
                ischecked = chkparagraph();
            }

            return ischecked;
        }

        private bool chkparagraph()
        {
            try
            {
                bool ischecked = false;
                // Other property names return false with entry 0 in err.
                if (PropertyName.Trim().ToLower() == "text1")
                {
                    // Double quotes are kept in the document text, so they must also appear in
                    // ObjData; objIndex counts direct body paragraphs from 0.
                    string checkdata = ((Stu_doc.MainDocumentPart.Document.Body.Elements<WP.Paragraph>().ToList())[Convert.ToInt32(objIndex)]).InnerText;
                    // Every "??" pair in the expected text becomes ’ before comparing, so "don??t"
                    // becomes "don’t".
                    ObjData = ObjData.Replace("??", "’");

                    ischecked = compare(checkdata.Trim(), ObjData.Trim());
                }
                if (!ischecked)
                {
                    err = errs[0];
                }
                return ischecked;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private bool compare(string s, string a)
        {
            bool re = false;
            // Only mode "1" is handled, as an exact case-sensitive match; any other mode returns
            // false without logging.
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
