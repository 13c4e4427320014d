namespace IxneDor.Dialogs
{
    partial class CustomizationDetailDlg
    {
        private System.Windows.Forms.TreeView treeViewResources;
        private System.Windows.Forms.Label labelSearch;
        private System.Windows.Forms.TextBox textBoxSearch;
        private System.Windows.Forms.Button buttonSearch;
        private System.Windows.Forms.Label labelFound;
        private System.Windows.Forms.DataGridView dataGridViewResources;
        private System.Windows.Forms.DataGridViewTextBoxColumn columnID;
        private System.Windows.Forms.DataGridViewTextBoxColumn columnModule;
        private System.Windows.Forms.DataGridViewTextBoxColumn columnCategory;
        private System.Windows.Forms.DataGridViewTextBoxColumn columnDefault;
        private System.Windows.Forms.DataGridViewTextBoxColumn columnCustom;
        private System.Windows.Forms.DataGridViewTextBoxColumn columnComment;
        private System.Windows.Forms.Button buttonClose;

        private void InitializeComponent()
        {
            this.treeViewResources = new System.Windows.Forms.TreeView();
            this.labelSearch = new System.Windows.Forms.Label();
            this.textBoxSearch = new System.Windows.Forms.TextBox();
            this.buttonSearch = new System.Windows.Forms.Button();
            this.labelFound = new System.Windows.Forms.Label();
            this.dataGridViewResources = new System.Windows.Forms.DataGridView();
            this.columnID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.columnModule = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.columnCategory = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.columnDefault = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.columnCustom = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.columnComment = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.buttonClose = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridViewResources)).BeginInit();
            this.SuspendLayout();
            // 
            // treeViewResources
            // 
            this.treeViewResources.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left)));
            this.treeViewResources.HideSelection = false;
            this.treeViewResources.Location = new System.Drawing.Point(12, 42);
            this.treeViewResources.Name = "treeViewResources";
            this.treeViewResources.Size = new System.Drawing.Size(200, 440);
            this.treeViewResources.TabIndex = 3;
            this.treeViewResources.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.treeViewResources_AfterSelect);
            // 
            // labelSearch
            // 
            this.labelSearch.AutoSize = true;
            this.labelSearch.Location = new System.Drawing.Point(12, 15);
            this.labelSearch.Name = "labelSearch";
            this.labelSearch.Text = "Search:";
            // 
            // textBoxSearch
            // 
            this.textBoxSearch.Location = new System.Drawing.Point(70, 12);
            this.textBoxSearch.Name = "textBoxSearch";
            this.textBoxSearch.Size = new System.Drawing.Size(260, 20);
            this.textBoxSearch.TabIndex = 0;
            // 
            // buttonSearch
            // 
            this.buttonSearch.Location = new System.Drawing.Point(338, 10);
            this.buttonSearch.Name = "buttonSearch";
            this.buttonSearch.Size = new System.Drawing.Size(75, 23);
            this.buttonSearch.TabIndex = 1;
            this.buttonSearch.Text = "Find";
            this.buttonSearch.Click += new System.EventHandler(this.buttonSearch_Click);
            // 
            // labelFound
            // 
            this.labelFound.AutoSize = true;
            this.labelFound.Location = new System.Drawing.Point(424, 15);
            this.labelFound.Name = "labelFound";
            this.labelFound.Text = "";
            // 
            // dataGridViewResources
            // 
            this.dataGridViewResources.AllowUserToAddRows = false;
            this.dataGridViewResources.AllowUserToDeleteRows = false;
            this.dataGridViewResources.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.dataGridViewResources.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dataGridViewResources.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.columnID,
            this.columnModule,
            this.columnCategory,
            this.columnDefault,
            this.columnCustom,
            this.columnComment});
            this.dataGridViewResources.Location = new System.Drawing.Point(220, 42);
            this.dataGridViewResources.Name = "dataGridViewResources";
            this.dataGridViewResources.Size = new System.Drawing.Size(652, 440);
            this.dataGridViewResources.TabIndex = 2;
            this.dataGridViewResources.CellEndEdit += new System.Windows.Forms.DataGridViewCellEventHandler(this.dataGridViewResources_CellEndEdit);
            // 
            // columnID
            // 
            this.columnID.HeaderText = "ID";
            this.columnID.Name = "columnID";
            this.columnID.ReadOnly = true;
            this.columnID.Width = 60;
            // 
            // columnModule
            // 
            this.columnModule.HeaderText = "Module";
            this.columnModule.Name = "columnModule";
            this.columnModule.ReadOnly = true;
            this.columnModule.Width = 80;
            // 
            // columnCategory
            // 
            this.columnCategory.HeaderText = "Category";
            this.columnCategory.Name = "columnCategory";
            this.columnCategory.ReadOnly = true;
            this.columnCategory.Width = 80;
            // 
            // columnDefault
            // 
            this.columnDefault.HeaderText = "Default";
            this.columnDefault.Name = "columnDefault";
            this.columnDefault.ReadOnly = true;
            this.columnDefault.Width = 140;
            // 
            // columnCustom
            // 
            this.columnCustom.HeaderText = "Custom Value";
            this.columnCustom.Name = "columnCustom";
            this.columnCustom.Width = 140;
            // 
            // columnComment
            // 
            this.columnComment.HeaderText = "Comment";
            this.columnComment.Name = "columnComment";
            this.columnComment.Width = 100;
            // 
            // buttonClose
            // 
            this.buttonClose.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.buttonClose.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.buttonClose.Location = new System.Drawing.Point(797, 492);
            this.buttonClose.Name = "buttonClose";
            this.buttonClose.Size = new System.Drawing.Size(75, 23);
            this.buttonClose.TabIndex = 4;
            this.buttonClose.Text = "Close";
            // 
            // CustomizationDetailDlg
            // 
            this.AcceptButton = this.buttonSearch;
            this.CancelButton = this.buttonClose;
            this.ClientSize = new System.Drawing.Size(884, 527);
            this.Controls.Add(this.labelSearch);
            this.Controls.Add(this.textBoxSearch);
            this.Controls.Add(this.buttonSearch);
            this.Controls.Add(this.labelFound);
            this.Controls.Add(this.treeViewResources);
            this.Controls.Add(this.dataGridViewResources);
            this.Controls.Add(this.buttonClose);
            this.MinimizeBox = false;
            this.Name = "CustomizationDetailDlg";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Advanced Customization";
            ((System.ComponentModel.ISupportInitialize)(this.dataGridViewResources)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
