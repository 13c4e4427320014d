/*
 * Issues short-lived OAuth authorization codes, stores each one as a row in a SQL table, and
 * exchanges a code once for an access token and a refresh token. GetOAuthCode checks the user,
 * server and database, generates a code that ends in a marker for the authentication kind, and
 * inserts the row. IssueToken reads that row back, checks for reuse, the client and the expiry,
 * gets tokens from the passed managers and records them on the row. Each database call opens its
 * own connection under a lock on the connection string, and code creation periodically triggers a
 * purge of expired rows.
 */
using System;
using System.Data.SqlClient;

namespace Valraria.Authentication
{
    /// <summary>
    /// In-memory copy of one code row. issued_token and issued_refresh_token stay null until an
    /// exchange succeeds, and a non-null issued_token is how IssueToken recognizes a code presented
    /// a second time.
    /// </summary>
    internal class OAuthCodeInfo
    {
        public OAuthCodeInfo()
        { }

        internal string code { get; set; }

        internal string client_id { get; set; }

        internal string scope { get; set; }

        /// <summary>
        /// UTC instant after which the code no longer exchanges; GetOAuthCode sets it
        /// CODEEXPIREMINUTES after creation.
        /// </summary>
        internal DateTime code_expiry { get; set; }
        /// <summary>
        /// UserId, Database and Server are checked by GetOAuthCode and later passed unchanged to
        /// both token managers.
        /// </summary>
        internal string UserId { get; set; }
        internal string Database { get; set; }
        internal string Server { get; set; }

        /// <summary>
        /// Kept for GetCodeChallenge; when it is null, StoreCodeSQL writes NULL for both the
        /// challenge and the method.
        /// </summary>
        internal string code_challenge { get; set; }
        internal string code_challenge_method { get; set; }

        internal string issued_token { get; set; }
        internal string issued_refresh_token { get; set; }
        /// <summary>
        /// Stored in the signed int scope column and cast back to unsigned on read, so every bit
        /// pattern survives the round trip.
        /// </summary>
        internal UInt32 scopeFlags { get; set; }

        /// <summary>
        /// The comparison is strict, so a code checked at exactly code_expiry still counts as
        /// valid; only a later instant expires it.
        /// </summary>
        internal bool isExpired()
        {
            DateTime t = DateTime.UtcNow;
            if (t > code_expiry)
            {
                return true;
            }
            return false;
        }
    }

    public class OAuthCodeManager
    {
        /// <summary>
        /// GetOAuthCode asks GenerateId for CODELENGTH - 1 characters before adding the
        /// one-character marker, and IssueToken checks incoming codes against CODELENGTH.
        /// </summary>
        private static int CODELENGTH = 20;
        private static int USERIDLENGTH = 12;

        /// <summary>
        /// CleanTokens adds CLEANINCCREATE for each created code and purges once the running count
        /// reaches CLEANCOUNT, so every 100th creation triggers one purge.
        /// </summary>
        private static int CLEANCOUNT = 100;
        private static int CLEANINCCREATE = 1;

        /// <summary>
        /// For example, a code made at 10:00:00 UTC exchanges until 10:02:00 and returns null after
        /// that.
        /// </summary>
        private static int CODEEXPIREMINUTES = 2;
        /// <summary>
        /// Counts creations since the last purge; it is read and written only under cleanlock.
        /// </summary>
        private int cleanCounter;
        private object cleanlock;
        private string m_ConnectionString;
        private string m_SQLTableName;
        public OAuthCodeManager(string connectionString, string tableName)
        {
            m_ConnectionString = connectionString;
            m_SQLTableName = tableName;
            
            cleanCounter = 0;
            cleanlock = new object();
        }

