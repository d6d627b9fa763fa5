' Sends a plain-text notification mail configured entirely from service settings. DataMonitor uses
' it to report failures. When mail is disabled the call returns without sending. Send failures are
' logged and swallowed, so a broken mail setup does not replace the error the caller is already
' handling.
Imports System.Net
Imports System.Net.Mail

Public Class NotifyMail

    Public Sub SendServiceMail(ByVal strSubject As String, ByVal strMessage As String)

        Try

            If My.Settings.MailEnabled Then

                Dim nCred As NetworkCredential

                ' The client and the message are disposed when sent, and when sending fails.
                Using smtpClient As New SmtpClient(My.Settings.MailServer)
                    smtpClient.Port = My.Settings.MailPort
                    smtpClient.EnableSsl = My.Settings.MailSSL

                    ' Credentials are set only when authentication is switched on; otherwise none
                    ' are assigned.
                    If My.Settings.MailAuthenticate Then

                        nCred = New NetworkCredential(My.Settings.MailUserName, My.Settings.MailPassword)
                        smtpClient.Credentials = nCred

                    End If

                    ' MailRecipients may hold several addresses separated by semicolons or commas.
                    Using mailMessage As New MailMessage(My.Settings.ServiceEmail, My.Settings.MailRecipients.Replace(";", ","))

                        mailMessage.Subject = strSubject
                        mailMessage.Body = strMessage

                        smtpClient.Send(mailMessage)

                    End Using
                End Using

            End If

        Catch ex As Exception

            ' Not rethrown, so callers continue with their own error handling.
            EventLog.WriteEntry("RALVEDOR Hub Push Service", "Error sending mail: " & Environment.NewLine & ex.Message.ToString & Environment.NewLine & "Check your mail settings via the service management client interface.", EventLogEntryType.Error)

        End Try

    End Sub
End Class
