/*
 * Writes a DataTable to an Excel file in two ways. ExportDataTableToExcel automates a running copy
 * of Excel through COM. It writes headers and then the data one column at a time, shows a
 * ShowProgressBar window as it goes, and saves to the given path. It returns false after showing
 * the error if anything fails. RenderDataTableToExcel builds an .xls workbook in memory with NPOI
 * and returns the stream without touching disk.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Data;
using System.Data.SqlClient;
using Excel = Microsoft.Office.Interop.Excel;
using System.Reflection;
using System.IO;
using NPOI.HSSF.UserModel;
using NPOI.HSSF.Util;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.POIFS;
using NPOI.Util;
using NPOI.HPSF;
using NPOI.DDF;

namespace Eng_Score_Converge
{
    class ExportDataToExcel
    {
        public static bool ExportDataTableToExcel(DataTable dt, string outputPath)
        {
            // These are declared outside the try so the catch block can still close the progress
            // window and quit Excel.
            Excel.ApplicationClass excel = null;
            ShowProgressBar showprocess = null;
            try
            {
                excel = new Excel.ApplicationClass();
                Excel.Workbook workBook = excel.Workbooks.Add(System.Reflection.Missing.Value);
                int n = 0;

                // Passing the first sheet as Before puts the new sheet at the front of the
                // workbook. n becomes 1.
                Excel.Worksheet workSheet = (Excel.Worksheet)workBook.Sheets.Add(workBook.Sheets[++n]
                 , Type.Missing, 1, Excel.XlSheetType.xlWorksheet);
                workSheet.Name = dt.TableName;
                // Every cell is set to text format before any value is written, so values such as
                // IDs with leading zeros are kept as typed.
                workSheet.Cells.NumberFormatLocal = "@";
                for (int j = 0; j < dt.Columns.Count; j++)
                {
                    workSheet.Cells[1, j + 1] = dt.Columns[j].ColumnName;
                }
                ((Excel.Range)workSheet.Rows[1]).Font.Bold = true;


                // The bar's maximum is the column count because the loop below fills one whole
                // column per step. With 13 columns, each finished column moves the bar by one.
                showprocess = new ShowProgressBar(dt.Columns.Count);
                showprocess.Show();
                int num = 0;
                for (int i = 0; i < dt.Columns.Count; i++)
                {

                    for (int j = 0; j < dt.Rows.Count; j++)
                    {

                        // Data row j goes to sheet row j + 2, because Excel rows start at 1 and
                        // row 1 holds the headers.
                        workSheet.Cells[j + 2, i + 1] = dt.Rows[j].ItemArray[i];
                    }
                    num++;

                    showprocess.Process(num);
                }

                workBook.SaveAs(outputPath, Excel.XlFileFormat.xlWorkbookNormal, System.Type.Missing,
                     System.Type.Missing, false, false, Excel.XlSaveAsAccessMode.xlNoChange,
                    System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing,
                    System.Type.Missing);
                workBook.Close(true, Type.Missing, Type.Missing);
                workBook = null;
                excel.Quit();
                excel = null;
                // References are dropped first, and the collection then runs the COM wrappers'
                // finalizers, so the Excel process can actually exit.
                GC.Collect();
                GC.WaitForPendingFinalizers();
                showprocess.Close();
                return true;
            }
            catch (System.Exception er)
            {
                if (showprocess != null)
                    showprocess.Close();
                if (excel != null)
                {
                    // Turning alerts off keeps Quit from stopping on a save prompt for the unsaved
                    // workbook.
                    excel.DisplayAlerts = false;
                    excel.Quit();
                }
                MessageBox.Show(er.ToString());

                return false;
            }
        }



        //NPOI匯出EXCEL

        public static System.IO.Stream RenderDataTableToExcel(DataTable SourceTable)
        {
            // HSSFWorkbook writes the binary .xls format, which allows at most 65,536 rows per
            // sheet, so a table with more than 65,535 data rows fails in CreateRow.
            HSSFWorkbook workbook = new HSSFWorkbook();
            MemoryStream ms = new MemoryStream();
            ISheet sheet = workbook.CreateSheet();

            IRow headerRow = sheet.CreateRow(0);

            // handling header.    
            foreach (DataColumn column in SourceTable.Columns)
                headerRow.CreateCell(column.Ordinal).SetCellValue(column.ColumnName);

            // handling value.    
            int rowIndex = 1;
            foreach (DataRow row in SourceTable.Rows)
            {
                IRow dataRow = sheet.CreateRow(rowIndex);
                foreach (DataColumn column in SourceTable.Columns)
                    dataRow.CreateCell(column.Ordinal).SetCellValue(row[column].ToString());
                rowIndex++;
            }

            workbook.Write(ms);
            ms.Flush();
            // The position is rewound so a caller reading the stream starts at the first byte. The
            // caller owns the returned stream.
            ms.Position = 0;


            sheet = null;
            headerRow = null;
            workbook = null;
            return ms;
        } 
    }
}