        /// <summary>
        /// Returns null without touching the database when the user id fails SafeUserId or when the
        /// server or database is null or empty. client_id, scope and the challenge are stored as
        /// given, and a failing insert throws to the caller.
        /// </summary>
        public string GetOAuthCode(string client_id, UInt32 scopeFlags, string tokenUserId, string tokenDatabase, string tokenServer, bool WindowsAuthentication, string code_challenge, string code_challenge_method)
        {
            if (!TokenManager.SafeUserId(tokenUserId, USERIDLENGTH))
            {
                return null;
            }
            if (string.IsNullOrEmpty(tokenServer))
            {
                return null;
            }
            if (string.IsNullOrEmpty(tokenDatabase))
            {
                return null;
            }

            // The counter moves before generation, so a creation whose insert later throws still
            // counts toward the next purge.
            CleanTokens(CLEANINCCREATE);

            string sCode = null;

            // Generate code until non exists
            do
            {
                // The last character records the authentication kind: 'w' for Windows
                // authentication and 's' otherwise. IssueToken reads it back with EndsWith("w").
                // The loop retries while a row with the same code already exists.
                sCode = OAuthClient.GenerateId(CODELENGTH - 1) + (WindowsAuthentication ? "w" : "s");
            } while (CodeExists(sCode));
            
            OAuthCodeInfo info = new OAuthCodeInfo
            {
                client_id = client_id,
                code = sCode,
                code_expiry = DateTime.UtcNow.AddMinutes(CODEEXPIREMINUTES),

                code_challenge = code_challenge,
                code_challenge_method = code_challenge_method,

                issued_refresh_token = null,
                issued_token = null,  // ready when token is issued 
                UserId = tokenUserId,
                Server = tokenServer,
                Database = tokenDatabase,
                scopeFlags = scopeFlags
            };


            // The insert leaves the issued-token columns unset; only UpdateCodeSQL writes them,
            // during the exchange.
            StoreCode(info);

            return info.code;
        }
        public void RevokeCode(string code)
        {
            RemoveCodeSQL(code);
        }
        /// <summary>
        /// Exchanges a code at most once. It returns null when the code fails SafeString, has no
        /// row, was already exchanged, belongs to another client_id or has expired. On each of
        /// those paths refresh_token is null.
        /// </summary>
        public string IssueToken(string code, out string refresh_token, string client_id, TokenManager tokenManager, OAuthRefreshTokenManager refreshManager, bool PKCE)
        {
            refresh_token = null;

            if (!TokenManager.SafeString(code, CODELENGTH))
            {
                return null;
            }

            OAuthCodeInfo info = GetOAuthCodeInfo(code);



            if (info != null)
            {
                // A stored token means the code was exchanged before. A second presentation
                // revokes both tokens from the first exchange and deletes the code, so nothing
                // issued from it stays usable.
                if (info.issued_token != null)
                {
                    tokenManager.RevokeToken(info.issued_token);
                    if (info.issued_refresh_token != null)
                    {
                        refreshManager.RevokeRefreshToken(info.issued_refresh_token);
                    }
                    RevokeCode(info.code);
                    return null;
                }
                // The client is checked before the expiry, so a mismatching client deletes the
                // code even when it has already expired.
                if (info.client_id != client_id)
                {
                    // wrong client_id for code
                    RevokeCode(info.code);
                    return null;
                }
                // An expired code returns null but is not deleted here; CleanExpiredTokensSQL
                // removes it on a later purge.
                if (info.isExpired())
                {
                    return null;
                }

                // Both tokens are built from the row's user, database and server. The code's
                // marker supplies the Windows authentication flag.
                info.issued_token = tokenManager.GetToken(info.UserId, info.Database, info.Server, null, null, code.EndsWith("w"));

                info.issued_refresh_token = refresh_token = refreshManager.GetRefreshToken(info.UserId, info.Database, info.Server, info.client_id, info.scopeFlags, code.EndsWith("w"), PKCE);

                // Saving the issued tokens is what makes a later reuse detectable. The update saves
                // them only while the code has none, so of two exchanges at the same time the later
                // one revokes its own pair and is then handled as a reuse.
                if (!UpdateCodeSQL(info))
                {
                    tokenManager.RevokeToken(info.issued_token);
                    refreshManager.RevokeRefreshToken(refresh_token);
                    // The retry reads the row again. If another exchange stored its tokens, the
                    // retry takes the reuse branch and revokes them along with the code; if the
                    // row is gone, it finds nothing. Both outcomes give null.
                    return IssueToken(code, out refresh_token, client_id, tokenManager, refreshManager, PKCE);
                }

                return info.issued_token;
            }
            return null;
        }
        /// <summary>
        /// Returns the stored challenge without checking the client or the expiry. It gives null
        /// for an unknown code or for a code stored without a challenge.
        /// </summary>
        public string GetCodeChallenge(string code)
        {
            OAuthCodeInfo info = GetOAuthCodeInfo(code);
            if (info == null)
            {
                return null;
            }

            return info.code_challenge;
        }

