using System;
using System.Collections.Generic;
using System.Configuration;
using System.Windows.Forms;
using System.IO;
using Microsoft.Win32;

namespace RALVEDORHubPushServiceClient
{
    /// <summary>
    /// Reads and writes the service's "RALVEDORHubPushService.My.MySettings" section under
    /// "applicationSettings" in a config file that is not this program's own. Each public method
    /// catches its own exceptions and shows a message box, so callers never see a failure directly.
    /// </summary>
    class ServiceConfigurationManager
    {
        private string _ApplicationConfigPath;
        public string ApplicationConfigPath
        {
            get { return _ApplicationConfigPath; }
            set { _ApplicationConfigPath = value; }
        }

        /// <summary>
        /// The order matters here. SetServiceConfigPath must run first because it writes the
        /// registry-derived path into the user setting that the next line reads.
        /// </summary>
        public ServiceConfigurationManager()
        {
            SetServiceConfigPath();
            _ApplicationConfigPath = Properties.Settings.Default.RALVEDORHubPushServicePath.ToString();
        }

        /// <summary>
        /// Builds the config path from the service's ImagePath. For example,
        /// "\"C:\\Svc\\Push.exe\"" becomes "C:\\Svc\\Push.exe.config". If the service key is
        /// absent, OpenSubKey returns null, the call throws, and the catch ends the process with
        /// exit code 99.
        /// </summary>
        private void SetServiceConfigPath()
        {
            try
            {
                string FilePath = "";
                RegistryKey baseRegistryKey = Registry.LocalMachine;
                RegistryKey RegKey = baseRegistryKey.OpenSubKey(@"SYSTEM\CurrentControlSet\Services");
                if (RegKey != null)
                {
                    FilePath = RegKey.OpenSubKey(@"RALVEDOR Hub Push Service").GetValue("ImagePath").ToString();
                    // ImagePath is often quoted when it contains spaces. The quotes are stripped
                    // so the result is a plain file path.
                    FilePath = FilePath.Replace("\"", "");
                    // The config file sits beside the exe: the path is cut after its last ".exe",
                    // in any case, which drops any command-line arguments that follow it.
                    FilePath = FilePath.Substring(0, FilePath.LastIndexOf(".exe", StringComparison.OrdinalIgnoreCase) + 4) + ".config";

                    // The path is only held in memory. Settings.Default.Save is never called here,
                    // so nothing is persisted.
                    Properties.Settings.Default.RALVEDORHubPushServicePath = FilePath;
                }
            }
            catch (Exception exc)
            {
                System.Windows.Forms.MessageBox.Show("RALVEDOR Hub Push Service Not Found", "Service Missing - application will now close.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                System.Windows.Forms.MessageBox.Show(exc.Message.ToString(), "Error");
                System.Environment.Exit(99);
            }
        }

        /// <summary>
        /// Read a service configuration setting from the application configuration file.
        /// </summary>
        /// <param name="settingName">The name of the setting</param>
        /// <param name="configPath">The path to the configuration file</param>
        /// <returns></returns>
        public string ReadApplicationSetting(string settingName, string configPath)
        {
            // On any failure this returns "" after showing the error, so an empty result cannot be
            // told apart from a setting that really is empty.
            string strReturn = "";
            try
            {
                ExeConfigurationFileMap configFile = new ExeConfigurationFileMap();
                configFile.ExeConfigFilename = configPath;

                Configuration svccfg = ConfigurationManager.OpenMappedExeConfiguration(configFile, ConfigurationUserLevel.None);
                // The cast and the chained Get calls throw if the group, section or setting is
                // missing. The catch below handles that.
                ClientSettingsSection svcsection = (ClientSettingsSection)svccfg.GetSectionGroup("applicationSettings").Sections.Get("RALVEDORHubPushService.My.MySettings");

                // InnerXml of the value element is returned as it is stored. XML-escaped
                // characters such as &amp; come back escaped.
                strReturn = svcsection.Settings.Get(settingName).Value.ValueXml.InnerXml.ToString();

            }
            catch (Exception exc)
            {
                MessageBox.Show(exc.Message.ToString(), "Error loading configuration", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return strReturn;
        }

        /// <summary>
        /// Read the database setting from the service configuration file.
        /// </summary>
        /// <returns></returns>
        public Dictionary<string,string> ReadDatabaseSettings()
        {
            // If any key fails, the dictionary holds only the entries added before the failure.
            // Callers must not assume all seven keys are present.
            Dictionary<string,string> myDBSettings = new Dictionary<string,string>();

            try
            {
                ExeConfigurationFileMap configFile = new ExeConfigurationFileMap();
                configFile.ExeConfigFilename = _ApplicationConfigPath;

                Configuration appcfg = ConfigurationManager.OpenMappedExeConfiguration(configFile, ConfigurationUserLevel.None);
                ClientSettingsSection appsection = (ClientSettingsSection)appcfg.GetSectionGroup("applicationSettings").Sections.Get("RALVEDORHubPushService.My.MySettings");
                myDBSettings.Add("ServiceSQLServer", appsection.Settings.Get("ServiceSQLServer").Value.ValueXml.InnerXml.ToString());
                myDBSettings.Add("ServiceDatabase", appsection.Settings.Get("ServiceDatabase").Value.ValueXml.InnerXml.ToString());
                myDBSettings.Add("ServiceAuthentication", appsection.Settings.Get("ServiceAuthentication").Value.ValueXml.InnerXml.ToString());
                myDBSettings.Add("ServiceUserName", appsection.Settings.Get("ServiceUserName").Value.ValueXml.InnerXml.ToString());
                myDBSettings.Add("ServicePassword", appsection.Settings.Get("ServicePassword").Value.ValueXml.InnerXml.ToString());
                myDBSettings.Add("ServiceMaxRecords", appsection.Settings.Get("ServiceMaxRecords").Value.ValueXml.InnerXml.ToString());
                // The file key is "DBTimeout", while the interface property is ServiceDBTimeout.
                // Callers map between the two names.
                myDBSettings.Add("DBTimeout", appsection.Settings.Get("DBTimeout").Value.ValueXml.InnerXml.ToString());

            }
            catch (Exception exc)
            {
                MessageBox.Show(exc.Message.ToString(), "Error loading configuration",MessageBoxButtons.OK,MessageBoxIcon.Error);
            }
            return myDBSettings;
        }

        /// <summary>
        /// Load the Hub Client API connection settings from the confidguration file
        /// </summary>
        /// <returns></returns>
        public Dictionary<string,string> ReadHubAPISettings()
        {
            // This is a partial result on failure, the same as ReadDatabaseSettings.
            Dictionary<string,string> myHubSettings = new Dictionary<string,string>();

            try
            {
                ExeConfigurationFileMap configFile = new ExeConfigurationFileMap();
                configFile.ExeConfigFilename = _ApplicationConfigPath;

                Configuration appcfg = ConfigurationManager.OpenMappedExeConfiguration(configFile, ConfigurationUserLevel.None);
                ClientSettingsSection appsection = (ClientSettingsSection)appcfg.GetSectionGroup("applicationSettings").Sections.Get("RALVEDORHubPushService.My.MySettings");
                myHubSettings.Add("APIKey", appsection.Settings.Get("APIKey").Value.ValueXml.InnerXml.ToString());
                myHubSettings.Add("RALVEDORHubURL", appsection.Settings.Get("RALVEDORHubURL").Value.ValueXml.InnerXml.ToString());
                myHubSettings.Add("DataCheckInterval", appsection.Settings.Get("DataCheckInterval").Value.ValueXml.InnerXml.ToString());
                myHubSettings.Add("HubTimeout", appsection.Settings.Get("HubTimeout").Value.ValueXml.InnerXml.ToString());

            }
            catch (Exception exc)
            {
                MessageBox.Show(exc.Message.ToString(), "Error loading configuration", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return myHubSettings;
        }

        /// <summary>
        /// Load the Notifications Settings from the service configuration file
        /// </summary>
        /// <returns></returns>
        public Dictionary<string,string> ReadNotificationSettings()
        {
            // This is a partial result on failure, the same as ReadDatabaseSettings. All values
            // are raw strings, including the booleans and the port.
            Dictionary<string,string> myNotifications = new Dictionary<string,string>();

            try
            {
                ExeConfigurationFileMap configFile = new ExeConfigurationFileMap();
                configFile.ExeConfigFilename = _ApplicationConfigPath;

                Configuration appcfg = ConfigurationManager.OpenMappedExeConfiguration(configFile, ConfigurationUserLevel.None);
                ClientSettingsSection appsection = (ClientSettingsSection)appcfg.GetSectionGroup("applicationSettings").Sections.Get("RALVEDORHubPushService.My.MySettings");
                myNotifications.Add("MailEnabled", appsection.Settings.Get("MailEnabled").Value.ValueXml.InnerXml.ToString());
                myNotifications.Add("MailServer", appsection.Settings.Get("MailServer").Value.ValueXml.InnerXml.ToString());
                myNotifications.Add("MailPort", appsection.Settings.Get("MailPort").Value.ValueXml.InnerXml.ToString());
                myNotifications.Add("ServiceEmail", appsection.Settings.Get("ServiceEmail").Value.ValueXml.InnerXml.ToString());
                myNotifications.Add("MailSSL", appsection.Settings.Get("MailSSL").Value.ValueXml.InnerXml.ToString());
                myNotifications.Add("MailRecipients", appsection.Settings.Get("MailRecipients").Value.ValueXml.InnerXml.ToString());
                myNotifications.Add("MailAuthenticate", appsection.Settings.Get("MailAuthenticate").Value.ValueXml.InnerXml.ToString());
                myNotifications.Add("MailUserName", appsection.Settings.Get("MailUserName").Value.ValueXml.InnerXml.ToString());
                myNotifications.Add("MailPassword", appsection.Settings.Get("MailPassword").Value.ValueXml.InnerXml.ToString());

            }
            catch (Exception exc)
            {
                MessageBox.Show(exc.Message.ToString(), "Error loading configuration", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return myNotifications;
        }

        /// <summary>
        /// Save an individual service configuration Setting to the application configuration file
        /// </summary>
        /// <param name="settingName">The name of the setting as it appears in the configuration file</param>
        /// <param name="settingValue">The Updated Value of the setting</param>
        /// <param name="configPath">The path to the configuration file.</param>
        public void SaveApplicationSetting(string settingName, string settingValue, string configPath)
        {
            try
            {
                //Unencrypt the config file if it is encrypted
                UnProtectSection(configPath, "applicationSettings");

                //New Instance of the Exe Configuration Map Class
                ExeConfigurationFileMap configFile = new ExeConfigurationFileMap();

                //Set it to the configuration file
                configFile.ExeConfigFilename = configPath;

                //Navigate to the configuration file
                Configuration cfg = ConfigurationManager.OpenMappedExeConfiguration(configFile, ConfigurationUserLevel.None);

                // The section has to be readable as plain XML before this point, which is why
                // UnProtectSection runs first. A protected section would not yield setting values.
                ClientSettingsSection section = (ClientSettingsSection)cfg.GetSectionGroup("applicationSettings").Sections.Get("RALVEDORHubPushService.My.MySettings");

                //Remove The Setting
                dynamic setting = section.Settings.Get(settingName);
                // The element is removed and then re-added after its value changes. This marks the
                // collection as modified, so Save writes the new value.
                section.Settings.Remove(setting);
                
                //Change the value, stored as text so characters such as & and < are escaped
                setting.Value.ValueXml.InnerText = settingValue;

                //Add It Again
                section.Settings.Add(setting);

                //Save the configuration file
                cfg.Save(ConfigurationSaveMode.Full);

                //protect the config file again
                ProtectSection(configPath, "applicationSettings");
            }
            catch (Exception exc)
            {
                MessageBox.Show(exc.Message.ToString(), "Error saving configuration", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Allows Bulk saving of a limited specified list of config options.  Designed primarily to load and save db settings and inet settings
        /// </summary>
        /// <param name="SectionSettings"></param>
        public void SaveSectionSettings(Dictionary<string,string> SectionSettings)
        {
            try
            {
                //Unencrypt the config file if it is encrypted
                UnProtectSection(_ApplicationConfigPath, "applicationSettings");

                //New Instance of the Exe Configuration Map Class
                ExeConfigurationFileMap configFile = new ExeConfigurationFileMap();

                //Set it to the configuration file
                configFile.ExeConfigFilename = _ApplicationConfigPath;

                //Navigate to the configuration file
                Configuration cfg = ConfigurationManager.OpenMappedExeConfiguration(configFile, ConfigurationUserLevel.None);

                ClientSettingsSection section = (ClientSettingsSection)cfg.GetSectionGroup("applicationSettings").Sections.Get("RALVEDORHubPushService.My.MySettings");

                // Every key must already exist in the section. An unknown key makes Get return
                // null, and the Remove call then throws, so no settings are saved at all.
                foreach (KeyValuePair<string, string> mySetting in SectionSettings)
                {
                    //Remove The Setting
                    dynamic setting = section.Settings.Get(mySetting.Key.ToString());
                    section.Settings.Remove(setting);
                
                    //Change the value, stored as text
                    setting.Value.ValueXml.InnerText = mySetting.Value.ToString();

                    //Add It Again
                    section.Settings.Add(setting);
                }

                //Save the configuration file
                cfg.Save(ConfigurationSaveMode.Full);

                //protect the config file again
                ProtectSection(_ApplicationConfigPath, "applicationSettings");
            }
            catch (Exception exc)
            {
                MessageBox.Show(exc.Message.ToString(), "Error saving database configuration", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Saves an entire configuration file to a new file
        /// </summary>
        /// <param name="sourceConfigPath"></param>
        /// <param name="destConfigPath"></param>
        /// <param name="encrypted"></param>
        public void SaveTemplate(string sourceConfigPath, string destConfigPath, bool encrypted)
        {
            try
            {
                // The source's state is recorded first, so it is encrypted again after the copy.
                bool wasProtected = IsProtected(sourceConfigPath, "applicationSettings");

                //Unencrypt the config file if it is encrypted
                UnProtectSection(sourceConfigPath, "applicationSettings");

                // The file is copied as text. This only works because the section was decrypted
                // above. An encrypted section could only be decrypted on the machine that
                // encrypted it under the DPAPI provider.
                string strConfig = "";

                //read the file
                using (StreamReader sr = new StreamReader(sourceConfigPath))
                {
                    strConfig = sr.ReadToEnd();
                }

                //save the file
                using (StreamWriter sw = new StreamWriter(destConfigPath))
                {
                    sw.Write(strConfig);
                }

                //Protect the source config if it was encrypted
                if (wasProtected) { ProtectSection(sourceConfigPath, "applicationSettings"); }

                //If encrypted requested then encrypt it.
                if (encrypted)
                {
                    // DataProtectionConfigurationProvider ties the encrypted copy to this machine,
                    // so a template saved with encrypted set to true can only be loaded here.
                    ProtectSection(destConfigPath, "applicationSettings");
                }
            }
            catch (Exception exc)
            {
                MessageBox.Show(exc.Message.ToString(), "Error saving configuration template.", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Load a configuration template file to populate the form.
        /// </summary>
        /// <param name="frm1"></param>
        /// <param name="sourceConfigPath"></param>
        public void LoadTemplate(Form1 frm1, string sourceConfigPath)
        {
            try
            {
                // The file's state is recorded first, so the file is re-encrypted only if it was
                // encrypted to begin with.
                bool wasProtected = IsProtected(sourceConfigPath, "applicationSettings");

                //Unencrypt the config file if it is encrypted
                if (wasProtected) { UnProtectSection(sourceConfigPath, "applicationSettings"); }

                //locate load values into form
                frm1.PopulateConfiguration();

                //Protect the config if it was encrypted
                if (wasProtected) { ProtectSection(sourceConfigPath, "applicationSettings"); }
            }
            catch (Exception exc)
            {
                MessageBox.Show(exc.Message.ToString(), "Error loading configuration template.", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Encrypt The Configuration File
        /// </summary>
        /// <param name="configPath"></param>
        /// <param name="sectionName"></param>
        public void ProtectSection(string configPath, string sectionName)
        {
            //Do not bother unless files is in unencrypted state.
            
            try
            {
                //New Instance of the Exe Configuration Map Class
                ExeConfigurationFileMap configFile = new ExeConfigurationFileMap();
                //Set it to the configuration file
                configFile.ExeConfigFilename = configPath;

                //Navigate to the configuration file
                Configuration cfg = ConfigurationManager.OpenMappedExeConfiguration(configFile, ConfigurationUserLevel.None);
                // This uses the DPAPI provider, which is bound to the machine's key. The encrypted
                // file cannot be decrypted on another machine.
                ClientSettingsSection section = (ClientSettingsSection)cfg.GetSectionGroup(sectionName).Sections.Get("RALVEDORHubPushService.My.MySettings");

                //Check to see if currently protected
                if (section != null && (section.SectionInformation.IsProtected == false))
                {
                    //Encrypt the section
                    section.SectionInformation.ProtectSection("DataProtectionConfigurationProvider");
                    cfg.Save();
                }
            }
            catch
            {
                MessageBox.Show("Error encrypting the service configuration file.", "Encryption Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Unencrypt the configuration file
        /// </summary>
        /// <param name="configPath"></param>
        /// <param name="sectionName"></param>
        public void UnProtectSection(string configPath, string sectionName)
        {
            //Do not bother unless file is currently encrypted
            try
            {
                //New Instance of the Exe Configuration Map Class
                ExeConfigurationFileMap configFile = new ExeConfigurationFileMap();

                //Set it to the configuration file
                configFile.ExeConfigFilename = configPath;

                //Navigate to the configuration file
                Configuration cfg = ConfigurationManager.OpenMappedExeConfiguration(configFile, ConfigurationUserLevel.None);
                ClientSettingsSection section = (ClientSettingsSection)cfg.GetSectionGroup(sectionName).Sections.Get("RALVEDORHubPushService.My.MySettings");

                //Check to see if currently protected
                if (section != null && (section.SectionInformation.IsProtected))
                {
                    //Decrypt the section
                    section.SectionInformation.UnprotectSection();
                    cfg.Save();
                }
            }
            catch
            {
                MessageBox.Show("Error protecting the service configuration file.", "Decryption Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Checks to see if config file is encrypted already.
        /// </summary>
        /// <param name="configPath"></param>
        /// <param name="sectionName"></param>
        /// <returns></returns>
        private bool IsProtected(string configPath, string sectionName)
        {
            //New Instance of the Exe Configuration Map Class
            ExeConfigurationFileMap configFile = new ExeConfigurationFileMap();

            //Set it to the configuration file
            configFile.ExeConfigFilename = configPath;

            //Navigate to the configuration file
            Configuration cfg = ConfigurationManager.OpenMappedExeConfiguration(configFile, ConfigurationUserLevel.None);
            
            try
            {
                ClientSettingsSection section = (ClientSettingsSection)cfg.GetSectionGroup(sectionName).Sections.Get("RALVEDORHubPushService.My.MySettings");

                //Check to see if currently protected
                if (section != null && (section.SectionInformation.IsProtected))
                {
                    return true;
                }
                else { return false; }
            }
            catch (Exception exc)
            {
                MessageBox.Show(exc.Message.ToString(), "error");
                return false;
            }
        }
    }
}
