// Stand-in for the CRM's .NET data library (Valraria.Data): the address book master object.
// Works on the address book database through the ODBC data source named after it (stubs/crm).
using System;
using System.Data.Odbc;

namespace Valraria.Data
{
    public partial class AddressBookMaster
    {
        /// <summary>
        /// Logs a user of the address book in (its Users table). The address book's display name maps to its
        /// database and ODBC data source by removing the spaces ("Video Store" -> VideoStore).
        /// Returns the login string "DSN=&lt;data source&gt;;UID=&lt;user id&gt;", or null when the user id or
        /// password is wrong.
        /// </summary>
        public string Login(string addressBookName, string userId, string password)
        {
            string dsn = addressBookName.Replace(" ", "");
            using (OdbcConnection con = Open("DSN=" + dsn))
            using (OdbcCommand cmd = new OdbcCommand(
                "SELECT COUNT(*) FROM Users WHERE User_Id = ? AND Password = BINARY ?", con))
            {
                cmd.Parameters.AddWithValue("@UserId", userId ?? "");
                cmd.Parameters.AddWithValue("@Password", password ?? "");
                if (Convert.ToInt32(cmd.ExecuteScalar()) == 0)
                    return null;
            }
            return "DSN=" + dsn + ";UID=" + userId;
        }

        public AbEntryAccess CreateAbEntryAccess(string loginString)
        {
            return new AbEntryAccess(loginString);
        }

        public CustomAccess CreateCustomAccess(string loginString)
        {
            return new CustomAccess(loginString);
        }

        /// <summary>Opens a connection to the address book a login string (see Login) names.</summary>
        internal static OdbcConnection Open(string loginString)
        {
            string dsn = null;
            foreach (string part in (loginString ?? "").Split(';'))
                if (part.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase))
                    dsn = part.Substring(4);
            if (string.IsNullOrEmpty(dsn))
                throw new ArgumentException("Not a login string: " + loginString);
            OdbcConnection con = new OdbcConnection("DSN=" + dsn);
            con.Open();
            return con;
        }

        /// <summary>Splits an address book entry key '&lt;Client_Id&gt;:&lt;Contact_Number&gt;'.</summary>
        internal static bool SplitKey(string key, out string clientId, out short contactNumber)
        {
            clientId = null;
            contactNumber = 0;
            int colon = (key ?? "").LastIndexOf(':');
            if (colon <= 0 || !short.TryParse(key.Substring(colon + 1), out contactNumber))
                return false;
            clientId = key.Substring(0, colon);
            return true;
        }

        internal static string Text(object value)
        {
            return value == DBNull.Value ? "" : Convert.ToString(value);
        }
    }
}
