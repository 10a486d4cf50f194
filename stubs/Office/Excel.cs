// Stand-in for Microsoft Excel 2016 (Microsoft.Office.Interop.Excel): Workbooks.Open reads the .xlsx file
// through DocumentFormat.OpenXml into sheets of cells (values, formulas, number formats, fonts, merged areas,
// conditional formats), defined names, shapes and charts. See Core.cs for late binding and collections.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using DocumentFormat.OpenXml.Packaging;
using Microsoft.Office.Core;
using S = DocumentFormat.OpenXml.Spreadsheet;
using C = DocumentFormat.OpenXml.Drawing.Charts;
using XDR = DocumentFormat.OpenXml.Drawing.Spreadsheet;

namespace Microsoft.Office.Interop.Excel
{
    public enum XlSheetType { xlChart = -4109, xlWorksheet = -4167 }
    public enum XlFileFormat { xlWorkbookNormal = -4143, xlOpenXMLWorkbook = 51 }
    public enum XlSaveAsAccessMode { xlExclusive = 3, xlNoChange = 1, xlShared = 2 }
    public enum XlFormatConditionType { xlCellValue = 1, xlExpression = 2, xlColorScale = 3, xlDatabar = 4, xlTop10 = 5, xlIconSets = 6, xlIconSetCondition = 6, xlUniqueValues = 8, xlTextString = 9, xlBlanksCondition = 10, xlTimePeriod = 11, xlAboveAverageCondition = 12, xlNoBlanksCondition = 13, xlErrorsCondition = 16, xlNoErrorsCondition = 17 }
    public enum XlFormatConditionOperator { xlBetween = 1, xlNotBetween = 2, xlEqual = 3, xlNotEqual = 4, xlGreater = 5, xlLess = 6, xlGreaterEqual = 7, xlLessEqual = 8 }

    [ProgId("Excel.Application")]
    public class Application : OfficeObject
    {
        public Application() { Workbooks = new Workbooks(this); }
        public Workbooks Workbooks { get; private set; }
        /// <summary>
        /// These three flags are only stored in this stub, while real Excel uses them to suppress
        /// prompts, show its window and pause screen redrawing.
        /// </summary>
        public bool DisplayAlerts { get; set; }
        public bool Visible { get; set; }
        public bool ScreenUpdating { get; set; }
        public Workbook ActiveWorkbook { get { return Workbooks.Last; } }
        /// <summary>
        /// Quit here drops every open workbook from the collection without saving and without a
        /// prompt, whatever DisplayAlerts holds, while real Excel asks about unsaved workbooks when
        /// alerts are on.
        /// </summary>
        public void Quit() { Workbooks.CloseAll(); }
    }

    public class ApplicationClass : Application { }

    public class Workbooks : OfficeCollection<Workbook>
    {
        readonly Application _app;
        public Workbooks(Application app) { _app = app; Application = app; }

        /// <summary>Reads the workbook file; a workbook is found again by its file name.</summary>
        public Workbook Open(string Filename, object UpdateLinks = null, object ReadOnly = null, object Format = null, object Password = null,
            object WriteResPassword = null, object IgnoreReadOnlyRecommended = null, object Origin = null, object Delimiter = null,
            object Editable = null, object Notify = null, object Converter = null, object AddToMru = null, object Local = null, object CorruptLoad = null)
        {
            // Every argument besides Filename is ignored in this stub, including ReadOnly,
            // Password and UpdateLinks, while Excel honours them when it opens the file.
            var wb = new Workbook(_app, Filename);
            base.Add(wb);
            return wb;
        }

        public Workbook Add(object Template = null)
        {
            // Template is ignored, so the new workbook always gets one blank worksheet, while
            // Excel builds the workbook from the template file or sheet type it is given.
            var wb = new Workbook(_app, null);
            base.Add(wb);
            return wb;
        }

        internal void CloseAll() { Items.Clear(); }
    }

    public class Workbook : OfficeObject
    {
        public Workbook(Application app, string file)
        {
            Application = app;
            Parent = app;
            Sheets = new Sheets(this);
            Charts = new Sheets(this);
            Names = new Names();
            if (file == null) { Name = "Book" + (app.Workbooks.Count + 1); Sheets.Add(); return; }
            FullName = file;
            Name = System.IO.Path.GetFileName(file.Replace('\\', '/'));
            Path = System.IO.Path.GetDirectoryName(file.Replace('\\', '/'));
            using (var doc = SpreadsheetDocument.Open(new MemoryStream(File.ReadAllBytes(file)), false)) Read(doc);
        }

        public string Name { get; set; }
        public string FullName { get; set; }
        public string Path { get; set; }
        public Sheets Sheets { get; private set; }
        public Sheets Worksheets { get { return Sheets; } }
        public Sheets Charts { get; private set; }
        public Names Names { get; private set; }
        public object Windows { get { return new OfficeCollection<OfficeObject>(new[] { new OfficeObject() }); } }
        public object SlicerCaches { get { return new OfficeCollection<OfficeObject>(); } }
        public object Styles { get { return new OfficeCollection<OfficeObject>(); } }
        public object Model { get { return new OfficeObject(); } }
        public bool Saved { get; set; }

