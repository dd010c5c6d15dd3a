// Replacement for the ADODB COM library (ActiveX Data Objects) on MariaDB, through the MySqlConnector package: the
// Connection, Recordset, Fields/Field, Command, Stream members and the enums that the callers use. A Recordset reads
// all its rows at Open (a client-side cursor); Update() writes an added or changed row back with INSERT or UPDATE.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using MySqlConnector;

namespace ADODB
{
    public enum CursorTypeEnum { adOpenUnspecified = -1, adOpenForwardOnly = 0, adOpenKeyset = 1, adOpenDynamic = 2, adOpenStatic = 3 }
    public enum LockTypeEnum { adLockUnspecified = -1, adLockReadOnly = 1, adLockPessimistic = 2, adLockOptimistic = 3, adLockBatchOptimistic = 4 }
    public enum CursorLocationEnum { adUseServer = 2, adUseClient = 3, adUseClientBatch = 3 }
    public enum ConnectOptionEnum { adConnectUnspecified = -1, adAsyncConnect = 16 }
    public enum StreamTypeEnum { adTypeBinary = 1, adTypeText = 2 }
    public enum SaveOptionsEnum { adSaveCreateNotExist = 1, adSaveCreateOverWrite = 2 }
    public enum DataTypeEnum { adEmpty = 0, adDouble = 5, adVarChar = 200 }
    public enum ParameterDirectionEnum { adParamInput = 1 }
    public enum ObjectStateEnum { adStateClosed = 0, adStateOpen = 1 }
    public enum EditModeEnum { adEditNone = 0, adEditInProgress = 1, adEditAdd = 2 }

    [ComVisible(true), ProgId("ADODB.Connection")]
    public class Connection
    {
        internal MySqlConnection Db;

        // ConnectionString is an OLE DB or ODBC style string; a user or password given here wins over the string's.
        public void Open(string ConnectionString = "", string UserID = "", string Password = "", ConnectOptionEnum Options = ConnectOptionEnum.adConnectUnspecified)
        {
            Db = new MySqlConnection(ToMySql(ConnectionString, UserID, Password));
            Db.Open();
        }

        // Keeps the server, database, port, user and password of the given string; Provider, Driver, Trusted_Connection,
        // Persist Security Info and other keys are dropped.
        internal static string ToMySql(string source, string user, string password)
        {
            var given = new DbConnectionStringBuilder { ConnectionString = source };
            var cs = new MySqlConnectionStringBuilder
            {
                AllowUserVariables = true, ConvertZeroDateTime = true, TreatTinyAsBoolean = false, GuidFormat = MySqlGuidFormat.None
            };
            foreach (string key in given.Keys)
            {
                string value = Convert.ToString(given[key]).Trim();
                switch (key.Replace(" ", "").ToLowerInvariant())
                {
                    case "datasource": case "server": case "host": case "address": case "addr": case "networkaddress":
                        string[] hostPort = value.Split(',');              // SQL Server's "host,port" and "host\instance"
                        cs.Server = hostPort[0].Split('\\')[0];
                        if (hostPort.Length > 1) cs.Port = uint.Parse(hostPort[1]);
                        break;
                    case "initialcatalog": case "database": case "db": cs.Database = value; break;
                    case "userid": case "uid": case "user": case "username": cs.UserID = value; break;
                    case "password": case "pwd": cs.Password = value; break;
                    case "port": cs.Port = uint.Parse(value); break;
                }
            }
            if (!string.IsNullOrEmpty(user)) cs.UserID = user;
            if (!string.IsNullOrEmpty(password)) cs.Password = password;
            return cs.ConnectionString;
        }

        // A statement that returns rows gives an open Recordset, any other a closed one.
        public Recordset Execute(string CommandText)
        {
            var rs = new Recordset { ActiveConnection = this };
            rs.Load(CommandText, null);
            return rs;
        }

