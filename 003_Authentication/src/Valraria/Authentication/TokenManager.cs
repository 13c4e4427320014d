/*
 * Issues, validates, refreshes and revokes 20-character tokens kept in a SQL table, with a
 * short-lived in-process dictionary in front of it. GetToken checks the identity values, generates
 * an unused token and hands it to StoreToken, which puts it in the cache and then writes it to
 * SQL. Reads go through GetTokenInfo, which tries the cache first and falls back to SQL.
 * GetUserIdentity also refreshes the access time, but skips the SQL write while a fresh cache
 * entry exists. Expired rows are purged from time to time by CleanTokens, which counts creations
 * more heavily than reads.
 */
using System;
using System.Data.SqlClient;
using System.Data;
using System.Text.RegularExpressions;
using Valraria.Authentication.Token;

namespace Valraria.Authentication
{
    /// <summary>
    /// The cache, counters and lock objects are instance fields, so separate TokenManager instances
    /// keep separate caches and separate purge counts.
    /// </summary>
    public class TokenManager
    {
        /// <summary>
        /// Length of every generated token: 19 characters from OAuthClient.GenerateId plus one mode
        /// letter. SafeString uses it only as an upper bound.
        /// </summary>
        private static int TOKENLENGTH = 20;
        /// <summary>
        /// Shared threshold for the SQL purge (cleanCounter reaches 200) and for the cache sweep
        /// (cacheCleanCounter goes above 200, so on the 201st insert).
        /// </summary>
        private static int CLEANCOUNT = 200;
        /// <summary>
        /// Weight a read adds to cleanCounter. Reads add 1 and creations add 5, so a purge follows
        /// 200 reads, 40 creations, or a mix such as 100 reads plus 20 creations.
        /// </summary>
        private static int CLEANINCREFRESH = 1;
        private static int CLEANINCCREATE = 5;
        /// <summary>
        /// This string is also the lock object for every SQL access, so all database calls through
        /// one instance run one at a time.
        /// </summary>
        private string m_ConnectionString;
        /// <summary>
        /// The table name is joined into every statement's text rather than passed as a parameter.
        /// </summary>
        private string m_SQLTableName;
        private int cleanCounter;
        private System.Object cleanlock;
        private System.Object cachelock;
        /// <summary>
        /// Entries count as fresh for TokenInfo.PROCESSCACHESECONDS after their RefreshDate. They
        /// are removed only on lookup or by the periodic sweep in CacheToken.
        /// </summary>
        private System.Collections.Generic.Dictionary<string,TokenInfo> ShortTermProcessCache;
        private int cacheCleanCounter;

        // Constructs the TokenManager using specific connection & table
        public TokenManager(string connectionString, string tableName)
        {
            m_ConnectionString = connectionString;
            m_SQLTableName = tableName;
            cleanCounter = 0;
            cacheCleanCounter = 0;
            //
            // Note that the user in the connection string must have
            // SQL permission to insert, delete, and update within the
            // m_SQLTableName table.
            //
            cleanlock = new System.Object();
            cachelock = new System.Object();
            ShortTermProcessCache = new System.Collections.Generic.Dictionary<string,TokenInfo>();
        }

        // Constructs the TokenManager using token specific connection strings
        public static TokenManager ConstructTokenManager(bool bWindowsAuthentication)
        {
           
            // Reads the user id, password, server and database for the token store. The password
            // is used only when SQL login is chosen.
            NetMaConfig netMaConfig = new NetMaConfig();
            // Pull the uid and password from the registry:
            string pwd;
            string server;
            string database;
            string uid = netMaConfig.GetTokenCredentials(out pwd, out server, out database);

            string connectionString = null;
            if (!bWindowsAuthentication)
            {
                connectionString = string.Format("SERVER={0};DATABASE={1};UID={2};PASSWORD={3}", server, database, uid,  pwd);
            }
            else
            {
                // The Windows variant uses integrated security, so uid and pwd are ignored.
                connectionString = string.Format("SERVER={0};DATABASE={1};Trusted_Connection=yes;", server, database);
            }

            // TokenReader also queries the WebAPIToken table, so tokens issued here can be
            // resolved there.
            return new TokenManager(connectionString, "WebAPIToken");
        }

