''' <summary>
''' Holds the push service database settings for one SyncID, loaded from My.Settings, and writes
''' each upload's outcome back through dbo.usp_UpdateSyncMetadata.
''' </summary>
Public Class DataWriter
    Implements IServiceDatabase

#Region "Properties"

    ''' <summary>
    ''' The underscore properties only wrap the double-underscore fields. Unlike the public setters,
    ''' they do not rebuild the connection string.
    ''' </summary>
    Private Property _ServiceSQLServer() As String
        Get
            Return __ServiceSQLServer
        End Get
        Set(ByVal value As String)
            __ServiceSQLServer = value
        End Set
    End Property
    Private Property _ServiceDatabase() As String
        Get
            Return __ServiceDatabase
        End Get
        Set(ByVal value As String)
            __ServiceDatabase = value
        End Set
    End Property
    Private Property _ServiceAuthentication() As String
        Get
            Return __ServiceAuthentication
        End Get
        Set(ByVal value As String)
            __ServiceAuthentication = value
        End Set
    End Property
    Private Property _ServiceUserName() As String
        Get
            Return __ServiceUserName
        End Get
        Set(ByVal value As String)
            __ServiceUserName = value
        End Set
    End Property
    Private Property _ServicePassword() As String
        Get
            Return __ServicePassword
        End Get
        Set(ByVal value As String)
            __ServicePassword = value
        End Set
    End Property
    Private Property _ServiceConnectionString() As String
        Get
            Return __ServiceConnectionString
        End Get
        Set(ByVal value As String)
            __ServiceConnectionString = value
        End Set
    End Property
    Private Property _ServiceMaxRecords() As Integer
        Get
            Return __ServiceMaxRecords
        End Get
        Set(ByVal value As Integer)
            __ServiceMaxRecords = value
        End Set
    End Property
    Private Property _ServiceDBTimeout() As Integer
        Get
            Return __ServiceDBTimeout
        End Get
        Set(ByVal value As Integer)
            __ServiceDBTimeout = value
        End Set
    End Property
    Private Property _ServiceLastRecordDateTime() As Date
        Get
            Return __ServiceLastRecordDateTime
        End Get
        Set(ByVal value As Date)
            __ServiceLastRecordDateTime = value
        End Set
    End Property
    Private Property _SyncID() As Integer
        Get
            Return __SyncID
        End Get
        Set(ByVal value As Integer)
            __SyncID = value
        End Set
    End Property