        // Waits for a statement that another thread runs on the connection (a service's stop closes it beside its main loop).
        public void Close()
        {
            if (Db == null || Db.State != ConnectionState.Open) throw Error(3704, "Operation is not allowed when the object is closed.");
            lock (Db) Db.Close();
        }

        // ADO's errors are HRESULTs of facility 0x0A, which VB's Err.Number gives as the plain number (3704 and so on).
        internal static COMException Error(int number, string message) => new COMException(message, unchecked((int)0x800A0000) | number);
    }

    [ComVisible(true), ProgId("ADODB.Recordset")]
    public class Recordset
    {
        internal class Row { public object[] Values, Original; public bool[] Changed; public bool Added; }

        string[] names, baseNames;
        Type[] types;
        bool[] keys;
        string table;
        int autoIncrement, pos;
        List<Row> rows;

        public Recordset() { Fields = new Fields(this); }

        public Connection ActiveConnection { get; set; }
        /// <summary>
        /// CursorType and LockType are only kept here. Every Open reads all rows into memory, and
        /// AddNew and Update work even on an adLockReadOnly recordset, whereas ADO refuses them on
        /// a read-only lock.
        /// </summary>
        public CursorTypeEnum CursorType { get; set; } = CursorTypeEnum.adOpenForwardOnly;
        public LockTypeEnum LockType { get; set; } = LockTypeEnum.adLockReadOnly;
        public CursorLocationEnum CursorLocation { get; set; } = CursorLocationEnum.adUseServer;
        public Fields Fields { get; }

        // rs("col") and rs!col
        public Field this[object Index] => Fields[Index];

        // Source is SQL text, a table name, or a Command whose ? marks take its parameters in order.
        public void Open(object Source = null, object ActiveConnection = null, CursorTypeEnum CursorType = CursorTypeEnum.adOpenUnspecified,
            LockTypeEnum LockType = LockTypeEnum.adLockUnspecified, int Options = -1)
        {
            if (rows != null) throw Connection.Error(3705, "Operation is not allowed when the object is open.");
            if (ActiveConnection is Connection connection) this.ActiveConnection = connection;
            if (CursorType != CursorTypeEnum.adOpenUnspecified) this.CursorType = CursorType;
            if (LockType != LockTypeEnum.adLockUnspecified) this.LockType = LockType;
            var command = Source as Command;
            if (command != null && this.ActiveConnection == null) this.ActiveConnection = command.ActiveConnection;
            string sql = (command != null ? command.CommandText : Convert.ToString(Source)).Trim();
            if (!sql.Any(char.IsWhiteSpace)) sql = "SELECT * FROM " + sql;
            Load(sql, command?.Parameters.List);
        }

        internal void Load(string sql, List<Parameter> parameters)
        {
            var cmd = new MySqlCommand(sql, Db);
            foreach (Parameter p in parameters ?? new List<Parameter>()) cmd.Parameters.Add(new MySqlParameter { Value = p.Value });
            lock (cmd.Connection)
                using (var reader = cmd.ExecuteReader())
                {
                    int n = reader.FieldCount;
                    if (n == 0) return;
                    DataTable schema = reader.GetSchemaTable();
                    names = new string[n]; baseNames = new string[n]; types = new Type[n]; keys = new bool[n];
                    table = null; autoIncrement = -1;
                    for (int i = 0; i < n; i++)
                    {
                        DataRow c = schema.Rows[i];
                        names[i] = reader.GetName(i);
                        types[i] = reader.GetFieldType(i);
                        baseNames[i] = c["BaseColumnName"] as string ?? names[i];
                        keys[i] = c["IsKey"] as bool? == true;
                        if (c["IsAutoIncrement"] as bool? == true) autoIncrement = i;
                        if (string.IsNullOrEmpty(table)) table = c["BaseTableName"] as string;
                    }
                    rows = new List<Row>();
                    while (reader.Read())
                    {
                        var values = new object[n];
                        reader.GetValues(values);
                        rows.Add(new Row { Values = values, Original = (object[])values.Clone(), Changed = new bool[n] });
                    }
                }
            pos = 0;
        }

