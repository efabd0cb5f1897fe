''' <summary>
''' The reader that the plug-in's tree and transfer rest on.
''' </summary>
Public Class iTunesDBTests
    Private Shared Function Rows(ByVal table As DataTable) As String()
        ' Joins each row's values with |, with Booleans written as True or False.
        Return table.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray
    End Function

    <Fact>
    Public Sub ReaderSkipsOtherListsAndKeepsItemsWhoseTrackIsMissing()
        ' The album list (type 4) is skipped. The master's type is -1 from byte 20, the others 0
        ' from byte 42. Playlist indexes count from 0, and the item for the missing track 99 is
        ' kept.
        Dim itdb As New iTunesDB(iPod({Track(7, "Title", "Album", "Artist")},
                                      {Playlist(10, 0, "iPod", True, False, 7), Playlist(20, 0, "Folder", False, True), Playlist(30, 20, "List", False, False, 7, 99)}))
        Assert.Equal({"0|10|0|iPod|False|-1", "1|20|0|Folder|True|0", "2|30|20|List|False|0"}, Rows(itdb.GetPlaylistTable))
        Assert.Equal({"7|Title|Album|Artist"}, Rows(itdb.GetSongDataTable))
        Assert.Equal({"0|7", "2|7", "2|99"}, Rows(itdb.GetPlaylistSongTable))
    End Sub
End Class
