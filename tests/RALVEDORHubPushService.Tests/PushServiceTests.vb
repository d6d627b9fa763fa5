Imports System.Data.SqlClient
Imports System.Threading
Imports Xunit

''' <summary>
''' The push job as the service joins it (Worker, cURLPush, DataCollector, DataWriter, SendMail),
''' with the settings of stubs/RALVEDORHubPushService.exe.config: three records a push, a pass
''' every two seconds, the hub and mail stand-ins.
''' </summary>
Public Class PushServiceTests

    <Fact>
    Public Sub Worker_mails_its_start_pushes_new_rows_to_the_hub_and_stops()
        ' The WorkerStation rows land in template 11 of worker-project, so HubFiles for that pair
        ' sees only this table's pushes.
        Register("WorkerStation", "worker-project", 11)
        AddRows("WorkerStation", "2026-02-01 08:00:00", "2026-02-01 08:01:00")
        ' With 64 more tables the first pass holds more push jobs than one wait can take handles.
        For station = 1 To 64
            Register("WorkerStation" & station, "worker-project", 100 + station)
            AddRows("WorkerStation" & station, "2026-02-01 08:00:00")
        Next
        ' smtp.log collects the mails of every test, so only the rise over this count is checked.
        Dim startMails = MailCount("RALVEDOR Hub Push Service Started")
        Dim objWorker As New Worker
        Dim thWorker As New Thread(AddressOf objWorker.DoWork)
        thWorker.Start()

        ' The wait is 120 seconds, not WaitFor's default 20, because the first pass also carries
        ' the 64 extra tables.
        Assert.True(WaitFor(Function() HubFiles("worker-project", 11).Count = 1, 120))
        ' The sync row's position moves to the newest row sent, 08:01, only after the hub accepted
        ' the push.
        Assert.True(WaitFor(Function() SyncRow("WorkerStation")(0) = #2/1/2026 8:01:00 AM#, 120))
        ' The view made by Register shows only rows newer than the stored position, so a later
        ' pass sees just this 08:02 row.
        AddRows("WorkerStation", "2026-02-01 08:02:00")
        ' A later pass sends it once the first has ended; Mono's pool takes its 65 jobs slowly.
        Assert.True(WaitFor(Function() SyncRow("WorkerStation")(0) = #2/1/2026 8:02:00 AM#, 120))
        objWorker.StopWork()

        ' StopWork is expected to return only once DoWork's thread has ended.
        Assert.False(thWorker.IsAlive)
        ' HubFiles drops blank lines, so two lines mean the 08:00 and 08:01 rows went up together
        ' in one file.
        Assert.Equal(2, HubFiles("worker-project", 11)(0).Length)
        ' Each CSV row is the date as CStr writes it, then the 1.5 Reading that AddRows inserts.
        Assert.StartsWith(CStr(#2/1/2026 8:00:00 AM#) & ",1.5", HubFiles("worker-project", 11)(0)(0))
        Assert.Contains("""success"":true", SyncRow("WorkerStation")(1).ToString())
        Assert.True(WaitFor(Function() MailCount("RALVEDOR Hub Push Service Started") = startMails + 1))
        Assert.Contains("push threads in process", EventLogText())
    End Sub

    <Fact>
    Public Sub Each_push_sends_at_most_ServiceMaxRecords_rows_newer_than_the_last_one_sent()
        Register("PassStation", "pass-project", 12)
        AddRows("PassStation", "2026-03-01 09:00:00", "2026-03-01 09:01:00", "2026-03-01 09:02:00", "2026-03-01 09:03:00", "2026-03-01 09:04:00")

        Call New cURLPush("PassStation").Curl2Hub()
        ' Five new rows and three per push: the first push sends 09:00 to 09:02 and stores 09:02
        ' as the position.
        Assert.Equal(#3/1/2026 9:02:00 AM#, SyncRow("PassStation")(0))
        Call New cURLPush("PassStation").Curl2Hub()
        AddRows("PassStation", "2026-03-01 09:05:00")
        ' After the second push sends 09:03 and 09:04, only the 09:05 row is newer than the
        ' position, so ListNewData names the table again.
        Assert.Equal({"PassStation"}, New DataCollector().ListNewData().Cast(Of String)().Where(Function(t) t.StartsWith("Pass")).ToArray())
        Call New cURLPush("PassStation").Curl2Hub()

        ' The three pushes give files of 3, 2 and 1 rows, oldest first.
        Assert.Equal({3, 2, 1}, HubFiles("pass-project", 12).Select(Function(f) f.Length).ToArray())
        Assert.StartsWith(CStr(#3/1/2026 9:03:00 AM#), HubFiles("pass-project", 12)(1)(0))
        Assert.Equal(#3/1/2026 9:05:00 AM#, SyncRow("PassStation")(0))
        Assert.Empty(New DataCollector().ListNewData().Cast(Of String)().Where(Function(t) t.StartsWith("Pass")))
    End Sub

    <Fact>
    Public Sub A_hub_answer_without_success_keeps_the_position_stores_the_answer_and_mails_a_failure()
        ' Template 0 is the case the hub refuses, and its answer names data_template_id.
        Register("RefusedStation", "refused-project", 0)
        AddRows("RefusedStation", "2026-04-01 10:00:00")
        Dim failureMails = MailCount("RALVEDOR Hub Push Service - Upload Failure")

        Call New cURLPush("RefusedStation").Curl2Hub()

        ' The position stays at the value a newly registered row starts with, so nothing counts as
        ' sent.
        Assert.Equal(#1/1/1900#, SyncRow("RefusedStation")(0))
        Assert.Contains("data_template_id", SyncRow("RefusedStation")(1).ToString())
        Assert.Empty(HubFiles("refused-project", 0))
        Assert.True(WaitFor(Function() MailCount("RALVEDOR Hub Push Service - Upload Failure") = failureMails + 1))

        ' The failure is mailed even when the stored position cannot be read.
        WithSetting("ServiceSQLServer", "localhost,1",
                    Sub() Assert.ThrowsAny(Of SqlException)(Sub() Call New DataWriter(1).UpdateSyncMetadata("RefusedStation", CStr(#6/1/2026#), "{""error"":""refused""}")))
        ' The second failure mail comes from the UpdateSyncMetadata call above, which throws
        ' because the server address points at port 1.
        Assert.True(WaitFor(Function() MailCount("RALVEDOR Hub Push Service - Upload Failure") = failureMails + 2))
    End Sub

    <Fact>
    Public Sub A_text_value_with_a_comma_quote_or_line_break_stays_one_csv_field()
        EnsureDatabase()
        Query("CREATE TABLE dbo.CsvNotes (LocalDateTime DATETIME NOT NULL, Place NVARCHAR(50) NOT NULL, Note NVARCHAR(50) NOT NULL)")
        Query("INSERT INTO dbo.CsvNotes (LocalDateTime, Place, Note) VALUES (@p0, @p1, @p2)", #7/1/2026 12:00:00 PM#, "Oslo, Norway", "said ""gusty""" & vbLf & "then rain")
        Dim objDataCollector As New DataCollector

        objDataCollector.SetPushRecords("CsvNotes")

        ' The field with a comma is quoted; the field with quotes and a line break is quoted, with
        ' each inner quote doubled and the break kept. The row ends with Environment.NewLine.
        Assert.Equal(CStr(#7/1/2026 12:00:00 PM#) & ",""Oslo, Norway"",""said """"gusty""""" & vbLf & "then rain""" & Environment.NewLine, objDataCollector.PushRecords)
    End Sub

    <Fact>
    Public Sub A_service_mail_reaches_recipients_separated_by_semicolons()
        WithSetting("MailRecipients", "admin@localhost;ops@localhost",
                    Sub() Call New SendMail().SendServiceMail("Mail to two recipients", "Sent to both."))

        Assert.True(WaitFor(Function() MailCount("Mail to two recipients") = 1))
    End Sub

    <Fact>
    Public Sub A_wrong_api_key_is_logged_and_mailed_and_moves_nothing()
        Register("KeyStation", "key-project", 13)
        AddRows("KeyStation", "2026-05-01 11:00:00")
        ' MailCount matches the whole subject line, so the Started and Upload Failure mails are
        ' not counted here.
        Dim errorMails = MailCount("RALVEDOR Hub Push Service")
        WithSetting("APIKey", "wrong-key", Sub() Call New cURLPush("KeyStation").Curl2Hub())

        Assert.Equal(#1/1/1900#, SyncRow("KeyStation")(0))
        Assert.Empty(HubFiles("key-project", 13))
        ' The hub's 401 answer is written to the event-log files that EventLogText joins.
        Assert.Contains("(401) Unauthorized", EventLogText())
        Assert.True(WaitFor(Function() MailCount("RALVEDOR Hub Push Service") = errorMails + 1))
    End Sub

    <Fact>
    Public Sub An_update_for_an_unknown_sync_row_is_logged_as_no_rows_updated()
        EnsureDatabase()

        ' No sync row has ID 99999, so the stored procedure changes no row.
        Call New DataWriter(99999).UpdateSyncMetadata("NoSuchTable", CStr(#6/1/2026#), "{""success"":true}")

        Assert.Contains("No rows updated after running the command 'EXEC dbo.usp_UpdateSyncMetadata'.", EventLogText())
    End Sub

End Class
