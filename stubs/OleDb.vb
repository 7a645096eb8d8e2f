' Stand-in for System.Data.OleDb with the SQLNCLI11 provider, compiled into the site: each call is
' handed on to System.Data.Odbc. The Provider= part of the connection string is dropped and the
' rest is an ODBC connection string to the MariaDB stand-in. Only the members the site calls.
Imports System.Data.Odbc
Imports System.Text.RegularExpressions

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Connection As OdbcConnection

        Public Sub New(ByVal connectionString As String)
            Connection = New OdbcConnection(Regex.Replace(connectionString, "Provider=[^;]*;", "", RegexOptions.IgnoreCase))
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub

    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Friend ReadOnly Command As OdbcCommand

        Public Sub New(ByVal SQL As String, ByVal connection As OleDbConnection)
            Command = New OdbcCommand(SQL, connection.Connection)
        End Sub

        ''' <summary>
        ''' Parameters are bound to the ? marks in order; their names are not used.
        ''' </summary>
        Public ReadOnly Property Parameters As OdbcParameterCollection
            Get
                Return Command.Parameters
            End Get
        End Property

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Command.ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Command.Dispose()
        End Sub

    End Class

    Public Class OleDbDataReader
        Implements IDisposable

        Private ReadOnly Reader As OdbcDataReader

        Friend Sub New(ByVal reader As OdbcDataReader)
            Me.Reader = reader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Reader.HasRows
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Reader(name)
            End Get
        End Property

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Reader.Dispose()
        End Sub

    End Class

    Public Class OleDbDataAdapter

        Private ReadOnly Adapter As OdbcDataAdapter

        Public Sub New(ByVal selectCommand As OleDbCommand)
            Adapter = New OdbcDataAdapter(selectCommand.Command)
        End Sub

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Return Adapter.Fill(dataTable)
        End Function

    End Class

End Namespace
