' Reads pending rows from the push-service SQL database and turns them into CSV text, along with
' the metadata needed to upload that text. The constructor loads the connection settings and
' builds the connection string that every query method uses. Changing the server, database, user
' name or password through the properties rebuilds that string. ListNewData names the tables that
' have rows waiting. SetPushRecords reads up to ServiceMaxRecords rows of one table into
' PushRecords and tracks the row count and the newest first-column time. SetStreamMetadata loads
' the sync ID, project, template and file name for that table, and callers read all of these
' results back through the IStreamMetadata properties.
Imports System.Text
Imports System.Collections
Imports System.Data.SqlClient

Public Class DataCollector
    Implements IServiceDatabase
    Implements IStreamMetadata

    ''' <summary>
    ''' Every field first gets a placeholder, so the stream metadata has values even before
    ''' SetStreamMetadata runs. Only the connection-related fields are then replaced from
    ''' application settings. The connection string is built last because it is made from those
    ''' fields.
    ''' </summary>
    Sub New()
        ' Set Defaults

        _ServiceSQLServer = "YourServer\YourDatabase"
        _ServiceDatabase = "RALVEDORPushService"
        _ServiceAuthentication = ""
        _ServiceUserName = ""
        _ServicePassword = ""
        _ServiceMaxRecords = 100
        _ServiceDBTimeout = 300
        ' The string literal is converted implicitly to a Date, so how it is parsed follows the
        ' current culture.
        _ServiceLastRecordDateTime = "1/1/1900 00:00:00"

        _PushRecords = ""

        ' These placeholders stay in place if SetStreamMetadata later finds no row for the table.
        _SyncID = -9999
        _ProjectID = "0000-0000-0000-0000"
        _DataTemplateID = 0
        _FileName = "Default.csv"
        _LastRecordDateTime = "1/1/1900 00:00:00"
        _TotalCols = 0
        _TotalRows = 0

        ' Set Properties

        _ServiceSQLServer = My.Settings.ServiceSQLServer
        _ServiceDatabase = My.Settings.ServiceDatabase
        _ServiceAuthentication = My.Settings.ServiceAuthentication
        _ServiceUserName = My.Settings.ServiceUserName
        _ServicePassword = My.Settings.ServicePassword
        _ServiceMaxRecords = My.Settings.ServiceMaxRecords
        _ServiceDBTimeout = My.Settings.DBTimeout

        SetConnectionString()

    End Sub

    ''' <summary>
    ''' Returns the first-column names from dbo.usp_GetPushRecordCount for each row whose second
    ''' column is above zero, so tables with nothing pending are left out. An empty list means no
    ''' row qualified. Any failure is written to the Application event log, sent by mail, and thrown
    ''' again to the caller.
    ''' </summary>
    Public Function ListNewData() As ArrayList

        Dim ArrListData As New ArrayList

        Try

            Using objSqlConn As New SqlConnection(_ServiceConnectionString)

                Using objSqlCmd As New SqlCommand("EXEC dbo.usp_GetPushRecordCount", objSqlConn)

                    objSqlConn.Open()

                    objSqlCmd.CommandTimeout = ServiceDBTimeout

                    Dim objDataReader As SqlDataReader = Nothing
                    objDataReader = objSqlCmd.ExecuteReader()

                    While objDataReader.Read()
                        If objDataReader(1) > 0 Then
                            ArrListData.Add(objDataReader(0).ToString)
                        End If
                    End While

                End Using

            End Using

        Catch ex As SqlException

            EventLog.WriteEntry("RALVEDOR Hub Push Service", "SQL Exception in the DataMonitor class." + Environment.NewLine + ex.Message.ToString, EventLogEntryType.Error)

            Dim objMail As New SendMail
            objMail.SendServiceMail("RALVEDOR Hub Push Service - Error", "SQL Exception in the DataMonitor class." + Environment.NewLine + ex.Message.ToString)

            Throw ex

        Catch ex As Exception

            EventLog.WriteEntry("RALVEDOR Hub Push Service", "SQL Exception in the DataMonitor class." + Environment.NewLine + ex.Message.ToString, EventLogEntryType.Error)

            Dim objMail As New SendMail
            objMail.SendServiceMail("RALVEDOR Hub Push Service - Error", "SQL Exception in the DataMonitor class." + Environment.NewLine + ex.Message.ToString)

            Throw ex

        End Try

        Return ArrListData

    End Function

    ''' <summary>
    ''' Builds PushRecords as CSV text from at most ServiceMaxRecords rows of the given table,
    ''' taking the oldest LocalDateTime first and ending each line with a newline. At the same time
    ''' it sets TotalCols to the column count, adds one to TotalRows per row, and raises
    ''' LastRecordDateTime to the latest first-column value seen. TotalRows is not reset here, so
    ''' repeated calls on one instance add up. An empty table leaves PushRecords as an empty string.
    ''' </summary>
    Public Sub SetPushRecords(ByVal TableName As String)

        Dim PushRecords As New Text.StringBuilder("")

        Using objSqlConn As New SqlConnection(_ServiceConnectionString)

            objSqlConn.Open()

            ' A table name cannot be passed as a parameter, so it is bracket-quoted with any ]
            ' doubled; a name x]y becomes [x]]y]. The cast to SMALLDATETIME sorts at minute
            ' precision, so rows within the same minute come back in no fixed order.
            Using objSqlCmd As New SqlCommand("SELECT TOP " & _ServiceMaxRecords.ToString & " * FROM dbo.[" & TableName.Replace("]", "]]") & "] ORDER BY CAST(LocalDateTime AS SMALLDATETIME)", objSqlConn)

                objSqlCmd.CommandTimeout = ServiceDBTimeout
                Dim objDataReader As SqlDataReader = Nothing
                objDataReader = objSqlCmd.ExecuteReader()

                TotalCols = objDataReader.FieldCount

                While objDataReader.Read()
                    For intRecordCounter As Integer = 0 To objDataReader.FieldCount - 1
                        If intRecordCounter = objDataReader.FieldCount - 1 Then
                            ' This branch checks column 0 only when the row has a single column,
                            ' because only then is the first field also the last. The value must
                            ' parse as a date.
                            If intRecordCounter = 0 AndAlso (CDate(objDataReader(0).ToString) > LastRecordDateTime) Then
                                LastRecordDateTime = objDataReader(0)
                            End If
                            ' The last field gets no trailing comma. Values are written in their
                            ' default string form, quoted when they hold a comma, quote or line break.
                            PushRecords.Append(CsvField(objDataReader(intRecordCounter).ToString))
                        Else
                            ' For rows with several columns, the first column is checked here. If
                            ' the rows carry 08:00, 09:15 and 08:30, LastRecordDateTime ends at
                            ' 09:15 whatever order they arrive in.
                            If intRecordCounter = 0 AndAlso (CDate(objDataReader(0).ToString) > LastRecordDateTime) Then
                                LastRecordDateTime = objDataReader(0)
                            End If
                            PushRecords.Append(CsvField(objDataReader(intRecordCounter) & "") & ",")
                        End If
                    Next
                    ' Counted once per row after all its fields are appended, so TotalRows matches
                    ' the number of CSV lines written by this call.
                    TotalRows += 1
                    PushRecords.Append(Environment.NewLine)
                End While

                ' The reader is closed before the connection is disposed by the enclosing Using.
                If Not objDataReader.IsClosed Then
                    objDataReader.Close()
                End If

            End Using

        End Using

        ' PushRecords is assigned only after every row has been read, so an exception while
        ' reading leaves the previous value in place.
        _PushRecords = PushRecords.ToString

    End Sub

    ''' <summary>
    ''' A CSV field as it is, or in double quotes with its quotes doubled when it holds a comma, a
    ''' quote or a line break.
    ''' </summary>
    Private Shared Function CsvField(ByVal Value As String) As String
        ' A value without special characters is returned unchanged. The value a,b is returned
        ' wrapped in double quotes, and say "hi" becomes "say ""hi""" because each inner quote is
        ' doubled.
        If Value.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return Value
        Return """" & Value.Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' Loads the table's stream metadata through a parameter, sending an empty string when
    ''' TableName is Nothing. Columns are read by position: sync ID, project ID, template ID, file
    ''' name, then last record time. If several rows come back, the last one wins; if none come
    ''' back, the constructor placeholders stay. The time goes to ServiceLastRecordDateTime, not
    ''' LastRecordDateTime.
    ''' </summary>
    Public Sub SetStreamMetadata(ByVal TableName As String)

        Using objSqlConn As New SqlConnection(_ServiceConnectionString)

            objSqlConn.Open()

            Using objSqlCmd As New SqlCommand("EXEC dbo.usp_GetSyncMetadataByParentTable @TableName", objSqlConn)
                objSqlCmd.Parameters.AddWithValue("@TableName", If(TableName, ""))
                objSqlCmd.CommandTimeout = ServiceDBTimeout
                Dim objDataReader As SqlDataReader = Nothing
                objDataReader = objSqlCmd.ExecuteReader()

                While objDataReader.Read()
                    ' CInt and CDate throw if a column does not hold text convertible to the
                    ' expected type.
                    _SyncID = CInt(objDataReader(0).ToString)
                    _ProjectID = objDataReader(1).ToString
                    _DataTemplateID = CInt(objDataReader(2).ToString)
                    _FileName = objDataReader(3).ToString
                    _ServiceLastRecordDateTime = CDate(objDataReader(4).ToString)
                End While
            End Using

        End Using

    End Sub

