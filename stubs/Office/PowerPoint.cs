// Stand-in for Microsoft PowerPoint 2016 (Microsoft.Office.Interop.PowerPoint): Presentations.Open reads the
// .pptx file through DocumentFormat.OpenXml: slides, their shapes (names, types, positions, text, fonts,
// hyperlinks), transitions and entrance animations, and the slide size. See Core.cs for late binding and collections.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using Microsoft.Office.Core;
using A = DocumentFormat.OpenXml.Drawing;
using P = DocumentFormat.OpenXml.Presentation;

namespace Microsoft.Office.Interop.PowerPoint
{
    public enum PpWindowState { ppWindowNormal = 1, ppWindowMinimized = 2, ppWindowMaximized = 3 }
    public enum PpSaveAsFileType { ppSaveAsDefault = 11, ppSaveAsOpenXMLPresentation = 24 }

    [ProgId("PowerPoint.Application")]
    public class Application : OfficeObject
    {
        public Application() { Presentations = new Presentations(this); }
        public Presentations Presentations { get; private set; }
        public MsoTriState Visible { get; set; }
        public PpWindowState WindowState { get; set; }
        public Presentation ActivePresentation
        {
            get
            {
                if (Presentations.Count == 0) throw new COMException("No presentation is open.");
                return Presentations.Last;
            }
        }
        /// <summary>
        /// Quit here only clears the open presentations and ends no process, unlike PowerPoint,
        /// whose Quit closes the application itself.
        /// </summary>
        public void Quit() { Presentations.CloseAll(); }
    }

    public class Presentations : OfficeCollection<Presentation>
    {
        readonly Application _app;
        public Presentations(Application app) { _app = app; Application = app; }
        /// <summary>
        /// ReadOnly, Untitled and WithWindow are ignored here, unlike PowerPoint, which opens the
        /// file read-only, untitled or without a window as they ask.
        /// </summary>
        public Presentation Open(string FileName, MsoTriState ReadOnly = MsoTriState.msoFalse, MsoTriState Untitled = MsoTriState.msoFalse, MsoTriState WithWindow = MsoTriState.msoTrue)
        {
            var p = new Presentation(_app, FileName);
            Add(p);
            return p;
        }
        internal void CloseAll() { Items.Clear(); }
    }

    public class Presentation : OfficeObject
    {
        public Presentation(Application app, string file)
        {
            Application = app; Parent = app;
            FullName = file;
            Name = System.IO.Path.GetFileName(file.Replace('\\', '/'));
            Path = System.IO.Path.GetDirectoryName(file.Replace('\\', '/'));
            Slides = new OfficeCollection<Slide>();
            PageSetup = new PageSetup();
            using (var doc = PresentationDocument.Open(new MemoryStream(File.ReadAllBytes(file)), false))
            {
                var pres = doc.PresentationPart;
                var size = pres.Presentation.SlideSize;
                if (size != null) { PageSetup.SlideWidth = size.Cx / 12700f; PageSetup.SlideHeight = size.Cy / 12700f; }
                int n = 0;
                foreach (P.SlideId id in pres.Presentation.SlideIdList.Elements<P.SlideId>())
                    Slides.Add(new Slide(this, (SlidePart)pres.GetPartById(id.RelationshipId), ++n, id.Id));
                if (pres.SlideMasterParts.Any()) { var m = pres.SlideMasterParts.First(); SlideMaster = new Master(m.SlideMaster.CommonSlideData, m); }
                HandoutMaster = pres.HandoutMasterPart == null ? new Master(null, null) : new Master(pres.HandoutMasterPart.HandoutMaster.CommonSlideData, pres.HandoutMasterPart);
                NotesMaster = pres.NotesMasterPart == null ? new Master(null, null) : new Master(pres.NotesMasterPart.NotesMaster.CommonSlideData, pres.NotesMasterPart);
            }
        }

