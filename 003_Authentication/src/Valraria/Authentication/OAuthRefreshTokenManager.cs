/*
 * Issues, rotates, looks up and revokes OAuth refresh tokens kept as rows of one SQL table, one
 * row per token. GetRefreshToken checks the identity, draws an unused random token whose last
 * character marks Windows or SQL authentication, and inserts a row good for 180 days.
 * IssueNewAccessToken reads that row, asks a TokenManager for an access token, and then rewrites
 * the same row under a fresh token. All table access goes through the private SQL helpers, which
 * lock on the connection string so their queries run one at a time. Creating and rotating tokens
 * also advance a shared counter that now and then deletes expired rows.
 */
using System;
using System.Text;
using System.Text.RegularExpressions;
using System.Security.Cryptography;

using System.Security.Permissions;
using System.Data.SqlClient;

namespace Valraria.Authentication
{
    /// <summary>
    /// In-memory copy of one table row. Rows made by GetRefreshToken carry UserId, Database and
    /// Server directly. Older rows may hold only LoginString, which GetInfoFromSQL decodes into
    /// those three fields when it can.
    /// </summary>
    internal class OAuthRefreshTokenInfo
    {
        public OAuthRefreshTokenInfo()
        {
        }
        internal string refresh_token { get; set; }
        internal DateTime refresh_token_expiry { get; set; }
        internal string LoginString { get; set; }
        internal string AbKey { get; set; }
        internal string UserId { get; set; }
        internal string Server { get; set; }
        internal string Database { get; set; }
        internal string client_id { get; set; }
        internal bool PKCE { get; set; }
        /// <summary>
        /// Kept in the int scope column. The casts on write and read carry the same bits, so a flag
        /// in the top bit survives the round trip.
        /// </summary>
        internal uint scopeFlags { get; set; }

        /// <summary>
        /// A token counts as expired only once the current UTC time is strictly past the stored
        /// expiry, which is always written from UtcNow.
        /// </summary>
        internal bool isExpired()
        {
            DateTime now = DateTime.UtcNow;

            if (now > refresh_token_expiry)
            {
                return true;
            }

            return false;
        }

    }

    public class OAuthRefreshTokenManager
    {
        public static int ACCESSTOKENEXPIREMINUTES = 10;
        public static string TOKENTYPE = "Bearer";
        /// <summary>
        /// GenerateId is asked for TOKENLENGTH - 1 characters, and one 'w' or 's' marker is
        /// appended to them.
        /// </summary>
        private static int TOKENLENGTH = 20;
        private static int USERIDLENGTH = 12;
        private static int DATABASELENGTH = 256;
        private static int SERVERLENGTH = 128;
        /// <summary>
        /// Each create or rotation adds CLEANINCCREATE to the counter, and a sweep runs when the
        /// counter reaches CLEANCOUNT. With 5 against 1000, that is one sweep every 200 such calls.
        /// </summary>
        private static int CLEANCOUNT = 1000;
        private static int CLEANINCCREATE = 5;
        private static int REFRESHTOKENEXPIREDAYS = 180;


        private string m_ConnectionString;
        private string m_SQLTableName;
        private int cleanCounter;
        /// <summary>
        /// Guards only cleanCounter. It is separate from the SQL lock, so counting never waits on a
        /// query.
        /// </summary>
        private Object cleanlock;

        public OAuthRefreshTokenManager(string connectionString, string tableName)
        {
            m_ConnectionString = connectionString;
            m_SQLTableName = SafeTableName(tableName);
            cleanCounter = 0;
            cleanlock = new Object();
        }

        /// <summary>
        /// The name is spliced into SQL text, because identifiers cannot be parameters. Only
        /// letters, digits, underscores, dots and square brackets pass, so "dbo.[Tokens]" is kept,
        /// while a name with a space or a quote gives null.
        /// </summary>
        private static string SafeTableName(string tableName)
        {
            if (tableName == null || !Regex.IsMatch(tableName, @"^[A-Za-z0-9_\.\[\]]+$"))
            {
                return null;
            }
            return tableName;
        }

