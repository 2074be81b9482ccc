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

  ''' <summary>
  ''' A saved, unexpired sign-in, in the field order that SaveSettings writes, lets a user-service
  ''' call go on without a new sign-in; with no settings file the same call starts one.
  ''' </summary>
  <Fact>
  Public Sub SavedSignInIsKeptAndMissingSettingsStartSignIn()
    Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    IO.Directory.CreateDirectory(folder)
    Dim settingsPath As String = IO.Path.Combine(folder, "settings")
    Dim expiry As Long = DateTime.UtcNow.AddDays(1).Ticks
    Using writer As New IO.BinaryWriter(IO.File.Create(settingsPath))
      writer.Write("refresh-token") : writer.Write("access-token") : writer.Write(expiry)
      writer.Write("user-token") : writer.Write(expiry)
      writer.Write("authorization-header") : writer.Write(expiry)
      writer.Write("app-token") : writer.Write(expiry)
    End Using
    Dim signIns As Integer
    XboxApi.ResetUserLogon = Sub(state) signIns += 1
    Dim signInsStartedBy As Func(Of String, Integer) =
      Function(path)
        signIns = 0
        Try
          Call New XboxApi(path).HasSubscription()
        Catch
        End Try
        Return signIns
      End Function

    Try
      Assert.Equal(0, signInsStartedBy(settingsPath))
      Assert.Equal(1, signInsStartedBy(IO.Path.Combine(folder, "missing")))
    Finally
      XboxApi.ResetUserLogon = Nothing
    End Try
  End Sub
End Class