        /// <summary>
        /// Activate does nothing here and ActiveWorkbook is always the workbook added last, while
        /// in Excel the activated workbook becomes the active one.
        /// </summary>
        public void Activate() { }
        public void SaveAs(object Filename = null, object FileFormat = null, object Password = null, object WriteResPassword = null,
            object ReadOnlyRecommended = null, object CreateBackup = null, object AccessMode = null, object ConflictResolution = null,
            object AddToMru = null, object TextCodepage = null, object TextVisualLayout = null, object Local = null)
        {
            // The cell values of each worksheet, written as an OpenXml workbook whatever FileFormat asks.
            string file = Convert.ToString(Filename).Replace('\\', '/');
            using (var doc = SpreadsheetDocument.Create(file, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook))
            {
                var wbPart = doc.AddWorkbookPart();
                wbPart.Workbook = new S.Workbook(new S.Sheets());
                uint id = 1;
                // Formulas, styles, merged areas, defined names, charts, shapes and chart sheets
                // are not written, while Excel's SaveAs keeps the whole workbook.
                foreach (Worksheet ws in Sheets.OfType<Worksheet>())
                {
                    var data = new S.SheetData();
                    foreach (var row in ws.Data.Where(d => d.Value.Value != null && !(d.Value.Value is DBNull)).GroupBy(d => d.Key >> 16).OrderBy(g => g.Key))
                        data.Append(new S.Row(row.OrderBy(d => d.Key).Select(d => NewCell(d.Key, d.Value.Value))) { RowIndex = (uint)row.Key });
                    var part = wbPart.AddNewPart<WorksheetPart>();
                    part.Worksheet = new S.Worksheet(data);
                    wbPart.Workbook.Sheets.Append(new S.Sheet { Name = ws.Name, SheetId = id++, Id = wbPart.GetIdOfPart(part) });
                }
            }
            FullName = file; Name = System.IO.Path.GetFileName(file); Path = System.IO.Path.GetDirectoryName(file); Saved = true;
        }

        static S.Cell NewCell(long key, object value)
        {
            var cell = new S.Cell { CellReference = Ref.Address((int)(key >> 16), (int)(key & 0xFFFF), false) };
            if (value is string || value is bool || value is DateTime || !(value is IConvertible))
            {
                cell.DataType = S.CellValues.InlineString;
                cell.InlineString = new S.InlineString(new S.Text(Convert.ToString(value)));
            }
            else cell.CellValue = new S.CellValue(Convert.ToDouble(value).ToString(CultureInfo.InvariantCulture));
            return cell;
        }
        /// <summary>
        /// SaveChanges and Filename are ignored, so changes are dropped without a prompt, while
        /// Excel saves, asks or discards according to SaveChanges.
        /// </summary>
        public void Close(object SaveChanges = null, object Filename = null, object RouteWorkbook = null)
        {
            ((Application)Application).Workbooks.Remove(this);
        }

        void Read(SpreadsheetDocument doc)
        {
            var wbPart = doc.WorkbookPart;
            var styles = wbPart.WorkbookStylesPart == null ? null : wbPart.WorkbookStylesPart.Stylesheet;
            var shared = wbPart.SharedStringTablePart == null ? new List<string>() :
                wbPart.SharedStringTablePart.SharedStringTable.Elements<S.SharedStringItem>().Select(i => i.InnerText).ToList();
            foreach (S.Sheet s in wbPart.Workbook.Sheets.Elements<S.Sheet>())
            {
                var part = wbPart.GetPartById(s.Id);
                if (part is WorksheetPart) Sheets.Append(new Worksheet(this, s.Name, (WorksheetPart)part, shared, styles));
                else if (part is ChartsheetPart)
                {
                    var cs = (ChartsheetPart)part;
                    var cp = cs.DrawingsPart == null ? null : cs.DrawingsPart.ChartParts.FirstOrDefault();
                    Charts.Append(new Chart(cp) { Name = s.Name });
                }
            }
            if (wbPart.Workbook.DefinedNames != null)
                foreach (S.DefinedName d in wbPart.Workbook.DefinedNames.Elements<S.DefinedName>())
                    Names.Add(new Name { Text = d.Name, RefersTo = "=" + d.Text, Parent = this });
        }
    }

    public class Sheets : OfficeCollection<OfficeObject>
    {
        readonly Workbook _wb;
        public Sheets(Workbook wb) { _wb = wb; Parent = wb; }
        protected override string NameOf(OfficeObject item) { return item is Worksheet ? ((Worksheet)item).Name : ((Chart)item).Name; }

        public object Add(object Before = null, object After = null, object Count = null, object Type = null)
        {
            // Before, After, Count and Type are ignored, so one worksheet is always appended at
            // the end, while Excel inserts Count sheets before the active sheet unless told
            // otherwise.
            var ws = new Worksheet(_wb, "Sheet" + (this.Count + 1), null, null, null);
            base.Add(ws);
            return ws;
        }
    }

    public class Name : OfficeObject
    {
        // C# keeps a member from bearing its class's name, so Name.Name is answered late-bound.
        internal string Text { get { return Convert.ToString(Get("Name")); } set { Set("Name", value); } }
        public string RefersTo { get; set; }
        public string RefersToLocal { get { return RefersTo; } }
        public string Value { get { return RefersTo; } }
        public bool Visible { get { return true; } }
    }

    public class Names : OfficeCollection<Name>
    {
        protected override string NameOf(Name item) { return item.Text; }

    }

    /// <summary>One cell as read from the file.</summary>
    internal class CellData
    {
        public object Value;
        public string Formula;
        public uint Style;
    }

    public class Worksheet : OfficeObject
    {
        internal readonly Dictionary<long, CellData> Data = new Dictionary<long, CellData>();
        internal readonly List<string> Merged = new List<string>();
        internal readonly List<FormatCondition> Conditions = new List<FormatCondition>();
        internal readonly S.Stylesheet Styles;
        internal readonly Dictionary<int, double> Widths = new Dictionary<int, double>();
        internal readonly Dictionary<int, double> Heights = new Dictionary<int, double>();

