' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore5 library: media items, their parts and
' the folders of the profile's local files.
Imports System.IO
Imports GaldeLio.Common5

Namespace GaldeLio.MyriadMediaEngineCore5

    ''' <summary>
    ''' The item types share their numbers with the v4 log's item types.
    ''' </summary>
    Public Enum MyriadItemTypes
        LinkItem = 3
        AdvertItem = 4
        SongItem = 7
        SplitAdvertItem = 14
        HourStart = 98
    End Enum

    Public Enum MediaItemTypes
        Unknown = 0
    End Enum

    Public NotInheritable Class AttributeTypeInfo
        Public Enum AttributesTypeEnum
            Category = 1
            ItemType = 2
            Gender = 3
            Era = 4
        End Enum
    End Class

    Public Class ItemAttribute
        Public Property AttributeId As Integer
        Public Property AttributeType As AttributeTypeInfo.AttributesTypeEnum
        Public Property Position As Integer
        Public Property Value As Integer

        Public Sub New(attributeId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, position As Integer, value As Integer)
            Me.AttributeId = attributeId
            Me.AttributeType = attributeType
            Me.Position = position
            Me.Value = value
        End Sub
    End Class

    Public Class ArtistInfo
        Public Property ArtistId As Integer
        Public Property ArtistName As String
    End Class

    Public NotInheritable Class NoteType
        Public Enum NotesTypeEnum
            StudioNotes
            WebNotes
            DabNotes
        End Enum
    End Class

    Public Class ItemNote
        Public Property Text As String
        Public Property NoteType As NoteType.NotesTypeEnum

        Public Sub New(text As String, noteType As NoteType.NotesTypeEnum)
            Me.Text = text
            Me.NoteType = noteType
        End Sub
    End Class

    Public Class MediaVolumePoint
        Public Enum ReferenceEnum
            VolumePointForward
            FadeInEnd
            VolumePointBackwards
            EarlyFadeEnd
        End Enum

        Public Enum PointTypeEnum
            StartVolume
            EarlyFadeVolume
        End Enum

        Public Property Reference As ReferenceEnum
        Public Property Position As TimeSpan
        Public Property Volume As Integer
        Public Property PointType As PointTypeEnum
        Public Property IsLocked As Boolean

        Public Sub New(reference As ReferenceEnum, position As TimeSpan, volume As Integer, pointType As PointTypeEnum, isLocked As Boolean)
            Me.Reference = reference
            Me.Position = position
            Me.Volume = volume
            Me.PointType = pointType
            Me.IsLocked = isLocked
        End Sub
    End Class

    Public Class MediaPart
        Public Property Start As TimeSpan
    End Class

    Public Class MediaItem
        Public Property MediaId As Integer
        Public Property ItemTitle As String = ""
        Public Property Artists As New List(Of ArtistInfo)
        Public Property ItemDescription As String = ""
        Public Property DisplayAs As String = ""
        Public Property DisplayBy As String = ""
        Public Property ItemType As MediaItemTypes
        Public Property ItemTypeOverride As MyriadItemTypes?
        Public Property Attributes As New List(Of ItemAttribute)
        Public Property Extro As New MediaPart
        ''' <summary>
        ''' The name of the audio file in the item's folder.
        ''' </summary>
        Public Property AudioFileName As String = ""
    End Class

    Public NotInheritable Class MediaEngCoreShared

        Public Shared ReadOnly Property AppLog As New AppLog

        Public Shared Sub SetDebugMode(libraryName As String, mode As DebugMode)
            ___BRDebug.DebugMode = mode
        End Sub

        Public Shared Function GetMyriadLocalFilesDirectory(profileName As String) As String
            Return Path.Combine(GetLocalFilesDirectory(profileName), "Myriad")
        End Function

        Public Shared Function GetMyriadItemTypeOverrideFromMediaItem(mediaItem As MediaItem) As MyriadItemTypes?
            Return mediaItem.ItemTypeOverride
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore5.Ui

    Public NotInheritable Class MediaEngCoreUiShared
        Public Shared Sub SetDebugMode(libraryName As String, mode As DebugMode)
            ___BRDebug.DebugMode = mode
        End Sub
    End Class

End Namespace