        /// <summary>
        /// Deletes the row by token without checking client or expiry. An unknown token deletes
        /// nothing and is not an error, but a database error is not caught.
        /// </summary>
        public void RevokeRefreshToken(string refresh_token)
        {
            RemoveRefreshTokenSQL(refresh_token);
        }

        /// <summary>
        /// Returns null and stores nothing when UserId fails TokenManager.SafeUserId with limit 12,
        /// when Database is empty or over 256 characters, or when Server is empty or over 128.
        /// client_id and scopeFlags are stored as given, and an insert error is not caught.
        /// </summary>
        public string GetRefreshToken(string UserId, string Database, string Server, string client_id, uint scopeFlags, bool WindowsAuthentication, bool PKCE)
        {
            if (!TokenManager.SafeUserId(UserId, USERIDLENGTH))
            {
                return null;
            }
            if (string.IsNullOrEmpty(Database) || Database.Length > DATABASELENGTH)
            {
                return null;
            }
            if (string.IsNullOrEmpty(Server) || Server.Length > SERVERLENGTH)
            {
                return null;
            }
            // Counted after the checks, so rejected requests do not advance cleanup.
            CleanRefreshTokens(CLEANINCCREATE);
            string refresh_token = null;
            // Draws again while a row already holds the token. RefreshTokenExists treats a failed
            // query as no row, so a lasting database error ends this loop and then reaches the
            // caller from the insert.
            do
            {
                // The trailing 'w' or 's' is the only record of the authentication kind.
                // IssueNewAccessToken reads it back with EndsWith("w").
                refresh_token = OAuthClient.GenerateId(TOKENLENGTH - 1) + (WindowsAuthentication ? "w" : "s");
            }
            while (RefreshTokenExists(refresh_token));

            // LoginString and AbKey stay null because new rows use the identity columns. The
            // insert does not write loginString or abKey at all.
            OAuthRefreshTokenInfo info = new OAuthRefreshTokenInfo
            {
                AbKey = null,
                LoginString = null,
                client_id = client_id,
                refresh_token = refresh_token,
                refresh_token_expiry = DateTime.UtcNow.AddDays(REFRESHTOKENEXPIREDAYS),
                UserId = UserId,
                Database = Database,
                Server = Server,
                scopeFlags = scopeFlags,
                PKCE = PKCE
            };
            StoreRefreshToken(info);
            return info.refresh_token;
        }

        /// <summary>
        /// Rotates a refresh token. On success it returns an access token and replaces the old
        /// refresh token in the same row, so the old one stops working. On any failure it returns
        /// null and leaves new_refresh_token null; a database error reaches the caller. An
        /// unknown, expired or client-mismatched token is rejected before any access token is
        /// requested.
        /// </summary>
        public string IssueNewAccessToken(string old_refresh_token, string client_id, out string new_refresh_token, TokenManager tokenManager)
        {
            // Counted before the lookup, so failed rotations also advance cleanup.
            CleanRefreshTokens(CLEANINCCREATE);
            new_refresh_token = null;
            OAuthRefreshTokenInfo info = GetInfoFromSQL(old_refresh_token);
            if (info == null)
            {
                return null;
            }

            if (info.isExpired())
            {
                return null;
            }

            if (info.client_id != client_id)
            {
                return null;
            }

            // Recovers the authentication kind from the creation marker, so the new token below
            // keeps the same marker.
            bool WindowsAuthentication = old_refresh_token.EndsWith("w");
            // The access token is built from the identity stored in the row; the caller supplies
            // only the old token and client_id.
            string access_token = tokenManager.GetToken(info.UserId, info.Database, info.Server, null, null, WindowsAuthentication);
            if (access_token == null)
            {
                return null;
            }

            // refresh has worked, make a new key and store it
            do
            {
                new_refresh_token = OAuthClient.GenerateId(TOKENLENGTH - 1) + (WindowsAuthentication ? "w" : "s");
            }
            while (RefreshTokenExists(new_refresh_token));

            // Each rotation starts a new 180-day window, so a token that is rotated at least once
            // in every 180 days stays valid.
            DateTime expiry = DateTime.UtcNow.AddDays(REFRESHTOKENEXPIREDAYS);
            // UserId, Database and Server are written back, possibly as decoded from an old-format
            // loginString, while loginString and abKey are set to NULL. This turns such a row into
            // the new format at its first rotation.
            // The update finds the old token only once: when another rotation replaced it first,
            // this access token is revoked and the rotation fails.
            if (!UpdateRefreshTokenSQL(old_refresh_token, new_refresh_token, info.UserId, info.Database, info.Server, expiry))
            {
                tokenManager.RevokeToken(access_token);
                new_refresh_token = null;
                return null;
            }
            return access_token;
        }

