/*
 * Collects an export target in a modal form: Browse fills the text box from a save-file picker,
 * and OK checks the trimmed text before copying it and the radio choice into the public fields.
 */
using System;
using System.Windows.Forms;

namespace IxneDor.Dialogs
{
    /// <summary>
    /// Picks the XML file to export to and whether only modified entries or all customized ones
    /// are written: sFileName, m_bExportModifiedOnly.
    /// </summary>
    public partial class ExportDlg : Form
    {
        public string sFileName;
        public bool m_bExportModifiedOnly;

        public ExportDlg()
        {
            InitializeComponent();
            sFileName = "";
            m_bExportModifiedOnly = false;
        }

        private void buttonBrowse_Click(object sender, EventArgs e)
        {
            using (SaveFileDialog dlg = new SaveFileDialog())
            {
                dlg.Filter = "XML files (*.xml)|*.xml";
                // A cancelled picker leaves whatever path was already typed in the box.
                if (DialogResult.OK == dlg.ShowDialog(this))
                    textBoxFileName.Text = dlg.FileName;
            }
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            string sFile = textBoxFileName.Text.Trim();
            // Text of only spaces trims to empty and is rejected, so the dialog stays open.
            if (sFile.Length == 0)
            {
                MessageBox.Show(this, Properties.Resources.MSG_ERROR_NO_EXPORT_FILE_NAME, Text);
                return;
            }
            sFileName = sFile;
            m_bExportModifiedOnly = radioButtonModifiedOnly.Checked;
            // Setting DialogResult closes the form; Cancel never reaches this handler, so callers
            // should read the fields only after OK.
            DialogResult = DialogResult.OK;
        }
    }
}
