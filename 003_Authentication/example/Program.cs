// Example caller of Valraria.Authentication: runs each job of the library once with an SQL login and
// once with an integrated (Windows) login, against the configuration database through the SQL Server
// stand-in, and prints what came back. Start: 003_Authentication/example/run.sh [sql|windows|login]
using System;
using System.Security.Cryptography;
using Valraria.Authentication;
using Valraria.Authentication.Token;

namespace Example
{
    static partial class Program
    {
        /// <summary>
        /// The database id used by every job; LoginManagerJob also looks it up lower-cased.
        /// </summary>
        const string AddressBook = "VideoStore";
        /// <summary>
        /// The user id the token and OAuth jobs issue tokens for.
        /// </summary>
        const string User = "MASTER";
        /// <summary>
        /// Set by LoginManagerJob and read by every later job, so LoginManagerJob must run first in
        /// each pass; the Windows pass overwrites the SQL pass's value.
        /// </summary>
        static string server;

        /// <summary>
        /// No argument runs both passes and the COM jobs. "sql" or "windows" runs that one pass
        /// only, and "login" skips both passes and runs only the COM jobs. Any other argument runs
        /// nothing, and the exit code is 0 either way.
        /// </summary>
        static int Main(string[] args)
        {
            foreach (bool windows in new[] { false, true })
            {
                if (args.Length > 0 && args[0] != (windows ? "windows" : "sql")) continue;
                Console.WriteLine("===== " + (windows ? "integrated (Windows) login" : "SQL login") + " =====");
                // Used only by the OAuth and SAML jobs, which take a connection string. The login
                // and token jobs use the library's own connection.
                string connection = ConnectionString(windows);
                LoginManagerJob(windows);
                // The token issued here is the one TokenReaderJob reads back.
                string token = TokenManagerJob(windows);
                TokenReaderJob(token);
                // The client registered here serves both OAuth jobs. It is deleted at the end of
                // the pass, so each pass leaves no client registration behind.
                string clientId = OAuthClientJob(connection);
                OAuthCodeManagerJob(connection, windows, clientId);
                OAuthRefreshTokenManagerJob(connection, windows, clientId);
                SAMLStateManagerJob(connection);
                OAuthClient.DeleteClient(connection, clientId);
            }
            // The LoginManagerCOM jobs (LoginExample.cs) are called here.
            if (args.Length == 0 || args[0] == "login") LoginManagerCOMJobs();
            return 0;
        }

