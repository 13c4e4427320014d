// Stand-in for the CRM's data-access library (MaAccessLib): what every record object does over its
// table. Properties set after Clear are the criteria of Select (0 = every match, 1 = the first one);
// Select and GetNext load a row into the properties; properties set after that are what Update writes;
// Insert writes the properties set since Clear. Dates are "yyyy-MM-dd HH:mm:ss" strings: a date not
// set is NULL in the table, reads back as "1900-01-01 00:00:00" and is matched by a "" criterion.
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Globalization;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace MaAccessLib
{
    public abstract class MaRecord
    {
        const string NoDate = "1900-01-01 00:00:00";
        static readonly HashSet<string> DateColumns = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "Date1", "Date2", "Date3" };
        readonly string table;
        readonly string[] keys;
        readonly Dictionary<string, Type> columns = new Dictionary<string, Type>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<string, object> values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        readonly List<string> assigned = new List<string>();
        List<Dictionary<string, object>> rows;
        int position;
        string sortOrder;

        internal MaHost Host;

        protected MaRecord(string table, params string[] keys)
        {
            this.table = table;
            this.keys = keys;
            foreach (var p in GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly))
                columns[p.Name] = p.PropertyType;
        }

        protected T Get<T>([CallerMemberName] string column = null)
        {
            object v;
            return values.TryGetValue(column, out v) && v != null ? (T)v : default(T);
        }

        protected string GetText([CallerMemberName] string column = null)
        {
            return Get<string>(column) ?? "";
        }

        protected string GetDate([CallerMemberName] string column = null)
        {
            var v = Get<string>(column);
            return string.IsNullOrEmpty(v) ? NoDate : v;
        }

        protected void Set(object value, [CallerMemberName] string column = null)
        {
            values[column] = value;
            if (!assigned.Contains(column)) assigned.Add(column);
        }

        public void Clear()
        {
            values.Clear();
            assigned.Clear();
            rows = null;
            sortOrder = null;
        }

        /// <summary>Sorts the next Select: "Column [Asc|Desc], ..." over this record's columns.</summary>
        public bool SetSortOrder(string order)
        {
            var parts = new List<string>();
            foreach (var item in (order ?? "").Split(','))
            {
                var words = item.Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
                if (words.Length == 0 || words.Length > 2 || !columns.ContainsKey(words[0])) return false;
                var direction = words.Length == 2 ? words[1].ToUpperInvariant() : "ASC";
                if (direction != "ASC" && direction != "DESC") return false;
                parts.Add(Quote(words[0]) + " " + direction);
            }
            sortOrder = string.Join(", ", parts);
            return true;
        }

        /// <summary>Finds the rows matching the criteria (mode 1: only the first) and loads the first.</summary>
        public bool Select(int mode)
        {
            rows = null;
            var names = new List<string>(columns.Keys);
            var args = new List<object>();
            var sql = "SELECT " + string.Join(", ", names.ConvertAll(Quote)) + " FROM " + table;
            var where = new List<string>();
            foreach (var column in assigned) where.Add(Criterion(column, args));
            if (where.Count > 0) sql += " WHERE " + string.Join(" AND ", where);
            if (!string.IsNullOrEmpty(sortOrder)) sql += " ORDER BY " + sortOrder;
            if (mode == 1) sql += " LIMIT 1";
            try
            {
                var found = new List<Dictionary<string, object>>();
                using (var con = Host.Connect())
                using (var cmd = Command(con, sql, args))
                using (var reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        var row = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                        for (int i = 0; i < names.Count; i++) row[names[i]] = FromDb(names[i], reader.GetValue(i));
                        found.Add(row);
                    }
                }
                rows = found;
                position = 0;
                return Load();
            }
            catch (OdbcException ex)
            {
                Console.Error.WriteLine(GetType().Name + ".Select: " + ex.Message);
                return false;
            }
        }

        public bool GetNext()
        {
            if (rows == null || position >= rows.Count) return false;
            position++;
            return Load();
        }

        public bool EndSelect()
        {
            var open = rows != null;
            rows = null;
            return open;
        }

        /// <summary>Rows the last Select found; False when no Select ran (or it failed).</summary>
        public bool GetTotalRowCount(ref int count)
        {
            if (rows == null) return false;
            count = rows.Count;
            return true;
        }

        public bool Insert()
        {
            if (assigned.Count == 0) return false;
            var args = new List<object>();
            var marks = new List<string>();
            foreach (var column in assigned)
            {
                args.Add(ToDb(column));
                marks.Add("?");
            }
            return Execute("INSERT INTO " + table + " (" + string.Join(", ", assigned.ConvertAll(Quote)) + ") VALUES (" +
                string.Join(", ", marks) + ")", args);
        }

        /// <summary>Writes the properties set since the current row was loaded to that row.</summary>
        public bool Update()
        {
            if (rows == null || position >= rows.Count) return false;
            if (assigned.Count == 0) return true;
            var args = new List<object>();
            var sets = new List<string>();
            foreach (var column in assigned)
            {
                sets.Add(Quote(column) + "=?");
                args.Add(ToDb(column));
            }
            if (!Execute("UPDATE " + table + " SET " + string.Join(", ", sets) + KeyWhere(args), args)) return false;
            foreach (var column in assigned) rows[position][column] = values[column];
            assigned.Clear();
            return true;
        }

        /// <summary>Deletes the current row.</summary>
        public bool Delete()
        {
            if (rows == null || position >= rows.Count) return false;
            var args = new List<object>();
            return Execute("DELETE FROM " + table + KeyWhere(args), args);
        }

        bool Load()
        {
            if (position >= rows.Count) return false;
            values.Clear();
            foreach (var cell in rows[position]) values[cell.Key] = cell.Value;
            assigned.Clear();
            return true;
        }

        string KeyWhere(List<object> args)
        {
            var where = new List<string>();
            foreach (var key in keys)
            {
                where.Add(Quote(key) + "=?");
                args.Add(rows[position][key] ?? DBNull.Value);
            }
            return " WHERE " + string.Join(" AND ", where);
        }

        string Criterion(string column, List<object> args)
        {
            var value = ToDb(column);
            if (value != DBNull.Value)
            {
                args.Add(value);
                return Quote(column) + "=?";
            }
            return DateColumns.Contains(column)
                ? "(" + Quote(column) + " IS NULL OR " + Quote(column) + "='" + NoDate + "')"
                : Quote(column) + " IS NULL";
        }

        object ToDb(string column)
        {
            var value = values[column];
            if (DateColumns.Contains(column))
            {
                var text = value as string;
                if (string.IsNullOrEmpty(text) || text.StartsWith(NoDate.Substring(0, 10))) return DBNull.Value;
            }
            return value ?? DBNull.Value;
        }

        object FromDb(string column, object value)
        {
            if (value == null || value is DBNull) return null;
            if (value is DateTime) return ((DateTime)value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
            return Convert.ChangeType(value, columns[column], CultureInfo.InvariantCulture);
        }

        bool Execute(string sql, List<object> args)
        {
            try
            {
                using (var con = Host.Connect())
                using (var cmd = Command(con, sql, args))
                    return cmd.ExecuteNonQuery() > 0;
            }
            catch (OdbcException ex)
            {
                Console.Error.WriteLine(GetType().Name + ": " + ex.Message);
                return false;
            }
        }

        static OdbcCommand Command(OdbcConnection con, string sql, List<object> args)
        {
            var cmd = new OdbcCommand(sql, con);
            foreach (var arg in args) cmd.Parameters.AddWithValue("?", arg);
            return cmd;
        }

        static string Quote(string column)
        {
            return "`" + column + "`";
        }
    }
}
