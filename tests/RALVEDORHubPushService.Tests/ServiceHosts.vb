Imports System.Collections
Imports System.Configuration.Install
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading

''' <summary>
''' The stand-in hosts that stubs/hosts.sh starts: the service database (installed here when it is
''' missing), the hub's stored files, the mails the SMTP server printed and the event-log files.
''' </summary>
Public Module ServiceHosts

    Public ReadOnly RunFolder As String = If(Environment.GetEnvironmentVariable("RALVEDOR_RUN"), "/tmp/ralvedor-run")
    Private Const ConnectionString As String = "Data Source=localhost,14330;Initial Catalog=RALVEDORPushService;User Id=pushservice;Password=Push#Service1;"

    Public Sub EnsureDatabase()
        Dim databases = QueryIn(ConnectionString.Replace("RALVEDORPushService", "master"), "SELECT name FROM sys.databases")
        If Not databases.Any(Function(row) row(0).ToString() = "RALVEDORPushService") Then
            Dim installer As New TorbeRo.DatabaseInstaller With {.Context = New InstallContext()}
            installer.Context.Parameters("servername") = "localhost,14330"
            installer.Install(New Hashtable())
        End If
    End Sub

    Public Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As List(Of Object())
        Return QueryIn(ConnectionString, sql, values)
    End Function

    ''' <summary>The rows of sql, with values bound as @p0, @p1, ...</summary>
    Public Function QueryIn(ByVal connection As String, ByVal sql As String, ByVal ParamArray values() As Object) As List(Of Object())
        Dim rows As New List(Of Object())
        Using objSqlConn As New SqlConnection(connection)
            objSqlConn.Open()
            Dim objSqlCmd As New SqlCommand(sql, objSqlConn)
            For i = 0 To values.Length - 1
                objSqlCmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Using objDataReader = objSqlCmd.ExecuteReader()
                While objDataReader.Read()
                    Dim row(objDataReader.FieldCount - 1) As Object
                    objDataReader.GetValues(row)
                    rows.Add(row)
                End While
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>Registers a dataset as the README shows: its data table, its view and its sync row.</summary>
    Public Sub Register(ByVal table As String, ByVal projectID As String, ByVal dataTemplateID As Integer)
        EnsureDatabase()
        Query("CREATE TABLE dbo.[" & table & "Data] (LocalDateTime DATETIME NOT NULL, Reading FLOAT NOT NULL)")
        Query("CREATE VIEW dbo.[" & table & "] AS SELECT d.LocalDateTime, d.Reading FROM dbo.[" & table & "Data] d " &
              "JOIN dbo.RALVEDORHubSync s ON s.ParentTable = N'" & table & "' WHERE d.LocalDateTime > s.LastRecordDateTime")
        Query("INSERT INTO dbo.RALVEDORHubSync (ParentTable, ProjectID, DataTemplateID, FileName) VALUES (@p0, @p1, @p2, @p3)",
              table, projectID, dataTemplateID, table & ".csv")
    End Sub

    Public Sub AddRows(ByVal table As String, ByVal ParamArray times() As String)
        For Each time In times
            Query("INSERT INTO dbo.[" & table & "Data] (LocalDateTime, Reading) VALUES (@p0, 1.5)", time)
        Next
    End Sub

    ''' <summary>LastRecordDateTime and Response of the table's sync row.</summary>
    Public Function SyncRow(ByVal table As String) As Object()
        Return Query("SELECT LastRecordDateTime, Response FROM dbo.RALVEDORHubSync WHERE ParentTable = @p0", table)(0)
    End Function

    ''' <summary>The rows of each file the hub kept for the project and template, oldest first.</summary>
    Public Function HubFiles(ByVal projectID As String, ByVal dataTemplateID As Integer) As List(Of String())
        Dim folder = Path.Combine(RunFolder, "hub", projectID, dataTemplateID.ToString())
        If Not Directory.Exists(folder) Then Return New List(Of String())
        Return Directory.GetFiles(folder).OrderBy(Function(f) f).Select(Function(f) File.ReadAllLines(f).Where(Function(l) l <> "").ToArray()).ToList()
    End Function

    ''' <summary>Runs action with the service setting name set to value, and sets the setting back after.</summary>
    Public Sub WithSetting(ByVal name As String, ByVal value As Object, ByVal action As Action)
        Dim settings = Global.RALVEDORHubPushService.My.MySettings.Default
        Dim old = settings(name)
        settings(name) = value
        Try
            action()
        Finally
            settings(name) = old
        End Try
    End Sub

    Public Function MailCount(ByVal subject As String) As Integer
        Dim lines = File.ReadAllLines(Path.Combine(RunFolder, "smtp.log"))
        Return lines.Count(Function(l) l = "Subject: " & subject)
    End Function

    Public Function EventLogText() As String
        Dim folder = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Substring("local:".Length)
        Return String.Join(Environment.NewLine, Directory.GetFiles(folder, "*.log", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)))
    End Function

    ''' <summary>Waits up to 20 seconds, or as many as given, as the mail server and the pushes answer on their own time.</summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20) As Boolean
        For attempt = 1 To seconds * 5
            If condition() Then Return True
            Thread.Sleep(200)
        Next
        Return False
    End Function

End Module
