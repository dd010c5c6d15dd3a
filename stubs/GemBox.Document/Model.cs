// Stand-in for GemBox.Document (no registry serves it): the document model with only the members that
// 023_BadgePreview, 033_ReportManager2 and 036_GemboxTest call. Docx.cs loads and saves DOCX, Pdf.cs renders PDF.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using GemBox.Document.Drawing;

namespace GemBox.Document
{
    /// <summary>No key is made or accepted: every copy runs unlicensed, and the callers go on after the notice.</summary>
    public static class ComponentInfo
    {
        /// <summary>
        /// The key is ignored and only a notice is printed. The library's SetLicense takes the key,
        /// including its free limited key, and sets the licence mode from it.
        /// </summary>
        public static void SetLicense(string serialKey)
        {
            Console.Error.WriteLine("GemBox.Document stand-in: licence key not accepted, working as an unlicensed copy.");
        }
    }

    public enum LengthUnit { Point, Centimeter, Inch }
    public enum HorizontalPositionAnchor { LeftMargin, Page }
    public enum VerticalPositionAnchor { TopMargin, Page }
    public enum PaperType { Letter, A4, Custom }
    public enum Orientation { Portrait, Landscape }
    public enum HorizontalAlignment { Left, Center, Right }
    public enum VerticalAlignment { Top, Center, Bottom }
    public enum UnderlineType { None, Single }
    public enum SpecialCharacterType { LineBreak, Tab }
    public enum BuiltInDocumentProperty { Title }
    public enum TextAutoFit { DoNotAutoFit, ResizeShapeToFitText }
    public enum PictureFormat { Png, Jpeg, Gif, Tiff, Bmp, Svg, Wmf, Emf }

    internal static class Units
    {
        public static double ToPoint(double v, LengthUnit u) => u == LengthUnit.Centimeter ? v * 72 / 2.54 : u == LengthUnit.Inch ? v * 72 : v;
    }

    public struct Color
    {
        public byte R, G, B;
        public Color(int r, int g, int b) { R = (byte)r; G = (byte)g; B = (byte)b; }
        public static Color Black => new Color(0, 0, 0);
        public static Color White => new Color(255, 255, 255);
        internal string Hex => $"{R:X2}{G:X2}{B:X2}";
    }

    public class Size
    {
        internal double Width, Height;
        public Size(double width, double height, LengthUnit unit) { Width = Units.ToPoint(width, unit); Height = Units.ToPoint(height, unit); }
    }

    public class HorizontalPosition
    {
        internal double Value; internal HorizontalPositionAnchor Anchor;
        public HorizontalPosition(double value, LengthUnit unit, HorizontalPositionAnchor anchor) { Value = Units.ToPoint(value, unit); Anchor = anchor; }
    }

    public class VerticalPosition
    {
        internal double Value; internal VerticalPositionAnchor Anchor;
        public VerticalPosition(double value, LengthUnit unit, VerticalPositionAnchor anchor) { Value = Units.ToPoint(value, unit); Anchor = anchor; }
    }

    public class Padding
    {
        internal double Left, Top, Right, Bottom;
        public Padding(double left, double top, double right, double bottom) { Left = left; Top = top; Right = right; Bottom = bottom; }
    }

    /// <summary>A box placed on the page, relative to the margins or the page, rotated about its centre.</summary>
    public class FloatingLayout
    {
        internal HorizontalPosition X; internal VerticalPosition Y; internal Size Size;
        public Transform Transform { get; } = new Transform();
        public FloatingLayout(HorizontalPosition x, VerticalPosition y, Size size) { X = x; Y = y; Size = size; }
    }

    public abstract class Element
    {
        readonly DocumentModel document;
        protected Element(DocumentModel document) { this.document = document; }
        public DocumentModel Document => document ?? this as DocumentModel;
        internal virtual IEnumerable<Element> Children => Enumerable.Empty<Element>();
        public ContentRange Content => new ContentRange(this);

        public IEnumerable<Element> GetChildElements(bool recursive)
        {
            foreach (var child in Children.ToList())
            {
                yield return child;
                if (recursive) foreach (var e in child.GetChildElements(true)) yield return e;
            }
        }
    }

    /// <summary>The text of an element, with replacing inside its runs.</summary>
    public class ContentRange
    {
        readonly Element element;
        internal ContentRange(Element element) { this.element = element; }
        IEnumerable<Element> All => new[] { element }.Concat(element.GetChildElements(true));

        public override string ToString() => string.Concat(All.Select(e => e is Run r ? r.Text
            : e is SpecialCharacter s ? (s.Type == SpecialCharacterType.Tab ? "\t" : "\n") : e is Paragraph && e != element ? "\n" : ""));

