/*
 * Drives the COM-facing login manager through login, Windows login, service login, token
 * revocation, identity management, password change and database checks against the configured
 * server and address book. It also calls LoginManagerSQL.LoginInternal directly, to check which
 * exceptions lie behind the false results the COM methods give. xUnit builds a new instance for
 * each test, so the com object and the dbStatus, errorCode and token fields are not shared between
 * tests. NewUser clears a user's failures and changes the initial password, so later logins are
 * not stopped by the must-change rule. Raw SQL lets the lockout test backdate a failure record.
 */
using System;
using System.Data.SqlClient;
using Valraria.Authentication;
using Xunit;

namespace Valraria.Authentication.Tests
{
    // The LoginManagerCOM jobs against the running stand-ins (stubs/crm, stubs/SqlServer), then the rules of
    // LoginManagerSQL.LoginInternal they rest on. User ids start with LMC_.
    public class LoginManagerCOMTests
    {
        const string Book = "VideoStore";
        const string Scratch = "LMC_Scratch";   // a database id only the removal test uses
        readonly LoginManagerCOM com = new LoginManagerCOM();
        /// <summary>
        /// Resolved when the class is constructed, so every test needs the address book to be
        /// listed; identities are tied to this server.
        /// </summary>
        readonly string server = LoginManager.GetDatabaseByDatabaseId(Book, false).Server;
        /// <summary>
        /// Targets for the ref outputs of the COM calls; tests check the values left by failed
        /// calls as well.
        /// </summary>
        ulong dbStatus, errorCode;
        string token;

