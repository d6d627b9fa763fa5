Imports System.Threading

Public Class PushThreadManager


    Private m_thMain As Thread
    Private m_booMustStop As Boolean

    Public Sub StopWork()
        m_booMustStop = True

        If Not m_thMain Is Nothing Then
            If Not m_thMain.Join(100) Then
                m_thMain.Abort()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs one push job on a pool thread. Item 0 of the argument list identifies the work for
    ''' cURLPush, and item 1 is the ManualResetEvent that Worker waits on.
    ''' </summary>
    Public Sub DoWork(ByVal arylstDoWorkArgs As Object)
        m_thMain = Thread.CurrentThread
        Dim objcURLPush As New cURLPush(arylstDoWorkArgs(0).ToString)

        Try
            objcURLPush.Curl2Hub()
        Catch ex As Exception
            EventLog.WriteEntry("RALVEDOR Hub Push Service", "Error in PushThreadManager class - DoWork method." + Environment.NewLine + ex.Message.ToString, EventLogEntryType.Error)

            'we are sending a mail upon an unforeseen error
            Dim objSendMail As New SendMail()
            objSendMail.SendServiceMail("RALVEDOR Hub Push Service - Error", "Error in PushThreadManager class - DoWork method." + Environment.NewLine + ex.Message.ToString)

        Finally
            ' Set in Finally so that Worker's wait on this event returns even when the push throws.
            CType(arylstDoWorkArgs(1), ManualResetEvent).Set()

        End Try
    End Sub

End Class
