using System;
using System.Runtime.InteropServices;

namespace Valraria.Authentication
{
   [ComVisible(true)]
   [Guid("1DD13904-65E1-4A47-95A0-06C9059E1EBA")]
   public class LoginManagerCOM : ILoginManagerCOM
   {
      private TokenManager _tokenManagerCOM = null;
      private TokenManager _tokenManagerCOMWindows = null;
      private string _connectionString = null;
      private string _connectionStringWindows = null;

      #region Default Constructor 
      public LoginManagerCOM()
      {

      }
      #endregion

      #region LoginAuthIssue
      public bool LoginAuth(string Database, ref ulong dbStatus, ref ulong errorCode, ref string Token)
      {
         string ipAddress = "";                   // ip address of user, if available
         string hostName = "";                    // name of user machine, if available
         dbStatus = 0;
         errorCode = 0;

         TokenManager tokenManagerCOM = GetTokenManager(true);

         try
         {
            Token = LoginManagerSQL.LoginInternal(tokenManagerCOM, Database, null, null, true, LoginManager.AppType.WindowsAdmin, ipAddress, hostName, ref dbStatus);
            return (Token != null);
         }
         catch (DBNotAvailableException)
         {
            errorCode = 8001;
            return false;
         }
         catch
         {
            return false;
         }
      }
      #endregion

      #region Login
      public bool Login(string Database, string UserID, string Password, ref ulong dbStatus, ref ulong errorCode, ref string Token)
      {
         string ipAddress = "";                   // ip address of user, if available
         string hostName = "";                    // name of user machine, if available
         dbStatus = 0;
         errorCode = 0;

         TokenManager tokenManagerCOM = GetTokenManager();

         try
         {
            Token = LoginManagerSQL.LoginInternal(tokenManagerCOM, Database, UserID, Password, false, LoginManager.AppType.WindowsAdmin, ipAddress, hostName, ref dbStatus);
            return (Token != null);
         }
         catch (DBNotAvailableException)
         {
            errorCode = 8001;
            return false;
         }
         catch
         {
           return false;
         }
      }
      #endregion

      #region GetDatabaseVersion
      public bool GetDatabaseVersion(string database, string userId, string password, ref int major, ref int minor, ref int revision)
      {
         try
         {
            return LoginManagerSQL.GetDatabaseVersion(GetTokenManager(), database, userId, password, ref major, ref minor, ref revision);
         }
         catch
         {
         }
         return false;
      }
      #endregion

      #region LoginServiceAuth
      public bool LoginServiceAuth(string Database, ref string Token)
      {
         string ipAddress = "";                   // ip address of user, if available
         string hostName = "";                    // name of user machine, if available
         ulong dbStatus = 0;

         TokenManager tokenManagerCOM = GetTokenManager(true);

         try
         {
            Token = LoginManagerSQL.LoginInternal(tokenManagerCOM, Database, null, null, true, LoginManager.AppType.SystemService, ipAddress, hostName, ref dbStatus);
            return (Token != null);
         }
         catch (DBNotAvailableException)
         {
            return false;
         }
         catch
         {
            return false;
         }
      }
      #endregion

      #region LoginService
      public bool LoginService(string Database, string UserID, ref string Token)
      {
         string ipAddress = "";                   // ip address of user, if available
         string hostName = "";                    // name of user machine, if available
         ulong dbStatus = 0;

         TokenManager tokenManagerCOM = GetTokenManager();

         try
         {
            const string USE_INTERNAL = "x";

            Token = LoginManagerSQL.LoginInternal(tokenManagerCOM, Database, UserID, USE_INTERNAL, false, LoginManager.AppType.SystemService, ipAddress, hostName, ref dbStatus);
            return (Token != null);
         }
         catch (DBNotAvailableException)
         {
            return false;
         }
         catch
         {
            return false;
         }
      }
      #endregion

