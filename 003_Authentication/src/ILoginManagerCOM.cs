/*
 * Declares the COM-visible contract for login, service login, database checks, identity lookup and
 * token revocation. Every method returns a bool, and results such as tokens, status and error
 * codes, connection strings or version numbers come back through ref parameters.
 */
using System;
using System.Runtime.InteropServices;


// This COM interface allows us to retrieve user authentication information.

[ComVisible(true)]
[Guid("9FE11553-E360-4010-8C63-FD78095A98FB")]
public interface ILoginManagerCOM
{
    bool LoginAuth(string Database, ref UInt64 dbStatus, ref UInt64 errorCode, ref String Token);
    bool Login(string Database, string UserID, string Password, ref UInt64 dbStatus, ref UInt64 errorCode, ref String Token);
    bool LoginServiceAuth(string Database, ref String Token);
    bool LoginService(string Database, string UserID, ref String Token);
    bool AuthUpgradeCheck(string Database, string UserID, string Password, ref UInt64 dbStatus);
    bool EmployDbCheck(string Server, string Database, string UserID, string Password, ref UInt64 dbStatus);
    bool LoginDbManagement(string Server, string UserID, string Password, ref UInt64 dbStatus, ref UInt64 errorCode, ref String ConnectionString);
    bool AddIdentityDbManagement(string Server, string Database, string UserID, string Password);
    bool RemoveIdentitiesDbManagement(string Database);
    /// <summary>
    /// Turns a token into its server, database and user id, all written through the ref arguments.
    /// </summary>
    bool GetIdentity(string Token, ref String Server, ref String Database, ref String Uid);
    bool GetSystemCredentials(ref string SystemUid, ref string SystemPassword);
    bool GetDatabaseVersion(string database, string userId, string password, ref int major, ref int minor, ref int revision);
    bool RevokeAccessToken(string token, string userId);
}