        public string Name { get; private set; }
        public string FullName { get; private set; }
        public string Path { get; private set; }
        public OfficeCollection<Slide> Slides { get; private set; }
        public PageSetup PageSetup { get; private set; }
        public object SlideMaster { get; private set; }
        public Master HandoutMaster { get; private set; }
        public Master NotesMaster { get; private set; }
        /// <summary>A .pptx file has no title master.</summary>
        public MsoTriState HasTitleMaster { get { return MsoTriState.msoFalse; } }
        public Master TitleMaster { get { throw new COMException("This presentation has no title master."); } }
        /// <summary>
        /// Each read gives a new empty object with none of the members of PowerPoint's
        /// SlideShowSettings, which holds the presentation's show settings.
        /// </summary>
        public object SlideShowSettings { get { return new OfficeObject(); } }
        /// <summary>
        /// Windows is always an empty collection here, unlike PowerPoint, which lists the document
        /// windows open on the presentation.
        /// </summary>
        public object Windows { get { return new OfficeCollection<object>(); } }
        public MsoTriState Saved { get; set; }
        public void Close() { ((Application)Application).Presentations.Remove(this); }
    }

    public class PageSetup : OfficeObject
    {
        public float SlideWidth { get; set; } = 720;
        public float SlideHeight { get; set; } = 540;
    }

    public class Master : OfficeObject
    {
        public Master(P.CommonSlideData data, OpenXmlPart part)
        {
            Shapes = data == null ? new Shapes() : new Shapes(data.ShapeTree, part);
            Name = data == null || data.Name == null ? "" : data.Name.Value;
        }
        public string Name { get; private set; }
        public Shapes Shapes { get; private set; }
    }

    public class Slide : OfficeObject
    {
        public Slide(Presentation pres, SlidePart part, int index, uint id)
        {
            Parent = pres; Application = pres.Application;
            SlideIndex = index; SlideNumber = index; SlideID = (int)id;
            var s = part.Slide;
            Name = s.CommonSlideData.Name == null ? "Slide" + index : s.CommonSlideData.Name.Value;
            Shapes = new Shapes(s.CommonSlideData.ShapeTree, part);
            SlideShowTransition = new SlideShowTransition(s.Transition ?? s.Descendants<P.Transition>().FirstOrDefault());
            TimeLine = new TimeLine(s.Timing, Shapes);
            var layout = part.SlideLayoutPart;
            Layout = layout == null || layout.SlideLayout.Type == null ? 0 : (int)layout.SlideLayout.Type.Value;
            CustomLayout = new OfficeObject();
            NotesText = part.NotesSlidePart == null ? "" : string.Join("\r", part.NotesSlidePart.NotesSlide.Descendants<A.Paragraph>().Select(p => string.Concat(p.Descendants<A.Text>().Select(t => t.Text))));
        }
        public string Name { get; private set; }
        public int SlideIndex { get; private set; }
        public int SlideNumber { get; private set; }
        public int SlideID { get; private set; }
        public object Layout { get; private set; }
        public object CustomLayout { get; private set; }
        public Shapes Shapes { get; private set; }
        public SlideShowTransition SlideShowTransition { get; private set; }
        public TimeLine TimeLine { get; private set; }
        internal string NotesText;
        /// <summary>
        /// Select does nothing in this stub, unlike PowerPoint, which selects the slide in the
        /// active window.
        /// </summary>
        public void Select() { }
    }

    /// <summary>Transition effect numbers as PowerPoint's PpEntryEffect gives them, for the effects the files name.</summary>
    public class SlideShowTransition : OfficeObject
    {
        static readonly Dictionary<string, int> Effects = new Dictionary<string, int> {
            { "cut", 257 }, { "random", 513 }, { "blinds", 769 }, { "checker", 1025 }, { "cover", 1281 }, { "dissolve", 1537 },
            { "fade", 1793 }, { "pull", 2049 }, { "randomBar", 2305 }, { "strips", 2561 }, { "wipe", 2817 }, { "zoom", 3073 },
            { "split", 3585 }, { "push", 3852 }, { "circle", 3845 }, { "diamond", 3846 }, { "plus", 3847 }, { "wedge", 3848 }, { "wheel", 3857 }, { "newsflash", 3850 } };

        public SlideShowTransition(P.Transition t)
        {
            EntryEffect = 0;
            if (t == null) return;
            var effect = t.ChildElements.FirstOrDefault(e => !(e is P.SoundAction));
            if (effect != null) { int v; EntryEffect = Effects.TryGetValue(effect.LocalName, out v) ? v : 1793; }
            if (t.AdvanceAfterTime != null) { AdvanceOnTime = MsoTriState.msoTrue; AdvanceTime = int.Parse(t.AdvanceAfterTime.Value) / 1000f; }
            if (t.AdvanceOnClick != null) AdvanceOnClick = t.AdvanceOnClick.Value ? MsoTriState.msoTrue : MsoTriState.msoFalse;
            var dur = t.GetAttributes().FirstOrDefault(a => a.LocalName == "dur");
            if (dur.Value != null) Duration = int.Parse(dur.Value) / 1000f;
        }
        public int EntryEffect { get; set; }
        public object Speed { get; set; } = 3;
        public float Duration { get; set; }
        public MsoTriState AdvanceOnTime { get; set; }
        public MsoTriState AdvanceOnClick { get; set; } = MsoTriState.msoTrue;
        public float AdvanceTime { get; set; }
        public MsoTriState Hidden { get; set; }
    }

