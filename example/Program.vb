Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.IO

Module Program

    ''' <summary>
    ''' Arguments: the language ID (default 1), then the store: a SQL Server connection string, for
    ''' instance for the stand-in of stubs/SqlServer, or else a .sdf file (default translations.sdf).
    ''' </summary>
    Sub Main(args As String())
        Dim languageID = If(args.Length > 0, Integer.Parse(args(0)), 1)
        Dim store = If(args.Length > 1, args(1), "translations.sdf")
        Dim provider As ITranslationProvider
        Dim connection As Object
        If store.Contains("=") Then
            provider = New SqlTranslationProvider(store)
            connection = New SqlConnection(store)
        Else
            provider = New SqlCeTranslationProvider("Data Source=" & store)
            connection = New SqlCeConnection("Data Source=" & store)
        End If

        Try
            provider.LoadTranslationsByFilter(languageID, "*")
        Catch
            ' No Translations table yet: it is made from the schema that ships with the library.
            Using connection
                connection.Open()
                Dim command = connection.CreateCommand()
                command.CommandText = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Translations.sql"))
                command.ExecuteNonQuery()
            End Using
        End Try

        Localizer.SetDefaults(languageID, "Language " & languageID, provider)
        Application.EnableVisualStyles()
        Application.Run(New Form1())
    End Sub

End Module
