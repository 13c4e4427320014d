/*
 * Stores and checks salted password hashes for users keyed by user ID, database and server in the
 * Login_Identity table. It also records failed logins in Login_Failures_Tbl to decide lockouts,
 * and reads per-workspace security settings from MaConfig. IdentityStorage works on an open
 * SqlConnection supplied by the caller, with the same length limits on the key fields in every
 * method. A password change replaces a row by deleting and reinserting it inside one SQL
 * transaction. LoginManager opens its own connection from the string GetConnectionString picks and
 * swallows database errors, returning defaults, null or empty results instead.
 */
using System;
using System.Security.Principal;
using System.Text;
using System.Security.Cryptography;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;
using System.Web;

namespace Valraria.Authentication
{
    /// <summary>
    /// Every method takes a caller-owned, already opened SqlConnection and neither opens nor closes
    /// it. Rows are keyed by UserId, Database and Server. Input is rejected with false when a key
    /// field is empty or longer than 12, 256 or 128 characters respectively.
    /// </summary>
    internal class IdentityStorage
    {
        /// <summary>
        /// A stored hash whose version is lower than this makes CheckHashSalt report that the
        /// password must be changed.
        /// </summary>
        private const int FORCE_PASSWORD_CHANGE_BELOW_VERSION = 1;
        /// <summary>
        /// Version written with every new hash and passed to HashPassword. HashPassword has a case
        /// only for version 1.
        /// </summary>
        private const int TARGET_HASH_PASSWORD_VERSION = 1;
        /// <summary>
        /// Used both as the salt length in bytes and as the number of derived hash bytes, so new
        /// rows hold a 64-byte salt and a 64-byte hash.
        /// </summary>
        private const int HASH_DATA_BYTE_SIZE = 64;
        /// <summary>
        /// Bit mask within the Flags column; CalculateFlags sets it and ParseFlags tests it.
        /// </summary>
        private const int FlagMustChangePassword = 1;

        /// <summary>
        /// Inserts a new identity row with a fresh random salt and the hash of Password at the
        /// target version. Returns true only when exactly one row is inserted. Validation failures
        /// return false before any SQL runs. A database error, such as a duplicate key, is thrown
        /// from ExecuteNonQuery rather than turned into false.
        /// </summary>
        private static bool ProvisionUser(SqlConnection conn, String UserId, String Database, String Server, String Password, bool flagMustChangePassword)
        {
            bool bInsertSuccess = false;

            if(String.IsNullOrEmpty(UserId) || String.IsNullOrEmpty(Database) || String.IsNullOrEmpty(Server) || String.IsNullOrEmpty(Password))
            {
                return false;
            }

            // The limits match the other methods in this class and the varchar(12) User_Id column
            // of the failures table.
            if(UserId.Length > 12 || Database.Length > 256 || Server.Length > 128)
            {
                return false;
            }

            // The salt must be generated per user before hashing, because the same salt is stored
            // with the hash and fed back into HashPassword when the password is checked.
            byte[] Salt = GenerateSalt(HASH_DATA_BYTE_SIZE);
            if(Salt == null)
            {
                return false;
            }

            byte[] Hash = HashPassword(Password, Salt, TARGET_HASH_PASSWORD_VERSION);
            if(Hash == null)
            {
                return false;
            }

            // For example, true gives 1 and false gives 0.
            int iFlags = CalculateFlags(flagMustChangePassword);
            
            using(SqlCommand cmd = conn.CreateCommand())
            {
                cmd.CommandText = @"INSERT INTO [Login_Identity] ([UserId], [Database], [Server], [Salt], [Hash], [Version], [Flags], [LastPasswordChange]) VALUES (
@USERID, @DATABASE, @SERVER, @SALT, @HASH, @VERSION, @FLAGS, @LASTCHANGED)";
                // UserId and Server are stored upper-cased and Database as given, so the stored
                // form of each key field depends on this insert.
                cmd.Parameters.Add(new SqlParameter("@USERID", System.Data.SqlDbType.VarChar) { SqlValue = UserId.ToUpperInvariant() });
                cmd.Parameters.Add(new SqlParameter("@DATABASE", System.Data.SqlDbType.VarChar) { SqlValue = Database });
                cmd.Parameters.Add(new SqlParameter("@SERVER", System.Data.SqlDbType.VarChar) { SqlValue = Server.ToUpperInvariant() });
                cmd.Parameters.Add(new SqlParameter("@SALT", Salt));
                cmd.Parameters.Add(new SqlParameter("@HASH", Hash));
                cmd.Parameters.Add(new SqlParameter("@VERSION", TARGET_HASH_PASSWORD_VERSION));
                cmd.Parameters.Add(new SqlParameter("@FLAGS", iFlags));
                // The change time is stored in UTC.
                cmd.Parameters.Add(new SqlParameter("@LASTCHANGED", DateTime.UtcNow));

                int iRowCount = cmd.ExecuteNonQuery();
                bInsertSuccess = (iRowCount == 1);
            }

            return bInsertSuccess;
        }

