/*
 * Builds a manual scoring spreadsheet from an .xlsx template with NPOI. GenerateFile copies the
 * template's first sheet into the target workbook, creating the workbook if the file is absent,
 * and saves it. ExportManualScoreReport then reopens that file, finds the sheet by
 * case-insensitive name, fills seat numbers and IDs downward and saves again. The target file is
 * therefore rewritten twice per export.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using NPOI.XSSF.UserModel;
using NPOI.SS.UserModel;

namespace CalreNia
{
    /// <summary>
    /// 說明： 所有有關NPOI 的功能都要抽出,包含與ExamBulid的共享功能。
    /// </summary>
    public class ExcelFunctions
    {
        /// <summary>
        /// One report line: the seat number goes in column A and the personal ID in column B.
        /// </summary>
        public class typeTempExamimee
        {
            /// <summary>座位號碼</summary>
            public string SeatNo { get; set; }
            /// <summary>考生ID</summary>
            public string PersonalID { get; set; }
        }

        private static void GenerateFile(string SourceFile, string TargetFile)
        {
            XSSFWorkbook tgtWorkbook;
            // A missing target starts as an empty workbook; an existing one keeps its other
            // sheets.
            if (!File.Exists(TargetFile))
                tgtWorkbook = new XSSFWorkbook();
            else
                using (FileStream fs = System.IO.File.Open(TargetFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                {
                    tgtWorkbook = new XSSFWorkbook(fs); //讀取考務中心的範例檔
                    fs.Close();
                }

            //找到要複製的原始檔內容
            using (System.IO.FileStream fs = new System.IO.FileStream(SourceFile, System.IO.FileMode.Open, FileAccess.Read))
            {
                var srcWorkbook = new XSSFWorkbook(fs);

                //複制Sheet到要產生的excel範本
                int iOldIdx = tgtWorkbook.GetSheetIndex(srcWorkbook.GetSheetName(0));
                // Removing a same-named sheet first lets the copy keep the source's name, so a
                // re-run replaces the sheet instead of adding another.
                if (iOldIdx >= 0) tgtWorkbook.RemoveSheetAt(iOldIdx);
                (srcWorkbook.GetSheetAt(0) as XSSFSheet).CopyTo(tgtWorkbook, srcWorkbook.GetSheetName(0), true, true);
            }
            // FileMode.Create truncates the target, so the saved workbook replaces the file's
            // whole content.
            using (System.IO.FileStream fs = new System.IO.FileStream(TargetFile, System.IO.FileMode.Create, FileAccess.Write))
            {
                tgtWorkbook.Write(fs);
                fs.Close();
            }
            
        }
        public static void ExportManualScoreReport(string SourceFile, string TargetFile, string sSheetName, System.Linq.IOrderedEnumerable<typeTempExamimee> examinees)
        {
            IWorkbook wb = null;
            ISheet worksheet = null;
            GenerateFile(SourceFile, TargetFile);

            using (System.IO.FileStream fs = System.IO.File.Open(TargetFile, System.IO.FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                wb = (IWorkbook)new XSSFWorkbook(fs);
                fs.Close();
            }
            //檢查有沒有指定的Sheet
            for (int i = 0; i < wb.NumberOfSheets; i++)
            {
                worksheet = (ISheet)(XSSFSheet)wb.GetSheetAt(i);
                if (worksheet.SheetName.ToUpper() == sSheetName.ToUpper()) break;
            }
            // Data starts at zero-based row 6, the seventh row, below the template's top rows.
            // Existing rows and cells are reused, so their formatting stays.
            int iRowIdx = 6;
            // Rows follow the order of the given sequence, one per examinee.
            foreach (var item in examinees)
            {
                IRow row = worksheet.GetRow(iRowIdx) ?? worksheet.CreateRow(iRowIdx);
                (row.GetCell(0) ?? row.CreateCell(0)).SetCellValue(item.SeatNo);
                (row.GetCell(1) ?? row.CreateCell(1)).SetCellValue(item.PersonalID);
                iRowIdx++;
            }
            // The filled workbook is saved over the generated file, again truncating it first.
            using (System.IO.FileStream fs = System.IO.File.Open(TargetFile, FileMode.Create, FileAccess.ReadWrite))
            {
                wb.Write(fs);
                fs.Close();
            }
        }
    }
}
