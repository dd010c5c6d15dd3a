// Stand-in for GemBox.Document's DOCX reading and writing, done by DocumentFormat.OpenXml.
// Floating text boxes, shapes and pictures are written as VML shapes placed against the margins or the page.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using GemBox.Document.Tables;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace GemBox.Document
{
    internal static class Docx
    {
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        public static DocumentModel Load(string path)
        {
            var doc = new DocumentModel();
            // Only DOCX is read, and every body ends up in a single Section that takes its page
            // size and margins from the body's final section properties. Section breaks inside the
            // body are dropped. The library's Load reads other formats as well (DOC, RTF, HTML and
            // more) and keeps each section of the file as its own Section.
            using (var file = WordprocessingDocument.Open(path, false))
            {
                var main = file.MainDocumentPart;
                var section = new Section(doc);
                doc.Sections.Add(section);
                section.Blocks.AddRange(ReadBlocks(doc, main.Document.Body));
                var sp = main.Document.Body.Elements<W.SectionProperties>().FirstOrDefault();
                var size = sp?.GetFirstChild<W.PageSize>();
                var margin = sp?.GetFirstChild<W.PageMargin>();
                if (size != null) { section.PageSetup.PageWidth = (size.Width?.Value ?? 12240) / 20.0; section.PageSetup.PageHeight = (size.Height?.Value ?? 15840) / 20.0; }
                var ps = section.PageSetup;
                ps.Left = ps.Right = ps.Top = ps.Bottom = 72;
                if (margin != null)
                {
                    ps.Left = (margin.Left?.Value ?? 1440) / 20.0; ps.Right = (margin.Right?.Value ?? 1440) / 20.0;
                    ps.Top = (margin.Top?.Value ?? 1440) / 20.0; ps.Bottom = (margin.Bottom?.Value ?? 1440) / 20.0;
                    ps.Header = (margin.Header?.Value ?? 720) / 20.0; ps.Footer = (margin.Footer?.Value ?? 720) / 20.0;
                }
                // Every header and footer part is taken in part order, and all of them are kept on
                // the one section. They are not tied to a section or to a first-page or even-page
                // kind, which the library keeps.
                foreach (var h in main.HeaderParts) { var hf = new HeaderFooter(doc, true); hf.Blocks.AddRange(ReadBlocks(doc, h.Header)); section.HeadersFooters.Add(hf); }
                foreach (var f in main.FooterParts) { var hf = new HeaderFooter(doc, false); hf.Blocks.AddRange(ReadBlocks(doc, f.Footer)); section.HeadersFooters.Add(hf); }
                var title = file.PackageProperties.Title;
                if (!string.IsNullOrEmpty(title)) doc.DocumentProperties.BuiltIn[BuiltInDocumentProperty.Title] = title;
            }
            return doc;
        }

        static IEnumerable<Block> ReadBlocks(DocumentModel doc, OpenXmlElement parent)
        {
            foreach (var e in parent.ChildElements)
            {
                if (e is W.Paragraph p) yield return ReadParagraph(doc, p);
                else if (e is W.Table t) yield return ReadTable(doc, t);
            }
        }

        static Paragraph ReadParagraph(DocumentModel doc, W.Paragraph p)
        {
            var para = new Paragraph(doc);
            var jc = p.ParagraphProperties?.Justification?.Val?.Value;
            // Justified and distributed paragraphs come back left-aligned, because the model's
            // HorizontalAlignment has only Left, Center and Right. The library's enum also has
            // Justify and Distribute.
            para.ParagraphFormat.Alignment = jc == W.JustificationValues.Center ? HorizontalAlignment.Center : jc == W.JustificationValues.Right ? HorizontalAlignment.Right : HorizontalAlignment.Left;
            // Only the text, tabs and breaks of runs are read. Pictures, shapes and text boxes in
            // the file give no Drawable, and run formats beyond bold, size, font, colour and
            // underline (italic among them) are dropped. The library loads all of these.
            foreach (var r in p.Descendants<W.Run>())
            {
                var format = new CharacterFormat();
                var rp = r.RunProperties;
                if (rp != null)
                {
                    if (rp.Bold != null) format.Bold = rp.Bold.Val == null || rp.Bold.Val.Value;
                    if (rp.FontSize?.Val != null) format.Size = double.Parse(rp.FontSize.Val.Value, Inv) / 2;
                    if (rp.RunFonts?.Ascii != null) format.FontName = rp.RunFonts.Ascii.Value;
                    if (rp.Color?.Val != null && rp.Color.Val.Value.Length == 6)
                    {
                        int c = int.Parse(rp.Color.Val.Value, NumberStyles.HexNumber);
                        format.FontColor = new Color(c >> 16, (c >> 8) & 255, c & 255);
                    }
                    // Every underline kind other than none becomes Single, the only kind this
                    // model has. The library keeps the kind, such as double or dotted.
                    if (rp.Underline?.Val != null && rp.Underline.Val.Value != W.UnderlineValues.None) format.UnderlineStyle = UnderlineType.Single;
                }
                foreach (var c in r.ChildElements)
                {
                    if (c is W.Text t) para.Inlines.Add(new Run(doc, t.Text) { CharacterFormat = format.Clone() });
                    else if (c is W.TabChar) para.Inlines.Add(new SpecialCharacter(doc, SpecialCharacterType.Tab));
                    else if (c is W.Break) para.Inlines.Add(new SpecialCharacter(doc, SpecialCharacterType.LineBreak));
                }
            }
            return para;
        }

        static Table ReadTable(DocumentModel doc, W.Table t)
        {
            var table = new Table(doc);
            var tp = t.GetFirstChild<W.TableProperties>();
            table.Grid.AddRange(t.GetFirstChild<W.TableGrid>()?.Elements<W.GridColumn>().Select(g => double.Parse(g.Width?.Value ?? "0", Inv) / 20) ?? Enumerable.Empty<double>());
            table.TableFormat.PreferredWidth = ReadWidth(tp?.TableWidth?.Type?.Value, tp?.TableWidth?.Width?.Value);
            if (tp?.TableBorders == null || tp.TableBorders.TopBorder?.Val?.Value == W.BorderValues.None) table.TableFormat.Borders.ClearBorders();
            foreach (var tr in t.Elements<W.TableRow>())
            {
                var row = new TableRow(doc);
                foreach (var tc in tr.Elements<W.TableCell>())
                {
                    var cell = new TableCell(doc);
                    var w = tc.TableCellProperties?.TableCellWidth;
                    cell.CellFormat.PreferredWidth = ReadWidth(w?.Type?.Value, w?.Width?.Value);
                    cell.Blocks.AddRange(ReadBlocks(doc, tc));
                    row.Cells.Add(cell);
                }
                table.Rows.Add(row);
            }
            return table;
        }

        static TableWidth ReadWidth(W.TableWidthUnitValues? type, string value)
        {
            if (type == null || value == null) return null;
            if (type == W.TableWidthUnitValues.Dxa) return new TableWidth(double.Parse(value, Inv) / 20, TableWidthUnit.Point);
            if (type == W.TableWidthUnitValues.Pct) return new TableWidth(double.Parse(value.TrimEnd('%'), Inv) / (value.EndsWith("%") ? 1 : 50), TableWidthUnit.Percentage);
            return null;
        }

        public static void Save(DocumentModel doc, string path)
        {
            using (var file = WordprocessingDocument.Create(path, WordprocessingDocumentType.Document))
            {
                var main = file.AddMainDocumentPart();
                var body = new W.Body();
                main.Document = new W.Document(body);
                int shapeId = 1;
                for (int i = 0; i < doc.Sections.Count; i++)
                {
                    var s = doc.Sections[i];
                    var ctx = new Context { Main = main, Page = s.PageSetup, ShapeId = shapeId };
                    foreach (var b in s.Blocks) body.Append(WriteBlock(b, ctx));
                    var sp = new W.SectionProperties();
                    foreach (var hf in s.HeadersFooters)
                    {
                        if (hf.IsHeader)
                        {
                            var part = main.AddNewPart<HeaderPart>();
                            part.Header = new W.Header(hf.Blocks.Select(b => WriteBlock(b, ctx)));
                            // Headers and footers are always written as the default kind, since
                            // the model keeps no first-page or even-page kind as the library does.
                            sp.Append(new W.HeaderReference { Type = W.HeaderFooterValues.Default, Id = main.GetIdOfPart(part) });
                        }
                        else
                        {
                            var part = main.AddNewPart<FooterPart>();
                            part.Footer = new W.Footer(hf.Blocks.Select(b => WriteBlock(b, ctx)));
                            sp.Append(new W.FooterReference { Type = W.HeaderFooterValues.Default, Id = main.GetIdOfPart(part) });
                        }
                    }
                    var ps = s.PageSetup;
                    sp.Append(new W.PageSize { Width = (UInt32Value)(uint)(ps.PageWidth * 20), Height = (UInt32Value)(uint)(ps.PageHeight * 20),
                        Orient = ps.Orientation == Orientation.Landscape ? W.PageOrientationValues.Landscape : W.PageOrientationValues.Portrait });
                    sp.Append(new W.PageMargin { Left = (UInt32Value)(uint)(ps.Left * 20), Right = (UInt32Value)(uint)(ps.Right * 20), Top = (int)(ps.Top * 20),
                        Bottom = (int)(ps.Bottom * 20), Header = (UInt32Value)(uint)(ps.Header * 20), Footer = (UInt32Value)(uint)(ps.Footer * 20) });
                    if (i < doc.Sections.Count - 1) body.Append(new W.Paragraph(new W.ParagraphProperties(sp)));
                    else body.Append(sp);
                    shapeId = ctx.ShapeId;
                }
                if (doc.DocumentProperties.BuiltIn.TryGetValue(BuiltInDocumentProperty.Title, out var title))
                    file.PackageProperties.Title = title;
            }
        }

        class Context { public MainDocumentPart Main; public PageSetup Page; public int ShapeId; }

        static OpenXmlElement WriteBlock(Block block, Context ctx)
        {
            if (block is Table t) return WriteTable(t, ctx);
            var p = (Paragraph)block;
            var wp = new W.Paragraph();
            var a = p.ParagraphFormat.Alignment;
            if (a != HorizontalAlignment.Left)
                wp.Append(new W.ParagraphProperties(new W.Justification { Val = a == HorizontalAlignment.Center ? W.JustificationValues.Center : W.JustificationValues.Right }));
            foreach (var inline in p.Inlines)
            {
                if (inline is Run r) wp.Append(new W.Run(RunProps(r.CharacterFormat), new W.Text(r.Text) { Space = SpaceProcessingModeValues.Preserve }));
                else if (inline is SpecialCharacter sc) wp.Append(new W.Run(sc.Type == SpecialCharacterType.Tab ? (OpenXmlElement)new W.TabChar() : new W.Break()));
                else if (inline is Drawable d && d.Layout != null) wp.Append(new W.Run(new W.Picture(Vml(d, ctx))));
            }
            return wp;
        }

        static W.RunProperties RunProps(CharacterFormat f)
        {
            var rp = new W.RunProperties(new W.RunFonts { Ascii = f.FontName, HighAnsi = f.FontName });
            if (f.Bold) rp.Append(new W.Bold());
            rp.Append(new W.Color { Val = f.FontColor.Hex });
            rp.Append(new W.FontSize { Val = Math.Max(1, (int)Math.Round(f.Size * 2)).ToString(Inv) });
            if (f.UnderlineStyle == UnderlineType.Single) rp.Append(new W.Underline { Val = W.UnderlineValues.Single });
            return rp;
        }

        static W.Table WriteTable(Table t, Context ctx)
        {
            double avail = ctx.Page.PageWidth - ctx.Page.Left - ctx.Page.Right;
            var widths = Pdf.ColumnWidths(t, t.TableFormat.PreferredWidth?.Resolve(avail) ?? avail);
            var border = t.TableFormat.HasBorders ? W.BorderValues.Single : W.BorderValues.None;
            var tp = new W.TableProperties(
                new W.TableWidth { Width = ((int)Math.Round(widths.Sum() * 20)).ToString(Inv), Type = W.TableWidthUnitValues.Dxa },
                new W.TableBorders(new W.TopBorder { Val = border, Size = 4 }, new W.LeftBorder { Val = border, Size = 4 }, new W.BottomBorder { Val = border, Size = 4 },
                    new W.RightBorder { Val = border, Size = 4 }, new W.InsideHorizontalBorder { Val = border, Size = 4 }, new W.InsideVerticalBorder { Val = border, Size = 4 }),
                new W.TableLayout { Type = t.TableFormat.AutomaticallyResizeToFitContents ? W.TableLayoutValues.Autofit : W.TableLayoutValues.Fixed });
            var wt = new W.Table(tp, new W.TableGrid(widths.Select(w => new W.GridColumn { Width = ((int)Math.Round(w * 20)).ToString(Inv) })));
            foreach (var row in t.Rows)
            {
                var tr = new W.TableRow();
                if (!row.RowFormat.AllowBreakAcrossPages) tr.Append(new W.TableRowProperties(new W.CantSplit()));
                for (int i = 0; i < row.Cells.Count; i++)
                {
                    var cell = row.Cells[i];
                    var tc = new W.TableCell(new W.TableCellProperties(new W.TableCellWidth { Width = ((int)Math.Round(widths[Math.Min(i, widths.Length - 1)] * 20)).ToString(Inv), Type = W.TableWidthUnitValues.Dxa }));
                    foreach (var b in cell.Blocks) tc.Append(WriteBlock(b, ctx));
                    if (!(tc.LastChild is W.Paragraph)) tc.Append(new W.Paragraph());
                    tr.Append(tc);
                }
                wt.Append(tr);
            }
            return wt;
        }

        static string Vml(Drawable d, Context ctx)
        {
            var l = d.Layout;
            var style = string.Format(Inv, "position:absolute;margin-left:{0:0.##}pt;margin-top:{1:0.##}pt;width:{2:0.##}pt;height:{3:0.##}pt;rotation:{4};z-index:{5};" +
                "mso-position-horizontal-relative:{6};mso-position-vertical-relative:{7}", l.X.Value, l.Y.Value, l.Size.Width, l.Size.Height, l.Transform.Rotation, ctx.ShapeId,
                l.X.Anchor == HorizontalPositionAnchor.Page ? "page" : "margin", l.Y.Anchor == VerticalPositionAnchor.Page ? "page" : "margin");
            var fill = d.Fill.Visible ? $"filled=\"t\" fillcolor=\"#{d.Fill.Color.Value.Hex}\"" : "filled=\"f\"";
            var fillChild = d.Fill.Visible ? string.Format(Inv, "<v:fill opacity=\"{0:0.##}\"/>", d.Fill.Opacity) : "";
            var stroke = d.Outline.Width > 0 && d.Outline.Fill.Visible ? $"strokecolor=\"#{d.Outline.Fill.Color.Value.Hex}\" strokeweight=\"{d.Outline.Width.ToString(Inv)}pt\"" : "stroked=\"f\"";
            var sb = new StringBuilder("<w:pict xmlns:w=\"http://schemas.openxmlformats.org/wordprocessingml/2006/main\" xmlns:v=\"urn:schemas-microsoft-com:vml\" " +
                "xmlns:r=\"http://schemas.openxmlformats.org/officeDocument/2006/relationships\">");
            string id = "s" + ctx.ShapeId++;
            if (d is Picture pic)
            {
                var data = Pdf.EmbeddableImage(pic, out var png);
                if (data == null) return sb.Append("</w:pict>").ToString();
                var part = ctx.Main.AddImagePart(png ? ImagePartType.Png : pic.Format == PictureFormat.Jpeg ? ImagePartType.Jpeg : pic.Format == PictureFormat.Wmf ? ImagePartType.Wmf : ImagePartType.Emf);
                using (var ms = new System.IO.MemoryStream(data)) part.FeedData(ms);
                sb.AppendFormat("<v:shape id=\"{0}\" style=\"{1}\" stroked=\"f\" filled=\"f\"><v:imagedata r:id=\"{2}\"/></v:shape>", id, style, ctx.Main.GetIdOfPart(part));
            }
            else if (d is TextBox tb)
            {
                var m = tb.TextBoxFormat.InternalMargin;
                var fit = tb.TextBoxFormat.AutoFit == TextAutoFit.ResizeShapeToFitText ? "mso-fit-shape-to-text:t" : "";
                var anchor = tb.TextBoxFormat.VerticalAlignment == VerticalAlignment.Center ? "middle" : tb.TextBoxFormat.VerticalAlignment == VerticalAlignment.Bottom ? "bottom" : "top";
                sb.AppendFormat(Inv, "<v:rect id=\"{0}\" style=\"{1};v-text-anchor:{2}\" {3} {4}>{10}<v:textbox inset=\"{5}pt,{6}pt,{7}pt,{8}pt\" style=\"{9}\"><w:txbxContent>",
                    id, style, anchor, stroke, fill, m.Left, m.Top, m.Right, m.Bottom, fit, fillChild);
                foreach (var b in tb.Blocks) sb.Append(WriteBlock(b, ctx).OuterXml);
                sb.Append("</w:txbxContent></v:textbox></v:rect>");
            }
            else sb.AppendFormat("<v:rect id=\"{0}\" style=\"{1}\" {2} {3}>{4}</v:rect>", id, style, stroke, fill, fillChild);
            return sb.Append("</w:pict>").ToString();
        }
    }
}
