using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using ExcelDataReader;
using Valraria.Data;

namespace IxneDor
{
    /// <summary>
    /// Joins the editor to its data: the Entity holding the entity terms and the resource strings, the
    /// default resource files, customization XML files, Excel files and the open address book.
    /// </summary>
    public class Integrator
    {
        public Entity m_oEntity;
        // Customization XML or Excel file the current data was imported from ("" when none).
        public string m_sImportedXMLFile;
        // Owner of the messages shown while a deploy runs.
        public Form m_parentForm;

        private string m_sLoginString;
        private string m_sAddressBookName;
        private string m_sUserId;

        public Integrator()
        {
            m_oEntity = new Entity();
            m_sImportedXMLFile = "";
        }

        /// <summary>What the title shows after its fixed text: the open address book and user, or the imported file.</summary>
        public string GetTitle()
        {
            if (IsLogin())
                return String.Format("- {0} ({1})", m_sAddressBookName, m_sUserId);
            if (m_sImportedXMLFile.Length > 0)
                return "- " + Path.GetFileName(m_sImportedXMLFile);
            return "";
        }

        /// <summary>Logs in to an address book; false when the user id or password is wrong.</summary>
        public bool Login(string sAddressBookName, string sUserId, string sPassword)
        {
            string sLogin = new AddressBookMaster().Login(sAddressBookName, sUserId, sPassword);
            if (sLogin == null)
                return false;
            m_sLoginString = sLogin;
            m_sAddressBookName = sAddressBookName;
            m_sUserId = sUserId;
            return true;
        }

        public bool IsLogin()
        {
            return m_sLoginString != null;
        }

        public string GetLoginString()
        {
            return m_sLoginString;
        }

        public void Logoff()
        {
            m_sLoginString = null;
            m_sAddressBookName = null;
            m_sUserId = null;
        }

        /// <summary>Empties the entity; the caller loads the defaults again.</summary>
        public void Reset()
        {
            m_oEntity.ClearEntity();
        }

        /// <summary>Loads a default resource file of the desktop client (product and string elements); false when it is missing.</summary>
        public bool LoadDefaultFatResourcesFromXMLFile(string sFileName)
        {
            if (!File.Exists(sFileName))
                return false;
            using (StreamReader sr = new StreamReader(sFileName))
            {
                XmlTextReader xReader = new XmlTextReader(sr);
                while (xReader.Read())
                {
                    if (xReader.NodeType == XmlNodeType.Element && xReader.Name == Properties.Resources.XML_FAT_Product)
                        m_oEntity.LoadFatClientDefaultResourceEntriesFromXML(xReader);
                }
            }
            return true;
        }

        /// <summary>Loads the web client's default resource file, written in the customization format, as defaults.</summary>
        public bool LoadDefaultThinResourcesFromXMLFile(string sFileName)
        {
            return LoadAllDataFromXMLFile(sFileName, true, false);
        }

        /// <summary>Loads a customization XML file; false when it is missing or unreadable.</summary>
        public bool LoadAllDataFromXMLFile(string sFileName, bool bAsDefault, bool bImporting)
        {
            if (!File.Exists(sFileName))
                return false;
            try
            {
                using (FileStream fs = File.OpenRead(sFileName))
                    return LoadAllDataFromXMLStream(fs, bAsDefault, bImporting);
            }
            catch (XmlException ex)
            {
                MessageBox.Show(m_parentForm, String.Format(Properties.Resources.MSG_ERROR_LOAD_FILE, sFileName, ex.Message));
                return false;
            }
        }

        /// <summary>Loads customization XML from the start of the stream through the entity's loaders.</summary>
        public bool LoadAllDataFromXMLStream(Stream stream, bool bAsDefault, bool bImporting)
        {
            if (stream.CanSeek)
                stream.Position = 0;
            bool bLoaded = false;
            XmlTextReader xReader = new XmlTextReader(stream);
            while (xReader.Read())
            {
                if (xReader.NodeType == XmlNodeType.Element && xReader.Name == Customization.XmlTag_Customization_Entities)
                    bLoaded = m_oEntity.LoadEntityEntriesFromXML(xReader, bAsDefault, bImporting);
            }
            return bLoaded;
        }

