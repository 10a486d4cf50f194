/*
 * Checks one tab-stop or list-numbering criterion of a Word document. Score parses encodeStr into
 * shared fields and switches on the object type to chkparagraphtabs, chkparagraphnumbering or
 * chkparagraphlevel. Each finds a paragraph by its position among the body's direct paragraphs,
 * reads a value as a string and passes it to compare, which logs a mismatch. Missing elements
 * throw and are caught and logged, and err is set from errs, so log must be assigned before Score.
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
    class TabNumberingChecker
    {
        WordprocessingDocument Stu_doc;
        public StreamWriter log;

        string Compare = "", ObjType = "", ObjData = "", PropertyName = "";
        string objIndex = "", lineNum = "";
        public string encodeStr = "", errMsg = "", err = "";
        string[] errs = { "編號設定錯誤", "定位點格式設定錯誤", "找不到物件屬性" };

        string topic = "第WP304題:";
        public TabNumberingChecker(WordprocessingDocument s)
        {
            Stu_doc = s;
        }
        public bool Score()
        {
            // Needs at least eight '|'-separated fields and reads 0, 3, 4, 5, 6 and 7, as the
            // other checkers do; fewer fields throw here.
            string[] buffer = encodeStr.Split('|');
            lineNum = buffer[0].Trim() + ".";
            Compare = buffer[3].Trim();
            objIndex = buffer[4].Trim();
            ObjType = buffer[5].Trim();
            ObjData = buffer[6].Trim();
            PropertyName = buffer[7].Trim();

            bool bR = false;
            err = "";
            // An unknown type falls through with false, empty err and no log line.
            switch (ObjType.ToLower())
            {
                case "paragraph_tabs":
                    bR = chkparagraphtabs();
                    break;
                case "paragraph_index_numbering":
                    bR = chkparagraphnumbering();
                    break;
                case "paragraph_index_numid1":
                    bR = chkparagraphlevel();
                    break;
            }
            return bR;
        }
        /// <summary>
        /// Resolves the paragraph's numId to its NumberingInstance, then to the AbstractNum that
        /// instance names, then to that definition's level 0, taking the first match at each step.
        /// Only numberformat is checked; any other property returns false with err empty.
        /// </summary>
        private bool chkparagraphlevel()
        {
            try
            {
                bool bR = false;
                List<Paragraph> pAlst = Stu_doc.MainDocumentPart.Document.Body.Elements<Paragraph>().ToList();
                Paragraph pp = pAlst[Convert.ToInt32(objIndex)];

                var sid = pp.ParagraphProperties.NumberingProperties.NumberingId.Val.ToString();

                // Find the reference to the concrete numbering definition 
                NumberingInstance numberingInstance = (from ni in Stu_doc.MainDocumentPart.Document.MainDocumentPart.NumberingDefinitionsPart.Numbering.Elements<NumberingInstance>()
                                                       where ni.NumberID.Value.ToString() == sid
                                                       select ni).ToList()[0];

                // Find the reference to the abstract numbering definition 
                IEnumerable<Level> lvl = (from an in Stu_doc.MainDocumentPart.Document.MainDocumentPart.NumberingDefinitionsPart.Numbering.Elements<AbstractNum>()
                                    where an.AbstractNumberId.Value.ToString() == numberingInstance.AbstractNumId.Val.ToString()
                                    select an).ToList()[0].Elements<Level>();
                // Find the definition of the first level 
                Level lv = (from vl in lvl where vl.LevelIndex.Value.ToString() == "0" select vl).ToList()[0];

                if (PropertyName.ToLower().Trim() == "numberformat")
                {
                    string chk = lv.NumberingFormat.Val.ToString();
                    bR = compare(chk.Trim(), ObjData.Trim());
                    if (!bR) err = errs[0];
                }

                return bR;


            }
            catch
            {
                // This catch logs the missing value but leaves err empty, unlike the other checks
                // in this class.
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// Reads numId or the level reference from the paragraph itself without following them into
        /// the numbering definitions; any other property compares an empty string.
        /// </summary>
        private bool chkparagraphnumbering()
        {
            bool bR = false;
            string chk = "";
            try
            {
                List<Paragraph> pAlst = Stu_doc.MainDocumentPart.Document.Body.Elements<Paragraph>().ToList();
                Paragraph p = pAlst[Convert.ToInt32(objIndex)];

                if (PropertyName.ToLower().Trim() == "numberingid")
                {
                    chk = p.ParagraphProperties.NumberingProperties.NumberingId.Val.ToString();
                }
                else if (PropertyName.ToLower().Trim() == "numberinglevelreference")
                {
                    chk = p.ParagraphProperties.NumberingProperties.NumberingLevelReference.Val.ToString();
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

        /// <summary>
        /// Joins the chosen attribute of every tab stop, in document order, with commas: stops at
        /// 2880 and 5760 give "2880,5760", so the expected value must list them the same way.
        /// </summary>
        private bool chkparagraphtabs()
        {
            bool bR = false;
            try
            {
                List<Paragraph> pAlst = Stu_doc.MainDocumentPart.Document.Body.Elements<Paragraph>().ToList();
                Paragraph p = pAlst[Convert.ToInt32(objIndex)];

                // With no Tabs element Tabs1 is null, and the next line throws into the catch.
                Tabs Tabs1 = p.ParagraphProperties.GetFirstChild<Tabs>();
                IEnumerable<TabStop> TabStop1 = Tabs1.Elements<TabStop>();

                string chk = "";
                foreach (TabStop ts in TabStop1)
                {
                    if (PropertyName.ToLower().Trim() == "val")
                    {
                        chk += ts.Val.ToString() + ",";
                    }
                    else if (PropertyName.ToLower().Trim() == "position")
                    {
                        chk += ts.Position.ToString() + ",";
                    }
                }

                // With no tab stops or an unknown property chk stays empty, so the check returns
                // false with err empty and nothing logged.
                if (chk != "")
                {
                    // Drops the trailing comma left by the loop.
                    chk = chk.Substring(0, chk.Length - 1);
                    bR = compare(chk.Trim(), ObjData.Trim());
                    if (!bR) err = errs[1];
                }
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
