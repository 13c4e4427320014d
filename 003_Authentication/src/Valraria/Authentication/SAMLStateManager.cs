/*
 * Keeps SAML request state and session data in SQL Server. GetSAMLState stores a redirect under a
 * random state in the given table, tagged with a fixed client id. GetSAMLRedirect later hands that
 * redirect back once and deletes the row. SetSessionIndex and GetSessionIndex save and read
 * session-index and name-ID details in SAML2Session, while GetConfigurationInfo and both
 * GetSAMLAccess overloads read active SAML2_Config rows for a database. Each database call locks
 * on the connection string, and creating or redeeming a state feeds a counter that periodically
 * purges expired rows and sessions older than SESSIONINDEX_EXPIRE_DAYS.
 */
using System;
using System.Linq;
using System.Text;
using System.Data.SqlClient;

namespace Valraria.Authentication
{
    public class SAMLStateManager
    {
        /// <summary>
        /// Longest redirect, in characters, that GetSAMLState stores; a redirect of 301 characters
        /// or more gives null.
        /// </summary>
        public static int REDIRECTLENGTH = 300;
        /// <summary>
        /// Used both as the length of generated states and as the length passed to SafeString when
        /// a state comes back.
        /// </summary>
        private static int CODELENGTH = 20;

        /// <summary>
        /// GetSAMLState and GetSAMLRedirect each add CLEANINCCREATE, so their combined hundredth
        /// call runs the purge.
        /// </summary>
        private static int CLEANCOUNT = 100;
        private static int CLEANINCCREATE = 1;

        /// <summary>
        /// For example, a state made at 10:00:00 UTC redeems until 10:10:00 and gives null after
        /// that.
        /// </summary>
        private static int STATEEXPIREMINUTES = 10;

        /// <summary>
        /// Age, measured from createTime, at which SAML2Session rows are purged.
        /// </summary>
        private static int SESSIONINDEX_EXPIRE_DAYS = 180;

        private string m_ConnectionString;
        private string m_SQLTableName;

        /// <summary>
        /// Written into client_id of every state row and required by every state query and delete,
        /// so only rows that carry it are treated as states.
        /// </summary>
        private static string SAML2CLIENTID = "SAML25xo5lykpxd";

        /// <summary>
        /// Calls since the last purge; guarded by cleanlock rather than by the database lock.
        /// </summary>
        private int cleanCounter;
        private object cleanlock;

        public SAMLStateManager(string connectionString, string tableName)
        {
            m_ConnectionString = connectionString;
            m_SQLTableName  = tableName;

            cleanCounter = 0;
            cleanlock = new object();
        }

        /// <summary>
        /// Creates a random state that is valid for STATEEXPIREMINUTES and returns it. It returns
        /// null for a null redirect or one longer than REDIRECTLENGTH. If the insert fails, the
        /// error reaches the caller.
        /// </summary>
        public string GetSAMLState(string Redirect)
        {
            if (Redirect == null || Redirect.Length > REDIRECTLENGTH)
            {
                return null;
            }

            // to keep the state tokens table clean from expired tokens over time
            CleanTokens(CLEANINCCREATE);

            string sRequestState = null;

            // Generate code until non exists
            do
            {
                // No marker is appended, unlike OAuthCodeManager codes. The loop repeats while a
                // state row with the same value exists, and a lookup error reads as no row, which
                // ends the loop.
                sRequestState = OAuthClient.GenerateId(CODELENGTH);
            } while (StateExists(sRequestState));

            SAMLStateInfo info = new SAMLStateInfo
            {
                RequestState = sRequestState,
                Redirect = Redirect,
                state_expiry = DateTime.UtcNow.AddMinutes(STATEEXPIREMINUTES)
            };

            StoreState(info);

            return info.RequestState;
        }
        /// <summary>
        /// Returns the redirect stored for a state and deletes the state, so each state can be used
        /// once. An expired state gives null.
        /// </summary>
        public string GetSAMLRedirect(string State)
        {
            // Input that fails SafeString returns null before the purge counter moves or the
            // database is read.
            if (!TokenManager.SafeString(State, CODELENGTH))
            {
                return null;
            }

            CleanTokens(CLEANINCCREATE);

            SAMLStateInfo info = GetInfoFromSQL(State);
            // The comparison is strict, so a state is still valid at exactly state_expiry. Expired
            // states are left for the purge, and a lookup error also gives null because
            // GetInfoFromSQL swallows it.
            if (info == null || DateTime.UtcNow > info.state_expiry)
            {
                return null;
            }

            // The state is removed before the redirect is returned, and only the call whose delete
            // removes it gets the redirect. A second call with the same state gets null.
            if (!RemoveStateSQL(State))
            {
                return null;
            }

            return info.Redirect;
        }

