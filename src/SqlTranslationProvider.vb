' Loads and saves translated texts in a SQL Server table through SqlClient, with configurable
' table and column names. Every public method opens a connection of its own and disposes it before
' returning. The two load methods obtain a reader from a private helper that builds a
' parameterized SELECT, then LoadNls copies the rows into a dictionary keyed by translation key. A
' save runs as one batch that updates the matching row and inserts a new row only if the update
' touched none.
Imports System.Data.SqlClient

Public Class SqlTranslationProvider
    Implements ITranslationProvider

#Region "properties"
    ''' <summary>
    ''' Schema names spliced into the SQL text inside square brackets; only the constructor assigns
    ''' them.
    ''' </summary>
    Private _connectionString As String
    Private _sqlTableName As String
    Private _sqlKeyColumn As String
    Private _sqlValueColumn As String
    Private _sqlLanguageIDColumn As String
    Private _sqlUserDefinedColumn As String
#End Region

#Region "ctor"
    ''' <summary>
    ''' Falls back to table Translations with columns Key, Text, LanguageID and UserDefined.
    ''' </summary>
    Public Sub New(connectionString As String)
        Me.New(connectionString, "Translations", "Key", "Text", "LanguageID", "UserDefined")
    End Sub

    Public Sub New(connectionString As String, sqlTableName As String, sqlKeyColumn As String, sqlValueColumn As String,
                   sqlLanguageIDColumn As String, sqlUserDefinedColumn As String)

        ' Throws ArgumentNullException for both Nothing and an empty connection string; the other
        ' arguments are not checked.
        If (String.IsNullOrEmpty(connectionString)) Then Throw New ArgumentNullException("connectionString")

        Me._connectionString = connectionString
        Me._sqlTableName = sqlTableName
        Me._sqlKeyColumn = sqlKeyColumn
        Me._sqlValueColumn = sqlValueColumn
        Me._sqlLanguageIDColumn = sqlLanguageIDColumn
        Me._sqlUserDefinedColumn = sqlUserDefinedColumn
    End Sub
#End Region

#Region "methods"
    Public Overridable Function LoadTranslations(languageID As Integer, ParamArray keys As String()) As IDictionary(Of String, String) Implements ITranslationProvider.LoadTranslations
        Using con As SqlConnection = New SqlConnection(Me._connectionString)
            con.Open()

            ' The dictionary is fully built before the Using blocks dispose the reader and then
            ' the connection.
            Using reader As SqlDataReader = Me.GetReader(con, languageID, keys)
                Return Me.LoadNls(reader)
            End Using
        End Using
    End Function


    ''' <summary>
    ''' The filter uses * as its wildcard; a filter without * matches one key exactly.
    ''' </summary>
    Public Overridable Function LoadTranslationsByFilter(languageID As Integer, keyFilter As String) As IDictionary(Of String, String) Implements ITranslationProvider.LoadTranslationsByFilter
        Using con As SqlConnection = New SqlConnection(Me._connectionString)
            con.Open()

            Using reader As SqlDataReader = Me.GetReaderWithFilter(con, languageID, keyFilter)
                Return Me.LoadNls(reader)
            End Using
        End Using
    End Function

    Private Function GetReader(con As SqlConnection, languageID As Integer, ParamArray keys As String()) As SqlDataReader
        Dim cmd As SqlCommand = con.CreateCommand()
        ' Yields "@key0, @key1, @key2" for three keys. An empty keys array makes Aggregate throw
        ' InvalidOperationException, since it has no seed.
        Dim sqlKeys As String = keys.[Select](Function(k, i) "@key" & i.ToString()).Aggregate(Function(cur, nxt) cur & ", " & nxt)

        cmd.CommandText = "SELECT [" & _sqlKeyColumn & "], [" & _sqlValueColumn & "] FROM [" & _sqlTableName & "] WHERE [" & Me._sqlLanguageIDColumn & "] = @languageID AND [" & _sqlKeyColumn & "] IN (" & sqlKeys & ")"
        cmd.Parameters.Add("languageID", SqlDbType.Int).Value = languageID
        ' Binds each key to the placeholder with the same index built above.
        For i As Integer = 0 To keys.Length - 1
            cmd.Parameters.Add("key" & i.ToString(), SqlDbType.NVarChar).Value = keys(i)
        Next

        Return cmd.ExecuteReader()
    End Function

    Private Function GetReaderWithFilter(con As SqlConnection, languageID As Integer, keyFilter As String) As SqlDataReader
        Dim cmd As SqlCommand = con.CreateCommand()

        cmd.CommandText = "SELECT [" & _sqlKeyColumn & "], [" & _sqlValueColumn & "] FROM [" & _sqlTableName & "] WHERE [" & Me._sqlLanguageIDColumn & "] = @languageID AND [" & _sqlKeyColumn & "] LIKE @keyFilter"
        cmd.Parameters.Add("languageID", SqlDbType.Int).Value = languageID
        ' Converts * to the SQL % wildcard; % and _ in the input still act as LIKE wildcards.
        cmd.Parameters.Add("keyFilter", SqlDbType.NVarChar).Value = keyFilter.Replace("*", "%")

        Return cmd.ExecuteReader()
    End Function

    Private Function LoadNls(reader As SqlDataReader) As IDictionary(Of String, String)
        Dim result As IDictionary(Of String, String) = New Dictionary(Of String, String)

        Do While reader.Read()
            ' Later rows overwrite earlier ones with the same key, and a NULL text becomes
            ' Nothing.
            result(reader.GetString(0)) = If(reader.IsDBNull(1), Nothing, reader.GetString(1))
        Loop

        Return result
    End Function

    Public Overridable Sub UpdateTranslation(languageID As Integer, key As String, newValue As String) Implements ITranslationProvider.UpdateTranslation
        Using conn As New SqlClient.SqlConnection(_connectionString)
            conn.Open()
            Dim comm As SqlClient.SqlCommand = conn.CreateCommand()
            ' The update and the fallback insert go in one batch: @@ROWCOUNT reads the row count
            ' of the UPDATE just before it, and a zero count triggers the INSERT. UserDefined is
            ' set to 1 in both cases.
            comm.CommandText = "UPDATE [" & _sqlTableName & "] SET [" & _sqlValueColumn & "] = @value, [" & _sqlUserDefinedColumn & "] = 1 WHERE [" & _sqlLanguageIDColumn & "] = @languageID AND [" & _sqlKeyColumn & "] = @key; IF @@ROWCOUNT = 0 BEGIN INSERT INTO [" & _sqlTableName & "]([" & _sqlKeyColumn & "], [" & _sqlValueColumn & "], [" & _sqlLanguageIDColumn & "], [" & _sqlUserDefinedColumn & "]) VALUES(@key, @value, @languageID, 1) END"
            comm.Parameters.Add("value", SqlDbType.NVarChar).Value = newValue
            comm.Parameters.Add("languageID", SqlDbType.Int).Value = languageID
            comm.Parameters.Add("key", SqlDbType.NVarChar).Value = key
            comm.ExecuteNonQuery()
        End Using
    End Sub
#End Region
End Class
