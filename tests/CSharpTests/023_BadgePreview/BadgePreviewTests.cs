/*
 * Runs BadgePreview's non-public Main through reflection on an ini file that names a badge JSON,
 * an output path and field values. The output is then opened with PdfSharp or the Open XML SDK and
 * checked. The second argument picks the output: 1 for the PDF, 0 for the DOCX.
 */
using System.IO;
using System.Linq;
using System.Reflection;
using DocumentFormat.OpenXml.Packaging;
using PdfSharp.Pdf.IO;
using Xunit;

namespace CSharpTests.BadgePreview
{
    public class BadgePreviewTests
    {
        // The two-sided badge of 023_BadgePreview/testdata through Main: a badge-sized PDF, and a DOCX with the linked fields.
        [Fact]
        public void MainRendersBadgeAsPdfAndDocx()
        {
            // Climbs five levels up from the test assembly's folder to reach the project's
            // testdata.
            string json = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(typeof(BadgePreviewTests).Assembly.Location), "../../../../../023_BadgePreview/testdata/badge.json"));
            string ini = Path.Combine(Path.GetTempPath(), "badgepreview.ini"), pdf = Path.ChangeExtension(ini, ".pdf"), docx = Path.ChangeExtension(ini, ".docx");
            var main = Assembly.Load("BadgePreview").GetType("BadgePreview.Program").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);
            foreach (var (output, flag) in new[] { (pdf, "1"), (docx, "0") })
            {
                // The ini is rewritten for each run because Main removes it, as the assertion
                // after each call checks.
                File.WriteAllText(ini, $"[Badge]\njsonPath={json}\nsavePath={output}\n[Fields]\nfirst_name=Ann\nlast_name=Smith\ncard_number=100123\n");
                main.Invoke(null, new object[] { new[] { ini, flag } });
                Assert.False(File.Exists(ini));
            }

            using (var doc = PdfReader.Open(pdf, PdfDocumentOpenMode.Import))
            {
                Assert.Equal(2, doc.PageCount);
                // 242.6 by 153.1 points is 85.6 by 54.0 mm, the ISO/IEC 7810 ID-1 card size.
                // Precision 0 compares rounded values.
                Assert.Equal(242.6, doc.Pages[0].Width.Point, 0);
                Assert.Equal(153.1, doc.Pages[0].Height.Point, 0);
            }
            using (var doc = WordprocessingDocument.Open(docx, false))
            {
                var text = doc.MainDocumentPart.Document.Body.InnerXml;
                Assert.Contains(">Ann<", text);
                // The track field ID[card_number] is expected with the card number 100123 in its
                // place.
                Assert.Contains("~1%ID100123?", text);
                Assert.Equal(3, doc.MainDocumentPart.ImageParts.Count());
            }
        }

        // Text after the track's last field, and a text box on an rgba background with a fractional alpha.
        [Fact]
        public void TrackTailAndRgbaBackgroundAreKept()
        {
            string json = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(typeof(BadgePreviewTests).Assembly.Location), "../../../../../023_BadgePreview/testdata/badge.json"));
            string ini = Path.Combine(Path.GetTempPath(), "badgepreview2.ini"), copy = Path.ChangeExtension(ini, ".json"), docx = Path.ChangeExtension(ini, ".docx");
            // The copy appends =A after the track's last field and turns the fill into rgba with
            // alpha 0.5. Only card_number is given this time.
            File.WriteAllText(copy, File.ReadAllText(json).Replace("ID[card_number]", "ID[card_number]=A").Replace("rgb(255,230,120)", "rgba(255,230,120,0.5)"));
            File.WriteAllText(ini, $"[Badge]\njsonPath={copy}\nsavePath={docx}\n[Fields]\ncard_number=100123\n");
            Assembly.Load("BadgePreview").GetType("BadgePreview.Program").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { new[] { ini, "0" } });
            using (var doc = WordprocessingDocument.Open(docx, false))
            {
                var text = doc.MainDocumentPart.Document.Body.InnerXml;
                Assert.Contains("~1%ID100123=A?", text);
                Assert.Contains(">Visitor<", text);
            }
        }
    }
}
