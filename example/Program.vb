Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports AUTS_SeviceControler
Imports MySqlConnector
Imports UTS_Core.UTSModule
Imports UTS_Core.UTSModule.DbTableModel.Manage
Imports UTS_Core.UTSModule.Service

''' <summary>
''' Uses the library as a caller would and prints what comes back. The first argument is the path
''' of a licence file.
''' </summary>
Module Program
    ''' <summary>
    ''' The installer below registers the service under this name, and every WinService call that
    ''' takes a name uses it as well, so the two always refer to the same service.
    ''' </summary>
    Public Const ServiceName As String = "AUTSExampleService"

    Sub Main(args As String())
        Console.WriteLine("== Packets")
        Dim packets As New UtsWebPacket
        ' This is the same object seen through IDataPacket; PacketTests shows the serial counter
        ' is shared by all FillPacket overloads, so calls made through either view advance one
        ' count.
        Dim dataPacket As IDataPacket = packets
        ' The first two packets take their serials from that counter (0, then 1, on a new
        ' instance). The third carries its own serial, 200; PacketTests shows an explicit serial
        ' leaves the counter where it was.
        Dim built = {
            packets.FillPacket(UtsWebPacket.Commands.Heartbeat),
            dataPacket.FillPacket(UtsWebPacket.Commands.SetLogType, {2}),
            packets.FillPacket(200, UtsWebPacket.Commands.GetServiceTask, Text.Encoding.UTF8.GetBytes("task1"))}
        For Each packet In built
            Console.WriteLine($"{BitConverter.ToString(packet)} accepted: {dataPacket.CheckPacket(packet)}")
        Next
        ' The packet is cloned so built(2) stays intact. Flipping the low bit of the first
        ' parameter byte also flips the low bit of the XOR over the whole packet, so the check no
        ' longer comes to 0.
        Dim corrupted = CType(built(2).Clone(), Byte())
        corrupted(UtsWebPacket.PacketBits.Param) = corrupted(UtsWebPacket.PacketBits.Param) Xor CByte(1)
        Try
            ' The result is never printed: as PacketTests shows, a bad packet makes CheckPacket
            ' throw, so the output comes from the Catch.
            dataPacket.CheckPacket(corrupted)
        Catch ex As Exception
            Console.WriteLine($"refused: {ex.Message}")
        End Try

        Console.WriteLine("== Task editors")
        Dim tasks As New TaskForms
        tasks.Add(New ConsoleTaskForm)
        tasks.Add(New ConsoleTaskForm)
        ' Indices 0 and 1 refer to the two editors added above, in the order they were added, so
        ' both Adds must come before these calls.
        tasks.SetParams(0, New Dictionary(Of String, String) From {{"Name", "backup"}, {"Interval", "60"}})
        tasks.SetParams(1, New Dictionary(Of String, String) From {{"Name", "upload"}, {"Interval", "5"}})
        ' Only task 1 gets a status. Task 0 prints whatever status the editor has when none was
        ' set.
        tasks.SetStatus(1, ServiceTask.ServiceTaskStatusEnum.Running)
        For index = 0 To 1
            Console.WriteLine($"task {index}: {String.Join(", ", tasks.GetParams(index))} {tasks.GetStatus(index)}")
        Next

        Console.WriteLine("== Licence")
        Try
            ' With no argument the licence is read from a relative path, so it depends on the
            ' working directory. The constructor already throws for a missing or unreadable file
            ' (see LicenseTests), which is why it sits inside the Try.
            Dim licence As New UTSModule.License.License(If(args.Length > 0, args(0), "licence.lic"))
            Console.WriteLine($"licence passed: {licence.CheckLicense()}")
        Catch ex As Exception
            Console.WriteLine($"licence refused: {ex.Message}")
        End Try

        Console.WriteLine("== Service register")
        ' ServiceRegisterTests shows that a new ServiceRegister with an id already stored
        ' refreshes the same row instead of adding one. The two passes should therefore print the
        ' same id, and the first pass only inserts a row when no id is stored.
        For registration = 1 To 2
            Dim register As New ServiceRegister
            register.TerminalAlias = "example"
            register.RegisterService("example")
            Console.WriteLine($"registration {registration}: service id {UtsRegistry.DataServiceIndex}")
        Next
        ' The row is read back by the id kept in the registry, sent as a parameter. It shows the
        ' columns that RegisterService filled in.
        Using connection As New MySqlConnection(UtsDb.RemoteConnString)
            connection.Open()
            Dim query As New MySqlCommand($"SELECT ServiceID, MAC, CPUID, TerminalAlias, OSVersion FROM `{UtsDb.RemotePublicDb}`.`{DataServiceListTable.TableName}` WHERE ServiceID = @id", connection)
            query.Parameters.AddWithValue("@id", UtsRegistry.DataServiceIndex)
            Using row = query.ExecuteReader()
                While row.Read()
                    Console.WriteLine($"row: ServiceID={row(0)} MAC={row(1)} CPUID={row(2)} TerminalAlias={row(3)} OSVersion={row(4)}")
                End While
            End Using
        End Using

        Console.WriteLine("== Windows service")
        ' AssemblyInstaller loads this file and runs its public installers marked
        ' RunInstaller(True), which here means ExampleServiceInstaller.
        Dim assemblyPath = Reflection.Assembly.GetExecutingAssembly().Location
        ' The same dictionary is handed to both install and uninstall, so anything recorded during
        ' installation is there when the service is removed.
        Dim savedState As New Hashtable
        Console.WriteLine($"install: {WinService.InstallService(assemblyPath, savedState)}")
        ' The status is printed after every step so the effect of each call can be seen, including
        ' the final one after the service has been uninstalled.
        PrintStatus()
        WinService.StartService(ServiceName)
        PrintStatus()
        Console.WriteLine($"restart: {WinService.RestartService(ServiceName)}")
        PrintStatus()
        Console.WriteLine($"stop: {WinService.StopService(ServiceName)}")
        PrintStatus()
        Console.WriteLine($"uninstall: {WinService.UnInstallService(assemblyPath, savedState)}")
        PrintStatus()
        Console.WriteLine($"NoSuchService: {WinService.GetEnumDescription(WinService.ServicesStatus("NoSuchService"))}")
    End Sub

    Sub PrintStatus()
        Console.WriteLine($"{ServiceName}: {WinService.GetEnumDescription(WinService.ServicesStatus(ServiceName))}")
    End Sub
