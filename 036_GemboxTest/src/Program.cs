/*
 * Builds a report from a text input file in three formats: a Word document filled from a template,
 * a comma-separated .csv, and a tab-separated .txt. Main reads five header lines (title, a second
 * line it reads past, layout style, column names and column widths), then loads the template into
 * the shared static doc through LoadTemplate. Each later non-blank line is one record: it fills or
 * adds a row in the template's first table and is also appended to two StringBuilders. The record
 * count replaces a [NumRecords] placeholder in all three outputs, and the three files are then
 * saved in parallel.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using GemBox.Document;
using GemBox.Document.Tables;
using System.Linq;
using System.Diagnostics;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

namespace GemboxTest
{
    class Program
    {
        /// <summary>
        /// Chooses how each record is laid out: Row puts a record's fields in a two-column nested
        /// table inside one cell, and Column puts one field per cell under a header row.
        /// </summary>
        enum ReportStyle
        {
            Row,
            Column
        }
        /// <summary>
        /// Set only by LoadTemplate and read by everything after it in Main, so LoadTemplate must
        /// run before any document access.
        /// </summary>
        static DocumentModel doc;
        /// <summary>
        /// args[0] is the input path and args[1] the output path without extension, to which .docx,
        /// .csv and .txt are added. A missing argument throws here, before the try block.
        /// </summary>
        static void Main(string[] args)
        {
            ComponentInfo.SetLicense("YOUR-GEMBOX-LICENSE-KEY");

            string t = args[0];
            string fileToSave = args[1];
            string customTemplate = args.Length < 3 ? string.Empty : args[2];
            List<double> columnWidths = new List<double>();
            // Declared outside the try so the catch block can print the last line read. That makes
            // it easier to find the input line that failed.
            string l = string.Empty;
            try
            {
                using (var reader = new StreamReader(t))
                {
                    StringBuilder sbCsv = new StringBuilder();
                    StringBuilder sbTab = new StringBuilder();
                    string r1, r2, r3, reportStyleString, reportColumnsString, reportColumnWidthString;

                    // The first five lines are header lines, and every line after them is a
                    // record. A file with fewer than five lines leaves some of these strings null.
                    r1 = reader.ReadLine();
                    r2 = reader.ReadLine();
                    reportStyleString = reader.ReadLine();
                    reportColumnsString = reader.ReadLine();
                    reportColumnWidthString = reader.ReadLine();

                    // If the text does not parse, the out value is default(ReportStyle), which is
                    // Row.
                    Enum.TryParse(reportStyleString, out ReportStyle reportStyle);

                    LoadTemplate(reportStyle, customTemplate);
                    doc.Sections.Where(x => x.HeadersFooters.Count > 0);
                    // GetChildElements(true) walks the whole tree, so runs inside tables and
                    // nested elements are searched too.
                    var bookmarks = doc.GetChildElements(true).OfType<Run>();

                    doc.DocumentProperties.BuiltIn[BuiltInDocumentProperty.Title] = r1;

                    // Each placeholder must lie inside a single run. If none is found,
                    // FirstOrDefault gives null, and the Replace calls below throw a
                    // NullReferenceException that the catch block reports.
                    var nameInst = bookmarks.FirstOrDefault(x => x.Content.ToString().Contains("[ReportName]"));
                    var dateInst = bookmarks.FirstOrDefault(x => x.Content.ToString().Contains("[ReportDate]"));
                    var numRecInst = bookmarks.FirstOrDefault(x => x.Content.ToString().Contains("[NumRecords]"));


                    // Only the first table in document order is filled. A template without a table
                    // makes First() throw.
                    IEnumerable<Table> tables = doc.GetChildElements(true).OfType<Table>();
                    r3 = "Report Date : " + DateTime.Now.ToString();

                    nameInst.Content.Replace("[ReportName]", r1);
                    dateInst.Content.Replace("[ReportDate]", r3);

                    // Splits on commas that are followed by an even number of single quotes, so
                    // commas inside single-quoted text are kept. For example, 'a,b',c gives 'a,b'
                    // and c.
                    string[] colArray = Regex.Split(reportColumnsString, @",(?=(?:[^']*'[^']*')*[^']*$)");
                    string[] reportArray = reportColumnWidthString.Split(',');

                    colArray = colArray.Select(x => x.Replace("\"", "")).ToArray();

                    Table standardTable = tables != null ? tables.First() : null;

                    // The template's first column width is used as the width of the whole table,
                    // in points, and the column-style widths below are percentages of it.
                    var totalTableWidth = (double)(standardTable.Columns[0].PreferredWidth);

                    sbCsv.AppendLine(r1);
                    sbTab.AppendLine(r1);

                    sbCsv.AppendLine(r3);
                    sbTab.AppendLine(r3);


                    // This line is a placeholder that is replaced by the record count when the
                    // .csv and .txt files are written, because the count is not known yet.
                    sbCsv.AppendLine("[NumRecords]");
                    sbTab.AppendLine("[NumRecords]");



                    // Turning off auto-fit keeps the point widths set below from being overridden
                    // by the content.
                    standardTable.TableFormat.AutomaticallyResizeToFitContents = false;
                    standardTable.TableFormat.PreferredWidth = new TableWidth((double)totalTableWidth, TableWidthUnit.Point);
                    int numRecords = 0;

                    if(reportStyle == ReportStyle.Column) //special logic for column style
                    {
                        for (int i = 0; i < colArray.Length; i++)
                        {
                            // Each width entry is read as a percentage of the table width. For
                            // example, 25 with a 500 pt table gives 125 pt. There must be at least
                            // as many width entries as columns, or reportArray[i] throws.
                            double colTotalWidth = 100 / colArray.Length;
                            double.TryParse(reportArray[i], out colTotalWidth);
                            double widthPercent = (double)colTotalWidth / 100 * totalTableWidth;
                            columnWidths.Add((double)widthPercent);
                        }


                        // Row 0 of the template table is the header row in column style, and data
                        // rows start at index 1.
                        TableRow headerRow = standardTable.Rows[0];
                        TableCell headerCell = headerRow.Cells[0];
                        headerCell.Blocks.Clear();
                        headerCell.CellFormat.PreferredWidth = new TableWidth(columnWidths[0], TableWidthUnit.Point);
                        List<string> csvHeader = new List<string>();

                        for (int i = 0; i < colArray.Length; i++)
                        {
                            if (standardTable.Columns.Count < i + 1) // table has less columbs for this report
                            {
                                // Clone(false) copies the header cell's formatting without its
                                // content, giving the new column the same look.
                                var defaultAdd = headerCell.Clone(false);
                                headerRow.Cells.Add(defaultAdd);
                            }

                            TableCell cell = headerRow.Cells[i];
                            cell.CellFormat.PreferredWidth = new TableWidth(columnWidths[i], TableWidthUnit.Point);
                            // A column name such as " Order_Id " becomes "Order Id" in the header
                            // cell and in both text outputs.
                            string colValue = colArray[i].Trim().Replace('_', ' ');

                            var para = new Paragraph(doc);
                            var headerRun = new Run(doc, colValue);
                            headerRun.CharacterFormat.Size = 8d;
                            headerRun.CharacterFormat.Bold = true;
                            para.Inlines.Add(headerRun);
                            cell.Blocks.Add(para);
                            csvHeader.Add(colValue);

                        }

                        // The header is comma-joined in both builders, so the .txt header uses
                        // commas while its data rows use tabs.
                        var columnHeader = String.Join(",", csvHeader);
                        sbCsv.AppendLine(columnHeader);
                        sbTab.AppendLine(columnHeader);

                    }

                    // Blank or whitespace-only lines are skipped and not counted as records.
                    while ((l = reader.ReadLine()) != null)
                    {
                        TableRow currRow = null;
                        if (!String.IsNullOrEmpty(l) && !String.IsNullOrWhiteSpace(l))
                        {
                            // "<br>" separates the fields of one record. The .csv line joins those
                            // fields back with commas, so "a,b<br>c" is written as "a,b,c".
                            var details = l.Split(new string[] { "<br>"}, StringSplitOptions.None);
                            sbCsv.AppendLine(string.Join(",", details));


                            switch (reportStyle)
                            {
                                /*
                                *  row has the settings for a row style report layout
                                */
                                case ReportStyle.Row:
                                    // Existing template rows are reused by record index, and a new
                                    // single-cell row is added once the template's rows run out.
                                    if (standardTable.Rows.Count < numRecords + 1)
                                    {
                                        currRow = new TableRow(doc);
                                        standardTable.Rows.Add(currRow);
                                        currRow.Cells.Add(new TableCell(doc));
                                    }
                                    else
                                    {
                                        currRow = standardTable.Rows[numRecords];
                                    }

                                    currRow.Cells[0].Blocks.Clear();

                                    // Keeps each record on one page.
                                    currRow.RowFormat.AllowBreakAcrossPages = false;

                                    var cellBlock = new Paragraph(doc);

                                    // The nested table has one row per header column and two
                                    // columns, so it holds up to twice as many fields as there are
                                    // columns. More fields than that overflow its rows and throw.
                                    Table nestedTable = new Table(doc, colArray.Length, 2);
                                    nestedTable.TableFormat.PreferredWidth = new TableWidth(100, TableWidthUnit.Percentage);
                                    nestedTable.Rows[0].Cells[0].CellFormat.PreferredWidth = new TableWidth(25, TableWidthUnit.Percentage);
                                    nestedTable.TableFormat.Style.TableFormat.Borders.ClearBorders();

                                    for (int i = 0; i < details.Length; i++)
                                    {
                                        // Fields fill the nested table two per row, left then
                                        // right. For example, 5 fields go to (0,0), (0,1), (1,0),
                                        // (1,1) and (2,0), and the left-column fields are bold.
                                        int r = i / 2;
                                        int c = i % 2;
                                        TableCell cell = nestedTable.Rows[r].Cells[c];
                                        cell.Blocks.Clear();
                                        cell.CellFormat.ClearFormatting();
                                        Paragraph block = new Paragraph(doc);
                                        // Splits a field on commas that are outside double quotes.
                                        // Each piece becomes its own run, and the pieces are
                                        // separated by tab characters.
                                        string[] cols = Regex.Split(details[i], @",(?=(?:[^""]*""[^""]*"")*[^""]*$)");

                                        for (int j = 0; j < cols.Length; j++)
                                        {
                                            // Surrounding quotes and spaces are stripped, and
                                            // embedded tabs become three spaces so they cannot
                                            // break the tab-separated .txt layout.
                                            string colValue = cols[j].Trim(new char[] { '"', ' ' }).Replace("\t", "   ");
                                            sbTab.Append(colValue + "\t");
                                            if (String.IsNullOrEmpty(colValue))
                                            {
                                                colValue = "";
                                            }
                                            Run runItem = new Run(doc, colValue);
                                            runItem.CharacterFormat.Size = 8d;
                                            if (c == 0)
                                            {
                                                runItem.CharacterFormat.Bold = true;
                                            }
                                            block.Inlines.Add(runItem);

                                            if (cols.Length > 1 && j + 1 < cols.Length) //tab all but the last one
                                            {
                                                block.Inlines.Add(new SpecialCharacter(doc, SpecialCharacterType.Tab));
                                            }
                                        }

                                        cell.Blocks.Add(block);
                                    }

                                    // An empty paragraph follows the nested table so that the cell
                                    // ends with a paragraph rather than a table.
                                    currRow.Cells[0].Blocks.Add(nestedTable);
                                    currRow.Cells[0].Blocks.Add(cellBlock);

                                    // Ends this record's line in the .txt output, so each record
                                    // takes exactly one line there.
                                    sbTab.AppendLine();
                                    break; //end row case
                                /*
                                *  column has the settings for a column report layout.
                                */
                                case ReportStyle.Column:

                                    // Row 0 is the header, so record n lives at row n+1. With a
                                    // template of header plus one row (Count 2), record 0 reuses
                                    // row 1 and record 1 adds a new row.
                                    if (standardTable.Rows.Count-1 < numRecords + 1) //minus one for header row. num recs is per line item.
                                    {
                                        currRow = new TableRow(doc);
                                        standardTable.Rows.Add(currRow);
                                        currRow.Cells.Add(new TableCell(doc));
                                    }
                                    else
                                    {
                                        currRow = standardTable.Rows[numRecords + 1];
                                    }

                                    currRow.RowFormat.AllowBreakAcrossPages = false;

                                    // Pads the row to one cell per header column so short records
                                    // still have full rows.
                                    if (currRow.Cells.Count <= colArray.Length) //for when there are an even number of items in one line. Default to number of cols in the header row
                                    {
                                        for (int i = currRow.Cells.Count; i < colArray.Length; i++)
                                        {
                                            currRow.Cells.Add(new TableCell(doc));
                                        }
                                    }

                                    for (int i=0; i<details.Length; i++)
                                    {
                                        TableCell cell;
                                        // A field beyond the last cell reuses the last cell. Its
                                        // blocks are cleared each time, so that cell ends up
                                        // showing only the final field.
                                        if (i >= currRow.Cells.Count)
                                        {
                                            TableCell templateCell = currRow.Cells[currRow.Cells.Count - 1];
                                            cell = templateCell;
                                        }
                                        else
                                        {
                                            cell = currRow.Cells[i];
                                        }

                                        cell.Blocks.Clear();
                                        // Every data cell takes its own entry from columnWidths;
                                        // fields past the last column take the last entry.
                                        cell.CellFormat.PreferredWidth = new TableWidth(columnWidths[Math.Min(i, columnWidths.Count - 1)], TableWidthUnit.Point);
                                        // The same double-quote-aware comma split as the row
                                        // layout. Pieces inside one cell are separated by tabs.
                                        var cols = Regex.Split(details[i], @",(?=(?:[^""]*""[^""]*"")*[^""]*$)");
                                        Paragraph paraBlock = new Paragraph(doc);

                                        for (int j=0; j < cols.Length; j++)
                                        {
                                            string colValue = (cols[j].Trim(new char[] { '"', ' ' }).Replace("\t", "   "));
                                            sbTab.Append(colValue + "\t");
                                            Run runItem = new Run(doc, colValue);
                                            runItem.CharacterFormat.Size = 8d;
                                            paraBlock.Inlines.Add(runItem);
                                            if (j+1 < cols.Length) //tab all but the last one
                                            {
                                                paraBlock.Inlines.Add(new SpecialCharacter(doc, SpecialCharacterType.Tab));
                                            }
                                        }

                                        cell.Blocks.Add(paraBlock);

                                    }

                                    sbTab.AppendLine();
                                    break; //end column case
                            }//end switch

                            // Counts only the records written and also serves as the row index for
                            // the next record.
                            numRecords++;
                        }

                    }

                    numRecInst.Content.Replace("[NumRecords]", "Total Records : "+numRecords.ToString());

                    if (reportStyle == ReportStyle.Column) //special logic for column style
                    {
                        // Removes template rows left unused after the data. For example, 10 rows
                        // and 3 records give 6 extra rows, leaving the header and 3 data rows. Row
                        // style does not trim unused rows.
                        var extraRows = (standardTable.Rows.Count) - numRecords - 1;
                        if (extraRows>0)
                        {
                            for (int i=0; i<extraRows; i++)
                            {
                                standardTable.Rows.RemoveAt(standardTable.Rows.Count - 1);

                            }

                        }

                    }

                    Stopwatch timer = new Stopwatch();
                    timer.Start();

                    // The three saves run in parallel. The .csv and .txt tasks only read their own
                    // StringBuilder and numRecords.
                    Task saveDoc = Task.Run(() => {
                        Stopwatch docTimer = new Stopwatch();
                        docTimer.Start();
                        Console.WriteLine("Starting docx save at " + DateTime.Now.ToString("hh:mm:ss.fff"));
                        doc.Save(fileToSave + ".docx");
                        Console.WriteLine("Finished docx save at " + DateTime.Now.ToString("hh:mm:ss.fff") + " Elapsed Time : " + docTimer.ElapsedMilliseconds);
                        docTimer.Stop();
                    });

                    Task savecsv = Task.Run(() => {
                        Stopwatch csvTimer = new Stopwatch();
                        csvTimer.Start();
                        Console.WriteLine("Starting csv save at " + DateTime.Now.ToString("hh:mm:ss.fff"));
                        // The [NumRecords] line added at the start is filled in here, at write
                        // time, for both text outputs.
                        File.WriteAllText(fileToSave + ".csv", sbCsv.ToString().Replace("[NumRecords]", String.Format("Total Records : {0}", numRecords)));
                        Console.WriteLine("Finished csv save at " + DateTime.Now.ToString("hh:mm:ss.fff") + " Elapsed Time : " + csvTimer.ElapsedMilliseconds);
                        csvTimer.Stop();
                    });

                    Task savetxt = Task.Run(() => {
                        Stopwatch txtTimer = new Stopwatch();
                        txtTimer.Start();
                        Console.WriteLine("Starting txt save at " + DateTime.Now.ToString("hh:mm:ss.fff"));
                        File.WriteAllText(fileToSave + ".txt", sbTab.ToString().Replace("[NumRecords]", String.Format("Total Records : {0}", numRecords)));
                        Console.WriteLine("Finished txt save at " + DateTime.Now.ToString("hh:mm:ss.fff") + " Elapsed Time : " + txtTimer.ElapsedMilliseconds);
                        txtTimer.Stop();
                    });
                    // Blocks until all three files are written. If any save throws, WaitAll throws
                    // an AggregateException, which the catch block reports.
                    Task.WaitAll(saveDoc, savecsv, savetxt);
                    Console.WriteLine("Time to complete async saves : {0}ms", timer.ElapsedMilliseconds);
                    timer.Stop();
                }
            }
            catch (Exception e)
            {
                // Any failure while reading, filling or saving ends the run here, printing the
                // error and the last input line read (null if the whole file had been read).
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                Console.WriteLine(l);
            }

        }

        /// <summary>
        /// Fills the static doc field. An existing custom template takes precedence; otherwise the
        /// template named for the style is loaded from the application's base directory.
        /// </summary>
        private static void LoadTemplate(ReportStyle rStyle, string customTemplate)
        {
            string baseFolder = AppDomain.CurrentDomain.BaseDirectory;
            // A custom path that is empty or does not exist falls back silently to the built-in
            // template for the style.
            if (!String.IsNullOrEmpty(customTemplate) && File.Exists(customTemplate))
            {
                doc = DocumentModel.Load(customTemplate);
                return;
            }

            switch (rStyle)
            {
                case ReportStyle.Row:
                    doc = DocumentModel.Load(Path.Combine(baseFolder, "rowTemplate.docx"));

                    break;
                case ReportStyle.Column:
                    doc = DocumentModel.Load(Path.Combine(baseFolder, "colTemplate.docx"));

                    break;
            }

        }
    }
}
