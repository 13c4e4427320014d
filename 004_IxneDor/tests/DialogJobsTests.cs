/*
 * Drives EntitiesDlg's menu and button handlers by reflection, as clicks would, while a WinForms
 * timer answers each modal form they open, then checks the integrator, the tree's terms, the
 * written files and the customization stored in the address book. A test queues pairs of form type
 * name and action, and Run starts the timer before invoking the handler. While the handler waits
 * inside a modal dialog, the tick matches the newest visible form against the head of the queue.
 * The constructor writes the tests' user over ODBC before showing the dialog. Each test instance
 * gets its own temporary directory, which Dispose deletes. Message box texts gathered across every
 * Run of a test feed the count checks.
 */
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using IxneDor;
using Valraria.Data;
using Xunit;

namespace IxneDor.Tests
{
    /// <summary>
    /// The jobs through the dialogs: each runs an EntitiesDlg menu or button handler as the program does, while a
    /// timer answers the modal dialogs and message boxes it opens, one step per form in the order given.
    /// </summary>
    public class DialogJobsTests : IDisposable
    {
        /// <summary>
        /// Must equal an item of OpenABDlg's address book list for LogIn to select it; after
        /// opening it also appears in the main dialog's title.
        /// </summary>
        const string AddressBook = "Video Store";
        /// <summary>
        /// The constructor writes these into the Users table, so logging in with Password succeeds
        /// while any other password fails.
        /// </summary>
        const string UserId = "IXNEDOR7", Password = "dialog-jobs";
        /// <summary>
        /// Type name of the form a message box shows; the tick reads its private msgbox_text field
        /// to record the text.
        /// </summary>
        const string MessageBoxForm = "MessageBoxForm";
        /// <summary>
        /// Lets reflection reach the private handlers and fields and the protected OnClick.
        /// </summary>
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;

        /// <summary>
        /// xUnit builds a new instance per test, so each test writes its XML files into a fresh
        /// folder; the "N" format gives 32 hex digits without hyphens.
        /// </summary>
        readonly string m_sDir = Path.Combine(Path.GetTempPath(), "IxneDorDialogJobs" + Guid.NewGuid().ToString("N"));
        readonly EntitiesDlg m_dlg;
        /// <summary>
        /// Consumed strictly in order by the tick; Run asserts it is empty afterwards, so every
        /// expected form must have appeared.
        /// </summary>
        readonly Queue<KeyValuePair<string, Action<Form>>> m_steps = new Queue<KeyValuePair<string, Action<Form>>>();
        /// <summary>
        /// Accumulates over all Run calls of one test, which is why the error test expects 3 after
        /// three separate runs.
        /// </summary>
        readonly List<string> m_messages = new List<string>();
        /// <summary>
        /// Forms that matched no step and were cancelled after the wait; Run fails if any are
        /// listed.
        /// </summary>
        readonly List<string> m_unexpected = new List<string>();

        public DialogJobsTests()
        {
            Directory.CreateDirectory(m_sDir);
            // The tests' own address book user.
            using (OdbcConnection con = new OdbcConnection("DSN=VideoStore"))
            using (OdbcCommand cmd = new OdbcCommand("REPLACE INTO Users (User_Id, Password) VALUES (?, ?)", con))
            {
                con.Open();
                // ODBC binds "?" markers by position, so the order of these two calls matters and
                // the names are only labels.
                cmd.Parameters.AddWithValue("@UserId", UserId);
                cmd.Parameters.AddWithValue("@Password", Password);
                cmd.ExecuteNonQuery();
            }
            m_dlg = new EntitiesDlg();
            // Show, not ShowDialog, lets the constructor return; handler dialogs then open modally
            // over this form.
            m_dlg.Show();
        }

        public void Dispose()
        {
            m_dlg.Dispose();
            // Recursive, so any files a test wrote there go too.
            Directory.Delete(m_sDir, true);
        }

        /// <summary>
        /// Read afresh on each use, so it sees the integrator as it is after each handler.
        /// </summary>
        Integrator Integrator { get { return (Integrator)Field(m_dlg, "m_Integrator"); } }

