/*
 * Checks paper size and page border settings of a Word document. Score parses the pipe-delimited
 * encodeStr into instance fields, then sends plain page-setup types to chkpagesetup and border
 * types to chkpageborder. Both read from the body's first SectionProperties and compare the
 * value's string form to ObjData. chkpageborder picks the border side from the ObjType suffix and
 * the attribute from PropertyName, and it records the error category before comparing. Failures
 * are written to log and described in errMsg and err, which the caller reads after Score returns.
 */
using System;
using System.IO;
using DocumentFormat.OpenXml.Packaging;

namespace RalnoVex.word
{
    class PageBorderScorer
    {
        WordprocessingDocument Stu_doc;
        String Compare = "", ObjType = "", ObjData = "", PropertyName = "", objIndex = "", lineNum = "";

        public String encodeStr = "", errMsg = "", err = ""; string[] errs = { "紙張大小設定錯誤", "頁框設定錯誤", "頁框與頁緣距離錯誤", "找不到物件屬性" };
        public StreamWriter log;
        string topic = "第WP103題:";
        public PageBorderScorer(WordprocessingDocument s)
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
            // ObjType is lowercased here, so unlike the background scorer this one accepts
            // "PageSetup".
            if (ObjType.ToLower() == "pagesetup")
            {
                isTrue = chkpagesetup();
            }
            else if (ObjType.ToLower().StartsWith("pagesetup_pageborder"))
            {
                isTrue = chkpageborder();
            }
            return isTrue;
        }

        private bool chkpageborder()
        {
            Boolean isTrue = false;
            try
            {
                // A section without a PageBorders element leaves pageBorder null, and the first
                // member access then throws into the catch.
                DocumentFormat.OpenXml.Wordprocessing.PageBorders pageBorder =
                   Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.SectionProperties>().GetFirstChild<DocumentFormat.OpenXml.Wordprocessing.PageBorders>();

                string data = "";
                switch (ObjType.ToLower())
                {
                    case "pagesetup_pageborder":
                        // OffsetFrom says whether border spacing is measured from the text or from
                        // the page edge, so its mismatch is filed under the distance entry.
                        data = pageBorder.OffsetFrom.Value.ToString();
                        err = errs[2];
                        break;
                    case "pagesetup_pageborder_left":
                        // err is set before the value is read so that a mismatch keeps this
                        // category. A match at the end clears it, and the catch overwrites it.
                        err = errs[1];
                        switch (PropertyName.ToLower().Trim())
                        {
                            // Space is the gap between the border and the text or page edge,
                            // measured in points, so its mismatch uses the distance entry instead
                            // of the general border entry.
                            case "space":
                                err = errs[2];
                                data = pageBorder.LeftBorder.Space.Value.ToString();
                                break;
                            // Size is in eighths of a point; for example, 12 means a 1.5 point
                            // line.
                            case "size":
                                data = pageBorder.LeftBorder.Size.Value.ToString();
                                break;
                            // Color is the hex string or "auto" as written in the file, and it is
                            // compared as is, so letter case must match ObjData.
                            case "color":
                                data = pageBorder.LeftBorder.Color.Value.ToString();
                                break;
                            // Val is the border style, and its ToString gives the SDK's name for
                            // that style value.
                            case "val":
                                data = pageBorder.LeftBorder.Val.Value.ToString();
                                break;
                        }
                        break;
                    case "pagesetup_pageborder_right":
                        err = errs[1];
                        switch (PropertyName.ToLower().Trim())
                        {
                            case "space":
                                err = errs[2];
                                data = pageBorder.RightBorder.Space.Value.ToString();
                                break;
                            case "size":
                                data = pageBorder.RightBorder.Size.Value.ToString();
                                break;
                            case "color":
                                data = pageBorder.RightBorder.Color.Value.ToString();
                                break;
                            case "val":
                                data = pageBorder.RightBorder.Val.Value.ToString();
                                break;
                        }
                        break;
                    case "pagesetup_pageborder_top":
                        err = errs[1];
                        switch (PropertyName.ToLower().Trim())
                        {
                            case "space":
                                err=errs[2];
                                data = pageBorder.TopBorder.Space.Value.ToString();
                                break;
                            case "size":
                                data = pageBorder.TopBorder.Size.Value.ToString();
                                break;
                            case "color":
                                data = pageBorder.TopBorder.Color.Value.ToString();
                                break;
                            case "val":
                                data = pageBorder.TopBorder.Val.Value.ToString();
                                break;
                        }
                        break;
                    case "pagesetup_pageborder_bottom":
                        err = errs[1];
                        switch (PropertyName.ToLower().Trim())
                        {
                            case "space":
                                err = errs[2];
                                data = pageBorder.BottomBorder.Space.Value.ToString();
                                break;
                            case "size":
                                data = pageBorder.BottomBorder.Size.Value.ToString();
                                break;
                            case "color":
                                data = pageBorder.BottomBorder.Color.Value.ToString();
                                break;
                            case "val":
                                data = pageBorder.BottomBorder.Val.Value.ToString();
                                break;
                        }
                        break;
                }


                // If ObjType matched no case, data is empty, and a false result leaves err empty
                // as Score set it.
                isTrue = compare(data.Trim(), ObjData.Trim());
                if (isTrue == true) { err = ""; }
            }
            catch
            {
                // Any exception, including a missing border side or attribute, ends here. err is
                // set to the last entry and the method returns before the match check.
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
                switch (PropertyName.ToLower().Trim())
                {
                    case "papersize":
                        // papersize reads the numeric Code attribute, while pagewidth and
                        // pageheight read sizes in twentieths of a point.
                        data = pgsize.Code.Value.ToString();
                        break;
                    case "pagewidth":
                        data = pgsize.Width.Value.ToString();
                        break;
                    case "pageheight":
                        data = pgsize.Height.Value.ToString();
                        break;
                }
                isTrue = compare(data.Trim(), ObjData.Trim());
                // Only a false result sets the paper-size entry; a pass leaves err as Score
                // cleared it.
                if (isTrue == false) { err = errs[0]; }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length-1];
                log.WriteLine(errMsg);
                return false;
            }
            return isTrue;
        }
        private Boolean compare(String s, String a)
        {
            Boolean b = false;
            // With a Compare mode other than "1", every check returns false and nothing is logged.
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