        public Worksheet(Workbook wb, string name, WorksheetPart part, List<string> shared, S.Stylesheet styles)
        {
            Parent = wb; Application = wb.Application; Name = name; Styles = styles;
            Shapes = new Shapes();
            ChartObjectList = new OfficeCollection<ChartObject>();
            ListObjects = new OfficeCollection<ListObject>();
            PageSetup = new PageSetup();
            if (part == null) return;
            var ws = part.Worksheet;
            foreach (S.Cell c in ws.Descendants<S.Cell>())
            {
                if (c.CellReference == null) continue;
                int r, col; Ref.Parse(c.CellReference.Value, out r, out col);
                var d = new CellData { Style = c.StyleIndex == null ? 0 : c.StyleIndex.Value };
                string raw = c.CellValue == null ? null : c.CellValue.Text;
                var t = c.DataType == null ? S.CellValues.Number : c.DataType.Value;
                if (t == S.CellValues.SharedString && raw != null) d.Value = shared[int.Parse(raw)];
                else if (t == S.CellValues.InlineString) d.Value = c.InlineString == null ? "" : c.InlineString.InnerText;
                else if (t == S.CellValues.Boolean && raw != null) d.Value = raw == "1";
                else if ((t == S.CellValues.String || t == S.CellValues.Error) && raw != null) d.Value = raw;
                else if (raw != null) d.Value = double.Parse(raw, CultureInfo.InvariantCulture);
                if (c.CellFormula != null) d.Formula = "=" + c.CellFormula.Text;
                Data[Ref.Key(r, col)] = d;
            }
            foreach (S.MergeCell m in ws.Descendants<S.MergeCell>()) Merged.Add(m.Reference.Value);
            foreach (S.Column c in ws.Descendants<S.Column>())
                if (c.Width != null) for (uint i = c.Min.Value; i <= c.Max.Value; i++) Widths[(int)i] = c.Width.Value;
            foreach (S.Row row in ws.Descendants<S.Row>())
                if (row.Height != null && row.RowIndex != null) Heights[(int)row.RowIndex.Value] = row.Height.Value;
            foreach (S.ConditionalFormatting cf in ws.Descendants<S.ConditionalFormatting>())
                foreach (S.ConditionalFormattingRule rule in cf.Elements<S.ConditionalFormattingRule>())
                    Conditions.Add(new FormatCondition(cf.SequenceOfReferences.InnerText, rule));
            var ps = ws.GetFirstChild<S.PageSetup>();
            if (ps != null && ps.Orientation != null) PageSetup.Orientation = ps.Orientation.Value == S.OrientationValues.Landscape ? 2 : 1;
            var pm = ws.GetFirstChild<S.PageMargins>();
            if (pm != null)
            {
                PageSetup.LeftMargin = pm.Left * 72; PageSetup.RightMargin = pm.Right * 72;
                PageSetup.TopMargin = pm.Top * 72; PageSetup.BottomMargin = pm.Bottom * 72;
            }
            foreach (TableDefinitionPart tp in part.TableDefinitionParts)
                ListObjects.Add(new ListObject { Name = tp.Table.DisplayName, DisplayName = tp.Table.DisplayName, Parent = this,
                    TableStyle = tp.Table.TableStyleInfo == null ? "" : (string)tp.Table.TableStyleInfo.Name, RangeAddress = tp.Table.Reference,
                    ShowTableStyleRowStripes = tp.Table.TableStyleInfo != null && tp.Table.TableStyleInfo.ShowRowStripes != null && tp.Table.TableStyleInfo.ShowRowStripes.Value,
                    ShowTableStyleColumnStripes = tp.Table.TableStyleInfo != null && tp.Table.TableStyleInfo.ShowColumnStripes != null && tp.Table.TableStyleInfo.ShowColumnStripes.Value });
            if (part.DrawingsPart != null)
                foreach (var anchor in part.DrawingsPart.WorksheetDrawing.Elements().Where(e => e is XDR.TwoCellAnchor || e is XDR.OneCellAnchor || e is XDR.AbsoluteAnchor))
                {
                    var nv = anchor.Descendants<XDR.NonVisualDrawingProperties>().FirstOrDefault();
                    var frame = anchor.Descendants<XDR.GraphicFrame>().FirstOrDefault();
                    var chartRef = anchor.Descendants<C.ChartReference>().FirstOrDefault();
                    string shapeName = nv == null ? "" : (string)nv.Name;
                    var from = anchor.GetFirstChild<XDR.FromMarker>();
                    var to = anchor.GetFirstChild<XDR.ToMarker>();
                    if (chartRef != null)
                    {
                        var cp = (ChartPart)part.DrawingsPart.GetPartById(chartRef.Id);
                        var co = new ChartObject { Name = shapeName, Chart = new Chart(cp), Parent = this };
                        if (from != null) co.TopLeftCell = Range(Ref.Address(int.Parse(from.RowId.Text) + 1, int.Parse(from.ColumnId.Text) + 1, false));
                        if (to != null) co.BottomRightCell = Range(Ref.Address(int.Parse(to.RowId.Text) + 1, int.Parse(to.ColumnId.Text) + 1, false));
                        ChartObjectList.Add(co);
                        Shapes.Add(new Shape { Name = shapeName, Type = (int)MsoShapeType.msoChart, Parent = this });
                    }
                    else
                    {
                        var sp = anchor.Descendants<XDR.Shape>().FirstOrDefault();
                        bool pic = anchor.Descendants<XDR.Picture>().Any();
                        bool grp = anchor.Descendants<XDR.GroupShape>().Any();
                        Shapes.Add(new Shape { Name = shapeName, Parent = this, Text = sp == null || sp.TextBody == null ? "" : sp.TextBody.InnerText,
                            AlternativeText = nv == null || nv.Description == null ? "" : nv.Description.Value,
                            TopLeftCell = from == null ? null : Range(Ref.Address(int.Parse(from.RowId.Text) + 1, int.Parse(from.ColumnId.Text) + 1, false)),
                            BottomRightCell = to == null ? null : Range(Ref.Address(int.Parse(to.RowId.Text) + 1, int.Parse(to.ColumnId.Text) + 1, false)),
                            Type = (int)(grp ? MsoShapeType.msoGroup : pic ? MsoShapeType.msoPicture : MsoShapeType.msoAutoShape) });
                    }
                }
        }

