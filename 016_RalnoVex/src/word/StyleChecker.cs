/*
 * Checks one style criterion of a Word document: either a property of a style definition or the
 * style applied to a paragraph. Score parses encodeStr into shared fields and calls chkstyle or
 * chkparagraph by object type. Each reads one value as a string, passes it to compare, which
 * writes any mismatch to log, and sets err from errs. Missing elements throw and are caught,
 * logged and scored false.
 */
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using System.Collections;


using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;

namespace RalnoVex.word
{
    class StyleChecker
    {
        WordprocessingDocument Stu_doc;
        public StreamWriter log;
        string Compare = "", ObjType = "", ObjData = "", PropertyName = "";
        string buffer = "";
        string objIndex = "", lineNum = "";
        public string encodeStr = "", errMsg = "", err = "";
        string[] errs = { "樣式內容設定錯誤", "段落樣式設定錯誤", "找不到物件屬性" };

        string topic = "第WP401題:";
        public StyleChecker(WordprocessingDocument s)
        {
            Stu_doc = s;
        }
        public bool Score()
        {
            string[] buffer = encodeStr.Split('|');
            lineNum = buffer[0].Trim() + ".";
            Compare = buffer[3].Trim();
            objIndex = buffer[4].Trim();
            ObjType = buffer[5].Trim();
            ObjData = buffer[6].Trim();
            PropertyName = buffer[7].Trim();
            // An optional ninth field replaces objIndex. For "style" criteria objIndex is matched
            // against StyleId; for "paragraph_index" it is a paragraph number.
            if (buffer.Length > 8)
            {
                objIndex = buffer[8].Trim();
            }

            err = "";
            bool bR = false;
            if (ObjType.ToLower() == "paragraph_index")
            {
                bR = chkparagraph();
            }
            else if (ObjType.ToLower() == "style")
            {
                bR = chkstyle();
            }
            return bR;
        }
        private bool chkstyle()
        {

            bool bR = false;
            try
            {
                // The query is lazy and runs again at each First call; when no style has that id,
                // First throws and the catch reports a missing property.
                IEnumerable<Style> Style = Stu_doc.MainDocumentPart.StyleDefinitionsPart.Styles.Elements<Style>().Where(S => (string)S.StyleId == objIndex);

                string chk = "";
                switch (PropertyName.Trim().ToLower())
                {
                    case "fontsize":
                        // FontSize is stored in half-points, so a 12-point style reads "24".
                        chk = Style.First().StyleRunProperties.FontSize.Val.Value.ToString();
                        break;
                    case "color":
                        chk = Style.First().StyleRunProperties.Color.Val.Value.ToString();
                        break;
                    case "bold":
                        // Bold and PageBreakBefore are checked by presence: the element's local
                        // name ("b" or "pageBreakBefore") is returned when the element exists, and
                        // its absence throws.
                        chk = Style.First().StyleRunProperties.Bold.LocalName.ToString();
                        break;
                    case "pagebreakbefore":
                        chk = Style.First().StyleParagraphProperties.PageBreakBefore.LocalName.ToString();
                        break;
                    case "baseon":
                        // A style without a base yields "[null]", so the expected value can
                        // require that no base is set.
                        if (Style.First().BasedOn == null)
                        {
                            chk = "[null]";
                        }
                        else
                        {
                            chk = Style.First().BasedOn.Val.ToString();
                        }
                        break;
                }
                bR = compare(chk.Trim(), ObjData.Trim());
                if (!bR) err = errs[0];

            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[2];
                log.WriteLine(errMsg);
                return false;
            }
            return bR;
        }
        private bool chkparagraph()
        {
            bool bR = false;
            try
            {
                // Any other property returns false with err empty and nothing logged.
                if (PropertyName.Trim().ToLower() == "paragraphstyleid")
                {
                    List<Paragraph> pAlst = Stu_doc.MainDocumentPart.Document.Body.Elements<Paragraph>().ToList();
                    // Counts only paragraphs directly under the body.
                    Paragraph p = pAlst[Convert.ToInt32(objIndex)];
                    string chk = p.GetFirstChild<ParagraphProperties>().ParagraphStyleId.Val.Value.ToString();
                    bR = compare(chk.Trim(), ObjData.Trim());
                    if (!bR) err = errs[1];
                }

            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                log.WriteLine(errMsg);
                err = errs[2];
                return false;
            }
            return bR;
        }
        /// <summary>
        /// Only mode "1", an exact string match, is handled; any other mode returns false and logs
        /// nothing.
        /// </summary>
        private bool compare(string s, string a)
        {
            bool bR = false;
            if (Compare == "1")
            {
                if (s.Equals(a))
                {
                    bR = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }

            }
            return bR;
        }
    }
}
