/*
 * Checks run-level font settings inside a chosen paragraph of a Word document. Score parses
 * encodeStr, then takes one of two paths. One checks a font attribute across every run of a
 * paragraph; the other reads spacing or shading from one run, addressed by paragraph and run
 * number. Each path builds a string from the run properties and passes it to compare, which logs
 * mismatches. Any failed lookup ends in a shared catch that logs and sets err to the last entry.
 */
using System;
using System.Linq;
using System.Text;
using System.IO;
using DocumentFormat.OpenXml.Packaging;

namespace RalnoVex.word
{
    class ParagraphFontScorer
    {
        WordprocessingDocument Stu_doc;
        String Compare = "", ObjType = "", ObjData = "", PropertyName = "", objIndex = "", lineNum = "";

        public String encodeStr = "", errMsg = "", err = ""; string[]  errs = { "字型設定錯誤", "背景設定錯誤", "文字間距設定錯誤", "找不到物件屬性" };
        public StreamWriter log;
        string topic = "第WP202題:";
        public ParagraphFontScorer(WordprocessingDocument s)
        {
            Stu_doc = s;
        }

        public Boolean Score()
        {
            string[] sp = encodeStr.Split('|');
            lineNum = sp[0].Trim() + ".";
            Compare = sp[3].Trim();
            objIndex = sp[4].Trim();
            ObjType = sp[5].Trim();
            ObjData = sp[6].Trim();
            PropertyName = sp[7].Trim();
            Boolean isTrue = false;

            err = "";
            // Both paragraph_index_font and paragraph_index_sd run the same single-run check; the
            // property name decides what is read.
            switch (ObjType.ToLower())
            {
                case "paragraph_all_fonts":
                    isTrue = chkparagraphfont();
                    break;
                case "paragraph_index_font":
                    isTrue = chkparagraphindexfont();
                    break;
                case "paragraph_index_sd":
                    isTrue = chkparagraphindexfont();
                    break;
            }

            return isTrue;
        }

        private bool chkparagraphindexfont()
        {
            Boolean isTrue = false;
            // objIndex here takes the form "paragraph,run"; for example, "2,0" picks the first run
            // of the third body-level paragraph. A missing comma or a non-numeric part throws into
            // the catch.
            String[] id = objIndex.Split(',');
            try
            {
                // Only paragraphs directly under the body are counted, and only runs directly
                // under the paragraph, so runs nested in hyperlinks or fields are not reached.
                DocumentFormat.OpenXml.Wordprocessing.RunProperties rpr =
                            Stu_doc.MainDocumentPart.Document.Body.Elements<DocumentFormat.OpenXml.Wordprocessing.Paragraph>().ToList()[Convert.ToInt32(id[0].ToString())].Elements<DocumentFormat.OpenXml.Wordprocessing.Run>().ToList()[Convert.ToInt32(id[1].ToString())].GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.RunProperties>();

                String data = "";
                switch (PropertyName.ToLower().Trim())
                {
                    case "spacing":
                        // An absent Spacing element counts as "0"; otherwise the attribute's text
                        // is used, so a value of 20 gives "20".
                        data = "0";
                        if(rpr.Spacing!=null)
                            data=rpr.Spacing.Val.ToString();
                        isTrue = compare(data.Trim(), ObjData.Trim());
                        err = errs[2];
                        break;

                    case "val":
                        // The val property only tests whether a Shading element exists, so ObjData
                        // must be the literal "[null]" or "[not null]".
                        if (rpr.Shading == null)
                            data = "[null]";
                        else
                            data = "[not null]";

                        isTrue = compare(data.Trim(), ObjData.Trim());
                        err = errs[1];
                        break;

                    case "fill":
                        // Reading Fill needs a Shading element. Without one the access throws and
                        // is reported as a missing property.
                        if (rpr.Shading.Fill == null)
                            data = "[null]";
                        else
                            data = "[not null]";

                        isTrue = compare(data.Trim(), ObjData.Trim());
                        err = errs[1];
                        break;
                }

                // A pass clears the category that err was given inside the switch.
                if (isTrue) err = "";
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
            return isTrue;
        }


        private bool chkparagraphfont()
        {
            Boolean isTrue = false;
            try
            {
                // objIndex is a single paragraph number here, and every direct run of that
                // paragraph must carry the expected font.
                foreach (DocumentFormat.OpenXml.Wordprocessing.Run run in
                                Stu_doc.MainDocumentPart.Document.Body.Elements<DocumentFormat.OpenXml.Wordprocessing.Paragraph>().ToList()[Convert.ToInt32(objIndex)].Elements<DocumentFormat.OpenXml.Wordprocessing.Run>())
                {
                    DocumentFormat.OpenXml.Wordprocessing.RunProperties rpr = run.GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.RunProperties>();
                    String runprop = "";
                    if (PropertyName.ToLower().Trim() == "ascii")
                    {
                        // A run lacking RunProperties, RunFonts or the chosen attribute throws, so
                        // one unformatted run fails the whole paragraph through the catch.
                        runprop = rpr.RunFonts.Ascii.Value.ToString();
                    }
                    else if (PropertyName.ToLower().Trim() == "eastasia")
                    {
                        runprop = rpr.RunFonts.EastAsia.Value.ToString();
                    }
                    err = errs[0];
                    isTrue = compare(runprop.Trim(), ObjData.Trim());
                    if (isTrue == false)
                    {
                        // Stopping at the first mismatch means only that run is logged. A
                        // paragraph with no runs never enters the loop and returns false.
                        break; //直接當某個字與答案不同則標記為不同
                    }
                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }

            return isTrue;
        }



        private Boolean compare(String s, String a)
        {
            Boolean b = false;
            if (Compare == "1")
            {
                if (s.Equals(a)) 
                    b = true; 
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            return b;
        }
    }

}