        /// <summary>
        /// A failed lookup counts as absent, since GetInfoFromSQL returns null on any exception.
        /// </summary>
        private bool RefreshTokenExists(string refresh_token)
        {
            return GetOAuthRefreshTokenInfo(refresh_token) != null;
        }

        /// <summary>
        /// Looks the token up without checking expiry or client, so an expired row still yields its
        /// Database until cleanup deletes it. For a legacy row, the decoded Database is returned.
        /// </summary>
        public string GetDatabase(string refresh_token)
        {
            OAuthRefreshTokenInfo info = GetInfoFromSQL(refresh_token);
            if (info == null)
            {
                return null;
            }
            return info.Database;
        }

        /// <summary>
        /// An unknown token or a failed query gives false, the same result as a row whose PKCE is
        /// off or NULL.
        /// </summary>
        public bool GetPKCE(string refresh_token)
        {
            OAuthRefreshTokenInfo info = GetInfoFromSQL(refresh_token);
            if (info == null)
            {
                return false;
            }
            return info.PKCE;
        }


        private OAuthRefreshTokenInfo GetOAuthRefreshTokenInfo(string refresh_token)
        {
            return GetInfoFromSQL(refresh_token);
        }

        private OAuthRefreshTokenInfo GetInfoFromSQL(string refresh_token)
        {
            OAuthRefreshTokenInfo info = null;
            // Every SQL helper locks on this string, so within the process their queries through
            // the same string object never overlap.
            lock (m_ConnectionString)
            {
                try
                {
                    using (SqlConnection connection = new SqlConnection(m_ConnectionString))
                    {
                        connection.Open();

                        SqlCommand cmd = connection.CreateCommand();
                        // Only the token value is a parameter. The table name was screened by
                        // SafeTableName in the constructor.
                        cmd.CommandText = "SELECT refresh_token, refresh_token_expiry, loginString, abKey, [UserId], [Database], [Server], client_id, scope, PKCE FROM " + m_SQLTableName + " WHERE refresh_token=@REFRESHTOKEN";
                        cmd.Parameters.Add(new SqlParameter("@REFRESHTOKEN", refresh_token));
                        SqlDataReader reader = cmd.ExecuteReader();
                        if (reader.Read())
                        {
                            // Nullable columns map to null, and a NULL PKCE reads as false.
                            // Expiry, client_id and scope are read as non-null, so a NULL in any
                            // of them throws before info is assigned; the exception is swallowed
                            // below and the token looks unknown.
                            info = new OAuthRefreshTokenInfo
                            {
                                refresh_token = reader.GetString(0),
                                refresh_token_expiry = reader.GetDateTime(1),
                                LoginString = reader.IsDBNull(2) ? null : reader.GetString(2),
                                AbKey = reader.IsDBNull(3) ? null : reader.GetString(3),
                                UserId = reader.IsDBNull(4) ? null : reader.GetString(4),
                                Database = reader.IsDBNull(5) ? null : reader.GetString(5),
                                Server = reader.IsDBNull(6) ? null : reader.GetString(6),
                                client_id = reader.GetString(7),
                                scopeFlags = (uint)reader.GetInt32(8),
                                PKCE = !reader.IsDBNull(9) && reader.GetBoolean(9)
                            };
                        }
                        reader.Close();
                        connection.Close();
                    }

                    // The legacy path runs only when loginString is non-empty and all three
                    // identity columns are NULL. The decoded values are applied only when all
                    // three are non-empty; otherwise the fields stay null.
                    if (info != null && !string.IsNullOrEmpty(info.LoginString)
                        && info.UserId == null && info.Server == null && info.Database == null)
                    {
                        // legacy OAuth2 support
                        string loginString = LegacyOAuthRefresh.Undo(info.LoginString);
                        string userid;
                        string database;
                        string server;
                        LegacyOAuthRefresh.Parse(loginString, out userid, out database, out server);
                        if (!string.IsNullOrEmpty(userid) && !string.IsNullOrEmpty(database) && !string.IsNullOrEmpty(server))
                        {
                            info.UserId = userid;
                            info.Database = database;
                            info.Server = server;
                        }
                    }
                }
                catch { }
            }
            // Null when no row matched, or when opening the connection, running the query or
            // reading the row failed.
            return info;
        }