#Region "Interface Implementation"
    ''' <summary>
    ''' The SQL Server hosting the RALVEDOR push service database.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    Public Property ServiceSQLServer() As String Implements IServiceDatabase.ServiceSQLServer
        Get
            Return _ServiceSQLServer
        End Get
        Set(ByVal value As String)
            _ServiceSQLServer = value
            ' Each setter that feeds the connection string rebuilds it at once, so
            ' _ServiceConnectionString always matches the current server, database, user and
            ' password.
            SetConnectionString()
        End Set
    End Property
    ''' <summary>
    ''' The name of the database to synchronize.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    Public Property ServiceDatabase() As String Implements IServiceDatabase.ServiceDatabase
        Get
            Return _ServiceDatabase
        End Get
        Set(ByVal value As String)
            _ServiceDatabase = value
            SetConnectionString()
        End Set
    End Property
    ''' <summary>
    ''' Authentication type to your SQL server.  Valid values are SQL or Windows.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    Public Property ServiceAuthentication() As String Implements IServiceDatabase.ServiceAuthentication
        Get
            Return _ServiceAuthentication
        End Get
        Set(ByVal value As String)
            ' This value is replaced on the next SetConnectionString call. That call sets
            ' "Windows" or "SQL" depending on whether a user name and a password are both present.
            _ServiceAuthentication = value
        End Set
    End Property
    ''' <summary>
    ''' SQL Server username used to authenticate to the RALVEDOR push service database.
    ''' If Windows Authentication selected, enter a Windows user name including the fully qualified domain name, i.e. DOMAIN\username
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    Public Property ServiceUserName() As String Implements IServiceDatabase.ServiceUserName
        Get
            Return _ServiceUserName
        End Get
        Set(ByVal value As String)
            _ServiceUserName = value
            SetConnectionString()
        End Set
    End Property
    ''' <summary>
    ''' Password for the user account authenticating to the RALVEDOR push service database.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String of "********"</returns>
    Public Property ServicePassword() As String Implements IServiceDatabase.ServicePassword
        Get
            ' The stored password is never returned. Only _ServiceConnectionString carries it.
            Return "********"
        End Get
        Set(ByVal value As String)
            _ServicePassword = value
            SetConnectionString()
        End Set
    End Property
    ''' <summary>
    ''' Connection string to the RALVEDOR push service database.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>Returns a formatted string that is obscures your password. The string may be used to connect to your database.</returns>
    Public Property ServiceConnectionString() As String Implements IServiceDatabase.ServiceConnectionString
        Get
            ' VB string comparison treats Nothing as equal to "", so this test picks the same
            ' branch as the IsNullOrEmpty test in SetConnectionString. The string returned here
            ' always carries the masked password.
            If Not _ServiceUserName = "" And Not _ServicePassword = "" Then
                Return "Data Source=" & _ServiceSQLServer & ";Initial Catalog=" & _ServiceDatabase & ";User Id=" & _ServiceUserName & ";Password=********;"
            Else
                Return "Data Source=" & _ServiceSQLServer & ";Initial Catalog=" & _ServiceDatabase & ";Integrated Security=SSPI;"
            End If

        End Get
        Set(ByVal value As String)
            'we are not setting the connection string based on user input
            'the connection string can be retreived by applications implementing this 
            'class, uses a formatted string that has the password masked, i.e. ******.
            'ServiceConnectionString property is used as a retreive value only, the value
            'passed in does not affect the connection string.  
            SetConnectionString()
        End Set
    End Property

    ''' <summary>
    ''' A user name without a password, or a password without a user name, falls back to integrated
    ''' security. For example, user "svc" with an empty password gives Integrated Security=SSPI and
    ''' authentication "Windows".
    ''' </summary>
    Public Sub SetConnectionString() Implements IServiceDatabase.SetConnectionString
        If (String.IsNullOrEmpty(_ServiceUserName) Or String.IsNullOrEmpty(_ServicePassword)) Then
            _ServiceConnectionString = "Data Source=" + _ServiceSQLServer + ";Initial Catalog=" + _ServiceDatabase + ";Integrated Security=SSPI;"
            _ServiceAuthentication = "Windows"
        Else
            _ServiceConnectionString = "Data Source=" + _ServiceSQLServer + ";Initial Catalog=" + _ServiceDatabase + ";User Id=" + _ServiceUserName + ";Password=" + _ServicePassword + ";"
            _ServiceAuthentication = "SQL"
        End If
    End Sub

    ''' <summary>
    ''' ServiceMaxRecords should be set to the same value used for the upload method.
    ''' This value determines how many invalid records will show up in the reports.  
    ''' Example: If you published a report after uploading one month's worth of data, 
    ''' and set the upload size to 1000 records, the report will display up to 1000 invalid
    ''' records and aggregations for missing values based on the upload data.
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Integer</returns>
    Public Property ServiceMaxRecords() As Integer Implements IServiceDatabase.ServiceMaxRecords
        Get
            Return _ServiceMaxRecords
        End Get
        Set(ByVal value As Integer)
            _ServiceMaxRecords = value
        End Set
    End Property
    ''' <summary>
    ''' ServiceDBTimeout value represents the number of seconds transact-SQL statements will 
    ''' execute before timing out.
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Integer</returns>
    Public Property ServiceDBTimeout() As Integer Implements IServiceDatabase.ServiceDBTimeout
        Get
            Return _ServiceDBTimeout
        End Get
        Set(ByVal value As Integer)
            _ServiceDBTimeout = value
        End Set
    End Property
    ''' <summary>
    ''' ServiceLastRecordDateTime value is returned as a date after data collection executions.
    ''' </summary>
    ''' <value>Date - dd/MMM/yyyy HH:mm:ss UTC-05:00</value>
    ''' <returns>Date - dd/MMM/yyyy HH:mm:ss UTC-05:00</returns>
    Public Property ServiceLastRecordDateTime() As Date Implements IServiceDatabase.ServiceLastRecordDateTime
        Get
            Return _ServiceLastRecordDateTime
        End Get
        Set(ByVal value As Date)
            _ServiceLastRecordDateTime = value
        End Set
    End Property
    ''' <summary>
    ''' SyncID is set on initialization of the DataWriter class.
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Integer</returns>
    Public Property SyncID() As Integer Implements IServiceDatabase.SyncID
        Get
            Return _SyncID
        End Get
        Set(ByVal value As Integer)
            _SyncID = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' These defaults last only until the constructor copies in My.Settings.
    ''' </summary>
    Private __ServiceSQLServer As String = "YourServer\YourDatabase"
    Private __ServiceDatabase As String = "RALVEDORPushService"
    Private __ServiceAuthentication As String = ""
    Private __ServiceUserName As String = ""
    Private __ServicePassword As String = ""
    Private __ServiceConnectionString As String
    Private __ServiceMaxRecords As Integer = 100
    Private __ServiceDBTimeout As Integer = 300
    ''' <summary>
    ''' This value stays until GetServiceLastRecordDateTime finds a row for the SyncID.
    ''' </summary>
    Private __ServiceLastRecordDateTime As Date = "1/1/1900 00:00:00"
    Private __SyncID As Integer

