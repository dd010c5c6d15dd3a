/*
 * Builds a tabular report from a SQL query and writes it as .docx, .pdf, .csv and .txt files based
 * on a Word template, while a timer writes progress to a .prg file. Main reads connection settings
 * through LibFunctions.ReadSys1, picks a MySqlConnector or OleDb provider factory, builds the
 * connection string and starts the timer before it calls GenerateDocument. GenerateDocument fills
 * the template's first table with one header cell per requested field and one row per record, and
 * builds the CSV and tab-separated text at the same time. The static RowCount and ProcessedRows
 * are shared between the report thread and PercentUpdater, which reschedules itself every two
 * seconds until the two are equal.
 */
namespace ReportManager2
{
    using GemBox.Document;
    using GemBox.Document.Tables;
    using IS2000_Library;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.Common;
    using System.Data.OleDb;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Text;
    using System.Threading;
    using UCommon.Enum;

    internal class ReportManager2
    {
        /// <summary>
        /// Set only by the MariaDB and SqlServer cases in Main; any other SQL_Server value leaves
        /// it null, and GenerateDocument then fails at CreateConnection and prints the error.
        /// </summary>
        protected static DbProviderFactory DbFactory = null;
        protected static string DBConnString { get; set; } = string.Empty;
        protected static string AccessControlDB { get; set; } = string.Empty;
        protected static string DBUserName { get; set; } = string.Empty;
        protected static string DBPassword { get; set; } = string.Empty;
        protected static int SqlServer { get; set; } = 0;

        /// <summary>
        /// Output base path without extension, set in Main; every output file and the .prg progress
        /// file add their own extension to it.
        /// </summary>
        private static string AbsolutePath { get; set; } = string.Empty;

        protected static LibFunctions _functions;

        /// <summary>
        /// Starts at -1, so it can't equal ProcessedRows (0) on the timer's first tick, before the
        /// COUNT(*) result has been read.
        /// </summary>
        protected static long RowCount { get; set; } = -1;
        protected static int ProcessedRows { get; set; } = 0;
        protected static Timer _percentTimer;
        protected static TimerCallback _percentTimerCallback;

        private static void Main(string[] args)
        {
            Stopwatch sw = new Stopwatch();
            sw.Start();
            try
            {
                ComponentInfo.SetLicense("LICENSE-KEY-PLACEHOLDER");
                _percentTimerCallback = new TimerCallback(PercentUpdater);
                _functions = new LibFunctions();
                _functions.init();

                // Arguments in order: comma-separated field list, query, title, output folder
                // (optional, empty by default) and base file name (optional, "test" by default);
                // fewer than three arguments throws and the catch prints the error.
                string Fields = args[0];
                string tSQL = args[1];
                string Title = args[2];
                string Filename = args.Length < 4 ? string.Empty : args[3];
                string databaseName = args.Length < 5 ? "test" : args[4];

                AccessControlDB = _functions.ReadSys1("OS", "Cxn_Access_Control");
                DBUserName = _functions.ReadSys1("OS", "Database_UserName");
                string DBPassowrd = _functions.ReadSys1("OS", "Database_Passwordn");
                // The stored value is passed through xKeyShow with a key before it is used as the
                // password.
                DBPassword = _functions.xKeyShow(ref DBPassowrd, "KEY_PLACEHOLDER");
                SqlServer = int.Parse(_functions.ReadSys1("OS", "SQL_Server"));

                // With an empty folder argument this is just the base name, so the files go to the
                // working directory.
                AbsolutePath = Path.Combine(Filename, databaseName);

                // We can alter Database Type if necessary in the OS.INI
                switch ((DatabaseType)SqlServer)
                {
                    case DatabaseType.MariaDB:
                        DbFactory = MySqlConnector.MySqlConnectorFactory.Instance;
                        // Entries are rewritten by position: for A;B;C;D;E;F, removing index 0
                        // gives B;C;D;E;F, then removing index 3 drops E, and every "DB" inside C
                        // becomes "Database", giving B;C';D;F.
                        List<string> ConnectList = new List<string>(AccessControlDB.Split(new char[] { ';' }));
                        ConnectList.RemoveAt(0); // Remove DataSource - MySql uses Server=;
                        ConnectList.RemoveAt(3); // Remove CharSet, MySql does not accept it.
                        ConnectList[1] = ConnectList[1].Replace("DB", "Database");
                        AccessControlDB = string.Join(";", ConnectList);
                        break;
                    case DatabaseType.SqlServer:
                        DbFactory = OleDbFactory.Instance;
                        break;
                }
                // User name and password are appended as UID and PWD to whichever connection
                // string the switch left in AccessControlDB.
                DBConnString = string.Format("{0};UID={1};PWD={2}", AccessControlDB, DBUserName, DBPassword);

                ReportManager2 Report = new ReportManager2();
                // Due time 0 with an infinite period fires PercentUpdater once straight away; the
                // callback then schedules each further tick itself.
                _percentTimer = new Timer(_percentTimerCallback, null, 0, Timeout.Infinite);
                Report.GenerateDocument(Fields, tSQL, Title, Filename, databaseName);
            }
            catch (Exception Err)
            {
                // Errors are only printed, so the elapsed time below is reported whether the run
                // succeeded or not.
                Console.WriteLine(Err.Message);
                Console.WriteLine(Err.StackTrace);
            }
            sw.Stop();
            Console.WriteLine("Time to Run : " + sw.ElapsedMilliseconds.ToString() + "ms");
        }