        /// <summary>
        /// Counts matching rows and returns true only when the count is exactly one; zero rows or
        /// invalid input give false. ExecuteScalar's result is cast straight to int, which fits the
        /// integer that COUNT returns.
        /// </summary>
        internal static bool UserExists(SqlConnection conn, String UserId, String Database, String Server)
        {
            bool bExists = false;

            if(String.IsNullOrEmpty(UserId) || String.IsNullOrEmpty(Database) || String.IsNullOrEmpty(Server))
            {
                return false;
            }
            if(UserId.Length > 12 || Database.Length > 256 || Server.Length > 128)
            {
                return false;
            }

            using(SqlCommand cmd = conn.CreateCommand())
            {
                cmd.CommandText = @"SELECT COUNT(0) FROM [Login_Identity] 
WHERE [UserId] = @USERID AND [Database] = @DATABASE AND [Server] = @SERVER";
                cmd.Parameters.Add(new SqlParameter("@USERID", System.Data.SqlDbType.VarChar) { SqlValue = UserId });
                cmd.Parameters.Add(new SqlParameter("@DATABASE", System.Data.SqlDbType.VarChar) { SqlValue = Database });
                cmd.Parameters.Add(new SqlParameter("@SERVER", System.Data.SqlDbType.VarChar) { SqlValue = Server });

                int rowCount = (int)cmd.ExecuteScalar();

                bExists = (rowCount == 1);
            }

            return bExists;
        }

        /// <summary>
        /// Deletes the one identity row for the key and returns true only when exactly one row was
        /// removed. ChangePassword relies on that result to decide whether to insert the
        /// replacement.
        /// </summary>
        internal static bool DeprovisionUser(SqlConnection conn, String UserId, String Database, String Server)
        {
            bool bDelSuccess = false;

            if(String.IsNullOrEmpty(UserId) || String.IsNullOrEmpty(Database) || String.IsNullOrEmpty(Server))
            {
                return false;
            }
            if(UserId.Length > 12 || Database.Length > 256 || Server.Length > 128)
            {
                return false;
            }

            using(SqlCommand cmd = conn.CreateCommand())
            {
                cmd.CommandText = @"DELETE FROM [Login_Identity] 
WHERE [UserId] = @USERID AND [Database] = @DATABASE AND [Server] = @SERVER";
                cmd.Parameters.Add(new SqlParameter("@USERID", System.Data.SqlDbType.VarChar) { SqlValue = UserId });
                cmd.Parameters.Add(new SqlParameter("@DATABASE", System.Data.SqlDbType.VarChar) { SqlValue = Database });
                cmd.Parameters.Add(new SqlParameter("@SERVER", System.Data.SqlDbType.VarChar) { SqlValue = Server });

                int rowCount = cmd.ExecuteNonQuery();

                bDelSuccess = (rowCount == 1);
            }

            return bDelSuccess;
        }

        /// <summary>
        /// Removes every identity for the database regardless of user or server. It returns true
        /// after the delete runs whether it removed zero rows or many, and false only for an empty
        /// or over-long database name.
        /// </summary>
        internal static bool DeprovisionAllUsers(SqlConnection conn, String Database)
        {
            if(String.IsNullOrEmpty(Database))
            {
                return false;
            }
            else if(Database.Length > 256)
            {
                return false;
            }

            using(SqlCommand cmd = conn.CreateCommand())
            {
                cmd.CommandText = @"DELETE FROM [Login_Identity] 
WHERE [Database] = @DATABASE";
                cmd.Parameters.Add(new SqlParameter("@DATABASE", System.Data.SqlDbType.VarChar) { SqlValue = Database });

                cmd.ExecuteNonQuery();
            }

            return true;
        }

        /// <summary>
        /// The old password must verify through CheckHashSalt before anything changes; a wrong
        /// password returns false without opening a transaction. The row is then deleted and
        /// reinserted with a new salt, hash and flags, and LastPasswordChange is reset.
        /// </summary>
        internal static bool ChangePassword(SqlConnection conn, String UserId, String Database, String Server, String OldPassword, string NewPassword, bool flagMustChangePassword)
        {
            bool bChangeSuccess = false;

            bool oldflagMustChangePassword = false;
            if (CheckHashSalt(conn, UserId, Database, Server, OldPassword, ref oldflagMustChangePassword))
            {
                // The delete and the insert that replaces it are one transaction: a failed insert keeps the old identity.
                ExecuteTransactionStatement(conn, "BEGIN TRANSACTION");
                try
                {
                    // The insert runs only if exactly one row was deleted, so a missing or
                    // duplicated row leaves bChangeSuccess false and triggers a rollback.
                    if (DeprovisionUser(conn, UserId, Database, Server))
                    {
                        bChangeSuccess = ProvisionUser(conn, UserId, Database, Server, NewPassword, flagMustChangePassword);
                    }
                }
                finally
                {
                    // Runs even when an exception escapes; bChangeSuccess is still false then, so
                    // the work is rolled back before the exception propagates.
                    ExecuteTransactionStatement(conn, bChangeSuccess ? "COMMIT" : "ROLLBACK");
                }
            }

            return bChangeSuccess;
        }

        /// <summary>
        /// Sets a new password without checking the old one. A missing user is not an error: the
        /// row is simply inserted. Success depends only on ProvisionUser, so invalid input or a
        /// failed insert rolls back any delete.
        /// </summary>
        internal static bool ChangePasswordAsAdmin(SqlConnection conn, String UserId, String Database, String Server, string NewPassword, bool flagMustChangePassword)
        {
            bool bChangeSuccess = false;

            // The delete and the insert that replaces it are one transaction: a failed insert keeps the old identity.
            ExecuteTransactionStatement(conn, "BEGIN TRANSACTION");
            try
            {
                if (UserExists(conn, UserId, Database, Server))
                {
                    // Its result is ignored; if the delete removed nothing, the following insert
                    // still decides whether the transaction commits.
                    DeprovisionUser(conn, UserId, Database, Server);
                }
                bChangeSuccess = ProvisionUser(conn, UserId, Database, Server, NewPassword, flagMustChangePassword);
            }
            finally
            {
                ExecuteTransactionStatement(conn, bChangeSuccess ? "COMMIT" : "ROLLBACK");
            }

            return bChangeSuccess;
        }

