// Replacement for System.Data.OleDb (OleDbConnection, OleDbCommand, OleDbDataAdapter), which Mono does not implement
// (NotImplementedException, then a crash in the finalizer), on MariaDB through the MySqlConnector package. Only the
// members the callers use. The connection string may be an OLE DB or ODBC string (Provider/Driver keys are dropped);
// SQL Server's [name] quoting becomes `name`, and '?' placeholders take the parameters in order, as OLE DB does.
using System;
using System.Data;
using System.Data.Common;
using System.Text.RegularExpressions;
using MySqlConnector;

namespace OleDbMariaDB
{
    public sealed class OleDbConnection : IDisposable
    {
        internal readonly MySqlConnection Db;

        public OleDbConnection(string connectionString) { Db = new MySqlConnection(ToMySql(connectionString)); }

        public void Open() { Db.Open(); }
        public void Close() { Db.Close(); }
        public void Dispose() { Db.Dispose(); }

        // Keeps server, database, port, user and password; other keys (Provider, Driver, Option, ...) are dropped.
        internal static string ToMySql(string source)
        {
            var given = new DbConnectionStringBuilder { ConnectionString = source };
            var cs = new MySqlConnectionStringBuilder { AllowUserVariables = true, ConvertZeroDateTime = true, TreatTinyAsBoolean = false };
            foreach (string key in given.Keys)
            {
                string value = Convert.ToString(given[key]).Trim();
                switch (key.Replace(" ", "").ToLowerInvariant())
                {
                    case "datasource": case "server": case "host": case "address":
                        string[] hostPort = value.Split(',');
                        cs.Server = hostPort[0].Split('\\')[0];
                        if (hostPort.Length > 1) cs.Port = uint.Parse(hostPort[1]);
                        break;
                    case "initialcatalog": case "database": case "db": cs.Database = value; break;
                    case "userid": case "uid": case "user": cs.UserID = value; break;
                    case "password": case "pwd": cs.Password = value; break;
                    case "port": cs.Port = uint.Parse(value); break;
                }
            }
            return cs.ConnectionString;
        }
    }

    public sealed class OleDbCommand : IDisposable
    {
        static readonly Regex Bracketed = new Regex(@"\[([^\]]+)\]");
        internal readonly MySqlCommand Db = new MySqlCommand();
        OleDbConnection _connection;

        public OleDbConnection Connection
        {
            get { return _connection; }
            set { _connection = value; Db.Connection = value == null ? null : value.Db; }
        }
        public string CommandText { get; set; }
        public OleDbParameterCollection Parameters { get; }

        public OleDbCommand() { Parameters = new OleDbParameterCollection(Db); }

        internal MySqlCommand Prepared()
        {
            Db.CommandText = Bracketed.Replace(CommandText ?? "", "`$1`");
            return Db;
        }

        public int ExecuteNonQuery() { return Prepared().ExecuteNonQuery(); }
        public object ExecuteScalar() { return Prepared().ExecuteScalar(); }
        public void Dispose() { Db.Dispose(); }
    }

    /// <summary>OLE DB binds parameters by position; the names are only labels, so they are dropped here.</summary>
    public sealed class OleDbParameterCollection
    {
        readonly MySqlCommand _command;
        internal OleDbParameterCollection(MySqlCommand command) { _command = command; }

        public void AddWithValue(string parameterName, object value)
        {
            _command.Parameters.Add(new MySqlParameter { Value = value });
        }
    }

    public sealed class OleDbDataAdapter : IDisposable
    {
        readonly OleDbCommand _select;
        public OleDbDataAdapter(OleDbCommand selectCommand) { _select = selectCommand; }

        public int Fill(DataSet dataSet)
        {
            using (var da = new MySqlDataAdapter(_select.Prepared())) return da.Fill(dataSet);
        }

        public void Dispose() { }
    }
}
