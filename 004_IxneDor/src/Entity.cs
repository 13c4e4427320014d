/*
 * Holds one customization's string resources and its named entity entries, loaded from XML or
 * added from imported pairs. Each ResourceEntry is kept once in a main sorted store and is also
 * reachable through two indexes that group it by type name and by category, under the same key.
 * The loaders read an XmlTextReader forward and stamp each new ResourceEntry or EntityEntry with
 * the current customization ID. Imported pairs either go into a caller-owned temporary dictionary,
 * which MergeTempResourceIntoExistingResource copies onto matching stored entries, or straight
 * into the store through SimpleAddResourceEntry. Entries take the ID when they are built, so set
 * it before loading. The getters hand out the live dictionaries.
 */
using System;
using System.Collections.Generic;
using System.Xml;

using Valraria.Data;

using IxneDor.Properties;

namespace IxneDor
{
    public class Entity
    {

        /// <summary>
        /// Entity entries keyed by the class attribute of their entity element. AddEntityEntry
        /// keeps the first object stored under a name. The XML loader reads later data for an
        /// existing name into that object instead of replacing it.
        /// </summary>
        private SortedDictionary<string, EntityEntry> m_arrayEntityCategories;
        /// <summary>
        /// Maps a type name to a SortedDictionary of the ResourceEntry objects of that type. That
        /// inner dictionary uses the same keys as m_arrayResourceEntries, so one object is
        /// reachable from both places.
        /// </summary>
        private SortedDictionary<string, object> m_arrayResourceTypes;
        /// <summary>
        /// Same shape as the type index, but grouped by each entry's m_sResourceCategory.
        /// </summary>
        private SortedDictionary<string, object> m_arrayResourceCategories;
        /// <summary>
        /// Main store of ResourceEntry objects. Depending on the loader, the key joins the type or
        /// module name, the resource ID and the default value, so two entries that differ only in
        /// default value stay apart.
        /// </summary>
        private SortedDictionary<string, object> m_arrayResourceEntries;
        /// <summary>
        /// This class only clears and returns this dictionary. Whatever fills it works through the
        /// reference that GetSearchResultStrings hands out.
        /// </summary>
        private SortedDictionary<string, object> m_arraySearchListEntries;
        /// <summary>
        /// Passed to each ResourceEntry and EntityEntry built in this class; -1 until set.
        /// </summary>
        private int m_iCustomizationID;

        /// <summary>
        /// Stores the ID and copies it into every resource entry already held, walking the sorted
        /// store with the enumerator. Entity entries are not updated, so to give them the new ID,
        /// call this before loading.
        /// </summary>
        public void SetCustomizationID( int iID )
        {
            m_iCustomizationID = iID;
            SortedDictionary<string, object>.Enumerator enu = m_arrayResourceEntries.GetEnumerator();
            if (enu.MoveNext())
            {
                ResourceEntry rstring = (ResourceEntry)enu.Current.Value;
                // Each pass moves on and reads the next value, and a null value ends the walk.
                while (rstring != null)
                {
                    rstring.m_iCustomizationID = iID;

                    enu.MoveNext();
                    rstring = (ResourceEntry)enu.Current.Value;
                }
            };
        }

        public int GetCustomizationID()
        {
            return m_iCustomizationID;
        }

        public int GetDescID()
        {
            return m_iDescID;
        }

        public void SetDescID( int i )
        {
            m_iDescID = i;
        }

        /// <summary>
        /// -1 means no description ID has been assigned. ClearEntity leaves this value as it is.
        /// </summary>
        int m_iDescID = -1;

        public Entity()
        {
            m_arrayEntityCategories = new SortedDictionary<string, EntityEntry>();
            m_arrayResourceTypes = new SortedDictionary<string, object>();
            m_arrayResourceCategories = new SortedDictionary<string, object>();
            m_arrayResourceEntries = new SortedDictionary<string, object>();
            m_arraySearchListEntries = new SortedDictionary<string, object>();
            m_iCustomizationID = -1;
        }

        /// <summary>
        /// Empties all five dictionaries but keeps the customization and description IDs, so a
        /// reload after this call reuses the same customization ID.
        /// </summary>
        public void ClearEntity()
        {
            m_arrayEntityCategories.Clear();
            m_arrayResourceTypes.Clear();
            m_arrayResourceCategories.Clear();
            m_arrayResourceEntries.Clear();
            m_arraySearchListEntries.Clear();
        }

