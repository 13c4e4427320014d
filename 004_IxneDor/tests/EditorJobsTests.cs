/*
 * Runs EntitiesDlg as the program starts it, without an address book, and reads its tree, grid and
 * integrator through private fields. Edits go through the grid's editing control so the dialog's
 * cell handlers run as they do for typing, and the timer in Answering answers and records the
 * message boxes those handlers show. Later tests call the integrator's FindAndReplace and loaders
 * directly with their flags. Expected message texts are taken from the assembly's own resources
 * rather than written out.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Resources;
using System.Text;
using System.Windows.Forms;
using IxneDor;
using Xunit;

namespace IxneDor.Tests
{
    /// <summary>
    /// The editor's jobs through EntitiesDlg as the program starts it (its default resource files beside the
    /// assembly), then the rules they rest on: FindAndReplace, duplicate terms, the loaders' statuses.
    /// </summary>
    public class EditorJobsTests : IDisposable
    {
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;
        /// <summary>
        /// Looks up message templates by name, so expectations follow the assembly's resource text.
        /// </summary>
        static readonly ResourceManager Texts = new ResourceManager("IxneDor.Properties.Resources", typeof(EntitiesDlg).Assembly);

        readonly EntitiesDlg m_dlg;
        readonly DataGridView m_grid;
        readonly List<string> m_messages = new List<string>();

        public EditorJobsTests()
        {
            m_dlg = new EntitiesDlg();
            m_dlg.Show();
            // Shows the selected entity's terms: default, custom string and comment in columns 0
            // to 2.
            m_grid = (DataGridView)Field(m_dlg, "dataGridView1");
        }

        public void Dispose()
        {
            m_dlg.Dispose();
        }

        static object Field(object o, string name) { return o.GetType().GetField(name, Any).GetValue(o); }

        Integrator Integrator { get { return (Integrator)Field(m_dlg, "m_Integrator"); } }

        /// <summary>Runs an action; the message boxes it opens are recorded and answered in turn.</summary>
        void Answering(Action action, params DialogResult[] answers)
        {
            // Answers are used in order; any further box gets Cancel.
            Queue<DialogResult> queue = new Queue<DialogResult>(answers);
            using (Timer timer = new Timer { Interval = 50 })
            {
                timer.Tick += delegate
                {
                    // Only message boxes are answered; any other form is left open.
                    Form box = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.GetType().Name == "MessageBoxForm" && f.Visible);
                    if (box == null)
                        return;
                    m_messages.Add((string)Field(box, "msgbox_text"));
                    box.DialogResult = queue.Count > 0 ? queue.Dequeue() : DialogResult.Cancel;
                };
                timer.Start();
                // Runs on the UI thread; a message box blocks it in a modal loop, where the timer
                // still ticks.
                action();
            }
        }

        void SelectEntity(string sName)
        {
            TreeView tree = (TreeView)Field(m_dlg, "treeView1");
            tree.SelectedNode = tree.Nodes.Cast<TreeNode>().First(n => n.Text == sName);
        }

        List<string> Column(int iColumn)
        {
            // Leaves out the grid's empty new row.
            return m_grid.Rows.Cast<DataGridViewRow>().Where(r => !r.IsNewRow).Select(r => (string)r.Cells[iColumn].Value).ToList();
        }

        DataGridViewRow Row(string sDefault)
        {
            // A refused default leaves its row's cell as "", which Row("") finds; no match throws.
            return m_grid.Rows.Cast<DataGridViewRow>().First(r => (string)r.Cells[0].Value == sDefault);
        }

        /// <summary>Types a value into a cell the way the grid's editing control commits it.</summary>
        void Type(int iRow, int iColumn, string sText)
        {
            m_grid.CurrentCell = m_grid.Rows[iRow].Cells[iColumn];
            // BeginEdit opens the editing control, and EndEdit commits its text, so the grid's
            // end-edit and value-changed events fire as for a user.
            m_grid.BeginEdit(false);
            m_grid.EditingControl.Text = sText;
            m_grid.EndEdit();
        }

        /// <summary>Leaves the current row for the first one, which takes a row typed into the new row.</summary>
        void LeaveRow()
        {
            // A default typed into the new row becomes a term only once the row is left.
            m_grid.CurrentCell = m_grid.Rows[0].Cells[0];
        }

        CustomEntry Term(string sEntity, string sDefault)
        {
            // Reads the integrator's maps directly: entities by name, then entries by default.
            return Integrator.m_oEntity.GetEntities()[sEntity].GetStringEntries()[sDefault];
        }

        CustomEntry Resource(string sKey)
        {
            return (CustomEntry)Integrator.m_oEntity.GetDefaultResourceEntries()[sKey];
        }

        void Apply()
        {
            // Apply reports its result in a message box, answered OK.
            Answering(() => ((Button)Field(m_dlg, "buttonApply")).PerformClick(), DialogResult.OK);
        }

        [Fact]
        public void Start_ShowsTheEntitiesAndTheSelectedEntitysTerms_SwitchesEntity()
        {
            TreeView tree = (TreeView)Field(m_dlg, "treeView1");
            // Eleven entities at start, with Activities selected first.
            Assert.Equal(11, tree.Nodes.Count);
            Assert.Equal("Activities", tree.SelectedNode.Text);
            Assert.Equal(new[] { "Default", "Custom String", "Comments" }, m_grid.Columns.Cast<DataGridViewColumn>().Select(c => c.HeaderText));
            Assert.Contains("Hotlist Tasks", Column(0));

            SelectEntity("Sales");
            // Sorted by default, as the entries are kept.
            Assert.Equal(new[] { "Opportunities", "Opportunity", "Sales" }, Column(0));
            // The default resource files beside the program were loaded: desktop, web and mobile clients.
            Assert.Equal("New Opportunity", Resource("Opportunity Window300New Opportunity").m_sResourceDefaultValue);
            Assert.Equal(CustomEntry.eStatus.Default, Resource("Web ClientW100Companies").m_eStatus);
            Assert.Contains("Mobile Smartphone", Integrator.m_oEntity.GetResourceTypes().Keys);
        }

        [Fact]
        public void EditCustomStringAndComment_GoesToTheTerm()
        {
            SelectEntity("Sales");
            int iRow = Row("Opportunity").Index;
            Type(iRow, 1, "Deal");
            Type(iRow, 2, "renamed");

            CustomEntry term = Term("Sales", "Opportunity");
            Assert.Equal("Deal", term.m_sResourceCustomValue);
            Assert.Equal("renamed", term.m_sResourceComment);
            Assert.Equal(CustomEntry.eStatus.Modified, term.m_eStatus);
            Assert.True(((Button)Field(m_dlg, "buttonApply")).Enabled);
        }

        [Fact]
        public void AddTermInTheNewRow_ADuplicateDefaultIsRefused()
        {
            SelectEntity("Sales");
            // Typed into the new row and added when the row is left, with Modified status.
            Type(m_grid.NewRowIndex, 0, "Pipeline");
            LeaveRow();
            Assert.Equal(CustomEntry.eStatus.Modified, Term("Sales", "Pipeline").m_eStatus);

            // Matching ignores case: "calendar" clashes with Activities' "Calendar", and the
            // message names the existing default and its entity.
            Answering(() => { Type(m_grid.NewRowIndex, 0, "calendar"); LeaveRow(); }, DialogResult.OK);
            Assert.Equal(new[] { String.Format(Texts.GetString("MSG_ERROR_DUPLICATE_ENTITY_ENTRY"), "Calendar", "Activities") }, m_messages);
            Assert.DoesNotContain("calendar", Column(0));
            // The refused term is not kept; its row takes the next default typed into it.
            Assert.False(Integrator.m_oEntity.GetEntities()["Sales"].GetStringEntries().ContainsKey("calendar"));
            // The refused row stays with an empty default and takes the next one typed into it.
            Type(Row("").Index, 0, "Forecast");
            LeaveRow();
            Assert.Equal(CustomEntry.eStatus.Modified, Term("Sales", "Forecast").m_eStatus);
        }

        [Fact]
        public void DeleteTerm_AsksFirst_ThenClearsItsCustomValue()
        {
            SelectEntity("Sales");
            Type(Row("Opportunity").Index, 1, "Deal");
            Action pressDelete = () =>
            {
                // The Delete key goes to the dialog's own OnKeyDown, which acts on the grid's
                // selected row while the grid is active.
                m_dlg.ActiveControl = m_grid;
                m_grid.ClearSelection();
                Row("Opportunity").Selected = true;
                typeof(Control).GetMethod("OnKeyDown", Any).Invoke(m_dlg, new object[] { new KeyEventArgs(Keys.Delete) });
            };

            // Cancel on the confirmation keeps the custom value.
            Answering(pressDelete, DialogResult.Cancel);
            Assert.Equal("Deal", Term("Sales", "Opportunity").m_sResourceCustomValue);

            Answering(pressDelete, DialogResult.OK);
            // Both presses asked, the refused and the accepted one.
            Assert.Equal(new[] { Texts.GetString("MSG_WARNING_DELETE_CONFIRM"), Texts.GetString("MSG_WARNING_DELETE_CONFIRM") }, m_messages);
            // Deleting clears the custom value but keeps the term, marked Modified.
            Assert.Equal("", Term("Sales", "Opportunity").m_sResourceCustomValue);
            Assert.Equal(CustomEntry.eStatus.Modified, Term("Sales", "Opportunity").m_eStatus);
        }

        [Fact]
        public void Apply_ReplacesTheTermInTheResourceStrings()
        {
            SelectEntity("Sales");
            Type(Row("Opportunity").Index, 1, "Deal");
            // Apply replaces "Opportunity" by "Deal" inside every resource string: "New
            // Opportunity" becomes "New Deal", "Opportunity Stage" becomes "Deal Stage", each
            // marked Modified.
            Apply();
            Assert.Equal("New Deal", Resource("Opportunity Window300New Opportunity").m_sResourceCustomValue);
            Assert.Equal("Deal Stage", Resource("Opportunity Window301Opportunity Stage").m_sResourceCustomValue);
            Assert.Equal(CustomEntry.eStatus.Modified, Resource("Opportunity Window300New Opportunity").m_eStatus);
            Assert.True(((Button)Field(m_dlg, "buttonDeploy")).Enabled);

            // No resource string holds "Journal".
            SelectEntity("Personal");
            Type(Row("Journal").Index, 1, "Diary");
            Apply();
            // Apply says whether any resource string changed; "Journal" occurs in none, so the
            // second message differs.
            Assert.Equal(new[] { Texts.GetString("MSG_ENTITY_APPLIED"), Texts.GetString("MSG_NO_ENTITY_APPLIED") }, m_messages);
        }

        [Fact]
        public void ExitAndCancel_CloseTheEditor()
        {
            ((Button)Field(m_dlg, "button_Cancel")).PerformClick();
            // Either closing disposes the dialog or only hides it; both count.
            Assert.True(m_dlg.IsDisposed || !m_dlg.Visible);

            EntitiesDlg dlg = new EntitiesDlg();
            dlg.Show();
            ((ToolStripMenuItem)Field(dlg, "menu_File_Exit")).PerformClick();
            Assert.True(dlg.IsDisposed || !dlg.Visible);
            dlg.Dispose();
        }

        [Fact]
        public void FindAndReplace_PartialSearchingAndReplacement()
        {
            Integrator integrator = new Integrator();
            // Partial replacement (what Apply uses): inside longer words too; case-sensitive.
            Assert.Equal("New Client, Clients", integrator.FindAndReplace(false, false, "Contact", "Client", "New Contact, Contacts"));
            Assert.Equal("", integrator.FindAndReplace(false, false, "Contact", "Client", "contact list"));
        }

        [Fact]
        public void Apply_SearchesTheLastAppliedValue_AndAnEmptiedTermMapsBack()
        {
            SelectEntity("Sales");
            int iRow = Row("Opportunity").Index;
            Type(iRow, 1, "Deal");
            Apply();
            // The second Apply looks for the last applied "Deal", not the default, so "New Deal"
            // becomes "New Prospect".
            Type(iRow, 1, "Prospect");
            Apply();
            Assert.Equal("New Prospect", Resource("Opportunity Window300New Opportunity").m_sResourceCustomValue);
            // An emptied custom value maps back to the default: "New Prospect" returns to "New
            // Opportunity".
            Type(iRow, 1, "");
            Apply();
            Assert.Equal("New Opportunity", Resource("Opportunity Window300New Opportunity").m_sResourceCustomValue);
        }

        [Fact]
        public void DuplicateDefault_EditedIntoAnAddedTerm_PutsItsDefaultBack_IconBarsAreNotCompared()
        {
            // Defaults can be edited, of an added term as of a loaded one; only Icon Bars' are read-only.
            SelectEntity("Service");
            Type(m_grid.NewRowIndex, 0, "Ticket");
            LeaveRow();
            int iRow = Row("Ticket").Index;
            // "opportunity" clashes with Sales' "Opportunity"; the edit is refused and the cell
            // reverts to "Ticket".
            Answering(() => Type(iRow, 0, "opportunity"), DialogResult.OK);
            Assert.Equal(new[] { String.Format(Texts.GetString("MSG_ERROR_DUPLICATE_ENTITY_ENTRY"), "Opportunity", "Sales") }, m_messages);
            Assert.Equal("Ticket", m_grid.Rows[iRow].Cells[0].Value);

            // "Marketing" is a default only in Icon Bars, so it is no duplicate.
            Answering(() => Type(iRow, 0, "Marketing"));
            Assert.Single(m_messages);
            // The term keeps its dictionary key "Ticket" while its default now reads "Marketing".
            Assert.Equal("Marketing", Term("Service", "Ticket").m_sResourceDefaultValue);

            // Renaming a loaded default keeps its key "Cases" too.
            Type(Row("Cases").Index, 0, "Tickets");
            Assert.Equal("Tickets", Term("Service", "Cases").m_sResourceDefaultValue);
        }

        const string Sample = "<customization version=\"2.0\"><entities><entity class=\"Sales\">" +
            "<string default_value=\"Opportunity\" custom_value=\"Deal\" comment=\"c\"/></entity>" +
            "<entity class=\"strings\" type=\"Contact Window\"><string resource_category=\"Label\" resource_id=\"202\" " +
            "default_value=\"Company\" custom_value=\"Firm\" comment=\"\"/></entity></entities></customization>";

        [Fact]
        public void Loaders_GiveDefaultExistingOrModified()
        {
            // Each pair is the two loader flags: (true, false) keeps Default, (false, false) marks
            // the resource Existing and the term Modified, and (false, true) marks both Modified.
            foreach (bool[] flags in new[] { new[] { true, false }, new[] { false, false }, new[] { false, true } })
            {
                Integrator integrator = new Integrator();
                // Before the load, the resource is Default, read from the desktop resources file
                // beside the test output.
                integrator.LoadDefaultFatResourcesFromXMLFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MxWinRes.XML"));
                Assert.Equal(CustomEntry.eStatus.Default, ((CustomEntry)integrator.m_oEntity.GetDefaultResourceEntries()["Contact Window202Company"]).m_eStatus);

                MemoryStream ms = new MemoryStream(Encoding.UTF8.GetBytes(Sample));
                ms.Position = ms.Length;   // as the address book path hands it over: written, not rewound
                // Succeeds though the stream is positioned at its end, so the loader reads from
                // the start itself.
                Assert.True(integrator.LoadAllDataFromXMLStream(ms, flags[0], flags[1]));

                CustomEntry resource = (CustomEntry)integrator.m_oEntity.GetDefaultResourceEntries()["Contact Window202Company"];
                CustomEntry term = integrator.m_oEntity.GetEntities()["Sales"].GetStringEntries()["Opportunity"];
                CustomEntry.eStatus expected = flags[0] ? CustomEntry.eStatus.Default
                    : flags[1] ? CustomEntry.eStatus.Modified : CustomEntry.eStatus.Existing;
                Assert.Equal(expected, resource.m_eStatus);
                Assert.Equal("Firm", resource.m_sResourceCustomValue);
                Assert.Equal(flags[0] ? CustomEntry.eStatus.Default : CustomEntry.eStatus.Modified, term.m_eStatus);
                // The loaded custom value also becomes the last applied one, which the next Apply
                // searches for.
                Assert.Equal("Deal", term.m_sLastAppliedCustomValue);
            }
            // A missing file gives false.
            Assert.False(new Integrator().LoadAllDataFromXMLFile(Path.Combine(Path.GetTempPath(), "missing-ixnedor.xml"), false, true));
        }
    }
}
