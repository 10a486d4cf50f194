/*
 * Checks page size, margins and page background of a Word document, one expected value per call.
 * Score parses encodeStr into the shared fields, then routes by ObjType and PropertyName to the
 * margin, size or background reader. Each reader turns the element's value into a string and
 * passes it to compare. On a mismatch the reader sets err to its category entry; on any exception
 * it logs a null-value message and sets err to the last entry instead. encodeStr and log must be
 * set before Score is called.
 */
using System;
using System.IO;
using DocumentFormat.OpenXml.Packaging;

namespace RalnoVex.word
{
    class PageBackgroundScorer
    {
        WordprocessingDocument Stu_doc;
        String Compare = "", ObjType = "", ObjData = "", PropertyName = "", objIndex = "", lineNum = "";

        public String encodeStr = "", errMsg = "", err = "";
        string[] errs = { "紙張大小設定錯誤", "邊界設定錯誤", "頁面背景設定錯誤", "找不到物件屬性" };
        public StreamWriter log;
        string topic="第WP105題:";
        public PageBackgroundScorer(WordprocessingDocument s)
        {
            Stu_doc = s;
        }

        public Boolean Score()
        {
            // Fields are read by position: 0 line label, 3 compare mode, 4 index, 5 type, 6
            // expected value, 7 property. With fewer than eight fields, the indexing throws out of
            // Score itself.
            string[] sp = encodeStr.Split('|');
            lineNum = sp[0].Trim() + ".";
            Compare = sp[3].Trim();
            objIndex = sp[4].Trim();
            ObjType = sp[5].Trim();
            ObjData = sp[6].Trim();
            PropertyName = sp[7].Trim();
            Boolean isTrue = false;

            err = "";
            // ObjType is matched case-sensitively here, so "PageSetup" selects no branch and
            // returns false with err empty.
            if (ObjType == "pagesetup")
            {
                // Any property name containing "margin", such as "topmargin", goes to the margin
                // check; all other names are treated as page-size properties.
                if (PropertyName.ToLower().Trim().IndexOf("margin") > -1)
                    isTrue = chkpagesetup_margin();
                else
                    isTrue = chkpagesetup();

            }
            else if (ObjType == "background")
            {
                isTrue = chkbackground();
            }

            return isTrue;

        }

        private bool chkbackground()
        {
            Boolean isTrue = false;
            try
            {
                DocumentFormat.OpenXml.Wordprocessing.DocumentBackground bkgd = Stu_doc.MainDocumentPart.Document.DocumentBackground;
                String data = "";
                // A PropertyName other than title or type leaves data empty, which matches only an
                // empty ObjData.
                if (PropertyName.ToLower().Trim() == "title")
                {

                    // A missing link anywhere in the Background, Fill or Title chain throws and is
                    // reported by the catch as a missing property.
                    data = bkgd.Background.Fill.Title.Value.ToString();
                }
                else if (PropertyName.ToLower().Trim() == "type")
                {

                    data = bkgd.Background.Fill.Type.Value.ToString();
                }
                isTrue = compare(data, ObjData);
                if (!isTrue) { err = errs[2]; }
            }
            catch
            {
                // The early return skips the category assignment, so a failed lookup leaves err at
                // the last entry rather than the background entry.
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
            return isTrue;
        }

        private bool chkpagesetup()
        {
            Boolean isTrue = false;
            try
            {
                DocumentFormat.OpenXml.Wordprocessing.PageSize pgsize =
                Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.SectionProperties>().GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.PageSize>();

                String data = "";
                switch (PropertyName.Trim().ToLower())
                {
                    case "pagewidth":
                        // Width and Height are stored in twentieths of a point, as
                        // WordprocessingML defines page size, so ObjData must be a plain integer
                        // in those units.
                        data = pgsize.Width.Value.ToString();
                        break;
                    case "pageheight":
                        data = pgsize.Height.Value.ToString();
                        break;
                }

                isTrue = compare(data, ObjData);
                if (!isTrue) { err = errs[0]; }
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


        private Boolean chkpagesetup_margin()
        {
            Boolean isTrue = false;
            try
            {
                String data = "";
                // Only a SectionProperties that is a direct child of the body is read. Section
                // properties stored inside paragraph properties are not looked at.
                DocumentFormat.OpenXml.Wordprocessing.PageMargin pm =
                Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.SectionProperties>().GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.PageMargin>();

                switch (PropertyName.Trim().ToLower())
                {
                    case "topmargin":
                        // Top and Bottom are signed values in the SDK while Left and Right are
                        // unsigned, but all print as plain integers; for example, a 1440 twip
                        // margin gives "1440".
                        data = pm.Top.Value.ToString();
                        break;
                    case "bottommargin":
                        data = pm.Bottom.Value.ToString();
                        break;
                    case "leftmargin":
                        data = pm.Left.Value.ToString();
                        break;
                    case "rightmargin":
                        data = pm.Right.Value.ToString();
                        break;
                }

                isTrue = compare(data, ObjData);
                if (!isTrue) { err = errs[1]; }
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
                // == on strings is an ordinal, case-sensitive equality, so "1440" and "1440.0"
                // count as different.
                if (s == a) 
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
