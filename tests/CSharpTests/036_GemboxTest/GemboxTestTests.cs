/*
 * Calls the report program's non-public static Main by reflection on each sample input and checks
 * its three outputs: the CSV, the text summary and the Word document, which is read with the
 * OpenXML SDK. The width test repeats the column run and then compares the table's grid column
 * widths.
 */
using System.IO;
using System.Linq;
using System.Reflection;
using DocumentFormat.OpenXml.Packaging;
using Xunit;

namespace CSharpTests.GemboxTest
{
    public class GemboxTestTests
    {
        // Both report styles, from the program's Main on the input files in 036_GemboxTest/testdata.
        [Theory]
        [InlineData("row", "Bob Jones", 2)]
        [InlineData("column", "Gate", 3)]
        public void MainWritesDocxCsvAndTxt(string style, string value, int records)
        {
            // Five levels up from the test assembly's folder is the shared testdata folder, where
            // row.txt or column.txt is picked by style.
            string input = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(typeof(GemboxTestTests).Assembly.Location), "../../../../../036_GemboxTest/testdata", style + ".txt"));
            string outBase = Path.Combine(Path.GetTempPath(), "gemboxtest_" + style);
            // Main takes the input path and an output base, and writes outBase plus .csv, .txt and
            // .docx.
            Assembly.Load("GemboxTest").GetType("GemboxTest.Program").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static)
                .Invoke(null, new object[] { new[] { input, outBase } });

            Assert.Contains(value, File.ReadAllText(outBase + ".csv"));
            Assert.Contains("Total Records : " + records, File.ReadAllText(outBase + ".txt"));
            using (var doc = WordprocessingDocument.Open(outBase + ".docx", false))
            {
                var text = doc.MainDocumentPart.Document.Body.InnerText;
                Assert.Contains(value, text);
                Assert.Contains("Total Records : " + records, text);
            }
        }

        [Fact]
        public void ColumnReportGivesEachColumnItsWidth()
        {
            MainWritesDocxCsvAndTxt("column", "Gate", 3);
            using (var doc = WordprocessingDocument.Open(Path.Combine(Path.GetTempPath(), "gemboxtest_column.docx"), false))
            {
                // testdata/column.txt gives the widths 30, 30 and 40 percent.
                var widths = doc.MainDocumentPart.Document.Body.Descendants<DocumentFormat.OpenXml.Wordprocessing.GridColumn>().Select(c => int.Parse(c.Width.Value)).ToArray();
                // Widths of 30 and 40 percent stand in a 3:4 ratio, so first*4 must equal third*3.
                // For example, 1500*4 = 2000*3 = 6000, whatever unit the grid uses.
                Assert.Equal(widths[0] * 4, widths[2] * 3);
            }
        }
    }
}