        public string Name { get; set; }
        public int Index { get { return ((Workbook)Parent).Sheets.Cast<object>().ToList().IndexOf(this) + 1; } }
        public int Type { get { return (int)XlSheetType.xlWorksheet; } }
        public Shapes Shapes { get; private set; }
        internal OfficeCollection<ChartObject> ChartObjectList;
        public object ChartObjects(object Index = null) { return Index == null ? (object)ChartObjectList : ChartObjectList.At(Index); }
        public OfficeCollection<ListObject> ListObjects { get; private set; }
        public PageSetup PageSetup { get; private set; }
        public object Tab { get { return new OfficeObject(); } }
        /// <summary>
        /// AutoFilter always gives an object here, while Excel gives Nothing when the sheet has no
        /// filter, so a test for Nothing never finds the sheet unfiltered. PivotTables is always
        /// empty, even when the file holds pivot tables.
        /// </summary>
        public object AutoFilter { get { return new OfficeObject(); } }
        public object PivotTables(object Index = null) { return new OfficeCollection<OfficeObject>(); }
        /// <summary>
        /// Activate and Select do nothing in this stub, while in Excel they change the active sheet
        /// and the selection.
        /// </summary>
        public void Activate() { }
        public void Select(object Replace = null) { }

        public Range Range(object Cell1, object Cell2 = null)
        {
            string a = Convert.ToString(Cell1);
            if (Cell2 != null) a = a + ":" + (Cell2 is Range ? ((Range)Cell2).Address : Convert.ToString(Cell2));
            if (Cell1 is Range && Cell2 is Range) a = ((Range)Cell1).Address + ":" + ((Range)Cell2).Address;
            var name = ((Workbook)Parent).Names.Cast<Name>().FirstOrDefault(n => string.Equals(n.Text, a, StringComparison.OrdinalIgnoreCase));
            // A defined name is looked up only among workbook names, and its sheet prefix is
            // dropped. A name that refers to another sheet therefore gives that address on this
            // sheet, while Excel raises an error for such a name.
            if (name != null) a = name.RefersTo.Substring(name.RefersTo.IndexOf('!') + 1);
            return new Range(this, a.Replace("$", ""));
        }
        public Range Cells { get { return new Range(this, "A1:XFD1048576"); } }
        public Range Rows { get { return new Range(this, "A1:XFD1048576") { RowWise = 1 }; } }
        public Range Columns { get { return new Range(this, "A1:XFD1048576") { RowWise = 2 }; } }
        public Range UsedRange
        {
            get
            {
                if (Data.Count == 0) return Range("A1");
                int r1 = int.MaxValue, c1 = int.MaxValue, r2 = 0, c2 = 0;
                foreach (var k in Data.Keys) { int r = (int)(k >> 16), c = (int)(k & 0xFFFF); r1 = Math.Min(r1, r); c1 = Math.Min(c1, c); r2 = Math.Max(r2, r); c2 = Math.Max(c2, c); }
                return Range(Ref.Address(r1, c1, false) + ":" + Ref.Address(r2, c2, false));
            }
        }
    }

    static class Ref
    {
        public static long Key(int r, int c) { return ((long)r << 16) | (uint)c; }
        public static void Parse(string a, out int r, out int c)
        {
            var m = Regex.Match(a.Replace("$", ""), "^([A-Za-z]*)([0-9]*)$");
            c = 0; foreach (char ch in m.Groups[1].Value.ToUpperInvariant()) c = c * 26 + (ch - 'A' + 1);
            r = m.Groups[2].Value == "" ? 0 : int.Parse(m.Groups[2].Value);
        }
        public static string Col(int c) { string s = ""; while (c > 0) { s = (char)('A' + (c - 1) % 26) + s; c = (c - 1) / 26; } return s; }
        public static string Address(int r, int c, bool abs) { return abs ? "$" + Col(c) + "$" + r : Col(c) + r; }
    }

    public class Range : OfficeObject, System.Collections.IEnumerable
    {
        readonly Worksheet _ws;
        internal int R1, C1, R2, C2;
        internal int RowWise; // 1: items are rows, 2: items are columns

        public Range(Worksheet ws, string address)
        {
            _ws = ws; Parent = ws; Application = ws.Application;
            string a = address.Contains("!") ? address.Substring(address.IndexOf('!') + 1) : address;
            var parts = a.Split(':');
            Ref.Parse(parts[0], out R1, out C1);
            if (parts.Length > 1) Ref.Parse(parts[1], out R2, out C2); else { R2 = R1; C2 = C1; }
            if (R1 == 0) { R1 = 1; R2 = 1048576; }
            if (C1 == 0) { C1 = 1; C2 = 16384; }
        }

