// Stand-in for the CRM's .NET data library (Valraria.Data): custom entities of the address book
// (tables Custom_Child and Custom_Independent). The host's configuration (appSettings CustomChildAppId,
// CustomIndependentAppId) names the custom application whose rows are read; unset, rows of every application are.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using System.Data.Odbc;
using System.Globalization;

namespace Valraria.Data
{
    public class CustomAccess
    {
        private readonly string m_loginString;

        internal CustomAccess(string loginString)
        {
            m_loginString = loginString;
        }

        /// <summary>Reads the child records of an address book entry: filter "EQ(ParentKey,&lt;entry key&gt;)".</summary>
        public CustomChildList ReadChildList(string filter)
        {
            CustomChildList list = new CustomChildList();
            string clientId;
            short contactNumber;
            if (!AddressBookMaster.SplitKey(ParseFilter(filter, "ParentKey"), out clientId, out contactNumber))
                return list;
            string sql = "SELECT Text1, Date1, Date2, Date3 FROM Custom_Child" +
                " WHERE Entity_Type = 1 AND Client_Id = ? AND Client_Number = ?";
            using (OdbcConnection con = AddressBookMaster.Open(m_loginString))
            using (OdbcCommand cmd = Command(con, sql, "CustomChildAppId", clientId, contactNumber))
            using (OdbcDataReader r = cmd.ExecuteReader())
                while (r.Read())
                {
                    CustomChild child = new CustomChild();
                    child.Text1 = AddressBookMaster.Text(r[0]);
                    child.Date1 = Date(r[1]);
                    child.Date2 = Date(r[2]);
                    child.Date3 = Date(r[3]);
                    list.Add(child);
                }
            return list;
        }

        /// <summary>Reads the independent records with one custom id: filter "EQ(CustomId,&lt;id&gt;)".</summary>
        public CustomIndependentList ReadIndependentList(string filter)
        {
            CustomIndependentList list = new CustomIndependentList();
            string sql = "SELECT Name, Text1, Text2, Text4, Number1, Number2 FROM Custom_Independent" +
                " WHERE Custom_Id = ?";
            using (OdbcConnection con = AddressBookMaster.Open(m_loginString))
            using (OdbcCommand cmd = Command(con, sql, "CustomIndependentAppId", ParseFilter(filter, "CustomId")))
            using (OdbcDataReader r = cmd.ExecuteReader())
                while (r.Read())
                {
                    CustomIndependent item = new CustomIndependent();
                    item.Name = AddressBookMaster.Text(r[0]);
                    item.Text1 = AddressBookMaster.Text(r[1]);
                    item.Text2 = AddressBookMaster.Text(r[2]);
                    item.Text4 = AddressBookMaster.Text(r[3]);
                    item.Number1 = r[4] == DBNull.Value ? (int?)null : Convert.ToInt32(r[4]);
                    item.Number2 = r[5] == DBNull.Value ? (int?)null : Convert.ToInt32(r[5]);
                    list.Add(item);
                }
            return list;
        }

        private static OdbcCommand Command(OdbcConnection con, string sql, string appIdSetting, params object[] values)
        {
            string appId = ConfigurationManager.AppSettings[appIdSetting];
            OdbcCommand cmd = new OdbcCommand(sql + (string.IsNullOrEmpty(appId) ? "" : " AND App_Id = ?") +
                " ORDER BY Custom_Id, Custom_Number", con);
            foreach (object value in values)
                cmd.Parameters.AddWithValue("@p" + cmd.Parameters.Count, value);
            if (!string.IsNullOrEmpty(appId))
                cmd.Parameters.AddWithValue("@AppId", appId);
            return cmd;
        }

        /// <summary>The value of the filter "EQ(&lt;field&gt;,&lt;value&gt;)".</summary>
        private static string ParseFilter(string filter, string field)
        {
            string prefix = "EQ(" + field + ",";
            if (filter == null || !filter.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) || !filter.EndsWith(")"))
                throw new ArgumentException("Unsupported filter: " + filter);
            return filter.Substring(prefix.Length, filter.Length - prefix.Length - 1);
        }

        private static DateTime? Date(object value)
        {
            return value == DBNull.Value ? (DateTime?)null : Convert.ToDateTime(value);
        }
    }

    public class CustomChildList : IEnumerable
    {
        private readonly List<CustomChild> m_items = new List<CustomChild>();

        internal void Add(CustomChild child)
        {
            m_items.Add(child);
        }

        public IEnumerator GetEnumerator()
        {
            return m_items.GetEnumerator();
        }
    }

    public class CustomChild
    {
        public string Text1 { get; internal set; }
        public DateTime? Date1 { get; internal set; }
        public DateTime? Date2 { get; internal set; }
        public DateTime? Date3 { get; internal set; }
    }

    public class CustomIndependentList
    {
        private readonly List<CustomIndependent> m_items = new List<CustomIndependent>();

        internal void Add(CustomIndependent item)
        {
            m_items.Add(item);
        }

        /// <summary>The record at index, or null when there is none.</summary>
        public CustomIndependent Item(int index)
        {
            return index >= 0 && index < m_items.Count ? m_items[index] : null;
        }
    }

    public class CustomIndependent
    {
        public string Name { get; internal set; }
        public string Text1 { get; internal set; }
        public string Text2 { get; internal set; }
        public string Text4 { get; internal set; }
        public int? Number1 { get; internal set; }
        public int? Number2 { get; internal set; }
    }

    public static class CustomDate
    {
        /// <summary>The date in the current culture's short form; "" for a date not set.</summary>
        public static string ToFriendlyString(this DateTime? date)
        {
            return date.HasValue ? date.Value.ToString("d", CultureInfo.CurrentCulture) : "";
        }
    }
}
