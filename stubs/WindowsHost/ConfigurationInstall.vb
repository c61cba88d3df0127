' Stand-in for the installer framework (System.Configuration.Install), whose Install runs no
' installer under Mono on Linux: an Installer runs its Installers, and an AssemblyInstaller runs
' the public installers marked RunInstaller(True) of the assembly at Path.
Imports System.ComponentModel

Namespace Global.System.Configuration.Install
    Public Class Installer
        Inherits Component

        Public ReadOnly Property Installers As New List(Of Installer)

        ''' <summary>
        ''' A null stateSaver is passed straight on here, whereas the framework's Installer throws
        ''' ArgumentException for it.
        ''' </summary>
        Public Overridable Sub Install(stateSaver As IDictionary)
            For Each child In Installers
                child.Install(stateSaver)
            Next
        End Sub

        Public Overridable Sub Commit(savedState As IDictionary)
            For Each child In Installers
                child.Commit(savedState)
            Next
        End Sub

        ''' <summary>
        ''' Here children are uninstalled first to last; the framework's Installer uninstalls them
        ''' in reverse order.
        ''' </summary>
        Public Overridable Sub Uninstall(savedState As IDictionary)
            For Each child In Installers
                child.Uninstall(savedState)
            Next
        End Sub
    End Class

    Public Class AssemblyInstaller
        Inherits Installer

        Public Property UseNewContext As Boolean
        Public Property Path As String

        Public Overrides Sub Install(stateSaver As IDictionary)
            LoadInstallers()
            MyBase.Install(stateSaver)
        End Sub

        Public Overrides Sub Commit(savedState As IDictionary)
            LoadInstallers()
            MyBase.Commit(savedState)
        End Sub

        Public Overrides Sub Uninstall(savedState As IDictionary)
            LoadInstallers()
            MyBase.Uninstall(savedState)
        End Sub

        Private Sub LoadInstallers()
            If Installers.Count > 0 Then Return
            For Each type In Reflection.Assembly.LoadFrom(Path).GetExportedTypes()
                Dim runInstaller = CType(Attribute.GetCustomAttribute(type, GetType(RunInstallerAttribute)), RunInstallerAttribute)
                If GetType(Installer).IsAssignableFrom(type) AndAlso Not type.IsAbstract AndAlso runInstaller IsNot Nothing AndAlso runInstaller.RunInstaller Then
                    Installers.Add(CType(Activator.CreateInstance(type), Installer))
                End If
            Next
        End Sub
    End Class
End Namespace
