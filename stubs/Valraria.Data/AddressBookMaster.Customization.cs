// Stand-in for the CRM's .NET data library (Valraria.Data): the address book master's customization
// members (used by 004_IxneDor), over the tables Customizations and Customization_Strings
// (stubs/crm/sql/VideoStore/40_customization.sql).
using System;
using System.Data.Odbc;
using System.IO;
using System.Xml;

namespace Valraria.Data
{
    public partial class AddressBookMaster
    {
        private bool m_bForceUnicode;

        /// <summary>The customization calls talk to the database in Unicode (utf8mb4) from here on.</summary>
        public void ForceUnicodeMode()
        {
            m_bForceUnicode = true;
        }

        private OdbcConnection OpenCustomization(string loginString)
        {
            OdbcConnection con = Open(loginString);
            if (m_bForceUnicode)
            {
                // The connector's own character set option.
                con.Close();
                con.ConnectionString += ";CHARSET=utf8mb4";
                con.Open();
            }
            return con;
        }

        /// <summary>The address book's customizations, oldest first.</summary>
        public CustomizationList ReadCustomizationList(string loginString)
        {
            CustomizationList list = new CustomizationList();
            using (OdbcConnection con = OpenCustomization(loginString))
            using (OdbcCommand cmd = new OdbcCommand(
                "SELECT Customization_Id, Modify_By, Last_Modify_Date FROM Customizations ORDER BY Customization_Id", con))
            using (OdbcDataReader r = cmd.ExecuteReader())
                while (r.Read())
                {
                    Customization cu = new Customization();
                    cu.CustomizationId = Convert.ToInt32(r[0]);
                    cu.ModifyBy = Text(r[1]);
                    cu.LastModifyDate = r[2] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(r[2]);
                    list.Add(cu);
                }
            return list;
        }

        /// <summary>The stored customization as customization XML ("" when it holds nothing).</summary>
        public string ExportToXMLFromDb(int customizationId, string loginString)
        {
            StringWriter sw = new StringWriter();
            int rows = 0;
            using (XmlTextWriter w = new XmlTextWriter(sw))
            using (OdbcConnection con = OpenCustomization(loginString))
            using (OdbcCommand cmd = new OdbcCommand("SELECT Class, Type, Resource_Category, Resource_Id, Default_Value, " +
                "Custom_Value, Comment, Modify_By, Last_Modify_Date FROM Customization_Strings WHERE Customization_Id = ? ORDER BY Seq", con))
            {
                cmd.Parameters.AddWithValue("@Id", customizationId);
                w.WriteStartElement(Customization.XmlTag_Customization);
                w.WriteStartElement(Customization.XmlTag_Customization_Entities);
                string entity = null;
                using (OdbcDataReader r = cmd.ExecuteReader())
                    while (r.Read())
                    {
                        rows++;
                        string cls = Text(r[0]), type = Text(r[1]);
                        if (entity != cls + "\n" + type)
                        {
                            if (entity != null)
                                w.WriteEndElement();
                            entity = cls + "\n" + type;
                            w.WriteStartElement(Customization.XmlTag_Customization_Entity);
                            w.WriteAttributeString(Customization.XmlTag_Class, cls);
                            if (type.Length > 0)
                                w.WriteAttributeString(Customization.XmlTag_Type, type);
                        }
                        w.WriteStartElement(Customization.XmlTag_String);
                        if (cls == Customization.XmlTag_Customization_Strings)
                        {
                            w.WriteAttributeString(Customization.XmlTag_Resource_Category, Text(r[2]));
                            w.WriteAttributeString(Customization.XmlTag_Resource_ID, Text(r[3]));
                        }
                        w.WriteAttributeString(Customization.XmlTag_Default_Value, Text(r[4]));
                        w.WriteAttributeString(Customization.XmlTag_Custom_Value, Text(r[5]));
                        w.WriteAttributeString(Customization.XmlTag_Comment, Text(r[6]));
                        if (cls == Customization.XmlTag_Customization_Strings)
                        {
                            w.WriteAttributeString(Customization.XmlTag_Modify_By, Text(r[7]));
                            w.WriteAttributeString(Customization.XmlTag_Last_Modify_Date, Text(r[8]));
                        }
                        w.WriteEndElement();
                    }
                if (entity != null)
                    w.WriteEndElement();
                w.WriteEndElement();
                w.WriteEndElement();
            }
            return rows > 0 ? sw.ToString() : "";
        }