        // Create a new token and store in SQL
        public string GetToken(string UserId, string Database, string Server, string AppId, string VendorId, bool WindowsAuthentication)
        {
            //
            // Create unique token
            //
            if ((UserId == null) || (UserId.Length > 12)) {
                // A null or over-long user id, database or server returns null before any SQL
                // work. The limits are 12, 256 and 128 characters.
                return null;
            }
            if ((Database == null) || (Database.Length > 256)) {
                return null;
            }
            if ((Server==null) || (Server.Length > 128)) {
                return null;
            }

            // A creation adds 5 to the purge counter. If the threshold is reached, the DELETE runs
            // right here, before the token is generated, and any SQL error escapes from GetToken.
            CleanTokens(CLEANINCCREATE);
           
            string token = null;
            do {
                // The last character records the authentication mode. TokenReader checks position
                // 19 for "w" to pick the trusted connection and uses SQL login otherwise. On a
                // collision found by TokenExists, a new value is drawn.
                token = OAuthClient.GenerateId(TOKENLENGTH - 1) + (WindowsAuthentication ? "w" : "s");
            } while (TokenExists(token));
            //
            // Store token
            //
            TokenInfo Info = new TokenInfo(UserId, Database, Server, AppId, VendorId);
            // With update false, there is no refresh and no cache short-cut. A failed write throws
            // TokenInsertException out of GetToken.
            StoreToken(token, Info, false);
            //
            // pass back to caller
            //
            return token;
        }

        // Remove a token.
        public void RevokeToken(string token)
        {
            // Only the SQL row is deleted, and exceptions are not caught. A ShortTermProcessCache
            // entry stays until GetInfoFromCache finds it expired or older than
            // PROCESSCACHESECONDS.
            RemoveTokenSQL(token);
        }


        /// <summary>
        /// Deletes every row that matches the server, database and user from three tables in turn,
        /// over one connection and with no transaction. Any exception, including one after the
        /// first delete, returns false.
        /// </summary>
        public bool RevokeAccessToken(string server, string database, string userId)
        {
            System.Diagnostics.Trace.WriteLine(String.Format(">TokenManager::RevokeAccessToken {0} {1} {2} - BEGIN", server, database, userId));

            lock (m_ConnectionString)
            {
                try
                {
                    using (SqlConnection connection = new SqlConnection(m_ConnectionString))
                    {
                        connection.Open();
                        System.Diagnostics.Trace.WriteLine(String.Format(">TokenManager::RevokeAccessToken - open connection"));
                        //
                        // Setup the command
                        // 
                        using (SqlCommand command = connection.CreateCommand())
                        {
                            // The parameters are added once and reused by all three statements;
                            // only CommandText changes between them.
                            command.Parameters.Add(new System.Data.SqlClient.SqlParameter("@SRV", System.Data.SqlDbType.VarChar) { SqlValue = server });
                            command.Parameters.Add(new System.Data.SqlClient.SqlParameter("@DB", System.Data.SqlDbType.VarChar) { SqlValue = database });
                            command.Parameters.Add(new System.Data.SqlClient.SqlParameter("@UID", System.Data.SqlDbType.VarChar) { SqlValue = userId });

                            // Webapitoken
                            command.CommandText = "DELETE FROM " + m_SQLTableName + " WHERE [server]=@SRV AND [database]=@DB and [userid]=@UID "; ;
                            command.ExecuteNonQuery();

                            System.Diagnostics.Trace.WriteLine(String.Format(">TokenManager::RevokeAccessToken - 1"));


                            // OAuthCodeCache
                            command.CommandText = "DELETE FROM " + "OAuth2" + "Authorization" + " WHERE [server]=@SRV AND [database]=@DB and [userid]=@UID "; ;
                            command.ExecuteNonQuery();

                            System.Diagnostics.Trace.WriteLine(String.Format(">TokenManager::RevokeAccessToken - 2"));


                            // OAuthAccessTokenCache
                            command.CommandText = "DELETE FROM " + "OAuth2" + "RefreshToken" + " WHERE [server]=@SRV AND [database]=@DB and [userid]=@UID "; ;
                            command.ExecuteNonQuery();

                            System.Diagnostics.Trace.WriteLine(String.Format(">TokenManager::RevokeAccessToken - 3"));
                        }
                        // Returned after all three deletes have run, even if none of them matched
                        // a row.
                        return true;
                    }
                }
                catch (Exception)
                {
                }
            }
            // Reached only through the catch.
            return false;
        }