        /// <summary>
        /// An unknown name makes GetField return null and the call then throws, failing the test at
        /// that point.
        /// </summary>
        static object Field(object o, string name) { return o.GetType().GetField(name, Any).GetValue(o); }

        /// <summary>
        /// Searches nested containers too; a name with no match throws on the index.
        /// </summary>
        static T Control<T>(Form f, string name) where T : Control { return (T)f.Controls.Find(name, true)[0]; }

        static void Click(Form f, string button)
        {
            // Calls the protected OnClick directly, so the button's Click handlers run as on a
            // real click.
            typeof(Button).GetMethod("OnClick", Any).Invoke(Control<Button>(f, button), new object[] { EventArgs.Empty });
        }

        /// <summary>
        /// On a modal form, setting DialogResult closes it and ShowDialog returns this value to the
        /// handler.
        /// </summary>
        static Action<Form> Answer(DialogResult result) { return f => f.DialogResult = result; }

        static Action<Form> PickFile(string sFile)
        {
            // Clicking OK leaves it to the dialog's own OK handler to accept the name and close.
            return f => { Control<TextBox>(f, "textBoxFileName").Text = sFile; Click(f, "buttonOK"); };
        }

        static Action<Form> LogIn(string sPassword)
        {
            return f =>
            {
                // Selects only if the list holds an equal item; otherwise nothing is selected.
                Control<ListBox>(f, "listBoxAddressBooks").SelectedItem = AddressBook;
                Control<TextBox>(f, "textBoxUserId").Text = UserId;
                Control<TextBox>(f, "textBoxPassword").Text = sPassword;
                Click(f, "buttonOK");
            };
        }

        /// <summary>Runs an EntitiesDlg handler; each step acts on the next form of its type that shows up.</summary>
        void Run(string handler, params object[] steps)
        {
            // Steps come as flat pairs, e.g. ("ImportDlg", a, "MessageBoxForm", b) queues two
            // steps; an odd count throws on steps[i + 1].
            for (int i = 0; i < steps.Length; i += 2)
                m_steps.Enqueue(new KeyValuePair<string, Action<Form>>((string)steps[i], (Action<Form>)steps[i + 1]));
            // Ticks spent with a form no step expects; 40 ticks at 50 ms is about two seconds
            // before it is cancelled.
            int waited = 0;
            // This timer ticks on the UI thread through the message loop, which a modal dialog
            // keeps pumping, so ticks still arrive while the handler is blocked.
            using (Timer timer = new Timer { Interval = 50 })
            {
                timer.Tick += delegate
                {
                    // OpenForms lists forms in opening order, so the last visible one other than
                    // the main dialog is the newest modal form on top.
                    Form top = Application.OpenForms.Cast<Form>().LastOrDefault(f => f != m_dlg && f.Visible);
                    // Nothing is open yet, or the handler is between two dialogs.
                    if (top == null)
                        return;
                    // Either all steps are used up or the form is not the type the next step
                    // expects; the queue is not advanced.
                    if (m_steps.Count == 0 || top.GetType().Name != m_steps.Peek().Key)
                    {
                        // A form no step expects is closed after a while, so the test fails instead of hanging.
                        if (++waited > 40)
                        {
                            m_unexpected.Add(top.GetType().Name + " " + top.Text);
                            // Cancelling closes the form so the handler can go on, and the entry
                            // makes the test fail at the end.
                            top.DialogResult = DialogResult.Cancel;
                            waited = 0;
                        }
                        return;
                    }
                    waited = 0;
                    Action<Form> step = m_steps.Dequeue().Value;
                    // Recorded before the step runs, since the step closes the box.
                    if (top.GetType().Name == MessageBoxForm)
                        m_messages.Add((string)Field(top, "msgbox_text"));
                    // Posted, not run here: Mono fires no tick while one runs, and a step may open a message box.
                    top.BeginInvoke(step, top);
                };
                timer.Start();
                // Handlers take (sender, EventArgs); the test passes itself as sender. Invoke
                // returns only once the handler and all its dialogs are done, and the timer is
                // disposed right after.
                m_dlg.GetType().GetMethod(handler, Any).Invoke(m_dlg, new object[] { this, EventArgs.Empty });
            }
            // Every expected form appeared and no unexpected one did.
            Assert.Empty(m_steps);
            Assert.Empty(m_unexpected);
        }

