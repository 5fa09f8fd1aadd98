' Stand-in for the maker's GaldeLio.MyriadPlayoutCore5 library: playout settings, the media
' devices setting and the command processor's list of commands.
Imports System.Net
Imports GaldeLio.Common5

Namespace GaldeLio.MyriadPlayoutCore5

    Public NotInheritable Class PlayoutCoreShared
        Public Shared Sub SetDebugMode(libraryName As String, mode As DebugMode)
            ___BRDebug.DebugMode = mode
        End Sub
    End Class

    Public Class PlayoutSettingsCore
    End Class

    ''' <summary>
    ''' The wave device ids of the edit and the recording devices (-1: the default device).
    ''' </summary>
    Public Class MediaDevicesSettings
        Public Property EditAudio As Integer = -1
        Public Property RecordAudio As Integer = -1
    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore5.Ui

    Public NotInheritable Class PlayoutCoreUiShared
        Public Shared Sub SetDebugMode(libraryName As String, mode As DebugMode)
            ___BRDebug.DebugMode = mode
        End Sub
    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore5.Commands

    Public Class ProcessorBase

        ''' <summary>
        ''' The commands this processor runs, with what each does.
        ''' </summary>
        Protected Shared ReadOnly Commands As New Dictionary(Of String, String) From {
            {"PLAY", "Starts the cued item"},
            {"STOP", "Stops the playing item"},
            {"CUE mediaId", "Cues the media item"}}

        Public Shared Function GetAvailableCommandsText() As String
            Return String.Join(Environment.NewLine, Commands.Select(Function(c) $"{c.Key}{vbTab}{c.Value}"))
        End Function

        Public Shared Function GetAvailableCommandsHtml() As String
            Return "<html><body><table>" & String.Concat(Commands.Select(Function(c) $"<tr><td>{WebUtility.HtmlEncode(c.Key)}</td><td>{WebUtility.HtmlEncode(c.Value)}</td></tr>")) & "</table></body></html>"
        End Function

    End Class

End Namespace
