' Stand-in for the maker's GaldeLio.MyriadDatabaseCore5 library: shared settings, the playout
' database and its log. The playout database is a plain stand-in that keeps its state in files in
' the folder named after the database under the profile's data location (FileLocations.Data):
'   Stations.json               the stations (StationInfo), written by hand
'   Media\<id>\item.json        a media item, with its audio file beside it
'   Artists.txt                 the artist names, one a line; an artist's id is its line number
'   Log\<station>\<hour>.json   an hour of a station's log, named after its sequence base
'   AdvertLogs\<station>\<hour>.json   advert items waiting to be merged into that hour
'   Log\<station>\History.txt   what was done to the log
'   Previews\                   preview files
' SQL Server is used only where the programs use it: the database checks.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadCore5.DataLocations
Imports GaldeLio.MyriadCore5.Media
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadDatabaseCore5

    Public Class FileLocations
        Public Property Data As String = ""
        Public Property SqlConnectionSettings As New SqlConnectionSettings("")
        Public Property UseCustomDirectoryName As Boolean
        Public Property CustomDirectoryName As String = ""
    End Class

    ''' <summary>
    ''' A profile's settings, read from SharedSettings.json in the profile's local files.
    ''' </summary>
    Public Class SharedSettings

        ''' <summary>
        ''' Loaded and LoadedWithWarnings have the numbers of ValidationResultFlags' Valid and Warning.
        ''' </summary>
        Public Enum LoadSettingsResultEnum
            NotLoaded = 0
            Loaded = -1
            LoadedWithWarnings = -2
        End Enum

        Public Enum ValidationResultFlags
            NotLoaded = 0
            Valid = -1
            Warning = -2
        End Enum

        <Flags>
        Public Enum LoadProfileReportingLevelFlags
            None = 0
            All = &HFFFF
        End Enum

        Public Property FileLocations As FileLocations
        <JsonIgnore>
        Public Property MyriadLocalFileDirectory As String

        Public Function LoadProfile(profileName As String, validate As Boolean, reporting As LoadProfileReportingLevelFlags) As LoadSettingsResultEnum
            Dim settingsFile As String = Path.Combine(GetLocalFilesDirectory(profileName), "SharedSettings.json")
            Try
                JsonConvert.PopulateObject(File.ReadAllText(settingsFile), Me)
            Catch ex As Exception
                ReportError($"loading the settings file '{settingsFile}'", ex, reporting = LoadProfileReportingLevelFlags.None)
                FileLocations = Nothing
                Return LoadSettingsResultEnum.NotLoaded
            End Try
            MyriadLocalFileDirectory = MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName)
            Directory.CreateDirectory(MyriadLocalFileDirectory)
            Return If(validate, ValidateSettings(reporting), ValidationResultFlags.Valid)
        End Function

        ''' <summary>
        ''' Warning when the data folder does not exist or no SQL connection is set.
        ''' </summary>
        Public Function ValidateSettings(reporting As LoadProfileReportingLevelFlags) As ValidationResultFlags
            If FileLocations Is Nothing Then Return ValidationResultFlags.NotLoaded
            Dim warnings As New List(Of String)
            If Not Directory.Exists(FileLocations.Data) Then warnings.Add($"The data folder '{FileLocations.Data}' does not exist.")
            If String.IsNullOrWhiteSpace(FileLocations.SqlConnectionSettings?.ConnectionString) Then warnings.Add("No SQL Server connection is set.")
            If warnings.Count = 0 Then Return ValidationResultFlags.Valid
            Append(String.Join(" ", warnings), DebugMode.Normal, DebugIndent.None)
            If reporting <> LoadProfileReportingLevelFlags.None Then MessageBox.Show(String.Join(Environment.NewLine, warnings), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return ValidationResultFlags.Warning
        End Function

    End Class

    Public NotInheritable Class DbCoreShared

        Public Enum QaeModeEnum
            Normal = 1
        End Enum

        Public Shared Sub SetDebugMode(libraryName As String, mode As DebugMode)
            ___BRDebug.DebugMode = mode
        End Sub

        ''' <summary>
        ''' True when the code is the ValidationCode setting of the program's configuration file.
        ''' </summary>
        Public Shared Function CheckValidationCode(code As String) As Boolean
            Dim expected As String = ConfigurationManager.AppSettings("ValidationCode")
            Return Not String.IsNullOrEmpty(expected) AndAlso String.Equals(code, expected, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared Function DisplayDatabaseSettingsAsync(database As MyriadDatabase, allowChanges As Boolean) As Task(Of Boolean)
            MessageBox.Show($"Database: {database.DatabaseName}{Environment.NewLine}Folder: {database.Folder}{Environment.NewLine}Stations: {database.Stations.Count}{Environment.NewLine}Preview bit rate: {database.DatabaseSettings.Media.PreviewBitRate}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            Return Task.FromResult(True)
        End Function

    End Class

    Public NotInheritable Class DatabaseFn

        Public Shared Function CheckDatabaseExists(connectionString As String, databaseName As String, silent As Boolean) As Boolean
            Try
                Using connection As New SqlConnection(connectionString)
                    connection.Open()
                    Using command As New SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE name = @name", connection)
                        command.Parameters.AddWithValue("@name", databaseName)
                        Return CInt(command.ExecuteScalar()) > 0
                    End Using
                End Using
            Catch ex As Exception
                ReportError($"checking that the database '{databaseName}' exists", ex, silent)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The connection string without a database, ending in ";" so that one can be appended.
        ''' </summary>
        Public Shared Function SanitiseConnectionString(connectionString As String) As String
            Dim builder As New SqlConnectionStringBuilder(connectionString)
            builder.Remove("Initial Catalog")
            Return builder.ConnectionString & ";"
        End Function

    End Class

    Public Class AudioFormat
        Public Property Format As MediaTransferFormatEnum
        Public Property BitRate As Integer
    End Class

    Public Class MediaSettings
        Public Property PreviewBitRate As Integer = 128

        Public Function GetAudioFormat(format As MediaTransferFormatEnum) As AudioFormat
            Return New AudioFormat With {.Format = format, .BitRate = PreviewBitRate}
        End Function
    End Class

    Public Class DatabaseSettings
        Public Property Media As New MediaSettings
    End Class

    Public Class SchedulingSettings
        Public Property AutoWarningsReportAfterMainLogImport As Boolean
        Public Property AutoWarningsReportAfterAdvertLogImport As Boolean
        Public Property RemoveLogEntriesAfterDays As Integer
    End Class

    Public Class StationSettings
        Public Property Scheduling As New SchedulingSettings
    End Class

    Public Class StationInfo
        Public Property StationId As Integer
        Public Property Name As String = ""
        Public Property IsEnabled As Boolean = True
        Public Property ParentStationId As Integer
        ''' <summary>
        ''' The station whose attributes this one uses; 0 for its own.
        ''' </summary>
        Public Property AttributesStationId As Integer
        Public Property StationSettings As New StationSettings

        Public Overrides Function ToString() As String
            Return $"{StationId}: {Name}"
        End Function
    End Class

    Public Class MyriadDatabase

        Public Event LogActionEvent(sender As MyriadDatabase, logItem As EventItem)

        Private ReadOnly _FileLocations As FileLocations
        Private ReadOnly _Logs As New Dictionary(Of Integer, MyriadLog)

        Public ReadOnly Property DatabaseName As String
        Public ReadOnly Property Folder As String
        Public ReadOnly Property Media As MyriadMedia
        Public ReadOnly Property Stations As New Dictionary(Of Integer, StationInfo)
        Public ReadOnly Property DatabaseSettings As New DatabaseSettings

        Public Sub New(owner As Object, fileLocations As FileLocations)
            _FileLocations = fileLocations
            Media = New MyriadMedia(Me)
        End Sub

        Public Function OpenDatabaseAsync(databaseName As String, connectionString As String, readOnlyMode As Boolean, silent As Boolean) As Task(Of Boolean)
            Try
                _DatabaseName = databaseName
                _Folder = Path.Combine(_FileLocations.Data, databaseName)
                Directory.CreateDirectory(_Folder)
                Dim stationsFile As String = Path.Combine(_Folder, "Stations.json")
                If File.Exists(stationsFile) Then
                    For Each station In JsonConvert.DeserializeObject(Of List(Of StationInfo))(File.ReadAllText(stationsFile))
                        Stations(station.StationId) = station
                    Next
                End If
                Return Task.FromResult(True)
            Catch ex As Exception
                ReportError($"opening the database '{databaseName}'", ex, silent)
                Return Task.FromResult(False)
            End Try
        End Function

        Public Sub CloseDatabase()
            _Logs.Clear()
        End Sub

        Public Function GetStationAttributesId(stationId As Integer) As Integer
            Dim station As StationInfo = Nothing
            If Stations.TryGetValue(stationId, station) AndAlso station.AttributesStationId > 0 Then Return station.AttributesStationId
            Return stationId
        End Function

        ''' <summary>
        ''' The station's log, the same object on every call; Nothing for an unknown station.
        ''' </summary>
        Public Function GetSharedPlayoutLog(stationId As Integer, silent As Boolean) As ILog
            If Not Stations.ContainsKey(stationId) Then Return Nothing
            If Not _Logs.ContainsKey(stationId) Then _Logs(stationId) = New MyriadLog(Me, Stations(stationId))
            Return _Logs(stationId)
        End Function

        Friend Sub OnLogAction(eventItem As EventItem)
            RaiseEvent LogActionEvent(Me, eventItem)
        End Sub

        Friend Shared Function ReadJson(Of T)(fileName As String) As T
            Return If(File.Exists(fileName), JsonConvert.DeserializeObject(Of T)(File.ReadAllText(fileName)), Nothing)
        End Function

        Friend Shared Sub WriteJson(fileName As String, value As Object)
            Directory.CreateDirectory(Path.GetDirectoryName(fileName))
            File.WriteAllText(fileName, JsonConvert.SerializeObject(value, Formatting.Indented))
        End Sub

    End Class

    Public Class MyriadMedia

        Public Class ImportSettings
            Public Property ForceItemTitle As String
            Public Property ForceFirstArtistName As String
            Public Property ForceItemDescription As String
            Public Property ForceDisplayAs As String
            Public Property ForceDisplayBy As String
            Public Property ForceItemType As MediaItemTypes?
            Public ReadOnly Property ForceAttributes As New List(Of ItemAttribute)

            Public Sub AddForceAttribute(attribute As ItemAttribute)
                ForceAttributes.Add(attribute)
            End Sub
        End Class

        Public Class ExportFileParams
            Public Property Progress As ProgressInfo
        End Class

        Public Class ImportMediaFileParams
            Public Property Progress As ProgressInfo
            Public Property Settings As New ImportSettings
        End Class

        Public Class ImportTransportFileParams
            Public Property Progress As ProgressInfo
        End Class

        Public Class ExportTransportFileParams
            Public Property Progress As ProgressInfo
            Public Property ExtraFiles As String() = {}
        End Class

        Public Class ReadItemStatusResult
            Public Property MediaId As Integer
            Public Property ItemTitle As String
        End Class

        Public Class ImportMediaFileResult
            Public Property Success As Boolean
        End Class

        Private Const ItemFile As String = "item.json"
        Private ReadOnly _Database As MyriadDatabase

        Friend Sub New(database As MyriadDatabase)
            _Database = database
        End Sub

        Private Function ItemFolder(mediaId As Integer) As String
            Return Path.Combine(_Database.Folder, "Media", mediaId.ToString)
        End Function

        Private Sub WriteItem(item As MediaItem)
            MyriadDatabase.WriteJson(Path.Combine(ItemFolder(item.MediaId), ItemFile), item)
        End Sub

        Public Function IsMediaIdValid(mediaId As Integer) As Boolean
            Return mediaId > 0
        End Function

        Public Function ReadItem(mediaId As Integer, silent As Boolean) As MediaItem
            Return MyriadDatabase.ReadJson(Of MediaItem)(Path.Combine(ItemFolder(mediaId), ItemFile))
        End Function

        Public Function ReadItemStatusAsync(mediaId As Integer, silent As Boolean) As Task(Of ReadItemStatusResult)
            Dim item As MediaItem = ReadItem(mediaId, silent)
            Return Task.FromResult(If(item Is Nothing, Nothing, New ReadItemStatusResult With {.MediaId = mediaId, .ItemTitle = item.ItemTitle}))
        End Function

        ''' <summary>
        ''' The item's audio file; "" when it has none.
        ''' </summary>
        Public Function ReadItemLocation(mediaId As Integer, locationType As LocationTypeEnum, silent As Boolean) As String
            Dim item As MediaItem = ReadItem(mediaId, silent)
            Return If(item Is Nothing OrElse item.AudioFileName = "", "", Path.Combine(ItemFolder(mediaId), item.AudioFileName))
        End Function

        Public Function ReadOrInsertArtistNameAsync(artistName As String, silent As Boolean) As Task(Of Integer)
            Dim artistsFile As String = Path.Combine(_Database.Folder, "Artists.txt")
            Dim names As List(Of String) = If(File.Exists(artistsFile), File.ReadAllLines(artistsFile).ToList, New List(Of String))
            Dim index As Integer = names.FindIndex(Function(n) n.Equals(artistName, StringComparison.OrdinalIgnoreCase))
            If index >= 0 Then Return Task.FromResult(index + 1)
            File.AppendAllText(artistsFile, artistName & Environment.NewLine)
            Return Task.FromResult(names.Count + 1)
        End Function

        Public Async Function ImportMediaFileAsync(mediaId As Integer, fileName As String, params As ImportMediaFileParams, silent As Boolean) As Task(Of ImportMediaFileResult)
            Try
                Dim settings As ImportSettings = params.Settings
                Dim item As New MediaItem With {
                    .MediaId = mediaId,
                    .AudioFileName = "audio" & Path.GetExtension(fileName),
                    .ItemTitle = If(settings.ForceItemTitle, Path.GetFileNameWithoutExtension(fileName)),
                    .ItemDescription = If(settings.ForceItemDescription, ""),
                    .DisplayAs = If(settings.ForceDisplayAs, ""),
                    .DisplayBy = If(settings.ForceDisplayBy, ""),
                    .ItemType = If(settings.ForceItemType, MediaItemTypes.Unknown)}
                item.Attributes.AddRange(settings.ForceAttributes)
                If Not String.IsNullOrEmpty(settings.ForceFirstArtistName) Then
                    item.Artists.Add(New ArtistInfo With {.ArtistName = settings.ForceFirstArtistName, .ArtistId = Await ReadOrInsertArtistNameAsync(settings.ForceFirstArtistName, silent)})
                End If
                Directory.CreateDirectory(ItemFolder(mediaId))
                File.Copy(fileName, Path.Combine(ItemFolder(mediaId), item.AudioFileName), True)
                WriteItem(item)
                Return New ImportMediaFileResult With {.Success = True}
            Catch ex As Exception
                ReportError($"importing '{fileName}' into media item {mediaId}", ex, silent)
                Return New ImportMediaFileResult
            End Try
        End Function

        Public Function ExportMediaFile(mediaId As Integer, fileName As String, params As ExportFileParams, silent As Boolean) As Boolean
            Dim audioFile As String = ReadItemLocation(mediaId, LocationTypeEnum.Primary, silent)
            If audioFile = "" Then Return False
            Try
                File.Copy(audioFile, fileName, True)
                Return True
            Catch ex As Exception
                ReportError($"exporting media item {mediaId} to '{fileName}'", ex, silent)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A transport file is a zip of the item's folder, with any extra files beside it.
        ''' </summary>
        Public Function ExportTransportFileAsync(mediaId As Integer, fileName As String, params As ExportTransportFileParams, silent As Boolean) As Task(Of Boolean)
            If ReadItem(mediaId, silent) Is Nothing Then Return Task.FromResult(False)
            Try
                File.Delete(fileName)
                ZipFile.CreateFromDirectory(ItemFolder(mediaId), fileName)
                Using archive As ZipArchive = ZipFile.Open(fileName, ZipArchiveMode.Update)
                    For Each extraFile As String In params.ExtraFiles
                        archive.CreateEntryFromFile(extraFile, Path.GetFileName(extraFile))
                    Next
                End Using
                Return Task.FromResult(True)
            Catch ex As Exception
                ReportError($"exporting media item {mediaId} to '{fileName}'", ex, silent)
                Return Task.FromResult(False)
            End Try
        End Function

        Public Function ImportTransportFileAsync(mediaId As Integer, fileName As String, params As ImportTransportFileParams, silent As Boolean) As Task(Of ImportMediaFileResult)
            Try
                Using archive As ZipArchive = ZipFile.OpenRead(fileName)
                    Dim item As MediaItem = JsonConvert.DeserializeObject(Of MediaItem)(New StreamReader(archive.GetEntry(ItemFile).Open).ReadToEnd)
                    Directory.CreateDirectory(ItemFolder(mediaId))
                    archive.GetEntry(item.AudioFileName)?.ExtractToFile(Path.Combine(ItemFolder(mediaId), item.AudioFileName), True)
                    item.MediaId = mediaId
                    WriteItem(item)
                End Using
                Return Task.FromResult(New ImportMediaFileResult With {.Success = True})
            Catch ex As Exception
                ReportError($"importing the transport file '{fileName}' into media item {mediaId}", ex, silent)
                Return Task.FromResult(New ImportMediaFileResult)
            End Try
        End Function

        Public Function DeleteItemAsync(mediaId As Integer, progress As ProgressInfo, silent As Boolean) As Task(Of Boolean)
            If ReadItem(mediaId, silent) Is Nothing Then Return Task.FromResult(False)
            Directory.Delete(ItemFolder(mediaId), True)
            Return Task.FromResult(True)
        End Function

        ''' <summary>
        ''' The source must exist and the destination must be free.
        ''' </summary>
        Public Function MoveItemAsync(sourceMediaId As Integer, destMediaId As Integer, progress As ProgressInfo, silent As Boolean) As Task(Of Boolean)
            Return CopyOrMoveAsync(sourceMediaId, destMediaId, True, silent)
        End Function

        Public Function CopyItemAsync(sourceMediaId As Integer, destMediaId As Integer, progress As ProgressInfo, silent As Boolean) As Task(Of Boolean)
            Return CopyOrMoveAsync(sourceMediaId, destMediaId, False, silent)
        End Function

        Private Function CopyOrMoveAsync(sourceMediaId As Integer, destMediaId As Integer, move As Boolean, silent As Boolean) As Task(Of Boolean)
            Dim item As MediaItem = ReadItem(sourceMediaId, silent)
            If item Is Nothing OrElse ReadItem(destMediaId, silent) IsNot Nothing Then Return Task.FromResult(False)
            Directory.CreateDirectory(ItemFolder(destMediaId))
            If item.AudioFileName <> "" Then File.Copy(Path.Combine(ItemFolder(sourceMediaId), item.AudioFileName), Path.Combine(ItemFolder(destMediaId), item.AudioFileName), True)
            item.MediaId = destMediaId
            WriteItem(item)
            If move Then Directory.Delete(ItemFolder(sourceMediaId), True)
            Return Task.FromResult(True)
        End Function

        Public Function GetPreviewFullFilename(mediaId As Integer, filePart As MediaFilePartFlags, format As MediaTransferFormatEnum) As String
            Return Path.Combine(_Database.Folder, "Previews", $"{mediaId}_{CInt(filePart)}.{format.ToString.ToLowerInvariant}")
        End Function

        ''' <summary>
        ''' True when the preview exists and is not older than the item's audio file.
        ''' </summary>
        Public Function CheckPreviewFileExistsAndIsUpToDate(mediaId As Integer, filePart As MediaFilePartFlags, format As MediaTransferFormatEnum) As Boolean
            Dim preview As String = GetPreviewFullFilename(mediaId, filePart, format)
            Dim source As String = ReadItemLocation(mediaId, LocationTypeEnum.Primary, True)
            Return File.Exists(preview) AndAlso source <> "" AndAlso File.GetLastWriteTimeUtc(preview) >= File.GetLastWriteTimeUtc(source)
        End Function

    End Class

    <Flags>
    Public Enum LogItemFlagsEnum
        NotDroppable = 1
        NotFadeable = 2
        AutoFill = 8
        HourSongsScheduled = 16
        HourAdvertsScheduled = 32
        InstantTrack = 128
        IsLocked = &H1000
        HourEdited = &H4000
    End Enum

    <Flags>
    Public Enum LogItemStatusEnum
        ItemEmpty = 1
        Unplayed = 2
        Deleted = 4
        Dropped = 16
    End Enum

    Public Enum LogItemChainTypeEnum
        NoChain = 0
        Chained = 50
        Sweeper = 100
    End Enum

    ''' <summary>
    ''' A sequence base is the hour key year*1000000 + month*10000 + day*100 + hour of a UTC time.
    ''' </summary>
    Public Class LogItemSequence

        Public Property SequenceBase As Integer
        ''' <summary>
        ''' The item's position in its hour.
        ''' </summary>
        Public Property Sequence As Integer

        Public Sub New(sequenceBase As Integer, sequence As Integer)
            Me.SequenceBase = sequenceBase
            Me.Sequence = sequence
        End Sub

        Public ReadOnly Property SequenceBaseDateTimeUtc As Date
            Get
                Return GetUtcDateTimeFromSequenceBase(SequenceBase)
            End Get
        End Property

        ''' <summary>
        ''' A local time is converted to UTC first; an unspecified one is taken as UTC.
        ''' </summary>
        Public Shared Function GetSequenceBaseFromUtcDateTime(value As Date) As Integer
            If value.Kind = DateTimeKind.Local Then value = value.ToUniversalTime
            Return value.Year * 1000000 + value.Month * 10000 + value.Day * 100 + value.Hour
        End Function

        Public Shared Function GetUtcDateTimeFromSequenceBase(sequenceBase As Integer) As Date
            Return New Date(sequenceBase \ 1000000, sequenceBase \ 10000 Mod 100, sequenceBase \ 100 Mod 100, sequenceBase Mod 100, 0, 0, DateTimeKind.Utc)
        End Function

    End Class

    Public Class LogItem

        Public Class EndTrigger
            Public Property State As HardwareServiceCore5.HardwareLineStateEnum
            Public Property ButtonNumber As Integer

            Public Sub New()
            End Sub

            Public Sub New(state As HardwareServiceCore5.HardwareLineStateEnum, buttonNumber As Integer)
                Me.State = state
                Me.ButtonNumber = buttonNumber
            End Sub
        End Class

        <JsonProperty> Private _Information(6) As Single
        <JsonProperty> Private _InformationString As String() = {"", "", "", "", "", "", ""}

        Public Property SequenceBase As Integer
        Public Property ItemNumber As Integer
        Public Property ItemType As MyriadItemTypes
        Public Property ChainType As LogItemChainTypeEnum
        Public Property ItemFlags As LogItemFlagsEnum
        Public Property ItemStatus As LogItemStatusEnum
        Public Property EstimatedStartDateTimeUtc As Date
        Public Property ReferenceDateTimeUtc As Date
        Public Property PlayedDateTime As Date
        Public Property ReferenceLength As TimeSpan
        Public Property ActualLength As TimeSpan
        Public Property ExtroOffset As TimeSpan
        Public Property PlayingLocation As Integer
        Public Property MediaId As Integer
        Public Property MediaItem As MediaItem
        Public Property ItemReference As String = ""
        Public Property ItemTitle As String = ""
        Public Property ItemTitleId As Integer
        Public Property ExtSchedulerReference As String = ""
        Public Property Artists As New List(Of ArtistInfo)
        Public Property VolumePoints As New List(Of MediaVolumePoint)
        Public Property EndTriggers As New List(Of EndTrigger)
        Public Property Notes As New List(Of ItemNote)
        Public Property ScheduledAttributes As New List(Of ItemAttribute)

        ''' <summary>
        ''' Numbered 1 to 6.
        ''' </summary>
        Public Property Information(index As Integer) As Single
            Get
                Return _Information(index)
            End Get
            Set(value As Single)
                _Information(index) = value
            End Set
        End Property

        Public Property InformationString(index As Integer) As String
            Get
                Return _InformationString(index)
            End Get
            Set(value As String)
                _InformationString(index) = value
            End Set
        End Property

        Public ReadOnly Property SequenceBaseDateTimeUtc As Date
            Get
                Return LogItemSequence.GetUtcDateTimeFromSequenceBase(SequenceBase)
            End Get
        End Property

        Public Sub AddArtist(artistId As Integer, artistName As String)
            Artists.Add(New ArtistInfo With {.ArtistId = artistId, .ArtistName = artistName})
        End Sub

        ''' <summary>
        ''' Sets the first scheduled attribute of the type, replacing any earlier one.
        ''' </summary>
        Public Sub SetFirstScheduledAttribute(attributeId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, value As Integer)
            ScheduledAttributes.RemoveAll(Function(a) a.AttributeType = attributeType)
            ScheduledAttributes.Add(New ItemAttribute(attributeId, attributeType, 1, value))
        End Sub

    End Class

    Public Class LogItems
        Inherits List(Of LogItem)
    End Class

    Public Class AutoHookParams
        Public Enum SelectionModeEnum
            [Default] = 0
        End Enum

        Public Property NumberItems As Long
        Public Property SelectionMode As SelectionModeEnum
        Public Property NumberHours As Long
        Public Property StartMediaId As Integer
        Public Property SeparatorMediaId As Integer
        Public Property EndMediaId As Integer
        Public Property AlternateMediaId As Integer
    End Class

    Public NotInheritable Class AutoSchedule
        Public Class AutoScheduleParams
            Public Enum ReasonEnum
                AdvertLogMerge = 6
            End Enum
        End Class
    End Class

    Public Interface ILog

        ''' <summary>
        ''' The first item of an hour (ItemType 98); its hour mode is the item's Information(1).
        ''' </summary>
        Class HourStartItem
            Public Property SequenceBase As Integer
            Public Property HourStartDateTimeUtc As Date
            Public Property Reference As LogItemSequence
            Public Property CreatedDateTime As Date
            Public Property HourFlags As LogItemFlagsEnum
            Public Property ShowTitle As String = ""
            Public Property HourMode As DbCoreShared.QaeModeEnum

            Public Sub New()
            End Sub

            Public Sub New(logItem As LogItem)
                SequenceBase = logItem.SequenceBase
                HourStartDateTimeUtc = logItem.SequenceBaseDateTimeUtc
                Reference = New LogItemSequence(logItem.SequenceBase, 0)
                HourFlags = logItem.ItemFlags
                ShowTitle = logItem.ItemTitle
                HourMode = CType(logItem.Information(1), DbCoreShared.QaeModeEnum)
            End Sub

            Public ReadOnly Property IsEdited As Boolean
                Get
                    Return HourFlags.HasFlag(LogItemFlagsEnum.HourEdited)
                End Get
            End Property

            Public Function GetAsLogItem() As LogItem
                Dim item As New LogItem With {.ItemType = MyriadItemTypes.HourStart, .SequenceBase = SequenceBase, .ReferenceDateTimeUtc = HourStartDateTimeUtc,
                                              .ItemFlags = HourFlags, .ItemTitle = ShowTitle}
                item.Information(1) = HourMode
                Return item
            End Function
        End Class

    End Interface

    ''' <summary>
    ''' A station's log: an hour a file, named after its sequence base.
    ''' </summary>
    Public Class MyriadLog
        Implements ILog

        Public Enum ImportLogReportingEnum
            None = 0
            ShowReport = 1
        End Enum

        Public Class DeleteHoursParams
            Public Enum DeleteHoursReasonEnum
                Removed = 0
                Replaced = 1
                Expired = 2
            End Enum

            Public Property FirstHourUtc As Date
            Public Property LastHourUtc As Date
            Public Property Reason As DeleteHoursReasonEnum
        End Class

        Public Class MergeAdvertLogsParams
            Public ReadOnly Property StartUtc As Date
            Public ReadOnly Property EndUtc As Date

            Public Sub New(startUtc As Date, endUtc As Date, replaceExisting As Boolean, advertLogFile As String, reason As AutoSchedule.AutoScheduleParams.ReasonEnum)
                Me.StartUtc = startUtc
                Me.EndUtc = endUtc
            End Sub
        End Class

        Public Class MergeAdvertLogResult
            Public Property Success As Boolean
            Public Property HoursMerged As Integer
        End Class

        Public Class RemoveAdvertsParams
            Public ReadOnly Property StartUtc As Date
            Public ReadOnly Property EndUtc As Date

            Public Sub New(startUtc As Date, endUtc As Date, includeSplitAdverts As Boolean, categories As List(Of Integer))
                Me.StartUtc = startUtc
                Me.EndUtc = endUtc
            End Sub
        End Class

        Public Class RemoveAdvertsResult
            Public Property Success As Boolean
            Public Property ItemsRemoved As Integer
        End Class

        Private ReadOnly _Database As MyriadDatabase
        Private ReadOnly _Station As StationInfo

        Friend Sub New(database As MyriadDatabase, station As StationInfo)
            _Database = database
            _Station = station
        End Sub

        Public ReadOnly Property StationId As Integer
            Get
                Return _Station.StationId
            End Get
        End Property

        Public ReadOnly Property StationSettings As StationSettings
            Get
                Return _Station.StationSettings
            End Get
        End Property

        Private Function HourFile(sequenceBase As Integer) As String
            Return Path.Combine(_Database.Folder, "Log", StationId.ToString, sequenceBase & ".json")
        End Function

        Private Function ReadHour(sequenceBase As Integer) As LogItems
            Return MyriadDatabase.ReadJson(Of LogItems)(HourFile(sequenceBase))
        End Function

        ''' <summary>
        ''' The sequence bases of the hours in the log, in order.
        ''' </summary>
        Private Function HourBases() As List(Of Integer)
            Dim folder As String = Path.GetDirectoryName(HourFile(0))
            If Not Directory.Exists(folder) Then Return New List(Of Integer)
            Return Directory.GetFiles(folder, "*.json").Select(Function(f) CInt(Path.GetFileNameWithoutExtension(f))).OrderBy(Function(b) b).ToList
        End Function

        Private Function HourBasesBetween(firstUtc As Date, lastUtc As Date) As List(Of Integer)
            Dim first As Integer = LogItemSequence.GetSequenceBaseFromUtcDateTime(firstUtc)
            Dim last As Integer = LogItemSequence.GetSequenceBaseFromUtcDateTime(lastUtc)
            Return HourBases.Where(Function(b) b >= first AndAlso b <= last).ToList
        End Function

        Private Sub AddHistory(text As String, Optional status As EventItem.DirectoryEventStatusEnum = EventItem.DirectoryEventStatusEnum.Success)
            Dim historyFile As String = Path.Combine(Path.GetDirectoryName(HourFile(0)), "History.txt")
            Directory.CreateDirectory(Path.GetDirectoryName(historyFile))
            File.AppendAllText(historyFile, $"{Date.UtcNow:o}{vbTab}{status}{vbTab}{text}{Environment.NewLine}")
            _Database.OnLogAction(New EventItem With {.Text = $"Station {StationId}: {text}", .Status = status})
        End Sub

        Public Function ReadHourStartItem(hourStartUtc As Date, silent As Boolean) As ILog.HourStartItem
            Dim items As LogItems = ReadHour(LogItemSequence.GetSequenceBaseFromUtcDateTime(hourStartUtc))
            Return If(items Is Nothing OrElse items.Count = 0, Nothing, New ILog.HourStartItem(items(0)))
        End Function

        ''' <summary>
        ''' The sequence of the item after the one given: in the same hour, or the first of the next
        ''' hour; a sequence base of 0 when there is none.
        ''' </summary>
        Public Function ReadNextItemSequence(reference As LogItemSequence) As LogItemSequence
            Dim items As LogItems = ReadHour(reference.SequenceBase)
            If items IsNot Nothing AndAlso reference.Sequence + 1 < items.Count Then Return New LogItemSequence(reference.SequenceBase, reference.Sequence + 1)
            Return New LogItemSequence(HourBases.FirstOrDefault(Function(b) b > reference.SequenceBase), 0)
        End Function

        Public Function ReadFirstSequence() As LogItemSequence
            Return New LogItemSequence(HourBases.FirstOrDefault, 0)
        End Function

        Public Function ReadLastSequence() As LogItemSequence
            Return New LogItemSequence(HourBases.LastOrDefault, 0)
        End Function

        ''' <summary>
        ''' Stores the items as the hour; False when the hour is already in the log.
        ''' </summary>
        Public Function AddHour(hourStartUtc As Date, items As LogItems, renumberItems As Boolean, historyText As String, markEdited As Boolean, silent As Boolean) As Boolean
            Dim sequenceBase As Integer = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourStartUtc)
            If File.Exists(HourFile(sequenceBase)) Then Return False
            Dim hour As New LogItems
            hour.AddRange(items)
            For index As Integer = 0 To hour.Count - 1
                hour(index).SequenceBase = sequenceBase
                If renumberItems Then hour(index).ItemNumber = index
            Next
            If markEdited AndAlso hour.Count > 0 Then hour(0).ItemFlags = hour(0).ItemFlags Or LogItemFlagsEnum.HourEdited
            Try
                MyriadDatabase.WriteJson(HourFile(sequenceBase), hour)
            Catch ex As Exception
                ReportError($"adding the hour {hourStartUtc:u}", ex, silent)
                Return False
            End Try
            AddHistory($"Hour {hourStartUtc:u} added: {historyText}")
            Return True
        End Function

        Public Function DeleteHourAsync(hourStartUtc As Date, progress As ProgressInfo, reason As DeleteHoursParams.DeleteHoursReasonEnum, silent As Boolean) As Task(Of Boolean)
            Dim hourFileName As String = HourFile(LogItemSequence.GetSequenceBaseFromUtcDateTime(hourStartUtc))
            If Not File.Exists(hourFileName) Then Return Task.FromResult(False)
            File.Delete(hourFileName)
            AddHistory($"Hour {hourStartUtc:u} deleted ({reason})")
            Return Task.FromResult(True)
        End Function

        Public Function DeleteHoursAsync(params As DeleteHoursParams, reporting As ImportLogReportingEnum, progress As ProgressInfo) As Task(Of Boolean)
            For Each sequenceBase As Integer In HourBasesBetween(params.FirstHourUtc, params.LastHourUtc)
                File.Delete(HourFile(sequenceBase))
            Next
            AddHistory($"Hours {params.FirstHourUtc:u} to {params.LastHourUtc:u} deleted ({params.Reason})")
            Return Task.FromResult(True)
        End Function

        Public Sub LogActionWithDatesToHistory(eventId As SecurityLogging.ScheduledLogEventIdsEnum, startDate As Date, endDate As Date, text As String, status As EventItem.DirectoryEventStatusEnum)
            AddHistory($"{eventId} {startDate:g} to {endDate:g}: {text}", status)
        End Sub

        Private Shared Function IsAdvert(item As LogItem) As Boolean
            Return item.ItemType = MyriadItemTypes.AdvertItem OrElse item.ItemType = MyriadItemTypes.SplitAdvertItem
        End Function

        ''' <summary>
        ''' In each hour of the range that has an advert log, the adverts are replaced by those of
        ''' the advert log.
        ''' </summary>
        Public Function MergeAdvertLogAsync(params As MergeAdvertLogsParams, reporting As ImportLogReportingEnum, progress As ProgressInfo) As Task(Of MergeAdvertLogResult)
            Dim result As New MergeAdvertLogResult With {.Success = True}
            For Each sequenceBase As Integer In HourBasesBetween(params.StartUtc, params.EndUtc)
                Dim adverts As LogItems = MyriadDatabase.ReadJson(Of LogItems)(Path.Combine(_Database.Folder, "AdvertLogs", StationId.ToString, sequenceBase & ".json"))
                If adverts Is Nothing Then Continue For
                Dim hour As LogItems = ReadHour(sequenceBase)
                hour.RemoveAll(AddressOf IsAdvert)
                adverts.ForEach(Sub(a) a.SequenceBase = sequenceBase)
                hour.AddRange(adverts)
                MyriadDatabase.WriteJson(HourFile(sequenceBase), hour)
                result.HoursMerged += 1
            Next
            AddHistory($"Advert logs merged into {result.HoursMerged} hours, {params.StartUtc:u} to {params.EndUtc:u}")
            Return Task.FromResult(result)
        End Function

        Public Function RemoveAdvertsAsync(params As RemoveAdvertsParams, progress As ProgressItem, silent As Boolean) As Task(Of RemoveAdvertsResult)
            Dim result As New RemoveAdvertsResult With {.Success = True}
            For Each sequenceBase As Integer In HourBasesBetween(params.StartUtc, params.EndUtc)
                Dim hour As LogItems = ReadHour(sequenceBase)
                Dim removed As Integer = hour.RemoveAll(AddressOf IsAdvert)
                If removed > 0 Then MyriadDatabase.WriteJson(HourFile(sequenceBase), hour)
                result.ItemsRemoved += removed
            Next
            AddHistory($"{result.ItemsRemoved} adverts removed, {params.StartUtc:u} to {params.EndUtc:u}")
            Return Task.FromResult(result)
        End Function

    End Class

    Public Class Preferences

        Public Property LoginName As String

        ''' <summary>
        ''' The user's preferences file in the folder given, made when there is none; Nothing when it
        ''' can't be read or made.
        ''' </summary>
        Public Shared Function LoadUserPreferences(loginName As String, folder As String, silent As Boolean) As Preferences
            Dim preferencesFile As String = Path.Combine(folder, loginName & ".json")
            Try
                Dim result As Preferences = MyriadDatabase.ReadJson(Of Preferences)(preferencesFile)
                If result Is Nothing Then
                    result = New Preferences With {.LoginName = loginName}
                    MyriadDatabase.WriteJson(preferencesFile, result)
                End If
                Return result
            Catch ex As Exception
                ReportError($"loading the preferences '{preferencesFile}'", ex, silent)
                Return Nothing
            End Try
        End Function

    End Class

    Public Class MyriadPermissions

        Public Class FavouritesPermissions
            Public Property CanEditPersonal As Boolean
            Public Property CanEditShared As Boolean
        End Class

        Public Property Favourites As New FavouritesPermissions

        ''' <summary>
        ''' Adds the name of each granted permission to the list.
        ''' </summary>
        Public Sub SyncMyriadPermissionsToPermissions(permissions As PermissionsList)
            If Favourites.CanEditPersonal Then permissions.Add("Favourites.CanEditPersonal")
            If Favourites.CanEditShared Then permissions.Add("Favourites.CanEditShared")
        End Sub

    End Class

    Public Class MyriadUser
        Public Property Name As String
        Public Property LoginName As String
        Public Property Preferences As Preferences
        Public Property PermissionsCollection As PermissionsList
        Public Property MyriadPermissions As New MyriadPermissions
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore5.Ui

    Public NotInheritable Class DbCoreUiShared
        Public Shared Sub SetDebugMode(libraryName As String, mode As DebugMode)
            ___BRDebug.DebugMode = mode
        End Sub
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore5.Ui.Reports

    Public NotInheritable Class ScheduledLog

        ''' <summary>
        ''' A plain report of the hours of the range that are missing from the log.
        ''' </summary>
        Public Shared Sub RunScheduleWarningsReport(owner As Window, playoutLog As MyriadLog, startUtc As Date, endUtc As Date, onlyWhenWarnings As Boolean)
            Dim missing As New List(Of String)
            Dim hourUtc As Date = startUtc.Date.AddHours(startUtc.Hour)
            While hourUtc <= endUtc
                If playoutLog.ReadHourStartItem(hourUtc, True) Is Nothing Then missing.Add(hourUtc.ToLocalTime.ToString("g"))
                hourUtc = hourUtc.AddHours(1)
            End While
            If missing.Count = 0 AndAlso onlyWhenWarnings Then Exit Sub
            Dim text As String = If(missing.Count = 0, "No warnings.", "Hours missing from the log:" & Environment.NewLine & String.Join(Environment.NewLine, missing))
            If owner Is Nothing Then
                MessageBox.Show(text, $"Schedule warnings: station {playoutLog.StationId}", MessageBoxButton.OK, MessageBoxImage.Warning)
            Else
                MessageBox.Show(owner, text, $"Schedule warnings: station {playoutLog.StationId}", MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore5.Media.Previews

    ''' <summary>
    ''' There is no audio encoder here: the preview is a copy of the source audio.
    ''' </summary>
    Public Class PreviewAudioFileCreator

        Public Class CreatePreviewFileParams
            Public Property SourceFile As String
            Public Property DestFile As String
            Public Property FilePart As MediaFilePartFlags
            Public Property BitRate As Integer
        End Class

        Public Property Progress As ProgressInfo

        ''' <summary>
        ''' The preview file's name, or "" when there is no source.
        ''' </summary>
        Public Function CreatePreview(params As CreatePreviewFileParams) As String
            If Not File.Exists(params.SourceFile) Then Return ""
            Directory.CreateDirectory(Path.GetDirectoryName(params.DestFile))
            File.Copy(params.SourceFile, params.DestFile, True)
            Return params.DestFile
        End Function

    End Class

End Namespace