        Range Sub(int r, int c) { return new Range(_ws, Ref.Address(r, c, false)); }
        CellData Cell { get { CellData d; return _ws.Data.TryGetValue(Ref.Key(R1, C1), out d) ? d : null; } }
        CellData Ensure() { var d = Cell; if (d == null) _ws.Data[Ref.Key(R1, C1)] = d = new CellData(); return d; }

        public int Row { get { return R1; } }
        public int Column { get { return C1; } }
        public int Count { get { return RowWise == 1 ? R2 - R1 + 1 : RowWise == 2 ? C2 - C1 + 1 : (R2 - R1 + 1) * (C2 - C1 + 1); } }
        public string Address { get { return Addr(true); } }
        string Addr(bool abs) { var a = Ref.Address(R1, C1, abs); return R1 == R2 && C1 == C2 ? a : a + ":" + Ref.Address(R2, C2, abs); }
        public object get_Address(object RowAbsolute = null, object ColumnAbsolute = null) { return Addr(RowAbsolute == null || Convert.ToBoolean(RowAbsolute)); }
        public Worksheet Worksheet { get { return _ws; } }

        /// <summary>Cells(n) counts row by row through the range from 1; Cells(row, column) is relative to its corner.</summary>
        [IndexerName("Item")]
        public dynamic this[object RowIndex, object ColumnIndex = null]
        {
            get
            {
                if (ColumnIndex != null) return Sub(R1 + Convert.ToInt32(RowIndex) - 1, C1 + (ColumnIndex is string ? Col((string)ColumnIndex) : Convert.ToInt32(ColumnIndex)) - 1);
                int n = Convert.ToInt32(RowIndex) - 1;
                if (RowWise == 1) return new Range(_ws, Ref.Address(R1 + n, C1, false) + ":" + Ref.Address(R1 + n, C2, false));
                if (RowWise == 2) return new Range(_ws, Ref.Address(R1, C1 + n, false) + ":" + Ref.Address(R2, C1 + n, false));
                int w = C2 - C1 + 1;
                return Sub(R1 + n / w, C1 + n % w);
            }
            set { ((Range)this[RowIndex, ColumnIndex]).Value = value is Range ? ((Range)value).Value : value; }
        }
        static int Col(string s) { int r, c; Ref.Parse(s + "1", out r, out c); return c; }
        public Range Cells { get { return new Range(_ws, Addr(false)); } }
        public Range Rows { get { return new Range(_ws, Addr(false)) { RowWise = 1 }; } }
        public Range Columns { get { return new Range(_ws, Addr(false)) { RowWise = 2 }; } }
        public Range EntireRow { get { return new Range(_ws, R1 + ":" + R2) { RowWise = 1 }; } }
        public Range EntireColumn { get { return new Range(_ws, Ref.Col(C1) + ":" + Ref.Col(C2)) { RowWise = 2 }; } }

        /// <summary>One cell's value; a range of several cells gives a 1-based array as Excel does.</summary>
        public object Value
        {
            get
            {
                // A date-formatted cell gives its serial number as a double here, while Excel's
                // Value gives a date and only Value2 gives the number.
                if (R1 == R2 && C1 == C2) { var d = Cell; return d == null ? null : d.Value; }
                var arr = Array.CreateInstance(typeof(object), new[] { R2 - R1 + 1, C2 - C1 + 1 }, new[] { 1, 1 });
                for (int r = R1; r <= R2; r++) for (int c = C1; c <= C2; c++) arr.SetValue(Sub(r, c).Value, r - R1 + 1, c - C1 + 1);
                return arr;
            }
            set { for (int r = R1; r <= R2; r++) for (int c = C1; c <= C2; c++) { var s = Sub(r, c); var d = s.Ensure(); d.Value = value; d.Formula = null; } }
        }
        public object Value2 { get { return Value; } set { Value = value; } }
        public object Formula
        {
            get { var d = Cell; return d == null ? "" : d.Formula ?? Convert.ToString(d.Value, CultureInfo.InvariantCulture); }
            // Setting a formula stores only its text and only in the top-left cell, and nothing is
            // calculated, so Value keeps what the cell held before. Excel fills the whole range
            // and computes the results.
            set { var d = Ensure(); string f = Convert.ToString(value); if (f.StartsWith("=")) d.Formula = f; else d.Value = value; }
        }
        public object FormulaR1C1 { get { return Formula; } }
        public object FormulaLocal { get { return Formula; } }
        public bool HasFormula { get { var d = Cell; return d != null && d.Formula != null; } }
        /// <summary>
        /// Text gives the raw value without applying the number format, so 0.5 under the format 0%
        /// reads "0.5", while Excel shows "50%".
        /// </summary>
        public object Text { get { var v = Value; return v == null ? "" : v is double ? ((double)v).ToString(CultureInfo.InvariantCulture) : v is bool ? ((bool)v ? "TRUE" : "FALSE") : v.ToString(); } }

        S.CellFormat Xf
        {
            get
            {
                var d = Cell;
                if (_ws.Styles == null || _ws.Styles.CellFormats == null) return null;
                var xfs = _ws.Styles.CellFormats.Elements<S.CellFormat>().ToList();
                int i = d == null ? 0 : (int)d.Style;
                return i < xfs.Count ? xfs[i] : null;
            }
        }