        private Boolean CodeExists(string code)
        {
            return (null != GetOAuthCodeInfo(code));
        }

        private OAuthCodeInfo GetOAuthCodeInfo(string code)
        {
            return GetInfoFromSQL(code);
        }

        private OAuthCodeInfo GetInfoFromSQL(string code)
        {
            OAuthCodeInfo info = null;

            // Locking on the connection string serializes this manager's database calls. A failure
            // to open the connection or read the row propagates to the caller.
            lock (m_ConnectionString)
            {
                using (SqlConnection conn = new SqlConnection(m_ConnectionString))
                {
                    conn.Open();
                    SqlCommand cmd = conn.CreateCommand();
                    cmd.CommandText = "SELECT code, client_id, scope, code_expiry, code_challenge, code_challenge_method, [UserId], [Database], [Server], issued_token, issued_refresh_token FROM " + m_SQLTableName + " WHERE code=@CODE";
                    cmd.Parameters.Add(new SqlParameter("@CODE", code));

                    using (SqlDataReader reader = cmd.ExecuteReader())
                    {
                        if (reader.Read())
                        {
                            // Column 2 (scope) goes into scopeFlags. The unsigned cast restores
                            // the bits that StoreCodeSQL wrote, so a stored -1 becomes 4294967295.
                            info = new OAuthCodeInfo
                            {
                                code = reader.GetString(0),
                                client_id = reader.GetString(1),
                                scopeFlags = (UInt32)reader.GetInt32(2),
                                code_expiry = reader.GetDateTime(3),
                                code_challenge = reader.IsDBNull(4) ? null : reader.GetString(4),
                                code_challenge_method = reader.IsDBNull(5) ? null : reader.GetString(5),
                                UserId = reader.GetString(6),
                                Database = reader.GetString(7),
                                Server = reader.GetString(8),
                                issued_token = reader.IsDBNull(9) ? null : reader.GetString(9),
                                issued_refresh_token = reader.IsDBNull(10) ? null : reader.GetString(10)
                            };
                        }
                    }
                    conn.Close();
                }
            }

            return info;
        }

        /// <summary>
        /// Looks up the integration app for a client id. AppId and VendorId both stay null when no
        /// row matches or when an error is swallowed.
        /// </summary>
        private string GetAppIdFromSQL(string client_id, out string VendorId)
        {
            string AppId = null;
            VendorId = null;

            lock (m_ConnectionString)
            {
                try
                {
                    using (SqlConnection conn = new SqlConnection(m_ConnectionString))
                    {
                        conn.Open();
                        SqlCommand cmd = conn.CreateCommand();
                        cmd.CommandText = "SELECT [AppId], [VendorId] FROM [dbo].[MaConfig_IntegrationApp] WHERE [OAuth_client_id]=@CLIENTID";
                        cmd.Parameters.Add(new SqlParameter("@CLIENTID", client_id));

                        using (SqlDataReader reader = cmd.ExecuteReader())
                        {
                            if (reader.Read())
                            {
                                AppId = reader.GetString(0);
                                VendorId = reader.GetString(1);
                            }
                        }
                        conn.Close();
                    }
                }
                catch
                {

                }
            }

            return AppId;
        }

        private void StoreCodeSQL(OAuthCodeInfo info)
        {
            lock (m_ConnectionString)
            {
                using (SqlConnection conn = new SqlConnection(m_ConnectionString))
                {
                    conn.Open();

                    SqlCommand cmd = conn.CreateCommand();
                    cmd.CommandText = "INSERT INTO " + m_SQLTableName + " (code, client_id, scope, code_expiry, code_challenge, code_challenge_method, [UserId], [Database], [Server]) VALUES (@CODE, @CLIENTID, @SCOPE, @CODEEXPIRY, @CODE_CHALLENGE, @CODE_CHALLENGE_METHOD, @USERID, @DATABASE, @SERVER)";
                    cmd.Parameters.Add(new SqlParameter("@CODE", info.code));
                    cmd.Parameters.Add(new SqlParameter("@CLIENTID", info.client_id));
                    // In the default unchecked context, this cast wraps values above int.MaxValue
                    // to negative numbers; GetInfoFromSQL casts them back.
                    cmd.Parameters.Add(new SqlParameter("@SCOPE", (int)info.scopeFlags));
                    cmd.Parameters.Add(new SqlParameter("@CODEEXPIRY", info.code_expiry));
                    if (info.code_challenge == null)
                    {
                        cmd.Parameters.Add(new SqlParameter("@CODE_CHALLENGE", DBNull.Value));
                        cmd.Parameters.Add(new SqlParameter("@CODE_CHALLENGE_METHOD", DBNull.Value));
                    }
                    else
                    {
                        cmd.Parameters.Add(new SqlParameter("@CODE_CHALLENGE", info.code_challenge));
                        cmd.Parameters.Add(new SqlParameter("@CODE_CHALLENGE_METHOD", info.code_challenge_method));
                    }
                    cmd.Parameters.Add(new SqlParameter("@USERID", info.UserId));
                    cmd.Parameters.Add(new SqlParameter("@DATABASE", info.Database));
                    cmd.Parameters.Add(new SqlParameter("@SERVER", info.Server));

                    cmd.ExecuteNonQuery();

                    conn.Close();
                }
            }
        }