        // The configuration database as a caller of the library finds it: the registry values NetMaConfig reads.
        static string ConnectionString(bool windows)
        {
            // The key must exist: OpenSubKey returns null otherwise, and the first GetValue
            // throws.
            using (var key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Valraria Software\Valraria\Common\Sys"))
            {
                string where = string.Format("SERVER={0};DATABASE={1};", key.GetValue("DB_SERVER"), key.GetValue("DB_NAME"));
                // Both forms start with SERVER and DATABASE; the Windows form adds
                // Trusted_Connection=yes, the SQL form the WEBTOKEN user id and password.
                return windows ? where + "Trusted_Connection=yes;"
                    : where + string.Format("UID={0};PASSWORD={1}", key.GetValue("WEBTOKEN_USERID"), key.GetValue("WEBTOKEN_PASSWORD"));
            }
        }

        static void Show(string what, object value)
        {
            // A null value prints as (null), so a missing result can be told apart from an empty
            // string; other values print through ToString.
            Console.WriteLine("  {0} -> {1}", what, value ?? "(null)");
        }

        // The address books, identity providers and failed-login bookkeeping.
        static void LoginManagerJob(bool windows)
        {
            Console.WriteLine("LoginManager");
            foreach (DatabaseInfo db in LoginManager.GetDatabaseList(windows))
                Show("GetDatabaseList", string.Format("{0} on {1} \"{2}\" windows={3}", db.Database, db.Server, db.DisplayName, db.WindowsAuthentication));
            // The server read here is kept in the static field, so this lookup must return a
            // result for the run to go on.
            DatabaseInfo info = LoginManager.GetDatabaseByDatabaseId(AddressBook.ToLowerInvariant(), windows);
            Show("GetDatabaseByDatabaseId(videostore)", info == null ? null : info.Database + " on " + info.Server);
            server = info.Server;
            Show("GetDatabaseByDatabaseId(NoSuchBook)", LoginManager.GetDatabaseByDatabaseId("NoSuchBook", windows));
            foreach (string db in new[] { AddressBook, "NoSuchBook" })
                foreach (IdPInfo idp in LoginManager.GetIdps(db))
                    Show("GetIdps(" + db + ")", string.Format("{0} \"{1}\" status={2} login={3}", idp.Id, idp.Name, idp.Status, idp.Login));
            // Deleting first makes the count start at zero whatever earlier runs left.
            LoginManager.DeleteFailureAttemptUserInfo(windows, AddressBook, "example");
            // Two failures under different app names. The label expects a count of two, that is,
            // failures counted per user whatever app they came from.
            LoginManager.AddFailureAttemptUserInfo(windows, AddressBook, FailureUserInfo.API_APP_NAME, "example");
            LoginManager.AddFailureAttemptUserInfo(windows, AddressBook, FailureUserInfo.EMPLOYEE_APP_NAME, "example");
            FailureUserInfo failures = LoginManager.GetFailureUserInfo(windows, AddressBook, "example");
            Show("2 x AddFailureAttemptUserInfo, GetFailureUserInfo", failures.UserID + " failures=" + failures.NumFailures + " last=" + failures.DateTimeFailures);
            foreach (FailureUserInfo f in LoginManager.GetAllFailureUserInfoByAB(windows, AddressBook))
                Show("GetAllFailureUserInfoByAB", f.UserID + " failures=" + f.NumFailures);
            LoginManager.DeleteFailureAttemptUserInfo(windows, AddressBook, "example");
            // After the delete, the read is expected to return null, which Show prints as (null).
            Show("DeleteFailureAttemptUserInfo, GetFailureUserInfo", LoginManager.GetFailureUserInfo(windows, AddressBook, "example"));
        }

        // Access tokens.
        static string TokenManagerJob(bool windows)
        {
            Console.WriteLine("TokenManager");
            TokenManager manager = TokenManager.ConstructTokenManager(windows);
            // The app and vendor passed here come back from GetUserIdentity below.
            string token = manager.GetToken(User, AddressBook, server, "App1", "Vendor1", windows);
            Show("GetToken", token + " (ends with " + (windows ? "w" : "s") + ")");
            string database, srv, appId, vendorId;
            string uid = manager.GetUserIdentity(token, out database, out srv, out appId, out vendorId);
            Show("GetUserIdentity", string.Format("{0} {1} {2} app={3} vendor={4}", uid, database, srv, appId, vendorId));
            Show("IsTokenExpired", manager.IsTokenExpired(token));
            // This second token, without app or vendor, exists only to be revoked. Its expiry is
            // asked of a newly constructed manager, not of the one that revoked it.
            string revoked = manager.GetToken(User, AddressBook, server, null, null, windows);
            manager.RevokeToken(revoked);
            Show("RevokeToken, IsTokenExpired (new manager)", TokenManager.ConstructTokenManager(windows).IsTokenExpired(revoked));
            Show("IsTokenExpired(unknown)", manager.IsTokenExpired("0000000000000000000s"));
            return token;
        }

        // Reading a stored token the way a COM client does.
        static void TokenReaderJob(string token)
        {
            Console.WriteLine("TokenReader");
            var reader = new TokenReader();
            Show("GetUserId", reader.GetUserId(token));
            Show("GetDatabase", reader.GetDatabase(token));
            Show("GetServer", reader.GetServer(token));
            Show("GetUserId(unknown)", reader.GetUserId("0000000000000000000s"));
            string uid = null, password = null;
            // Prints the system credentials as TokenReader returns them.
            reader.GetSystemCredentials(ref uid, ref password);
            Show("GetSystemCredentials", uid + " / " + password);
        }

        // OAuth client registrations.
        static string OAuthClientJob(string connection)
        {
            Console.WriteLine("OAuthClient");
            string id = OAuthClient.GenerateId(16);
            Show("GenerateId(16)", id);
            // The client gets a generated secret; the second client below is inserted without one.
            var client = new OAuthClient { client_id = id, client_secret = OAuthClient.GenerateId(32), redirect_uri = "http://127.0.0.1:8081/callback", valraria_description = "Example app " + id };
            OAuthClient.InsertClient(connection, client);
            // GetAllClients returns a List, so List.Exists finds the new registration by
            // client_id.
            Show("InsertClient, GetAllClients contains it", OAuthClient.GetAllClients(connection).Exists(c => c.client_id == id));
            client.valraria_description = "Example app (renamed) " + id;
            client.redirect_uri = "http://127.0.0.1:8081/callback2";
            OAuthClient.UpdateClient(connection, client);
            OAuthClient read = OAuthClient.GetClientByClientId(connection, id);
            Show("UpdateClient, GetClientByClientId", read.valraria_description + " " + read.redirect_uri);
            // The throwaway client is inserted and deleted at once; the lookup afterwards is
            // expected to print (null).
            string gone = OAuthClient.GenerateId(16);
            OAuthClient.InsertClient(connection, new OAuthClient { client_id = gone, redirect_uri = "http://127.0.0.1:8081/x", valraria_description = "to delete" });
            OAuthClient.DeleteClient(connection, gone);
            Show("DeleteClient, GetClientByClientId", OAuthClient.GetClientByClientId(connection, gone));
            return id;
        }

        /// <summary>
        /// Base64url SHA-256 of the ASCII verifier, the form compared with the stored code
        /// challenge. The 32-byte hash gives 44 Base64 characters ending in one '='; trimming it
        /// leaves 43, and '+' and '/' become '-' and '_'.
        /// </summary>
        static string S256(string verifier)
        {
            using (var sha = SHA256.Create())
                return Convert.ToBase64String(sha.ComputeHash(System.Text.Encoding.ASCII.GetBytes(verifier))).TrimEnd('=').Replace('+', '-').Replace('/', '_');
        }

        // Authorization codes, with and without PKCE.
        static void OAuthCodeManagerJob(string connection, bool windows, string clientId)
        {
            Console.WriteLine("OAuthCodeManager");
            // The code and refresh managers work on the named tables over the given connection;
            // the token manager matches the pass's authentication.
            var codes = new OAuthCodeManager(connection, "OAuth2Authorization");
            TokenManager tokens = TokenManager.ConstructTokenManager(windows);
            var refreshes = new OAuthRefreshTokenManager(connection, "OAuth2RefreshToken");
            string code = codes.GetOAuthCode(clientId, 1, User, AddressBook, server, windows, null, null);
            Show("GetOAuthCode", code);
            Show("GetCodeChallenge", codes.GetCodeChallenge(code));
            string refresh;
            string access = codes.IssueToken(code, out refresh, clientId, tokens, refreshes, false);
            Show("IssueToken", "access " + access + ", refresh " + refresh);
            // Redeeming the same code a second time; the next line checks, through a new manager,
            // that the first access token was revoked.
            Show("IssueToken again", codes.IssueToken(code, out refresh, clientId, tokens, refreshes, false));
            Show("  first access token revoked: IsTokenExpired (new manager)", TokenManager.ConstructTokenManager(windows).IsTokenExpired(access));

            string verifier = OAuthClient.GenerateId(43);
            code = codes.GetOAuthCode(clientId, 1, User, AddressBook, server, windows, S256(verifier), "S256");
            string challenge = codes.GetCodeChallenge(code);
            Show("GetOAuthCode with PKCE, GetCodeChallenge", challenge);
            // Recomputing S256 from the same verifier must give the stored challenge, while one
            // extra character must not.
            Show("  challenge matches S256(verifier)", challenge == S256(verifier));
            Show("  challenge matches a wrong verifier", challenge == S256(verifier + "x"));
            // The last argument is true here, for the code issued with a challenge; the plain
            // codes use false.
            access = codes.IssueToken(code, out refresh, clientId, tokens, refreshes, true);
            Show("IssueToken (PKCE)", "access " + access + ", refresh " + refresh + ", GetPKCE " + refreshes.GetPKCE(refresh));

            code = codes.GetOAuthCode(clientId, 1, User, AddressBook, server, windows, null, null);
            // A code issued for clientId is redeemed under another client id.
            Show("IssueToken for another client", codes.IssueToken(code, out refresh, "someoneelse", tokens, refreshes, false));
            code = codes.GetOAuthCode(clientId, 1, User, AddressBook, server, windows, null, null);
            // The revoked code's redemption is printed to show whether IssueToken refuses it.
            codes.RevokeCode(code);
            Show("RevokeCode, IssueToken", codes.IssueToken(code, out refresh, clientId, tokens, refreshes, false));
        }

        // Refresh tokens and their rotation.
        static void OAuthRefreshTokenManagerJob(string connection, bool windows, string clientId)
        {
            Console.WriteLine("OAuthRefreshTokenManager");
            var refreshes = new OAuthRefreshTokenManager(connection, "OAuth2RefreshToken");
            TokenManager tokens = TokenManager.ConstructTokenManager(windows);
            // This refresh token is used for rotation below; a second one, created later, is
            // revoked instead.
            string refresh = refreshes.GetRefreshToken(User, AddressBook, server, clientId, 3, windows, false);
            Show("GetRefreshToken", refresh);
            Show("GetDatabase", refreshes.GetDatabase(refresh));
            Show("GetPKCE", refreshes.GetPKCE(refresh));
            string rotated;
            // The wrong client comes first, so the refresh token is still unspent for the real
            // call.
            Show("IssueNewAccessToken for another client", refreshes.IssueNewAccessToken(refresh, "someoneelse", out rotated, tokens));
            // rotated receives the new refresh token; the old one is then queried to show whether
            // rotation retired it.
            string access = refreshes.IssueNewAccessToken(refresh, clientId, out rotated, tokens);
            string database, srv, appId, vendorId;
            Show("IssueNewAccessToken", "access " + access + " (user " + tokens.GetUserIdentity(access, out database, out srv, out appId, out vendorId) + "), new refresh " + rotated);
            Show("  old refresh token, GetDatabase", refreshes.GetDatabase(refresh));
            Show("  old refresh token, IssueNewAccessToken", refreshes.IssueNewAccessToken(refresh, clientId, out rotated, tokens));
            refresh = refreshes.GetRefreshToken(User, AddressBook, server, clientId, 3, windows, false);
            refreshes.RevokeRefreshToken(refresh);
            Show("RevokeRefreshToken, GetDatabase", refreshes.GetDatabase(refresh));
        }

        // Single sign-on request states, session indexes and identity provider settings.
        static void SAMLStateManagerJob(string connection)
        {
            Console.WriteLine("SAMLStateManager");
            // The SAML states live in the same table name the code manager uses.
            var saml = new SAMLStateManager(connection, "OAuth2Authorization");
            string state = saml.GetSAMLState("/Access/Contacts?key=C0001:0");
            Show("GetSAMLState", state);
            // The same state is read twice; the second read's label shows whether a state can be
            // used only once.
            Show("GetSAMLRedirect", saml.GetSAMLRedirect(state));
            Show("GetSAMLRedirect again", saml.GetSAMLRedirect(state));
            state = saml.GetSAMLState("/Access/Home");
            saml.RevokeState(state);
            Show("RevokeState, GetSAMLRedirect", saml.GetSAMLRedirect(state));
            string index = "_" + OAuthClient.GenerateId(30);
            // The name qualifiers are passed as null, and the print below shows a null qualifier
            // as (null).
            saml.SetSessionIndex(index, "/Access/Home", "anna@example.test", "urn:oasis:names:tc:SAML:1.1:nameid-format:emailAddress", null, null);
            string returnPath, nameId, format, qualifier, spQualifier;
            bool found = saml.GetSessionIndex(index, out returnPath, out nameId, out format, out qualifier, out spQualifier);
            Show("SetSessionIndex, GetSessionIndex", found + " " + returnPath + " " + nameId + " " + format + " qualifier=" + (qualifier ?? "(null)"));
            string spIssuer, spLogOut, cert, algorithm, assertion, idpLogin, idpLogout, idpCert, binding;
            bool slo;
            found = saml.GetConfigurationInfo(AddressBook, out spIssuer, out spLogOut, out cert, out algorithm, out assertion, out idpLogin, out idpLogout, out idpCert, out binding, out slo);
            Show("GetConfigurationInfo", found + " issuer=" + spIssuer + " idp login=" + idpLogin + " binding=" + binding + " single logout=" + slo);
            Show("GetSAMLAccess", saml.GetSAMLAccess(AddressBook));
            Show("GetSAMLAccess(idp1)", saml.GetSAMLAccess(AddressBook, "idp1"));
            // Quoted so an empty result shows as "" rather than as nothing.
            Show("GetSAMLAccess(NoSuchBook)", "\"" + saml.GetSAMLAccess("NoSuchBook") + "\"");
        }
    }
}