        string WriteFile(string sName, string sText)
        {
            string sFile = Path.Combine(m_sDir, sName);
            File.WriteAllText(sFile, sText);
            return sFile;
        }

        /// <summary>Customization XML: the Sales term Opportunity and the resource string 202 "Company".</summary>
        static string CustomizationXml(string sOpportunity, string sCompany)
        {
            // Values are inserted unescaped, so callers pass plain words; the resource is then
            // found under the key "Contact Window202Company", its type, id and default joined.
            return "<customization version=\"2.0\"><entities><entity class=\"Sales\">" +
                "<string default_value=\"Opportunity\" custom_value=\"" + sOpportunity + "\" comment=\"\"/></entity>" +
                "<entity class=\"strings\" type=\"Contact Window\"><string resource_category=\"Label\" resource_id=\"202\" " +
                "default_value=\"Company\" custom_value=\"" + sCompany + "\" comment=\"\"/></entity></entities></customization>";
        }

        CustomEntry Term(string sEntity, string sDefault)
        {
            // Reads the entries through the tree node's Tag, i.e. what the dialog itself shows,
            // not the integrator's maps.
            TreeView tree = (TreeView)Field(m_dlg, "treeView1");
            TreeNode node = tree.Nodes.Cast<TreeNode>().First(n => n.Text == sEntity);
            // Keyed by default value; a missing node makes First throw and a missing default
            // throws KeyNotFoundException.
            return ((SortedDictionary<string, CustomEntry>)node.Tag)[sDefault];
        }

        CustomEntry Resource(string sKey)
        {
            return (CustomEntry)Integrator.m_oEntity.GetDefaultResourceEntries()[sKey];
        }

        static string LoginString()
        {
            // Logs in afresh on each call; the returned string is what every other
            // AddressBookMaster call takes.
            return new AddressBookMaster().Login(AddressBook, UserId, Password);
        }

        static string StoredCustomization()
        {
            AddressBookMaster master = new AddressBookMaster();
            CustomizationList list = master.ReadCustomizationList(LoginString());
            // Gives "" when nothing is stored, else the XML export of the first stored
            // customization, so "" means the reset emptied the store.
            return list.Count == 0 ? "" : master.ExportToXMLFromDb(list[0].CustomizationId, LoginString());
        }

        void OpenAddressBook(params object[] stepsBefore)
        {
            // Steps passed in come before the login, as with the lost-changes question when a
            // customization is already loaded.
            Run("menu_File_OpenAB_Click", stepsBefore.Concat(new object[] { "OpenABDlg", LogIn(Password) }).ToArray());
            Assert.True(Integrator.IsLogin());
        }

        [Fact]
        public void OpenAddressBook_LoadsItsCustomization_ResetsAndCloses()
        {
            AddressBookMaster master = new AddressBookMaster();
            // Starts from an empty store so the import below is the only customization the dialog
            // loads.
            master.DeleteCustomization(-1, LoginString());
            master.ImportFromXMLToDb(-1, CustomizationXml("Deal", "Firm"), LoginString());

            OpenAddressBook();
            Assert.Equal("Deal", Term("Sales", "Opportunity").m_sResourceCustomValue);
            Assert.Equal("Firm", Resource("Contact Window202Company").m_sResourceCustomValue);
            Assert.Contains(AddressBook, m_dlg.Text);

            // Reset asks first; OK empties both the stored customization and the loaded terms.
            Run("menu_File_Reset_Click", MessageBoxForm, Answer(DialogResult.OK));
            Assert.Equal("", StoredCustomization());
            Assert.Equal("", Term("Sales", "Opportunity").m_sResourceCustomValue);

            // Closing logs out and takes the address book name out of the title.
            Run("menu_File_CloseAb_Click");
            Assert.False(Integrator.IsLogin());
            Assert.DoesNotContain(AddressBook, m_dlg.Text);
        }

