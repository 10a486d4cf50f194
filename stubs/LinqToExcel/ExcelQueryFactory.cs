// Stand-in for the LinqToExcel library (not served here): ExcelQueryFactory(path), AddMapping<T>,
// GetWorksheetNames and Worksheet<T>, as 018 EngScoreConverge calls them. The workbook (.xls or .xlsx)
// is read through NPOI: the first row holds the column names, each further row becomes one T.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using NPOI.SS.UserModel;

namespace LinqToExcel
{
    public class ExcelQueryFactory
    {
        readonly string fileName;
        readonly Dictionary<string, string> columnMappings = new Dictionary<string, string>();

        public ExcelQueryFactory(string fileName)
        {
            this.fileName = fileName;
        }

        // Maps the property to the worksheet column of that header (a property not mapped takes its own name).
        public void AddMapping<TSheetData>(Expression<Func<TSheetData, object>> property, string column)
        {
            Expression body = property.Body;
            if (body is UnaryExpression) body = ((UnaryExpression)body).Operand;
            columnMappings[((MemberExpression)body).Member.Name] = column;
        }

        public IEnumerable<string> GetWorksheetNames()
        {
            IWorkbook book = Open();
            return Enumerable.Range(0, book.NumberOfSheets).Select(i => book.GetSheetName(i)).ToList();
        }

        public IQueryable<TSheetData> Worksheet<TSheetData>(string worksheetName) where TSheetData : new()
        {
            // The sheet is read when Worksheet is called and the query then runs in memory, unlike
            // LinqToExcel, which reads the workbook when the query is enumerated.
            ISheet sheet = Open().GetSheet(worksheetName);
            if (sheet == null) throw new ArgumentException("Worksheet '" + worksheetName + "' does not exist in " + fileName);
            IRow header = sheet.GetRow(sheet.FirstRowNum);
            var columns = new Dictionary<string, int>();
            foreach (ICell cell in header)
                columns[cell.ToString().Trim()] = cell.ColumnIndex;

            var rows = new List<TSheetData>();
            for (int r = sheet.FirstRowNum + 1; r <= sheet.LastRowNum; r++)
            {
                IRow row = sheet.GetRow(r);
                if (row == null || row.Cells.All(c => c.CellType == CellType.Blank)) continue;
                var item = new TSheetData();
                foreach (PropertyInfo p in typeof(TSheetData).GetProperties())
                {
                    string column;
                    int index;
                    if (!columnMappings.TryGetValue(p.Name, out column)) column = p.Name;
                    if (p.CanWrite && columns.TryGetValue(column, out index))
                        p.SetValue(item, ToType(row.GetCell(index), p.PropertyType, column, r + 1));
                }
                rows.Add(item);
            }
            return rows.AsQueryable();
        }

        IWorkbook Open()
        {
            using (var stream = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                return WorkbookFactory.Create(stream);
        }

        // A blank cell is null (the type's default for a value type); other cells are converted to the property's type.
        static object ToType(ICell cell, Type type, string column, int rowNo)
        {
            Type target = Nullable.GetUnderlyingType(type) ?? type;
            CellType kind = cell == null ? CellType.Blank : cell.CellType == CellType.Formula ? cell.CachedFormulaResultType : cell.CellType;
            object value;
            switch (kind)
            {
                case CellType.Numeric:
                    if (DateUtil.IsCellDateFormatted(cell)) value = cell.DateCellValue;
                    else value = cell.NumericCellValue;
                    break;
                case CellType.Boolean: value = cell.BooleanCellValue; break;
                // String cells are always trimmed, while LinqToExcel trims only when its
                // TrimSpaces option asks for it.
                case CellType.String: value = cell.StringCellValue.Trim(); break;
                default: value = null; break;
            }
            if (value == null || value as string == "")
                return type.IsValueType && target == type ? Activator.CreateInstance(type) : null;
            try
            {
                if (target == typeof(string) && value is double) return ((double)value).ToString(CultureInfo.InvariantCulture);
                return Convert.ChangeType(value, target, CultureInfo.InvariantCulture);
            }
            catch (Exception e)
            {
                throw new FormatException("Row " + rowNo + ", column '" + column + "': '" + value + "' is not a " + target.Name, e);
            }
        }
    }
}
