using System;
using System.Windows.Forms;
using MaConfigLib;

namespace IxneDor.Dialogs
{
    /// <summary>
    /// Lists the CRM's address books (the configuration's workspaces, by their user-friendly
    /// names), takes a user id and password and logs in through the Integrator. The dialog closes
    /// with OK only after a successful login.
    /// </summary>
    public partial class OpenABDlg : Form
    {
        private Integrator m_Integrator;

        public OpenABDlg(Integrator integrator)
        {
            InitializeComponent();
            m_Integrator = integrator;

            MaConfig config = new MaConfig();
            foreach (string sWorkspace in config.ReadWorkspaces())
            {
                string sName = config.ReadValue(sWorkspace, "DB_USERFRIENDLY_NAME");
                listBoxAddressBooks.Items.Add(sName.Length > 0 ? sName : sWorkspace);
            }
            if (listBoxAddressBooks.Items.Count > 0)
                listBoxAddressBooks.SelectedIndex = 0;
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            if (listBoxAddressBooks.SelectedItem == null)
            {
                MessageBox.Show(this, Properties.Resources.MSG_ERROR_NO_ADDRESS_BOOK, Text);
                return;
            }
            if (!m_Integrator.Login(listBoxAddressBooks.SelectedItem.ToString(), textBoxUserId.Text, textBoxPassword.Text))
            {
                MessageBox.Show(this, Properties.Resources.MSG_ERROR_LOGIN_FAILED, Text);
                textBoxPassword.SelectAll();
                textBoxPassword.Focus();
                return;
            }
            DialogResult = DialogResult.OK;
        }
    }
}
