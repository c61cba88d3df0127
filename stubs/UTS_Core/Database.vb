' Stand-in for the maker's core library UTS_Core: runs SQL on the remote database through the
' MySqlConnector package. Values always travel as parameters; where texts come from the caller.
Imports System.Data.Common
Imports MySqlConnector

Namespace Database
    Public Class DbExecutor
        Implements IDisposable

        Public Enum DbTypeEnum
            Mysql
        End Enum

        Private ReadOnly _connection As DbConnection

        Public ReadOnly Property CmdHelper As DbCmdHelper

        ''' <summary>
        ''' Mysql is the only type the settings name, so every executor connects through MySqlConnector.
        ''' </summary>
        Public Sub New(dbType As DbTypeEnum, connString As String)
            _connection = New MySqlConnection(connString)
            CmdHelper = New DbCmdHelper(_connection)
        End Sub

        Public Sub Open()
            _connection.Open()
        End Sub

        Public Sub Close()
            _connection.Close()
        End Sub

        ''' <summary>
        ''' The first column of the first row, Nothing when there is no row.
        ''' </summary>
        Public Function ExecuteScalar(cmd As DbCommand) As Object
            Using cmd
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteNonQuery(cmd As DbCommand) As Integer
            Using cmd
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _connection.Dispose()
        End Sub

        ''' <summary>
        ''' Builds commands on the executor's connection.
        ''' </summary>
        Public Class DbCmdHelper
            Private ReadOnly _connection As DbConnection

            Friend Sub New(connection As DbConnection)
                _connection = connection
            End Sub

            Public Function DbSearch(dbName As String, selectCols As String, tableName As String, condition As String) As DbCommand
                Return NewCommand($"SELECT {selectCols} FROM `{dbName}`.`{tableName}` WHERE {condition}", New Dictionary(Of String, String))
            End Function

            Public Function DbUpdate(dbName As String, tableName As String, values As Dictionary(Of String, String), condition As String) As DbCommand
                Dim sets = values.Keys.Select(Function(col, i) $"`{col}` = @p{i}")
                Return NewCommand($"UPDATE `{dbName}`.`{tableName}` SET {String.Join(", ", sets)} WHERE {condition}", values)
            End Function

            Public Function DbInsert(dbName As String, tableName As String, values As Dictionary(Of String, String)) As DbCommand
                Dim cols = values.Keys.Select(Function(col) $"`{col}`")
                Dim params = values.Keys.Select(Function(col, i) $"@p{i}")
                Return NewCommand($"INSERT INTO `{dbName}`.`{tableName}` ({String.Join(", ", cols)}) VALUES ({String.Join(", ", params)})", values)
            End Function

            Private Function NewCommand(sql As String, values As Dictionary(Of String, String)) As DbCommand
                Dim cmd = _connection.CreateCommand()
                cmd.CommandText = sql
                For Each value In values.Values
                    Dim param = cmd.CreateParameter()
                    param.ParameterName = $"@p{cmd.Parameters.Count}"
                    param.Value = If(CObj(value), DBNull.Value)
                    cmd.Parameters.Add(param)
                Next
                Return cmd
            End Function
        End Class
    End Class
End Namespace
