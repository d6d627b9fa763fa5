/*
 * Wraps access to one SQL Server database: it holds server, database, authentication and
 * credential settings, builds a connection string from them, and runs listing, result and
 * connection-test queries. Each constructor fills the settings, from ServiceConfigurationManager
 * or from its arguments, and then calls SetSqlConnectionString. Every database method opens its
 * own short-lived connection from the cached _ServiceConnectionString, so changing a setting
 * through a property has no effect on queries until SetSqlConnectionString runs again. Those
 * methods catch every exception, show its message in a MessageBox and return whatever they had
 * gathered, so callers get an empty or partial result rather than an exception.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Sql;
using System.Data.SqlClient;
using System.Reflection;
using System.Windows.Forms;
using RALVEDORHubPushServiceClient.Properties;
using Microsoft.Win32;

namespace RALVEDORHubPushServiceClient
{
    internal class SQLCommunicator : ISQLCommunicator, IServiceDatabase
    {
        private string _ServiceSQLServer = "YourSQLInstance";
        private string _ServiceDatabase = "YourSQLDatabase";
        private string _ServiceAuthentication = "Windows";
        private string _ServiceUserName = "";
        private string _ServicePassword = "";
        /// <summary>
        /// Cached connection string read by the query methods; only SetSqlConnectionString writes
        /// it.
        /// </summary>
        private string _ServiceConnectionString = "";
        private int _ServiceDBTimeout = 300;
        private int _ServiceMaxRecords = 0;

        public string ServiceSQLServer
        {
            get { return _ServiceSQLServer; }
            set { _ServiceSQLServer = value; }
        }
        public string ServiceDatabase
        {
            get { return _ServiceDatabase; }
            set { _ServiceDatabase = value; }
        }
        public string ServiceAuthentication
        {
            get { return _ServiceAuthentication; }
            set { _ServiceAuthentication = value; }
        }
        public string ServiceUserName
        {
            get { return _ServiceUserName; }
            set { _ServiceUserName = value; }
        }
        public string ServicePassword
        {
            get { return _ServicePassword; }
            set { _ServicePassword = value; }
        }
        public string ServiceConnectionString
        {
            // Rebuilt from the current fields on each read rather than returning
            // _ServiceConnectionString, and in SQL-login mode it puts a fixed mask where the
            // password goes, so it is not the string used to connect.
            get
            {
                // Any authentication value other than exactly "Windows" (case-sensitive) takes the
                // SQL-login branch.
                if (_ServiceAuthentication == "Windows")
                    return "Data Source=" + _ServiceSQLServer + ";Initial Catalog=" + _ServiceDatabase + ";Integrated Security=SSPI;";
                else
                    return "Data Source=" + _ServiceSQLServer + ";Initial Catalog=" + _ServiceDatabase + ";User Id=" + _ServiceUserName + ";Password=**********;";
            }
        }
        public int ServiceMaxRecords
        {
            get { return _ServiceMaxRecords; }
            set { _ServiceMaxRecords = value; }
        }
        public int ServiceDBTimeout
        {
            get { return _ServiceDBTimeout; }
            set { _ServiceDBTimeout = value; }
        }
        public SQLCommunicator()
        {
            // Convert.ToInt32 turns a null setting into 0 and throws FormatException on
            // non-numeric text; the connection string is built last, once every field is set.
            var cfg = new ServiceConfigurationManager();
            var dbSettings = cfg.ReadDatabaseSettings();
            _ServiceSQLServer = dbSettings["ServiceSQLServer"];
            _ServiceDatabase = dbSettings["ServiceDatabase"];
            _ServiceAuthentication = dbSettings["ServiceAuthentication"];
            _ServiceUserName =  dbSettings["ServiceUserName"];
            _ServicePassword = dbSettings["ServicePassword"];
            _ServiceMaxRecords = Convert.ToInt32(dbSettings["ServiceMaxRecords"]);
            _ServiceDBTimeout = Convert.ToInt32(dbSettings["DBTimeout"]);
            SetSqlConnectionString();
        }

        /// <summary>
        /// Windows authentication; user name and password keep their empty defaults, as do the
        /// timeout of 300 and the record limit of 0.
        /// </summary>
        public SQLCommunicator(string ServiceSQLServer, string ServiceDatabase)
		{
            this._ServiceSQLServer = ServiceSQLServer;
            this._ServiceDatabase = ServiceDatabase;
            this._ServiceAuthentication = "Windows";
            SetSqlConnectionString();
        }

        /// <summary>
        /// SQL-login mode, so SetSqlConnectionString embeds these credentials.
        /// </summary>
        public SQLCommunicator(string ServiceSQLServer, string ServiceDatabase, string ServiceUserName, string ServicePassword)
        {
            this._ServiceSQLServer = ServiceSQLServer;
            this._ServiceDatabase = ServiceDatabase;
            this._ServiceAuthentication = "SQL";
            this._ServiceUserName = ServiceUserName;
            this._ServicePassword = ServicePassword;
            SetSqlConnectionString();
        }
        public void SetSqlConnectionString()
        {
            // Example: server "S1", database "D1" in Windows mode gives "Data Source=S1;Initial
            // Catalog=D1;Integrated Security=SSPI;". Values are joined as-is, so none may contain
            // ';' if it is to stay one keyword value.
            if (_ServiceAuthentication == "Windows")
                _ServiceConnectionString = "Data Source=" + _ServiceSQLServer + ";Initial Catalog=" + _ServiceDatabase + ";Integrated Security=SSPI;";
            else
                _ServiceConnectionString = "Data Source=" + _ServiceSQLServer + ";Initial Catalog=" + _ServiceDatabase + ";User Id=" + _ServiceUserName + ";Password=" + _ServicePassword + ";";
        }
        public DataTable ListSqlInstances()
        {
            // Returns the servers visible to SqlDataSourceEnumerator on the network; unlike the
            // other methods, nothing here catches exceptions.
            var instanceEnumerator = SqlDataSourceEnumerator.Instance;
            DataTable servers = instanceEnumerator.GetDataSources();
            return servers;
        }
        public DataTable ListSQLDatabases()
        {
            // One row per database with a single "name" column; on failure the table comes back
            // empty.
            var dbTable = new DataTable();
            try
            {
                using (var sqlConn = new SqlConnection(_ServiceConnectionString))
                {
                    using (var sqlCmd = new SqlCommand("SELECT name FROM sys.databases", sqlConn))
                    {
                        // Opened inside the using blocks so the connection is disposed even if
                        // ExecuteReader throws.
                        sqlConn.Open();
                        SqlDataReader dataReader = sqlCmd.ExecuteReader();
                        dbTable.Load(dataReader);
                        dataReader.Close();
                    }
                }
            }
            catch (Exception x)
            {
                MessageBox.Show(x.Message.ToString());
            }
            return dbTable;
        }
        public string GetPushResults(int SyncID)
        {
            string resultString = "";
            try
            {
                using (var sqlConn = new SqlConnection(_ServiceConnectionString))
                {
                    using (var sqlCmd = new SqlCommand("EXEC dbo.usp_GetPushResults @SyncID", sqlConn))
                    {
                        // AddWithValue infers the parameter type from the int argument.
                        sqlCmd.Parameters.AddWithValue("@SyncID", SyncID);
                        sqlConn.Open();
                        SqlDataReader dataReader = sqlCmd.ExecuteReader();
                        // Each row overwrites the last, so the result is column 0 of the final
                        // row, or "" when there are no rows or the call fails.
                        while (dataReader.Read())
                        { resultString = dataReader[0].ToString(); }
                    }
                }
            }
            catch (Exception x)
            {
                MessageBox.Show(x.Message.ToString(), "Failed to retrieve push results.", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return resultString;
        }
        public Dictionary<string, string> ListDataSets()
        {
            var dsList = new Dictionary<string, string>();
            try
            {
                using (SqlConnection sqlConn = new SqlConnection(_ServiceConnectionString))
                {
                    using (SqlCommand sqlCmd = new SqlCommand("EXEC dbo.usp_GetDataSets", sqlConn))
                    {
                        sqlConn.Open();
                        SqlDataReader dataReader = sqlCmd.ExecuteReader();
                        while (dataReader.Read())
                        {
                            // Column 0 is the key and column 1 the value; a repeated key makes Add
                            // throw, the catch shows it, and the dictionary returned holds only
                            // the rows read before the duplicate.
                            dsList.Add(dataReader[0].ToString(), dataReader[1].ToString());
                        }
                    }
                }
            }
            catch (Exception x)
            {
                MessageBox.Show(x.Message.ToString(), "Dataset Enumeration Failed", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return dsList;
        }
        public ArrayList ListProjectIDs()
        {
            ArrayList prList = new ArrayList();
            try
            {
                using (SqlConnection sqlConn = new SqlConnection(_ServiceConnectionString))
                {
                    using (SqlCommand sqlCmd = new SqlCommand("EXEC dbo.usp_GetProjectIDs", sqlConn))
                    {
                        sqlConn.Open();
                        SqlDataReader dataReader = sqlCmd.ExecuteReader();
                        while (dataReader.Read())
                        {
                            // Column 0 of each row, as a string, in the order the procedure
                            // returns them.
                            prList.Add(dataReader[0].ToString());
                        }
                    }
                }
            }
            catch (Exception x)
            {
                MessageBox.Show(x.Message.ToString(), "Project ID Enumeration Failed", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return prList;
        }
        public bool TestConnection(string connString = "")
        {
            bool testResult = false;
            // An empty argument falls back to the cached string; a null argument throws from the
            // Length check, which sits outside the try block, so it reaches the caller.
            if (connString.Length <= 0) connString = _ServiceConnectionString;
            try
            {
                using (var sqlConn = new SqlConnection(connString))
                {
                    using (var sqlCmd = new SqlCommand("SELECT 1 WHERE 1 = 1", sqlConn))
                    {
                        sqlConn.Open();
                        SqlDataReader sqlResult = sqlCmd.ExecuteReader();
                        sqlResult.Close();
                        // Set only after the connection opened and the query executed; any
                        // exception leaves it false.
                        testResult = true;
                    }
                }
            }
            catch (Exception connError)
            {
                MessageBox.Show(connError.Message.ToString(), "Connection Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                testResult = false;
            }
            return testResult;
        }
        /// <summary>
        /// Derives the service's config file path from its registered executable path and stores it
        /// in Settings.Default. Example: an ImagePath of "\"C:\Svc\Push.exe\"" loses its quotes and
        /// becomes C:\Svc\Push.exe.config; Replace changes every ".exe" in the string, and any
        /// arguments after the path stay in it.
        /// </summary>
        private void SetServiceConfigPath() 
        {
            try
            {
                string regVal = "";
                RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Services");
                if (key != null)
                {
                    // If the service subkey or its ImagePath value is absent, the chained calls
                    // hit null and throw, which the catch below handles.
                    regVal = key.OpenSubKey(@"RALVEDOR Hub Push Service").GetValue("ImagePath").ToString();
                    regVal = regVal.Replace("\"", "");
                    regVal = regVal.Replace(".exe", ".exe.config");
                    Settings.Default.RALVEDORHubPushServicePath = regVal;
                }
            }
            catch (Exception serviceError)
            {
                MessageBox.Show("RALVEDOR Hub Push Service Not Found", "Service Missing - application will now close.", MessageBoxButtons.OK, MessageBoxIcon.Error);
                MessageBox.Show(serviceError.Message.ToString(), "Error");
                // Any failure ends the whole process with exit code 99 after the two message boxes
                // are dismissed.
                Environment.Exit(99);
            }
        }
    }
}
