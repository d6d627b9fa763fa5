''' <summary>
''' The push service's database settings, as DataCollector and DataWriter hold them.
''' </summary>
Public Interface IServiceDatabase
    Property ServiceSQLServer() As String
    Property ServiceDatabase() As String
    Property ServiceAuthentication() As String
    Property ServiceUserName() As String
    Property ServicePassword() As String
    Property ServiceConnectionString() As String
    Property ServiceMaxRecords() As Integer
    Property ServiceDBTimeout() As Integer
    Property ServiceLastRecordDateTime() As Date
    Property SyncID() As Integer
    Sub SetConnectionString()
End Interface

''' <summary>
''' One table's batch of rows and its sync metadata, as DataCollector gathers them for cURLPush.
''' </summary>
Public Interface IStreamMetadata
    Property PushRecords() As String
    Property SyncID() As Integer
    Property ProjectID() As String
    Property DataTemplateID() As Integer
    Property FileName() As String
    Property LastRecordDateTime() As Date
    Property TotalCols() As Integer
    Property TotalRows() As Integer
End Interface

''' <summary>
''' The mail settings and the send method of the service's notifications.
''' </summary>
Public Interface ISendMail
    Property MailAuthenticate() As Boolean
    Property MailEnabled() As Boolean
    Property MailPassword() As String
    Property MailPort() As String
    Property MailRecipients() As String
    Property MailServer() As String
    Property MailSSL() As Boolean
    Property MailUserName() As String
    Property ServiceEmail() As String
    Sub SendServiceMail(ByVal strSubject As String, ByVal strMessage As String)
End Interface
