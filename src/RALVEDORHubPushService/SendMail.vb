Imports System.Net.Mail
Imports System.Net

''' <summary>
''' Settings are copied from My.Settings when an instance is created, so a new instance is needed to
''' pick up changed settings.
''' </summary>
Public Class SendMail
    Implements ISendMail

#Region "properties"

    Private _MailAuthenticate As Boolean
    Private _MailEnabled As Boolean
    Private _MailPassword As String
    Private _MailPort As String
    Private _MailRecipients As String
    Private _MailServer As String
    Private _MailSSL As Boolean
    Private _MailUserName As String
    Private _ServiceEmail As String

#Region "Interface Implementation"

    ''' <summary>
    ''' When set to true, mail authentication is enabled.  
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    Public Property MailAuthenticate() As Boolean Implements ISendMail.MailAuthenticate
        Get
            Return _MailAuthenticate
        End Get
        Set(ByVal value As Boolean)
            _MailAuthenticate = value
        End Set
    End Property
    ''' <summary>
    ''' When set to true, mail sending is enabled.  Note that all mail will cease to send when set to false.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    Public Property MailEnabled() As Boolean Implements ISendMail.MailEnabled
        Get
            Return _MailEnabled
        End Get
        Set(ByVal value As Boolean)
            _MailEnabled = value
        End Set
    End Property
    ''' <summary>
    ''' This is the password for the account used by the system to send mail.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String - "********"</returns>
    Public Property MailPassword() As String Implements ISendMail.MailPassword
        Get
            ' The stored password is never returned. Only SendServiceMail uses it.
            Return "********"
        End Get
        Set(ByVal value As String)
            _MailPassword = value
        End Set
    End Property
    ''' <summary>
    ''' Mail port is typically 25, but may vary depending on your network and mail server configuration.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    Public Property MailPort() As String Implements ISendMail.MailPort
        Get
            Return _MailPort
        End Get
        Set(ByVal value As String)
            _MailPort = value
        End Set
    End Property
    ''' <summary>
    ''' The mail recipients should be a string of email addresses that represent people that would like to be notified upon a system or database error.
    ''' Use a semicolon to separate valid email addresses.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    Public Property MailRecipients() As String Implements ISendMail.MailRecipients
        Get
            Return _MailRecipients
        End Get
        Set(ByVal value As String)
            _MailRecipients = value
        End Set
    End Property
    ''' <summary>
    ''' The mail server is the SMTP server to send mail through, may be an IP address or domain name.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    Public Property MailServer() As String Implements ISendMail.MailServer
        Get
            Return _MailServer
        End Get
        Set(ByVal value As String)
            _MailServer = value
        End Set
    End Property
    ''' <summary>
    ''' Set to true if SSL is a port requirement for your mail server.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    Public Property MailSSL() As Boolean Implements ISendMail.MailSSL
        Get
            Return _MailSSL
        End Get
        Set(ByVal value As Boolean)
            _MailSSL = value
        End Set
    End Property
    ''' <summary>
    ''' The mail user name is an account label used by the system to send mail.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    Public Property MailUserName() As String Implements ISendMail.MailUserName
        Get
            Return _MailUserName
        End Get
        Set(ByVal value As String)
            _MailUserName = value
        End Set
    End Property
    ''' <summary>
    ''' The value of service email is used as a mail address label for system generated emails.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    Public Property ServiceEmail() As String Implements ISendMail.ServiceEmail
        Get
            Return _ServiceEmail
        End Get
        Set(ByVal value As String)
            _ServiceEmail = value
        End Set
    End Property

#End Region

#End Region

#Region "methods"
    Public Sub New()
        _MailServer = My.Settings.MailServer
        _MailPort = My.Settings.MailPort
        _MailRecipients = My.Settings.MailRecipients
        _MailAuthenticate = My.Settings.MailAuthenticate
        _MailUserName = My.Settings.MailUserName
        _MailPassword = My.Settings.MailPassword
        _MailSSL = My.Settings.MailSSL
        _MailEnabled = My.Settings.MailEnabled
        _ServiceEmail = My.Settings.ServiceEmail
    End Sub

    ''' <summary>
    ''' Does nothing when MailEnabled is False. Every failure is written to the event log and never
    ''' rethrown, so callers can use this inside their own Catch blocks.
    ''' </summary>
    Public Sub SendServiceMail(ByVal strSubject As String, ByVal strMessage As String) Implements ISendMail.SendServiceMail
        Try
            If MailEnabled Then
                ' The client and the message are disposed when sent, and when sending fails.
                Using m_mailclient As New SmtpClient(_MailServer)
                    Dim m_auth As NetworkCredential
                    ' A port setting that is not a whole number makes CInt throw, and the Catch below
                    ' handles it.
                    m_mailclient.Port = CInt(_MailPort)
                    m_mailclient.EnableSsl = _MailSSL
                    ' Without MailAuthenticate, no credentials are attached.
                    If MailAuthenticate Then
                        m_auth = New NetworkCredential(_MailUserName, _MailPassword)
                        m_mailclient.Credentials = m_auth
                    End If

                    ' An empty sender or recipient string makes the MailMessage constructor throw,
                    ' which is also logged below. Recipients are separated by semicolons, as the
                    ' MailRecipients property says, or by commas.
                    Using msg As New MailMessage(_ServiceEmail, _MailRecipients.Replace(";", ","))
                        msg.Subject = strSubject
                        msg.Body = strMessage
                        m_mailclient.Send(msg)
                    End Using
                End Using
            End If
        Catch ex As Exception
            EventLog.WriteEntry("RALVEDOR Hub Push Service", "Error sending mail: " + Environment.NewLine + ex.Message.ToString + Environment.NewLine + "Check your mail settings via the service management client interface.", EventLogEntryType.Error)
        End Try
    End Sub

#End Region

End Class