        // Check expiration of token, returns true if token doesn't exist
        public bool IsTokenExpired(string token)
        {
            // A null, over-long or non-alphanumeric token counts as expired. A shorter
            // alphanumeric string passes this check and then finds no row.
            if (!SafeString(token, TOKENLENGTH))
                return true;
            //
            // Retrieve from storage
            //
            TokenInfo Info = GetTokenInfo(token);
            // Unlike GetUserIdentity, this neither refreshes the access time nor adds to the purge
            // counter.
            if ((Info != null) && (!Info.isExpired())) {
                return false;
            }
            return true;
        }

        // Retrieve user identity - database & token are both output 
        public string GetUserIdentity(string token, out string Database, out string Server, out string AppId, out string VendorId)
        {
            //
            // initialization
            //
            string UserId = null;
            Database = null;
            Server = null;
            AppId = null;
            VendorId = null;
            // Every output is set to null first, so each early return leaves them null.
            if (!SafeString(token, TOKENLENGTH))
                return null;
            //
            // routine maintenance (makes maintenance distributed)
            //
            CleanTokens(CLEANINCREFRESH);
            //
            // Retrieve from storage
            //
            TokenInfo Info = GetTokenInfo(token);
            // For a valid entry, StoreToken(update true) refreshes and writes refreshTime, unless
            // a fresh cache entry makes it return early.
            if ((Info != null) && (!Info.isExpired()))
            {
                //
                // update token access time
                //
                StoreToken(token, Info, true);
                //
                // Reset access & time
                //
                UserId = Info.UserId;
                Database = Info.Database;
                Server = Info.Server;
                // AppId and VendorId are empty strings when Info came from SQL. Their original
                // values survive only while the cache holds the object stored by GetToken.
                AppId = Info.AppId;
                VendorId = Info.VendorId;
            }
            // Null for a malformed, unknown or expired token.
            return UserId;
        }

        //
        // token already represented?
        //
        private bool TokenExists(string token)
        {
            // Because GetInfoFromSQL returns null on any error, a failed query reads as "not
            // existing".
            return !(null == GetTokenInfo(token));
        }

        //
        // Access the information
        //
        private TokenInfo GetTokenInfo(string token)
        {
            // A stale or expired cache entry is removed inside GetInfoFromCache, and the lookup
            // falls through to SQL.
            TokenInfo Info = GetInfoFromCache(token);
            if (Info == null) {
                // The SQL result is not cached here; only StoreToken adds entries.
                Info = GetInfoFromSQL(token);
            }
            return Info;
        }

        //
        // Retrieve token information from SQL
        //
        private TokenInfo GetInfoFromSQL(string token)
        {
            TokenInfo Info = null;
            lock(m_ConnectionString)
            {
                try
                {
                    using (SqlConnection connection = new SqlConnection(m_ConnectionString))
                    {
                        connection.Open();
                        //
                        // Setup the command
                        // 
                        SqlCommand command = connection.CreateCommand();
                        // This is the same query that TokenReader's GetFromDatabase runs.
                        command.CommandText = "SELECT [UserId], [Database], [Server], createTime, refreshTime FROM " + m_SQLTableName + " WHERE token=@TOKEN";
                        command.Parameters.Add(new System.Data.SqlClient.SqlParameter("@TOKEN", System.Data.SqlDbType.VarChar) { SqlValue = token });

                        SqlDataReader reader = command.ExecuteReader();
                        if (reader.Read())
                        {
                            // The table has no AppId or VendorId columns, so both are filled with
                            // empty strings.
                            Info = new TokenInfo(reader.GetString(0), reader.GetString(1), reader.GetString(2), "", "");
                            Info.CreateDate = reader.GetDateTime(3);
                            Info.RefreshDate = reader.GetDateTime(4);
                        }

                        reader.Close();
                        connection.Close();
                    }
                }
                catch
                {
                }
            }
            // Null when there is no row or when any error occurred.
            return Info;
        }

