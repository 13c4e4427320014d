using System;
using System.Data.SqlClient;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Valraria.Authentication.Token
{
    class ValrariaIdentity
    {
        internal string UserId;
        internal string Database;
        internal string Server;
    }

    class TokenState
    {
        internal ValrariaIdentity identity;
        internal DateTime expires;
    }

    /// <summary>
    /// COM clients bind to this class by this GUID, so it must not change once registered.
    /// </summary>
    [Guid("E954622B-3373-4F6B-9714-4EBF06FD9904")]
    [ComVisible(true)]
    public class TokenReader : ITokenReader
    {
        //
        // token table and default SQL login
        // 
        private const string TOKEN_SQL_TABLE_NAME = "WebAPIToken";
        private const string DEFAULT_TOKEN_USER_ID = "MATOKEN";
        private const string DEFAULT_TOKEN_PASSWORD = "<token-password>";
        private const int TOKENLENGTH = 20;

        //
        // Token server connection
        //
        private const int REFRESHEXPIREMINUTES = 10;
        private const int CREATEEXPIREDAYS = 1;
        /// <summary>
        /// Entries live at most ten seconds here, so a revoked token may still resolve in this
        /// process for up to ten seconds.
        /// </summary>
        private const int CACHEMAXIMUMSECONDS = 10;  // ten seconds in cache*
        private const int MAINTENANCECYCLE = 200;

        //
        // token server for our app
        //
        private static string _connectionString;
        private static string _connectionStringWindows;
        private static string _connectionMaConfigString;
        private static string _connectionMaConfigStringWindows;


        //
        // Performance cache
        //
        static Dictionary<string, TokenState> cachedTokens;
        static int maintenanceCount;

        // Public Methods Made Visible To COM
        public TokenReader()
        {
        }


        public string GetUserId(string token)
        {
            //
            // Get the userid.
            //
            ValrariaIdentity identity = GetIdentity(token);
            if (identity == null)
            {
                return null;
            }
            else
            {
                return identity.UserId;
            }
        }

        public string GetDatabase(string token)
        {
            //
            // Get the database.
            //
            ValrariaIdentity identity = GetIdentity(token);
            if (identity == null)
            {
                return null;
            }
            else
            {
                return identity.Database;
            }
        }

        public string GetServer(string token)
        {
            //
            // Get the server.
            //
            ValrariaIdentity identity = GetIdentity(token);
            if (identity == null)
            {
                return null;
            }
            else
            {
                return identity.Server;
            }
        }
        public bool GetSystemCredentials(ref string SystemUid, ref string SystemPassword)
        {
            NetMxToken.GetSystemCredentials(ref SystemUid, ref SystemPassword);
            return true;
        }

        // Private implementation
        private ValrariaIdentity GetIdentity(string token)
        {
            //
            // Make sure we have a token
            //
            if (token == null)
            {
                return null;
            }
            //
            // Make sure the token is valid
            //
            if (token.Length != TOKENLENGTH)
            {
                return null;
            }
            if (!SafeString(token))
            {
                return null;
            }
            
            ValrariaIdentity mi = null;
            try
            {
                if (!GetFromCache(token, out mi))
                {
                    // A failed database read is swallowed by the catch below, and the caller gets
                    // null.
                    GetFromDatabase(token, out mi);
                }
            }
            catch (Exception)
            {
            }
            return mi;
        }

        private bool GetFromCache(string token, out ValrariaIdentity identity)
        {
            // Lazy creation sets the dictionary only while it is still null, so two first callers
            // share one instance.
            if (cachedTokens == null)
            {
                //
                // First time in the code here is where app initializes cache
                //
                System.Threading.Interlocked.CompareExchange(ref cachedTokens, new Dictionary<string, TokenState>(), null);
            }
            //
            // Get data from cache
            //
            bool valid = false;
            DateTime now = DateTime.UtcNow;
            identity = null;
            lock (cachedTokens)
            {
                try
                {
                    if (cachedTokens.ContainsKey(token))
                    {
                        TokenState state = cachedTokens[token];
                        if (state.expires > now)
                        {
                            identity = state.identity;
                            valid = true;
                        }
                        else
                        {
                            //
                            // prcoess expired token
                            //
                            cachedTokens.Remove(token);
                        }
                    }
                    //
                    // Maintain Cache
                    //
                    maintenanceCount++;
                    // Every 200 cache lookups, all expired entries are swept; keys are collected
                    // first because the dictionary cannot be changed while enumerated.
                    if (maintenanceCount >= MAINTENANCECYCLE)
                    {
                        maintenanceCount = 0;
                        List<string> expired = new List<string>();
                        foreach (string key in cachedTokens.Keys)
                        {
                            if (cachedTokens[key].expires < now)
                            {
                                expired.Add(key);
                            }
                        }
                        foreach (string key in expired)
                        {
                            cachedTokens.Remove(key);
                        }
                    }
                }
                catch (Exception)
                {
                    
                }
            }
            return valid;
        }

        private void GetFromDatabase(string token, out ValrariaIdentity identity)
        {
            TokenState state = null;
            identity = null;
            using (SqlConnection connection = new SqlConnection(GetTokenConnectionString(token)))
            {
                connection.Open();
                SqlCommand command = connection.CreateCommand();
                command.CommandText = "SELECT [UserId], [Database], [Server], createTime, refreshTime FROM " + TOKEN_SQL_TABLE_NAME + " WHERE token=@TOKEN";
                command.Parameters.Add(new SqlParameter("@TOKEN", System.Data.SqlDbType.VarChar) { SqlValue = token });
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        state = new TokenState();
                        state.identity = new ValrariaIdentity();
                        state.identity.UserId = reader.GetString(0);
                        state.identity.Database = reader.GetString(1);
                        state.identity.Server = reader.GetString(2);
                        DateTime CreateDate = reader.GetDateTime(3);
                        DateTime RefreshDate = reader.GetDateTime(4);
                        // Expiry is the earliest of refresh plus 10 minutes, creation plus 1 day,
                        // and now plus 10 seconds. For a token refreshed 2 minutes ago, that is
                        // now plus 10 seconds.
                        state.expires = RefreshDate.AddMinutes(REFRESHEXPIREMINUTES);
                        if (CreateDate.AddDays(CREATEEXPIREDAYS) < state.expires)
                        {
                            state.expires = CreateDate.AddDays(CREATEEXPIREDAYS);
                        }
                        DateTime utcnow = DateTime.UtcNow;
                        if (utcnow.AddSeconds(CACHEMAXIMUMSECONDS) < state.expires)
                        {
                            state.expires = utcnow.AddSeconds(CACHEMAXIMUMSECONDS);
                        }
                        // A token already past its database expiry is neither cached nor returned,
                        // and identity stays null.
                        if (utcnow < state.expires)
                        {
                            lock (cachedTokens)
                            {
                                // Another thread may have cached the token since the cache check;
                                // the first entry is kept and this one is dropped.
                                if (!cachedTokens.ContainsKey(token))
                                {
                                    cachedTokens.Add(token, state);
                                }
                            }
                            identity = state.identity;
                        }
                    }
                }
            }
        }


    
        //
        // All tokens are generate in a set format that prevents
        // SQL injection. This routine makes sure that the token
        // hasn't been tampered with.
        //
        private bool SafeString(string s)
        {
            //
            // Make sure the token contains only safe characters
            //
            foreach (char c in s)
            {
                // digits valid
                if (('0' <= c) && (c <= '9')) continue;
                // lower case valid
                if (('a' <= c) && (c <= 'z')) continue;
                // upper case valid
                if (('A' <= c) && (c <= 'Z')) continue;
                // invalid character
                return false;
            }
            return true;
        }

        //
        // Get connection string for specific token.
        //
        private string GetTokenConnectionString(string token)
        {
            //
            // Note that we could, in theory, have more than just these strings...
            // (But right now there are only two possible token strings).
            //
            InitConnectionStrings();

            // default to SQL server authentication for backwards compatibility
            bool bWindowsAuthentication = (token.Substring(19, 1) == "w");
            if (!bWindowsAuthentication)
            {
                return _connectionString;
            }
            else
            {
                return _connectionStringWindows;
            }
        }


        //
        // Get the connection strings.
        //
        private void GetTokenConnectionStrings(ref string SqlConnectionString, ref string WindowsConnectionString)
        {
            //
            // Note that we could, in theory, have more than just these strings...
            // (But right now there are only two possible token strings).
            //
            InitConnectionStrings();
            // default to SQL server authentication for backwards compatibility
            SqlConnectionString = _connectionString;
            WindowsConnectionString = _connectionStringWindows;
        }

        //
        // Get the connection strings.
        //
        private void GetMaConfigConnectionStrings(ref string SqlConnectionString, ref string WindowsConnectionString)
        {
            //
            // Note that we could, in theory, have more than just these strings...
            // (But right now there are only two possible token strings).
            //
            InitMaConfigConnectionStrings();
            // default to SQL server authentication for backwards compatibility
            SqlConnectionString = _connectionMaConfigString;
            WindowsConnectionString = _connectionMaConfigStringWindows;
        }

        //
        // Initialize the token connection strings from the permanent memory store
        //
        private void InitConnectionStrings()
        {
            // Both strings are built once per process from the stored token credentials and kept
            // in statics; the check is not locked, so concurrent first calls may both build them.
            if (_connectionString == null || _connectionStringWindows == null)
            {
                NetMaConfig netMaConfig = new NetMaConfig();
                // Pull the uid and password from the registry:
                string pwd;
                string server;
                string database;
                string uid = netMaConfig.GetTokenCredentials(out pwd, out server, out database);
                _connectionString = string.Format("SERVER={0};DATABASE={1};UID={2};PASSWORD={3}", server, database, uid, pwd);
                _connectionStringWindows = string.Format("SERVER={0};DATABASE={1};Trusted_Connection=yes;", server, database);
            }
        }

        //
        // Initialize the MaConfig connection strings from the permanent memory store
        //
        private void InitMaConfigConnectionStrings()
        {
            if (_connectionMaConfigString == null || _connectionMaConfigStringWindows == null)
            {
                NetMaConfig netMaConfig = new NetMaConfig();
                // Pull the uid and password from the registry:
                string uid;
                string pwd;
                string server;
                string database = netMaConfig.GetMaConfigCredentials(out uid, out pwd, out server);
                // An empty database name falls back to MACONFIG and an empty user to MASYSTEM; the
                // password is used as returned.
                if (database.Length == 0)
                {
                    database = "MACONFIG";
                }
                if (uid.Length == 0)
                {
                    uid = "MASYSTEM";
                }
                _connectionMaConfigString = string.Format("SERVER={0};DATABASE={1};UID={2};PASSWORD={3}", server, database, uid, pwd);
                _connectionMaConfigStringWindows = string.Format("SERVER={0};DATABASE={1};Trusted_Connection=yes;", server, database);
            }
        }
    }

}
