' Example: Program <licence file> <database> <company> [<company> ...]
Module Program

    ''' <summary>
    ''' Args: licence file, database name, then one or more company names.
    ''' </summary>
    Sub Main(ByVal args() As String)
        If File.Exists(args(0)) Then
            ' The file's lines are joined with no separator, so a licence wrapped over several
            ' lines decodes as one string.
            For Each field As DictionaryEntry In LorleRex.GetLicense(String.Join("", File.ReadAllLines(args(0))))
                Console.WriteLine(field.Key & ": " & field.Value)
            Next
        End If
        ' Every argument after the database is a company; the current time is the check date.
        Console.WriteLine(New LorleRex().CheckLicense(args(1), New List(Of Object)(args.Skip(2)), Now, args(0)))
    End Sub

End Module
