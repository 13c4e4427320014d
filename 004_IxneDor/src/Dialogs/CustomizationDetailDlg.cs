using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace IxneDor.Dialogs
{
    /// <summary>
    /// Advanced customization: the Integrator's resource strings by module type and by category,
    /// or those a search finds; the custom value and comment of each can be edited. An edited
    /// resource is marked Modified and makes the customization ready for deploy.
    /// </summary>
    public partial class CustomizationDetailDlg : Form
    {
        private const int ColumnCustom = 4;
        private const int ColumnComment = 5;

        private Integrator m_Integrator;
        private bool m_bDeployReady;

        public CustomizationDetailDlg(Integrator integrator, bool deployReady)
        {
            InitializeComponent();
            m_Integrator = integrator;
            m_bDeployReady = deployReady;

            AddGroup("Module Types", m_Integrator.m_oEntity.GetResourceTypes());
            AddGroup("Categories", m_Integrator.m_oEntity.GetResourceCategories());
            treeViewResources.ExpandAll();
        }

        /// <summary>
        /// True when the customization has changes to deploy: it was ready when the dialog opened
        /// or a resource was edited here.
        /// </summary>
        public bool ReadyForDeploy()
        {
            return m_bDeployReady;
        }

        private void AddGroup(string sName, SortedDictionary<string, object> groups)
        {
            TreeNode root = treeViewResources.Nodes.Add(sName);
            foreach (KeyValuePair<string, object> group in groups)
            {
                TreeNode node = root.Nodes.Add(group.Key.Length > 0 ? group.Key : "(none)");
                node.Tag = group.Value;
            }
        }

        private void ShowEntries(SortedDictionary<string, object> entries)
        {
            dataGridViewResources.Rows.Clear();
            if (entries == null)
                return;
            foreach (object o in entries.Values)
            {
                CustomEntry entry = (CustomEntry)o;
                int index = dataGridViewResources.Rows.Add(entry.m_sResourceID, entry.m_sModuleName,
                    entry.m_sResourceCategory, entry.m_sResourceDefaultValue,
                    entry.m_sResourceCustomValue, entry.m_sResourceComment);
                dataGridViewResources.Rows[index].Tag = entry;
            }
        }

        private void treeViewResources_AfterSelect(object sender, TreeViewEventArgs e)
        {
            ShowEntries(e.Node.Tag as SortedDictionary<string, object>);
        }

        /// <summary>
        /// Collects into the Entity's search list every resource whose default or custom value
        /// holds the text, ignoring case, and shows them.
        /// </summary>
        private void buttonSearch_Click(object sender, EventArgs e)
        {
            string sText = textBoxSearch.Text;
            SortedDictionary<string, object> found = m_Integrator.m_oEntity.GetSearchResultStrings();
            found.Clear();
            foreach (KeyValuePair<string, object> pair in m_Integrator.m_oEntity.GetDefaultResourceEntries())
            {
                CustomEntry entry = (CustomEntry)pair.Value;
                if (Contains(entry.m_sResourceDefaultValue, sText) || Contains(entry.m_sResourceCustomValue, sText))
                    found.Add(pair.Key, entry);
            }
            treeViewResources.SelectedNode = null;
            ShowEntries(found);
            labelFound.Text = string.Format("{0} found", found.Count);
        }

        private static bool Contains(string sValue, string sText)
        {
            return sValue != null && sValue.IndexOf(sText, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        private void dataGridViewResources_CellEndEdit(object sender, DataGridViewCellEventArgs e)
        {
            DataGridViewRow row = dataGridViewResources.Rows[e.RowIndex];
            CustomEntry entry = (CustomEntry)row.Tag;
            if (entry == null)
                return;

            object oValue = row.Cells[e.ColumnIndex].Value;
            string sValue = oValue == null ? "" : oValue.ToString();
            if (e.ColumnIndex == ColumnCustom && sValue != (entry.m_sResourceCustomValue ?? ""))
                entry.m_sResourceCustomValue = sValue;
            else if (e.ColumnIndex == ColumnComment && sValue != (entry.m_sResourceComment ?? ""))
                entry.m_sResourceComment = sValue;
            else
                return;

            entry.m_eStatus = CustomEntry.eStatus.Modified;
            m_bDeployReady = true;
        }
    }
}
