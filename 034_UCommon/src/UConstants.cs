/*
 * Holds process-wide constants and the database settings every driver shares. The static
 * constructor runs once, before first use of any member, after the static field initializers. It
 * reads the OS section through LibFunctions, reveals stored passwords with KEYWORD, picks an
 * ADO.NET provider factory, rewrites the stored connection string into the form that provider
 * accepts, and sets the matching date limits. If any read or parse throws, the error is logged;
 * values set before it stay, and the rest keep their defaults (null or 0). SetAppRole uses the
 * role settings loaded here.
 */
using System;
using System.Data.Common;
using System.Linq;
using System.Net;
using NLog;
using UCommon.Enum;

namespace UCommon
{
    public static class UConstants
    {
        /// <summary>
        /// Month-first date and time with milliseconds.
        /// </summary>
        public static readonly string DATE_FORMAT_STRING = "MM/dd/yyyy HH:mm:ss.fff";
        public static readonly string DATE_FORMAT_CONTROLLER_LOG_STRING = "yyyy-MM-dd HH:mm:ss";
        /// <summary>
        /// T and Z are not format specifiers and are copied literally, so the value must already be
        /// UTC before formatting.
        /// </summary>
        public static readonly string UTC_DATE_FORMAT_STRING = "yyyy-MM-ddTHH:mm:ssZ";

        // MySQL stores time using the 24-hour clock! I.e., NO AM/PM.
        public static readonly string MYSQL_MIN_TIMESTAMP = "1970-01-01 00:00:00";
        public static readonly string MYSQL_MAX_TIMESTAMP = "2038-01-18 22:59:59";
        /// <summary>
        /// The DATETIME pair is what the MariaDB branch copies into SqlMinDateTime and
        /// SqlMaxDateTime; the TIMESTAMP pair bounds MySQL's TIMESTAMP type.
        /// </summary>
        public static readonly string MYSQL_MIN_DATETIME = "1900-01-01 12:00:00.000";
        public static readonly string MYSQL_MAX_DATETIME = "2099-12-31 23:59:59.999";

        /// <summary>
        /// These SQL Server strings put a colon before the milliseconds, unlike the period in the
        /// MySQL strings.
        /// </summary>
        public static readonly string SQLSERVER_MIN_TIMESTAMP = "1753-01-01 12:00:00:000";
        public static readonly string SQLSERVER_MAX_TIMESTAMP = "9999-12-31 23:59:59:999";
        /// <summary>
        /// Static initializers run in textual order, so these aliases see the values above; moving
        /// them earlier would copy null.
        /// </summary>
        public static readonly string SQLSERVER_MIN_DATETIME = SQLSERVER_MIN_TIMESTAMP;
        public static readonly string SQLSERVER_MAX_DATETIME = SQLSERVER_MAX_TIMESTAMP;

        /// <summary>
        /// Key of the hidden passwords (database passwords in the registry, "~~~" device passwords).
        /// </summary>
        public static readonly string KEYWORD = "KEY_PLACEHOLDER";

        /// <summary>
        /// Loads the database and folder settings that IS2000_Library keeps in the registry (OS
        /// section), built the way the driver host builds them, so every driver that copies them
        /// reaches the database and its folders.
        /// </summary>
        static UConstants()
        {
            // One try covers every read, so the first failure skips all the settings after it.
            try
            {
                var lib = new IS2000_Library.LibFunctions();
                // init is called before any ReadSys1 read.
                lib.init();
                LocalPath = lib.ReadSys1("OS", "LocalPath");
                RemotePath = lib.ReadSys1("OS", "RemotePath");
                // Kept in its stored form until the connection string is built at the end.
                var password = lib.ReadSys1("OS", "Database_Passwordn");
                var appPassword = lib.ReadSys1("OS", "Database_AppPassword");
                DBAppUsername = lib.ReadSys1("OS", "Database_AppName");
                // Passed by ref, so xKeyShow may change appPassword; the revealed value is what
                // SetAppRole sends.
                DBAppPassword = lib.xKeyShow(ref appPassword, KEYWORD);
                // A missing or non-numeric value gives 0, which turns the application role off in
                // SetAppRole and selects pooling below.
                SqlAppRole = int.TryParse(lib.ReadSys1("OS", "SQL_AppRole"), out var role) ? role : 0;
                DBTimeout = int.TryParse(lib.ReadSys1("OS", "Database_Timeout"), out var timeout) ? timeout : 0;
                // int.Parse throws on a missing or non-numeric value, leaving DbFactory,
                // DBConnString and the date limits unset.
                DBType = (DatabaseType)int.Parse(lib.ReadSys1("OS", "SQL_Server"));

                // The stored string starts with the ODBC/OLE DB provider, which ADO.NET does not take.
                var parts = lib.ReadSys1("OS", "Cxn_Access_Control").Split(';').Skip(1).Where(x => x.Length > 0).ToList();
                // Example: a stored "Prov=P;Server=s;DB=d;Option=x;" becomes Server=s and DB=d and
                // Option=x after the provider and empty pieces are dropped, then
                // Server=s;Database=d plus the two options added here.
                if (DBType == DatabaseType.MariaDB)
                {
                    DbFactory = MySqlConnector.MySqlConnectorFactory.Instance;
                    // Drops Option= and renames DB= to Database=, the keyword MySqlConnector
                    // takes.
                    parts = parts.Where(x => !x.StartsWith("Option=")).Select(x => x.StartsWith("DB=") ? "Database=" + x.Substring(3) : x).ToList();
                    // ConvertZeroDateTime returns zero dates as DateTime.MinValue instead of
                    // failing, and Allow User Variables lets SQL use @variables that are not
                    // command parameters.
                    parts.Add("ConvertZeroDateTime=true");
                    parts.Add("Allow User Variables=True");
                    SqlMinDateTime = MYSQL_MIN_DATETIME;
                    SqlMaxDateTime = MYSQL_MAX_DATETIME;
                }
                else if (DBType == DatabaseType.SqlServer)
                {
                    DbFactory = System.Data.SqlClient.SqlClientFactory.Instance;
                    // OLE DB Services only means something to OLE DB; SqlClient rejects unknown
                    // keywords.
                    parts.RemoveAll(x => x.StartsWith("OLE DB Services"));
                    // A role set by sp_setapprole stays on the session, so pooling is turned off
                    // whenever a role is configured.
                    parts.Add(SqlAppRole != 0 ? "Pooling=false" : "Pooling=true");
                    SqlMinDateTime = SQLSERVER_MIN_DATETIME;
                    SqlMaxDateTime = SQLSERVER_MAX_DATETIME;
                }
                // Any DBType other than the two above leaves DbFactory and the date limits null
                // but still builds this string.
                DBConnString = string.Join(";", parts);
                // Credentials are appended for every non-SQL Server type, and for SQL Server only
                // when Database_Auth is "0"; otherwise the connection relies on whatever the
                // string already holds.
                if (DBType != DatabaseType.SqlServer || lib.ReadSys1("OS", "Database_Auth") == "0")
                    DBConnString += $";UID={lib.ReadSys1("OS", "Database_UserName")};PWD={lib.xKeyShow(ref password, KEYWORD)}";
            }
            catch (Exception e)
            {
                Logger.Error(e);
            }
        }

