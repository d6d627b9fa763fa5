/*
 * Tests of the configuration client's window (Form1), ServiceConfigurationManager and
 * SQLCommunicator against a throwaway copy of service.config. The constructor places that copy as
 * the .config beside an exe path and registers the path as ImagePath under the service's key, and
 * the tests then build Form1 and ServiceConfigurationManager without any path and expect them to
 * read and write that copy. The tests check that saving encrypts the settings section, that
 * templates load into the window and that the SQL communicator can query the service database. The
 * xUnit collection keeps them from running in parallel with other tests that share that database.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Win32;
using RALVEDORHubPushServiceClient;
using Xunit;

namespace RALVEDORHubPush.Tests
{
    /// <summary>
    /// The configuration client against a registered service whose exe.config is a copy of the
    /// stand-ins' settings. Form1 needs a display (the test command runs under Xvfb).
    /// </summary>
    [Collection("Service database")]
    public class ConfigurationClientTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for every test, so each test gets its own folder and a fresh
        /// copy of service.config.
        /// </summary>
        private readonly string folder = Path.Combine(Path.GetTempPath(), "ralvedor-client-" + Guid.NewGuid().ToString("N"));
        private readonly string config;

        public ConfigurationClientTests()
        {
            Directory.CreateDirectory(folder);
            string exe = Path.Combine(folder, "RALVEDORHubPushService.exe");
            config = exe + ".config";
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "service.config"), config);
            // CreateSubKey opens the key if it already exists, so every test overwrites ImagePath
            // with its own folder. The path is wrapped in quotes as a service image path is.
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"SYSTEM\CurrentControlSet\Services\RALVEDOR Hub Push Service"))
                key.SetValue("ImagePath", "\"" + exe + "\"");
        }

        public void Dispose() => Directory.Delete(folder, true);

        /// <summary>
        /// The search covers nested containers; if no control has that name, indexing the empty
        /// result throws.
        /// </summary>
        private static string Text(Form form, string name) => form.Controls.Find(name, true)[0].Text;

        [Fact]
        public void The_window_opens_on_the_services_settings_and_saves_a_changed_value_encrypted()
        {
            using (var form = new Form1())
            {
                Assert.Equal("localhost,14330", Text(form, "txtSQLServer"));
                Assert.Equal("http://localhost:18080/api/v1/projects/<projectID>/", Text(form, "txtHubURL"));
                Assert.Equal("12525", Text(form, "txtMailPort"));
                // The form is shown first because PerformClick raises Click only when the button
                // can be selected, which requires it to be visible.
                form.Show();
                form.Controls.Find("txtMaxRecords", true)[0].Text = "9";
                form.Controls.Find("txtMailPassword", true)[0].Text = "mail&<pass>";
                ((Button)form.Controls.Find("btnSave", true)[0]).PerformClick();
            }

            Assert.Contains("EncryptedData", File.ReadAllText(config));
            // The server address no longer appears as plain text, which shows that its section was
            // written encrypted.
            Assert.DoesNotContain("localhost,14330", File.ReadAllText(config));
            var cfg = new ServiceConfigurationManager();
            Assert.Equal("9", cfg.ReadDatabaseSettings()["ServiceMaxRecords"]);
            // The URL is read back with its angle brackets entity-escaped, while the window showed
            // them raw.
            Assert.Equal("http://localhost:18080/api/v1/projects/&lt;projectID&gt;/", cfg.ReadHubAPISettings()["RALVEDORHubURL"]);
            cfg.SaveApplicationSetting("MailUserName", "mail&user", config);
            Assert.Contains("EncryptedData", File.ReadAllText(config));
            using (var form = new Form1())
            {
                Assert.Equal("9", Text(form, "txtMaxRecords"));
                Assert.Equal("mail&<pass>", Text(form, "txtMailPassword"));
                Assert.Equal("mail&user", Text(form, "txtMailUserName"));
            }
        }

        [Fact]
        public void Encrypting_and_decrypting_the_section_keeps_every_setting()
        {
            var cfg = new ServiceConfigurationManager();
            Dictionary<string, string> before = cfg.ReadNotificationSettings();

            cfg.ProtectSection(config, "applicationSettings");
            Assert.Contains("EncryptedData", File.ReadAllText(config));
            Assert.Equal(before, cfg.ReadNotificationSettings());

            cfg.UnProtectSection(config, "applicationSettings");
            Assert.DoesNotContain("EncryptedData", File.ReadAllText(config));
            // After decryption the notification settings are plain XML again, with their values in
            // readable value elements.
            Assert.Contains("<value>admin@localhost</value>", File.ReadAllText(config));
            using (var form = new Form1())
                Assert.Equal("", Text(form, "txtMailUserName"));
        }

        [Fact]
        public void A_template_saved_plain_or_encrypted_loads_into_the_window()
        {
            var cfg = new ServiceConfigurationManager();
            cfg.SaveSectionSettings(new Dictionary<string, string> { { "MailServer", "template.localhost" } });
            string plain = Path.Combine(folder, "plain.config"), encrypted = Path.Combine(folder, "encrypted.config");

            cfg.SaveTemplate(config, plain, false);
            cfg.SaveTemplate(config, encrypted, true);

            Assert.Contains("<value>template.localhost</value>", File.ReadAllText(plain));
            Assert.Contains("EncryptedData", File.ReadAllText(encrypted));
            Assert.Contains("EncryptedData", File.ReadAllText(config));
            // The service value is changed after saving the templates, so the window can show
            // whether a value came from the service or from the template.
            cfg.SaveSectionSettings(new Dictionary<string, string> { { "MailServer", "service.localhost" } });
            foreach (string template in new[] { plain, encrypted })
            {
                using (var form = new Form1())
                {
                    Assert.Equal("service.localhost", Text(form, "txtMailServer"));
                    form.LoadTemplate(template);
                    Assert.Equal("template.localhost", Text(form, "txtMailServer"));
                    Assert.Equal("", Text(form, "txtMailUserName"));
                }
            }
            // Loading the encrypted template leaves the file encrypted on disk.
            Assert.Contains("EncryptedData", File.ReadAllText(encrypted));
            using (var form = new Form1())
            {
                form.LoadTemplate(plain);
                form.Show();
                ((Button)form.Controls.Find("btnSave", true)[0]).PerformClick();
            }
            // Saving a window loaded from a template writes the template's empty user name into
            // the service settings.
            Assert.Equal("", cfg.ReadNotificationSettings()["MailUserName"]);
        }

        [Fact]
        public void The_sql_communicator_tests_connections_and_lists_what_the_service_database_holds()
        {
            // Register returns the new SyncID. Setting its Response gives GetPushResults a known
            // value to return.
            int syncId = ServiceDatabase.Register("ClientCheck", "client-project", 5);
            ServiceDatabase.Query("UPDATE dbo.RALVEDORHubSync SET Response = @p0 WHERE SyncID = @p1", "pushed 4 rows", syncId);
            // One communicator has no credentials (integrated login) and one has an SQL login;
            // both must connect.
            var windows = new SQLCommunicator(ServiceDatabase.Server, "RALVEDORPushService");
            var sql = new SQLCommunicator(ServiceDatabase.Server, "RALVEDORPushService", "pushservice", "Push#Service1");

            Assert.True(windows.TestConnection());
            Assert.True(sql.TestConnection());
            Assert.Contains(sql.ListSQLDatabases().Rows.Cast<DataRow>(), row => (string)row[0] == "RALVEDORPushService");
            Assert.Equal("ClientCheck", sql.ListDataSets()[syncId.ToString()]);
            Assert.Contains("client-project", sql.ListProjectIDs().Cast<string>());
            Assert.Equal("pushed 4 rows", sql.GetPushResults(syncId));
        }
    }
}
