/*
 * Checks a paragraph's text, or its first run's character spacing, against an expected value.
 * Score parses encodeStr and may take the paragraph number from a ninth field. chkparagraph reads
 * the value and passes it to compare, and it sets err on a mismatch or on any failed lookup.
 */
using System;
using System.Linq;
using System.IO;
using DocumentFormat.OpenXml.Packaging;

namespace RalnoVex.word
{   
    class ParagraphTextScorer
    {
        WordprocessingDocument Stu_doc;
        String Compare = "", ObjType = "", ObjData = "", PropertyName = "", objIndex = "", lineNum = "";

        public String encodeStr = "", errMsg = "", err = ""; string[] errs = { "文字大小寫設定錯誤", "文字格式設定錯誤", "找不到物件屬性" };
        public StreamWriter log;
        string topic = "第WP201題:";
        public ParagraphTextScorer(WordprocessingDocument s)
        {
            Stu_doc = s;
        }

        public Boolean Score()
        {
            string[] sp = encodeStr.Split('|');
            lineNum = sp[0].Trim() + ".";
            Compare = sp[3].Trim();
            objIndex = sp[4].Trim();
            ObjType = sp[5].Trim();
            ObjData = sp[6].Trim();
            PropertyName = sp[7].Trim();
            // An optional ninth field replaces the index from field 4; for example, a trailing
            // "|3" makes paragraph 3 the target.
            if (sp.Length > 8) { objIndex = sp[8].Trim(); }
            err = "";
            Boolean isTrue = false;
            if (ObjType.ToLower() == "paragraph_index")
            {
                isTrue = chkparagraph();
            }
            return isTrue;
        }

        private bool chkparagraph()
        {
            try
            {
                Boolean isTrue = false;
                if (PropertyName.Trim().ToLower() == "text1")
                {
                    // InnerText joins the text of all the paragraph's descendants with no
                    // separator. Both sides are trimmed before the exact comparison.
                    String data = Stu_doc.MainDocumentPart.Document.Body.Elements<DocumentFormat.OpenXml.Wordprocessing.Paragraph>().ToList()[Convert.ToInt32(objIndex)].InnerText;
                    isTrue = compare(data.Trim(), ObjData.Trim());
                    if (isTrue == false) { err = errs[0]; }
                }
                else if (PropertyName.Trim().ToLower() == "spacing")
                {
                    // Only the first direct run is read. A paragraph without runs, run properties,
                    // Spacing or its Val throws into the catch.
                    String data = Stu_doc.MainDocumentPart.Document.Body.Elements<DocumentFormat.OpenXml.Wordprocessing.Paragraph>().ToList()[Convert.ToInt32(objIndex)].GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.Run>().RunProperties.Spacing.Val.Value.ToString();
                    isTrue = compare(data.Trim(), ObjData.Trim());
                    if (isTrue == false) { err = errs[1]; }
                }
                return isTrue;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                // With three errs entries the last is index 2, and it is used for any exception,
                // including a bad or non-numeric index.
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private Boolean compare(String s, String a)
        {
            Boolean b = false;
            if (Compare == "1")
            {
                if (s.Equals(a))
                    b = true;
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            return b;
        }
    }

}
