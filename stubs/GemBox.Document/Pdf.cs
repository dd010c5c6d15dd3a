// Stand-in for GemBox.Document's PDF output, drawn with PDFsharp: a straightforward layout of the document model.
// Paragraphs and tables flow down the page between the margins and break onto new pages (rows are not split);
// headers and footers repeat on every page; text boxes, rectangles and pictures are placed where their layout says,
// rotated about their centre. Fonts come from the TrueType files of the machine (DejaVu), picked by family kind.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using GemBox.Document.Tables;
using PdfSharp.Drawing;
using PdfSharp.Fonts;
using PdfSharp.Pdf;

namespace GemBox.Document
{
    internal static class Pdf
    {
        const double CellPadX = 4, CellPadY = 1, TabStop = 36;
        static readonly object FontLock = new object();

        class Piece { public string Text; public XFont Font; public XBrush Brush; public bool Underline, Tab; public double W; }
        class Line { public List<Piece> Pieces = new List<Piece>(); public double W, H; }

        class Ctx
        {
            public PdfDocument Pdf; public XGraphics G; public PageSetup Page; public Section Section; public double Y;
            public double Width => Page.PageWidth - Page.Left - Page.Right;
            public double Bottom => Page.PageHeight - Page.Bottom;
        }

        public static void Save(DocumentModel doc, string path)
        {
            lock (FontLock) { if (GlobalFontSettings.FontResolver == null) GlobalFontSettings.FontResolver = new SystemFonts(); }
            var ctx = new Ctx { Pdf = new PdfDocument() };
            if (doc.DocumentProperties.BuiltIn.TryGetValue(BuiltInDocumentProperty.Title, out var title)) ctx.Pdf.Info.Title = title;
            foreach (var s in doc.Sections)
            {
                ctx.Section = s; ctx.Page = s.PageSetup;
                NewPage(ctx);
                foreach (var b in s.Blocks) Flow(ctx, b);
            }
            ctx.G?.Dispose();
            ctx.Pdf.Save(path);
        }

        static void NewPage(Ctx ctx)
        {
            ctx.G?.Dispose();
            var page = ctx.Pdf.AddPage();
            page.Width = XUnit.FromPoint(ctx.Page.PageWidth);
            page.Height = XUnit.FromPoint(ctx.Page.PageHeight);
            ctx.G = XGraphics.FromPdfPage(page);
            ctx.Y = ctx.Page.Top;
            foreach (var hf in ctx.Section.HeadersFooters)
            {
                double h = Blocks(ctx, hf.Blocks, ctx.Page.Left, 0, ctx.Width, false);
                double y = hf.IsHeader ? ctx.Page.Header : ctx.Page.PageHeight - ctx.Page.Footer - h;
                Blocks(ctx, hf.Blocks, ctx.Page.Left, y, ctx.Width, true);
                if (hf.IsHeader) ctx.Y = Math.Max(ctx.Y, y + h);
            }
        }

        /// <summary>Places a top-level block, breaking onto a new page between lines or rows.</summary>
        static void Flow(Ctx ctx, Block block)
        {
            if (block is Paragraph p)
            {
                Floating(ctx, p);
                foreach (var line in Lines(p, ctx.Width))
                {
                    if (ctx.Y + line.H > ctx.Bottom && ctx.Y > ctx.Page.Top) NewPage(ctx);
                    DrawLine(ctx.G, line, p, ctx.Page.Left, ctx.Y, ctx.Width);
                    ctx.Y += line.H;
                }
            }
            else if (block is Table t)
            {
                var widths = TableWidths(t, ctx.Width);
                foreach (var row in t.Rows)
                {
                    double h = Row(ctx, t, row, widths, ctx.Page.Left, 0, false);
                    if (ctx.Y + h > ctx.Bottom && ctx.Y > ctx.Page.Top) NewPage(ctx);
                    ctx.Y += Row(ctx, t, row, widths, ctx.Page.Left, ctx.Y, true);
                }
            }
        }