        /// <summary>
        /// Stores customization XML as the address book's customization customizationId, replacing what it held;
        /// a customizationId below 1 or not stored yet makes a new one. Returns the customization's id.
        /// </summary>
        public int ImportFromXMLToDb(int customizationId, string xml, string loginString)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xml);
            string user = "";
            foreach (string part in loginString.Split(';'))
                if (part.StartsWith("UID=", StringComparison.OrdinalIgnoreCase))
                    user = part.Substring(4);

            using (OdbcConnection con = OpenCustomization(loginString))
            using (OdbcTransaction tx = con.BeginTransaction())
            {
                OdbcCommand cmd = new OdbcCommand("UPDATE Customizations SET Modify_By = ?, Last_Modify_Date = NOW() WHERE Customization_Id = ?", con, tx);
                cmd.Parameters.AddWithValue("@User", user);
                cmd.Parameters.AddWithValue("@Id", customizationId);
                if (customizationId < 1 || cmd.ExecuteNonQuery() == 0)
                {
                    cmd = new OdbcCommand("INSERT INTO Customizations (Modify_By, Last_Modify_Date) VALUES (?, NOW())", con, tx);
                    cmd.Parameters.AddWithValue("@User", user);
                    cmd.ExecuteNonQuery();
                    customizationId = Convert.ToInt32(new OdbcCommand("SELECT LAST_INSERT_ID()", con, tx).ExecuteScalar());
                }
                cmd = new OdbcCommand("DELETE FROM Customization_Strings WHERE Customization_Id = ?", con, tx);
                cmd.Parameters.AddWithValue("@Id", customizationId);
                cmd.ExecuteNonQuery();

                int seq = 0;
                foreach (XmlElement entity in doc.GetElementsByTagName(Customization.XmlTag_Customization_Entity))
                    foreach (XmlNode node in entity.ChildNodes)
                    {
                        XmlElement s = node as XmlElement;
                        if (s == null || s.Name != Customization.XmlTag_String)
                            continue;
                        cmd = new OdbcCommand("INSERT INTO Customization_Strings (Customization_Id, Seq, Class, Type, Resource_Category, " +
                            "Resource_Id, Default_Value, Custom_Value, Comment, Modify_By, Last_Modify_Date) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)", con, tx);
                        cmd.Parameters.AddWithValue("@Id", customizationId);
                        cmd.Parameters.AddWithValue("@Seq", seq++);
                        cmd.Parameters.AddWithValue("@Class", entity.GetAttribute(Customization.XmlTag_Class));
                        cmd.Parameters.AddWithValue("@Type", entity.GetAttribute(Customization.XmlTag_Type));
                        foreach (string tag in new string[] { Customization.XmlTag_Resource_Category, Customization.XmlTag_Resource_ID,
                            Customization.XmlTag_Default_Value, Customization.XmlTag_Custom_Value, Customization.XmlTag_Comment,
                            Customization.XmlTag_Modify_By, Customization.XmlTag_Last_Modify_Date })
                            cmd.Parameters.AddWithValue("@" + tag, s.GetAttribute(tag));
                        cmd.ExecuteNonQuery();
                    }
                tx.Commit();
            }
            return customizationId;
        }

        /// <summary>Deletes the customization customizationId, or every customization of the address book when it is below 1.</summary>
        public void DeleteCustomization(int customizationId, string loginString)
        {
            using (OdbcConnection con = OpenCustomization(loginString))
                foreach (string table in new string[] { "Customization_Strings", "Customizations" })
                    using (OdbcCommand cmd = new OdbcCommand("DELETE FROM " + table + " WHERE Customization_Id = ? OR ? < 1", con))
                    {
                        cmd.Parameters.AddWithValue("@Id", customizationId);
                        cmd.Parameters.AddWithValue("@Id2", customizationId);
                        cmd.ExecuteNonQuery();
                    }
        }
    }
}