        private void StoreState(SAMLStateInfo info)
        {
            StoreStateSQL(info);
        }

        /// <summary>
        /// Deletes a state whatever its expiry; the result saying whether a row was removed is
        /// discarded.
        /// </summary>
        public void RevokeState(string RequestState)
        {
            RemoveStateSQL(RequestState);
        }

        private Boolean StateExists(string RequestState)
        {
            return (null != GetSAMLStateInfo(RequestState));
        }

        private SAMLStateInfo GetSAMLStateInfo(string code)
        {
            return GetInfoFromSQL(code);
        }

        /// <summary>
        /// Filters on client_Id as well as code, so rows in the table with another client id are
        /// invisible here. Any error is swallowed and gives null, which callers treat the same as a
        /// missing state.
        /// </summary>
        private SAMLStateInfo GetInfoFromSQL(string code)
        {
            SAMLStateInfo info = null;

            lock (m_ConnectionString)
            {
                try
                {
                    using (SqlConnection conn = new SqlConnection(m_ConnectionString))
                    {
                        conn.Open();
                        SqlCommand cmd = conn.CreateCommand();
                        cmd.CommandText = "SELECT code, code_expiry, loginString FROM " + m_SQLTableName + " WHERE code=@CODE AND client_Id=@SAML2CLIENTID";
                        cmd.Parameters.Add(new SqlParameter("@CODE", code));
                        cmd.Parameters.Add(new SqlParameter("@SAML2CLIENTID", SAML2CLIENTID));

                        using (SqlDataReader reader = cmd.ExecuteReader())
                        {
                            if (reader.Read())
                            {
                                info = new SAMLStateInfo
                                {
                                    RequestState = reader.GetString(0),
                                    state_expiry = reader.GetDateTime(1),
                                    Redirect = reader.GetString(2)
                                };
                            }
                        }
                        conn.Close();
                    }
                }
                catch
                {

                }
            }

            return info;
        }

        /// <summary>
        /// Stores the redirect in loginString together with the fixed client id and a constant
        /// scope. There is no catch, so a failed insert throws to GetSAMLState's caller.
        /// </summary>
        private void StoreStateSQL(SAMLStateInfo info)
        {
            lock (m_ConnectionString)
            {
                using (SqlConnection conn = new SqlConnection(m_ConnectionString))
                {
                    conn.Open();

                    SqlCommand cmd = conn.CreateCommand();
                    cmd.CommandText = "INSERT INTO " + m_SQLTableName + " (code, code_expiry, loginString, client_id, scope) VALUES (@CODE, @CODEEXPIRY, @LOGINSTRING, @SAML2CLIENTID, 2)";
                    cmd.Parameters.Add(new SqlParameter("@CODE", info.RequestState));
                    cmd.Parameters.Add(new SqlParameter("@CODEEXPIRY", info.state_expiry));
                    cmd.Parameters.Add(new SqlParameter("@LOGINSTRING", info.Redirect));
                    cmd.Parameters.Add(new SqlParameter("@SAML2CLIENTID", SAML2CLIENTID));
                    cmd.ExecuteNonQuery();

                    conn.Close();
                }
            }
        }