        [Fact]
        public void ImportXml_ThenExcel_AfterTheLostChangesQuestion()
        {
            ToolStripMenuItem file = (ToolStripMenuItem)Field(m_dlg, "menu_File");
            // The Excel import is the File menu's toolStripMenuItem1.
            Assert.Contains(Field(m_dlg, "toolStripMenuItem1"), file.DropDownItems.Cast<object>());

            // Nothing is loaded yet, so the XML import asks no question before its dialog.
            Run("menu_File_Import_Click", "ImportDlg", PickFile(WriteFile("import.xml", CustomizationXml("Deal", "Organization"))));
            Assert.Equal("Deal", Term("Sales", "Opportunity").m_sResourceCustomValue);
            Assert.Equal("Organization", Resource("Contact Window202Company").m_sResourceCustomValue);

            // The workbook sits three folders above the test assembly's output directory.
            string sXls = Path.Combine(Path.GetDirectoryName(typeof(DialogJobsTests).Assembly.Location), "..", "..", "..", "DialogJobs.xls");
            // With a customization loaded, the Excel import first asks about losing changes; Yes
            // goes on to the file dialog.
            Run("toolStripMenuItem1_Click", MessageBoxForm, Answer(DialogResult.Yes), "ImportDlg", PickFile(sXls));
            // The workbook replaces the earlier import: Opportunity's "Deal" is gone, Company now
            // reads "Firm", and a "Video Rental" resource gets "Rental".
            Assert.Equal("", Term("Sales", "Opportunity").m_sResourceCustomValue);
            Assert.Equal("Firm", Resource("Contact Window202Company").m_sResourceCustomValue);
            Assert.Equal("Rental", Resource("Video Rental").m_sResourceCustomValue);
            // Only the lost-changes question was shown; the import itself reported nothing.
            Assert.Equal(1, m_messages.Count);
        }

        [Fact]
        public void Export_AllCustomizedOrModifiedOnly_ReloadsByImport()
        {
            Run("menu_File_Import_Click", "ImportDlg", PickFile(WriteFile("import.xml", CustomizationXml("Deal", "Firm"))));
            // Company: customized earlier (as an opened or deployed customization is), not modified since.
            Resource("Contact Window202Company").m_eStatus = CustomEntry.eStatus.Existing;
            string sAll = Path.Combine(m_sDir, "all.xml"), sModified = Path.Combine(m_sDir, "modified.xml");
            // The default choice writes every customized entry.
            Run("menu_File_Export_Click", "ExportDlg", PickFile(sAll));
            Run("menu_File_Export_Click", "ExportDlg", (Action<Form>)(f =>
            {
                Control<RadioButton>(f, "radioButtonModifiedOnly").Checked = true;
                PickFile(sModified)(f);
            }));
            // Modified-only export keeps Opportunity, still Modified from the import, and leaves
            // out Company, now Existing; the full export keeps both.
            Assert.Contains("custom_value=\"Deal\"", File.ReadAllText(sModified));
            Assert.DoesNotContain("custom_value=\"Firm\"", File.ReadAllText(sModified));
            Assert.Contains("custom_value=\"Firm\"", File.ReadAllText(sAll));

            // Reimporting over loaded data asks the lost-changes question; the full export
            // restores both values.
            Run("menu_File_Import_Click", MessageBoxForm, Answer(DialogResult.Yes), "ImportDlg", PickFile(sAll));
            Assert.Equal("Deal", Term("Sales", "Opportunity").m_sResourceCustomValue);
            Assert.Equal("Firm", Resource("Contact Window202Company").m_sResourceCustomValue);
        }

