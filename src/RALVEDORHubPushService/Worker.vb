Imports System.Threading

''' <summary>
''' Main service loop. Each pass lists new data, queues one PushThreadManager job per item, and
''' waits for all of them before starting the next pass.
''' </summary>
Public Class Worker
    Private m_thMain As Thread
    Private m_booMustStop As Boolean = False
    Private ReadOnly myLock = New Object

    ''' <summary>
    ''' The flag must be set before the pulse, because DoWork checks it only at the top of each
    ''' pass.
    ''' </summary>
    Public Sub StopWork()
        Try
            m_booMustStop = True
            'we are notifying the DoWork method to stop looping.
            SyncLock myLock
                ' The pulse reaches DoWork only while it sits in Monitor.Wait. Otherwise the flag
                ' is seen at the next loop check, after at most one more interval.
                Monitor.Pulse(myLock)
            End SyncLock

            ' The loop itself calls this from its Catch, and a thread cannot wait for itself.
            If Not m_thMain Is Nothing AndAlso m_thMain IsNot Thread.CurrentThread Then
                ' Gives the loop up to 300000 ms (five minutes) to finish running uploads before
                ' it is aborted.
                If Not m_thMain.Join(300000) Then
                    m_thMain.Abort()
                End If
            End If
        Catch ex As Exception
            EventLog.WriteEntry("RALVEDOR Hub Push Service", "Error in Worker class." + Environment.NewLine + "StopWork() exception: " + ex.Message.ToString, EventLogEntryType.Error)
        End Try
    End Sub

    Private Shared resetEvents() As ManualResetEvent

    Public Sub DoWork()
        m_thMain = Thread.CurrentThread
        Dim objDataCollector As New DataCollector

        Dim arylstThreadArgumentList As New ArrayList
        Dim arylstWorkList As New ArrayList
        Dim objSendMail As New SendMail()
        ReDim resetEvents(Environment.ProcessorCount - 1)

        Try
            'we are sending a mail upon successful startup of the service
            With objSendMail
                .SendServiceMail("RALVEDOR Hub Push Service Started", "Informational message: RALVEDOR Hub Push Service Started at " & DateTime.Now() & " on agent " & Environment.MachineName.ToString & "." + Environment.NewLine + "No further action required.")
            End With
            ' The thread pool keeps its default limits: each upload blocks a pool thread while the
            ' web request waits on further pool threads, so a cap at or below the number of uploads
            ' under way (two threads on two processors) stalls every push.
            Do While m_booMustStop = False

                arylstWorkList = objDataCollector.ListNewData()
                ''we are only spawning a thread for work that needs to be done.
                If arylstWorkList.Count > 0 Then
                    'creates an array equal in length to the number of push jobs
                    ReDim resetEvents(arylstWorkList.Count - 1)
                    arylstThreadArgumentList.Clear()
                    arylstThreadArgumentList.TrimToSize()
                    For indiWork As Integer = 0 To arylstWorkList.Count - 1
                        Dim ThreadManager As New PushThreadManager()
                        resetEvents(indiWork) = New ManualResetEvent(False)
                        resetEvents(indiWork).Reset()
                        ' One list per job, in the order PushThreadManager.DoWork reads it: the
                        ' work item, then its event.
                        Dim thArgs As New ArrayList
                        thArgs.Add(arylstWorkList(indiWork))
                        thArgs.Add(resetEvents(indiWork))
                        arylstThreadArgumentList.Add(thArgs)
                        ThreadPool.QueueUserWorkItem(AddressOf ThreadManager.DoWork, arylstThreadArgumentList(indiWork))
                    Next indiWork
                    EventLog.WriteEntry("RALVEDOR Hub Push Service", resetEvents.Count.ToString & " push threads in process.  Service thread sleeping for " & My.Settings.DataCheckInterval.ToString & " milliseconds, or until all operations are complete.")
                Else
                    'if there is no work to be done, we create an array to handle a single thread
                    'which will return 'true' immediately so our array is seen as complete
                    EventLog.WriteEntry("RALVEDOR Hub Push Service", "No new records available service sleeping for " & My.Settings.DataCheckInterval.ToString & " ms.")
                    ReDim resetEvents(0)
                    resetEvents(0) = New ManualResetEvent(True)
                End If

                ' Waits up to DataCheckInterval ms or until StopWork pulses, then blocks until
                ' every job has set its event, so passes never overlap.
                SyncLock myLock
                    'wait on this event with a timeout.  We can get out earlier, if we call Monitor.Pulse(myLock).
                    Monitor.Wait(myLock, My.Settings.DataCheckInterval)
                End SyncLock

                ''check our list of threads at the default interval
                ''ensure that all threads have completed before sleeping.  Each event is waited on in turn,
                ''as WaitAll takes at most 64 handles, and closed once its job has set it.
                For Each objResetEvent As ManualResetEvent In resetEvents
                    objResetEvent.WaitOne()
                    objResetEvent.Close()
                Next
            Loop
        Catch ex As Exception
            EventLog.WriteEntry("RALVEDOR Hub Push Service", "Error in Worker class." + Environment.NewLine + ex.Message.ToString + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, ""), EventLogEntryType.Error)
            ' Any exception ends the loop for good, because the flag is set and the loop is not
            ' restarted.
            StopWork()
        End Try

    End Sub

End Class
