/*
 * Gives the tests a shared service database: xUnit builds one ServiceDatabase for the "Service
 * database" collection, and its constructor installs the database only when master does not list
 * it yet. Query and QueryIn run SQL through a fresh connection on each call and return every row
 * as an object array. Register uses them to create a dataset the way the install's procedures
 * expect to find one.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration.Install;
using System.Data.SqlClient;
using TorbeRo;
using Xunit;

namespace RALVEDORHubPush.Tests
{
    /// <summary>The stand-in hosts that stubs/hosts.sh starts, and the service database on them.</summary>
    public class ServiceDatabase
    {
        public const string Server = "localhost,14330";
        public const string ConnectionString = "Data Source=" + Server + ";Initial Catalog=RALVEDORPushService;User Id=pushservice;Password=Push#Service1;";

        public ServiceDatabase()
        {
            if (!QueryIn("master", "SELECT name FROM sys.databases").Exists(row => (string)row[0] == "RALVEDORPushService"))
                Install(Server);
        }

        public static void Install(string serverName)
        {
            var installer = new DatabaseInstaller { Context = new InstallContext() };
            installer.Context.Parameters["servername"] = serverName;
            installer.Install(new Hashtable());
        }

        public static List<object[]> Query(string sql, params object[] values) => QueryIn("RALVEDORPushService", sql, values);

        /// <summary>The rows of sql, run in database with values bound as @p0, @p1, ...</summary>
        public static List<object[]> QueryIn(string database, string sql, params object[] values)
        {
            var rows = new List<object[]>();
            // Swapping the catalog name lets the same login reach another database, for example
            // master when checking for the service database.
            using (var connection = new SqlConnection(ConnectionString.Replace("RALVEDORPushService", database)))
            using (var command = new SqlCommand(sql, connection))
            {
                // Values bind by position, so the first extra argument is @p0 and the second is
                // @p1; with no values, the SQL runs without parameters.
                for (int i = 0; i < values.Length; i++) command.Parameters.AddWithValue("@p" + i, values[i]);
                connection.Open();
                using (SqlDataReader reader = command.ExecuteReader())
                    while (reader.Read())
                    {
                        var row = new object[reader.FieldCount];
                        // GetValues fills the array in column order and puts DBNull.Value in any
                        // column that is NULL.
                        reader.GetValues(row);
                        rows.Add(row);
                    }
            }
            return rows;
        }

        /// <summary>Registers a dataset as a user would: its data table, its view and its sync row.</summary>
        public static int Register(string table, string projectId, int dataTemplateId)
        {
            Query($"CREATE TABLE dbo.[{table}Data] (LocalDateTime DATETIME NOT NULL, Reading FLOAT NOT NULL)");
            // The view joins to this dataset's sync row and keeps only readings after its
            // LastRecordDateTime, so it needs the data table above and stays empty until the sync
            // row below exists.
            Query($"CREATE VIEW dbo.[{table}] AS SELECT d.LocalDateTime, d.Reading FROM dbo.[{table}Data] d " +
                  $"JOIN dbo.RALVEDORHubSync s ON s.ParentTable = N'{table}' WHERE d.LocalDateTime > s.LastRecordDateTime");
            Query("INSERT INTO dbo.RALVEDORHubSync (ParentTable, ProjectID, DataTemplateID, FileName) VALUES (@p0, @p1, @p2, @p3)",
                  table, projectId, dataTemplateId, table + ".csv");
            return Convert.ToInt32(Query("SELECT SyncID FROM dbo.RALVEDORHubSync WHERE ParentTable = @p0", table)[0][0]);
        }
    }

    [CollectionDefinition("Service database")]
    public class ServiceDatabaseCollection : ICollectionFixture<ServiceDatabase>
    {
    }
}