      #region AddIdentityDbManagement
      /// <summary>
      /// Setup security for the Valraria server
      /// </summary>
      /// <param name="Server">SQL Server instance name</param>
      /// <param name="Database">Database name</param>
      /// <param name="UserID">SQL Login to use for Valraria server connection</param>
      /// <param name="Password">Password to use for Valraria server SQL Login</param>
      /// <returns>success if true</returns>
      public bool AddIdentityDbManagement(string Server, string Database, string UserID, string Password)
      {
         if (string.IsNullOrEmpty(Password))
         {
            // login the authenticated user
            TokenManager tokenManagerCOMWindows = GetTokenManager(true);

            return LoginManagerSQL.LoginAuthSetup(tokenManagerCOMWindows, Database, UserID, LoginManager.AppType.WindowsAdmin);
         }
         else
         {
            TokenManager tokenManagerCOM = GetTokenManager();

            return LoginManagerSQL.ChangePasswordAsAdmin(tokenManagerCOM, Database, Server, UserID, Password, true, false);
         }
      }
      #endregion

      #region RemoveIdentitiesDbManagement
      /// <summary>
      /// Remove security for the database
      /// </summary>
      /// <param name="Database">Database name</param>
      /// <returns>success if true</returns>
      public bool RemoveIdentitiesDbManagement(string Database)
      {
         TokenManager tokenManagerCOM = GetTokenManager(false);

         return LoginManagerSQL.RemoveIdentities(tokenManagerCOM, Database, false);
      }
      #endregion

      #region LoginDbManagement
      /// <summary>
      /// Login as admin
      /// </summary>
      /// <param name="Server">SQL Server instance name</param>
      /// <param name="UserID">SQL Login to use for Valraria server connection</param>
      /// <param name="Password">Password to use for Valraria server SQL Login</param>
      /// <param name="dbstatus">Status flags used by caller to check state of database (indicating upgrade is needed)</param>
      /// <returns>bool</returns>
      public bool LoginDbManagement(string Server, string UserID, string Password, ref ulong dbStatus, ref ulong errorCode, ref string ConnectionString)
      {
         dbStatus = 0;
         errorCode = 0;
         try
         {
            ConnectionString = LoginManagerSQL.LoginDbManagement(Server, UserID, Password, ref dbStatus);
            return true;
         }
         catch (DBNotAvailableException)
         {
            errorCode = 8001;
            return false;
         }
         catch
         {
            return false;
         }
      }
      #endregion

      #region AuthUpgradeCheck
      /// <summary>
      /// Check status of the MaxGeneral DB, i.e. to determine needed upgrade status
      /// </summary>
      /// <param name="Database">Database instance</param>
      /// <param name="UserID">SQL Login to use for Valraria server connection</param>
      /// <param name="Password">Password to use for Valraria server SQL Login</param>
      /// <param name="dbstatus">Status flags used by caller to check state of database (indicating upgrade is needed)</param>
      /// <returns>bool</returns>
      public bool AuthUpgradeCheck(string Database, string UserID, string Password, ref ulong dbStatus)
      {
         dbStatus = 0;
         try
         {
            LoginManagerSQL.AuthUpgradeCheck(Database, UserID, Password, ref dbStatus);

            return true;
         }
         catch
         {
            return false;
         }
      }
      #endregion

      #region EmployDbCheck
      /// <summary>
      /// Check status of the database specified
      /// </summary>
      /// <param name="Server">SQL Server instance name</param>
      /// <param name="Database">Name of Employ database</param>
      /// <param name="UserID">SQL Login to use for Valraria server connection</param>
      /// <param name="Password">Password to use for Valraria server SQL Login</param>
      /// <param name="dbstatus">Status flags used by caller to check state of database (indicating upgrade is needed)</param>
      /// <returns>bool</returns>
      public bool EmployDbCheck(string Server, string Database, string UserID, string Password, ref ulong dbStatus)
      {
         dbStatus = 0;
         try
         {
            LoginManagerSQL.EmployDbCheck(Server, Database, UserID, Password, ref dbStatus);

            return true;
         }
         catch
         {
            return false;
         }
      }
      #endregion