        /// <summary>
        /// Returns every entry to its default state without removing any. Child entries of entity
        /// entries lose their custom value, comment and last applied value. Stored resource entries
        /// lose their custom value and last applied value but keep their comment. All of them get
        /// Default status.
        /// </summary>
        public void ResetDefaultEntity()
        {
            foreach (EntityEntry eEntry in m_arrayEntityCategories.Values)
            {
                SortedDictionary<string,CustomEntry> stringEntries = eEntry.GetStringEntries();
                foreach (CustomEntry sEntry in stringEntries.Values)
                {
                    sEntry.m_sResourceCustomValue = "";
                    sEntry.m_sResourceComment = "";
                    sEntry.m_sLastAppliedCustomValue = "";
                    sEntry.m_eStatus = CustomEntry.eStatus.Default;
                }
            }

            SortedDictionary<string, object>.Enumerator enu = m_arrayResourceEntries.GetEnumerator();
            if (enu.MoveNext() == true)
            {
                ResourceEntry rstring = (ResourceEntry)enu.Current.Value;

                while (rstring != null)
                {
                    rstring.m_sResourceCustomValue = "";
                    rstring.m_sLastAppliedCustomValue = "";
                    rstring.m_eStatus = CustomEntry.eStatus.Default;

                    enu.MoveNext();
                    rstring = (ResourceEntry)enu.Current.Value;
                }
            };
        }

