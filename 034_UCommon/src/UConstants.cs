using System;
using System.Data.Common;
using System.Net;
using NLog;
using UCommon.Enum;

namespace UCommon
{
    public static class UConstants
    {
        public static readonly string DATE_FORMAT_STRING = "MM/dd/yyyy HH:mm:ss.fff";
        public static readonly string DATE_FORMAT_CONTROLLER_LOG_STRING = "yyyy-MM-dd HH:mm:ss";
        public static readonly string UTC_DATE_FORMAT_STRING = "yyyy-MM-ddTHH:mm:ssZ";

        // MySQL stores time using the 24-hour clock! I.e., NO AM/PM.
        public static readonly string MYSQL_MIN_TIMESTAMP = "1970-01-01 00:00:00";
        public static readonly string MYSQL_MAX_TIMESTAMP = "2038-01-18 22:59:59";
        public static readonly string MYSQL_MIN_DATETIME = "1900-01-01 12:00:00:000";
        public static readonly string MYSQL_MAX_DATETIME = "2099-12-31 23:59:59:999";

        public static readonly string SQLSERVER_MIN_TIMESTAMP = "1753-01-01 12:00:00:000";
        public static readonly string SQLSERVER_MAX_TIMESTAMP = "9999-12-31 23:59:59:999";
        public static readonly string SQLSERVER_MIN_DATETIME = SQLSERVER_MIN_TIMESTAMP;
        public static readonly string SQLSERVER_MAX_DATETIME = SQLSERVER_MAX_TIMESTAMP;

        public static string SqlMinDateTime { get; private set; }
        public static string SqlMaxDateTime { get; private set; }

        public static readonly int TIMER_START_DELAY = 15000;
        public static readonly int DATABASE_POLL_DELAY = 50;

        public static readonly string CONTENT_TYPE_APP_JSON = "application/json";

        private static Logger Logger => LogManager.GetLogger(typeof(UConstants).FullName);

        private static Logger ConsoleLogger => LogManager.GetLogger("Console");

        public static string RemotePath { get; private set; }

        public static string LocalPath { get; private set; }

        public static string DriverPath => LocalPath + "\\Drivers";

        internal static string DBAppUsername { get; private set; }

        internal static string DBAppPassword { get; private set; }

        internal static Int32 SqlAppRole { get; private set; }

        public static string HostName { get; } = Dns.GetHostName();

        internal static string DBConnString { get; private set; }

        internal static DatabaseType DBType { get; private set; }

        internal static Int32 DBTimeout { get; private set; }

        internal static DbProviderFactory DbFactory { get; private set; }

        private static void SetAppRole(DbCommand cmd)
        {
            if (SqlAppRole != 0 && DBType == DatabaseType.SqlServer)
            {
                try
                {
                    cmd.CommandText = "EXEC sp_setapprole @rolename, @password";

                    var roleParam = cmd.CreateParameter();
                    roleParam.ParameterName = "@rolename";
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
                    var s = e.Message;
                }
            }
        }

        public static readonly int DOOR_FLAG_TREAT_ALL_ACCESS_GRANT_AS_USED = 0x00000001;
    }
}
