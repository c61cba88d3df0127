Imports AUTS_SeviceControler
Imports MySqlConnector
Imports UTS_Core.UTSModule
Imports UTS_Core.UTSModule.DbTableModel.Manage
Imports Xunit

''' <summary>
''' Runs against the MariaDB server that setup.sh starts; each test registers under an alias of its own
''' and gives the stored service id back afterwards.
''' </summary>
Public Class ServiceRegisterTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test registers under an alias of its own
    ''' and cannot see another test's rows.
    ''' </summary>
    Private ReadOnly _alias As String = Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' Captured when the instance is built and written back in Dispose, because the tests overwrite
    ''' the stored id.
    ''' </summary>
    Private ReadOnly _storedIndex As String = UtsRegistry.DataServiceIndex

    Public Sub Dispose() Implements IDisposable.Dispose
        UtsRegistry.DataServiceIndex = _storedIndex
    End Sub

    Private Function RowIds() As List(Of Integer)
        Dim ids As New List(Of Integer)
        Using connection As New MySqlConnection(UtsDb.RemoteConnString)
            connection.Open()
            Dim query As New MySqlCommand($"SELECT ServiceID FROM `{UtsDb.RemotePublicDb}`.`{DataServiceListTable.TableName}` WHERE CPUID LIKE @cpuId", connection)
            ' Rows are found by a CPUID that ends in a hyphen followed by the alias passed to
            ' RegisterService, which is the form these tests rely on RegisterService writing.
            query.Parameters.AddWithValue("@cpuId", "%-" & _alias)
            Using row = query.ExecuteReader()
                While row.Read()
                    ids.Add(row.GetInt32(0))
                End While
            End Using
        End Using
        Return ids
    End Function

    <Fact>
    Public Sub FirstRegistrationInsertsAndStoresIdThenANewInstanceRefreshesThatRowKeepingItsFirstTime()
        ' "-1" is what the registry gives when no id is stored, so the first registration has to
        ' insert a row.
        UtsRegistry.DataServiceIndex = "-1"

        Dim first As New ServiceRegister With {.TerminalAlias = "first"}
        first.RegisterService(_alias)
        Dim ids = RowIds()
        Assert.Single(ids)
        Assert.Equal(ids(0).ToString(), UtsRegistry.DataServiceIndex)

        Dim second As New ServiceRegister With {.TerminalAlias = "second"}
        Using connection As New MySqlConnection(UtsDb.RemoteConnString)
            connection.Open()
            Dim table = $"`{UtsDb.RemotePublicDb}`.`{DataServiceListTable.TableName}`"
            ' The first-registration time is moved back so that a refresh which rewrote it would
            ' show up in the check below.
            Dim backdate As New MySqlCommand($"UPDATE {table} SET FirstRegisterTime = '2020-01-02 03:04:05' WHERE ServiceID = @id", connection)
            backdate.Parameters.AddWithValue("@id", ids(0))
            backdate.ExecuteNonQuery()
            second.RegisterService(_alias)
            Dim firstTime As New MySqlCommand($"SELECT FirstRegisterTime FROM {table} WHERE ServiceID = @id", connection)
            firstTime.Parameters.AddWithValue("@id", ids(0))
            ' MySqlConnector returns the DATETIME column as a DateTime, so it can be compared
            ' directly with the backdated value.
            Assert.Equal(New DateTime(2020, 1, 2, 3, 4, 5), firstTime.ExecuteScalar())
        End Using
        ' The same single id is still the only one present, so the second registration updated the
        ' row rather than inserting another.
        Assert.Equal(ids, RowIds())
        Assert.Equal(ids(0), second.ServiceID)
        Assert.Equal(ids(0).ToString(), UtsRegistry.DataServiceIndex)
    End Sub

    <Fact>
    Public Sub RowForThisCpuUnderAnotherIdThrowsAndKeepsStoredId()
        UtsRegistry.DataServiceIndex = "-1"
        Call New ServiceRegister().RegisterService(_alias)
        ' Adding a million gives an id that differs from the row that was just inserted, so the
        ' stored id no longer matches the row for this CPU.
        Dim otherId = (RowIds()(0) + 1000000).ToString()
        UtsRegistry.DataServiceIndex = otherId

        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Call New ServiceRegister().RegisterService(_alias))
        ' The exact message is compared, and the registry still holds the id that did not match.
        Assert.Equal("设备索引异常，请联系管理员解决问题", ex.Message)
        Assert.Equal(otherId, UtsRegistry.DataServiceIndex)
    End Sub
End Class
