// Stand-in host for the CRM desktop program: a plain window that loads a plug-in window assembly
// (VideosNET) the way the CRM does, by name: its IWinData (BeginSession, title, columns, rows), IMenu
// (the plug-in's menu) and ICommand (menu commands and window events) classes. A contact list from the
// address book gives the current record. Usage: MaxWinHost.exe <CRM database path> <plug-in .dll>;
// "DSN:..." is an SQL database, anything else a plain (Pervasive) database path.
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using Interop.MaxWinLib;

namespace MaxWinHost
{
    public class HostForm : Form
    {
        const string DbName = "Video Store", User = "MASTER";
        const int WindowOpen = 201, WindowClose = 202, RowChanged = 203, DoubleClick = 226;
        readonly object winData, menu, command;
        readonly Interop.MaxWinLib.Application app;
        readonly CurrentRecord rec;
        readonly BPWindow bp;
        readonly ListBox contacts = new ListBox { Dock = DockStyle.Left, Width = 220 };
        readonly DataGridView grid = new DataGridView
        {
            Dock = DockStyle.Fill, ReadOnly = true, AllowUserToAddRows = false, AllowUserToDeleteRows = false,
            SelectionMode = DataGridViewSelectionMode.FullRowSelect, MultiSelect = false, RowHeadersVisible = false,
        };
        readonly ToolStripStatusLabel status = new ToolStripStatusLabel();
        readonly Dictionary<int, ToolStripMenuItem> items = new Dictionary<int, ToolStripMenuItem>();
        readonly List<KeyValuePair<string, short>> keys = new List<KeyValuePair<string, short>>();
        bool filling;

        public HostForm(string dbPath, string pluginPath)
        {
            app = new Interop.MaxWinLib.Application(dbPath, DbName, User);
            rec = new CurrentRecord(app);
            var asm = Assembly.LoadFrom(pluginPath);
            string ns = asm.GetName().Name;
            winData = Activator.CreateInstance(asm.GetType(ns + ".IWinData", true));
            menu = Activator.CreateInstance(asm.GetType(ns + ".IMenu", true));
            command = Activator.CreateInstance(asm.GetType(ns + ".ICommand", true));
            bp = new BPWindow(winData);

            Size = new Size(1180, 560);
            Controls.Add(grid);
            Controls.Add(new Splitter { Dock = DockStyle.Left });
            Controls.Add(contacts);
            var strip = new StatusStrip();
            strip.Items.Add(status);
            Controls.Add(strip);
            var bar = new MenuStrip();
            Controls.Add(bar);
            MainMenuStrip = bar;

            Call(winData, "BeginSession", app, rec, bp, new OMS(), Handle.ToInt32());
            Text = "CRM stand-in - " + DbName + " - " + Call(winData, "GetWindowTitle", (short)0);
            bp.LoadColumns();
            for (int i = 0; i < bp.ColumnNames.Length; i++)
            {
                var col = grid.Columns[grid.Columns.Add("c" + i, bp.ColumnNames[i])];
                col.Width = Math.Max(bp.ColumnSizes[i], 1) * 7;
                col.Visible = bp.ColumnSizes[i] > 0;
            }
            bar.Items.Add(BuildMenu());
            LoadContacts();

            bp.Changed += (s, e) => FillGrid();
            grid.SelectionChanged += (s, e) => { if (!filling) bp.CurrentRow = grid.CurrentRow == null ? -1 : grid.CurrentRow.Index; };
            grid.CellDoubleClick += (s, e) => Send(DoubleClick);
            contacts.SelectedIndexChanged += (s, e) => SelectContact();
            FormClosing += (s, e) => Send(WindowClose);
            Shown += (s, e) => { Send(WindowOpen); bp.RefreshList(""); };
        }

        static object Call(object target, string method, params object[] args)
        {
            return target.GetType().GetMethod(method).Invoke(target, args);
        }

