/*
 * Checks one style rule against a Word document. After log and encodeStr are set, Score parses the
 * pipe-separated rule and runs one of two checks. One compares a body paragraph's raw style id
 * with ObjData. The other looks up a style by name and reads its font size, run border or shading
 * from the run properties. Values go through compare, which logs mismatches to log and errMsg.
 * Exceptions in either check are caught, logged and reported as the last errs entry.
 */
using System;
using System.Linq;

using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using DocumentFormat.OpenXml;
using System.IO;

namespace RalnoVex.word
{
    class StyleIdChecker
    {
        private WordprocessingDocument Stu_doc;
        public StreamWriter log;

        private string Compare = "", ObjType = "", ObjData = "", PropertyName = "";
        private string objIndex = "";
        private string lineNum = "";

        public string encodeStr = "";
        public string errMsg = "", err = "";
        private string[] errs = { "樣式內容設定錯誤", "段落樣式設定錯誤","找不到物件屬性"};
        private string topic = "第WP405題:";

        public StyleIdChecker(WordprocessingDocument s)
        { Stu_doc = s; }

        public bool Score()
        {
            // Fields 1 and 2 are not read. A rule with fewer than eight fields throws here,
            // outside the checks' catch blocks.
            string[] strArray = encodeStr.Split('|');            
            lineNum = strArray[0].Trim() + ".";
            Compare = strArray[3].Trim();
            objIndex = strArray[4].Trim();
            ObjType = strArray[5].Trim();
            ObjData = strArray[6].Trim();
            PropertyName = strArray[7].Trim();
            
            bool f = false;
            err = "";
            // The paragraph type needs an exact match, and every style_name type goes to chkstyle.
            // Unknown types return false with err empty.
            if (ObjType.ToLower() == "paragraph_index_prop_styleid")
                f = chkparagraphstyleid();
            else if (ObjType.ToLower().StartsWith("style_name"))
                f = chkstyle();

            return f;
        }

        private bool chkstyle()
        {
            bool c = false;

            try
            {
                // A style without a name element that is examined before the match throws into the
                // catch.
                var styles = from S in Stu_doc.MainDocumentPart.StyleDefinitionsPart.Styles.Elements<Style>()
                             where S.StyleName.Val.ToString() == objIndex
                             select S;

                string com = "";
                switch (ObjType.ToLower().Trim())
                {
                    case "style_name_font":
                        switch (PropertyName.ToLower().Trim())
                        {
                            case "size":
                                // The Open XML format stores the run size in half-points, so a
                                // 12-point font is compared as "24".
                                com = styles.First().StyleRunProperties.FontSize.Val.ToString();
                                break;
                        }
                        break;
                    case "style_name_border":
                        switch (PropertyName.ToLower().Trim())
                        {
                            case "val":
                                // Reads the border on the style's run properties, not a paragraph
                                // border.
                                com = styles.First().StyleRunProperties.Border.Val.ToString();

                                break;
                            case "color":
                                com = styles.First().StyleRunProperties.Border.Color.Value.ToString();
                                break;
                        }

                        break;
                    case "style_name_shading":
                        switch (PropertyName.ToLower().Trim())
                        {
                            case "color":
                                // For shading, the color property reads the Fill attribute.
                                com = styles.First().StyleRunProperties.Shading.Fill.Value.ToString();
                                break;
                        }

                        break;
                }
                // Unhandled combinations compare an empty string, which passes only when ObjData
                // is empty.
                c = compare(com.Trim(), ObjData.Trim());
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;                
            }
            if (!c) err = errs[0];
            return c;
        }
        private bool chkparagraphstyleid()
        {
            bool c = false;

            try
            {
                Paragraph paragraph = Stu_doc.MainDocumentPart.Document.Body.Elements<Paragraph>().ToList()[Convert.ToInt32(objIndex)];
                if (PropertyName.ToLower().Trim() == "paragraphstyleid")
                {
                    // Compares the style id as stored on the paragraph, not the style's display
                    // name. A paragraph without properties or without a style id throws into the
                    // catch.
                    string com = paragraph.ParagraphProperties.ParagraphStyleId.Val.ToString();
                    c = compare(com.Trim(), ObjData.Trim());

                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;                
            }
            if (!c) err = errs[1];
            return c;
        }

        //共用區
        private bool compare(string s, string a)
        {
            // True only when Compare is "1" and the strings match exactly, case included. A
            // mismatch writes both values to log.
            bool result = false;
            if (Compare == "1")//等於 
            {
                if (s.Equals(a))
                {                    
                    result = true;
                }
                else
                {                    
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);                   
                }
            }
            return result;
        }
    }
}
