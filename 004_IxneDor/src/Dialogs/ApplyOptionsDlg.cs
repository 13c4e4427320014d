/*
 * Collects how a customization is saved. The constructor enables the address book option only when
 * the integrator reports a login and preselects XML otherwise; the OK handler validates the choice
 * before copying it into the public fields. Callers should read those fields and
 * GetXMLFileNamePath after an OK result; otherwise the bools stay false and the path stays "".
 */
using System;
using System.Windows.Forms;

namespace IxneDor.Dialogs
{
    /// <summary>
    /// Deploy options: save to the open address book (only when logged in) and/or to an XML file,
    /// modified entries only, overwrite.
    /// </summary>
    public partial class ApplyOptionsDlg : Form
    {
        public bool m_bSaveToAB;
        public bool m_bExportModifiedOnly;
        public bool m_bOverwriteOption;

        private string m_sXMLFileNamePath;

        public ApplyOptionsDlg(Integrator integrator)
        {
            InitializeComponent();
            m_sXMLFileNamePath = "";

            bool bLogin = integrator.IsLogin();
            checkBoxSaveToAB.Enabled = bLogin;
            checkBoxSaveToAB.Checked = bLogin;
            checkBoxSaveToXML.Checked = !bLogin;
            // Needed when logged in: checkBoxSaveToXML stays unchecked, so no CheckedChanged fires
            // to disable the file controls.
            UpdateFileControls();
        }

        /// <summary>
        /// The XML file to save to, or "" when no file is to be written.
        /// </summary>
        public string GetXMLFileNamePath()
        {
            return m_sXMLFileNamePath;
        }

        private void UpdateFileControls()
        {
            textBoxFileName.Enabled = checkBoxSaveToXML.Checked;
            buttonBrowse.Enabled = checkBoxSaveToXML.Checked;
        }

        private void checkBoxSaveToXML_CheckedChanged(object sender, EventArgs e)
        {
            UpdateFileControls();
        }

        private void buttonBrowse_Click(object sender, EventArgs e)
        {
            using (SaveFileDialog dlg = new SaveFileDialog())
            {
                dlg.Filter = "XML files (*.xml)|*.xml";
                if (DialogResult.OK == dlg.ShowDialog(this))
                    textBoxFileName.Text = dlg.FileName;
            }
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            string sFile = checkBoxSaveToXML.Checked ? textBoxFileName.Text.Trim() : "";
            // A blank or whitespace-only name keeps the dialog open, because DialogResult is left
            // unset.
            if (checkBoxSaveToXML.Checked && sFile.Length == 0)
            {
                MessageBox.Show(this, Properties.Resources.MSG_ERROR_NO_XML_FILE_NAME, Text);
                return;
            }
            if (!checkBoxSaveToXML.Checked && !checkBoxSaveToAB.Checked)
            {
                MessageBox.Show(this, Properties.Resources.MSG_ERROR_NO_SAVE_TARGET, Text);
                return;
            }
            m_sXMLFileNamePath = sFile;
            // The Enabled test keeps this false whenever there is no login.
            m_bSaveToAB = checkBoxSaveToAB.Enabled && checkBoxSaveToAB.Checked;
            m_bExportModifiedOnly = checkBoxModifiedOnly.Checked;
            m_bOverwriteOption = checkBoxOverwrite.Checked;
            // Setting DialogResult closes the modal dialog with OK.
            DialogResult = DialogResult.OK;
        }
    }
}