      #region GetIdentity
      /// <summary>
      /// internal: Returns user name for token
      /// </summary>
      /// <param name="Token">The token (allocated from LoginAuth or Login)</param>
      /// <param name="Server">The Server name - can be 'localhost'</param>
      /// <param name="Database">the Database (Catalo) Name</param>
      /// <param name="Uid">the username</param>
      /// <returns>success if username was retrieved</returns>
     public bool GetIdentity(string Token, ref string Server, ref string Database, ref string Uid)
      {
         bool windowsAuthentication = (string.IsNullOrEmpty(Token) == false) && Token.EndsWith("w");

         TokenManager tokenManagerCOM = GetTokenManager(windowsAuthentication);
         try
         {
            string strVendorId;
            string strAppId;

            Uid = tokenManagerCOM.GetUserIdentity(Token, out Database, out Server, out strAppId, out strVendorId);
            return string.IsNullOrEmpty(Uid) == false;
         }
         catch
         {
            return false;
         }
      }
      #endregion GetIdentity

      public bool GetSystemCredentials(ref string SystemUid, ref string SystemPassword)
      {
         NetMxToken.GetSystemCredentials(ref SystemUid, ref SystemPassword);
         return true;
      }

      public bool ChangePassword(string sDatabase, string sServer, string UserID, string Password, bool flagMustChangePassword)
      {
         TokenManager tokenManagerCOM = GetTokenManager();

         if (LoginManagerSQL.IdentityExists(tokenManagerCOM, sDatabase, sServer, UserID, false))
         {
               return LoginManagerSQL.ChangePasswordAsAdmin(tokenManagerCOM, sDatabase, sServer, UserID, Password, flagMustChangePassword, false);
         }          
         return false;
      }
      #region TokenManager
      private TokenManager GetTokenManager(bool useWindowsAuthentication = false)
      {
         if (useWindowsAuthentication)
         {
            if (_tokenManagerCOMWindows == null)
            {
               // get the connection string
               InitConnectionStrings();

               _tokenManagerCOMWindows = new TokenManager(_connectionStringWindows, "WebAPIToken");
            }

            return _tokenManagerCOMWindows;
         }
         else
         {
            if (_tokenManagerCOM == null)
            {
               // get the connection string
               InitConnectionStrings();

               _tokenManagerCOM = new TokenManager(_connectionString, "WebAPIToken");
            }

            return _tokenManagerCOM;
         }
      }
      #endregion

      private void InitConnectionStrings()
      {
         if (_connectionString == null || _connectionStringWindows == null)
         {
            string strPassword;
            string strServer;
            string strDatabase;

            NetMaConfig netMaConfig = new NetMaConfig();
            string strUid = netMaConfig.GetTokenCredentials(out strPassword, out strServer, out strDatabase);

            _connectionString = string.Format("SERVER={0};DATABASE={1};UID={2};PASSWORD={3}", strServer, strDatabase, strUid, strPassword);
            _connectionStringWindows = string.Format("SERVER={0};DATABASE={1};Trusted_Connection=yes;", strServer, strDatabase);
         }
      }

      public bool RevokeAccessToken(string token, string userId)
      {
         System.Diagnostics.Trace.WriteLine(string.Format(">MxAuth::RevokeAccessToken {0} - BEGIN", userId));

         TokenManager tokenManager = GetTokenManager();

         string strDatabase;
         string strServer;
         string strAppId;
         string strVendorId;

         string uid = tokenManager.GetUserIdentity(token, out strDatabase, out strServer, out strAppId, out strVendorId);

         System.Diagnostics.Trace.WriteLine(string.Format(">MxAuth::RevokeAccessToken {0} {1} {2} - Identity", strServer, strDatabase, uid));

         if (uid != userId)
         {
            return false;
         }

         System.Diagnostics.Trace.WriteLine(string.Format(">MxAuth::RevokeAccessToken - revoke", strServer, strDatabase, uid));

         return tokenManager.RevokeAccessToken(strServer, strDatabase, userId);
      }
   }
}
