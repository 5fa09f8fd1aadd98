' Converts rows of a version 4 Log table into version 5 LogItem objects held in memory. The single
' function selects the rows whose ScheduledHour lies in a local-time hour range. For each row it
' maps the stored end type, flag bits and status bits through the private enums declared here onto
' the v5 enums, and it rebuilds dates from day-count and seconds columns. It also attaches the
' media item, volume points, scheduled attributes, end triggers and notes. A final step keyed on
' the raw ItemType code adjusts rows or drops them by type before they are collected, and any
' failure during reading surfaces as a Nothing result after ReportError.
Option Strict On
Option Explicit On


Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Module Myriad4Declarations

    ''' <summary>
    ''' Raw item type codes as stored in the v4 ItemType column. The reader reads that column a
    ''' second time as this enum to choose the per-type handling at the end of each row, so the
    ''' values must match the stored codes exactly, gaps included.
    ''' </summary>
    Public Enum enLogItemTypesEnum
        litEmpty = 0
        litAbsoluteTime = 1
        litHDItem = 2
        litLink = 3
        litAdvert = 4
        litHardware = 5
        litClockRule = 6
        litSong = 7
        litScript = 8
        litVoiceLink = 9
        litCommand = 11
        litSplitHDItem = 12
        litSplitGroup = 13
        litSplitAdvert = 14
        litAutoHook = 21
        litResetTime = 31
        litClock = 32
        litNewsStory = 41
        litNewsAudio = 42
        litNewsBulletin = 43
        litSocial = 51
        litHourEnd = 97
        litHourStart = 98
    End Enum

    ''' <summary>
    ''' Bit masks for the v4 ItemFlags column, tested individually with And. The qf and qhsf values
    ''' share one integer, so their bits must not overlap. qhsfRunToTime is not copied into the v5
    ''' flags; it is consulted only for hour-start rows.
    ''' </summary>
    Private Enum enLogItemFlags
        qfNotDroppable = 1
        qfNotFadeable = 2
        qfVoiceLink = 4
        qfAutoFilled = 8
        qfLocked = &H1000
        qhsfSongsScheduled = 16
        qhsfAdvertsScheduled = 32
        qhsfSegEdited = 64
        qhsfInstantTrack = 128
        qhsfHourEdited = &H4000
        qhsfRunToTime = &H8000
    End Enum

    ''' <summary>
    ''' Bit masks for the v4 Itemstatus column. qstBad is compared for exact equality, while the
    ''' other members are tested as single bits.
    ''' </summary>
    Private Enum enLogItemStatus
        qstEmpty = 0
        qstBad = 1
        qstGood = 2
        qstSoftDeleted = 4
        qstDropped = 16
    End Enum

    ''' <summary>
    ''' Stored end behaviour of a v4 row, mapped onto the v5 chain type. Any value other than
    ''' qetStop or qetSweep counts as chained.
    ''' </summary>
    Public Enum enLogItemEndTypes
        qetStop = 0
        qetAuto = 50
        qetSweep = 100
    End Enum

    ''' <summary>
    ''' Added to the v4 Reference day count before it is passed to Date.FromOADate. For example, a
    ''' Reference of 10.7 becomes Int(36535.7) = 36535, and the fraction is discarded.
    ''' </summary>
    Public Const LOG_DATE_BASE As Integer = 36525

    ''' <summary>
    ''' reads all the LogItems between the time period specified from the version 4 database. The resultant LogItems is not added to the database; it is returned to the calling functiuon
    ''' </summary>
    Friend Function ReadLogItemsFromv4Database(cn As SqlClient.SqlConnection,
                                               startDateUtc As Date,
                                               endDateUtc As Date,
                                               silentMode As Boolean) As MyriadDatabaseCore5.LogItems

        ' A missing connection gives the same Nothing result as a failed read, so callers cannot
        ' tell the two apart. An empty LogItems means that the query ran but matched no rows.
        If cn Is Nothing Then Return Nothing

        Dim sql As String
        ' Both bounds are inclusive and work at whole-hour granularity. The Reference ordering
        ' fixes the order in which items are added to the result.
        sql = _
            "SELECT * FROM [Log] " &
            "WHERE [ScheduledHour]>=@StartScheduledHour AND [ScheduledHour]<=@EndScheduledHour " &
            "ORDER BY Reference ASC;"

        Using sqlcmd As New SqlClient.SqlCommand(sql, cn)
            Dim startInt As Integer
            Dim startLocalDate As Date = startDateUtc.ToLocalTime
            ' Packs the local date and hour into one integer, the same form in which ScheduledHour
            ' is stored. For example, day 5 of month 3 at hour 14 in year Y gives Y*1000000 +
            ' 30514. Minutes are dropped, so an end time of 14:59 still covers all of hour 14. The
            ' year must stay below 2148 for Y*1000000 to fit in an Integer. This arithmetic sits
            ' outside the Try, so the Catch does not cover it.
            startInt = startLocalDate.Year * 1000000 + startLocalDate.Month * 10000 + startLocalDate.Day * 100 + startLocalDate.Hour
            sqlcmd.Parameters.AddWithValue("StartScheduledHour", startInt)

            Dim endInt As Integer
            Dim endLocalDate As Date = endDateUtc.ToLocalTime
            endInt = endLocalDate.Year * 1000000 + endLocalDate.Month * 10000 + endLocalDate.Day * 100 + endLocalDate.Hour
            sqlcmd.Parameters.AddWithValue("EndScheduledHour", endInt)

            Try

                ' A Nothing reader ends the function with Nothing and does not reach ReportError.
                Using reader = ExecuteReaderRetry(sqlcmd, 5, 250)
                    If reader Is Nothing Then Return Nothing

                    Dim result As New MyriadDatabaseCore5.LogItems

                    Do While reader.Read
                        Dim newLogItem As New LogItem

                        ' Only an hour-end row clears this; every other row is added to the
                        ' result.
                        Dim includeItem As Boolean = True

                        With newLogItem

                            ' The stored hour value is decoded to a date and relabelled as Local
                            ' kind before it is turned back into a sequence base, so the helper
                            ' receives a Local-kind date rather than the kind it was decoded with.
                            .SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.SpecifyKind(LogItemSequence.GetUtcDateTimeFromSequenceBase(SafeItem(Of Integer)(reader, "ScheduledHour", 0)), DateTimeKind.Local))

                            ' interpret these flags
                            Dim ScheduledEndType = SafeItem(Of enLogItemEndTypes)(reader, "ScheduledEndType", enLogItemEndTypes.qetAuto)
                            ' A missing column defaults to qetAuto and therefore produces Chained.
                            ' A voice link row may later be forced to Sweeper whatever value is
                            ' read here.
                            Select Case ScheduledEndType
                                Case enLogItemEndTypes.qetStop
                                    .ChainType = LogItemChainTypeEnum.NoChain
                                Case enLogItemEndTypes.qetSweep
                                    .ChainType = LogItemChainTypeEnum.Sweeper
                                Case Else
                                    .ChainType = LogItemChainTypeEnum.Chained
                            End Select

                            ' v4 times are stored in local time and are converted to UTC here. The
                            ' same relabel-then-convert pattern is used for the reference date
                            ' below.
                            .EstimatedStartDateTimeUtc = Date.SpecifyKind(SafeItem(Of Date)(reader, "EstimatedStartDateTime", Date.MinValue), DateTimeKind.Local).ToUniversalTime
                            ' The same column is read again later as enLogItemTypesEnum. Here it
                            ' sets the v5 item type, which a media override may replace.
                            .ItemType = SafeItem(Of MyriadItemTypes)(reader, "ItemType", Nothing)

                            ' The whole-day part comes from Reference plus LOG_DATE_BASE, and
                            ' ReferenceTime then adds seconds within that day. For example,
                            ' ReferenceTime 3661 adds 1 h 1 min 1 s.
                            Dim referenceDateTime As Date = Date.FromOADate(Int(SafeItem(reader, "Reference", 0.0) + LOG_DATE_BASE))
                            referenceDateTime = referenceDateTime.AddSeconds(SafeItem(Of Single)(reader, "ReferenceTime", 0))
                            .ReferenceDateTimeUtc = Date.SpecifyKind(referenceDateTime, DateTimeKind.Local).ToUniversalTime

                            ' interpret these flags
                            Dim ItemFlags = CType(SafeItem(Of Integer)(reader, "ItemFlags", 0), enLogItemFlags)
                            ' Each v4 bit that is set is ORed into the v5 flags independently, so
                            ' several can apply at once. A value of 1 Or &H1000 yields
                            ' NotDroppable and IsLocked.
                            If (ItemFlags And enLogItemFlags.qfLocked) <> 0 Then .ItemFlags = .ItemFlags Or LogItemFlagsEnum.IsLocked
                            If (ItemFlags And enLogItemFlags.qfNotDroppable) <> 0 Then .ItemFlags = .ItemFlags Or LogItemFlagsEnum.NotDroppable
                            If (ItemFlags And enLogItemFlags.qfNotFadeable) <> 0 Then .ItemFlags = .ItemFlags Or LogItemFlagsEnum.NotFadeable
                            If (ItemFlags And enLogItemFlags.qfAutoFilled) <> 0 Then .ItemFlags = .ItemFlags Or LogItemFlagsEnum.AutoFill
                            If (ItemFlags And enLogItemFlags.qhsfSongsScheduled) <> 0 Then .ItemFlags = .ItemFlags Or LogItemFlagsEnum.HourSongsScheduled
                            If (ItemFlags And enLogItemFlags.qhsfAdvertsScheduled) <> 0 Then .ItemFlags = .ItemFlags Or LogItemFlagsEnum.HourAdvertsScheduled
                            If (ItemFlags And enLogItemFlags.qhsfHourEdited) <> 0 Then .ItemFlags = .ItemFlags Or LogItemFlagsEnum.HourEdited
                            If (ItemFlags And enLogItemFlags.qhsfInstantTrack) <> 0 Then .ItemFlags = .ItemFlags Or LogItemFlagsEnum.InstantTrack

                            ' interpret these flags
                            Dim ItemStatus = SafeItem(Of enLogItemStatus)(reader, "Itemstatus", enLogItemStatus.qstBad)
                            ' Status starts as Unplayed. Only an exact qstBad value (1) turns it
                            ' into ItemEmpty. Any other value keeps Unplayed and adds bits: 18
                            ' (Good and Dropped) gives Unplayed Or Dropped, 5 (Bad and
                            ' SoftDeleted) is not equal to 1 and so gives Unplayed Or Deleted, and
                            ' 0 leaves it plain Unplayed. A missing column defaults to qstBad.
                            .ItemStatus = LogItemStatusEnum.Unplayed
                            If ItemStatus = enLogItemStatus.qstBad Then
                                .ItemStatus = LogItemStatusEnum.ItemEmpty
                            Else
                                If (ItemStatus And enLogItemStatus.qstGood) <> 0 Then .ItemStatus = .ItemStatus Or LogItemStatusEnum.Unplayed
                                If (ItemStatus And enLogItemStatus.qstSoftDeleted) <> 0 Then .ItemStatus = .ItemStatus Or LogItemStatusEnum.Deleted
                                If (ItemStatus And enLogItemStatus.qstDropped) <> 0 Then .ItemStatus = .ItemStatus Or LogItemStatusEnum.Dropped
                            End If

                            .PlayingLocation = SafeItem(reader, "PlayingLocation", 0)

                            ' see whether there is a linked media item
                            Dim hdRef As String = SafeItem(reader, "HDReference", "")
                            ' Val reads the leading number of the text, so "123abc" gives 123,
                            ' while an empty or non-numeric value gives 0 and skips the media
                            ' lookup.
                            If Val(hdRef) > 0 Then
                                .MediaId = CInt(Val(hdRef))
                                .MediaItem = My.Application.MyriadDatabase.Media.ReadItem(CInt(.MediaId), False)
                                If .MediaItem IsNot Nothing Then
                                    ' When the media item carries its own type, that type replaces
                                    ' the one read from the row.
                                    Dim itemTypeOverride As MyriadItemTypes? = MediaEngCoreShared.GetMyriadItemTypeOverrideFromMediaItem(.MediaItem)

                                    If itemTypeOverride.HasValue Then
                                        .ItemType = itemTypeOverride.Value
                                    End If
                                End If
                            End If

                            .ItemReference = SafeItem(reader, "ItemReference", "")
                            .ItemTitle = SafeItem(reader, "ItemTitle", "")

                            .ItemTitleId = SafeItem(Of Integer)(reader, "ItemTitleNumber", 0)

                            ' The three artist name columns are each passed on, even when empty.
                            ' Artist numbers are not read, so every artist is added with number 0.
                            For artistNo As Integer = 1 To 3
                                Dim artistName As String = SafeItem(reader, "ArtistName" & ToInvariantString(artistNo), "")
                                Dim artistNumber As Integer = 0
                                .AddArtist(artistNumber, artistName)
                            Next

                            ' Read here but applied only at the end of the row, once it is known
                            ' whether a media item was found.
                            Dim extroOverride As Single = SafeItem(Of Single)(reader, "ExtroOverride", 0)

                            .ReferenceLength = TimeSpan.FromSeconds(SafeItem(reader, "ScheduledLength", 0))

                            ' fade in points
                            Dim fadeInStart As TimeSpan = TimeSpan.FromSeconds(SafeItem(Of Single)(reader, "FadeInStart", 0))
                            ' Fade-in points are added only for a positive start. They come as a
                            ' pair at the start and at start plus length, both at volume 0: a
                            ' start of 2 s and a length of 3 s give points at 2 s and 5 s.
                            If fadeInStart > TimeSpan.Zero Then
                                Dim vp As New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.VolumePointForward, fadeInStart, 0, MediaVolumePoint.PointTypeEnum.StartVolume, False)
                                .VolumePoints.Add(vp)
                                Dim startVolumePoint As TimeSpan = TimeSpan.FromSeconds(SafeItem(Of Single)(reader, "FadeInLength", 0))
                                vp = New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.FadeInEnd, fadeInStart + startVolumePoint, 0, MediaVolumePoint.PointTypeEnum.StartVolume, False)
                                .VolumePoints.Add(vp)
                            End If

                            ' early fade out
                            Dim earlyFadeStart As TimeSpan = TimeSpan.FromSeconds(SafeItem(Of Single)(reader, "EarlyFadeStart", 0))
                            ' The early fade mirrors the fade-in. The first point is referenced
                            ' backwards from the early fade start, and the second sits at that
                            ' start plus EarlyFadeLength with the EarlyFadeEnd reference.
                            If earlyFadeStart > TimeSpan.Zero Then
                                Dim vp As New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.VolumePointBackwards, earlyFadeStart, 0, MediaVolumePoint.PointTypeEnum.EarlyFadeVolume, False)
                                .VolumePoints.Add(vp)
                                Dim endVolumePoint As TimeSpan = TimeSpan.FromSeconds(SafeItem(Of Single)(reader, "EarlyFadeLength", 0))
                                vp = New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.EarlyFadeEnd, earlyFadeStart + endVolumePoint, 0, MediaVolumePoint.PointTypeEnum.EarlyFadeVolume, False)
                                .VolumePoints.Add(vp)
                            End If

                            ' read the other information strings and values
                            For infoIndex As Integer = 1 To 6
                                ' Information and InformationString are indexed from 1 to 6,
                                ' matching the numbered v4 columns.
                                .Information(infoIndex) = SafeItem(Of Single)(reader, "Information" & ToInvariantString(infoIndex), 0)
                                .InformationString(infoIndex) = SafeItem(reader, "InformationString" & ToInvariantString(infoIndex), "")
                            Next

                            ' special processing for advert items (category)
                            If (.ItemType = MyriadMediaEngineCore5.MyriadItemTypes.AdvertItem Or .ItemType = MyriadMediaEngineCore5.MyriadItemTypes.SplitAdvertItem) And .Information(2).Equals(0) Then
                                .Information(2) = SafeItem(Of Integer)(reader, "ScheduledCategory", 0)
                            End If

                            ' special processing for song and link items (all scheduled atributes)
                            If .ItemType = MyriadMediaEngineCore5.MyriadItemTypes.SongItem OrElse .ItemType = MyriadMediaEngineCore5.MyriadItemTypes.LinkItem Then
                                ' For each of category, type, gender and era, a positive scheduled
                                ' value wins. Otherwise the first positive numeric entry of the
                                ' pipe-separated allowed list is used: "0|x|7|9" gives 7. When
                                ' neither yields a value, no attribute of that kind is set.
                                Dim tempScheduledCategory As Integer = SafeItem(Of Integer)(reader, "ScheduledCategory", 0)
                                If tempScheduledCategory > 0 Then
                                    .SetFirstScheduledAttribute(0, MyriadMediaEngineCore5.AttributeTypeInfo.AttributesTypeEnum.Category, tempScheduledCategory)
                                Else
                                    Dim tempCategoryAllowed As String = SafeItem(reader, "CategoryAllowed", Nothing)

                                    If Not String.IsNullOrWhiteSpace(tempCategoryAllowed) Then
                                        For Each value In tempCategoryAllowed.Split("|"c)
                                            If IsNumeric(value) AndAlso CInt(value) > 0 Then
                                                .SetFirstScheduledAttribute(0, MyriadMediaEngineCore5.AttributeTypeInfo.AttributesTypeEnum.Category, CInt(value))
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If

                                Dim tempScheduledType As Integer = SafeItem(Of Integer)(reader, "ScheduledType", 0)
                                If tempScheduledType > 0 Then
                                    .SetFirstScheduledAttribute(0, MyriadMediaEngineCore5.AttributeTypeInfo.AttributesTypeEnum.ItemType, tempScheduledType)
                                Else
                                    Dim tempTypeAllowed As String = SafeItem(reader, "TypeAllowed", Nothing)
                                    If Not String.IsNullOrWhiteSpace(tempTypeAllowed) Then
                                        For Each value In tempTypeAllowed.Split("|"c)
                                            If IsNumeric(value) AndAlso CInt(value) > 0 Then
                                                .SetFirstScheduledAttribute(0, MyriadMediaEngineCore5.AttributeTypeInfo.AttributesTypeEnum.ItemType, CInt(value))
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If

                                Dim tempScheduledGender As Integer = SafeItem(Of Integer)(reader, "ScheduledGender", 0)
                                If tempScheduledGender > 0 Then
                                    .SetFirstScheduledAttribute(0, MyriadMediaEngineCore5.AttributeTypeInfo.AttributesTypeEnum.Gender, tempScheduledGender)
                                Else
                                    Dim tempGenderAllowed As String = SafeItem(reader, "GenderAllowed", Nothing)
                                    If Not String.IsNullOrWhiteSpace(tempGenderAllowed) Then
                                        For Each value In tempGenderAllowed.Split("|"c)
                                            If IsNumeric(value) AndAlso CInt(value) > 0 Then
                                                .SetFirstScheduledAttribute(0, MyriadMediaEngineCore5.AttributeTypeInfo.AttributesTypeEnum.Gender, CInt(value))
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If

                                Dim tempScheduledEra As Integer = SafeItem(Of Integer)(reader, "ScheduledEra", 0)
                                If tempScheduledEra > 0 Then
                                    .SetFirstScheduledAttribute(0, MyriadMediaEngineCore5.AttributeTypeInfo.AttributesTypeEnum.Era, tempScheduledEra)
                                Else
                                    Dim tempEraAllowed As String = SafeItem(reader, "EraAllowed", Nothing)
                                    If Not String.IsNullOrWhiteSpace(tempEraAllowed) Then
                                        For Each value In tempEraAllowed.Split("|"c)
                                            If IsNumeric(value) AndAlso CInt(value) > 0 Then
                                                .SetFirstScheduledAttribute(0, MyriadMediaEngineCore5.AttributeTypeInfo.AttributesTypeEnum.Era, CInt(value))
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            End If

                            .ActualLength = TimeSpan.FromSeconds(SafeItem(Of Single)(reader, "EstimatedLength", 0))

                            ' Two optional hardware end triggers, each defined by a button number
                            ' and a state. A button number of 0 means that no trigger is defined.
                            For endTestNumber As Integer = 1 To 2
                                Dim buttonNumber As Integer = SafeItem(Of Integer)(reader, "HardwareEndTestNumber" & ToInvariantString(endTestNumber), 0)
                                Dim endState As Integer = SafeItem(Of Integer)(reader, "HardwareEndTestState" & ToInvariantString(endTestNumber), 0)

                                If buttonNumber <> 0 Then
                                    Dim trigger As New MyriadDatabaseCore5.LogItem.EndTrigger
                                    Dim newState As HardwareLineStateEnum = HardwareLineStateEnum.None

                                    ' States 0 to 3 map to None, LogicLow, LogicHigh and
                                    ' AnyChange. Any other stored value leaves the state as None,
                                    ' but the trigger is still added.
                                    Select Case endState
                                        Case 0
                                            newState = HardwareLineStateEnum.None
                                        Case 1
                                            newState = HardwareLineStateEnum.LogicLow
                                        Case 2
                                            newState = HardwareLineStateEnum.LogicHigh
                                        Case 3
                                            newState = HardwareLineStateEnum.AnyChange
                                    End Select

                                    .EndTriggers.Add(New MyriadDatabaseCore5.LogItem.EndTrigger(newState, buttonNumber))
                                End If
                            Next

                            .ExtSchedulerReference = SafeItem(reader, "ExtSchedulerReference", "")

                            ' studio notes are to be encapsulated into a collection of notes
                            Dim studioNotes As String = SafeItem(reader, "StudioNotes", "")
                            ' In VB string comparison any non-empty string sorts after "", so an
                            ' ItemNote is created only for text that is present. Each non-empty
                            ' note column becomes a separate note of its own type.
                            If studioNotes > "" Then
                                .Notes.Add(New MyriadMediaEngineCore5.ItemNote(studioNotes, MyriadMediaEngineCore5.NoteType.NotesTypeEnum.StudioNotes))
                            End If

                            Dim webNotes As String = SafeItem(reader, "WebNotes", "")
                            If webNotes > "" Then
                                .Notes.Add(New MyriadMediaEngineCore5.ItemNote(webNotes, MyriadMediaEngineCore5.NoteType.NotesTypeEnum.WebNotes))
                            End If

                            Dim dabNotes As String = SafeItem(reader, "DABNotes", "")
                            If dabNotes > "" Then
                                .Notes.Add(New MyriadMediaEngineCore5.ItemNote(dabNotes, MyriadMediaEngineCore5.NoteType.NotesTypeEnum.DabNotes))
                            End If

                            .ItemNumber = SafeItem(Of Integer)(reader, "ItemNumber", 0)

                            ' amend played time
                            If SafeItem(Of Boolean)(reader, "Played", False) Then
                                ' Unlike Reference, PlayedDate is read as an Integer and no
                                ' LOG_DATE_BASE is added before conversion. PlayedTime then
                                ' supplies the seconds within the day.
                                Dim playedDateTime As Date = Date.FromOADate(SafeItem(Of Integer)(reader, "PlayedDate", 0))
                                playedDateTime = playedDateTime.AddSeconds(SafeItem(Of Single)(reader, "PlayedTime", 0))

                                ' Unlike the Utc properties above, the played time remains a
                                ' local-time value.
                                .PlayedDateTime = Date.SpecifyKind(playedDateTime, DateTimeKind.Local).ToLocalTime
                            End If

                            ' if this is a hour start or end then we do nto what to include this in the data
                            Select Case SafeItem(Of enLogItemTypesEnum)(reader, "ItemType", enLogItemTypesEnum.litEmpty)
                                Case enLogItemTypesEnum.litHourStart
                                    ' An hour start marked run-to-time gets Information(1) = 3,
                                    ' and its status is reset to plain Unplayed, which discards
                                    ' any Deleted or Dropped bits set earlier.
                                    If (ItemFlags And enLogItemFlags.qhsfRunToTime) <> 0 Then
                                        .Information(1) = 3
                                        .ItemStatus = LogItemStatusEnum.Unplayed
                                    End If
                                Case enLogItemTypesEnum.litHourEnd
                                    includeItem = False
                                Case enLogItemTypesEnum.litLink
                                    ' A link with no media but with a reference takes its title
                                    ' from InformationString(1) and loses the artists added from
                                    ' the artist columns. Social rows below do the same
                                    ' unconditionally.
                                    If .MediaId = 0 AndAlso .ItemReference > "" Then
                                        .ItemTitle = .InformationString(1)
                                        .Artists?.Clear()
                                    End If
                                Case enLogItemTypesEnum.litSocial
                                    .ItemTitle = .InformationString(1)
                                    .Artists?.Clear()
                                Case enLogItemTypesEnum.litAutoHook
                                    ' if this is a set of AutoHalo parameters then retrieve them
                                    Dim hookParams As New AutoHookParams
                                    hookParams.NumberItems = 0
                                    ' The AutoHook settings are packed from the generic
                                    ' Information slots into one object. CLng rounds the Single
                                    ' values, and Val takes the leading number of each media id
                                    ' string, giving 0 when there is none.
                                    hookParams.NumberItems = CLng(newLogItem.Information(1))
                                    hookParams.SelectionMode = CType(newLogItem.Information(2), AutoHookParams.SelectionModeEnum)
                                    hookParams.NumberHours = CLng(newLogItem.Information(3))
                                    hookParams.StartMediaId = CInt(Val(newLogItem.InformationString(1)))
                                    hookParams.SeparatorMediaId = CInt(Val(newLogItem.InformationString(2)))
                                    hookParams.EndMediaId = CInt(Val(newLogItem.InformationString(3)))
                                    hookParams.AlternateMediaId = CInt(Val(newLogItem.InformationString(4)))

                                    ' The source slots are cleared so that the settings exist only
                                    ' in serialised form. InformationString(1) is then either the
                                    ' JSON or empty.
                                    newLogItem.Information(1) = 0
                                    newLogItem.Information(2) = 0
                                    newLogItem.Information(3) = 0
                                    newLogItem.InformationString(1) = ""
                                    newLogItem.InformationString(2) = ""
                                    newLogItem.InformationString(3) = ""
                                    newLogItem.InformationString(4) = ""

                                    ' With zero items the settings are dropped entirely, and no
                                    ' JSON is stored.
                                    If hookParams.NumberItems > 0 Then
                                        .InformationString(1) = JsonConvert.SerializeObject(hookParams)
                                    End If
                                Case enLogItemTypesEnum.litVoiceLink
                                    ' A voice link always plays as a sweeper, overriding whatever
                                    ' ScheduledEndType gave.
                                    .ChainType = LogItemChainTypeEnum.Sweeper
                            End Select

                            ' if this information was from the extro override then adjust the extro offset
                            If extroOverride <> 0 And .MediaItem IsNot Nothing Then
                                .ExtroOffset = TimeSpan.FromSeconds(extroOverride) - .MediaItem.Extro.Start
                            End If
                        End With

                        ' Only hour-end rows are left out. Every other row, including hour starts,
                        ' is added in Reference order.
                        If includeItem Then result.Add(newLogItem)
                    Loop

                    Return result
                End Using
            Catch ex As Exception
                ' Any exception while reading or converting a row abandons the whole batch. Rows
                ' already read are discarded, and the caller receives Nothing.
                ReportError("reading the LogItems from the v4 database", ex, silentMode)
                Return Nothing
            End Try

        End Using

    End Function

End Module