        //
        // Store user identity information
        //
        private void StoreTokenSQL(string token, TokenInfo info)
        {
            // lock m_ConnectionString object to ensure data integrity
            lock (m_ConnectionString)
            {
                try
                {
                    using (SqlConnection connection = new SqlConnection(m_ConnectionString))
                    {
                        connection.Open();
                        //
                        // Setup the command
                        // 
                        SqlCommand command = connection.CreateCommand();
                        // An existing row gets only refreshTime updated, which keeps its identity
                        // and createTime. A missing row is inserted in full. Either branch affects
                        // one row.
                        command.CommandText = "IF EXISTS (SELECT token FROM " + m_SQLTableName + " WHERE token=@TOKEN)\n" +
"BEGIN\n" +
"UPDATE " + m_SQLTableName + " SET refreshTime=@REFRESHTIME WHERE token=@TOKEN\n" +
"END\n" +
"ELSE\n" +
"BEGIN\n" +
"INSERT INTO " + m_SQLTableName + " (token, [UserId], [Database], [Server], createTime, refreshTime) VALUES (@TOKEN, @USERID, @DATABASE, @SERVER, @CREATETIME, @REFRESHTIME)\n" +
"END";

                        command.Parameters.Add(new System.Data.SqlClient.SqlParameter("@TOKEN", System.Data.SqlDbType.VarChar) { SqlValue = token });
                        command.Parameters.Add(new System.Data.SqlClient.SqlParameter("@USERID", System.Data.SqlDbType.VarChar) { SqlValue = info.UserId });
                        command.Parameters.Add(new System.Data.SqlClient.SqlParameter("@DATABASE", System.Data.SqlDbType.VarChar) { SqlValue = info.Database });
                        command.Parameters.Add(new System.Data.SqlClient.SqlParameter("@SERVER", System.Data.SqlDbType.VarChar) { SqlValue = info.Server });

                        // The SQL type of these parameters is inferred from the DateTime values.
                        command.Parameters.Add(new SqlParameter("@CREATETIME", info.CreateDate));
                        command.Parameters.Add(new SqlParameter("@REFRESHTIME", info.RefreshDate));

                        // Any affected-row count other than 1 is turned into an exception. The
                        // catch converts it, like connection or SQL errors, into
                        // TokenInsertException.
                        if (command.ExecuteNonQuery() != 1)
                        {
                            throw (new Exception());
                        }

                        connection.Close();
                    }
                }
                catch (Exception)
                {
                    //
                    //  If we have an exception in store we found a malformed token!
                    //
                    throw (new TokenInsertException());
                }
            }
        }

        //
        // Remove user identity information
        //
        private void RemoveTokenSQL(string token)
        {
            // No catch here: open or delete failures reach the caller of RevokeToken.
            lock (m_ConnectionString)
            {
                using (SqlConnection connection = new SqlConnection(m_ConnectionString))
                {
                    connection.Open();
                    //
                    // Setup the command
                    // 
                    SqlCommand command = connection.CreateCommand();
                    command.CommandText = "DELETE FROM " + m_SQLTableName + " WHERE token=@TOKEN";
                    command.Parameters.Add(new System.Data.SqlClient.SqlParameter("@TOKEN", System.Data.SqlDbType.VarChar) { SqlValue = token });

                    command.ExecuteNonQuery();
                    connection.Close();
                }
            }
        }

        //
        // Clear out expired tokens
        //
        private void CleanExpiredTokensSQL()
        {
            lock(m_ConnectionString)
            {
                // A row goes if it was created more than CREATEEXPIREDAYS ago or refreshed more
                // than REFRESHEXPIREMINUTES ago. Both cutoffs come from UtcNow, so stored times
                // are compared as UTC.
                DateTime MinCreate = DateTime.UtcNow.AddDays(-TokenInfo.CREATEEXPIREDAYS);
                DateTime MinRefresh = DateTime.UtcNow.AddMinutes(-TokenInfo.REFRESHEXPIREMINUTES);
                using (SqlConnection connection = new SqlConnection(m_ConnectionString))
                {
                    connection.Open();
                    //
                    // Setup the command
                    // 
                    SqlCommand command = connection.CreateCommand();
                    command.CommandText = "DELETE FROM " + m_SQLTableName + " WHERE createTime < @MINCREATE OR refreshTime < @MINREFRESH";
                    command.Parameters.Add(new SqlParameter("@MINCREATE", MinCreate));
                    command.Parameters.Add(new SqlParameter("@MINREFRESH", MinRefresh));

                    // Errors are not caught and propagate through CleanTokens into GetToken or
                    // GetUserIdentity.
                    command.ExecuteNonQuery();

                    connection.Close();
                }
            }
        }

