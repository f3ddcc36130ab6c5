' Stand-in for System.Data.OleDb, compiled into EvdeRio where the OS isn't Windows: SQL Server and
' OLE DB can't be had there, so these classes hand the program's T-SQL on to MariaDB through
' MySqlConnector. Only the members that Dao and NextDAO call are here.
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Inner As MySqlConnection

        ' Reads Data Source, Initial Catalog, User ID and pwd; the rest (Provider...) means nothing here.
        Public Sub New(ByVal connectionString As String)
            ' Only these four keys, matched without regard to case, reach MySqlConnector, whereas
            ' the real OleDbConnection passes every key on to its OLE DB provider.
            Dim builder As New MySqlConnectionStringBuilder()
            For Each part As String In connectionString.Split(";"c)
                Dim pair() As String = part.Split(New Char() {"="c}, 2)
                If pair.Length < 2 Then Continue For
                Select Case pair(0).Trim().ToLowerInvariant()
                    Case "data source" : builder.Server = pair(1).Trim()
                    Case "initial catalog" : builder.Database = pair(1).Trim()
                    Case "user id" : builder.UserID = pair(1).Trim()
                    Case "pwd" : builder.Password = pair(1)
                End Select
            Next
            Inner = New MySqlConnection(builder.ConnectionString)
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand With {.Connection = Me}
        End Function

        Public Function BeginTransaction(ByVal isolation As IsolationLevel) As OleDbTransaction
            Return New OleDbTransaction(Inner.BeginTransaction(isolation))
        End Function

        ' The T-SQL forms that the program's SQL uses, in MariaDB's words.
        Friend Shared Function ToMariaDb(ByVal sql As String) As String
            ' Unlike System.Data.OleDb, which sends CommandText unchanged, the command and the
            ' adapter here both rewrite it: Exec becomes CALL, brackets become backquotes, isnull
            ' becomes ifnull, and the first TOP n becomes a trailing LIMIT n.
            Dim exec As Match = Regex.Match(sql, "^\s*Exec\s+(\w+)\s*(.*?)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If exec.Success Then Return "CALL " & exec.Groups(1).Value & "(" & exec.Groups(2).Value & ")"
            sql = Regex.Replace(sql, "\[(\w+)\]", "`$1`")
            sql = Regex.Replace(sql, "\bisnull\(", "ifnull(", RegexOptions.IgnoreCase)
            Dim top As Match = Regex.Match(sql, "\btop\s+(\d+)\s+", RegexOptions.IgnoreCase)
            If top.Success Then sql = sql.Remove(top.Index, top.Length) & " LIMIT " & top.Groups(1).Value
            Return sql
        End Function
    End Class

    Public Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property Transaction As OleDbTransaction
        Public Property CommandText As String

        Public Function ExecuteNonQuery() As Integer
            Using cmd As New MySqlCommand(OleDbConnection.ToMariaDb(CommandText), Connection.Inner, Transaction?.Inner)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function
    End Class

    Public Class OleDbTransaction
        Friend ReadOnly Inner As MySqlTransaction

        Friend Sub New(ByVal inner As MySqlTransaction)
            Me.Inner = inner
        End Sub

        Public Sub Commit()
            Inner.Commit()
        End Sub

        Public Sub Rollback()
            Inner.Rollback()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable
        Private ReadOnly Adapter As MySqlDataAdapter

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            Adapter = New MySqlDataAdapter(OleDbConnection.ToMariaDb(sql), connection.Inner)
        End Sub

        Public Function Fill(ByVal ds As DataSet) As Integer
            Return Adapter.Fill(ds)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Adapter.Dispose()
        End Sub
    End Class
End Namespace
