/*
 * Checks one criterion of a Word document's bulleted or numbered list against an expected value.
 * The caller sets encodeStr and log, then calls Score. Score parses the criterion and sends it to
 * chkparagraphnumbering, which reads the numbering reference on a paragraph, or to
 * chkparagraphlevel, which reads the list definition that reference points to. The result comes
 * back through err and errMsg. Both readers pass their value to compare, which logs mismatches.
 * Any missing element along the way throws and is caught, logged and scored false.
 */
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using System.Text;


using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;

namespace RalnoVex.word
{
    class BulletChecker
    {
        WordprocessingDocument Stu_doc;
        public StreamWriter log;

        /// <summary>
        /// Per-criterion state that Score fills from encodeStr, read by every check and by compare.
        /// </summary>
        string Compare = "", ObjType = "", ObjData = "", PropertyName = "";
        string objIndex = "", lineNum = "";
        public string encodeStr = "", errMsg = "", err = "";
        string[] errs = { "編號設定錯誤", "項目符號設定錯誤", "找不到物件屬性" };

        string topic = "第WP305題:";
        public BulletChecker(WordprocessingDocument s)
        {
            Stu_doc = s;
        }
        public bool Score()
        {
            // encodeStr needs at least eight '|'-separated fields: 0 is the criterion number, 3
            // the compare mode, 4 the paragraph index, 5 the object type, 6 the expected value and
            // 7 the property name; fewer fields throw here, outside any try.
            string[] buffer = encodeStr.Split('|');
            lineNum = buffer[0].Trim() + ".";
            Compare = buffer[3].Trim();
            objIndex = buffer[4].Trim();
            ObjType = buffer[5].Trim();
            ObjData = buffer[6].Trim();
            PropertyName = buffer[7].Trim();

            bool bR = false;
            err = "";
            if (ObjType.ToLower() == "paragraph_index_numbering")
            {
                bR = chkparagraphnumbering();
            }
            else if (ObjType.ToLower() == "paragraph_index_numid1")
            {
                bR = chkparagraphlevel();
            }

            if (!bR)
            {
                // Any failure, including an unknown ObjType, picks the category from the criterion
                // number with its trailing dot removed: "21." gives 21, which falls in 20–22 and
                // selects errs[1], while "15." gives 15 and selects errs[0]. This replaces the
                // last-entry error set in the catch blocks, and a non-numeric number throws here.
                if ((Convert.ToInt32(lineNum.Substring(0, lineNum.Length - 1)) <= 9) ||
                  (Convert.ToInt32(lineNum.Substring(0, lineNum.Length - 1)) >= 20 &&
                   Convert.ToInt32(lineNum.Substring(0, lineNum.Length - 1)) <= 22))
                {
                    err = errs[1];
                }
                else
                {
                    err = errs[0];
                }
            }
            return bR;
        }
        /// <summary>
        /// Follows the paragraph's numId to the NumberingInstance with the same NumberID, then to
        /// the AbstractNum it names, then to that definition's level 0, and reads one property from
        /// it. Each lookup takes the first match with ToList()[0], so a missing instance,
        /// definition or level throws and lands in the catch.
        /// </summary>
        private bool chkparagraphlevel()
        {
            try
            {
                List<Paragraph> pAlst = Stu_doc.MainDocumentPart.Document.Body.Elements<Paragraph>().ToList();
                // objIndex counts only paragraphs that are direct children of the body, so tables
                // and the paragraphs inside them are skipped.
                Paragraph pp = pAlst[Convert.ToInt32(objIndex)];

                var sid = pp.ParagraphProperties.NumberingProperties.NumberingId.Val.ToString();

                // Find the reference to the concrete numbering definition 
                NumberingInstance numberingInstance = (from ni in Stu_doc.MainDocumentPart.Document.MainDocumentPart.NumberingDefinitionsPart.Numbering.Elements<NumberingInstance>()
                                                       where ni.NumberID.Value.ToString() == sid
                                                       select ni).ToList()[0];

                // Find the reference to the abstract numbering definition ，並找到第一層的定義
                Level lv = (from vl in (from an in Stu_doc.MainDocumentPart.Document.MainDocumentPart.NumberingDefinitionsPart.Numbering.Elements<AbstractNum>()
                                        where an.AbstractNumberId.Value.ToString() == numberingInstance.AbstractNumId.Val.ToString()
                                        select an).ToList()[0].Elements<Level>() where vl.LevelIndex.Value.ToString() == "0" select vl).ToList()[0];


                // A property with no case leaves chk empty, so it passes only when the expected
                // value is also empty.
                string chk = "";
                switch (PropertyName.ToLower().Trim())
                {
                    case "numberformat":
                        chk = lv.NumberingFormat.Val.ToString();
                        break;
                    case "leveltext":
                        // Takes the first byte of the level text in UTF-32, which .NET encodes
                        // little-endian, so text starting with '%' (code 37) gives "37"; an empty
                        // level text throws.
                        chk = System.Text.Encoding.GetEncoding("utf-32").GetBytes(lv.LevelText.Val.ToString())[0].ToString();
                        break;
                    case "leveltext1":
                        chk = lv.LevelText.Val.ToString();
                        break;
                    case "ascii":
                        chk = lv.NumberingSymbolRunProperties.RunFonts.Ascii.Value;
                        break;
                }

                return compare(chk.Trim(), ObjData.Trim());
            }
            catch
            {
                // The bare catch treats nulls, bad indexes, a non-numeric objIndex and empty
                // lookups alike, logging each as an empty value.
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// Reads the numId or the level reference directly from the paragraph's numbering
        /// properties; on a mismatch it leaves err for Score to choose.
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
        /// Only mode "1", an exact case-sensitive string match, is handled; any other mode returns
        /// false without logging, and a mismatch is logged with criterion number, topic, type,
        /// property and both values.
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