    public class TimeLine : OfficeObject
    {
        public TimeLine(P.Timing timing, Shapes shapes)
        {
            MainSequence = new Sequence();
            if (timing == null) return;
            foreach (var ctn in timing.Descendants<P.CommonTimeNode>().Where(c => c.PresetClass != null))
            {
                var target = ctn.Descendants<P.ShapeTarget>().FirstOrDefault();
                var shape = target == null ? null : shapes.Cast<Shape>().FirstOrDefault(s => s.Id.ToString() == target.ShapeId.Value);
                MainSequence.Add(new Effect { EffectType = ctn.PresetId == null ? 0 : ctn.PresetId.Value, Shape = shape, Parent = MainSequence,
                    Exit = ctn.PresetClass.Value == P.TimeNodePresetClassValues.Exit ? MsoTriState.msoTrue : MsoTriState.msoFalse });
            }
        }
        public Sequence MainSequence { get; private set; }
    }

    public class Sequence : OfficeCollection<Effect> { }

    public class Effect : OfficeObject
    {
        public int EffectType { get; set; }
        public Shape Shape { get; set; }
        public MsoTriState Exit { get; set; }
        /// <summary>
        /// Timing gives a new empty object here, unlike PowerPoint's Effect.Timing, which holds the
        /// effect's duration, delay and trigger.
        /// </summary>
        public object Timing { get { return new OfficeObject(); } }
    }

    public class Shapes : OfficeCollection<Shape>
    {
        public Shapes() { }
        public Shapes(OpenXmlElement tree, OpenXmlPart part)
        {
            foreach (var e in tree.ChildElements)
                if (e is P.Shape || e is P.Picture || e is P.GraphicFrame || e is P.GroupShape || e is P.ConnectionShape)
                    Add(new Shape(e, part));
        }
        /// <summary>
        /// With no index this gives only the first shape, unlike PowerPoint, where Range() with no
        /// argument covers every shape on the slide; an index also gives a single Shape here, not a
        /// ShapeRange.
        /// </summary>
        public Shape Range(object Index = null) { return At(Index ?? 1); }
    }

    public class Shape : OfficeObject
    {
        public Shape(OpenXmlElement e, OpenXmlPart part)
        {
            var nv = e.Descendants<P.NonVisualDrawingProperties>().FirstOrDefault();
            Name = nv == null ? "" : nv.Name.Value;
            Id = nv == null ? 0 : (int)nv.Id.Value;
            AlternativeText = nv == null || nv.Description == null ? "" : nv.Description.Value;
            var xfrm = e.Descendants<A.Offset>().FirstOrDefault();
            var ext = e.Descendants<A.Extents>().FirstOrDefault();
            if (xfrm != null) { Left = xfrm.X / 12700f; Top = xfrm.Y / 12700f; }
            if (ext != null) { Width = ext.Cx / 12700f; Height = ext.Cy / 12700f; }
            var x2 = e.Descendants<A.Transform2D>().FirstOrDefault();
            Rotation = x2 == null || x2.Rotation == null ? 0f : x2.Rotation.Value / 60000f;
            var ph = e.Descendants<P.PlaceholderShape>().FirstOrDefault();
            if (e is P.GroupShape) { Type = MsoShapeType.msoGroup; GroupItems = new Shapes(e, part); }
            else if (e is P.Picture) Type = MsoShapeType.msoPicture;
            else if (e is P.GraphicFrame)
            {
                var uri = e.Descendants<A.GraphicData>().Select(g => g.Uri.Value).FirstOrDefault() ?? "";
                Type = uri.EndsWith("/table") ? MsoShapeType.msoTable : uri.EndsWith("/chart") ? MsoShapeType.msoChart : uri.EndsWith("/diagram") ? MsoShapeType.msoSmartArt : MsoShapeType.msoEmbeddedOLEObject;
            }
            else if (ph != null) Type = MsoShapeType.msoPlaceholder;
            else if (e is P.ConnectionShape) Type = MsoShapeType.msoLine;
            else Type = e.Descendants<P.NonVisualShapeDrawingProperties>().Any(n => n.TextBox != null && n.TextBox.Value) ? MsoShapeType.msoTextBox : MsoShapeType.msoAutoShape;
            HasTable = Type == MsoShapeType.msoTable ? MsoTriState.msoTrue : MsoTriState.msoFalse;
            HasChart = Type == MsoShapeType.msoChart ? MsoTriState.msoTrue : MsoTriState.msoFalse;
            HasSmartArt = Type == MsoShapeType.msoSmartArt ? MsoTriState.msoTrue : MsoTriState.msoFalse;
            var body = e.GetFirstChild<P.TextBody>();
            HasTextFrame = body != null ? MsoTriState.msoTrue : MsoTriState.msoFalse;
            TextFrame = new TextFrame(body, part);
            var click = e.Descendants<A.HyperlinkOnClick>().FirstOrDefault(h => h.Parent is P.NonVisualDrawingProperties);
            _link = Hyperlink.From(click, part);
        }
        readonly Hyperlink _link;

