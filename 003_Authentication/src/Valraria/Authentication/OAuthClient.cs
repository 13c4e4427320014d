/*
 * Reads and writes OAuth client registrations in the OAuth2Client table and generates random
 * client ids. Each static database method opens its own SqlConnection from the caller's connection
 * string, runs one statement and closes it, so no connection or transaction spans calls and
 * database errors reach the caller. A row maps to the four public properties, with client_secret
 * the only column read or written as NULL. GenerateId builds ids from lower-case letters and
 * digits using a shared cryptographic random source and rejection sampling.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Security.Cryptography;

namespace Valraria.Authentication
{
    public class OAuthClient
    {
        #region CONSTRUCTOR
        public OAuthClient()
        {
        }
        #endregion

        #region FOR XMLSERIALIZER
        /// <summary>
        /// Property names match the OAuth2Client columns one to one; the methods below map them by
        /// column position, not by name.
        /// </summary>
        public string client_id { get; set; }
        public string redirect_uri { get; set; }
        public string client_secret { get; set; }
        public string valraria_description { get; set; }
        #endregion

        #region GET CLIENT(s)
        /// <summary>
        /// Returns clients ordered by description. An error reaches the caller.
        /// </summary>
        public static List<OAuthClient> GetAllClients(string connectionString)
        {
            List<OAuthClient> clients = new List<OAuthClient>();
            using (SqlConnection dbConnection = new SqlConnection(connectionString))
            {
                dbConnection.Open();

                SqlCommand commandConnection = dbConnection.CreateCommand();
                commandConnection.CommandText = "SELECT [client_id], [client_secret], [redirect_uri], [valraria_description] FROM [OAuth2Client] ORDER BY [valraria_description]";

                SqlDataReader dataReader = commandConnection.ExecuteReader();
                // Each row becomes a new OAuthClient; an empty table leaves the list empty.
                while (dataReader.Read())
                {
                    OAuthClient anOAuthClient = new OAuthClient()
                    {
                        client_id = dataReader.GetString(0),
                        client_secret = dataReader.IsDBNull(1) ?  null : dataReader.GetString(1),
                        redirect_uri = dataReader.GetString(2),
                        valraria_description = dataReader.GetString(3),
                    };

                    clients.Add(anOAuthClient);
                }
                dataReader.Close();
                dbConnection.Close();
            }
            return clients;
        }

        /// <summary>
        /// Returns null when no client has the id; an error reaches the caller.
        /// </summary>
        public static OAuthClient GetClientByClientId(string connectionString, string client_id)
        {
            OAuthClient actingClient = null;
            using (SqlConnection dbConnection = new SqlConnection(connectionString))
            {
                dbConnection.Open();

                SqlCommand commandConnection = dbConnection.CreateCommand();
                commandConnection.CommandText = "SELECT [client_id], [client_secret], [redirect_uri], [valraria_description] FROM [OAuth2Client] WHERE [client_id]=@CLIENTID";
				commandConnection.Parameters.Add(new SqlParameter("@CLIENTID", client_id));

    			SqlDataReader dataReader = commandConnection.ExecuteReader();
                // Only the first row is read; if several rows shared an id, the rest would be
                // ignored.
                if (dataReader.Read())
                {
                    actingClient = new OAuthClient()
                    {
                        client_id = dataReader.GetString(0),
                        client_secret = dataReader.IsDBNull(1) ? null : dataReader.GetString(1),
                        redirect_uri = dataReader.GetString(2),
                        valraria_description = dataReader.GetString(3),
                    };
                }
                dataReader.Close();
                dbConnection.Close();
            }
            return actingClient;
        }
        #endregion

        #region SET CLIENT
        /// <summary>
        /// An id that matches no row is ignored; a failure reaches the caller.
        /// </summary>
        public static void DeleteClient(string connectionString, string client_id)
        {
            using (SqlConnection dbConnection = new SqlConnection(connectionString))
            {
                dbConnection.Open();

                SqlCommand commandConnection = dbConnection.CreateCommand();
                commandConnection.CommandText = "DELETE FROM [OAuth2Client] WHERE [client_id]=@CLIENTID";
                commandConnection.Parameters.Add(new SqlParameter("@CLIENTID", client_id));
                commandConnection.ExecuteNonQuery();
                dbConnection.Close();
            }
        }

        /// <summary>
        /// A null secret (a public client) is stored as NULL. A failure, such as an id that is
        /// already registered, reaches the caller.
        /// </summary>
        public static void InsertClient(string connectionString, OAuthClient client)
        {
            using (SqlConnection dbConnection = new SqlConnection(connectionString))
            {
                dbConnection.Open();

                SqlCommand commandConnection = dbConnection.CreateCommand();
                commandConnection.CommandText = "INSERT INTO [OAuth2Client]([client_id], [client_secret], [redirect_uri], [valraria_description]) VALUES (@CLIENTID, @SECRET, @URI, @DESC)";
                commandConnection.Parameters.Add(new SqlParameter("@CLIENTID", client.client_id));
                // The cast to object is needed because both branches of the conditional must have
                // one type; DBNull.Value makes the parameter send SQL NULL.
                commandConnection.Parameters.Add(new SqlParameter("@SECRET", client.client_secret == null ? (object)DBNull.Value : client.client_secret));
                commandConnection.Parameters.Add(new SqlParameter("@URI", client.redirect_uri));
                commandConnection.Parameters.Add(new SqlParameter("@DESC", client.valraria_description));
                commandConnection.ExecuteNonQuery();
                dbConnection.Close();
            }
        }

        /// <summary>
        /// Overwrites secret, redirect URI and description of the row with the client's id; the id
        /// itself never changes, and an id that matches no row updates nothing without error.
        /// </summary>
        public static void UpdateClient(string connectionString, OAuthClient client)
        {
            using (SqlConnection dbConnection = new SqlConnection(connectionString))
            {
                dbConnection.Open();

                SqlCommand commandConnection = dbConnection.CreateCommand();
                commandConnection.CommandText = "UPDATE [OAuth2Client] SET [client_secret]=@SECRET, [redirect_uri]=@URI, [valraria_description]=@DESC WHERE [client_id] = @CLIENTID";
                commandConnection.Parameters.Add(new SqlParameter("@CLIENTID", client.client_id));
                commandConnection.Parameters.Add(new SqlParameter("@SECRET", client.client_secret == null ? (object)DBNull.Value : client.client_secret));
                commandConnection.Parameters.Add(new SqlParameter("@URI", client.redirect_uri));
                commandConnection.Parameters.Add(new SqlParameter("@DESC", client.valraria_description));
                commandConnection.ExecuteNonQuery();
                dbConnection.Close();
            }
        }
        #endregion

        #region CLIENT ID GENERATION
        /// <summary>
        /// One static generator shared by all GenerateId calls.
        /// </summary>
        private static RNGCryptoServiceProvider m_random = new RNGCryptoServiceProvider();

        /// <summary>
        /// Returns a uniform value in 0..range-1 by rejection sampling. For range 36, max is 255 /
        /// 36 = 7 and maxrange is 252, so bytes 252 to 255 are redrawn and each of the 36 results
        /// covers exactly 7 of the 252 accepted bytes. A range of 0 divides by zero.
        /// </summary>
        private static byte NextRandom(byte range)
        {
            int max = 255 / range;
            int maxrange = max * range;
            byte[] b = new byte[1];
            // At least one byte is always drawn; the loop repeats until a byte below maxrange
            // comes up.
            do
            {
                m_random.GetBytes(b);
            } while (b[0] >= maxrange);
            return (byte)(b[0] % range);
        }
        /// <summary>
        /// Returns length characters, each drawn independently; zero or a negative length gives an
        /// empty string. This method does not check ids against stored clients, so a repeat is
        /// possible.
        /// </summary>
        public static string GenerateId(int length)
        {
            string value = "";
            for (int pos = 0; pos < length; pos++)
            {
                // Values 0 to 9 map to the characters 0 to 9 (ASCII 48 is '0') and 10 to 35 map to
                // a to z (ASCII 97 is 'a'); for example 12 gives 97 + 2, the letter c.
                byte rand = NextRandom(36);
                if (rand < 10)
                {
                    value += (char)(48 + rand);
                }
                else
                {
                    value += (char)(97 + rand - 10);
                }
            }
            return value;
        }
        #endregion
    }
}
