// Seer base library (the maker's own, in no registry): global settings and the database connection on MariaDB.
using System;
using System.Data;
using MySqlConnector;

namespace Seer.BaseLibCS
{
    public class Credentials
    {
        public Credentials() { }
        public Credentials(string name, string password) { Name = name; Password = password; }
        public string Name { get; set; }
        public string Password { get; set; }
        public override string ToString() { return Name; }
    }

    public static class DbUtils
    {
        /// <summary>MariaDB connection; SEER_DB (a connection string) overrides the default.</summary>
        public static string ConnectionString =
            Environment.GetEnvironmentVariable("SEER_DB") ?? "Server=127.0.0.1;Database=IS2000;Uid=is2000;Pwd=is2000;";

        public static MySqlConnection Open()
        {
            // Each call opens a new connection, which the caller must dispose.
            var cn = new MySqlConnection(ConnectionString);
            cn.Open();
            return cn;
        }

        public static bool libDbConnected()
        {
            // Opens a connection and closes it at once; any failure, such as a bad connection
            // string or an unreachable server, gives false.
            try { using (Open()) return true; }
            catch (Exception) { return false; }
        }

        public static void SetSettingGlobal(string section, string key, string value)
        {
            // REPLACE INTO overwrites a row only when the table's unique key matches; the values
            // are passed as parameters.
            using (var cn = Open())
            using (var cmd = new MySqlCommand("REPLACE INTO GlobalSettings (Section, K, V) VALUES (@s, @k, @v)", cn))
            {
                cmd.Parameters.AddWithValue("@s", section);
                cmd.Parameters.AddWithValue("@k", key);
                cmd.Parameters.AddWithValue("@v", value);
                cmd.ExecuteNonQuery();
            }
        }
    }

    public static class ConfigUtils
    {
        /// <summary>
        /// Fixed user name of the system account, also used by the security manager.
        /// </summary>
        public const string SYSTEM_USERNAME = "___$System$___";

        public static string GetSettingGlobal(string section, string key, string defaultValue)
        {
            using (var cn = DbUtils.Open())
            using (var cmd = new MySqlCommand("SELECT V FROM GlobalSettings WHERE Section = @s AND K = @k", cn))
            {
                cmd.Parameters.AddWithValue("@s", section);
                cmd.Parameters.AddWithValue("@k", key);
                var v = cmd.ExecuteScalar();
                // A missing row (ExecuteScalar returns null) and a NULL value both give
                // defaultValue.
                return v == null || v is DBNull ? defaultValue : v.ToString();
            }
        }

        public static Credentials GetSystemCredentials()
        {
            // The password is whatever is stored in System/Password, or an empty string when that
            // setting is unset.
            return new Credentials(SYSTEM_USERNAME, XnetData.GetStoredEncodedPassword(""));
        }
    }

    public static class XnetData
    {
        /// <summary>The system user's encoded password, kept in the setting System/Password.</summary>
        public static string GetStoredEncodedPassword(string defaultValue)
        {
            return ConfigUtils.GetSettingGlobal("System", "Password", defaultValue);
        }
    }

    public static class CDbFarm
    {
        /// <summary>This server is the master unless the setting Farm/IsMaster says False.</summary>
        public static bool IsMaster
        {
            // A missing setting gives True. bool.Parse accepts only "True" or "False" in any case
            // and throws FormatException on any other stored value.
            get { return bool.Parse(ConfigUtils.GetSettingGlobal("Farm", "IsMaster", "True")); }
        }
    }

    public class TokenNotFoundException : Exception
    {
        /// <summary>
        /// The message and the TokenId property both carry the id that was not found.
        /// </summary>
        public TokenNotFoundException(Guid tokenId) : base(string.Format("Token {0} not found", tokenId)) { TokenId = tokenId; }
        public Guid TokenId { get; private set; }
    }

    public static class SqlUtils
    {
        public static string SqlEnquote(string s)
        {
            // Doubles each single quote and wraps the result: O'Brien becomes 'O''Brien', and null
            // becomes ''.
            return "'" + (s ?? string.Empty).Replace("'", "''") + "'";
        }

        public static string GenerateStringList(string[] items, bool enquote, string separator)
        {
            // For example {"a","b"} with enquote true and separator "," gives 'a','b'.
            return string.Join(separator, Array.ConvertAll(items, s => enquote ? SqlEnquote(s) : s));
        }
    }

    public class StringGenerator<T>
    {
        private readonly System.Collections.Generic.IEnumerable<T> m_items;
        public StringGenerator(System.Collections.Generic.IEnumerable<T> items) { m_items = items; }
        /// <summary>
        /// Joins the items' ToString forms: {1,2,3} with ';' gives "1;2;3".
        /// </summary>
        public string GenerateList(char separator) { return string.Join(separator.ToString(), m_items); }
    }

    /// <summary>A value handed out for a scope; disposing it disposes a disposable value.</summary>
    public class AmbientValue<T> : IDisposable
    {
        public AmbientValue(T value) { Value = value; }
        public T Value { get; private set; }
        public void Dispose()
        {
            var d = Value as IDisposable;
            // Only a value that implements IDisposable is disposed; any other value is left as it
            // is.
            if (d != null) d.Dispose();
        }
    }
}
