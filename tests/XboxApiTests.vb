Public Class XboxApiTests
  ''' <summary>
  ''' Entries that carry a catalogue id answer it in order; an artist and title entry needs the
  ''' service, which the hidden strings keep out of reach, and an empty entry has nothing to match,
  ''' so both answer Nothing. Progress is reported once per entry.
  ''' </summary>
  <Fact>
  Public Sub GetTrackIdentifiersAnswersCarriedIdsAndReportsEachEntry()
    Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    IO.Directory.CreateDirectory(folder)
    XboxApi.ApplicationDataPath = folder & IO.Path.DirectorySeparatorChar
    Dim api As New XboxApi(IO.Path.Combine(folder, "settings"))
    Dim criteria As KeyValuePair(Of Byte, String)()() = {
      New KeyValuePair(Of Byte, String)() {New KeyValuePair(Of Byte, String)(1, "first-id")},
      New KeyValuePair(Of Byte, String)() {New KeyValuePair(Of Byte, String)(32, "Artist"), New KeyValuePair(Of Byte, String)(65, "Title")},
      New KeyValuePair(Of Byte, String)() {},
      New KeyValuePair(Of Byte, String)() {New KeyValuePair(Of Byte, String)(65, "Other"), New KeyValuePair(Of Byte, String)(1, "second-id")}}
    Dim progress As New List(Of String)

    Dim identifiers As String() = api.GetTrackIdentifiers(criteria, False, Sub(count, total) progress.Add(count & "/" & total))

    Assert.Equal(New String() {"first-id", Nothing, Nothing, "second-id"}, identifiers)
    Assert.Equal(New String() {"1/4", "2/4", "3/4", "4/4"}, progress.ToArray())
  End Sub
End Class
