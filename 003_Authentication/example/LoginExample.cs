// The LoginManagerCOM jobs of the example: logins, identities and database checks as a COM client calls them.
// Start: 003_Authentication/example/run.sh login (or no argument: every job of the example).
using System;
using Valraria.Authentication;

namespace Example
{
    static partial class Program
    {
        /// <summary>
        /// At 7 characters it fits the 12-character user id limit checked in LoginManagerSQL. It is
        /// already upper case, the form in which LoginInternal stores and compares ids.
        /// </summary>
        const string LoginUser = "EXAMPLE";
        /// <summary>
        /// The user id that the current Windows account is tied to through an identity added with
        /// an empty password.
        /// </summary>
        const string WindowsUser = "EXAMPLEW";

        /// <summary>
        /// The calls build on one another. The identity is created, its password is changed until a
        /// login succeeds, failures are counted and cleared, and at the end every identity of the
        /// address book is removed, so both final logins are expected to fail.
        /// </summary>
        static void LoginManagerCOMJobs()
        {
            Console.WriteLine("===== LoginManagerCOM =====");
            var com = new LoginManagerCOM();
            // The address book's server, read with SQL authentication; it is passed to every
            // management call that takes a server.
            string abServer = LoginManager.GetDatabaseByDatabaseId(AddressBook, false).Server;
            // These ref variables are reused across calls without being reset here.
            // LoginManagerSQL only ORs flags into dbStatus, so a flag raised by one call can still
            // show in a later print.
            ulong dbStatus = 0, errorCode = 0;
            string token = null, connection = null;

            string sysUid = null, sysPwd = null;
            // The system credentials are fetched once and reused for every database check below.
            Show("GetSystemCredentials", com.GetSystemCredentials(ref sysUid, ref sysPwd) + " " + sysUid + " / " + sysPwd);
            Show("LoginDbManagement", com.LoginDbManagement(abServer, sysUid, sysPwd, ref dbStatus, ref errorCode, ref connection) + " dbStatus=" + dbStatus + " " + connection);
            // In LoginManagerSQL a failed open here adds DBSTATUS_NOT_AVAILABLE (0x1) and throws
            // DBNotAvailableException.
            Show("LoginDbManagement (wrong password)", com.LoginDbManagement(abServer, sysUid, "wrong", ref dbStatus, ref errorCode, ref connection) + " errorCode=" + errorCode + " dbStatus=" + dbStatus);
            // In the hex print, 0x8 is DBSTATUS_AUTH_UPGRADE_REQUIRED: at least one login table
            // could not be read in that database.
            foreach (string db in new[] { "MaConfig", AddressBook })
                Show("AuthUpgradeCheck(" + db + ")", com.AuthUpgradeCheck(db, sysUid, sysPwd, ref dbStatus) + " dbStatus=0x" + dbStatus.ToString("X"));
            // EmployDbCheck reads Database_Version, and a database where that read fails shows 0x2
            // (upgrade required).
            foreach (string db in new[] { AddressBook, "MaConfig" })
                Show("EmployDbCheck(" + db + ")", com.EmployDbCheck(abServer, db, sysUid, sysPwd, ref dbStatus) + " dbStatus=0x" + dbStatus.ToString("X"));
            int major = 0, minor = 0, revision = 0;
            Show("GetDatabaseVersion", com.GetDatabaseVersion(AddressBook, sysUid, sysPwd, ref major, ref minor, ref revision) + " " + major + "." + minor + "." + revision);

            Show("AddIdentityDbManagement (password)", com.AddIdentityDbManagement(abServer, AddressBook, LoginUser, "Temp.Pass1"));
            // LoginInternal throws PasswordMustChangeException when the stored must-change flag is
            // set, even though the password matched.
            Show("Login (must change password)", com.Login(AddressBook, LoginUser, "Temp.Pass1", ref dbStatus, ref errorCode, ref token) + " errorCode=" + errorCode);
            // The flag argument false clears must-change. The new password is checked against the
            // complexity rules only at login, so the next Login is expected to fail.
            Show("ChangePassword", com.ChangePassword(AddressBook, abServer, LoginUser, "password", false));
            Show("Login (password breaks the rules)", com.Login(AddressBook, LoginUser, "password", ref dbStatus, ref errorCode, ref token));
            // The result is not shown; only the following Login tells whether this password took.
            com.ChangePassword(AddressBook, abServer, LoginUser, "Video.Store7", false);
            Show("ChangePassword, Login", com.Login(AddressBook, LoginUser, "Video.Store7", ref dbStatus, ref errorCode, ref token) + " token=" + token + " dbStatus=" + dbStatus);
            // Kept apart because token is overwritten by the later logins; the revoke calls below
            // act through it.
            string loginToken = token;
            ShowIdentity(com, loginToken);
            // Each wrong password adds one failure row under the caller's app name.
            // GetFailureUserInfo returns null when no row exists, which prints as 0.
            for (int i = 1; i <= 3; i++)
            {
                bool ok = com.Login(AddressBook, LoginUser, "Wrong.Pass" + i, ref dbStatus, ref errorCode, ref token);
                FailureUserInfo failures = LoginManager.GetFailureUserInfo(false, AddressBook, LoginUser);
                Show("Login (wrong password " + i + ")", ok + " failures=" + (failures == null ? 0 : failures.NumFailures));
            }
            // LoginInternal refuses even a right password while the failure count exceeds the
            // address book's maximum and the lock duration has not passed.
            Show("Login (right password, locked out)", com.Login(AddressBook, LoginUser, "Video.Store7", ref dbStatus, ref errorCode, ref token));
            // Deleting the failure rows lifts the lockout at once.
            LoginManager.DeleteFailureAttemptUserInfo(false, AddressBook, LoginUser);
            Show("failures cleared, Login", com.Login(AddressBook, LoginUser, "Video.Store7", ref dbStatus, ref errorCode, ref token));
            // An unknown database id makes LoginInternal OR DBSTATUS_NOT_AVAILABLE (0x1) into
            // dbStatus before throwing.
            Show("Login (NoSuchBook)", com.Login("NoSuchBook", LoginUser, "Video.Store7", ref dbStatus, ref errorCode, ref token) + " errorCode=" + errorCode + " dbStatus=0x" + dbStatus.ToString("X"));
            // Cleared so the print shows only what LoginService writes.
            token = null;
            Show("LoginService", com.LoginService(AddressBook, LoginUser, ref token) + " token=" + token);

            // LoginAuthSetup deletes any earlier tie of this account for the book and server
            // before inserting, so reruns replace the tie.
            Show("AddIdentityDbManagement (no password: ties this Windows account)", com.AddIdentityDbManagement(abServer, AddressBook, WindowsUser, ""));
            string windowsToken = null;
            // A Windows login takes its user id from the stored tie; a missing tie or a disabled
            // one throws in LoginInternal.
            Show("LoginAuth", com.LoginAuth(AddressBook, ref dbStatus, ref errorCode, ref windowsToken) + " token=" + windowsToken + " errorCode=" + errorCode);
            ShowIdentity(com, windowsToken);
            token = null;
            Show("LoginServiceAuth", com.LoginServiceAuth(AddressBook, ref token) + " token=" + token);
            ShowIdentity(com, token);

            // Both revoke calls act through the SQL login's token; one names the Windows user and
            // one names the token's own user.
            Show("RevokeAccessToken (" + WindowsUser + ")", com.RevokeAccessToken(loginToken, WindowsUser));
            Show("RevokeAccessToken (own user)", com.RevokeAccessToken(loginToken, LoginUser));
            // Fresh LoginManagerCOM instances, so the answers do not come through the instance
            // that revoked.
            ShowIdentity(new LoginManagerCOM(), windowsToken);
            ShowIdentity(new LoginManagerCOM(), loginToken);

            // RemoveIdentities deletes the book's identities and every Windows tie for that
            // database id, so neither login below should succeed.
            Show("RemoveIdentitiesDbManagement", com.RemoveIdentitiesDbManagement(AddressBook));
            Show("  Login", com.Login(AddressBook, LoginUser, "Video.Store7", ref dbStatus, ref errorCode, ref token));
            Show("  LoginAuth", com.LoginAuth(AddressBook, ref dbStatus, ref errorCode, ref token));
        }

        static void ShowIdentity(LoginManagerCOM com, string token)
        {
            string srv = null, database = null, uid = null;
            bool ok = com.GetIdentity(token, ref srv, ref database, ref uid);
            Show("GetIdentity(" + token + ")", ok + " " + srv + " " + database + " " + uid);
        }
    }
}