        /// <summary>
        /// Returns true only when exactly one row changed. The issued_token IS NULL condition turns
        /// the write into a claim: a code that already has a token, or a deleted code, changes no
        /// row and gives false.
        /// </summary>
        private bool UpdateCodeSQL(OAuthCodeInfo info)
        {
            lock (m_ConnectionString)
            {
                using (SqlConnection conn = new SqlConnection(m_ConnectionString))
                {
                    conn.Open();

                    SqlCommand cmd = conn.CreateCommand();
                    cmd.CommandText = "UPDATE " + m_SQLTableName + " SET issued_token=@ISSUEDTOKEN, issued_refresh_token=@ISSUEDREFRESHTOKEN WHERE code=@CODE AND issued_token IS NULL";
                    cmd.Parameters.Add(new SqlParameter("@CODE", info.code));
                    cmd.Parameters.Add(new SqlParameter("@ISSUEDTOKEN", info.issued_token == null ? (object)DBNull.Value : info.issued_token));
                    cmd.Parameters.Add(new SqlParameter("@ISSUEDREFRESHTOKEN", info.issued_refresh_token == null ? (object)DBNull.Value : info.issued_refresh_token));

                    bool claimed = cmd.ExecuteNonQuery() == 1;

                    conn.Close();
                    return claimed;
                }
            }
        }

        private void RemoveCodeSQL(string code)
        {
            lock (m_ConnectionString)
            {
                using (SqlConnection conn = new SqlConnection(m_ConnectionString))
                {
                    conn.Open();

                    SqlCommand cmd = conn.CreateCommand();
                    cmd.CommandText = "DELETE FROM " + m_SQLTableName + " WHERE code=@CODE";
                    cmd.Parameters.Add(new SqlParameter("@CODE", code));

                    cmd.ExecuteNonQuery();

                    conn.Close();
                }
            }
        }

        /// <summary>
        /// Errors are swallowed, so a failed purge never fails code creation; expired rows simply
        /// stay until a later purge.
        /// </summary>
        private void CleanExpiredTokensSQL()
        {
            lock (m_ConnectionString)
            {
                try
                {
                    DateTime limit = DateTime.UtcNow;
                    using (SqlConnection conn = new SqlConnection(m_ConnectionString))
                    {
                        conn.Open();

                        SqlCommand cmd = conn.CreateCommand();
                        cmd.CommandText = "DELETE FROM " + m_SQLTableName + " WHERE code_expiry < @LIMIT";
                        cmd.Parameters.Add(new SqlParameter("@LIMIT", limit));
                        cmd.ExecuteNonQuery();

                        conn.Close();
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        private void StoreCode(OAuthCodeInfo info)
        {
            StoreCodeSQL(info);
        }
        /// <summary>
        /// The counter is reset inside the lock, so among concurrent callers only the one that
        /// reaches CLEANCOUNT purges; for example, 99 + 1 gives 100, which resets to 0 and purges.
        /// The purge runs outside cleanlock, so other callers are not held during the delete.
        /// </summary>
        private void CleanTokens(int activity)
        {
            // clean or cached tokens
            bool clean = false;
            lock (cleanlock)
            {
                cleanCounter += activity;
                if (cleanCounter >= CLEANCOUNT)
                {
                    // time to clean
                    cleanCounter = 0;
                    clean = true;
                }
            }
            if (clean)
            {
                CleanExpiredTokensSQL();
            }
        }
    }
}