        static readonly Dictionary<uint, string> BuiltInFormats = new Dictionary<uint, string> {
            {0,"General"},{1,"0"},{2,"0.00"},{3,"#,##0"},{4,"#,##0.00"},{9,"0%"},{10,"0.00%"},{11,"0.00E+00"},{12,"# ?/?"},{13,"# ??/??"},
            {14,"m/d/yyyy"},{15,"d-mmm-yy"},{16,"d-mmm"},{17,"mmm-yy"},{18,"h:mm AM/PM"},{19,"h:mm:ss AM/PM"},{20,"h:mm"},{21,"h:mm:ss"},
            {22,"m/d/yyyy h:mm"},{37,"#,##0 ;(#,##0)"},{38,"#,##0 ;[Red](#,##0)"},{39,"#,##0.00;(#,##0.00)"},{40,"#,##0.00;[Red](#,##0.00)"},
            {45,"mm:ss"},{46,"[h]:mm:ss"},{47,"mmss.0"},{48,"##0.0E+0"},{49,"@"} };

        public object NumberFormat
        {
            get
            {
                var xf = Xf;
                uint id = xf == null || xf.NumberFormatId == null ? 0 : xf.NumberFormatId.Value;
                if (_ws.Styles != null && _ws.Styles.NumberingFormats != null)
                {
                    var nf = _ws.Styles.NumberingFormats.Elements<S.NumberingFormat>().FirstOrDefault(n => n.NumberFormatId.Value == id);
                    if (nf != null) return nf.FormatCode.Value;
                }
                string s; return BuiltInFormats.TryGetValue(id, out s) ? s : "General";
            }
            // Setting NumberFormat has no effect in this stub, while Excel applies the new format
            // to the cells.
            set { }
        }
        public object NumberFormatLocal { get { return NumberFormat; } set { } }

        public Font Font
        {
            get
            {
                var xf = Xf;
                S.Font f = null;
                if (_ws.Styles != null && _ws.Styles.Fonts != null)
                {
                    var fonts = _ws.Styles.Fonts.Elements<S.Font>().ToList();
                    int i = xf == null || xf.FontId == null ? 0 : (int)xf.FontId.Value;
                    if (i < fonts.Count) f = fonts[i];
                }
                // Each read builds a new Font from the file's style, so setting its properties
                // changes nothing in the cell, while Excel formats the cell. Interior below
                // behaves the same way.
                return Font.From(f, this);
            }
        }

        public Interior Interior
        {
            get
            {
                var xf = Xf; var it = new Interior { Parent = this };
                if (xf != null && xf.FillId != null && _ws.Styles.Fills != null)
                {
                    var fill = _ws.Styles.Fills.Elements<S.Fill>().ElementAtOrDefault((int)xf.FillId.Value);
                    var fg = fill == null || fill.PatternFill == null ? null : fill.PatternFill.ForegroundColor;
                    if (fg != null && fg.Rgb != null) it.Color = Rgb(fg.Rgb.Value);
                }
                return it;
            }
        }

        internal static int Rgb(string argb)
        {
            int v = int.Parse(argb.Length > 6 ? argb.Substring(argb.Length - 6) : argb, NumberStyles.HexNumber);
            return ((v & 0xFF) << 16) | (v & 0xFF00) | ((v >> 16) & 0xFF); // Excel colours are BGR
        }

        public object HorizontalAlignment
        {
            get
            {
                var xf = Xf;
                if (xf == null || xf.Alignment == null || xf.Alignment.Horizontal == null) return 1; // xlGeneral
                var h = xf.Alignment.Horizontal.Value;
                return h == S.HorizontalAlignmentValues.Center ? -4108 : h == S.HorizontalAlignmentValues.Right ? -4152 : h == S.HorizontalAlignmentValues.Left ? -4131 : h == S.HorizontalAlignmentValues.Justify ? -4130 : 1;
            }
        }
        public object VerticalAlignment
        {
            get
            {
                var xf = Xf;
                if (xf == null || xf.Alignment == null || xf.Alignment.Vertical == null) return -4107; // xlBottom
                var v = xf.Alignment.Vertical.Value;
                return v == S.VerticalAlignmentValues.Center ? -4108 : v == S.VerticalAlignmentValues.Top ? -4160 : -4107;
            }
        }
        public object WrapText { get { var xf = Xf; return xf != null && xf.Alignment != null && xf.Alignment.WrapText != null && xf.Alignment.WrapText.Value; } }
        /// <summary>
        /// A column width or row height that the file leaves unset gives a fixed default here,
        /// whatever the sheet's own default size or font, while Excel derives it from those.
        /// </summary>
        public object ColumnWidth { get { double w; return _ws.Widths.TryGetValue(C1, out w) ? w : 8.43; } }
        public object RowHeight { get { double h; return _ws.Heights.TryGetValue(R1, out h) ? h : 15.0; } }

        string MergeRef { get { return _ws.Merged.FirstOrDefault(m => { var r = new Range(_ws, m); return R1 >= r.R1 && R1 <= r.R2 && C1 >= r.C1 && C1 <= r.C2; }); } }
        public object MergeCells { get { return MergeRef != null; } }
        public Range MergeArea { get { var m = MergeRef; return m == null ? this : new Range(_ws, m); } }

        public FormatConditions FormatConditions
        {
            get { return new FormatConditions(_ws.Conditions.Where(c => c.Covers(R1, C1))); }
        }

