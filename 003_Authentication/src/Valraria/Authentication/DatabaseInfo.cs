/*
 * Plain data holder for one database entry: its name, server, display name, Windows-authentication
 * flag and an IdPInfo list.
 */
using System.Collections.Generic;

namespace Valraria.Authentication
{
    public class DatabaseInfo
    {
        public string Database { get; set; }
        public string Server { get; set; }
        public string DisplayName { get; set; }
        public bool WindowsAuthentication { get; set; }
        public List<IdPInfo> Ipds { get; set; }
    }
}
