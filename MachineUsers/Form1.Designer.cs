namespace MachineUsers
{
    partial class Form1
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.lblComputer = new System.Windows.Forms.Label();
            this.txtComputer = new System.Windows.Forms.TextBox();
            this.lblDomain = new System.Windows.Forms.Label();
            this.txtDomain = new System.Windows.Forms.TextBox();
            this.lblSearchIn = new System.Windows.Forms.Label();
            this.cmbDomain = new System.Windows.Forms.ComboBox();
            this.lblFindUser = new System.Windows.Forms.Label();
            this.txtFindUser = new System.Windows.Forms.TextBox();
            this.cmdGetUsers = new System.Windows.Forms.Button();
            this.lsvGroups = new System.Windows.Forms.ListView();
            this.colUser = new System.Windows.Forms.ColumnHeader();
            this.colGroups = new System.Windows.Forms.ColumnHeader();
            this.cmdOk = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // lblComputer
            // 
            this.lblComputer.AutoSize = true;
            this.lblComputer.Location = new System.Drawing.Point(12, 15);
            this.lblComputer.Name = "lblComputer";
            this.lblComputer.Size = new System.Drawing.Size(55, 13);
            this.lblComputer.TabIndex = 0;
            this.lblComputer.Text = "Computer:";
            // 
            // txtComputer
            // 
            this.txtComputer.Location = new System.Drawing.Point(80, 12);
            this.txtComputer.Name = "txtComputer";
            this.txtComputer.ReadOnly = true;
            this.txtComputer.Size = new System.Drawing.Size(150, 20);
            this.txtComputer.TabIndex = 1;
            // 
            // lblDomain
            // 
            this.lblDomain.AutoSize = true;
            this.lblDomain.Location = new System.Drawing.Point(250, 15);
            this.lblDomain.Name = "lblDomain";
            this.lblDomain.Size = new System.Drawing.Size(46, 13);
            this.lblDomain.TabIndex = 2;
            this.lblDomain.Text = "Domain:";
            // 
            // txtDomain
            // 
            this.txtDomain.Location = new System.Drawing.Point(310, 12);
            this.txtDomain.Name = "txtDomain";
            this.txtDomain.ReadOnly = true;
            this.txtDomain.Size = new System.Drawing.Size(150, 20);
            this.txtDomain.TabIndex = 3;
            // 
            // lblSearchIn
            // 
            this.lblSearchIn.AutoSize = true;
            this.lblSearchIn.Location = new System.Drawing.Point(12, 45);
            this.lblSearchIn.Name = "lblSearchIn";
            this.lblSearchIn.Size = new System.Drawing.Size(56, 13);
            this.lblSearchIn.TabIndex = 4;
            this.lblSearchIn.Text = "Search in:";
            // 
            // cmbDomain
            // 
            this.cmbDomain.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbDomain.FormattingEnabled = true;
            this.cmbDomain.Location = new System.Drawing.Point(80, 42);
            this.cmbDomain.Name = "cmbDomain";
            this.cmbDomain.Size = new System.Drawing.Size(150, 21);
            this.cmbDomain.TabIndex = 5;
            // 
            // lblFindUser
            // 
            this.lblFindUser.AutoSize = true;
            this.lblFindUser.Location = new System.Drawing.Point(250, 45);
            this.lblFindUser.Name = "lblFindUser";
            this.lblFindUser.Size = new System.Drawing.Size(52, 13);
            this.lblFindUser.TabIndex = 6;
            this.lblFindUser.Text = "Find user:";
            // 
            // txtFindUser
            // 
            this.txtFindUser.Location = new System.Drawing.Point(310, 42);
            this.txtFindUser.Name = "txtFindUser";
            this.txtFindUser.Size = new System.Drawing.Size(150, 20);
            this.txtFindUser.TabIndex = 7;
            // 
            // cmdGetUsers
            // 
            this.cmdGetUsers.Location = new System.Drawing.Point(470, 40);
            this.cmdGetUsers.Name = "cmdGetUsers";
            this.cmdGetUsers.Size = new System.Drawing.Size(82, 23);
            this.cmdGetUsers.TabIndex = 8;
            this.cmdGetUsers.Text = "Get Users";
            this.cmdGetUsers.UseVisualStyleBackColor = true;
            this.cmdGetUsers.Click += new System.EventHandler(this.cmdGetUsers_Click);
            // 
            // lsvGroups
            // 
            this.lsvGroups.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.colUser,
            this.colGroups});
            this.lsvGroups.FullRowSelect = true;
            this.lsvGroups.HideSelection = false;
            this.lsvGroups.Location = new System.Drawing.Point(12, 75);
            this.lsvGroups.MultiSelect = false;
            this.lsvGroups.Name = "lsvGroups";
            this.lsvGroups.Size = new System.Drawing.Size(540, 280);
            this.lsvGroups.TabIndex = 9;
            this.lsvGroups.UseCompatibleStateImageBehavior = false;
            this.lsvGroups.View = System.Windows.Forms.View.Details;
            // 
            // colUser
            // 
            this.colUser.Text = "User";
            // 
            // colGroups
            // 
            this.colGroups.Text = "Groups";
            // 
            // cmdOk
            // 
            this.cmdOk.Location = new System.Drawing.Point(396, 365);
            this.cmdOk.Name = "cmdOk";
            this.cmdOk.Size = new System.Drawing.Size(75, 23);
            this.cmdOk.TabIndex = 10;
            this.cmdOk.Text = "OK";
            this.cmdOk.UseVisualStyleBackColor = true;
            this.cmdOk.Click += new System.EventHandler(this.cmdOk_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.Location = new System.Drawing.Point(477, 365);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(75, 23);
            this.cmdCancel.TabIndex = 11;
            this.cmdCancel.Text = "Cancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // Form1
            // 
            this.AcceptButton = this.cmdGetUsers;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.cmdCancel;
            this.ClientSize = new System.Drawing.Size(564, 400);
            this.Controls.Add(this.lblComputer);
            this.Controls.Add(this.txtComputer);
            this.Controls.Add(this.lblDomain);
            this.Controls.Add(this.txtDomain);
            this.Controls.Add(this.lblSearchIn);
            this.Controls.Add(this.cmbDomain);
            this.Controls.Add(this.lblFindUser);
            this.Controls.Add(this.txtFindUser);
            this.Controls.Add(this.cmdGetUsers);
            this.Controls.Add(this.lsvGroups);
            this.Controls.Add(this.cmdOk);
            this.Controls.Add(this.cmdCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "Form1";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Select User";
            this.Load += new System.EventHandler(this.Form1_Load);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Label lblComputer;
        private System.Windows.Forms.TextBox txtComputer;
        private System.Windows.Forms.Label lblDomain;
        private System.Windows.Forms.TextBox txtDomain;
        private System.Windows.Forms.Label lblSearchIn;
        private System.Windows.Forms.ComboBox cmbDomain;
        private System.Windows.Forms.Label lblFindUser;
        private System.Windows.Forms.TextBox txtFindUser;
        private System.Windows.Forms.Button cmdGetUsers;
        private System.Windows.Forms.ListView lsvGroups;
        private System.Windows.Forms.ColumnHeader colUser;
        private System.Windows.Forms.ColumnHeader colGroups;
        private System.Windows.Forms.Button cmdOk;
        private System.Windows.Forms.Button cmdCancel;
    }
}