        /// <summary>
        /// Maps an OAuth client id to its app and vendor ids. It reads a fixed dbo table, not the
        /// configured one, and both outputs stay null when no row matches or the query fails.
        /// </summary>
        private string GetAppIdFromSQL(string client_id, out string VendorId)
        {
            string appid = null;
            VendorId = null;

            lock (m_ConnectionString)
            {
                try
                {
                    using (SqlConnection connection = new SqlConnection(m_ConnectionString))
                    {
                        connection.Open();

                        SqlCommand cmd = connection.CreateCommand();
                        cmd.CommandText = "SELECT [AppId], [VendorId] FROM [dbo].[MaConfig_IntegrationApp] WHERE [OAuth_client_id]=@CLIENTID";
                        cmd.Parameters.Add(new SqlParameter("@CLIENTID", client_id));
                        SqlDataReader reader = cmd.ExecuteReader();
                        if (reader.Read())
                        {
                            appid = reader.GetString(0);
                            VendorId = reader.GetString(1);
                        }
                        reader.Close();
                        connection.Close();
                    }
                }
                catch { }
            }
            return appid;
        }


        /// <summary>
        /// Unlike the readers, this does not catch errors, so a failed insert reaches
        /// GetRefreshToken's caller.
        /// </summary>
        private void StoreRefreshTokenSQL(OAuthRefreshTokenInfo info)
        {
            lock (m_ConnectionString)
            {
                using (SqlConnection connection = new SqlConnection(m_ConnectionString))
                {
                    connection.Open();

                    SqlCommand cmd = connection.CreateCommand();
                    cmd.CommandText = "INSERT INTO " + m_SQLTableName + " (refresh_token, refresh_token_expiry, [UserId], [Database], [Server], client_id, scope, PKCE) VALUES (@REFRESHTOKEN, @REFRESHTOKENEXPIRY, @USERID, @DATABASE, @SERVER, @CLIENTID, @SCOPE, @PKCE)";
                    cmd.Parameters.Add(new SqlParameter("@REFRESHTOKEN", info.refresh_token));
                    cmd.Parameters.Add(new SqlParameter("@REFRESHTOKENEXPIRY", info.refresh_token_expiry));
                    cmd.Parameters.Add(new SqlParameter("@USERID", info.UserId));
                    cmd.Parameters.Add(new SqlParameter("@DATABASE", info.Database));
                    cmd.Parameters.Add(new SqlParameter("@SERVER", info.Server));
                    cmd.Parameters.Add(new SqlParameter("@CLIENTID", info.client_id));
                    cmd.Parameters.Add(new SqlParameter("@SCOPE", (int)info.scopeFlags));
                    cmd.Parameters.Add(new SqlParameter("@PKCE", info.PKCE));
                    cmd.ExecuteNonQuery();
                    connection.Close();
                }
            }
        }

