/*
 * Holds the string entries of one named entity for a customization, keyed by each entry's default
 * resource value in a sorted dictionary. Both loaders expect an XML reader positioned on an entity
 * element and read forward until that entity's end tag, creating a CustomEntry for each string
 * element met. The first loader also takes the entity name from the class attribute and adds
 * strings, while the second merges strings into the existing set, replacing entries with the same
 * key. Text and end-element nodes met on the way are echoed to the console.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using Valraria.Data;

namespace IxneDor
{
    public class EntityEntry
    {
        int m_iCustomizationID;
        string m_sName;
        SortedDictionary<string, CustomEntry> m_arrayStrings;
        public EntityEntry (int iCustomizationID)
        {
            // The ID is handed to every CustomEntry the loaders create.
            m_iCustomizationID = iCustomizationID;
            m_arrayStrings     = new SortedDictionary<string, CustomEntry>();
        }

        /// <summary>
        /// Returns false without consuming further nodes if the reader is not on an entity element
        /// or the class attribute is missing or empty; otherwise returns true, even if the input
        /// ends before the entity's end tag.
        /// </summary>
        public bool LoadResourceEntryFromXML(XmlTextReader xReader)
        {
            //check if entity value

            if (xReader.NodeType != XmlNodeType.Element || xReader.Name != Customization.XmlTag_Customization_Entity)
                return false;
            //found entry, get name attribute
            bool bFound = false;
            int iVals;
            if (xReader.HasAttributes)
            {
                for (iVals = 0; iVals < xReader.AttributeCount; iVals++)
                {
                    xReader.MoveToAttribute(iVals);
                    if (xReader.Name == Customization.XmlTag_Class)
                    {
                        bFound = true;
                        m_sName= xReader.Value;
                    }
                }
            }

            // When bFound is false the length check is never reached, so a null name cannot be
            // dereferenced here.
            if (!bFound || m_sName.Length <= 0)
                return false;

            //if we found an entity, start looking for entries
            while (xReader.Read())
            {
                // Reset on each node, so the loop ends right after the entity's end tag has been
                // handled and the reader stays on it.
                bool bEndElement = false;
                switch (xReader.NodeType)
                {
                    case XmlNodeType.Element:
                        if (xReader.Name == Customization.XmlTag_String)
                        {
                            CustomEntry entry = new CustomEntry(m_iCustomizationID);
                            entry.LoadEntityEntryStringFromXML(xReader); 
                            // Dictionary Add throws on an existing key, so two strings with the
                            // same default value in one entity fail here.
                            m_arrayStrings.Add(entry.m_sResourceDefaultValue, entry);
                        }
                        break;
                    case XmlNodeType.Text:
                        Console.WriteLine(xReader.Value);
                        break;
                    case XmlNodeType.EndElement:
                        if (xReader.Name == Customization.XmlTag_Customization_Entity)
                            bEndElement = true;
                        Console.Write("<" + xReader.Name + "/");
                        break;
                    case XmlNodeType.Attribute:
                        break;
                }
                if (bEndElement)
                    break;
            }
            return true;
        }
        /// <summary>
        /// Leaves the entity name unchanged. With bAsDefault false every string read is marked
        /// Modified, so values loaded over defaults can be told apart.
        /// </summary>
        public bool LoadEntityEntryFromXML(XmlTextReader xReader, bool bAsDefault)
        {
            //check if entity value
            if (xReader.NodeType != XmlNodeType.Element || xReader.Name != Customization.XmlTag_Customization_Entity)
                return false;

            //if we found an entity, start looking for entries
            while (xReader.Read())
            {
                bool bEndElement = false;
                switch (xReader.NodeType)
                {
                    case XmlNodeType.Element:
                        if (xReader.Name == Customization.XmlTag_String)
                        {
                                //read string entry from XML
                                CustomEntry entry = new CustomEntry(m_iCustomizationID);
                                entry.LoadEntityEntryStringFromXML(xReader);
                                // Removing first lets a later entry with the same key replace the
                                // earlier one instead of throwing on Add.
                                if (m_arrayStrings.ContainsKey(entry.m_sResourceDefaultValue))
                                {
                                    m_arrayStrings.Remove(entry.m_sResourceDefaultValue);
                                }
                                if (!bAsDefault)
                                {
                                    entry.m_eStatus = CustomEntry.eStatus.Modified;
                                }
                                m_arrayStrings.Add(entry.m_sResourceDefaultValue, entry);
                        }
                        break;
                    case XmlNodeType.Text:
                        Console.WriteLine(xReader.Value);
                        break;
                    case XmlNodeType.EndElement:
                        if (xReader.Name == Customization.XmlTag_Customization_Entity)
                            bEndElement = true;
                        Console.Write("<" + xReader.Name + "/");
                        break;
                    case XmlNodeType.Attribute:
                        break;
                }
                if (bEndElement)
                    break;
            }
            return true;
        }

        public string GetName()
        {
            return m_sName;
        }

        public void SetName(string s)
        {
            m_sName = s;
        }

        public void AddStringEntry(CustomEntry entry)
        {
            // The first entry for a key is kept; later entries with the same default value are
            // ignored without notice.
            if (!m_arrayStrings.ContainsKey(entry.m_sResourceDefaultValue))
                m_arrayStrings.Add(entry.m_sResourceDefaultValue, entry);

        }
        public SortedDictionary<string, CustomEntry> GetStringEntries()
        {
            // Returns the dictionary itself, so changes made by the caller change this entity's
            // entries.
            return m_arrayStrings;
        }
    }
}
