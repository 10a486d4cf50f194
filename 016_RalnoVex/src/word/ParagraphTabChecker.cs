/*
 * Grades the tab stops of one paragraph in a Word document. Score parses the pipe-separated rule
 * and runs chkparagraphtabs only for the "paragraph_tabs" type. That check joins the Val or
 * Position of every tab stop, in document order, into a comma-separated list and compares it
 * exactly with ObjData, so both the count and the order of the stops must match.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using A = DocumentFormat.OpenXml.Drawing;
using D = DocumentFormat.OpenXml.Drawing.Diagrams;
using DC = DocumentFormat.OpenXml.Drawing.Charts;
using DDW = DocumentFormat.OpenXml.Drawing.Wordprocessing;
using DGM = DocumentFormat.OpenXml.Office2010.Drawing.Diagram;
using DOCX = DocumentFormat.OpenXml.Wordprocessing;
using System.Windows.Forms;

namespace RalnoVex.word
{
    class ParagraphTabChecker
    {
        private WordprocessingDocument Stu_doc;

        public StreamWriter log;
        string Compare = "", ObjType = "", ObjData = "", PropertyName = "", objIndex = "", lineNum = "";
        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// Index 0 is used for a mismatch and index 1 for a missing element or value.
        /// </summary>
        string[] errs = new string[] { "段落定位點設定錯誤", "找不到物件屬性" };
        string topic = "第WP302題:";

        public ParagraphTabChecker( WordprocessingDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            string[] strSplit_encode = encodeStr.Split('|');
            lineNum = strSplit_encode[0].Trim() + ".";
            Compare = strSplit_encode[3].Trim();
            objIndex = strSplit_encode[4].Trim();
            ObjType = strSplit_encode[5].Trim();
            ObjData = strSplit_encode[6].Trim();
            PropertyName = strSplit_encode[7].Trim();
            bool result = false;

            err = "";
            if(ObjType.ToLower()=="paragraph_tabs")
            {
                result = chkparagraphtabs();
            }

            return result;
        }

        private bool chkparagraphtabs()
        {
            bool result_status = false;
            try
            {
                // The paragraph is found by counting direct Paragraph children of Body. A
                // paragraph with no properties or no tabs element throws and is reported as
                // missing.
                IEnumerable<TabStop> tabStops = Stu_doc.MainDocumentPart.Document.Body.Elements<Paragraph>().ToList()[Convert.ToInt32(objIndex)].ParagraphProperties.GetFirstChild<Tabs>().Elements<TabStop>();
                string result = "";
                foreach (TabStop tabStop in tabStops)
                {
                    if (PropertyName.ToLower().Trim() == "val")
                    {
                        // Val gives the alignment text, and Position gives the offset in
                        // twentieths of a point. Two stops at 2400 and 4800 therefore produce
                        // "2400,4800".
                        result += tabStop.Val.ToString() + ",";
                    }
                    else if (PropertyName.ToLower().Trim() == "position")
                    {
                        result += tabStop.Position.ToString() + ",";
                    }
                }

                // result is empty when there are no tab stops or the property name is not val or
                // position. The method then returns false with err empty and no message.
                if (result != "")
                {
                    // This removes the trailing comma left by the loop.
                    result = result.Substring(0, result.Length-1);
                    result_status = compare(result.Trim(), ObjData.Trim());
                    if (!result_status)
                    {
                        err = errs[0];
                    }
                }
            }
            catch
            {
                errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[1];
                log.WriteLine(errMsg);
                return false;
            }

            return result_status;
        }

        /// <summary>
        /// Only mode "1" (exact, case-sensitive) can pass.
        /// </summary>
        private bool compare(string s, string a)
        {
            bool result = false;
            if (Compare == "1")
            {
                if (s.Equals(a))
                    result = true;
                else
                {
                    errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            return result;
        }
    }
}
