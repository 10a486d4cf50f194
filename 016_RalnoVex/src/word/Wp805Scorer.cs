/*
 * Checks one paragraph of a student's Word document for a task record: either its full text, or
 * whether its paragraph-mark run properties hold a small-caps element. Score parses encodeStr in
 * the same field layout as the other Word scorers and dispatches on an exact ObjType match. Each
 * check passes the student value to compare, which accepts only exact equality and logs
 * mismatches. The caller sets log and encodeStr before Score and then reads err and errMsg.
 */
using System;
using System.Linq;

namespace RalnoVex.word
{
    class Wp805Scorer
    {
        DocumentFormat.OpenXml.Packaging.WordprocessingDocument Stu_doc;
        public System.IO.StreamWriter log;
        private string Compare = "";
        private string ObjType = "";
        private string ObjData = "";
        private string PropertyName = "";
        private string objIndex = "";
        private string lineNum = "";

        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// errs[0] is for a wrong value; the last entry is for exceptions such as a missing
        /// paragraph or element.
        /// </summary>
        private string[] errs = new string[] { "文件內容錯誤", "找不到物件屬性" };
        private string topic = "第WP805題:";
        public Wp805Scorer(DocumentFormat.OpenXml.Packaging.WordprocessingDocument s)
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
            // Reset so that an ObjType matching neither check returns false with err empty.
            err = "";
            if (ObjType.ToLower() == "paragraph_index")
            {
                res = chkparagraph();
            }
            else if (ObjType.ToLower() == "paragraph_index_small")
            {
                res = chkparagraphprop();
            }
            return res;
        }
        private bool chkparagraphprop()
        {
            bool res = false;
            try
            {
                // objIndex is a zero-based index into the body's direct paragraph children. A
                // non-numeric or out-of-range value throws into the catch.
                var p = Stu_doc.MainDocumentPart.Document.Body.Elements<DocumentFormat.OpenXml.Wordprocessing.Paragraph>().ToList()[Convert.ToInt32(objIndex)];
                if (PropertyName.ToLower().Trim() == "localname")
                {
                    // Reads the local element name of the SmallCaps child of the paragraph mark's
                    // run properties. When that element or those properties are absent, the
                    // dereference throws and the catch reports the last errs entry, so only a
                    // present element reaches compare.
                    string thisVal = p.ParagraphProperties.ParagraphMarkRunProperties.GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.SmallCaps>().LocalName;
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
        private bool chkparagraph()
        {
            bool res = false;
            try
            {
                var p = Stu_doc.MainDocumentPart.Document.Body.Elements<DocumentFormat.OpenXml.Wordprocessing.Paragraph>().ToList()[Convert.ToInt32(objIndex)];
                if (PropertyName.ToLower().Trim() == "innertext")
                {
                    // InnerText joins all text in the paragraph's runs without separators.
                    string thisVal = p.InnerText;
                    res = compare(thisVal.Trim(), ObjData.Trim());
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
                err = errs[0];
            }
            return res;
        }

        
        private bool compare(string stuData, string ansData)
        {
            bool res = false;
            // Only Compare "1" can return true, using case-sensitive exact equality. Other modes
            // return false without a log entry.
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