        /// <summary>
        /// Reads the children of the entities element up to its closing tag. An entity whose class
        /// attribute equals the strings tag holds resource strings, which go into the store and
        /// both indexes. Any other class becomes, or extends, an EntityEntry under that class name.
        /// Returns true once the loop ends, whether at the closing tag or at the end of the input.
        /// </summary>
        public bool LoadEntityEntriesFromXML( System.Xml.XmlTextReader xReader, bool bAsDefault, bool bImporting )
        {
            // Returns false only when the reader is both off an element and on a node not named
            // with the entities tag, so any element is accepted as the starting point.
            if ((xReader.NodeType != XmlNodeType.Element) && (xReader.Name != Customization.XmlTag_Customization_Entities))
                return false;

            // Set by the entities closing tag; the check after the switch then leaves the outer
            // loop.
            bool bFinished = false;
            while (xReader.Read())
            {
                switch (xReader.NodeType)
                {
                    case XmlNodeType.Element:

                        if (xReader.Name == Customization.XmlTag_Customization_Entity)
                        {
                            string sClass = "";
                            string sType = "";

                            // Attributes are matched by name, so their order does not matter. A
                            // missing attribute leaves its value empty, and an entity with no
                            // class attribute goes to the EntityEntry branch with an empty name.
                            if (xReader.HasAttributes)
                            {
                                for (int i = 0; i < xReader.AttributeCount; i++)
                                {
                                    xReader.MoveToAttribute(i);
                                    if (xReader.Name == Customization.XmlTag_Class)
                                    {
                                        sClass = xReader.Value;
                                    }
                                    else if (xReader.Name == Customization.XmlTag_Type)
                                    {
                                        sType = xReader.Value;
                                    }
                                }
                            }

                            if (sClass == Customization.XmlTag_Customization_Strings)
                            {
                                // Moves back from the last attribute to the element, so
                                // IsEmptyElement reports on the element itself. A self-closing
                                // strings entity adds nothing.
                                xReader.MoveToElement();
                                if (!xReader.IsEmptyElement)
                                {
                                    bool bInnerFinished = false;
                                    // Reads string elements until a node carrying the entity tag
                                    // name; elements with other names are ignored.
                                    while (xReader.Read())
                                    {
                                        switch (xReader.NodeType)
                                        {
                                            case XmlNodeType.Element:
                                                {
                                                    if (xReader.Name == Customization.XmlTag_String)
                                                    {
                                                        //new Resource string
                                                        ResourceEntry rString = new ResourceEntry( m_iCustomizationID);
                                                        string sName = "";
                                                        // A string that fails to load is dropped without
                                                        // touching the store or the indexes.
                                                        if (rString.LoadCustomizationStringFromXML(xReader))
                                                        {
                                                            // The parts are joined with no separator: type
                                                            // "Main", ID "12" and default "Cancel" give the key
                                                            // "Main12Cancel".
                                                            sName = sType + rString.m_sResourceID + rString.m_sResourceDefaultValue;
                                                            //Resource string with same ID and same default value will be the same resource string.
                                                            //The preveus one will be overwritten by the later one as our assumption
                                                            if (m_arrayResourceEntries.ContainsKey(sName))
                                                            {
                                                                m_arrayResourceEntries.Remove(sName);
                                                            }
                                                            //Make all inner strings of a file module as of that module default, even it is a custom string
                                                            if (bAsDefault)
                                                            {
                                                                rString.m_eStatus = CustomEntry.eStatus.Default;
                                                            }
                                                            else
                                                            {
                                                                // bAsDefault takes priority. Without it, an import
                                                                // marks the string Modified and a normal load marks
                                                                // it Existing.
                                                                if (bImporting)
                                                                {
                                                                    rString.m_eStatus = CustomEntry.eStatus.Modified;
                                                                }
                                                                else
                                                                {
                                                                    rString.m_eStatus = CustomEntry.eStatus.Existing;
                                                                }
                                                            }

                                                            // Both fields take the entity's type attribute,
                                                            // overwriting whatever the string element supplied.
                                                            rString.m_sModuleName = sType;
                                                            rString.m_sCustomizationType = sType;
                                                            // Add cannot meet a duplicate key here, because any
                                                            // entry under this key was removed above.
                                                            m_arrayResourceEntries.Add(sName, rString);


                                                            // The type index gets the same object under the same
                                                            // key, replacing any earlier one. A string with an
                                                            // empty type stays in the main store but is left out
                                                            // of this index.
                                                            object oType = null;
                                                            if ((m_arrayResourceTypes.ContainsKey(sType)) && (sType.Length > 0))
                                                            {
                                                                SortedDictionary<string, object> stringsInthisType = null;
                                                                if (m_arrayResourceTypes.TryGetValue(sType, out oType) && oType != null)
                                                                {
                                                                    stringsInthisType = (SortedDictionary<string, object>)oType;
                                                                    if (stringsInthisType.ContainsKey(sName))
                                                                    {
                                                                        stringsInthisType.Remove(sName);
                                                                    }
                                                                    stringsInthisType.Add(sName, rString);
                                                                }
                                                            }
                                                            else if (sType.Length > 0)
                                                            {
                                                                SortedDictionary<string, object> stringsInthisType = new SortedDictionary<string, object>();
                                                                stringsInthisType.Add(sName, rString);
                                                                m_arrayResourceTypes.Add(sType, stringsInthisType);
                                                            }

                                                            oType = null;
                                                            // The category index works the same way, using the
                                                            // category read from the string element. An empty
                                                            // category is left unindexed.
                                                            if ((m_arrayResourceCategories.ContainsKey(rString.m_sResourceCategory)) && (rString.m_sResourceCategory.Length > 0))
                                                            {
                                                                SortedDictionary<string, object> stringsInthisCat = null;
                                                                if (m_arrayResourceCategories.TryGetValue(rString.m_sResourceCategory, out oType) && oType != null)
                                                                {
                                                                    stringsInthisCat = (SortedDictionary<string, object>)oType;
                                                                    if (stringsInthisCat.ContainsKey(sName))
                                                                    {
                                                                        stringsInthisCat.Remove(sName);
                                                                    }
                                                                    stringsInthisCat.Add(sName, rString);
                                                                }
                                                            }
                                                            else if (rString.m_sResourceCategory.Length > 0)
                                                            {
                                                                SortedDictionary<string, object> stringsInthisCat = new SortedDictionary<string, object>();
                                                                stringsInthisCat.Add(sName, rString);
                                                                m_arrayResourceCategories.Add(rString.m_sResourceCategory, stringsInthisCat);
                                                            }
                                                        }

                                                    }

                                                    break;
                                                }

                                            case XmlNodeType.EndElement:
                                            default:

                                                // EndElement and every other non-element node share
                                                // this branch. The inner loop therefore stops at any
                                                // node carrying the entity tag name, and text or
                                                // whitespace nodes are skipped.
                                                if (xReader.Name == Customization.XmlTag_Customization_Entity)
                                                {
                                                    bInnerFinished = true;
                                                }

                                                break;
                                        }
                                        if (bInnerFinished == true) break;
                                    }
                                }
                            }
                            else
                            {
                                // For any other class, an existing EntityEntry of the same name
                                // reads the element into itself; otherwise a new entry is created,
                                // named, filled and stored. A self-closing element creates
                                // nothing.
                                EntityEntry entityEntry = null;
                                xReader.MoveToElement();
                                if (!xReader.IsEmptyElement)
                                {
                                    if (m_arrayEntityCategories.ContainsKey(sClass))
                                    {
                                        EntityEntry oEntry = null;
                                        if (m_arrayEntityCategories.TryGetValue(sClass, out oEntry))
                                        {
                                            entityEntry = oEntry;
                                            entityEntry.LoadEntityEntryFromXML(xReader, bAsDefault);
                                        }
                                    }
                                    else
                                    {
                                        // The new entry takes the customization ID current at this
                                        // point.
                                        entityEntry = new EntityEntry( m_iCustomizationID);
                                        entityEntry.SetName(sClass);
                                        entityEntry.LoadEntityEntryFromXML(xReader, bAsDefault);
                                        // Stored under GetName, which returns the sClass set just
                                        // above.
                                        m_arrayEntityCategories.Add(entityEntry.GetName(), entityEntry);
                                    }
                                }
                            }

                        }

                        break;
                    case XmlNodeType.EndElement:

                        if (xReader.Name == Customization.XmlTag_Customization_Entities)
                        {
                            bFinished = true;
                        }

                        // Console output only traces end tags and text and has no effect on what
                        // is loaded.
                        Console.Write("<{0}/", xReader.Name);
                        break;
                    case XmlNodeType.Text:
                        Console.WriteLine(xReader.Value);
                        break;
                    case XmlNodeType.Attribute:
                        break;
                }

                if (bFinished == true) break;
            }

            return true;
        }

