/*
 * A settings window for a push service: it fills its controls from the config file that a
 * ServiceConfigurationManager points at, and writes every control back through that manager on
 * Save. Each database or hub button builds a new SQLCommunicator from the connection fields as
 * they stand, so unsaved edits are used straight away. The manager and the service's config path,
 * captured once at start, are the only state the handlers share. Loading a template briefly
 * repoints the manager, and the service path is then restored, so Save, Encrypt and Decrypt always
 * target the service's own file.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Net;
using System.Windows.Forms;

namespace RALVEDORHubPushServiceClient
{
    /// <summary>
    /// The configuration window: shows and saves the service's database, hub and mail settings,
    /// and reaches each query of SQLCommunicator and each file job of ServiceConfigurationManager.
    /// </summary>
    public partial class Form1 : Form
    {
        private readonly ServiceConfigurationManager cfg;
        /// <summary>
        /// Captured once at construction, so LoadTemplate can restore the manager's path after
        /// reading a template.
        /// </summary>
        private readonly string serviceConfigPath;

        public Form1()
        {
            // Must run before PopulateConfiguration, which writes into the controls this creates.
            InitializeComponent();
            cfg = new ServiceConfigurationManager();
            serviceConfigPath = cfg.ApplicationConfigPath;
            PopulateConfiguration();
        }

        /// <summary>
        /// Fills the window from the file that the configuration manager points at: the service's
        /// own config, or a template while LoadTemplate runs.
        /// </summary>
        public void PopulateConfiguration()
        {
            Dictionary<string, string> db = cfg.ReadDatabaseSettings();
            txtSQLServer.Text = Setting(db, "ServiceSQLServer");
            cboDatabase.Text = Setting(db, "ServiceDatabase");
            // Any stored value other than exactly "SQL", including a missing one, selects Windows,
            // so the drop-down always has a selection that btnSave_Click and Communicator can
            // cast.
            cboAuthentication.SelectedItem = Setting(db, "ServiceAuthentication") == "SQL" ? "SQL" : "Windows";
            txtUserName.Text = Setting(db, "ServiceUserName");
            txtPassword.Text = Setting(db, "ServicePassword");
            txtMaxRecords.Text = Setting(db, "ServiceMaxRecords");
            txtDBTimeout.Text = Setting(db, "DBTimeout");

            Dictionary<string, string> hub = cfg.ReadHubAPISettings();
            txtAPIKey.Text = Setting(hub, "APIKey");
            txtHubURL.Text = Setting(hub, "RALVEDORHubURL");
            txtDataCheckInterval.Text = Setting(hub, "DataCheckInterval");
            txtHubTimeout.Text = Setting(hub, "HubTimeout");

            Dictionary<string, string> mail = cfg.ReadNotificationSettings();
            // Only the exact text "True" checks the box, which matches what bool.ToString writes
            // in btnSave_Click; a stored "true" would leave it unchecked.
            chkMailEnabled.Checked = Setting(mail, "MailEnabled") == "True";
            txtMailServer.Text = Setting(mail, "MailServer");
            txtMailPort.Text = Setting(mail, "MailPort");
            txtServiceEmail.Text = Setting(mail, "ServiceEmail");
            chkMailSSL.Checked = Setting(mail, "MailSSL") == "True";
            txtMailRecipients.Text = Setting(mail, "MailRecipients");
            chkMailAuthenticate.Checked = Setting(mail, "MailAuthenticate") == "True";
            txtMailUserName.Text = Setting(mail, "MailUserName");
            txtMailPassword.Text = Setting(mail, "MailPassword");
        }

        /// <summary>
        /// The settings are read as stored XML, so escaped characters such as &lt; are shown plain,
        /// and a value that is only whitespace (an empty one as Mono writes it) is shown empty.
        /// </summary>
        private static string Setting(Dictionary<string, string> settings, string key)
        {
            string value;
            // A missing key gives "". A stored "a &amp; b" comes back as "a & b".
            value = settings.TryGetValue(key, out value) ? WebUtility.HtmlDecode(value) : "";
            return string.IsNullOrWhiteSpace(value) ? "" : value;
        }

        private SQLCommunicator Communicator()
        {
            // SQL authentication uses the constructor that takes credentials; otherwise only
            // server and database are passed.
            if ((string)cboAuthentication.SelectedItem == "SQL")
                return new SQLCommunicator(txtSQLServer.Text, cboDatabase.Text, txtUserName.Text, txtPassword.Text);
            return new SQLCommunicator(txtSQLServer.Text, cboDatabase.Text);
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            // Each key mirrors one read in PopulateConfiguration, and values go out exactly as
            // typed, without number checks; checkboxes are saved as "True" or "False".
            var settings = new Dictionary<string, string>
            {
                { "ServiceSQLServer", txtSQLServer.Text }, { "ServiceDatabase", cboDatabase.Text },
                { "ServiceAuthentication", (string)cboAuthentication.SelectedItem }, { "ServiceUserName", txtUserName.Text },
                { "ServicePassword", txtPassword.Text }, { "ServiceMaxRecords", txtMaxRecords.Text },
                { "DBTimeout", txtDBTimeout.Text }, { "APIKey", txtAPIKey.Text }, { "RALVEDORHubURL", txtHubURL.Text },
                { "DataCheckInterval", txtDataCheckInterval.Text }, { "HubTimeout", txtHubTimeout.Text },
                { "MailEnabled", chkMailEnabled.Checked.ToString() }, { "MailServer", txtMailServer.Text },
                { "MailPort", txtMailPort.Text }, { "ServiceEmail", txtServiceEmail.Text },
                { "MailSSL", chkMailSSL.Checked.ToString() }, { "MailRecipients", txtMailRecipients.Text },
                { "MailAuthenticate", chkMailAuthenticate.Checked.ToString() }, { "MailUserName", txtMailUserName.Text },
                { "MailPassword", txtMailPassword.Text }
            };
            cfg.SaveSectionSettings(settings);
        }

        private void btnTestConnection_Click(object sender, EventArgs e)
        {
            // Only success is reported here; a false result shows nothing.
            if (Communicator().TestConnection())
                MessageBox.Show("Connection succeeded.", "Test connection");
        }

        private void btnListInstances_Click(object sender, EventArgs e)
        {
            try
            {
                var instances = new List<string>();
                foreach (DataRow row in Communicator().ListSqlInstances().Rows)
                    instances.Add(row["ServerName"] + "\\" + row["InstanceName"]);
                // With no rows the message box is shown empty.
                MessageBox.Show(string.Join(Environment.NewLine, instances), "SQL instances");
            }
            catch (Exception x)
            {
                MessageBox.Show(x.Message, "SQL instance enumeration failed", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void btnListDatabases_Click(object sender, EventArgs e)
        {
            // Cleared first so repeated clicks do not duplicate names; the first column of each
            // row is taken as the database name.
            cboDatabase.Items.Clear();
            foreach (DataRow row in Communicator().ListSQLDatabases().Rows)
                cboDatabase.Items.Add(row[0].ToString());
        }

        private void btnListDataSets_Click(object sender, EventArgs e)
        {
            Dictionary<string, string> dataSets = Communicator().ListDataSets();
            // A BindingSource over the dictionary lists its key/value pairs, so the value is
            // displayed and the key becomes SelectedValue; an empty result leaves the list with no
            // source.
            cboDataSets.DataSource = dataSets.Count > 0 ? new BindingSource(dataSets, null) : null;
            cboDataSets.DisplayMember = "Value";
            cboDataSets.ValueMember = "Key";
        }

        private void btnPushResults_Click(object sender, EventArgs e)
        {
            // SelectedValue is the dictionary key, e.g. "12", which becomes 12; it is null when no
            // dataset is listed, and then nothing happens.
            if (cboDataSets.SelectedValue != null)
                MessageBox.Show(Communicator().GetPushResults(Convert.ToInt32(cboDataSets.SelectedValue)), "Push results for " + cboDataSets.Text);
        }

        private void btnListProjectIDs_Click(object sender, EventArgs e)
        {
            cboProjectIDs.Items.Clear();
            // Cleared before refilling so a second click does not duplicate the IDs.
            cboProjectIDs.Items.AddRange(Communicator().ListProjectIDs().ToArray());
        }

        private void btnSaveTemplate_Click(object sender, EventArgs e)
        {
            using (var dialog = new SaveFileDialog { Filter = "Configuration files (*.config)|*.config|All files (*.*)|*.*" })
            {
                if (dialog.ShowDialog(this) == DialogResult.OK)
                    cfg.SaveTemplate(serviceConfigPath, dialog.FileName, chkEncryptTemplate.Checked);
            }
        }

        private void btnLoadTemplate_Click(object sender, EventArgs e)
        {
            using (var dialog = new OpenFileDialog { Filter = "Configuration files (*.config)|*.config|All files (*.*)|*.*" })
            {
                if (dialog.ShowDialog(this) == DialogResult.OK)
                    LoadTemplate(dialog.FileName);
            }
        }

        /// <summary>
        /// PopulateConfiguration reads the manager's file, so it points at the template while the
        /// window is filled, and at the service's config again for the next save.
        /// </summary>
        internal void LoadTemplate(string fileName)
        {
            // The manager's reads follow ApplicationConfigPath, so it is set to the template
            // first.
            cfg.ApplicationConfigPath = fileName;
            cfg.LoadTemplate(this, fileName);
            // Restored so later saves go to the service's config rather than the template.
            cfg.ApplicationConfigPath = serviceConfigPath;
        }

        private void btnEncrypt_Click(object sender, EventArgs e)
        {
            // Encrypt and Decrypt both act on the applicationSettings section of the service's
            // file, even after a template has been loaded.
            cfg.ProtectSection(serviceConfigPath, "applicationSettings");
        }

        private void btnDecrypt_Click(object sender, EventArgs e)
        {
            cfg.UnProtectSection(serviceConfigPath, "applicationSettings");
        }
    }
}
