' Stand-in for Oracle's ODP.NET (Oracle.DataAccess.Client), which cannot be had here: only the
' members that Form1 calls, each handing the work on to PostgreSQL through Npgsql. Npgsql takes
' the Oracle-style :name placeholders, so Form1's SQL runs unchanged.
Imports System.Data
Imports Npgsql
Imports NpgsqlTypes

Namespace Oracle.DataAccess.Client

    Public Class OracleConnection
        Friend ReadOnly Connection As New NpgsqlConnection()

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Property ConnectionString As String
            Get
                Return Connection.ConnectionString
            End Get
            Set(value As String)
                Connection.ConnectionString = value
            End Set
        End Property

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Its type is left Unknown so that the server infers it from the column it meets, as Oracle
    ''' compares a text value with a numeric column.
    ''' </summary>
    Public Class OracleParameter
        Inherits NpgsqlParameter

        Public Sub New(parameterName As String, value As Object)
            MyBase.New(parameterName, NpgsqlDbType.Unknown)
            Me.Value = value
        End Sub
    End Class

    Public Class OracleCommand
        Private ReadOnly command As NpgsqlCommand

        Public Sub New(commandText As String, connection As OracleConnection)
            command = New NpgsqlCommand(commandText, connection.Connection)
        End Sub

        Public Property CommandType As CommandType
            Get
                Return command.CommandType
            End Get
            Set(value As CommandType)
                command.CommandType = value
            End Set
        End Property

        Public ReadOnly Property Parameters As NpgsqlParameterCollection
            Get
                Return command.Parameters
            End Get
        End Property

        Public Function ExecuteReader() As OracleDataReader
            Return New OracleDataReader(command.ExecuteReader())
        End Function
    End Class

    Public Class OracleDataReader
        Private ReadOnly reader As NpgsqlDataReader

        Friend Sub New(reader As NpgsqlDataReader)
            Me.reader = reader
        End Sub

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return reader(name)
            End Get
        End Property

        Public ReadOnly Property HasRows As Boolean
            Get
                Return reader.HasRows
            End Get
        End Property

        Public Function Read() As Boolean
            Return reader.Read()
        End Function
    End Class

End Namespace
