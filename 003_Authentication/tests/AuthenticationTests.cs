/*
 * Exercises the authentication library end to end against a live configuration database. It covers
 * token issue, lookup and revocation, OAuth client records, authorization codes and refresh
 * tokens, SAML state, sessions and provider configuration, and the address-book and login-failure
 * queries. TestDb reads the server, database name and service login from the local machine
 * registry and builds connection strings from them. The tests pass those strings, or the server
 * and address-book id, into the library, and use TestDb.Sql to seed or clear rows directly.
 * Several tests delete their own rows before or after use, so that a rerun starts from a known
 * state.
 */
using System;
using System.Data.SqlClient;
using System.Linq;
using Valraria.Authentication;
using Valraria.Authentication.Token;
using Xunit;

namespace Valraria.Authentication.Tests
{
    // The configuration database through the SQL Server stand-in, as the registry (stubs/crm) names it.
    static class TestDb
    {
        /// <summary>
        /// Address-book id that the tests log into and expect back from token lookups; the server
        /// comes from the registry.
        /// </summary>
        internal const string Book = "VideoStore";
        /// <summary>
        /// The registry is read on every access, so nothing is cached between tests.
        /// </summary>
        internal static string Server { get { return Reg("DB_SERVER"); } }

        static string Reg(string name)
        {
            // Opens the key read-only under HKEY_LOCAL_MACHINE; if the key is absent, OpenSubKey
            // gives null and the GetValue call throws instead of returning null.
            using (var key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Valraria Software\Valraria\Common\Sys"))
                return (string)key.GetValue(name);
        }

        /// <summary>
        /// windows selects integrated security; otherwise the service account is appended, for
        /// example 'SERVER=s;DATABASE=d;UID=u;PASSWORD=p'.
        /// </summary>
        internal static string Connection(bool windows = false)
        {
            string where = string.Format("SERVER={0};DATABASE={1};", Server, Reg("DB_NAME"));
            return windows ? where + "Trusted_Connection=yes;"
                : where + string.Format("UID={0};PASSWORD={1}", Reg("SERVICE_USERID"), Reg("SERVICE_PASSWORD"));
        }

        // Runs one statement with @P0, @P1, ... and gives back the first value.
        internal static object Sql(string text, params object[] values)
        {
            // Always connects with the service login, never Windows authentication; the connection
            // and command are disposed once the scalar is read.
            using (var connection = new SqlConnection(Connection()))
            using (var command = new SqlCommand(text, connection))
            {
                connection.Open();
                // Parameters are positional: values[0] binds @P0, values[1] binds @P1, so the
                // statement text must use the names in array order.
                for (int i = 0; i < values.Length; i++)
                    command.Parameters.AddWithValue("@P" + i, values[i]);
                // ExecuteScalar gives the first column of the first row, or null when there are no
                // rows; for DELETE and INSERT the callers ignore it.
                return command.ExecuteScalar();
            }
        }
    }

    /// <summary>
    /// Each Fact drives one manager type through its normal path and then through the cases it must
    /// refuse; all of them use the user id below.
    /// </summary>
    public class JobTests
    {
        const string User = "T3JOB";

        [Fact]
        public void TokenManager_IssuesResolvesAndRevokesTokens()
        {
            // false selects the non-Windows manager; the next test shows that true leads to tokens
            // ending in w.
            TokenManager manager = TokenManager.ConstructTokenManager(false);
            string token = manager.GetToken(User, TestDb.Book, TestDb.Server, "App", "Vendor", false);
            // The expected token is 20 characters long, and its last character marks the login
            // kind: 's' here, 'w' for Windows.
            Assert.Equal(20, token.Length);
            Assert.EndsWith("s", token);
            string database, server, appId, vendorId;
            // Returns the user id and hands back, through out parameters, the four values that
            // were passed to GetToken.
            Assert.Equal(User, manager.GetUserIdentity(token, out database, out server, out appId, out vendorId));
            Assert.Equal(new[] { TestDb.Book, TestDb.Server, "App", "Vendor" }, new[] { database, server, appId, vendorId });
            Assert.False(manager.IsTokenExpired(token));
            manager.RevokeToken(token);
            // A freshly built manager still sees the token as expired, so the revocation is stored
            // and not just kept in the first instance.
            Assert.True(TokenManager.ConstructTokenManager(false).IsTokenExpired(token));
        }

