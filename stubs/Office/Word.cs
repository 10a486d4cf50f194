// Stand-in for Microsoft Word 2016 (Microsoft.Office.Interop.Word): Documents.Open reads the .docx file through
// DocumentFormat.OpenXml: paragraphs with their text, fonts and alignment, tables, pictures, sections' page
// setup and the document properties. See Core.cs for late binding and collections.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using DocumentFormat.OpenXml.Packaging;
using Microsoft.Office.Core;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Microsoft.Office.Interop.Word
{
    /// <summary>
    /// Documents.Open copies the paragraphs, tables, drawings and section properties of a .docx
    /// into a Document. Paragraph, Range, Font, Table and PageSetup then answer from those copies.
    /// Formatting comes from direct paragraph and run properties, the first paragraph's own style
    /// and the document defaults. Nothing is ever written back to the file.
    /// </summary>
    public enum WdSaveOptions { wdDoNotSaveChanges = 0, wdPromptToSaveChanges = -2, wdSaveChanges = -1 }

    [ProgId("Word.Application")]
    public class Application : OfficeObject, _Application
    {
        public Application() { Documents = new Documents(this); }
        public Documents Documents { get; private set; }
        public bool Visible { get; set; }
        public object DisplayAlerts { get; set; }
        public Document ActiveDocument { get { return Documents.Last; } }
        /// <summary>
        /// Quit ignores its arguments and only empties Documents, unlike Word, which honours
        /// SaveChanges and ends the application.
        /// </summary>
        public void Quit(object SaveChanges = null, object OriginalFormat = null, object RouteDocument = null) { Documents.Close(); }
    }

    /// <summary>The interface the interop assembly names beside Application (callers cast to it to Quit).</summary>
    public interface _Application { void Quit(object SaveChanges = null, object OriginalFormat = null, object RouteDocument = null); }

    public class Documents : OfficeCollection<Document>
    {
        readonly Application _app;
        public Documents(Application app) { _app = app; Application = app; }

        /// <summary>
        /// Every argument but FileName is ignored, so ReadOnly, passwords and Format have none of
        /// the effect they have in Word.
        /// </summary>
        public Document Open(object FileName, object ConfirmConversions = null, object ReadOnly = null, object AddToRecentFiles = null,
            object PasswordDocument = null, object PasswordTemplate = null, object Revert = null, object WritePasswordDocument = null,
            object WritePasswordTemplate = null, object Format = null, object Encoding = null, object Visible = null,
            object OpenAndRepair = null, object DocumentDirection = null, object NoEncodingDialog = null, object XMLTransform = null)
        {
            var d = new Document(_app, Convert.ToString(FileName));
            Add(d);
            return d;
        }

        public void Close(object SaveChanges = null, object OriginalFormat = null, object RouteDocument = null) { Items.Clear(); }
        internal void Drop(Document d) { Remove(d); }
    }

    public class Document : OfficeObject, _Document
    {
        readonly List<W.Paragraph> _paras = new List<W.Paragraph>();
        internal W.Styles Styles;

        public Document(Application app, string file)
        {
            Application = app; Parent = app;
            FullName = file;
            Name = System.IO.Path.GetFileName(file.Replace('\\', '/'));
            Path = System.IO.Path.GetDirectoryName(file.Replace('\\', '/'));
            BuiltInDocumentProperties = new DocumentProperties();
            Tables = new OfficeCollection<object>();
            InlineShapes = new OfficeCollection<object>();
            Shapes = new OfficeCollection<object>();
            Sections = new OfficeCollection<object>();
            using (var doc = WordprocessingDocument.Open(new MemoryStream(File.ReadAllBytes(file)), false))
            {
                var main = doc.MainDocumentPart;
                Styles = main.StyleDefinitionsPart == null ? null : main.StyleDefinitionsPart.Styles;
                var body = main.Document.Body;
                _paras.AddRange(body.Descendants<W.Paragraph>().Select(p => (W.Paragraph)p.CloneNode(true)));
                foreach (W.Table t in body.Elements<W.Table>()) Tables.Add(new Table(this, (W.Table)t.CloneNode(true)));
                foreach (var d in body.Descendants<DocumentFormat.OpenXml.Drawing.Wordprocessing.Inline>())
                    InlineShapes.Add(new OfficeObject());
                foreach (var d in body.Descendants<DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor>())
                    Shapes.Add(new OfficeObject());
                var sects = body.Descendants<W.SectionProperties>().ToList();
                foreach (var s in sects) Sections.Add(new Section(new PageSetup((W.SectionProperties)s.CloneNode(true))));
                PageSetup = new PageSetup(sects.LastOrDefault());
                var core = doc.PackageProperties;
                foreach (var kv in new Dictionary<string, object> { { "Title", core.Title }, { "Subject", core.Subject }, { "Author", core.Creator },
                    { "Keywords", core.Keywords }, { "Comments", core.Description }, { "Category", core.Category }, { "Last Author", core.LastModifiedBy } })
                    BuiltInDocumentProperties.Add(new DocumentProperty { Name = kv.Key, Value = kv.Value ?? "" });
                if (doc.ExtendedFilePropertiesPart != null && doc.ExtendedFilePropertiesPart.Properties.Company != null)
                    BuiltInDocumentProperties.Add(new DocumentProperty { Name = "Company", Value = doc.ExtendedFilePropertiesPart.Properties.Company.Text });
            }
            Paragraphs = new OfficeCollection<Paragraph>(_paras.Select(p => new Paragraph(this, p)));
        }

        public string Name { get; private set; }
        public string FullName { get; private set; }
        public string Path { get; private set; }
        public bool Saved { get; set; }
        public OfficeCollection<Paragraph> Paragraphs { get; private set; }
        public DocumentProperties BuiltInDocumentProperties { get; private set; }
        public OfficeCollection<object> Tables { get; private set; }
        public OfficeCollection<object> InlineShapes { get; private set; }
        public OfficeCollection<object> Shapes { get; private set; }
        public OfficeCollection<object> Sections { get; private set; }
        public PageSetup PageSetup { get; private set; }
        public Range Content { get { return new Range(this, _paras); } }
        /// <summary>
        /// Start and End are ignored and the whole content comes back, unlike Word, which gives the
        /// range between those character positions.
        /// </summary>
        public Range Range(object Start = null, object End = null) { return Content; }
        public void Activate() { }
        public void Close(object SaveChanges = null, object OriginalFormat = null, object RouteDocument = null) { ((Application)Application).Documents.Drop(this); }
    }

    /// <summary>The interface the interop assembly names beside Document (callers cast to it to Close).</summary>
    public interface _Document { void Close(object SaveChanges = null, object OriginalFormat = null, object RouteDocument = null); }

    public class Section : OfficeObject
    {
        public Section(PageSetup ps) { PageSetup = ps; }
        public PageSetup PageSetup { get; private set; }
    }

    /// <summary>Sizes in points, as Word gives them (the file holds twentieths of a point).</summary>
    public class PageSetup : OfficeObject
    {
        public PageSetup(W.SectionProperties s)
        {
            var size = s == null ? null : s.GetFirstChild<W.PageSize>();
            var m = s == null ? null : s.GetFirstChild<W.PageMargin>();
            PageWidth = size != null && size.Width != null ? size.Width.Value / 20.0 : 612.0;
            PageHeight = size != null && size.Height != null ? size.Height.Value / 20.0 : 792.0;
            Orientation = size != null && size.Orient != null && size.Orient.Value == W.PageOrientationValues.Landscape ? 1 : 0;
            TopMargin = m != null && m.Top != null ? m.Top.Value / 20.0 : 72.0;
            BottomMargin = m != null && m.Bottom != null ? m.Bottom.Value / 20.0 : 72.0;
            LeftMargin = m != null && m.Left != null ? m.Left.Value / 20.0 : 90.0;
            RightMargin = m != null && m.Right != null ? m.Right.Value / 20.0 : 90.0;
            HeaderDistance = m != null && m.Header != null ? m.Header.Value / 20.0 : 36.0;
            FooterDistance = m != null && m.Footer != null ? m.Footer.Value / 20.0 : 36.0;
            var cols = s == null ? null : s.GetFirstChild<W.Columns>();
            TextColumns = new OfficeObject();
        }
        public object Orientation { get; set; }
        public object PageWidth { get; set; }
        public object PageHeight { get; set; }
        public object TopMargin { get; set; }
        public object BottomMargin { get; set; }
        public object LeftMargin { get; set; }
        public object RightMargin { get; set; }
        public object HeaderDistance { get; set; }
        public object FooterDistance { get; set; }
        public object TextColumns { get; set; }
    }

    public class Paragraph : OfficeObject
    {
        readonly Document _doc;
        internal readonly W.Paragraph P;
        public Paragraph(Document doc, W.Paragraph p) { _doc = doc; P = p; Parent = doc; }

        W.ParagraphProperties Props { get { return P.ParagraphProperties; } }
        public Range Range { get { return new Range(_doc, new[] { P }); } }
        public object Alignment
        {
            get
            {
                var j = Props == null || Props.Justification == null ? null : Props.Justification.Val;
                if (j == null) return 0;
                var v = j.Value;
                return v == W.JustificationValues.Center ? 1 : v == W.JustificationValues.Right ? 2 : v == W.JustificationValues.Both ? 3 : v == W.JustificationValues.Distribute ? 4 : 0;
            }
        }
        /// <summary>
        /// Gives the style id from the file (such as Heading1), which can differ from the style
        /// name that Word gives.
        /// </summary>
        public object Style { get { return Props == null || Props.ParagraphStyleId == null ? "Normal" : (object)Props.ParagraphStyleId.Val.Value; } }
        public object SpaceBefore { get { var s = Props == null ? null : Props.SpacingBetweenLines; return s == null || s.Before == null ? 0.0 : double.Parse(s.Before.Value) / 20; } }
        public object SpaceAfter { get { var s = Props == null ? null : Props.SpacingBetweenLines; return s == null || s.After == null ? 0.0 : double.Parse(s.After.Value) / 20; } }
        public object LineSpacing { get { var s = Props == null ? null : Props.SpacingBetweenLines; return s == null || s.Line == null ? 12.0 : double.Parse(s.Line.Value) / 20; } }
        public object LeftIndent { get { var i = Props == null ? null : Props.Indentation; return i == null || i.Left == null ? 0.0 : double.Parse(i.Left.Value) / 20; } }
        public object RightIndent { get { var i = Props == null ? null : Props.Indentation; return i == null || i.Right == null ? 0.0 : double.Parse(i.Right.Value) / 20; } }
        public object FirstLineIndent
        {
            get
            {
                var i = Props == null ? null : Props.Indentation;
                if (i == null) return 0.0;
                if (i.FirstLine != null) return double.Parse(i.FirstLine.Value) / 20;
                if (i.Hanging != null) return -double.Parse(i.Hanging.Value) / 20;
                return 0.0;
            }
        }
        /// <summary>
        /// Only direct paragraph properties are read, so a paragraph whose outline level comes from
        /// its style gives 10 here, where Word reports the style's level.
        /// </summary>
        public object OutlineLevel { get { return Props == null || Props.OutlineLevel == null ? 10 : Props.OutlineLevel.Val.Value + 1; } }
        public Paragraph Format { get { return this; } }
    }

    /// <summary>Text of paragraphs, ending each with a paragraph mark as Word does.</summary>
    public class Range : OfficeObject
    {
        readonly Document _doc;
        readonly IList<W.Paragraph> _paras;
        public Range(Document doc, IList<W.Paragraph> paras) { _doc = doc; _paras = paras; Parent = doc; }

        /// <summary>
        /// The setter ignores the value, unlike Word, which replaces the range's text.
        /// </summary>
        public object Text { get { return string.Concat(_paras.Select(p => string.Concat(p.Descendants<W.Text>().Select(t => t.Text)) + (_character ? "" : "\r"))); } set { } }
        /// <summary>
        /// Always 0, even for a paragraph or character range, where Word gives the range's position
        /// in the document.
        /// </summary>
        public int Start { get { return 0; } }
        public int End { get { return Convert.ToString(Text).Length; } }
        public OfficeCollection<Paragraph> Paragraphs { get { return new OfficeCollection<Paragraph>(_paras.Select(p => new Paragraph(_doc, p))); } }
        public Paragraph ParagraphFormat { get { return new Paragraph(_doc, _paras.FirstOrDefault() ?? new W.Paragraph()); } }
        public object Bold { get { return Font.Bold; } }

        /// <summary>Characters(n): the n-th character (from 1) with the font of the run that holds it.</summary>
        public Range Characters(int Index)
        {
            // Only run text is counted, so paragraph marks, which Word counts as characters, are
            // skipped. For paragraphs "ab" and "c", Characters(3) is "c" here but the first
            // paragraph mark in Word.
            foreach (var run in _paras.SelectMany(p => p.Descendants<W.Run>()))
            {
                string t = string.Concat(run.Descendants<W.Text>().Select(x => x.Text));
                if (Index <= t.Length)
                {
                    var r = new W.Run(new W.Text(t.Substring(Index - 1, 1)));
                    if (run.RunProperties != null) r.PrependChild(run.RunProperties.CloneNode(true));
                    var p = new W.Paragraph(r);
                    var pp = run.Ancestors<W.Paragraph>().First().ParagraphProperties;
                    if (pp != null) p.PrependChild(pp.CloneNode(true));
                    return new Range(_doc, new[] { p }) { _character = true };
                }
                Index -= t.Length;
            }
            throw new ArgumentOutOfRangeException("Index");
        }
        bool _character;
        public object Italic { get { return Font.Italic; } }

        /// <summary>The first run's font, over the paragraph style's and the document's defaults.</summary>
        public Font Font
        {
            get
            {
                // The first run holding text decides every property, where Word gives wdUndefined
                // for one that differs across the range. Styles a paragraph style is based on, and
                // run character styles, are not followed as Word does.
                var f = new Font { Parent = this, Name = "Times New Roman", Size = 10.0, Bold = 0, Italic = 0, Underline = 0, Color = -16777216 };
                if (_doc.Styles != null)
                {
                    var dd = _doc.Styles.DocDefaults;
                    var rpr = dd == null || dd.RunPropertiesDefault == null || dd.RunPropertiesDefault.RunPropertiesBaseStyle == null ? null : dd.RunPropertiesDefault.RunPropertiesBaseStyle;
                    if (rpr != null) f.Apply(rpr);
                    var p = _paras.FirstOrDefault();
                    string sid = p == null || p.ParagraphProperties == null || p.ParagraphProperties.ParagraphStyleId == null ? null : p.ParagraphProperties.ParagraphStyleId.Val.Value;
                    var style = _doc.Styles.Elements<W.Style>().FirstOrDefault(s => sid == null ? s.Default != null && s.Default.Value && s.Type.Value == W.StyleValues.Paragraph : s.StyleId == sid);
                    if (style != null && style.StyleRunProperties != null) f.Apply(style.StyleRunProperties);
                }
                var run = _paras.SelectMany(p => p.Descendants<W.Run>()).FirstOrDefault(r => r.Descendants<W.Text>().Any());
                if (run != null && run.RunProperties != null) f.Apply(run.RunProperties);
                return f;
            }
        }
    }

    public class Font : OfficeObject
    {
        public object Name { get; set; }
        public object NameFarEast { get; set; }
        public object Size { get; set; }
        public object Bold { get; set; }
        public object Italic { get; set; }
        public object Underline { get; set; }
        public object Color { get; set; }

        internal void Apply(DocumentFormat.OpenXml.OpenXmlElement rpr)
        {
            var fonts = rpr.GetFirstChild<W.RunFonts>();
            if (fonts != null)
            {
                if (fonts.Ascii != null) Name = fonts.Ascii.Value;
                if (fonts.EastAsia != null) NameFarEast = fonts.EastAsia.Value;
            }
            var sz = rpr.GetFirstChild<W.FontSize>(); if (sz != null) Size = double.Parse(sz.Val.Value) / 2;
            var b = rpr.GetFirstChild<W.Bold>(); if (b != null) Bold = b.Val == null || b.Val.Value ? -1 : 0;
            var i = rpr.GetFirstChild<W.Italic>(); if (i != null) Italic = i.Val == null || i.Val.Value ? -1 : 0;
            var u = rpr.GetFirstChild<W.Underline>(); if (u != null) Underline = u.Val == null || u.Val.Value != W.UnderlineValues.None ? 1 : 0;
            var c = rpr.GetFirstChild<W.Color>();
            if (c != null && c.Val != null && c.Val.Value != "auto")
            {
                int v = int.Parse(c.Val.Value, System.Globalization.NumberStyles.HexNumber);
                Color = ((v & 0xFF) << 16) | (v & 0xFF00) | ((v >> 16) & 0xFF);
            }
            if (NameFarEast == null) NameFarEast = Name;
        }
    }

    public class Table : OfficeObject
    {
        readonly Document _doc;
        readonly W.Table _t;
        public Table(Document doc, W.Table t) { _doc = doc; _t = t; Parent = doc; }
        public OfficeCollection<object> Rows { get { return new OfficeCollection<object>(_t.Elements<W.TableRow>().Select(r => (object)new OfficeObject())); } }
        public OfficeCollection<object> Columns { get { return new OfficeCollection<object>((_t.GetFirstChild<W.TableGrid>() ?? new W.TableGrid()).Elements<W.GridColumn>().Select(c => (object)new OfficeObject())); } }
        public object Cell(int Row, int Column)
        {
            var tc = _t.Elements<W.TableRow>().ElementAt(Row - 1).Elements<W.TableCell>().ElementAt(Column - 1);
            // Each cell paragraph ends in "\r" only, while Word ends a cell's range text with a
            // paragraph mark and a cell-end mark, character 7.
            return new Cell { Range = new Range(_doc, tc.Elements<W.Paragraph>().ToList()) };
        }
        public Range Range { get { return new Range(_doc, _t.Descendants<W.Paragraph>().ToList()); } }
    }

    public class Cell : OfficeObject { public Range Range { get; set; } }
}
