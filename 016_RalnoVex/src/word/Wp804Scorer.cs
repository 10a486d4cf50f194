/*
 * Scores one cover-page task record against a student's Word document and, for PDF records,
 * against an exported PDF file. Score parses encodeStr and routes by ObjType to one of four
 * checks: a body paragraph's text, the package Title property, the first content control block in
 * the body, or the text of one PDF page. Every check passes its student value to compare, which
 * supports exact and substring modes and logs mismatches, and each check sets err from errs by
 * failure kind. The caller must set log, encodeStr and, for PDF records, ansFolder before calling
 * Score.
 */
using System;
using System.Linq;

namespace RalnoVex.word
{
    /// <summary>
    /// 圖片>封面頁
    /// </summary>
    class Wp804Scorer
    {
        DocumentFormat.OpenXml.Packaging.WordprocessingDocument Stu_doc;
        public System.IO.StreamWriter log;
        private string Compare = "";
        private string ObjType = "";
        private string ObjData = "";
        private string PropertyName = "";
        private string objIndex = "";
        private string lineNum = "";
        public string encodeStr = "";
        public string errMsg = "";
        /// <summary>
        /// Folder holding the PDF to read. chkpdf joins it with objIndex, which holds the file name
        /// for PDF records.
        /// </summary>
        public string ansFolder = "";
        public string err = "";
        /// <summary>
        /// Indexes: 0 for cover-page settings, 1 for a gallery mismatch, 2 for PDF failures, and
        /// the last entry for exceptions.
        /// </summary>
        private string[] errs = new string[] { "封面頁設定錯誤", "封面內容錯誤", "匯出PDF錯誤", "找不到物件屬性" };
        private string topic = "第WP804題:";
        public Wp804Scorer(DocumentFormat.OpenXml.Packaging.WordprocessingDocument s)
        {
            this.Stu_doc = s;
        }
        public bool Score()
        {
            string[] arrData = encodeStr.Split('|');
            lineNum = arrData[0].Trim() + ".";

            Compare = arrData[3].Trim();
            objIndex = arrData[4].Trim();
            ObjType = arrData[5].Trim();
            ObjData = arrData[6].Trim();

            PropertyName = arrData[7].Trim();
            bool res = false;
            err = "";
            if (ObjType.ToLower() == "paragraph_index")
            {
                res = chkparagraph();
            }
            else if (ObjType.ToLower() == "packageprop")
            {
                res = chkpackage();
            }
            else if (ObjType.ToLower().StartsWith("sdtblockpart"))
            {
                res = chksdtblock();
            }
            else if (ObjType.ToLower().StartsWith("pdf"))
            {
                // arrData[8] is read here, outside any try, so a PDF record with only eight fields
                // throws out of Score.
                res = chkpdf(arrData[8].Trim());
            }

            return res;
        }
        private bool chkpackage()
        {
            try
            {
                // When the package has no title, Title is null and ToString throws into the catch.
                string thisVal = Stu_doc.PackageProperties.Title.ToString();
                bool res = compare(thisVal.Trim(), ObjData.Trim());
                if (res == false)
                {
                    err = errs[0];
                }
                return res;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length-1];
                log.WriteLine(errMsg);
                return false;
            }
        }
        private bool chkparagraph()
        {
            bool res = false;
            try
            {
                // objIndex is a zero-based index into the body's direct paragraph children, so
                // paragraphs inside tables or content controls are not counted. An index past the
                // end throws into the catch.
                var p = Stu_doc.MainDocumentPart.Document.Body.Elements<DocumentFormat.OpenXml.Wordprocessing.Paragraph>().ToList()[Convert.ToInt32(objIndex)];
                if (PropertyName.ToLower().Trim() == "innertext")
                {
                    string thisVal = p.InnerText;
                    res =compare(thisVal.Trim(), ObjData.Trim());
                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
            if (res == false)
            {
                err = errs[0];
            }
            return res;
        }
        private bool chksdtblock()
        {
            try
            {
                // ObjType is split on underscores. "sdtblockpart" alone selects a property check
                // by PropertyName; "sdtblockpart_p1_r" gives arr = {sdtblockpart, p1, r} and
                // selects a paragraph-level check.
                string[] arr = ObjType.Split('_');
                // Only the first content control block directly under the body is examined. If
                // there is none, the first dereference throws into the catch.
                var s= Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.SdtBlock>();
                string thisVal = "";
                if (arr.Length == 1)
                {
                    var SdtContentDocPartObject = s.SdtProperties.GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.SdtContentDocPartObject>();
                    switch (PropertyName.ToLower().Trim()) {
                        case "docpartgallery":
                            // Reads the gallery value of the control's document-part object; a
                            // mismatch leaves err as errs[1].
                            thisVal = SdtContentDocPartObject.DocPartGallery.Val.ToString();
                            err = errs[1];
                            break;
                        case "size":
                            // The font size comes from run properties stored in the control's own
                            // properties, not from the runs in its content.
                            thisVal = s.SdtProperties.GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.RunProperties>().FontSize.Val.ToString();
                            err = errs[0];
                            break;
                        case "title":
                            // Paragraph texts are joined without separators before the comparison.
                            var ps = s.SdtContentBlock.Elements<DocumentFormat.OpenXml.Wordprocessing.Paragraph>().ToList();
                            foreach (DocumentFormat.OpenXml.Wordprocessing.Paragraph p in ps)
                            {
                                thisVal += p.InnerText;
                            }
                            err = errs[0];
                            break;
                        default: break;
                    }
                }
                else
                {
                    // p1 and p2 select the paragraphs at zero-based positions 1 and 2 in the
                    // control's content. The p1 case reads arr[2], so "sdtblockpart_p1" with no
                    // third part throws into the catch.
                    switch (arr[1].ToString())
                    {
                        case "p1":
                            var p= s.SdtContentBlock.Elements<DocumentFormat.OpenXml.Wordprocessing.Paragraph>().ToList()[1];
                            if (arr[2].ToString() == "r")
                            {
                                // "r" compares the number of direct runs in that paragraph, as
                                // text, for example "3".
                                thisVal = p.Elements<DocumentFormat.OpenXml.Wordprocessing.Run>().ToList().Count.ToString();
                            }
                            else if (arr[2].ToString() == "r1")
                            {
                                // "r1" follows the second run's alternate-content choice into its
                                // drawing anchor and a nested choice, then compares that inner
                                // choice's Requires attribute.
                                thisVal = p.Elements<DocumentFormat.OpenXml.Wordprocessing.Run>().ToList()[1].GetFirstChild<DocumentFormat.OpenXml.AlternateContent>().GetFirstChild < DocumentFormat.OpenXml.AlternateContentChoice >().GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.Drawing>().GetFirstChild<DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor>().GetFirstChild<DocumentFormat.OpenXml.AlternateContent>().GetFirstChild < DocumentFormat.OpenXml.AlternateContentChoice >().Requires.Value.ToString();
                            }
                                err = errs[0];
                            break;
                        case "p2":
                            var p3= s.SdtContentBlock.Elements<DocumentFormat.OpenXml.Wordprocessing.Paragraph>().ToList()[2];
                            // Produces the markers "[null]" or "[not null]", so ObjData must use
                            // the same literal text. A paragraph without properties throws into
                            // the catch.
                            if(p3.ParagraphProperties.WidowControl == null)
                            {
                                thisVal = "[null]";
                            }
                            else
                            {
                                thisVal = "[not null]";
                            }
                                err = errs[0];
                            break;
                        default: break;
                    }
                }
                // err was preset to a failure kind above and is cleared only on success.
                bool res = compare(thisVal.Trim(), ObjData.Trim());
                if (res == true)
                {
                    err = "";
                }
                return res;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
            
        }
        private bool chkpdf(string page)
        {
            bool res = false;
            try
            {
                // Unlike the other checks, objIndex here is a file name under ansFolder.
                string path = ansFolder + "//" + objIndex;
                Spire.Pdf.PdfDocument pdfDoc = new Spire.Pdf.PdfDocument();
                // A missing file, or a PropertyName other than text, leaves res false and sets
                // errs[2] without logging.
                if (System.IO.File.Exists(path) && PropertyName.ToLower().Trim() == "text")
                {
                    pdfDoc.LoadFromFile(path);
                    System.Text.StringBuilder stuPDFValue = new System.Text.StringBuilder();
                    // page is converted with Convert.ToInt32 and used as the index into the
                    // document's page collection. An out-of-range page throws into the catch.
                    stuPDFValue.Append(pdfDoc.Pages[Convert.ToInt32(page)].ExtractText());
                    
                    // The extracted text is not trimmed. In mode "1" it must equal ObjData
                    // exactly, including any line breaks the extractor produces; mode "2" needs
                    // only ObjData inside it.
                    res = compare(stuPDFValue.ToString(), ObjData.Trim());
                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
            if (res == false)
            {
                err = errs[2];
            }
            return res;
        }
        private bool compare(string stuData, string ansData)
        {
            bool res = false;
            // Mode "1" is exact equality and mode "2" is a plain substring test. Any other mode
            // returns false without logging.
            if (Compare == "1")
            {
                if (stuData.Equals(ansData))
                {
                    res = true;
                }
                else
                {

                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + stuData + "不等於" + ansData;
                    log.WriteLine(errMsg);
                    

                }
            }
            else if (Compare == "2")
            {
                res = stuData.Contains(ansData);
                if (res == false)
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + stuData + "不等於" + ansData;
                    log.WriteLine(errMsg);
                }               

            }
            return res;
            }

    }
}
