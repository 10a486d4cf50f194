/*
 * Grades spacing and indentation of one paragraph in a Word document against a pipe-separated
 * rule. Score parses the rule, lets an optional ninth field replace the paragraph index, and runs
 * chkparagraph only for the "paragraph_index" type. The paragraph is chosen by counting direct
 * Paragraph children of Body. Each property branch sets err before the comparison result is known,
 * and chkparagraph clears it again on success.
 */
using System;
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
    class ParagraphSpacingChecker
    {
        private WordprocessingDocument Stu_doc;

        public StreamWriter log;
        string Compare = "", ObjType = "", ObjData = "", PropertyName = "", objIndex = "", lineNum = "";
        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// Index 0 covers spacing after, index 1 indentation, index 2 line spacing and index 3 a
        /// missing element or value.
        /// </summary>
        string[] errs = new string[] { "段落與後段距離設定錯誤", "段落縮排設定錯誤", "段落行距設定錯誤", "找不到物件屬性" };
        string topic = "第WP301題:";

        public ParagraphSpacingChecker( WordprocessingDocument s)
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

            // When a ninth field is present it replaces the index taken from field 4; for example
            // a trailing "|4" selects the fifth paragraph.
            if (strSplit_encode.Length > 8)
            {
                objIndex = strSplit_encode[8].Trim();
            }
            err = "";
            bool result = false;
            if (ObjType.ToLower() == "paragraph_index")
            {
                result = chkparagraph();
            }

            return result;
        }

        private bool chkparagraph()
        {
            bool result_status = false;
            try
            {
                // Only direct Paragraph children are counted, so tables are skipped in the
                // numbering. An out-of-range index throws into the catch.
                Paragraph para = Stu_doc.MainDocumentPart.Document.Body.Elements<Paragraph>().ToList()[Convert.ToInt32(objIndex)];
                if (PropertyName.Trim().ToLower() == "afterlines")
                {
                    // AfterLines is stored in hundredths of a line, so half a line after the
                    // paragraph is "50".
                    string result = para.GetFirstChild<ParagraphProperties>().SpacingBetweenLines.AfterLines.Value.ToString();
                    result_status = compare(result.Trim(), ObjData.Trim());
                    err = errs[0];
                }
                else if (PropertyName.Trim().ToLower() == "line")
                {
                    // Line is converted to text straight from the attribute. When lineRule is
                    // auto, 240 means single spacing, and an absent spacing element throws into
                    // the catch.
                    string result = para.GetFirstChild<ParagraphProperties>().SpacingBetweenLines.Line.ToString();
                    result_status = compare(result.Trim(), ObjData.Trim());
                    err = errs[2];
                }
                else if (PropertyName.Trim().ToLower() == "left")
                {
                    string result = para.GetFirstChild<ParagraphProperties>().Indentation.Left.Value.ToString();
                    result_status = compare(result.Trim(), ObjData.Trim());
                    err = errs[1];
                }
                else if (PropertyName.Trim().ToLower() == "firstlinechars")
                {
                    string result = para.GetFirstChild<ParagraphProperties>().Indentation.FirstLineChars.Value.ToString();
                    result_status = compare(result.Trim(), ObjData.Trim());
                    err = errs[1];
                }
            }
            catch
            {
                errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                log.WriteLine(errMsg);
                err = errs[3];
                return false;
            }
            // Every branch sets err unconditionally, so it is cleared here when the comparison
            // passed. An unknown property leaves result_status false and err empty.
            if (result_status == true)
            {
                err = "";
            }
           
            return result_status;
        }

        /// <summary>
        /// Only mode "1" (exact, case-sensitive) is handled. Other modes return false without a
        /// message.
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
