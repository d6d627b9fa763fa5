namespace RALVEDORHubPushServiceClient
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
            this.grpDatabase = new System.Windows.Forms.GroupBox();
            this.grpHub = new System.Windows.Forms.GroupBox();
            this.grpMail = new System.Windows.Forms.GroupBox();
            this.lblSQLServer = new System.Windows.Forms.Label();
            this.txtSQLServer = new System.Windows.Forms.TextBox();
            this.lblDatabase = new System.Windows.Forms.Label();
            this.cboDatabase = new System.Windows.Forms.ComboBox();
            this.lblAuthentication = new System.Windows.Forms.Label();
            this.cboAuthentication = new System.Windows.Forms.ComboBox();
            this.lblUserName = new System.Windows.Forms.Label();
            this.txtUserName = new System.Windows.Forms.TextBox();
            this.lblPassword = new System.Windows.Forms.Label();
            this.txtPassword = new System.Windows.Forms.TextBox();
            this.lblMaxRecords = new System.Windows.Forms.Label();
            this.txtMaxRecords = new System.Windows.Forms.TextBox();
            this.lblDBTimeout = new System.Windows.Forms.Label();
            this.txtDBTimeout = new System.Windows.Forms.TextBox();
            this.btnTestConnection = new System.Windows.Forms.Button();
            this.btnListInstances = new System.Windows.Forms.Button();
            this.btnListDatabases = new System.Windows.Forms.Button();
            this.lblAPIKey = new System.Windows.Forms.Label();
            this.txtAPIKey = new System.Windows.Forms.TextBox();
            this.lblHubURL = new System.Windows.Forms.Label();
            this.txtHubURL = new System.Windows.Forms.TextBox();
            this.lblDataCheckInterval = new System.Windows.Forms.Label();
            this.txtDataCheckInterval = new System.Windows.Forms.TextBox();
            this.lblHubTimeout = new System.Windows.Forms.Label();
            this.txtHubTimeout = new System.Windows.Forms.TextBox();
            this.lblDataSets = new System.Windows.Forms.Label();
            this.cboDataSets = new System.Windows.Forms.ComboBox();
            this.lblProjectIDs = new System.Windows.Forms.Label();
            this.cboProjectIDs = new System.Windows.Forms.ComboBox();
            this.btnListDataSets = new System.Windows.Forms.Button();
            this.btnPushResults = new System.Windows.Forms.Button();
            this.btnListProjectIDs = new System.Windows.Forms.Button();
            this.chkMailEnabled = new System.Windows.Forms.CheckBox();
            this.chkMailSSL = new System.Windows.Forms.CheckBox();
            this.chkMailAuthenticate = new System.Windows.Forms.CheckBox();
            this.lblMailServer = new System.Windows.Forms.Label();
            this.txtMailServer = new System.Windows.Forms.TextBox();
            this.lblMailPort = new System.Windows.Forms.Label();
            this.txtMailPort = new System.Windows.Forms.TextBox();
            this.lblServiceEmail = new System.Windows.Forms.Label();
            this.txtServiceEmail = new System.Windows.Forms.TextBox();
            this.lblMailRecipients = new System.Windows.Forms.Label();
            this.txtMailRecipients = new System.Windows.Forms.TextBox();
            this.lblMailUserName = new System.Windows.Forms.Label();
            this.txtMailUserName = new System.Windows.Forms.TextBox();
            this.lblMailPassword = new System.Windows.Forms.Label();
            this.txtMailPassword = new System.Windows.Forms.TextBox();
            this.btnSave = new System.Windows.Forms.Button();
            this.btnSaveTemplate = new System.Windows.Forms.Button();
            this.chkEncryptTemplate = new System.Windows.Forms.CheckBox();
            this.btnLoadTemplate = new System.Windows.Forms.Button();
            this.btnEncrypt = new System.Windows.Forms.Button();
            this.btnDecrypt = new System.Windows.Forms.Button();
            this.grpDatabase.SuspendLayout();
            this.grpHub.SuspendLayout();
            this.grpMail.SuspendLayout();
            this.SuspendLayout();
            //
            // grpDatabase
            //
            this.grpDatabase.Controls.Add(this.lblSQLServer);
            this.grpDatabase.Controls.Add(this.txtSQLServer);
            this.grpDatabase.Controls.Add(this.lblDatabase);
            this.grpDatabase.Controls.Add(this.cboDatabase);
            this.grpDatabase.Controls.Add(this.lblAuthentication);
            this.grpDatabase.Controls.Add(this.cboAuthentication);
            this.grpDatabase.Controls.Add(this.lblUserName);
            this.grpDatabase.Controls.Add(this.txtUserName);
            this.grpDatabase.Controls.Add(this.lblPassword);
            this.grpDatabase.Controls.Add(this.txtPassword);
            this.grpDatabase.Controls.Add(this.lblMaxRecords);
            this.grpDatabase.Controls.Add(this.txtMaxRecords);
            this.grpDatabase.Controls.Add(this.lblDBTimeout);
            this.grpDatabase.Controls.Add(this.txtDBTimeout);
            this.grpDatabase.Controls.Add(this.btnTestConnection);
            this.grpDatabase.Controls.Add(this.btnListInstances);
            this.grpDatabase.Controls.Add(this.btnListDatabases);
            this.grpDatabase.Location = new System.Drawing.Point(12, 12);
            this.grpDatabase.Name = "grpDatabase";
            this.grpDatabase.Size = new System.Drawing.Size(350, 250);
            this.grpDatabase.TabStop = false;
            this.grpDatabase.Text = "Database";
            //
            // lblSQLServer
            //
            this.lblSQLServer.AutoSize = true;
            this.lblSQLServer.Location = new System.Drawing.Point(10, 25);
            this.lblSQLServer.Name = "lblSQLServer";
            this.lblSQLServer.Text = "SQL Server";
            //
            // txtSQLServer
            //
            this.txtSQLServer.Location = new System.Drawing.Point(120, 22);
            this.txtSQLServer.Name = "txtSQLServer";
            this.txtSQLServer.Size = new System.Drawing.Size(220, 20);
            //
            // lblDatabase
            //
            this.lblDatabase.AutoSize = true;
            this.lblDatabase.Location = new System.Drawing.Point(10, 52);
            this.lblDatabase.Name = "lblDatabase";
            this.lblDatabase.Text = "Database";
            //
            // cboDatabase
            //
            this.cboDatabase.Location = new System.Drawing.Point(120, 49);
            this.cboDatabase.Name = "cboDatabase";
            this.cboDatabase.Size = new System.Drawing.Size(220, 20);
            //
            // lblAuthentication
            //
            this.lblAuthentication.AutoSize = true;
            this.lblAuthentication.Location = new System.Drawing.Point(10, 79);
            this.lblAuthentication.Name = "lblAuthentication";
            this.lblAuthentication.Text = "Authentication";
            //
            // cboAuthentication
            //
            this.cboAuthentication.Location = new System.Drawing.Point(120, 76);
            this.cboAuthentication.Name = "cboAuthentication";
            this.cboAuthentication.Size = new System.Drawing.Size(220, 20);
            this.cboAuthentication.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboAuthentication.Items.AddRange(new object[] {
            "Windows",
            "SQL"});
            //
            // lblUserName
            //
            this.lblUserName.AutoSize = true;
            this.lblUserName.Location = new System.Drawing.Point(10, 106);
            this.lblUserName.Name = "lblUserName";
            this.lblUserName.Text = "User name";
            //
            // txtUserName
            //
            this.txtUserName.Location = new System.Drawing.Point(120, 103);
            this.txtUserName.Name = "txtUserName";
            this.txtUserName.Size = new System.Drawing.Size(220, 20);
            //
            // lblPassword
            //
            this.lblPassword.AutoSize = true;
            this.lblPassword.Location = new System.Drawing.Point(10, 133);
            this.lblPassword.Name = "lblPassword";
            this.lblPassword.Text = "Password";
            //
            // txtPassword
            //
            this.txtPassword.Location = new System.Drawing.Point(120, 130);
            this.txtPassword.Name = "txtPassword";
            this.txtPassword.Size = new System.Drawing.Size(220, 20);
            this.txtPassword.PasswordChar = '*';
            //
            // lblMaxRecords
            //
            this.lblMaxRecords.AutoSize = true;
            this.lblMaxRecords.Location = new System.Drawing.Point(10, 160);
            this.lblMaxRecords.Name = "lblMaxRecords";
            this.lblMaxRecords.Text = "Max records";
            //
            // txtMaxRecords
            //
            this.txtMaxRecords.Location = new System.Drawing.Point(120, 157);
            this.txtMaxRecords.Name = "txtMaxRecords";
            this.txtMaxRecords.Size = new System.Drawing.Size(220, 20);
            //
            // lblDBTimeout
            //
            this.lblDBTimeout.AutoSize = true;
            this.lblDBTimeout.Location = new System.Drawing.Point(10, 187);
            this.lblDBTimeout.Name = "lblDBTimeout";
            this.lblDBTimeout.Text = "DB timeout (s)";
            //
            // txtDBTimeout
            //
            this.txtDBTimeout.Location = new System.Drawing.Point(120, 184);
            this.txtDBTimeout.Name = "txtDBTimeout";
            this.txtDBTimeout.Size = new System.Drawing.Size(220, 20);
            //
            // btnTestConnection
            //
            this.btnTestConnection.Location = new System.Drawing.Point(10, 214);
            this.btnTestConnection.Name = "btnTestConnection";
            this.btnTestConnection.Size = new System.Drawing.Size(105, 25);
            this.btnTestConnection.Text = "Test connection";
            this.btnTestConnection.UseVisualStyleBackColor = true;
            this.btnTestConnection.Click += new System.EventHandler(this.btnTestConnection_Click);
            //
            // btnListInstances
            //
            this.btnListInstances.Location = new System.Drawing.Point(120, 214);
            this.btnListInstances.Name = "btnListInstances";
            this.btnListInstances.Size = new System.Drawing.Size(105, 25);
            this.btnListInstances.Text = "SQL instances";
            this.btnListInstances.UseVisualStyleBackColor = true;
            this.btnListInstances.Click += new System.EventHandler(this.btnListInstances_Click);
            //
            // btnListDatabases
            //
            this.btnListDatabases.Location = new System.Drawing.Point(235, 214);
            this.btnListDatabases.Name = "btnListDatabases";
            this.btnListDatabases.Size = new System.Drawing.Size(105, 25);
            this.btnListDatabases.Text = "List databases";
            this.btnListDatabases.UseVisualStyleBackColor = true;
            this.btnListDatabases.Click += new System.EventHandler(this.btnListDatabases_Click);
            //
            // grpHub
            //
            this.grpHub.Controls.Add(this.lblAPIKey);
            this.grpHub.Controls.Add(this.txtAPIKey);
            this.grpHub.Controls.Add(this.lblHubURL);
            this.grpHub.Controls.Add(this.txtHubURL);
            this.grpHub.Controls.Add(this.lblDataCheckInterval);
            this.grpHub.Controls.Add(this.txtDataCheckInterval);
            this.grpHub.Controls.Add(this.lblHubTimeout);
            this.grpHub.Controls.Add(this.txtHubTimeout);
            this.grpHub.Controls.Add(this.lblDataSets);
            this.grpHub.Controls.Add(this.cboDataSets);
            this.grpHub.Controls.Add(this.lblProjectIDs);
            this.grpHub.Controls.Add(this.cboProjectIDs);
            this.grpHub.Controls.Add(this.btnListDataSets);
            this.grpHub.Controls.Add(this.btnPushResults);
            this.grpHub.Controls.Add(this.btnListProjectIDs);
            this.grpHub.Location = new System.Drawing.Point(372, 12);
            this.grpHub.Name = "grpHub";
            this.grpHub.Size = new System.Drawing.Size(350, 250);
            this.grpHub.TabStop = false;
            this.grpHub.Text = "Hub";
            //
            // lblAPIKey
            //
            this.lblAPIKey.AutoSize = true;
            this.lblAPIKey.Location = new System.Drawing.Point(10, 25);
            this.lblAPIKey.Name = "lblAPIKey";
            this.lblAPIKey.Text = "API key";
            //
            // txtAPIKey
            //
            this.txtAPIKey.Location = new System.Drawing.Point(120, 22);
            this.txtAPIKey.Name = "txtAPIKey";
            this.txtAPIKey.Size = new System.Drawing.Size(220, 20);
            //
            // lblHubURL
            //
            this.lblHubURL.AutoSize = true;
            this.lblHubURL.Location = new System.Drawing.Point(10, 52);
            this.lblHubURL.Name = "lblHubURL";
            this.lblHubURL.Text = "Hub URL";
            //
            // txtHubURL
            //
            this.txtHubURL.Location = new System.Drawing.Point(120, 49);
            this.txtHubURL.Name = "txtHubURL";
            this.txtHubURL.Size = new System.Drawing.Size(220, 20);
            //
            // lblDataCheckInterval
            //
            this.lblDataCheckInterval.AutoSize = true;
            this.lblDataCheckInterval.Location = new System.Drawing.Point(10, 79);
            this.lblDataCheckInterval.Name = "lblDataCheckInterval";
            this.lblDataCheckInterval.Text = "Check every (ms)";
            //
            // txtDataCheckInterval
            //
            this.txtDataCheckInterval.Location = new System.Drawing.Point(120, 76);
            this.txtDataCheckInterval.Name = "txtDataCheckInterval";
            this.txtDataCheckInterval.Size = new System.Drawing.Size(220, 20);
            //
            // lblHubTimeout
            //
            this.lblHubTimeout.AutoSize = true;
            this.lblHubTimeout.Location = new System.Drawing.Point(10, 106);
            this.lblHubTimeout.Name = "lblHubTimeout";
            this.lblHubTimeout.Text = "Hub timeout (ms)";
            //
            // txtHubTimeout
            //
            this.txtHubTimeout.Location = new System.Drawing.Point(120, 103);
            this.txtHubTimeout.Name = "txtHubTimeout";
            this.txtHubTimeout.Size = new System.Drawing.Size(220, 20);
            //
            // lblDataSets
            //
            this.lblDataSets.AutoSize = true;
            this.lblDataSets.Location = new System.Drawing.Point(10, 133);
            this.lblDataSets.Name = "lblDataSets";
            this.lblDataSets.Text = "Datasets";
            //
            // cboDataSets
            //
            this.cboDataSets.Location = new System.Drawing.Point(120, 130);
            this.cboDataSets.Name = "cboDataSets";
            this.cboDataSets.Size = new System.Drawing.Size(220, 20);
            this.cboDataSets.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            //
            // lblProjectIDs
            //
            this.lblProjectIDs.AutoSize = true;
            this.lblProjectIDs.Location = new System.Drawing.Point(10, 160);
            this.lblProjectIDs.Name = "lblProjectIDs";
            this.lblProjectIDs.Text = "Project IDs";
            //
            // cboProjectIDs
            //
            this.cboProjectIDs.Location = new System.Drawing.Point(120, 157);
            this.cboProjectIDs.Name = "cboProjectIDs";
            this.cboProjectIDs.Size = new System.Drawing.Size(220, 20);
            this.cboProjectIDs.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            //
            // btnListDataSets
            //
            this.btnListDataSets.Location = new System.Drawing.Point(10, 214);
            this.btnListDataSets.Name = "btnListDataSets";
            this.btnListDataSets.Size = new System.Drawing.Size(105, 25);
            this.btnListDataSets.Text = "List datasets";
            this.btnListDataSets.UseVisualStyleBackColor = true;
            this.btnListDataSets.Click += new System.EventHandler(this.btnListDataSets_Click);
            //
            // btnPushResults
            //
            this.btnPushResults.Location = new System.Drawing.Point(120, 214);
            this.btnPushResults.Name = "btnPushResults";
            this.btnPushResults.Size = new System.Drawing.Size(105, 25);
            this.btnPushResults.Text = "Push results";
            this.btnPushResults.UseVisualStyleBackColor = true;
            this.btnPushResults.Click += new System.EventHandler(this.btnPushResults_Click);
            //
            // btnListProjectIDs
            //
            this.btnListProjectIDs.Location = new System.Drawing.Point(235, 214);
            this.btnListProjectIDs.Name = "btnListProjectIDs";
            this.btnListProjectIDs.Size = new System.Drawing.Size(105, 25);
            this.btnListProjectIDs.Text = "List project IDs";
            this.btnListProjectIDs.UseVisualStyleBackColor = true;
            this.btnListProjectIDs.Click += new System.EventHandler(this.btnListProjectIDs_Click);
            //
            // grpMail
            //
            this.grpMail.Controls.Add(this.chkMailEnabled);
            this.grpMail.Controls.Add(this.chkMailSSL);
            this.grpMail.Controls.Add(this.chkMailAuthenticate);
            this.grpMail.Controls.Add(this.lblMailServer);
            this.grpMail.Controls.Add(this.txtMailServer);
            this.grpMail.Controls.Add(this.lblMailPort);
            this.grpMail.Controls.Add(this.txtMailPort);
            this.grpMail.Controls.Add(this.lblServiceEmail);
            this.grpMail.Controls.Add(this.txtServiceEmail);
            this.grpMail.Controls.Add(this.lblMailRecipients);
            this.grpMail.Controls.Add(this.txtMailRecipients);
            this.grpMail.Controls.Add(this.lblMailUserName);
            this.grpMail.Controls.Add(this.txtMailUserName);
            this.grpMail.Controls.Add(this.lblMailPassword);
            this.grpMail.Controls.Add(this.txtMailPassword);
            this.grpMail.Location = new System.Drawing.Point(12, 268);
            this.grpMail.Name = "grpMail";
            this.grpMail.Size = new System.Drawing.Size(710, 140);
            this.grpMail.TabStop = false;
            this.grpMail.Text = "Mail";
            //
            // chkMailEnabled
            //
            this.chkMailEnabled.Location = new System.Drawing.Point(10, 22);
            this.chkMailEnabled.Name = "chkMailEnabled";
            this.chkMailEnabled.Size = new System.Drawing.Size(110, 20);
            this.chkMailEnabled.Text = "Mail enabled";
            //
            // chkMailSSL
            //
            this.chkMailSSL.Location = new System.Drawing.Point(130, 22);
            this.chkMailSSL.Name = "chkMailSSL";
            this.chkMailSSL.Size = new System.Drawing.Size(60, 20);
            this.chkMailSSL.Text = "SSL";
            //
            // chkMailAuthenticate
            //
            this.chkMailAuthenticate.Location = new System.Drawing.Point(200, 22);
            this.chkMailAuthenticate.Name = "chkMailAuthenticate";
            this.chkMailAuthenticate.Size = new System.Drawing.Size(110, 20);
            this.chkMailAuthenticate.Text = "Authenticate";
            //
            // lblMailServer
            //
            this.lblMailServer.AutoSize = true;
            this.lblMailServer.Location = new System.Drawing.Point(10, 52);
            this.lblMailServer.Name = "lblMailServer";
            this.lblMailServer.Text = "Mail server";
            //
            // txtMailServer
            //
            this.txtMailServer.Location = new System.Drawing.Point(120, 49);
            this.txtMailServer.Name = "txtMailServer";
            this.txtMailServer.Size = new System.Drawing.Size(220, 20);
            //
            // lblMailPort
            //
            this.lblMailPort.AutoSize = true;
            this.lblMailPort.Location = new System.Drawing.Point(360, 52);
            this.lblMailPort.Name = "lblMailPort";
            this.lblMailPort.Text = "Port";
            //
            // txtMailPort
            //
            this.txtMailPort.Location = new System.Drawing.Point(470, 49);
            this.txtMailPort.Name = "txtMailPort";
            this.txtMailPort.Size = new System.Drawing.Size(220, 20);
            //
            // lblServiceEmail
            //
            this.lblServiceEmail.AutoSize = true;
            this.lblServiceEmail.Location = new System.Drawing.Point(10, 79);
            this.lblServiceEmail.Name = "lblServiceEmail";
            this.lblServiceEmail.Text = "Sender";
            //
            // txtServiceEmail
            //
            this.txtServiceEmail.Location = new System.Drawing.Point(120, 76);
            this.txtServiceEmail.Name = "txtServiceEmail";
            this.txtServiceEmail.Size = new System.Drawing.Size(220, 20);
            //
            // lblMailRecipients
            //
            this.lblMailRecipients.AutoSize = true;
            this.lblMailRecipients.Location = new System.Drawing.Point(360, 79);
            this.lblMailRecipients.Name = "lblMailRecipients";
            this.lblMailRecipients.Text = "Recipients";
            //
            // txtMailRecipients
            //
            this.txtMailRecipients.Location = new System.Drawing.Point(470, 76);
            this.txtMailRecipients.Name = "txtMailRecipients";
            this.txtMailRecipients.Size = new System.Drawing.Size(220, 20);
            //
            // lblMailUserName
            //
            this.lblMailUserName.AutoSize = true;
            this.lblMailUserName.Location = new System.Drawing.Point(10, 106);
            this.lblMailUserName.Name = "lblMailUserName";
            this.lblMailUserName.Text = "User name";
            //
            // txtMailUserName
            //
            this.txtMailUserName.Location = new System.Drawing.Point(120, 103);
            this.txtMailUserName.Name = "txtMailUserName";
            this.txtMailUserName.Size = new System.Drawing.Size(220, 20);
            //
            // lblMailPassword
            //
            this.lblMailPassword.AutoSize = true;
            this.lblMailPassword.Location = new System.Drawing.Point(360, 106);
            this.lblMailPassword.Name = "lblMailPassword";
            this.lblMailPassword.Text = "Password";
            //
            // txtMailPassword
            //
            this.txtMailPassword.Location = new System.Drawing.Point(470, 103);
            this.txtMailPassword.Name = "txtMailPassword";
            this.txtMailPassword.Size = new System.Drawing.Size(220, 20);
            this.txtMailPassword.PasswordChar = '*';
            //
            // btnSave
            //
            this.btnSave.Location = new System.Drawing.Point(12, 420);
            this.btnSave.Name = "btnSave";
            this.btnSave.Size = new System.Drawing.Size(100, 25);
            this.btnSave.Text = "Save";
            this.btnSave.UseVisualStyleBackColor = true;
            this.btnSave.Click += new System.EventHandler(this.btnSave_Click);
            //
            // btnSaveTemplate
            //
            this.btnSaveTemplate.Location = new System.Drawing.Point(118, 420);
            this.btnSaveTemplate.Name = "btnSaveTemplate";
            this.btnSaveTemplate.Size = new System.Drawing.Size(110, 25);
            this.btnSaveTemplate.Text = "Save template...";
            this.btnSaveTemplate.UseVisualStyleBackColor = true;
            this.btnSaveTemplate.Click += new System.EventHandler(this.btnSaveTemplate_Click);
            //
            // chkEncryptTemplate
            //
            this.chkEncryptTemplate.Location = new System.Drawing.Point(234, 423);
            this.chkEncryptTemplate.Name = "chkEncryptTemplate";
            this.chkEncryptTemplate.Size = new System.Drawing.Size(90, 20);
            this.chkEncryptTemplate.Text = "Encrypted";
            //
            // btnLoadTemplate
            //
            this.btnLoadTemplate.Location = new System.Drawing.Point(330, 420);
            this.btnLoadTemplate.Name = "btnLoadTemplate";
            this.btnLoadTemplate.Size = new System.Drawing.Size(110, 25);
            this.btnLoadTemplate.Text = "Load template...";
            this.btnLoadTemplate.UseVisualStyleBackColor = true;
            this.btnLoadTemplate.Click += new System.EventHandler(this.btnLoadTemplate_Click);
            //
            // btnEncrypt
            //
            this.btnEncrypt.Location = new System.Drawing.Point(492, 420);
            this.btnEncrypt.Name = "btnEncrypt";
            this.btnEncrypt.Size = new System.Drawing.Size(110, 25);
            this.btnEncrypt.Text = "Encrypt settings";
            this.btnEncrypt.UseVisualStyleBackColor = true;
            this.btnEncrypt.Click += new System.EventHandler(this.btnEncrypt_Click);
            //
            // btnDecrypt
            //
            this.btnDecrypt.Location = new System.Drawing.Point(608, 420);
            this.btnDecrypt.Name = "btnDecrypt";
            this.btnDecrypt.Size = new System.Drawing.Size(110, 25);
            this.btnDecrypt.Text = "Decrypt settings";
            this.btnDecrypt.UseVisualStyleBackColor = true;
            this.btnDecrypt.Click += new System.EventHandler(this.btnDecrypt_Click);
            //
            // Form1
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(734, 457);
            this.Controls.Add(this.btnSave);
            this.Controls.Add(this.btnSaveTemplate);
            this.Controls.Add(this.chkEncryptTemplate);
            this.Controls.Add(this.btnLoadTemplate);
            this.Controls.Add(this.btnEncrypt);
            this.Controls.Add(this.btnDecrypt);
            this.Controls.Add(this.grpMail);
            this.Controls.Add(this.grpHub);
            this.Controls.Add(this.grpDatabase);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.Name = "Form1";
            this.Text = "RALVEDOR Hub Push Service Configuration";
            this.grpDatabase.ResumeLayout(false);
            this.grpDatabase.PerformLayout();
            this.grpHub.ResumeLayout(false);
            this.grpHub.PerformLayout();
            this.grpMail.ResumeLayout(false);
            this.grpMail.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.GroupBox grpDatabase;
        private System.Windows.Forms.GroupBox grpHub;
        private System.Windows.Forms.GroupBox grpMail;
        private System.Windows.Forms.Label lblSQLServer;
        private System.Windows.Forms.TextBox txtSQLServer;
        private System.Windows.Forms.Label lblDatabase;
        private System.Windows.Forms.ComboBox cboDatabase;
        private System.Windows.Forms.Label lblAuthentication;
        private System.Windows.Forms.ComboBox cboAuthentication;
        private System.Windows.Forms.Label lblUserName;
        private System.Windows.Forms.TextBox txtUserName;
        private System.Windows.Forms.Label lblPassword;
        private System.Windows.Forms.TextBox txtPassword;
        private System.Windows.Forms.Label lblMaxRecords;
        private System.Windows.Forms.TextBox txtMaxRecords;
        private System.Windows.Forms.Label lblDBTimeout;
        private System.Windows.Forms.TextBox txtDBTimeout;
        private System.Windows.Forms.Button btnTestConnection;
        private System.Windows.Forms.Button btnListInstances;
        private System.Windows.Forms.Button btnListDatabases;
        private System.Windows.Forms.Label lblAPIKey;
        private System.Windows.Forms.TextBox txtAPIKey;
        private System.Windows.Forms.Label lblHubURL;
        private System.Windows.Forms.TextBox txtHubURL;
        private System.Windows.Forms.Label lblDataCheckInterval;
        private System.Windows.Forms.TextBox txtDataCheckInterval;
        private System.Windows.Forms.Label lblHubTimeout;
        private System.Windows.Forms.TextBox txtHubTimeout;
        private System.Windows.Forms.Label lblDataSets;
        private System.Windows.Forms.ComboBox cboDataSets;
        private System.Windows.Forms.Label lblProjectIDs;
        private System.Windows.Forms.ComboBox cboProjectIDs;
        private System.Windows.Forms.Button btnListDataSets;
        private System.Windows.Forms.Button btnPushResults;
        private System.Windows.Forms.Button btnListProjectIDs;
        private System.Windows.Forms.CheckBox chkMailEnabled;
        private System.Windows.Forms.CheckBox chkMailSSL;
        private System.Windows.Forms.CheckBox chkMailAuthenticate;
        private System.Windows.Forms.Label lblMailServer;
        private System.Windows.Forms.TextBox txtMailServer;
        private System.Windows.Forms.Label lblMailPort;
        private System.Windows.Forms.TextBox txtMailPort;
        private System.Windows.Forms.Label lblServiceEmail;
        private System.Windows.Forms.TextBox txtServiceEmail;
        private System.Windows.Forms.Label lblMailRecipients;
        private System.Windows.Forms.TextBox txtMailRecipients;
        private System.Windows.Forms.Label lblMailUserName;
        private System.Windows.Forms.TextBox txtMailUserName;
        private System.Windows.Forms.Label lblMailPassword;
        private System.Windows.Forms.TextBox txtMailPassword;
        private System.Windows.Forms.Button btnSave;
        private System.Windows.Forms.Button btnSaveTemplate;
        private System.Windows.Forms.CheckBox chkEncryptTemplate;
        private System.Windows.Forms.Button btnLoadTemplate;
        private System.Windows.Forms.Button btnEncrypt;
        private System.Windows.Forms.Button btnDecrypt;
    }
}
