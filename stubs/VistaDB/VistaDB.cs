// Stand-in for the VistaDB provider (VistaDB and VistaDB.Provider namespaces): the connection,
// command, transaction, adapter, command builder and reader that the code calls, handed on to
// SQLite. VistaDB's "CREATE DATABASE '<file>', ..., PASSWORD '<pw>'" statement creates the SQLite
// file; the password is kept as a SHA-256 hash inside the file and checked when it is opened
// (the file itself is not encrypted).
using System;
using System.Data;
using System.Data.SQLite;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;

namespace VistaDB
{
    public class VistaDBException : Exception
    {
        public VistaDBException(string message) : base(message) { }
        public VistaDBException(string message, Exception inner) : base(message, inner) { }
    }
}

namespace VistaDB.Provider
{
    public sealed class VistaDBConnection : IDisposable
    {
        internal const string PasswordTable = "VistaDB_Password";
        internal SQLiteConnection Inner;

        public VistaDBConnection(string connectionString) { ConnectionString = connectionString; }

        public string ConnectionString { get; }
        public ConnectionState State => Inner?.State ?? ConnectionState.Closed;

        internal string Setting(string name)
        {
            var m = Regex.Match(ConnectionString ?? "", @"(?:^|;)\s*" + Regex.Escape(name) + @"\s*=\s*([^;]*)", RegexOptions.IgnoreCase);
            return m.Success ? m.Groups[1].Value.Trim() : null;
        }

        internal string DataSource => Setting("Data Source");

