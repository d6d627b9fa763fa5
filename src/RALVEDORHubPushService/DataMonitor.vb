' Finds which entries have pending push records by running a stored procedure and returning the
' first column of each row whose second column is positive, as strings. ListNewData gets its
' connection string from SetConnectionString. On any failure the error is written to the event
' log, mailed through NotifyMail, and rethrown so the caller can stop the service.
Imports System.Data.SqlClient

Public Class DataMonitor

    Public Shared Function ListNewData() As ArrayList

        Dim myArrayList As New ArrayList()
        ' SetConnectionString runs outside the Try, so a failure there reaches the caller without
        ' the mail notification below.
        Dim conn As New SqlConnection(SetConnectionString())
        Dim reader As SqlDataReader = Nothing

        Try

            conn.Open()

            Dim scmd As New SqlCommand("EXEC dbo.usp_GetPushRecordCount", conn)
            ' The check interval setting doubles as the command timeout in seconds.
            scmd.CommandTimeout = My.Settings.DataCheckInterval
            reader = scmd.ExecuteReader()

            While reader.Read()
                ' For a row ("A", 3) "A" is added; for ("B", 0) nothing is added.
                If reader(1) > 0 Then
                    myArrayList.Add(reader(0).ToString())
                End If
            End While

        Catch sqlEx As SqlException

            Dim notify As NotifyMail
            EventLog.WriteEntry("RALVEDOR Hub Push Service", "SQL Exception in the DataMonitor class." & Environment.NewLine & sqlEx.Message.ToString, EventLogEntryType.Error)
            notify = New NotifyMail
            notify.SendServiceMail("RALVEDOR Hub Push Service - Error", "SQL Exception in the DataMonitor class." & Environment.NewLine & sqlEx.Message.ToString)

            'Sends the exception back up the stack so that the service can be shut down gracefully.
            Throw sqlEx

        Catch ex As Exception

            EventLog.WriteEntry("RALVEDOR Hub Push Service", "SQL Exception in the DataMonitor class." & Environment.NewLine & ex.Message.ToString, EventLogEntryType.Error)
            Dim notify As New NotifyMail()
            notify.SendServiceMail("RALVEDOR Hub Push Service - Error", "SQL Exception in the DataMonitor class." & Environment.NewLine & ex.Message.ToString)

            'Sends the exception back up the stack so that the service can be shut down gracefully.
            Throw ex

        Finally

            ' The reader is still Nothing if Open or ExecuteReader failed, hence the check; the
            ' connection is closed in every case.
            If reader IsNot Nothing Then
                reader.Close()
            End If
            conn.Close()

        End Try

        Return myArrayList

    End Function

    Public Shared Function SetConnectionString()

        Dim strConn As String = ""

        Try

            strConn = "Data Source=" & My.Settings.ServiceSQLServer & ";Initial Catalog=" & My.Settings.ServiceDatabase & ";"

            ' Only the exact value "Windows" selects integrated security; any other value uses the
            ' stored SQL login.
            If My.Settings.ServiceAuthentication = "Windows" Then

                strConn &= "Integrated Security=SSPI;"

            Else

                strConn &= "User Id=" & My.Settings.ServiceUserName & ";Password=" & My.Settings.ServicePassword & ";"

            End If

        Catch ex As Exception

            EventLog.WriteEntry("RALVEDOR Hub Push Service", "Error connecting to SQL Server: " & Environment.NewLine & ex.Message.ToString & Environment.NewLine & "Service will now be terminated.", EventLogEntryType.Error)

            'Sends the exception back up the stack so that the service can be shut down gracefully.
            Throw ex

        End Try

        Return strConn

    End Function

End Class
