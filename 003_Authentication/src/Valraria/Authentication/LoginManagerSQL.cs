/*
 * SQL Server work behind the logins and identity administration. LoginInternal resolves an address
 * book through LoginManager and opens it to check its Database_Version. It then authenticates
 * either by the Windows account tie in Login_NtUser or by a password hash check with failure
 * counting and lockout, and finally asks the TokenManager for a token. The management calls open
 * either the configuration database, through LoginManager's connection string, or a database with
 * a SQL login the caller supplies. They report what they find by ORing flags into the caller's
 * dbStatus and never clear any. Open is where connections are opened, and every connection it
 * hands out ends in a using block.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Security.Principal;

namespace Valraria.Authentication
{
    /// <summary>
    /// The logins and identity administration behind LoginManagerCOM. Identities (user id, address
    /// book database id, address book server) are kept in the configuration database's Login_Identity;
    /// a Windows account is tied to a user id in Login_NtUser. Address book databases carry their
    /// version in Database_Version.
    /// </summary>
    internal static class LoginManagerSQL
    {
        // dbStatus flags: the state of a database as the checks below find it.
        internal const ulong DBSTATUS_OK = 0x0;
        internal const ulong DBSTATUS_NOT_AVAILABLE = 0x1;           // the database or its server cannot be opened
        internal const ulong DBSTATUS_UPGRADE_REQUIRED = 0x2;        // version older than this library needs, or none
        internal const ulong DBSTATUS_VERSION_NEWER = 0x4;           // major version newer than this library knows
        internal const ulong DBSTATUS_AUTH_UPGRADE_REQUIRED = 0x8;   // the login tables are missing

        // The address book database version this library works with.
        internal const int SUPPORTED_DB_VERSION_MAJOR = 1;
        /// <summary>
        /// With major 1 and minor 0, VersionStatus accepts any 1.x: 1.0.0 and 1.4.2 are OK, 0.9
        /// needs an upgrade and 2.0 is newer.
        /// </summary>
        internal const int REQUIRED_DB_VERSION_MINOR = 0;

        // The password LoginManagerCOM.LoginService passes: a service login by name, no password check.
        private const string USE_INTERNAL = "x";
        /// <summary>
        /// Passed to SafeUserId for SQL logins and identity administration. Windows logins skip the
        /// check because their user id comes from Login_NtUser.
        /// </summary>
        private const int MAX_USERID_LENGTH = 12;
        /// <summary>
        /// Written by LoginAuthSetup and compared in LoginInternal; any other Enabled value counts
        /// as disabled.
        /// </summary>
        private const int NTUSER_ENABLED = 1;

        // Tables a configuration database must hold for the logins (AuthUpgradeCheck).
        private static readonly string[] AUTH_TABLES = { "WebAPIToken", "Login_Identity", "Login_NtUser" };

        /// <summary>
        /// Order of checks: input, address book lookup, address book version, then the Windows tie
        /// or the password path (lockout, hash, failure bookkeeping, must-change, complexity). Only
        /// when all of them pass is a token made.
        /// </summary>
        internal static string LoginInternal(TokenManager tokenManager, string Database, string UserID, string Password, bool windowsAuthentication, LoginManager.AppType appType, string ipAddress, string hostName, ref ulong dbStatus)
        {
            System.Diagnostics.Trace.WriteLine(string.Format(">LoginManagerSQL::LoginInternal {0} {1} {2} {3} {4}", Database, UserID, appType, ipAddress, hostName));

            // Windows logins skip these checks, since the identity comes from the process account.
            // A SQL login with an unsafe id or an empty password throws before any database work,
            // and no failure is counted.
            if (!windowsAuthentication && (!TokenManager.SafeUserId(UserID, MAX_USERID_LENGTH) || string.IsNullOrEmpty(Password)))
            {
                throw new LoginException(UserID);
            }
            // Worked out early because it names both the failure row and the token's app.
            string appName = GetAppName(appType);
            DatabaseInfo info = LoginManager.GetDatabaseByDatabaseId(Database, windowsAuthentication);
            if (info == null)
            {
                dbStatus |= DBSTATUS_NOT_AVAILABLE;
                throw new DBNotAvailableException();
            }
            // Throws on any non-OK version status, so only a reachable address book of a supported
            // version gets past this line.
            CheckAddressBook(info, windowsAuthentication, ref dbStatus);

            string userId;
            if (windowsAuthentication)
            {
                // The tie is keyed by account name, database id and the address book's server, so
                // the same account can be tied differently per book.
                NtUserInfo ntUser = GetNtUser(Database, info.Server, CurrentWindowsAccount());
                if (ntUser == null)
                {
                    throw new NtAuthenticationException();
                }
                if (ntUser.NtUserEnabled != NTUSER_ENABLED)
                {
                    throw new LoginDisabledException(ntUser.NtUser);
                }
                userId = ntUser.NtUser;
            }
            else
            {
                // Identities are stored upper case; the exceptions below still carry the id as the
                // caller typed it.
                userId = UserID.ToUpperInvariant();

                int maxAttempts, lockDuration, minPasswordLength, minPasswordCharacterSets;
                bool usePasswordBlacklist;
                // The failures table is created if missing before the settings and lockout state
                // are read from it.
                LoginManager.CreateFailuresTableIfNotExist(false);
                LoginManager.ReadSecuritySettings(false, Database, out maxAttempts, out lockDuration, out minPasswordLength, out minPasswordCharacterSets, out usePasswordBlacklist);

                int lockedOut = LoginManager.IsLockedout(false, Database, userId, maxAttempts, lockDuration);
                if (lockedOut == FailureUserInfo.Excess_MaxAttempt_NOT_Passed_Duration)
                {
                    throw new LockedOutException();
                }
                // The count restarts and the login proceeds as if no failures had been recorded.
                if (lockedOut == FailureUserInfo.Excess_MaxAttempt_And_Passed_Duration)
                {
                    // the lockout has passed: the count starts again
                    LoginManager.DeleteFailureAttemptUserInfo(false, Database, userId);
                }

                // Only a SystemService caller passing exactly "x" skips the password check. Any
                // other app type with "x" goes through the hash check like any other password.
                bool serviceLogin = (appType == LoginManager.AppType.SystemService && Password == USE_INTERNAL);
                bool flagMustChangePassword = false;
                bool valid;
                using (SqlConnection conn = OpenConfiguration(false))
                {
                    valid = serviceLogin
                        ? IdentityStorage.UserExists(conn, userId, Database, info.Server)
                        : IdentityStorage.CheckHashSalt(conn, userId, Database, info.Server, Password, ref flagMustChangePassword);
                }
                // One failure is counted under this app's name before the exception, so repeated
                // wrong passwords lead to the lockout above.
                if (!valid)
                {
                    LoginManager.AddFailureAttemptUserInfo(false, Database, appName, userId);
                    throw new LoginException(UserID);
                }
                // Failures are cleared once the password matches, before the must-change and
                // complexity checks, so a refused but correct password still resets the count.
                LoginManager.DeleteFailureAttemptUserInfo(false, Database, userId);

                if (!serviceLogin)
                {
                    if (flagMustChangePassword)
                    {
                        throw new PasswordMustChangeException();
                    }
                    // Complexity is judged at login against the current settings, so a password
                    // set before the rules tightened is refused here even though it matched.
                    if (!PasswordValidation.Validate(Password, minPasswordLength, minPasswordCharacterSets, usePasswordBlacklist))
                    {
                        throw new PasswordComplexityException();
                    }
                }
            }

            // The vendor is always empty. The token carries the upper-cased id or the tie's id,
            // the database id as given and the server from the lookup.
            return tokenManager.GetToken(userId, Database, info.Server, appName, "", windowsAuthentication);
        }

        /// <summary>
        /// The version of an address book (by database id), read with the given SQL login.
        /// </summary>
        internal static bool GetDatabaseVersion(TokenManager tokenManager, string database, string userId, string password, ref int major, ref int minor, ref int revision)
        {
            // An unknown id returns false. A failed open or a missing Database_Version table
            // throws SqlException here, since nothing in this method catches it.
            DatabaseInfo info = LoginManager.GetDatabaseByDatabaseId(database, false);
            if (info == null)
            {
                return false;
            }
            using (SqlConnection conn = Open(SqlLoginConnectionString(info.Server, info.Database, userId, password)))
            {
                return ReadDatabaseVersion(conn, ref major, ref minor, ref revision);
            }
        }

        /// <summary>
        /// Ties the current Windows account (as the integrated connection presents it) to a user id
        /// of an address book; a Windows login reads the tie back.
        /// </summary>
        internal static bool LoginAuthSetup(TokenManager tokenManager, string Database, string UserID, LoginManager.AppType appType)
        {
            System.Diagnostics.Trace.WriteLine(string.Format(">LoginManagerSQL::LoginAuthSetup {0} {1} {2}", Database, UserID, appType));

            // Returns false without touching the database for an unsafe id or an unknown book.
            if (!TokenManager.SafeUserId(UserID, MAX_USERID_LENGTH))
            {
                return false;
            }
            DatabaseInfo info = LoginManager.GetDatabaseByDatabaseId(Database, true);
            if (info == null)
            {
                return false;
            }
            // The tie is always made for the account this process runs under, not for an account
            // the caller names.
            string ntUser = CurrentWindowsAccount();

            using (SqlConnection conn = OpenConfiguration(true))
            using (SqlCommand cmd = conn.CreateCommand())
            {
                // The three key parameters are added once and serve both the DELETE and the
                // INSERT. Deleting first leaves at most one tie per account, book and server, and
                // a rerun re-enables the tie with the new id.
                AddNtUserKey(cmd, Database, info.Server, ntUser);
                cmd.CommandText = "DELETE FROM [Login_NtUser] WHERE [NtUser] = @NTUSER AND [Database] = @DATABASE AND [Server] = @SERVER";
                cmd.ExecuteNonQuery();

                cmd.Parameters.Add(new SqlParameter("@USERID", SqlDbType.VarChar) { SqlValue = UserID.ToUpperInvariant() });
                cmd.Parameters.Add(new SqlParameter("@ENABLED", NTUSER_ENABLED));
                cmd.CommandText = "INSERT INTO [Login_NtUser] ([NtUser], [Database], [Server], [UserId], [Enabled]) VALUES (@NTUSER, @DATABASE, @SERVER, @USERID, @ENABLED)";
                return cmd.ExecuteNonQuery() == 1;
            }
        }

        /// <summary>
        /// The id is upper-cased to match how identities are stored.
        /// </summary>
        internal static bool ChangePasswordAsAdmin(TokenManager tokenManager, string Database, string Server, string UserID, string Password, bool flagMustChangePassword, bool windowsAuthentication)
        {
            if (!TokenManager.SafeUserId(UserID, MAX_USERID_LENGTH))
            {
                return false;
            }
            using (SqlConnection conn = OpenConfiguration(windowsAuthentication))
            {
                return IdentityStorage.ChangePasswordAsAdmin(conn, UserID.ToUpperInvariant(), Database, Server, Password, flagMustChangePassword);
            }
        }

        /// <summary>
        /// Removes every identity and every Windows account tie of an address book.
        /// </summary>
        internal static bool RemoveIdentities(TokenManager tokenManager, string Database, bool windowsAuthentication)
        {
            // If deprovisioning fails, false comes back and the Windows ties stay.
            using (SqlConnection conn = OpenConfiguration(windowsAuthentication))
            {
                if (!IdentityStorage.DeprovisionAllUsers(conn, Database))
                {
                    return false;
                }
                using (SqlCommand cmd = conn.CreateCommand())
                {
                    // No server filter: ties for this database id on every server go.
                    cmd.CommandText = "DELETE FROM [Login_NtUser] WHERE [Database] = @DATABASE";
                    cmd.Parameters.Add(new SqlParameter("@DATABASE", SqlDbType.VarChar) { SqlValue = Database });
                    cmd.ExecuteNonQuery();
                }
            }
            return true;
        }

        /// <summary>
        /// SQL login to a server: gives the connection string to the configuration database (the
        /// registry's DB_NAME) on that server, and flags a configuration database without the login tables.
        /// </summary>
        internal static string LoginDbManagement(string Server, string UserID, string Password, ref ulong dbStatus)
        {
            string configurationServer;
            string connectionString = SqlLoginConnectionString(Server, ConfigurationLocation(out configurationServer), UserID, Password);
            SqlConnection conn;
            try
            {
                // Only a SqlException on open raises DBSTATUS_NOT_AVAILABLE; any other exception
                // passes straight through.
                conn = Open(connectionString);
            }
            catch (SqlException)
            {
                dbStatus |= DBSTATUS_NOT_AVAILABLE;
                throw new DBNotAvailableException();
            }
            using (conn)
            {
                // Missing login tables add 0x8 but do not throw; the connection string, which
                // carries the given password, is still returned.
                dbStatus |= AuthTablesStatus(conn);
            }
            return connectionString;
        }

        /// <summary>
        /// Checks a configuration database (on the registry's DB_SERVER) for the login tables.
        /// </summary>
        internal static void AuthUpgradeCheck(string Database, string UserID, string Password, ref ulong dbStatus)
        {
            string server;
            ConfigurationLocation(out server);

            // Unlike LoginDbManagement, a failed open here throws the SqlException as is and sets
            // no flag.
            using (SqlConnection conn = Open(SqlLoginConnectionString(server, Database, UserID, Password)))
            {
                dbStatus |= AuthTablesStatus(conn);
            }
        }

        /// <summary>
        /// Checks an address book database's version against the one this library works with.
        /// </summary>
        internal static void EmployDbCheck(string Server, string Database, string UserID, string Password, ref ulong dbStatus)
        {
            using (SqlConnection conn = Open(SqlLoginConnectionString(Server, Database, UserID, Password)))
            {
                // Only the version flags can come from here: 0x2 or 0x4.
                dbStatus |= VersionStatus(conn);
            }
        }

        internal static bool IdentityExists(TokenManager tokenManager, string Database, string Server, string UserID, bool windowsAuthentication)
        {
            if (!TokenManager.SafeUserId(UserID, MAX_USERID_LENGTH))
            {
                return false;
            }
            using (SqlConnection conn = OpenConfiguration(windowsAuthentication))
            {
                return IdentityStorage.UserExists(conn, UserID.ToUpperInvariant(), Database, Server);
            }
        }

        private static string GetAppName(LoginManager.AppType appType)
        {
            switch (appType)
            {
                case LoginManager.AppType.WebAccess: return FailureUserInfo.EMPLOYEE_APP_NAME;
                case LoginManager.AppType.ValrariaAdministrator: return FailureUserInfo.ADMIN_APP_NAME;
                case LoginManager.AppType.ValrariaMobile: return FailureUserInfo.WIRELESS_APP_NAME;
                case LoginManager.AppType.WindowsAdmin: return FailureUserInfo.WINDOWSADMIN_APP_NAME;
                case LoginManager.AppType.OutlookSync: return FailureUserInfo.OUTLOOKSYNC_APP_NAME;
                default: return FailureUserInfo.API_APP_NAME;   // ValrariaWebData, SystemService
            }
        }

        /// <summary>
        /// The name in the form Windows reports it for the process token.
        /// </summary>
        private static string CurrentWindowsAccount()
        {
            return WindowsIdentity.GetCurrent().Name;
        }

        private static void AddNtUserKey(SqlCommand cmd, string Database, string Server, string ntUser)
        {
            // All three parameters go as VarChar; both the lookup and the tie setup use this one
            // helper.
            cmd.Parameters.Add(new SqlParameter("@NTUSER", SqlDbType.VarChar) { SqlValue = ntUser });
            cmd.Parameters.Add(new SqlParameter("@DATABASE", SqlDbType.VarChar) { SqlValue = Database });
            cmd.Parameters.Add(new SqlParameter("@SERVER", SqlDbType.VarChar) { SqlValue = Server });
        }

        // The user id a Windows account is tied to in an address book, read over the integrated connection.
        private static NtUserInfo GetNtUser(string Database, string Server, string ntUser)
        {
            // Always the integrated connection, whatever authentication the caller otherwise uses.
            using (SqlConnection conn = OpenConfiguration(true))
            using (SqlCommand cmd = conn.CreateCommand())
            {
                cmd.CommandText = "SELECT [UserId], [Enabled] FROM [Login_NtUser] WHERE [NtUser] = @NTUSER AND [Database] = @DATABASE AND [Server] = @SERVER";
                AddNtUserKey(cmd, Database, Server, ntUser);
                using (SqlDataReader rdr = cmd.ExecuteReader())
                {
                    if (rdr.Read())
                    {
                        // Enabled is read as Int16, so the column must be smallint or GetInt16
                        // throws.
                        return new NtUserInfo(rdr.GetString(0), rdr.GetInt16(1));
                    }
                }
            }
            // No row gives null, which LoginInternal turns into NtAuthenticationException.
            return null;
        }

        // Opens the address book with the configuration database's login; flags and refuses one that
        // cannot be opened or has another version.
        private static void CheckAddressBook(DatabaseInfo info, bool windowsAuthentication, ref ulong dbStatus)
        {
            // Keeps the configuration connection's credentials and swaps in the book's server and
            // catalog, so the address book is opened with the same login.
            SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder(LoginManager.GetConnectionString(windowsAuthentication));
            builder.DataSource = info.Server;
            builder.InitialCatalog = info.Database;
            SqlConnection conn;
            try
            {
                conn = Open(builder.ConnectionString);
            }
            catch (SqlException)
            {
                dbStatus |= DBSTATUS_NOT_AVAILABLE;
                throw new DBNotAvailableException();
            }

            ulong status;
            int major = 0, minor = 0, revision = 0;
            using (conn)
            {
                status = VersionStatus(conn, ref major, ref minor, ref revision);
            }
            dbStatus |= status;
            // A newer major version gives CompatibleDbVersionException with both versions in its
            // text, for example "Database version 2.0.0, supported 1.0". Any other non-OK status,
            // such as 0x2, gives DBNotAvailableException after the flag is ORed in.
            if ((status & DBSTATUS_VERSION_NEWER) != 0)
            {
                throw new CompatibleDbVersionException(string.Format("Database version {0}.{1}.{2}, supported {3}.{4}", major, minor, revision, SUPPORTED_DB_VERSION_MAJOR, REQUIRED_DB_VERSION_MINOR));
            }
            if (status != DBSTATUS_OK)
            {
                throw new DBNotAvailableException();
            }
        }

        /// <summary>
        /// For callers that need only the status flag, not the version numbers.
        /// </summary>
        private static ulong VersionStatus(SqlConnection conn)
        {
            int major = 0, minor = 0, revision = 0;
            return VersionStatus(conn, ref major, ref minor, ref revision);
        }

        private static ulong VersionStatus(SqlConnection conn, ref int major, ref int minor, ref int revision)
        {
            bool found;
            try
            {
                found = ReadDatabaseVersion(conn, ref major, ref minor, ref revision);
            }
            catch (SqlException)
            {
                found = false;   // no version table
            }
            // The upgrade test comes first, so a database with no version rows reports 0x2 and
            // never 0x4. For example, 0.5 gives 0x2, 1.3 gives OK and 2.0 gives 0x4.
            if (!found || major < SUPPORTED_DB_VERSION_MAJOR || (major == SUPPORTED_DB_VERSION_MAJOR && minor < REQUIRED_DB_VERSION_MINOR))
            {
                return DBSTATUS_UPGRADE_REQUIRED;
            }
            if (major > SUPPORTED_DB_VERSION_MAJOR)
            {
                return DBSTATUS_VERSION_NEWER;
            }
            return DBSTATUS_OK;
        }

        // The highest version recorded in the database's Database_Version (one row per upgrade).
        private static bool ReadDatabaseVersion(SqlConnection conn, ref int major, ref int minor, ref int revision)
        {
            // Keeps the highest row, compared by major, then minor, then revision; the first row
            // is always taken. Rows 1.0.5 and 1.1.0 give 1.1.0. With no rows, the ref values are
            // left as passed and false is returned.
            bool found = false;
            using (SqlCommand cmd = conn.CreateCommand())
            {
                cmd.CommandText = "SELECT [Major], [Minor], [Revision] FROM [Database_Version]";
                using (SqlDataReader rdr = cmd.ExecuteReader())
                {
                    while (rdr.Read())
                    {
                        // All three columns must be int, or GetInt32 throws.
                        int m = rdr.GetInt32(0), n = rdr.GetInt32(1), r = rdr.GetInt32(2);
                        if (!found || m > major || (m == major && (n > minor || (n == minor && r > revision))))
                        {
                            major = m;
                            minor = n;
                            revision = r;
                            found = true;
                        }
                    }
                }
            }
            return found;
        }

        private static ulong AuthTablesStatus(SqlConnection conn)
        {
            // Any SqlException while counting, not only a missing table, returns 0x8 at the first
            // table that fails. The table names come from the constant array.
            foreach (string table in AUTH_TABLES)
            {
                try
                {
                    using (SqlCommand cmd = conn.CreateCommand())
                    {
                        cmd.CommandText = "SELECT COUNT(0) FROM [" + table + "]";
                        cmd.ExecuteScalar();
                    }
                }
                catch (SqlException)
                {
                    return DBSTATUS_AUTH_UPGRADE_REQUIRED;
                }
            }
            return DBSTATUS_OK;
        }

        // The configuration database's server and name as the registry gives them.
        private static string ConfigurationLocation(out string server)
        {
            string database;
            string password;
            // The password is read and dropped; only the server and the database name are used.
            new NetMaConfig().GetMaConfigCredentials(out password, out server, out database);
            return database;
        }

        private static string SqlLoginConnectionString(string server, string database, string userId, string password)
        {
            // The builder escapes each value, so a password containing ';' or '=' does not split
            // the connection string.
            SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder();
            builder.DataSource = server;
            builder.InitialCatalog = database;
            builder.UserID = userId;
            builder.Password = password;
            return builder.ConnectionString;
        }

        private static SqlConnection OpenConfiguration(bool windowsAuthentication)
        {
            return Open(LoginManager.GetConnectionString(windowsAuthentication));
        }

        /// <summary>
        /// A connection whose Open fails is disposed and the original exception rethrown with its
        /// stack; a returned connection is always open and belongs to the caller.
        /// </summary>
        private static SqlConnection Open(string connectionString)
        {
            SqlConnection conn = new SqlConnection(connectionString);
            try
            {
                conn.Open();
            }
            catch
            {
                conn.Dispose();
                throw;
            }
            return conn;
        }
    }
}