        /// <summary>
        /// For each stored resource whose default value is a key in the temporary dictionary,
        /// copies that entry's custom value and comment and marks the resource Modified. Then it
        /// gives IDs to imported entries that have none. AddTempResourceEntry keys entries by ID
        /// plus default value, so a match happens only when such a key equals the bare default
        /// value.
        /// </summary>
        public void MergeTempResourceIntoExistingResource( SortedDictionary<string,object> arrayTempResourceStrings )
        {
            SortedDictionary<string, object>.Enumerator rIterator = m_arrayResourceEntries.GetEnumerator();
            // Stored entries with no match in the temporary dictionary are left untouched.
            rIterator.MoveNext();
            ResourceEntry rString = (ResourceEntry)rIterator.Current.Value;

            while (rString != null)
            {
                string sItemKey = rString.m_sResourceDefaultValue;
                ResourceEntry rresult = null;
                if (arrayTempResourceStrings.ContainsKey(sItemKey))
                {
                    rresult = (ResourceEntry)arrayTempResourceStrings[sItemKey];
                }

                if (rresult != null)
                {
                    rString.m_sResourceCustomValue  = rresult.m_sResourceCustomValue;
                    rString.m_sResourceComment  = rresult.m_sResourceComment;
                    rString.m_eStatus = CustomEntry.eStatus.Modified;
                }

                rIterator.MoveNext();
                rString = (ResourceEntry)rIterator.Current.Value;
            }


            // This is the bucket name SimpleAddResourceEntry files entries under, so only those
            // entries are renumbered here.
            string sTempType = "Imported from EXCEL";
            object oType = null;
            if ((m_arrayResourceTypes.ContainsKey(sTempType)) && (sTempType.Length > 0))
            {
                // iEntry counts every entry in sorted key order, not only those with an empty ID,
                // so the number is the entry's position: if the third entry has no ID it becomes
                // "AutoGenID2". Dictionary keys are not rebuilt, so renamed entries stay under
                // their old keys.
                int iEntry = 0;
                SortedDictionary<string, object> stringsInthisType = null;
                if (m_arrayResourceTypes.TryGetValue(sTempType, out oType))
                {
                    if (oType != null)
                    {
                        stringsInthisType = (SortedDictionary<string, object>)oType;
                        SortedDictionary<string, object>.Enumerator enu = stringsInthisType.GetEnumerator();
                        enu.MoveNext();
                        ResourceEntry rstring = (ResourceEntry)enu.Current.Value;

                        while (rstring != null)
                        {
                            if (rstring != null && rstring.m_sResourceID.Length <= 0)
                            {
                                rstring.m_sResourceID = "AutoGenID" + iEntry.ToString();
                            }

                            enu.MoveNext();
                            iEntry++;
                            rstring = (ResourceEntry)enu.Current.Value;
                        };
                    }
                }
            }

        }

