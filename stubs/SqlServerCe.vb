Imports Mono.Data.Sqlite

' Stand-in for SQL Server Compact (System.Data.SqlServerCe), which is not served for this platform.
' It holds only the members SqlCeCacheWriter calls and hands each call on to Mono.Data.Sqlite as it is:
' the connection string and every statement are the program's own and are passed on unchanged.
' A failing call throws with the statement and its parameters in the message.
Namespace System.Data.SqlServerCe

    Friend NotInheritable Class SqlCeConnection
        Friend ReadOnly Inner As SqliteConnection
        Private ReadOnly _connectionString As String

        Friend Sub New(connectionString As String)
            _connectionString = connectionString
            Inner = New SqliteConnection(connectionString)
        End Sub

        Friend Sub Open()
            Try
                Inner.Open()
            Catch ex As Exception
                Throw New InvalidOperationException("Cannot open the database '" & _connectionString & "': " & ex.Message, ex)
            End Try
        End Sub

        Friend Sub Close()
            Inner.Close()
        End Sub

        Friend Function CreateCommand() As SqlCeCommand
            Return New SqlCeCommand(Inner.CreateCommand())
        End Function
    End Class

    Friend NotInheritable Class SqlCeCommand
        Private ReadOnly _inner As SqliteCommand

        Friend Sub New(inner As SqliteCommand)
            _inner = inner
        End Sub

        Friend Property CommandText As String
            Get
                Return _inner.CommandText
            End Get
            Set(value As String)
                _inner.CommandText = value
            End Set
        End Property

        Friend ReadOnly Property Parameters As SqliteParameterCollection
            Get
                Return _inner.Parameters
            End Get
        End Property

        Friend Function ExecuteNonQuery() As Integer
            Try
                Return _inner.ExecuteNonQuery()
            Catch ex As Exception
                Throw Failure(ex)
            End Try
        End Function

        Friend Function ExecuteScalar() As Object
            Try
                Return _inner.ExecuteScalar()
            Catch ex As Exception
                Throw Failure(ex)
            End Try
        End Function

        Friend Function ExecuteReader() As SqlCeDataReader
            Try
                Return New SqlCeDataReader(_inner.ExecuteReader())
            Catch ex As Exception
                Throw Failure(ex)
            End Try
        End Function

        Private Function Failure(ex As Exception) As Exception
            Dim text As New Text.StringBuilder()
            text.Append("Statement '").Append(_inner.CommandText).Append("'")
            For Each p As SqliteParameter In _inner.Parameters
                text.Append(" ").Append(p.ParameterName).Append("=").Append(Convert.ToString(p.Value, Globalization.CultureInfo.InvariantCulture))
            Next
            text.Append(" failed: ").Append(ex.Message)
            Return New InvalidOperationException(text.ToString(), ex)
        End Function
    End Class

    Friend NotInheritable Class SqlCeDataReader
        Private ReadOnly _inner As SqliteDataReader

        Friend Sub New(inner As SqliteDataReader)
            _inner = inner
        End Sub

        Friend Function Read() As Boolean
            Return _inner.Read()
        End Function

        Default Friend ReadOnly Property Item(name As String) As Object
            Get
                Return _inner.Item(name)
            End Get
        End Property

        Friend Sub Close()
            _inner.Close()
        End Sub
    End Class

    ''' <summary>Creates the database file: opening a Sqlite connection on a missing file creates it.</summary>
    Friend NotInheritable Class SqlCeEngine
        Implements IDisposable
        Private ReadOnly _connectionString As String

        Friend Sub New(connectionString As String)
            _connectionString = connectionString
        End Sub

        Friend Sub CreateDatabase()
            Try
                Using connection As New SqliteConnection(_connectionString)
                    connection.Open()
                End Using
            Catch ex As Exception
                Throw New InvalidOperationException("Cannot create the database '" & _connectionString & "': " & ex.Message, ex)
            End Try
        End Sub

        Friend Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