        void Send(int id)
        {
            try { Call(command, "OnCommand", id); }
            catch (TargetInvocationException ex) { MessageBox.Show(ex.InnerException.ToString(), "Plug-in error"); }
        }

        // Entries "level|label|status|id|enabled|checked" or "level|ss": level 1 items, a level 0 entry
        // opens a submenu that holds the level 2 entries after it.
        ToolStripMenuItem BuildMenu()
        {
            var top = new ToolStripMenuItem("&Videos");
            var entries = new string[Convert.ToInt32(Call(menu, "GetMenuItemNumber"))];
            var args = new object[] { entries };
            Call(menu, "CreateMenu", args);
            ToolStripMenuItem sub = top;
            foreach (var entry in (string[])args[0])
            {
                if (string.IsNullOrEmpty(entry)) continue;
                var f = entry.Split('|');
                var parent = f[0] == "2" ? sub : top;
                if (f[1] == "ss") { parent.DropDownItems.Add(new ToolStripSeparator()); continue; }
                var item = new ToolStripMenuItem(f[1]) { ToolTipText = f[2], Tag = int.Parse(f[3]), Enabled = f[4] == "1", Checked = f[5] == "1" };
                items[(int)item.Tag] = item;
                parent.DropDownItems.Add(item);
                if (f[0] == "0") sub = item;
                else item.Click += (s, e) => { Send((int)((ToolStripItem)s).Tag); UpdateMenu(); };
                item.MouseEnter += (s, e) => status.Text = ((ToolStripItem)s).ToolTipText;
            }
            top.DropDownOpening += (s, e) => UpdateMenu();
            return top;
        }

        // Entries "id|enabled|checked".
        void UpdateMenu()
        {
            var args = new object[] { new string[items.Count + 8] };
            Call(menu, "UpdateMenu", args);
            foreach (var entry in (string[])args[0])
            {
                if (string.IsNullOrEmpty(entry)) continue;
                var f = entry.Split('|');
                ToolStripMenuItem item;
                if (!items.TryGetValue(int.Parse(f[0]), out item)) continue;
                item.Enabled = f[1] == "1";
                item.Checked = f[2] == "1";
            }
        }

        void LoadContacts()
        {
            using (var con = new OdbcConnection("DSN=" + DbName.Replace(" ", "")))
            {
                con.Open();
                var r = new OdbcCommand("SELECT Client_Id, Contact_Number, TRIM(CONCAT(`Mr/Ms`, ' ', First_Name, ' ', Last_Name)), Company " +
                    "FROM Contacts ORDER BY Client_Id, Contact_Number", con).ExecuteReader();
                while (r.Read())
                {
                    keys.Add(new KeyValuePair<string, short>(r.GetString(0), r.GetInt16(1)));
                    string name = r.GetString(2).Length > 0 ? r.GetString(2) : r.GetString(3);
                    contacts.Items.Add(r.GetString(0) + ":" + r.GetInt16(1) + "  " + name);
                }
            }
        }

        void SelectContact()
        {
            if (contacts.SelectedIndex < 0) rec.SetCurrent(null, 0);
            else rec.SetCurrent(keys[contacts.SelectedIndex].Key, keys[contacts.SelectedIndex].Value);
            Send(RowChanged);
        }

        void FillGrid()
        {
            filling = true;
            grid.Rows.Clear();
            foreach (var row in bp.Rows) grid.Rows.Add(row.Values);
            filling = false;
            if (bp.CurrentRow >= 0 && bp.CurrentRow < grid.Rows.Count)
                grid.CurrentCell = grid.Rows[bp.CurrentRow].Cells[0];
            else { grid.ClearSelection(); bp.CurrentRow = -1; }
        }

        [STAThread]
        static void Main(string[] args)
        {
            if (args.Length < 2) { Console.Error.WriteLine("usage: MaxWinHost.exe <CRM database path> <plug-in .dll>"); return; }
            System.Windows.Forms.Application.Run(new HostForm(args[0], args[1]));
        }
    }
}
