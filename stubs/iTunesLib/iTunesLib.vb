' Plain stand-in for iTunes' COM type library (iTunesLib): iTunes is a host program that this
' machine lacks, and there is no COM here. Only the types and members that the plug-in calls.
' One library a process, loaded from the XML file that the environment variable ITUNES_LIBRARY
' names and written back after each change; when it is unset, iTunes counts as not installed:
' <library>
'   <track id="1" name="Title" album="Album" artist="Artist" />
'   <playlist id="2" name="Folder" folder="true" />
'   <playlist id="3" name="Mix" parent="2" smart="false"><item track="1" /></playlist>
' </library>

Public Enum ITPlaylistKind
    ITPlaylistKindLibrary
    ITPlaylistKindUser
End Enum

Public Enum ITPlaylistSearchField
    ITPlaylistSearchFieldSongNames
End Enum

Public Class iTunesAppClass
    Public Sub New()
        Library.Open()
    End Sub

    Public ReadOnly Property LibraryPlaylist As IITLibraryPlaylist
        Get
            Return New IITLibraryPlaylist
        End Get
    End Property

    Public ReadOnly Property LibrarySource As IITSource
        Get
            Return New IITSource
        End Get
    End Property

    Public Function CreatePlaylist(ByVal playlistName As String) As IITPlaylist
        Return Library.Create(playlistName, Nothing, False)
    End Function

    Public Function CreateFolder(ByVal folderName As String) As IITPlaylist
        Return Library.Create(folderName, Nothing, True)
    End Function
End Class

Public Class IITSource
    ''' <summary>
    ''' The library playlist, then every user playlist and folder.
    ''' </summary>
    Public ReadOnly Property Playlists As IITPlaylistCollection
        Get
            Dim all As New IITPlaylistCollection From {New IITLibraryPlaylist}
            For Each element As XElement In Library.Document.Root.<playlist>
                all.Add(New IITUserPlaylist(element))
            Next
            Return all
        End Get
    End Property
End Class

Public Class IITPlaylistCollection
    Inherits List(Of IITPlaylist)
End Class

Public Class IITTrackCollection
    Inherits List(Of IITTrack)

    ''' <summary>
    ''' 1-based, as in iTunes.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal index As Integer) As IITTrack
        Get
            Return MyBase.Item(index - 1)
        End Get
    End Property
End Class

Public Class IITPlaylist
    Protected ReadOnly element As XElement

    Friend Sub New(ByVal element As XElement)
        Me.element = element
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return element.@name
        End Get
    End Property

    Public Overridable ReadOnly Property Kind As ITPlaylistKind
        Get
            Return ITPlaylistKind.ITPlaylistKindUser
        End Get
    End Property

    ''' <summary>
    ''' The folder that holds this playlist, or Nothing at the top.
    ''' </summary>
    Public ReadOnly Property Parent As IITUserPlaylist
        Get
            Dim folder As XElement = Library.Document.Root.<playlist>.FirstOrDefault(Function(p) p.@id = element.@parent)
            Return If(folder Is Nothing, Nothing, New IITUserPlaylist(folder))
        End Get
    End Property

    Public Overridable ReadOnly Property Tracks As IITTrackCollection
        Get
            Dim result As New IITTrackCollection
            For Each item As XElement In element.<item>
                result.Add(New IITTrack(Library.Document.Root.<track>.First(Function(t) t.@id = item.@track), item))
            Next
            Return result
        End Get
    End Property

    ''' <summary>
    ''' The tracks whose name contains the text, or Nothing when none does.
    ''' </summary>
    Public Function Search(ByVal searchText As String, ByVal searchFields As ITPlaylistSearchField) As IITTrackCollection
        Dim found As New IITTrackCollection
        found.AddRange(Tracks.Where(Function(t) t.Name.Contains(searchText)))
        Return If(found.Count > 0, found, Nothing)
    End Function
End Class

Public Class IITLibraryPlaylist
    Inherits IITPlaylist

    Friend Sub New()
        MyBase.New(Library.Document.Root)
    End Sub

    Public Overrides ReadOnly Property Kind As ITPlaylistKind
        Get
            Return ITPlaylistKind.ITPlaylistKindLibrary
        End Get
    End Property

    Public Overrides ReadOnly Property Tracks As IITTrackCollection
        Get
            Dim result As New IITTrackCollection
            For Each track As XElement In element.<track>
                result.Add(New IITTrack(track, track))
            Next
            Return result
        End Get
    End Property
End Class

Public Class IITUserPlaylist
    Inherits IITPlaylist

    Friend Sub New(ByVal element As XElement)
        MyBase.New(element)
    End Sub

    Public ReadOnly Property playlistID As Integer
        Get
            Return CInt(element.@id)
        End Get
    End Property

    Public ReadOnly Property Smart As Boolean
        Get
            Return element.@smart = "true"
        End Get
    End Property

    Public Sub AddTrack(ByVal iTrackToAdd As Object)
        element.Add(<item track=<%= DirectCast(iTrackToAdd, IITTrack).ID %>/>)
        Library.Save()
    End Sub

    Public Function CreatePlaylist(ByVal playlistName As String) As IITPlaylist
        Return Library.Create(playlistName, Me, False)
    End Function

    Public Function CreateFolder(ByVal folderName As String) As IITPlaylist
        Return Library.Create(folderName, Me, True)
    End Function
End Class

Public Class IITTrack
    Private ReadOnly track As XElement
    Private ReadOnly entry As XElement

    ''' <summary>
    ''' A library track, as listed by the playlist that holds entry.
    ''' </summary>
    Friend Sub New(ByVal track As XElement, ByVal entry As XElement)
        Me.track = track
        Me.entry = entry
    End Sub

    Friend ReadOnly Property ID As String
        Get
            Return track.@id
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return track.@name
        End Get
    End Property

    Public ReadOnly Property Album As String
        Get
            Return track.@album
        End Get
    End Property

    Public ReadOnly Property Artist As String
        Get
            Return track.@artist
        End Get
    End Property

    ''' <summary>
    ''' Removes the track from the playlist it was taken from.
    ''' </summary>
    Public Sub Delete()
        entry.Remove()
        Library.Save()
    End Sub
End Class

Friend Module Library
    Friend Document As XDocument
    Private fileName As String

    ''' <summary>
    ''' Loads the library when ITUNES_LIBRARY names another file than the one loaded; fails as
    ''' COM does for an unregistered class when it names none.
    ''' </summary>
    Friend Sub Open()
        Dim name As String = Environment.GetEnvironmentVariable("ITUNES_LIBRARY")
        If String.IsNullOrEmpty(name) Then Throw New Runtime.InteropServices.COMException("COM object iTunes.Application is either not valid or not registered.")
        If Document Is Nothing OrElse name <> fileName Then
            fileName = name
            Document = If(IO.File.Exists(name), XDocument.Load(name), New XDocument(<library/>))
        End If
    End Sub

    Friend Sub Save()
        If Not String.IsNullOrEmpty(fileName) Then Document.Save(fileName)
    End Sub

    Friend Function Create(ByVal name As String, ByVal parent As IITUserPlaylist, ByVal folder As Boolean) As IITUserPlaylist
        Dim id As Integer = Document.Root.Elements.Select(Function(e) CInt(e.@id)).DefaultIfEmpty().Max() + 1
        Dim element As XElement = <playlist id=<%= id %> name=<%= name %> folder=<%= folder.ToString.ToLower %>/>
        If parent IsNot Nothing Then element.SetAttributeValue("parent", parent.playlistID)
        Document.Root.Add(element)
        Save()
        Return New IITUserPlaylist(element)
    End Function
End Module