End Module

''' <summary>
''' A task editor without a window: it keeps the parameters it is given.
''' </summary>
Public Class ConsoleTaskForm
    Implements ITaskForm

    ''' <summary>
    ''' The editor's only state. It is replaced on each SetParam and never handed out directly.
    ''' </summary>
    Private _params As New Dictionary(Of String, String)

    Public Sub ShowForm(parentControl As Windows.Forms.Control) Implements ITaskForm.ShowForm
        ' A console has no control to show the editor in.
    End Sub

    Public Function GetParams() As Dictionary(Of String, String) Implements ITaskForm.GetParams
        ' A copy is returned, so a caller that edits the result cannot change the stored
        ' parameters.
        Return New Dictionary(Of String, String)(_params)
    End Function

    Public Sub SetParam(params As Dictionary(Of String, String)) Implements ITaskForm.SetParam
        ' The incoming dictionary is copied, so later edits by the caller don't reach this editor;
        ' a Nothing argument makes the Dictionary constructor throw ArgumentNullException.
        _params = New Dictionary(Of String, String)(params)
    End Sub
End Class

''' <summary>
''' The example's own service, which WinService installs from this assembly.
''' </summary>
<RunInstaller(True)>
Public Class ExampleServiceInstaller
    Inherits Installer

    Public Sub New()
        ' The service is registered under Program.ServiceName, which is the name the WinService
        ' calls in Main look up.
        Installers.Add(New ServiceInstaller With {.ServiceName = Program.ServiceName})
    End Sub
End Class