        MySqlConnection Db => ActiveConnection?.Db?.State == ConnectionState.Open ? ActiveConnection.Db
            : throw Connection.Error(3709, "The connection cannot be used to perform this operation. It is either closed or invalid in this context.");

        List<Row> Rows => rows ?? throw Connection.Error(3704, "Operation is not allowed when the object is closed.");

        internal Row Current => EOF
            ? throw Connection.Error(3021, "Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
            : rows[pos];

        public bool EOF => pos >= Rows.Count;
        /// <summary>
        /// This is always the number of rows read, even for a forward-only cursor, where ADO gives
        /// -1.
        /// </summary>
        public int RecordCount => Rows.Count;
        public ObjectStateEnum State => rows == null ? ObjectStateEnum.adStateClosed : ObjectStateEnum.adStateOpen;
        public EditModeEnum EditMode => EOF ? EditModeEnum.adEditNone : rows[pos].Added ? EditModeEnum.adEditAdd
            : rows[pos].Changed.Contains(true) ? EditModeEnum.adEditInProgress : EditModeEnum.adEditNone;
        /// <summary>
        /// On an open empty recordset this just stays at EOF, whereas ADO raises error 3021.
        /// </summary>
        public void MoveFirst()
        {
            _ = Rows;
            pos = 0;
        }

        public void MoveLast() => pos = Math.Max(Rows.Count - 1, 0);

        /// <summary>
        /// Values set through Field.Value stay in the row unwritten when the position moves. ADO
        /// calls Update itself when moving off an edited record; here only an explicit Update
        /// writes.
        /// </summary>
        public void MoveNext()
        {
            _ = Current;
            pos++;
        }

        public void Close()
        {
            _ = Rows;
            rows = null;
        }

        internal int Ordinal(object index)
        {
            _ = Rows;
            int i = index is string name ? Array.FindIndex(names, x => string.Equals(x, name, StringComparison.OrdinalIgnoreCase)) : Convert.ToInt32(index);
            if (i < 0 || i >= names.Length) throw new IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.");
            return i;
        }

        // Like ADO, a value is coerced to the column's type where it can be; otherwise the server converts it on Update.
        internal void SetValue(int i, object value)
        {
            Row row = Current;
            if (value == null) value = DBNull.Value;
            if (!(value is DBNull) && value.GetType() != types[i])
                try { value = Convert.ChangeType(value, types[i]); } catch (Exception) { }
            row.Values[i] = value;
            row.Changed[i] = true;
        }

        public void AddNew()
        {
            var values = Enumerable.Repeat((object)DBNull.Value, names.Length).ToArray();
            Rows.Add(new Row { Values = values, Original = (object[])values.Clone(), Changed = new bool[names.Length], Added = true });
            pos = rows.Count - 1;
        }

        // Drops the changes to the current row, and the row itself where it was added.
        public void CancelUpdate()
        {
            Row row = Current;
            if (row.Added) rows.RemoveAt(pos);
            else
            {
                row.Values = (object[])row.Original.Clone();
                row.Changed = new bool[names.Length];
            }
        }

        // Writes the current row: an added one with the fields that were set, a changed one found by its key columns
        // (by all its original values where the table has no key). An added row gets its auto-increment value back.
        public void Update()
        {
            Row row = Current;
            var set = Enumerable.Range(0, names.Length).Where(i => row.Changed[i]).ToList();
            if (!row.Added && set.Count == 0) return;
            if (string.IsNullOrEmpty(table)) throw new InvalidOperationException("Insufficient base table information for updating or refreshing.");
            var cmd = new MySqlCommand("", Db);
            Func<int, string> col = i => "`" + baseNames[i] + "`";
            Func<object, string> arg = v => { string p = "@p" + cmd.Parameters.Count; cmd.Parameters.AddWithValue(p, v); return p; };
            if (row.Added)
                cmd.CommandText = "INSERT INTO `" + table + "` (" + string.Join(",", set.Select(col)) + ") VALUES (" + string.Join(",", set.Select(i => arg(row.Values[i]))) + ")";
            else
            {
                var where = Enumerable.Range(0, names.Length).Where(i => keys[i]).ToList();
                if (where.Count == 0) where = Enumerable.Range(0, names.Length).ToList();
                cmd.CommandText = "UPDATE `" + table + "` SET " + string.Join(",", set.Select(i => col(i) + "=" + arg(row.Values[i])))
                    + " WHERE " + string.Join(" AND ", where.Select(i => row.Original[i] is DBNull ? col(i) + " IS NULL" : col(i) + "=" + arg(row.Original[i])));
            }
            // A row that is not found raises InvalidOperationException here, not a COMException
            // carrying an HRESULT as ADO's errors do (and as Connection.Error makes). The same
            // holds for the missing-table error above.
            lock (cmd.Connection)
                if (cmd.ExecuteNonQuery() == 0) throw new InvalidOperationException("Row cannot be located for updating. Some values may have been changed since it was last read.");
            if (row.Added && autoIncrement >= 0 && !row.Changed[autoIncrement])
                row.Values[autoIncrement] = Convert.ChangeType(cmd.LastInsertedId, types[autoIncrement]);
            row.Original = (object[])row.Values.Clone();
            row.Changed = new bool[names.Length];
            row.Added = false;
        }
    }

