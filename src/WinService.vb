' Helpers for managing Windows services by name through ServiceController, and for installing or
' removing a service assembly by file path through an AssemblyInstaller created in a temporary
' AppDomain. ServicesStatus folds the controller's states into ServiceStatusEnum, and
' GetEnumDescription turns that enum's Description attributes into display text. Most helpers
' catch errors, print them to the console and report False or Unknown, while StartService lets
' exceptions reach the caller. The start and stop helpers return without waiting for the new
' state; RestartService is the exception and polls until the stop has finished.
Imports System.Collections
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.Threading
Imports System.Security
Imports System.Reflection
Imports System.Configuration.Install

Public Class WinService

    ''' <summary>
    ''' Status codes returned by ServicesStatus; Exists is returned only when the service is found
    ''' but its state could not be read.
    ''' </summary>
    Public Enum ServiceStatusEnum
        <Description("未知")>
        Unknown = 0

        <Description("不存在")>
        Nonentity = 1

        <Description("已存在")>
        Exists = 2

        <Description("停止中")>
        StopPending = 3

        <Description("已停止")>
        Stopped = 4

        <Description("启动中")>
        StartPending = 5

        <Description("已启动")>
        Started = 6
    End Enum

    ''' <summary>
    ''' Reads the DescriptionAttribute on the enum field whose name matches the value's ToString and
    ''' falls back to that name, so ServiceStatusEnum.Started gives 已启动. A value with no named
    ''' field, such as an undefined number, makes GetField return Nothing, and the next call then
    ''' throws.
    ''' </summary>
    Public Shared Function GetEnumDescription(enumValue As [Enum]) As String
        Dim value As String = enumValue.ToString()
        Dim field As FieldInfo = enumValue.GetType().GetField(value)
        Dim objs As DescriptionAttribute() = DirectCast(field.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())


        If objs.Length > 0 Then
            Return objs(0).Description
        End If

        Return value
    End Function

    ''' <summary>
    ''' Linear scan over all services the machine reports, comparing ServiceName with =, so passing
    ''' a display name does not match.
    ''' </summary>
    Public Shared Function ServicesExists(ByVal serviceName As String) As Boolean
        For Each s In ServiceController.GetServices
            If s.ServiceName = serviceName Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Two Try levels: a failure in the existence check gives Unknown, while a failure opening or
    ''' reading the controller keeps the earlier Exists result.
    ''' </summary>
    Public Shared Function ServicesStatus(ByVal serviceName As String) As ServiceStatusEnum
        Dim returnValue As ServiceStatusEnum
        Try
            If ServicesExists(serviceName) Then
                returnValue = ServiceStatusEnum.Exists
                Try
                    Using sc As New ServiceController(serviceName)
                        ' Mapping: Running is Started; StartPending and ContinuePending are
                        ' StartPending; StopPending and PausePending are StopPending; any other
                        ' state, such as Stopped or Paused, is Stopped.
                        If sc.Status = ServiceControllerStatus.Running Then
                            returnValue = ServiceStatusEnum.Started
                        ElseIf (sc.Status = ServiceControllerStatus.StartPending) OrElse (sc.Status = ServiceControllerStatus.ContinuePending) Then
                            returnValue = ServiceStatusEnum.StartPending
                        ElseIf (sc.Status = ServiceControllerStatus.StopPending) OrElse (sc.Status = ServiceControllerStatus.PausePending) Then
                            returnValue = ServiceStatusEnum.StopPending
                        Else
                            returnValue = ServiceStatusEnum.Stopped
                        End If
                    End Using
                Catch ex As Exception
                    Console.WriteLine(String.Format("ServicesStatus Error:{0}", ex.Message))
                End Try
            Else
                returnValue = ServiceStatusEnum.Nonentity
            End If
        Catch ex As Exception
            returnValue = ServiceStatusEnum.Unknown
            Console.WriteLine(String.Format("Check ServicesStatus Error:{0}", ex.Message))
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Creates the installer inside a new AppDomain through CreateInstanceAndUnwrap, so the service
    ''' assembly is loaded there and calls reach it through a proxy; unloading the domain afterwards
    ''' unloads that assembly too.
    ''' </summary>
    Public Shared Function InstallService(ByVal filePath As String, ByVal savedState As IDictionary) As Boolean
        Dim domain As AppDomain = Nothing
        Try
            domain = AppDomain.CreateDomain("MyDomain")
            Dim assemblyName As String = GetType(AssemblyInstaller).Assembly.FullName
            Dim typeName As String = GetType(AssemblyInstaller).FullName
            Using installer As AssemblyInstaller = CType(domain.CreateInstanceAndUnwrap(assemblyName, typeName), AssemblyInstaller)
                installer.UseNewContext = True
                installer.Path = filePath
                ' Install fills savedState and Commit receives the same dictionary; if Install
                ' throws, Commit is skipped and the catch unloads the domain and returns False.
                installer.Install(savedState)
                installer.Commit(savedState)
                installer.Dispose()
            End Using

            AppDomain.Unload(domain)
            GC.Collect()

        Catch ex As Exception
            Console.WriteLine(String.Format("InstallService Error:{0}", ex.Message))
            If domain IsNot Nothing Then AppDomain.Unload(domain)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Same AppDomain pattern as InstallService but runs only Uninstall, with savedState passed as
    ''' the state to uninstall from.
    ''' </summary>
    Public Shared Function UnInstallService(ByVal filePath As String, ByVal savedState As IDictionary) As Boolean
        Dim domain As AppDomain = Nothing
        Try
            domain = AppDomain.CreateDomain("MyDomain")
            Dim assemblyName As String = GetType(AssemblyInstaller).Assembly.FullName
            Dim typeName As String = GetType(AssemblyInstaller).FullName
            Using installer As AssemblyInstaller = CType(domain.CreateInstanceAndUnwrap(assemblyName, typeName), AssemblyInstaller)
                installer.UseNewContext = True
                installer.Path = filePath
                installer.Uninstall(savedState)
                installer.Dispose()
            End Using

            AppDomain.Unload(domain)
            GC.Collect()
        Catch ex As Exception
            Console.WriteLine(String.Format("UnInstallService Error:{0}", ex.Message))
            If domain IsNot Nothing Then AppDomain.Unload(domain)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Starts the service only when it is not already running or starting, and returns without
    ''' waiting for Running. With no Try here, a missing service or a refused start throws to the
    ''' caller.
    ''' </summary>
    Public Shared Sub StartService(ByVal serviceName As String)
        Using sc As New ServiceController(serviceName)
            If sc.Status <> ServiceControllerStatus.Running AndAlso sc.Status <> ServiceControllerStatus.StartPending AndAlso sc.Status <> ServiceControllerStatus.ContinuePending Then
                sc.Start()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Stops only a running or starting service and returns at once; True means no exception
    ''' occurred, including when there was nothing to stop.
    ''' </summary>
    Public Shared Function StopService(ByVal serviceName As String) As Boolean
        Try
            Using sc As New ServiceController(serviceName)
                If sc.Status = ServiceControllerStatus.Running OrElse sc.Status = ServiceControllerStatus.StartPending OrElse sc.Status = ServiceControllerStatus.ContinuePending Then
                    sc.Stop()
                End If
            End Using
        Catch ex As Exception
            Console.WriteLine(String.Format("StopService Error:{0}", ex.Message))
            Return False
        End Try

        Return True
    End Function

    Public Shared Function RestartService(ByVal serviceName As String) As Boolean
        Try
            Using sc As New ServiceController(serviceName)
                ' Only an active service is stopped first; a stopped service goes straight to
                ' Start, so the method also starts one that was not running.
                If sc.Status = ServiceControllerStatus.Running OrElse sc.Status = ServiceControllerStatus.StartPending OrElse sc.Status = ServiceControllerStatus.ContinuePending Then
                    sc.Stop()
                    ' ServiceController caches Status, so Refresh is needed on each pass to see
                    ' the change; the loop polls every 20 ms with no time limit and ends once the
                    ' state is neither Running nor StopPending.
                    Do While (sc.Status = ServiceControllerStatus.Running) OrElse (sc.Status = ServiceControllerStatus.StopPending)
                        sc.Refresh()
                        System.Threading.Thread.Sleep(20)
                    Loop
                End If

                ' Short pause before Start; a Start that fails lands in the catch, and the method
                ' returns False.
                System.Threading.Thread.Sleep(100)
                sc.Start()
            End Using
        Catch ex As Exception
            Console.WriteLine(String.Format("RestartService:{0}", ex.Message))
            Return False
        End Try

        Return True
    End Function
End Class
