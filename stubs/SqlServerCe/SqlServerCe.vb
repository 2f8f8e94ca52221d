' Stand-in for SQL Server Compact (System.Data.SqlServerCe), whose engine is native Windows code and
' is not served for this platform. It holds only what SqlCeTranslationProvider calls and hands the
' work on to SQLite through Mono.Data.Sqlite: the .sdf file named by "Data Source=" is a SQLite
' database file, and the SQL runs as given.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeConnection
        Implements IDisposable

        Private ReadOnly _connection As SqliteConnection

        Public Sub New(connectionString As String)
            Dim builder As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            _connection = New SqliteConnection("Data Source=" & builder("Data Source").ToString())
        End Sub

        Public Sub Open()
            _connection.Open()
        End Sub

        Public Function CreateCommand() As SqlCeCommand
            Return New SqlCeCommand(_connection.CreateCommand())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _connection.Dispose()
        End Sub
    End Class

    Public Class SqlCeCommand

        Private ReadOnly _command As SqliteCommand

        Friend Sub New(command As SqliteCommand)
            _command = command
            Parameters = New SqlCeParameterCollection(command)
        End Sub

        Public Property CommandText As String
            Get
                Return _command.CommandText
            End Get
            Set(value As String)
                _command.CommandText = value
            End Set
        End Property

        Public ReadOnly Property Parameters As SqlCeParameterCollection

        Public Function ExecuteReader() As SqlCeDataReader
            Return New SqlCeDataReader(_command.ExecuteReader())
        End Function

        ''' <summary>Returns the number of rows the statement changed.</summary>
        Public Function ExecuteNonQuery() As Integer
            Return _command.ExecuteNonQuery()
        End Function
    End Class

    Public Class SqlCeParameterCollection

        Private ReadOnly _command As SqliteCommand

        Friend Sub New(command As SqliteCommand)
            _command = command
        End Sub

        ''' <summary>
        ''' The name comes without "@", as the provider writes it; the SQL names it with one. SQLite
        ''' types each value by itself, so the type is not passed on.
        ''' </summary>
        Public Function Add(parameterName As String, type As SqlDbType) As DbParameter
            Dim parameter As New SqliteParameter("@" & parameterName)
            _command.Parameters.Add(parameter)
            Return parameter
        End Function
    End Class

    Public Class SqlCeDataReader
        Implements IDisposable

        Private ReadOnly _reader As DbDataReader

        Friend Sub New(reader As DbDataReader)
            _reader = reader
        End Sub

        Public Function Read() As Boolean
            Return _reader.Read()
        End Function

        Public Function GetString(ordinal As Integer) As String
            Return _reader.GetString(ordinal)
        End Function

        Public Function IsDBNull(ordinal As Integer) As Boolean
            Return _reader.IsDBNull(ordinal)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _reader.Dispose()
        End Sub
    End Class

End Namespace
