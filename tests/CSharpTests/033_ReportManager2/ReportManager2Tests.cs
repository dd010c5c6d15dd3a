/*
 * Seeds two personnel rows and runs ReportManager2's non-public static Main through reflection.
 * Main receives a column list, a query, a title, an output folder and a base name. The test then
 * checks the CSV, TXT, PDF and DOCX files that Main writes.
 */
using System;
using System.IO;
using System.Reflection;
using DocumentFormat.OpenXml.Packaging;
using MySqlConnector;
using Xunit;

namespace CSharpTests.ReportManager2
{
    public class ReportManager2Tests
    {
        // A query over seeded personnel rows, from the program's Main with the setup's registry settings (SQL_Server=4).
        [Fact]
        public void MainWritesDocxPdfCsvAndTxt()
        {
            using (var cxn = new MySqlConnection("Server=127.0.0.1;Database=IS2000;UID=is2000;PWD=is2000"))
            {
                cxn.Open();
                new MySqlCommand("REPLACE INTO personnel (id, first_name, last_name) VALUES (33001, 'Ada', 'Lovelace'), (33002, 'Alan', 'Turing')", cxn).ExecuteNonQuery();
            }
            string bin = Path.GetDirectoryName(typeof(ReportManager2Tests).Assembly.Location);
            string outDir = Path.Combine(Path.GetTempPath(), "rm2test");
            // The folder is recreated empty so that files from an earlier run cannot satisfy the
            // checks.
            if (Directory.Exists(outDir)) Directory.Delete(outDir, true);
            Directory.CreateDirectory(outDir);
            string cwd = Environment.CurrentDirectory;
            Environment.CurrentDirectory = bin; // Main loads template.docx from the working folder
            try
            {
                Assembly.Load("ReportManager2").GetType("ReportManager2.ReportManager2").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static)
                    .Invoke(null, new object[] { new[] { "first_name,last_name", "SELECT first_name, last_name FROM personnel WHERE id IN (33001, 33002) ORDER BY id", "People", outDir, "people" } });
            }
            finally { Environment.CurrentDirectory = cwd; }

            string b = Path.Combine(outDir, "people");
            // Underscores in the column names become spaces in the CSV header; stripping '\r'
            // makes the check independent of line endings.
            Assert.Equal("first name,last name\nAda,Lovelace\nAlan,Turing\n", File.ReadAllText(b + ".csv").Replace("\r", ""));
            Assert.Contains("Alan\tTuring", File.ReadAllText(b + ".txt"));
            Assert.StartsWith("%PDF", File.ReadAllText(b + ".pdf"));
            // No .prg file may remain beside the finished reports.
            Assert.False(File.Exists(b + ".prg"));
            using (var doc = WordprocessingDocument.Open(b + ".docx", false))
            {
                var text = doc.MainDocumentPart.Document.Body.InnerText;
                Assert.Contains("Lovelace", text);
            }
        }
    }
}