        public string Name { get; set; }
        public int Id { get; private set; }
        public MsoShapeType Type { get; private set; }
        public float Left { get; set; }
        public float Top { get; set; }
        public float Width { get; set; }
        public float Height { get; set; }
        public float Rotation { get; set; }
        public string AlternativeText { get; set; }
        public MsoTriState HasTextFrame { get; private set; }
        public MsoTriState HasTable { get; private set; }
        public MsoTriState HasChart { get; private set; }
        public MsoTriState HasSmartArt { get; private set; }
        public TextFrame TextFrame { get; private set; }
        public TextFrame TextFrame2 { get { return TextFrame; } }
        public Shapes GroupItems { get; private set; }
        /// <summary>
        /// Index is ignored, so mouse-over and mouse-click settings both give the click hyperlink,
        /// unlike PowerPoint, which keeps a separate setting for each.
        /// </summary>
        public object ActionSettings(object Index = null) { return new ActionSetting { Hyperlink = _link }; }
        public void Select() { }
    }

    public class ActionSetting : OfficeObject
    {
        public Hyperlink Hyperlink { get; set; }
        public object Action { get { return Hyperlink.Address != "" || Hyperlink.SubAddress != "" ? 7 : 0; } }
    }

    public class Hyperlink : OfficeObject
    {
        public string Address { get; set; } = "";
        public string SubAddress { get; set; } = "";
        public string ScreenTip { get; set; } = "";

        internal static Hyperlink From(A.HyperlinkType h, OpenXmlPart part)
        {
            var link = new Hyperlink();
            if (h == null) return link;
            if (h.Tooltip != null) link.ScreenTip = h.Tooltip.Value;
            if (h.Id != null && h.Id.Value != "")
            {
                var ext = part.HyperlinkRelationships.FirstOrDefault(r => r.Id == h.Id.Value);
                if (ext != null) link.Address = ext.Uri.OriginalString;
                else
                {
                    var target = part.Parts.FirstOrDefault(p => p.RelationshipId == h.Id.Value).OpenXmlPart as SlidePart;
                    if (target != null) link.SubAddress = target.Uri.OriginalString;
                }
            }
            return link;
        }
    }

    public class TextFrame : OfficeObject
    {
        public TextFrame(P.TextBody body, OpenXmlPart part)
        {
            var paras = body == null ? new List<A.Paragraph>() : body.Elements<A.Paragraph>().ToList();
            TextRange = new TextRange(paras, part);
            HasText = TextRange.Text.Length > 0 ? MsoTriState.msoTrue : MsoTriState.msoFalse;
            var bp = body == null ? null : body.BodyProperties;
            WordWrap = bp == null || bp.Wrap == null || bp.Wrap.Value != A.TextWrappingValues.None ? MsoTriState.msoTrue : MsoTriState.msoFalse;
        }
        public MsoTriState HasText { get; private set; }
        public MsoTriState WordWrap { get; private set; }
        public TextRange TextRange { get; private set; }
    }

