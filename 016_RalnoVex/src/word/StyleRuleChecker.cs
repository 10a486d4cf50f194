/*
 * Checks one style rule through the shared Score protocol: parse encodeStr, reset err, dispatch,
 * then leave the outcome in the return value, err and errMsg. Unlike the sibling checkers, Score
 * routes with an exact switch, so only three object types are handled. The style checks find a
 * style by name and read its type, font size or bottom paragraph border. The paragraph check maps
 * a paragraph's style id to the style name. Each value goes through compare, and exceptions are
 * caught and reported as a missing property.
 */
using System;
using System.Linq;

using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using DocumentFormat.OpenXml;
using System.IO;

namespace RalnoVex.word
{
    class StyleRuleChecker
    {
        private WordprocessingDocument Stu_doc;
        public StreamWriter log;

        private string Compare = "", ObjType = "", ObjData = "", PropertyName = "";
        private string objIndex = "";
        private string lineNum = "";

        public string encodeStr = "";
        public string errMsg = "", err = "";
        private string[] errs = { "樣式內容設定錯誤", "段落樣式設定錯誤","找不到物件屬性"};
        private string topic = "第WP402題:";

        public StyleRuleChecker(WordprocessingDocument s)
        { Stu_doc = s; }

        public bool Score()
        {
            string[] strArray = encodeStr.Split('|');            
            lineNum = strArray[0].Trim() + ".";
            Compare = strArray[3].Trim();
            objIndex = strArray[4].Trim();
            ObjType = strArray[5].Trim();
            ObjData = strArray[6].Trim();
            PropertyName = strArray[7].Trim();

            bool f = false;
            err = "";
            // Case-insensitive exact match. An unknown type returns false with err empty.
            switch (ObjType.ToLower().Trim())
            {
                case "style_name":
                    f = chkstyle(); break;
                case "style_name_bottomborder":
                    f = chkstyleborder(); break;
                case "paragraph_index_stylename":
                    f = chkparagrpahstyle(); break;
            }

            return f;
        }

        private bool chkparagrpahstyle()
        {

            bool c = false;

            try
            {
                //查找段落的SyleID
                Paragraph paragraph = Stu_doc.MainDocumentPart.Document.Body.Elements<Paragraph>().ToList()[Convert.ToInt32(objIndex)];
                // GetFirstChild returns null for a paragraph without properties, and Val.Value
                // throws when the style id has no value. Both end in the catch.
                string styleid = paragraph.GetFirstChild<ParagraphProperties>().ParagraphStyleId.Val.Value.ToString();
                // Only direct style children of the styles part are searched. First below throws
                // when no id matches.
                var styles = from S in Stu_doc.MainDocumentPart.StyleDefinitionsPart.Styles.Elements<Style>()
                             where S.StyleId.ToString() == styleid
                             select S;

                switch (PropertyName.ToLower().Trim())
                {
                    case "stylename":
                        string paype = styles.First().StyleName.Val.ToString();
                        c = compare(paype.Trim(), ObjData.Trim());                       
                        // err is set only inside this case, so an unknown property returns false
                        // with err still empty.
                        if (!c) err = errs[1];
                        break;
                }

            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;                
            }
            return c;
        }       

        private bool chkstyleborder()
        {
            bool c = false;
            try
            {
                // Finds the style by the name in objIndex. First throws when none matches, and a
                // nameless style examined before the match also throws.
                var styles = from S in Stu_doc.MainDocumentPart.StyleDefinitionsPart.Styles.Elements<Style>()
                             where (string)S.StyleName.Val == objIndex
                             select S;                

                string t = "";
                switch (PropertyName.ToLower().Trim())
                {
                    case "val":
                        // Both properties read the bottom border of the style's paragraph borders,
                        // and a missing borders element throws into the catch. An unknown property
                        // leaves c false and sets the content category.
                        t = styles.First().StyleParagraphProperties.ParagraphBorders.BottomBorder.Val.ToString();
                        c = compare(t.Trim(), ObjData.Trim());
                        break;
                    case "size":
                        t = styles.First().StyleParagraphProperties.ParagraphBorders.BottomBorder.Size.Value.ToString();
                        c = compare(t.Trim(), ObjData.Trim());
                        break;
                }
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

        private bool chkstyle()
        {
            bool c = false;

            try
            {
                var styles = from S in Stu_doc.MainDocumentPart.StyleDefinitionsPart.Styles.Elements<Style>()
                             where (string)S.StyleName.Val == objIndex
                             select S;

                string t = "";
                switch (PropertyName.ToLower().Trim())
                {
                    case "type":                        
                        // The style type is turned into text with ToString, so ObjData must match
                        // that text exactly, case included.
                        t = styles.First().Type.Value.ToString();
                        c = compare(t.Trim(), ObjData.Trim());
                        break;
                    case "fontsize":
                        // Val.Value throws when the size attribute is absent, sending the rule to
                        // the catch.
                        t = styles.First().StyleRunProperties.FontSize.Val.Value.ToString();
                        c = compare(t.Trim(), ObjData.Trim());
                        break;
                }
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

        //共用區
        private bool compare(string s, string a)
        {
            // True only when Compare is "1" and the strings are equal, case included. Mismatches
            // are logged, and other modes fail silently.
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
