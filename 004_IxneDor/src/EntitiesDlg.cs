/*
 * Hosts a Windows Forms dialog for editing entity strings: a tree lists the entities, and a grid
 * shows each entity's default string, custom string and comment. The tree node Tag holds an
 * entity's SortedDictionary of CustomEntry objects, the grid Tag holds the dictionary being shown,
 * and each grid row Tag holds the CustomEntry it edits. Apply collects the entries whose custom
 * value differs from the last applied one and rewrites the matching default resources through
 * Integrator.FindAndReplace, longest default first. Deploy then passes the result to
 * Integrator.DeployCustomization. Every reload (construction, XML or Excel import, opening or
 * closing the database) rebuilds the integrator's data before rebuilding the tree, and
 * UpdateControlStatus recomputes menu and button states after each change.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using Microsoft.Win32;
using System.IO;
using MaConfigLib;
using MaAccessLib;
using System.Globalization;
using Valraria.Data;
using IxneDor.Dialogs;

namespace IxneDor
{
    /// <summary>
    /// Form for customizing entity strings. All data lives in m_Integrator, and the controls only
    /// show and edit it.
    /// </summary>
    public class EntitiesDlg : Form
    {
        // XML file name for QuickStart
        public string m_sXMLImportFile;

        // XML file name for QuickStart
        public string m_sXMLExportFile;

        /// <summary>
        /// Holds the entity list, default resources, login state and imported file name. It is
        /// created once here, and the reload paths call Reset on it rather than replacing it.
        /// </summary>
        private Integrator m_Integrator;
        /// <summary>
        /// Enables the Deploy button. It is set by Apply when a resource changed, by both imports,
        /// by UpdateControlStatus when unapplied edits exist, and by the advanced dialog's result.
        /// It is cleared after a deploy and when a database is opened.
        /// </summary>
        private bool m_bDeployReady;
        /// <summary>
        /// True after Apply until the next grid edit or reload. While false with pending edits,
        /// Apply stays enabled and Deploy first asks whether to apply.
        /// </summary>
        private bool m_bAppliedEntityCustomization;
        /// <summary>
        /// Raised by treeView1_AfterSelect while it refills the grid, so that CellEndEdit ignores
        /// those programmatic cell changes.
        /// </summary>
        private bool m_bResetting;

        //
        // Constructor, Destructor
        //
        public EntitiesDlg()
        {
            // Must run first, because every following line uses controls it creates.
            InitializeComponent();
            // Pressing F1 or the title-bar help button opens help topic 1.
            this.HelpRequested += new HelpEventHandler(EntitiesDlg_HelpRequested);
            m_Integrator = new Integrator();
            m_bResetting = false;
            m_sXMLImportFile = "";
            m_sXMLExportFile = "";

            // Sizes the columns once now, because the SizeChanged handler is only attached further
            // down.
            this.OnSize(null, null);

            // Default resource must be loaded
            LoadDefaultResources();

            // Register events
            this.dataGridView1.SizeChanged += new System.EventHandler(this.OnSize);
            // Warns when a non-default cell is edited on a row whose default string is still
            // empty.
            this.dataGridView1.CellBeginEdit += new DataGridViewCellCancelEventHandler(dataGridView1_CellBeginEdit);
            // Validates an edited row and copies its cells back into the row's CustomEntry.
            this.dataGridView1.CellEndEdit += new DataGridViewCellEventHandler(dataGridView1_CellEndEdit);
            dataGridView1.Leave += new EventHandler(dataGridView1_Leave);
            // Asks for confirmation and blanks the entry's custom value instead of removing the
            // entry.
            dataGridView1.UserDeletingRow += new DataGridViewRowCancelEventHandler(dataGridView1_UserDeletingRow);
            // Creates a CustomEntry for a newly typed row once its default string is filled in.
            dataGridView1.RowValidated += new DataGridViewCellEventHandler(dataGridView1_RowValidated);
            dataGridView1.CellValidated += new DataGridViewCellEventHandler(dataGridView1_CellValidated);
            // Mono's DataGridView raises neither RowValidated nor UserDeletingRow: a new row is taken when it
            // is left, and the Delete key goes through the deleting handler before the grid removes the row.
            dataGridView1.RowLeave += new DataGridViewCellEventHandler(dataGridView1_RowValidated);
            // Receives Delete before the grid does, because InitializeComponent sets KeyPreview to
            // true.
            this.KeyDown += new KeyEventHandler(EntitiesDlg_KeyDown);

            // Check "Company Import from Excel" option.
            string strKey = "Software\\Valraria Software\\Customization\\EXCEL";
            // Opened read-only. OpenSubKey returns null when the key does not exist.
            RegistryKey regKey = Registry.LocalMachine.OpenSubKey(strKey);

            if (regKey != null)
            {
                // The empty name reads the key's default (unnamed) value.
                Object Value = regKey.GetValue("");
                string sValue = (Value == null) ? "" : Value.ToString();
                regKey.Close();

                // The Excel import menu item stays only when that value is "yes" in any letter
                // case.
                if (sValue.ToLower() != "yes")
                {
                    menu_File.DropDownItems.Remove(toolStripMenuItem1);
                }
            }
            else
            {
                // Without the key, the Excel import item is always removed.
                menu_File.DropDownItems.Remove(toolStripMenuItem1);
            }

            // Passing true adds the built-in entities first. Selecting the first node then fills
            // the grid through AfterSelect.
            LoadDataToTreeView(true);
            // Sets the menu and button states from the data just loaded.
            UpdateControlStatus();
        }

        /// <summary>
        /// Attached in the constructor but does nothing, so cell validation adds no behaviour.
        /// </summary>
        private void dataGridView1_CellValidated(Object sender, DataGridViewCellEventArgs e)
        {
        }

        /// <summary>
        /// When Delete is pressed in the grid and deletion is allowed, runs the same confirmation
        /// as UserDeletingRow for every selected row.
        /// </summary>
        private void EntitiesDlg_KeyDown(Object sender, KeyEventArgs e)
        {
            if (e.KeyCode != Keys.Delete || ActiveControl != dataGridView1 || !dataGridView1.AllowUserToDeleteRows)
                return;
            // Each row is asked on its own, so the user sees one prompt per selected row that has
            // an entry.
            foreach (DataGridViewRow row in dataGridView1.SelectedRows)
            {
                DataGridViewRowCancelEventArgs args = new DataGridViewRowCancelEventArgs(row);
                dataGridView1_UserDeletingRow(dataGridView1, args);
                // The |= means a single cancelled row marks the key handled, which keeps the grid
                // from acting on that Delete press.
                e.Handled |= args.Cancel;
            }
        }

        /// <summary>
        /// Rows without a Tag (typed rows not yet taken into an entry) are deleted without a
        /// prompt.
        /// </summary>
        private void dataGridView1_UserDeletingRow(Object sender, DataGridViewRowCancelEventArgs e)
        {
            CustomEntry entry = (CustomEntry)e.Row.Tag;
            if (entry != null)
            {
                // Cancel keeps both the row and its entry unchanged.
                if (DialogResult.Cancel == MessageBox.Show(Properties.Resources.MSG_WARNING_DELETE_CONFIRM, "", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning))
                {
                    e.Cancel = true;
                    return;
                }
                // The entry stays in its entity. An empty custom value makes the next Apply write
                // the default back. Example: default "Company", applied "Account"; after deletion
                // Apply replaces "Account" with "Company".
                entry.m_sResourceCustomValue = "";
                entry.m_eStatus = CustomEntry.eStatus.Modified;
            }
		}

		/// <summary>
		/// Cell indexes into the grid. They follow the column order set in InitializeComponent
		/// (Default, CustomString, Comments).
		/// </summary>
		private enum ColumnDef
		{
			DefaultStringColumn,
			CustomStringColumn,
			CommentColumn
		}

		// Check whether the default is duplicate with another entity entry
		private bool Checkduplicates(CustomEntry currentEntry, string sDefault, ref string sErrMsg)
		{
			// Returns true, and fills sErrMsg, for the first entry in any entity other than Icon
			// Bars whose default equals sDefault ignoring case. currentEntry itself is excluded by
			// reference. sErrMsg is empty when no duplicate is found.
			bool bHasDuplicateEntry = false;
			string sEntityName = "";
			string sDupDefault = "";

			sErrMsg = "";

			// Since icon bars entities can not be moved, there is nothing to worry about duplicates.
			TreeNode tNode = treeView1.SelectedNode;
			// The whole check is skipped when no node is selected or when the Icon Bars node is
			// selected (this test is case-sensitive). In those cases the method returns false.
			if (tNode != null && string.Compare(tNode.Text, "Icon Bars") != 0)
			{
				// Go through all entity entries to see if there is any duplicate of default
				SortedDictionary<string, EntityEntry> entities = m_Integrator.m_oEntity.GetEntities();

				SortedDictionary<string, EntityEntry>.Enumerator entityEnumerator;

				EntityEntry entityEntry;

				// The loops below advance with MoveNext and read Current.Value. They stop when
				// Current.Value comes back null, which is how the end of each dictionary is
				// detected.
				entityEnumerator = entities.GetEnumerator();

				entityEnumerator.MoveNext();
				entityEntry = entityEnumerator.Current.Value;

				while (entityEntry != null)
				{
					sEntityName = entityEntry.GetName();
					// Icon Bars strings name the other entities and repeat their defaults, so they
					// are never counted as duplicates.
					if (string.Compare(sEntityName, "Icon Bars", true) == 0)
					{
						// This is icon bars, get the next entity entry.
						entityEnumerator.MoveNext();
						entityEntry = entityEnumerator.Current.Value;
						continue;
					}

					SortedDictionary<string, CustomEntry> customEntries = entityEntry.GetStringEntries();

					SortedDictionary<string, CustomEntry>.Enumerator customEnumerator;

					CustomEntry ce;

					customEnumerator = customEntries.GetEnumerator();

					customEnumerator.MoveNext();
					ce = customEnumerator.Current.Value;

					while (ce != null)
					{
						// Example: typing "opportunity" in a new Marketing row matches
						// "Opportunity" under Sales. The message is then formatted with
						// "Opportunity" and "Sales".
						if (ce != currentEntry &&
							string.Compare(sDefault, ce.m_sResourceDefaultValue, true) == 0)
						{
							sDupDefault = ce.m_sResourceDefaultValue;
							bHasDuplicateEntry = true;
							sErrMsg = string.Format(Properties.Resources.MSG_ERROR_DUPLICATE_ENTITY_ENTRY, sDupDefault, sEntityName);
							// Stops at the first match found, so only one duplicate is reported.
							break;
						}

						customEnumerator.MoveNext();
						ce = customEnumerator.Current.Value;
					}

					// Leaves the entity loop as soon as the inner loop has found a match.
					if (bHasDuplicateEntry)
						break;

					entityEnumerator.MoveNext();
					entityEntry = entityEnumerator.Current.Value;
                }
            }

            return bHasDuplicateEntry;
        }

        /// <summary>
        /// Also runs on RowLeave. It only acts on rows that have no Tag yet and a non-empty
        /// default, so rows loaded from the tree are ignored.
        /// </summary>
        private void dataGridView1_RowValidated(Object sender, DataGridViewCellEventArgs e)
        // Add custom entry entry
        {
            // The dictionary of the entity currently shown, stored there by treeView1_AfterSelect.
            SortedDictionary<string, CustomEntry> customEntries = (SortedDictionary<string, CustomEntry>)dataGridView1.Tag;
            string sDefaultString;

            if (dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn].Value == null)
                sDefaultString = "";
            else
                sDefaultString = dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn].Value.ToString();

            if (dataGridView1.Rows[e.RowIndex].Tag == null && sDefaultString.Length > 0)
            {
                CustomEntry ce = new CustomEntry();
                // An empty last-applied value makes a non-empty custom value count as pending in
                // UpdateControlStatus and Apply.
                ce.m_sLastAppliedCustomValue = "";

                if (dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn] == null || dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn].Value == null)
                    ce.m_sResourceDefaultValue = "";
                else
                    ce.m_sResourceDefaultValue = dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn].Value.ToString();

                // Uses the same flag values that CellEndEdit writes for edited rows.
                ce.m_bExactMatchSearching = false;

                if (dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.CustomStringColumn] == null || dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.CustomStringColumn].Value == null)
                    ce.m_sResourceCustomValue = "";
                else
                    ce.m_sResourceCustomValue = dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.CustomStringColumn].Value.ToString();

                ce.m_bExactMatchReplacement = true;

                if (dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.CommentColumn] == null || dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.CommentColumn].Value == null)
                    ce.m_sResourceComment = "";
                else
                    ce.m_sResourceComment = dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.CommentColumn].Value.ToString();

                // The Tag is set before the duplicate check, so Checkduplicates can skip this
                // entry by reference.
                dataGridView1.Rows[e.RowIndex].Tag = ce;

                // Marked Modified so the new entry is treated as changed.
                ce.m_eStatus = CustomEntry.eStatus.Modified;

                customEntries = (SortedDictionary<string, CustomEntry>)dataGridView1.Tag;

                // Keyed by the default string. If the entity already holds that key, the new entry
                // is not added, and the duplicate check below reports the existing entry because
                // it is a different object.
                if (customEntries != null && !customEntries.ContainsKey(sDefaultString))
                {
                    customEntries.Add(ce.m_sResourceDefaultValue, ce);
                }

                string sErrMsg = "";
                CustomEntry currentEntry = (CustomEntry)dataGridView1.Rows[e.RowIndex].Tag;
                // The scan covers this entity too, so a default already used in the same entity is
                // also refused.
                bool bIsDup = Checkduplicates(currentEntry, sDefaultString, ref sErrMsg);

                if (bIsDup)
                {
                    // Shows the formatted duplicate message from Checkduplicates.
                    MessageBox.Show(sErrMsg);
                    // Moves the current cell back to the default column so the user can type a
                    // different default.
                    dataGridView1.CurrentCell = dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn];
                    dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn].Value = "";   // Override value
                    // Clears the entry's default so it no longer matches anything.
                    currentEntry.m_sResourceDefaultValue = "";
                    // The refused entry leaves the entity, and the row is taken again once a new default is typed.
                    if (customEntries != null && customEntries.ContainsKey(sDefaultString) && customEntries[sDefaultString] == currentEntry)
                        customEntries.Remove(sDefaultString);
                    // With no Tag, the next RowValidated or RowLeave treats the row as new again.
                    dataGridView1.Rows[e.RowIndex].Tag = null;
                }
            }
        }

        /// <summary>
        /// Help button or F1 always opens topic 1 of the help file.
        /// </summary>
        private void EntitiesDlg_HelpRequested(object sender, HelpEventArgs hlpevent)
        {
            int nTopicID = 1;
            Help.ShowHelp(this, "Customization_CS.chm", HelpNavigator.TopicId, nTopicID.ToString());
        }

        //
        // Update the title of the dialog
        //
        private void UpdateTitle()
        {
            // The integrator supplies the suffix. It is refreshed after every operation that
            // changes the data source.
            this.Text = String.Format("Interface Customization {0}", m_Integrator.GetTitle());
        }

        //
        // Load default resource data
        // The files MxWinRes.XML and MxThinRes.XML should be exist
        //
        private void LoadDefaultResources()
        {
            // Loads the five resource XML files from the application folder. The thin-client file
            // goes through its own loader and the others through the fat loader. Callers run this
            // after Reset and after generating the default entities.
            string sFileName;

            // The default files reside in the application folder
            string sFolder = AppDomain.CurrentDomain.BaseDirectory;

            // If the base directory comes back empty, no resources are loaded.
            if (sFolder.Length > 0)
            {
                // Adds a trailing backslash so the file names below can be appended.
                if (sFolder[sFolder.Length - 1] != '\\')
                    sFolder += "\\";

                sFileName = sFolder + "\\MxWinRes.XML";
                m_Integrator.LoadDefaultFatResourcesFromXMLFile(sFileName);

                sFileName = sFolder + "\\MxThinRes.XML";
                m_Integrator.LoadDefaultThinResourcesFromXMLFile(sFileName);

                sFileName = sFolder + "\\MxMobileBB.XML";
                m_Integrator.LoadDefaultFatResourcesFromXMLFile(sFileName);

                sFileName = sFolder + "\\MxMobilePPC.XML";
                m_Integrator.LoadDefaultFatResourcesFromXMLFile(sFileName);

                sFileName = sFolder + "\\MxMobileSPH.XML";
                m_Integrator.LoadDefaultFatResourcesFromXMLFile(sFileName);
            }
        }

 #region Entity Customization tab

        /// <summary>
        /// Attached in the constructor but does nothing, so leaving the grid has no extra handling.
        /// </summary>
        private void dataGridView1_Leave(Object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Copies an edited row back into its CustomEntry after two checks: the default must be
        /// non-empty, and it must not duplicate another entity's default.
        /// </summary>
        private void dataGridView1_CellEndEdit(Object sender, DataGridViewCellEventArgs e)
        {
            // Programmatic refills from treeView1_AfterSelect are not treated as edits.
            if (m_bResetting)
                return;

            // The new-row placeholder has no entry yet. RowValidated creates it, so nothing is
            // saved here.
            if (dataGridView1.CurrentRow.IsNewRow)
            {
                return;
            }

            string sDefaultString;
            // A null cell value becomes a null string, which the empty check below catches.
            if (dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn].Value == null)
                sDefaultString = null;
            else
                sDefaultString = dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn].Value.ToString();

            // validate field default 
            if (sDefaultString==null || sDefaultString.Length == 0)
            {
                // The entry keeps its previous values, and the applied flag is cleared so the
                // Apply state is recomputed.
                MessageBox.Show("This 'Default String' field can not be empty.");
                dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn].Selected = true;
                m_bAppliedEntityCustomization = false;
                UpdateControlStatus();
                return;
            }

            SortedDictionary<string, CustomEntry> customEntries = (SortedDictionary<string, CustomEntry>)dataGridView1.Tag;

            sDefaultString = dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn].Value.ToString();

            // Null for a row that RowValidated refused as a duplicate, because that row's Tag was
            // reset to null.
            CustomEntry currentEntry = (CustomEntry)dataGridView1.Rows[e.RowIndex].Tag;
            bool bIsDup = false;
            string sEntityName = "";
            string sDupDefault = "";
            string sErrMsg = "";

            // Since icon bars entities can not be moved, there is nothing to worry about duplicates.
            TreeNode tNode = treeView1.SelectedNode;
            // Repeats the scan in Checkduplicates inline, with the same Icon Bars and reference
            // exclusions, so both must change together.
            if (tNode != null && string.Compare(tNode.Text, "Icon Bars") != 0)
            {
                // Go through all entity entries to see if there is any duplicate of default
                SortedDictionary<string, EntityEntry> entities = m_Integrator.m_oEntity.GetEntities();

                SortedDictionary<string, EntityEntry>.Enumerator entityEnumerator;

                EntityEntry entityEntry;

                entityEnumerator = entities.GetEnumerator();

                entityEnumerator.MoveNext();
                entityEntry = entityEnumerator.Current.Value;

                while (entityEntry != null)
                {
                    sEntityName = entityEntry.GetName();
                    if (string.Compare(sEntityName, "Icon Bars", true) == 0)
                    {
                        // This is icon bars, get the next entity entry.
                        entityEnumerator.MoveNext();
                        entityEntry = entityEnumerator.Current.Value;
                        continue;
                    }

                    SortedDictionary<string, CustomEntry> entityCustomEntries = entityEntry.GetStringEntries();

                    SortedDictionary<string, CustomEntry>.Enumerator customEnumerator;

                    CustomEntry ce;

                    customEnumerator = entityCustomEntries.GetEnumerator();

                    customEnumerator.MoveNext();
                    ce = customEnumerator.Current.Value;

                    while (ce != null)
                    {
                        if (string.Compare(sDefaultString, ce.m_sResourceDefaultValue, true) == 0 
                            && ce != currentEntry)     // Not to worry about same item 
                        {
                            sDupDefault = ce.m_sResourceDefaultValue;
                            bIsDup = true;
                            sErrMsg = string.Format(Properties.Resources.MSG_ERROR_DUPLICATE_ENTITY_ENTRY, sDupDefault, sEntityName);
                            break;
                        }

                        customEnumerator.MoveNext();
                        ce = customEnumerator.Current.Value;
                    }

                    if (bIsDup)
                        break;

                    entityEnumerator.MoveNext();
                    entityEntry = entityEnumerator.Current.Value;
                }
            }

            // A duplicate on a row with an entry puts the entry's stored default back in the cell.
            // Example: a "Campaign" row edited to "opportunity" reverts to "Campaign".
            if (currentEntry != null && bIsDup != false)
            {
                MessageBox.Show(sErrMsg);
                dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn].Selected = true;
                // The entry was not updated yet, so it still holds the previous default.
                dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn].Value = currentEntry.m_sResourceDefaultValue;
            }
            else if (currentEntry == null && bIsDup != false)
            {
                // A duplicate on a row without an entry has no previous value to restore, so the
                // cell is blanked.
                MessageBox.Show(sErrMsg);
                dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn].Selected = true;
                // Blanking the default makes the row look new to RowValidated again.
                dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn].Value = "";   // Override value
            }
            else if (currentEntry != null || sDefaultString.Length <= 0)
            {
                // modify column 0, need put changes
                if (currentEntry != null)
                {
                    // Save default value
                    if (dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn] == null)
                        currentEntry.m_sResourceDefaultValue = "";
                    else
                        currentEntry.m_sResourceDefaultValue = dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn].Value.ToString();

                    // Save exact match replacement
                    currentEntry.m_bExactMatchReplacement = true;

                    // Save custom value
                    if (dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.CustomStringColumn].Value == null)
                        currentEntry.m_sResourceCustomValue = "";
                    else
                        currentEntry.m_sResourceCustomValue = dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.CustomStringColumn].Value.ToString();

                    // Save exact match searching
                    currentEntry.m_bExactMatchSearching = false;

                    // Save comment
                    if (dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.CommentColumn].Value == null)
                        currentEntry.m_sResourceComment = "";
                    else
                        currentEntry.m_sResourceComment = dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.CommentColumn].Value.ToString();

                    // Modified another field
                    currentEntry.m_eStatus = CustomEntry.eStatus.Modified;
                }
            }

            // Reached after every path except the empty-default return, so any accepted or
            // rejected edit lets Apply be recomputed.
            m_bAppliedEntityCustomization = false;
            UpdateControlStatus();
        }

        /// <summary>
        /// Only edits of the custom or comment cell are checked. The edit is not cancelled; the
        /// user is warned and the current cell moves to the default column.
        /// </summary>
        private void dataGridView1_CellBeginEdit(Object sender, DataGridViewCellCancelEventArgs e)
        {
            if (e.ColumnIndex != (int)ColumnDef.DefaultStringColumn)
            {
                string sDefaultString;

                if (dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn].Value == null)
                    sDefaultString = null;
                else
                    sDefaultString = dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn].Value.ToString();

                if (sDefaultString == null || sDefaultString.Length <= 0)
                {
                    MessageBox.Show("This 'Default String' field can not be empty.");
                    dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn].Selected = true;
                    // Sends the user to the cell that has to be filled before the row can be
                    // taken.
                    dataGridView1.CurrentCell = dataGridView1.Rows[e.RowIndex].Cells[(int)ColumnDef.DefaultStringColumn];
                }
            }
        }

        /// <summary>
        /// Each inner array gives an entity name first, followed by its default strings. For
        /// example, {"Marketing", "Campaign", "Campaigns"} yields a Marketing entity with two
        /// entries. Every reload path calls this again after the integrator is reset.
        /// </summary>
        private void GenerateDefaultEntityEntries()
        {
            // The Icon Bars row lists the names of other entities, which is why that entity is
            // kept out of the duplicate checks and out of Apply.
            string[][] Entries = new string[][] {
										 new string[] {"Icon Bars", "Sales", "Marketing", "Service"},
										 new string[] {"Sales", "Sales", "Opportunity", "Opportunities"},
										 new string[] {"Marketing", "Campaign", "Campaigns" },
										 new string[] {"Service", "Service", "Customer Service", "Customer Service Case", "Customer Service Cases", "Case", "Cases" },
										 new string[] {"Address Book", "Address Book", "Company", "Companies", "Individual", "Individuals", "Contact", "Contacts"},
										 new string[] {"Activities", "Hotlist", "Hotlist Task", "Hotlist Tasks", "Calendar", "Appointment", "Appointments"},
										 new string[] {"Email", "Email"},
										 new string[] {"Personal", "Personal", "Journal", "Expenses" },
										 new string[] {"Company Library", "Company Library" },
										 new string[] {"My Work Day", "My Work Day" },
										 new string[] {"Order Desk", "Order Desk" }
                                   };

            int nItems;

            // Number of entities in the table. For this jagged array it is the outer length, 11.
            nItems = Entries.GetLength(0);

            for (int i = 0; i < nItems; i++)
            {
                // -1 marks an entity not tied to a stored customization.
                EntityEntry ee = new EntityEntry(-1);   // Default customization ID

                ee.SetName(Entries[i][0]);

                // One less than the row length, because element 0 is the entity name.
                int length = Entries[i].GetLength(0) - 1;

                for (int j = 0; j < length; j++)
                {
                    // Add default entity entry
                    CustomEntry c = new CustomEntry();
                    // Offset by one to skip the name. Only the default value is set on these
                    // entries.
                    c.m_sResourceDefaultValue = Entries[i][j + 1];
                    ee.AddStringEntry(c);
                }

                // Add to the entity list
                m_Integrator.m_oEntity.AddEntityEntry(ee);
            }
        }

        /// <summary>
        /// Load entities to the tree view
        /// </summary>
        private void LoadDataToTreeView(bool bCreateDefault)
        {
            // Clears the old nodes first so a reload does not append to them.
            treeView1.Nodes.Clear();

            // Create default string entries.
            if (bCreateDefault)
            {
                // False is passed by the import and open paths, which generate the defaults
                // themselves before loading data.
                GenerateDefaultEntityEntries();
            }

            SortedDictionary<string, EntityEntry> entities = m_Integrator.m_oEntity.GetEntities();

            SortedDictionary<string, EntityEntry>.Enumerator entityEnumerator;

            EntityEntry entityEntry;

            entityEnumerator = entities.GetEnumerator();

            entityEnumerator.MoveNext();
            entityEntry = entityEnumerator.Current.Value;

            while (entityEntry != null)
            {
                // Nodes follow the entity dictionary's sorted key order.
                TreeNode tn = treeView1.Nodes.Add(entityEntry.GetName());

                // treeView1_AfterSelect reads this Tag to fill the grid and compares it with the
                // grid Tag to skip reloads.
                tn.Tag = entityEntry.GetStringEntries();

                entityEnumerator.MoveNext();
                entityEntry = entityEnumerator.Current.Value;
            }

            if (treeView1.GetNodeCount(false) > 0)
            {
                // Selecting a node raises AfterSelect, which fills the grid unless the grid
                // already shows this dictionary.
                treeView1.SelectedNode = treeView1.Nodes[0];
            }
        }

        /// <summary>
        /// Reserves 42 pixels for the row header and splits the rest in a 1:1:2 ratio. Example: a
        /// width of 442 gives (442-42)/4 = 100, so the columns are 100, 100 and 200.
        /// </summary>
        private void OnSize(object sender, EventArgs e)
        {
            const int handleWidth = 42;
            int width = (dataGridView1.Width - handleWidth) / 4;
            dataGridView1.Columns[(int)ColumnDef.DefaultStringColumn].Width = width;
            dataGridView1.Columns[(int)ColumnDef.CustomStringColumn].Width = width;
            dataGridView1.Columns[(int)ColumnDef.CommentColumn].Width = width * 2;
        }

        private void menu_file_AdvancedCustomization_Click(object sender, EventArgs e)
        {
            // The detail dialog gets the integrator and the current deploy flag. The flag it
            // reports afterwards replaces the local one.
            CustomizationDetailDlg dlgDetails = new CustomizationDetailDlg(m_Integrator, m_bDeployReady);
            dlgDetails.ShowDialog();
            m_bDeployReady = dlgDetails.ReadyForDeploy();
            UpdateControlStatus();

            // Some reason people may close the file and change it. We have to update the title of the dialog.
            UpdateTitle();
        }

        private void button_Apply_Click(object sender, EventArgs e)
        {
            // Wait cursor for the loop below, restored before any message is shown.
            Cursor.Current = Cursors.WaitCursor;

            // Gathers entries from every entity except Icon Bars (compared case-sensitively here)
            // whose custom value differs from the last applied one.
            List<CustomEntry> Entries = new List<CustomEntry>();

            SortedDictionary<string, EntityEntry> entities = m_Integrator.m_oEntity.GetEntities();
            SortedDictionary<string, EntityEntry>.Enumerator entityEnumerator;
            EntityEntry entityEntry;

            entityEnumerator = entities.GetEnumerator();
            entityEnumerator.MoveNext();
            entityEntry = entityEnumerator.Current.Value;

            while (entityEntry != null)
            {
                if (entityEntry.GetName() != "Icon Bars")
                {
                    // Move all default entities to the list
                    SortedDictionary<string, CustomEntry> customEntries = entityEntry.GetStringEntries();
                    SortedDictionary<string, CustomEntry>.Enumerator customEnumerator;
                    CustomEntry c;

                    customEnumerator = customEntries.GetEnumerator();

                    customEnumerator.MoveNext();
                    c = customEnumerator.Current.Value;

                    while (c != null)
                    {
                        // Add only modified entry
                        if (c.m_sResourceCustomValue != c.m_sLastAppliedCustomValue)
                            Entries.Add(c);
                        customEnumerator.MoveNext();
                        c = customEnumerator.Current.Value;
                    }
                }

                entityEnumerator.MoveNext();
                entityEntry = entityEnumerator.Current.Value;
            }

            // Sort the string based on length. Longer should be translated first
            Entries.Sort(CompareEntriesByLength);

            bool bChanged = false;
            for (int i = 0; i < Entries.Count; i++)
            {
                CustomEntry c = Entries[i];

                // From
                string sFrom = c.m_sResourceDefaultValue;
                // Resources that were already applied contain the old custom text, so that text is
                // searched for instead of the default. Example: default "Company", applied
                // "Account", now "Client": "Account" is replaced with "Client".
                if (c.m_sLastAppliedCustomValue.Length > 0)
                    sFrom = c.m_sLastAppliedCustomValue;

                // To
                string sTo = c.m_sResourceCustomValue;
                // An empty custom value reverts the text to the default string.
                if (sTo.Length == 0)
                    sTo = c.m_sResourceDefaultValue;

                bool bExactMatchSearching = c.m_bExactMatchSearching;
                // FindAndReplace receives the negation of the entry's flag.
                bool bExactMatchReplacement = !c.m_bExactMatchReplacement;

                // Search all language and do replacement
                SortedDictionary<string, object> resourceEntries = m_Integrator.m_oEntity.GetDefaultResourceEntries();
                SortedDictionary<string, object>.Enumerator resourceEnumerator;
                ResourceEntry re;

                // Same end-of-dictionary pattern as elsewhere: the loop stops when Current.Value
                // is null.
                resourceEnumerator = resourceEntries.GetEnumerator();
                resourceEnumerator.MoveNext();
                re = (ResourceEntry)resourceEnumerator.Current.Value;

                while (re != null)
                {  // find & replace only if default contains sub string

                    string sReplacementOut = "";
                    // Only resources whose default text contains the entry's default are touched.
                    // String.Contains is ordinal and case-sensitive.
                    if (re.m_sResourceDefaultValue.Contains(c.m_sResourceDefaultValue))
                    {
                        // If the resource was already customized, the replacement runs on that
                        // custom text, so the results of several entries build on each other.
                        if (re.m_sResourceCustomValue.Length > 0)
                        {
                            sReplacementOut = m_Integrator.FindAndReplace(bExactMatchSearching, bExactMatchReplacement,
                                sFrom, sTo, re.m_sResourceCustomValue);
                        }
                        else if (c.m_sResourceCustomValue.Length > 0)
                        {
                            // An untouched resource is rewritten from its default only when the
                            // entry has a custom value, so reverting never touches an uncustomized
                            // resource.
                            sReplacementOut = m_Integrator.FindAndReplace(bExactMatchSearching, bExactMatchReplacement,
                                sFrom, sTo, re.m_sResourceDefaultValue);
                        }
                    }

                    // An empty result from FindAndReplace counts as no change, and the resource
                    // keeps its current value.
                    if (sReplacementOut.Length > 0)
                    {
                        re.m_sResourceCustomValue = sReplacementOut;
                        re.m_eStatus = CustomEntry.eStatus.Modified;
                        // Any rewritten resource makes Deploy available.
                        m_bDeployReady = true;
                        bChanged = true;
                    }
                    resourceEnumerator.MoveNext();
                    re = (ResourceEntry)resourceEnumerator.Current.Value;
                }

                // We need to mark this item its value is applied.
                c.m_sLastAppliedCustomValue = c.m_sResourceCustomValue;
            }

            // Marked applied, so UpdateControlStatus disables Apply until the next edit.
            m_bAppliedEntityCustomization = true;

            UpdateControlStatus();

            Cursor.Current = Cursors.Default;

            // Shown whenever nothing was rewritten, even when the deploy path calls this method.
            if (!bChanged)
            {
                MessageBox.Show(Properties.Resources.MSG_NO_ENTITY_APPLIED);
            }

            // Not called from the deploy operation
            if (sender != null)
            {
                // The completion message appears only for a real button click (non-null sender),
                // when the deploy flag is set and something changed.
                if (m_bDeployReady)
                {
                    if (bChanged)
                        MessageBox.Show(Properties.Resources.MSG_ENTITY_APPLIED, Properties.Resources.MSG_WARING_APPLYCOMPLETE_DLG_TITLE);
                }
            }
        }

        //
        // This function is called by the main method
        // when 
        // 1) Import and Apply process is done.
        //
        public void RefreshCurrentEntityDisplay()
        {
            // Clearing the grid Tag defeats the same-tag guard in treeView1_AfterSelect, so the
            // current node is reloaded.
            dataGridView1.Tag = null;
            // Refresh the screen.
            treeView1_AfterSelect(null, null);
        }

        /// <summary>
        /// Fills the grid from the selected node's dictionary. It skips the reload when the grid
        /// already shows that dictionary.
        /// </summary>
        private void treeView1_AfterSelect(object sender, TreeViewEventArgs e)
        {
            TreeNode tn = treeView1.SelectedNode;

            if (tn != null)
            {
                // If they are same, we do not have to update
                if (treeView1.SelectedNode.Tag == dataGridView1.Tag)
                    return;

                // Suppress cell edit handling while the rows are reloaded
                m_bResetting = true;

                // Old rows are removed while m_bResetting suppresses CellEndEdit.
                dataGridView1.Rows.Clear();

                if (treeView1.SelectedNode.Tag != null)
                {
                    // Stored on the grid below so that RowValidated can add new entries to it.
                    SortedDictionary<string, CustomEntry> customEntries = (SortedDictionary<string, CustomEntry>)treeView1.SelectedNode.Tag;

                    // Save the custom entries to the tag of the grid view
                    dataGridView1.Tag = customEntries;

                    SortedDictionary<string, CustomEntry>.Enumerator customEnumerator;

                    CustomEntry ce;

                    customEnumerator = customEntries.GetEnumerator();

                    customEnumerator.MoveNext();
                    ce = customEnumerator.Current.Value;

                    bool bIconBars = false;

                    // For Icon Bars (any letter case), no rows can be added and the default cells
                    // are read-only; only the custom and comment cells are editable.
                    if (string.Compare(tn.Text, "Icon Bars", true) == 0)
                    {
                        dataGridView1.AllowUserToAddRows = false;
                        bIconBars = true;
                    }
                    else
                    {
                        dataGridView1.AllowUserToAddRows = true;
                        bIconBars = false;
                    }

                    while (ce != null)
                    {
                        int index;
                        // Rows.Add appends an empty row and returns its index.
                        index = dataGridView1.Rows.Add();
                        dataGridView1.Rows[index].Cells[(int)ColumnDef.DefaultStringColumn].Value = ce.m_sResourceDefaultValue;
                        if (bIconBars)
                            dataGridView1.Rows[index].Cells[(int)ColumnDef.DefaultStringColumn].ReadOnly = true;

                        dataGridView1.Rows[index].Cells[(int)ColumnDef.CustomStringColumn].Value = ce.m_sResourceCustomValue;
                        dataGridView1.Rows[index].Cells[(int)ColumnDef.CommentColumn].Value = ce.m_sResourceComment;
                        // The Tag makes RowValidated skip this row and gives CellEndEdit the entry
                        // to write into.
                        dataGridView1.Rows[index].Tag = ce;

                        customEnumerator.MoveNext();
                        ce = customEnumerator.Current.Value;
                    }
                }

                // Try to restore
                if (dataGridView1.SortedColumn != null)
                {
                    // Rows were appended in dictionary order, so any column sort the user chose is
                    // applied again.
                    if (dataGridView1.SortOrder == SortOrder.Ascending)
                        dataGridView1.Sort(dataGridView1.SortedColumn, ListSortDirection.Ascending);
                    else
                        dataGridView1.Sort(dataGridView1.SortedColumn, ListSortDirection.Descending);
                }
            }

            // Also cleared when no node is selected, because that path never set it.
            m_bResetting = false;
        }

#endregion

        private void button_Cancel_Click(object sender, EventArgs e)
        {
            // Closes the form. The button's DialogResult is also Cancel.
            Close();
        }
       
        //
        // Export modified or customized entries to the customization v2.0 XML 
        private void menu_File_Export_Click(object sender, EventArgs e)
        {
            // Export writes whatever the dialog chose: every entry or only modified ones.
            ExportDlg dlg = new ExportDlg();
            if (DialogResult.OK == dlg.ShowDialog())
            {
                // An empty file name from the dialog exports nothing.
                string fileName = dlg.sFileName;
                if (fileName.Length > 0)
                {
                    m_Integrator.ExportAllModifiedOrCustomizedToXMLFile(fileName, dlg.m_bExportModifiedOnly);
                }
            }
        }
        //
        // Load names and custom values from v2.0 customzation XML to the table
        //
        private void menu_File_Import_Click(object sender, EventArgs e)
        {
            // Confirms before discarding work when logged in, when a file was imported, or when
            // there are unapplied or applied changes.
            if (m_Integrator.IsLogin() || m_Integrator.m_sImportedXMLFile != "" 
                || m_bDeployReady || m_bAppliedEntityCustomization)
            {
                if (DialogResult.No == MessageBox.Show(Properties.Resources.MSG_WARNING_IMPORT_LOST_CHANGES,
                    Properties.Resources.MSG_WARNING_IMPORT_DLG_TITLE,
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Warning))
                    return;
            }

            ImportDlg dlg = new ImportDlg();
            if (DialogResult.OK == dlg.ShowDialog())
            {
                string fileName = dlg.sFileName;
                if (fileName != null)
                {
                    if (fileName.Length > 0)
                    {
                        // Order matters: Reset clears everything, the defaults and resources are
                        // rebuilt, and only then does the file's data load over them.
                        m_Integrator.Reset();
                        GenerateDefaultEntityEntries();
                        LoadDefaultResources();

                        m_Integrator.LoadAllDataFromXMLFile(fileName, false, true);

                        // Remember XML import file name
                        m_Integrator.m_sImportedXMLFile = fileName;
                        // False avoids generating the default entities a second time.
                        LoadDataToTreeView(false);
                        // Imported data counts as ready to deploy without an Apply.
                        m_bDeployReady = true;
                        m_bAppliedEntityCustomization = false;
                    }
                }
            }

            UpdateControlStatus();
            UpdateTitle();
        }

        //
        // This helps to compare two objects to sort by
        // the length of string object
        //
        private static int CompareEntriesByLength(object x, object y)
        {
            // Comparison for List.Sort: -1 when x's default is longer, so longer defaults sort
            // first. Example: lengths 21 and 16 give -1. A null on either side returns 0.
            int order = 0;

            CustomEntry xx = (CustomEntry)x;
            CustomEntry yy = (CustomEntry)y;

            if (xx != null && yy != null)
            {
                if (xx.m_sResourceDefaultValue.Length > yy.m_sResourceDefaultValue.Length)
                {
                    order = -1;
                }
                else if (xx.m_sResourceDefaultValue.Length == yy.m_sResourceDefaultValue.Length)
                {
                    order = 0;
                }
                else
                {
                    order = 1;
                }
            }

            return order;
        }

        //
        // This menu item will reload default entity from
        // database and do resource load
        //
        private void menu_File_Reset_Click(object sender, EventArgs e)
        {
            // Only OK proceeds. The integrator gets this form for its own handling.
            if (DialogResult.OK == MessageBox.Show(Properties.Resources.MSG_WARNING_RESET_CONFIRM,
                                                   Properties.Resources.MSG_WARING_RESET_DLG_CAPTION,
                                                   MessageBoxButtons.OKCancel,
                                                   MessageBoxIcon.Warning))
            {
                m_Integrator.ResetCustomizationToDefault(this);
            }
        }

        private void menu_File_OpenAB_Click(object sender, EventArgs e)
        {
            // Same discard check as the XML import, but with the open-database warning text.
            if (m_Integrator.IsLogin() || m_Integrator.m_sImportedXMLFile != "" 
                || m_bDeployReady || m_bAppliedEntityCustomization)
            {
                if (DialogResult.No == MessageBox.Show(Properties.Resources.MSG_WARNING_OPEN_DATABASE_LOST_CHANGES,
                    "", MessageBoxButtons.YesNo, MessageBoxIcon.Warning))
                    return;
            }

            // The dialog uses the shared integrator to log in. The reload below runs only if it
            // returns OK and a login exists.
            OpenABDlg dlg = new OpenABDlg(m_Integrator);

            // Reload data of Databse, it could be fail the login on the operation
            if (DialogResult.OK == dlg.ShowDialog() && m_Integrator.IsLogin())
            {
                // Clears the previous data and import name before loading from the database.
                m_Integrator.Reset();
                m_Integrator.m_sImportedXMLFile = "";

                // Freshly loaded database data starts with nothing to apply or deploy.
                m_bDeployReady = false;
                m_bAppliedEntityCustomization = false;

                GenerateDefaultEntityEntries();
                LoadDefaultResources();

                // Stays -1 when the database lists no customization.
                int cuid = -1;
                AddressBookMaster oMaster = new AddressBookMaster();

                // Enable Unicode mode by forcing it.
                if(m_Integrator.IsLogin())
                {
                    // Unicode mode is forced on before reading.
                    oMaster.ForceUnicodeMode();
                    CustomizationList cuList = oMaster.ReadCustomizationList(m_Integrator.GetLoginString());

                    if (cuList.Count > 0)
                    {
                        // Only the first customization in the list is used.
                        Customization cu = cuList[0];
                        if (cu != null)
                        {
                            cuid = cu.CustomizationId;
                        }
                    }

                    // Set before the export so the ID is in place even if the export throws.
                    m_Integrator.m_oEntity.SetCustomizationID(cuid);

                    try
                    {
                        // An empty XML string skips the load and leaves only the defaults.
                        string sXMLString = oMaster.ExportToXMLFromDb(cuid, m_Integrator.GetLoginString());
                        if (sXMLString.Length > 0)
                        {
                            XmlDocument xmldoc = new XmlDocument();
                            xmldoc.LoadXml(sXMLString);

                            MemoryStream ms = new MemoryStream();
                            // The parsed document is written to a memory stream, because the
                            // integrator loads from a stream.
                            xmldoc.Save(ms);

                            m_Integrator.LoadAllDataFromXMLStream(ms, true, false);
                            // The ID is set again after the load.
                            m_Integrator.m_oEntity.SetCustomizationID(cuid);
                        }
                    }
                    catch (Exception)
                    {
                        // Some users do not have permission for customization
                    }
                }

                // False keeps the defaults generated above from being added twice.
                LoadDataToTreeView(false);

                // Set the current selection to the dataGridView tag so that it allows to overwrite
                dataGridView1.Tag = null;

                 // Refresh the screen.
                treeView1_AfterSelect(null, null);
            }

            // The title and control states are refreshed whether the open succeeded or not.
            UpdateTitle();
            UpdateControlStatus();
        }

        /// <summary>
        /// Called after every state change to recompute menu and button enabling.
        /// </summary>
        private void UpdateControlStatus()
        {
            // Closing and resetting the database need a login.
            if (m_Integrator.IsLogin() == false)
            {
                menu_File_CloseAb.Enabled = false;
                menu_File_Reset.Enabled = false;
            }
            else
            {
                menu_File_CloseAb.Enabled = true;
                menu_File_Reset.Enabled = true;
            }

            // Check modified or added the last column only. We can manage them instead of calling the event
            // such as CommentChanged or LastRowInfoAdded;
            bool bModifiedOrAdded = false;

            SortedDictionary<string, EntityEntry> entities = m_Integrator.m_oEntity.GetEntities();

            SortedDictionary<string, EntityEntry>.Enumerator entityEnumerator;

            EntityEntry entityEntry;

            entityEnumerator = entities.GetEnumerator();

            entityEnumerator.MoveNext();
            entityEntry = entityEnumerator.Current.Value;

            while (entityEntry != null)
            {
                SortedDictionary<string, CustomEntry> customEntries = entityEntry.GetStringEntries();

                SortedDictionary<string, CustomEntry>.Enumerator customEnumerator;

                CustomEntry ce;

                customEnumerator = customEntries.GetEnumerator();

                customEnumerator.MoveNext();
                ce = customEnumerator.Current.Value;

                while (ce != null)
                {
                    // Any entry whose custom value differs from its last applied value counts as
                    // pending, including entries in Icon Bars.
                    if (ce.m_sResourceCustomValue != ce.m_sLastAppliedCustomValue)
                    {
                        bModifiedOrAdded = true;
                        break;
                    }
                    customEnumerator.MoveNext();
                    ce = customEnumerator.Current.Value;
                }

                if (bModifiedOrAdded)
                    break;

                entityEnumerator.MoveNext();
                entityEntry = entityEnumerator.Current.Value;
            }

            // We applied the changes at least once, we activate the Deploy button.
            if (bModifiedOrAdded && !m_bAppliedEntityCustomization)
            {
                // Pending edits also set the deploy flag, so Deploy is enabled together with
                // Apply.
                buttonApply.Enabled = true;
                m_bDeployReady = true;
            }
            else
            {
                // With no pending edits, or after Apply, the Apply button is off.
                buttonApply.Enabled = false;
            }

            // The button reflects the flag, including the change made just above.
            if (m_bDeployReady == true)
            {
                buttonDeploy.Enabled = true;
            }
            else
            {
                buttonDeploy.Enabled = false;
            }
        }

        private void buttonDeploy_Click(object sender, EventArgs e)
        {
            // Defaults to No, so when edits are already applied, no question is asked and Apply is
            // skipped.
            DialogResult applyFirst = DialogResult.No;


            // Need apply is first. If application is yet to apply, the previous state will be wrong.
            if (m_bAppliedEntityCustomization == false)
            {
                // Yes applies first, No deploys without applying, and Cancel aborts.
                applyFirst = MessageBox.Show(Properties.Resources.MSG_CONFIRM_APPLY, "", MessageBoxButtons.YesNoCancel);
            }

            if (applyFirst != DialogResult.Cancel)
            {
                // The options dialog supplies the target file, the save-to-database choice, the
                // modified-only choice and the overwrite choice.
                ApplyOptionsDlg dlg = new ApplyOptionsDlg(m_Integrator);

                // The null sender suppresses Apply's completion message, but its no-change message
                // can still appear.
                if (applyFirst == DialogResult.Yes)
                {
                    // YES for apply and save
                    button_Apply_Click(null, null);

                    // The dialog title reflects whether an apply happened first.
                    dlg.Text = Properties.Resources.DLG_TITLE_APPLY_SAVE_CUSTOMIZATION;
                }
                else
                {
                    // NO for no apply-save
                    dlg.Text = Properties.Resources.DLG_TITLE_SAVE_CUSTOMIZATION;
                }

                // Nothing is deployed unless the options dialog returns OK.
                if (DialogResult.OK == dlg.ShowDialog())
                {
                    Cursor.Current = Cursors.WaitCursor;
                    // The integrator sees this form as its parent only while deploying.
                    m_Integrator.m_parentForm = this;
                    m_Integrator.DeployCustomization(this, dlg.GetXMLFileNamePath(), dlg.m_bSaveToAB,
                                                     dlg.m_bExportModifiedOnly, dlg.m_bOverwriteOption);
                    m_Integrator.m_parentForm = null;
                    // After a deploy, nothing is left to deploy until the next change.
                    m_bDeployReady = false;
                    Cursor.Current = Cursors.Default;
                }
            }

            UpdateControlStatus();
            UpdateTitle();
        }

        private void menu_File_CloseAb_Click(object sender, EventArgs e)
        {
            Cursor.Current = Cursors.WaitCursor;
            // Logs off and clears the data, then rebuilds the same default state as at startup.
            m_Integrator.Logoff();
            m_Integrator.Reset();
            LoadDefaultResources();
            // True regenerates the built-in entities because Reset removed them.
            LoadDataToTreeView(true);

            // Set directly here, since there is no longer a login.
            menu_File_CloseAb.Enabled = false;
            menu_File_Reset.Enabled = false;

            UpdateTitle();

            Cursor.Current = Cursors.Default;
        }

        /// <summary>
        /// Attached to Load but does nothing. Setup happens in the constructor.
        /// </summary>
        private void EntitiesDlg_Load(object sender, EventArgs e)
        {
        }

        private void menu_File_Exit_Click(object sender, EventArgs e)
        {
            Close();
        }

        private void menu_Help_Click(object sender, EventArgs e)
        {
            // Opens the help file's table of contents.
            Help.ShowHelp(this, "Customization_CS.chm", HelpNavigator.TableOfContents);
        }

        //
        // Load XLS file
        //
        private void toolStripMenuItem1_Click(object sender, EventArgs e)
        {
            // Same discard check as the XML import.
            if (m_Integrator.IsLogin() || m_Integrator.m_sImportedXMLFile != ""
                || m_bDeployReady || m_bAppliedEntityCustomization)
            {
                if (DialogResult.No == MessageBox.Show(Properties.Resources.MSG_WARNING_IMPORT_LOST_CHANGES, "",
                                                       MessageBoxButtons.YesNo, MessageBoxIcon.Warning))
                    return;
            }

            // This dialog instance is restricted to .xls files.
            ImportDlg dlg = new ImportDlg("EXCEL files (*.xls)|*.xls");
            if (DialogResult.OK == dlg.ShowDialog())
            {
                string fileName = dlg.sFileName;
                if (fileName != null)
                {
                    if (fileName.Length > 0)
                    {
                        // Same rebuild order as the XML import: reset, defaults, resources, then
                        // the spreadsheet data.
                        m_Integrator.Reset();
                        GenerateDefaultEntityEntries();
                        LoadDefaultResources();

                        // Loads from the spreadsheet instead of XML. The file name is still stored
                        // as the imported file.
                        m_Integrator.LoadAllDataFromEXCELFile(fileName);

                        // Remember XML import file name
                        m_Integrator.m_sImportedXMLFile = fileName;
                        LoadDataToTreeView(false);
                        // As with the XML import, the loaded data is ready to deploy without an
                        // Apply.
                        m_bDeployReady = true;
                        m_bAppliedEntityCustomization = false;
                    }
                }
            }

            UpdateControlStatus();
            UpdateTitle();
        }

		protected override void Dispose(bool disposing)
		{
			// Disposes the designer container when disposing is true.
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

        #region Windows Form Designer generated code

        /// <summary>
        /// Container that Dispose releases, created in InitializeComponent.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.MenuStrip menuStrip1;
        private System.Windows.Forms.ToolStripMenuItem menu_File;
        private System.Windows.Forms.ToolStripMenuItem menu_file_AdvancedCustomization;
        private System.Windows.Forms.ToolStripMenuItem menu_File_OpenAB;
        private System.Windows.Forms.ToolStripMenuItem menu_File_CloseAb;
        private System.Windows.Forms.ToolStripMenuItem menu_File_Import;
        private System.Windows.Forms.ToolStripMenuItem menu_File_Export;
        private System.Windows.Forms.ToolStripMenuItem menu_File_Reset;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator3;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator4;
        private System.Windows.Forms.ToolStripMenuItem menu_File_Exit;
        private System.Windows.Forms.GroupBox groupBox_EntityCustomization;
        private System.Windows.Forms.GroupBox groupBox1;
        /// <summary>
        /// Grid whose Tag holds the shown entity's dictionary and whose row Tags hold the
        /// CustomEntry objects.
        /// </summary>
        private System.Windows.Forms.DataGridView dataGridView1;
        /// <summary>
        /// Tree whose node Tags hold each entity's string entries.
        /// </summary>
        private System.Windows.Forms.TreeView treeView1;
        /// <summary>
        /// Enabled by UpdateControlStatus only while there are unapplied edits.
        /// </summary>
        private System.Windows.Forms.Button buttonApply;
        private System.Windows.Forms.Button button_Cancel;
        private System.Windows.Forms.BindingSource accountBindingSource;
        /// <summary>
        /// Enabled while m_bDeployReady is true.
        /// </summary>
        private System.Windows.Forms.Button buttonDeploy;
        private System.Windows.Forms.ToolStripMenuItem menu_Help;
        /// <summary>
        /// Excel import item. The constructor removes it from the File menu unless the registry
        /// value allows it.
        /// </summary>
        private System.Windows.Forms.ToolStripMenuItem toolStripMenuItem1;
        /// <summary>
        /// The first column, indexed by ColumnDef.DefaultStringColumn.
        /// </summary>
        private System.Windows.Forms.DataGridViewTextBoxColumn Default;
        private System.Windows.Forms.DataGridViewTextBoxColumn CustomString;
        private System.Windows.Forms.DataGridViewTextBoxColumn Comments;

        /// <summary>
        /// Builds the controls. The order of columns added to the grid defines the ColumnDef
        /// indexes, and KeyPreview is turned on here for EntitiesDlg_KeyDown.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(EntitiesDlg));
            this.menuStrip1 = new System.Windows.Forms.MenuStrip();
            this.menu_File = new System.Windows.Forms.ToolStripMenuItem();
            this.menu_file_AdvancedCustomization = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.menu_File_OpenAB = new System.Windows.Forms.ToolStripMenuItem();
            this.menu_File_CloseAb = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.menu_File_Import = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.menu_File_Export = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator3 = new System.Windows.Forms.ToolStripSeparator();
            this.menu_File_Reset = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator4 = new System.Windows.Forms.ToolStripSeparator();
            this.menu_File_Exit = new System.Windows.Forms.ToolStripMenuItem();
            this.menu_Help = new System.Windows.Forms.ToolStripMenuItem();
            this.groupBox_EntityCustomization = new System.Windows.Forms.GroupBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.dataGridView1 = new System.Windows.Forms.DataGridView();
            this.treeView1 = new System.Windows.Forms.TreeView();
            this.buttonApply = new System.Windows.Forms.Button();
            this.button_Cancel = new System.Windows.Forms.Button();
            this.buttonDeploy = new System.Windows.Forms.Button();
            this.accountBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.Default = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.CustomString = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Comments = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.menuStrip1.SuspendLayout();
            this.groupBox_EntityCustomization.SuspendLayout();
            this.groupBox1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.accountBindingSource)).BeginInit();
            this.SuspendLayout();
            // 
            // menuStrip1
            // 
            this.menuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menu_File,
            this.menu_Help});
            resources.ApplyResources(this.menuStrip1, "menuStrip1");
            this.menuStrip1.Name = "menuStrip1";
            // 
            // menu_File
            // 
            this.menu_File.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menu_file_AdvancedCustomization,
            this.toolStripSeparator1,
            this.menu_File_OpenAB,
            this.menu_File_CloseAb,
            this.toolStripSeparator2,
            this.menu_File_Import,
            this.toolStripMenuItem1,
            this.menu_File_Export,
            this.toolStripSeparator3,
            this.menu_File_Reset,
            this.toolStripSeparator4,
            this.menu_File_Exit});
            this.menu_File.Name = "menu_File";
            resources.ApplyResources(this.menu_File, "menu_File");
            // 
            // menu_file_AdvancedCustomization
            // 
            this.menu_file_AdvancedCustomization.Name = "menu_file_AdvancedCustomization";
            resources.ApplyResources(this.menu_file_AdvancedCustomization, "menu_file_AdvancedCustomization");
            this.menu_file_AdvancedCustomization.Click += new System.EventHandler(this.menu_file_AdvancedCustomization_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            resources.ApplyResources(this.toolStripSeparator1, "toolStripSeparator1");
            // 
            // menu_File_OpenAB
            // 
            this.menu_File_OpenAB.Name = "menu_File_OpenAB";
            resources.ApplyResources(this.menu_File_OpenAB, "menu_File_OpenAB");
            this.menu_File_OpenAB.Click += new System.EventHandler(this.menu_File_OpenAB_Click);
            // 
            // menu_File_CloseAb
            // 
            this.menu_File_CloseAb.Name = "menu_File_CloseAb";
            resources.ApplyResources(this.menu_File_CloseAb, "menu_File_CloseAb");
            this.menu_File_CloseAb.Click += new System.EventHandler(this.menu_File_CloseAb_Click);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            resources.ApplyResources(this.toolStripSeparator2, "toolStripSeparator2");
            // 
            // menu_File_Import
            // 
            this.menu_File_Import.Name = "menu_File_Import";
            resources.ApplyResources(this.menu_File_Import, "menu_File_Import");
            this.menu_File_Import.Click += new System.EventHandler(this.menu_File_Import_Click);
            // 
            // toolStripMenuItem1
            // 
            this.toolStripMenuItem1.Name = "toolStripMenuItem1";
            resources.ApplyResources(this.toolStripMenuItem1, "toolStripMenuItem1");
            this.toolStripMenuItem1.Click += new System.EventHandler(this.toolStripMenuItem1_Click);
            // 
            // menu_File_Export
            // 
            this.menu_File_Export.Name = "menu_File_Export";
            resources.ApplyResources(this.menu_File_Export, "menu_File_Export");
            this.menu_File_Export.Click += new System.EventHandler(this.menu_File_Export_Click);
            // 
            // toolStripSeparator3
            // 
            this.toolStripSeparator3.Name = "toolStripSeparator3";
            resources.ApplyResources(this.toolStripSeparator3, "toolStripSeparator3");
            // 
            // menu_File_Reset
            // 
            this.menu_File_Reset.Name = "menu_File_Reset";
            resources.ApplyResources(this.menu_File_Reset, "menu_File_Reset");
            this.menu_File_Reset.Click += new System.EventHandler(this.menu_File_Reset_Click);
            // 
            // toolStripSeparator4
            // 
            this.toolStripSeparator4.Name = "toolStripSeparator4";
            resources.ApplyResources(this.toolStripSeparator4, "toolStripSeparator4");
            // 
            // menu_File_Exit
            // 
            this.menu_File_Exit.Name = "menu_File_Exit";
            resources.ApplyResources(this.menu_File_Exit, "menu_File_Exit");
            this.menu_File_Exit.Click += new System.EventHandler(this.menu_File_Exit_Click);
            // 
            // menu_Help
            // 
            this.menu_Help.Name = "menu_Help";
            resources.ApplyResources(this.menu_Help, "menu_Help");
            this.menu_Help.Click += new System.EventHandler(this.menu_Help_Click);
            // 
            // groupBox_EntityCustomization
            // 
            this.groupBox_EntityCustomization.Controls.Add(this.groupBox1);
            this.groupBox_EntityCustomization.Controls.Add(this.treeView1);
            resources.ApplyResources(this.groupBox_EntityCustomization, "groupBox_EntityCustomization");
            this.groupBox_EntityCustomization.Name = "groupBox_EntityCustomization";
            this.groupBox_EntityCustomization.TabStop = false;
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.dataGridView1);
            resources.ApplyResources(this.groupBox1, "groupBox1");
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.TabStop = false;
            // 
            // dataGridView1
            // 
            this.dataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dataGridView1.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.Default,
            this.CustomString,
            this.Comments});
            resources.ApplyResources(this.dataGridView1, "dataGridView1");
            this.dataGridView1.Name = "dataGridView1";
            // 
            // treeView1
            // 
            this.treeView1.HideSelection = false;
            resources.ApplyResources(this.treeView1, "treeView1");
            this.treeView1.Name = "treeView1";
            this.treeView1.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.treeView1_AfterSelect);
            // 
            // buttonApply
            // 
            resources.ApplyResources(this.buttonApply, "buttonApply");
            this.buttonApply.Name = "buttonApply";
            this.buttonApply.UseVisualStyleBackColor = true;
            this.buttonApply.Click += new System.EventHandler(this.button_Apply_Click);
            // 
            // button_Cancel
            // 
            this.button_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            resources.ApplyResources(this.button_Cancel, "button_Cancel");
            this.button_Cancel.Name = "button_Cancel";
            this.button_Cancel.UseVisualStyleBackColor = true;
            this.button_Cancel.Click += new System.EventHandler(this.button_Cancel_Click);
            // 
            // buttonDeploy
            // 
            resources.ApplyResources(this.buttonDeploy, "buttonDeploy");
            this.buttonDeploy.Name = "buttonDeploy";
            this.buttonDeploy.UseVisualStyleBackColor = true;
            this.buttonDeploy.Click += new System.EventHandler(this.buttonDeploy_Click);
            // 
            // accountBindingSource
            // 
            this.accountBindingSource.DataSource = typeof(MaAccessLib.Account);
            // 
            // Default
            // 
            resources.ApplyResources(this.Default, "Default");
            this.Default.Name = "Default";
            // 
            // CustomString
            // 
            resources.ApplyResources(this.CustomString, "CustomString");
            this.CustomString.Name = "CustomString";
            // 
            // Comments
            // 
            resources.ApplyResources(this.Comments, "Comments");
            this.Comments.Name = "Comments";
            // 
            // EntitiesDlg
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.buttonDeploy);
            this.Controls.Add(this.button_Cancel);
            this.Controls.Add(this.buttonApply);
            this.Controls.Add(this.groupBox_EntityCustomization);
            this.Controls.Add(this.menuStrip1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.HelpButton = true;
            this.KeyPreview = true;
            this.MainMenuStrip = this.menuStrip1;
            this.MaximizeBox = false;
            this.Name = "EntitiesDlg";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.Load += new System.EventHandler(this.EntitiesDlg_Load);
            this.menuStrip1.ResumeLayout(false);
            this.menuStrip1.PerformLayout();
            this.groupBox_EntityCustomization.ResumeLayout(false);
            this.groupBox1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.accountBindingSource)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
	}
}