        public void Replace(string searchText, string replaceText)
        {
            // Matching happens inside each run on its own, so search text that is split across two
            // runs is not found. The library's Replace matches text across run boundaries.
            foreach (var run in All.OfType<Run>()) run.Text = run.Text.Replace(searchText, replaceText);
        }

        /// <summary>Puts the text in place of the content, in the format of its first run.</summary>
        public void LoadText(string text)
        {
            // Only a Run, a Paragraph or a TableCell gets the new text. For a Section or the whole
            // document nothing changes, whereas the library's LoadText replaces the content of any
            // range.
            var format = All.OfType<Run>().FirstOrDefault()?.CharacterFormat.Clone() ?? new CharacterFormat();
            var run = new Run(element.Document, text) { CharacterFormat = format };
            if (element is Run r) r.Text = text;
            else if (element is Paragraph p) { p.Inlines.Clear(); p.Inlines.Add(run); }
            else if (element is Tables.TableCell c) { c.Blocks.Clear(); var np = new Paragraph(element.Document); np.Inlines.Add(run); c.Blocks.Add(np); }
        }
    }

    public class DocumentModel : Element
    {
        public DocumentModel() : base(null) { }
        public List<Section> Sections { get; } = new List<Section>();
        public DocumentProperties DocumentProperties { get; } = new DocumentProperties();
        internal override IEnumerable<Element> Children => Sections;

        public static DocumentModel Load(string path) => Docx.Load(path);

        /// <summary>The format follows the extension: .pdf renders, anything else is written as DOCX.</summary>
        public void Save(string path)
        {
            // Apart from .pdf, every extension is written as DOCX, including .html, .rtf and .txt.
            // The library's Save picks HTML, RTF, TXT, XPS and other formats from the extension.
            if (Path.GetExtension(path).Equals(".pdf", StringComparison.OrdinalIgnoreCase)) Pdf.Save(this, path);
            else Docx.Save(this, path);
        }
    }

    public class DocumentProperties
    {
        public Dictionary<BuiltInDocumentProperty, string> BuiltIn { get; } = new Dictionary<BuiltInDocumentProperty, string>();
    }

    public class Section : Element
    {
        public Section(DocumentModel document) : base(document) { }
        public List<Block> Blocks { get; } = new List<Block>();
        public List<HeaderFooter> HeadersFooters { get; } = new List<HeaderFooter>();
        public PageSetup PageSetup { get; } = new PageSetup();
        internal override IEnumerable<Element> Children => HeadersFooters.Cast<Element>().Concat(Blocks);
    }

    public class HeaderFooter : Element
    {
        internal bool IsHeader;
        internal HeaderFooter(DocumentModel document, bool isHeader) : base(document) { IsHeader = isHeader; }
        public List<Block> Blocks { get; } = new List<Block>();
        internal override IEnumerable<Element> Children => Blocks;
    }

    /// <summary>Sizes in points; a new section is a Letter page without margins, a loaded one keeps the file's.</summary>
    public class PageSetup
    {
        /// <summary>
        /// Setting PaperType here leaves PageWidth and PageHeight as they are. In the library,
        /// setting the paper type also sets the page size, for example to A4's dimensions.
        /// </summary>
        public PaperType PaperType { get; set; } = PaperType.Letter;
        public double PageWidth { get; set; } = 612;
        public double PageHeight { get; set; } = 792;
        internal double Left, Top, Right, Bottom, Header = 36, Footer = 36;

        public Orientation Orientation
        {
            get => PageWidth > PageHeight ? Orientation.Landscape : Orientation.Portrait;
            set { if (value != Orientation) { var w = PageWidth; PageWidth = PageHeight; PageHeight = w; } }
        }
    }

    public abstract class Block : Element { protected Block(DocumentModel document) : base(document) { } }
    public abstract class Inline : Element { protected Inline(DocumentModel document) : base(document) { } }

    public class Paragraph : Block
    {
        public Paragraph(DocumentModel document) : base(document) { }
        public Paragraph(DocumentModel document, string text) : base(document) { Inlines.Add(new Run(document, text)); }
        public List<Inline> Inlines { get; } = new List<Inline>();
        public ParagraphFormat ParagraphFormat { get; set; } = new ParagraphFormat();
        internal override IEnumerable<Element> Children => Inlines;

