/*
 * Grades East Asian layout settings on runs of a Word document against an expected value held in a
 * pipe-separated rule string. The caller assigns encodeStr and log and then calls Score. Score
 * parses the rule into instance fields and hands off to one of three checks, chosen by object
 * type. Each check finds a paragraph by its position among the body's child elements, reads one
 * run property as text and passes it to compare, which applies the rule's comparison mode. A
 * failure sets errMsg and err, and a thrown exception (bad index, failed cast, missing element) is
 * reported as a missing property.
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
    class EastAsianLayoutChecker
    {
        private WordprocessingDocument Stu_doc;

        /// <summary>
        /// Every catch block and every failed comparison writes to this writer, so it must be
        /// assigned before Score whenever a check can fail.
        /// </summary>
        public StreamWriter log;
        /// <summary>
        /// Score fills these from encodeStr, and the checks and compare read them, so a check is
        /// valid only after Score has parsed the current rule.
        /// </summary>
        string Compare = "", ObjType = "", ObjData = "", PropertyName = "", objIndex = "", lineNum = "";
        /// <summary>
        /// Score uses fields 0 and 3 to 7: line number, comparison mode, index, object type,
        /// expected data and property name. A rule with fewer than eight fields throws from Score
        /// itself, outside any catch.
        /// </summary>
        public string encodeStr = "";
        /// <summary>
        /// Holds the full message, prefixed with lineNum and topic. It is not cleared by Score, so
        /// after a passing call it may still hold an earlier message.
        /// </summary>
        public string errMsg = "";
        /// <summary>
        /// Holds the short category taken from errs, or "" when the last check passed.
        /// </summary>
        public string err = "";
        /// <summary>
        /// Index 0 is used by the runprop InnerXml check, index 1 by the combine and layout checks,
        /// and index 2 (the last) when an element or value is missing.
        /// </summary>
        string[] errs = new string[] { "橫向文字設定錯誤", "並列文字設定錯誤", "找不到物件屬性" };
        string topic = "第WP203題:";

        public EastAsianLayoutChecker(WordprocessingDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            string[] strSplit_encode = encodeStr.Split('|');
            // lineNum gets a trailing dot, so a first field of "3" makes messages begin "3."
            // followed by topic.
            lineNum = strSplit_encode[0].Trim() + ".";
            Compare = strSplit_encode[3].Trim();
            objIndex = strSplit_encode[4].Trim();
            ObjType = strSplit_encode[5].Trim();
            ObjData = strSplit_encode[6].Trim();
            PropertyName = strSplit_encode[7].Trim();
            bool result = false;

            err = "";
            // An unrecognised ObjType returns false and leaves err empty and errMsg unchanged.
            if (ObjType.ToLower() == "paragraph_index_runprop_east")
            {
                result = chkparagraphrunpropeast();
            }
            else if (ObjType.ToLower().Trim() == "paragraph_index_runprop_ft")
            {
                result = chkparagraphrunpropft();
            }
            else if (ObjType.ToLower() == "paragraph_index_runprop")
            {
                result = chkparagraphrunprop();
            }
            return result;
        }

        /// <summary>
        /// objIndex is "p,text". p is the position among all Body child elements, not only
        /// paragraphs, and that element is cast to Paragraph. The check uses the first run whose
        /// trimmed text equals text; for example "2,AB" means the third body element and the run
        /// reading "AB".
        /// </summary>
        private bool chkparagraphrunpropft()
        {
            try
            {
                bool result_status = false;
                string[] strSplit_index = objIndex.Split(',');
                IEnumerable<Run> runs = ((Paragraph)Stu_doc.MainDocumentPart.Document.Body.ElementAt(Convert.ToInt32(strSplit_index[0].ToString()))).Elements<Run>();
                string result = "";
                foreach (Run run in runs)
                {
                    if (run.InnerText.Trim() == strSplit_index[1].ToString())
                    {
                        // A run with no RunProperties or no EastAsianLayout throws here and ends
                        // up in the catch below.
                        EastAsianLayout eaLayout = run.GetFirstChild<RunProperties>().GetFirstChild<EastAsianLayout>();
                        // Any other property name leaves result "", which is then compared with
                        // ObjData.
                        switch (PropertyName.ToLower().Trim())
                        {
                            case "combine":
                                result = eaLayout.Combine.Value.ToString(); ;
                                break;
                            case "combinebrackets":
                                result = eaLayout.CombineBrackets.Value.ToString(); ;
                                break;
                        }
                        // The method returns at the first matching run, so later runs with the
                        // same text are never examined.
                        result_status = compare(result.Trim(), ObjData.Trim());

                        if (!result_status)
                        {
                            err = errs[1];
                        }
                        return result_status;
                    }
                }
                // This point is reached only when no run text matched. The message is stored but
                // not logged.
                if (!result_status)
                {
                    errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為找不到段落";
                    err = errs[errs.Length - 1];
                }
                return result_status;
            }
            catch
            {
                // This catches an index out of range, a non-paragraph element at position p, and
                // an attribute whose Value is read while absent.
                errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[2];
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// objIndex is "p,r". p indexes all Body child elements, and r indexes all child elements
        /// of that paragraph (paragraph properties included), with the element at r cast to Run.
        /// </summary>
        private bool chkparagraphrunprop()
        {
            bool result_status = false;
            try
            {
                string[] strSplit_index = objIndex.Split(',');
                RunProperties rProps = ((Run)((Paragraph)Stu_doc.MainDocumentPart.Document.Body.ElementAt(Convert.ToInt32(strSplit_index[0].ToString()))).ElementAt(Convert.ToInt32(strSplit_index[1].ToString()))).GetFirstChild<RunProperties>();

                // The quotes are stripped from the run's properties XML before comparing, so
                // ObjData must contain the attributes without double quotes. For example,
                // w:vert="1" in the XML has to appear as w:vert=1.
                if (PropertyName.ToLower().Trim() == "innerxml")
                {
                    string srcResult = rProps.InnerXml;
                    srcResult = srcResult.Replace("\"", "");
                    result_status = compare(srcResult.Trim(), ObjData.Trim());
                }
            }
            catch
            {
                errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[2];
                log.WriteLine(errMsg);
                return false;
            }
            // Any failure that is not an exception, including an unsupported property name, ends
            // here. This replaces compare's message, which compare has already logged, with the
            // not-found text and sets err to errs[0].
            if (!result_status)
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為找不到段落";
                err = errs[0];
               
            }

            return result_status;
        }

        /// <summary>
        /// The run is addressed the same way as in chkparagraphrunprop. Vertical, VerticalCompress
        /// and Combine are on/off values whose text is "True" or "False", so under mode "1" ObjData
        /// must use that casing.
        /// </summary>
        private bool chkparagraphrunpropeast()
        {

            try
            {
                string[] strSplit_index = objIndex.Split(',');
                EastAsianLayout eaLayout = ((Run)((Paragraph)Stu_doc.MainDocumentPart.Document.Body.ElementAt(Convert.ToInt32(strSplit_index[0].ToString()))).ElementAt(Convert.ToInt32(strSplit_index[1].ToString()))).GetFirstChild<RunProperties>().GetFirstChild<EastAsianLayout>();
                string result = "";
                switch (PropertyName.ToLower().Trim())
                {
                    case "vertical":
                        result = eaLayout.Vertical.Value.ToString();
                        break;
                    case "verticalcompress":
                        result = eaLayout.VerticalCompress.Value.ToString();
                        break;
                    case "combine":
                        result = eaLayout.Combine.Value.ToString();
                        break;
                    case "combinebrackets":
                        result = eaLayout.CombineBrackets.Value.ToString();
                        break;
                }
                // An absent attribute throws on .Value and is reported through the catch as
                // missing. An unsupported property compares "" with ObjData.
                if (!compare(result.Trim(), ObjData.Trim()))
                {
                    err = errs[1];
                    return false;
                }
               

            }
            catch
            {
                errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[2];
                log.WriteLine(errMsg);
                return false;
            }
            // On success err stays as Score reset it.
            return true;
        }

        /// <summary>
        /// Mode "1" is an exact, case-sensitive equality test, and mode "2" passes when s contains
        /// a. Any other mode returns false without a message.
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
            else if (Compare == "2")
            {
                result = s.Contains(a);

                if (!result)
                {
                    errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }

            return result;
        }
    }
}
