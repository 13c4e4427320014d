// Stand-in for the CRM desktop program's interop types (Interop.MaxWinLib): the application, the
// current address book record, the plug-in's list window (BPWindow) and OMS. Written from the calls
// of 002_VideosNET; the address book is the ODBC data source named after the database (spaces removed).
// The stand-in host window that uses these types is stubs/MaxWinHost.
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Reflection;
using System.Runtime.InteropServices;

namespace Interop.MaxWinLib
{
    public interface IMaxApplication
    {
        string GetCurrentDbName();
    }

    public class Application : IMaxApplication
    {
        readonly string dbPath, dbName, user;

        /// <param name="dbPath">"DSN:..." for an SQL database, else a plain folder path.</param>
        public Application(string dbPath, string dbName, string user)
        {
            this.dbPath = dbPath; this.dbName = dbName; this.user = user;
        }

        public string GetCurrentDBPath() { return dbPath; }
        public string GetCurrentDbName() { return dbName; }
        public string GetCurrentUser() { return user; }

        internal OdbcConnection Connect()
        {
            var con = new OdbcConnection("DSN=" + dbName.Replace(" ", ""));
            con.Open();
            return con;
        }

        internal static OdbcCommand Command(OdbcConnection con, string sql, params object[] values)
        {
            var cmd = new OdbcCommand(sql, con);
            foreach (var v in values) cmd.Parameters.AddWithValue("?", v ?? DBNull.Value);
            return cmd;
        }

        /// <summary>Creates a user-defined field of the address book: its definition in DetailDefs and
        /// its table C_&lt;name&gt; (Client_Id, Contact_Number, C_&lt;name&gt;). False when it exists or fails.</summary>
        public bool AddNewUDF(string name, string fieldType, int clientType, int size, bool required,
            string userId, string description)
        {
            if (name.Length == 0 || !System.Text.RegularExpressions.Regex.IsMatch(name, "^[A-Za-z0-9_]+$")) return false;
            try
            {
                using (var con = Connect())
                {
                    var exists = Command(con, "SELECT COUNT(*) FROM DetailDefs WHERE Client_Type=? AND Code_Id=0 AND Description=?",
                        clientType, name).ExecuteScalar();
                    if (Convert.ToInt32(exists) > 0) return false;
                    Command(con, "INSERT INTO DetailDefs (Client_Type, Code_Id, Description) VALUES (?, 0, ?)",
                        clientType, name).ExecuteNonQuery();
                    Command(con, "CREATE TABLE IF NOT EXISTS C_" + name + " (Client_Id VARCHAR(64) NOT NULL, " +
                        "Contact_Number SMALLINT NOT NULL DEFAULT 0, C_" + name + " VARCHAR(" + size + ") NULL, " +
                        "PRIMARY KEY (Client_Id, Contact_Number))").ExecuteNonQuery();
                    return true;
                }
            }
            catch (OdbcException) { return false; }
        }
    }

