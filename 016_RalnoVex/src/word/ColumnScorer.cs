/*
 * Checks one page-setup setting of a Word document against an expected answer. Score splits the
 * pipe-delimited encodeStr into instance fields. For page-setup types, chkpagesetup reads the
 * first SectionProperties under the body and passes the value to compare. The verdict comes back
 * as a bool, and errMsg, err and the log carry the reason, so encodeStr and log must both be
 * assigned before Score runs.
 */
using System;
using System.IO;
using DocumentFormat.OpenXml.Packaging;

namespace RalnoVex.word
{
    class ColumnScorer
    {
        WordprocessingDocument Stu_doc;
        String Compare = "", ObjType = "", ObjData = "", PropertyName = "", objIndex = "", lineNum = "";

        public String encodeStr = "", errMsg = "", err = ""; string[] errs = { "分欄設定錯誤", "找不到物件屬性" };
        public StreamWriter log;
        string topic = "第WP104題:";
        public ColumnScorer(WordprocessingDocument s)
        {
            Stu_doc = s;
        }

        public Boolean Score()
        {
            // Fields 0 and 3 to 7 are read and fields 1 and 2 are skipped. With fewer than eight
            // fields, the indexing throws out of Score, outside any catch. Example:
            // "7|x|y|1|0|pagesetup_col|2|columncount" gives lineNum "7.", Compare "1", ObjType
            // "pagesetup_col", ObjData "2" and PropertyName "columncount".
            string[] sp = encodeStr.Split('|');
            lineNum = sp[0].Trim() + ".";
            Compare = sp[3].Trim();
            objIndex = sp[4].Trim();
            ObjType = sp[5].Trim();
            ObjData = sp[6].Trim();
            PropertyName = sp[7].Trim();
            Boolean isTrue = false;

            // err is cleared on each call so an earlier result does not linger when the instance
            // is reused.
            err = "";
            // The prefix test ignores case. Other object types return false and leave err empty.
            if (ObjType.ToLower().StartsWith("pagesetup"))
            {
                isTrue = chkpagesetup();
            }
            return isTrue;
        }

        private bool chkpagesetup()
        {
            Boolean isTrue = false;
            String data = "";
            try
            {
                switch (ObjType.ToLower().Trim())
                {
                    case "pagesetup_textdirection":
                        DocumentFormat.OpenXml.Wordprocessing.TextDirection txtDir =
                            Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.SectionProperties>().GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.TextDirection>();
                        // The only expected value checked is "null", which passes when the section
                        // has no TextDirection element. Any other ObjData leaves isTrue false.
                        if (ObjData.ToLower().Trim() == "null")
                        {
                            if (txtDir != null) { isTrue = false; errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為文字方向錯誤"; log.WriteLine(errMsg); } else { isTrue = true; }
                        }
                        break;
                    case "pagesetup_pagesize":
                        if (PropertyName.ToLower().Trim() == "orient")
                        {
                            DocumentFormat.OpenXml.Wordprocessing.PageSize size = Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.SectionProperties>().GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.PageSize>();
                            // A missing Orient attribute is read as portrait, so ObjData must
                            // match the SDK's string form of the orientation value.
                            data = size.Orient == null ? DocumentFormat.OpenXml.Wordprocessing.PageOrientationValues.Portrait.ToString() : size.Orient.Value.ToString();
                            isTrue = compare(data.Trim(), ObjData.Trim());
                        }
                        break;
                    case "pagesetup_col":
                        if (PropertyName.ToLower().Trim() == "columncount")
                        {
                            // A missing Columns element or ColumnCount attribute throws here and
                            // goes to the catch.
                            data = Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.SectionProperties>().GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.Columns>().ColumnCount.Value.ToString();
                            isTrue = compare(data.Trim(), ObjData.Trim());
                        }
                        break;
                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length-1];
                log.WriteLine(errMsg);
                return false;
            }

            // This line is reached only without an exception, so every plain mismatch, including
            // an unlisted type or property, gets the first errs entry.
            if (isTrue == false) err = errs[0];
            return isTrue;
        }

        private Boolean compare(String s, String a)
        {
            Boolean b = false;
            // Only Compare "1" runs a check, which is an exact, case-sensitive match. Any other
            // mode returns false without logging.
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
