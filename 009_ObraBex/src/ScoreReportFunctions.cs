/*
 * Renders a score report by reading an .rdlc XML template with LINQ to XML and drawing it onto a
 * single PDF page with PdfSharp. Every Textbox and Image element in the template is placed at its
 * own offset plus the offsets of its containers. Images are loaded from the file path their
 * expression yields. Textbox values are joined into paragraphs and drawn with the font size and
 * weight found in the template. Expressions refer to ScoreReport properties by name through
 * reflection. PrintOut builds the PDF in the temp folder and hands it to the lp command.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;

using ObraBex.Model;
using PdfSharp.Drawing;
using PdfSharp.Drawing.Layout;
using PdfSharp.Fonts;
using PdfSharp.Pdf;

namespace ObraBex
{
    /// <summary>
    /// 成績單輸出：依 .rdlc 範本的文字方塊(Textbox)與圖片(Image)位置，填入 ScoreReport 的欄位
    /// (=Parameters!欄位.Value 或 =Fields!欄位.Value)，輸出成 PDF 或送到預設印表機。
    /// </summary>
    public class ScoreReportFunctions
    {
        /// <summary>
        /// 成績單輸出成 PDF
        /// </summary>
        public static void ToPDF(ScoreReport report, string sTemplate, string sPDFFile)
        {
            // PdfSharp needs a font resolver before any XFont is created; it is set once per
            // process and reused for later reports.
            if (GlobalFontSettings.FontResolver == null)
                GlobalFontSettings.FontResolver = new FileFontResolver();

            XElement root = XDocument.Load(sTemplate).Root;
            PdfDocument pdf = new PdfDocument();
            PdfPage page = pdf.AddPage();
            // The defaults of 595 x 842 points are A4, used when the template gives no PageWidth
            // or PageHeight.
            page.Width = XUnit.FromPoint(GetSize(root, "PageWidth", 595));
            page.Height = XUnit.FromPoint(GetSize(root, "PageHeight", 842));

            using (XGraphics gfx = XGraphics.FromPdfPage(page))
            {
                // Descendants finds items at any depth, inside rectangles and tables too. Elements
                // are matched by LocalName, so the template's XML namespace does not matter.
                foreach (XElement item in root.Descendants().Where(x => x.Name.LocalName == "Textbox" || x.Name.LocalName == "Image"))
                {
                    XRect rect = new XRect(GetOffset(item, "Left"), GetOffset(item, "Top"), GetSize(item, "Width", 0), GetSize(item, "Height", 0));
                    if (item.Name.LocalName == "Image")
                    {
                        string sFile = Evaluate(report, Child(item, "Value")?.Value).Replace("file:///", "");
                        if (sFile != "" && File.Exists(sFile))
                            using (XImage image = XImage.FromFile(sFile))
                                gfx.DrawImage(image, rect);
                        continue;
                    }

                    StringBuilder text = new StringBuilder();
                    foreach (XElement value in item.Descendants().Where(x => x.Name.LocalName == "Value"))
                    {
                        // A Value whose parent TextRun is the first child of its own parent starts
                        // a new paragraph. A line break is added before it unless it is the first
                        // text in the box.
                        if (text.Length > 0 && value.Parent.Name.LocalName == "TextRun" && value.Parent.ElementsBeforeSelf().Any() == false)
                            text.Append("\n");  //新段落
                        text.Append(Evaluate(report, value.Value));
                    }
                    // The style is the parent of the first FontSize element. When there is none,
                    // style is null, Child returns null, and the font falls back to regular Arial
                    // at 10 points.
                    XElement style = item.Descendants().FirstOrDefault(x => x.Name.LocalName == "FontSize")?.Parent;
                    bool bBold = (style != null && (Child(style, "FontWeight")?.Value ?? "").StartsWith("Bold"));
                    // Template font names are resolved by FileFontResolver, which maps every
                    // family to one font file.
                    XFont font = new XFont(Child(style, "FontFamily")?.Value ?? "Arial", GetSize(style, "FontSize", 10), bBold ? XFontStyleEx.Bold : XFontStyleEx.Regular);
                    // XTextFormatter wraps the text inside rect and breaks lines at the inserted
                    // newlines.
                    new XTextFormatter(gfx).DrawString(text.ToString(), font, XBrushes.Black, rect);
                }
            }
            pdf.Save(sPDFFile);
        }

        /// <summary>
        /// 成績單送到本機預設印表機(CUPS 的 lp 命令)
        /// </summary>
        public static void PrintOut(ScoreReport report, string sTemplate)
        {
            // The temp PDF name joins the template name and the ExamineeID, for example
            // ScoreA_123.pdf, so reports for different examinees do not overwrite each other.
            string sPDFFile = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(sTemplate) + "_" + report.ExamineeID + ".pdf");
            ToPDF(report, sTemplate, sPDFFile);

            using (Process lp = Process.Start(new ProcessStartInfo("lp", "\"" + sPDFFile + "\"") { UseShellExecute = false }))
            {
                lp.WaitForExit();
                // A non-zero lp exit code is raised as an exception naming the file; the PDF stays
                // in the temp folder either way.
                if (lp.ExitCode != 0)
                    throw new Exception("lp " + sPDFFile + " : exit code " + lp.ExitCode.ToString());
            }
        }

        /// <summary>
        /// 計算運算式：="文字" &amp; Parameters!欄位.Value &amp; Fields!欄位.Value，非 = 開頭即為文字本身
        /// </summary>
        private static string Evaluate(ScoreReport report, string sExpression)
        {
            if (sExpression == null) return "";
            // Text without a leading '=' is a literal and is returned as it is.
            if (!sExpression.StartsWith("=")) return sExpression;

            StringBuilder sRet = new StringBuilder();
            // The pattern matches either a quoted literal, where "" stands for one quote mark, or
            // a Parameters! or Fields! reference. Anything else, such as the & operators, is
            // skipped. For example, ="Name: " & Fields!Name.Value gives "Name: " followed by
            // report.Name.
            foreach (Match m in Regex.Matches(sExpression, "\"((?:[^\"]|\"\")*)\"|(?:Parameters|Fields)!(\\w+)\\.Value"))
            {
                if (m.Groups[1].Success)
                    sRet.Append(m.Groups[1].Value.Replace("\"\"", "\""));
                else
                    sRet.Append(typeof(ScoreReport).GetProperty(m.Groups[2].Value)?.GetValue(report) ?? "");
            }
            return sRet.ToString();
        }

        private static XElement Child(XElement parent, string sName)
        {
            // A null parent gives null, which lets callers chain through missing elements.
            return parent?.Elements().FirstOrDefault(x => x.Name.LocalName == sName);
        }

        /// <summary>
        /// 項目位置(點)：加上所在容器(Rectangle 等)的位置
        /// </summary>
        private static double GetOffset(XElement item, string sName)
        {
            double nRet = 0;
            // Walks up through every ancestor to the root and adds each one's Left or Top;
            // elements without one add 0. A textbox at Top 1cm inside a rectangle at Top 2cm lands
            // at 3cm, about 85 points.
            for (XElement x = item; x != null; x = x.Parent)
                nRet += GetSize(x, sName, 0);
            return nRet;
        }

        /// <summary>
        /// 長度(cm/mm/in/pt)換算成點
        /// </summary>
        private static double GetSize(XElement parent, string sName, double nDefault)
        {
            // Only a plain number followed by cm, mm, in or pt matches; any other unit or a
            // missing element gives nDefault.
            Match m = Regex.Match(Child(parent, sName)?.Value ?? "", @"^\s*([\d.]+)\s*(cm|mm|in|pt)\s*$");
            if (!m.Success) return nDefault;
            // The number is parsed with the invariant culture, so "2.5cm" reads the same whatever
            // the machine's decimal separator is.
            double n = double.Parse(m.Groups[1].Value, CultureInfo.InvariantCulture);
            switch (m.Groups[2].Value)
            {
                // One inch is 2.54 cm and 72 points, so 2.54cm gives 72 points and 1cm about
                // 28.35.
                case "cm": return n * 72 / 2.54;
                case "mm": return n * 72 / 25.4;
                case "in": return n * 72;
                default: return n;
            }
        }

        /// <summary>
        /// 字型：範本的字型名稱一律以本機第一個找到的字型檔輸出
        /// </summary>
        private class FileFontResolver : IFontResolver
        {
            private static readonly string[] FontFiles = {
                "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf",
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "arial.ttf") };

            public FontResolverInfo ResolveTypeface(string familyName, bool isBold, bool isItalic)
            {
                // Every family maps to the same face name. isBold and isItalic go in as the
                // simulate-bold and simulate-italic flags, so styles are simulated from the one
                // font file.
                return new FontResolverInfo("ScoreReportFont", isBold, isItalic);
            }

            public byte[] GetFont(string faceName)
            {
                // The first existing file wins: the Linux DejaVu path, then arial.ttf in the
                // system Fonts folder. If neither exists, drawing text fails with an exception.
                string sFile = FontFiles.FirstOrDefault(File.Exists);
                if (sFile == null) throw new Exception("No font file : " + string.Join(", ", FontFiles));
                return File.ReadAllBytes(sFile);
            }
        }
    }
}
