' Stand-in for OLE DB, a host this machine lacks (Mono's System.Data.OleDb is not implemented): the
' System.Data.OleDb classes with only the members the program calls, compiled into PrivaRia off
' Windows only. Each hands its work on to System.Data.SqlClient, so the OLE DB setting points at a
' SQL Server - here the stand-in of stubs/SqlServer. Not the real provider.
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Connection As SqlConnection

        ''' <summary>
        ''' The OLE DB connection string less its Provider, which SqlClient does not take.
        ''' </summary>
        Public Sub New(ByVal connectionString As String)
            Dim builder As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            builder.Remove("Provider")
            Connection = New SqlConnection(builder.ConnectionString)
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

        Friend ReadOnly Command As New SqlCommand
        Private oleDbConnection As OleDbConnection

        Public Property Connection As OleDbConnection
            Get
                Return oleDbConnection
            End Get
            Set(ByVal value As OleDbConnection)
                oleDbConnection = value
                Command.Connection = value.Connection
            End Set
        End Property

        Public Property CommandText As String
            Get
                Return Command.CommandText
            End Get
            Set(ByVal value As String)
                Command.CommandText = value
            End Set
        End Property

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Command.ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Command.Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Using adapter As New SqlDataAdapter(SelectCommand.Command)
                Return adapter.Fill(dataTable)
            End Using
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly reader As SqlDataReader

        Friend Sub New(ByVal reader As SqlDataReader)
            Me.reader = reader
        End Sub

        Public Function Read() As Boolean
            Return reader.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return reader(name)
            End Get
        End Property

        Public Sub Close()
            reader.Close()
        End Sub
    End Class

End Namespace
