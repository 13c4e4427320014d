/*
 * Records who an access token belongs to and when it was created and last used, and decides from
 * those two times whether it has expired.
 */
using System;

namespace Valraria.Authentication
{
    internal class TokenInfo
    {
        internal string UserId;
        internal string Database;
        internal string Server;
        internal string AppId;
        internal string VendorId;
        internal DateTime CreateDate;
        internal DateTime RefreshDate;
        /// <summary>
        /// A token expires after ten minutes without a Refresh, or one day after creation,
        /// whichever comes first.
        /// </summary>
        internal static int REFRESHEXPIREMINUTES = 10;
        internal static int CREATEEXPIREDAYS = 1;
        internal static int PROCESSCACHESECONDS = 10;

        public TokenInfo(string userId, string database, string server, string AppId, string VendorId)
        {
            this.UserId = userId;
            this.Database = database;
            this.Server = server;
            CreateDate = DateTime.UtcNow;
            RefreshDate = CreateDate;
            this.AppId = AppId;
            this.VendorId = VendorId;
        }

        /// <summary>
        /// Example: a token refreshed every 5 minutes still expires once more than one day has
        /// passed since creation. A token left idle expires once more than 10 minutes have passed.
        /// </summary>
        internal bool isExpired()
        {
            DateTime now = DateTime.UtcNow;
            TimeSpan sinceRefresh = now - RefreshDate;

            if (sinceRefresh.TotalMinutes > REFRESHEXPIREMINUTES)
            {
                return true;
            }

            TimeSpan sinceCreate = now - CreateDate;
            if (sinceCreate.TotalDays > CREATEEXPIREDAYS)
            {
                return true;
            }

            return false;
        }

        internal void Refresh()
        {
            RefreshDate = DateTime.UtcNow;
        }
    }
}
