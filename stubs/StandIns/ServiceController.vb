' Stand-in for the Windows service control manager behind System.ServiceProcess.ServiceController, which
' these machines lack (Mono's throws NotImplementedException): a service is Running until Stop and Stopped
' until Start, and each Stop and Start writes a line naming the service. As the framework's, Status keeps
' the value it had when read until Refresh.
Namespace System.ServiceProcess
    Public Enum ServiceControllerStatus
        Stopped = 1
        StopPending = 3
        Running = 4
    End Enum

    Public Class ServiceController
        Private ReadOnly ServiceName As String
        Private Actual As ServiceControllerStatus = ServiceControllerStatus.Running
        Public Status As ServiceControllerStatus = ServiceControllerStatus.Running

        Public Sub New(name As String)
            ServiceName = name
        End Sub

        Public Sub Refresh()
            Status = Actual
        End Sub

        Public Sub WaitForStatus(desired As ServiceControllerStatus)
            Refresh()
        End Sub

        Public Sub [Stop]()
            Actual = ServiceControllerStatus.Stopped
            Console.WriteLine("Stopped " & ServiceName)
        End Sub

        Public Sub Start()
            Actual = ServiceControllerStatus.Running
            Console.WriteLine("Started " & ServiceName)
        End Sub
    End Class
End Namespace
