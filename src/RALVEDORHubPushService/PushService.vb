Imports System.ServiceProcess
Imports System.Threading

''' <summary>
''' The Windows service that ProjectInstaller registers. OnStart runs Worker.DoWork on a thread of
''' its own, and OnStop asks the worker to finish.
''' </summary>
Public Class PushService
    Inherits ServiceBase

    Private ReadOnly m_objWorker As New Worker
    Private m_thWorker As Thread

    Public Sub New()
        ServiceName = "RALVEDOR Hub Push Service"
    End Sub

    Public Shared Sub Main()
        ServiceBase.Run(New PushService)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        m_thWorker = New Thread(AddressOf m_objWorker.DoWork)
        m_thWorker.Start()
    End Sub

    Protected Overrides Sub OnStop()
        m_objWorker.StopWork()
    End Sub

End Class
