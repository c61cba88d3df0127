' Stand-in for the Service Control Manager (System.ServiceProcess), which Mono on Linux does not
' implement. A service is a key under HKLM\SYSTEM\CurrentControlSet\Services whose Status value
' holds its state, so every process sees it. Start and Stop only set that state: no program runs.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports Microsoft.Win32

Namespace Global.System.ServiceProcess
    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
        ContinuePending = 5
        PausePending = 6
        Paused = 7
    End Enum

    Public Class ServiceController
        Inherits Component

        Friend Const ServicesKey As String = "SYSTEM\CurrentControlSet\Services"
        Private _status As ServiceControllerStatus?

        Public ReadOnly Property ServiceName As String

        Public Sub New(name As String)
            ServiceName = name
        End Sub

        Public Shared Function GetServices() As ServiceController()
            Using key = Registry.LocalMachine.CreateSubKey(ServicesKey)
                Return key.GetSubKeyNames().Select(Function(name)
                                                       Using service = key.OpenSubKey(name)
                                                           Return New ServiceController(CStr(service.GetValue("DisplayName")))
                                                       End Using
                                                   End Function).ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Read once, then kept until Refresh. A service that is not installed throws.
        ''' </summary>
        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                If _status Is Nothing Then
                    Using key = Registry.LocalMachine.OpenSubKey($"{ServicesKey}\{ServiceName}")
                        If key Is Nothing Then Throw New InvalidOperationException($"Service {ServiceName} was not found on computer '.'.")
                        _status = CType(key.GetValue("Status"), ServiceControllerStatus)
                    End Using
                End If
                Return _status.Value
            End Get
        End Property

        Public Sub Refresh()
            _status = Nothing
        End Sub

        Public Sub Start()
            SetStatus(ServiceControllerStatus.Running)
        End Sub

        Public Sub [Stop]()
            SetStatus(ServiceControllerStatus.Stopped)
        End Sub

        Private Sub SetStatus(status As ServiceControllerStatus)
            Using key = Registry.LocalMachine.OpenSubKey($"{ServicesKey}\{ServiceName}", True)
                If key Is Nothing Then Throw New InvalidOperationException($"Cannot open {ServiceName} service on computer '.'.")
                key.SetValue("Status", CInt(status))
                key.Flush()
            End Using
        End Sub
    End Class

    Public Class ServiceInstaller
        Inherits Installer

        Public Property ServiceName As String

        ''' <summary>
        ''' Registers the service, stopped. Mono keeps key names in lower case, so the name is kept as
        ''' DisplayName too.
        ''' </summary>
        Public Overrides Sub Install(stateSaver As IDictionary)
            MyBase.Install(stateSaver)
            Using key = Registry.LocalMachine.CreateSubKey($"{ServiceController.ServicesKey}\{ServiceName}")
                key.SetValue("DisplayName", ServiceName)
                key.SetValue("Status", CInt(ServiceControllerStatus.Stopped))
                key.Flush()
            End Using
        End Sub

        Public Overrides Sub Uninstall(savedState As IDictionary)
            Registry.LocalMachine.DeleteSubKeyTree($"{ServiceController.ServicesKey}\{ServiceName}", False)
            MyBase.Uninstall(savedState)
        End Sub
    End Class
End Namespace
