' Replacement for the host program's plug-in library (iTunesDB), which can't be had here: reads
' the iPod's database file iPod_Control/iTunes/iTunesDB, in the little-endian chunk layout that
' the iPodLinux wiki page "iTunesDB file" documents, into three tables. That page gives no parent
' field for a playlist: this reader takes the parent folder's persistent id from the 8 bytes at
' offset 48 of the mhyp chunk, 0 for a playlist at the top.
Public Class iTunesDB
    Private ReadOnly data As Byte()
    Private ReadOnly playlists As New DataTable("playlists")
    Private ReadOnly songs As New DataTable("songs")
    Private ReadOnly playlistSongs As New DataTable("playlistsongs")

    ''' <summary>
    ''' Reads the iTunesDB of the iPod mounted at iPod; throws when it is missing or no iTunesDB.
    ''' </summary>
    Public Sub New(ByVal iPod As String)
        data = File.ReadAllBytes(Path.Combine(iPod, "iPod_Control", "iTunes", "iTunesDB"))
        If Encoding.ASCII.GetString(data, 0, 4) <> "mhbd" Then
            Throw New InvalidDataException("Not an iTunesDB file: " & iPod)
        End If
        playlists.Columns.Add("index", GetType(Integer))
        playlists.Columns.Add("playlistid", GetType(Long))
        playlists.Columns.Add("parentplaylistid", GetType(Long))
        playlists.Columns.Add("name", GetType(String))
        playlists.Columns.Add("isfolder", GetType(Boolean))
        playlists.Columns.Add("type", GetType(Integer))
        songs.Columns.Add("index", GetType(Integer))
        songs.Columns.Add("title", GetType(String))
        songs.Columns.Add("album", GetType(String))
        songs.Columns.Add("artist", GetType(String))
        playlistSongs.Columns.Add("playlistindex", GetType(Integer))
        playlistSongs.Columns.Add("songindex", GetType(Integer))

        ' mhsd chunks follow the mhbd header; type 1 holds the tracks, type 2 the playlists.
        Dim mhsd As Integer = Int32At(4)
        For i As Integer = 1 To Int32At(20)
            Dim list As Integer = mhsd + Int32At(mhsd + 4)
            Select Case Int32At(mhsd + 12)
                Case 1 : ReadTracks(list)
                Case 2 : ReadPlaylists(list)
            End Select
            mhsd += Int32At(mhsd + 8)
        Next
    End Sub

    Public Function GetPlaylistTable() As DataTable
        Return playlists
    End Function

    Public Function GetSongDataTable() As DataTable
        Return songs
    End Function

    Public Function GetPlaylistSongTable() As DataTable
        Return playlistSongs
    End Function

    Private Sub ReadTracks(ByVal mhlt As Integer)
        Dim mhit As Integer = mhlt + Int32At(mhlt + 4)
        For i As Integer = 1 To Int32At(mhlt + 8)
            Dim strings As String() = ReadStrings(mhit + Int32At(mhit + 4), Int32At(mhit + 12))
            songs.Rows.Add(Int32At(mhit + 16), strings(1), strings(3), strings(4))
            mhit += Int32At(mhit + 8)
        Next
    End Sub

    Private Sub ReadPlaylists(ByVal mhlp As Integer)
        Dim mhyp As Integer = mhlp + Int32At(mhlp + 4)
        For index As Integer = 0 To Int32At(mhlp + 8) - 1
            ' The mhyp header is followed by its mhod chunks, then by its mhip items.
            Dim pos As Integer = mhyp + Int32At(mhyp + 4)
            Dim strings As String() = ReadStrings(pos, Int32At(mhyp + 12))
            For item As Integer = 1 To Int32At(mhyp + 16)
                playlistSongs.Rows.Add(index, Int32At(pos + 24))
                pos += Int32At(pos + 8)
            Next
            Dim type As Integer = If(data(mhyp + 20) <> 0, -1, CInt(data(mhyp + 42)))
            playlists.Rows.Add(index, BitConverter.ToInt64(data, mhyp + 28), BitConverter.ToInt64(data, mhyp + 48), strings(1), data(mhyp + 43) <> 0, type)
            mhyp += Int32At(mhyp + 8)
        Next
    End Sub

    ''' <summary>
    ''' Reads count mhod chunks from pos on, and leaves pos after them. Returns the strings of
    ''' types 1 to 4 (1 title or name, 3 album, 4 artist) by type.
    ''' </summary>
    Private Function ReadStrings(ByRef pos As Integer, ByVal count As Integer) As String()
        Dim strings(4) As String
        For i As Integer = 1 To count
            Dim type As Integer = Int32At(pos + 12)
            If type >= 1 AndAlso type <= 4 Then
                strings(type) = Encoding.Unicode.GetString(data, pos + 40, Int32At(pos + 28))
            End If
            pos += Int32At(pos + 8)
        Next
        Return strings
    End Function

    Private Function Int32At(ByVal pos As Integer) As Integer
        Return BitConverter.ToInt32(data, pos)
    End Function
End Class
