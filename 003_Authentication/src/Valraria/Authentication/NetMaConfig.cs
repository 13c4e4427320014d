/*
 * Reads the database location and service account credentials from the Sys key under
 * HKEY_LOCAL_MACHINE once, when an instance is built, and hands them out through three getters
 * that trim each value. Credential values that are absent fall back to built-in defaults, the
 * system pair to empty strings, while server and database have no default, so
 * GetMaConfigCredentials and GetTokenCredentials need both present to trim them.
 */
using System;

namespace Valraria.Authentication
{
    internal class NetMaConfig
    {
        private const string RegKeySys = @"Software\Valraria Software\Valraria\Common\Sys";
        private const string RegKeyDbServer = @"DB_SERVER";
        private const string RegKeyDbName = @"DB_NAME";
        private const string RegKeyMaConfigUid = @"SERVICE_USERID";
        private const string RegKeyMaConfigPwd = @"SERVICE_PASSWORD";
        private const string RegKeyTokenUid = @"WEBTOKEN_USERID";
        private const string RegKeyTokenPwd = @"WEBTOKEN_PASSWORD";
        private const string RegKeySystemUid = @"SYSTEM_ID";
        private const string RegKeySystemPwd = @"SYSTEM_AUTH";
        private const string DEFAULT_MACONFIG_USER_ID = @"MACONFIG";
        private const string DEFAULT_MACONFIG_PASSWORD = @"<maconfig-password>";
        private const string DEFAULT_TOKEN_USER_ID = @"MATOKEN";
        private const string DEFAULT_TOKEN_PASSWORD = @"<token-password>";

        string DbServer;
        string DbName;
        string MaConfigLoginId;
        string MaConfigPwd;
        string TokenLoginId;
        string TokenPwd;
        string SystemLoginId;
        string SystemPwd;

        internal NetMaConfig ()
        {
            // Every instance reads the registry again; NetMxToken caches the results so this
            // happens once per group.
            ReadRegistry();
        }

        /// <summary>
        /// Returns the login id and sets password, server and database, all trimmed of surrounding
        /// white space.
        /// </summary>
        internal string GetMaConfigCredentials(out string password, out string server, out string database) {
            var value = MaConfigLoginId.Trim();
            password = MaConfigPwd.Trim();
            server = DbServer.Trim();
            database = DbName.Trim();
            return value;
        }

        internal string GetTokenCredentials(out string password, out string server, out string database) {
            var value = TokenLoginId.Trim();
            password = TokenPwd.Trim();
            server = DbServer.Trim();
            database = DbName.Trim();
            return value;
        }

        /// <summary>
        /// Without a stored value both results are empty strings, since the defaults read for this
        /// pair are empty.
        /// </summary>
        internal string GetSystemCredentials(out string password) {
            var value = SystemLoginId.Trim();
            password = SystemPwd.Trim();
            return value;
        }

        private void ReadRegistry()
        {
            using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey (RegKeySys)) {
                DbServer = (string)key.GetValue(RegKeyDbServer);
                DbName = (string)key.GetValue(RegKeyDbName);
                // A default applies only when the value is absent; a value that is present but
                // empty comes back empty.
                MaConfigLoginId = (string)key.GetValue(RegKeyMaConfigUid, DEFAULT_MACONFIG_USER_ID);
                MaConfigPwd = (string)key.GetValue(RegKeyMaConfigPwd, DEFAULT_MACONFIG_PASSWORD);
                TokenLoginId = (string)key.GetValue(RegKeyTokenUid, DEFAULT_TOKEN_USER_ID);
                TokenPwd = (string)key.GetValue(RegKeyTokenPwd, DEFAULT_TOKEN_PASSWORD);
                SystemLoginId = (string)key.GetValue(RegKeySystemUid, "");
                SystemPwd = (string)key.GetValue(RegKeySystemPwd, "");
            }
        }
    }
}