        /// <summary>Measures (and with draw, draws) blocks in a column at x, y; returns their height.</summary>
        static double Blocks(Ctx ctx, List<Block> blocks, double x, double y, double width, bool draw)
        {
            double top = y;
            foreach (var block in blocks)
            {
                if (block is Paragraph p)
                {
                    if (draw) Floating(ctx, p);
                    foreach (var line in Lines(p, width))
                    {
                        if (draw) DrawLine(ctx.G, line, p, x, y, width);
                        y += line.H;
                    }
                }
                else if (block is Table t)
                {
                    var widths = TableWidths(t, width);
                    foreach (var row in t.Rows) y += Row(ctx, t, row, widths, x, y, draw);
                }
            }
            return y - top;
        }

        static double[] TableWidths(Table t, double available) => ColumnWidths(t, t.TableFormat.PreferredWidth?.Resolve(available) ?? available);

        /// <summary>Column widths in points: the widest row's cell widths, unset ones sharing the rest, fitted to the table width.</summary>
        internal static double[] ColumnWidths(Table t, double tableWidth)
        {
            var row = t.Rows.OrderByDescending(r => r.Cells.Count).FirstOrDefault();
            int n = Math.Max(1, row?.Cells.Count ?? 0);
            var w = new double[n];
            for (int i = 0; i < n && row != null; i++)
                w[i] = row.Cells[i].CellFormat.PreferredWidth?.Resolve(tableWidth) ?? (t.Grid.Count == n ? t.Grid[i] : 0);
            int unset = w.Count(v => v <= 0);
            double rest = tableWidth - w.Sum();
            for (int i = 0; i < n; i++) if (w[i] <= 0) w[i] = rest > 0 ? rest / unset : tableWidth / n;
            double scale = tableWidth / w.Sum();
            return w.Select(v => v * scale).ToArray();
        }

        static double Row(Ctx ctx, Table t, TableRow row, double[] widths, double x, double y, bool draw)
        {
            double h = 0;
            for (int i = 0; i < row.Cells.Count; i++)
                h = Math.Max(h, Blocks(ctx, row.Cells[i].Blocks, 0, 0, Cell(widths, i) - 2 * CellPadX, false));
            h += 2 * CellPadY;
            if (!draw) return h;
            double cx = x;
            for (int i = 0; i < row.Cells.Count; i++)
            {
                double w = Cell(widths, i);
                Blocks(ctx, row.Cells[i].Blocks, cx + CellPadX, y + CellPadY, w - 2 * CellPadX, true);
                if (t.TableFormat.HasBorders) ctx.G.DrawRectangle(new XPen(XColors.Black, 0.5), cx, y, w, h);
                cx += w;
            }
            return h;
        }

        static double Cell(double[] widths, int i) => widths[Math.Min(i, widths.Length - 1)];

        static List<Line> Lines(Paragraph p, double width)
        {
            var lines = new List<Line> { new Line() };
            var line = lines[0];
            XFont last = Font(new CharacterFormat());
            foreach (var inline in p.Inlines)
            {
                if (inline is SpecialCharacter sc)
                {
                    if (sc.Type == SpecialCharacterType.LineBreak) { line.H = Math.Max(line.H, last.GetHeight()); lines.Add(line = new Line()); }
                    else { var tab = new Piece { Tab = true, W = TabStop - line.W % TabStop, Font = last }; line.Pieces.Add(tab); line.W += tab.W; }
                    continue;
                }
                if (!(inline is Run r)) continue;
                var f = r.CharacterFormat;
                last = Font(f);
                var brush = new XSolidBrush(XColor.FromArgb(f.FontColor.R, f.FontColor.G, f.FontColor.B));
                foreach (Match m in Regex.Matches(r.Text, @"\S+|\s+"))
                {
                    var piece = new Piece { Text = m.Value, Font = last, Brush = brush, Underline = f.UnderlineStyle != UnderlineType.None, W = Measure.MeasureString(m.Value, last).Width };
                    bool space = string.IsNullOrWhiteSpace(m.Value);
                    if (!space && line.W + piece.W > width + 0.01 && line.Pieces.Any(x => !x.Tab)) { lines.Add(line = new Line()); }
                    if (space && line.Pieces.Count == 0 && lines.Count > 1) continue;
                    line.Pieces.Add(piece); line.W += piece.W; line.H = Math.Max(line.H, last.GetHeight());
                }
            }
            foreach (var l in lines) if (l.H == 0) l.H = last.GetHeight();
            return lines;
        }