        /// <summary>
        /// Set only by the MariaDB or SQL Server branch; null for other types or after a failure.
        /// </summary>
        public static string SqlMinDateTime { get; private set; }
        public static string SqlMaxDateTime { get; private set; }

        public static readonly int TIMER_START_DELAY = 15000;
        public static readonly int DATABASE_POLL_DELAY = 50;

        public static readonly string CONTENT_TYPE_APP_JSON = "application/json";

        private static Logger Logger => LogManager.GetLogger(typeof(UConstants).FullName);

        private static Logger ConsoleLogger => LogManager.GetLogger("Console");

        public static string RemotePath { get; private set; }

        public static string LocalPath { get; private set; }

        /// <summary>
        /// Appends a backslash path, so if LocalPath is null this yields just "\Drivers".
        /// </summary>
        public static string DriverPath => LocalPath + "\\Drivers";

        internal static string DBAppUsername { get; private set; }

        internal static string DBAppPassword { get; private set; }

        internal static Int32 SqlAppRole { get; private set; }

        /// <summary>
        /// Resolved once, when the type is initialized.
        /// </summary>
        public static string HostName { get; } = Dns.GetHostName();

        internal static string DBConnString { get; private set; }

        internal static DatabaseType DBType { get; private set; }

        internal static Int32 DBTimeout { get; private set; }

        internal static DbProviderFactory DbFactory { get; private set; }

        /// <summary>
        /// Does nothing unless a role is configured and the database is SQL Server; otherwise it
        /// replaces the command's text and adds two parameters, so callers should pass a fresh
        /// command on an open connection before other work. Errors are logged and rethrown.
        /// </summary>
        private static void SetAppRole(DbCommand cmd)
        {
            if (SqlAppRole != 0 && DBType == DatabaseType.SqlServer)
            {
                try
                {
                    cmd.CommandText = "EXEC sp_setapprole @rolename, @password";

                    var roleParam = cmd.CreateParameter();
                    roleParam.ParameterName = "@rolename";
                    // ADO.NET parameters need DBNull rather than null for a missing value.
                    roleParam.Value = (object)DBAppUsername ?? DBNull.Value;
                    cmd.Parameters.Add(roleParam);

                    var passwordParam = cmd.CreateParameter();
                    passwordParam.ParameterName = "@password";
                    passwordParam.Value = (object)DBAppPassword ?? DBNull.Value;
                    cmd.Parameters.Add(passwordParam);

                    cmd.ExecuteNonQuery();
                }
                catch (Exception e)
                {
                    Logger.Error(e, "Unable to set the application role.");
                    throw;
                }
            }
        }

        /// <summary>
        /// A bit mask: test it with a bitwise AND against a door's flags.
        /// </summary>
        public static readonly int DOOR_FLAG_TREAT_ALL_ACCESS_GRANT_AS_USED = 0x00000001;
        public static readonly string RemoteRootFolder = "Data";
        public static readonly string RemoteDriversFolder = "Drivers";
        public static readonly string EVT_HARDWARESERVER_DRIVER_START = "HS001";
    }
}
