' Replacement for the host program's plug-in library (BasePlugin), which can't be had here: the
' base class of a plug-in. It holds what the host sets and reads, is called by the host when the
' iPod changes or its custom button is clicked, and raises the messages that the host shows.
Public Class BasePlugin
    Inherits UserControl

    Public Event MessageStart(ByVal title As String, ByVal message As String, ByVal showProgress As Boolean)
    Public Event MessageUpdate(ByVal message As String)
    Public Event MessageStop()

    Public Property ApplicationVersionRequired As String
    Public Property CustomButton1Icon As Icon
    Public Property PluginIcon As Icon
    Public Property LoadByDefault As Boolean
    Public Property RequiresCustomButton1 As Boolean
    Public Property RequiresiPod As Boolean

    ''' <summary>
    ''' Root folder of the mounted iPod, set by the host.
    ''' </summary>
    Public Property iPod As String

    Public ReadOnly Property iPodMounted As Boolean
        Get
            Return Directory.Exists(iPod)
        End Get
    End Property

    Public Overridable Sub CustomButton1Clicked()
    End Sub

    Public Overridable Sub iPodChanged()
    End Sub

    Protected Sub OnMessageStart(ByVal title As String, ByVal message As String, ByVal showProgress As Boolean)
        RaiseEvent MessageStart(title, message, showProgress)
    End Sub

    Protected Sub OnMessageUpdate(ByVal message As String)
        RaiseEvent MessageUpdate(message)
    End Sub

    Protected Sub OnMessageStop()
        RaiseEvent MessageStop()
    End Sub
End Class
