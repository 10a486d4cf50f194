/*
 * Checks one numbering rule against a Word document. The caller sets log and encodeStr, then calls
 * Score. Score splits the rule on '|', resets err and sends control to one of three checks. Each
 * check finds a body paragraph by its zero-based position, reads a numbering value and passes it
 * with the expected text to compare, which logs any mismatch. Afterwards err holds the failure
 * category and errMsg the last logged line. An exception inside a check is caught and reported as
 * a missing property instead of propagating.
 */
using System;
using System.Linq;

using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using DocumentFormat.OpenXml;
using System.IO;

namespace RalnoVex.word
{
    class NumberingChecker
    {
        private WordprocessingDocument Stu_doc;
        /// <summary>
        /// Must be assigned before Score runs, because compare and every catch block write to it.
        /// </summary>
        public StreamWriter log;

        /// <summary>
        /// Score fills these from the rule. Compare selects the comparison mode, ObjType picks the
        /// check, ObjData is the expected text and PropertyName names the attribute to read.
        /// </summary>
        private string Compare = "", ObjType = "", ObjData = "", PropertyName = "";
        /// <summary>
        /// Converted with Convert.ToInt32 into a zero-based paragraph position, so non-numeric text
        /// ends in the catch block.
        /// </summary>
        private string objIndex = "";
        private string lineNum = "";

        /// <summary>
        /// A pipe-separated rule with at least eight fields, since Score reads index 7. Fields 1
        /// and 2 are never read. Fewer fields throw from Score itself, outside any catch.
        /// </summary>
        public string encodeStr = "";
        public string errMsg = "", err = "";
        /// <summary>
        /// chknumberbyid uses index 0 and the two paragraph checks use index 1. Every catch block
        /// takes the last entry.
        /// </summary>
        private string[] errs = { "清單設計錯誤", "段落清單設定錯誤","找不到物件屬性"};
        private string topic = "第WP404題:";

        public NumberingChecker(WordprocessingDocument s)
        { Stu_doc = s; }

        public bool Score()
        {
            // Example: "7|a|b|1|2|paragraph_index_numbering|1|NumberingLevelReference" gives
            // lineNum "7.", Compare "1" and objIndex "2". It checks that the third paragraph's
            // level reference equals "1".
            string[] strArray = encodeStr.Split('|');            
            lineNum = strArray[0].Trim() + ".";
            Compare = strArray[3].Trim();
            objIndex = strArray[4].Trim();
            ObjType = strArray[5].Trim();
            ObjData = strArray[6].Trim();
            PropertyName = strArray[7].Trim();            
            
            bool f = false;
            err = "";
            // Matching ignores case. StartsWith lets both the _lv1 and _lv2 variants reach
            // chknumberbyid, while the other two types need an exact match. An unknown type
            // returns false with err left empty.
            if (ObjType.ToLower().StartsWith("paragraph_index_number_byid"))
                f = chknumberbyid();
            else if (ObjType.ToLower() == "paragraph_index_numbering")
                f = chkparagraphnumber();
            else if (ObjType.ToLower() == "paragraph_index_numberid")
                f = chkparagraphnumberid();
            return f;
        }