    /// <summary>The contact selected in the CRM's list (Client_Id + Contact_Number), or none.</summary>
    public class CurrentRecord
    {
        static readonly Dictionary<string, string> Columns = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "IDentification", "Client_Id" }, { "Contact_Number", "Contact_Number" }, { "Mr/Ms", "`Mr/Ms`" },
            { "First_Name", "First_Name" }, { "Initial", "Initial" }, { "Last_Name", "Last_Name" }, { "Company", "Company" },
        };
        readonly Application app;
        string clientId;
        short contactNumber;

        public CurrentRecord(Application app) { this.app = app; }

        /// <summary>Host side: makes a contact current (clientId null: none).</summary>
        public void SetCurrent(string clientId, short contactNumber)
        {
            this.clientId = clientId; this.contactNumber = contactNumber;
        }

        /// <summary>A field of the current contact as text; null with no current contact.</summary>
        public string GetFieldValue(string field)
        {
            if (clientId == null) return null;
            string column;
            if (!Columns.TryGetValue(field, out column)) return null;
            using (var con = app.Connect())
            {
                var v = Application.Command(con, "SELECT " + column + " FROM Contacts WHERE Client_Id=? AND Contact_Number=?",
                    clientId, contactNumber).ExecuteScalar();
                return v == null || v is DBNull ? null : Convert.ToString(v);
            }
        }

        /// <summary>Records in the current list: the stand-in's list holds the current contact only.</summary>
        public int GetListCount() { return clientId == null ? 0 : 1; }

        /// <summary>Adds a history note to the current contact; 0 on success.</summary>
        public int AddNote2(string text, object noteDate = null, int noteType = 0, string typeName = "")
        {
            if (clientId == null) return 1;
            try
            {
                using (var con = app.Connect())
                    Application.Command(con, "INSERT INTO Notes (Client_Id, Contact_Number, Note_Date, Note_Type, Type_Name, User_Id, Text) " +
                        "VALUES (?, ?, ?, ?, ?, ?, ?)", clientId, contactNumber,
                        noteDate == null ? DateTime.Now : Convert.ToDateTime(noteDate), noteType, typeName ?? "",
                        app.GetCurrentUser(), text).ExecuteNonQuery();
                return 0;
            }
            catch (OdbcException) { return 1; }
        }
    }

    /// <summary>The plug-in's list window. It asks the plug-in's IWinData object for its columns and rows
    /// (GetColNumber/GetColInfo, ResetRow/GetNextRow); the plug-in changes rows by position (rows from 0,
    /// columns from 1). Every call returns 0 on success.</summary>
    public class BPWindow
    {
        public class Row
        {
            public object Key;
            public object[] Values;
        }

        readonly object winData;
        int nextKey;
        public string[] ColumnNames = new string[0];
        public int[] ColumnSizes = new int[0];
        public readonly List<Row> Rows = new List<Row>();
        /// <summary>Selected row, -1 for none; set by the host.</summary>
        public int CurrentRow = -1;
        /// <summary>Raised after the rows changed, for the host to redraw.</summary>
        public event EventHandler Changed;

        public BPWindow(object winData) { this.winData = winData; }

        object Call(string method, object[] args)
        {
            return winData.GetType().GetMethod(method).Invoke(winData, args);
        }

        /// <summary>Host side: reads the columns from the plug-in.</summary>
        public void LoadColumns()
        {
            int n = Convert.ToInt32(Call("GetColNumber", new object[0]));
            var args = new object[] { new string[n], new int[n] };
            Call("GetColInfo", args);
            ColumnNames = (string[])args[0];
            ColumnSizes = (int[])args[1];
        }

        static object Unwrap(object v)
        {
            var w = v as VariantWrapper;
            return w != null ? w.WrappedObject : v;
        }

        bool Valid(int row, int col) { return row >= 0 && row < Rows.Count && col >= 1 && col <= ColumnNames.Length; }

        void OnChanged() { if (Changed != null) Changed(this, EventArgs.Empty); }

        public int GetCurrentRow(string dllName, ref object bookmark, ref int row)
        {
            if (CurrentRow < 0 || CurrentRow >= Rows.Count) return 1;
            row = CurrentRow;
            bookmark = Rows[row].Key;
            return 0;
        }

        public int GetFieldValueByKey(string dllName, object bookmark, int col, ref object value, ref string text)
        {
            bookmark = Unwrap(bookmark);
            int row = Rows.FindIndex(r => Equals(r.Key, bookmark));
            return GetFieldValueByPos(dllName, row, col, ref value, ref text);
        }

        public int GetFieldValueByPos(string dllName, int row, int col, ref object value, ref string text)
        {
            if (!Valid(row, col)) return 1;
            value = Rows[row].Values[col - 1];
            text = Convert.ToString(value);
            return 0;
        }

        public int SetFieldValueByPos(string dllName, int row, int col, object value)
        {
            if (!Valid(row, col)) return 1;
            Rows[row].Values[col - 1] = Unwrap(value);
            OnChanged();
            return 0;
        }

        public int GetRowCount(string dllName, ref int count)
        {
            count = Rows.Count;
            return 0;
        }

        /// <summary>Appends a row; a null key gets one from the window.</summary>
        public int InsertRow(string dllName, object key, object values)
        {
            var v = values as object[];
            if (v == null || v.Length != ColumnNames.Length) return 1;
            Rows.Add(new Row { Key = Unwrap(key) ?? ("new-" + nextKey++), Values = (object[])v.Clone() });
            OnChanged();
            return 0;
        }

        public int ModifyRowByPos(string dllName, int row, object values)
        {
            var v = values as object[];
            if (!Valid(row, 1) || v == null || v.Length != ColumnNames.Length) return 1;
            Rows[row].Values = (object[])v.Clone();
            OnChanged();
            return 0;
        }

        public int DeleteRowByPos(string dllName, int row)
        {
            if (!Valid(row, 1)) return 1;
            Rows.RemoveAt(row);
            if (CurrentRow >= Rows.Count) CurrentRow = Rows.Count - 1;
            OnChanged();
            return 0;
        }

        /// <summary>Reloads every row from the plug-in. A failing plug-in call ends the list.</summary>
        public int RefreshList(string dllName)
        {
            Rows.Clear();
            try
            {
                if (Convert.ToBoolean(Call("ResetRow", new object[0])))
                {
                    while (true)
                    {
                        var args = new object[] { null, new object[ColumnNames.Length] };
                        if (!Convert.ToBoolean(Call("GetNextRow", args))) break;
                        Rows.Add(new Row { Key = args[0], Values = (object[])args[1] });
                    }
                }
            }
            catch (TargetInvocationException) { }
            if (CurrentRow >= Rows.Count) CurrentRow = Rows.Count - 1;
            OnChanged();
            return 0;
        }
    }

    /// <summary>The CRM's object management service, handed to the plug-in at BeginSession.</summary>
    public class OMS
    {
    }
}
