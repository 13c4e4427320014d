// Stand-in for the CRM's data-access library (MaAccessLib): the host object that opens an ODBC data
// source, checks a CRM login against the address book's Users table and creates the record objects.
using System;
using System.Data.Odbc;

namespace MaAccessLib
{
    public class MaHost
    {
        string connectionString;
        object login;

        internal string ConnectionString { get { return connectionString; } }

        /// <summary>Names the data source ("DSN=..."); user and password, when not empty, log in to it.
        /// True when the data source can be opened.</summary>
        public bool Init(string appName, string dataSource, int flags, string user, string password)
        {
            connectionString = dataSource;
            if (!string.IsNullOrEmpty(user)) connectionString += ";UID=" + user;
            if (!string.IsNullOrEmpty(password)) connectionString += ";PWD=" + password;
            // Matched rows, not changed rows, count as affected (as on the CRM's own server).
            connectionString += ";OPTION=2";
            login = null;
            try
            {
                using (var con = Connect()) return true;
            }
            catch (OdbcException ex)
            {
                Console.Error.WriteLine("MaHost.Init: " + ex.Message);
                return false;
            }
        }

        /// <summary>Checks a CRM user and password; on success loginString is what CreateObject takes.</summary>
        public bool DBLoginCheck(string database, string userId, string password, ref object loginString)
        {
            login = null;
            try
            {
                using (var con = Connect())
                using (var cmd = new OdbcCommand("SELECT User_Id FROM Users WHERE User_Id=? AND BINARY Password=?", con))
                {
                    cmd.Parameters.AddWithValue("@User", userId ?? "");
                    cmd.Parameters.AddWithValue("@Password", password ?? "");
                    var user = cmd.ExecuteScalar();
                    if (user == null || user is DBNull) return false;
                    login = "UID=" + user;
                    loginString = login;
                    return true;
                }
            }
            catch (OdbcException ex)
            {
                Console.Error.WriteLine("MaHost.DBLoginCheck: " + ex.Message);
                return false;
            }
        }

        /// <summary>Creates a record object by its class name (e.g. "CustomChild") for a login this host
        /// gave out; Nothing for another login or an unknown name.</summary>
        public object CreateObject(string className, object loginString)
        {
            if (login == null || !login.Equals(loginString)) return null;
            var type = typeof(MaHost).Assembly.GetType("MaAccessLib." + className, false, true);
            if (type == null || type.IsAbstract || !type.IsSubclassOf(typeof(MaRecord))) return null;
            var record = (MaRecord)Activator.CreateInstance(type, true);
            record.Host = this;
            return record;
        }

        internal OdbcConnection Connect()
        {
            var con = new OdbcConnection(connectionString);
            con.Open();
            return con;
        }
    }
}
