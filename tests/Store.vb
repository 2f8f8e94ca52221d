Imports System.IO
Imports System.Data.SqlServerCe

''' <summary>
''' Fresh translation stores made from the schema file that ships with the library, seeded with the
''' same rows for every provider.
''' </summary>
Module Store

    Public Const Seed As String = "INSERT INTO [Translations]([Key], [Text], [LanguageID]) VALUES ('F.a', 'A1', 1), ('F.b', 'B1', 1), ('G.c', 'C1', 1), ('F.a', 'A2', 2)"

    Public ReadOnly Property Schema As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Translations.sql"))

    ''' <summary>Runs each statement on a new connection, a SqlConnection or a SqlCeConnection alike.</summary>
    Sub Execute(connection As Object, ParamArray statements As String())
        Using connection
            connection.Open()
            For Each statement In statements
                Dim command = connection.CreateCommand()
                command.CommandText = statement
                command.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>The first column of every row the query returns.</summary>
    Function Query(connection As Object, sql As String) As List(Of String)
        Dim result As New List(Of String)
        Using connection
            connection.Open()
            Dim command = connection.CreateCommand()
            command.CommandText = sql
            Using reader = command.ExecuteReader()
                While reader.Read()
                    result.Add(reader.GetString(0))
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>A new seeded .sdf file; returns its connection string.</summary>
    Function NewSdf() As String
        Dim connectionString = "Data Source=" & Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".sdf")
        Execute(New SqlCeConnection(connectionString), Schema, Seed)
        Return connectionString
    End Function

    ''' <summary>
    ''' What a provider does on a seeded store: load by keys, load by filter with "*", update
    ''' of an existing row and insert of a missing one, both marked user-defined.
    ''' </summary>
    Sub CheckProvider(provider As ITranslationProvider, newConnection As Func(Of Object))
        Dim byKeys = provider.LoadTranslations(1, "F.a", "G.c", "missing")
        Assert.Equal({"F.a=A1", "G.c=C1"}, byKeys.Select(Function(p) p.Key & "=" & p.Value).OrderBy(Function(s) s))

        Dim byFilter = provider.LoadTranslationsByFilter(1, "F.*")
        Assert.Equal({"F.a", "F.b"}, byFilter.Keys.OrderBy(Function(s) s))

        provider.UpdateTranslation(1, "F.b", "B-new")
        provider.UpdateTranslation(1, "H.d", "D-new")
        Assert.Equal("B-new", provider.LoadTranslations(1, "F.b")("F.b"))
        Assert.Equal("D-new", provider.LoadTranslations(1, "H.d")("H.d"))
        Assert.Equal("A2", provider.LoadTranslations(2, "F.a")("F.a"))
        Assert.Equal({"F.b", "H.d"}, Query(newConnection(), "SELECT [Key] FROM [Translations] WHERE [UserDefined] = 1 ORDER BY [Key]"))
    End Sub

End Module
