// Stand-in for the CRM's .NET data library (Valraria.Data): address book entries (the Contacts table).
using System.Collections;
using System.Collections.Generic;
using System.Data.Odbc;

namespace Valraria.Data
{
    public class AbEntryAccess
    {
        private readonly string m_loginString;

        internal AbEntryAccess(string loginString)
        {
            m_loginString = loginString;
        }

        /// <summary>Reads the entry with the key '&lt;Client_Id&gt;:&lt;Contact_Number&gt;' (empty list when none).</summary>
        public AbEntryList ReadContactList(string key)
        {
            string clientId;
            short contactNumber;
            if (!AddressBookMaster.SplitKey(key, out clientId, out contactNumber))
                return new AbEntryList();
            return Read(" WHERE Client_Id = ? AND Contact_Number = ?", clientId, contactNumber);
        }

        /// <summary>Reads every entry of the address book.</summary>
        public AbEntryList ReadContactList()
        {
            return Read("");
        }

        private AbEntryList Read(string where, params object[] values)
        {
            AbEntryList list = new AbEntryList();
            using (OdbcConnection con = AddressBookMaster.Open(m_loginString))
            using (OdbcCommand cmd = new OdbcCommand("SELECT Client_Id, Contact_Number, `Mr/Ms`, First_Name, " +
                "Initial, Last_Name, Company FROM Contacts" + where + " ORDER BY Client_Id, Contact_Number", con))
            {
                foreach (object value in values)
                    cmd.Parameters.AddWithValue("@p" + cmd.Parameters.Count, value);
                using (OdbcDataReader r = cmd.ExecuteReader())
                    while (r.Read())
                    {
                        AbEntry entry = new AbEntry();
                        entry.Key = AddressBookMaster.Text(r[0]) + ":" + AddressBookMaster.Text(r[1]);
                        entry.MrMs = AddressBookMaster.Text(r[2]);
                        entry.FirstName = AddressBookMaster.Text(r[3]);
                        entry.Initial = AddressBookMaster.Text(r[4]);
                        entry.LastName = AddressBookMaster.Text(r[5]);
                        entry.Company = AddressBookMaster.Text(r[6]);
                        list.Add(entry);
                    }
            }
            return list;
        }
    }

    public class AbEntryList : IEnumerable
    {
        private readonly List<AbEntry> m_items = new List<AbEntry>();

        internal void Add(AbEntry entry)
        {
            m_items.Add(entry);
        }

        /// <summary>The entry at index, or null when there is none.</summary>
        public AbEntry Item(int index)
        {
            return index >= 0 && index < m_items.Count ? m_items[index] : null;
        }

        public IEnumerator GetEnumerator()
        {
            return m_items.GetEnumerator();
        }
    }

    public class AbEntry
    {
        /// <summary>'&lt;Client_Id&gt;:&lt;Contact_Number&gt;'</summary>
        public string Key { get; internal set; }
        public string MrMs { get; internal set; }
        public string FirstName { get; internal set; }
        public string Initial { get; internal set; }
        public string LastName { get; internal set; }
        public string Company { get; internal set; }
    }
}
