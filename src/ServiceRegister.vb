' Builds this machine's registration record and stores it in a shared remote database. The
' constructor reads the stored service index from the registry, then takes the MAC address and
' private IP from the first adapter with IP enabled, and the first processor's ProcessorId.
' RegisterService then matches or creates a table row keyed by that CPU id plus an alias, and
' writes the resulting id back to the registry. The constructor must run first, since
' RegisterService relies on the CPU id and index it gathers. TaskForms keeps task forms and their
' statuses in two parallel lists that share one index.
Imports System.Management
Imports UTS_Core
Imports UTS_Core.UTSModule.DbTableModel.Manage
Imports UTS_Core.UTSModule.Service

Public Class ServiceRegister
    ''' <summary>
    ''' The stored service index: -1 means no id is held locally. It is set first from the registry,
    ''' then replaced by RegisterService.
    ''' </summary>
    Private _serviceID As Integer
    Private _mac As String
    Private _cpuId As String
    Private _privateIP As String
    Private _publicIP As String
    ''' <summary>
    ''' Field initializers read the registry before the constructor body runs; each registration
    ''' sends the versions held at that time.
    ''' </summary>
    Private _dsVersion As String = UTS_Core.UTSModule.UtsRegistry.DataServiceVersion
    Private _usVersion As String = UTS_Core.UTSModule.UtsRegistry.UpdateServiceVersion
    Public ReadOnly Property PrivateIP As String
        Get
            Return _privateIP
        End Get
    End Property

    Public ReadOnly Property DsVersion As String
        Get
            Return _dsVersion
        End Get
    End Property
    ''' <summary>
    ''' The only version with a setter, so a caller can replace the registry value before
    ''' RegisterService sends it.
    ''' </summary>
    Public Property UsVersion As String
        Get
            Return _usVersion
        End Get
        Set
            _usVersion = Value
        End Set
    End Property
    Public ReadOnly Property ServiceID As Integer
        Get
            Return _serviceID
        End Get
    End Property

    Public Property LicenseID As String
    Public Property VendorName As String
    Public Property ExpirationDate As String
    Public Property TerminalAlias As String
    Public Property Group As String
    Public Property Roles As String

    ''' <summary>
    ''' Returns False for an index of -1 and True otherwise; the constructor ignores the result and
    ''' uses only the _serviceID side effect.
    ''' </summary>
    Private Function InitServiceIndex() As Boolean

        Try
            ' A registry value that CInt cannot convert surfaces as a wrapped exception, so it
            ' makes the constructor throw.
            _serviceID = CInt(UTS_Core.UTSModule.UtsRegistry.DataServiceIndex)
            If _serviceID = -1 Then
                Return False
            End If
        Catch ex As Exception
            Throw New Exception($"RegisterService Error: {ex.Message}")
        End Try
        Return True
    End Function

    Public Sub RegisterService(Optional aliasName As String = "")
        ' The alias becomes part of the lookup key. It is added to the processor id on each call,
        ' so a second call on the same instance searches for the same CPU id.
        Dim cpuIdWithAlias As String = _cpuId & "-" & aliasName

        ' The same values serve both insert and update; FirstRegisterTime is added for the insert
        ' alone, so a refresh keeps it.
        Dim values As New Dictionary(Of String, String) From {
            {$"{DataServiceListTable.ColNames.LicenseID}", Me.LicenseID},
            {$"{DataServiceListTable.ColNames.VendorName}", Me.VendorName},
            {$"{DataServiceListTable.ColNames.ExpirationDate}", Me.ExpirationDate},
            {$"{DataServiceListTable.ColNames.OSName}", "Windows"},
            {$"{DataServiceListTable.ColNames.ServerName}", Environment.MachineName},
            {$"{DataServiceListTable.ColNames.OSVersion}", My.Computer.Info.OSFullName},
            {$"{DataServiceListTable.ColNames.TerminalAlias}", Me.TerminalAlias},
            {$"{DataServiceListTable.ColNames.MAC}", _mac},
            {$"{DataServiceListTable.ColNames.CPUID}", cpuIdWithAlias},
            {$"{DataServiceListTable.ColNames.DsVersion}", Me.DsVersion},
            {$"{DataServiceListTable.ColNames.USVersion}", Me.UsVersion},
            {$"{DataServiceListTable.ColNames.GroupName}", Me.Group},
            {$"{DataServiceListTable.ColNames.Roles}", Me.Roles},
            {$"{DataServiceListTable.ColNames.LastAuthenedTime}", Now.ToString("yyyy-MM-dd HH:mm:ss")}
        }


        Dim tableName = DataServiceListTable.TableName
        Dim selectColName As String = $"{DataServiceListTable.ColNames.ServiceID}"
        ' Backslashes are doubled and single quotes doubled before the value is quoted, so an
        ' alias such as O'Hara becomes 'O''Hara' in the filter.
        Dim whereClause As String = $"`{DataServiceListTable.ColNames.CPUID}` = '{cpuIdWithAlias.Replace("\", "\\").Replace("'", "''")}'"

        ' A connection is opened per call and disposed at the end of the Using block, including
        ' when a branch throws.
        Using dbExecutor = New UTS_Core.Database.DbExecutor(UTS_Core.UTSModule.UtsDb.RemoteDbType, UTS_Core.UTSModule.UtsDb.RemoteConnString)
            dbExecutor.Open()

            ' With no local index, the CPU id alone decides whether to update an existing row or
            ' insert a new one.
            If _serviceID = -1 Then '没有注册更新service_id,并写入注册表
                Try
                    ' If the search yields Nothing, CInt gives 0, which the check below treats as
                    ' no row.
                    _serviceID = CInt(dbExecutor.ExecuteScalar(dbExecutor.CmdHelper.DbSearch(UTS_Core.UTSModule.UtsDb.RemotePublicDb, selectColName, tableName, whereClause)))
                Catch ex As Exception
                    Throw New Exception($"Search Service ID Error:{ex.Message}")
                End Try
                ' A result of 0 or less means there is no row for this CPU id. The insert branch
                ' reads the new id back through the CPU id filter, which is still held in
                ' whereClause.
                If _serviceID > 0 Then '已经有注册记录，只要刷新信息就行了
                    whereClause = $"`{DataServiceListTable.ColNames.ServiceID}` = {_serviceID}"
                    dbExecutor.ExecuteNonQuery(dbExecutor.CmdHelper.DbUpdate(UTS_Core.UTSModule.UtsDb.RemotePublicDb, tableName, values, whereClause))
                Else '第一次注册 /服务器Id删除
                    values.Add($"{DataServiceListTable.ColNames.FirstRegisterTime}", Now.ToString("yyyy-MM-dd HH:mm:ss"))
                    dbExecutor.ExecuteNonQuery(dbExecutor.CmdHelper.DbInsert(UTS_Core.UTSModule.UtsDb.RemotePublicDb, tableName, values))
                    ' After the insert, the id is read back by CPU id; this read is not wrapped,
                    ' so its errors propagate unchanged.
                    _serviceID = CInt(dbExecutor.ExecuteScalar(dbExecutor.CmdHelper.DbSearch(UTS_Core.UTSModule.UtsDb.RemotePublicDb, selectColName, tableName, whereClause)))
                End If
            Else
                '用cpuid查询，
                Dim cpuServiceID As Integer
                Try
                    ' With a local index, the CPU id search checks whether the row found by CPU id
                    ' agrees with the registry value.
                    cpuServiceID = CInt(dbExecutor.ExecuteScalar(dbExecutor.CmdHelper.DbSearch(UTS_Core.UTSModule.UtsDb.RemotePublicDb, selectColName, tableName, whereClause)))
                Catch ex As Exception
                    Throw New Exception($"Search Service ID Error:{ex.Message}")
                End Try

                ' Both the matching case and the no-row case update by the local id, keeping the
                ' locally stored number.
                If _serviceID = cpuServiceID Then '和本地ID相同，刷新信息
                    whereClause = $"`{DataServiceListTable.ColNames.ServiceID}` = {_serviceID}"
                    dbExecutor.ExecuteNonQuery(dbExecutor.CmdHelper.DbUpdate(UTS_Core.UTSModule.UtsDb.RemotePublicDb, tableName, values, whereClause))
                ElseIf cpuServiceID = 0 Then '不在
                    whereClause = $"`{DataServiceListTable.ColNames.ServiceID}` = {_serviceID}"
                    dbExecutor.ExecuteNonQuery(dbExecutor.CmdHelper.DbUpdate(UTS_Core.UTSModule.UtsDb.RemotePublicDb, tableName, values, whereClause))
                Else
                    Throw New Exception("设备索引异常，请联系管理员解决问题")
                End If

            End If
            dbExecutor.Close()
        End Using
        ' Reached only when no branch threw; the next constructor will then start from this id
        ' rather than -1.
        UTS_Core.UTSModule.UtsRegistry.DataServiceIndex = _serviceID.ToString()
    End Sub

    Private Sub InitMacAndLocalIP()
        Using searcher As New ManagementObjectSearcher("select * from win32_NetworkAdapterConfiguration"), Moc As ManagementObjectCollection = searcher.Get()
            For Each mo As ManagementObject In Moc
                Using mo
                    '至此得到的并不是真正的活动连接
                    If CBool(mo("IPEnabled")) Then
                        _mac = mo("MACAddress").ToString().ToUpper()
                        Dim strIp As String() = CType(mo("IpAddress"), String())

                        ' The first entry of the adapter's address array becomes the private IP;
                        ' if no adapter has IP enabled, MAC and IP stay Nothing.
                        _privateIP = strIp(0)

                        Exit For
                    End If
                End Using
            Next
        End Using
    End Sub


    ''' <summary>
    ''' Returns the uppercased id of the first processor, or the empty initial value when the query
    ''' yields none, which New rejects.
    ''' </summary>
    Private Function GetProcessorId() As String
        Dim strCpuid As String = ""
        Using searcher As New ManagementObjectSearcher("SELECT * FROM Win32_Processor"), moc As ManagementObjectCollection = searcher.Get()
            For Each mo As ManagementObject In moc
                Using mo
                    strCpuid = CStr(mo("ProcessorId")).ToUpper()
                    Exit For
                End Using
            Next
        End Using
        Return strCpuid
    End Function

    ''' <summary>
    ''' Order matters: the index read can throw before any WMI query runs, and a blank CPU id aborts
    ''' construction.
    ''' </summary>
    Public Sub New()
        InitServiceIndex()
        InitMacAndLocalIP()
        _cpuId = GetProcessorId()
        If String.IsNullOrWhiteSpace(_cpuId) Then

            Throw New Exception("无效的CPU序列号")
        End If
    End Sub