        //
        // Store token and information persistently
        // and update access time
        //
        private void StoreToken(string token, TokenInfo info, bool update)
        {
            if (update)
            {
                //
                // Avoid lots of SQL - the ShortTermProcessCache
                // 
                TokenInfo cached = GetInfoFromCache(token);
                // A cached entry within PROCESSCACHESECONDS of its RefreshDate means the refresh
                // and SQL write are skipped. This limits writes for a token used repeatedly.
                if (cached != null)
                {
                    return;
                }
                // Refresh runs before caching and writing, so the cache and the table receive the
                // same refreshed object.
                info.Refresh();
            }
            // The cache is filled before SQL, so if StoreTokenSQL throws, the entry is already
            // cached.
            CacheToken(token, info);
            StoreTokenSQL(token, info);
        }

        //
        // Routinely lets the database get rid of old tokens
        //
        private void CleanTokens(int activity)
        {
            bool clean = false;
            lock (cleanlock)
            {
                // Example: at 195, a GetToken adds 5 to reach 200. The counter resets to 0 and
                // this call purges.
                cleanCounter += activity;
                if (cleanCounter >= CLEANCOUNT)
                {
                    cleanCounter = 0;
                    clean = true;
                }
            }
            if (clean)
            {
                // The purge runs outside cleanlock, so other callers wait only for the counter
                // update. The DELETE itself still serialises on m_ConnectionString.
                CleanExpiredTokensSQL();
            }
        }


        // function to test for safe user id
        internal static bool SafeUserId(string uid, int maxLength)
        {
            // Null or longer than maxLength is rejected. An empty string fails the regex, which
            // needs a leading letter.
            if ((uid == null) || (uid.Length > maxLength))
            {
                return false;
            }
            // Allowed: a letter, then letters, digits, $, # or _. "a1$" passes and "1abc" fails.
            Regex regEx = new Regex("^[A-Za-z][A-Za-z0-9$#_]*$");

            return regEx.IsMatch(uid);
        }

        //
        // All tokens are generate in a set format that prevents
        // SQL injection. This routine makes sure that the token
        // hasn't been tampered with.
        //
        // This method verifies a string is a safe token.
        //
        internal static bool SafeString(string s, int maxLength)
        {
            // Only a maximum length is enforced, so an empty string passes the loop and returns
            // true.
            if (s == null || s.Length > maxLength)
            {
                return false;
            }
            foreach (char c in s)
            {
                if (('0' <= c) && (c <= '9')) continue;
                if (('a' <= c) && (c <= 'z')) continue;
                if (('A' <= c) && (c <= 'Z')) continue;
                return false;
            }
            return true;
        }

        //
        // Cache the token - just to reduce SQL load while the server is processing state
        //
        private void CacheToken(string token, TokenInfo info)
        {
            lock (cachelock)
            {
                // Re-caching a token replaces its entry.
                if (ShortTermProcessCache.ContainsKey(token))
                {
                    ShortTermProcessCache.Remove(token);
                }
                ShortTermProcessCache.Add(token, info);
                cacheCleanCounter++;
                if (cacheCleanCounter > CLEANCOUNT)
                {
                    DateTime utcnow = DateTime.UtcNow;
                    System.Collections.Generic.List<string> list = new System.Collections.Generic.List<string>();
                    // The keys are copied first so that entries can be removed while looping.
                    list.AddRange(ShortTermProcessCache.Keys);
                    foreach (string key in list)
                    {
                        // The sweep looks only at RefreshDate age, not isExpired.
                        if (ShortTermProcessCache[key].RefreshDate.AddSeconds(TokenInfo.PROCESSCACHESECONDS) < utcnow)
                        {
                            ShortTermProcessCache.Remove(key);
                        }
                    }
                    cacheCleanCounter = 0;
                }
            }
        }
        /// <summary>
        /// Returns the cached object itself, not a copy.
        /// </summary>
        private TokenInfo GetInfoFromCache(string token)
        {
            TokenInfo info = null;
            lock (cachelock)
            {
                if (ShortTermProcessCache.ContainsKey(token))
                {
                    info = ShortTermProcessCache[token];
                    DateTime utcnow = DateTime.UtcNow;
                    DateTime refresh = info.RefreshDate.AddSeconds(TokenInfo.PROCESSCACHESECONDS);
                    // An entry that is expired, or older than PROCESSCACHESECONDS since its
                    // RefreshDate, is dropped here and null is returned.
                    if ((info.isExpired()) || (refresh < utcnow))
                    {
                        info = null;
                        ShortTermProcessCache.Remove(token);
                    }
                }
            }
            return info;
        }
    }
}
