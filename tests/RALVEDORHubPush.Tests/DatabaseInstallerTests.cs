/*
 * Tests the database install on a live server: one test registers a dataset and reads it back
 * through the installed stored procedures, and the other aims the install at a server that does
 * not answer and expects it to throw without adding a database.
 */
using System.Data.SqlClient;
using System.Linq;
using Xunit;

namespace RALVEDORHubPush.Tests
{
    [Collection("Service database")]
    public class DatabaseInstallerTests
    {
        [Fact]
        public void Install_creates_the_service_database_with_its_table_and_procedures()
        {
            int syncId = ServiceDatabase.Register("InstallCheck", "install-project", 3);

            Assert.Contains(ServiceDatabase.Query("EXEC dbo.usp_GetDataSets"), row => (string)row[1] == "InstallCheck" && (int)row[0] == syncId);
            Assert.Contains(ServiceDatabase.Query("EXEC dbo.usp_GetProjectIDs"), row => (string)row[0] == "install-project");
            object[] sync = ServiceDatabase.Query("EXEC dbo.usp_GetSyncMetadataByParentTable @p0", "InstallCheck")[0];
            // The first four columns are expected in the order SyncID, project, template and file
            // name, and Register derives the file name as the table plus ".csv".
            Assert.Equal(new object[] { syncId, "install-project", 3, "InstallCheck.csv" }, sync.Take(4).ToArray());
            Assert.Contains(ServiceDatabase.Query("EXEC dbo.usp_GetPushRecordCount"), row => (string)row[0] == "InstallCheck" && System.Convert.ToInt32(row[1]) == 0);
        }

        [Fact]
        public void Install_against_a_server_that_does_not_answer_fails_and_creates_nothing()
        {
            int before = ServiceDatabase.QueryIn("master", "SELECT name FROM sys.databases").Count;

            Assert.ThrowsAny<SqlException>(() => ServiceDatabase.Install("localhost,1"));
            Assert.Equal(before, ServiceDatabase.QueryIn("master", "SELECT name FROM sys.databases").Count);
        }
    }
}