#Region " IServiceDatabase Implementations"

    ''' <summary>
    ''' Each credential or location setter below rebuilds the connection string, so a new value
    ''' affects the next query.
    ''' </summary>
    Public Property ServiceSQLServer() As String Implements IServiceDatabase.ServiceSQLServer
        Get
            Return _ServiceSQLServer
        End Get
        Set(ByVal Value As String)
            _ServiceSQLServer = Value
            SetConnectionString()
        End Set
    End Property

    Public Property ServiceDatabase() As String Implements IServiceDatabase.ServiceDatabase
        Get
            Return _ServiceDatabase
        End Get
        Set(ByVal Value As String)
            _ServiceDatabase = Value
            SetConnectionString()
        End Set
    End Property

    ''' <summary>
    ''' This setter does not rebuild the connection string. SetConnectionString overwrites the value
    ''' with Windows or SQL according to the credentials it finds.
    ''' </summary>
    Public Property ServiceAuthentication() As String Implements IServiceDatabase.ServiceAuthentication
        Get
            Return _ServiceAuthentication
        End Get
        Set(ByVal Value As String)
            _ServiceAuthentication = Value
        End Set
    End Property

    Public Property ServiceUserName() As String Implements IServiceDatabase.ServiceUserName
        Get
            Return _ServiceUserName
        End Get
        Set(ByVal Value As String)
            _ServiceUserName = Value
            SetConnectionString()
        End Set
    End Property

    Public Property ServicePassword() As String Implements IServiceDatabase.ServicePassword
        Get
            ' The stored password is never returned; the getter always gives the same mask.
            Return "********"
        End Get
        Set(ByVal Value As String)
            _ServicePassword = Value
            SetConnectionString()
        End Set
    End Property

    ''' <summary>
    ''' Gives a display form of the connection string with the password masked, while queries use
    ''' _ServiceConnectionString. The setter rebuilds from the stored fields and does not read the
    ''' value passed in.
    ''' </summary>
    Public Property ServiceConnectionString() As String Implements IServiceDatabase.ServiceConnectionString
        Get
            If _ServiceUserName <> "" And _ServicePassword <> "" Then
                Return "Data Source=" & _ServiceSQLServer & ";Initial Catalog=" & _ServiceDatabase & ";User Id=" & _ServiceUserName & ";Password=********;"
            Else
                Return "Data Source=" & _ServiceSQLServer & ";Initial Catalog=" & _ServiceDatabase & ";Integrated Security=SSPI;"
            End If
        End Get
        Set(ByVal Value As String)
            SetConnectionString()
        End Set
    End Property

    ''' <summary>
    ''' A SQL login is used only when both the user name and the password are non-empty. If either
    ''' is Nothing or empty, Windows integrated security is used instead. ServiceAuthentication is
    ''' set to match the mode chosen.
    ''' </summary>
    Public Sub SetConnectionString() Implements IServiceDatabase.SetConnectionString

        If String.IsNullOrEmpty(_ServiceUserName) Or String.IsNullOrEmpty(_ServicePassword) Then
            _ServiceConnectionString = "Data Source=" & _ServiceSQLServer & ";Initial Catalog=" & _ServiceDatabase & ";Integrated Security=SSPI;"
            _ServiceAuthentication = "Windows"
        Else
            _ServiceConnectionString = "Data Source=" & _ServiceSQLServer & ";Initial Catalog=" & _ServiceDatabase & ";User Id=" & _ServiceUserName & ";Password=" & _ServicePassword & ";"
            _ServiceAuthentication = "SQL"
        End If
    End Sub

    Public Property ServiceMaxRecords() As Integer Implements IServiceDatabase.ServiceMaxRecords
        Get
            Return _ServiceMaxRecords
        End Get
        Set(ByVal Value As Integer)
            _ServiceMaxRecords = Value
        End Set
    End Property

    Public Property ServiceDBTimeout() As Integer Implements IServiceDatabase.ServiceDBTimeout
        Get
            Return _ServiceDBTimeout
        End Get
        Set(ByVal Value As Integer)
            _ServiceDBTimeout = Value
        End Set
    End Property

    Public Property ServiceLastRecordDateTime() As Date Implements IServiceDatabase.ServiceLastRecordDateTime
        Get
            Return _ServiceLastRecordDateTime
        End Get
        Set(ByVal Value As Date)
            _ServiceLastRecordDateTime = Value
        End Set
    End Property

    Private _ServiceSQLServer As String
    Private _ServiceDatabase As String
    Private _ServiceAuthentication As String
    Private _ServiceUserName As String
    Private _ServicePassword As String
    Private _ServiceConnectionString As String
    Private _ServiceMaxRecords As Integer
    Private _ServiceDBTimeout As Integer
    ''' <summary>
    ''' Holds the newest record time loaded by SetStreamMetadata, separate from the
    ''' LastRecordDateTime raised while reading rows.
    ''' </summary>
    Private _ServiceLastRecordDateTime As Date