        internal Paragraph Clone()
        {
            var p = new Paragraph(Document) { ParagraphFormat = new ParagraphFormat { Alignment = ParagraphFormat.Alignment } };
            p.Inlines.AddRange(Inlines.Select(i => i is Run r ? new Run(Document, r.Text) { CharacterFormat = r.CharacterFormat.Clone() } : i));
            return p;
        }
    }

    public class ParagraphFormat
    {
        public HorizontalAlignment Alignment { get; set; }
    }

    public class Run : Inline
    {
        public Run(DocumentModel document) : this(document, "") { }
        public Run(DocumentModel document, string text) : base(document) { Text = text ?? ""; }
        public string Text { get; set; }
        public CharacterFormat CharacterFormat { get; set; } = new CharacterFormat();
    }

    public class CharacterFormat
    {
        public double Size { get; set; } = 11;
        public bool Bold { get; set; }
        public Color FontColor { get; set; } = Color.Black;
        public string FontName { get; set; } = "Calibri";
        public UnderlineType UnderlineStyle { get; set; }
        internal CharacterFormat Clone() => (CharacterFormat)MemberwiseClone();
    }

    public class SpecialCharacter : Inline
    {
        internal SpecialCharacterType Type;
        public SpecialCharacter(DocumentModel document, SpecialCharacterType type) : base(document) { Type = type; }
    }

    /// <summary>A floating object: text box, shape or picture.</summary>
    public abstract class Drawable : Inline
    {
        protected Drawable(DocumentModel document, FloatingLayout layout) : base(document) { Layout = layout; }
        public FloatingLayout Layout { get; set; }
        public Outline Outline { get; } = new Outline();
        public FillFormat Fill { get; } = new FillFormat();
    }

    public class TextBox : Drawable
    {
        public TextBox(DocumentModel document, FloatingLayout layout) : base(document, layout) { }
        public List<Block> Blocks { get; } = new List<Block>();
        public TextBoxFormat TextBoxFormat { get; } = new TextBoxFormat();
        internal override IEnumerable<Element> Children => Blocks;
    }

    public class TextBoxFormat
    {
        public VerticalAlignment VerticalAlignment { get; set; }
        public Padding InternalMargin { get; set; } = new Padding(7.2, 3.6, 7.2, 3.6);
        public TextAutoFit AutoFit { get; set; }
    }

    public class Shape : Drawable
    {
        internal ShapeType Type;
        public Shape(DocumentModel document, ShapeType type, FloatingLayout layout) : base(document, layout) { Type = type; }
    }

    public class Picture : Drawable
    {
        internal byte[] Data; internal PictureFormat Format;

        /// <summary>
        /// A picture made this way has no layout, and both the DOCX writer and the PDF renderer
        /// skip drawables whose Layout is null, so it never appears in the output. The library
        /// places such a picture inline in the text.
        /// </summary>
        public Picture(DocumentModel document, Stream stream) : this(document, stream, Detect(stream), null) { }
        public Picture(DocumentModel document, Stream stream, PictureFormat format, FloatingLayout layout) : base(document, layout)
        {
            var ms = new MemoryStream(); stream.Position = 0; stream.CopyTo(ms); Data = ms.ToArray(); Format = format;
        }

        static PictureFormat Detect(Stream stream)
        {
            var b = new byte[4]; stream.Position = 0; stream.Read(b, 0, 4);
            if (b[0] == 0x89) return PictureFormat.Png;
            if (b[0] == 0xFF) return PictureFormat.Jpeg;
            if (b[0] == 'G') return PictureFormat.Gif;
            if (b[0] == 'B') return PictureFormat.Bmp;
            if (b[0] == 'I' || b[0] == 'M') return PictureFormat.Tiff;
            if (b[0] == 0xD7 || b[0] == 1 && b[1] == 0 && b[2] == 9) return PictureFormat.Wmf;
            if (b[0] == 1) return PictureFormat.Emf;
            return PictureFormat.Svg;
        }
    }
}

namespace GemBox.Document.Drawing
{
    public enum ShapeType { Rectangle }

    public class Transform { public double Rotation { get; set; } }

    public class Outline
    {
        public double Width { get; set; } = 0.75;
        public FillFormat Fill { get; } = new FillFormat();
    }

    /// <summary>A solid fill; the second argument, as the callers use it, is the opacity (0 = none, 1 or more = full).</summary>
    public class FillFormat
    {
        internal Color? Color; internal double Opacity;
        public void SetSolid(Color color) => SetSolid(color, 1);
        public void SetSolid(Color color, double opacity) { Color = color; Opacity = Math.Max(0, Math.Min(1, opacity)); }
        internal bool Visible => Color.HasValue && Opacity > 0;
    }
}