End Class

Public Class TaskForms
    ''' <summary>
    ''' Both lists grow and shrink together, so an index names the same task in each; an index out
    ''' of range makes List throw.
    ''' </summary>
    Private ReadOnly _taskForms As New List(Of ITaskForm)
    Private ReadOnly _status As New List(Of ServiceTask.ServiceTaskStatusEnum)

    Public Sub SetStatus(index As Integer, status As ServiceTask.ServiceTaskStatusEnum)
        _status(index) = status
    End Sub

    Public Function GetStatus(index As Integer) As ServiceTask.ServiceTaskStatusEnum
        Return _status(index)
    End Function

    Public Sub Add(taskForm As ITaskForm)
        _taskForms.Add(taskForm)
        ' New tasks always start as Idle.
        _status.Add(ServiceTask.ServiceTaskStatusEnum.Idle)
    End Sub
    ''' <summary>
    ''' Removing from both lists shifts later indices down by one in each, so they stay aligned.
    ''' </summary>
    Public Sub RemoveAt(index As Integer)
        _taskForms.RemoveAt(index)
        _status.RemoveAt(index)
    End Sub

    Public Sub Clear()
        _taskForms.Clear()
        _status.Clear()
    End Sub

    Public Function GetParams(index As Integer) As Dictionary(Of String, String)
        Return _taskForms(index).GetParams()
    End Function

    Public Sub SetParams(index As Integer, params As Dictionary(Of String, String))
        _taskForms(index).SetParam(params)
    End Sub
End Class