        /// <summary>
        /// Loads an Excel (.xls) sheet: below a header row, column A holds a default text and column B its custom
        /// text. Each custom text goes to every resource string with that default; a default that no resource
        /// string has becomes a new "Imported from Excel" string.
        /// </summary>
        public bool LoadAllDataFromEXCELFile(string sFileName)
        {
            SortedDictionary<string, object> arrayTemp = new SortedDictionary<string, object>();
            try
            {
                using (FileStream fs = File.OpenRead(sFileName))
                using (IExcelDataReader reader = ExcelReaderFactory.CreateBinaryReader(fs))
                {
                    do
                    {
                        // The first row of each sheet is its header.
                        for (bool bHeader = true; reader.Read(); bHeader = false)
                        {
                            string sDefault = reader.FieldCount > 0 ? Convert.ToString(reader.GetValue(0)) : "";
                            string sCustom = reader.FieldCount > 1 ? Convert.ToString(reader.GetValue(1)) : "";
                            if (!bHeader && sDefault.Length > 0)
                                m_oEntity.AddTempResourceEntry(sDefault, sCustom, arrayTemp);
                        }
                    } while (reader.NextResult());
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(m_parentForm, String.Format(Properties.Resources.MSG_ERROR_LOAD_FILE, sFileName, ex.Message));
                return false;
            }

            HashSet<string> defaults = new HashSet<string>();
            foreach (ResourceEntry re in m_oEntity.GetDefaultResourceEntries().Values)
                defaults.Add(re.m_sResourceDefaultValue);
            foreach (ResourceEntry re in arrayTemp.Values)
                if (!defaults.Contains(re.m_sResourceDefaultValue))
                    m_oEntity.SimpleAddResourceEntry(re.m_sResourceDefaultValue, re.m_sResourceCustomValue);
            m_oEntity.MergeTempResourceIntoExistingResource(arrayTemp);
            return true;
        }

        /// <summary>
        /// Replaces sFrom by sTo in sText and returns the result, or "" when nothing was replaced. Exact match
        /// searching needs the whole text to be sFrom; otherwise every occurrence is found. Exact match
        /// replacement replaces only occurrences standing as whole words; otherwise also those inside longer
        /// words ("Contact" to "Client" turns "Contacts" into "Clients"). Case-sensitive.
        /// </summary>
        public string FindAndReplace(bool bExactMatchSearching, bool bExactMatchReplacement, string sFrom, string sTo, string sText)
        {
            if (String.IsNullOrEmpty(sFrom) || String.IsNullOrEmpty(sText))
                return "";
            if (bExactMatchSearching)
                return sText == sFrom ? sTo : "";

            StringBuilder sb = new StringBuilder();
            bool bReplaced = false;
            int iStart = 0, iFound;
            while ((iFound = sText.IndexOf(sFrom, iStart, StringComparison.Ordinal)) >= 0)
            {
                int iEnd = iFound + sFrom.Length;
                bool bWholeWord = (iFound == 0 || !Char.IsLetterOrDigit(sText[iFound - 1]))
                    && (iEnd == sText.Length || !Char.IsLetterOrDigit(sText[iEnd]));
                sb.Append(sText, iStart, iFound - iStart);
                if (bWholeWord || !bExactMatchReplacement)
                {
                    sb.Append(sTo);
                    bReplaced = true;
                }
                else
                    sb.Append(sFrom);
                iStart = iEnd;
            }
            if (!bReplaced)
                return "";
            return sb.Append(sText, iStart, sText.Length - iStart).ToString();
        }

        /// <summary>Writes the customization XML: modified entries only, or every customized one.</summary>
        public bool ExportAllModifiedOrCustomizedToXMLFile(string sFileName, bool bModifiedOnly)
        {
            try
            {
                File.WriteAllText(sFileName, GetCustomizationXML(bModifiedOnly), Encoding.UTF8);
                return true;
            }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
            {
                MessageBox.Show(m_parentForm, ex.Message);
                return false;
            }
        }

        private static bool IsExported(CustomEntry entry, string sCustomValue, bool bModifiedOnly)
        {
            if (entry.m_eStatus == CustomEntry.eStatus.Modified || entry.m_eStatus == CustomEntry.eStatus.Imported)
                return true;
            return !bModifiedOnly && (entry.m_eStatus != CustomEntry.eStatus.Default
                || sCustomValue.Length > 0 || entry.m_sResourceComment.Length > 0);
        }

        /// <summary>
        /// The customization XML. A term is written with its last applied custom value, the one its resource
        /// strings hold; resource strings are grouped by module.
        /// </summary>
        private string GetCustomizationXML(bool bModifiedOnly)
        {
            StringWriter sw = new StringWriter();
            XmlTextWriter w = new XmlTextWriter(sw);
            w.Formatting = Formatting.Indented;
            w.WriteStartElement(Customization.XmlTag_Customization);
            w.WriteAttributeString("version", "2.0");
            w.WriteStartElement(Customization.XmlTag_Customization_Entities);

            foreach (EntityEntry entity in m_oEntity.GetEntities().Values)
            {
                bool bStarted = false;
                foreach (CustomEntry ce in entity.GetStringEntries().Values)
                {
                    if (ce.m_sResourceDefaultValue.Length == 0 || !IsExported(ce, ce.m_sLastAppliedCustomValue, bModifiedOnly))
                        continue;
                    if (!bStarted)
                    {
                        w.WriteStartElement(Customization.XmlTag_Customization_Entity);
                        w.WriteAttributeString(Customization.XmlTag_Class, entity.GetName());
                        bStarted = true;
                    }
                    w.WriteStartElement(Customization.XmlTag_String);
                    w.WriteAttributeString(Customization.XmlTag_Default_Value, ce.m_sResourceDefaultValue);
                    w.WriteAttributeString(Customization.XmlTag_Custom_Value, ce.m_sLastAppliedCustomValue);
                    w.WriteAttributeString(Customization.XmlTag_Comment, ce.m_sResourceComment);
                    w.WriteEndElement();
                }
                if (bStarted)
                    w.WriteEndElement();
            }

            SortedDictionary<string, List<ResourceEntry>> modules = new SortedDictionary<string, List<ResourceEntry>>();
            foreach (ResourceEntry re in m_oEntity.GetDefaultResourceEntries().Values)
            {
                if (!IsExported(re, re.m_sResourceCustomValue, bModifiedOnly))
                    continue;
                string sModule = re.m_sModuleName ?? "";
                if (!modules.ContainsKey(sModule))
                    modules.Add(sModule, new List<ResourceEntry>());
                modules[sModule].Add(re);
            }
            foreach (KeyValuePair<string, List<ResourceEntry>> module in modules)
            {
                w.WriteStartElement(Customization.XmlTag_Customization_Entity);
                w.WriteAttributeString(Customization.XmlTag_Class, Customization.XmlTag_Customization_Strings);
                w.WriteAttributeString(Customization.XmlTag_Type, module.Key);
                foreach (ResourceEntry re in module.Value)
                {
                    w.WriteStartElement(Customization.XmlTag_String);
                    w.WriteAttributeString(Customization.XmlTag_Resource_Category, re.m_sResourceCategory ?? "");
                    w.WriteAttributeString(Customization.XmlTag_Resource_ID, re.m_sResourceID);
                    w.WriteAttributeString(Customization.XmlTag_Default_Value, re.m_sResourceDefaultValue);
                    w.WriteAttributeString(Customization.XmlTag_Custom_Value, re.m_sResourceCustomValue);
                    w.WriteAttributeString(Customization.XmlTag_Comment, re.m_sResourceComment);
                    w.WriteAttributeString(Customization.XmlTag_Modify_By, re.m_sModifyBy);
                    w.WriteAttributeString(Customization.XmlTag_Last_Modify_Date, re.m_sLastModifyDate);
                    w.WriteEndElement();
                }
                w.WriteEndElement();
            }
            w.WriteEndElement();
            w.WriteEndElement();
            w.Flush();
            return sw.ToString();
        }

        /// <summary>
        /// Saves the customization to an XML file (kept when it exists and bOverwrite is false) and/or, when
        /// logged in, as the open address book's customization (every customized entry). Saved entries are
        /// no longer Modified.
        /// </summary>
        public bool DeployCustomization(EntitiesDlg parent, string sXMLFileName, bool bSaveToAB, bool bModifiedOnly, bool bOverwrite)
        {
            bool bSaved = true;
            if (!String.IsNullOrEmpty(sXMLFileName))
            {
                if (File.Exists(sXMLFileName) && !bOverwrite)
                {
                    MessageBox.Show(m_parentForm, String.Format(Properties.Resources.MSG_WARNING_FILE_NOT_OVERWRITTEN, sXMLFileName));
                    bSaved = false;
                }
                else
                    bSaved = ExportAllModifiedOrCustomizedToXMLFile(sXMLFileName, bModifiedOnly);
            }

            if (bSaveToAB && IsLogin())
            {
                AddressBookMaster oMaster = new AddressBookMaster();
                oMaster.ForceUnicodeMode();
                int cuid = m_oEntity.GetCustomizationID();
                if (cuid < 1)
                {
                    // The editor opens an address book's first customization, so that is the one to save to.
                    CustomizationList cuList = oMaster.ReadCustomizationList(m_sLoginString);
                    if (cuList.Count > 0)
                        cuid = cuList[0].CustomizationId;
                }
                m_oEntity.SetCustomizationID(oMaster.ImportFromXMLToDb(cuid, GetCustomizationXML(false), m_sLoginString));
            }

            if (!bSaved)
                return false;
            foreach (EntityEntry entity in m_oEntity.GetEntities().Values)
                foreach (CustomEntry ce in entity.GetStringEntries().Values)
                    if (ce.m_eStatus == CustomEntry.eStatus.Modified)
                        ce.m_eStatus = CustomEntry.eStatus.Existing;
            foreach (ResourceEntry re in m_oEntity.GetDefaultResourceEntries().Values)
                if (re.m_eStatus == CustomEntry.eStatus.Modified)
                    re.m_eStatus = CustomEntry.eStatus.Existing;
            MessageBox.Show(m_parentForm, Properties.Resources.MSG_DEPLOY_COMPLETED);
            return true;
        }

        /// <summary>Deletes the open address book's customization and puts every entry back to its default.</summary>
        public bool ResetCustomizationToDefault(EntitiesDlg parent)
        {
            if (!IsLogin())
                return false;
            AddressBookMaster oMaster = new AddressBookMaster();
            oMaster.ForceUnicodeMode();
            oMaster.DeleteCustomization(-1, m_sLoginString);
            m_oEntity.ResetDefaultEntity();
            m_oEntity.SetCustomizationID(-1);
            parent.RefreshCurrentEntityDisplay();
            return true;
        }
    }
}
