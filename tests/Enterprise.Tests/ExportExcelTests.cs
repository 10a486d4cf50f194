/*
 * Writes a two-row DataTable into one temporary .xlsx through clsExportExcel twice, once plain and
 * once with row marking, and then reopens the file with NPOI to check both sheets. Both calls
 * share the one path, so the test relies on the second call adding to the workbook the first call
 * wrote. The second test saves a one-sheet NPOI template, runs ExportManualScoreReport from it
 * into a new file and reads the examinee cells back.
 */
using System.Data;
using System.IO;
using System.Linq;
using MileVik;
using NPOI.XSSF.UserModel;
using Xunit;

namespace Enterprise.Tests
{
    /// <summary>MileVik.clsExportExcel (007): each call adds one sheet to the workbook, as frmReport calls it once per sheet.</summary>
    public class ExportExcelTests
    {
        [Fact]
        public void EachCall_AddsASheet_WithCleanedNameOf31Characters_AndMarksTheKeyRows()
        {
            string file = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".xlsx");
            var dt = new DataTable();
            dt.Columns.Add("Name");
            dt.Columns.Add("Absent");
            dt.Rows.Add("Amy", "Present");
            dt.Rows.Add("Bob", "Absent");

            var export = new clsExportExcel();
            // The sheet name has square brackets, and sheet 0 is expected without them while the
            // spaces and the tilde stay.
            Assert.True(export.ExportExcelFile(dt, file, "Room 1 [0900~1000]"));
            // Removing ':' and '/' gives "Accounting Level C Computerised accounting". Cutting
            // that to Excel's 31-character limit gives the expected "Accounting Level C
            // Computerised".
            Assert.True(export.ExportExcelFileByMemoColor(dt, file, "Accounting: Level C/ Computerised accounting", "Absent", "Absent"));

            var wb = new XSSFWorkbook(file);
            Assert.Equal(2, wb.NumberOfSheets);
            Assert.Equal("Room 1 0900~1000", wb.GetSheetName(0));
            Assert.Equal("Accounting Level C Computerised", wb.GetSheetName(1));
            var sheet = wb.GetSheetAt(1);
            // LastRowNum is zero-based, so 2 means the header row plus the two data rows.
            Assert.Equal(2, sheet.LastRowNum);
            Assert.Equal("Absent", sheet.GetRow(0).GetCell(1).StringCellValue);
            Assert.Equal("Bob", sheet.GetRow(2).GetCell(0).StringCellValue);
            // The Present row and the Absent row must differ in font colour, because the Absent
            // row matches the marking column and value passed above.
            Assert.NotEqual(sheet.GetRow(1).GetCell(0).CellStyle.GetFont(wb).Color, sheet.GetRow(2).GetCell(0).CellStyle.GetFont(wb).Color);
        }

        [Fact]
        public void ManualScoreReport_WritesEachExamineeFromRow7_PastTheTemplatesRows()
        {
            string template = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".xlsx"), file = template + ".out.xlsx";
            var book = new XSSFWorkbook();
            // The template holds only row index 6 (the seventh row), so the second examinee lands
            // on a row the template lacks.
            book.CreateSheet("P01-1").CreateRow(6).CreateCell(0);
            using (var fs = File.Create(template))
                book.Write(fs);
            var examinees = new[] { "01", "02" }.Select(s => new CalreNia.ExcelFunctions.typeTempExamimee { SeatNo = s, PersonalID = "A" + s }).OrderBy(x => x.SeatNo);
            CalreNia.ExcelFunctions.ExportManualScoreReport(template, file, "P01-1", examinees);

            var sheet = new XSSFWorkbook(file).GetSheet("P01-1");
            // Reads columns 0 and 1 of row indexes 6 and 7 row by row, giving the seat number and
            // then the ID for each examinee in seat order.
            Assert.Equal(new[] { "01", "A01", "02", "A02" }, new[] { 6, 7 }.SelectMany(r => new[] { 0, 1 }.Select(c => sheet.GetRow(r).GetCell(c).StringCellValue)));
        }
    }
}
