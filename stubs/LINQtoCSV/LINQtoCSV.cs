// Stand-in for the LINQtoCSV library (not served here): CsvColumnAttribute, CsvFileDescription and
// CsvContext.Read<T>, as 021 SumScore calls them. Parsing hands on to CsvHelper.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using CsvHelper;
using CsvHelper.Configuration;

namespace LINQtoCSV
{
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public class CsvColumnAttribute : Attribute
    {
        public string Name { get; set; }
        public int FieldIndex { get; set; } = int.MaxValue;
        public bool CanBeNull { get; set; } = true;
    }

    public class CsvFileDescription
    {
        public char SeparatorChar { get; set; } = ',';
        public bool FirstLineHasColumnNames { get; set; } = true;
        public bool EnforceCsvColumnAttribute { get; set; }
        public bool IgnoreUnknownColumns { get; set; }
        public Encoding TextEncoding { get; set; } = Encoding.UTF8;
    }

    public class CsvContext
    {
        public IEnumerable<T> Read<T>(string fileName, CsvFileDescription fileDescription) where T : class, new()
        {
            // Only writable public properties are mapped, while LINQtoCSV also maps public fields.
            var columns = typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance)
                .Where(p => p.CanWrite)
                .Select(p => new { Property = p, Attribute = p.GetCustomAttribute<CsvColumnAttribute>() })
                .Where(c => c.Attribute != null || !fileDescription.EnforceCsvColumnAttribute)
                .OrderBy(c => c.Attribute == null ? int.MaxValue : c.Attribute.FieldIndex)
                .ToList();

            // The whole file is read before Read returns, where LINQtoCSV reads lazily as the
            // result is enumerated.
            var result = new List<T>();
            var config = new CsvConfiguration(CultureInfo.InvariantCulture)
            {
                Delimiter = fileDescription.SeparatorChar.ToString(),
                HasHeaderRecord = fileDescription.FirstLineHasColumnNames,
            };
            using (var reader = new StreamReader(fileName, fileDescription.TextEncoding, true))
            using (var parser = new CsvParser(reader, config))
            {
                var map = columns.Select(c => c.Property).ToList();
                var required = columns.Where(c => c.Attribute != null && !c.Attribute.CanBeNull).Select(c => c.Property).ToList();
                if (fileDescription.FirstLineHasColumnNames && parser.Read())
                {
                    map = new List<PropertyInfo>();
                    foreach (string header in parser.Record)
                    {
                        var column = columns.FirstOrDefault(c => ((c.Attribute == null ? null : c.Attribute.Name) ?? c.Property.Name) == header.Trim());
                        if (column == null && !fileDescription.IgnoreUnknownColumns)
                            throw new Exception("CSV column '" + header + "' has no matching field or property in " + typeof(T).Name);
                        map.Add(column == null ? null : column.Property);
                    }
                }
                while (parser.Read())
                {
                    string[] fields = parser.Record;
                    T item = new T();
                    for (int i = 0; i < fields.Length && i < map.Count; i++)
                    {
                        PropertyInfo property = map[i];
                        if (property == null) continue;
                        if (fields[i] == "")
                        {
                            if (required.Contains(property))
                                throw new Exception("CSV line " + parser.Row + ": column " + property.Name + " is empty");
                            if (property.PropertyType != typeof(string)) continue;
                        }
                        Type type = Nullable.GetUnderlyingType(property.PropertyType) ?? property.PropertyType;
                        try
                        {
                            property.SetValue(item, Convert.ChangeType(fields[i], type, CultureInfo.InvariantCulture));
                        }
                        catch (TargetInvocationException ex)
                        {
                            throw ex.InnerException;
                        }
                    }
                    result.Add(item);
                }
            }
            return result;
        }
    }
}