        /// <summary>
        /// Executes a bare SQL statement on the shared connection. The transaction commands above
        /// are plain statements, so the commands in between take part in the transaction without
        /// setting a SqlTransaction object.
        /// </summary>
        private static void ExecuteTransactionStatement(SqlConnection conn, string statement)
        {
            using (SqlCommand cmd = conn.CreateCommand())
            {
                cmd.CommandText = statement;
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Packs the boolean options into the Flags integer; at present only the must-change bit
        /// can be set.
        /// </summary>
        internal static int CalculateFlags(bool flagMustChangePassword)
        {
            int flag = 0;
            if (flagMustChangePassword)
            {
                flag = flag | FlagMustChangePassword;
            }
            return flag;
        }

        /// <summary>
        /// Tests the must-change bit, ignoring other bits. For example, 3 and 1 give true while 2
        /// and 0 give false.
        /// </summary>
        internal static void ParseFlags(int flag, ref bool flagMustChangePassword)
        {
            flagMustChangePassword = ((flag & FlagMustChangePassword) == FlagMustChangePassword);
        }

        /// <summary>
        /// Verifies Password by rehashing it with the stored salt and stored version and comparing
        /// the result byte for byte with the stored hash. flagMustChangePassword is reset to false
        /// first and only set from the row when a hash was computed. An unknown user, invalid
        /// input, an unsupported version or an empty salt or hash all return false. Any database or
        /// read error is replaced by a TokenInsertException.
        /// </summary>
        internal static bool CheckHashSalt(SqlConnection conn, String UserId, String Database, String Server, String Password, ref bool flagMustChangePassword)
        {
            bool bValidCred = false;

            flagMustChangePassword = false;
            if(String.IsNullOrEmpty(UserId) || String.IsNullOrEmpty(Database) || String.IsNullOrEmpty(Server) || String.IsNullOrEmpty(Password))
            {
                return false;
            }
            else if(UserId.Length > 12 || Database.Length > 256 || Server.Length > 128)
            {
                return false;
            }

            try
            {
                using(SqlCommand cmd = conn.CreateCommand())
                {
                    cmd.CommandText = @"SELECT [Salt], [Hash], [Version], [Flags], [LastPasswordChange] FROM [Login_Identity]
WHERE [UserId] = @USERID AND [Database] = @DATABASE AND [Server] = @SERVER";
                    cmd.Parameters.Add(new SqlParameter("@USERID", System.Data.SqlDbType.VarChar) { SqlValue = UserId });
                    cmd.Parameters.Add(new SqlParameter("@DATABASE", System.Data.SqlDbType.VarChar) { SqlValue = Database });
                    cmd.Parameters.Add(new SqlParameter("@SERVER", System.Data.SqlDbType.VarChar) { SqlValue = Server });

                    using(SqlDataReader rdr = cmd.ExecuteReader())
                    {
                        if(rdr.Read())
                        {
                            byte[] Salt = rdr.GetSqlBytes(0).Value;
                            byte[] Hash = rdr.GetSqlBytes(1).Value;
                            // Version and Flags are read as 16-bit integers and then widened to
                            // int.
                            int version = rdr.GetInt16(2);
                            int flags = rdr.GetInt16(3);
                            // Read but not used in deciding the result.
                            DateTime lastModified = rdr.GetDateTime(4);

                            if(version > 0 && Salt != null && Salt.Length > 0 && Hash != null && Hash.Length > 0)
                            {
                                // Hashing with the stored version, not the target version, lets
                                // older rows still verify.
                                byte[] NewPasswordHash = HashPassword(Password, Salt, version);

                                if(NewPasswordHash != null)
                                {
                                    bValidCred = ByteArrayCompare(Hash, NewPasswordHash);

                                    // Flags are parsed whether or not the password matched, so a
                                    // caller must check the return value before acting on the
                                    // flag.
                                    ParseFlags(flags, ref flagMustChangePassword);

                                    if (version < FORCE_PASSWORD_CHANGE_BELOW_VERSION)
                                    {
                                        // Require user to change password if password version is lower than target version.
                                        flagMustChangePassword = true;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw new TokenInsertException();
            }

            return bValidCred;
        }

        /// <summary>
        /// Returns false on a length difference, otherwise compares bytes in order and stops at the
        /// first mismatch.
        /// </summary>
        private static bool ByteArrayCompare(byte[] a1, byte[] a2)
        {
            if(a1.Length != a2.Length)
            {
                return false;
            }

            for(int i=0; i < a1.Length; i++)
            {
                if(a1[i] != a2[i])
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Derives a key with PBKDF2 through Rfc2898DeriveBytes; with the default HMAC-SHA1 it
        /// yields HASH_DATA_BYTE_SIZE bytes. Any version other than 1 returns null, which callers
        /// treat as failure. The iteration count is part of the stored format, so changing it
        /// changes every hash computed for version 1.
        /// </summary>
        private static byte[] HashPassword(string Password, byte[] Salt, int Version)
        {
            byte[] Hash = null;

            switch(Version)
            {
                case 1:
                    string PasswordAlt = Password;

                    // Only the first 4096 characters are hashed, so two passwords that share those
                    // characters give the same hash.
                    if(PasswordAlt.Length > 4096)
                    {
                        PasswordAlt = PasswordAlt.Substring(0, 4096);
                    }

                    Rfc2898DeriveBytes pdb = new Rfc2898DeriveBytes(PasswordAlt, Salt);
                    pdb.IterationCount = 22915; // Must be at least 20000
                    Hash = pdb.GetBytes(HASH_DATA_BYTE_SIZE);
                    break;
            }

            return Hash;
        }

        /// <summary>
        /// Fills a buffer of the requested length from the cryptographic random number generator; a
        /// new salt is made for every provisioned or changed password.
        /// </summary>
        private static byte[] GenerateSalt(int length)
        {
            byte[] salt = new byte[length];

            using(RNGCryptoServiceProvider provider = new RNGCryptoServiceProvider())
            {
                provider.GetBytes(salt);
            }

            return salt;
        }
    }
    /// <summary>
    /// Data holder with settable properties for one IdP entry, as returned by LoginManager.GetIdps.
    /// </summary>
    public class IdPInfo
    {
        public IdPInfo() { }

        /// <summary>Gets or sets the ID of this IdP</summary>
        public string Id { get; set; }
        /// <summary>Gets or sets the name of this IdP</summary>
        public string Name { get; set; }
        public int Status { get; set; }
        /// <summary>Gets or sets the base URL for logging in to this IdP</summary>
        public string Login { get; set; }
    }
    /// <summary>
    /// Holds a reversible hex text encoding, Do and Undo, plus a parser for semicolon-separated
    /// login strings. The counter and random generator are static and shared by all callers of Do.
    /// </summary>
    internal class LegacyOAuthRefresh
    {
        private static long icounter = 0;
        private static Random rnd = new Random();

        /// <summary>
        /// Maps a hex digit in either case to its value; any other character maps to 0 rather than
        /// failing.
        /// </summary>
        private static int HexToInt(char HexChar)
        {
            switch(HexChar)
            {
                case '0': return 0;
                case '1': return 1;
                case '2': return 2;
                case '3': return 3;
                case '4': return 4;
                case '5': return 5;
                case '6': return 6;
                case '7': return 7;
                case '8': return 8;
                case '9': return 9;
                case 'a': return 10;
                case 'A': return 10;
                case 'b': return 11;
                case 'B': return 11;
                case 'c': return 12;
                case 'C': return 12;
                case 'd': return 13;
                case 'D': return 13;
                case 'e': return 14;
                case 'E': return 14;
                case 'f': return 15;
                case 'F': return 15;
            }

            return 0;
        }

        // Returns an encrypted version of the passed in string.
        internal static string Do(string s)
        {
            // Output layout: a key of decimal digits, the delimiter 'z', then two hex digits per
            // input character. The key is eight random non-negative numbers followed by the
            // incremented counter, so it contains only digits and never a 'z'.
            int Seed;
            StringBuilder sb = new StringBuilder(255);

            // First generate 8 random numbers.
            int iCntr;
            for (iCntr = 0; iCntr < 8; iCntr++)
            {
                sb.AppendFormat("{0}", rnd.Next());
            }

            // Build a unique string out of the series number for this application
            sb.AppendFormat("{0}", ++icounter);

            // Seed is the key length, so each character of the input is XORed with key characters
            // in turn.
            Seed = sb.Length;
            // Append a "z". This will serve as our delimiter
            sb.Append("z");

            // Encrypt the password based on the numbers we've created.
            // The second numbers in the series of numbers will serve as our seed
            int i = Seed;
            foreach(char c in s)
            {
                if(++i >= Seed)
                {
                    i = 0;
                }

                // For example, 'A' (0x41) XORed with the key digit '1' (0x31) gives 0x70, written
                // as "70".
                sb.AppendFormat("{0:X2}", ((short)c ^ (short)sb[i]));
            }

            return sb.ToString();
        }

        // Returns our unencrypted version of the string
        internal static string Undo(string e)
        {
            // Reverses Do by taking everything before the first 'z' as the key and XORing each
            // two-hex-digit value with key characters from index 0 onward. Input without a 'z'
            // throws.
            string sRet = "";

            // Find our delimiter
            int idx = e.IndexOf("z");
            if(idx < 0)
            {
                throw new Exception();
            }

            // Decrypt, decrypt=encrypt.
            // We know that the numbers up to our delimiter where the encryption formula.
            // Therefore we'll use these as our seed.
            string s2 = e.Substring(0, idx);
            // Starting i at the key length makes the first loop pass wrap it to 0, which matches
            // the order Do used.
            int i = s2.Length;
        
            // To decrypt, everything after the delimiter are the string.
            string pass2 = e.Substring(idx + 1);

            // The characters are converted to hex
            // Therefore we use two characters (which is the same as one entry here) for the decryption
            for(int i2 = 0; i2 < (pass2.Length / 2); i2++)
            {
                if(i >= s2.Length)
                {
                    i = 0;
                }
                int iCharHi = (HexToInt(pass2[2 * i2]) * 16);
                int iCharLo = HexToInt(pass2[(2 * i2) + 1]);
                int iCharVal = iCharHi + iCharLo;
                // Continuing the example from Do, "70" gives 0x70, and 0x70 XOR '1' (0x31) gives
                // 0x41, 'A'. Only the low seven bits of each decoded value are kept before the
                // XOR.
                sRet += (char)((iCharVal & 0x7F) ^ s2[i]);++i;
            }

            return sRet;
        }

        /// <summary>
        /// Pulls the values after "DATABASE=", "SERVER=" and "UID=" up to the next ';'. A key that
        /// is absent or not followed by ';' leaves its output null, and matching is case-sensitive
        /// on the first occurrence. For example, "SERVER=S1;DATABASE=AB;UID=JOE_AB;" gives Server
        /// "S1", Database "AB" and UserId "JOE".
        /// </summary>
        internal static void Parse(string loginString, out string UserId, out string Database, out string Server)
        {
            UserId = null;
            Database = null;
            Server = null;

            //DATABASE
            int iDatabaseStart = loginString.IndexOf("DATABASE=");

            if(iDatabaseStart >= 0)
            {
                iDatabaseStart = iDatabaseStart + 9;

                int iDatabaseEnd = loginString.IndexOf(";", iDatabaseStart);
                if(iDatabaseEnd >= 0)
                {
                    Database = loginString.Substring(iDatabaseStart, iDatabaseEnd-iDatabaseStart);
                }
            }

            //SERVER
            int iServerStart = loginString.IndexOf("SERVER=");

            if(iServerStart >= 0)
            {
                iServerStart = iServerStart + 7;

                int iServerEnd = loginString.IndexOf(";", iServerStart);
                if(iServerEnd >= 0)
                {
                    Server = loginString.Substring(iServerStart, iServerEnd-iServerStart);
                }
            }

            //UID
            int iUIDStart = loginString.IndexOf("UID=");

            if(iUIDStart >= 0)
            {
                iUIDStart = iUIDStart + 4;

                int iUIDEnd = loginString.IndexOf(";", iUIDStart);
                if(iUIDEnd >= 0)
                {
                    UserId = loginString.Substring(iUIDStart, iUIDEnd-iUIDStart);

                    // The database suffix is stripped from the user ID only when Database was
                    // parsed and non-empty, so the DATABASE value must be found for this to apply.
                    if(!String.IsNullOrEmpty(Database))
                    {
                        if(UserId.EndsWith("_"+Database))
                        {
                            UserId = UserId.Substring(0, UserId.Length - Database.Length - 1);
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// Opens a new connection for each call, using the connection string GetConnectionString
    /// selects. Failure-table methods swallow exceptions, so callers get no error, only empty or
    /// default results.
    /// </summary>
    public class LoginManager
    {
        /// <summary>
        /// Orders by DisplayName using string.CompareTo, which is culture-sensitive.
        /// </summary>
        private static int SortByDatabaseName(DatabaseInfo a, DatabaseInfo b)
        {
            return a.DisplayName.CompareTo(b.DisplayName);
        }

        // Get the list of available AddressBooks, sorted by display name.
        public static List<DatabaseInfo> GetDatabaseList(bool bWindowsAuthentication)
        {
            // The list from ReadAddressBookList is sorted in place before it is returned.
            List<DatabaseInfo> adrbooklist = NetGlobalAccess.ReadAddressBookList(bWindowsAuthentication);
            adrbooklist.Sort(new Comparison<DatabaseInfo>(SortByDatabaseName));

            return adrbooklist;
        }

        /// <summary>
        /// Returns the first entry the lookup yields, or null when it yields none.
        /// </summary>
        public static DatabaseInfo GetDatabaseByDatabaseId(string database, bool bWindowsAuthentication)
        {
            List<DatabaseInfo> adrbooklist = NetGlobalAccess.ReadAddressBookList(database, bWindowsAuthentication);
            if(adrbooklist.Count > 0)
            {
                return adrbooklist[0];
            }
            return null;
        }

        public static List<IdPInfo> GetIdps(string database)
        {
            return NetGlobalAccess.ReadIdpList(database, false);
        }

        /// <summary>
        /// Fetches both configured connection strings and returns the Windows-authentication one
        /// when requested, otherwise the other one.
        /// </summary>
        internal static string GetConnectionString(bool windowsAuthentication)
        {
            string ConnectionString = "";
            string WindowsAuthConnectionString = "";
            NetMxToken.GetMaConfigConnectionStrings(ref ConnectionString, ref WindowsAuthConnectionString);

            string localConnectionString = "";
            if(windowsAuthentication == true)
            {
                localConnectionString = WindowsAuthConnectionString;
            }
            else
            {
                localConnectionString = ConnectionString;
            }

            return localConnectionString;
        }

        public enum AppType { ValrariaWebData, WebAccess, ValrariaAdministrator, ValrariaMobile, SystemService, WindowsAdmin, OutlookSync };
        /// <summary>
        /// Public static fields, not constants, so any code can change the defaults that
        /// ReadSecuritySettings starts from.
        /// </summary>
        public static int DefaultFailureCount = 5;
        public static int DefaultFailureExpireMinutes = 30;

        /// <summary>
        /// Set once per process after the first creation attempt, checked both outside and inside
        /// the lock. After that the table is never checked again, even if the first attempt threw
        /// and its exception was swallowed.
        /// </summary>
        private static bool failuresTableCreated = false;
        private static Object failuresTableCreatedLock = new object();

        /// <summary>
        /// Creates Login_Failures_Tbl with a clustered index on Database and User_Id when the table
        /// is not already there. The IF NOT EXISTS guard makes the batch do nothing on a database
        /// that already has the table.
        /// </summary>
        internal static void CreateFailuresTableIfNotExist(bool windowsAuthentication)
        {
            if(failuresTableCreated)
            {
                return;
            }

            lock(failuresTableCreatedLock)
            {
                if(failuresTableCreated)
                {
                    return;
                }

                string localConnectionString = GetConnectionString(windowsAuthentication);

                try
                {
                    using(SqlConnection myConnection = new SqlConnection(localConnectionString))
                    {
                        myConnection.Open();

                        SqlCommand cmd     = myConnection.CreateCommand();
                        cmd.CommandText    = "IF not exists (select * from sysobjects where id = object_id(N'dbo.Login_Failures_Tbl') and OBJECTPROPERTY(id, N'IsUserTable') = 1)\r\nBEGIN\r\n";
                        cmd.CommandText += "CREATE TABLE dbo.Login_Failures_Tbl(\r\n";
                        cmd.CommandText += "       -- identity fields\r\n";
                        cmd.CommandText += "       [Record_Id]                int                               IDENTITY(1,1) NOT NULL,\r\n";
                        cmd.CommandText += "       -- data\r\n";
                        cmd.CommandText += "       [Create_Date]        datetime                   NOT NULL DEFAULT(getdate()),\r\n";
                        // If no value is given, Application defaults to the connection's
                        // application name; AddFailureAttemptUserInfo always supplies one.
                        cmd.CommandText += "       [Application]        varchar(128)         NOT NULL DEFAULT(app_name()),\r\n";
                        cmd.CommandText += "       [Database]                 varchar(128)         NOT NULL,\r\n";
                        cmd.CommandText += "       [User_Id]                  varchar(12)                NOT NULL\r\n";
                        cmd.CommandText += ") ON [PRIMARY]\r\n\r\n";
                        cmd.CommandText += "CREATE CLUSTERED INDEX Login_Failures_Tbl_Key_1 ON dbo.Login_Failures_Tbl( [Database] ASC, [User_Id] ASC )\r\nEND";
                        cmd.ExecuteNonQuery();

                        // Close the connection
                        myConnection.Close();
                    }
                }
                catch(Exception)
                {
                }

                failuresTableCreated = true;
            }
        }

        /// <summary>
        /// Adds one failure row stamped with the current UTC time. The user ID is upper-cased so
        /// that counts group per user regardless of case. Any error, including a missing table, is
        /// swallowed and the failure goes unrecorded.
        /// </summary>
        public static void AddFailureAttemptUserInfo(bool windowsAuthentication, String abName, String AppName, String userID)
        {
            string localConnectionString = GetConnectionString(windowsAuthentication);

            try
            {
                using(SqlConnection myConnection = new SqlConnection(localConnectionString))
                {
                    myConnection.Open();

                    string cmdText = "INSERT INTO dbo.Login_Failures_Tbl ([Database], [User_Id], [Application], [Create_Date]) VALUES(@param1,@param2,@param3,@param4)";
                    SqlCommand cmd = new SqlCommand(cmdText, myConnection);

                    cmd.Parameters.Add("@param1", SqlDbType.VarChar, 128).Value = abName;
                    cmd.Parameters.Add("@param2", SqlDbType.VarChar, 12 ).Value = userID.ToUpper();
                    cmd.Parameters.Add("@param3", SqlDbType.VarChar, 128).Value = AppName;
                    cmd.Parameters.Add("@param4", SqlDbType.DateTime).Value     = DateTime.UtcNow;

                    cmd.CommandType = CommandType.Text;
                    cmd.ExecuteNonQuery();

                    // Close the connection
                    myConnection.Close();
                }
            }
            catch(Exception)
            {
            }
        }

        //Delete all failure attempted user info
        public static void DeleteFailureAttemptUserInfo(bool windowsAuthentication, String abName, String userID)
        {
            string localConnectionString = GetConnectionString(windowsAuthentication);

            try
            {
                using(SqlConnection myConnection = new SqlConnection(localConnectionString))
                {
                    myConnection.Open();

                    SqlCommand cmd  = myConnection.CreateCommand();
                    cmd.CommandText = "DELETE FROM dbo.Login_Failures_Tbl WHERE [Database] = @param1 AND [User_Id] = @param2";
                    cmd.Parameters.Add("@param1", SqlDbType.VarChar, 128).Value = abName;
                    cmd.Parameters.Add("@param2", SqlDbType.VarChar, 12).Value  = userID.ToUpper();
                    cmd.ExecuteNonQuery();

                    // Close the connection
                    myConnection.Close();
                }
            }
            catch (Exception)
            {
            }
        }

        //Get failure attempted user info
        public static FailureUserInfo GetFailureUserInfo(bool windowsAuthentication, String abName, String userID)
        {
            string localConnectionString = GetConnectionString(windowsAuthentication);

            FailureUserInfo failureUserInfo = null;
            try
            {
                using(SqlConnection myConnection = new SqlConnection(localConnectionString))
                {
                    myConnection.Open();

                    SqlCommand cmd = myConnection.CreateCommand();
                    cmd.CommandText = "SELECT COUNT(Record_Id) as Failures, MAX(Create_Date) as LastFailedLogin\r\nFROM\r\n       dbo.Login_Failures_Tbl\r\nWHERE\r\n       [Database] = @param1 AND [User_Id] = @param2\r\nGROUP BY\r\n       [Database], [User_Id]";
                    cmd.Parameters.Add("@param1", SqlDbType.VarChar, 128).Value = abName;
                    cmd.Parameters.Add("@param2", SqlDbType.VarChar, 12).Value = userID.ToUpper();
                    SqlDataReader sqlReader = cmd.ExecuteReader();

                    if (sqlReader.Read())
                    {
                        int failureNum = sqlReader.GetInt32(0);
                        DateTime failureDateTime = sqlReader.GetDateTime(1);
                        // The stored UTC value comes back with unspecified kind, which ToLocalTime
                        // treats as UTC, so the result is local time and matches DateTime.Now in
                        // IsLockedout.
                        failureDateTime = failureDateTime.ToLocalTime();

                        failureUserInfo = new FailureUserInfo(userID.ToUpper(), failureNum, failureDateTime);
                    }
                    sqlReader.Close();

                    // Close the connection
                    myConnection.Close();
                }
            }
            catch (Exception)
            {
            }

            return failureUserInfo;
        }

        //Get all failure attempted user infos by address book
        public static List<FailureUserInfo> GetAllFailureUserInfoByAB(bool windowsAuthentication, String abName)
        {
            string localConnectionString = GetConnectionString(windowsAuthentication);

            FailureUserInfo failureUserInfo = null;
            List<FailureUserInfo> failureUserInfos = new List<FailureUserInfo>();
            try
            {
                using(SqlConnection myConnection = new SqlConnection(localConnectionString))
                {
                    myConnection.Open();

                    SqlCommand cmd = myConnection.CreateCommand();
                    cmd.CommandText = "SELECT COUNT(Record_Id) as Failures, [User_Id], MAX(Create_Date) as LastFailedLogin\r\nFROM\r\n       dbo.Login_Failures_Tbl\r\nWHERE\r\n       [Database] = @param1\r\nGROUP BY\r\n       [Database], [User_Id]";
                    cmd.Parameters.Add("@param1", SqlDbType.VarChar, 128).Value = abName;
                    SqlDataReader sqlReader = cmd.ExecuteReader();

                    while (sqlReader.Read())
                    {
                        int failureNum = sqlReader.GetInt32(0);
                        string userID = sqlReader.GetString(1);
                        DateTime failureDateTime = sqlReader.GetDateTime(2);
                        failureDateTime = failureDateTime.ToLocalTime();

                        failureUserInfo = new FailureUserInfo(userID, failureNum, failureDateTime);
                        failureUserInfos.Add(failureUserInfo);
                    }
                    sqlReader.Close();

                    // Close the connection
                    myConnection.Close();
                }
            }
            catch (Exception)
            {
            }

            return failureUserInfos;
        }

        /// <summary>
        /// Starts every output at its default and overrides it only from non-empty MaConfig values
        /// for the workspace. The first two settings and the two password settings are applied as
        /// pairs, needing both values present. Parsing assigns in order, so with "7" and "abc"
        /// maxAttempts becomes 7 while lockduration stays 30. The blacklist is on only for a value
        /// parsing to 1.
        /// </summary>
        internal static void ReadSecuritySettings(bool windowsAuthentication, string abName, out int maxAttempts, out int lockduration, out int minPasswordLength, out int minPasswordCharacterSets, out bool usePasswordBlacklist)
        {
            string localConnectionString = GetConnectionString(windowsAuthentication);

            maxAttempts = LoginManager.DefaultFailureCount;
            lockduration = LoginManager.DefaultFailureExpireMinutes;
            minPasswordLength = PasswordValidation.DefaultPasswordMinLength;
            minPasswordCharacterSets = PasswordValidation.DefaultPasswordMinCharacterSets;
            usePasswordBlacklist = PasswordValidation.DefaultUseBlacklist;

            string maxAttemptCfgRsltStr = "";
            string lockdurationCfgRsltStr = "";
            string minPasswordLengthRsltStr = "";
            string minPasswordCharacterSetsRsltStr = "";
            string usePasswordBlacklistRsltStr = "";

            try
            {
                using(SqlConnection myConnection = new SqlConnection(localConnectionString))
                {
                    myConnection.Open();

                    using(SqlCommand cmd = myConnection.CreateCommand())
                    {
                        cmd.CommandText = @"SELECT [eKey], [eValue] FROM [MaConfig] WHERE [eFile] = '' AND [eSection] = @WORKSPACE AND [eKey] IN ('Failure_Max_Attempt', 'Failure_Lockout_Duration', 'Password_Min_Length', 'Password_Min_Character_Sets', 'Password_Use_Blacklist')";

                        cmd.Parameters.Add(new SqlParameter("@WORKSPACE", SqlDbType.VarChar) { SqlValue = abName });

                        using(SqlDataReader dr = cmd.ExecuteReader())
                        {
                            // Key matching ignores case; if a key appears in several rows, the
                            // last row read wins.
                            while(dr.Read())
                            {
                                string key = dr.GetString(0);
                                string value = dr.GetString(1);

                                if(String.Compare(key, "Failure_Max_Attempt", StringComparison.InvariantCultureIgnoreCase) == 0)
                                {
                                    maxAttemptCfgRsltStr = value;
                                }
                                else if(String.Compare(key, "Failure_Lockout_Duration", StringComparison.InvariantCultureIgnoreCase) == 0)
                                {
                                    lockdurationCfgRsltStr = value;
                                }
                                else if(String.Compare(key, "Password_Min_Length", StringComparison.InvariantCultureIgnoreCase) == 0)
                                {
                                    minPasswordLengthRsltStr = value;
                                }
                                else if(String.Compare(key, "Password_Min_Character_Sets", StringComparison.InvariantCultureIgnoreCase) == 0)
                                {
                                    minPasswordCharacterSetsRsltStr = value;
                                }
                                else if(String.Compare(key, "Password_Use_Blacklist", StringComparison.InvariantCultureIgnoreCase) == 0)
                                {
                                    usePasswordBlacklistRsltStr = value;
                                }
                            }
                        }
                    }
                }
            }
            catch
            { }

            if(maxAttemptCfgRsltStr != null && maxAttemptCfgRsltStr.Length > 0 && lockdurationCfgRsltStr != null && lockdurationCfgRsltStr.Length > 0)
            {
                try
                {
                    maxAttempts = int.Parse(maxAttemptCfgRsltStr);
                    lockduration = int.Parse(lockdurationCfgRsltStr);
                }
                catch
                { }
            }

            if(minPasswordLengthRsltStr != null && minPasswordLengthRsltStr.Length > 0 && minPasswordCharacterSetsRsltStr != null && minPasswordCharacterSetsRsltStr.Length > 0)
            {
                try
                {
                    minPasswordLength = int.Parse(minPasswordLengthRsltStr);
                    minPasswordCharacterSets = int.Parse(minPasswordCharacterSetsRsltStr);
                }
                catch
                { }
            }

            if(usePasswordBlacklistRsltStr != null && usePasswordBlacklistRsltStr.Length > 0)
            {
                try
                {
                    usePasswordBlacklist = (int.Parse(usePasswordBlacklistRsltStr) == 1);
                }
                catch
                { }
            }
        }

        /// <summary>
        /// Returns Not_LockedOut when the user has fewer failures than maxAttempts or none at all.
        /// Once the count reaches the limit, it returns code 2 while the last failure is less than
        /// lockduration minutes old and code 1 afterwards. For example, with 5 failures, the last
        /// at 10:00 and 30 minutes, it returns 2 at 10:20 and 1 at 10:40.
        /// </summary>
        internal static int IsLockedout(bool windowsAuthentication, string abName, string userID, int maxAttempts, int lockduration)
        {
            int lockedOut = FailureUserInfo.Not_LockedOut;
            FailureUserInfo ufi = GetFailureUserInfo(windowsAuthentication, abName, userID);

            if (ufi != null)
            {
                if (ufi.NumFailures >= maxAttempts)
                {
                    lockedOut = FailureUserInfo.Excess_MaxAttempt_And_Passed_Duration;
                    DateTime withinDuration = ufi.DateTimeFailures.AddMinutes(lockduration);
                    DateTime now = DateTime.Now;
                    if (now < withinDuration)
                    {
                        lockedOut = FailureUserInfo.Excess_MaxAttempt_NOT_Passed_Duration;
                    }
                }
            }

            return lockedOut;
        }
    }

    /// <summary>
    /// Immutable pair of a user ID and an integer enabled value, both set only through the
    /// constructor.
    /// </summary>
    public class NtUserInfo
    {
        private string m_NtUser;
        private int m_NtUserEnabled;

        public NtUserInfo(String userID, int Enabled)
        {
            m_NtUser = userID;
            m_NtUserEnabled = Enabled;
        }

        public string NtUser
        {
            get { return m_NtUser; }
        }

        public int NtUserEnabled
        {
            get { return m_NtUserEnabled; }
        }
    }
    /// <summary>
    /// Immutable summary of one user's login failures, plus application names and the lockout
    /// result codes that IsLockedout returns.
    /// </summary>
    public class FailureUserInfo
    {
        public const string ADMIN_APP_NAME       = "WebAdmin";
        public const string EMPLOYEE_APP_NAME    = "WebAccess";
        public const string WIRELESS_APP_NAME    = "MobileAccess";
        public const string API_APP_NAME         = "API";
        public const string WINDOWSADMIN_APP_NAME  = "WindowsAdmin";
        public const string OUTLOOKSYNC_APP_NAME = "OutlookSync";

        public const int Not_LockedOut = 0;
        public const int Excess_MaxAttempt_And_Passed_Duration = 1;
        public const int Excess_MaxAttempt_NOT_Passed_Duration = 2;

        private String m_UserID;
        /// <summary>
        /// Holds local time when built by LoginManager, since the stored UTC time is converted
        /// before construction.
        /// </summary>
        private DateTime m_dateTimeFailure;
        int failureNum;

        public FailureUserInfo(String userID, int FailureNum, DateTime dateTimeFailures)
        {
            m_UserID = userID;
            m_dateTimeFailure = dateTimeFailures;
            failureNum = FailureNum;
        }

        public string UserID
        {
            get { return m_UserID; }
        }

        public int NumFailures
        {
            get { return failureNum; }
        }

        public DateTime DateTimeFailures
        {
            get { return m_dateTimeFailure; }
        }
    }
}
