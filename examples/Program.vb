''' <summary>
''' Matches the tracks named on the command line: "Artist - Title" is looked up, and any other
''' argument is taken as a catalogue id. "--data FOLDER" first keeps the library's files there
''' instead of in a new temporary folder.
''' </summary>
Module Program
  Sub Main(ByVal args As String())
    Dim names As New List(Of String)(args)
    Dim folder As String
    If names.Count >= 2 AndAlso names(0) = "--data" Then
      folder = names(1)
      names.RemoveRange(0, 2)
    Else
      folder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    End If
    IO.Directory.CreateDirectory(folder)
    XboxApi.ApplicationDataPath = folder & IO.Path.DirectorySeparatorChar

    Dim api As New XboxApi(IO.Path.Combine(folder, "settings"))
    Dim criteria As New List(Of KeyValuePair(Of Byte, String)())
    For Each name As String In names
      Dim separator As Integer = name.IndexOf(" - ")
      If separator = -1 Then
        criteria.Add({New KeyValuePair(Of Byte, String)(1, name)})
      Else
        criteria.Add({New KeyValuePair(Of Byte, String)(32, name.Substring(0, separator)),
                      New KeyValuePair(Of Byte, String)(65, name.Substring(separator + 3))})
      End If
    Next

    Dim identifiers As String() = api.GetTrackIdentifiers(criteria.ToArray(), False,
      Sub(count, total) Console.WriteLine("matched " & count & " of " & total))
    For index = 0 To names.Count - 1
      Console.WriteLine(names(index) & ": " & If(identifiers(index), "no match"))
    Next
    XboxApi.Dispose()
  End Sub
End Module
