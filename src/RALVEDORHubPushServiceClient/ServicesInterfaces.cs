using System;
using System.Data;
using System.Collections;
using System.Collections.Generic;
using System.Net.Mail;
using System.Windows.Forms;


namespace RALVEDORHubPushServiceClient
{
    /// <summary>
    /// Adds SQL Server discovery and queries on top of the database settings. Implementers must
    /// also implement IServiceDatabase.
    /// </summary>
    interface ISQLCommunicator : IServiceDatabase
    {
        /// <summary>
        /// List SQL Instances visible on  the network
        /// </summary>
        /// <returns></returns>
        DataTable ListSqlInstances();

        /// <summary>
        /// Lists DB Names found on SQL Server
        /// </summary>
        /// <returns></returns>
        DataTable ListSQLDatabases();

        /// <summary>
        /// Retrieves some push results for display on the msg box
        /// </summary>
        /// <param name="SyncID"></param>
        /// <returns></returns>
        string GetPushResults(int SyncID);

        /// <summary>
        /// Load the dataset list for the service.
        /// </summary>
        /// <returns></returns>
        Dictionary<string,string> ListDataSets();

        /// <summary>
        /// Loads the specified Project ID's to the service.
        /// </summary>
        /// <returns></returns>
        ArrayList ListProjectIDs();

        //Makes Sure that SQL Server connection can be made
        bool TestConnection(String connString);
    }

    /// <summary>
    /// Hub connection settings map to the config keys APIKey, RALVEDORHubURL, DataCheckInterval and
    /// HubTimeout. Those keys are stored as strings and parsed into these types.
    /// </summary>
    interface IHubAPI
    {
        String APIKey { get; set; }
        String HubURL { get; set; }
        /// <summary>
        /// This corresponds to the config key DataCheckInterval.
        /// </summary>
        long PushInterval { get; set; }
        int HubTimeout { get; set; }
        String GetProjectTemplates(String ProjectID);
    }

    /// <summary>
    /// Mirrors the database keys that ReadDatabaseSettings returns. ServiceConnectionString is
    /// read-only and is expected to be rebuilt through SetSqlConnectionString.
    /// </summary>
    interface IServiceDatabase
    {
        /// <summary>
        /// The SQL Server and Instance Name i.e.: myserver\instancename
        /// </summary>
        String ServiceSQLServer { get; set; }

        /// <summary>
        /// The Database that the service uses to store the data to be pushed - usually called RALVEDOR_Core
        /// </summary>
        String ServiceDatabase { get; set; }

        /// <summary>
        /// The Authentication Type Either Trusted Connection, or SQL Server
        /// </summary>
        String ServiceAuthentication { get; set; }

        /// <summary>
        /// The User name that the service uses if the authentication method is SQL Server Rather than Trusted.
        /// </summary>
        String ServiceUserName { get; set; }

        //THe Password to be used if SQL server Auth is selected instead of trusted.
        String ServicePassword { get; set; }

        //This is the string the service uses to communicate with SQL Server
        String ServiceConnectionString { get; }

        //Maximum number of records before pushing up a _Continue result.
        int ServiceMaxRecords { get; set; }

        //SQL Server Timeout to Use
        int ServiceDBTimeout { get; set; }
        /// <summary>
        /// This should be called after changing the server, database, authentication or
        /// credentials, so that ServiceConnectionString reflects those changes.
        /// </summary>
        void SetSqlConnectionString();
    }

    /// <summary>
    /// Mirrors the Mail keys that ReadNotificationSettings returns. The config keys MailEnabled,
    /// MailSSL and MailAuthenticate are strings in the file and booleans here.
    /// </summary>
    interface IServiceNotifications
    {
        //Whether to use notifications. if false then the SMTP/Notification settings  don't apply
        bool SMTPMailEnabled { get; set; }

        //SMTP Mail Server to Send Alerts
        String SMTPServer { get; set; }

        //SMTP Server Port
        int SMTPPort { get; set; }

        //Sender Email address
        String SMTPSender { get; set; }

        //Whether or not to use SSL encryption
        bool SMTPSSLEnabled { get; set; }

        //Gets or Sets a delimited list of notifications
        String SMTPRecipients { get; set; }

        //Specifies whether or not the server requires Authentication
        bool SMTPRequiresAuthentication { get; set; }

        //Specifies the username to use if SMTP authentication is requeired
        String SMTPUserName { get; set; }

        //Specifies the password to be used if SMTP Authentication is required.
        String SMTPPassword { get; set; }
    }
}
