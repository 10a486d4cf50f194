/*
 * Grades a Word document's paragraph count, symbol positions, hyperlink targets and picture
 * hyperlinks against a pipe-separated rule. Score parses the rule into shared fields and
 * dispatches on the lowercased object type to one of four checks. Hyperlinks are addressed by
 * their position in the main part's hyperlink relationships, and paragraphs either by Body child
 * position or by counting direct Paragraph children. Every check reports through errMsg, err and
 * log, and compare here supports only exact matching under mode "1".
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
    class HyperlinkAndSymbolChecker
    {
        private WordprocessingDocument Stu_doc;

        public StreamWriter log;
        string Compare = "", ObjType = "", ObjData = "", PropertyName = "", objIndex = "", lineNum = "";
        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// Index 0 is used for the paragraph count and symbol position, index 1 for hyperlinks, and
        /// the last index for missing elements or values.
        /// </summary>
        string[] errs = new string[] { "文件內容錯誤", "超連結設定錯誤", "找不到物件屬性" };
        string topic = "第WP204題:";

        public HyperlinkAndSymbolChecker(WordprocessingDocument s)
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
            // The rule layout matches the other checkers: fields 0 and 3 to 7 give line number,
            // mode, index, type, data and property.
            bool result = false;

            err = "";

            // An unknown object type returns false with err left empty.
            switch (ObjType.ToLower())
            {
                case "paragraph_run_sym":
                    result = chkparagraphrunsym();
                    break;
                case "hyperlink_index":
                    result = chkhyperlink();
                    break;
                case "paragraph_run_pic_by_hyperlink":
                    result = chkparagrphrunhyperlink();
                    break;
                case "paragraph":
                    result = chkparagrph();
                    break;
            }

            return result;
        }

        /// <summary>
        /// This counts only Paragraph elements that are direct children of Body, so paragraphs
        /// inside tables are excluded. The count is compared as text, for example ObjData "5".
        /// </summary>
        private bool chkparagrph()
        {
            try
            {
                string result = Stu_doc.MainDocumentPart.Document.Body.Elements<Paragraph>().ToList().Count.ToString();
                bool result_status = compare(result.Trim(), ObjData.Trim());
                if (!result_status)
                {
                    err = errs[0];
                }
                return result_status;
            }
            catch
            {
                errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }

        }
        /// <summary>
        /// objIndex is "p,c". p is a Body child position cast to Paragraph, and c is compared with
        /// the text of a run's symbol character code. Only the property name "position" is
        /// evaluated; it reads the run's Position value.
        /// </summary>
        private bool chkparagraphrunsym()
        {
            bool result_status = false;
            try
            {
                string[] strSplit_index = objIndex.Split(',');
                IEnumerable<Run> runs = ((Paragraph)Stu_doc.MainDocumentPart.Document.Body.ElementAt(Convert.ToInt32(strSplit_index[0].ToString()))).Elements<Run>();
                string result = "";
                foreach (Run run in runs)
                {
                    SymbolChar stF = run.GetFirstChild<SymbolChar>();
                    // The loop does not stop at a passing match. A failing match returns at once,
                    // and with several passing matches the last comparison decides.
                    if (stF != null && stF.Char.Value.ToString() == strSplit_index[1].ToString())
                    {
                        if (PropertyName.ToLower().Trim() == "position")
                        {
                            if (run.RunProperties.Position != null)
                            {
                                result = run.RunProperties.Position.Val.ToString();
                                result_status = compare(result.Trim(), ObjData.Trim());
                                if (!result_status)
                                {
                                    errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為位移比對錯誤";
                                    log.WriteLine(errMsg);
                                    err = errs[0];
                                    return result_status;
                                }
                            }
                            else
                            {
                                errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為找不到位置";
                                log.WriteLine(errMsg);
                                err = errs[0];
                                return result_status;
                            }
                            
                        }
                       
                    }
                }

               

                // This is reached when no run held the symbol or the property name is not
                // "position". It logs the message and sets err to the last entry.
                if (!result_status)
                { 
                    errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                    // It also runs after a passing match; the guard above skips it when
                    // result_status is true.
                    if (!result_status)
                    {
                        err = errs[errs.Length - 1];
                    }
                    log.WriteLine(errMsg);
                }
                

                return result_status;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// In this check objIndex is a single integer, the position of the relationship in
        /// HyperlinkRelationships, and only "uri" is compared. Any other property returns false
        /// with err empty.
        /// </summary>
        private bool chkhyperlink()
        {
            bool result_status = false;
            try
            {
                HyperlinkRelationship hlink = Stu_doc.MainDocumentPart.HyperlinkRelationships.ElementAt(Convert.ToInt32(objIndex));
                
                if (PropertyName.ToLower().Trim() == "uri")
                {
                    // The Uri text is compared as stored, so a relative target stays relative.
                    string result = hlink.Uri.ToString();

                    result_status = compare(result.Trim(), ObjData.Trim());

                    if (!result_status)
                    {
                        err = errs[1];
                    }
                }
            }
            catch
            {
                errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }

            return result_status;
        }

        /// <summary>
        /// ObjData is not an expected value in this check. It is the position of a hyperlink
        /// relationship, and that relationship's Id is the value the picture must reference.
        /// objIndex is "p,name", where name is the picture's non-visual drawing name.
        /// </summary>
        private bool chkparagrphrunhyperlink()
        {
            bool result_status = false;
            try
            {
                // An out-of-range ObjData index throws before any run is read and is reported
                // through the outer catch.
                HyperlinkRelationship hlink = Stu_doc.MainDocumentPart.HyperlinkRelationships.ElementAt(Convert.ToInt32(ObjData));
                string[] strSplit_index = objIndex.Split(',');
                IEnumerable<Run> runs = ((Paragraph)Stu_doc.MainDocumentPart.Document.Body.ElementAt(Convert.ToInt32(strSplit_index[0].ToString()))).Elements<Run>();
                string result = "";
                foreach (Run run in runs)
                {
                    try
                    {
                        // Only anchored (floating) pictures have this chain. Runs with inline
                        // drawings, no drawing or no click hyperlink throw here and are skipped by
                        // the empty inner catch.
                        A.Pictures.NonVisualPictureProperties nvPicpr = run.GetFirstChild<Drawing>().GetFirstChild<DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor>().GetFirstChild<A.Graphic>().GraphicData.GetFirstChild<A.Pictures.Picture>().GetFirstChild<A.Pictures.NonVisualPictureProperties>();
                        if(nvPicpr.NonVisualDrawingProperties.Name.Value.ToString()==strSplit_index[1].ToString().Trim())
                        {
                            result = nvPicpr.NonVisualDrawingProperties.HyperlinkOnClick.Id.ToString();
                            result_status = compare(result.Trim(), hlink.Id.ToString().Trim());
                            if (!result_status)
                            {
                                err = errs[1];
                            }
                            // The method returns at the first picture with the given name, whether
                            // or not its link matches.
                            return result_status;
                        }
                    }
                    catch
                    {

                    }
                }
            }
            catch
            {
                errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
            // No picture with that name was found. The message is stored but not logged, and err
            // is set to errs[2].
            if (!result_status)
            {
                errMsg = lineNum+topic + ObjType + "." + PropertyName + "錯誤，因為找不到圖片";
                err = errs[2];
            }

            return result_status;
        }

        /// <summary>
        /// Only mode "1" (exact, case-sensitive) can pass. Any other mode returns false with no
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