        static readonly XGraphics Measure = XGraphics.CreateMeasureContext(new XSize(2000, 2000), XGraphicsUnit.Point, XPageDirection.Downwards);

        static XFont Font(CharacterFormat f) => new XFont(f.FontName ?? "Calibri", Math.Max(f.Size, 0.1), f.Bold ? XFontStyleEx.Bold : XFontStyleEx.Regular);

        static void DrawLine(XGraphics g, Line line, Paragraph p, double x, double y, double width)
        {
            var a = p.ParagraphFormat.Alignment;
            double px = x + (a == HorizontalAlignment.Center ? (width - line.W) / 2 : a == HorizontalAlignment.Right ? width - line.W : 0);
            foreach (var piece in line.Pieces)
            {
                if (!piece.Tab)
                {
                    double h = piece.Font.GetHeight(), top = y + line.H - h;
                    g.DrawString(piece.Text, piece.Font, piece.Brush, px, top, XStringFormats.TopLeft);
                    // The underline is always drawn black here. The library draws it in the run's
                    // font colour unless an underline colour is set.
                    if (piece.Underline) g.DrawLine(new XPen(XColors.Black, piece.Font.Size / 15), px, top + h * 0.9, px + piece.W, top + h * 0.9);
                }
                px += piece.W;
            }
        }

        /// <summary>Draws the paragraph's text boxes, shapes and pictures at their layout on the current page.</summary>
        static void Floating(Ctx ctx, Paragraph p)
        {
            foreach (var d in p.Inlines.OfType<Drawable>().Where(d => d.Layout != null))
            {
                var l = d.Layout;
                double x = l.X.Value + (l.X.Anchor == HorizontalPositionAnchor.LeftMargin ? ctx.Page.Left : 0);
                double y = l.Y.Value + (l.Y.Anchor == VerticalPositionAnchor.TopMargin ? ctx.Page.Top : 0);
                double w = l.Size.Width, h = l.Size.Height, contentH = 0;
                var tb = d as TextBox;
                var m = tb?.TextBoxFormat.InternalMargin;
                if (tb != null)
                {
                    contentH = Blocks(ctx, tb.Blocks, 0, 0, w - m.Left - m.Right, false);
                    if (tb.TextBoxFormat.AutoFit == TextAutoFit.ResizeShapeToFitText) h = Math.Max(h, contentH + m.Top + m.Bottom);
                }
                var g = ctx.G;
                var state = g.Save();
                if (l.Transform.Rotation != 0) g.RotateAtTransform(l.Transform.Rotation, new XPoint(x + w / 2, y + h / 2));
                if (d is Picture pic)
                {
                    var data = Raster(pic, w);
                    if (data != null) using (var img = XImage.FromStream(new MemoryStream(data))) g.DrawImage(img, x, y, w, h);
                }
                else
                {
                    XBrush brush = d.Fill.Visible ? new XSolidBrush(XColor.FromArgb((int)(d.Fill.Opacity * 255), d.Fill.Color.Value.R, d.Fill.Color.Value.G, d.Fill.Color.Value.B)) : null;
                    XPen pen = d.Outline.Width > 0 && d.Outline.Fill.Visible ? new XPen(XColor.FromArgb(d.Outline.Fill.Color.Value.R, d.Outline.Fill.Color.Value.G, d.Outline.Fill.Color.Value.B), d.Outline.Width) : null;
                    if (brush != null || pen != null) g.DrawRectangle(pen, brush, x, y, w, h);
                    if (tb != null)
                    {
                        var va = tb.TextBoxFormat.VerticalAlignment;
                        double free = h - m.Top - m.Bottom - contentH;
                        Blocks(ctx, tb.Blocks, x + m.Left, y + m.Top + (va == VerticalAlignment.Center ? free / 2 : va == VerticalAlignment.Bottom ? free : 0), w - m.Left - m.Right, true);
                    }
                }
                g.Restore(state);
            }
        }

