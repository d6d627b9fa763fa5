/*
 * Runs a SQL script embedded in the assembly against the master database of a SQL Server instance
 * named by the installer's servername parameter. Install normalizes the server name, then
 * AddDBTable fetches the script through GetSql and passes it to ExecuteSql, which opens a
 * Windows-authenticated connection and runs the whole text through SMO.
 */
using System.Configuration.Install;
using System.ComponentModel;
using System.IO;
using System.Reflection;
using System;
using System.Data.SqlClient;
using Microsoft.SqlServer.Management.Smo;
using Microsoft.SqlServer.Management.Common;

namespace TorbeRo
{

    /// <summary>
    /// RunInstaller(true) lets installer tools such as InstallUtil find and run this class.
    /// </summary>
    [RunInstaller(true)]
    public class DatabaseInstaller :Installer
    {
        private IContainer components;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
        }

        public DatabaseInstaller()
        {
            InitializeComponent();
        }

        private  string GetSql(string Name)
        {
            try
            {
                Assembly myAssembly = Assembly.GetExecutingAssembly();
                // The resource is looked up as assembly name plus file name, so "sql.txt" in
                // assembly "TorbeRo" becomes "TorbeRo.sql.txt".
                using (Stream str = myAssembly.GetManifestResourceStream(myAssembly.GetName().Name + "." + Name))
                using (StreamReader sr = new StreamReader(str))
                {
                    return sr.ReadToEnd();
                }
            }
            catch (System.Exception e)
            {
                throw e;
            }
        }

        private  void ExecuteSql(string serverName, string dbName, string Sql)
        {
            // Windows authentication is used, so the script runs under the account that runs the
            // installer.
            string conStrStatus = "Data Source=" + serverName.ToString() + ";Initial Catalog=" + dbName + ";Integrated Security=SSPI;";
            using (SqlConnection conStr = new SqlConnection(conStrStatus))
            {
                try
                {
                    // Running the text through SMO lets the script contain GO batch separators.
                    Server server = new Server(new ServerConnection(conStr));
                    server.ConnectionContext.ExecuteNonQuery(Sql);
                }
                catch (System.Exception e)
                {
                    throw e;
                }
            }
        }

        protected void AddDBTable(string serverName)
        {
            try
            {
                string Sql = GetSql("sql.txt");
                // The script starts with master as its current database, so any other database it
                // touches must be named or switched to inside the script.
                ExecuteSql(serverName, "master", Sql);
            }
            catch (System.Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Overrides the installer method, ie does what you want to do on install.
        /// In this case, runs the embedded SQL script against the master database.
        /// </summary>
        /// <param name="stateSaver">The installer's saved state.</param>
        public override void Install(System.Collections.IDictionary stateSaver)
        {
            base.Install(stateSaver);
            
            string serverName = Context.Parameters["servername"];
            // Turns doubled backslashes into single ones, so HOST\\SQLEXPRESS becomes
            // HOST\SQLEXPRESS; a missing servername parameter leaves null and throws here.
            serverName = serverName.Replace("\\\\", "\\");
            AddDBTable(serverName);
        }
    }
}