        /// <summary>
        /// Builds an import entry in the caller's temporary dictionary and not in this entity. A
        /// null dictionary makes this do nothing, and a later entry with a key already present
        /// replaces the earlier one.
        /// </summary>
        public void AddTempResourceEntry(string sDefault, string sCustom, SortedDictionary<string,object> arrayTempResourceStrings )
        {           
            if( arrayTempResourceStrings == null )
            {
                return;
            }

            // The new entry carries the current customization ID and Modified status.
            ResourceEntry rString = new ResourceEntry( m_iCustomizationID );
            string sName = "";

             //Set Default Value
             rString.m_sResourceDefaultValue = sDefault;
             rString.m_sResourceCustomValue = sCustom;
             rString.m_eStatus = CustomEntry.eStatus.Modified;

             // The key is the resource ID plus the default value, with no type prefix; the ID is
             // whatever the constructor left in it.
             sName = rString.m_sResourceID + rString.m_sResourceDefaultValue;
             if (arrayTempResourceStrings.ContainsKey(sName))
             {
                // Resource string with same ID and same default value will be the same resource string.
                arrayTempResourceStrings.Remove(sName);
            }

            // The category is the translation of TempImport, but no category index receives this
            // entry, because it goes only into the caller's dictionary.
            rString.m_eResourceCategory = CustomizationResType.TempImport;
            rString.m_sResourceCategory = Customization.TranslateResourceType( rString.m_eResourceCategory  );
            rString.m_sModuleName = rString.m_sCustomizationType = "Imported from Excel";

            // Make sure that there's no duplication
            if (arrayTempResourceStrings.ContainsKey(sName) == false)
            {
                arrayTempResourceStrings.Add(sName, rString);
            }
        }

        /// <summary>
        /// Adds an imported pair straight into this entity as a Modified entry, replacing any entry
        /// with the same ID-plus-default key. It also files the entry in the "Imported from EXCEL"
        /// type bucket. Unlike the XML loaders, it leaves the category index alone.
        /// </summary>
        public void SimpleAddResourceEntry(string sDefault, string sCustom)
        {
            ResourceEntry rString = new ResourceEntry(m_iCustomizationID);
            string sName = "";

            //Set Default Value
            rString.m_sResourceDefaultValue = sDefault;
            rString.m_sResourceCustomValue = sCustom;
            rString.m_eStatus = CustomEntry.eStatus.Modified;

            sName = rString.m_sResourceID + rString.m_sResourceDefaultValue;
            if (m_arrayResourceEntries.ContainsKey(sName))
            {
                // Resource string with same ID and same default value will be the same resource string.
                // The preveus one will be overwritten by the later one as our assumption
                m_arrayResourceEntries.Remove(sName);
            }

            rString.m_eResourceCategory = CustomizationResType.TempImport;
            rString.m_sResourceCategory = Customization.TranslateResourceType(rString.m_eResourceCategory);
            rString.m_sModuleName = rString.m_sCustomizationType = "Imported from Excel";
            m_arrayResourceEntries.Add(sName, rString);

            // This bucket key differs in letter case from the module name set above.
            // MergeTempResourceIntoExistingResource looks up the bucket by this exact string.
            string sType = "Imported from EXCEL";
            object oType = null;
            if ((m_arrayResourceTypes.ContainsKey(sType)) && (sType.Length > 0))
            {
                SortedDictionary<string, object> stringsInthisType = null;
                if (m_arrayResourceTypes.TryGetValue(sType, out oType) == true)
                {
                    if (oType != null)
                    {
                        stringsInthisType = (SortedDictionary<string, object>)oType;
                        if (stringsInthisType.ContainsKey(sName))
                        {
                            stringsInthisType.Remove(sName);
                        }
                        stringsInthisType.Add(sName, rString);
                    }
                }
            }
            else
            {
                // The first imported entry creates the bucket.
                SortedDictionary<string, object> stringsInthisType = new SortedDictionary<string, object>();
                stringsInthisType.Add(sName, rString);
                m_arrayResourceTypes.Add(sType, stringsInthisType);
            }
        }

