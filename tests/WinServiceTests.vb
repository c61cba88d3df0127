Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports AUTS_SeviceControler
Imports Xunit

''' <summary>
''' The tests' own service, which WinService installs from this assembly.
''' </summary>
<RunInstaller(True)>
Public Class TestServiceInstaller
    Inherits Installer

    ''' <summary>
    ''' The service name the installer registers, which the tests then use to query, start, stop and
    ''' remove the service.
    ''' </summary>
    Public Const Name As String = "AUTSTestService"

    Public Sub New()
        ' Registers one Windows service under Name when this assembly is installed.
        Installers.Add(New ServiceInstaller With {.ServiceName = Name})
    End Sub
End Class

Public Class WinServiceTests
    <Fact>
    Public Sub InstallStartRestartStopUninstall()
        ' This assembly's path goes to both InstallService and UnInstallService, and its
        ' RunInstaller(True) attribute makes TestServiceInstaller the installer that runs.
        Dim assemblyPath = GetType(TestServiceInstaller).Assembly.Location
        ' The same Hashtable is passed to both install and uninstall, so whatever the install step
        ' records is available when uninstalling.
        Dim savedState As New Hashtable

        ' The lifecycle runs in a fixed order, and each status check relies on the step before it
        ' having succeeded.
        Assert.True(WinService.InstallService(assemblyPath, savedState))
        Assert.True(WinService.ServicesExists(TestServiceInstaller.Name))
        ' A newly installed service is expected to report Stopped until StartService is called.
        Assert.Equal(WinService.ServiceStatusEnum.Stopped, WinService.ServicesStatus(TestServiceInstaller.Name))
        WinService.StartService(TestServiceInstaller.Name)
        Assert.Equal(WinService.ServiceStatusEnum.Started, WinService.ServicesStatus(TestServiceInstaller.Name))
        Assert.True(WinService.RestartService(TestServiceInstaller.Name))
        Assert.Equal(WinService.ServiceStatusEnum.Started, WinService.ServicesStatus(TestServiceInstaller.Name))
        Assert.True(WinService.StopService(TestServiceInstaller.Name))
        Assert.Equal(WinService.ServiceStatusEnum.Stopped, WinService.ServicesStatus(TestServiceInstaller.Name))
        Assert.True(WinService.UnInstallService(assemblyPath, savedState))
        ' Once uninstalled, the service reports Nonentity, the same status as a name that was
        ' never installed.
        Assert.Equal(WinService.ServiceStatusEnum.Nonentity, WinService.ServicesStatus(TestServiceInstaller.Name))
    End Sub

    <Fact>
    Public Sub ServiceNeverInstalledIsNonentityAndCannotStart()
        Assert.False(WinService.ServicesExists("AUTSNoSuchService"))
        Assert.Equal(WinService.ServiceStatusEnum.Nonentity, WinService.ServicesStatus("AUTSNoSuchService"))
        ' Starting a missing service must throw InvalidOperationException or a type derived from
        ' it.
        Assert.ThrowsAny(Of InvalidOperationException)(Sub() WinService.StartService("AUTSNoSuchService"))
    End Sub

    <Fact>
    Public Sub GetEnumDescriptionGivesTheDescriptionText()
        ' The Started value's description text is expected to be this Chinese string.
        Assert.Equal("已启动", WinService.GetEnumDescription(WinService.ServiceStatusEnum.Started))
    End Sub
End Class
