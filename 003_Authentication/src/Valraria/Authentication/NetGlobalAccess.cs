/*
 * Reads address book databases and identity providers from configuration tables.
 * ReadAddressBookList takes the comma-separated workspace list from the Global Settings row of
 * MaConfig, loads the key/value rows of every section (or only the requested one) into a
 * dictionary per section, and returns a DatabaseInfo for each listed workspace whose settings are
 * complete and whose DB_SYS_TYPE is SqlServer. ReadIdpList reads SAML2_Config rows for one
 * database and makes sure a "valraria" entry is in the result. Each call opens its own connection
 * from LoginManager.GetConnectionString and keeps no state between calls.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data.SqlClient;

namespace Valraria.Authentication
{
    internal class NetGlobalAccess
    {
        private const string MACONFIG_GLOBALSETTINGS = "Global Settings";
        private const string MACONFIG_COMMONWORKSPACES = "COMMON_WORKSPACES";
        /// <summary>
        /// These key names are looked up in dictionaries whose keys were upper-cased when read, so
        /// they must stay in upper case to match.
        /// </summary>
        private const string MACONFIG_DBNAME = "DB_NAME";
        private const string MACONFIG_DBSERVER = "DB_SERVER";
        private const string MACONFIG_DBSYSTYPE = "DB_SYS_TYPE";
        private const string MACONFIG_DBUSERFRIENDLYNAME = "DB_USERFRIENDLY_NAME";
        private const string MACONFIG_SERVICEWORKSPACEPATH = "SERVICE_WORKSPACE_PATH";
        private const string MACONFIG_USENTAUTHENTICATION = "USE_NT_AUTHENTICATION";

        /// <summary>
        /// No workspace filter: every workspace named in the common list is considered.
        /// </summary>
        internal static List<DatabaseInfo> ReadAddressBookList(bool bWindowsAuth)
        {
            return ReadAddressBookList(null, bWindowsAuth);
        }

        internal static List<DatabaseInfo> ReadAddressBookList(string sWorkspace, bool bWindowsAuth)
        {
            string sSqlConnectionString = LoginManager.GetConnectionString(bWindowsAuth);
            List<DatabaseInfo> aReturn = new List<DatabaseInfo>();

            // Possibly filter on a certain workspace
            string sUsedWorkspace = null;
            if (sWorkspace != null && sWorkspace.Length > 0)
            {
                // Lower-cased once so the later comparisons with workspace entries and section
                // names ignore case; null stays the marker for no filter.
                sUsedWorkspace = sWorkspace.ToLowerInvariant();
            }

            string sValue = "";

            using (SqlConnection objECon = new SqlConnection(sSqlConnectionString))
            {
                objECon.Open();

                using (SqlCommand cmd1 = objECon.CreateCommand())
                {
                    // First get the list of OK workspaces.
                    cmd1.CommandText = "SELECT [eValue] FROM [MaConfig] WHERE [eFile] = '' AND [eSection] = '" + MACONFIG_GLOBALSETTINGS + "' AND [eKey] = '" + MACONFIG_COMMONWORKSPACES + "'";
                    // When no row matches, ExecuteScalar returns null and the Split below throws,
                    // so the Global Settings row must exist.
                    sValue = (string)cmd1.ExecuteScalar();
                }

                // Empty entries are dropped and dots are removed, but spaces are kept:
                // "Sales,Dev.Test,,HR" gives Sales, DevTest and HR, while " HR" would keep its
                // leading space and not match section HR. A repeated name stays in the list twice
                // and so yields two entries.
                string[] aWorkspaces = sValue.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                List<string> aFilteredWorkspaces = new List<string>();
                foreach (string sWs in aWorkspaces)
                {
                    string s = sWs.Replace(".", "");
                    // Entries keep their original case; case is ignored only in this comparison.
                    // With sWorkspace "hr", only HR is kept from the list above.
                    if (sUsedWorkspace == null || s.ToLowerInvariant() == sUsedWorkspace)
                    {
                        aFilteredWorkspaces.Add(s);
                    }
                }

                // Get the desired databases.
                Dictionary<string, Dictionary<string, string>> databaseInfo = new Dictionary<string, Dictionary<string, string>>();

                using (SqlCommand objECommand = objECon.CreateCommand())
                {
                    // Select all databases in the workspaces involved
                    string sSelect = "SELECT [eSection], [eKey], [eValue] FROM [MaConfig] WHERE [eFile] = ''";
                    // The section filter is only added when a workspace was requested. Without it
                    // the query reads every section whose eFile is empty, and the workspace list
                    // above then picks the sections to use.
                    if (sUsedWorkspace != null)
                    {
                        sSelect += " AND [eSection] = @FILTER";
                    }
                    objECommand.CommandText = sSelect;
                    if (sUsedWorkspace != null)
                    {
                        // The value sent is the lower-cased name, so whether a section stored in
                        // another case is returned depends on the column's collation.
                        objECommand.Parameters.Add(new SqlParameter("@FILTER", System.Data.SqlDbType.VarChar) { SqlValue = sUsedWorkspace });
                    }
                    using (SqlDataReader objEReader = objECommand.ExecuteReader())
                    {
                        while (objEReader.Read())
                        {
                            // eSection holds the workspace name, eKey the setting name and eValue its value
                            string sSection = objEReader.GetString(0);
                            string sKey = objEReader.GetString(1);
                            // GetString throws on a NULL column, so every row read needs a
                            // non-null section, key and value.
                            string sAddressBookValue = objEReader.GetString(2);
                            if (!string.IsNullOrEmpty(sSection) && !string.IsNullOrEmpty(sKey))
                            {
                                Dictionary<string, string> dictWs = null;
                                // Sections are grouped by their lower-cased name, so Sales and
                                // SALES share one dictionary.
                                if (databaseInfo.ContainsKey(sSection.ToLowerInvariant()))
                                {
                                    dictWs = databaseInfo[sSection.ToLowerInvariant()];
                                }
                                else
                                {
                                    dictWs = new Dictionary<string, string>();
                                    databaseInfo[sSection.ToLowerInvariant()] = dictWs;
                                }
                                // Keys are upper-cased and the first value read wins; with db_name
                                // and DB_NAME in one section the later row is dropped, and which
                                // comes first depends on the unordered query.
                                if (!dictWs.ContainsKey(sKey.ToUpperInvariant()))
                                {
                                    dictWs.Add(sKey.ToUpperInvariant(), sAddressBookValue);
                                }
                            }
                        }
                    }
                }

                // Now get the information for the required databases
                foreach (string sUsedAbWorkspace in aFilteredWorkspaces)
                {
                    // A listed workspace with no section rows is skipped without error.
                    if (databaseInfo.ContainsKey(sUsedAbWorkspace.ToLowerInvariant()))
                    {
                        Dictionary<string, string> dictWs = databaseInfo[sUsedAbWorkspace.ToLowerInvariant()];

                        string DB_NAME = null;
                        string DB_SERVER = null;
                        string DB_USFNAME = null;
                        bool DB_UWA = false;
                        string DB_SYSTYPE = null;

                        if (dictWs.ContainsKey(MACONFIG_DBNAME))
                        {
                            DB_NAME = dictWs[MACONFIG_DBNAME];
                        }
                        if (dictWs.ContainsKey(MACONFIG_DBSERVER))
                        {
                            DB_SERVER = dictWs[MACONFIG_DBSERVER];
                        }
                        if (dictWs.ContainsKey(MACONFIG_DBUSERFRIENDLYNAME))
                        {
                            DB_USFNAME = dictWs[MACONFIG_DBUSERFRIENDLYNAME];
                        }
                        if (dictWs.ContainsKey(MACONFIG_USENTAUTHENTICATION))
                        {
                            // Only the value YES, in any case, turns Windows authentication on;
                            // any other value leaves it false.
                            DB_UWA = dictWs[MACONFIG_USENTAUTHENTICATION].ToUpperInvariant() == "YES";
                        }
                        if (dictWs.ContainsKey(MACONFIG_DBSYSTYPE))
                        {
                            DB_SYSTYPE = dictWs[MACONFIG_DBSYSTYPE];
                        }

                        // An entry is returned only when name, server and display name are
                        // non-empty and the type is exactly SqlServer; the comparison is
                        // case-sensitive, so sqlserver is left out.
                        if (!string.IsNullOrEmpty(DB_NAME) &&
                            !string.IsNullOrEmpty(DB_SERVER) &&
                            !string.IsNullOrEmpty(DB_USFNAME) &&
                            !string.IsNullOrEmpty(DB_SYSTYPE) &&
                            DB_SYSTYPE == "SqlServer")
                        {
                            // Ipds is not set here and stays null.
                            aReturn.Add(new DatabaseInfo
                            {
                                Database = DB_NAME,
                                Server = DB_SERVER,
                                DisplayName = DB_USFNAME,
                                WindowsAuthentication = DB_UWA,
                            });
                        }
                    } // end of check on if the requested workspace exists
                }
            }

            // Entries follow the order of the common workspace list, not the order of the query
            // rows.
            return aReturn;
        }

        /// <summary>
        /// Returns the identity providers configured for a database. The "valraria" entry is always
        /// present: it is added when missing or when the query fails.
        /// </summary>
        internal static List<IdPInfo> ReadIdpList(string db, bool winAuth)
        {
            bool bIsPresent = false;
            List<IdPInfo> aReturn = new List<IdPInfo>();

            try
            {
                using (SqlConnection objECon = new SqlConnection(LoginManager.GetConnectionString(winAuth)))
                {
                    objECon.Open();
                    using (SqlCommand objECommand = objECon.CreateCommand())
                    {

                        // db is passed as a parameter and compared with the database column.
                        objECommand.Parameters.Add(new SqlParameter("@P0", System.Data.SqlDbType.VarChar) { SqlValue = db });
                        objECommand.CommandText = "SELECT idp_id, idp_name, [status], idp_login FROM SAML2_Config WHERE [database] = @P0 ";

                        using (SqlDataReader objEReader = objECommand.ExecuteReader())
                        {
                            while (objEReader.Read())
                            {
                                // GetString and GetInt32 throw on NULL or mismatched columns; the
                                // catch below then discards every row already read.
                                IdPInfo idpInfo = new IdPInfo()
                                {
                                    Id = objEReader.GetString(0),
                                    Name = objEReader.GetString(1),
                                    Status = objEReader.GetInt32(2),
                                    Login = objEReader.GetString(3),
                                };
                                // The match ignores case, so Valraria or VALRARIA also counts as
                                // the built-in entry and keeps the default from being added.
                                if (string.Compare(idpInfo.Id, "valraria", StringComparison.OrdinalIgnoreCase) == 0)
                                {
                                    bIsPresent = true;
                                }
                                aReturn.Add(idpInfo);
                            }
                        }
                    }
                }
            }
            catch
            {
                // Any failure, from opening the connection to reading a row, resets the result so
                // only the default entry is returned.
                bIsPresent = false;
                aReturn.Clear();
            }

            if (!bIsPresent)
            {
                // The default entry goes after any rows read, with Status 1 and an empty Login.
                aReturn.Add(new IdPInfo()
                {
                    Id = "valraria",
                    Name = "Valraria CRM",
                    Status = 1,
                    Login = "",
                });
            }
            return aReturn;
        }
    }
}