    public class TextRange : OfficeObject
    {
        readonly List<A.Paragraph> _paras;
        readonly OpenXmlPart _part;
        public TextRange(List<A.Paragraph> paras, OpenXmlPart part)
        {
            _paras = paras; _part = part;
            Text = string.Join("\r", paras.Select(p => string.Concat(p.Descendants<A.Text>().Select(t => t.Text))));
        }
        /// <summary>
        /// Setting Text changes only this string, not the paragraphs behind it, so Count and Font
        /// still read the text as loaded, unlike PowerPoint, where setting Text rewrites the range.
        /// </summary>
        public string Text { get; set; }
        public int Length { get { return Text.Length; } }
        /// <summary>
        /// Length is ignored and at most one paragraph is returned, unlike PowerPoint, which
        /// returns Length paragraphs from Start.
        /// </summary>
        public TextRange Paragraphs(object Start = null, object Length = null)
        {
            if (Start == null) return this;
            int i = Convert.ToInt32(Start) - 1;
            return new TextRange(i < _paras.Count ? new List<A.Paragraph> { _paras[i] } : new List<A.Paragraph>(), _part);
        }
        public int Count { get { return _paras.Count; } }
        public object ActionSettings(object Index = null)
        {
            var click = _paras.SelectMany(p => p.Descendants<A.HyperlinkOnClick>()).FirstOrDefault();
            return new ActionSetting { Hyperlink = Hyperlink.From(click, _part) };
        }
        public object ParagraphFormat
        {
            get
            {
                // Only properties written on the paragraphs themselves are read; alignment that
                // comes from the layout, master or theme falls back to 1 here, unlike PowerPoint,
                // which reports the effective alignment.
                var pp = _paras.Select(p => p.ParagraphProperties).FirstOrDefault(x => x != null);
                var f = new ParagraphFormat { Alignment = 1 };
                if (pp != null && pp.Alignment != null)
                {
                    var a = pp.Alignment.Value;
                    f.Alignment = a == A.TextAlignmentTypeValues.Center ? 2 : a == A.TextAlignmentTypeValues.Right ? 3 : a == A.TextAlignmentTypeValues.Justified ? 4 : 1;
                }
                return f;
            }
        }

        /// <summary>The first run's font (size in points, bold as MsoTriState).</summary>
        public Font Font
        {
            get
            {
                // Only the first run's own properties are read, so inherited fonts fall back to
                // these fixed defaults and a range of mixed formatting reports its first run,
                // unlike PowerPoint, which gives the effective font and a mixed value for mixed
                // ranges.
                var f = new Font { Name = "Calibri", Size = 18f, Bold = MsoTriState.msoFalse, Italic = MsoTriState.msoFalse, Underline = MsoTriState.msoFalse };
                var rp = _paras.SelectMany(p => p.Descendants<A.RunProperties>()).FirstOrDefault();
                if (rp != null)
                {
                    if (rp.FontSize != null) f.Size = rp.FontSize.Value / 100f;
                    if (rp.Bold != null) f.Bold = rp.Bold.Value ? MsoTriState.msoTrue : MsoTriState.msoFalse;
                    if (rp.Italic != null) f.Italic = rp.Italic.Value ? MsoTriState.msoTrue : MsoTriState.msoFalse;
                    if (rp.Underline != null) f.Underline = rp.Underline.Value != A.TextUnderlineValues.None ? MsoTriState.msoTrue : MsoTriState.msoFalse;
                    var latin = rp.GetFirstChild<A.LatinFont>(); if (latin != null) f.Name = latin.Typeface.Value;
                    var ea = rp.GetFirstChild<A.EastAsianFont>(); f.NameFarEast = ea != null ? ea.Typeface.Value : f.Name;
                    var rgb = rp.Descendants<A.RgbColorModelHex>().FirstOrDefault();
                    if (rgb != null) { int v = int.Parse(rgb.Val.Value, System.Globalization.NumberStyles.HexNumber); f.Color.RGB = ((v & 0xFF) << 16) | (v & 0xFF00) | ((v >> 16) & 0xFF); }
                }
                return f;
            }
        }
    }

    public class ParagraphFormat : OfficeObject { public object Alignment { get; set; } }

    public class Font : OfficeObject
    {
        public string Name { get; set; }
        public string NameFarEast { get; set; }
        public float Size { get; set; }
        public MsoTriState Bold { get; set; }
        public MsoTriState Italic { get; set; }
        public MsoTriState Underline { get; set; }
        public ColorFormat Color { get; } = new ColorFormat();
    }

    public class ColorFormat : OfficeObject { public int RGB { get; set; } }
}