        public void Activate() { }
        public void Select() { }
        public System.Collections.IEnumerator GetEnumerator() { for (int i = 1; i <= Count; i++) yield return (object)this[i, null]; }
        public override string ToString() { return Convert.ToString(Value); }
    }

    public class Font : OfficeObject
    {
        public object Name { get; set; }
        public object Size { get; set; }
        public object Bold { get; set; }
        public object Italic { get; set; }
        public object Underline { get; set; }
        public object Strikethrough { get; set; }
        public object Color { get; set; }
        public object ColorIndex { get; set; }

        internal static Font From(S.Font f, object parent)
        {
            var font = new Font { Parent = parent, Name = "Calibri", Size = 11.0, Bold = false, Italic = false, Underline = -4142, Strikethrough = false, Color = 0 };
            if (f == null) return font;
            var fn = f.GetFirstChild<S.FontName>(); if (fn != null) font.Name = fn.Val.Value;
            var fs = f.GetFirstChild<S.FontSize>(); if (fs != null) font.Size = fs.Val.Value;
            var b = f.GetFirstChild<S.Bold>(); if (b != null) font.Bold = b.Val == null || b.Val.Value;
            var i = f.GetFirstChild<S.Italic>(); if (i != null) font.Italic = i.Val == null || i.Val.Value;
            var u = f.GetFirstChild<S.Underline>(); if (u != null) font.Underline = u.Val == null || u.Val.Value == S.UnderlineValues.Single ? 2 : -4119;
            var st = f.GetFirstChild<S.Strike>(); if (st != null) font.Strikethrough = st.Val == null || st.Val.Value;
            var c = f.GetFirstChild<S.Color>(); if (c != null && c.Rgb != null) font.Color = Range.Rgb(c.Rgb.Value);
            return font;
        }
    }

    public class Interior : OfficeObject
    {
        public object Color { get; set; } = 16777215;
        public object Pattern { get; set; } = -4142;
    }

    public class FormatCondition : OfficeObject
    {
        readonly List<Range> _refs = new List<Range>();
        internal FormatCondition(string sqref, S.ConditionalFormattingRule rule)
        {
            Sqref = sqref;
            var t = rule.Type == null ? S.ConditionalFormatValues.CellIs : rule.Type.Value;
            Type = t == S.ConditionalFormatValues.CellIs ? 1 : t == S.ConditionalFormatValues.Expression ? 2 : t == S.ConditionalFormatValues.ColorScale ? 3
                : t == S.ConditionalFormatValues.DataBar ? 4 : t == S.ConditionalFormatValues.Top10 ? 5 : t == S.ConditionalFormatValues.IconSet ? 6
                : t == S.ConditionalFormatValues.UniqueValues ? 8 : t == S.ConditionalFormatValues.ContainsText ? 9 : t == S.ConditionalFormatValues.AboveAverage ? 12 : 2;
            if (rule.Operator != null)
            {
                var o = rule.Operator.Value;
                Operator = o == S.ConditionalFormattingOperatorValues.Between ? 1 : o == S.ConditionalFormattingOperatorValues.NotBetween ? 2
                    : o == S.ConditionalFormattingOperatorValues.Equal ? 3 : o == S.ConditionalFormattingOperatorValues.NotEqual ? 4
                    : o == S.ConditionalFormattingOperatorValues.GreaterThan ? 5 : o == S.ConditionalFormattingOperatorValues.LessThan ? 6
                    : o == S.ConditionalFormattingOperatorValues.GreaterThanOrEqual ? 7 : 8;
            }
            var fs = rule.Elements<S.Formula>().ToList();
            Formula1 = fs.Count > 0 ? "=" + fs[0].Text : "";
            Formula2 = fs.Count > 1 ? "=" + fs[1].Text : "";
            var icons = rule.GetFirstChild<S.IconSet>();
            IconCriteria = new OfficeCollection<OfficeObject>();
            if (icons != null)
            {
                IconSet = new OfficeObject();
                foreach (S.ConditionalFormatValueObject v in icons.Elements<S.ConditionalFormatValueObject>())
                    IconCriteria.Add(new OfficeObject());
            }
        }
        internal string Sqref;
        internal bool Covers(int r, int c)
        {
            foreach (string a in Sqref.Split(' '))
            {
                int r1, c1, r2, c2; var p = a.Split(':');
                Ref.Parse(p[0], out r1, out c1); if (p.Length > 1) Ref.Parse(p[1], out r2, out c2); else { r2 = r1; c2 = c1; }
                if (r >= r1 && r <= r2 && c >= c1 && c <= c2) return true;
            }
            return false;
        }
        public int Type { get; private set; }
        public object Operator { get; private set; }
        public object Formula1 { get; private set; }
        public object Formula2 { get; private set; }
        public object IconSet { get; private set; }
        public OfficeCollection<OfficeObject> IconCriteria { get; private set; }
        public object AppliesTo { get { return Sqref; } }
    }

    public class FormatConditions : OfficeCollection<FormatCondition>
    {
        public FormatConditions(IEnumerable<FormatCondition> items) : base(items) { }
    }

    public class PageSetup : OfficeObject
    {
        public object Orientation { get; set; } = 1; // xlPortrait
        public object LeftMargin { get; set; } = 0.7 * 72;
        public object RightMargin { get; set; } = 0.7 * 72;
        public object TopMargin { get; set; } = 0.75 * 72;
        public object BottomMargin { get; set; } = 0.75 * 72;
    }