#End Region

#Region "Methods"
    ''' <summary>
    ''' Assigns through the private properties so the connection string is built once, at the end,
    ''' from the complete set of settings.
    ''' </summary>
    Public Sub New(ByVal SyncID As Integer)
        __SyncID = SyncID
        Me._ServiceSQLServer = My.Settings.ServiceSQLServer
        Me._ServiceDatabase = My.Settings.ServiceDatabase
        ' SetConnectionString below overwrites this, so the stored setting does not decide how the
        ' connection authenticates.
        Me._ServiceAuthentication = My.Settings.ServiceAuthentication
        Me._ServiceUserName = My.Settings.ServiceUserName
        Me._ServicePassword = My.Settings.ServicePassword
        Me._ServiceMaxRecords = My.Settings.ServiceMaxRecords
        Me._ServiceDBTimeout = My.Settings.DBTimeout
        SetConnectionString()
    End Sub
    ''' <summary>
    ''' Updates the metadata tables with the latest files successfully uploaded to the RALVEDOR Hub.  This 
    ''' method is called by the cURLPush class when a file is successfully uploaded.
    ''' </summary>
    ''' <param name="TableName">Table name to update synchronization metadata for.</param>
    ''' <param name="LastRecordDateTime">Last record date time to update synchronization metadata for.</param>
    ''' <param name="Response">Response from the RALVEDOR Hub server after file upload.</param>
    Public Sub UpdateSyncMetadata( _
                ByVal TableName As String, _
                ByVal LastRecordDateTime As String, _
                ByVal Response As String _
                )

        ' The match is case-sensitive, so any response without lowercase "success" counts as a
        ' failure. Response must not be Nothing, because this check runs outside any Try.
        If Response.Contains("success") = False Then
            'sending mail on a sync failure, first, as reading the stored position below throws to
            'the caller when the database cannot be reached
            Try
                ' SendServiceMail logs its own send errors. This Catch covers the rest, so the
                ' metadata update below still runs after a mail problem.
                Dim objSendMail As New SendMail
                With objSendMail
                    .SendServiceMail("RALVEDOR Hub Push Service - Upload Failure", "Error uploading data for " + TableName + " to the hub: " + Environment.NewLine + Response)
                End With
            Catch ex As Exception
                EventLog.WriteEntry("RALVEDOR Hub Push Service", "Error sending mail from the DataWriter class after push failure for file " + TableName + "." + Environment.NewLine + ex.Message.ToString, EventLogEntryType.Error)
            End Try

            'error handling routine when sync fails
            GetServiceLastRecordDateTime()
            ' The Date-to-String conversion here uses the current culture's format.
            LastRecordDateTime = ServiceLastRecordDateTime
        End If

        'write response and update last record date times
        Try
            ' Uses the private string that holds the real password, since the public property
            ' returns the masked one.
            Using objSqlConnection As New SqlClient.SqlConnection(_ServiceConnectionString)
                objSqlConnection.Open()

                Using objSqlcommand As New SqlClient.SqlCommand("dbo.usp_UpdateSyncMetadata", objSqlConnection)
                    objSqlcommand.CommandType = CommandType.StoredProcedure

                    ' Sized for five characters, so SyncID values up to 99999 fit.
                    Dim sqlParamSyncID As New SqlClient.SqlParameter("@SyncID", SqlDbType.NVarChar, 5)
                    sqlParamSyncID.Value = SyncID.ToString
                    ' The last record time travels as text of up to 50 characters.
                    Dim sqlParamLastRecordDateTime As New SqlClient.SqlParameter("@LastRecordDateTime", SqlDbType.NVarChar, 50)
                    sqlParamLastRecordDateTime.Value = LastRecordDateTime.ToString
                    ' The response is stored as text of up to 4000 characters.
                    Dim sqlParamResponse As New SqlClient.SqlParameter("@Response", SqlDbType.NVarChar, 4000)
                    sqlParamResponse.Value = Response
                    Dim sqlParamRecordsAffected As New SqlClient.SqlParameter("@RecordsAffected", SqlDbType.Int)
                    sqlParamRecordsAffected.Direction = ParameterDirection.Output
                    objSqlcommand.Parameters.Add(sqlParamSyncID)
                    objSqlcommand.Parameters.Add(sqlParamLastRecordDateTime)
                    objSqlcommand.Parameters.Add(sqlParamResponse)
                    objSqlcommand.Parameters.Add(sqlParamRecordsAffected)
                    objSqlcommand.ExecuteNonQuery()
                    ' A value below one is turned into ArgumentOutOfRangeException only to reach
                    ' its own log entry below. That case is logged but not mailed.
                    If sqlParamRecordsAffected.Value < 1 Then
                        Throw New System.ArgumentOutOfRangeException
                    End If
                End Using
            End Using
        Catch argex As System.ArgumentOutOfRangeException
            EventLog.WriteEntry("RALVEDOR Hub Push Service", "No rows updated after running the command 'EXEC dbo.usp_UpdateSyncMetadata'.", EventLogEntryType.Error)
        Catch ex As Exception
            EventLog.WriteEntry("RALVEDOR Hub Push Service", "Error in DataWriter class." + Environment.NewLine + ex.Message.ToString, EventLogEntryType.Error)

            'we are sending a mail on write errors as log is full
            Dim objSendMail As New SendMail()
            objSendMail.SendServiceMail("RALVEDOR Hub Push Service - Error", "Error in DataWriter class." + Environment.NewLine + ex.Message.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' Reads LastRecordDateTime for this SyncID into _ServiceLastRecordDateTime. With no matching
    ''' row the previous value stays, and with several rows the last one read wins.
    ''' </summary>
    Private Sub GetServiceLastRecordDateTime()
        Using sqlServerconnection As New SqlClient.SqlConnection(_ServiceConnectionString)

            sqlServerconnection.Open()

            'The SELECT command uses a SqlCommand to retrieve data. 
            Dim sSQLstmt = "SELECT LastRecordDateTime" _
                            & " FROM dbo.RALVEDORHubSync" _
                            & " WHERE SyncID = @SyncID"


            Using serviceConnectionCommand As New SqlClient.SqlCommand(sSQLstmt, sqlServerconnection)
                ' ServiceDBTimeout is in seconds.
                serviceConnectionCommand.CommandTimeout = ServiceDBTimeout
                serviceConnectionCommand.Parameters.AddWithValue("@SyncID", _SyncID)

                Dim objSqlDataReader As SqlClient.SqlDataReader = Nothing
                objSqlDataReader = serviceConnectionCommand.ExecuteReader()

                While objSqlDataReader.Read()
                    ' A NULL column gives an empty string, which CDate rejects with an exception
                    ' that propagates to the caller.
                    _ServiceLastRecordDateTime = CDate(objSqlDataReader.Item(0).ToString)
                End While
            End Using
        End Using
    End Sub

#End Region

End Class
