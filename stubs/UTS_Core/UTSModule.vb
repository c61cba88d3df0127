' Stand-in for the maker's core library UTS_Core: the registry values, the remote database
' settings, the service table's names and the task statuses that this project reads.
Imports Microsoft.Win32

Namespace UTSModule
    ''' <summary>
    ''' Values kept for the data service in the current user's registry.
    ''' </summary>
    Public Class UtsRegistry
        Private Const KeyPath As String = "Software\UTS\DataService"

        ''' <summary>
        ''' The service id given by the remote service table, "-1" while none is stored.
        ''' </summary>
        Public Shared Property DataServiceIndex As String
            Get
                Return ReadValue(NameOf(DataServiceIndex), "-1")
            End Get
            Set(value As String)
                Using key = Registry.CurrentUser.CreateSubKey(KeyPath)
                    key.SetValue(NameOf(DataServiceIndex), value)
                    key.Flush()
                End Using
            End Set
        End Property

        Public Shared ReadOnly Property DataServiceVersion As String
            Get
                Return ReadValue(NameOf(DataServiceVersion), "")
            End Get
        End Property

        Public Shared ReadOnly Property UpdateServiceVersion As String
            Get
                Return ReadValue(NameOf(UpdateServiceVersion), "")
            End Get
        End Property

        Private Shared Function ReadValue(name As String, defaultValue As String) As String
            Using key = Registry.CurrentUser.OpenSubKey(KeyPath)
                If key Is Nothing Then Return defaultValue
                Return CStr(key.GetValue(name, defaultValue))
            End Using
        End Function
    End Class

    ''' <summary>
    ''' Settings of the remote database: the MariaDB server on this machine, as setup.sh makes it.
    ''' </summary>
    Public Class UtsDb
        Public Shared Property RemoteDbType As Database.DbExecutor.DbTypeEnum = Database.DbExecutor.DbTypeEnum.Mysql
        Public Shared Property RemoteConnString As String = "Server=localhost;Port=3306;User ID=uts;Password=uts;"
        Public Shared Property RemotePublicDb As String = "uts_manage"
    End Class

    Namespace DbTableModel.Manage
        ''' <summary>
        ''' The remote service table; its schema ships as src/DataServiceList.sql.
        ''' </summary>
        Public Class DataServiceListTable
            Public Const TableName As String = "DataServiceList"

            Public Enum ColNames
                ServiceID
                LicenseID
                VendorName
                ExpirationDate
                OSName
                ServerName
                OSVersion
                TerminalAlias
                MAC
                CPUID
                DsVersion
                USVersion
                GroupName
                Roles
                FirstRegisterTime
                LastAuthenedTime
            End Enum
        End Class
    End Namespace

    Namespace Service
        Public Class ServiceTask
            Public Enum ServiceTaskStatusEnum
                Idle
                Running
            End Enum
        End Class
    End Namespace
End Namespace