        [Fact]
        public void TokenReader_ReadsStoredTokenThroughItsLogin()
        {
            // Runs the same checks once for a SQL login token and once for a Windows login token.
            foreach (bool windows in new[] { false, true })
            {
                // appId and vendorId are null here; only the user, address book and server are
                // read back.
                string token = TokenManager.ConstructTokenManager(windows).GetToken(User, TestDb.Book, TestDb.Server, null, null, windows);
                Assert.EndsWith(windows ? "w" : "s", token);
                // TokenReader is given no login kind and is expected to resolve both token kinds
                // from the token alone.
                var reader = new TokenReader();
                Assert.Equal(User, reader.GetUserId(token));
                Assert.Equal(TestDb.Book, reader.GetDatabase(token));
                Assert.Equal(TestDb.Server, reader.GetServer(token));
            }
            // A well-formed but never-issued token and a string with quote and comment characters
            // both give null, not a match or an exception.
            Assert.Null(new TokenReader().GetUserId("0000000000000000000s"));
            Assert.Null(new TokenReader().GetUserId("abc'; --"));
            string uid = null, password = null;
            // Fills both ref strings and returns true; the expected pair is the system login
            // configured for the test database.
            Assert.True(new TokenReader().GetSystemCredentials(ref uid, ref password));
            Assert.Equal(new[] { "MASYSTEM", "Syst3m.Pass" }, new[] { uid, password });
        }

        [Fact]
        public void OAuthClient_InsertGetUpdateDelete()
        {
            // GenerateId(16) must give 16 lowercase letters or digits, so the client id differs on
            // each run.
            string cs = TestDb.Connection(), id = OAuthClient.GenerateId(16);
            Assert.Matches("^[0-9a-z]{16}$", id);
            OAuthClient.InsertClient(cs, new OAuthClient { client_id = id, client_secret = "s1", redirect_uri = "http://x/1", valraria_description = "T3 client" });
            Assert.Contains(OAuthClient.GetAllClients(cs), c => c.client_id == id && c.client_secret == "s1");
            // A second insert with the same client_id must fail with SqlException, so the table
            // keys clients by that id.
            Assert.Throws<SqlException>(() => OAuthClient.InsertClient(cs, new OAuthClient { client_id = id, client_secret = "s3", redirect_uri = "http://x/3", valraria_description = "T3 again" }));
            // Finds the row by client_id and replaces the secret, redirect URI and description.
            OAuthClient.UpdateClient(cs, new OAuthClient { client_id = id, client_secret = "s2", redirect_uri = "http://x/2", valraria_description = "T3 renamed" });
            OAuthClient read = OAuthClient.GetClientByClientId(cs, id);
            Assert.Equal(new[] { "s2", "http://x/2", "T3 renamed" }, new[] { read.client_secret, read.redirect_uri, read.valraria_description });
            OAuthClient.DeleteClient(cs, id);
            // After a delete, lookup returns null rather than throwing.
            Assert.Null(OAuthClient.GetClientByClientId(cs, id));
            // A public client has no secret.
            OAuthClient.InsertClient(cs, new OAuthClient { client_id = id, redirect_uri = "http://x/4", valraria_description = "T3 public" });
            // Updating with client_secret unset must leave it null, as the check below expects.
            OAuthClient.UpdateClient(cs, new OAuthClient { client_id = id, redirect_uri = "http://x/5", valraria_description = "T3 public" });
            read = OAuthClient.GetClientByClientId(cs, id);
            Assert.Equal(new[] { null, "http://x/5" }, new[] { read.client_secret, read.redirect_uri });
            OAuthClient.DeleteClient(cs, id);
        }