        private bool chknumberbyid()//編號
        {
            bool c = false;

            try
            {
                // Null when the document has no numbering part, and the query below then throws
                // into the catch.
                DocumentFormat.OpenXml.Packaging.NumberingDefinitionsPart NumberingPart = Stu_doc.MainDocumentPart.NumberingDefinitionsPart;
                //數字表格.NumberingInstance
                //文本列表.AbstractNum

                Paragraph paragraph = Stu_doc.MainDocumentPart.Document.Body.Elements<Paragraph>().ToList()[Convert.ToInt32(objIndex)];
                // Throws when the paragraph has no numbering properties or no numbering id.
                string numid = paragraph.ParagraphProperties.NumberingProperties.NumberingId.Val.ToString();

                //透過NumberID找出相對應的AbstractNumID
                var numberinstances = from S in NumberingPart.Numbering.Elements<NumberingInstance>()
                                      where S.NumberID.Value.ToString() == numid
                                      select S;
                // Resolves the paragraph's numbering instance to its abstract definition. First
                // throws when no instance carries this id, and it also throws when no definition
                // matches.
                string aid = numberinstances.First().AbstractNumId.Val.ToString();

                var lists = from S in NumberingPart.Numbering.Elements<AbstractNum>()
                          where S.AbstractNumberId.Value.ToString() == aid
                          select S;

                //找出相對應的文檔並比較
                string com = "";

                // A byid type that is neither _lv1 nor _lv2 leaves com empty, so the rule passes
                // only when ObjData is empty too.
                if (ObjType.ToLower().Trim() == "paragraph_index_number_byid_lv1")
                {
                    // ElementAt counts every child of the abstract definition, not only Level
                    // elements, so this takes the fourth child whatever comes before it. If that
                    // child is not a Level, the cast throws into the catch. An unrecognised
                    // property leaves com empty.
                    Level l = (Level)lists.First().ElementAt(3);
                    switch (PropertyName.ToLower().Trim())
                    {
                        case "numberformat":
                            com = l.NumberingFormat.Val.ToString(); break;
                        case "leveltext":
                            com = l.LevelText.Val.ToString(); break;
                        case "startnumberingvalue":
                            com = l.StartNumberingValue.Val.ToString(); break;
                    }
                }
                else if (ObjType.ToLower().Trim() == "paragraph_index_number_byid_lv2")
                {
                    // Same positional rule as above, but with the fifth child of the definition.
                    Level l = (Level)lists.First().ElementAt(4);
                    switch (PropertyName.ToLower().Trim())
                    {
                        case "numberformat":
                            com = l.NumberingFormat.Val.ToString(); break;
                        case "leveltext":
                            com = l.LevelText.Val.ToString(); break;
                        case "startnumberingvalue":
                            com = l.StartNumberingValue.Val.ToString(); break;
                    }
                }
                c = compare(com.Trim(), ObjData.Trim());
            }
            catch
            {
                // Every exception gives this same message, whether it comes from a null element, a
                // bad index, a failed cast or an empty First.
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;                
            }
            // Only a comparison that completes and fails gets this category, because the catch
            // path has already returned.
            if (!c) err = errs[0];
            return c;
        }

        private bool chkparagraphnumber()//段落編號
        {
            bool c = false;

            try
            {
                // Elements<Paragraph> counts only paragraphs that are direct children of the body,
                // so paragraphs inside tables are not counted.
                Paragraph paragraph = Stu_doc.MainDocumentPart.Document.Body.Elements<Paragraph>().ToList()[Convert.ToInt32(objIndex)];

                // Only the level reference is checked. Any other property leaves c false and sets
                // the paragraph category.
                if (PropertyName.ToLower().Trim() == "numberinglevelreference")
                {
                    string com = paragraph.ParagraphProperties.NumberingProperties.NumberingLevelReference.Val.ToString();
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

        private bool chkparagraphnumberid()//段落編號ID
        {
            bool c = false;

            try
            {
                Paragraph paragraph = Stu_doc.MainDocumentPart.Document.Body.Elements<Paragraph>().ToList()[Convert.ToInt32(objIndex)];
                // Here ObjData is a selector, not the expected value. Only "[1]" triggers a check,
                // which requires the indexed paragraph to share its numbering id with the body's
                // second child.
                if (PropertyName.ToLower().Trim() == "numberingid" && ObjData.ToLower().Trim() == "[1]")
                {
                    // ElementAt(1) counts every body child, not just paragraphs, so the cast
                    // throws when that child is a table or another element. Example: ids "3" and
                    // "3" pass, while "3" and "4" fail and are logged.
                    string com = ((Paragraph)Stu_doc.MainDocumentPart.Document.Body.ElementAt(1)).ParagraphProperties.NumberingProperties.NumberingId.Val.ToString();
                    string para = paragraph.ParagraphProperties.NumberingProperties.NumberingId.Val.ToString();

                    c = compare(com.Trim(), para.Trim());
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
            // Returns true only when Compare is "1" and the actual text s equals the expected text
            // a exactly, case included. Any other mode returns false without logging.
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
