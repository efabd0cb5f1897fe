''' <summary>
''' Writes what the tests run on: an iPod folder with a binary iTunesDB, an iTunes library file,
''' and the example host showing the plug-in.
''' </summary>
Module TestData
    Private Function Chunk(ByVal tag As String, ByVal headerLength As Integer, ByVal ParamArray children As Byte()()) As Byte()
        Dim body As Byte() = children.SelectMany(Function(c) c).ToArray
        Dim result(headerLength + body.Length - 1) As Byte
        Encoding.ASCII.GetBytes(tag).CopyTo(result, 0)
        Put(result, 4, headerLength)
        Put(result, 8, result.Length)
        body.CopyTo(result, headerLength)
        Return result
    End Function

    ''' <summary>
    ''' Writes value little-endian in size bytes at offset of the chunk.
    ''' </summary>
    Private Function Put(ByVal chunk As Byte(), ByVal offset As Integer, ByVal value As Long, Optional ByVal size As Integer = 4) As Byte()
        Array.Copy(BitConverter.GetBytes(value), 0, chunk, offset, size)
        Return chunk
    End Function

    Private Function StringMhod(ByVal type As Integer, ByVal text As String) As Byte()
        Dim bytes As Byte() = Encoding.Unicode.GetBytes(text)
        Return Put(Put(Chunk("mhod", 24, New Byte(15) {}, bytes), 12, type), 28, bytes.Length)
    End Function

    Function Track(ByVal id As Integer, ByVal title As String, ByVal album As String, ByVal artist As String) As Byte()
        Return Put(Put(Chunk("mhit", 156, StringMhod(1, title), StringMhod(3, album), StringMhod(4, artist)), 12, 3), 16, id)
    End Function

    ''' <summary>
    ''' An mhyp chunk; flags go to the master byte (20) and the folder byte (43).
    ''' </summary>
    Function Playlist(ByVal id As Long, ByVal parent As Long, ByVal name As String, ByVal master As Boolean, ByVal folder As Boolean, ByVal ParamArray trackIds As Integer()) As Byte()
        Dim items As IEnumerable(Of Byte()) = trackIds.Select(Function(t) Put(Chunk("mhip", 76), 24, t))
        Dim mhyp As Byte() = Chunk("mhyp", 108, {StringMhod(1, name)}.Concat(items).ToArray)
        Put(Put(Put(Put(Put(mhyp, 12, 1), 16, trackIds.Length), 28, id, 8), 48, parent, 8), 20, If(master, 1, 0), 1)
        Return Put(mhyp, 43, If(folder, 1, 0), 1)
    End Function

    ''' <summary>
    ''' Writes an iPod folder whose iTunesDB holds an album list (which the reader must skip),
    ''' the tracks and the playlists, and returns the folder.
    ''' </summary>
    Function iPod(ByVal tracks As Byte()(), ByVal playlists As Byte()()) As String
        Dim albums As Byte() = Put(Chunk("mhsd", 96, Chunk("mhla", 92)), 12, 4)
        Dim trackList As Byte() = Put(Chunk("mhsd", 96, Put(Chunk("mhlt", 92, tracks), 8, tracks.Length)), 12, 1)
        Dim playlistList As Byte() = Put(Chunk("mhsd", 96, Put(Chunk("mhlp", 92, playlists), 8, playlists.Length)), 12, 2)
        Return iPodWith(Put(Chunk("mhbd", 104, albums, trackList, playlistList), 20, 3))
    End Function

    Function iPodWith(ByVal iTunesDB As Byte()) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(folder, "iPod_Control", "iTunes"))
        File.WriteAllBytes(Path.Combine(folder, "iPod_Control", "iTunes", "iTunesDB"), iTunesDB)
        Return folder
    End Function

    ''' <summary>
    ''' Folder Rock (Classics, folder Sub (Deep)) and Mix, beside the master playlist. Classics
    ''' also lists a track that the iPod lacks.
    ''' </summary>
    Function SampleiPod() As String
        Return iPod({Track(1, "Song A", "Album", "Artist"), Track(2, "Song B", "Album", "Artist"), Track(3, "Deep Song", "Album 2", "Other")},
                    {Playlist(100, 0, "iPod", True, False, 1, 2, 3), Playlist(200, 0, "Rock", False, True),
                     Playlist(201, 200, "Classics", False, False, 1, 99, 2), Playlist(202, 200, "Sub", False, True),
                     Playlist(203, 202, "Deep", False, False, 3), Playlist(300, 0, "Mix", False, False, 2)})
    End Function

    ''' <summary>
    ''' Writes the library file and points the iTunes stand-in at it.
    ''' </summary>
    Function Library(ByVal xml As XElement) As String
        Dim fileName As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        xml.Save(fileName)
        Environment.SetEnvironmentVariable("ITUNES_LIBRARY", fileName)
        Return fileName
    End Function

    ''' <summary>
    ''' Shows the example host on the iPod; the plug-in's messages and boxes go to messages.
    ''' </summary>
    Function ShowHost(ByVal iPod As String, Optional ByVal messages As List(Of String) = Nothing) As HostForm
        If messages Is Nothing Then messages = New List(Of String)
        Dim host As New HostForm(iPod)
        AddHandler host.Plugin.MessageStart, Sub(title, message, showProgress) messages.Add("start " & title & " " & message)
        AddHandler host.Plugin.MessageUpdate, AddressOf messages.Add
        AddHandler host.Plugin.MessageStop, Sub() messages.Add("stop")
        CloseMessageBoxes(AddressOf host.Show, messages)
        Return host
    End Function

    ''' <summary>
    ''' Each node as text, children in brackets: "Rock (Classics, Sub (Deep)), Mix".
    ''' </summary>
    Function Describe(ByVal nodes As TreeNodeCollection, ByVal text As Func(Of TreeNode, String)) As String
        Return String.Join(", ", nodes.Cast(Of TreeNode).Select(Function(n) text(n) & If(n.Nodes.Count > 0, " (" & Describe(n.Nodes, text) & ")", "")))
    End Function

    ''' <summary>
    ''' Runs action, and closes each message box that it shows, noting what it said in messages.
    ''' </summary>
    Sub CloseMessageBoxes(ByVal action As Action, ByVal messages As List(Of String))
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick,
                Sub()
                    For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToList
                        ' Mono's message box keeps its text in this field.
                        messages.Add("box " & CStr(box.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
                        box.Close()
                    Next
                End Sub
            timer.Start()
            action()
        End Using
    End Sub
End Module