        [Fact]
        public void OAuthCodeManager_IssuesTokensOnceAndRevokesThemOnReplay()
        {
            string cs = TestDb.Connection();
            // The second argument names the table the codes are kept in; the refresh manager gets
            // its own table.
            var codes = new OAuthCodeManager(cs, "OAuth2Authorization");
            var refreshes = new OAuthRefreshTokenManager(cs, "OAuth2RefreshToken");
            TokenManager tokens = TokenManager.ConstructTokenManager(false);
            string code = codes.GetOAuthCode("t3client", 1, User, TestDb.Book, TestDb.Server, false, null, null);
            string refresh;
            // Exchanging a code gives an access token from tokens and, through the out parameter,
            // a refresh token stored by refreshes.
            string access = codes.IssueToken(code, out refresh, "t3client", tokens, refreshes, false);
            Assert.False(tokens.IsTokenExpired(access));
            Assert.Equal(TestDb.Book, refreshes.GetDatabase(refresh));
            // On replay the second exchange returns null, and the next line shows it also expires
            // the access token issued the first time.
            Assert.Null(codes.IssueToken(code, out refresh, "t3client", tokens, refreshes, false));
            Assert.True(TokenManager.ConstructTokenManager(false).IsTokenExpired(access));
            // Once the code has been used, it no longer yields a challenge.
            Assert.Null(codes.GetCodeChallenge(code));

            code = codes.GetOAuthCode("t3client", 1, User, TestDb.Book, TestDb.Server, false, null, null);
            // A mismatched client id gives null, and the following line shows that failed attempt
            // also uses up the code.
            Assert.Null(codes.IssueToken(code, out refresh, "other", tokens, refreshes, false));
            Assert.Null(codes.IssueToken(code, out refresh, "t3client", tokens, refreshes, false));
            // With the Windows flag true the code ends in w, the same suffix rule as for tokens.
            code = codes.GetOAuthCode("t3client", 1, User, TestDb.Book, TestDb.Server, true, null, null);
            Assert.EndsWith("w", code);
            codes.RevokeCode(code);
            Assert.Null(codes.IssueToken(code, out refresh, "t3client", tokens, refreshes, false));
            // A user id containing a space and '!' gets null instead of a code.
            Assert.Null(codes.GetOAuthCode("t3client", 1, "bad user!", TestDb.Book, TestDb.Server, false, null, null));
        }

        [Fact]
        public void OAuthRefreshTokenManager_RotatesAndRevokes()
        {
            var refreshes = new OAuthRefreshTokenManager(TestDb.Connection(), "OAuth2RefreshToken");
            TokenManager tokens = TokenManager.ConstructTokenManager(false);
            string refresh = refreshes.GetRefreshToken(User, TestDb.Book, TestDb.Server, "t3client", 7, false, false);
            string rotated;
            // The client id must match the one the token was issued to; a mismatch gives null.
            Assert.Null(refreshes.IssueNewAccessToken(refresh, "other", out rotated, tokens));
            // Success rotates the token: a new refresh token comes back through rotated, and the
            // old one stops resolving.
            string access = refreshes.IssueNewAccessToken(refresh, "t3client", out rotated, tokens);
            string database, server, appId, vendorId;
            Assert.Equal(User, tokens.GetUserIdentity(access, out database, out server, out appId, out vendorId));
            Assert.NotEqual(refresh, rotated);
            Assert.EndsWith("s", rotated);
            Assert.Null(refreshes.GetDatabase(refresh));
            Assert.Equal(TestDb.Book, refreshes.GetDatabase(rotated));
            refreshes.RevokeRefreshToken(rotated);
            // Once revoked, the rotated token cannot be exchanged; refresh is reused here only as
            // the out target.
            Assert.Null(refreshes.IssueNewAccessToken(rotated, "t3client", out refresh, tokens));
            // An insert the table refuses (no client) is reported, not answered with a token never stored.
            Assert.Throws<SqlException>(() => refreshes.GetRefreshToken(User, TestDb.Book, TestDb.Server, null, 7, false, false));
        }

