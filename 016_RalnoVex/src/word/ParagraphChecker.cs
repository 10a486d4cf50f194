/*
 * Checks one paragraph-formatting criterion of a Word document: paragraph text, indentation,
 * spacing before, or drop-cap frame settings. Score parses encodeStr into shared fields and routes
 * by object type to chkparagraph, chkparagraphprop or chkparagraphpropframe. Each of these reads a
 * single value as a string and hands it to compare, which writes any mismatch to log. Each check
 * sets err to an entry of errs when it fails. Missing elements are caught, logged and scored
 * false, so log must be assigned before Score.
 */
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;


using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;

namespace RalnoVex.word
{
    class ParagraphChecker
    {
        WordprocessingDocument Stu_doc;
        public StreamWriter log;

        string Compare = "", ObjType = "", ObjData = "", PropertyName = "";
        string objIndex = "", lineNum = "";
        public string encodeStr = "", errMsg = "", err = "";
        /// <summary>
        /// err takes entries by position: 0 and 1 for indentation and spacing, 2 for text and frame
        /// mismatches, and the last entry for a missing property when no category was set.
        /// </summary>
        string[] errs = { "段落縮排設定錯誤", "段落與前段距離錯誤", "首字放大設定錯誤", "找不到物件屬性" };

        string topic = "第WP303題:";
        public ParagraphChecker(WordprocessingDocument s)
        {
            Stu_doc = s;
        }
        public bool Score()
        {
            // Uses the same field layout as the other checkers, needing at least eight fields and
            // reading 0, 3, 4, 5, 6 and 7; fewer fields throw here.
            string[] buffer = encodeStr.Split('|');
            lineNum = buffer[0].Trim() + ".";
            Compare = buffer[3].Trim();
            objIndex = buffer[4].Trim();
            ObjType = buffer[5].Trim();
            ObjData = buffer[6].Trim();
            PropertyName = buffer[7].Trim();

            bool bR = false;
            err = "";
            // The exact "paragraph_index" test comes first, so that type never reaches the
            // "paragraph_index_frame" prefix test. An unmatched type returns false with err empty
            // and nothing logged.
            if (ObjType.ToLower() == "paragraph_index")
            {
                bR = chkparagraph();
            }
            else if (ObjType.ToLower().StartsWith("paragraph_txt"))
            {
                bR = chkparagraphprop();
            }
            else if (ObjType.ToLower().StartsWith("paragraph_index_frame"))
            {
                bR = chkparagraphpropframe();
            }
            return bR;
        }
        private bool chkparagraphprop()
        {
            bool bR = false;
            try
            {
                // Here objIndex is a text fragment, not a number: the first paragraph anywhere in
                // the body, tables included, whose text contains it is used. No match makes First
                // throw, and an empty fragment matches the first paragraph.
                Paragraph p = Stu_doc.MainDocumentPart.Document.Body.Descendants<Paragraph>().Where(p1 => p1.InnerText.Contains(objIndex)).First();

                // A type or property with no case leaves chk empty, so it passes only when the
                // expected value is also empty.
                string chk = "";
                switch (ObjType.ToLower().Trim())
                {
                    case "paragraph_txt_indentation":
                        Indentation Indentation1 = p.GetFirstChild<ParagraphProperties>().GetFirstChild<Indentation>();
                        // err is set before the read so that a missing Indentation or attribute
                        // keeps this category in the catch instead of the last entry.
                        err = errs[0];
                        switch (PropertyName.ToLower().ToLower())
                        {
                            case "left": chk = Indentation1.Left.Value.ToString(); break;
                            case "leftchars": chk = Indentation1.LeftChars.Value.ToString(); break;
                            case "right": chk = Indentation1.Right.Value.ToString(); break;
                            case "rightchars": chk = Indentation1.RightChars.Value.ToString(); break;
                        }
                        break;
                    case "paragraph_txt_space":
                        SpacingBetweenLines SpacingBetweenLines1 = p.GetFirstChild<ParagraphProperties>().GetFirstChild<SpacingBetweenLines>();
                        err = errs[1];
                        if (PropertyName.ToLower().ToLower() == "beforelines")
                        {
                            chk = SpacingBetweenLines1.BeforeLines.Value.ToString();
                        }
                        break;
                }
                bR = compare(chk.Trim(), ObjData.Trim());
                // Clearing err on success undoes the category set before the read.
                if (bR) err = "";
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                // Falls back to the last entry only when no category was set before the failure.
                if (err == "") err = errs[errs.Length - 1];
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
                // ElementAt counts every child of the body, tables and section properties
                // included, unlike the paragraph-only lists in the other checks. A non-paragraph
                // at that position fails the cast and goes to the catch.
                Paragraph p = (Paragraph)Stu_doc.MainDocumentPart.Document.Body.ElementAt(Convert.ToInt32(objIndex));
                if (PropertyName.ToLower().Trim() == "innertext")
                {
                    string chk = p.InnerText;
                    bR = compare(chk.Trim(), ObjData.Trim());
                    if (!bR) err = errs[2];

                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
            return bR;
        }
        /// <summary>
        /// Reads one attribute of the paragraph's frame properties, which carry the drop-cap
        /// settings. Types that only start with "paragraph_index_frame" skip the read and compare
        /// an empty chk.
        /// </summary>
        private bool chkparagraphpropframe()
        {
            bool bR = false;
            try
            {
                List<Paragraph> pAlst = Stu_doc.MainDocumentPart.Document.Body.Elements<Paragraph>().ToList();
                Paragraph p = pAlst[Convert.ToInt32(objIndex)];

                string chk = "";
                if (ObjType.ToLower().Trim() == "paragraph_index_frame")
                {
                    FrameProperties fp = p.GetFirstChild<ParagraphProperties>().GetFirstChild<FrameProperties>();

                    switch (PropertyName.ToLower().ToLower())
                    {
                        case "lines":
                            chk = fp.Lines.Value.ToString(); break;
                        case "wrap":
                            chk = fp.Wrap.Value.ToString(); break;
                        case "dropcap":
                            chk = fp.DropCap.Value.ToString(); break;
                        case "hoposition":
                            chk = fp.HorizontalPosition.Value.ToString(); break;
                    }
                }
                bR = compare(chk.Trim(), ObjData.Trim());
                if (!bR) err = errs[2];
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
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