    public class Shape : OfficeObject
    {
        public string Name { get; set; }
        public int Type { get; set; }
        public string AlternativeText { get; set; } = "";
        public Range TopLeftCell { get; set; }
        public Range BottomRightCell { get; set; }
        internal string Text;
        public object TextFrame2 { get { return new TextFrame(Text); } }
        /// <summary>
        /// Each read builds a fresh text frame, so text set through it is lost, while Excel changes
        /// the shape's text.
        /// </summary>
        public object TextFrame { get { return new TextFrame(Text); } }
    }

    public class TextFrame : OfficeObject
    {
        public TextFrame(string text) { TextRange = new TextRangeText { Text = text }; }
        public object TextRange { get; private set; }
        public object Characters(object Start = null, object Length = null) { return TextRange; }
    }

    public class TextRangeText : OfficeObject { public object Text { get; set; } }

    public class Shapes : OfficeCollection<Shape> { }

    public class ListObject : OfficeObject
    {
        public string Name { get; set; }
        public string DisplayName { get; set; }
        public object TableStyle { get; set; }
        public bool ShowTableStyleRowStripes { get; set; }
        public bool ShowTableStyleColumnStripes { get; set; }
        internal string RangeAddress;
        public Range Range { get { return new Range((Worksheet)Parent, RangeAddress); } }
    }

    public class ChartObject : OfficeObject
    {
        public string Name { get; set; }
        public Chart Chart { get; set; }
        public Range TopLeftCell { get; set; }
        public Range BottomRightCell { get; set; }
    }

    public class Chart : OfficeObject
    {
        public Chart(ChartPart part)
        {
            ChartTitle = new ChartTitle { Parent = this };
            Series = new OfficeCollection<OfficeObject>();
            if (part == null) return;
            var cs = part.ChartSpace;
            var plot = cs.Descendants<C.PlotArea>().FirstOrDefault();
            var first = plot == null ? null : plot.ChildElements.FirstOrDefault(e => e.LocalName.EndsWith("Chart"));
            if (first != null) ChartType = ChartTypeOf(first);
            var title = cs.Descendants<C.Title>().FirstOrDefault();
            var autoDeleted = cs.Descendants<C.AutoTitleDeleted>().FirstOrDefault();
            HasTitle = title != null;
            if (title != null) ChartTitle.Text = string.Concat(title.Descendants<DocumentFormat.OpenXml.Drawing.Text>().Select(t => t.Text));
            HasLegend = cs.Descendants<C.Legend>().Any();
            foreach (var ser in cs.Descendants().Where(e => e.LocalName == "ser"))
            {
                var s = new Series();
                var tx = ser.Descendants<C.SeriesText>().FirstOrDefault();
                s.Name = tx == null ? "" : tx.Descendants<C.NumericValue>().Select(v => v.Text).FirstOrDefault() ?? "";
                var f = ser.Descendants<C.Formula>().Select(x => x.Text).ToList();
                s.Formula = string.Join(",", f);
                Series.Add(s);
            }
        }

        static int ChartTypeOf(DocumentFormat.OpenXml.OpenXmlElement e)
        {
            switch (e.LocalName)
            {
                case "barChart":
                    var dir = e.Descendants<C.BarDirection>().FirstOrDefault();
                    var grouping = e.Descendants<C.BarGrouping>().FirstOrDefault();
                    bool col = dir == null || dir.Val.Value == C.BarDirectionValues.Column;
                    string g = grouping == null ? "clustered" : grouping.Val.InnerText;
                    if (g == "stacked") return col ? 52 : 58;
                    if (g == "percentStacked") return col ? 53 : 59;
                    return col ? 51 : 57;
                case "bar3DChart": return 54;
                case "lineChart": return e.Descendants<C.Marker>().Any(m => m.Parent is C.LineChart) ? 65 : 4;
                case "pieChart": return 5;
                case "pie3DChart": return -4102;
                case "doughnutChart": return -4120;
                case "areaChart": return 1;
                case "scatterChart": return -4169;
                case "radarChart": return -4151;
                default: return 51;
            }
        }

        public string Name { get; set; }
        public object ChartType { get; set; }
        public bool HasTitle { get; set; }
        public bool HasLegend { get; set; }
        public ChartTitle ChartTitle { get; private set; }
        internal OfficeCollection<OfficeObject> Series;
        public object SeriesCollection(object Index = null) { return Index == null ? (object)Series : Series.At(Index); }
        /// <summary>
        /// Axes, ChartArea, Legend and ChartGroups return blank objects whose unmodelled members
        /// answer empty strings, whatever the chart holds, while Excel returns the chart's real
        /// parts.
        /// </summary>
        public object Axes(object Type = null, object AxisGroup = null) { return new OfficeObject(); }
        public object ChartArea { get { return new OfficeObject(); } }
        public object Legend { get { return new OfficeObject(); } }
        public object ChartGroups(object Index = null) { return new OfficeObject(); }
    }

    public class ChartTitle : OfficeObject
    {
        public object Text { get; set; }
        public object Caption { get { return Text; } }
        public object Characters(object Start = null, object Length = null) { return this; }
        /// <summary>
        /// The title's font always reads as Calibri 11 regular here, whatever the chart file sets,
        /// while Excel reports the title's actual font.
        /// </summary>
        public Font Font { get { return Font.From(null, this); } }
    }

    public class Series : OfficeObject
    {
        public string Name { get; set; }
        public object Formula { get; set; }
    }
}

namespace Microsoft.Office.Interop.Excel
{
    /// <summary>The interop's interface names that the code declares with.</summary>
    public class _Workbook : Workbook { public _Workbook(Application app, string file) : base(app, file) { } }
}
