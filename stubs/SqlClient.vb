' Stand-in for System.Data.SqlClient: the calls that DL makes, handed on to PostgreSQL through
' Npgsql. Compiled into EVMEDEX, whose own types win over System.Data's.
Imports Npgsql

Namespace Global.System.Data.SqlClient

    Friend Class SqlConnection
        Implements IDisposable

        Friend ReadOnly Connection As NpgsqlConnection

        Public Sub New(connectionString As String)
            Connection = New NpgsqlConnection(connectionString)
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Friend Class SqlCommand
        Implements IDisposable

        Private ReadOnly Command As NpgsqlCommand

        Public Sub New(cmdText As String, connection As SqlConnection)
            Command = New NpgsqlCommand(cmdText, connection.Connection)
        End Sub

        Public Property CommandType As CommandType
            Get
                Return Command.CommandType
            End Get
            Set(value As CommandType)
                Command.CommandType = value
            End Set
        End Property

        Public ReadOnly Property Parameters As NpgsqlParameterCollection
            Get
                Return Command.Parameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Command.ExecuteNonQuery()
        End Function

        Public Function ExecuteReader() As SqlDataReader
            Return New SqlDataReader(Command.ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Command.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Only HasRows is passed on, and unlike the real SqlDataReader this wrapper is not
    ''' IDisposable, so no Using block can close the Npgsql reader it holds.
    ''' </summary>
    Friend Class SqlDataReader
        Private ReadOnly Reader As NpgsqlDataReader

        Friend Sub New(reader As NpgsqlDataReader)
            Me.Reader = reader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Reader.HasRows
            End Get
        End Property
    End Class

End Namespace