        /// <summary>
        /// Loads default resource strings and keys each one by module name, resource ID and default
        /// value. Each stored entry gets Default status and is indexed by its module name as its
        /// type and by its category. The loop ends at the first closing tag named with the string
        /// tag, or at the end of input, and the method then returns true.
        /// </summary>
        public bool LoadFatClientDefaultResourceEntriesFromXML( System.Xml.XmlTextReader xReader )
        {
            // Same kind of starting check as the entities loader, this time against the product
            // tag taken from the project resources.
            if ((xReader.NodeType != XmlNodeType.Element) && (xReader.Name != Properties.Resources.XML_FAT_Product))
                return false;

            bool bFinished = false;
            while (xReader.Read())
            {
                switch (xReader.NodeType)
                {
                    case XmlNodeType.Element:

                        if (xReader.Name == Customization.XmlTag_String)
                        {
                            ResourceEntry rString = new ResourceEntry( m_iCustomizationID);
                            if (rString.LoadFatClientDefaultResourceEntryFromXML(xReader))
                            {
                                string sName = rString.m_sModuleName + rString.m_sResourceID + rString.m_sResourceDefaultValue;
                                // On a duplicate key the user sees a message box and the new entry
                                // is discarded, so the first one read stays in place.
                                if (m_arrayResourceEntries.ContainsKey(sName))
                                {
                                    string sDuplicate = "Duplicate Resource [ID=" + sName + "] found in XML file, the later one will overwrite the previouse one";
                                    System.Windows.Forms.MessageBox.Show(sDuplicate);
                                }
                                else
                                {
                                    rString.m_eStatus = CustomEntry.eStatus.Default;
                                    m_arrayResourceEntries.Add(sName, rString);
                                    object oType = null;
                                    string sType = rString.m_sModuleName;
                                    // An entry with no module name goes into the main store only,
                                    // with no type or category indexing.
                                    if( sType != null && sType.Length > 0 )
                                    {
                                    rString.m_sCustomizationType = sType;
                                    SortedDictionary<string, object> stringsInthisType = null;

                                    // A missing bucket is created and stored before the entry is
                                    // added. When the bucket exists, TryGetValue also fills oType
                                    // for the else branch.
                                    if ((!m_arrayResourceTypes.ContainsKey(sType)) || (!m_arrayResourceTypes.TryGetValue(sType, out oType)))
                                    {
                                        stringsInthisType = new SortedDictionary<string, object>();
                                        m_arrayResourceTypes.Add(sType, stringsInthisType);
                                    }
                                    else
                                    {
                                        stringsInthisType = (SortedDictionary<string, object>)oType;
                                    }
                                    stringsInthisType.Add(sName, rString);

                                    oType = null;
                                    SortedDictionary<string, object> stringsInthisCat = null;
                                    // Unlike the entities loader, this branch still uses an empty
                                    // category string as a bucket key.
                                    if ((!m_arrayResourceCategories.ContainsKey(rString.m_sResourceCategory)) || (!m_arrayResourceCategories.TryGetValue(rString.m_sResourceCategory, out oType)))
                                    {
                                        stringsInthisCat = new SortedDictionary<string, object>();
                                        m_arrayResourceCategories.Add(rString.m_sResourceCategory, stringsInthisCat);
                                    }
                                    else
                                    {
                                        stringsInthisCat = (SortedDictionary<string, object>)oType;
                                    }
                                    stringsInthisCat.Add(sName, rString);
                                     }
                                }
                            }
                        }
                        break;

                    case XmlNodeType.EndElement:

                        if (xReader.Name == Customization.XmlTag_String)
                        {
                            bFinished = true;
                        }

                        Console.Write("<{0}/", xReader.Name);
                        break;
                    case XmlNodeType.Text:
                        Console.WriteLine(xReader.Value);
                        break;
                    case XmlNodeType.Attribute:
                        break;
                }

                if (bFinished == true)
                    break;
            }

            return true;
        }

        /// <summary>
        /// A duplicate name is ignored, so the entry already stored keeps its place and the new one
        /// is dropped.
        /// </summary>
        public void AddEntityEntry(EntityEntry entry)
        {
            if (!m_arrayEntityCategories.ContainsKey(entry.GetName()))
            {
                m_arrayEntityCategories.Add(entry.GetName(), entry);
            }
        }

        /// <summary>
        /// These getters return the dictionaries themselves, so a caller that adds, removes or
        /// clears entries changes this entity's state directly.
        /// </summary>
        public SortedDictionary<string, EntityEntry> GetEntities()
        {
            return m_arrayEntityCategories;
        }

        public SortedDictionary<string, object> GetDefaultResourceEntries()
        {
            return m_arrayResourceEntries;
        }

        public SortedDictionary<string, object> GetSearchResultStrings()
        {
            return m_arraySearchListEntries;
        }

        public SortedDictionary<string, object> GetResourceTypes()
        {
            return m_arrayResourceTypes;
        }

        public SortedDictionary<string, object> GetResourceCategories()
        {
            return m_arrayResourceCategories;
        }
    }
}
