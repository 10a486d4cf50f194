/*
 * Tests the office-document scorer in two ways. One way runs RalnoVexProcessService.exe on a
 * generated file and an answer key, then reads its console output and log. The other drives
 * ExcelScore, WordScore and PPTScore in process and checks Score, EScore and OutputStr. Each
 * candidate file is built with the Open XML SDK, and each key comes from Key, which encodes
 * pipe-separated records. A record's fields include the question id, a weight and a compare mode,
 * with the target and expected value toward the end. The in-process helpers give every case its
 * own folder from NewDir, so cases share no files.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using RalnoVex;
using Xunit;
using D = DocumentFormat.OpenXml.Drawing;
using P = DocumentFormat.OpenXml.Presentation;
using S = DocumentFormat.OpenXml.Spreadsheet;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Enterprise.Tests
{
    public class RalnoVexTests
    {
        /// <summary>
        /// The files the out-of-process tests place side by side: the scoring executable plus the
        /// three libraries listed with it, passed to ProgramRunner.CopyOutput.
        /// </summary>
        private static readonly string[] Service = { "RalnoVexProcessService.exe", "RalnoVex.dll", "rsa.dll", "DocumentFormat.OpenXml.dll" };

        /// <summary>An answer key made through the encoder (mode 1) from plain records.</summary>
        private static string Key(string dir, params string[] records)
        {
            // Both key files have fixed names, so a second call in the same directory overwrites
            // the plain key.anw written by the first.
            string anw = Path.Combine(dir, "key.anw"), ans = Path.Combine(dir, "key.ans");
            // The header line "answer" comes first and the records follow in the order given; that
            // order matters, because weight-zero records are grouped with the scored record after
            // them.
            File.WriteAllLines(anw, new[] { "answer" }.Concat(records));
            // An exec_code of 1 is taken as a successful encode; any other value fails the test
            // here instead of in a later scoring assertion.
            Assert.Equal(1, new BELVIFEN_rsa.anw(1, anw, ans, "office").exec_code);
            return ans;
        }

        /// <summary>A workbook whose Sheet1 holds the texts in A1, B1, … as shared strings.</summary>
        private static string Xlsx(string dir, params string[] texts)
        {
            // The file name is fixed, so a second workbook made in the same directory replaces the
            // first.
            string file = Path.Combine(dir, "EX.xlsx");
            using (var doc = SpreadsheetDocument.Create(file, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook))
            {
                WorkbookPart book = doc.AddWorkbookPart();
                var row = new S.Row { RowIndex = 1 };
                var strings = new S.SharedStringTable();
                // Text i becomes shared string i, placed in column 'A'+i of row 1, and the cell's
                // value is that index into the shared string table.
                for (int i = 0; i < texts.Length; i++)
                {
                    strings.Append(new S.SharedStringItem(new S.Text(texts[i])));
                    row.Append(new S.Cell { CellReference = (char)('A' + i) + "1", DataType = S.CellValues.SharedString, CellValue = new S.CellValue(i.ToString()) });
                }
                // The shared string table hangs off the workbook part, where spreadsheet readers
                // look up the shared-string indexes stored in the cells.
                book.AddNewPart<SharedStringTablePart>().SharedStringTable = strings;
                WorksheetPart sheet = book.AddNewPart<WorksheetPart>();
                sheet.Worksheet = new S.Worksheet(new S.SheetData(row));
                // Sheet1 is tied to its worksheet part by relationship id, and the scoring records
                // address the sheet by this name.
                book.Workbook = new S.Workbook(new S.Sheets(new S.Sheet { Name = "Sheet1", SheetId = 1, Id = book.GetIdOfPart(sheet) }));
            }
            return file;
        }

        private static string NewDir()
        {
            // A GUID-named folder under the temp path per call keeps each case's key and document
            // apart.
            string dir = Path.Combine(Path.GetTempPath(), "ralnovex_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        private static ExcelScore ScoreExcel(string id, params string[] records)
        {
            return ScoreExcel(id, null, records);
        }

        /// <summary>Scores the Xlsx workbook after edit has changed its Sheet1.</summary>
        private static ExcelScore ScoreExcel(string id, Action<WorksheetPart> edit, params string[] records)
        {
            string dir = NewDir();
            // ExcelScore is handed this table as msg_dt, empty, with an int id column and two text
            // columns.
            var steps = new DataTable();
            steps.Columns.Add("id", typeof(int));
            steps.Columns.Add("項目");
            steps.Columns.Add("結果");
            // Every Excel case scores the same base sheet: A1 holds "Total 2019" and B1 holds
            // "12.5", both as shared strings, and no cell exists from C1 on.
            string file = Xlsx(dir, "Total 2019", "12.5");
            // The edit runs inside its own writable open, and disposing that document saves the
            // change before the scorer reads the file.
            if (edit != null)
                using (var doc = SpreadsheetDocument.Open(file, true))
                    edit(doc.WorkbookPart.WorksheetParts.First());
            // The key, the workbook and AppPath all point at the one temp folder.
            var excel = new ExcelScore { ScoreNum = id, SpreadsheetFile = file, AnsFile = Key(dir, records), AppPath = dir, msg_dt = steps };
            excel.ExecScore();
            return excel;
        }

        [Fact]
        public void Start_ScoresWord_ARightRecordGetsItsPointsAWrongOneItsMessage()
        {
            // The service runs from the directory CopyOutput returns, and the document, the key
            // and wolog.log all sit there.
            string dir = ProgramRunner.CopyOutput(Service);
            string docx = Path.Combine(dir, "WP.docx");
            // The page is wider than it is tall, Orient is landscape and the top margin is 1440,
            // so the orientation record passes and the 720 top-margin record fails.
            using (var doc = WordprocessingDocument.Create(docx, DocumentFormat.OpenXml.WordprocessingDocumentType.Document))
                doc.AddMainDocumentPart().Document = new W.Document(new W.Body(new W.SectionProperties(
                    new W.PageSize { Width = 16838, Height = 11906, Orient = W.PageOrientationValues.Landscape }, new W.PageMargin { Top = 1440 })));
            // Weights 5 and 3 make 8 possible points, of which only the first record's 5 are
            // earned.
            string ans = Key(dir, "1|WP101|5|1|0|pagesetup|landscape|orientation", "2|WP101|3|1|0|pagesetup|720|topmargin");

            // The arguments are the product name, the question number without its prefix, the
            // document and the encoded key; exit code 0 is expected even though one record fails.
            Assert.Equal(0, ProgramRunner.Run(out string output, dir, "RalnoVexProcessService.exe", "Word", "101", docx, ans));

            // The console gets one line per record in key order, then "score earned / possible".
            Assert.Contains("第WP101題:設定正確，得5分\r\n第WP101題:邊界設定錯誤\r\nscore 5 / 8", output);
            // The reason naming both values is read from wolog.log in the run directory.
            Assert.Contains("topmargin錯誤，因為1440不等於720", File.ReadAllText(Path.Combine(dir, "wolog.log")));
        }

        [Fact]
        public void Start_ScoresExcel_AndReportsAMissingCandidateFile()
        {
            string dir = ProgramRunner.CopyOutput(Service);
            // A single mode-1 record comparing A1's text with the value the workbook holds.
            string ans = Key(dir, "1|EX103|5|1|0|Sheet1|A1|cell|textvalue|Total 2019");

            Assert.Equal(0, ProgramRunner.Run(out string output, dir, "RalnoVexProcessService.exe", "Excel", "103", Xlsx(dir, "Total 2019"), ans));
            Assert.Contains("第EX103題:設定正確，得5分\r\nscore 5 / 5", output);

            // The same key with a candidate path that does not exist gives exit code 1 and a
            // message naming the file.
            Assert.Equal(1, ProgramRunner.Run(out output, dir, "RalnoVexProcessService.exe", "Excel", "103", Path.Combine(dir, "none.xlsx"), ans));
            Assert.Contains("none.xlsx is not found", output);
        }

        [Fact]
        public void Start_ScoresPowerPoint_ARightRecordGetsItsPointsAWrongOneItsMessage()
        {
            string dir = ProgramRunner.CopyOutput(Service);
            string pptx = Path.Combine(dir, "PP.pptx");
            using (var doc = PresentationDocument.Create(pptx, DocumentFormat.OpenXml.PresentationDocumentType.Presentation))
            {
                PresentationPart pres = doc.AddPresentationPart();
                SlidePart slide = pres.AddNewPart<SlidePart>();
                // One slide with a single shape whose text body holds the run Hello; no master or
                // layout is added.
                slide.Slide = new P.Slide(new P.CommonSlideData(new P.ShapeTree(new P.Shape(
                    new P.TextBody(new D.BodyProperties(), new D.Paragraph(new D.Run(new D.Text("Hello"))))))));
                // The slide is listed by relationship id; 256 is the lowest slide id the
                // PresentationML schema allows.
                pres.Presentation = new P.Presentation(new P.SlideIdList(new P.SlideId { Id = 256, RelationshipId = pres.GetIdOfPart(slide) }));
            }
            // The first record expects the text Hello, which the shape holds; the second expects
            // Bye and loses its 2 points, giving 5 / 7.
            string ans = Key(dir, "1|PP103|5|1|0|slide_text|innertext|Hello", "2|PP103|2|1|0|slide_text|innertext|Bye");

            Assert.Equal(0, ProgramRunner.Run(out string output, dir, "RalnoVexProcessService.exe", "PowerPoint", "103", pptx, ans));

            Assert.Contains("第PP103題:設定正確，得5分\r\n第PP103題:投影片設定錯誤\r\nscore 5 / 7", output);
        }

        [Fact]
        public void Scoring_CompareModes_1Equal_2ContainsAll_3WithinBuffer_4NotAll()
        {
            // Field 4 is the compare mode, with two records per mode, a right one and then a wrong
            // one. Mode 1 needs an exact match: "Total 2019" passes and "Total" fails. Mode 2
            // needs every ^ part in A1: Total^2019 passes and Total^2020 fails. Mode 3 allows the
            // last field as a buffer: B1's 12.5 is within 1 of 12 but 2.5 away from 10. Mode 4
            // passes when not all parts are present: Sum^2019 passes and Total^2019 fails.
            ExcelScore excel = ScoreExcel("103",
                "1|EX103|1|1|0|Sheet1|A1|cell|textvalue|Total 2019", "2|EX103|1|1|0|Sheet1|A1|cell|textvalue|Total",
                "3|EX103|1|2|0|Sheet1|A1|cell|textvalue|Total^2019", "4|EX103|1|2|0|Sheet1|A1|cell|textvalue|Total^2020",
                "5|EX103|1|3|0|Sheet1|B1|cell|textvalue|12|1", "6|EX103|1|3|0|Sheet1|B1|cell|textvalue|10|1",
                "7|EX103|1|4|0|Sheet1|A1|cell|textvalue|Sum^2019", "8|EX103|1|4|0|Sheet1|A1|cell|textvalue|Total^2019");

            // Every weight is 1, so the right-answer messages read 1, 2, 3 and 4, the total earned
            // after each right record; the trailing empty entry comes from the final line break.
            Assert.Equal(new[] { "設定正確，得1分", "儲存格內容錯誤", "設定正確，得2分", "儲存格內容錯誤", "設定正確，得3分", "儲存格內容錯誤", "設定正確，得4分", "儲存格內容錯誤", "" },
                excel.OutputStr.Split(new[] { "\r\n" }, StringSplitOptions.None).Select(l => l.Replace("第EX103題:", "")));
            // EScore sums every record's weight, right or wrong: 8 × 1.
            Assert.Equal(8, excel.EScore);
        }

        [Fact]
        public void Scoring_WeightZeroRecordsArePrerequisitesOfTheNextScoredOne()
        {
            // Records 1 and 3 have weight 0. Record 1 is wrong, so its group with record 2 yields
            // one error line and no points, even though record 2 on its own would match. Records 3
            // and 4 are both right, which gives 3 points.
            ExcelScore excel = ScoreExcel("103",
                "1|EX103|0|1|0|Sheet1|A1|cell|textvalue|Wrong", "2|EX103|5|1|0|Sheet1|A1|cell|textvalue|Total 2019",
                "3|EX103|0|1|0|Sheet1|A1|cell|textvalue|Total 2019", "4|EX103|3|1|0|Sheet1|A1|cell|textvalue|Total 2019");

            Assert.Equal(3, excel.Score);
            // The failed weight-5 record still counts toward EScore: 5 + 3 = 8.
            Assert.Equal(8, excel.EScore);
            // Two groups give two lines, and the right weight-zero record 3 adds no line of its
            // own.
            Assert.Equal("第EX103題:儲存格內容錯誤\r\n第EX103題:設定正確，得3分\r\n", excel.OutputStr);
        }

        [Fact]
        public void Scoring_AnUnknownQuestionIdScoresNothing()
        {
            // The only record is for EX999; nothing is earned, yet its weight of 5 still counts
            // toward EScore.
            ExcelScore excel = ScoreExcel("999", "1|EX999|5|1|0|Sheet1|A1|cell|textvalue|Total 2019");

            Assert.Equal(0, excel.Score);
            Assert.Equal(5, excel.EScore);
        }

        /// <summary>
        /// Each case pairs a question id with one weight-5 record against the base sheet, and the
        /// same record text is repeated under several ids, each of which has to accept it.
        /// </summary>
        [Theory]
        [InlineData("401", "1|EX401|5|1|0|Sheet1|A1|cell|text|Total 2019")]                  // shared-string text
        [InlineData("302", "1|EX302|5|2|0|Sheet1|A1|cell|textvalue|Total")]                   // mode 2 contains
        [InlineData("204", "1|EX204|5|2|0|Sheet1|A1,B1|cell|textvalue|Total^2019,12.5")]      // mode 2, each cell its own value
        [InlineData("205", "1|EX205|5|2|0|Sheet1|A1,B1|cell|textvalue|Total^2019,12.5")]
        [InlineData("504", "1|EX504|5|2|0|Sheet1|A1,B1|cell|textvalue|Total^2019,12.5")]
        [InlineData("402", "1|EX402|5|2|0|Sheet1|A1,B1|cell|text|0,1")]
        [InlineData("405", "1|EX405|5|2|0|Sheet1|A1,B1|cell|text|0,1")]
        [InlineData("202", "1|EX202|5|1|0|Sheet1||sheetprotect|sheet|False")]                 // no sheet protection
        [InlineData("203", "1|EX203|5|1|0|Sheet1||sheetprotect|sheet|False")]
        public void Scoring_ARightAnswerGetsItsPoints(string id, string record)
        {
            Assert.Equal(5, ScoreExcel(id, record).Score);
        }

        [Theory]
        [InlineData("102")]
        [InlineData("103")]
        [InlineData("105")]
        public void Scoring_TheExpectedMergedRangeIsFoundAmongSeveral(string id)
        {
            // Two merged ranges exist and the record names the second, so the expected range has
            // to be found past the first entry.
            ExcelScore excel = ScoreExcel(id, ws => ws.Worksheet.Append(new S.MergeCells(new S.MergeCell { Reference = "A1:B1" }, new S.MergeCell { Reference = "C1:D1" })),
                "1|EX" + id + "|5|1|0|Sheet1|A1|cell_merge|reference|C1:D1");

            Assert.Equal(5, excel.Score);
        }

        [Theory]
        [InlineData("101")]
        [InlineData("103")]
        public void Scoring_ASingleColumnWidthIsChecked(string id)
        {
            // Columns must come before SheetData in a worksheet, hence index 0. Column 2 is 20
            // wide, so the mode-3 record for 20 with buffer 0.5 earns 5, while the one for 30 is
            // 10 off and earns nothing.
            ExcelScore excel = ScoreExcel(id, ws => ws.Worksheet.InsertAt(new S.Columns(new S.Column { Min = 2, Max = 2, Width = 20, CustomWidth = true }), 0),
                "1|EX" + id + "|5|3|0|Sheet1|2|column|columnwidth|20|0.5", "2|EX" + id + "|3|3|0|Sheet1|2|column|columnwidth|30|0.5");

            Assert.Equal(5, excel.Score);
        }

        [Fact]
        public void Scoring_ACellCommentOnASheetWithoutAChartIsScored()
        {
            // The comments part hangs off the worksheet part with no drawing or chart part beside
            // it, and the comment on A1 reads Check.
            ExcelScore excel = ScoreExcel("304", ws => ws.AddNewPart<WorksheetCommentsPart>().Comments = new S.Comments(new S.Authors(new S.Author("A")),
                new S.CommentList(new S.Comment(new S.CommentText(new S.Text("Check"))) { Reference = "A1", AuthorId = 0 })),
                "1|EX304|5|1|0|Sheet1|A1|cell_comment|text|Check");

            Assert.Equal(5, excel.Score);
        }

        [Fact]
        public void Scoring_AHeaderTextWithSpacesIsScored()
        {
            // The odd header keeps its &C code and the space inside the text, and the record
            // expects that exact string.
            ExcelScore excel = ScoreExcel("605", ws => ws.Worksheet.Append(new S.HeaderFooter(new S.OddHeader("&CSales Report"))),
                "1|EX605|5|1|0|Sheet1||pagesetup_oddheader|text|&CSales Report");

            Assert.Equal(5, excel.Score);
        }

        [Fact]
        public void Scoring_AFormulaRangeWithAnEmptyCellIsWrong()
        {
            // Every existing cell gets SUM(X1), but the record's range A1:C1 includes C1, which
            // the base sheet never creates, so the record scores 0.
            ExcelScore excel = ScoreExcel("402", ws => { foreach (S.Cell c in ws.Worksheet.Descendants<S.Cell>()) c.CellFormula = new S.CellFormula("SUM(X1)"); },
                "1|EX402|5|1|0|Sheet1|A1:C1|cell_formula|innertext|SUM(X1)");

            Assert.Equal(0, excel.Score);
        }

        /// <summary>A portrait page without the orientation attribute, a 3-column table of unequal widths whose first row has
        /// no row properties and whose first cell is shaded FFFF00, and a style "Note" shaded FFFF00.</summary>
        private static string Docx(string dir)
        {
            string file = Path.Combine(dir, "WP.docx");
            using (var doc = WordprocessingDocument.Create(file, DocumentFormat.OpenXml.WordprocessingDocumentType.Document))
            {
                MainDocumentPart main = doc.AddMainDocumentPart();
                // A character style with Clear shading filled FFFF00, which the style_name_shading
                // record finds through its name Note.
                main.AddNewPart<StyleDefinitionsPart>().Styles = new W.Styles(new W.Style(new W.StyleName { Val = "Note" },
                    new W.StyleRunProperties(new W.Shading { Val = W.ShadingPatternValues.Clear, Fill = "FFFF00" })) { Type = W.StyleValues.Character, StyleId = "Note" });
                // Grid widths 1000, 2000 and 3000 differ, as table_colwd's [not equal] expects.
                // The row has no TableRowProperties, matching table_header's [null]. Cell 0,0
                // carries the FFFF00 fill. The page size is 11906 by 16838, taller than wide, with
                // no Orient attribute.
                main.Document = new W.Document(new W.Body(new W.Table(new W.TableProperties(),
                        new W.TableGrid(new W.GridColumn { Width = "1000" }, new W.GridColumn { Width = "2000" }, new W.GridColumn { Width = "3000" }),
                        new W.TableRow(new W.TableCell(new W.TableCellProperties(new W.Shading { Val = W.ShadingPatternValues.Clear, Fill = "FFFF00" }), new W.Paragraph()))),
                    new W.SectionProperties(new W.PageSize { Width = 11906, Height = 16838 })));
            }
            return file;
        }

        [Theory]
        [InlineData("101", "1|WP101|5|1|0|pagesetup|portrait|orientation")]
        [InlineData("104", "1|WP104|5|1|0|pagesetup_pagesize|Portrait|orient")]
        [InlineData("704", "1|WP704|5|1|0|pagesetup|Portrait|orient")]
        [InlineData("405", "1|WP405|5|1|Note|style_name_shading|FFFF00|color")]
        [InlineData("502", "1|WP502|5|1|0|table_header|[null]|header")]
        [InlineData("503", "1|WP503|5|1|0|table_colwd|[not equal]|width")]
        [InlineData("505", "1|WP505|5|1|0,0|table_cell_shading|FFFF00|fill")]
        public void Scoring_Word_ARightDocumentGetsThePoints(string id, string record)
        {
            string dir = NewDir();
            // Word scoring reads SDocxFile and its folder SDocxPath; the document, the key and
            // AppPath share one temp folder.
            var word = new WordScore { ScoreNum = id, SDocxFile = Docx(dir), SDocxPath = dir, AnsFile = Key(dir, record), AppPath = dir };
            word.ExecScore();

            Assert.Equal(5, word.Score);
        }

        /// <summary>Slide 1 has a background, a picture and a picture bullet, and the master a background picture,
        /// all the image bytes 1, 2, 3 (base64 AQID); the master's title style has no alignment.</summary>
        private static string Pptx(string dir)
        {
            string file = Path.Combine(dir, "PP.pptx");
            using (var doc = PresentationDocument.Create(file, DocumentFormat.OpenXml.PresentationDocumentType.Presentation))
            {
                PresentationPart pres = doc.AddPresentationPart();
                SlidePart slide = pres.AddNewPart<SlidePart>();
                ImagePart image = slide.AddImagePart(ImagePartType.Png);
                image.FeedData(new MemoryStream(new byte[] { 1, 2, 3 }));
                // One relationship id serves both the picture's blip and the paragraph's picture
                // bullet.
                string id = slide.GetIdOfPart(image);
                slide.Slide = new P.Slide(new P.CommonSlideData(new P.Background(new P.BackgroundProperties()), new P.ShapeTree(
                    new P.Picture(new P.BlipFill(new D.Blip { Embed = id })),
                    new P.Shape(new P.NonVisualShapeProperties(new P.NonVisualDrawingProperties { Id = 2, Name = "內容版面配置區" }),
                        new P.TextBody(new D.BodyProperties(), new D.Paragraph(new D.ParagraphProperties(new D.PictureBullet(new D.Blip { Embed = id }))))))));
                // The master gets its own image part, with its own relationship id, for the
                // background picture; no layout links it to the slide.
                SlideMasterPart master = pres.AddNewPart<SlideMasterPart>();
                ImagePart masterImage = master.AddImagePart(ImagePartType.Png);
                masterImage.FeedData(new MemoryStream(new byte[] { 1, 2, 3 }));
                master.SlideMaster = new P.SlideMaster(new P.CommonSlideData(new P.Background(new P.BackgroundProperties(
                    new D.BlipFill(new D.Blip { Embed = master.GetIdOfPart(masterImage) }))), new P.ShapeTree()),
                    new P.TextStyles(new P.TitleStyle(new D.Level1ParagraphProperties())));
                pres.Presentation = new P.Presentation(new P.SlideIdList(new P.SlideId { Id = 256, RelationshipId = pres.GetIdOfPart(slide) }));
            }
            return file;
        }

        private static PPTScore ScorePowerPoint(string id, string record)
        {
            string dir = NewDir();
            // Same layout as the Word helper: the document, its folder, the key and AppPath all in
            // one temp folder.
            var ppt = new PPTScore { ScoreNum = id, SPptxFile = Pptx(dir), SPptxPath = dir, AnsFile = Key(dir, record), AppPath = dir };
            ppt.ExecScore();
            return ppt;
        }

        [Theory]
        [InlineData("101", "1|PP101|5|1|0|background_fill_jpg|jpg|AQID")]
        [InlineData("104", "1|PP104|5|1|-1|slidemaster_bg|innertext|AQID")]
        [InlineData("204", "1|PP204|5|1|0|body_pbullet_p0|innertext|AQID")]
        [InlineData("304", "1|PP304|5|1|0|picture_em|innertext|AQID")]
        public void Scoring_PowerPoint_ThePictureIsReadWhole(string id, string record)
        {
            // Each record's expected value is the base64 of the full image bytes, so only a
            // picture read to its end matches.
            Assert.Equal(5, ScorePowerPoint(id, record).Score);
        }

        [Fact]
        public void Scoring_PowerPoint_ATitleStyleWithoutAlignmentIsScoredWrongNotACrash()
        {
            // The title style's Level1ParagraphProperties carries no alignment attribute, and the
            // alignment record must yield the master error line instead of an exception.
            Assert.Equal("第PP202題:母片設定錯誤\r\n", ScorePowerPoint("202", "1|PP202|5|1|0|textbox_byname|alignment|Center").OutputStr);
        }
    }
}