        private bool UpdateRefreshTokenSQL(string old_refresh_token, string new_refresh_token, string UserId, string Database, string Server, DateTime expiry)
        {
            lock (m_ConnectionString)
            {
                using (SqlConnection connection = new SqlConnection(m_ConnectionString))
                {
                    connection.Open();

                    SqlCommand cmd = connection.CreateCommand();
                    // Rewrites the row found by the old token in place. client_id, scope and PKCE
                    // are not in the SET list, so they carry over unchanged to the new token.
                    cmd.CommandText = "UPDATE " + m_SQLTableName + " SET refresh_token=@NEWREFRESHTOKEN, refresh_token_expiry=@REFRESHTOKENEXPIRY, [UserId]=@USERID, [Database]=@DATABASE, [Server]=@SERVER, loginString = NULL, abKey = NULL WHERE refresh_token=@OLDREFRESHTOKEN";
                    cmd.Parameters.Add(new SqlParameter("@OLDREFRESHTOKEN", old_refresh_token));
                    cmd.Parameters.Add(new SqlParameter("@NEWREFRESHTOKEN", new_refresh_token));
                    cmd.Parameters.Add(new SqlParameter("@REFRESHTOKENEXPIRY", expiry));
                    cmd.Parameters.Add(new SqlParameter("@USERID", UserId));
                    cmd.Parameters.Add(new SqlParameter("@DATABASE", Database));
                    cmd.Parameters.Add(new SqlParameter("@SERVER", Server));
                    // Success means exactly one changed row. Zero means the old token was already
                    // gone, for example deleted by RevokeRefreshToken or by cleanup between the
                    // lookup and this update.
                    bool updated = cmd.ExecuteNonQuery() == 1;
                    connection.Close();
                    return updated;
                }
            }
        }


        private void RemoveRefreshTokenSQL(string refresh_token)
        {
            lock (m_ConnectionString)
            {
                using (SqlConnection connection = new SqlConnection(m_ConnectionString))
                {
                    connection.Open();

                    SqlCommand cmd = connection.CreateCommand();
                    cmd.CommandText = "DELETE FROM " + m_SQLTableName + " WHERE refresh_token=@REFRESHTOKEN";
                    cmd.Parameters.Add(new SqlParameter("@REFRESHTOKEN", refresh_token));
                    cmd.ExecuteNonQuery();
                    connection.Close();
                }
            }
        }

        private void CleanExpiredRefreshTokensSQL()
        {
            lock (m_ConnectionString)
            {
                try
                {
                    DateTime now = DateTime.UtcNow;

                    using (SqlConnection connection = new SqlConnection(m_ConnectionString))
                    {
                        connection.Open();

                        SqlCommand cmd = connection.CreateCommand();
                        // Deletes every row whose expiry is strictly before now, matching the
                        // strict comparison in isExpired. Errors are swallowed, so a failed sweep
                        // does not fail the request that triggered it.
                        cmd.CommandText = "DELETE FROM " + m_SQLTableName + " WHERE refresh_token_expiry < @LIMIT";
                        cmd.Parameters.Add(new SqlParameter("@LIMIT", now));
                        cmd.ExecuteNonQuery();
                        connection.Close();
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        private void StoreRefreshToken(OAuthRefreshTokenInfo info)
        {
            // storage to SQL table
            StoreRefreshTokenSQL(info);
        }

      
        /// <summary>
        /// Adds activity under cleanlock and claims the sweep by resetting the counter, so only one
        /// caller runs each sweep, and the sweep runs after the lock is released. Example: after
        /// 199 calls the counter is 995; the 200th call makes it 1000, resets it to 0 and triggers
        /// the delete.
        /// </summary>
        private void CleanRefreshTokens(int activity)
        {
            bool clean = false;
            lock (cleanlock)
            {
                cleanCounter += activity;

                if (cleanCounter >= CLEANCOUNT)
                {
                    cleanCounter = 0;
                    clean = true;
                }
            }

            if (clean)
            {
                CleanExpiredRefreshTokensSQL();
            }
        }
    }
}
