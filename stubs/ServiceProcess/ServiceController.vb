' Stand-in for Windows' service manager, used off Windows in place of System.ServiceProcess.
' Each service's status is one word, a ServiceControllerStatus name, in "<service name>.status"
' in the program's own folder; a service with no such file is not installed. As on Windows,
' stopping a service that is already stopped throws.
Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
    End Enum

    Public Class ServiceController
        Implements IDisposable

        Private ReadOnly statusFile As String

        Public Sub New(serviceName As String)
            statusFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, serviceName & ".status")
        End Sub

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Return [Enum].Parse(GetType(ServiceControllerStatus), IO.File.ReadAllText(Installed()).Trim())
            End Get
        End Property

        Public Sub Start()
            IO.File.WriteAllText(Installed(), ServiceControllerStatus.Running.ToString())
        End Sub

        Public Sub [Stop]()
            If Status = ServiceControllerStatus.Stopped Then
                Throw New InvalidOperationException("The service has not been started.")
            End If
            IO.File.WriteAllText(Installed(), ServiceControllerStatus.Stopped.ToString())
        End Sub

        Public Sub Refresh()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Function Installed() As String
            If Not IO.File.Exists(statusFile) Then
                Throw New InvalidOperationException(statusFile & " is missing: the service is not installed.")
            End If
            Return statusFile
        End Function
    End Class

End Namespace
