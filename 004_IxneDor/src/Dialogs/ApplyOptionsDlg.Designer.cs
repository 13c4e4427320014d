namespace IxneDor.Dialogs
{
    partial class ApplyOptionsDlg
    {
        private System.Windows.Forms.CheckBox checkBoxSaveToAB;
        private System.Windows.Forms.CheckBox checkBoxSaveToXML;
        private System.Windows.Forms.TextBox textBoxFileName;
        private System.Windows.Forms.Button buttonBrowse;
        private System.Windows.Forms.CheckBox checkBoxModifiedOnly;
        private System.Windows.Forms.CheckBox checkBoxOverwrite;
        private System.Windows.Forms.Button buttonOK;
        private System.Windows.Forms.Button buttonCancel;

        private void InitializeComponent()
        {
            this.checkBoxSaveToAB = new System.Windows.Forms.CheckBox();
            this.checkBoxSaveToXML = new System.Windows.Forms.CheckBox();
            this.textBoxFileName = new System.Windows.Forms.TextBox();
            this.buttonBrowse = new System.Windows.Forms.Button();
            this.checkBoxModifiedOnly = new System.Windows.Forms.CheckBox();
            this.checkBoxOverwrite = new System.Windows.Forms.CheckBox();
            this.buttonOK = new System.Windows.Forms.Button();
            this.buttonCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // checkBoxSaveToAB
            // 
            this.checkBoxSaveToAB.AutoSize = true;
            this.checkBoxSaveToAB.Location = new System.Drawing.Point(12, 12);
            this.checkBoxSaveToAB.Name = "checkBoxSaveToAB";
            this.checkBoxSaveToAB.TabIndex = 0;
            this.checkBoxSaveToAB.Text = "Save to the open address book";
            // 
            // checkBoxSaveToXML
            // 
            this.checkBoxSaveToXML.AutoSize = true;
            this.checkBoxSaveToXML.Location = new System.Drawing.Point(12, 38);
            this.checkBoxSaveToXML.Name = "checkBoxSaveToXML";
            this.checkBoxSaveToXML.TabIndex = 1;
            this.checkBoxSaveToXML.Text = "Save to an XML file:";
            this.checkBoxSaveToXML.CheckedChanged += new System.EventHandler(this.checkBoxSaveToXML_CheckedChanged);
            // 
            // textBoxFileName
            // 
            this.textBoxFileName.Location = new System.Drawing.Point(30, 62);
            this.textBoxFileName.Name = "textBoxFileName";
            this.textBoxFileName.Size = new System.Drawing.Size(312, 20);
            this.textBoxFileName.TabIndex = 2;
            // 
            // buttonBrowse
            // 
            this.buttonBrowse.Location = new System.Drawing.Point(350, 60);
            this.buttonBrowse.Name = "buttonBrowse";
            this.buttonBrowse.Size = new System.Drawing.Size(75, 23);
            this.buttonBrowse.TabIndex = 3;
            this.buttonBrowse.Text = "Browse...";
            this.buttonBrowse.Click += new System.EventHandler(this.buttonBrowse_Click);
            // 
            // checkBoxModifiedOnly
            // 
            this.checkBoxModifiedOnly.AutoSize = true;
            this.checkBoxModifiedOnly.Location = new System.Drawing.Point(12, 96);
            this.checkBoxModifiedOnly.Name = "checkBoxModifiedOnly";
            this.checkBoxModifiedOnly.TabIndex = 4;
            this.checkBoxModifiedOnly.Text = "Modified entries only";
            // 
            // checkBoxOverwrite
            // 
            this.checkBoxOverwrite.AutoSize = true;
            this.checkBoxOverwrite.Checked = true;
            this.checkBoxOverwrite.Location = new System.Drawing.Point(12, 120);
            this.checkBoxOverwrite.Name = "checkBoxOverwrite";
            this.checkBoxOverwrite.TabIndex = 5;
            this.checkBoxOverwrite.Text = "Overwrite an existing XML file";
            // 
            // buttonOK
            // 
            this.buttonOK.Location = new System.Drawing.Point(269, 152);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new System.Drawing.Size(75, 23);
            this.buttonOK.TabIndex = 6;
            this.buttonOK.Text = "OK";
            this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
            // 
            // buttonCancel
            // 
            this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.buttonCancel.Location = new System.Drawing.Point(350, 152);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(75, 23);
            this.buttonCancel.TabIndex = 7;
            this.buttonCancel.Text = "Cancel";
            // 
            // ApplyOptionsDlg
            // 
            this.AcceptButton = this.buttonOK;
            this.CancelButton = this.buttonCancel;
            this.ClientSize = new System.Drawing.Size(437, 187);
            this.Controls.Add(this.checkBoxSaveToAB);
            this.Controls.Add(this.checkBoxSaveToXML);
            this.Controls.Add(this.textBoxFileName);
            this.Controls.Add(this.buttonBrowse);
            this.Controls.Add(this.checkBoxModifiedOnly);
            this.Controls.Add(this.checkBoxOverwrite);
            this.Controls.Add(this.buttonOK);
            this.Controls.Add(this.buttonCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ApplyOptionsDlg";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Save Customization";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