#End Region

#Region " IStreamMetadata Declarations"

    Public Property PushRecords() As String Implements IStreamMetadata.PushRecords
        Get
            Return _PushRecords
        End Get
        Set(ByVal Value As String)
            _PushRecords = Value
        End Set
    End Property

    ''' <summary>
    ''' One property serves both interfaces, so both see the same sync ID.
    ''' </summary>
    Public Property SyncID() As Integer Implements IStreamMetadata.SyncID, IServiceDatabase.SyncID
        Get
            Return _SyncID
        End Get
        Set(ByVal Value As Integer)
            _SyncID = Value
        End Set
    End Property

    Public Property ProjectID() As String Implements IStreamMetadata.ProjectID
        Get
            Return _ProjectID
        End Get
        Set(ByVal Value As String)
            _ProjectID = Value
        End Set
    End Property

    Public Property DataTemplateID() As Integer Implements IStreamMetadata.DataTemplateID
        Get
            Return _DataTemplateID
        End Get
        Set(ByVal Value As Integer)
            _DataTemplateID = Value
        End Set
    End Property

    Public Property FileName() As String Implements IStreamMetadata.FileName
        Get
            Return _FileName
        End Get
        Set(ByVal Value As String)
            _FileName = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts at the constructor placeholder and is raised only by SetPushRecords.
    ''' </summary>
    Public Property LastRecordDateTime() As Date Implements IStreamMetadata.LastRecordDateTime
        Get
            Return _LastRecordDateTime
        End Get
        Set(ByVal Value As Date)
            _LastRecordDateTime = Value
        End Set
    End Property

    Public Property TotalCols() As Integer Implements IStreamMetadata.TotalCols
        Get
            Return _TotalCols
        End Get
        Set(ByVal Value As Integer)
            _TotalCols = Value
        End Set
    End Property

    Public Property TotalRows() As Integer Implements IStreamMetadata.TotalRows
        Get
            Return _TotalRows
        End Get
        Set(ByVal Value As Integer)
            _TotalRows = Value
        End Set
    End Property


    Private _PushRecords As String
    Private _SyncID As Integer
    Private _ProjectID As String
    Private _DataTemplateID As Integer
    Private _FileName As String
    Private _LastRecordDateTime As Date
    Private _TotalCols As Integer
    Private _TotalRows As Integer

#End Region

End Class