        /// <summary>
        /// Returns true only when exactly one row was deleted. The delete's row count, not the
        /// earlier read, decides which of several concurrent callers gets the redirect. Errors
        /// reach the caller.
        /// </summary>
        private bool RemoveStateSQL(string RequestState)
        {
            lock (m_ConnectionString)
            {
                using (SqlConnection conn = new SqlConnection(m_ConnectionString))
                {
                    conn.Open();
                    SqlCommand cmd = conn.CreateCommand();
                    cmd.CommandText = "DELETE FROM " + m_SQLTableName + " WHERE code=@CODE AND client_Id=@SAML2CLIENTID";
                    cmd.Parameters.Add(new SqlParameter("@CODE", RequestState));
                    cmd.Parameters.Add(new SqlParameter("@SAML2CLIENTID", SAML2CLIENTID));

                    bool removed = cmd.ExecuteNonQuery() == 1;

                    conn.Close();
                    return removed;
                }
            }
        }

        /// <summary>
        /// Runs both deletes in one batch. The first removes every row in the table whose
        /// code_expiry has passed, whatever its client id. The second removes SAML2Session rows
        /// older than 180 days; for example, a row created 181 days ago goes. Errors are swallowed.
        /// </summary>
        private void CleanExpiredTokensSQL()
        {
            lock (m_ConnectionString)
            {
                try
                {
                    DateTime limit = DateTime.UtcNow;
                    DateTime indexlimit = DateTime.UtcNow.AddDays(-SESSIONINDEX_EXPIRE_DAYS);

                    using (SqlConnection conn = new SqlConnection(m_ConnectionString))
                    {
                        conn.Open();

                        SqlCommand cmd = conn.CreateCommand();
                        cmd.CommandText = "DELETE FROM " + m_SQLTableName + " WHERE code_expiry < @LIMIT; DELETE FROM [SAML2Session] WHERE [createTime] < @INDEXLIMIT";
                        cmd.Parameters.Add(new SqlParameter("@LIMIT", limit));
                        cmd.Parameters.Add(new SqlParameter("@INDEXLIMIT", indexlimit));
                        cmd.ExecuteNonQuery();

                        conn.Close();
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Same rule as OAuthCodeManager: the counter is reset under cleanlock so one caller per
        /// hundred purges, and the purge itself runs outside that lock.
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

        /// <summary>
        /// Inserts one session row stamped with the current UTC time; null name-ID parts are stored
        /// as NULL. Errors are swallowed, so the caller cannot tell whether the row was written.
        /// </summary>
        public void SetSessionIndex(string SessionIndex, string ReturnPath, string NameIDValue, string NameIDFormat, string NameIDNameQualifier, string NameIDSPNameQualifier)
        {
            lock (m_ConnectionString)
            {
                try
                {
                    using (SqlConnection conn = new SqlConnection(m_ConnectionString))
                    {
                        conn.Open();

                        SqlCommand cmd = conn.CreateCommand();
                        cmd.CommandText = @"INSERT INTO [SAML2Session] ([SessionIndex], [ReturnPath], [NameID], [NameIDFormat], [NameIDNameQualifier], [NameIDSPNameQualifier], [createTime])
VALUES (@INDEX, @RETURNPATH, @NAMEID, @FORMAT, @NQ, @SPNQ, @TIME)";
                        cmd.Parameters.Add(new SqlParameter("@INDEX", SessionIndex));
                        cmd.Parameters.Add(new SqlParameter("@RETURNPATH", ReturnPath));
                        cmd.Parameters.Add(new SqlParameter("@NAMEID", NameIDValue == null ? (object)DBNull.Value : NameIDValue));
                        cmd.Parameters.Add(new SqlParameter("@FORMAT", NameIDFormat == null ? (object)DBNull.Value : NameIDFormat));
                        cmd.Parameters.Add(new SqlParameter("@NQ", NameIDNameQualifier == null ? (object)DBNull.Value : NameIDNameQualifier));
                        cmd.Parameters.Add(new SqlParameter("@SPNQ", NameIDSPNameQualifier == null ? (object)DBNull.Value : NameIDSPNameQualifier));
                        cmd.Parameters.Add(new SqlParameter("@TIME", DateTime.UtcNow));

                        cmd.ExecuteNonQuery();

                        conn.Close();
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Returns true when a row exists for the session index, with NULL columns returned as null
        /// outputs. It neither deletes the row nor checks its age, so rows last until the 180-day
        /// purge. No row, or an error before a row is read, gives false with every output null.
        /// </summary>
        public bool GetSessionIndex(string SessionIndex, out string ReturnPath, out string NameIDValue, out string NameIDFormat, out string NameIDNameQualifier, out string NameIDSPNameQualifier)
        {
            ReturnPath = null;
            NameIDValue = null;
            NameIDFormat = null;
            NameIDNameQualifier = null;
            NameIDSPNameQualifier = null;
            bool result = false;

            lock (m_ConnectionString)
            {
                try
                {
                    using (SqlConnection conn = new SqlConnection(m_ConnectionString))
                    {
                        conn.Open();
                        SqlCommand cmd = conn.CreateCommand();
                        cmd.CommandText = "SELECT [ReturnPath], [NameID], [NameIDFormat], [NameIDNameQualifier], [NameIDSPNameQualifier] FROM [SAML2Session] WHERE [SessionIndex]=@INDEX";
                        cmd.Parameters.Add(new SqlParameter("@INDEX", SessionIndex));

                        using (SqlDataReader reader = cmd.ExecuteReader())
                        {
                            if (reader.Read())
                            {
                                result = true;

                                ReturnPath = reader.IsDBNull(0)?null:reader.GetString(0);
                                NameIDValue = reader.IsDBNull(1) ? null : reader.GetString(1);
                                NameIDFormat = reader.IsDBNull(2) ? null : reader.GetString(2);
                                NameIDNameQualifier = reader.IsDBNull(3) ? null : reader.GetString(3);
                                NameIDSPNameQualifier = reader.IsDBNull(4) ? null : reader.GetString(4);
                            }
                        }
                        conn.Close();
                    }
                }
                catch
                {

                }
            }

            return result;
        }

        /// <summary>
        /// Succeeds only when exactly one active row other than 'valraria' matches the database.
        /// Null text columns become empty strings. If a second row is found, the method returns
        /// false, but the outputs still hold the first row's values.
        /// </summary>
        public bool GetConfigurationInfo(string dbname, out string spIssuer, out string spLogOut, out string signingCert, out string signingAlgorithm, out string assertion, out string idplogin, out string idplogout, out string idpCert, out string bindingType, out bool slo)
        {
            spIssuer = null;
            spLogOut = null;
            signingCert = null;
            signingAlgorithm = null;
            assertion = null;
            idplogin = null;
            idplogout = null;
            idpCert = null;
            bindingType = null;
            slo = false;

            bool result = false;

            lock (m_ConnectionString)
            {
                // A failure to connect or run the query is swallowed and leaves result false.
                try
                {
                    using (SqlConnection conn = new SqlConnection(m_ConnectionString))
                    {
                        conn.Open();
                        SqlCommand cmd = conn.CreateCommand();
                        // Rows whose IDP_Id is 'valraria' or whose Status is not 1 are excluded
                        // before uniqueness is judged.
                        cmd.CommandText = "SELECT [SP_Issuer],  [SP_Logout], [SP_SigningCertificate], [SP_SigningAlgorithm], [Assertion], [IDP_Login], [IDP_Logout], [IDP_Certificate], [HttpBindingType], [SingleLogout] FROM [SAML2_Config] WHERE [Database]=@DB AND [IDP_Id] != 'valraria' AND [Status] = 1";
                        cmd.Parameters.Add(new SqlParameter("@DB", dbname));

                        using (SqlDataReader reader = cmd.ExecuteReader())
                        {
                            int count = 0;
                            while (reader.Read())
                            {
                                if (++count != 1)
                                {
                                    // not unique
                                    result = false;
                                    break;
                                }

                                result = true;

                                spIssuer = reader.IsDBNull(0)?string.Empty:reader.GetString(0);
                                spLogOut = reader.IsDBNull(1) ? string.Empty : reader.GetString(1);
                                signingCert = reader.IsDBNull(2) ? string.Empty : reader.GetString(2);
                                signingAlgorithm = reader.IsDBNull(3) ? string.Empty : reader.GetString(3);
                                assertion = reader.IsDBNull(4) ? string.Empty : reader.GetString(4);
                                idplogin = reader.IsDBNull(5) ? string.Empty : reader.GetString(5);
                                idplogout = reader.IsDBNull(6) ? string.Empty : reader.GetString(6);
                                idpCert = reader.IsDBNull(7) ? string.Empty : reader.GetString(7);
                                bindingType = reader.IsDBNull(8) ? string.Empty : reader.GetString(8);
                                // SingleLogout is read as a 16-bit integer; only 1 gives true, and
                                // any other value gives false.
                                slo = reader.GetInt16(9) == 1;
                            }
                        }
                        conn.Close();
                    }
                }
                catch
                {

                }
            }

            return result;
        }

        /// <summary>
        /// Builds an access address from the single matching SP_Issuer by dropping its last '/'
        /// segment and appending /Access, so a/b/metadata becomes a/b/Access. It returns empty for
        /// no row, several rows, an issuer without '/', or a failed query.
        /// </summary>
        public string GetSAMLAccess(string dbname)
        {
            string access = string.Empty;

            lock (m_ConnectionString)
            {
                try
                {
                    using (SqlConnection conn = new SqlConnection(m_ConnectionString))
                    {
                        conn.Open();
                        SqlCommand cmd = conn.CreateCommand();
                        cmd.CommandText = "SELECT [SP_Issuer] FROM [SAML2_Config] WHERE [Database]=@DB AND [IDP_Id] != 'valraria' AND [Status] = 1";
                        cmd.Parameters.Add(new SqlParameter("@DB", dbname));

                        using (SqlDataReader reader = cmd.ExecuteReader())
                        {
                            int count = 0;
                            while (reader.Read())
                            {
                                // A second row clears any value the first row set, so several
                                // matching configurations give empty.
                                if (++count != 1)
                                {
                                    // not unique
                                    access = string.Empty;
                                    break;
                                }

                                string spIssuer = reader.IsDBNull(0) ? string.Empty : reader.GetString(0);

                                // An issuer without '/' leaves access empty. With a trailing '/',
                                // only that slash is dropped, so a/b/ becomes a/b/Access.
                                if (spIssuer.Contains("/"))
                                {
                                    spIssuer = spIssuer.Substring(0, spIssuer.LastIndexOf('/'));
                                    access = $"{spIssuer}/Access";
                                }
                            }
                        }
                        conn.Close();
                    }
                }
                catch
                {

                }
            }

            return access;
        }

        /// <summary>
        /// Same derivation for one named identity provider, with no uniqueness check and no
        /// 'valraria' exclusion. TOP 1 takes the first matching row, and the query sets no order
        /// among several. No row, an issuer without '/', or any error gives empty.
        /// </summary>
        public string GetSAMLAccess(string dbname, string IDPId)
        {
            string access = string.Empty;

            lock (m_ConnectionString)
            {
                try
                {
                    using (SqlConnection conn = new SqlConnection(m_ConnectionString))
                    {
                        conn.Open();
                        SqlCommand cmd = conn.CreateCommand();
                        cmd.CommandText = "SELECT TOP 1 [SP_Issuer] FROM [SAML2_Config] WHERE [Database]=@DB AND [IDP_Id]=@IDP AND [Status] = 1";
                        cmd.Parameters.Add(new SqlParameter("@DB", dbname));
                        cmd.Parameters.Add(new SqlParameter("@IDP", IDPId));

                        using (SqlDataReader reader = cmd.ExecuteReader())
                        {
                            if (reader.Read())
                            {
                                string spIssuer = reader.IsDBNull(0) ? string.Empty : reader.GetString(0);

                                if (spIssuer.Contains("/"))
                                {
                                    spIssuer = spIssuer.Substring(0, spIssuer.LastIndexOf('/'));
                                    access = $"{spIssuer}/Access";
                                }
                            }
                        }
                        conn.Close();
                    }
                }
                catch
                {

                }
            }

            return access;
        }
    }
}
