/*
 * Writes a DataTable into one sheet of an .xlsx workbook with NPOI. When the file already exists
 * it is opened first, so its other sheets are kept, and any sheet with the same name is replaced.
 * A header row holds the column names. Each data row gets either the plain body style or a marked
 * style, depending on the layout mode: odd data rows for banding, or rows whose key column equals
 * a given value. The whole workbook is then written back over the file.
 */
using System;
using System.Data;
using System.IO;

using NPOI.XSSF.UserModel;
using NPOI.SS.UserModel;

namespace MileVik
{
    public partial class clsExportExcel
    {
        /// <summary>
        /// 將Table寫成Excel的一個工作表(檔案已存在時加入該檔), 第一列為欄位標題
        /// </summary>
        /// <param name="mLayout">0:白底黑字 1:雙色般紋 2:記憶顏色(tmpFieldName欄位值為tmpKeyValue的列另標顏色)</param>
        private void _ExportExcelByLayout(DataTable dt, string tmpExcelName, string tmpSheetTitle, int mLayout, string tmpFieldName, string tmpKeyValue)
        {
            XSSFWorkbook wb;
            // The existing file is read fully into memory and its stream closed before the same
            // path is opened again for writing at the end.
            if (File.Exists(tmpExcelName))
                using (FileStream fs = File.Open(tmpExcelName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    wb = new XSSFWorkbook(fs);
            else
                wb = new XSSFWorkbook();

            //工作表名稱不可有特殊字元, 最長31字
            string sSheetName = GetSheetFormat(tmpSheetTitle);
            if (sSheetName.Length > 31) sSheetName = sSheetName.Substring(0, 31);
            if (sSheetName == "") sSheetName = "Sheet" + (wb.NumberOfSheets + 1).ToString();
            int iOld = wb.GetSheetIndex(sSheetName);
            // Removing an existing sheet of that name first lets a rerun replace the sheet instead
            // of failing on a duplicate name.
            if (iOld >= 0) wb.RemoveSheetAt(iOld);
            ISheet sheet = wb.CreateSheet(sSheetName);

            XSSFCellStyle styleTitle = GetTitleFormat(wb);
            XSSFCellStyle styleBody = GetColumnFormat(wb, 0, 0);
            XSSFCellStyle styleMark = mLayout == 1 ? GetColumnFormat(wb, 22, 0) //灰色底
                                    : mLayout == 2 ? GetColumnFormat(wb, 0, 10)  //紅色字
                                    : styleBody;
            // IndexOf returns -1 when the column is missing, which leaves every row unmarked in
            // mode 2.
            int iKeyCol = mLayout == 2 ? dt.Columns.IndexOf(tmpFieldName) : -1;

            IRow row = sheet.CreateRow(0);
            for (int c = 0; c < dt.Columns.Count; c++)
            {
                ICell cell = row.CreateCell(c);
                cell.SetCellValue(dt.Columns[c].ColumnName);
                cell.CellStyle = styleTitle;
                // The width in characters is the title length times 2 plus 2, kept between 10 and
                // 255. NPOI takes units of 1/256 of a character, so a 7-character title gives 16 *
                // 256 = 4096.
                sheet.SetColumnWidth(c, Math.Min(255, Math.Max(10, dt.Columns[c].ColumnName.Length * 2 + 2)) * 256);
            }

            for (int r = 0; r < dt.Rows.Count; r++)
            {
                // r counts data rows from 0, so r % 2 == 1 marks the second, fourth and later even
                // data rows, which sit on sheet rows 3, 5 and so on below the header.
                bool bMark = (mLayout == 1 && r % 2 == 1)
                          || (iKeyCol >= 0 && Convert.ToString(dt.Rows[r][iKeyCol]) == tmpKeyValue);
                row = sheet.CreateRow(r + 1);
                for (int c = 0; c < dt.Columns.Count; c++)
                {
                    ICell cell = row.CreateCell(c);
                    object value = dt.Rows[r][c];
                    // Numeric types are written as numbers so Excel can compute with them;
                    // anything else, dates included, goes in as text through Convert.ToString.
                    if (value is double || value is float || value is int || value is short || value is long || value is decimal)
                        cell.SetCellValue(Convert.ToDouble(value));
                    else
                        cell.SetCellValue(Convert.ToString(value));
                    cell.CellStyle = bMark ? styleMark : styleBody;
                }
            }

            // FileMode.Create truncates the file, so the workbook written here must hold every
            // sheet kept from the read above.
            using (FileStream fs = new FileStream(tmpExcelName, FileMode.Create, FileAccess.Write))
                wb.Write(fs);
        }
    }
}