        static string Reg(string name)
        {
            using (var key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Valraria Software\Valraria\Common\Sys"))
                return (string)key.GetValue(name);
        }

        static void Sql(string text, params object[] values)
        {
            // Always uses the service login; it runs a non-query and returns nothing.
            string connection = string.Format("SERVER={0};DATABASE={1};UID={2};PASSWORD={3}", Reg("DB_SERVER"), Reg("DB_NAME"), Reg("SERVICE_USERID"), Reg("SERVICE_PASSWORD"));
            using (var conn = new SqlConnection(connection))
            using (var cmd = new SqlCommand(text, conn))
            {
                conn.Open();
                for (int i = 0; i < values.Length; i++)
                    cmd.Parameters.AddWithValue("@P" + i, values[i]);
                cmd.ExecuteNonQuery();
            }
        }

        // A user with a usable password and no failures recorded.
        string NewUser(string userId, string password)
        {
            // Clears any failure count left by an earlier run, so that a lockout never blocks the
            // login under test.
            LoginManager.DeleteFailureAttemptUserInfo(false, Book, userId);
            // A new identity with a password must change it before it can log in, which is why the
            // password is changed straight after.
            Assert.True(com.AddIdentityDbManagement(server, Book, userId, "Temp.Pass1"));
            com.ChangePassword(Book, server, userId, password, false);
            return userId;
        }

        /// <summary>
        /// Gives 'server|database|user' for a token that resolves, or null; a new COM instance
        /// keeps the lookup apart from the one that issued the token.
        /// </summary>
        string Identity(string tok)
        {
            string srv = null, db = null, uid = null;
            return new LoginManagerCOM().GetIdentity(tok, ref srv, ref db, ref uid) ? srv + "|" + db + "|" + uid : null;
        }

        static string LoginInternal(string book, string userId, string password)
        {
            ulong status = 0;
            // Uses a SQL-login token manager and the WindowsAdmin app type; the status is
            // discarded, so callers see only a token or an exception.
            return LoginManagerSQL.LoginInternal(TokenManager.ConstructTokenManager(false), book, userId, password, false, LoginManager.AppType.WindowsAdmin, "", "", ref status);
        }

        [Fact]
        public void Login_StoredIdentity_GivesTokenWithIdentity()
        {
            NewUser("LMC_LOGIN", "Video.Store7");
            // The id is given in lower case yet comes back upper case, so login matches ids
            // without case.
            Assert.True(com.Login(Book, "lmc_login", "Video.Store7", ref dbStatus, ref errorCode, ref token));
            Assert.EndsWith("s", token);
            Assert.Equal(server + "|" + Book + "|LMC_LOGIN", Identity(token));
            Assert.Equal(0UL, dbStatus);
        }

        [Fact]
        public void Login_WrongPassword_IsFalseAndCounted()
        {
            NewUser("LMC_WRONG", "Video.Store7");
            Assert.False(com.Login(Book, "LMC_WRONG", "Video.Store8", ref dbStatus, ref errorCode, ref token));
            // A wrong password gives false with error code 0, unlike an unknown address book,
            // which gives 8001; it also records one failure.
            Assert.Equal(0UL, errorCode);
            Assert.Equal(1, LoginManager.GetFailureUserInfo(false, Book, "LMC_WRONG").NumFailures);
        }

        [Fact]
        public void Login_UnknownAddressBook_Gives8001()
        {
            Assert.False(com.Login("LMC_NoSuchBook", "LMC_LOGIN", "Video.Store7", ref dbStatus, ref errorCode, ref token));
            Assert.Equal(8001UL, errorCode);
            Assert.Equal(LoginManagerSQL.DBSTATUS_NOT_AVAILABLE, dbStatus);
            // The same case through LoginInternal throws DBNotAvailableException, while Login
            // above gave 8001 and DBSTATUS_NOT_AVAILABLE.
            Assert.Throws<DBNotAvailableException>(() => LoginInternal("LMC_NoSuchBook", "LMC_LOGIN", "Video.Store7"));
        }

        [Fact]
        public void LoginAuthAndLoginServiceAuth_UseTheTiedWindowsAccount()
        {
            // An empty password ties the identity to the Windows account running the test, which
            // LoginAuth then uses with no user id given.
            Assert.True(com.AddIdentityDbManagement(server, Book, "LMC_WIN", ""));
            Assert.True(com.LoginAuth(Book, ref dbStatus, ref errorCode, ref token));
            Assert.EndsWith("w", token);
            Assert.Equal(server + "|" + Book + "|LMC_WIN", Identity(token));
            string serviceToken = null;
            // The service login with no user id resolves to the same Windows-tied identity.
            Assert.True(com.LoginServiceAuth(Book, ref serviceToken));
            Assert.Equal(server + "|" + Book + "|LMC_WIN", Identity(serviceToken));
        }

        [Fact]
        public void LoginService_NamedUserWithIdentity()
        {
            NewUser("LMC_SERVICE", "Video.Store7");
            Assert.True(com.LoginService(Book, "LMC_SERVICE", ref token));
            Assert.Equal(server + "|" + Book + "|LMC_SERVICE", Identity(token));
            // An unknown user gives false instead of a token.
            Assert.False(com.LoginService(Book, "LMC_NOBODY", ref token));
        }

        [Fact]
        public void RevokeAccessToken_RevokesOnesOwnTokensNotAnotherUsers()
        {
            NewUser("LMC_REV1", "Video.Store7");
            NewUser("LMC_REV2", "Video.Store7");
            string other = null;
            Assert.True(com.Login(Book, "LMC_REV1", "Video.Store7", ref dbStatus, ref errorCode, ref token));
            Assert.True(com.Login(Book, "LMC_REV2", "Video.Store7", ref dbStatus, ref errorCode, ref other));
            // Revocation checks that the token belongs to the named user: naming another user is
            // refused, and that user's own token keeps working.
            Assert.False(com.RevokeAccessToken(token, "LMC_REV2"));
            Assert.NotNull(Identity(other));
            Assert.True(com.RevokeAccessToken(token, "LMC_REV1"));
            Assert.Null(Identity(token));
        }

        [Fact]
        public void AddIdentityDbManagement_WithPassword_MustChangeItFirst()
        {
            LoginManager.DeleteFailureAttemptUserInfo(false, Book, "LMC_NEW");
            Assert.True(com.AddIdentityDbManagement(server, Book, "LMC_NEW", "Temp.Pass1"));
            // The initial password throws PasswordMustChangeException, which the COM Login on the
            // next line reports as false.
            Assert.Throws<PasswordMustChangeException>(() => LoginInternal(Book, "LMC_NEW", "Temp.Pass1"));
            Assert.False(com.Login(Book, "LMC_NEW", "Temp.Pass1", ref dbStatus, ref errorCode, ref token));
        }

        [Fact]
        public void ChangePassword_ChangesAnExistingIdentityOnly()
        {
            NewUser("LMC_CHANGE", "Video.Store7");
            Assert.True(com.ChangePassword(Book, server, "LMC_CHANGE", "Video.Store9", false));
            Assert.False(com.Login(Book, "LMC_CHANGE", "Video.Store7", ref dbStatus, ref errorCode, ref token));
            Assert.True(com.Login(Book, "LMC_CHANGE", "Video.Store9", ref dbStatus, ref errorCode, ref token));
            // An empty new password is refused, and the old password keeps working.
            Assert.False(com.ChangePassword(Book, server, "LMC_CHANGE", "", false));
            Assert.True(com.Login(Book, "LMC_CHANGE", "Video.Store9", ref dbStatus, ref errorCode, ref token));
            // Changing the password of an identity that does not exist fails, and no identity is
            // created.
            Assert.False(com.ChangePassword(Scratch, server, "LMC_NONE", "Video.Store9", false));
            Assert.False(LoginManagerSQL.IdentityExists(null, Scratch, server, "LMC_NONE", false));
        }

        [Fact]
        public void RemoveIdentitiesDbManagement_RemovesEveryIdentityOfTheDatabase()
        {
            // Two identities in the scratch database, both of which the removal must delete.
            com.AddIdentityDbManagement(server, Scratch, "LMC_RM1", "Temp.Pass1");
            com.AddIdentityDbManagement(server, Scratch, "LMC_RM2", "Temp.Pass2");
            Assert.True(com.RemoveIdentitiesDbManagement(Scratch));
            Assert.False(LoginManagerSQL.IdentityExists(null, Scratch, server, "LMC_RM1", false));
            Assert.False(LoginManagerSQL.IdentityExists(null, Scratch, server, "LMC_RM2", false));
        }

        [Fact]
        public void LoginDbManagement_GivesConnectionStringOr8001()
        {
            string connection = null;
            // The registry's system login gives a connection string that must open, with status 0.
            Assert.True(com.LoginDbManagement(server, Reg("SYSTEM_ID"), Reg("SYSTEM_AUTH"), ref dbStatus, ref errorCode, ref connection));
            Assert.Equal(0UL, dbStatus);
            using (var conn = new SqlConnection(connection))
                conn.Open();
            Assert.False(com.LoginDbManagement(server, Reg("SYSTEM_ID"), "wrong", ref dbStatus, ref errorCode, ref connection));
            Assert.Equal(8001UL, errorCode);
        }

        [Fact]
        public void AuthUpgradeCheck_FlagsADatabaseWithoutLoginTables()
        {
            // The configuration database has the login tables, so its status stays 0; the address
            // book lacks them and is flagged while the call still returns true.
            Assert.True(com.AuthUpgradeCheck(Reg("DB_NAME"), Reg("SYSTEM_ID"), Reg("SYSTEM_AUTH"), ref dbStatus));
            Assert.Equal(0UL, dbStatus);
            Assert.True(com.AuthUpgradeCheck(Book, Reg("SYSTEM_ID"), Reg("SYSTEM_AUTH"), ref dbStatus));
            Assert.Equal(LoginManagerSQL.DBSTATUS_AUTH_UPGRADE_REQUIRED, dbStatus);
        }

        [Fact]
        public void EmployDbCheck_FlagsADatabaseWithoutVersion()
        {
            // The address book passes with status 0; the configuration database is flagged
            // DBSTATUS_UPGRADE_REQUIRED, and the call still returns true.
            Assert.True(com.EmployDbCheck(server, Book, Reg("SYSTEM_ID"), Reg("SYSTEM_AUTH"), ref dbStatus));
            Assert.Equal(0UL, dbStatus);
            Assert.True(com.EmployDbCheck(server, Reg("DB_NAME"), Reg("SYSTEM_ID"), Reg("SYSTEM_AUTH"), ref dbStatus));
            Assert.Equal(LoginManagerSQL.DBSTATUS_UPGRADE_REQUIRED, dbStatus);
            // A wrong password makes the check itself return false.
            Assert.False(com.EmployDbCheck(server, Book, Reg("SYSTEM_ID"), "wrong", ref dbStatus));
        }

        [Fact]
        public void GetDatabaseVersion_ReadsTheAddressBooksVersion()
        {
            int major = 0, minor = 0, revision = 0;
            Assert.True(com.GetDatabaseVersion(Book, Reg("SYSTEM_ID"), Reg("SYSTEM_AUTH"), ref major, ref minor, ref revision));
            // Only major and minor are compared; revision is read but not checked.
            Assert.Equal(new[] { LoginManagerSQL.SUPPORTED_DB_VERSION_MAJOR, LoginManagerSQL.REQUIRED_DB_VERSION_MINOR }, new[] { major, minor });
            Assert.False(com.GetDatabaseVersion("LMC_NoSuchBook", Reg("SYSTEM_ID"), Reg("SYSTEM_AUTH"), ref major, ref minor, ref revision));
        }

        [Fact]
        public void Lockout_AfterMaxAttemptsUntilTheDurationPasses()
        {
            int maxAttempts, duration, minLength, minSets;
            bool blacklist;
            // Follows the address book's configured limit; with maxAttempts 5: four failures, one
            // success that clears the count, then five failures reach the limit.
            LoginManager.ReadSecuritySettings(false, Book, out maxAttempts, out duration, out minLength, out minSets, out blacklist);
            NewUser("LMC_LOCK", "Video.Store7");
            for (int i = 1; i < maxAttempts; i++)
                Assert.Throws<LoginException>(() => LoginInternal(Book, "LMC_LOCK", "Wrong.Pass1"));
            Assert.NotNull(LoginInternal(Book, "LMC_LOCK", "Video.Store7"));   // below the threshold; clears the count
            for (int i = 1; i <= maxAttempts; i++)
                Assert.Throws<LoginException>(() => LoginInternal(Book, "LMC_LOCK", "Wrong.Pass1"));
            // Once the count reaches maxAttempts, even the right password throws
            // LockedOutException.
            Assert.Throws<LockedOutException>(() => LoginInternal(Book, "LMC_LOCK", "Video.Store7"));

            // Backdates the record by duration plus one minute, which puts it outside the lockout
            // window; the time written is UTC.
            Sql("UPDATE Login_Failures_Tbl SET Create_Date = @P0 WHERE [Database] = @P1 AND [User_Id] = @P2",
                DateTime.UtcNow.AddMinutes(-duration - 1), Book, "LMC_LOCK");
            Assert.Throws<LoginException>(() => LoginInternal(Book, "LMC_LOCK", "Wrong.Pass1"));   // the count starts again
            Assert.NotNull(LoginInternal(Book, "LMC_LOCK", "Video.Store7"));
        }

        [Fact]
        public void Login_PasswordBreakingTheRules_MustChange()
        {
            NewUser("LMC_RULES", "abcdefghij");   // one character set
            // The rules are applied at login, so a stored password drawn from one character set
            // throws PasswordComplexityException.
            Assert.Throws<PasswordComplexityException>(() => LoginInternal(Book, "LMC_RULES", "abcdefghij"));
        }

        [Fact]
        public void Login_UnsafeUserId_Refused()
        {
            // A quote in the id is refused, and so is the 14-character id below, while the
            // 11-character LMC_SERVICE logs in elsewhere.
            Assert.Throws<LoginException>(() => LoginInternal(Book, "LMC'1", "Video.Store7"));
            Assert.Throws<LoginException>(() => LoginInternal(Book, "LMC_TOOLONGID1", "Video.Store7"));
        }
    }
}