        [Fact]
        public void Deploy_AppliesFirst_SavesToFileAndAddressBook_ReopenShowsIt()
        {
            new AddressBookMaster().DeleteCustomization(-1, LoginString());
            OpenAddressBook();
            CustomEntry term = Term("Address Book", "Company");
            term.m_sResourceCustomValue = "Client";
            // Set by hand with Modified status, as an edit in the grid would leave it.
            term.m_eStatus = CustomEntry.eStatus.Modified;

            string sFile = Path.Combine(m_sDir, "deploy.xml");
            bool bSaveToAB = false;
            // Deploy asks first, answered Yes, then shows the options, where saving to the address
            // book is checked by default once logged in, then confirms with a box answered OK.
            Run("buttonDeploy_Click", MessageBoxForm, Answer(DialogResult.Yes), "ApplyOptionsDlg", (Action<Form>)(f =>
            {
                bSaveToAB = Control<CheckBox>(f, "checkBoxSaveToAB").Checked;
                Control<CheckBox>(f, "checkBoxSaveToXML").Checked = true;
                PickFile(sFile)(f);
            }), MessageBoxForm, Answer(DialogResult.OK));
            Assert.True(bSaveToAB);
            // Deploying applied the term first: "Company" became "Client" inside the Contact
            // Window resource.
            Assert.Equal("Client", Resource("Contact Window202Company").m_sResourceCustomValue);
            Assert.Contains("custom_value=\"Client\"", File.ReadAllText(sFile));

            // The applied customization still counts as changes that opening loses: the question comes.
            Run("menu_File_CloseAb_Click");
            // The question comes before the login dialog, hence it is passed as an earlier step.
            OpenAddressBook(MessageBoxForm, Answer(DialogResult.Yes));
            Assert.Equal("Client", Term("Address Book", "Company").m_sResourceCustomValue);
            Assert.Equal("Client", Resource("Contact Window202Company").m_sResourceCustomValue);
        }

        [Fact]
        public void AdvancedCustomization_EditsAResource_DeployBecomesReady()
        {
            int found = 0;
            // Search results fill the grid; column 4 takes the custom text.
            Run("menu_file_AdvancedCustomization_Click", "CustomizationDetailDlg", (Action<Form>)(f =>
            {
                Control<TextBox>(f, "textBoxSearch").Text = "delete this";
                Click(f, "buttonSearch");
                DataGridView grid = Control<DataGridView>(f, "dataGridViewResources");
                found = grid.Rows.Count;
                grid.Rows[0].Cells[4].Value = "Remove this client?";
                // Setting a cell's Value raises no end-edit, so the dialog's handler is invoked by
                // reflection to take the edit.
                f.GetType().GetMethod("dataGridViewResources_CellEndEdit", Any).Invoke(f, new object[] { grid, new DataGridViewCellEventArgs(4, 0) });
                Click(f, "buttonClose");
            }));
            Assert.Equal(1, found);
            CustomEntry resource = Resource("Contact Window204Delete this contact?");
            Assert.Equal("Remove this client?", resource.m_sResourceCustomValue);
            Assert.Equal(CustomEntry.eStatus.Modified, resource.m_eStatus);
            // An edited resource enables Deploy without an Apply.
            Assert.True(((Button)Field(m_dlg, "buttonDeploy")).Enabled);
        }

        [Fact]
        public void ErrorPaths_MissingFile_WrongPassword_UnreadableXls()
        {
            // After the error box for a missing file the import dialog opens again, and cancelling
            // it ends the import with no file taken.
            Run("menu_File_Import_Click", "ImportDlg", PickFile(Path.Combine(m_sDir, "missing.xml")),
                MessageBoxForm, Answer(DialogResult.OK), "ImportDlg", (Action<Form>)(f => Click(f, "buttonCancel")));
            Assert.Equal("", Integrator.m_sImportedXMLFile);

            // A wrong password likewise shows an error and reopens the login dialog; Cancel leaves
            // the user logged out.
            Run("menu_File_OpenAB_Click", "OpenABDlg", LogIn("wrong"), MessageBoxForm, Answer(DialogResult.OK),
                "OpenABDlg", (Action<Form>)(f => Click(f, "buttonCancel")));
            Assert.False(Integrator.IsLogin());

            // An unreadable workbook shows an error and adds no "Imported from EXCEL" resource
            // type.
            Run("toolStripMenuItem1_Click", "ImportDlg", PickFile(WriteFile("bad.xls", "not a workbook")), MessageBoxForm, Answer(DialogResult.OK));
            Assert.False(Integrator.m_oEntity.GetResourceTypes().ContainsKey("Imported from EXCEL"));
            // One error box from each of the three runs.
            Assert.Equal(3, m_messages.Count);
        }
    }
}
