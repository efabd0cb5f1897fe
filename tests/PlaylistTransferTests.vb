''' <summary>
''' One test for each thing the plug-in does, through the example host and the real plug-in.
''' </summary>
Public Class PlaylistTransferTests
    ''' <summary>
    ''' Renders the tree with each node's check as + or -, nested as Describe nests it, so one
    ''' string asserts the checks at every level at once.
    ''' </summary>
    Private Shared Function Checks(ByVal host As HostForm) As String
        Return Describe(host.Plugin.trvPlaylists.Nodes, Function(n) n.Text & If(n.Checked, "+", "-"))
    End Function

    <Fact>
    Public Sub LoadShowsTheiPodsPlaylistsNestedAsOnTheiPod()
        Dim messages As New List(Of String)
        Using host As HostForm = ShowHost(SampleiPod(), messages)
            ' The master playlist (byte 20 set) does not appear. Nesting follows the parent ids
            ' 200 and 202. The image index is 1 for the folders Rock and Sub and 0 for the
            ' playlists.
            Assert.Equal("Rock 1 (Classics 0, Sub 1 (Deep 0)), Mix 0", Describe(host.Plugin.trvPlaylists.Nodes, Function(n) n.Text & " " & n.ImageIndex))
            ' Loading raises one MessageStart and one MessageStop with no update between. ShowHost
            ' records the start as title, a space, then the message.
            Assert.Equal({"start Reading the iPod's iTunesDB. Getting the iPod's playlists.", "stop"}, messages)
        End Using
        ' A random temp path that was never created holds no iTunesDB, so the tree stays empty.
        Using host As HostForm = ShowHost(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
            Assert.Empty(host.Plugin.trvPlaylists.Nodes)
        End Using
    End Sub

    <Fact>
    Public Sub ChangediPodIsReadAgain()
        Using host As HostForm = ShowHost(SampleiPod())
            ' The new folder holds only the playlist Other. Seeing just Other after the click
            ' shows that the old nodes are cleared rather than added to.
            host.iPodFolder.Text = iPod({}, {Playlist(1, 0, "Other", False, False)})
            host.ChangeiPod.PerformClick()
            Assert.Equal("Other", Describe(host.Plugin.trvPlaylists.Nodes, Function(n) n.Text))
        End Using
    End Sub

    <Fact>
    Public Sub SelectAllAndUnselectAllReachEveryDepth()
        Using host As HostForm = ShowHost(SampleiPod())
            ' Select all and unselect all must reach Deep, which sits two levels below Rock.
            host.Plugin.btnSelectAll.PerformClick()
            Assert.Equal("Rock+ (Classics+, Sub+ (Deep+)), Mix+", Checks(host))
            host.Plugin.btnUnselectAll.PerformClick()
            Assert.Equal("Rock- (Classics-, Sub- (Deep-)), Mix-", Checks(host))
        End Using
    End Sub

    <Fact>
    Public Sub FoldersPassTheirCheckDownAndAncestorsFollowTheirChildren()
        Using host As HostForm = ShowHost(SampleiPod())
            Dim rock As TreeNode = host.Plugin.trvPlaylists.Nodes(0)
            ' Checking Classics also checks its ancestor Rock, but not its sibling Sub.
            rock.Nodes(0).Checked = True
            Assert.Equal("Rock+ (Classics+, Sub- (Deep-)), Mix-", Checks(host))
            ' Checking the folder Sub passes the check down to Deep.
            rock.Nodes(1).Checked = True
            Assert.Equal("Rock+ (Classics+, Sub+ (Deep+)), Mix-", Checks(host))
            ' Unchecking Deep, the only child of Sub, unchecks Sub. Rock stays checked because
            ' Classics still is.
            rock.Nodes(1).Nodes(0).Checked = False
            Assert.Equal("Rock+ (Classics+, Sub- (Deep-)), Mix-", Checks(host))
            ' With no checked child left, Rock is unchecked too.
            rock.Nodes(0).Checked = False
            Assert.Equal("Rock- (Classics-, Sub- (Deep-)), Mix-", Checks(host))
        End Using
    End Sub

    ''' <summary>
    ''' The library's playlists as "name in parent: track ids".
    ''' </summary>
    Private Shared Function Playlists(ByVal libraryFile As String) As String()
        Dim library As XElement = XElement.Load(libraryFile)
        ' A playlist with no parent attribute, or whose parent id matches no playlist, gets an
        ' empty parent name through ?. as in "Elsewhere in : ". A playlist without items ends in
        ' ": ".
        Return library.<playlist>.Select(Function(p) p.@name & " in " & library.<playlist>.FirstOrDefault(Function(f) f.@id = p.@parent)?.@name & ": " &
                                             String.Join(", ", p.<item>.Select(Function(i) i.@track))).ToArray
    End Function

    <Fact>
    Public Sub TransferCreatesTheCheckedPlaylistsInTheirFoldersWithTheMatchingTracks()
        ' The library already holds a smart Mix and a Classics inside the folder Elsewhere. That
        ' Classics must not be reused for Rock's, and the tracks include near misses on title,
        ' album and artist.
        Dim libraryFile As String = Library(
            <library>
                <track id="1" name="Song A (Live)" album="Album" artist="Artist"/>
                <track id="2" name="Song A" album="Other" artist="Artist"/>
                <track id="3" name="Song A" album="Album" artist="Artist"/>
                <track id="4" name="Song B" album="Album" artist="Someone"/>
                <track id="5" name="Song B" album="Album" artist="Artist"/>
                <track id="6" name="Deep Song" album="Album 2" artist="Other"/>
                <playlist id="7" name="Mix" smart="true"><item track="4"/></playlist>
                <playlist id="8" name="Elsewhere" folder="true"/>
                <playlist id="9" name="Classics" parent="8"/>
            </library>)
        Dim messages As New List(Of String)
        Using host As HostForm = ShowHost(SampleiPod(), messages)
            host.Plugin.btnSelectAll.PerformClick()
            ' Drops the load messages so that only the transfer's messages are compared.
            messages.Clear()
            CloseMessageBoxes(AddressOf host.CustomButton1.PerformClick, messages)
            ' Rock, Sub and their playlists are appended after the existing elements. Song A
            ' matches 3, not 1 (Live) or 2 (other album). Song B matches 5, not 4 (other artist).
            ' The iPod's missing track 99 adds nothing. The smart Mix keeps its track 4 and gets
            ' no twin.
            Assert.Equal({"Mix in : 4", "Elsewhere in : ", "Classics in Elsewhere: ", "Rock in : ", "Classics in Rock: 3, 5", "Sub in Rock: ", "Deep in Sub: 6"}, Playlists(libraryFile))
            ' The empty message leaves a trailing space after the title. Each update is the
            ' playlist name, a newline and the song title, one per matched track.
            Assert.Equal({"start Transferring the playlists to iTunes. ", "Classics" & Environment.NewLine & "Song A", "Classics" & Environment.NewLine & "Song B",
                          "Deep" & Environment.NewLine & "Deep Song", "stop"}, messages)
            ' A second run finds the same playlists and replaces their tracks.
            Dim firstRun As String = File.ReadAllText(libraryFile)
            ' The second run must leave the library file exactly as the first run wrote it: no new
            ' ids and no duplicate items.
            CloseMessageBoxes(AddressOf host.CustomButton1.PerformClick, messages)
            Assert.Equal(firstRun, File.ReadAllText(libraryFile))
            ' Without iTunes the transfer says so.
            Environment.SetEnvironmentVariable("ITUNES_LIBRARY", Nothing)
            messages.Clear()
            CloseMessageBoxes(AddressOf host.CustomButton1.PerformClick, messages)
            Assert.Equal({"start Transferring the playlists to iTunes. ", "box iTunes could not be started. Check that iTunes is installed.", "stop"}, messages)
        End Using
    End Sub

    <Fact>
    Public Sub TransferWithNothingCheckedSaysSoAndLeavesTheLibrary()
        Dim libraryFile As String = Library(<library><track id="1" name="Song A" album="Album" artist="Artist"/></library>)
        Dim before As String = File.ReadAllText(libraryFile)
        Dim messages As New List(Of String)
        ' ShowHost gets no list here, so start and stop go to its own throwaway list, and messages
        ' collects only the boxes.
        Using host As HostForm = ShowHost(SampleiPod())
            CloseMessageBoxes(AddressOf host.CustomButton1.PerformClick, messages)
        End Using
        Assert.Equal({"box No playlists are selected. Check the playlists to transfer first."}, messages)
        Assert.Equal(before, File.ReadAllText(libraryFile))
    End Sub

    <Fact>
    Public Sub UnreadableiTunesDBIsLoggedAndLeavesTheTreeEmpty()
        ' Bytes that do not start with mhbd make the iTunesDB constructor throw
        ' InvalidDataException.
        Dim folder As String = iPodWith(Encoding.ASCII.GetBytes("not a database"))
        Dim messages As New List(Of String)
        Using host As HostForm = ShowHost(folder, messages)
            Assert.Empty(host.Plugin.trvPlaylists.Nodes)
        End Using
        ' The exception's message is shown in a box between start and stop. WriteLog's ERROR line,
        ' with the reading location, must be the last line of the shared log.
        Assert.Equal({"start Reading the iPod's iTunesDB. Getting the iPod's playlists.", "box Not an iTunesDB file: " & folder, "stop"}, messages)
        Assert.EndsWith("ERROR PlaylistPlugin.Playlist.GetiPodPlaylists: Not an iTunesDB file: " & folder, File.ReadAllLines(Path.Combine(Path.GetTempPath(), "PluginLibrary.log")).Last)
    End Sub
End Class