        [Fact]
        public void SAMLStateManager_StatesSessionsAndConfiguration()
        {
            // The SAML manager is pointed at the same table name as the code manager.
            var saml = new SAMLStateManager(TestDb.Connection(), "OAuth2Authorization");
            string state = saml.GetSAMLState("/t3/redirect");
            Assert.Equal("/t3/redirect", saml.GetSAMLRedirect(state));
            // A state can be redeemed for its redirect only once; the second read returns null.
            Assert.Null(saml.GetSAMLRedirect(state));
            state = saml.GetSAMLState("/t3/other");
            saml.RevokeState(state);
            Assert.Null(saml.GetSAMLRedirect(state));
            // A redirect one character longer than REDIRECTLENGTH is refused with null instead of
            // a state.
            Assert.Null(saml.GetSAMLState(new string('x', SAMLStateManager.REDIRECTLENGTH + 1)));

            // The '_t3' prefix plus a random 20-character id keeps the session index unique per
            // run.
            string index = "_t3" + OAuthClient.GenerateId(20), path, nameId, format, q, spq;
            saml.SetSessionIndex(index, "/t3/home", "t3@example.test", null, null, "sp");
            // The out values return the stored path, name id, the two nulls and 'sp', in the order
            // they were set.
            Assert.True(saml.GetSessionIndex(index, out path, out nameId, out format, out q, out spq));
            Assert.Equal(new[] { "/t3/home", "t3@example.test", null, null, "sp" }, new[] { path, nameId, format, q, spq });

            // Removes rows left by an earlier run, so the insert below leaves exactly one active
            // provider.
            TestDb.Sql("DELETE FROM SAML2_Config WHERE [Database] = @P0", "T3Saml");
            TestDb.Sql("INSERT INTO SAML2_Config ([Database], IDP_Id, IDP_Name, [Status], IDP_Login, SP_Issuer, HttpBindingType, SingleLogout) VALUES (@P0, 'a', 'A', 1, 'http://idp/a', 'http://sp/t3/Metadata', 'POST', 1)", "T3Saml");
            string issuer, logout, cert, alg, assertion, login, idpLogout, idpCert, binding;
            bool slo;
            // With one active provider row the lookup succeeds; the logout value, never inserted,
            // reads back as an empty string.
            Assert.True(saml.GetConfigurationInfo("T3Saml", out issuer, out logout, out cert, out alg, out assertion, out login, out idpLogout, out idpCert, out binding, out slo));
            Assert.Equal(new[] { "http://sp/t3/Metadata", "", "http://idp/a", "POST" }, new[] { issuer, logout, login, binding });
            Assert.True(slo);
            Assert.Equal("http://sp/t3/Access", saml.GetSAMLAccess("T3Saml"));
            Assert.Equal("http://sp/t3/Access", saml.GetSAMLAccess("T3Saml", "a"));
            // A second active provider makes the configuration ambiguous; the named one still resolves.
            TestDb.Sql("INSERT INTO SAML2_Config ([Database], IDP_Id, IDP_Name, [Status], IDP_Login, SP_Issuer) VALUES (@P0, 'b', 'B', 1, '', 'http://sp/b/Metadata')", "T3Saml");
            // With two active rows the unnamed lookup fails: false here, and an empty string from
            // GetSAMLAccess below.
            Assert.False(saml.GetConfigurationInfo("T3Saml", out issuer, out logout, out cert, out alg, out assertion, out login, out idpLogout, out idpCert, out binding, out slo));
            Assert.Equal("", saml.GetSAMLAccess("T3Saml"));
            Assert.Equal("http://sp/b/Access", saml.GetSAMLAccess("T3Saml", "b"));
        }

        [Fact]
        public void LoginManager_AddressBooksIdpsAndFailures()
        {
            // Each check runs once with the service login and once with Windows authentication.
            foreach (bool windows in new[] { false, true })
            {
                // Single fails the test if the list holds zero entries or several for this address
                // book.
                DatabaseInfo book = LoginManager.GetDatabaseList(windows).Single(d => d.Database == TestDb.Book);
                Assert.Equal(new[] { "Video Store", TestDb.Server }, new[] { book.DisplayName, book.Server });
                Assert.True(book.WindowsAuthentication);
                // The id is looked up in upper case, so matching on database id ignores case.
                Assert.Equal("Video Store", LoginManager.GetDatabaseByDatabaseId("VIDEOSTORE", windows).DisplayName);

                // Clears earlier failures so the count below starts from zero.
                LoginManager.DeleteFailureAttemptUserInfo(windows, "T3Book", User);
                // Two failures under different app names, one with a lower-case id, must add up to
                // one record of 2, so app name does not split the count and ids match without
                // case.
                LoginManager.AddFailureAttemptUserInfo(windows, "T3Book", FailureUserInfo.API_APP_NAME, User.ToLower());
                LoginManager.AddFailureAttemptUserInfo(windows, "T3Book", FailureUserInfo.ADMIN_APP_NAME, User);
                FailureUserInfo info = LoginManager.GetFailureUserInfo(windows, "T3Book", User);
                Assert.Equal(2, info.NumFailures);
                // The recorded failure time must fall within a minute of local time.
                Assert.InRange(info.DateTimeFailures, DateTime.Now.AddMinutes(-1), DateTime.Now.AddMinutes(1));
                Assert.Equal(User, LoginManager.GetAllFailureUserInfoByAB(windows, "T3Book").Single().UserID);
                LoginManager.DeleteFailureAttemptUserInfo(windows, "T3Book", User);
                Assert.Null(LoginManager.GetFailureUserInfo(windows, "T3Book", User));
            }
            Assert.Contains(LoginManager.GetIdps(TestDb.Book), i => i.Id == "idp1");
            Assert.Contains(LoginManager.GetIdps(TestDb.Book), i => i.Id == "valraria");
            // An address book with no configured providers still lists exactly one, the built-in
            // provider, with status 1.
            IdPInfo builtIn = LoginManager.GetIdps("T3NoIdps").Single();
            Assert.Equal(new object[] { "valraria", 1 }, new object[] { builtIn.Id, builtIn.Status });
        }
    }
}
