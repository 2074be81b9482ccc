' Talks to a music web service for a host application: catalogue lookups and browse lists,
' matching local tracks to service ids, playlist upload, and playback of encrypted segmented
' streams handed to a native library in two slots. Requests go through QueryService, which adds an
' app token, or through QueryUserService and PostUserService, which also add a user authorization
' header. All tokens live in shared fields that SaveSettings writes and the constructor reads
' back. Responses are walked with the nested JsonReader, and each parsed item becomes an array of
' byte-keyed tag/value pairs. Browse lists are cached per genre in memory and on disk in 25-slot
' pages.
Imports System.Text
Imports System.Runtime.InteropServices

Partial Public Class XboxApi
  ''' <summary>
  ''' The login dialog is shown on this control's thread through Invoke and is owned by it, so this
  ''' must be set before any call can reach the login path of RefreshUserAuthorization.
  ''' </summary>
  Public Shared ParentApplication As System.Windows.Forms.Control
  ''' <summary>
  ''' Called with a StringTable string just before the user authorization or the app token is
  ''' renewed; leaving it Nothing turns the notification off.
  ''' </summary>
  Public Shared ResetUserLogon As Threading.ParameterizedThreadStart
  ''' <summary>
  ''' UserName and Password are placed into the token request bodies that RefreshAppToken and
  ''' RefreshUserAuthorization build.
  ''' </summary>
  Public Shared UserName As String = StringTable.Lookup(-1979011414)
  Public Shared Password As String = StringTable.Lookup(-1979011399)
  ''' <summary>
  ''' Prefix of the track-id cache file and of every browse cache path built by GetCachePath, so it
  ''' must be set before either is used.
  ''' </summary>
  Public Shared ApplicationDataPath As String

  ''' <summary>
  ''' Cleared at the start of most requests; CreateStream stores the service's error code here when
  ''' the stream lookup reports one.
  ''' </summary>
  Private lastResponseError As String
  ''' <summary>
  ''' URL whose segment list and key are currently loaded; a seek on the same URL reuses segmentUrls
  ''' and streamKey instead of asking the service again. Any CreateStream failure clears it.
  ''' </summary>
  Private currentStreamUrl As String
  Private streamKey As Byte()
  Private segmentUrls As List(Of String)
  Private searchLock As New Object()
  Private searchResults As KeyValuePair(Of Byte, String)()()
  Private searchCount As Integer
  Private topAlbumsLock As New Object()
  ''' <summary>
  ''' Keyed by genre, with the empty string standing for all genres; each array grows by 25 slots
  ''' per fetched page and can hold Nothing slots where a page had fewer items.
  ''' </summary>
  Private topAlbumsCache As New Dictionary(Of String, KeyValuePair(Of Byte, String)()())(StringComparer.OrdinalIgnoreCase)
  ''' <summary>
  ''' Total item count the service reported for each genre, used to decide whether a page beyond the
  ''' cached ones can exist.
  ''' </summary>
  Private topAlbumsTotals As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
  Private topTracksLock As New Object()
  Private topTracksCache As New Dictionary(Of String, KeyValuePair(Of Byte, String)()())(StringComparer.OrdinalIgnoreCase)
  Private topTracksTotals As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
  Private topArtistsLock As New Object()
  Private topArtistsCache As New Dictionary(Of String, KeyValuePair(Of Byte, String)()())(StringComparer.OrdinalIgnoreCase)
  Private topArtistsTotals As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
  Private pageCount As Integer
  Private pageTotals As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
  Private newAlbumsLock As New Object()
  ''' <summary>
  ''' Latest albums first, then the per-genre albums sorted newest first; built by the assemble
  ''' routine in GetNewAlbums and shared by every genre filter and page.
  ''' </summary>
  Private newAlbums As KeyValuePair(Of Byte, String)()()
  Private latestAlbums As KeyValuePair(Of Byte, String)()()

  ''' <summary>
  ''' One reusable download buffer per stream slot; StreamWorker lends it to its WebRequester and
  ''' stores back whatever buffer it ends with, so a buffer grown for a large segment is kept for
  ''' the next stream in that slot.
  ''' </summary>
  Private Shared streamBuffers As Byte()() = {New Byte() {}, New Byte() {}}
  Private Shared slotLock As New Object()
  ''' <summary>
  ''' Starts at 1 so the first new stream toggles to slot 0; each new URL flips the slot, leaving
  ''' the other slot's native stream untouched.
  ''' </summary>
  Private Shared currentSlot As Integer = 1
  Private Shared streamThreads(1) As Threading.Thread
  ''' <summary>
  ''' Native handle created for each slot; CloseStream compares against these to find the slot to
  ''' close.
  ''' </summary>
  Private Shared streamHandles(1) As Integer
  Private Shared settingsFile As String
  ''' <summary>
  ''' The token fields form a chain: the live tokens lead to the user token, which leads to the
  ''' authorization header. Each expiry is UTC and set a few seconds early so renewal happens before
  ''' the service rejects a token.
  ''' </summary>
  Private Shared liveAccessToken As String
  Private Shared liveRefreshToken As String
  Private Shared liveTokenExpiry As DateTime
  Private Shared userToken As String
  Private Shared userTokenExpiry As DateTime
  Private Shared authorizationExpiry As DateTime
  Private Shared authorizationHeader As String
  Private Shared authorizationLock As New Object()
  Private Shared appToken As String
  Private Shared appTokenExpiry As DateTime
  Private Shared appTokenLock As New Object()
  ''' <summary>
  ''' Created with no due time; RefreshAppToken arms it as a one-shot timer that fires when the app
  ''' token expires.
  ''' </summary>
  Private Shared appTokenTimer As New Threading.Timer(AddressOf AppTokenTimer_Tick)
  Private Shared settingsLock As New Object()
  ''' <summary>
  ''' Artist name to service id, filled as a side effect of parsing albums, tracks and artists. A
  ''' Nothing value records a name that failed to resolve, which GetArtist answers with Nothing.
  ''' Every access locks the dictionary itself.
  ''' </summary>
  Private Shared artistIds As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
  Private Shared trackIdsChanged As Boolean = False
  ''' <summary>
  ''' Loaded on first use by GetTrackIdentifiers; keys are artist and title, with or without album,
  ''' joined by a StringTable separator, and a Nothing value marks a key that was searched without
  ''' an exact match.
  ''' </summary>
  Private Shared trackIdCache As Dictionary(Of String, String)
  ''' <summary>
  ''' Keys searched this session with no match of any kind; Dispose leaves them out of the saved
  ''' file, so they are searched again next session.
  ''' </summary>
  Private Shared unresolvedTrackKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
  Private Shared genres As String()
  ''' <summary>
  ''' The login dialog currently open, closed by LoginBrowser_DocumentCompleted once the login flow
  ''' ends or fails.
  ''' </summary>
  Private Shared loginForm As System.Windows.Forms.Form
  ''' <summary>
  ''' Message for the last failed user authorization, exposed through LastConnectionError and reset
  ''' at the start of every RefreshUserAuthorization.
  ''' </summary>
  Private Shared lastError As String

  ''' <summary>
  ''' Native entry points for playback, each addressed by slot number 0 or 1.
  ''' </summary>
  <DllImport("MusicBeeBass.dll", EntryPoint:="Web_Stream_Init", CallingConvention:=CallingConvention.Cdecl), Security.SuppressUnmanagedCodeSecurity()>
  Private Shared Function WebStreamInit(<MarshalAs(UnmanagedType.LPWStr)> ByVal path As String) As <MarshalAs(UnmanagedType.U1)> Boolean
  End Function

  <DllImport("MusicBeeBass.dll", EntryPoint:="Web_Stream_Create", CallingConvention:=CallingConvention.Cdecl), Security.SuppressUnmanagedCodeSecurity()>
  Private Shared Function WebStreamCreate(ByVal slot As Integer, ByVal flags As Integer) As Integer
  End Function

  <DllImport("MusicBeeBass.dll", EntryPoint:="Web_Stream_Close", CallingConvention:=CallingConvention.Cdecl), Security.SuppressUnmanagedCodeSecurity()>
  Private Shared Sub WebStreamClose(ByVal slot As Integer)
  End Sub

  ''' <summary>
  ''' A False return tells StreamWorker to stop feeding segments into the slot; isLast marks the
  ''' final segment of the stream.
  ''' </summary>
  <DllImport("MusicBeeBass.dll", EntryPoint:="Web_Stream_SetData", CallingConvention:=CallingConvention.Cdecl), Security.SuppressUnmanagedCodeSecurity()>
  Private Shared Function WebStreamSetData(ByVal slot As Integer, ByVal data As Byte(), ByVal length As Integer, <MarshalAs(UnmanagedType.U1)> ByVal isLast As Boolean) As <MarshalAs(UnmanagedType.U1)> Boolean
  End Function

  ''' <summary>
  ''' Initialises the native library twice, with two different paths under the application's startup
  ''' folder; both return values are ignored.
  ''' </summary>
  Shared Sub New()
    WebStreamInit(System.Windows.Forms.Application.StartupPath & StringTable.Lookup(-1979011384))
    WebStreamInit(System.Windows.Forms.Application.StartupPath & StringTable.Lookup(-1979011368))
  End Sub

  ''' <summary>
  ''' The settings fields are Shared, so every new instance replaces the tokens loaded by the
  ''' previous one and repoints SaveSettings at its own path.
  ''' </summary>
  Public Sub New(ByVal settingsPath As String)
    settingsFile = settingsPath
    liveRefreshToken = Nothing
    authorizationHeader = Nothing
    authorizationExpiry = DateTime.MinValue
    Try
      ' Fields are read in exactly the order SaveSettings writes them; a missing file keeps the
      ' defaults set above, and a failed read keeps whatever fields were read before the failure.
      If IO.File.Exists(settingsPath) Then
        Using stream As New IO.FileStream(settingsPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
          Using reader As New IO.BinaryReader(stream)
            liveRefreshToken = reader.ReadString()
            liveAccessToken = reader.ReadString()
            liveTokenExpiry = New DateTime(reader.ReadInt64())
            userToken = reader.ReadString()
            userTokenExpiry = New DateTime(reader.ReadInt64())
            authorizationHeader = reader.ReadString()
            authorizationExpiry = New DateTime(reader.ReadInt64())
            appToken = reader.ReadString()
            appTokenExpiry = New DateTime(reader.ReadInt64())
          End Using
        End Using
      End If
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' Intended for shutdown: it stops both stream workers and, when any identifier was learned,
  ''' persists the track-id cache.
  ''' </summary>
  Public Shared Sub Dispose()
    AbortStreamThread(0)
    AbortStreamThread(1)

    If trackIdsChanged Then
      Try
        ' Writing inside a Finally block keeps a thread abort from cutting the file short, because
        ' the runtime delays an abort until the Finally block ends; any IO failure is swallowed by
        ' the outer Catch.
        Try
        Finally
          Using stream As New IO.FileStream(ApplicationDataPath & StringTable.Lookup(-1979011360), IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 65536)
            Using writer As New IO.BinaryWriter(stream)
              ' Pairs are written key then value, Nothing as an empty string; the empty key at the
              ' end is the terminator GetTrackIdentifiers stops at, and an empty value reads back
              ' as Nothing.
              For Each entry In trackIdCache
                If Not unresolvedTrackKeys.Contains(entry.Key) Then
                  writer.Write(entry.Key)
                  writer.Write(If(entry.Value Is Nothing, String.Empty, entry.Value))
                End If
              Next
              writer.Write(String.Empty)
            End Using
          End Using
        End Try
      Catch
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Only a live thread is aborted and cleared; a finished thread's reference stays until the slot
  ''' is next reused.
  ''' </summary>
  Private Shared Sub AbortStreamThread(ByVal slot As Integer)
    If streamThreads(slot) IsNot Nothing AndAlso streamThreads(slot).IsAlive Then
      streamThreads(slot).Abort()
      streamThreads(slot) = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Returns the shared lastError, so it reflects the most recent authorization attempt from any
  ''' instance.
  ''' </summary>
  Public ReadOnly Property LastConnectionError As String
    Get
      Return lastError
    End Get
  End Property

  ''' <summary>
  ''' Uses the app-token service only, so it works without a user login; returns region then status,
  ''' each Nothing when its key is missing, and network failures propagate to the caller.
  ''' </summary>
  Public Function GetMusicPassSupport() As String()
    lastResponseError = Nothing
    Dim response As String = QueryService(StringTable.Lookup(-1979011337))
    Dim status As String = Nothing
    Dim region As String = Nothing
    Using reader As New JsonReader(response)
      Do While reader.Read()
        If reader.NodeType = Xml.XmlNodeType.Element Then
          Select Case reader.Name
            Case StringTable.Lookup(-1979011523) : status = reader.ReadValue()
            Case StringTable.Lookup(-1979011498) : region = reader.ReadValue()
          End Select
        End If
      Loop
    End Using
    Return New String() {region, status}
  End Function

  ''' <summary>
  ''' Goes through the user service, so it can trigger a login; returns at the first matching key
  ''' with a case-insensitive comparison, and False when the key never appears.
  ''' </summary>
  Public Function HasSubscription() As Boolean
    lastResponseError = Nothing
    Dim response As String = QueryUserService(StringTable.Lookup(-1979011337))
    Using reader As New JsonReader(response)
      Do While reader.Read()
        If reader.NodeType = Xml.XmlNodeType.Element AndAlso reader.Name = StringTable.Lookup(-1979011484) Then
          Return String.Compare(reader.ReadValue(), StringTable.Lookup(-1979012726), StringComparison.OrdinalIgnoreCase) = 0
        End If
      Loop
    End Using
    Return False
  End Function

  ''' <summary>
  ''' Sources are tried in order: the shared array, then the disk file, then the service. The disk
  ''' copy has no expiry check, and read or write failures propagate.
  ''' </summary>
  Public Function GetGenres() As String()
    If genres Is Nothing Then
      Dim cacheFile As String = GetCachePath(StringTable.Lookup(-1979012731))

      If IO.File.Exists(cacheFile) Then
        Using stream As New IO.FileStream(cacheFile, IO.FileMode.Open, IO.FileAccess.Read)
          Using reader As New IO.BinaryReader(stream)
            ' The file layout is a count followed by that many strings, as the service branch
            ' below writes it.
            Dim count As Integer = reader.ReadInt32()
            genres = New String(count - 1) {}
            For index = 0 To count - 1
              genres(index) = reader.ReadString()
            Next
            Return genres
          End Using
        End Using
      End If

      Dim response As String = QueryService(StringTable.Lookup(-1979012718))
      Using reader As New JsonReader(response)
        Do While reader.Read()
          If reader.NodeType = Xml.XmlNodeType.Element AndAlso reader.Name = StringTable.Lookup(-1979012654) Then
            ' When the genre key never appears, genres stays Nothing and is returned as such, so
            ' the next call queries the service again.
            genres = reader.ReadList().ToArray()

            Using stream As New IO.FileStream(cacheFile, IO.FileMode.Create, IO.FileAccess.Write)
              Using writer As New IO.BinaryWriter(stream)
                writer.Write(genres.Length)
                For index = 0 To genres.Length - 1
                  writer.Write(genres(index))
                Next
              End Using
            End Using

            Return genres
          End If
        Loop
      End Using
    End If
    Return genres
  End Function

  ''' <summary>
  ''' Results mix artists, albums and tracks in response order; each entry ends with tag 4 holding a
  ''' StringTable string that differs per kind, which lets callers tell the kinds apart.
  ''' </summary>
  Public Function Search(ByVal text As String) As KeyValuePair(Of Byte, String)()()
    lastResponseError = Nothing
    Dim results As New List(Of KeyValuePair(Of Byte, String)())
    Try
      Dim response As String = QueryService(StringTable.Lookup(-1979012625) & Uri.EscapeDataString(text) & StringTable.Lookup(-1979012822))
      Using reader As New JsonReader(response)
        ' One tag list is shared by the artist and album sections; it is handed over and replaced
        ' only when an item object closes.
        Dim tags As New List(Of KeyValuePair(Of Byte, String))
        Do While reader.Read()
          If reader.NodeType = Xml.XmlNodeType.Element Then
            Select Case reader.Name
              Case StringTable.Lookup(-1979012816) ' artists
                Using artistReader = reader.ReadSubtree()
                  Do While artistReader.Read()
                    If artistReader.NodeType = Xml.XmlNodeType.Element Then
                      Select Case artistReader.Name
                        Case StringTable.Lookup(-1979011978) : tags.Add(New KeyValuePair(Of Byte, String)(EnumTags.Id, artistReader.ReadValue()))
                        Case StringTable.Lookup(-1979012760) : tags.Add(New KeyValuePair(Of Byte, String)(EnumTags.Artist, artistReader.ReadValue()))
                        Case StringTable.Lookup(-1979012765) : tags.Add(New KeyValuePair(Of Byte, String)(40, artistReader.ReadValue()))
                        Case StringTable.Lookup(-1979012750) : tags.Add(New KeyValuePair(Of Byte, String)(67, artistReader.ReadValue()))
                      End Select
                    ElseIf artistReader.NodeType = Xml.XmlNodeType.EndElement AndAlso artistReader.Name = StringTable.Lookup(-1979012979) Then
                      tags.Add(New KeyValuePair(Of Byte, String)(4, StringTable.Lookup(-1979012967)))
                      results.Add(tags.ToArray())
                      tags = New List(Of KeyValuePair(Of Byte, String))
                    End If
                  Loop
                End Using

              Case StringTable.Lookup(-1979012786) ' albums
                Using albumReader = reader.ReadSubtree()
                  Do While albumReader.Read()
                    If albumReader.NodeType = Xml.XmlNodeType.Element Then
                      Select Case albumReader.Name
                        Case StringTable.Lookup(-1979011978) : tags.Add(New KeyValuePair(Of Byte, String)(EnumTags.Id, albumReader.ReadValue()))
                        Case StringTable.Lookup(-1979012760) : tags.Add(New KeyValuePair(Of Byte, String)(EnumTags.Album, albumReader.ReadValue()))
                        Case StringTable.Lookup(-1979012765) : tags.Add(New KeyValuePair(Of Byte, String)(40, albumReader.ReadValue()))
                        Case StringTable.Lookup(-1979012750) : tags.Add(New KeyValuePair(Of Byte, String)(67, albumReader.ReadValue()))
                        ' Only names are taken from an album's nested artist list; with several
                        ' artists, each adds its own Artist tag.
                        Case StringTable.Lookup(-1979012816)
                          Using artistReader = albumReader.ReadSubtree()
                            Do While artistReader.Read()
                              If artistReader.NodeType = Xml.XmlNodeType.Element AndAlso artistReader.Name = StringTable.Lookup(-1979012760) Then
                                tags.Add(New KeyValuePair(Of Byte, String)(EnumTags.Artist, artistReader.ReadValue()))
                              End If
                            Loop
                          End Using
                      End Select
                    ElseIf albumReader.NodeType = Xml.XmlNodeType.EndElement AndAlso albumReader.Name = StringTable.Lookup(-1979012979) Then
                      tags.Add(New KeyValuePair(Of Byte, String)(4, StringTable.Lookup(-1979012970)))
                      results.Add(tags.ToArray())
                      tags = New List(Of KeyValuePair(Of Byte, String))
                    End If
                  Loop
                End Using

              Case StringTable.Lookup(-1979012773) ' tracks
                Using trackReader = reader.ReadSubtree()
                  Do
                    Dim trackTags As List(Of KeyValuePair(Of Byte, String)) = Nothing
                    ' The literal 25 fills ReadTrack's ByRef total parameter, so any count it
                    ' parses is discarded; ReadTrack returns False at the end of the list, which
                    ' ends this loop.
                    If Not ReadTrack(trackReader, trackTags, 25) Then Exit Do
                    trackTags.Add(New KeyValuePair(Of Byte, String)(4, StringTable.Lookup(-1979012958)))
                    results.Add(trackTags.ToArray())
                  Loop
                End Using

            End Select
          End If
        Loop
      End Using
    Catch ex As Net.WebException
      ' A 404 response yields an empty result; any other web error, or one with no response,
      ' propagates.
      If ex.Response Is Nothing OrElse DirectCast(ex.Response, Net.HttpWebResponse).StatusCode <> Net.HttpStatusCode.NotFound Then Throw
    End Try
    Return results.ToArray()
  End Function

  ''' <summary>
  ''' Returns one identifier per criteria entry, Nothing where nothing was found; a failure on one
  ''' entry is swallowed so the remaining entries still resolve.
  ''' </summary>
  Public Function GetTrackIdentifiers(ByVal criteria As KeyValuePair(Of Byte, String)()(),
                                      ByVal streamingRequired As Boolean,
                                      ByVal progressHandler As ProgressHandlerDelegate) As String()
    lastResponseError = Nothing

    ' The cache file is read once, on first use; an unreadable file leaves whatever entries were
    ' read before the failure.
    If trackIdCache Is Nothing Then
      trackIdCache = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      Try
        Dim fileName As String = ApplicationDataPath & StringTable.Lookup(-1979011360)

        If IO.File.Exists(fileName) Then
          Using stream As New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 4096, IO.FileOptions.SequentialScan)
            Using reader As New IO.BinaryReader(stream)
              Do
                Dim key As String = reader.ReadString()
                ' An empty key is the end marker written by Dispose.
                If key.Length = 0 Then Exit Do
                Dim value As String = reader.ReadString()
                ' Empty values stand for Nothing, the marker of a key that was searched without an
                ' exact match.
                If value.Length = 0 Then value = Nothing
                trackIdCache(key) = value
              Loop
            End Using
          End Using
        End If
      Catch
      End Try
    End If

    Dim identifiers As String() = New String(criteria.Length - 1) {}
    For index = 0 To criteria.Length - 1
      Try
        Dim track As KeyValuePair(Of Byte, String)() = criteria(index)

        Dim title As String = String.Empty
        Dim artist As String = String.Empty
        Dim album As String = String.Empty
        For tagIndex = 0 To track.Length - 1
          Select Case track(tagIndex).Key
            ' An entry that already carries an Id is used as is, skipping the cache and the
            ' search.
            Case EnumTags.Id
              identifiers(index) = track(tagIndex).Value
              GoTo NextCriteria
            Case EnumTags.Artist : artist = track(tagIndex).Value
            ' Stripping means "Song (Live)" is searched and cached as "Song " with its trailing
            ' space kept.
            Case EnumTags.Title : title = StripTitleSuffix(track(tagIndex).Value)
            Case EnumTags.Album : album = track(tagIndex).Value
          End Select
        Next

        ' Example: artist "A", title "T" and album "B" give a short key of A, separator, T, and a
        ' full key with a second separator and B appended.
        Dim shortKey As String = artist & StringTable.Lookup(-1979012930) & title
        Dim fullKey As String = shortKey & StringTable.Lookup(-1979012930) & album
        Dim identifier As String = Nothing

        ' A full key holding a value is an exact hit; a full key holding Nothing falls back to
        ' whatever the short key holds, which may also be Nothing.
        If trackIdCache.TryGetValue(fullKey, identifier) Then
          If identifier Is Nothing Then trackIdCache.TryGetValue(shortKey, identifier)
          identifiers(index) = identifier
        Else
          Dim response As String = QueryService(StringTable.Lookup(-1979012625) & Uri.EscapeDataString(artist & StringTable.Lookup(-1979012938) & title) & StringTable.Lookup(-1979012914))
          Dim fallback As String = Nothing
          Using reader As New JsonReader(response)
            Do While reader.Read()
              If reader.NodeType = Xml.XmlNodeType.Element AndAlso reader.Name = StringTable.Lookup(-1979012773) Then
                Using trackReader = reader.ReadSubtree()
                  Do
                    Dim tags As List(Of KeyValuePair(Of Byte, String)) = Nothing
                    If Not ReadTrack(trackReader, tags, 1) Then Exit Do

                    Dim trackTags As KeyValuePair(Of Byte, String)() = tags.ToArray()
                    Dim trackArtist As String = GetTagValue(trackTags, EnumTags.Artist)
                    ' The local artist must start with the first four characters of the service's
                    ' artist, ignoring case; a local "Beatles, The" matches a returned "Beatles"
                    ' through "Beat", and a returned artist shorter than four characters is
                    ' compared whole.
                    If artist.StartsWith(If(trackArtist.Length < 4, trackArtist, trackArtist.Substring(0, 4)), StringComparison.OrdinalIgnoreCase) Then
                      If streamingRequired Then
                        ' With streamingRequired, tracks without the streaming tag set by
                        ' ReadTrack are skipped entirely and cannot even become the fallback.
                        If GetTagValue(trackTags, EnumTags.Streaming) <> StringTable.Lookup(-1979012866) Then Continue Do
                      End If

                      ' An exact match also needs the album to match, unless no album was given;
                      ' it is stored under both keys so later lookups with or without the album
                      ' hit the cache.
                      If album.Length = 0 OrElse String.Compare(GetTagValue(trackTags, EnumTags.Album), album, StringComparison.OrdinalIgnoreCase) = 0 Then
                        trackIdsChanged = True
                        identifier = GetTagValue(trackTags, EnumTags.Id)
                        trackIdCache(fullKey) = identifier
                        trackIdCache(shortKey) = identifier
                        identifiers(index) = identifier
                        Exit Do
                      End If
                      ' The first artist match with a different album is remembered as the
                      ' fallback.
                      If fallback Is Nothing Then
                        fallback = GetTagValue(trackTags, EnumTags.Id)
                      End If
                    End If
                  Loop
                End Using
                ' Only the first tracks element of the response is examined.
                Exit Do
              End If
            Loop
          End Using

          ' Without an exact match the full key is marked Nothing and the short key gets the
          ' fallback; when the fallback is also Nothing both keys go into unresolvedTrackKeys so
          ' they are not saved.
          If identifier Is Nothing Then
            trackIdCache(fullKey) = Nothing
            trackIdCache(shortKey) = fallback
            If fallback IsNot Nothing Then
              trackIdsChanged = True
            Else
              unresolvedTrackKeys.Add(fullKey)
              unresolvedTrackKeys.Add(shortKey)
            End If
            identifiers(index) = fallback
          End If
        End If
      Catch
      End Try
NextCriteria:
      ' Progress is reported after every entry, including ones reached through NextCriteria and
      ' ones that failed.
      If progressHandler IsNot Nothing Then
        progressHandler(index + 1, identifiers.Length)
      End If
    Next
    Return identifiers
  End Function

  ''' <summary>
  ''' Returns the first track whose artist passes the same four-character prefix test as
  ''' GetTrackIdentifiers and, when required, carries the streaming tag; the end of the list, a
  ''' missing tracks element or any error gives Nothing.
  ''' </summary>
  Public Function GetTrack(ByVal artist As String, ByVal title As String, ByVal streamingRequired As Boolean) As KeyValuePair(Of Byte, String)()
    lastResponseError = Nothing
    Try
      Dim response As String = QueryService(StringTable.Lookup(-1979012625) & Uri.EscapeDataString(artist & StringTable.Lookup(-1979012938) & StripTitleSuffix(title)) & StringTable.Lookup(-1979012914))
      Using reader As New JsonReader(response)
        Do While reader.Read()
          If reader.NodeType = Xml.XmlNodeType.Element AndAlso reader.Name = StringTable.Lookup(-1979012773) Then
            Using trackReader = reader.ReadSubtree()
              Do
                Dim tags As List(Of KeyValuePair(Of Byte, String)) = Nothing
                If Not ReadTrack(trackReader, tags, 1) Then Return Nothing

                ' Tracks get the same kind marker Search gives them.
                tags.Add(New KeyValuePair(Of Byte, String)(4, StringTable.Lookup(-1979012958)))
                Dim trackTags As KeyValuePair(Of Byte, String)() = tags.ToArray()
                Dim trackArtist As String = GetTagValue(trackTags, EnumTags.Artist)

                If artist.StartsWith(If(trackArtist.Length < 4, trackArtist, trackArtist.Substring(0, 4)), StringComparison.OrdinalIgnoreCase) Then
                  If Not streamingRequired OrElse GetTagValue(trackTags, EnumTags.Streaming) = StringTable.Lookup(-1979012866) Then
                    Return trackTags
                  End If
                End If
              Loop
            End Using
          End If
        Loop
      End Using
    Catch
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Removes a trailing "(...)", then a trailing "[...]", each only when the first opening
  ''' bracket's next closing bracket is the last character. "Song [Remaster] (Live)" becomes "Song
  ''' [Remaster] ", whose last character is now a space, so the square brackets stay. "A (b) c (d)"
  ''' is unchanged because the first ")" is not last.
  ''' </summary>
  Private Function StripTitleSuffix(ByVal title As String) As String
    Dim index As Integer = title.IndexOf("("c)
    If index <> -1 AndAlso title.IndexOf(")"c, index + 1) = title.Length - 1 Then
      title = title.Substring(0, index)
    End If

    index = title.IndexOf("["c)
    If index <> -1 AndAlso title.IndexOf("]"c, index + 1) = title.Length - 1 Then
      title = title.Substring(0, index)
    End If
    Return title
  End Function

  ''' <summary>
  ''' Accepts either a service identifier, recognised by a StringTable prefix, or an artist name,
  ''' where a trailing separator marks a name that may be resolved by a search first; returns the
  ''' first artist found, or Nothing.
  ''' </summary>
  Public Function GetArtist(ByVal id As String) As KeyValuePair(Of Byte, String)()
    Dim results As New List(Of KeyValuePair(Of Byte, String)())
    Dim endsWithSeparator As Boolean = id.EndsWith(StringTable.Lookup(-1979012938))
    If endsWithSeparator Then
      ' TrimEnd with no arguments removes only trailing white space.
      id = id.TrimEnd()
    End If
    If Not id.StartsWith(StringTable.Lookup(-1979012874), StringComparison.Ordinal) Then
      ' The lock is held through ResolveArtistId's network request, so parsers recording artist
      ' names wait until that request finishes.
      SyncLock artistIds
        If artistIds.ContainsKey(id) Then
          id = artistIds(id)
          If id Is Nothing Then Return Nothing
        ElseIf endsWithSeparator Then
          id = ResolveArtistId(id)
          If id Is Nothing Then Return Nothing
        End If
      End SyncLock
    End If
    If id.StartsWith(StringTable.Lookup(-1979012874), StringComparison.Ordinal) Then
      ReadArtists(StringTable.Lookup(-1979013117) & id & StringTable.Lookup(-1979013057), results)
    Else
      ReadArtists(StringTable.Lookup(-1979012625) & Uri.EscapeDataString(id) & StringTable.Lookup(-1979013043), results)
    End If
    If results.Count = 0 Then Return Nothing
    Return results(0)
  End Function

  ''' <summary>
  ''' Returns the first album the address yields, or Nothing; ReadAlbums decides from the address
  ''' whether to run in details mode.
  ''' </summary>
  Public Function GetAlbum(ByVal id As String) As KeyValuePair(Of Byte, String)()
    Dim results As New List(Of KeyValuePair(Of Byte, String)())
    ReadAlbums(StringTable.Lookup(-1979013117) & id & StringTable.Lookup(-1979012994), False, False, results)
    If results.Count = 0 Then Return Nothing
    Return results(0)
  End Function

  ''' <summary>
  ''' Page 0 with no genre may return only the latest albums while the full list is assembled in the
  ''' background; other calls page through newAlbums. A genre filter keeps albums whose first genre
  ''' tag matches, ignoring case.
  ''' </summary>
  Public Function GetNewAlbums(ByVal genre As String, ByVal page As Integer) As KeyValuePair(Of Byte, String)()()
    If newAlbums Is Nothing Then
      Dim assemble As New Threading.ParameterizedThreadStart(
        Sub(rethrow As Object)
          Try
            SyncLock newAlbumsLock
              Dim albums As New List(Of KeyValuePair(Of Byte, String)())

              For Each genreName As String In GetGenres()
                Try
                  ' A genre whose request fails is skipped, so one failing genre does not lose the
                  ' others.
                  ReadAlbums(StringTable.Lookup(-1979007407) & Uri.EscapeDataString(genreName), False, False, albums)
                Catch
                End Try
              Next

              ' Albums already in latestAlbums are dropped from the genre lists so each appears
              ' once, at the front.
              Dim latestIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
              If latestAlbums IsNot Nothing Then
                For index = 0 To latestAlbums.Length - 1
                  latestIds.Add(GetTagValue(latestAlbums(index), EnumTags.Id))
                Next
              End If
              Dim releases As New List(Of AlbumRelease)
              For index = 0 To albums.Count - 1
                Dim album As KeyValuePair(Of Byte, String)() = albums(index)
                If Not latestIds.Contains(GetTagValue(album, EnumTags.Id)) Then
                  Dim releaseDate As DateTime = DateTime.MinValue
                  For tagIndex = 0 To album.Length - 1
                    ' Tag 88 holds the release date; albums without a parsable date keep MinValue
                    ' and so sort last.
                    If album(tagIndex).Key = 88 Then
                      DateTime.TryParse(album(tagIndex).Value, releaseDate)
                      Exit For
                    End If
                  Next

                  releases.Add(New AlbumRelease(index, releaseDate))
                End If
              Next
              ' List.Sort is not stable, so albums with equal dates can come out in any order.
              releases.Sort(New ReleaseDateComparer())

              Dim latestCount As Integer = If(latestAlbums Is Nothing, 0, latestAlbums.Length)
              newAlbums = New KeyValuePair(Of Byte, String)(latestCount + releases.Count - 1)() {}

              For index = 0 To latestCount - 1
                newAlbums(index) = latestAlbums(index)
              Next
              For index = 0 To releases.Count - 1
                newAlbums(index + latestCount) = albums(releases(index).Index)
              Next

              ' The saved total is the full length, so the disk copy describes the whole combined
              ' list.
              SaveCache(StringTable.Lookup(-1979012198), newAlbums, newAlbums.Length)
            End SyncLock
          Catch ex As Threading.ThreadAbortException
          Catch
            If DirectCast(rethrow, Boolean) Then Throw
          End Try
        End Sub)

      Dim cacheFile As String = GetCachePath(StringTable.Lookup(-1979012198))

      ' The lock makes the cache load and freshness check exclusive with a running assemble, which
      ' holds the same lock.
      SyncLock newAlbumsLock
        If newAlbums Is Nothing Then
          Dim cacheInfo As New IO.FileInfo(cacheFile)

          If cacheInfo.Exists Then
            Dim cache As New Dictionary(Of String, KeyValuePair(Of Byte, String)()())()
            Dim totals As New Dictionary(Of String, Integer)()
            newAlbums = LoadCache(StringTable.Lookup(-1979012198), cache, totals, String.Empty)

            If page = 0 AndAlso genre Is Nothing Then
              ' Whole hours above 8 means at least nine: a file 8 hours 59 minutes old is still
              ' fresh here, while the top lists refresh from eight hours on.
              If (DateTime.UtcNow.Ticks - cacheInfo.LastWriteTimeUtc.Ticks) \ TimeSpan.TicksPerHour > 8 Then
                Dim latest As New List(Of KeyValuePair(Of Byte, String)())()
                ReadAlbums(StringTable.Lookup(-1979012180), False, False, latest)
                latestAlbums = latest.ToArray()
                ' The combined list is rebuilt when the newest album changed or either list is
                ' empty; otherwise only the file time is updated, which restarts the age check.
                If latestAlbums.Length = 0 OrElse newAlbums Is Nothing OrElse newAlbums.Length = 0 OrElse GetTagValue(latestAlbums(0), EnumTags.Id) <> GetTagValue(newAlbums(0), EnumTags.Id) Then
                  ' Load the latest and fetch the remainder in the background
                  newAlbums = Nothing
                  Dim refresher As New Threading.Thread(assemble)
                  refresher.IsBackground = True
                  refresher.Start(False)
                Else
                  ' Still valid, touch the cache
                  IO.File.SetLastWriteTimeUtc(cacheFile, DateTime.UtcNow)
                End If
                ' Once the file is stale, page 0 without a genre returns the latest list on both
                ' branches.
                Return latestAlbums
              End If
            End If
          End If
        End If
      End SyncLock

      ' Reached with no cache file or with an unreadable or all-empty one; other pages and genre
      ' filters must then wait for a synchronous assemble.
      If newAlbums Is Nothing Then
        If page = 0 AndAlso genre Is Nothing Then
          Dim latest As New List(Of KeyValuePair(Of Byte, String)())()
          ReadAlbums(StringTable.Lookup(-1979012180), False, False, latest)
          latestAlbums = latest.ToArray()
          Dim refresher As New Threading.Thread(assemble)
          refresher.IsBackground = True
          refresher.Start(False)
          Return latestAlbums
        End If
        assemble(True)
      End If
    End If

    If genre Is Nothing Then
      Return GetPage(newAlbums, page)
    End If

    ' Filter and then paginate the results
    Dim results As New List(Of KeyValuePair(Of Byte, String)())
    For index = 0 To newAlbums.Length - 1
      Dim album As KeyValuePair(Of Byte, String)() = newAlbums(index)
      For tagIndex = 0 To album.Length - 1
        ' Tag 59 is the genre tag, and AddGenres puts the primary genre first, so only that one is
        ' compared before the loop stops.
        If album(tagIndex).Key = 59 Then
          If String.Compare(album(tagIndex).Value, genre, StringComparison.OrdinalIgnoreCase) = 0 Then
            results.Add(album)
          End If
          Exit For
        End If
      Next
    Next

    Return GetPage(results.ToArray(), page)
  End Function

  ''' <summary>
  ''' Serves top albums in 25-item pages from memory, then from the disk cache, fetching a missing
  ''' page synchronously and refreshing page 0 in the background once the file is at least eight
  ''' hours old.
  ''' </summary>
  Public Function GetTopAlbums(ByVal genre As String, ByVal page As Integer) As KeyValuePair(Of Byte, String)()()
    ' The cache name is built before genre is replaced by the empty string, so the all-genres list
    ' uses a name with no genre suffix.
    Dim cacheName As String = GetCacheName(StringTable.Lookup(-1979012123), genre)
    If genre Is Nothing Then genre = String.Empty

    Dim assemble As New Threading.ParameterizedThreadStart(
      Sub(rethrow As Object)
        Try
          SyncLock topAlbumsLock
            Dim pageResults As New List(Of KeyValuePair(Of Byte, String)())()
            ' The page number goes into the address, the reported total replaces the stored one,
            ' and AppendCachePage keeps at most 25 of the fetched items.
            topAlbumsTotals(genre) = ReadAlbums(StringTable.Lookup(-1979011763) & If(genre.Length = 0, String.Empty, StringTable.Lookup(-1979011928) & Uri.EscapeDataString(genre)) & StringTable.Lookup(-1979011930) & page, False, genre Is Nothing, pageResults)
            AppendCachePage(topAlbumsCache, genre, pageResults)
            SaveCache(cacheName, topAlbumsCache(genre), topAlbumsTotals(genre))
          End SyncLock
        Catch ex As Threading.ThreadAbortException
        Catch
          If DirectCast(rethrow, Boolean) Then Throw
        End Try
      End Sub)

    Dim cacheInfo As New IO.FileInfo(GetCachePath(cacheName))

    SyncLock topAlbumsLock
      Dim entries As KeyValuePair(Of Byte, String)()() = Nothing
      topAlbumsCache.TryGetValue(genre, entries)

      If entries Is Nothing AndAlso cacheInfo.Exists Then
        entries = LoadCache(cacheName, topAlbumsCache, topAlbumsTotals, genre)
      End If

      ' Example: with 50 cached slots and a total of 120, page 2 is fetched (50 >= 50 and 50 <
      ' 120) and the array grows to 75; page 5 starts at 125, beyond the total, so GetPage returns
      ' an empty array.
      If entries Is Nothing OrElse page * 25 >= entries.Length Then
        If entries Is Nothing OrElse page * 25 < topAlbumsTotals(genre) Then
          ' Not enough entries were in the cache for the required page
          assemble(True)
          entries = topAlbumsCache(genre)
        End If
      ElseIf page = 0 Then
        ' On the first page we refresh if the cache is due for refresh
        If (DateTime.UtcNow.Ticks - cacheInfo.LastWriteTimeUtc.Ticks) \ TimeSpan.TicksPerHour >= 8 Then
          Dim firstPage As KeyValuePair(Of Byte, String)()() = GetPage(entries, 0)
          ' Clearing the entry makes the background assemble start a fresh array with page 0; the
          ' stale first page is returned meanwhile, and the refresh thread takes the lock once
          ' this call releases it.
          topAlbumsCache(genre) = Nothing
          Dim refresher As New Threading.Thread(assemble)
          refresher.IsBackground = True
          refresher.Start(False)
          Return firstPage
        End If
      End If

      Return GetPage(entries, page)
    End SyncLock
  End Function

  ''' <summary>
  ''' Same paging and refresh scheme as GetTopAlbums, over tracks; the Integer.MaxValue limit keeps
  ''' ReadTracks to the single requested page.
  ''' </summary>
  Public Function GetTopTracks(ByVal genre As String, ByVal page As Integer) As KeyValuePair(Of Byte, String)()()
    Dim cacheName As String = GetCacheName(StringTable.Lookup(-1979012107), genre)
    If genre Is Nothing Then genre = String.Empty

    Dim assemble As New Threading.ParameterizedThreadStart(
      Sub(rethrow As Object)
        Try
          SyncLock topTracksLock
            Dim pageResults As New List(Of KeyValuePair(Of Byte, String)())()
            topTracksTotals(genre) = ReadTracks(StringTable.Lookup(-1979011889) & If(genre.Length = 0, String.Empty, StringTable.Lookup(-1979011928) & Uri.EscapeDataString(genre)) & StringTable.Lookup(-1979011930) & page, Integer.MaxValue, False, pageResults)
            AppendCachePage(topTracksCache, genre, pageResults)
            SaveCache(cacheName, topTracksCache(genre), topTracksTotals(genre))
          End SyncLock
        Catch ex As Threading.ThreadAbortException
        Catch
          If DirectCast(rethrow, Boolean) Then Throw
        End Try
      End Sub)

    Dim cacheInfo As New IO.FileInfo(GetCachePath(cacheName))

    SyncLock topTracksLock
      Dim entries As KeyValuePair(Of Byte, String)()() = Nothing
      topTracksCache.TryGetValue(genre, entries)

      If entries Is Nothing AndAlso cacheInfo.Exists Then
        entries = LoadCache(cacheName, topTracksCache, topTracksTotals, genre)
      End If

      If entries Is Nothing OrElse page * 25 >= entries.Length Then
        If entries Is Nothing OrElse page * 25 < topTracksTotals(genre) Then
          ' Not enough entries were in the cache for the required page
          assemble(True)
          entries = topTracksCache(genre)
        End If
      ElseIf page = 0 Then
        ' On the first page we refresh if the cache is due for refresh
        If (DateTime.UtcNow.Ticks - cacheInfo.LastWriteTimeUtc.Ticks) \ TimeSpan.TicksPerHour >= 8 Then
          Dim firstPage As KeyValuePair(Of Byte, String)()() = GetPage(entries, 0)
          topTracksCache(genre) = Nothing
          Dim refresher As New Threading.Thread(assemble)
          refresher.IsBackground = True
          refresher.Start(False)
          Return firstPage
        End If
      End If

      Return GetPage(entries, page)
    End SyncLock
  End Function

  ''' <summary>
  ''' Same paging and refresh scheme as GetTopAlbums, over artists.
  ''' </summary>
  Public Function GetTopArtists(ByVal genre As String, ByVal page As Integer) As KeyValuePair(Of Byte, String)()()
    Dim cacheName As String = GetCacheName(StringTable.Lookup(-1979012347), genre)
    If genre Is Nothing Then genre = String.Empty

    Dim assemble As New Threading.ParameterizedThreadStart(
      Sub(rethrow As Object)
        Try
          SyncLock topArtistsLock
            Dim pageResults As New List(Of KeyValuePair(Of Byte, String)())()
            topArtistsTotals(genre) = ReadArtists(StringTable.Lookup(-1979012054) & If(genre.Length = 0, String.Empty, StringTable.Lookup(-1979011928) & Uri.EscapeDataString(genre)) & StringTable.Lookup(-1979011930) & page, pageResults)
            AppendCachePage(topArtistsCache, genre, pageResults)
            SaveCache(cacheName, topArtistsCache(genre), topArtistsTotals(genre))
          End SyncLock
        Catch ex As Threading.ThreadAbortException
        Catch
          If DirectCast(rethrow, Boolean) Then Throw
        End Try
      End Sub)

    Dim cacheInfo As New IO.FileInfo(GetCachePath(cacheName))

    SyncLock topArtistsLock
      Dim entries As KeyValuePair(Of Byte, String)()() = Nothing
      topArtistsCache.TryGetValue(genre, entries)

      If entries Is Nothing AndAlso cacheInfo.Exists Then
        entries = LoadCache(cacheName, topArtistsCache, topArtistsTotals, genre)
      End If

      If entries Is Nothing OrElse page * 25 >= entries.Length Then
        If entries Is Nothing OrElse page * 25 < topArtistsTotals(genre) Then
          ' Not enough entries were in the cache for the required page
          assemble(True)
          entries = topArtistsCache(genre)
        End If
      ElseIf page = 0 Then
        ' On the first page we refresh if the cache is due for refresh
        If (DateTime.UtcNow.Ticks - cacheInfo.LastWriteTimeUtc.Ticks) \ TimeSpan.TicksPerHour >= 8 Then
          Dim firstPage As KeyValuePair(Of Byte, String)()() = GetPage(entries, 0)
          topArtistsCache(genre) = Nothing
          Dim refresher As New Threading.Thread(assemble)
          refresher.IsBackground = True
          refresher.Start(False)
          Return firstPage
        End If
      End If

      Return GetPage(entries, page)
    End SyncLock
  End Function

  ''' <summary>
  ''' Integer.MaxValue means no limit, which also bypasses the disk cache and the extra page
  ''' requests in ReadTracks.
  ''' </summary>
  Public Function GetArtistTopTracks(ByVal artistId As String, ByVal page As Integer) As KeyValuePair(Of Byte, String)()()
    Return GetArtistTopTracks(artistId, page, Integer.MaxValue)
  End Function

  ''' <summary>
  ''' Only limited requests for page 0 use the disk cache, keyed by the artist's case-insensitive
  ''' hash and the limit.
  ''' </summary>
  Public Function GetArtistTopTracks(ByVal artistId As String, ByVal page As Integer, ByVal limit As Integer) As KeyValuePair(Of Byte, String)()()
    ' Artist ids differing only in case hash alike, so they share one file per limit; the disk
    ' copy has no expiry check.
    Dim cacheName As String = Hex(StringComparer.OrdinalIgnoreCase.GetHashCode(artistId)) & limit & StringTable.Lookup(-1979012330)

    Dim cache As New Dictionary(Of String, KeyValuePair(Of Byte, String)()())()
    Dim totals As New Dictionary(Of String, Integer)()
    ' An empty saved list reads back as Nothing from LoadCache, so an artist without tracks is
    ' queried again on every call.
    Dim tracks As KeyValuePair(Of Byte, String)()() = If(limit = Integer.MaxValue OrElse page <> 0, Nothing, LoadCache(cacheName, cache, totals, String.Empty))
    If tracks IsNot Nothing Then Return tracks

    Dim results As New List(Of KeyValuePair(Of Byte, String)())()
    artistId = ResolveArtistId(artistId)
    If artistId IsNot Nothing Then
      ' distinct is True here, so repeated titles within a response are dropped; a name that
      ' cannot be resolved gives an empty result, which is still saved for limited page-0
      ' requests.
      ReadTracks(StringTable.Lookup(-1979013117) & artistId & StringTable.Lookup(-1979012320) & page, limit, True, results)
    End If

    tracks = results.ToArray()
    If page = 0 AndAlso limit <> Integer.MaxValue Then
      SaveCache(cacheName, tracks, tracks.Length)
    End If
    Return tracks
  End Function

  ''' <summary>
  ''' skipToAlbums makes ReadAlbums ignore everything before the albums key, so the artist's own
  ''' fields are not read as album fields; an unresolvable artist gives an empty array.
  ''' </summary>
  Public Function GetArtistAlbums(ByVal artistId As String) As KeyValuePair(Of Byte, String)()()
    Dim results As New List(Of KeyValuePair(Of Byte, String)())()
    artistId = ResolveArtistId(artistId)
    If artistId IsNot Nothing Then
      ReadAlbums(StringTable.Lookup(-1979013117) & artistId & StringTable.Lookup(-1979012255), True, False, results)
    End If
    Return results.ToArray()
  End Function

  Public Function GetArtistAlbumsByPopularity(ByVal artistId As String, Optional ByVal maxResults As Integer = 10) As KeyValuePair(Of Byte, String)()()
    Dim results As New List(Of KeyValuePair(Of Byte, String)())()
    artistId = ResolveArtistId(artistId)
    If artistId IsNot Nothing Then
      ' maxResults is appended to the address as given.
      ReadAlbums(StringTable.Lookup(-1979013117) & artistId & StringTable.Lookup(-1979012439) & maxResults, True, False, results)
    End If
    Return results.ToArray()
  End Function

  Public Function GetTracks(ByVal query As String, ByVal limit As Integer) As KeyValuePair(Of Byte, String)()()
    Dim results As New List(Of KeyValuePair(Of Byte, String)())()

    ' With a finite limit, ReadTracks keeps requesting further pages until limit tracks are
    ' collected or a page adds none.
    ReadTracks(StringTable.Lookup(-1979012625) & Uri.EscapeDataString(query) & StringTable.Lookup(-1979012373), limit, False, results)

    Return results.ToArray()
  End Function

  Public Function GetPlaylists() As KeyValuePair(Of Byte, String)()()
    Return GetPlaylistsInternal(Nothing)
  End Function

  ''' <summary>
  ''' Pages through the user's playlists until as many items were seen as the reported total; with a
  ''' name, returns only the first title match, ignoring case. Any error ends the walk and returns
  ''' what was gathered so far.
  ''' </summary>
  Private Function GetPlaylistsInternal(ByVal playlistName As String) As KeyValuePair(Of Byte, String)()()
    lastResponseError = Nothing
    Dim playlists As New List(Of KeyValuePair(Of Byte, String)())()
    Try
      Dim pageIndex As Integer = 0
      Dim total As Integer = 0
      Dim playlistCount As Integer = 0
      Do
        ' The page index is appended directly to the address string.
        Dim response As String = QueryUserService(StringTable.Lookup(-1979012601) & pageIndex)

        Using reader As New JsonReader(response)
          Dim tags As New List(Of KeyValuePair(Of Byte, String))
          Do While reader.Read()
            If reader.NodeType = Xml.XmlNodeType.Element Then
              Select Case reader.Name
                Case StringTable.Lookup(-1979011978) : tags.Add(New KeyValuePair(Of Byte, String)(EnumTags.Id, reader.ReadValue()))
                Case StringTable.Lookup(-1979012760) : tags.Add(New KeyValuePair(Of Byte, String)(EnumTags.Title, reader.ReadValue()))
                Case StringTable.Lookup(-1979012750) : tags.Add(New KeyValuePair(Of Byte, String)(67, reader.ReadValue()))
                ' The total is re-read from each page; if the key never appears it stays 0 and the
                ' loop stops after the first page.
                Case StringTable.Lookup(-1979012506) : Integer.TryParse(reader.ReadValue(), total)
              End Select
            ElseIf reader.NodeType = Xml.XmlNodeType.EndElement AndAlso reader.Name = StringTable.Lookup(-1979012979) Then
              Dim playlist As KeyValuePair(Of Byte, String)() = tags.ToArray()

              If playlistName Is Nothing Then
                playlists.Add(playlist)
              ElseIf String.Compare(GetTagValue(playlist, EnumTags.Title), playlistName, StringComparison.OrdinalIgnoreCase) = 0 Then
                playlists.Add(playlist)
                Return playlists.ToArray()
              End If

              ' Every item counts toward the total, whether it matched the name or not.
              playlistCount += 1
              tags.Clear()
            End If
          Loop
        End Using

        pageIndex += 1
      Loop While playlistCount < total
    Catch
    End Try

    Return playlists.ToArray()
  End Function

  ''' <summary>
  ''' Replaces a playlist by deleting it and creating it again with the given tracks in batches of
  ''' 100, returning the new playlist id followed by the ids the service reports, with Nothing at
  ''' each Nothing input. progressHandler is called without a Nothing check, so it must be supplied.
  ''' </summary>
  Public Function UpdatePlaylist(ByVal id As String, ByVal name As String, ByVal trackIds As String(), ByVal progressHandler As ProgressHandlerDelegate) As String()
    Dim playlistId As String = Nothing

    ' Example: 250 ids give 3 + 2 = 5 steps: step 1 after the name lookup, 2 after the delete,
    ' then 3 + index \ 100 after each full batch.
    Dim steps As Integer = 3 + trackIds.Length \ 100
    If id IsNot Nothing Then
      playlistId = id
    Else
      ' Without an id the playlist is found by name, and step 1 is reported only on this path.
      Dim existing As KeyValuePair(Of Byte, String)()() = GetPlaylistsInternal(name)
      If existing.Length > 0 Then
        playlistId = GetTagValue(existing(0), EnumTags.Id)
      End If
      progressHandler(1, steps)
    End If

    Dim body As New StringBuilder(8192)

    Dim response As String = Nothing
    Dim resultIds As New List(Of String)()

    ' Delete the playlist if it already exists
    If playlistId IsNot Nothing Then
      ' The body wraps the playlist id between two StringTable fragments; the delete response is
      ' not inspected.
      body.Append(StringTable.Lookup(-1979013749))
      body.Append(playlistId)
      body.Append(StringTable.Lookup(-1979013735))

      PostUserService(StringTable.Lookup(-1979013742), body.ToString())
      playlistId = Nothing
    End If
    progressHandler(2, steps)

    Dim parseResponse As New System.Windows.Forms.MethodInvoker(
      Sub()
        ' Reads the response captured from the enclosing method; the first id seen becomes the
        ' playlist id and the first result, and each item's value under either of two keys is
        ' appended in response order.
        Using reader As New JsonReader(response)
          Do While reader.Read()
            If reader.NodeType = Xml.XmlNodeType.Element Then
              Select Case reader.Name
                Case StringTable.Lookup(-1979011978)
                  playlistId = reader.ReadValue()
                  If resultIds.Count = 0 Then resultIds.Add(playlistId)
                Case StringTable.Lookup(-1979011185)
                  Using itemReader = reader.ReadSubtree()
                    Do While itemReader.Read()
                      If itemReader.NodeType = Xml.XmlNodeType.Element Then
                        Dim itemName As String = itemReader.Name
                        If itemName = StringTable.Lookup(-1979011978) OrElse itemName = StringTable.Lookup(-1979011160) Then
                          resultIds.Add(itemReader.ReadValue())
                        End If
                      End If
                    Loop
                  End Using
              End Select
            End If
          Loop
        End Using
      End Sub)

    ' Create / add next 100 tracks
    Dim address As String = StringTable.Lookup(-1979013649)

    body.Length = 0
    body.Append(StringTable.Lookup(-1979013828))
    ' Backslashes are escaped before quotes so the backslashes added for quotes are not doubled.
    body.Append(name.Replace("\", "\\").Replace("""", "\"""))
    body.Append(StringTable.Lookup(-1979013812))
    Dim batchCount As Integer = 0
    For index = 0 To trackIds.Length - 1
      If trackIds(index) Is Nothing Then
        Continue For
      End If
      ' A batch is sent when the 101st id arrives, before it is appended; the first post creates
      ' the playlist and later posts add to the playlistId from the previous response. Example:
      ' 230 non-Nothing ids go out as 100, 100 and 30.
      If batchCount = 100 Then
        body.Append(StringTable.Lookup(-1979013767))
        response = PostUserService(address, body.ToString())
        parseResponse()
        progressHandler(3 + index \ 100, steps)
        batchCount = 0

        address = StringTable.Lookup(-1979013774)
        body.Length = 0
        body.Append(StringTable.Lookup(-1979013749))
        body.Append(playlistId)
        body.Append(StringTable.Lookup(-1979013937))
      ElseIf batchCount > 0 Then
        ' Commas go only between ids of the same batch; each new batch starts without one.
        body.Append(","c)
      End If
      body.Append(StringTable.Lookup(-1979013749))
      body.Append(trackIds(index))
      body.Append(StringTable.Lookup(-1979013912))
      batchCount += 1
    Next
    body.Append(StringTable.Lookup(-1979013767))

    ' The final post always happens, so a create request is sent even when every id is Nothing.
    response = PostUserService(address, body.ToString())
    parseResponse()

    ' Nothing goes in at each Nothing track id's own position, after the playlist id, once the
    ' responses have filled in the ids around it.
    For index = 0 To trackIds.Length - 1
      ' Example: ids {a, Nothing, b} with results [P, ra, rb] insert at min(2, 3) = 2, giving [P,
      ' ra, Nothing, rb].
      If trackIds(index) Is Nothing Then resultIds.Insert(Math.Min(index + 1, resultIds.Count), Nothing)
    Next

    Return resultIds.ToArray()
  End Function

  ''' <summary>
  ''' Parses album lists, appending each album as a tag array with any track data folded in, and
  ''' returns the total count the service reports; continuation tokens are followed until a page
  ''' returns none.
  ''' </summary>
  Private Function ReadAlbums(ByVal url As String,
                              ByVal skipToAlbums As Boolean,
                              ByVal singlePage As Boolean,
                              ByVal results As List(Of KeyValuePair(Of Byte, String)())) As Integer
    lastResponseError = Nothing
    Dim total As Integer = 0

    ' Details mode is chosen by a StringTable marker in the address; in that mode results are
    ' rebuilt on each page while track tags accumulate across pages, so the single album finally
    ' holds every track.
    Dim isDetails As Boolean = url.IndexOf(StringTable.Lookup(-1979013057), StringComparison.Ordinal) <> -1

    Dim continuation As String

    Dim trackTags As New List(Of KeyValuePair(Of Byte, String))

    Try
      Dim tags As New List(Of KeyValuePair(Of Byte, String))()

      Do
        ' seen is recreated for every page, so albums are de-duplicated within one page only.
        Dim artists As New List(Of String)()
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim rights As String = Nothing
        Dim albumName As String = Nothing
        Dim artistName As String = Nothing
        Dim year As String = Nothing
        Dim kind As String = Nothing

        continuation = Nothing
        If isDetails Then
          results.Clear()
        End If
        tags.Clear()

        Dim response As String = QueryService(url)

        Using reader As New JsonReader(response)
          ' Everything before the albums key is skipped so enclosing fields are not read as album
          ' fields.
          If skipToAlbums Then
            Do While reader.Read()
              If reader.NodeType = Xml.XmlNodeType.Element AndAlso reader.Name = StringTable.Lookup(-1979012786) Then Exit Do
            Loop
          End If

          Do While reader.Read()
            If reader.NodeType = Xml.XmlNodeType.Element Then
              Select Case reader.Name
                Case StringTable.Lookup(-1979011978) : tags.Add(New KeyValuePair(Of Byte, String)(EnumTags.Id, reader.ReadValue()))
                ' rights, albumName and kind are also kept outside the tags for the filter and
                ' de-duplication at the end of the album.
                Case StringTable.Lookup(-1979013904) : rights = reader.ReadValue() : tags.Add(New KeyValuePair(Of Byte, String)(EnumTags.Streaming, rights))
                Case StringTable.Lookup(-1979012760) : albumName = reader.ReadValue() : tags.Add(New KeyValuePair(Of Byte, String)(EnumTags.Album, albumName))
                Case StringTable.Lookup(-1979012765) : tags.Add(New KeyValuePair(Of Byte, String)(40, reader.ReadValue()))
                Case StringTable.Lookup(-1979012816)
                  ' Only the first artist id in the nested list becomes tag 3, and names read
                  ' after it are mapped to that id in artistIds.
                  Using artistReader = reader.ReadSubtree()
                    Dim artistId As String = Nothing
                    Do While artistReader.Read()
                      If artistReader.NodeType = Xml.XmlNodeType.Element Then
                        If artistReader.Name = StringTable.Lookup(-1979012760) Then
                          artistName = artistReader.ReadValue()
                          artists.Add(artistName)
                          If artistId IsNot Nothing Then
                            SyncLock artistIds
                              artistIds(artistName) = artistId
                            End SyncLock
                          End If
                        ElseIf artistReader.Name = StringTable.Lookup(-1979011978) AndAlso artistId Is Nothing Then
                          artistId = artistReader.ReadValue()
                          tags.Add(New KeyValuePair(Of Byte, String)(3, artistId))
                        End If
                      End If
                    Loop
                  End Using
                Case StringTable.Lookup(-1979014144)
                  Dim releaseDate As String = reader.ReadValue()
                  ' Example: "2015-06-01T00:00:00Z" gives "2015-06-01" and year "2015"; a value
                  ' shorter than ten characters throws, and only web errors are caught here.
                  releaseDate = releaseDate.Substring(0, 10)
                  year = releaseDate.Substring(0, 4)
                  tags.Add(New KeyValuePair(Of Byte, String)(88, releaseDate))
                Case StringTable.Lookup(-1979014126) : tags.Add(New KeyValuePair(Of Byte, String)(73, reader.ReadValue()))
                Case StringTable.Lookup(-1979014110)
                  kind = reader.ReadValue()
                  tags.Add(New KeyValuePair(Of Byte, String)(87, kind))
                ' The primary genre becomes a tag 59, plus a combined tag 59 when there are
                ' several.
                Case StringTable.Lookup(-1979012654) : AddGenres(tags, reader.ReadList())
                Case StringTable.Lookup(-1979012750) : tags.Add(New KeyValuePair(Of Byte, String)(67, reader.ReadValue()))
                Case StringTable.Lookup(-1979012773)
                  Using trackReader = reader.ReadSubtree()
                    ' Each track becomes one tag 18 string of fields, each followed by a NUL
                    ' character, in the order they appear in the JSON rather than a fixed order.
                    Dim trackInfo As New StringBuilder(2048)
                    Do While trackReader.Read()
                      If trackReader.NodeType = Xml.XmlNodeType.Element Then
                        Select Case trackReader.Name
                          Case StringTable.Lookup(-1979014053)
                            Dim duration As String = trackReader.ReadValue()
                            Dim time As DateTime
                            ' Example: a duration "00:03:25" parses as a time and becomes "205000"
                            ' milliseconds; an unparsable value is kept as received.
                            If DateTime.TryParse(duration, time) Then duration = CInt(time.TimeOfDay.TotalMilliseconds).ToString()
                            trackInfo.Append(duration) : trackInfo.Append(ControlChars.NullChar)
                          Case StringTable.Lookup(-1979014038) : trackInfo.Append(trackReader.ReadValue()) : trackInfo.Append(ControlChars.NullChar)
                          Case StringTable.Lookup(-1979012816)
                            Dim found As Boolean = False
                            Using artistReader = trackReader.ReadSubtree()
                              Do While artistReader.Read()
                                If artistReader.NodeType = Xml.XmlNodeType.Element AndAlso artistReader.Name = StringTable.Lookup(-1979012760) AndAlso Not found Then
                                  found = True
                                  trackInfo.Append(artistReader.ReadValue()) : trackInfo.Append(ControlChars.NullChar)
                                End If
                              Loop
                            End Using
                          Case StringTable.Lookup(-1979011978) : trackInfo.Append(trackReader.ReadValue()) : trackInfo.Append(ControlChars.NullChar)
                          Case StringTable.Lookup(-1979012760) : trackInfo.Append(trackReader.ReadValue()) : trackInfo.Append(ControlChars.NullChar)
                          ' "S" marks a track whose rights list contains the StringTable value, a
                          ' space one that does not.
                          Case StringTable.Lookup(-1979014020) : trackInfo.Append(If(Not trackReader.ReadList().Contains(StringTable.Lookup(-1979013239)), " "c, "S"c)) : trackInfo.Append(ControlChars.NullChar)
                          Case StringTable.Lookup(-1979014093)
                            ' In details mode the continuation inside the track list drives
                            ' paging; the address keeps its part before "?" and gets the token
                            ' appended, dropping the other query parameters.
                            If isDetails Then
                              continuation = trackReader.ReadValue()
                              Dim queryIndex As Integer = url.IndexOf("?"c)
                              url = url.Substring(0, queryIndex) & StringTable.Lookup(-1979013242) & continuation
                            End If
                        End Select
                      ElseIf trackReader.NodeType = Xml.XmlNodeType.EndElement AndAlso trackReader.Name = StringTable.Lookup(-1979012979) Then
                        trackTags.Add(New KeyValuePair(Of Byte, String)(18, trackInfo.ToString()))
                        trackInfo.Length = 0
                      End If
                    Loop
                  End Using
                Case StringTable.Lookup(-1979014093)
                  ' Outside details mode the top-level continuation is followed unless singlePage
                  ' is set.
                  If Not singlePage Then
                    continuation = reader.ReadValue()
                    Dim queryIndex As Integer = url.IndexOf("?"c)
                    url = url.Substring(0, queryIndex) & StringTable.Lookup(-1979013242) & continuation
                  End If
                Case StringTable.Lookup(-1979012506) : Integer.TryParse(reader.ReadValue(), total)
              End Select
            ElseIf reader.NodeType = Xml.XmlNodeType.EndElement Then
              Select Case reader.Name
                Case StringTable.Lookup(-1979012786)
                  ' The end of the albums element ends the page even if more text follows.
                  Exit Do
                Case StringTable.Lookup(-1979012979)
                  AddArtists(tags, artists, Nothing)

                  ' An album is dropped only when rights and kind both equal particular
                  ' StringTable values, and never in details mode; the de-duplication key joins
                  ' the album name, the last artist name read and the year.
                  If rights <> StringTable.Lookup(-1979013216) OrElse kind <> StringTable.Lookup(-1979013187) OrElse isDetails Then
                    If seen.Add(albumName & artistName & year) Then
                      If trackTags.Count > 0 Then tags.AddRange(trackTags)
                      results.Add(tags.ToArray())
                    End If
                  End If

                  albumName = Nothing
                  artistName = Nothing
                  year = Nothing
                  kind = Nothing

                  ' Track tags survive past an album only in details mode, where each page
                  ' rebuilds the same album.
                  If Not isDetails Then
                    trackTags.Clear()
                  End If

                  artists.Clear()

                  tags = New List(Of KeyValuePair(Of Byte, String))
              End Select
            End If
          Loop
        End Using
      Loop While continuation IsNot Nothing

    Catch ex As Net.WebException
      ' A 404 ends the walk quietly and returns the total read so far; other web errors propagate.
      If ex.Response Is Nothing OrElse DirectCast(ex.Response, Net.HttpWebResponse).StatusCode <> Net.HttpStatusCode.NotFound Then Throw
    End Try

    Return total
  End Function

  ''' <summary>
  ''' Collects up to limit tracks beyond those already in results and returns the last total parsed;
  ''' Integer.MaxValue reads only the first response.
  ''' </summary>
  Private Function ReadTracks(ByVal url As String,
                              ByVal limit As Integer,
                              ByVal distinct As Boolean,
                              ByVal results As List(Of KeyValuePair(Of Byte, String)())) As Integer
    lastResponseError = Nothing
    Dim total As Integer = 0
    Dim startCount As Integer = results.Count
    Dim response As String = Nothing

    Dim parseResponse As New System.Windows.Forms.MethodInvoker(
      Sub()
        ' seenTitles is recreated per response, so distinct drops repeated titles within one page
        ' only.
        Dim seenTitles As New HashSet(Of String)()
        Using reader As New JsonReader(response)
          If distinct Then
            ' With distinct, everything before the tracks list key is skipped.
            Do While reader.Read()
              If reader.NodeType = Xml.XmlNodeType.Element AndAlso reader.Name = StringTable.Lookup(-1979011144) Then Exit Do
            Loop
          End If

          Do
            Dim tags As List(Of KeyValuePair(Of Byte, String)) = Nothing
            ' total is passed ByRef, so parsing any track can update the count this method
            ' returns.
            If Not ReadTrack(reader, tags, total) Then Return
            Dim track As KeyValuePair(Of Byte, String)() = tags.ToArray()
            If distinct Then
              If Not seenTitles.Add(GetTagValue(track, EnumTags.Title)) Then Continue Do
            End If
            results.Add(track)
            If results.Count >= startCount + limit Then Exit Do
          Loop
        End Using
      End Sub)

    Try
      response = QueryService(url)
      parseResponse()

      If limit < Integer.MaxValue Then
        Dim pageIndex As Integer = 0
        Do While results.Count < startCount + limit
          pageIndex += 1
          ' Further pages come from replacing a StringTable fragment of the address with another
          ' fragment plus the page number; a page that adds nothing ends the loop.
          response = QueryService(url.Replace(StringTable.Lookup(-1979013195), StringTable.Lookup(-1979013181) & pageIndex))
          Dim previousCount As Integer = results.Count
          parseResponse()
          If results.Count = previousCount Then Exit Do
        Loop
      End If
    Catch ex As Net.WebException
      ' A 404 is always swallowed; any other error is swallowed once results holds anything, and
      ' thrown otherwise.
      If ex.Response Is Nothing OrElse (DirectCast(ex.Response, Net.HttpWebResponse).StatusCode <> Net.HttpStatusCode.NotFound AndAlso results.Count = 0) Then Throw
    End Try

    Return total
  End Function

  ''' <summary>
  ''' Reads the next track object into a fresh tag list; returns True when an item object closed,
  ''' and False at the end of the list or of the input.
  ''' </summary>
  Private Function ReadTrack(ByVal reader As JsonReader, ByRef tags As List(Of KeyValuePair(Of Byte, String)), ByRef total As Integer) As Boolean
    tags = New List(Of KeyValuePair(Of Byte, String))()
    Dim artists As New List(Of String)()
    Dim extraArtist As String = Nothing

    Do While reader.Read()
      If reader.NodeType = Xml.XmlNodeType.Element Then
        Select Case reader.Name
          Case StringTable.Lookup(-1979011978)
            Dim id As String = reader.ReadValue()
            tags.Add(New KeyValuePair(Of Byte, String)(EnumTags.Id, id))
            ' Tag 2 holds the id prefixed with a StringTable string.
            tags.Add(New KeyValuePair(Of Byte, String)(2, StringTable.Lookup(-1979013117) & id))
          Case StringTable.Lookup(-1979012760) : tags.Add(New KeyValuePair(Of Byte, String)(EnumTags.Title, reader.ReadValue()))
          Case StringTable.Lookup(-1979013168) : extraArtist = reader.ReadValue()
          Case StringTable.Lookup(-1979014144)
            Dim releaseDate As String = reader.ReadValue()
            releaseDate = releaseDate.Substring(0, 10)
            tags.Add(New KeyValuePair(Of Byte, String)(88, releaseDate))
          Case StringTable.Lookup(-1979014053)
            Dim duration As DateTime
            If DateTime.TryParse(reader.ReadValue(), duration) Then
              ' Duration is stored as tag 16 in milliseconds and omitted when unparsable.
              tags.Add(New KeyValuePair(Of Byte, String)(16, CInt(duration.TimeOfDay.TotalMilliseconds).ToString()))
            End If
          Case StringTable.Lookup(-1979014038) : tags.Add(New KeyValuePair(Of Byte, String)(86, reader.ReadValue()))
          Case StringTable.Lookup(-1979012654) : AddGenres(tags, reader.ReadList())
          Case StringTable.Lookup(-1979012970)
            Using albumReader = reader.ReadSubtree()
              Do While albumReader.Read()
                If albumReader.NodeType = Xml.XmlNodeType.Element Then
                  Select Case albumReader.Name
                    Case StringTable.Lookup(-1979011978) : tags.Add(New KeyValuePair(Of Byte, String)(27, albumReader.ReadValue()))
                    Case StringTable.Lookup(-1979012765) : tags.Add(New KeyValuePair(Of Byte, String)(40, albumReader.ReadValue()))
                    Case StringTable.Lookup(-1979012760) : tags.Add(New KeyValuePair(Of Byte, String)(EnumTags.Album, albumReader.ReadValue()))
                  End Select
                End If
              Loop
            End Using
          Case StringTable.Lookup(-1979012816)
            Using artistReader = reader.ReadSubtree()
              Dim artistId As String = Nothing
              ' role must come before id and name within an artist entry for it to apply to them.
              Dim role As String = Nothing
              Do While artistReader.Read()
                If artistReader.NodeType = Xml.XmlNodeType.Element Then
                  Select Case artistReader.Name
                    Case StringTable.Lookup(-1979013121)
                      role = artistReader.ReadValue()
                    Case StringTable.Lookup(-1979011978)
                      artistId = artistReader.ReadValue()
                      ' Only the id of an artist with one particular role becomes tag 3.
                      If role = StringTable.Lookup(-1979013366) Then
                        tags.Add(New KeyValuePair(Of Byte, String)(3, artistId))
                      End If
                    Case StringTable.Lookup(-1979012760)
                      Dim artistName As String = artistReader.ReadValue()
                      If artistId IsNot Nothing Then
                        SyncLock artistIds
                          artistIds(artistName) = artistId
                        End SyncLock
                      End If
                      ' Names with one particular role go to tag 34 instead of the artist list.
                      If role <> StringTable.Lookup(-1979013371) Then
                        artists.Add(artistName)
                      Else
                        tags.Add(New KeyValuePair(Of Byte, String)(34, artistName))
                      End If
                  End Select
                End If
              Loop
            End Using
          Case StringTable.Lookup(-1979014126) : tags.Add(New KeyValuePair(Of Byte, String)(73, reader.ReadValue()))
          Case StringTable.Lookup(-1979012750) : tags.Add(New KeyValuePair(Of Byte, String)(67, reader.ReadValue()))
          Case StringTable.Lookup(-1979014020)
            ' The streaming tag is added only when the rights list contains the StringTable value;
            ' otherwise GetTagValue returns Nothing for it.
            If reader.ReadList().Contains(StringTable.Lookup(-1979013239)) Then
              tags.Add(New KeyValuePair(Of Byte, String)(EnumTags.Streaming, StringTable.Lookup(-1979012866)))
            End If
          Case StringTable.Lookup(-1979012506) : Integer.TryParse(reader.ReadValue(), total)
        End Select
      ElseIf reader.NodeType = Xml.XmlNodeType.EndElement Then
        Select Case reader.Name
          ' The close of the list key means no more tracks follow.
          Case StringTable.Lookup(-1979011144)
            Return False
          Case StringTable.Lookup(-1979012979)
            AddArtists(tags, artists, extraArtist)
            Return True
        End Select
      End If
    Loop

    Return False
  End Function

  ''' <summary>
  ''' Parses artist items into tag arrays appended to results and returns the reported total; an id
  ''' must come before the name for that name to be recorded in artistIds.
  ''' </summary>
  Private Function ReadArtists(ByVal url As String, ByVal results As List(Of KeyValuePair(Of Byte, String)())) As Integer
    lastResponseError = Nothing
    Dim total As Integer = 0
    Try
      Dim response As String = QueryService(url)

      Using reader As New JsonReader(response)
        Dim tags As New List(Of KeyValuePair(Of Byte, String))()
        Dim artistId As String = Nothing
        Do While reader.Read()
          If reader.NodeType = Xml.XmlNodeType.Element Then
            Select Case reader.Name
              Case StringTable.Lookup(-1979011978)
                artistId = reader.ReadValue()
                tags.Add(New KeyValuePair(Of Byte, String)(EnumTags.Id, artistId))
              Case StringTable.Lookup(-1979012760)
                Dim artistName As String = reader.ReadValue()
                If artistId IsNot Nothing Then
                  SyncLock artistIds
                    artistIds(artistName) = artistId
                  End SyncLock
                End If
                tags.Add(New KeyValuePair(Of Byte, String)(EnumTags.Artist, artistName))
              Case StringTable.Lookup(-1979012654) : AddGenres(tags, reader.ReadList())
              Case StringTable.Lookup(-1979012765) : tags.Add(New KeyValuePair(Of Byte, String)(40, reader.ReadValue()))
              Case StringTable.Lookup(-1979012750) : tags.Add(New KeyValuePair(Of Byte, String)(67, reader.ReadValue()))
              Case StringTable.Lookup(-1979013353) : tags.Add(New KeyValuePair(Of Byte, String)(44, reader.ReadValue()))
              Case StringTable.Lookup(-1979012506) : Integer.TryParse(reader.ReadValue(), total)
            End Select
          ElseIf reader.NodeType = Xml.XmlNodeType.EndElement AndAlso reader.Name = StringTable.Lookup(-1979012979) Then
            results.Add(tags.ToArray())
            ' The id is reset per item so one artist's id is never mapped to the next artist's
            ' name.
            artistId = Nothing
            tags = New List(Of KeyValuePair(Of Byte, String))
          End If
        Loop
      End Using
    Catch ex As Net.WebException
      If ex.Response Is Nothing OrElse DirectCast(ex.Response, Net.HttpWebResponse).StatusCode <> Net.HttpStatusCode.NotFound Then Throw
    End Try
    Return total
  End Function

  ''' <summary>
  ''' Values with the identifier prefix are returned unchanged; otherwise a cached id, then the
  ''' first result of a name search, whose answer is cached, Nothing included. Any failure returns
  ''' Nothing without caching.
  ''' </summary>
  Private Function ResolveArtistId(ByVal artist As String) As String
    If artist.StartsWith(StringTable.Lookup(-1979012874), StringComparison.Ordinal) Then Return artist

    Dim id As String = Nothing
    SyncLock artistIds
      artistIds.TryGetValue(artist, id)
    End SyncLock

    ' A cached Nothing is not returned here, so unresolved names are searched again, unlike in
    ' GetArtist.
    If id IsNot Nothing Then Return id

    Try
      Dim results As New List(Of KeyValuePair(Of Byte, String)())()
      ReadArtists(StringTable.Lookup(-1979012625) & Uri.EscapeDataString(artist) & StringTable.Lookup(-1979013043), results)

      id = If(results.Count = 0, Nothing, GetTagValue(results(0), EnumTags.Id))

      SyncLock artistIds
        artistIds(artist) = id
      End SyncLock
      Return id
    Catch
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Example: ["Rock", "Pop"] yields tag 59 "Rock" and tag 59 "Rock", separator, "Pop"; a single
  ''' genre gives one tag and an empty list none.
  ''' </summary>
  Private Sub AddGenres(ByVal tags As List(Of KeyValuePair(Of Byte, String)), ByVal genreList As List(Of String))
    If genreList.Count > 0 Then
      tags.Add(New KeyValuePair(Of Byte, String)(59, genreList(0)))
      If genreList.Count > 1 Then
        Dim combined As String = String.Empty
        For index = 0 To genreList.Count - 1
          If index > 0 Then combined &= StringTable.Lookup(-1979012930)
          combined &= genreList(index)
        Next
        tags.Add(New KeyValuePair(Of Byte, String)(59, combined))
      End If
    End If
  End Sub

  ''' <summary>
  ''' The first artist becomes the Artist tag; when two or more names remain after extraArtist is
  ''' considered, tag 33 joins all of them, trimmed, with the StringTable separator.
  ''' </summary>
  Private Sub AddArtists(ByVal tags As List(Of KeyValuePair(Of Byte, String)),
                         ByVal artists As List(Of String),
                         ByVal extraArtist As String)
    ' With no artists, extraArtist is ignored as well.
    If artists.Count > 0 Then
      tags.Add(New KeyValuePair(Of Byte, String)(EnumTags.Artist, artists(0)))
      ' extraArtist is used only when it starts with a StringTable prefix; its first six
      ' characters are dropped and the rest is added to the caller's list.
      If extraArtist IsNot Nothing AndAlso extraArtist.StartsWith(StringTable.Lookup(-1979013337)) Then
        artists.Add(extraArtist.Substring(6))
      End If

      Dim multiple As Boolean = False
      Dim combined As String = String.Empty
      For Each artist As String In artists
        If combined.Length = 0 Then
          combined = artist.Trim()
        Else
          multiple = True
          combined = combined & StringTable.Lookup(-1979012930) & artist.Trim()
        End If
      Next

      If multiple Then tags.Add(New KeyValuePair(Of Byte, String)(33, combined))
    End If
  End Sub

  ''' <summary>
  ''' Queries the address with a suffix and returns the first value under the matching key, compared
  ''' ignoring case, or Nothing.
  ''' </summary>
  Public Function GetPreviewUrl(ByVal url As String) As String
    lastResponseError = Nothing
    Dim response As String = QueryService(url & StringTable.Lookup(-1979013324))
    Using reader As New JsonReader(response)
      Do While reader.Read()
        If reader.NodeType = Xml.XmlNodeType.Element AndAlso String.Compare(reader.Name, StringTable.Lookup(-1979013495), StringComparison.OrdinalIgnoreCase) = 0 Then
          Return reader.ReadValue()
        End If
      Loop
    End Using
    Return Nothing
  End Function

  ''' <summary>
  ''' Starts playback of url in one of two native slots and returns its handle, or 0 when the
  ''' service reports an error or anything fails. A seek on the current URL reuses its slot and
  ''' segment list; a new URL is resolved through the user service to a playlist, a key and segment
  ''' URLs.
  ''' </summary>
  Public Sub CreateStream(ByVal url As String, ByVal startPositionMs As Integer, ByVal flags As Integer, ByRef streamHandle As Integer)
    streamHandle = 0
    Dim requester As WebRequester
    Dim slot As Integer
    Try
      lastResponseError = Nothing
      requester = New WebRequester(30000)
      requester.ContentType = String.Empty
      requester.Headers.Add(New KeyValuePair(Of String, String)(StringTable.Lookup(-1979013501), authorizationHeader))

      If startPositionMs > 0 AndAlso url = currentStreamUrl Then
        slot = currentSlot
        ' The old native stream and its worker are stopped before the same slot is restarted at
        ' the new position.
        WebStreamClose(slot)
        AbortStreamThread(slot)
      Else
        ' Cleared first so any failure below leaves no stream recorded as loaded.
        currentStreamUrl = Nothing
        streamKey = Nothing

        Dim response As String = QueryUserService(url & StringTable.Lookup(-1979013481))

        Dim playlistUrl As String = Nothing
        Using reader As New JsonReader(response)
          Do While reader.Read()
            If reader.NodeType = Xml.XmlNodeType.Element Then
              If String.Compare(reader.Name, StringTable.Lookup(-1979011160), StringComparison.OrdinalIgnoreCase) = 0 Then
                Dim errorCode As String = reader.ReadValue()
                ' One particular error code clears the authorization so the next user request logs
                ' in again; any other code is kept in lastResponseError. Either way no stream is
                ' started.
                If errorCode = StringTable.Lookup(-1979013397) Then
                  authorizationHeader = Nothing
                  authorizationExpiry = DateTime.MinValue
                  SaveSettings()
                  Exit Do
                End If
                lastResponseError = errorCode
                Exit Do
              ElseIf String.Compare(reader.Name, StringTable.Lookup(-1979013495), StringComparison.OrdinalIgnoreCase) = 0 Then
                playlistUrl = reader.ReadValue()
              ElseIf String.Compare(reader.Name, StringTable.Lookup(-1979013620), StringComparison.OrdinalIgnoreCase) = 0 Then
                ' The value is read and discarded only to move past it.
                reader.ReadValue()
              End If
            End If
          Loop
        End Using

        If Not String.IsNullOrEmpty(playlistUrl) Then
          ' The master playlist's second-to-last line is used as the variant address; when the
          ' text ends with a line feed the final element is empty, so this is its last line.
          Dim lines As String() = requester.GetString(playlistUrl, Nothing).Split(ControlChars.Lf)

          Dim variantUrl As String = lines(lines.Length - 2)

          lines = requester.GetString(variantUrl, Nothing).Split(ControlChars.Lf)

          segmentUrls = New List(Of String)()

          For index = 0 To lines.Length - 1
            If lines(index).StartsWith(StringTable.Lookup(-1979013602)) Then
              Dim uriIndex As Integer = lines(index).IndexOf(StringTable.Lookup(-1979013600))
              ' The key address starts five characters past the StringTable marker and loses its
              ' final character.
              Dim keyUrl As String = lines(index).Substring(uriIndex + 5)
              Dim keyData As ResponseData = requester.GetBytes(keyUrl.Substring(0, keyUrl.Length - 1), Nothing)
              ' Truncate trims the key array to exactly the bytes received.
              keyData.Truncate()
              streamKey = keyData.Data
            ElseIf lines(index).StartsWith(StringTable.Lookup(-1979013573)) Then
              segmentUrls.Add(lines(index))
            End If
          Next

          SyncLock slotLock
            ' Flips between 0 and 1 under slotLock so two concurrent new streams get different
            ' slots.
            currentSlot = If(currentSlot = 1, 0, 1)
            slot = currentSlot
          End SyncLock

          currentStreamUrl = url

          WebStreamClose(slot)
          AbortStreamThread(slot)
        End If
      End If

      If currentStreamUrl IsNot Nothing Then
        ' Starting the worker and creating the native stream inside a Finally block keeps a thread
        ' abort from leaving a running worker without a recorded handle; the worker starts before
        ' the native stream is created on the same slot.
        Try
        Finally
          streamThreads(slot) = New Threading.Thread(New Threading.ParameterizedThreadStart(AddressOf StreamWorker))
          streamThreads(slot).IsBackground = True
          ' The argument array order is the one StreamWorker unpacks.
          streamThreads(slot).Start(New Object() {requester, slot, segmentUrls.ToArray(), streamKey, startPositionMs})

          Dim handle As Integer = WebStreamCreate(slot, flags)
          streamHandle = handle
          streamHandles(slot) = handle
        End Try
      End If
    Catch ex As Exception
      ' Any failure forgets the loaded URL so the next call resolves it again; streamHandle stays
      ' 0 unless the native stream was already created.
      currentStreamUrl = Nothing
    End Try
  End Sub

  ''' <summary>
  ''' An unknown handle is ignored; only the native stream is closed, and the slot's worker keeps
  ''' running until WebStreamSetData returns False or its segments run out.
  ''' </summary>
  Public Sub CloseStream(ByVal streamHandle As Integer)
    If streamHandles(0) = streamHandle Then
      WebStreamClose(0)
    ElseIf streamHandles(1) = streamHandle Then
      WebStreamClose(1)
    End If
  End Sub

  ''' <summary>
  ''' Downloads, decrypts and unwraps each segment from the start position onward and feeds the
  ''' payload to the native slot, treating every segment as ten seconds long; any failure, an abort
  ''' included, ends it quietly.
  ''' </summary>
  Private Sub StreamWorker(ByVal state As Object)
    Dim args As Object() = DirectCast(state, Object())
    Dim requester As WebRequester = DirectCast(args(0), WebRequester)
    Dim slot As Integer = DirectCast(args(1), Integer)
    Dim segments As String() = DirectCast(args(2), String())
    Dim key As Byte() = DirectCast(args(3), Byte())
    Dim startPosition As Integer = DirectCast(args(4), Integer)

    Try
      requester.Buffer = streamBuffers(slot)

      ' Example: 25300 ms starts at segment 2 and later skips 5300/10000 of that segment's
      ' payload.
      Dim firstSegment As Integer = startPosition \ 10000

      Using aes As New Security.Cryptography.AesManaged()
        aes.Padding = Security.Cryptography.PaddingMode.PKCS7
        aes.Mode = Security.Cryptography.CipherMode.CBC
        aes.KeySize = 128
        aes.BlockSize = 128

        ' iv is never filled, so the same array as allocated serves every segment.
        Dim iv(15) As Byte
        For segmentIndex = firstSegment To segments.Length - 1
          Dim segment As ResponseData = requester.GetBytes(segments(segmentIndex), Nothing)
          Dim decrypted As Integer = 0

          Using encryptedStream As New IO.MemoryStream(segment.Data, 0, segment.Length)
            Using decryptor As New Security.Cryptography.CryptoStream(encryptedStream, aes.CreateDecryptor(key, iv), Security.Cryptography.CryptoStreamMode.Read)
              Dim block(4095) As Byte
              Do
                Dim read As Integer = decryptor.Read(block, 0, block.Length)
                If read = 0 Then Exit Do
                ' Plain bytes are written back over the front of the segment's own array; the
                ' decryptor only outputs bytes it has already consumed, so writing never overtakes
                ' unread ciphertext.
                Array.Copy(block, 0, segment.Data, decrypted, read)
                decrypted += read
              Loop
            End Using
          End Using

          Dim length As Integer = 0
          ' MPEG transport stream packets are 188 bytes each; the walk stops at the first packet
          ' that lacks the sync byte.
          For position As Integer = 0 To segment.Length - 1 Step 188
            If segment.Data(position) <> 71 Then Exit For ' TS packet must start with 0x47

            Dim index As Integer = position + 1
            Dim payloadStart As Boolean = ((segment.Data(index) >> 6) And 1) = 1 ' Payload Unit Start Indicator
            Dim pid As Integer = segment.Data(index) And 31 Or segment.Data(index + 1) ' PID
            index += 2
            Dim hasAdaptationField As Boolean = ((segment.Data(index) >> 5) And 1) = 1 ' Adaptation Field
            index += 1

            ' The adaptation field's first byte is its length, so the payload starts after that
            ' byte plus the length.
            If hasAdaptationField Then index += 1 + segment.Data(index) ' Skip adaptation field

            Select Case pid
              ' Packets with these values contribute nothing to the output.
              Case 0, 255
                Continue For
            End Select

            If payloadStart AndAlso pid = 1 Then
              ' When a unit starts here, eight fixed bytes and then a length byte plus that many
              ' bytes are skipped, the layout of a PES header.
              index += 8
              index += 1 + segment.Data(index)
            End If

            Dim payloadLength As Integer = 188 - (index - position)
            If index + payloadLength > segment.Data.Length Then
              payloadLength = segment.Data.Length - index
            End If

            If payloadLength > 0 Then
              ' Payloads are packed to the front of the same array; length never passes index, so
              ' data only moves backward.
              Array.Copy(segment.Data, index, segment.Data, length, payloadLength)
              length += payloadLength
            End If
          Next

          If startPosition > 0 Then
            Dim fraction As Integer = startPosition Mod 10000
            startPosition = 0
            If fraction > 0 Then
              ' Example: 100000 payload bytes with fraction 5300 skip 53000 bytes and move the
              ' remaining 47000 to the front; skips of 188 bytes or fewer are ignored, and a
              ' remainder under 188 drops the whole segment.
              Dim skip As Integer = CInt(length * fraction / 10000)
              If skip > 188 Then
                length -= skip
                If length < 188 Then Continue For
                Array.Copy(segment.Data, skip, segment.Data, 0, length)
              End If
            End If
          End If

          ' The last segment is flagged so the native side knows the stream ends there.
          If Not WebStreamSetData(slot, segment.Data, length, segmentIndex = segments.Length - 1) Then Exit For
        Next
      End Using
    Catch
    Finally
      ' The buffer is stored back even after a failure, so any enlarged buffer stays with the
      ' slot.
      streamBuffers(slot) = requester.Buffer
    End Try
  End Sub

  ''' <summary>
  ''' Adds the app token to address and retries only on HTTP 429, up to three attempts 100 ms apart;
  ''' any other error is thrown at once.
  ''' </summary>
  Private Function QueryService(ByVal address As String) As String
    Dim response As String = Nothing

    SyncLock appTokenLock
      RefreshAppToken()
    End SyncLock

    Dim requester As New WebRequester(30000)
    requester.ContentType = String.Empty

    Dim attempt As Integer = 1
    Do
      Try
        ' The separator before the token depends on whether the address already contains a query.
        response = requester.GetString(address & If(address.IndexOf("?"c) = -1, StringTable.Lookup(-1979013554), StringTable.Lookup(-1979013578)) & StringTable.Lookup(-1979013562) & Uri.EscapeDataString(appToken), Nothing)
        Exit Do
      Catch ex As Net.WebException
        If attempt = 3 OrElse ex.Response Is Nothing OrElse DirectCast(ex.Response, Net.HttpWebResponse).StatusCode <> CType(429, Net.HttpStatusCode) Then Throw
      End Try

      Threading.Thread.Sleep(100)
      attempt += 1
    Loop While attempt <= 3

    Return response
  End Function

  ''' <summary>
  ''' Like QueryService but also sends the user authorization header and returns error bodies as
  ''' text, which CreateStream parses. An empty body is treated as rejected credentials: both are
  ''' renewed and the request is tried once more.
  ''' </summary>
  Private Function QueryUserService(ByVal address As String) As String
    Dim url As String
    Dim requester As WebRequester
    Dim response As String

    SyncLock authorizationLock
      RefreshUserAuthorization()
    End SyncLock

    SyncLock appTokenLock
      RefreshAppToken()
    End SyncLock

    url = address & If(address.IndexOf("?"c) = -1, StringTable.Lookup(-1979013554), StringTable.Lookup(-1979013578)) & StringTable.Lookup(-1979013562) & Uri.EscapeDataString(appToken)

    requester = New WebRequester(30000)
    requester.AcceptErrorResponse = True
    requester.ContentType = String.Empty
    requester.Headers.Add(New KeyValuePair(Of String, String)(StringTable.Lookup(-1979013501), authorizationHeader))

    response = requester.GetString(url, Nothing)

    If String.IsNullOrEmpty(response) Then
      ' Prepare for retry
      Threading.Thread.Sleep(100)

      SyncLock authorizationLock
        ' Clearing the header forces RefreshUserAuthorization through its full renewal path.
        authorizationHeader = Nothing
        RefreshUserAuthorization()
      End SyncLock

      SyncLock appTokenLock
        RefreshAppToken()
      End SyncLock

      ' The address is rebuilt because the app token may have changed.
      url = address & If(address.IndexOf("?"c) = -1, StringTable.Lookup(-1979013554), StringTable.Lookup(-1979013578)) & StringTable.Lookup(-1979013562) & Uri.EscapeDataString(appToken)

      requester.Headers.Clear()
      requester.Headers.Add(New KeyValuePair(Of String, String)(StringTable.Lookup(-1979013501), authorizationHeader))

      response = requester.GetString(url, Nothing)

      ' A second empty body ends in a protocol-error WebException.
      If String.IsNullOrEmpty(response) Then Throw New Net.WebException(StringTable.Lookup(-1979013536), Net.WebExceptionStatus.ProtocolError)
    End If

    Return response
  End Function

  ''' <summary>
  ''' Posts body with the user header and no retry; error bodies come back as text for the caller to
  ''' inspect.
  ''' </summary>
  Private Function PostUserService(ByVal address As String, ByVal body As String) As String
    Dim url As String

    SyncLock authorizationLock
      RefreshUserAuthorization()
    End SyncLock

    SyncLock appTokenLock
      RefreshAppToken()
    End SyncLock

    url = address & If(address.IndexOf("?"c) = -1, StringTable.Lookup(-1979013554), StringTable.Lookup(-1979013578)) & StringTable.Lookup(-1979013562) & Uri.EscapeDataString(appToken)

    Dim requester As New WebRequester(30000)
    requester.AcceptErrorResponse = True
    requester.ContentType = StringTable.Lookup(-1979013516)
    requester.Headers.Add(New KeyValuePair(Of String, String)(StringTable.Lookup(-1979013501), authorizationHeader))

    Return requester.GetString(url, body)
  End Function

  ''' <summary>
  ''' Renews the chain as needed: the live tokens through the refresh token or the login dialog,
  ''' then the user token, then the service token that makes up authorizationHeader. Callers hold
  ''' authorizationLock; when nothing has expired it only clears lastError.
  ''' </summary>
  Private Shared Sub RefreshUserAuthorization()
    lastError = Nothing

    If String.IsNullOrEmpty(authorizationHeader) OrElse
       DateTime.Compare(DateTime.UtcNow, authorizationExpiry) > 0 OrElse
       DateTime.Compare(DateTime.UtcNow, userTokenExpiry) > 0 OrElse
       DateTime.Compare(DateTime.UtcNow, liveTokenExpiry) > 0 Then

      If ResetUserLogon IsNot Nothing Then ResetUserLogon(StringTable.Lookup(-1979014757))

      ' Offline, it fails before any token request or login dialog is attempted.
      If Not Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable() Then
        lastError = StringTable.Lookup(-1979014748)
        Throw New Net.WebException(StringTable.Lookup(-1979014748), Net.WebExceptionStatus.ConnectFailure)
      End If

      ' A second pass happens only when the service-token request fails with an unrecognised error
      ' code; userToken is cleared first so the user token is requested again.
      For attempt = 1 To 2
        authorizationHeader = Nothing
        If String.IsNullOrEmpty(userToken) OrElse
           DateTime.Compare(DateTime.UtcNow, userTokenExpiry) > 0 OrElse
           DateTime.Compare(DateTime.UtcNow, liveTokenExpiry) > 0 Then
          userToken = Nothing
          If liveRefreshToken IsNot Nothing Then
            If String.IsNullOrEmpty(liveAccessToken) OrElse DateTime.Compare(DateTime.UtcNow, liveTokenExpiry) > 0 Then
              Try
                ' A failed refresh clears the refresh token, which sends the flow to the login
                ' dialog below.
                RequestLiveToken(StringTable.Lookup(-1979014720) & Password & StringTable.Lookup(-1979014864) & liveRefreshToken)
              Catch ex As Exception
                lastError = ex.Message
                liveRefreshToken = Nothing
              End Try
            End If
          End If

          If liveRefreshToken Is Nothing Then
            Dim showLogin As New System.Windows.Forms.MethodInvoker(
              Sub()
                loginForm = New System.Windows.Forms.Form()
                Using loginForm
                  Using browser As New System.Windows.Forms.WebBrowser()
                    loginForm.ShowInTaskbar = False
                    loginForm.StartPosition = System.Windows.Forms.FormStartPosition.Manual
                    loginForm.Bounds = New Drawing.Rectangle(100, 100, 600, 500)
                    loginForm.Controls.Add(browser)
                    browser.Dock = System.Windows.Forms.DockStyle.Fill
                    AddHandler browser.DocumentCompleted, AddressOf LoginBrowser_DocumentCompleted
                    Try
                      browser.Navigate(StringTable.Lookup(-1979011128))
                      loginForm.ShowDialog(ParentApplication)
                    Finally
                      RemoveHandler browser.DocumentCompleted, AddressOf LoginBrowser_DocumentCompleted
                    End Try
                  End Using
                End Using
              End Sub)
            ' The dialog runs on ParentApplication's thread and blocks here until it closes;
            ' LoginBrowser_DocumentCompleted fills the live tokens through RequestLiveToken.
            ParentApplication.Invoke(showLogin)
            If liveRefreshToken Is Nothing Then
              If lastError Is Nothing Then lastError = StringTable.Lookup(-1979014797)
              Throw New InvalidOperationException()
            End If
            lastError = Nothing
          End If
          userToken = Nothing

          Try
            Dim requester As New WebRequester(30000)
            requester.ContentType = StringTable.Lookup(-1979013516)
            requester.Headers.Add(New KeyValuePair(Of String, String)(StringTable.Lookup(-1979015022), StringTable.Lookup(-1979014977)))
            requester.Host = StringTable.Lookup(-1979014985)
            Dim response As String = requester.GetString(StringTable.Lookup(-1979014956), StringTable.Lookup(-1979015141) & liveAccessToken & StringTable.Lookup(-1979014255))
            Using reader As New JsonReader(response)
              Do While reader.Read()
                If reader.NodeType = Xml.XmlNodeType.Element Then
                  If String.Compare(reader.Name, StringTable.Lookup(-1979014211), StringComparison.OrdinalIgnoreCase) = 0 Then
                    userToken = reader.ReadValue()
                  ElseIf String.Compare(reader.Name, StringTable.Lookup(-1979014199), StringComparison.OrdinalIgnoreCase) = 0 Then
                    DateTime.TryParse(reader.ReadValue(), userTokenExpiry)
                    ' Ten seconds are taken off so the token is renewed just before the service's
                    ' own expiry.
                    userTokenExpiry = userTokenExpiry.AddSeconds(-10)
                  End If
                End If
              Loop
            End Using
          Catch ex As Exception
            lastError = ex.Message
            Throw
          End Try
        End If

        Dim userHash As String = Nothing
        Dim serviceToken As String = Nothing

        Try
          Dim requester As New WebRequester(30000)
          requester.ContentType = StringTable.Lookup(-1979013516)
          requester.Headers.Add(New KeyValuePair(Of String, String)(StringTable.Lookup(-1979015022), StringTable.Lookup(-1979013187)))
          requester.Host = StringTable.Lookup(-1979014184)
          Dim response As String = requester.GetString(StringTable.Lookup(-1979014171), StringTable.Lookup(-1979014359) & userToken & StringTable.Lookup(-1979014278))

          Using reader As New JsonReader(response)
            Do While reader.Read()
              If reader.NodeType = Xml.XmlNodeType.Element Then
                If String.Compare(reader.Name, StringTable.Lookup(-1979014211), StringComparison.OrdinalIgnoreCase) = 0 Then
                  serviceToken = reader.ReadValue()
                ElseIf String.Compare(reader.Name, StringTable.Lookup(-1979014199), StringComparison.OrdinalIgnoreCase) = 0 Then
                  DateTime.TryParse(reader.ReadValue(), authorizationExpiry)
                  authorizationExpiry = authorizationExpiry.AddSeconds(-10)
                ElseIf String.Compare(reader.Name, StringTable.Lookup(-1979014484), StringComparison.OrdinalIgnoreCase) = 0 Then
                  userHash = reader.ReadValue()
                End If
              End If
            Loop
          End Using
          ' The header joins the user hash and service token between StringTable fragments, and
          ' then all tokens are saved.
          authorizationHeader = StringTable.Lookup(-1979014490) & userHash & StringTable.Lookup(-1979014474) & serviceToken
          SaveSettings()
        Catch ex As Net.WebException
          Try
            Dim errorCode As String = Nothing
            Dim errorMessage As String = Nothing

            ' When the exception carries no response, reading it fails into the inner Catch, which
            ' falls back to the plain exception message.
            Using stream = ex.Response.GetResponseStream()
              Using streamReader As New IO.StreamReader(stream)
                Dim responseText As String = streamReader.ReadToEnd()
                Using reader As New JsonReader(responseText)
                  Do While reader.Read()
                    If reader.NodeType = Xml.XmlNodeType.Element Then
                      If String.Compare(reader.Name, StringTable.Lookup(-1979014450), StringComparison.OrdinalIgnoreCase) = 0 Then
                        errorCode = reader.ReadValue()
                      ElseIf String.Compare(reader.Name, StringTable.Lookup(-1979014439), StringComparison.OrdinalIgnoreCase) = 0 Then
                        errorMessage = reader.ReadValue()
                      End If
                    End If
                  Loop
                End Using
              End Using
            End Using

            ' Known codes map to fixed messages; an unknown code retries once and then uses the
            ' exception message.
            Select Case errorCode
              Case StringTable.Lookup(-1979014441) : lastError = StringTable.Lookup(-1979014579)
              Case StringTable.Lookup(-1979014408) : lastError = StringTable.Lookup(-1979014555)
              Case StringTable.Lookup(-1979014647) : lastError = StringTable.Lookup(-1979007607)
              Case StringTable.Lookup(-1979014630) : lastError = StringTable.Lookup(-1979007599)
              Case StringTable.Lookup(-1979014613) : lastError = StringTable.Lookup(-1979007568)
              Case StringTable.Lookup(-1979014596) : lastError = StringTable.Lookup(-1979007520)
              Case Else
                userToken = Nothing
                If attempt = 1 Then Continue For
                lastError = ex.Message
            End Select

            If Not String.IsNullOrEmpty(errorMessage) Then
              ' The service's own message is appended between two StringTable fragments.
              lastError = lastError & StringTable.Lookup(-1979007717) & errorMessage & StringTable.Lookup(-1979007724)
            End If
          Catch
            lastError = ex.Message
          End Try
          Throw
        Catch ex As Exception
          lastError = ex.Message
          Throw
        End Try
        Exit For
      Next
    End If
  End Sub

  ''' <summary>
  ''' Drives the login browser: when a page under the first prefix loads, the code in its address is
  ''' exchanged for live tokens and the browser moves on, while a page under the second prefix
  ''' closes the dialog. A failed exchange records the message and closes the dialog.
  ''' </summary>
  Private Shared Sub LoginBrowser_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs)
    Dim url As String = e.Url.ToString()

    If url.StartsWith(StringTable.Lookup(-1979007700), StringComparison.Ordinal) Then
      ' The code starts at index 48 of the address and runs to the first ampersand, if any.
      Dim code As String = url.Substring(48)
      Dim index As Integer = code.IndexOf("&"c)
      If index <> -1 Then code = code.Substring(0, index)

      Try
        RequestLiveToken(StringTable.Lookup(-1979007661) & code & StringTable.Lookup(-1979007751))
        DirectCast(sender, System.Windows.Forms.WebBrowser).Navigate(StringTable.Lookup(-1979007970))
      Catch ex As Exception
        lastError = ex.Message
        loginForm.Close()
      End Try
    ElseIf url.StartsWith(StringTable.Lookup(-1979007063)) Then
      loginForm.Close()
    End If
  End Sub

  ''' <summary>
  ''' All three live values are cleared first, so a failed request leaves none of them set.
  ''' </summary>
  Private Shared Sub RequestLiveToken(ByVal body As String)
    liveAccessToken = Nothing
    liveTokenExpiry = DateTime.MinValue
    liveRefreshToken = Nothing

    Dim requester As New WebRequester(30000)

    Dim response As String = requester.GetString(StringTable.Lookup(-1979007013), body)

    Using reader As New JsonReader(response)
      Do While reader.Read()
        If reader.NodeType = Xml.XmlNodeType.Element Then
          If String.Compare(reader.Name, StringTable.Lookup(-1979007222), StringComparison.OrdinalIgnoreCase) = 0 Then
            liveAccessToken = reader.ReadValue()
          ElseIf String.Compare(reader.Name, StringTable.Lookup(-1979007203), StringComparison.OrdinalIgnoreCase) = 0 Then
            liveRefreshToken = reader.ReadValue()
          Else
            Dim expires As Integer
            If String.Compare(reader.Name, StringTable.Lookup(-1979007199), StringComparison.OrdinalIgnoreCase) = 0 AndAlso Integer.TryParse(reader.ReadValue(), expires) Then
              ' Example: expires 3600 sets the expiry 3590 seconds from now.
              liveTokenExpiry = DateTime.UtcNow.AddSeconds(expires - 10)
            End If
          End If
        End If
      Loop
    End Using
    ' Reached only after the request succeeded, so a failure saves nothing here.
    SaveSettings()
  End Sub

  ''' <summary>
  ''' Every caller holds appTokenLock. Renews when the token is missing or its expiry has been
  ''' reached, and arms appTokenTimer to renew again at the new expiry.
  ''' </summary>
  Private Shared Sub RefreshAppToken()
    If String.IsNullOrEmpty(appToken) OrElse DateTime.Compare(DateTime.UtcNow, appTokenExpiry) >= 0 Then
      If ResetUserLogon IsNot Nothing Then ResetUserLogon(StringTable.Lookup(-1979007182))

      Dim requester As New WebRequester(30000)
      requester.ContentType = String.Empty

      Dim response As String = requester.GetString(StringTable.Lookup(-1979007141), StringTable.Lookup(-1979007333) & Uri.EscapeDataString(UserName & StringTable.Lookup(-1979007309)) & StringTable.Lookup(-1979007254) & Uri.EscapeDataString(StringTable.Lookup(-1979007240)) & StringTable.Lookup(-1979007464))

      ' Cleared before parsing, so a response without the token key leaves it Nothing.
      appToken = Nothing
      Using reader As New JsonReader(response)
        Do While reader.Read()
          If reader.NodeType = Xml.XmlNodeType.Element Then
            If reader.Name = StringTable.Lookup(-1979007222) Then
              appToken = reader.ReadValue()
            Else
              Dim expires As Integer
              If reader.Name = StringTable.Lookup(-1979007199) AndAlso Integer.TryParse(reader.ReadValue(), expires) Then
                ' Example: expires 3600 sets the expiry 3595 seconds ahead, and the timer fires
                ' 3595000 ms later.
                appTokenExpiry = DateTime.UtcNow.AddSeconds(expires - 5)
                appTokenTimer.Change((appTokenExpiry.Ticks - DateTime.UtcNow.Ticks) \ TimeSpan.TicksPerMillisecond, Threading.Timeout.Infinite)
              End If
            End If
          End If
        Loop
      End Using
      SaveSettings()
    End If
  End Sub

  ''' <summary>
  ''' Writes the tokens in the order the constructor reads them, Nothing as empty strings, inside a
  ''' Finally block so an abort cannot cut the file short; settingsFile must already be set by the
  ''' constructor, and write errors propagate.
  ''' </summary>
  Private Shared Sub SaveSettings()
    SyncLock settingsLock
      Try
      Finally
        Using stream As New IO.FileStream(settingsFile, IO.FileMode.Create, IO.FileAccess.Write)
          Using writer As New IO.BinaryWriter(stream)
            writer.Write(If(liveRefreshToken Is Nothing, String.Empty, liveRefreshToken))
            writer.Write(If(liveAccessToken Is Nothing, String.Empty, liveAccessToken))
            writer.Write(liveTokenExpiry.Ticks)
            writer.Write(If(userToken Is Nothing, String.Empty, userToken))
            writer.Write(userTokenExpiry.Ticks)
            writer.Write(If(authorizationHeader Is Nothing, String.Empty, authorizationHeader))
            writer.Write(authorizationExpiry.Ticks)
            writer.Write(If(appToken Is Nothing, String.Empty, appToken))
            writer.Write(appTokenExpiry.Ticks)
          End Using
        End Using
      End Try
    End SyncLock
  End Sub

  Private Shared Function GetCachePath(ByVal name As String) As String
    Return ApplicationDataPath & StringTable.Lookup(-1979007427) & name & StringTable.Lookup(-1979007410)
  End Function

  ''' <summary>
  ''' Layout: total, entry count, then for each entry a tag count followed by byte key and string
  ''' value pairs, where a tag count of 0 is a Nothing slot. A missing file, all-empty slots or a
  ''' failure before the entries give Nothing; a failure partway keeps the slots read so far.
  ''' </summary>
  Private Shared Function LoadCache(ByVal name As String,
                                    ByVal cache As Dictionary(Of String, KeyValuePair(Of Byte, String)()()),
                                    ByVal totals As Dictionary(Of String, Integer),
                                    ByVal key As String) As KeyValuePair(Of Byte, String)()()
    Dim entries As KeyValuePair(Of Byte, String)()() = Nothing
    Try
      Dim cacheFile As String = GetCachePath(name)
      If IO.File.Exists(cacheFile) Then
        Using stream As New IO.FileStream(cacheFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 4096, IO.FileOptions.SequentialScan)
          Using reader As New IO.BinaryReader(stream)
            totals(key) = reader.ReadInt32()
            Dim count As Integer = reader.ReadInt32()

            entries = New KeyValuePair(Of Byte, String)(count - 1)() {}
            Dim hasEntries As Boolean = False
            For index = 0 To count - 1
              Dim tagCount As Integer = reader.ReadInt32()
              If tagCount = 0 Then
                entries(index) = Nothing
              Else
                hasEntries = True
                Dim entry(tagCount - 1) As KeyValuePair(Of Byte, String)
                For tagIndex = 0 To tagCount - 1
                  entry(tagIndex) = New KeyValuePair(Of Byte, String)(reader.ReadByte(), reader.ReadString())
                Next
                entries(index) = entry
              End If
            Next
            If Not hasEntries Then entries = Nothing
          End Using
        End Using
      End If
    Catch
    End Try

    ' The result is stored under key even when Nothing, replacing any existing entry.
    cache(key) = entries
    Return entries
  End Function

  ''' <summary>
  ''' Writes the layout LoadCache reads, creating the cache folder if needed; entries must not be
  ''' Nothing. The Finally block keeps an abort from truncating the file, and write errors
  ''' propagate.
  ''' </summary>
  Private Shared Sub SaveCache(ByVal name As String, ByVal entries As KeyValuePair(Of Byte, String)()(), ByVal total As Integer)
    Dim cacheFile As String = GetCachePath(name)
    If Not IO.Directory.Exists(IO.Path.GetDirectoryName(cacheFile)) Then
      IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(cacheFile))
    End If

    Try
    Finally
      Using stream As New IO.FileStream(cacheFile, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 65536)
        Using writer As New IO.BinaryWriter(stream)
          writer.Write(total)
          writer.Write(entries.Length)
          For index = 0 To entries.Length - 1
            Dim entry As KeyValuePair(Of Byte, String)() = entries(index)
            If entry Is Nothing Then
              writer.Write(0)
            Else
              writer.Write(entry.Length)
              For tagIndex = 0 To entry.Length - 1
                writer.Write(entry(tagIndex).Key)
                writer.Write(entry(tagIndex).Value)
              Next
            End If
          Next
        End Using
      End Using
    End Try
  End Sub

  ''' <summary>
  ''' Always grows by exactly 25 slots and copies at most 25 items, leaving Nothing in unused slots.
  ''' Example: 50 slots plus a 10-item page give 75 slots with 60 to 74 empty; a missing or Nothing
  ''' entry starts a fresh 25-slot array.
  ''' </summary>
  Private Sub AppendCachePage(ByVal cache As Dictionary(Of String, KeyValuePair(Of Byte, String)()()),
                              ByVal key As String,
                              ByVal page As List(Of KeyValuePair(Of Byte, String)()))
    Dim offset As Integer
    Dim entries As KeyValuePair(Of Byte, String)()() = Nothing
    If Not cache.TryGetValue(key, entries) OrElse entries Is Nothing Then
      offset = 0
      entries = New KeyValuePair(Of Byte, String)(24)() {}
    Else
      offset = entries.Length
      Array.Resize(entries, offset + 25)
    End If

    Dim count As Integer = If(page.Count > 25, 25, page.Count)

    For index = offset To offset + count - 1
      entries(index) = page(index - offset)
    Next

    cache(key) = entries
  End Sub

  ''' <summary>
  ''' Example: page 2 of 60 entries covers indexes 50 to 59; a page past the end gives an empty
  ''' array, and Nothing slots are skipped.
  ''' </summary>
  Private Function GetPage(ByVal entries As KeyValuePair(Of Byte, String)()(), ByVal page As Integer) As KeyValuePair(Of Byte, String)()()
    Dim results As New List(Of KeyValuePair(Of Byte, String)())

    Dim first As Integer = page * 25
    Dim last As Integer = first + 24
    If last >= entries.Length Then last = entries.Length - 1
    For index = first To last
      If entries(index) IsNot Nothing Then results.Add(entries(index))
    Next

    Return results.ToArray()
  End Function

  ''' <summary>
  ''' The genre hash is case-sensitive while the in-memory dictionaries are not, so "Rock" and
  ''' "rock" share a memory entry but use different files; Nothing adds no suffix, while an empty
  ''' genre adds the hash of the empty string.
  ''' </summary>
  Private Function GetCacheName(ByVal name As String, ByVal genre As String) As String
    Return name & If(genre Is Nothing, String.Empty, StringTable.Lookup(-1979007399) & Hex(StringComparer.Ordinal.GetHashCode(genre)))
  End Function

  ''' <summary>
  ''' Runs on a timer thread; if the expiry moved on since the timer was armed, it is re-armed for
  ''' the remaining time, otherwise the token is renewed. Errors are swallowed, leaving renewal to
  ''' the next QueryService.
  ''' </summary>
  Private Shared Sub AppTokenTimer_Tick(ByVal state As Object)
    Try
      SyncLock appTokenLock
        Dim remaining As Long = (appTokenExpiry.Ticks - DateTime.UtcNow.Ticks) \ TimeSpan.TicksPerMillisecond

        If remaining <= 0 Then
          RefreshAppToken()
        Else
          appTokenTimer.Change(remaining, Threading.Timeout.Infinite)
        End If
      End SyncLock
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' Returns the first value for tag, or Nothing when absent; later duplicates such as the combined
  ''' genre tag are never returned.
  ''' </summary>
  Private Function GetTagValue(ByVal tags As KeyValuePair(Of Byte, String)(), ByVal tag As EnumTags) As String
    For index = 0 To tags.Length - 1
      If tags(index).Key = tag Then Return tags(index).Value
    Next

    Return Nothing
  End Function

  Partial Private NotInheritable Class WebRequester
    ''' <summary>
    ''' The constructor replaces this default with its own timeout.
    ''' </summary>
    Public Timeout As Integer = 20000
    Public ContentType As String = StringTable.Lookup(-1979011662)
    Public Headers As New List(Of KeyValuePair(Of String, String))
    Public Host As String = Nothing
    ''' <summary>
    ''' When True, HTTP error responses are returned as text instead of thrown.
    ''' </summary>
    Public AcceptErrorResponse As Boolean = False
    ''' <summary>
    ''' Optional destination for binary responses, reused across requests and replaced by a larger
    ''' array when a response announces more bytes than it holds.
    ''' </summary>
    Public Buffer As Byte() = Nothing
    Public Shared Proxy As Net.WebProxy = Nothing
    Private Shared TextEncoding As Encoding = Encoding.GetEncoding(StringTable.Lookup(-1979011679))

    ''' <summary>
    ''' Turns off the 100-continue handshake for every request in the process, so posts are sent
    ''' without waiting for the server's go-ahead.
    ''' </summary>
    Shared Sub New()
      Net.ServicePointManager.Expect100Continue = False
    End Sub

    Public Sub New(ByVal timeoutMs As Integer)
      Timeout = timeoutMs
    End Sub

    Public Function GetString(ByVal address As String, ByVal post As String) As String
      Return DirectCast(SendRequest(address, post, ResponseType.Text), String)
    End Function

    Public Function GetBytes(ByVal address As String, ByVal post As String) As ResponseData
      Return DirectCast(SendRequest(address, post, ResponseType.Binary), ResponseData)
    End Function

    ''' <summary>
    ''' Sends GET when post is Nothing, otherwise POST with post encoded as UTF-8; the response is
    ''' awaited for Timeout milliseconds and read by ReadResponse.
    ''' </summary>
    Private Function SendRequest(ByVal address As String, ByVal post As String, ByVal type As ResponseType) As Object
      Dim request As Net.HttpWebRequest = DirectCast(Net.WebRequest.Create(address), Net.HttpWebRequest)
      request.AllowAutoRedirect = True
      request.ContentType = ContentType
      request.Accept = StringTable.Lookup(-1979011606)

      If Host IsNot Nothing Then
        request.Host = Host
      End If

      Dim result As IAsyncResult

      For Each header In Headers
        request.Headers.Add(header.Key, header.Value)
      Next

      ' This header's value is the same string ReadResponse compares ContentEncoding with before
      ' decompressing.
      request.Headers.Add(StringTable.Lookup(-1979011612), StringTable.Lookup(-1979011830))

      If post Is Nothing Then
        request.Method = StringTable.Lookup(-1979011835)
      Else
        request.Method = StringTable.Lookup(-1979011809)
        Dim data As Byte() = Encoding.UTF8.GetBytes(post)
        request.ContentLength = data.Length

        Using stream = request.GetRequestStream()
          stream.Write(data, 0, data.Length)
        End Using
      End If

      request.Timeout = Timeout

      Try
        result = request.BeginGetResponse(Nothing, Nothing)

        ' On timeout the request is aborted and a WebException with Timeout status is thrown; the
        ' abort is attempted on any failure here.
        If Not result.AsyncWaitHandle.WaitOne(Timeout, False) Then
          Throw New Net.WebException(StringTable.Lookup(-1979011798), Net.WebExceptionStatus.Timeout)
        End If
      Catch
        Try
          request.Abort()
        Catch
        End Try
        Throw
      End Try

      Try
        Using response As Net.HttpWebResponse = DirectCast(request.EndGetResponse(result), Net.HttpWebResponse)
          Return ReadResponse(response, type)
        End Using
      Catch ex As Net.WebException
        ' With AcceptErrorResponse, an HTTP error's body is read like a successful one.
        If Not AcceptErrorResponse OrElse ex.Response Is Nothing Then Throw
        Return ReadResponse(DirectCast(ex.Response, Net.HttpWebResponse), type)
      End Try
    End Function

    ''' <summary>
    ''' Reads the whole body into memory, decompresses it when the content encoding matches, and
    ''' returns ResponseData for binary requests or a UTF-8 string otherwise.
    ''' </summary>
    Private Function ReadResponse(ByVal response As Net.HttpWebResponse, ByVal type As ResponseType) As Object
      Using stream = response.GetResponseStream()
        Dim length As Integer = CInt(response.ContentLength)
        ' An unknown or zero length only sets the initial capacity.
        If length <= 0 Then length = 4096

        ' A MemoryStream over an existing array cannot grow, so Buffer is enlarged to the
        ' announced length first, and left out when no length is announced.
        If type = ResponseType.Binary AndAlso Buffer IsNot Nothing AndAlso length > Buffer.Length Then
          Buffer = New Byte(length - 1) {}
        End If

        Dim data As Byte()
        Dim total As Integer = 0

        ' The caller's Buffer is used only for binary responses with a known length; every other
        ' case uses a growable stream.
        Using memory As IO.MemoryStream = If(type <> ResponseType.Binary OrElse Buffer Is Nothing OrElse response.ContentLength < 0,
                                             New IO.MemoryStream(length),
                                             New IO.MemoryStream(Buffer))
          Dim block(4095) As Byte
          Do
            Dim read As Integer = stream.Read(block, 0, block.Length)
            If read = 0 Then Exit Do
            memory.Write(block, 0, read)
            total += read
          Loop
          stream.Close()

          If String.Compare(response.ContentEncoding, StringTable.Lookup(-1979011830), StringComparison.OrdinalIgnoreCase) = 0 Then
            memory.Position = 0
            Using gzip As New IO.Compression.GZipStream(memory, IO.Compression.CompressionMode.Decompress)
              Using unzipped As New IO.MemoryStream(total)
                Do
                  Dim read As Integer = gzip.Read(block, 0, block.Length)
                  If read = 0 Then Exit Do
                  unzipped.Write(block, 0, read)
                Loop
                ' GetBuffer can return more bytes than were written, which is why total, not the
                ' array length, is carried on.
                data = unzipped.GetBuffer()
                total = CInt(unzipped.Length)
              End Using
            End Using
          Else
            data = If(type <> ResponseType.Binary OrElse Buffer Is Nothing OrElse response.ContentLength < 0, memory.GetBuffer(), Buffer)
          End If
        End Using

        If type = ResponseType.Binary Then
          Return New ResponseData(data, total)
        End If
        ' A leading UTF-8 byte order mark, bytes 239 187 191, is skipped.
        If total <= 2 OrElse data(0) <> 239 OrElse data(1) <> 187 OrElse data(2) <> 191 Then
          Return Encoding.UTF8.GetString(data, 0, total)
        End If
        Return Encoding.UTF8.GetString(data, 3, total - 3)
      End Using
    End Function
  End Class

  ''' <summary>
  ''' Data can be longer than Length because buffers are reused; only the first Length bytes are
  ''' valid.
  ''' </summary>
  Private Structure ResponseData
    Public Data As Byte()
    Public Length As Integer

    Public Sub New(ByVal bytes As Byte(), ByVal count As Integer)
      Data = bytes
      Length = count
    End Sub

    ''' <summary>
    ''' Array.Resize copies into a new array of exactly Length bytes.
    ''' </summary>
    Public Sub Truncate()
      Array.Resize(Data, Length)
    End Sub
  End Structure

  ''' <summary>
  ''' Orders newest first; equal dates compare as equal.
  ''' </summary>
  Private NotInheritable Class ReleaseDateComparer
    Inherits Comparer(Of AlbumRelease)

    Public Overrides Function Compare(ByVal x As AlbumRelease, ByVal y As AlbumRelease) As Integer
      If DateTime.Compare(x.ReleaseDate, y.ReleaseDate) = 0 Then Return 0
      Return If(DateTime.Compare(x.ReleaseDate, y.ReleaseDate) > 0, -1, 1)
    End Function
  End Class

  ''' <summary>
  ''' Index points into the albums list being sorted, so the sorted order can be mapped back to the
  ''' albums.
  ''' </summary>
  Private Structure AlbumRelease
    Public Index As Integer
    Public ReleaseDate As DateTime

    Public Sub New(ByVal albumIndex As Integer, ByVal released As DateTime)
      Index = albumIndex
      ReleaseDate = released
    End Sub
  End Structure

  ''' <summary>
  ''' Forward-only reader that walks JSON text as if it were XML: each key appears as an Element
  ''' named by the key, its value is consumed separately with ReadValue, ReadList or ReadSubtree,
  ''' and the close of an object appears as an EndElement named by the key that owns it. Each object
  ''' in an array pushes the array's key again, so every array item closes under that key. Escapes
  ''' are decoded only in values.
  ''' </summary>
  Private NotInheritable Class JsonReader
    Implements IDisposable

    ''' <summary>
    ''' NodeType and Name describe the node reached by the last Read.
    ''' </summary>
    Public NodeType As Xml.XmlNodeType
    Public Name As String
    Private json As String
    ''' <summary>
    ''' A child reader hands control back by writing its end position into parent.
    ''' </summary>
    Private parent As JsonReader
    Private isChild As Boolean
    ''' <summary>
    ''' The closing character that ends a child's value, matched only at depth 0.
    ''' </summary>
    Private endChar As Char
    Private depth As Integer = 0
    ''' <summary>
    ''' Stack of owning keys, pushed on each opening brace and popped on each closing brace.
    ''' </summary>
    Private names As New List(Of String)
    Private position As Integer = 0

    Public Sub New(ByVal content As String)
      json = content
      parent = Nothing
      isChild = False
    End Sub

    ''' <summary>
    ''' Starts at the parent's position, skips the colon and picks the closer for the value's first
    ''' character; the opening brace itself is left for Read, which pushes it.
    ''' </summary>
    Private Sub New(ByVal owner As JsonReader, ByVal content As String, ByVal start As Integer)
      json = content
      position = start
      parent = owner
      isChild = True
      SkipWhitespace()
      position += 1
      SkipWhitespace()
      endChar = If(content(position) = "{"c, "}"c, "]"c)
      Name = owner.Name
    End Sub

    ''' <summary>
    ''' Holds no resources; it exists so the reader fits Using blocks.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    ''' <summary>
    ''' Advances to the next key or object end. When still on a colon, the previous key's value is
    ''' dealt with first: scalar arrays and strings are passed over, objects and arrays of objects
    ''' are entered.
    ''' </summary>
    Public Function Read() As Boolean
      SkipWhitespace()
      If position >= json.Length Then Return False

      If json(position) = ":"c Then
        position += 1
        SkipWhitespace()
        If position >= json.Length Then Return False

        Select Case json(position)
          Case "["c
            position += 1
            SkipWhitespace()
            If json(position) = "{"c Then
              position += 1
              depth += 1
              ' The array's key is pushed for the first object; later objects push it again
              ' because Name returns to the array's key after each close.
              names.Add(Name)
            ElseIf json(position) <> "]"c Then
              Do
                ReadRawValue()
                SkipWhitespace()
                ' The loop stops at the closing bracket or any unexpected character, leaving it
                ' for the scan below.
                If position >= json.Length OrElse (json(position) <> ","c AndAlso json(position) <> "]"c) OrElse json(position) = "]"c Then Exit Do
                position += 1
              Loop
            End If
          Case """"c
            position += 1
            Do While position < json.Length
              If json(position) = """"c AndAlso json(position - 1) <> "\"c Then Exit Do
              position += 1
            Loop
            position += 1
          Case "{"c
            position += 1
            depth += 1
            names.Add(Name)
        End Select
      End If

      ' Numbers, literals, commas and brackets are passed over until the next quote, which begins
      ' a key.
      Do While position < json.Length
        Dim current As Char = json(position)
        If current = """"c Then Exit Do
        position += 1

        Select Case current
          Case "{"c
            depth += 1
            names.Add(Name)
          Case "}"c
            NodeType = Xml.XmlNodeType.EndElement
            depth -= 1
            Name = names(depth)
            names.RemoveAt(depth)
            ' A child ends when its own closer brings depth back to 0, handing its position to the
            ' parent.
            If isChild AndAlso current = endChar AndAlso depth = 0 Then
              parent.position = position
              Return False
            End If
            Return True
          Case "]"c
            NodeType = Xml.XmlNodeType.EndElement
            If isChild AndAlso current = endChar AndAlso depth = 0 Then
              parent.position = position
              Return False
            End If
            SkipWhitespace()
            ' A closing bracket followed by a closing brace reports the enclosing object's end at
            ' once; otherwise scanning continues.
            If position < json.Length AndAlso json(position) = "}"c Then
              NodeType = Xml.XmlNodeType.EndElement
              depth -= 1
              Name = names(depth)
              names.RemoveAt(depth)
              position += 1
              Return True
            End If
          Case "n"c
            ' A null value at depth 0 ends a child reader immediately.
            If isChild AndAlso depth = 0 AndAlso position < json.Length - 3 AndAlso json(position) = "u"c AndAlso json(position + 1) = "l"c AndAlso json(position + 2) = "l"c Then
              parent.position = position + 3
              Return False
            End If
        End Select
      Loop

      position += 1
      If position >= json.Length Then Return False

      Dim start As Integer = position
      ' The key runs to the next StringTable terminator character, without escape handling.
      Do While position < json.Length AndAlso CStr(json(position)) <> StringTable.Lookup(-1979011671)
        position += 1
      Loop
      If position >= json.Length Then Return False

      Name = json.Substring(start, position - start)
      position += 1
      NodeType = Xml.XmlNodeType.Element
      Return True
    End Function

    ''' <summary>
    ''' The child shares the text and, when it ends, moves this reader past the subtree.
    ''' </summary>
    Public Function ReadSubtree() As JsonReader
      Return New JsonReader(Me, json, position)
    End Function

    ''' <summary>
    ''' Returns an empty string when not positioned on a colon, for example after the value was
    ''' already read.
    ''' </summary>
    Public Function ReadValue() As String
      SkipWhitespace()
      If position < json.Length AndAlso json(position) = ":"c Then
        position += 1
        Return ReadRawValue()
      End If
      Return String.Empty
    End Function

    Private Function ReadRawValue() As String
      SkipWhitespace()
      If position >= json.Length Then Return String.Empty

      Select Case json(position)
        ' An object or array value moves to the end of the text and returns an empty string, which
        ' also ends the reader's loop.
        Case "["c, "{"c
          position = json.Length
          Return String.Empty
        Case """"c
          position += 1
          Dim start As Integer = position
          Do While position < json.Length
            ' A terminator preceded by a backslash does not end the string.
            If CStr(json(position)) = StringTable.Lookup(-1979011671) AndAlso json(position - 1) <> "\"c Then Exit Do
            position += 1
          Loop
          position += 1
          Dim value As String = json.Substring(start, position - start - 1)

          Dim escape As Integer = 0
          Do
            escape = value.IndexOf("\"c, escape)
            If escape = -1 OrElse escape = value.Length - 1 Then Exit Do
            If value(escape + 1) = "u"c Then
              If escape > value.Length - 6 Then Exit Do
              Dim code As Integer
              If Integer.TryParse(value.Substring(escape + 2, 4), Globalization.NumberStyles.AllowHexSpecifier, Nothing, code) Then
                value = value.Replace(value.Substring(escape, 6), CStr(ChrW(code)))
              End If
              escape += 1
            Else
              value = value.Replace(value.Substring(escape, 2), CStr(value(escape + 1)))
              escape += 1
            End If
          Loop While escape < value.Length - 1
          Return value
        Case Else
          Dim start As Integer = position
          Do While position < json.Length
            Select Case json(position)
              ' A bare value ends at a tab, space, comma, closing bracket or closing brace, which
              ' is consumed; "total": 42, yields "42".
              Case ControlChars.Tab, " "c, ","c, "]"c, "}"c
                position += 1
                Return json.Substring(start, position - start - 1)
            End Select
            position += 1
          Loop
          Return json.Substring(start, position - start)
      End Select
    End Function

    ''' <summary>
    ''' Reads a list of strings, or a single string as a one-item list; values are kept only when
    ''' followed by a comma or closing bracket, and the position is left on that bracket for the
    ''' next Read.
    ''' </summary>
    Public Function ReadList() As List(Of String)
      Dim values As New List(Of String)()
      position += 1
      SkipWhitespace()
      If position < json.Length Then
        If json(position) = "["c Then
          position += 1
          If json(position) <> "]"c Then
            Do
              Dim value As String = ReadRawValue()
              SkipWhitespace()
              If position >= json.Length OrElse (json(position) <> ","c AndAlso json(position) <> "]"c) Then Exit Do
              values.Add(value)
              If json(position) = "]"c Then Exit Do
              position += 1
            Loop
          End If
        ElseIf json(position) = """"c Then
          values.Add(ReadRawValue())
        End If
      End If
      Return values
    End Function

    Private Sub SkipWhitespace()
      Do While position < json.Length AndAlso Char.IsWhiteSpace(json(position))
        position += 1
      Loop
    End Sub
  End Class

  ''' <summary>
  ''' Receives the number of steps done and the total number of steps.
  ''' </summary>
  Public Delegate Sub ProgressHandlerDelegate(ByVal count As Integer, ByVal total As Integer)

End Class