        internal static string Hash(string password) =>
            string.IsNullOrEmpty(password) ? "" : BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(password))).Replace("-", "");

        /// <summary>Opens an existing database file; a wrong password is refused.</summary>
        public void Open()
        {
            if (string.IsNullOrEmpty(DataSource) || !File.Exists(DataSource))
                throw new VistaDBException("Database file not found: " + DataSource);
            var conn = new SQLiteConnection(new SQLiteConnectionStringBuilder { DataSource = DataSource, FailIfMissing = true }.ConnectionString);
            conn.Open();
            using (var cmd = new SQLiteCommand("SELECT Hash FROM " + PasswordTable, conn))
            {
                string stored;
                try { stored = Convert.ToString(cmd.ExecuteScalar(), CultureInfo.InvariantCulture) ?? ""; }
                catch (SQLiteException ex) { conn.Dispose(); throw new VistaDBException("Not a database file: " + DataSource, ex); }
                if (!string.Equals(stored, Hash(Setting("Password")), StringComparison.Ordinal))
                {
                    conn.Dispose();
                    throw new VistaDBException("Invalid password for database: " + DataSource);
                }
            }
            Inner = conn;
        }

        public VistaDBTransaction BeginTransaction()
        {
            if (Inner == null) throw new InvalidOperationException("The connection is not open.");
            return new VistaDBTransaction(Inner.BeginTransaction());
        }

        public void Close() { Inner?.Close(); }

        public void Dispose() { Inner?.Dispose(); Inner = null; }
    }

    public sealed class VistaDBTransaction : IDisposable
    {
        internal readonly SQLiteTransaction Inner;
        internal VistaDBTransaction(SQLiteTransaction inner) { Inner = inner; }
        public void Commit() => Inner.Commit();
        public void Rollback() => Inner.Rollback();
        public void Dispose() => Inner.Dispose();
    }

    public sealed class VistaDBCommand : IDisposable
    {
        static readonly Regex CreateDatabase = new Regex(@"^\s*CREATE\s+DATABASE\s+'((?:[^']|'')*)'(?<opts>.*?)(?:,\s*PASSWORD\s+'(?<pw>(?:[^']|'')*)')?\s*;?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        static readonly Regex PageSize = new Regex(@"PAGE\s+SIZE\s+(\d+)", RegexOptions.IgnoreCase);
        internal SQLiteCommand Inner;
        VistaDBConnection connection;
        VistaDBTransaction transaction;

        public VistaDBCommand(string commandText, VistaDBConnection connection)
        {
            Inner = new SQLiteCommand(commandText);
            Connection = connection;
        }

        internal VistaDBCommand(SQLiteCommand inner) { Inner = inner; }

        public string CommandText { get => Inner.CommandText; set => Inner.CommandText = value; }
        public int CommandTimeout { get => Inner.CommandTimeout; set => Inner.CommandTimeout = value; }
        public VistaDBConnection Connection { get => connection; set { connection = value; Inner.Connection = value?.Inner; } }
        public VistaDBTransaction Transaction { get => transaction; set { transaction = value; Inner.Transaction = value?.Inner; } }
        public SQLiteParameterCollection Parameters => Inner.Parameters;

        void Bind()
        {
            if (connection != null && Inner.Connection == null) Inner.Connection = connection.Inner;
            if (Inner.Connection == null) throw new InvalidOperationException("The connection is not open.");
        }

        /// <summary>VistaDB's CREATE DATABASE makes a new file (page size in 512-byte units, and its password).</summary>
        public int ExecuteNonQuery()
        {
            var m = CreateDatabase.Match(CommandText ?? "");
            if (!m.Success) { Bind(); return Inner.ExecuteNonQuery(); }
            var path = m.Groups[1].Value.Replace("''", "'");
            var password = m.Groups["pw"].Success ? m.Groups["pw"].Value.Replace("''", "'") : "";
            if (File.Exists(path)) throw new VistaDBException("Database file already exists: " + path);
            SQLiteConnection.CreateFile(path);
            using (var conn = new SQLiteConnection(new SQLiteConnectionStringBuilder { DataSource = path }.ConnectionString))
            {
                conn.Open();
                var size = PageSize.Match(m.Groups["opts"].Value);
                using (var cmd = conn.CreateCommand())
                {
                    if (size.Success) { cmd.CommandText = "PRAGMA page_size = " + (int.Parse(size.Groups[1].Value, CultureInfo.InvariantCulture) * 512); cmd.ExecuteNonQuery(); }
                    cmd.CommandText = "CREATE TABLE " + VistaDBConnection.PasswordTable + " (Hash TEXT NOT NULL); INSERT INTO " + VistaDBConnection.PasswordTable + " (Hash) VALUES (@hash);";
                    cmd.Parameters.AddWithValue("@hash", VistaDBConnection.Hash(password));
                    cmd.ExecuteNonQuery();
                }
            }
            return 0;
        }

        public object ExecuteScalar() { Bind(); return Inner.ExecuteScalar(); }

        public VistaDBDataReader ExecuteReader() => ExecuteReader(CommandBehavior.Default);

        public VistaDBDataReader ExecuteReader(CommandBehavior behavior) { Bind(); return new VistaDBDataReader(Inner.ExecuteReader(behavior)); }

        public void Dispose() => Inner.Dispose();
    }

    public sealed class VistaDBDataReader : IDisposable
    {
        readonly SQLiteDataReader inner;
        internal VistaDBDataReader(SQLiteDataReader inner) { this.inner = inner; }
        public bool Read() => inner.Read();
        public object this[string name] => inner[name];
        public object this[int ordinal] => inner[ordinal];
        public int FieldCount => inner.FieldCount;
        public void Close() => inner.Close();
        public void Dispose() => inner.Dispose();
    }

    public sealed class VistaDBDataAdapter : IDisposable
    {
        internal readonly SQLiteDataAdapter Inner;
        readonly VistaDBCommand select;
        VistaDBCommand insert;

        public VistaDBDataAdapter(VistaDBCommand selectCommand)
        {
            select = selectCommand;
            if (selectCommand.Connection != null) selectCommand.Inner.Connection = selectCommand.Connection.Inner;
            Inner = new SQLiteDataAdapter(selectCommand.Inner);
        }

        public VistaDBCommand SelectCommand => select;
        public VistaDBCommand InsertCommand { get => insert; set { insert = value; Inner.InsertCommand = value?.Inner; } }

        public int Fill(DataTable table) => Inner.Fill(table);
        public int Update(DataTable table) => Inner.Update(table);
        public void Dispose() => Inner.Dispose();
    }

    public sealed class VistaDBCommandBuilder : IDisposable
    {
        readonly SQLiteCommandBuilder inner;
        readonly VistaDBDataAdapter adapter;

        public VistaDBCommandBuilder(VistaDBDataAdapter adapter) { this.adapter = adapter; inner = new SQLiteCommandBuilder(adapter.Inner); }

        public VistaDBCommand GetInsertCommand()
        {
            return new VistaDBCommand(inner.GetInsertCommand()) { Connection = adapter.SelectCommand.Connection };
        }

        public void Dispose() => inner.Dispose();
    }
}
