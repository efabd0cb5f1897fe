' Shows the iPod's playlists in a checkable tree and copies the checked ones, with their songs,
' into the iTunes library through the iTunes COM API. Loading the form or an iPod change runs
' GetiPodPlaylists, which reads the playlist table and builds the tree from parent ids; each node
' keeps its DataRow in Tag, and the rest of the code reads that Tag. The AfterCheck handler keeps
' folder contents and ancestors in step with each check. The plugin's custom button starts
' ExportPlaylists, which walks a copy of the tree. For each checked node it finds or creates the
' matching iTunes folder or playlist under the same parent, empties it and refills it with library
' tracks matched by title, album and artist. OnMessageStart and OnMessageStop bracket both long
' operations so the host can show progress.
Imports Galsato.Mark.Springfield.Libraries.PluginLibrary
Imports iTunesLib


Partial Public Class PlaylistTransfer

    ''' <summary>
    ''' Supplies every user-facing string and progress message from the plugin's AppText resources
    ''' in this assembly.
    ''' </summary>
    Dim textRes As New System.Resources.ResourceManager("Galsato.Mark.Springfield.Plugins.PlaylistTransferPlugin.AppText", System.Reflection.Assembly.GetExecutingAssembly())

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' The tree is filled each time the form loads, so it reflects whichever iPod is mounted then.
    ''' </summary>
    Private Sub PlaylistTransfer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        GetiPodPlaylists()
    End Sub

    Private Sub btnSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectAll.Click
        ' Top-level nodes are set here because CheckAllChildNodes only touches descendants; each
        ' assignment also raises AfterCheck.
        For Each aNode As TreeNode In trvPlaylists.Nodes
            aNode.Checked = True
            CheckAllChildNodes(aNode, True)
        Next
    End Sub
    Private Sub btnUnselectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUnselectAll.Click
        For Each aNode As TreeNode In trvPlaylists.Nodes
            aNode.Checked = False
            CheckAllChildNodes(aNode, False)
        Next
    End Sub
    ''' <summary>
    ''' Recursively gives every descendant of aNode the same checked state, depth first; aNode
    ''' itself is left as it is.
    ''' </summary>
    Private Sub CheckAllChildNodes(ByVal aNode As TreeNode, ByVal Checked As Boolean)
        For Each childNode As TreeNode In aNode.Nodes
            childNode.Checked = Checked
            If childNode.Nodes.Count > 0 Then
                CheckAllChildNodes(childNode, Checked)
            End If
        Next childNode
    End Sub

    ''' <summary>
    ''' Only top-level nodes need testing, because the AfterCheck handler checks every ancestor of a
    ''' checked node, so any checked playlist leaves its top-level node checked.
    ''' </summary>
    Public Overrides Sub CustomButton1Clicked()
        Dim ChecksPresent As Boolean = False
        For Each aNode As TreeNode In trvPlaylists.Nodes
            If aNode.Checked Then
                ChecksPresent = True
                Exit For
            End If
        Next aNode
        If ChecksPresent Then
            ExportPlaylists()
        Else
            MessageBox.Show(textRes.GetString("MSG_NO_PLAYLISTS_SELECTED"), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub
    Private Sub GetiPodPlaylists()
        'assume iPod is mounted as per plugin rules

        trvPlaylists.Nodes.Clear()
        ' Nothing is read when no iPod is mounted, so the tree stays empty after the Clear above.
        If iPodMounted Then
            OnMessageStart(textRes.GetString("MSG_READING_ITUNESDB"), textRes.GetString("MSG_GETTING_PLAYLISTS"), False)
            Try
                Dim itdb As New iTunesDB(iPod)
                Dim iPodPlaylists As DataTable = itdb.GetPlaylistTable
                'remove podcasts and other such hidden values from results.
                For Each row As DataRow In iPodPlaylists.Rows
                    ' A type of -1 marks a hidden entry such as the podcast list, which must not
                    ' appear as a transferable playlist.
                    If Convert.ToInt32(row("type")) = -1 Then
                        row.Delete()
                        Exit For
                    End If
                Next


                'we will create a treenode of the playlists based upon parent ids
                'we need a root so we will fake it
                Dim RootNode As New TreeNode("root")
                ' The fake root row is created from the table's schema but never added to it, so
                ' the scan in AddChildPlaylistsForTreeNode can never match the root itself.
                ' Top-level playlists are those whose parentplaylistid is 0, the root's
                ' playlistid. MaxValue gives the root a parent id that no playlist should have.
                Dim aRow As DataRow = iPodPlaylists.NewRow
                aRow("playlistid") = 0
                aRow("parentplaylistid") = Int64.MaxValue
                RootNode.Tag = aRow

                'this will recurse down to get all the children
                AddChildPlaylistsForTreeNode(RootNode, iPodPlaylists)

                'the root node will contain only the playlists, so add its children to the treeview
                For Each aNode As TreeNode In RootNode.Nodes
                    ' The children are moved from the fake root to the TreeView, so the root
                    ' itself never appears.
                    trvPlaylists.Nodes.Add(aNode)
                Next aNode

            Catch ex As Exception
                ' Failures are logged and the tree is left with whatever was added, and the
                ' Finally block still stops the progress message.
                LogFile.WriteLog("PlaylistPlugin.Playlist.GetiPodPlaylists", ex.Message, True, True)
            Finally
                OnMessageStop()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Scans the whole table once per node, adding as a child each row whose parentplaylistid
    ''' equals this node's playlistid and recursing into it. For example, a folder with playlistid 5
    ''' collects every row with parentplaylistid 5. The cost grows with nodes times rows.
    ''' </summary>
    Private Sub AddChildPlaylistsForTreeNode(ByVal aTreeNode As TreeNode, ByRef PlaylistTable As DataTable)
        'go through each playlist and find children, add to this TreeNode
        Dim pRow As DataRow = DirectCast(aTreeNode.Tag, DataRow)
        For Each aRow As DataRow In PlaylistTable.Rows
            ' Both sides are Objects, so the comparison is resolved at run time.
            If aRow("parentplaylistid") = pRow("playlistid") Then
                'The playlist is a child, so add it
                Dim aNode As New TreeNode(CStr(aRow("name")))
                aNode.Tag = aRow
                'find this nodes children
                If aRow("parentplaylistid") <> aRow("playlistid") Then
                    AddChildPlaylistsForTreeNode(aNode, PlaylistTable)
                End If
                ' Image 0 marks a playlist and image 1 a folder in the tree's image list.
                If CBool(aRow("isfolder")) Then
                    aNode.ImageIndex = 1
                    aNode.SelectedImageIndex = 1
                Else
                    aNode.ImageIndex = 0
                    aNode.SelectedImageIndex = 0
                End If
                'add this node to the collection of parent's nodes
                aTreeNode.Nodes.Add(aNode)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Builds a table with the song table's columns that holds the songs of the playlist whose
    ''' index is PlaylistIndex. It follows the playlist-song cross-reference rows in their stored
    ''' order and looks up each songindex in the song table. It returns Nothing if reading the iPod
    ''' fails.
    ''' </summary>
    Private Function GetPlaylistSongs(ByVal PlaylistIndex As Integer) As DataTable
        Try
            Dim itdb As New iTunesDB(iPod)
            Dim iPodSongs As DataTable = itdb.GetSongDataTable
            ' Clone copies only the schema, so the result starts empty but can take rows copied
            ' from iPodSongs.
            Dim PlaylistSongs As DataTable = iPodSongs.Clone
            Dim CrossReferenceTable As DataTable = itdb.GetPlaylistSongTable
            Dim MatchingMapRows() As DataRow
            ' For PlaylistIndex 7 the filter is "playlistindex = 7", which picks every song
            ' reference held by that playlist.
            MatchingMapRows = CrossReferenceTable.Select("playlistindex = " & PlaylistIndex.ToString)
            For Each aRow As DataRow In MatchingMapRows
                Dim MatchSongRows() As DataRow
                MatchSongRows = iPodSongs.Select("index = " & aRow("songindex").ToString)
                If MatchSongRows.Length > 0 Then 'its possible the DB has broken reference, so bypas those
                    Dim SongRow As DataRow = MatchSongRows(0)
                    ' The values are copied with ItemArray because a DataRow cannot belong to two
                    ' tables.
                    PlaylistSongs.Rows.Add(SongRow.ItemArray)
                End If
            Next aRow
            Return PlaylistSongs
        Catch ex As Exception
            LogFile.WriteLog("ExportPlaylist.GetPlayllistSongs", ex.Message, True, True)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The tree is reloaded only while the control sits on a form; otherwise there is nothing on
    ''' screen to refresh.
    ''' </summary>
    Public Overrides Sub iPodChanged()
        If FindForm() IsNot Nothing Then
            GetiPodPlaylists()
        End If
    End Sub
    ''' <summary>
    ''' Works through the children of ParentTreeNode, handling each checked one and then its own
    ''' children. ParentiTunesPlaylist is the iTunes folder that matches ParentTreeNode, or Nothing
    ''' for the library's top level. Each checked node is found or created in iTunes under that
    ''' parent, and the result is passed down as the parent for the next level.
    ''' </summary>
    Private Sub CreateiTunesPlaylistsForChildrenOf(ByVal ParentTreeNode As TreeNode, _
                                                                    ByVal ParentiTunesPlaylist As IITUserPlaylist)
        'we are going to recurve down this assuming every parent exists until a folder
        Try
            ' Creating the iTunes application object connects to iTunes through COM. If iTunes is
            ' not registered this throws, and the message is recognised in ExportPlaylists.
            Dim itunesApp As New iTunesAppClass
            Dim xLibIITPlaylist As IITLibraryPlaylist = itunesApp.LibraryPlaylist
            Dim xLibSource As IITSource = itunesApp.LibrarySource
            LogFile.WriteDebugLog("done with dims")
            For Each aNode As TreeNode In ParentTreeNode.Nodes
                LogFile.WriteDebugLog("start of For loop")
                Dim nRow As DataRow = DirectCast(aNode.Tag, DataRow)
                LogFile.WriteDebugLog("just before If thisnode.checked")
                If aNode.Checked Then
                    LogFile.WriteDebugLog("after If thisnode.checked")
                    'find a playlist with this parent if one exists.
                    Dim matchingPlaylistFound As Boolean = False
                    Dim iTunesPlaylistFound As IITUserPlaylist = Nothing
                    Dim allitunesPlaylists As IITPlaylistCollection = xLibSource.Playlists


                    LogFile.WriteDebugLog("just before for each allitunesplaylists")
                    For Each itunesPlaylist As IITPlaylist In allitunesPlaylists
                        LogFile.WriteDebugLog("just before if testing playlist name and kind")
                        ' A candidate must be a user playlist with the same name; the parent tests
                        ' below then decide whether it sits in the right place.
                        If itunesPlaylist.Name = nRow("name") AndAlso (itunesPlaylist.Kind = ITPlaylistKind.ITPlaylistKindUser) Then
                            LogFile.WriteDebugLog("after if testing playlist name and kind")
                            LogFile.WriteDebugLog("before if testing if playlist is nothing")
                            ' At the top level, only a playlist without a parent counts as a
                            ' match, so a same-named playlist inside a folder is not reused.
                            If ParentiTunesPlaylist Is Nothing AndAlso itunesPlaylist.Parent Is Nothing Then
                                'IF we match the nothing parent playlist, so this playlist is found
                                matchingPlaylistFound = True
                                LogFile.WriteDebugLog("playlist found")
                                iTunesPlaylistFound = CType(itunesPlaylist, IITUserPlaylist)
                            ElseIf ParentiTunesPlaylist IsNot Nothing AndAlso itunesPlaylist.Parent IsNot Nothing Then
                                LogFile.WriteDebugLog("playlist not found")
                                ' Nested playlists match only if their iTunes parent is the folder
                                ' passed in, compared by playlistID.
                                If itunesPlaylist.Parent.playlistID = ParentiTunesPlaylist.playlistID Then
                                    matchingPlaylistFound = True
                                    LogFile.WriteDebugLog("parent found")
                                    iTunesPlaylistFound = CType(itunesPlaylist, IITUserPlaylist)
                                End If
                            End If
                        End If
                        LogFile.WriteDebugLog("end if testing playlist name and kind")
                        If matchingPlaylistFound Then
                            Exit For
                        End If
                    Next
                    LogFile.WriteDebugLog("after next")
                    ' When nothing matches, a folder or playlist of the iPod name is created, at
                    ' the library root or inside the parent folder to keep the iPod hierarchy.
                    If Not matchingPlaylistFound Then
                        'then we did not find a matching playlist, so we will create it here
                        LogFile.WriteDebugLog("playlist not found - handle creating itunes folder or parent playlist")
                        If CBool(nRow("isfolder")) Then
                            If ParentiTunesPlaylist Is Nothing Then
                                'no parent so we add to root
                                iTunesPlaylistFound = CType(itunesApp.CreateFolder(CStr(nRow("name"))), IITUserPlaylist)
                            Else
                                'we must add to the right parent
                                iTunesPlaylistFound = CType(ParentiTunesPlaylist.CreateFolder(CStr(nRow("name"))), IITUserPlaylist)
                            End If
                        Else 'is playlist
                            If ParentiTunesPlaylist Is Nothing Then
                                'no parent so we add to root
                                iTunesPlaylistFound = CType(itunesApp.CreatePlaylist(CStr(nRow("name"))), IITUserPlaylist)
                            Else
                                'we must add to the right parent
                                iTunesPlaylistFound = CType(ParentiTunesPlaylist.CreatePlaylist(CStr(nRow("name"))), IITUserPlaylist)
                            End If
                        End If
                    End If
                    LogFile.WriteDebugLog("after creating playlist in itunes")

                    ' Smart playlists fill themselves from their rules, so tracks are neither
                    ' removed from them nor added.
                    If Not iTunesPlaylistFound.Smart Then
                        'is of type playlist, so we will add the songs to it

                        While iTunesPlaylistFound.Tracks.Count > 0
                            ' iTunes track collections are indexed from 1. Deleting the first
                            ' track until the count is zero empties the playlist, so a repeated
                            ' transfer does not add songs twice.
                            iTunesPlaylistFound.Tracks.Item(1).Delete()
                        End While

                        LogFile.WriteDebugLog("not a smart playlist")
                        Dim playlistName As String = CType(nRow("name"), String)
                        LogFile.WriteDebugLog("playlist name = " & playlistName)
                        Dim playlistIndex As Integer = CType(nRow("index"), Integer)
                        LogFile.WriteDebugLog("playlist index = " & playlistIndex.ToString)
                        Dim playlistSongs As DataTable = GetPlaylistSongs(playlistIndex)
                        LogFile.WriteDebugLog("got playlist songs")

                        ' GetPlaylistSongs returns Nothing when the iPod can't be read; it has logged that.
                        If playlistSongs IsNot Nothing Then
                            ' Songs are handled in the order returned by GetPlaylistSongs, which
                            ' follows the order of the cross-reference rows.
                            For Each prow As DataRow In playlistSongs.Rows
                                LogFile.WriteDebugLog("Inside For for next playlist song")
                                Dim TrackName As String = prow.Item("title").ToString
                                LogFile.WriteDebugLog("track name = " & TrackName)
                                Dim AlbumName As String = prow.Item("album").ToString
                                LogFile.WriteDebugLog("album name = " & AlbumName)
                                Dim ArtistName As String = prow.Item("artist").ToString
                                LogFile.WriteDebugLog("artist name = " & ArtistName)

                                'send the message to everyone, a message that the progress bar on the main plugin window can update to
                                OnMessageUpdate(playlistName & Environment.NewLine & TrackName)

                                'we have to find the track in the playlist with the given name
                                Dim foundTracks As IITTrackCollection = iTunesPlaylistFound.Search(TrackName, ITPlaylistSearchField.ITPlaylistSearchFieldSongNames)
                                foundTracks = xLibIITPlaylist.Search(TrackName, ITPlaylistSearchField.ITPlaylistSearchFieldSongNames)
                                LogFile.WriteDebugLog("just set foundtracks 2")
                                If foundTracks IsNot Nothing Then
                                    LogFile.WriteDebugLog("foundtracks not nothing 2")
                                    Dim TrackFound As Boolean = False
                                    For Each itrack As IITTrack In foundTracks
                                        ' A library track is used only if title, album and artist
                                        ' all equal the iPod values exactly, so tracks that merely
                                        ' share a title are passed over.
                                        If itrack.Name = TrackName AndAlso itrack.Album = AlbumName AndAlso itrack.Artist = ArtistName Then
                                            LogFile.WriteDebugLog("track matches so we will now add it to the playlist")
                                            'We found the track in the playlist
                                            Try
                                                LogFile.WriteDebugLog("about to call foundiTunesPlaylist.addtrack with iTrack")
                                                iTunesPlaylistFound.AddTrack(itrack)
                                                LogFile.WriteDebugLog("after call to founditunesplaylist.addtrack with iTrack")
                                                TrackFound = True
                                            Catch ex As Exception
                                                LogFile.WriteDebugLog("error trying to add itrack to playlist: " & ex.Message)
                                                Try

                                                    LogFile.WriteDebugLog("about to dim o")
                                                    Dim o As Object = itrack
                                                    LogFile.WriteDebugLog("about to call foundiTunesPlaylist.addtrack with o")
                                                    ' If the typed call throws, the same track is passed
                                                    ' again as a plain Object, and a second failure is
                                                    ' only logged.
                                                    iTunesPlaylistFound.AddTrack(o)
                                                    LogFile.WriteDebugLog("after call to founditunesplaylist.addtrack with o")
                                                    TrackFound = True
                                                Catch ex2 As Exception
                                                    LogFile.WriteDebugLog("error in about to dim o try: " & ex2.Message)
                                                End Try

                                            End Try
                                            ' Once one matching track has been added, the search
                                            ' stops, so each iPod song is added at most once.
                                            If TrackFound Then Exit For
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    End If
                    LogFile.WriteDebugLog("after If checking if smart playlist")
                    ' Children are handled after their parent has been found or created, because
                    ' that playlist becomes their parent in iTunes.
                    If aNode.Nodes.Count > 0 Then
                        LogFile.WriteDebugLog("recusively call for children")
                        Me.CreateiTunesPlaylistsForChildrenOf(aNode, iTunesPlaylistFound)
                    End If
                End If
            Next
            LogFile.WriteDebugLog("done with main loop in createitunesplaylistforchildrenof")
        Catch ex As Exception
            ' Logged here without a box; ExportPlaylists shows the error, or the no-iTunes message.
            LogFile.WriteLog("PlaylistPlugin.CreateiTunesPlaylistForChildrenOf", ex.Message, True, False)
            ' The exception is thrown on so that each level of the recursion stops and
            ' ExportPlaylists decides what the user sees.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Runs the whole transfer with a progress message, starting from a fresh root that stands for
    ''' the iTunes library top level.
    ''' </summary>
    Private Sub ExportPlaylists()
        OnMessageStart(textRes.GetString("MSG_TRANSFERRING_PLAYLISTS"), "", False)
        Try
            LogFile.WriteDebugLog("start of exportplaylists")
            Dim RootNode As New TreeNode
            'we will create a treenode of the playlists based upon parent ids
            If True Then

                For Each aNode As TreeNode In trvPlaylists.Nodes
                    LogFile.WriteDebugLog("adding node to tree")
                    ' Clone copies each node with its children, Tag and checked state. The
                    ' original nodes stay in the visible tree, since a TreeNode can belong to only
                    ' one collection at a time.
                    RootNode.Nodes.Add(aNode.Clone())
                Next
                LogFile.WriteDebugLog("done adding nodes to tree")

                CreateiTunesPlaylistsForChildrenOf(RootNode, Nothing)
                LogFile.WriteDebugLog("after calling intial createitunesplaylistforchildrenof")
            End If
        Catch ex As Exception
            ' A COM class that is not registered usually means iTunes is not installed, so the
            ' user sees the dedicated message instead of the raw error.
            If ex.Message.IndexOf("not valid or not registered") > -1 Then
                MessageBox.Show(textRes.GetString("MSG_NO_ITUNES"))
            Else
                LogFile.WriteLog("PlaylistPlugin.Playlist.ExportPlaylists", ex.Message, True, True)
            End If
        Finally
            OnMessageStop()
        End Try
    End Sub

    ''' <summary>
    ''' Set while AfterCheck is changing other nodes. Those changes raise AfterCheck again, and this
    ''' flag makes those nested calls do nothing.
    ''' </summary>
    Private IsUpdating As Boolean
    Private Sub trvPlaylists_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles trvPlaylists.AfterCheck
        If Not IsUpdating Then
            IsUpdating = True
            'we need to check the node's children and check/uncheck them as well
            If CBool(DirectCast(e.Node.Tag, DataRow)("isfolder")) Then
                SetTransferStateOfAllChildrenNodes(e.Node)
            End If

            'if any siblings are checked, then check parents, else uncheck them
            Dim currnode As TreeNode = e.Node.Parent
            ' Walks up through every ancestor. Each is checked when at least one of its direct
            ' children is checked and unchecked otherwise, so ticking a playlist inside a folder
            ' also ticks the folder.
            While currnode IsNot Nothing
                Dim checks As Integer
                For Each tnode As TreeNode In currnode.Nodes
                    If tnode.Checked Then checks += 1
                Next
                If (checks > 0) Then
                    currnode.Checked = True
                Else
                    currnode.Checked = False
                End If
                currnode = currnode.Parent
            End While
            IsUpdating = False
        End If
    End Sub
    ''' <summary>
    ''' Copies aNode's checked state to every descendant. Each child takes the state of its direct
    ''' parent, which has just been set, so the whole subtree ends up matching aNode.
    ''' </summary>
    Private Sub SetTransferStateOfAllChildrenNodes(ByVal aNode As TreeNode)
        For Each childNode As TreeNode In aNode.Nodes
            childNode.Checked = aNode.Checked
            If childNode.Nodes.Count > 0 Then
                SetTransferStateOfAllChildrenNodes(childNode)
            End If
        Next
    End Sub
End Class
