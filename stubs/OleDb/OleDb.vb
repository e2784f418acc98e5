' Stand-in for the OLE DB provider (System.Data.OleDb with SQL Server's SQLNCLI*/SQLOLEDB),
' which Mono does not implement. It holds only the members that KHData calls and hands the
' work on to MySqlConnector, with MariaDB standing in for SQL Server. Being a global namespace
' OleDb, it binds before the imported System.Data.OleDb.

Namespace OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Inner As New MySqlConnection

        ''' <summary>
        ''' Drops the Provider keyword, which names the OLE DB provider, and hands the rest on.
        ''' </summary>
        Public WriteOnly Property ConnectionString As String
            Set(value As String)
                Dim oBuilder As New DbConnectionStringBuilder With {.ConnectionString = value}
                oBuilder.Remove("Provider")
                Inner.ConnectionString = oBuilder.ConnectionString
            End Set
        End Property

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

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Inherits DbDataAdapter

        Public Sub New(sSQL As String, oConnection As OleDbConnection)
            SelectCommand = New MySqlCommand(sSQL, oConnection.Inner)
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Private ReadOnly Inner As MySqlCommand

        Public Sub New(sSQL As String, oConnection As OleDbConnection)
            Inner = New MySqlCommand(sSQL, oConnection.Inner)
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

End Namespace