    public class Fields
    {
        readonly Recordset rs;
        internal Fields(Recordset rs) { this.rs = rs; }

        // Fields("name"), Fields(0) and Fields.Item("name")
        public Field this[object Index] => new Field(rs, rs.Ordinal(Index));
    }

    public class Field
    {
        readonly Recordset rs;
        readonly int index;
        internal Field(Recordset rs, int index) { this.rs = rs; this.index = index; }

        // DBNull.Value for NULL, as ADO gives.
        public object Value
        {
            get => rs.Current.Values[index];
            set => rs.SetValue(index, value);
        }
    }

    [ComVisible(true), ProgId("ADODB.Command")]
    public class Command
    {
        public Connection ActiveConnection { get; set; }
        public string CommandText { get; set; }
        public Parameters Parameters { get; } = new Parameters();

        /// <summary>
        /// Name, Type, Direction and Size are ignored and only Value is kept. The server gets the
        /// value with its .NET type, bound by position to the ? marks.
        /// </summary>
        public Parameter CreateParameter(string Name = "", DataTypeEnum Type = DataTypeEnum.adEmpty,
            ParameterDirectionEnum Direction = ParameterDirectionEnum.adParamInput, int Size = 0, object Value = null)
            => new Parameter { Value = Value };
    }

    public class Parameters
    {
        internal readonly List<Parameter> List = new List<Parameter>();
        public void Append(object Object) => List.Add((Parameter)Object);
    }

    public class Parameter
    {
        public object Value { get; set; }
    }

    [ComVisible(true), ProgId("ADODB.Stream")]
    public class Stream
    {
        MemoryStream data;

        public StreamTypeEnum Type { get; set; } = StreamTypeEnum.adTypeText;
        public void Open() => data = new MemoryStream();
        /// <summary>
        /// Writes the bytes whatever Type is set to. ADO accepts Write only on an adTypeBinary
        /// stream and uses WriteText for text.
        /// </summary>
        public void Write(object Buffer) => data.Write((byte[])Buffer, 0, ((byte[])Buffer).Length);

        public void SaveToFile(string FileName, SaveOptionsEnum Options = SaveOptionsEnum.adSaveCreateNotExist)
        {
            using (var file = new FileStream(FileName, Options == SaveOptionsEnum.adSaveCreateOverWrite ? FileMode.Create : FileMode.CreateNew))
                data.WriteTo(file);
        }

        public void Close() => data = null;
    }
}