        private void GenerateDocument(string fields, string tsql, string title, string filePath, string filename)
        {
            try
            {
                StringBuilder csv = new StringBuilder();
                StringBuilder txt = new StringBuilder();

                Stopwatch sw = new Stopwatch();
                sw.Start();

                // Loaded by relative path, so template.docx must be in the working directory.
                DocumentModel document = DocumentModel.Load("template.docx");

                IEnumerable<Section> sections = document.Sections.Where(x => x.HeadersFooters.Count > 0);

                // Each marker must lie inside a single Run, because the search matches a Run's own
                // text, and only the first match is replaced.
                IEnumerable<Run> Placeholders = document.GetChildElements(true).OfType<Run>();
                Run ReportName = Placeholders.FirstOrDefault(x => x.Content.ToString().Contains("[ReportName]"));
                Run ReportDate = Placeholders.FirstOrDefault(x => x.Content.ToString().Contains("[ReportDate]"));
                Run NumRecords = Placeholders.FirstOrDefault(x => x.Content.ToString().Contains("[NumRecords]"));

                // Process Database Data
                IEnumerable<Table> tables = document.GetChildElements(true).OfType<Table>();
                // The first table in the template holds the results, and its row 0 is the header
                // row.
                Table ResultSet = tables != null ? tables.First() : null;
                TableRow HeaderRow = ResultSet.Rows[0];
                if (ReportName != null) { ReportName.Content.Replace("[ReportName]", title); }
                // Empty entries are dropped; display text is trimmed with underscores turned into
                // spaces, while the column lookup below uses each entry as given, so entries must
                // match result column names exactly.
                string[] Headers = fields.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                List<string> Row = new List<string>();
                TableCell cellTemplate = HeaderRow.Cells[0];
                for (int Headeri = 0; Headeri < Headers.Length; Headeri++)
                {
                    // Add new TableCell For each new column.
                    if (ResultSet.Columns.Count < Headeri + 1)
                    {
                        // Cloning the template's first header cell keeps its formatting for
                        // columns the template lacks.
                        TableCell c = cellTemplate.Clone(true);
                        HeaderRow.Cells.Add(c);
                    }
                    string Header = Headers[Headeri].Trim().Replace('_', ' ');

                    HeaderRow.Cells[Headeri].Blocks[0].Content.LoadText(Header);
                    Row.Add(Header);
                }

                // Values are written with ToString and no quoting, so the CSV keeps the header's
                // field order.
                csv.AppendLine(string.Join(",", Row));
                txt.AppendLine(string.Join("\t", Row));

                ReportDate.Content.Replace("[ReportDate]", "Report Date : " + DateTime.Now.ToString());

                Console.WriteLine("Building Headers took " + sw.ElapsedMilliseconds.ToString() + "ms");
                sw.Restart();

                // Query
                using (DbConnection Cxn = DbFactory.CreateConnection())
                {
                    using (DbCommand SqlStmt = DbFactory.CreateCommand())
                    {
                        using (DbDataAdapter Adapter = DbFactory.CreateDataAdapter())
                        {
                            Cxn.ConnectionString = DBConnString;
                            Adapter.SelectCommand = SqlStmt;
                            SqlStmt.Connection = Cxn;
                            // Produces two result sets: for tsql "SELECT x FROM t" it is "SELECT
                            // COUNT(*) FROM (SELECT x FROM t) as a;SELECT x FROM t;", so the total
                            // is known before any record is processed.
                            string Query = "SELECT COUNT(*) FROM (" + tsql + ") as a;" + tsql + ";";

                            SqlStmt.CommandText = Query;
                            // Seconds allowed for each command execution before the provider gives
                            // up.
                            SqlStmt.CommandTimeout = 20;
                            Cxn.Open();
                            Console.WriteLine("Opening connection " + sw.ElapsedMilliseconds.ToString() + "ms");
                            sw.Restart();

                            DataTable dataTable = new DataTable();
                            Adapter.Fill(dataTable);

                            DbDataReader Results = SqlStmt.ExecuteReader();

                            // Actual Result Count
                            Results.Read();
                            // The count is unboxed directly as long and published for the timer
                            // before NextResult moves to the records.
                            RowCount = (long)Results[0];
                            Results.NextResult();
                            while (Results.Read())
                            {
                                // Need to add a Row
                                TableRow Rec = null;
                                // Record n goes to table row n+1: with a header plus one template
                                // row (Count 2), record 0 reuses Rows[1], and record 1 sees 1 < 2
                                // and appends a new row.
                                if (ResultSet.Rows.Count - 1 < ProcessedRows + 1)
                                {
                                    Rec = new TableRow(document);
                                    ResultSet.Rows.Add(Rec);
                                } 
                                else
                                {
                                    Rec = ResultSet.Rows[ProcessedRows + 1];
                                }

                                for (int Headeri = 0; Headeri < Headers.Length; Headeri++)
                                {
                                    TableCell cell = null;

                                    // Add new TableCell For each new column.
                                    if (Rec.Cells.Count < Headeri + 1)
                                    {
                                        cell = new TableCell(document);
                                        Rec.Cells.Add(cell);
                                    }
                                    else
                                    {
                                        cell = Rec.Cells[Headeri];
                                    }
                                    // Columns are read by name, so their order in the query
                                    // doesn't matter; a reused cell keeps its existing blocks and
                                    // gets this paragraph after them.
                                    object Result = Results[Headers[Headeri]];
                                    Paragraph p = new Paragraph(document, Result.ToString());
                                    // The last field ends the CSV and text line; every other field
                                    // is followed by a comma or tab.
                                    if (Headeri == Headers.Length - 1)
                                    {
                                        csv.AppendLine(Result.ToString());
                                        txt.AppendLine(Result.ToString());
                                    } 
                                    else
                                    {
                                        csv.Append(Result.ToString() + ",");
                                        txt.Append(Result.ToString() + "\t");
                                    }
                                    // add paragraph to Cell 
                                    cell.Blocks.Add(p);
                                }

                                // Read by PercentUpdater on the timer thread to compute progress.
                                ProcessedRows++;
                            }
                        }
                    }
                }
                Console.WriteLine("Processing DB Results took " + sw.ElapsedMilliseconds.ToString() + "ms");
                sw.Restart();

                // Uses the COUNT(*) total rather than ProcessedRows.
                NumRecords.Content.Replace("[NumRecords]", "Total Records : " + RowCount.ToString());

                // GemBox picks the output format from the extension, so the same model is saved as
                // Word and then as PDF.
                document.Save(AbsolutePath + ".docx");
                Console.WriteLine("Save .docx took " + sw.ElapsedMilliseconds.ToString() + "ms");
                sw.Restart();
                document.Save(AbsolutePath + ".pdf");
                Console.WriteLine("Save .pdf took " + sw.ElapsedMilliseconds.ToString() + "ms");
                sw.Restart();
                File.WriteAllText(AbsolutePath + ".csv", csv.ToString());
                Console.WriteLine("Save .csv took " + sw.ElapsedMilliseconds.ToString() + "ms");
                sw.Restart();
                File.WriteAllText(AbsolutePath + ".txt", txt.ToString());
                Console.WriteLine("Save .txt took " + sw.ElapsedMilliseconds.ToString() + "ms");
                sw.Stop();
                // The progress file is removed only after all four outputs have been written; on
                // failure it stays.
                if (File.Exists(AbsolutePath + ".prg"))
                {
                    File.Delete(AbsolutePath + ".prg");
                }
            }
            catch (Exception Err)
            {
                Console.WriteLine(AbsolutePath + ".docx");
                Console.WriteLine(Err.Message);
                Console.WriteLine(Err.StackTrace);
            }
        }

        protected static void PercentUpdater(object placeholder)
        {
            bool restartTimer = true;
            try
            {
                float Percent = 0;
                // Guarding on a positive count avoids dividing by zero or by the initial -1; for
                // example, 50 of 200 rows gives 25.
                if (RowCount > 0)
                    Percent = (float)ProcessedRows / RowCount * 100.00F;

                // Equality ends the updates; an empty result (0 and 0) stops on the first tick
                // after the count has been read.
                if (RowCount == ProcessedRows)
                {
                    restartTimer = false;
                    Percent = 99.99f;
                }

                // The value is written with the "P" format string, overwriting the file on every
                // tick.
                File.WriteAllText(AbsolutePath + ".prg", Percent.ToString("P"));
                Console.WriteLine(string.Format("Percent Complete: {0} - RowCount:{1} - ProcessedRows:{2}", Percent, RowCount, ProcessedRows));
            }
            catch (Exception err)
            {
                Console.WriteLine(err.Message);
            }
            finally
            {
                if (restartTimer)
                {
                    // Runs in finally so the timer keeps ticking every 2000 ms even when writing
                    // the file fails, until the counts match.
                    _percentTimer.Change(2000, -1);
                }
            }
        }
    }
}