        /// <summary>The picture as PNG or JPEG bytes for PDF (SVG drawn by the Svg package, other kinds through System.Drawing); null where it can't be drawn.</summary>
        internal static byte[] Raster(Picture pic, double widthPt)
        {
            if (pic.Format == PictureFormat.Png || pic.Format == PictureFormat.Jpeg) return pic.Data;
            try
            {
                System.Drawing.Image image = pic.Format == PictureFormat.Svg
                    ? Svg.SvgDocument.Open<Svg.SvgDocument>(new MemoryStream(pic.Data)).Draw((int)Math.Max(widthPt * 4, 16), 0)
                    : System.Drawing.Image.FromStream(new MemoryStream(pic.Data));
                using (image)
                using (var bmp = new System.Drawing.Bitmap(image.Width, image.Height))
                using (var ms = new MemoryStream())
                {
                    using (var g = System.Drawing.Graphics.FromImage(bmp)) g.DrawImage(image, 0, 0, image.Width, image.Height);
                    bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
                    return ms.ToArray();
                }
            }
            catch (Exception e)
            {
                Console.Error.WriteLine($"GemBox.Document stand-in: {pic.Format} picture not drawn: {e.Message}");
                return null;
            }
        }

        /// <summary>The picture for a DOCX part: PNG, JPEG, WMF and EMF as they are, the rest as PNG (png tells which).</summary>
        internal static byte[] EmbeddableImage(Picture pic, out bool png)
        {
            png = pic.Format != PictureFormat.Jpeg && pic.Format != PictureFormat.Wmf && pic.Format != PictureFormat.Emf;
            return png && pic.Format != PictureFormat.Png ? Raster(pic, pic.Layout?.Size.Width ?? 100) : pic.Data;
        }

        /// <summary>Finds TrueType files for a family: sans, serif or mono kinds of DejaVu, else the first font on the machine.</summary>
        class SystemFonts : IFontResolver
        {
            static readonly string[] Files = Directory.Exists("/usr/share/fonts") ? Directory.GetFiles("/usr/share/fonts", "*.ttf", SearchOption.AllDirectories) : new string[0];

            public FontResolverInfo ResolveTypeface(string familyName, bool bold, bool italic)
            {
                var n = familyName.ToLowerInvariant();
                // Every family maps to one of three DejaVu faces and italic is ignored, so glyphs
                // and text widths differ from the named font. The library uses the named font when
                // it is installed.
                var kind = n.Contains("mono") || n.Contains("courier") || n.Contains("consol") ? "DejaVuSansMono"
                    : (n.Contains("serif") && !n.Contains("sans")) || n.Contains("times") || n.Contains("georgia") ? "DejaVuSerif" : "DejaVuSans";
                return new FontResolverInfo(kind + (bold ? "-Bold" : ""));
            }

            public byte[] GetFont(string faceName)
            {
                var file = Files.FirstOrDefault(f => Path.GetFileNameWithoutExtension(f) == faceName)
                    ?? Files.FirstOrDefault(f => Path.GetFileNameWithoutExtension(f) == "DejaVuSans") ?? Files.First();
                return File.ReadAllBytes(file);
            }
        }
    }
}
