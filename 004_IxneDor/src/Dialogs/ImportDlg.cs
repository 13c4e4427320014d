/*
 * Collects the path of an existing file in a modal form: Browse fills the text box from an
 * open-file picker that uses the given filter, and OK checks that the trimmed path exists before
 * storing it and closing.
 */
using System;
using System.IO;
using System.Windows.Forms;

namespace IxneDor.Dialogs
{
    /// <summary>
    /// Picks an existing file to import; the chosen path is left in sFileName.
    /// </summary>
    public partial class ImportDlg : Form
    {
        public string sFileName;

        private string m_sFilter;

        /// <summary>
        /// Defaults the picker to XML files; callers can pass another filter in the same
        /// pipe-separated format.
        /// </summary>
        public ImportDlg()
            : this("XML files (*.xml)|*.xml")
        {
        }

        public ImportDlg(string filter)
        {
            InitializeComponent();
            m_sFilter = filter;
            sFileName = "";
        }

        private void buttonBrowse_Click(object sender, EventArgs e)
        {
            using (OpenFileDialog dlg = new OpenFileDialog())
            {
                dlg.Filter = m_sFilter;
                dlg.CheckFileExists = true;
                if (DialogResult.OK == dlg.ShowDialog(this))
                    textBoxFileName.Text = dlg.FileName;
            }
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            string sFile = textBoxFileName.Text.Trim();
            // File.Exists is false for an empty path, so this one check also rejects a blank box.
            if (!File.Exists(sFile))
            {
                MessageBox.Show(this, string.Format(Properties.Resources.MSG_ERROR_FILE_NOT_FOUND, sFile), Text);
                return;
            }
            sFileName = sFile;
            DialogResult = DialogResult.OK;
        }
    }
}
