// Stand-in for the CRM's configuration library (MaConfigLib): reads the CRM configuration database's
// MaConfig settings (stubs/crm/sql/MaConfig) through the ODBC data source named by the registry's DB_NAME
// (written by stubs/crm/crm.sh). 004_IxneDor's OpenABDlg lists the address books (workspaces) with it.
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using Microsoft.Win32;

namespace MaConfigLib
{
    public class MaConfig
    {
        private const string RegKeySys = "Software\\Valraria Software\\Valraria\\Common\\Sys";
        private const string GlobalSection = "Global Settings";

        /// <summary>A setting of a section (a workspace or "Global Settings"); "" when it is not set.</summary>
        public string ReadValue(string section, string key)
        {
            using (OdbcConnection con = new OdbcConnection("DSN=" + ConfigDatabaseName()))
            using (OdbcCommand cmd = new OdbcCommand("SELECT eValue FROM MaConfig WHERE eFile = '' AND eSection = ? AND eKey = ?", con))
            {
                con.Open();
                cmd.Parameters.AddWithValue("@Section", section);
                cmd.Parameters.AddWithValue("@Key", key);
                object value = cmd.ExecuteScalar();
                return value == null || value == DBNull.Value ? "" : value.ToString();
            }
        }

        /// <summary>The workspaces (address books) the CRM knows: Global Settings' COMMON_WORKSPACES, comma separated.</summary>
        public List<string> ReadWorkspaces()
        {
            List<string> workspaces = new List<string>();
            foreach (string ws in ReadValue(GlobalSection, "COMMON_WORKSPACES").Split(','))
                if (ws.Trim().Length > 0)
                    workspaces.Add(ws.Trim());
            return workspaces;
        }

        private static string ConfigDatabaseName()
        {
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(RegKeySys))
            {
                object value = key == null ? null : key.GetValue("DB_NAME");
                if (value == null)
                    throw new InvalidOperationException("The CRM configuration database is not set up (registry DB_NAME).");
                return value.ToString();
            }
        }
    }
}
