/*
 * Turns a JSON badge design into a printable document with GemBox.Document, taking the JSON and
 * output paths, plus any linked field values, from an INI file. The constructor loads those paths
 * first. CreateBadge then builds a front section and, when the back lists objects, a back section,
 * each holding one paragraph of floating elements. ParseObjects converts designed text boxes,
 * barcodes, images and rectangles from canvas pixels to centimetres, and ParseMagField adds up to
 * three track strings to the front. The result is saved under a temporary name and then moved onto
 * the output path.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using BadgePreview;
using GemBox.Document;
using GemBox.Document.Drawing;
using Newtonsoft.Json.Linq;
using ZXing;
using ZXing.Common;

namespace BadgePreview
{
    /// <summary>
    /// Keeps the INI path and the two paths read from it for the instance's lifetime; each
    /// CreateBadge call builds a new document from them, so the JSON may change between calls.
    /// </summary>
    class BadgeMaker
    {
        /// <summary>
        /// Centimetres in one typographic point, 2.54 / 72. Dividing a length in centimetres by it
        /// gives points, the unit used here for page sizes and font sizes.
        /// </summary>
        private static readonly double CM_PER_PT = 0.0352777778;
        /// <summary>
        /// Tag number of the EXIF orientation entry, looked up among a photo's property items by
        /// FixedImageResize.
        /// </summary>
        private static readonly int EXIF_ORIENTATION_ID = 0x0112;

        /// <summary>
        /// Path of the JSON design, read from the INI file at construction; it stays empty if that
        /// read fails.
        /// </summary>
        private string jsonPath { set; get; } = string.Empty;
        /// <summary>
        /// Output file path; its extension is carried over to the temporary file passed to Save and
        /// decides whether custom PDF page sizes apply.
        /// </summary>
        private string savePath { set; get; } = string.Empty;
        /// <summary>
        /// INI path as given, passed along to ParseObjects and GetDatalinkValue.
        /// </summary>
        private string BadgeIni { set; get; } = string.Empty;
        /// <summary>
        /// Reader over the INI file, used both for the two paths and, in GetDatalinkValue, for the
        /// "Fields" lookups.
        /// </summary>
        INIFile iniFile;
        /// <summary>
        /// Loads the INI file and reads the JSON and output paths. Any exception is printed to the
        /// console and swallowed, leaving unread paths empty, so a bad INI only shows up later when
        /// CreateBadge fails to read the JSON.
        /// </summary>
        public BadgeMaker(string ini)
        {
            try
            {
                BadgeIni = ini;
                iniFile = new INIFile(ini);
                StringBuilder data = new StringBuilder();
                jsonPath = iniFile.Read("jsonPath", "Badge");
                savePath = iniFile.Read("savePath", "Badge");
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                Console.WriteLine(ex.StackTrace);
            }
        }

        /// <summary>
        /// Builds and saves the whole badge. useJsonBadgeSize only matters for PDF output: then
        /// each page takes its size from the design's realWidth and realHeight instead of a
        /// standard paper with an orientation. All failures, including missing JSON keys, are
        /// printed and swallowed, so callers get no signal besides the absent output file.
        /// </summary>
        public void CreateBadge(bool useJsonBadgeSize)
        {
            try
            {
                // The old output is deleted before anything else, so after a failed run no file
                // sits at savePath. It also clears the way for File.Move at the end, which does
                // not overwrite an existing destination.
                if (File.Exists(savePath))
                {
                    File.Delete(savePath);
                }

                var saveExtension = Path.GetExtension(savePath);
                var badge = new DocumentModel();

                // The JSON needs a "front" object with offsetX, offsetY, PPI, realWidth,
                // realHeight and an objects array, and a "back" object with an objects array; a
                // missing one throws here or below and is caught at the end, so nothing is saved.
                var objects = JObject.Parse(File.ReadAllText(jsonPath));
                double offsetX = Convert.ToDouble(objects["front"]["offsetX"]);
                double offsetY = Convert.ToDouble(objects["front"]["offsetY"]);
                // Canvas pixels per centimetre, taken from the front's PPI only: 300 PPI gives 300
                // / 2.54 ≈ 118.11. The same value and the front offsets are also used to place
                // back objects.
                double pixelPerCentimeter = Convert.ToDouble(objects["front"]["PPI"]) / 2.54;
                // The three track strings are optional; an absent key becomes empty, and empty or
                // "(none)" skips that track below.
                string mag1 = objects["front"]["mag1"] == null ? string.Empty : objects["front"]["mag1"].ToString();
                string mag2 = objects["front"]["mag2"] == null ? string.Empty : objects["front"]["mag2"].ToString();
                string mag3 = objects["front"]["mag3"] == null ? string.Empty : objects["front"]["mag3"].ToString();

                Section front = new Section(badge);
                Section back = new Section(badge);
                Paragraph frontParagraph = new Paragraph(badge);
                Paragraph backParagraph = new Paragraph(badge);

                JArray frontObjects = (JArray)objects["front"]["objects"];
                // Orientation defaults to portrait when absent; any value other than "portrait"
                // (in any case) gives landscape.
                string frontOrientation = objects["front"]["orientation"] == null ? "portrait" : objects["front"]["orientation"].ToString();

                double frontPixelsPerInch = double.Parse(objects["front"]["PPI"].ToString());
                double frontPixelHeight = double.Parse(objects["front"]["realHeight"].ToString());
                double frontPixelWidth = double.Parse(objects["front"]["realWidth"].ToString());
                // Badge size in centimetres: pixels / PPI gives inches, times 2.54. For example
                // 638 px at 300 PPI is 2.127 in, about 5.40 cm.
                double frontBadgeHeight = frontPixelHeight / frontPixelsPerInch * 2.54;
                double frontBadgeWidth = frontPixelWidth / frontPixelsPerInch * 2.54;

                // saveExtension keeps its dot, as in ".pdf", and the check is case-sensitive, so a
                // ".PDF" path takes the orientation branch. Custom size and orientation are
                // exclusive: a custom-size page never gets an orientation set.
                if (useJsonBadgeSize && saveExtension.EndsWith("pdf"))
                {
                    front.PageSetup.PaperType = PaperType.Custom;
                    // Page size is set in points. Dividing centimetres by CM_PER_PT
                    // gives 8.56 / 0.0352777778, which is about 242.6 pt.
                    front.PageSetup.PageHeight = frontBadgeHeight / CM_PER_PT;
                    front.PageSetup.PageWidth = frontBadgeWidth / CM_PER_PT;
                }
                else if (frontOrientation.ToLower().Equals("portrait"))
                {
                    front.PageSetup.Orientation = GemBox.Document.Orientation.Portrait;
                }
                else
                {
                    front.PageSetup.Orientation = GemBox.Document.Orientation.Landscape;
                }

                // Design objects are added to the paragraph first and the track text boxes after
                // them, so the track boxes come later in the inline order.
                ParseObjects(frontObjects, BadgeIni, frontParagraph, badge, offsetX, offsetY, pixelPerCentimeter);
                // Track strings only go on the front side; the back never gets them.
                if (!string.IsNullOrEmpty(mag1) && !mag1.Equals("(none)"))
                {
                    ParseMagField(mag1, 1, frontParagraph, badge);
                }
                if (!string.IsNullOrEmpty(mag2) && !mag2.Equals("(none)"))
                {
                    ParseMagField(mag2, 2, frontParagraph, badge);
                }
                if (!string.IsNullOrEmpty(mag3) && !mag3.Equals("(none)"))
                {
                    ParseMagField(mag3, 3, frontParagraph, badge);
                }
                badge.Sections.Add(front);
                front.Blocks.Add(frontParagraph);

                // A "back" entry must exist even for one-sided badges; with an empty objects array
                // no back section is added, giving a single-page document.
                JArray backObjects = (JArray)objects["back"]["objects"];
                if (backObjects.Count != 0)
                {
                    string backOrientation = objects["back"]["orientation"] == null ? "portrait" : objects["back"]["orientation"].ToString();

                    // The back's PPI and size set only its page size; its objects are still
                    // converted with the front's pixels per centimetre and offsets, passed
                    // unchanged to ParseObjects.
                    double backPixelsPerInch = double.Parse(objects["back"]["PPI"].ToString());
                    double backPixelHeight = double.Parse(objects["back"]["realHeight"].ToString());
                    double backPixelWidth = double.Parse(objects["back"]["realWidth"].ToString());

                    double backBadgeHeight = backPixelHeight / backPixelsPerInch * 2.54;
                    double backBadgeWidth = backPixelWidth / backPixelsPerInch * 2.54;
                    if (useJsonBadgeSize && saveExtension.EndsWith("pdf"))
                    {
                        back.PageSetup.PaperType = PaperType.Custom;
                        back.PageSetup.PageHeight = backBadgeHeight / CM_PER_PT;
                        back.PageSetup.PageWidth = backBadgeWidth / CM_PER_PT;
                    }
                    else if (backOrientation.ToLower().Equals("portrait"))
                    {
                        back.PageSetup.Orientation = GemBox.Document.Orientation.Portrait;
                    }
                    else
                    {
                        back.PageSetup.Orientation = GemBox.Document.Orientation.Landscape;
                    }
                    ParseObjects(backObjects, BadgeIni, backParagraph, badge, offsetX, offsetY, pixelPerCentimeter);
                    badge.Sections.Add(back);
                    back.Blocks.Add(backParagraph);
                }

                // Saving goes to a GUID-named file with the same extension in the output folder,
                // so Save can pick the format from it and the final name only appears once the
                // document is fully written.
                string tempSaveFileName = Path.Combine(Path.GetDirectoryName(savePath), Guid.NewGuid().ToString() + saveExtension);
                badge.Save(tempSaveFileName);
                File.Move(tempSaveFileName,savePath);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);
            }

        }

        /// <summary>
        /// Adds one track string as a tiny text box on the front. The string mixes literal text
        /// with bracketed field names that are replaced from the INI "Fields" section; the joined
        /// result is cut to a track-specific length, wrapped with start and end characters, and
        /// placed at a fixed offset below the top margin.
        /// </summary>
        private void ParseMagField(string mag, int magTrack, Paragraph side, DocumentModel badge)
        {
            StringBuilder sbMagField = new StringBuilder();
            string[] values = mag.Trim(new char[] { '<', '>' }).Split(new char[] { '[' }, StringSplitOptions.RemoveEmptyEntries);
            List<string> dataLinks = new List<string>();
            int start = -1;
            int end = -1;
            int lastStartIndex = 0;
            // Splits the track string into plain runs and "[name]" tokens in order, for example
            // "ID[first]-[last]" gives "ID", "[first]", "-", "[last]". Text after the last "]" is
            // added as a plain run once at least one token was found.
            for (int i = 0; i < mag.Length; i++)
            {
                if (mag[i] == '[')
                {
                    start = i;
                }
                if (mag[i] == ']')
                {
                    end = i;
                }
                if (start >= 0 && end >= start)
                {
                    if (start > lastStartIndex)
                    {
                        dataLinks.Add(mag.Substring(lastStartIndex, start - lastStartIndex));
                    }
                    dataLinks.Add(mag.Substring(start, end - start + 1));
                    lastStartIndex = end + 1;
                    start = -1;
                    end = -1;
                }
            }
            if (lastStartIndex > 0 && lastStartIndex < mag.Length)
            {
                dataLinks.Add(mag.Substring(lastStartIndex));
            }

            // Plain runs come back from GetDatalinkValue unchanged and bracketed names come back
            // as their looked-up value; a null lookup appends nothing.
            foreach (var val in dataLinks)
            {
                var At = GetDatalinkValue(BadgeIni, val);
                sbMagField.Append(At);
            }

            // A string with no brackets yields no runs, so it is used as written: "12345" gives
            // sbMagField "12345". The untrimmed input is used, including any '<' or '>' around it.
            // The same fallback applies when every lookup comes back empty.
            if (sbMagField.Length == 0 && !string.IsNullOrEmpty(mag))
            {
                sbMagField.Append(mag);
            }

            string magValue = string.Empty;
            // Track 1 starts with "~1%", tracks 2 and 3 with "~" plus the number and ";", and all
            // end with "?". Content is cut to 78, 39 and 106 characters: track 2 with 45
            // characters keeps the first 39, giving 3 + 39 + 1 = 43 characters. Any other track
            // number leaves magValue empty.
            switch (magTrack)
            {
                case 1:
                    magValue = $"~1%{(sbMagField.Length < 78 ? sbMagField.ToString() : sbMagField.ToString().Substring(0, 78))}?";
                    break;
                case 2:
                    magValue = $"~{magTrack};{(sbMagField.Length < 39 ? sbMagField.ToString() : sbMagField.ToString().Substring(0, 39))}?";
                    break;
                case 3:
                    magValue = $"~{magTrack};{(sbMagField.Length < 106 ? sbMagField.ToString() : sbMagField.ToString().Substring(0, 106))}?";
                    break;
            }

            double x = 0;
            // Tracks stack downward from the top margin, 0.34290 cm apart: track 1 sits at 0.56642
            // cm, track 2 at 0.90932 cm and track 3 at 1.25222 cm, all at the left margin.
            double y = 0.56642 + (magTrack - 1) * 0.34290;
            double width = 2.5;  //2.5cm 0.98in
            // The 0.07 cm height is only a starting size; the AutoFit setting below lets the shape
            // grow to its text.
            double height = 0.07;
            GemBox.Document.Size size = new GemBox.Document.Size(
                width,
                height,
                LengthUnit.Centimeter);
            HorizontalPosition textBoxXPosition = new HorizontalPosition(
                x,
                LengthUnit.Centimeter,
                HorizontalPositionAnchor.LeftMargin);
            VerticalPosition textBoxYPosition = new VerticalPosition(
                y,
                LengthUnit.Centimeter,
                VerticalPositionAnchor.TopMargin);

            FloatingLayout textBoxLayout =
                new FloatingLayout(textBoxXPosition, textBoxYPosition, size);
            var MagneticBar = new TextBox(badge, textBoxLayout);
            var alignColor = GemBox.Document.Color.Black;
            // Zero outline width and the white fill settings match the setup ParseObjects uses for
            // its text boxes.
            MagneticBar.Outline.Width = 0;
            MagneticBar.Outline.Fill.SetSolid(GemBox.Document.Color.White, 0);
            MagneticBar.Fill.SetSolid(GemBox.Document.Color.White, 0);
            var MagneticBarParagraph = new Paragraph(badge);
            MagneticBar.TextBoxFormat.VerticalAlignment = VerticalAlignment.Center;
            MagneticBar.TextBoxFormat.InternalMargin = new Padding(0, 0, 0, 0);
            MagneticBarParagraph.ParagraphFormat.Alignment = GemBox.Document.HorizontalAlignment.Left;
            MagneticBar.TextBoxFormat.AutoFit = TextAutoFit.ResizeShapeToFitText;
            var MagneticBarRun = new Run(badge, magValue);
            MagneticBarRun.CharacterFormat.FontColor = alignColor;
            // A 0.5 pt black run; the text box is sized around it by AutoFit.
            MagneticBarRun.CharacterFormat.Size = 0.5;
            MagneticBarParagraph.Inlines.Add(MagneticBarRun);
            MagneticBar.Blocks.Add(MagneticBarParagraph);
            // The text box is added as an inline of the side's paragraph, like every element from
            // ParseObjects.
            side.Inlines.Add(MagneticBar);
        }

        /// <summary>
        /// Converts each design object into a floating GemBox element on the given paragraph.
        /// Positions and sizes arrive in canvas pixels and leave in centimetres from the left and
        /// top margins. Each object has its own try block, so one with a missing key or unparseable
        /// value is printed and skipped while the rest still render. Types other than "textbox",
        /// "image" and "rect" are ignored.
        /// </summary>
        private void ParseObjects(JArray objects, string badgeIni, Paragraph side, DocumentModel badge, double offsetX, double offsetY, double pixelPerCentimeter)
        {
            foreach (JObject obj in objects)
            {
                try
                {
                    // type, left, top, width, height and fill are required: ToString on a missing
                    // key throws and skips the object. A missing scaleX or scaleY converts to 0,
                    // giving a zero-sized element.
                    string type = obj["type"].ToString();
                    double left = Convert.ToDouble(obj["left"].ToString());
                    double top = Convert.ToDouble(obj["top"].ToString());
                    double scaleX = Convert.ToDouble(obj["scaleX"]);
                    double scaleY = Convert.ToDouble(obj["scaleY"]);
                    double width = Convert.ToDouble(obj["width"].ToString()) * scaleX;
                    double height = Convert.ToDouble(obj["height"].ToString()) * scaleY;
                    // Data link names are lowercased, so INI field keys are looked up in
                    // lowercase; a missing key counts as "none".
                    string dataLink = obj["dataLink"] == null ? "none" : obj["dataLink"].ToString().ToLower();
                    string fill = obj["fill"].ToString();
                    double angle = obj["angle"] == null ? 0 : Convert.ToDouble(obj["angle"]);
                    // Pixels to centimetres with the offsets added first: left 118 and offsetX 0
                    // at 300 PPI give 118 / 118.11 ≈ 1.0 cm. Width and height include the scale
                    // factors and are rounded to two decimals, e.g. 200 × 1.5 = 300 px → 2.54 cm.
                    double tempLeft = (left + offsetX) / pixelPerCentimeter;
                    double tempTop = (top + offsetY) / pixelPerCentimeter;
                    double tempWidth = Math.Round(width / pixelPerCentimeter, 2);
                    double tempHeight = Math.Round(height / pixelPerCentimeter, 2);

                    HorizontalPosition xPosition = new HorizontalPosition(
                        tempLeft,
                        LengthUnit.Centimeter,
                        HorizontalPositionAnchor.LeftMargin);
                    VerticalPosition yPosition = new VerticalPosition(
                        tempTop,
                        LengthUnit.Centimeter,
                        VerticalPositionAnchor.TopMargin);
                    GemBox.Document.Size size = new GemBox.Document.Size(
                        tempWidth,
                        tempHeight,
                        LengthUnit.Centimeter);
                    FloatingLayout textBoxLayout =
                        new FloatingLayout(xPosition, yPosition, size);
                    switch (type)
                    {
                        case "textbox":
                            // For rotated text the unrotated box is shifted by half its width and
                            // height before Rotation is applied. With width 4, height 1, left 5
                            // and top 2 cm, a 90° turn places it at 2.5, 3.5. Angles other than
                            // 90, 180 and 270 keep the plain position but are still applied as
                            // Rotation.
                            switch (angle)
                            {
                                case 90:    //Rotate 90 degree
                                    xPosition = new HorizontalPosition(tempLeft - tempWidth / 2.0 - tempHeight / 2.0, LengthUnit.Centimeter, HorizontalPositionAnchor.LeftMargin);
                                    yPosition = new VerticalPosition(tempTop + tempWidth / 2.0 - tempHeight / 2.0, LengthUnit.Centimeter, VerticalPositionAnchor.TopMargin);
                                    textBoxLayout = new FloatingLayout(xPosition, yPosition, size);
                                    break;
                                case 180:  //Rotate 180 degree
                                    xPosition = new HorizontalPosition(tempLeft - tempWidth, LengthUnit.Centimeter, HorizontalPositionAnchor.LeftMargin);
                                    yPosition = new VerticalPosition(tempTop - tempHeight, LengthUnit.Centimeter, VerticalPositionAnchor.TopMargin);
                                    textBoxLayout = new FloatingLayout(xPosition, yPosition, size);
                                    break;
                                case 270:   //Rotate 270 degree
                                    xPosition = new HorizontalPosition(tempLeft - tempWidth / 2.0 + tempHeight / 2.0, LengthUnit.Centimeter, HorizontalPositionAnchor.LeftMargin);
                                    yPosition = new VerticalPosition(tempTop - tempWidth / 2.0 - tempHeight / 2.0, LengthUnit.Centimeter, VerticalPositionAnchor.TopMargin);
                                    textBoxLayout = new FloatingLayout(xPosition, yPosition, size);
                                    break;
                            }
                            textBoxLayout.Transform.Rotation = angle;
                            var TextBox = new TextBox(badge, textBoxLayout);
                            var color = ParseColor(fill);
                            // A missing backgroundColor becomes an empty string, which ParseColor
                            // turns into null, so such a box gets no fill.
                            var backgroundColor = Convert.ToString(obj["backgroundColor"]);
                            var bgColor = ParseColor(backgroundColor);
                            var alignment = obj["textAlign"] == null ? "left" : obj["textAlign"].ToString();

                            // A nonzero barcode code makes the object a barcode picture instead of
                            // text; 0 or a missing key means plain text.
                            int barcodeType = obj["barcode"] == null ? 0 : Convert.ToInt32(obj["barcode"]);

                            // Static text comes from "text"; otherwise the value is read from the
                            // INI, with "card_number1" mapped to "card_number". A null result from
                            // a failed lookup makes the later Split throw, which skips the object.
                            string txt = (dataLink.Equals("none") || string.IsNullOrEmpty(dataLink)) ? obj["text"].ToString() : this.GetDatalinkValue(badgeIni, "[" + dataLink + "]");

                            TextBox.Outline.Width = 0;
                            TextBox.Outline.Fill.SetSolid(GemBox.Document.Color.White, 0);
                            // The barcode picture reuses the text box's layout, including its
                            // rotation, and break ends the case, so the text box built above is
                            // never added. An unknown code or a failed encoding returns null and
                            // nothing is drawn.
                            if (barcodeType != 0)
                            {
                                var barCodeStream = GenerateBarcode(barcodeType, txt, width, height, scaleX, scaleY);
                                if (barCodeStream != null)
                                {
                                    var barCodePicture = new Picture(badge, barCodeStream, PictureFormat.Png, textBoxLayout);
                                    barCodePicture.Layout = textBoxLayout;
                                    side.Inlines.Add(barCodePicture);
                                }
                                break;
                            }
                            else if (backgroundColor.StartsWith("rgba("))
                            {
                                // For example "rgba(255, 255, 0, 0.5)" yields the colour (255,
                                // 255, 0) and 0.5 as the second argument; the components may carry
                                // spaces, but the fourth must use a dot as its decimal separator.
                                var parsedBackground = backgroundColor.Substring(5, backgroundColor.Length - 6).Split(new char[] { ',' });
                                byte r = byte.Parse(parsedBackground[0]);
                                byte g = byte.Parse(parsedBackground[1]);
                                byte b = byte.Parse(parsedBackground[2]);
                                double opacity = double.Parse(parsedBackground[3], System.Globalization.CultureInfo.InvariantCulture);
                                // Only the fourth rgba component is used here, as the fill
                                // opacity argument. r, g and b come again from ParseColor.
                                TextBox.Fill.SetSolid(bgColor.Value, opacity);
                            }
                            else if ((bgColor.HasValue))
                            {
                                // Plain rgb or hex backgrounds get a solid fill with no second
                                // argument.
                                TextBox.Fill.SetSolid(bgColor.Value);
                            }

                            var par = new Paragraph(badge);
                            TextBox.TextBoxFormat.VerticalAlignment = VerticalAlignment.Center;
                            TextBox.TextBoxFormat.InternalMargin = new Padding(0, 0, 0, 0);
                            // Unknown textAlign values leave the paragraph's default alignment.
                            switch (alignment.ToLower())
                            {
                                case "left":
                                    par.ParagraphFormat.Alignment = GemBox.Document.HorizontalAlignment.Left;
                                    break;
                                case "center":
                                    par.ParagraphFormat.Alignment = GemBox.Document.HorizontalAlignment.Center;
                                    break;
                                case "right":
                                    par.ParagraphFormat.Alignment = GemBox.Document.HorizontalAlignment.Right;
                                    break;
                            }


                            // Only data-linked boxes resize to their text; static text keeps the
                            // designed size. An empty dataLink string in the JSON also counts as
                            // linked here, though its text came from "text".
                            if (!dataLink.Equals("none"))
                            {
                                TextBox.TextBoxFormat.AutoFit = TextAutoFit.ResizeShapeToFitText;
                            }

                            // fontSize is in canvas pixels: 50 px at 300 PPI is 50 / 118.11 ≈ 0.42
                            // cm, and 0.42 / CM_PER_PT ≈ 11.91 pt.
                            var fontSize = Math.Round(Convert.ToDouble(obj["fontSize"]) / pixelPerCentimeter, 2) / CM_PER_PT;   //Convert to point

                            // Each '\n'-separated piece becomes its own run, with a line break
                            // after every piece but the last: "A\nB" gives run A, a break, then
                            // run B. A trailing '\n' leaves an empty final run.
                            var arrayTxt = txt.Split(new char[] { '\n' });
                            int newLineCount = txt.Count(f => f == '\n');
                            int counter = 0;
                            foreach (var txtLine in arrayTxt)
                            {
                                var run = new Run(badge, txtLine);
                                // color.Value throws when fill is not rgb, rgba or #rrggbb, which
                                // skips the whole object; fontFamily is required for the same
                                // reason.
                                run.CharacterFormat.FontColor = color.Value;
                                run.CharacterFormat.FontName = obj["fontFamily"].ToString();
                                run.CharacterFormat.Size = Math.Round(fontSize, 2);

                                // Bold is set only for the exact string "Bold"; underline needs a
                                // value that converts to true.
                                if (obj["fontWeight"] != null && obj["fontWeight"].ToString().Equals("Bold"))
                                {
                                    run.CharacterFormat.Bold = true;
                                }

                                if (obj["underline"] != null && Convert.ToBoolean(obj["underline"]))
                                {
                                    run.CharacterFormat.UnderlineStyle = UnderlineType.Single;
                                }

                                par.Inlines.Add(run);

                                if (counter++ < newLineCount)
                                {
                                    par.Inlines.Add(new GemBox.Document.SpecialCharacter(badge, SpecialCharacterType.LineBreak));
                                }
                            }

                            TextBox.Blocks.Add(par);
                            side.Inlines.Add(TextBox);
                            break;
                        case "image":
                            // src is required even for linked images, since ToString on a missing
                            // key throws.
                            string imgSrc = obj["src"].ToString();
                            MemoryStream memoryStream = null;
                            PictureFormat? pictureFormat = null;
                            // A linked image takes precedence over src. When the lookup returns a
                            // path that does not exist, no picture is added and src is not used;
                            // an empty or null lookup falls back to src.
                            string imgDataLink = dataLink.Equals("none") ? null : this.GetDatalinkValue(badgeIni, "[" + dataLink + "]");
                            textBoxLayout.Transform.Rotation = angle;
                            if (!string.IsNullOrEmpty(imgDataLink))
                            {
                                if (File.Exists(imgDataLink))
                                {
                                    // The scaled box size, truncated to whole pixels, is the
                                    // target for FixedImageResize, which keeps the aspect ratio.
                                    // The returned image is owned here and disposed once its size
                                    // has been read.
                                    int imageWidth = (int)width;
                                    int imageHeight = (int)height;
                                    Image image = FixedImageResize(imgDataLink, imageWidth, imageHeight);
                                    memoryStream = new MemoryStream();
                                    image.Save(memoryStream, System.Drawing.Imaging.ImageFormat.Png);

                                    // The fitted image is centred inside the designed box. The
                                    // offsets are in canvas pixels, so they are also divided by
                                    // pixels per centimetre before being added.
                                    tempLeft = (left + (imageWidth - image.Width) / 2) / pixelPerCentimeter;
                                    tempTop = (top + (imageHeight - image.Height) / 2) / pixelPerCentimeter;
                                    tempWidth = Math.Round(image.Width / pixelPerCentimeter, 2);
                                    tempHeight = Math.Round(image.Height / pixelPerCentimeter, 2);
                                    image.Dispose();

                                    xPosition = new HorizontalPosition(
                                        tempLeft + offsetX / pixelPerCentimeter,
                                        LengthUnit.Centimeter,
                                        HorizontalPositionAnchor.LeftMargin);
                                    yPosition = new VerticalPosition(
                                        tempTop + offsetY / pixelPerCentimeter,
                                        LengthUnit.Centimeter,
                                        VerticalPositionAnchor.TopMargin);
                                    size = new GemBox.Document.Size(
                                        tempWidth,
                                        tempHeight,
                                        LengthUnit.Centimeter);
                                   
                                    textBoxLayout =
                                        new FloatingLayout(xPosition, yPosition, size);
                                }
                            }
                            else if (!String.IsNullOrEmpty(imgSrc))
                            {
                                // src is expected as a data URI such as
                                // "data:image/png;base64,...". The header splits on '/' and ';'
                                // into "data:image", "png" and "base64", and the second part picks
                                // the format. A src without a comma throws and skips the object.
                                var header = imgSrc.Substring(0, imgSrc.IndexOf(','));
                                var imgBuffer = imgSrc.Substring(imgSrc.IndexOf(',') + 1);
                                var imageType = header.Split(new char[] { '/', ';' });
                                memoryStream = new MemoryStream(Convert.FromBase64String(imgBuffer));
                                switch (imageType[1].ToLower())
                                {
                                    case "png":
                                        pictureFormat = PictureFormat.Png;
                                        break;
                                    case "jpg":
                                    case "jpeg":
                                        pictureFormat = PictureFormat.Jpeg;
                                        break;
                                    case "svg":
                                        pictureFormat = PictureFormat.Svg;
                                        break;
                                    case "gif":
                                        pictureFormat = PictureFormat.Gif;
                                        break;
                                    case "tiff":
                                        pictureFormat = PictureFormat.Tiff;
                                        break;
                                    case "wmf":
                                        pictureFormat = PictureFormat.Wmf;
                                        break;
                                    case "emf":
                                        pictureFormat = PictureFormat.Emf;
                                        break;
                                    // BMP data is decoded with System.Drawing and re-encoded as
                                    // PNG, replacing the stream. Unlisted types leave
                                    // pictureFormat null.
                                    case "bmp":
                                        pictureFormat = PictureFormat.Png;
                                        var bmp = new Bitmap(memoryStream);
                                        var imm = new MemoryStream();
                                        bmp.Save(imm, System.Drawing.Imaging.ImageFormat.Png);
                                        memoryStream.Close();
                                        memoryStream.Dispose();
                                        memoryStream = imm;
                                        break;
                                }
                            }

                            if (memoryStream != null)
                            {
                                // Without a known format, as for resized file images, the picture
                                // is built from the stream alone and its layout is set afterwards.
                                Picture picture = pictureFormat == null ? new Picture(badge, memoryStream) : new Picture(badge, memoryStream, pictureFormat.Value, textBoxLayout);
                                picture.Layout = textBoxLayout;
                                side.Inlines.Add(picture);
                            }
                            break;
                        case "rect":
                            // Rectangles use the plain layout without rotation, as angle is not
                            // applied here. An unparseable fill sets no fill at all.
                            var box = new Shape(badge, ShapeType.Rectangle, textBoxLayout);
                            box.Layout = textBoxLayout;
                            box.Outline.Width = 0;
                            box.Outline.Fill.SetSolid(GemBox.Document.Color.White, 0);
                            var rectColor = ParseColor(fill);
                            if (rectColor.HasValue)
                            {
                                box.Fill.SetSolid(rectColor.Value);
                            }
                            side.Inlines.Add(box);
                            break;
                    }
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.Message);
                    Console.WriteLine(ex.StackTrace);
                }

            }
        }

        /// <summary>
        /// Loads an image file, applies its EXIF orientation, and scales it to fit inside width ×
        /// height pixels while keeping its aspect ratio. The result is a new 32-bit ARGB bitmap
        /// carrying the source's resolution; the source is disposed, and the caller must dispose
        /// the result.
        /// </summary>
        private Image FixedImageResize(string path, int width, int height)
        {
            var originalImage = Image.FromFile(path);

            // Rotate image accroding to Exif so that the image displays in correct orientation    
            if (originalImage.PropertyIdList.Contains(EXIF_ORIENTATION_ID))
            {
                // Orientation values 3 and 4 map to 180°, 5 and 6 to 90°, and 7 and 8 to 270°.
                // Values 2, 4, 5 and 7 add a horizontal flip by OR-ing the flag, so 5 becomes
                // Rotate90FlipX. Value 1 and unknown values leave the image as it is.
                ushort orientation = BitConverter.ToUInt16(originalImage.GetPropertyItem(EXIF_ORIENTATION_ID).Value, 0);
                RotateFlipType rotateFlipType = RotateFlipType.RotateNoneFlipNone;

                switch (orientation)
                {
                    case 3:
                    case 4:
                        rotateFlipType = RotateFlipType.Rotate180FlipNone;
                        break;
                    case 5:
                    case 6:
                        rotateFlipType = RotateFlipType.Rotate90FlipNone;
                        break;
                    case 7:
                    case 8:
                        rotateFlipType = RotateFlipType.Rotate270FlipNone;
                        break;
                }

                switch (orientation)
                {
                    case 2:
                    case 4:
                    case 5:
                    case 7:
                        rotateFlipType |= RotateFlipType.RotateNoneFlipX;
                        break;
                }

                if (rotateFlipType != RotateFlipType.RotateNoneFlipNone)
                {
                    originalImage.RotateFlip(rotateFlipType);
                }
            }

            // Dimensions are read after RotateFlip, so a 90° or 270° turn has already swapped
            // them.
            var originalWidth = originalImage.Width;
            var originalHeight = originalImage.Height;

            var minWidth = width;
            var minHeight = height;

            double resizeRatio = 0;
            double originalWidthRatio = 0, originalHeightRatio = 0;
            // Both ratios are rounded to two decimals and the smaller one wins, so the image fits
            // the box: 1200 × 900 into 300 × 200 gives 0.25 and 0.22, so 0.22 and a 264 × 198
            // result.
            originalWidthRatio = Math.Round((double)minWidth / (double)originalWidth, 2);
            originalHeightRatio = Math.Round((double)minHeight / (double)originalHeight, 2);
            if (originalHeightRatio < originalWidthRatio)
            {
                resizeRatio = originalHeightRatio;
            }
            else
            {
                resizeRatio = originalWidthRatio;
            }

            var newWidth = (int)(originalWidth * resizeRatio);
            var newHeight = (int)(originalHeight * resizeRatio);

            var canvasImage = new System.Drawing.Bitmap(newWidth, newHeight, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
            canvasImage.MakeTransparent();
            using (Graphics graphics = Graphics.FromImage(canvasImage))
            {
                // Set the resolution after creating the ImageDrawing, since the 
                // SDK specifies 96 dpi as the default value.
                canvasImage.SetResolution(originalImage.HorizontalResolution,
                originalImage.VerticalResolution);
                graphics.Clear(System.Drawing.Color.Transparent);
                graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
                graphics.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality;
                graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality;

                // Draw the specified section of the source bitmap to the new one.
                graphics.DrawImage(originalImage,
                new System.Drawing.Rectangle(0, 0, newWidth, newHeight),
                new System.Drawing.Rectangle(0, 0, originalWidth, originalHeight),
                System.Drawing.GraphicsUnit.Pixel);
            }

            originalImage.Dispose();
            return canvasImage;
        }

        /// <summary>
        /// Resolves a field reference. A value in brackets, such as "[first]", has all leading and
        /// trailing brackets trimmed and is read from the INI "Fields" section; anything else is
        /// returned unchanged. An exception while reading is printed and yields null.
        /// </summary>
        private string GetDatalinkValue(string iniPath, string fieldName)
        {
            string result = null;
            try
            {
                if (fieldName.StartsWith("["))
                {
                    string temp = fieldName.Trim(new char[] { '[', ']' });
                    // card_number1 is read from the card_number key; the comparison is
                    // case-sensitive.
                    if (temp.Equals("card_number1"))
                    {
                        temp = "card_number";
                    }
                    result = iniFile.Read(temp, "Fields");
                }
                else
                {
                    result = fieldName;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                Console.WriteLine(ex.StackTrace);
            }

            return result;
        }

        /// <summary>
        /// Encodes text as a barcode image with ZXing and returns it as a PNG stream. The numeric
        /// code picks the symbology, and unlisted codes return null before anything is encoded.
        /// Encoding errors, such as letters in an EAN-13 value, are printed and also give null.
        /// </summary>
        private MemoryStream GenerateBarcode(int barcodeType, string text, double pixelWidth, double pixelHeight, double scaleX, double scaleY)
        {
            MemoryStream memoryStream = null;

            // The output size is the given pixel size times the scale factors, truncated to whole
            // pixels.
            int barcodeWidth = (int)(pixelWidth * scaleX);
            int barcodeHeight = (int)(pixelHeight * scaleY);

            // PureBarcode asks ZXing for the bars alone, without human-readable text under them.
            EncodingOptions optionsUPC = new EncodingOptions
            {
                Width = barcodeWidth,
                Height = barcodeHeight,
                PureBarcode = true
            };

            try
            {
                ZXing.BarcodeWriter barcodeWriter = null;
                ZXing.BarcodeFormat format;
                switch (barcodeType)
                {
                    case 1:
                        format = ZXing.BarcodeFormat.EAN_13;
                        break;
                    case 2:
                        format = ZXing.BarcodeFormat.EAN_8;
                        break;
                    case 3:
                        format = ZXing.BarcodeFormat.UPC_A;
                        break;
                    case 5:
                        format = ZXing.BarcodeFormat.CODABAR;
                        break;
                    case 6:
                        format = ZXing.BarcodeFormat.CODE_39;
                        break;
                    case 9:
                        format = ZXing.BarcodeFormat.UPC_E;
                        break;
                    case 21:
                        format = ZXing.BarcodeFormat.CODE_93;
                        break;
                    case 23:
                        format = ZXing.BarcodeFormat.ITF;
                        break;
                    case 24:
                        format = ZXing.BarcodeFormat.CODE_128;
                        break;
                    case 25: //AZTEC
                        format = ZXing.BarcodeFormat.AZTEC;
                        break;
                    case 26:
                        format = ZXing.BarcodeFormat.DATA_MATRIX;
                        break;
                    case 27:
                        format = ZXing.BarcodeFormat.PDF_417;
                        break;
                    case 28:
                        format = ZXing.BarcodeFormat.QR_CODE;
                        break;
                    case 29:
                        format = ZXing.BarcodeFormat.RSS_14;
                        break;
                    case 30:
                        format = ZXing.BarcodeFormat.MSI;
                        break;
                    case 31:
                        format = ZXing.BarcodeFormat.PLESSEY;
                        break;
                    case 32:
                        format = ZXing.BarcodeFormat.IMB;
                        break;
                    case 33:
                        format = ZXing.BarcodeFormat.PHARMA_CODE;
                        break;
                    default:
                        return null;
                }

                if (barcodeWriter == null)
                {
                    barcodeWriter = new ZXing.BarcodeWriter();
                    barcodeWriter.Format = format;
                    barcodeWriter.Options = optionsUPC;
                }

                // The writer returns a bitmap that is saved twice: once into the returned stream
                // and once as "barcode.png" in the current working directory.
                var barCode = barcodeWriter.Write(text);

                memoryStream = new MemoryStream();
                barCode.Save(memoryStream, System.Drawing.Imaging.ImageFormat.Png);
                barCode.Save("barcode.png");
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                Console.WriteLine(ex.StackTrace);
            }


            return memoryStream;
        }

        /// <summary>
        /// Parses "rgba(r,g,b,a)", "rgb(r,g,b)" or "#rrggbb" into a colour, ignoring any alpha; any
        /// other text, including an empty string or a colour name, gives null. A short "#rgb" form
        /// throws because the substrings run past the end, and a null argument throws as well.
        /// </summary>
        private GemBox.Document.Color? ParseColor(string tempColor)
        {
            GemBox.Document.Color? color = null;
            if (tempColor.StartsWith("rgba("))
            {
                // The prefix and the closing parenthesis are cut off before splitting:
                // "rgba(10,20,30,0.4)" gives "10", "20", "30" and "0.4", and the fourth part is
                // never read here.
                string[] strColors = tempColor.Substring(5, tempColor.Length - 6).Split(new char[] { ',' });
                byte r = byte.Parse(strColors[0]);
                byte g = byte.Parse(strColors[1]);
                byte b = byte.Parse(strColors[2]);
                color = new GemBox.Document.Color(r, g, b);
            }
            else if (tempColor.StartsWith("rgb("))
            {
                string[] strColors = tempColor.Substring(4, tempColor.Length - 5).Split(new char[] { ',' });
                byte r = byte.Parse(strColors[0]);
                byte g = byte.Parse(strColors[1]);
                byte b = byte.Parse(strColors[2]);
                color = new GemBox.Document.Color(r, g, b);
            }
            else if (tempColor.StartsWith("#"))
            {
                // Hex pairs are read from fixed offsets, so "#1A2B3C" gives 26, 43 and 60;
                // characters after the sixth digit, such as an alpha pair, are ignored.
                byte r = byte.Parse(tempColor.Substring(1, 2), System.Globalization.NumberStyles.HexNumber);
                byte g = byte.Parse(tempColor.Substring(3, 2), System.Globalization.NumberStyles.HexNumber);
                byte b = byte.Parse(tempColor.Substring(5, 2), System.Globalization.NumberStyles.HexNumber);
                color = new GemBox.Document.Color(r, g, b);
            }

            return color;
        }

        /// <summary>
        /// Declares the Win32 GetPrivateProfileString function from kernel32, which reads INI
        /// entries, with its strings marshalled as Unicode.
        /// </summary>
        [DllImport("kernel32", CharSet = CharSet.Unicode)]
        private static extern int GetPrivateProfileString(string Section, string Key, string Default, StringBuilder RetVal, int Size, string FilePath);

    }
}
