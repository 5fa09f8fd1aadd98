' Runs one command-line action against the media database and then ends the process with a numeric
' exit code that reports the outcome. Startup reads the switches, checks the validation code and
' the action, loads the shared settings profile, opens the directory database and then the v5
' database, and hands off to one action method. Each action reads its own switches from the raw
' command line, checks them, and returns an ExitCodesEnum value that Startup passes to Shutdown.
' The actions share several fields set by Startup: the open database, the optional progress
' window, the station id and the silent flag, so they can only run after Startup has set them. The
' log actions also read a v4 database and record metrics, and database log events are forwarded to
' the directory database once it is open.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows

Imports GaldeLio.Common5
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadCore5.DataLocations
Imports GaldeLio.MyriadCore5.Media
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Media.Previews
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Application object whose Startup handler does all of the work. Every return from Startup calls
''' Shutdown first, so the process ends with the exit code chosen there rather than waiting for a
''' window to close.
''' </summary>
Friend Class Application
    ''' <summary>
    ''' Created only when the action is one of the four log actions, through _addToSummary in
    ''' Startup. SyncLogAsync calls it without a null check. That holds because SendLog and
    ''' RemoveLog both set that flag before the action runs.
    ''' </summary>
    Friend AppMetrics As Metrics

    ''' <summary>
    ''' Set when "/silent" appears anywhere in the command line. It is passed to the library calls
    ''' as their silent argument and picks the settings reporting level. The tool's own MessageBox
    ''' calls do not check it and show in either case.
    ''' </summary>
    Private _CMDLineSilent As Boolean
    ''' <summary>
    ''' Nothing unless "/showProgress" was given, so every use is guarded by a null check or "?.".
    ''' Before each message box, Topmost is set to False so the box is not covered by this window.
    ''' </summary>
    Private _ProgressWindow As ProgressBarWindow

    ''' <summary>
    ''' Profile settings loaded in Startup. Their FileLocations supply the SQL connection string
    ''' used for the directory, v5 and v4 databases, and the optional custom directory database
    ''' name.
    ''' </summary>
    Private _SharedSettings As MyriadDatabaseCore5.SharedSettings

    ''' <summary>
    ''' Application name passed, together with the product id below, into the ProductInfo that the
    ''' directory database is built with in Startup.
    ''' </summary>
    Friend Const MYRIAD_DIRECTORY_APPNAME As String = "Myriad SE Utility v5"
    Friend Const MYRIADPLAYOUT_PRODUCT_ID As Integer = 10105

    ''' <summary>
    ''' The Description texts are shown as the progress window's multi-line caption through
    ''' EnumFunctions.EnumDescription. Move and copy add the source and destination ids after that
    ''' text. Unknown is the value before Startup matches the "/action" switch, and it never reaches
    ''' the dispatch because an unmatched action exits first.
    ''' </summary>
    Friend Enum ActionModeEnum
        Unknown
        <Description("Send hours to Log")> SendLog
        <Description("Remove hours from Log")> RemoveLog
        <Description("Merge Advert Logfiles into the Log")> MergeAdvertLog
        <Description("Remove Adverts from ad breaks in the Log")> RemoveAdvertsFromLog

        <Description("Delete Media item")> DeleteMedia
        <Description("Move Media item")> MoveMedia
        <Description("Copy Media item")> CopyMedia
        <Description("Import a Media file")> ImportMediaFile
        <Description("Import a Transport file")> ImportTransportFile
        <Description("Export a Media file")> ExportMediaFile
        <Description("Export a Transport file")> ExportTransportFile
        <Description("Display Database Settings")> DisplayDatabaseSettings
        <Description("Create Media Preview File")> CreateMediaPreviewFile
    End Enum
    ''' <summary>
    ''' Assigned only after the directory database has opened, and reset to Nothing after it is
    ''' closed at the end of Startup. While it is Nothing, AddEventToDirectoryAsync drops any events
    ''' it receives.
    ''' </summary>
    Friend Property DirectoryDatabase As DirectoryDatabase
    ''' <summary>
    ''' Declared WithEvents, so assigning the new database object in Startup connects the
    ''' LogActionEvent handler below. Events raised before that assignment cannot reach it.
    ''' </summary>
    Private WithEvents _MyriadDatabase As MyriadDatabaseCore5.MyriadDatabase

    ''' <summary>
    ''' Forwards each non-null log event from the database to the directory database. The call is
    ''' not awaited because AddEventToDirectoryAsync is an Async Sub.
    ''' </summary>
    Private Sub _MyriadDatabase_LogActionEvent(sender As MyriadDatabaseCore5.MyriadDatabase, logItem As EventItem) Handles _MyriadDatabase.LogActionEvent
        If logItem Is Nothing = False Then AddEventToDirectoryAsync(logItem)
    End Sub

    Public ReadOnly Property MyriadDatabase As MyriadDatabaseCore5.MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
    End Property

    ''' <summary>
    ''' -1 means "/stationId" was absent or empty, which the log actions reject with NoStationId. A
    ''' non-numeric value becomes 0 through Val. That passes the negative check but then has to
    ''' match a station key.
    ''' </summary>
    Private _StationId As Integer = -1

    ''' <summary>
    ''' Set once by the action switch in Startup. It chooses which action method runs and, for the
    ''' log actions, which branch of SyncLogAsync runs.
    ''' </summary>
    Friend Property ActionMode As ActionModeEnum = ActionModeEnum.Unknown

    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            ' Builds a new AssemblyInfo for the running assembly on each read, so repeated reads
            ' give equal but separate objects.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

    ''' <summary>
    ''' Exports one media item to the file named by "/filename". Checks run in this order: file
    ''' name, media id, then whether the id exists. Each failure lowers the progress window, shows a
    ''' message and returns its own exit code before any export work starts. This is the only action
    ''' called without Await, because the library export used here returns a Boolean directly.
    ''' </summary>
    Private Function ExportMediaFile() As ExitCodesEnum
        ___BRDebug.EnterMethod()
        Dim fileName As String = GetStringSection2(Environment.CommandLine, "/filename", "=", False, " ", True)
        If fileName = "" Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show("No Media file was specified to Export to, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("No Media file specified")
            Return ExitCodesEnum.NoFileName
        End If

        ' Val turns a missing or non-numeric "/mediaId" into 0, so "/mediaId=abc" takes the
        ' NoMediaId branch below, the same as leaving the switch out.
        Dim mediaId As Integer = CInt(Val(GetStringSection2(Environment.CommandLine, "/mediaId", "=", False, " ", True)))
        If mediaId = 0 Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show("No Media ID was specified to Export, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("No media item specified")
            Return ExitCodesEnum.NoMediaId
        End If
        ' Only non-zero ids reach this existence check. A non-zero id that the media store does
        ' not know returns InvalidMediaId and names the id in the message.
        If Not _MyriadDatabase.Media.IsMediaIdValid(mediaId) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show($"The Media ID ({mediaId.ToString}) was not valid, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("invalid media id specified " & mediaId.ToString)
            Return ExitCodesEnum.InvalidMediaId
        End If

        With _MyriadDatabase
            Dim exportParams As New MyriadMedia.ExportFileParams
            With exportParams
                ' Handing over the progress window's Progress object lets the export report onto
                ' the same display. Without the window the params keep their default Progress.
                If _ProgressWindow Is Nothing = False Then .Progress = _ProgressWindow.Progress
            End With
            ' The Boolean from the library export is the whole outcome: True maps to Success and
            ' False to ActionFailed. No other exit code can come from this step.
            If .Media.ExportMediaFile(mediaId, fileName, exportParams, _CMDLineSilent) Then
                ___BRDebug.ExitMethod("Success")
                Return ExitCodesEnum.Success
            Else
                ___BRDebug.ExitMethod("Failed")
                Return ExitCodesEnum.ActionFailed
            End If
        End With
    End Function

    ''' <summary>
    ''' Builds the preview audio file for one media item. It is called by Startup for the
    ''' CreateMediaPreviewFile action and by ImportMediaFileAsync after a successful import with
    ''' "/CreateMediaPreview". The id is passed in rather than read here, so both callers share one
    ''' set of checks. An up-to-date preview counts as success without rebuilding.
    ''' </summary>
    Private Function CreateMediaPreviewFile(mediaId As Integer) As ExitCodesEnum
        ___BRDebug.EnterMethod()
        If mediaId = 0 Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show("No Media ID was specified to create the preview file for, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("No media item specified")
            Return ExitCodesEnum.NoMediaId
        End If
        If Not _MyriadDatabase.Media.IsMediaIdValid(mediaId) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show($"The Media ID ({mediaId.ToString}) was not valid, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("invalid media id specified " & mediaId.ToString)
            Return ExitCodesEnum.InvalidMediaId
        End If

        ' Adds a new action line to the progress display, so the success value set later in this
        ' method marks this line and not the loading line from Startup.
        If _ProgressWindow Is Nothing = False Then _ProgressWindow.Progress.AddAction("Creating preview file")
        With _MyriadDatabase
            ' The "?." leaves Progress as Nothing when there is no progress window, so the creator
            ' gets no progress target in silent or windowless runs.
            Dim previewCreator As New PreviewAudioFileCreator With {.Progress = _ProgressWindow?.Progress}
            Dim previewFormat As MediaTransferFormatEnum = CType(1, MediaTransferFormatEnum)
            ' Enum.TryParse sets its output to the enum's zero value when parsing fails. The
            ' fallback therefore has to be assigned again here, or a missing or bad
            ' "/PreviewFormat" would leave the zero format instead of the default of 1. TryParse
            ' also accepts numeric text.
            If Not [Enum].TryParse(Of MediaTransferFormatEnum)(GetStringSection2(Environment.CommandLine, "/PreviewFormat", "=", False, " ", True), previewFormat) Then
                previewFormat = CType(1, MediaTransferFormatEnum)
            End If

            ' The preview is skipped only when "/force" is absent and the existing preview is
            ' reported current for this format. With "/force" present the preview is always
            ' rebuilt.
            If Environment.CommandLine.IndexOf("/force", StringComparison.InvariantCultureIgnoreCase) < 0 AndAlso .Media.CheckPreviewFileExistsAndIsUpToDate(mediaId, CType(8, MediaFilePartFlags), previewFormat) Then
                ___BRDebug.ExitMethod("Already exists and is up to date")
                Return ExitCodesEnum.Success
            End If

            Dim previewParams As New PreviewAudioFileCreator.CreatePreviewFileParams
            ' The source comes from the item's location of type 0. The destination name, the
            ' file-part value and the bit rate are all taken for the same previewFormat and
            ' file-part value as the check above, so the check and the build refer to the same
            ' file.
            previewParams.SourceFile = _MyriadDatabase.Media.ReadItemLocation(mediaId, CType(0, LocationTypeEnum), _CMDLineSilent)
            previewParams.DestFile = _MyriadDatabase.Media.GetPreviewFullFilename(mediaId, CType(8, MediaFilePartFlags), previewFormat)
            previewParams.FilePart = CType(8, MediaFilePartFlags)
            ' The bit rate comes from the database's audio format settings for the chosen preview
            ' format. A different "/PreviewFormat" therefore changes both the file name and the
            ' encoding rate.
            previewParams.BitRate = MyriadDatabase.DatabaseSettings.Media.GetAudioFormat(previewFormat).BitRate
            Try
                Dim previewFile As String = previewCreator.CreatePreview(previewParams)
                If _ProgressWindow Is Nothing = False Then
                    ' A non-empty returned path marks the progress line with the value that other
                    ' success paths use, and an empty or Nothing path marks it with the other
                    ' value.
                    _ProgressWindow.Progress.CurrentActionSuccess = If(previewFile > "", CType(1, ProgressItem.SuccessEnum), CType(2, ProgressItem.SuccessEnum))
                End If
                ' In Visual Basic a Nothing string compares as empty, so a Nothing result fails
                ' this test and returns ActionFailed, the same as an empty string.
                If previewFile > "" Then
                    ___BRDebug.ExitMethod("Success")
                    Return ExitCodesEnum.Success
                Else
                    ___BRDebug.ExitMethod("Failed")
                    Return ExitCodesEnum.ActionFailed
                End If
            Catch ex As Exception
                ' Any exception from the creator is reported with the destination file name and
                ' becomes ActionFailed. The silent flag is passed on so the error report can be
                ' suppressed.
                ___BRDebug.ReportError($"creating the preview file '{previewParams.DestFile}'", ex, _CMDLineSilent)
                Return ExitCodesEnum.ActionFailed
            End Try
        End With
    End Function

    ''' <summary>
    ''' Imports a media file into an existing media id. It checks the file name, that the file
    ''' exists, the media id and that the id is valid, in that order. It then applies any forced
    ''' metadata from the switches, deletes the item's current content if it has any, and imports
    ''' the file. With "/CreateMediaPreview" a preview is then built after a successful import.
    ''' </summary>
    Private Async Function ImportMediaFileAsync() As Task(Of ExitCodesEnum)
        ___BRDebug.EnterMethod()
        ' Holds the import's success flag until after the With block, so the preview step cannot
        ' change the exit code.
        Dim success As Boolean = True
        Dim fileName As String = GetStringSection2(Environment.CommandLine, "/filename", "=", False, " ", True)
        If fileName = "" Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show("No Media file was specified to import, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("No media file specified")
            Return ExitCodesEnum.NoFileName
        End If
        ' The file is checked before the media id, so a bad path reports FileNotFound even when
        ' the id is also missing.
        If Not ___BRGeneral.CheckFileExists(fileName) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show($"The file '{fileName}' does not exist, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("file not found")
            Return ExitCodesEnum.FileNotFound
        End If

        Dim mediaId As Integer = CInt(Val(GetStringSection2(Environment.CommandLine, "/mediaId", "=", False, " ", True)))
        If mediaId = 0 Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show("No Media ID was specified to import into, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("No media item specified")
            Return ExitCodesEnum.NoMediaId
        End If
        If Not _MyriadDatabase.Media.IsMediaIdValid(mediaId) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show($"The Media ID ({mediaId.ToString}) was not valid, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("invalid media id specified " & mediaId.ToString)
            Return ExitCodesEnum.InvalidMediaId
        End If

        With _MyriadDatabase
            Dim importParams As New MyriadMedia.ImportMediaFileParams
            With importParams
                If _ProgressWindow Is Nothing = False Then .Progress = _ProgressWindow.Progress
                ' Each override is set only when its switch appears in the command line. An absent
                ' switch leaves the library's default behaviour, while a present but empty switch
                ' forces an empty value.
                If Environment.CommandLine.IndexOf("/ItemTitle", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    .Settings.ForceItemTitle = GetStringSection2(Environment.CommandLine, "/ItemTitle", "=", False, " ", True)
                End If
                If Environment.CommandLine.IndexOf("/artist", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    .Settings.ForceFirstArtistName = GetStringSection2(Environment.CommandLine, "/artist", "=", False, " ", True)
                End If
                If Environment.CommandLine.IndexOf("/itemDescription", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    .Settings.ForceItemDescription = GetStringSection2(Environment.CommandLine, "/itemDescription", "=", False, " ", True)
                End If
                If Environment.CommandLine.IndexOf("/DisplayAs", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    .Settings.ForceDisplayAs = GetStringSection2(Environment.CommandLine, "/DisplayAs", "=", False, " ", True)
                End If
                If Environment.CommandLine.IndexOf("/DisplayBy", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    .Settings.ForceDisplayBy = GetStringSection2(Environment.CommandLine, "/DisplayBy", "=", False, " ", True)
                End If
                If Environment.CommandLine.IndexOf("/ItemType", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    ' "/ItemType" is read as a number through Val and cast to MediaItemTypes
                    ' without a range check, so a non-numeric value forces type 0.
                    .Settings.ForceItemType = CType(CInt(Val(GetStringSection2(Environment.CommandLine, "/ItemType", "=", False, " ", True))), MediaItemTypes)
                    ' "/Category" is only looked at inside the "/ItemType" branch. A category
                    ' given without an item type is ignored. When both are present, the category
                    ' number is added as one forced attribute.
                    If Environment.CommandLine.IndexOf("/Category", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                        .Settings.AddForceAttribute(New ItemAttribute(0, CType(1, AttributeTypeInfo.AttributesTypeEnum), 1, CInt(Val(GetStringSection2(Environment.CommandLine, "/Category", "=", False, " ", True)))))
                    End If
                End If
            End With

            ' A non-null status means the media id already holds an item. It is deleted first,
            ' without a progress target, and a failed delete stops the import with ActionFailed
            ' before any file is read.
            Dim itemStatus As MyriadMedia.ReadItemStatusResult = Await .Media.ReadItemStatusAsync(mediaId, _CMDLineSilent)
            If itemStatus Is Nothing = False Then
                If Not Await .Media.DeleteItemAsync(mediaId, Nothing, _CMDLineSilent) Then
                    ___BRDebug.ExitMethod("Failed to delete existing item")
                    Return ExitCodesEnum.ActionFailed
                End If
            End If

            ' The awaited result decides the exit code through success. The preview below runs
            ' only after a successful import.
            Dim importResult As MyriadMedia.ImportMediaFileResult = Await .Media.ImportMediaFileAsync(mediaId, fileName, importParams, _CMDLineSilent)
            success = importResult.Success
            If importResult.Success AndAlso Environment.CommandLine.IndexOf("/CreateMediaPreview", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                ' The preview's own exit code is not used here, so a failed preview still leaves
                ' the import reported as Success.
                CreateMediaPreviewFile(mediaId)
            End If
        End With

        If success Then
            ___BRDebug.ExitMethod("Success")
            Return ExitCodesEnum.Success
        Else
            ___BRDebug.ExitMethod("Failed")
            Return ExitCodesEnum.ActionFailed
        End If
    End Function

    ''' <summary>
    ''' Async Sub, so callers cannot await it or see its exceptions. It does nothing while
    ''' DirectoryDatabase is Nothing, which covers both the time before the directory opens and the
    ''' time after it has been closed.
    ''' </summary>
    Public Async Sub AddEventToDirectoryAsync(eventItem As EventItem)
        If DirectoryDatabase Is Nothing = False Then
            Await DirectoryDatabase.AddEventAsync(eventItem)
        End If
    End Sub

    ''' <summary>
    ''' Imports a transport file into an existing media id. It follows the same order of checks as
    ''' the media file import: name, existence, id, validity. It also deletes existing content
    ''' first, but has no metadata overrides and no preview step.
    ''' </summary>
    Private Async Function ImportTransportFileAsync() As Task(Of ExitCodesEnum)
        ___BRDebug.EnterMethod()
        Dim fileName As String = GetStringSection2(Environment.CommandLine, "/filename", "=", False, " ", True)
        If fileName = "" Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show("No transport file was specified to import, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("No transport file specified")
            Return ExitCodesEnum.NoFileName
        End If
        If Not ___BRGeneral.CheckFileExists(fileName) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show($"The file '{fileName}' does not exist, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("file not found")
            Return ExitCodesEnum.FileNotFound
        End If

        Dim mediaId As Integer = CInt(Val(GetStringSection2(Environment.CommandLine, "/mediaId", "=", False, " ", True)))
        If mediaId = 0 Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show("No Media ID was specified to import into, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("No media item specified")
            Return ExitCodesEnum.NoMediaId
        End If
        If Not _MyriadDatabase.Media.IsMediaIdValid(mediaId) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show($"The Media ID ({mediaId.ToString}) was not valid, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("invalid media id specified " & mediaId.ToString)
            Return ExitCodesEnum.InvalidMediaId
        End If

        With _MyriadDatabase
            Dim importParams As New MyriadMedia.ImportTransportFileParams
            With importParams
                If _ProgressWindow Is Nothing = False Then .Progress = _ProgressWindow.Progress
            End With

            ' A failed delete of the existing item aborts with ActionFailed, so the import never
            ' writes into an item that still holds old content.
            Dim itemStatus As MyriadMedia.ReadItemStatusResult = Await .Media.ReadItemStatusAsync(mediaId, _CMDLineSilent)
            If itemStatus Is Nothing = False Then
                If Not Await .Media.DeleteItemAsync(mediaId, Nothing, _CMDLineSilent) Then
                    ___BRDebug.ExitMethod("Failed to delete existing item")
                    Return ExitCodesEnum.ActionFailed
                End If
            End If

            ' Transport imports return the same result type as media imports, and only its Success
            ' flag is used for the exit code.
            Dim importResult As MyriadMedia.ImportMediaFileResult = Await .Media.ImportTransportFileAsync(mediaId, fileName, importParams, _CMDLineSilent)
            If importResult.Success Then
                ___BRDebug.ExitMethod("Success")
                Return ExitCodesEnum.Success
            Else
                ___BRDebug.ExitMethod("Failed")
                Return ExitCodesEnum.ActionFailed
            End If
        End With
    End Function

    ''' <summary>
    ''' Async Sub handler, so WPF does not wait for it. Each Await lets the UI thread keep running,
    ''' which keeps the progress window responsive while databases open and the action runs. The
    ''' order matters: validation and action first, then settings, the directory database, and the
    ''' v5 database. The action runs only after all of these have succeeded, and the v5 database
    ''' closes before the directory database, the metrics flush and Shutdown.
    ''' </summary>
    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        'Register the licence key
        Xceed.Wpf.Toolkit.Licenser.LicenseKey = "YOUR-XCEED-LICENSE-KEY"

        ' Started before anything else and stopped after both databases close, so the RunDuration
        ' metric covers the whole run, including the open and close times.
        Dim sWatch As New Stopwatch
        sWatch.Start()

        'Init debug list
        ___BRDebug.InitDebug(Environment.GetCommandLineArgs.ToList)

        ___BRDebug.EnterMethod()
        'Set library debug modes
        ___BRDebug.Append("Setting library debug modes", DebugMode.Normal, DebugIndent.None)
        ' Each library receives the same debug mode that was set from the command-line arguments,
        ' so their logging matches the tool's own.
        GaldeLio.Common5.CommonShared.SetDebugMode("", ___BRDebug.DebugMode)
        MediaEngCoreShared.SetDebugMode("", ___BRDebug.DebugMode)
        MyriadMediaEngineCore5.Ui.MediaEngCoreUiShared.SetDebugMode("", ___BRDebug.DebugMode)
        MyriadDatabaseCore5.DbCoreShared.SetDebugMode("", ___BRDebug.DebugMode)
        MyriadDatabaseCore5.Ui.DbCoreUiShared.SetDebugMode("", ___BRDebug.DebugMode)

        ' A plain substring search, with no "=value" part, so the switch's presence alone turns
        ' silent mode on.
        _CMDLineSilent = Environment.CommandLine.IndexOf("/silent", StringComparison.InvariantCultureIgnoreCase) >= 0

        ' The "/validation" value is lowered before checking, so its case does not matter. A
        ' failed check exits with InvalidValidationCode before any settings or databases are
        ' touched.
        If MyriadDatabaseCore5.DbCoreShared.CheckValidationCode(GetStringSection2(Environment.CommandLine, "/validation", "=", False, " ", True).ToLower) = False Then
            MessageBox.Show("This Tool was not called correctly, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Shutdown(ExitCodesEnum.InvalidValidationCode)
            Exit Sub
        End If

        ' True only for the four log actions. It decides whether AppMetrics is created and whether
        ' RunDuration is recorded at the end.
        Dim _addToSummary As Boolean = False

        ' The action name is lowered and matched exactly. An unknown or missing "/action" shows a
        ' message and exits with UnknownAction before the progress window or any database is
        ' created.
        Select Case GetStringSection2(Environment.CommandLine, "/action", "=", False, " ", True).ToLower
            Case "sendlog"
                Me.ActionMode = ActionModeEnum.SendLog
                _addToSummary = True
            Case "removelog"
                Me.ActionMode = ActionModeEnum.RemoveLog
                _addToSummary = True
            Case "mergeadvertlog"
                Me.ActionMode = ActionModeEnum.MergeAdvertLog
                _addToSummary = True
            Case "removeadvertsfromlog"
                Me.ActionMode = ActionModeEnum.RemoveAdvertsFromLog
                _addToSummary = True

            Case "deletemedia"
                Me.ActionMode = ActionModeEnum.DeleteMedia
            Case "movemedia"
                Me.ActionMode = ActionModeEnum.MoveMedia
            Case "copymedia"
                Me.ActionMode = ActionModeEnum.CopyMedia
            Case "importmediafile"
                Me.ActionMode = ActionModeEnum.ImportMediaFile
            Case "importtransportfile"
                Me.ActionMode = ActionModeEnum.ImportTransportFile
            Case "exportmediafile"
                Me.ActionMode = ActionModeEnum.ExportMediaFile
            Case "exporttransportfile"
                Me.ActionMode = ActionModeEnum.ExportTransportFile
            Case "createmediapreviewfile"
                Me.ActionMode = ActionModeEnum.CreateMediaPreviewFile
            Case "displaydatabasesettings"
                Me.ActionMode = ActionModeEnum.DisplayDatabaseSettings
            Case Else
                MessageBox.Show("This Tool was not called correctly (no action instruction), please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Shutdown(ExitCodesEnum.UnknownAction)
                Exit Sub
        End Select

        ''initialise metrics
        If _addToSummary Then
            ' Metrics are set up only for log actions. Media actions leave AppMetrics as Nothing,
            ' which the "?." calls at the end allow for.
            AppMetrics = New Metrics(Me, False)
            AppMetrics.InitializeApplication("00000000-0000-0000-0000-000000000000", "00000000-0000-0000-0000-000000000000", "SEUtility")
        End If
        'get the progress bar
        If Environment.CommandLine.IndexOf("/showProgress", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            ' The window is shown before the long steps so that settings loading and database
            ' opening can report on it. Its first caption is the chosen action's Description text.
            _ProgressWindow = New ProgressBarWindow
            With _ProgressWindow
                With .Progress
                    .MultiLine = True
                    .MultiLineCaption = EnumFunctions.EnumDescription(ActionMode)
                    .CurrentActionCaption = "Loading..."
                    .ShowSuccess = True
                End With
                .SetCenteredOverElement(Window.GetWindow(Application.Current.MainWindow))
                .Show()
                ' Setting Topmost to True and then False brings the window to the front once
                ' without keeping it above other windows, and Focus then gives it input focus.
                .Topmost = True
                .Topmost = False
                .Focus()
            End With
        End If

        ''Read command line arguments
        ''get the profile name if present
        Dim selectedProfileName As String = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)
        ' A missing "/Profile" falls back to "Profile1". The same name is used for both the shared
        ' settings and the directory database profile.
        If selectedProfileName = "" Then selectedProfileName = "Profile1"
        ___BRDebug.Append($"selectedProfileName={selectedProfileName}", DebugMode.Normal, DebugIndent.None)

        ''load settings
        _SharedSettings = New SharedSettings()
        ' Silent runs load the profile with reporting level 0, and other runs with 65535, so this
        ' flag also controls how much the settings loader reports.
        Dim res = _SharedSettings.LoadProfile(selectedProfileName, True, If(_CMDLineSilent = True, CType(0, SharedSettings.LoadProfileReportingLevelFlags), CType(65535, SharedSettings.LoadProfileReportingLevelFlags)))
        ' Only the results -1 and -2 let startup go on. Any other result closes the progress
        ' window, shows a message and exits with SettingsNotLoaded.
        If Not (res = CType(-2, SharedSettings.LoadSettingsResultEnum) OrElse res = CType(-1, SharedSettings.LoadSettingsResultEnum)) Then
            If _ProgressWindow Is Nothing = False Then
                _ProgressWindow.Close()
                _ProgressWindow = Nothing
            End If
            MessageBox.Show($"The Shared Settings could not be loaded for the profile '{selectedProfileName}'", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("failed to SharedSettings.LoadProfile")
            Shutdown(ExitCodesEnum.SettingsNotLoaded)
            Exit Sub
        End If

        ''First set up the directory database
        Dim directoryPi As Directory5.ProductInfo = New Directory5.ProductInfo("NoLicense", "NOPSQUID", MYRIAD_DIRECTORY_APPNAME, MYRIADPLAYOUT_PRODUCT_ID)
        ' The directory database is set up from the same profile and SQL connection string as the
        ' shared settings, so both databases live on the same server.
        Dim directoryDb As New Directory5.DirectoryDatabase(directoryPi)
        With directoryDb
            .LoadProfile(selectedProfileName, True)
            .SqlConnectionSettings = New SqlConnectionSettings(_SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString)
            ' The custom name is applied only when the flag is on and the name is not empty.
            ' Otherwise the directory keeps the name it loaded with.
            If _SharedSettings.FileLocations.UseCustomDirectoryName AndAlso _SharedSettings.FileLocations.CustomDirectoryName > "" Then
                directoryDb.DatabaseName = _SharedSettings.FileLocations.CustomDirectoryName
            End If
            'attempt to open database
            Try
                ' A False result and a thrown exception both exit with DirectoryDatabaseNotOpened.
                ' The exception is reported first, subject to the silent flag.
                If Not Await directoryDb.OpenDefaultDatabaseAsync(_CMDLineSilent) Then
                    ___BRDebug.ExitMethod("failed to open Directory Database")
                    Shutdown(ExitCodesEnum.DirectoryDatabaseNotOpened)
                    Exit Sub
                End If
            Catch ex As Exception
                ___BRDebug.ReportError("Opening the Directory Database", ex, _CMDLineSilent)
                ___BRDebug.ExitMethod("failed to open Directory Database")
                Shutdown(ExitCodesEnum.DirectoryDatabaseNotOpened)
                Exit Sub
            End Try
        End With

        ' The property is assigned only after a successful open, which is what lets
        ' AddEventToDirectoryAsync start forwarding database events.
        DirectoryDatabase = directoryDb
        DirectoryDatabase.LogApplicationLoadedAsync(My.Application.Info)


        ' "/Database" names the v5 database. It is checked only after the directory database has
        ' opened, so a missing name still costs a directory connection before exiting with
        ' NoDatabaseSpecified.
        Dim databaseName As String = GetStringSection2(Environment.CommandLine, "/Database", "=", False, " ", True)
        If databaseName = "" Then
            If _ProgressWindow Is Nothing = False Then
                _ProgressWindow.Close()
                _ProgressWindow = Nothing
            End If
            MessageBox.Show("The database was not specified, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("No database specified")
            Shutdown(ExitCodesEnum.NoDatabaseSpecified)
            Exit Sub
        End If

        'Open the database
        With _SharedSettings.FileLocations
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Progress.CurrentActionCaption = "Checking Database exists"
            ' The existence check is separate from the open so that a missing database gives its
            ' own message. Both failures exit with DatabaseNotOpened.
            If DatabaseFn.CheckDatabaseExists(.SqlConnectionSettings.ConnectionString, databaseName, _CMDLineSilent) = False Then
                If _ProgressWindow Is Nothing = False Then
                    _ProgressWindow.Close()
                    _ProgressWindow = Nothing
                End If
                MessageBox.Show($"The database '{databaseName}' could not be found, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                ___BRDebug.ExitMethod("No v5 database specified")
                Shutdown(ExitCodesEnum.DatabaseNotOpened)
                Exit Sub
            End If

            If _ProgressWindow Is Nothing = False Then
                _ProgressWindow.Progress.CurrentActionProgress = 50
                _ProgressWindow.Progress.CurrentActionCaption = "Opening Database"
            End If
            Dim result As ExitCodesEnum = ExitCodesEnum.Success
            ___BRDebug.Append($"Opening v5 database '{databaseName}'", DebugMode.Normal, DebugIndent.None)
            ' This assignment connects the WithEvents handler, so log events from the database
            ' start flowing to the directory database from here on.
            _MyriadDatabase = New MyriadDatabaseCore5.MyriadDatabase(Nothing, _SharedSettings.FileLocations)
            With _MyriadDatabase
                If Await .OpenDatabaseAsync(databaseName, _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, False, _CMDLineSilent) = False Then
                    If _ProgressWindow Is Nothing = False Then
                        _ProgressWindow.Close()
                        _ProgressWindow = Nothing
                    End If
                    MessageBox.Show($"The database '{databaseName}' could not be opened, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    ___BRDebug.ExitMethod("Failed to Open the Myriad v5 Database")
                    Shutdown(ExitCodesEnum.DatabaseNotOpened)
                    Exit Sub
                End If

                Dim stationIdString As String = GetStringSection2(Environment.CommandLine, "/stationId", "=", False, " ", True)
                ' "/stationId" is only stored here. The log actions check it, and other actions
                ' ignore it.
                If stationIdString > "" Then _StationId = Val(stationIdString)

                If _ProgressWindow Is Nothing = False Then
                    _ProgressWindow.Progress.CurrentActionProgress = 100
                    _ProgressWindow.Progress.CurrentActionSuccess = CType(1, ProgressItem.SuccessEnum)
                End If

                ' Each branch stores its exit code in result, which Startup passes to Shutdown
                ' after cleanup. SendLog and RemoveLog share SyncLogAsync, which branches on
                ' ActionMode again.
                Select Case Me.ActionMode
                    Case ActionModeEnum.SendLog, ActionModeEnum.RemoveLog
                        result = Await SyncLogAsync()
                    Case ActionModeEnum.MergeAdvertLog
                        result = Await MergeAdvertsIntoLogAsync()
                    Case ActionModeEnum.RemoveAdvertsFromLog
                        result = Await RemoveAdvertsFromLogAsync()
                    Case ActionModeEnum.DeleteMedia
                        result = Await DeleteMediaAsync()
                    Case ActionModeEnum.MoveMedia
                        result = Await MoveMediaAsync()
                    Case ActionModeEnum.CopyMedia
                        result = Await CopyMediaAsync()
                    Case ActionModeEnum.ImportMediaFile
                        result = Await ImportMediaFileAsync()
                    Case ActionModeEnum.ImportTransportFile
                        result = Await ImportTransportFileAsync()
                    Case ActionModeEnum.ExportMediaFile
                        result = ExportMediaFile()
                    Case ActionModeEnum.ExportTransportFile
                        result = Await ExportTransportFileAsync()
                    Case ActionModeEnum.CreateMediaPreviewFile
                        ' For the preview action the media id is read here and passed in, because
                        ' CreateMediaPreviewFile does not read "/mediaId" itself.
                        Dim mediaId As Integer = Val(GetStringSection2(Environment.CommandLine, "/mediaId", "=", False, " ", True))
                        result = CreateMediaPreviewFile(mediaId)
                    Case ActionModeEnum.DisplayDatabaseSettings
                        ' A False from the settings display maps to DisplaySettingsFailed, and a
                        ' True to Success.
                        Dim bRes = Await DbCoreShared.DisplayDatabaseSettingsAsync(My.Application.MyriadDatabase, False)
                        If bRes Then
                            result = ExitCodesEnum.Success
                        Else
                            result = ExitCodesEnum.DisplaySettingsFailed
                        End If
                End Select
                ' The v5 database closes after every action, whatever its result, because the
                ' action's exit code is already held in result.
                .CloseDatabase()
            End With
            ' Any exception while closing the directory database is ignored, so cleanup and
            ' Shutdown still happen. On such an exception the property is left set.
            If DirectoryDatabase Is Nothing = False Then
                Try
                    Await DirectoryDatabase.CloseDatabaseAsync(_CMDLineSilent)
                    DirectoryDatabase = Nothing
                Catch ex As Exception

                End Try
            End If
            sWatch.Stop()
            If _addToSummary Then
                ' RunDuration is recorded in milliseconds and tagged with the action mode. It is
                ' sent only for log actions, where AppMetrics exists.
                AppMetrics?.TrackMetric("RunDuration", sWatch.ElapsedMilliseconds, Metrics.GetPropertiesFromPairsArray({"ActionMode", ActionMode}))
                AppMetrics?.Flush(False)
            End If
            ' The progress window is closed last, just before Shutdown, so its final "Finished"
            ' state is set even though it is about to go away.
            If _ProgressWindow Is Nothing = False Then
                _ProgressWindow.Progress.CurrentActionCaption = "Finished"
                _ProgressWindow.Progress.CurrentActionProgress = 100
                _ProgressWindow.Close()
                _ProgressWindow = Nothing
            End If

            ___BRDebug.ExitMethod($"Finished: Result={result.ToString}")
            ' The action's ExitCodesEnum value becomes the process exit code, so a calling program
            ' can tell apart, for example, NoStationId from ActionFailed.
            Shutdown(result)
        End With
    End Sub

    ''' <summary>
    ''' Handles both SendLog and RemoveLog for one station. It checks the station, date range, v4
    ''' database name and existence, then opens a v4 SQL connection and gets the station's shared
    ''' playout log. SendLog copies the v4 log items into the playout log hour by hour, limited by
    ''' the schedule mask. RemoveLog deletes hours in the range that the mask allows. Failures of
    ''' single hours set success to False but do not stop the loop.
    ''' </summary>
    Private Async Function SyncLogAsync() As Task(Of ExitCodesEnum)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Dim success As Boolean = True
        If _ProgressWindow Is Nothing = False Then _ProgressWindow.Progress.AddAction($"Checking for Station ID {_StationId}")
        ' -1 is the value kept when "/stationId" was not given, so this detects a missing switch.
        ' The failure is shown both on the progress line and in a message box.
        If _StationId < 0 Then
            If _ProgressWindow Is Nothing = False Then
                _ProgressWindow.Progress.CurrentActionSuccess = CType(2, ProgressItem.SuccessEnum)
                _ProgressWindow.Topmost = False
            End If
            MessageBox.Show("The Station ID was not specified, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No stationId")
            Return ExitCodesEnum.NoStationId
        End If
        ' The id must be a key of the database's station dictionary. The lookup below relies on
        ' this check, because indexing with a missing key would throw.
        If Not _MyriadDatabase.Stations.ContainsKey(_StationId) Then
            If _ProgressWindow Is Nothing = False Then
                _ProgressWindow.Progress.CurrentActionSuccess = CType(2, ProgressItem.SuccessEnum)
                _ProgressWindow.Topmost = False
            End If
            MessageBox.Show($"The Station ID specified ({_StationId}) is not valid, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Invalid stationId")
            Return ExitCodesEnum.InvalidStationId
        End If

        Dim station As StationInfo = _MyriadDatabase.Stations(_StationId)
        If _ProgressWindow Is Nothing = False Then
            _ProgressWindow.Progress.CurrentActionCaption = $"Connected to Station: {station.ToString}"
            _ProgressWindow.Progress.CurrentActionProgress = 100
            _ProgressWindow.Progress.CurrentActionSuccess = CType(1, ProgressItem.SuccessEnum)
        End If
        _MyriadDatabase.GetStationAttributesId(_StationId)

        Dim startDateString As String = GetStringSection2(Environment.CommandLine, "/start", "=", False, " ", True)
        ' Blank or whitespace dates return an exit code without a message box, unlike the station
        ' checks above. Callers only see the NoStartDate or NoEndDate code.
        If String.IsNullOrWhiteSpace(startDateString) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No startDate")
            Return ExitCodesEnum.NoStartDate
        End If
        Dim endDateString As String = GetStringSection2(Environment.CommandLine, "/end", "=", False, " ", True)
        If String.IsNullOrWhiteSpace(endDateString) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            ___BRDebug.ExitMethod2(CType(2, DebugMode), "No endDate")
            Return ExitCodesEnum.NoEndDate
        End If
        ___BRDebug.Append($"StartDateString={startDateString}, EndDateString={endDateString}", DebugMode.Normal, DebugIndent.None)

        Dim startDate As Date = ParseDate(startDateString)
        ' An Unspecified kind is set to Local, so the later ToUniversalTime calls convert the
        ' value as local time.
        If startDate.Kind = DateTimeKind.Unspecified Then startDate = Date.SpecifyKind(startDate, DateTimeKind.Local)
        Dim endDate As Date = ParseDate(endDateString)
        If endDate.Kind = DateTimeKind.Unspecified Then endDate = Date.SpecifyKind(endDate, DateTimeKind.Local)
        ' Both ends are snapped to whole local hours. A start of 14:37 becomes 14:00:00, and an
        ' end of 16:05 becomes 16:59:59 on its own day, so every hour touched by the range is
        ' included in full.
        startDate = startDate.Date.AddHours(startDate.Hour)
        endDate = endDate.Date.AddHours(endDate.Hour + 1).AddSeconds(-1)
        ' Because both ends are snapped first, a start and end in the same hour still pass: 14:10
        ' to 14:50 becomes 14:00:00 to 14:59:59.
        If startDate > endDate Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Start date after end date")
            Return ExitCodesEnum.StartAfterEnd
        End If

        ' "/Database4" names the v4 database that RemoveLog never reads from. It is still required
        ' for both log actions and checked before any log work.
        Dim databaseName4 As String = GetStringSection2(Environment.CommandLine, "/Database4", "=", False, " ", True)
        If databaseName4 = "" Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show("The v4 database was not specified, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No v4 database specified")
            Return ExitCodesEnum.NoDatabaseSpecified
        End If
        If _ProgressWindow Is Nothing = False Then _ProgressWindow.Progress.AddAction("Checking Database exists (v4)")
        If Not DatabaseFn.CheckDatabaseExists(_SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, databaseName4, _CMDLineSilent) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show($"The database '{databaseName4}' could not be found, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No database specified")
            Return ExitCodesEnum.DatabaseNotOpened
        End If
        If _ProgressWindow Is Nothing = False Then
            _ProgressWindow.Progress.CurrentActionProgress = 50
            _ProgressWindow.Progress.CurrentActionCaption = "Opening Database (v4)"
        End If

        ' The Using block disposes the v4 connection on every return path inside it, including the
        ' early return when the open fails.
        Using connection4 As New SqlConnection
            Dim connectionString As String = DatabaseFn.SanitiseConnectionString(_SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString)
            ' The catalog is added to the sanitised server connection string, so the v4 database
            ' is reached with the same server and credentials as the v5 one.
            connectionString = connectionString & "Initial Catalog=" & databaseName4 & ";"
            connection4.ConnectionString = connectionString
            Try
                connection4.Open()
            Catch ex As Exception
                If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
                ___BRDebug.ReportError($"opening the database '{databaseName4}'", ex, _CMDLineSilent)
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed to Open the Myriad v4 Database")
                Return ExitCodesEnum.DatabaseNotOpened
            End Try
            If _ProgressWindow Is Nothing = False Then
                _ProgressWindow.Progress.CurrentActionProgress = 100
                _ProgressWindow.Progress.CurrentActionSuccess = CType(1, ProgressItem.SuccessEnum)
            End If

            Dim scheduleMask As String = GetStringSection2(Environment.CommandLine, "/schedulemask", "=", False, " ", True)
            ' The mask holds one character per hour of the week, 7 × 24 = 168. Any other length,
            ' including an absent switch, is replaced by 168 "Y" characters, so every hour is
            ' allowed.
            If scheduleMask.Length <> 168 Then scheduleMask = New String("Y"c, 168)

            With _MyriadDatabase
                ' Both branches work on the same shared playout log of the chosen station,
                ' obtained once here.
                Dim playoutLog As MyriadLog = DirectCast(.GetSharedPlayoutLog(_StationId, _CMDLineSilent), MyriadLog)
                Dim hoursCount As Integer = 0
                Select Case ActionMode
                    Case ActionModeEnum.SendLog
                        If _ProgressWindow Is Nothing = False Then _ProgressWindow.Progress.AddAction("Send Log: Reading log items to send")
                        ' The range is passed as UTC, so the v4 read works with the same hour
                        ' boundaries that the hour-start times below use.
                        Dim logItems As LogItems = Myriad4Declarations.ReadLogItemsFromv4Database(connection4, startDate.ToUniversalTime, endDate.ToUniversalTime, _CMDLineSilent)
                        ' Nothing means the v4 read failed and has been reported: the action fails.
                        If logItems Is Nothing Then
                            ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed")
                            Return ExitCodesEnum.ActionFailed
                        End If
                        ' Adding one hour-start item after the last read item makes the loop reach
                        ' the flush branch once more, so the final gathered hour is written. An
                        ' empty read adds nothing, and the loop then does no work.
                        If logItems.Count > 0 Then logItems.Add(New ILog.HourStartItem().GetAsLogItem)
                        Dim firstHourAdded As Date = Date.MinValue
                        Dim lastHourAdded As Date = Date.MinValue
                        Dim hourItems As New LogItems
                        Dim clearChain As Boolean = False
                        For index As Integer = 0 To logItems.Count - 1
                            Dim logItem As LogItem = logItems(index)
                            ' Dividing by Count + 1 keeps progress below 100 until the explicit
                            ' 100 after the loop. With 4 items, indices 0 to 3 give 0, 20, 40 and
                            ' 60.
                            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Progress.CurrentActionProgress = 100 * (index / (logItems.Count + 1))
                            Select Case logItem.ItemType
                                ' An item of this type first flushes everything gathered since the
                                ' previous one as a single hour, keyed by the first gathered
                                ' item's base time. It then resets the chain state for the hour it
                                ' opens.
                                Case CType(98, MyriadItemTypes)
                                    If hourItems.Count > 0 Then
                                        ' Counted as each gathered hour is flushed, so the
                                        ' appended hour-start item adds no hour of its own.
                                        hoursCount += 1
                                        Dim hourStartUtc As Date = hourItems(0).SequenceBaseDateTimeUtc
                                        Dim hourInWeek As Integer = GetHourInWeek(hourStartUtc.ToLocalTime)
                                        ' Mid is one-based, so the hour-in-week index is shifted
                                        ' by one. An hour whose mask character is a space trims to
                                        ' empty and is skipped. Its gathered items are still
                                        ' cleared below, so they never leak into the next hour.
                                        If Trim(Mid(scheduleMask, hourInWeek + 1, 1)) <> "" Then
                                            Dim repeatedHourItems As LogItems = Nothing
                                            ' When the hour's start falls in the local repeated
                                            ' hour, the start is moved back one hour. Its items
                                            ' are then scanned for the marker item that splits the
                                            ' first pass of the hour from the repeat.
                                            If TimeZoneInfo.Local.IsAmbiguousTime(hourStartUtc) Then
                                                hourStartUtc = hourStartUtc.AddHours(-1)
                                                For itemIndex As Integer = 0 To hourItems.Count - 1
                                                    Dim hourItem As LogItem = hourItems(itemIndex)
                                                    If hourItem Is Nothing = False Then
                                                        Select Case hourItem.ItemType
                                                            Case CType(8, MyriadItemTypes)
                                                                ' At the marker, the items from the marker on are
                                                                ' moved into repeatedHourItems behind a new hour
                                                                ' start placed one hour after the shifted start,
                                                                ' which is the original start time. The items before
                                                                ' the marker stay as this hour. The loop exits, so
                                                                ' items after the split keep their reference times.
                                                                If hourItem.ItemTitle.Equals("Repeated hour due to the clocks going back", StringComparison.InvariantCultureIgnoreCase) Then
                                                                    repeatedHourItems = New LogItems
                                                                    Dim repeatedHourStart As New ILog.HourStartItem(hourItems(0))
                                                                    repeatedHourStart.HourStartDateTimeUtc = hourStartUtc.AddHours(1)
                                                                    repeatedHourStart.SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(repeatedHourStart.HourStartDateTimeUtc)
                                                                    repeatedHourItems.Add(repeatedHourStart.GetAsLogItem)
                                                                    repeatedHourItems.AddRange(hourItems.Skip(itemIndex).ToList)
                                                                    Dim firstHourItems As New LogItems
                                                                    firstHourItems.AddRange(hourItems.Take(itemIndex))
                                                                    hourItems = firstHourItems
                                                                    Exit For
                                                                End If
                                                            Case CType(1, MyriadItemTypes), CType(4, MyriadItemTypes), CType(14, MyriadItemTypes), CType(25, MyriadItemTypes), CType(31, MyriadItemTypes), CType(98, MyriadItemTypes)
                                                                Dim timeOffset As TimeSpan = hourItem.ReferenceDateTimeUtc.TimeOfDay
                                                                ' Items of these types get their reference time
                                                                ' rebuilt on the shifted hour from their own
                                                                ' minutes, seconds and milliseconds. With a shifted
                                                                ' start of 00:00 UTC, an item referenced at
                                                                ' 01:23:45.678 becomes 00:23:45.678.
                                                                hourItem.ReferenceDateTimeUtc = hourStartUtc.AddMinutes(timeOffset.Minutes).AddSeconds(timeOffset.Seconds).AddMilliseconds(timeOffset.Milliseconds)
                                                        End Select
                                                    End If
                                                Next
                                            End If

                                            Dim addHour As Boolean = True
                                            Dim deleteExisting As Boolean = False
                                            ' An existing hour at this start decides the action.
                                            ' If the next sequence after it has a different base,
                                            ' the hour is replaced. If it has the same base, an
                                            ' edited hour is kept and not imported, and an
                                            ' unedited one is replaced.
                                            Dim existingHourStart As ILog.HourStartItem = playoutLog.ReadHourStartItem(hourStartUtc, _CMDLineSilent)
                                            If existingHourStart Is Nothing = False Then
                                                Dim nextSequence As LogItemSequence = playoutLog.ReadNextItemSequence(existingHourStart.Reference)
                                                If nextSequence.SequenceBase <> existingHourStart.SequenceBase Then
                                                    deleteExisting = True
                                                ElseIf existingHourStart.IsEdited Then
                                                    addHour = False
                                                Else
                                                    deleteExisting = True
                                                End If
                                            End If

                                            If addHour Then
                                                If _ProgressWindow Is Nothing = False Then _ProgressWindow.Progress.CurrentActionCaption = "Send Log: Adding hour " & hourStartUtc.ToLocalTime.ToString("g")
                                                If deleteExisting Then
                                                    ' An old hour is deleted only when the new one is
                                                    ' about to be added, so a kept edited hour is never
                                                    ' touched.
                                                    Await playoutLog.DeleteHourAsync(hourStartUtc, Nothing, CType(1, MyriadLog.DeleteHoursParams.DeleteHoursReasonEnum), _CMDLineSilent)
                                                End If
                                                ' Only a successful add updates firstHourAdded and
                                                ' lastHourAdded and goes on to the repeated-hour
                                                ' step. A failed add sets success to False and moves
                                                ' on to the next hour.
                                                If playoutLog.AddHour(hourStartUtc, hourItems, True, "Imported from ATSE", False, _CMDLineSilent) Then
                                                    If firstHourAdded = Date.MinValue Then firstHourAdded = hourStartUtc
                                                    If hourStartUtc > lastHourAdded Then lastHourAdded = hourStartUtc
                                                    ' This is checked on the possibly shifted start.
                                                    ' When the marker split produced items, they are
                                                    ' added as their own hour at their hour-start base
                                                    ' time.
                                                    If TimeZoneInfo.Local.IsAmbiguousTime(hourStartUtc) Then
                                                        If repeatedHourItems Is Nothing = False AndAlso repeatedHourItems.Count > 0 Then
                                                            playoutLog.AddHour(repeatedHourItems(0).SequenceBaseDateTimeUtc, repeatedHourItems, True, "Auto-created by ATSE", False, _CMDLineSilent)
                                                        Else
                                                            ' With no split items, an hour one hour later is
                                                            ' created holding only a flagged hour-start item,
                                                            ' and only when no hour already exists there. An
                                                            ' existing hour at that time is left as it is.
                                                            Dim fallbackHourUtc As Date = hourStartUtc.AddHours(1)
                                                            Dim fallbackHourStart As ILog.HourStartItem = playoutLog.ReadHourStartItem(fallbackHourUtc, _CMDLineSilent)
                                                            If fallbackHourStart Is Nothing Then
                                                                Dim fallbackItems As New LogItems
                                                                fallbackHourStart = New ILog.HourStartItem
                                                                fallbackHourStart.SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(fallbackHourUtc)
                                                                fallbackHourStart.HourStartDateTimeUtc = fallbackHourUtc
                                                                fallbackHourStart.CreatedDateTime = Date.Now
                                                                fallbackHourStart.HourFlags = CType(16, LogItemFlagsEnum)
                                                                fallbackHourStart.ShowTitle = "Auto-created fallback hour"
                                                                fallbackHourStart.HourMode = CType(1, DbCoreShared.QaeModeEnum)
                                                                fallbackItems.Add(fallbackHourStart.GetAsLogItem)
                                                                playoutLog.AddHour(fallbackHourUtc, fallbackItems, True, "Auto-created by ATSE", False, _CMDLineSilent)
                                                            End If
                                                        End If
                                                    End If
                                                Else
                                                    success = False
                                                End If
                                            End If
                                        End If
                                        ' Clearing after every flush, whether the hour was added,
                                        ' kept or skipped by the mask, starts each hour with only
                                        ' its own items.
                                        hourItems.Clear()
                                    End If

                                    ' clearChain is reset at every hour start, so the chain change
                                    ' below applies only within the hour whose opening item had
                                    ' Information(1) equal to 2.
                                    clearChain = False
                                    If logItem.SequenceBase > 0 Then
                                        If _ProgressWindow Is Nothing = False Then _ProgressWindow.Progress.CurrentActionCaption = "Send Log: Adding hour " & logItem.SequenceBaseDateTimeUtc.ToLocalTime.ToString("g")
                                        ' The "And Not" mask clears just the bits in 16448 and
                                        ' keeps every other flag bit of the hour-start item.
                                        logItem.ItemFlags = logItem.ItemFlags And Not CType(16448, LogItemFlagsEnum)
                                        ' Information(1) is changed from 2 to 1 on the hour-start
                                        ' item itself. The hour's other items with chain type 0
                                        ' are then given chain type 50 as they are gathered.
                                        If CInt(logItem.Information(1)) = 2 Then
                                            logItem.Information(1) = 1
                                            clearChain = True
                                        End If
                                    End If
                                Case CType(3, MyriadItemTypes), CType(4, MyriadItemTypes), CType(7, MyriadItemTypes)
                                    ' For items of these types, each named artist is looked up by
                                    ' name in the v5 database, or inserted if missing, and its id
                                    ' is replaced with the v5 id. Artists with empty names keep
                                    ' their id.
                                    For Each artist As ArtistInfo In logItem.Artists
                                        If artist.ArtistName > "" Then
                                            artist.ArtistId = Await _MyriadDatabase.Media.ReadOrInsertArtistNameAsync(artist.ArtistName, _CMDLineSilent)
                                        End If
                                    Next
                            End Select

                            ' Only items with a positive sequence base are gathered. The type
                            ' checks above run for every item, but only gathered items reach the
                            ' playout log.
                            If logItem.SequenceBase > 0 Then
                                If logItem.ChainType = CType(0, LogItemChainTypeEnum) And clearChain Then logItem.ChainType = CType(50, LogItemChainTypeEnum)
                                hourItems.Add(logItem)
                            End If
                        Next

                        ' One history entry covers the whole requested range, not just the hours
                        ' that were actually added. Its status follows success, which is False if
                        ' any hour failed to add.
                        playoutLog.LogActionWithDatesToHistory(CType(21, SecurityLogging.ScheduledLogEventIdsEnum), startDate, endDate, "Imported from ATSE", If(success, CType(1, EventItem.DirectoryEventStatusEnum), CType(0, EventItem.DirectoryEventStatusEnum)))
                        If _ProgressWindow Is Nothing = False Then
                            _ProgressWindow.Progress.CurrentActionProgress = 100
                            _ProgressWindow.Progress.CurrentActionSuccess = CType(1, ProgressItem.SuccessEnum)
                        End If

                        ' The warnings report runs only when the switch is given and the station's
                        ' scheduling settings enable it after a main log import.
                        If Environment.CommandLine.IndexOf("/RunWarningsReport", StringComparison.InvariantCultureIgnoreCase) >= 0 AndAlso playoutLog.StationSettings.Scheduling.AutoWarningsReportAfterMainLogImport Then
                            If _ProgressWindow Is Nothing = False Then
                                _ProgressWindow.Progress.AddAction("Send Log: Running Warnings report")
                                _ProgressWindow.Progress.CurrentActionProgress = 50
                            End If
                            MyriadDatabaseCore5.Ui.Reports.ScheduledLog.RunScheduleWarningsReport(_ProgressWindow, playoutLog, startDate.ToUniversalTime, endDate.ToUniversalTime, True)
                            If _ProgressWindow Is Nothing = False Then
                                _ProgressWindow.Progress.CurrentActionProgress = 100
                                _ProgressWindow.Progress.CurrentActionSuccess = CType(1, ProgressItem.SuccessEnum)
                            End If
                        End If

                        ' Retention runs only when the station keeps log entries for a limited
                        ' number of days and the log is not empty. Hours from the first sequence
                        ' up to deleteBeforeUtc are deleted.
                        If playoutLog.StationSettings.Scheduling.RemoveLogEntriesAfterDays > 0 Then
                            Dim firstSequence As LogItemSequence = playoutLog.ReadFirstSequence
                            If firstSequence.SequenceBase > 0 Then
                                Dim oldestToKeepUtc As Date = startDate.ToUniversalTime.Subtract(TimeSpan.FromHours(3))
                                Dim deleteBeforeUtc As Date = Date.UtcNow - TimeSpan.FromDays(playoutLog.StationSettings.Scheduling.RemoveLogEntriesAfterDays)
                                ' The cut-off is never later than three hours before the imported
                                ' range. With 7 days kept and an import starting 2 days ago, the
                                ' cut-off is 7 days ago. With an import starting 10 days ago, it
                                ' moves to 10 days ago minus 3 hours, so freshly sent hours are
                                ' never removed.
                                If deleteBeforeUtc >= oldestToKeepUtc Then deleteBeforeUtc = oldestToKeepUtc
                                Dim deleteParams As New MyriadLog.DeleteHoursParams With {.FirstHourUtc = firstSequence.SequenceBaseDateTimeUtc(), .LastHourUtc = deleteBeforeUtc, .Reason = CType(2, MyriadLog.DeleteHoursParams.DeleteHoursReasonEnum)}
                                If _ProgressWindow Is Nothing = False Then _ProgressWindow.Progress.AddAction("Removing old Log entries")
                                Await playoutLog.DeleteHoursAsync(deleteParams, CType(0, MyriadLog.ImportLogReportingEnum), _ProgressWindow?.Progress)
                                If _ProgressWindow Is Nothing = False Then _ProgressWindow.Progress.CurrentActionSuccess = CType(1, ProgressItem.SuccessEnum)
                            End If
                        End If

                        ' In Visual Basic, CDbl of a Boolean gives -1 for True and 0 for False, so
                        ' the result value is -1 after a fully successful send.
                        Dim metricValues As New Dictionary(Of String, Double) From {{"hoursCount", hoursCount}, {"result", CDbl(success)}}
                        AppMetrics.TrackEvent("SendLog", Nothing, metricValues)
                        AppMetrics.TrackMetric("SendLogHours", hoursCount, Nothing)

                    Case ActionModeEnum.RemoveLog
                        ' The requested range is clamped to the hours between the log's first and
                        ' last sequences. An empty log, where the first base is not positive,
                        ' skips the whole branch and leaves success True with no metrics sent.
                        Dim firstSequence As LogItemSequence = playoutLog.ReadFirstSequence
                        Dim lastSequence As LogItemSequence = playoutLog.ReadLastSequence
                        If firstSequence.SequenceBase > 0 Then
                            Dim startUtc As Date = startDate.ToUniversalTime
                            If startUtc < LogItemSequence.GetUtcDateTimeFromSequenceBase(firstSequence.SequenceBase) Then startUtc = LogItemSequence.GetUtcDateTimeFromSequenceBase(firstSequence.SequenceBase)
                            Dim endUtc As Date = endDate.ToUniversalTime
                            If endUtc > LogItemSequence.GetUtcDateTimeFromSequenceBase(lastSequence.SequenceBase) Then endUtc = LogItemSequence.GetUtcDateTimeFromSequenceBase(lastSequence.SequenceBase)
                            If _ProgressWindow Is Nothing = False Then
                                _ProgressWindow.Progress.AddAction($"Remove Log: {startUtc.ToLocalTime.ToString("g")} to {endUtc.ToLocalTime.ToString("g")}")
                            End If

                            Dim deleteAllHours As Boolean = True
                            Dim hoursToDelete As New List(Of Date)
                            ' The loop steps one hour at a time in ticks from startUtc to endUtc
                            ' inclusive. Each hour is checked against the mask in local time, and
                            ' any skipped hour switches off the single range delete.
                            For hourTicks As Long = startUtc.Ticks To endUtc.Ticks Step TimeSpan.FromHours(1).Ticks
                                ' New Date(ticks) has an Unspecified kind, and ToLocalTime treats
                                ' that as UTC, which matches the UTC ticks the loop walks.
                                Dim hourUtc As New Date(hourTicks)
                                Dim hourInWeek As Integer = GetHourInWeek(hourUtc.ToLocalTime)
                                If Trim(Mid(scheduleMask, hourInWeek + 1, 1)) = "" Then
                                    deleteAllHours = False
                                Else
                                    hoursToDelete.Add(hourUtc)
                                End If
                            Next

                            ' When the mask allows every hour, a single range delete replaces the
                            ' hour-by-hour loop. For a three-hour range with one masked hour, the
                            ' other two are deleted one by one instead.
                            If deleteAllHours Then
                                Dim deleteParams As New MyriadLog.DeleteHoursParams With {.FirstHourUtc = startUtc, .LastHourUtc = endUtc, .Reason = CType(0, MyriadLog.DeleteHoursParams.DeleteHoursReasonEnum)}
                                If Not Await playoutLog.DeleteHoursAsync(deleteParams, CType(0, MyriadLog.ImportLogReportingEnum), _ProgressWindow?.Progress) Then
                                    success = False
                                End If
                            Else
                                For hourIndex As Integer = 0 To hoursToDelete.Count - 1
                                    Dim hourUtc As Date = hoursToDelete(hourIndex)
                                    If _ProgressWindow Is Nothing = False Then
                                        _ProgressWindow.Progress.CurrentActionProgress = 100 * (hourIndex / hoursToDelete.Count)
                                        _ProgressWindow.Progress.CurrentActionCaption = "Remove Log: " & hourUtc.ToLocalTime.ToString("g")
                                    End If
                                    If Not Await playoutLog.DeleteHourAsync(hourUtc, Nothing, CType(0, MyriadLog.DeleteHoursParams.DeleteHoursReasonEnum), _CMDLineSilent) Then
                                        success = False
                                    End If
                                Next
                            End If

                            ' The hour count is the number of allowed hours in the range. In the
                            ' single range delete case it counts the hours whether or not the
                            ' delete succeeded.
                            hoursCount = hoursToDelete.Count
                            If _ProgressWindow Is Nothing = False Then
                                _ProgressWindow.Progress.CurrentActionProgress = 100
                                _ProgressWindow.Progress.CurrentActionSuccess = CType(1, ProgressItem.SuccessEnum)
                            End If
                            Dim metricValues As New Dictionary(Of String, Double) From {{"hoursCount", hoursCount}, {"result", CDbl(success)}}
                            AppMetrics.TrackEvent("RemoveLog", Nothing, metricValues)
                            AppMetrics.TrackMetric("RemoveLogHours", hoursCount, Nothing)
                        End If
                End Select
            End With
        End Using

        ' The v4 connection has already been disposed here. Any single failed add or delete turns
        ' the whole run into ActionFailed, even though other hours were written.
        If success Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
            Return ExitCodesEnum.Success
        Else
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed")
            Return ExitCodesEnum.ActionFailed
        End If
    End Function

    ''' <summary>
    ''' Merges the advert logs into the station's playout log for the requested range, clamped to
    ''' the hours the log holds. On success it can run the warnings report and repeat the merge for
    ''' enabled child stations. Station and date checks match SyncLogAsync, but no v4 database is
    ''' involved.
    ''' </summary>
    Private Async Function MergeAdvertsIntoLogAsync() As Task(Of ExitCodesEnum)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Dim success As Boolean = True
        If _ProgressWindow Is Nothing = False Then _ProgressWindow.Progress.AddAction($"Checking for Station ID {_StationId}")
        If _StationId < 0 Then
            If _ProgressWindow Is Nothing = False Then
                _ProgressWindow.Progress.CurrentActionSuccess = CType(2, ProgressItem.SuccessEnum)
                _ProgressWindow.Topmost = False
            End If
            MessageBox.Show("The Station ID was not specified, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No stationId")
            Return ExitCodesEnum.NoStationId
        End If
        If Not _MyriadDatabase.Stations.ContainsKey(_StationId) Then
            If _ProgressWindow Is Nothing = False Then
                _ProgressWindow.Progress.CurrentActionSuccess = CType(2, ProgressItem.SuccessEnum)
                _ProgressWindow.Topmost = False
            End If
            MessageBox.Show($"The Station ID specified ({_StationId}) is not valid, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Invalid stationId")
            Return ExitCodesEnum.InvalidStationId
        End If

        Dim station As StationInfo = _MyriadDatabase.Stations(_StationId)
        If _ProgressWindow Is Nothing = False Then
            _ProgressWindow.Progress.CurrentActionCaption = $"Connected to Station '{station.ToString}'"
            _ProgressWindow.Progress.CurrentActionProgress = 100
            _ProgressWindow.Progress.CurrentActionSuccess = CType(1, ProgressItem.SuccessEnum)
        End If

        Dim startDateString As String = GetStringSection2(Environment.CommandLine, "/start", "=", False, " ", True)
        If String.IsNullOrWhiteSpace(startDateString) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No startDate")
            Return ExitCodesEnum.NoStartDate
        End If
        Dim endDateString As String = GetStringSection2(Environment.CommandLine, "/end", "=", False, " ", True)
        If String.IsNullOrWhiteSpace(endDateString) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No endDate")
            Return ExitCodesEnum.NoEndDate
        End If
        ___BRDebug.Append($"StartDateString={startDateString}, EndDateString={endDateString}", DebugMode.Normal, DebugIndent.None)

        Dim startDate As Date = ParseDate(startDateString)
        If startDate.Kind = DateTimeKind.Unspecified Then startDate = Date.SpecifyKind(startDate, DateTimeKind.Local)
        Dim endDate As Date = ParseDate(endDateString)
        If endDate.Kind = DateTimeKind.Unspecified Then endDate = Date.SpecifyKind(endDate, DateTimeKind.Local)
        startDate = startDate.Date.AddHours(startDate.Hour)
        endDate = endDate.Date.AddHours(endDate.Hour + 1).AddSeconds(-1)
        If startDate > endDate Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Start date after end date")
            Return ExitCodesEnum.StartAfterEnd
        End If

        ' CBool throws on an empty or non-Boolean "/includeChildren", and the empty Catch leaves
        ' includeChildren False. Only text that CBool accepts, such as "True", enables child
        ' stations.
        Dim includeChildren As Boolean = False
        Try
            includeChildren = CBool(GetStringSection2(Environment.CommandLine, "/includeChildren", "=", False, " ", True))
        Catch ex As Exception
        End Try

        With _MyriadDatabase
            Dim playoutLog As MyriadLog = DirectCast(.GetSharedPlayoutLog(_StationId, _CMDLineSilent), MyriadLog)
            Dim firstSequence As LogItemSequence = playoutLog.ReadFirstSequence
            Dim lastSequence As LogItemSequence = playoutLog.ReadLastSequence
            ' A log with no hours, where the first base is not positive, skips the merge, and
            ' success stays True, so the exit code is Success.
            If firstSequence.SequenceBase > 0 Then
                Dim startUtc As Date = startDate.ToUniversalTime
                If startUtc < LogItemSequence.GetUtcDateTimeFromSequenceBase(firstSequence.SequenceBase) Then startUtc = LogItemSequence.GetUtcDateTimeFromSequenceBase(firstSequence.SequenceBase)
                Dim endUtc As Date = endDate.ToUniversalTime
                If endUtc > LogItemSequence.GetUtcDateTimeFromSequenceBase(lastSequence.SequenceBase) Then endUtc = LogItemSequence.GetUtcDateTimeFromSequenceBase(lastSequence.SequenceBase)

                ' The parent merge reports at level 0 when silent and level 1 otherwise. The child
                ' merges below always use 0.
                Dim mergeResult As MyriadLog.MergeAdvertLogResult = Await playoutLog.MergeAdvertLogAsync(New MyriadLog.MergeAdvertLogsParams(startUtc, endUtc, False, Nothing, CType(6, AutoSchedule.AutoScheduleParams.ReasonEnum)), If(_CMDLineSilent, CType(0, MyriadLog.ImportLogReportingEnum), CType(1, MyriadLog.ImportLogReportingEnum)), _ProgressWindow?.Progress)
                If mergeResult.Success Then
                    If Environment.CommandLine.IndexOf("/RunWarningsReport", StringComparison.InvariantCultureIgnoreCase) >= 0 AndAlso playoutLog.StationSettings.Scheduling.AutoWarningsReportAfterAdvertLogImport Then
                        If _ProgressWindow Is Nothing = False Then
                            _ProgressWindow.Progress.AddAction("Send Log: Running Warnings report")
                            _ProgressWindow.Progress.CurrentActionProgress = 50
                        End If
                        MyriadDatabaseCore5.Ui.Reports.ScheduledLog.RunScheduleWarningsReport(_ProgressWindow, playoutLog, startDate.ToUniversalTime, endDate.ToUniversalTime, True)
                        If _ProgressWindow Is Nothing = False Then
                            _ProgressWindow.Progress.CurrentActionProgress = 100
                            _ProgressWindow.Progress.CurrentActionSuccess = CType(1, ProgressItem.SuccessEnum)
                        End If
                    End If

                    ' Children are enabled stations whose parent id equals this log's station.
                    ' They are merged only after the parent succeeds, and their own results are
                    ' not checked, so the exit code reflects the parent merge alone.
                    If includeChildren Then
                        Dim childStations As List(Of StationInfo) = _MyriadDatabase.Stations.Values.Where(Function(s) s.IsEnabled AndAlso s.ParentStationId = playoutLog.StationId).ToList
                        For Each childStation As StationInfo In childStations
                            If _ProgressWindow Is Nothing = False Then
                                _ProgressWindow.Progress.CurrentActionCaption = $"Connected to Station: {childStation.ToString}"
                                _ProgressWindow.Progress.CurrentActionProgress = 100
                                _ProgressWindow.Progress.CurrentActionSuccess = CType(1, ProgressItem.SuccessEnum)
                            End If
                            Dim childLog As MyriadLog = DirectCast(_MyriadDatabase.GetSharedPlayoutLog(childStation.StationId, _CMDLineSilent), MyriadLog)
                            If childLog Is Nothing = False Then
                                Await childLog.MergeAdvertLogAsync(New MyriadLog.MergeAdvertLogsParams(startUtc, endUtc, False, Nothing, CType(6, AutoSchedule.AutoScheduleParams.ReasonEnum)), CType(0, MyriadLog.ImportLogReportingEnum), _ProgressWindow?.Progress)
                                If Environment.CommandLine.IndexOf("/RunWarningsReport", StringComparison.InvariantCultureIgnoreCase) >= 0 AndAlso childLog.StationSettings.Scheduling.AutoWarningsReportAfterAdvertLogImport Then
                                    MyriadDatabaseCore5.Ui.Reports.ScheduledLog.RunScheduleWarningsReport(_ProgressWindow, childLog, startDate.ToUniversalTime, endDate.ToUniversalTime, True)
                                End If
                            End If
                        Next
                    End If
                End If
                ' success comes from the parent merge result and is set whether or not that merge
                ' succeeded.
                success = mergeResult.Success
            End If
        End With

        If success Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
            Return ExitCodesEnum.Success
        Else
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed")
            Return ExitCodesEnum.ActionFailed
        End If
    End Function

    ''' <summary>
    ''' Removes adverts from the station's playout log for the requested range, clamped to the hours
    ''' the log holds. With "/includeChildren" it does the same for enabled child stations after the
    ''' parent succeeds. Checks and date snapping match MergeAdvertsIntoLogAsync.
    ''' </summary>
    Private Async Function RemoveAdvertsFromLogAsync() As Task(Of ExitCodesEnum)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Dim success As Boolean = True
        If _ProgressWindow Is Nothing = False Then _ProgressWindow.Progress.AddAction($"Checking for Station ID {_StationId}")
        If _StationId < 0 Then
            If _ProgressWindow Is Nothing = False Then
                _ProgressWindow.Progress.CurrentActionSuccess = CType(2, ProgressItem.SuccessEnum)
                _ProgressWindow.Topmost = False
            End If
            MessageBox.Show("The Station ID was not specified, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No stationId")
            Return ExitCodesEnum.NoStationId
        End If
        If Not _MyriadDatabase.Stations.ContainsKey(_StationId) Then
            If _ProgressWindow Is Nothing = False Then
                _ProgressWindow.Progress.CurrentActionSuccess = CType(2, ProgressItem.SuccessEnum)
                _ProgressWindow.Topmost = False
            End If
            MessageBox.Show($"The Station ID specified ({_StationId}) is not valid, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Invalid stationId")
            Return ExitCodesEnum.InvalidStationId
        End If

        Dim station As StationInfo = _MyriadDatabase.Stations(_StationId)
        If _ProgressWindow Is Nothing = False Then
            _ProgressWindow.Progress.CurrentActionCaption = $"Connected to Station '{station.ToString}'"
            _ProgressWindow.Progress.CurrentActionProgress = 100
            _ProgressWindow.Progress.CurrentActionSuccess = CType(1, ProgressItem.SuccessEnum)
        End If

        Dim startDateString As String = GetStringSection2(Environment.CommandLine, "/start", "=", False, " ", True)
        If String.IsNullOrWhiteSpace(startDateString) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No startDate")
            Return ExitCodesEnum.NoStartDate
        End If
        Dim endDateString As String = GetStringSection2(Environment.CommandLine, "/end", "=", False, " ", True)
        If String.IsNullOrWhiteSpace(endDateString) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No endDate")
            Return ExitCodesEnum.NoEndDate
        End If
        ___BRDebug.Append($"StartDateString={startDateString}, EndDateString={endDateString}", DebugMode.Normal, DebugIndent.None)

        Dim startDate As Date = ParseDate(startDateString)
        If startDate.Kind = DateTimeKind.Unspecified Then startDate = Date.SpecifyKind(startDate, DateTimeKind.Local)
        Dim endDate As Date = ParseDate(endDateString)
        If endDate.Kind = DateTimeKind.Unspecified Then endDate = Date.SpecifyKind(endDate, DateTimeKind.Local)
        startDate = startDate.Date.AddHours(startDate.Hour)
        endDate = endDate.Date.AddHours(endDate.Hour + 1).AddSeconds(-1)
        If startDate > endDate Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Start date after end date")
            Return ExitCodesEnum.StartAfterEnd
        End If

        Dim includeChildren As Boolean = False
        Try
            includeChildren = CBool(GetStringSection2(Environment.CommandLine, "/includeChildren", "=", False, " ", True))
        Catch ex As Exception
        End Try

        With _MyriadDatabase
            Dim playoutLog As MyriadLog = DirectCast(.GetSharedPlayoutLog(_StationId, _CMDLineSilent), MyriadLog)
            Dim firstSequence As LogItemSequence = playoutLog.ReadFirstSequence
            Dim lastSequence As LogItemSequence = playoutLog.ReadLastSequence
            If firstSequence.SequenceBase > 0 Then
                Dim startUtc As Date = startDate.ToUniversalTime
                If startUtc < LogItemSequence.GetUtcDateTimeFromSequenceBase(firstSequence.SequenceBase) Then startUtc = LogItemSequence.GetUtcDateTimeFromSequenceBase(firstSequence.SequenceBase)
                Dim endUtc As Date = endDate.ToUniversalTime
                If endUtc > LogItemSequence.GetUtcDateTimeFromSequenceBase(lastSequence.SequenceBase) Then endUtc = LogItemSequence.GetUtcDateTimeFromSequenceBase(lastSequence.SequenceBase)

                If _ProgressWindow Is Nothing = False Then _ProgressWindow.Progress.AddAction("Removing adverts:")
                ' The last progress action, just added as "Removing adverts:", is passed as the
                ' progress target. Without a progress window the "?." chain passes Nothing.
                Dim removeResult As MyriadLog.RemoveAdvertsResult = Await playoutLog.RemoveAdvertsAsync(New MyriadLog.RemoveAdvertsParams(startUtc, endUtc, True, Nothing), _ProgressWindow?.Progress.Actions.LastOrDefault, _CMDLineSilent)
                success = removeResult.Success
                ' Children run only after the parent's removal succeeds. Their results do not
                ' change success.
                If success And includeChildren Then
                    Dim childStations As List(Of StationInfo) = _MyriadDatabase.Stations.Values.Where(Function(s) s.IsEnabled AndAlso s.ParentStationId = playoutLog.StationId).ToList
                    For Each childStation As StationInfo In childStations
                        If _ProgressWindow Is Nothing = False Then
                            _ProgressWindow.Progress.CurrentActionCaption = $"Connected to Station: {childStation.ToString}"
                            _ProgressWindow.Progress.CurrentActionProgress = 100
                            _ProgressWindow.Progress.CurrentActionSuccess = CType(1, ProgressItem.SuccessEnum)
                            ' Each child gets a fresh action line before its removal, so the
                            ' LastOrDefault below points at that child's line and not the
                            ' parent's.
                            _ProgressWindow.Progress.AddAction("Removing adverts:")
                        End If
                        Dim childLog As MyriadLog = DirectCast(_MyriadDatabase.GetSharedPlayoutLog(childStation.StationId, _CMDLineSilent), MyriadLog)
                        If childLog Is Nothing = False Then
                            Await childLog.RemoveAdvertsAsync(New MyriadLog.RemoveAdvertsParams(startUtc, endUtc, True, Nothing), _ProgressWindow?.Progress.Actions.LastOrDefault, _CMDLineSilent)
                        End If
                    Next
                End If
            End If
        End With

        If success Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
            Return ExitCodesEnum.Success
        Else
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed")
            Return ExitCodesEnum.ActionFailed
        End If
    End Function

    ''' <summary>
    ''' Exports one media item as a transport file to "/filename", with optional extra files. The
    ''' checks for name, id and validity follow the same order and exit codes as ExportMediaFile.
    ''' Unlike that method, the export is awaited.
    ''' </summary>
    Private Async Function ExportTransportFileAsync() As Task(Of ExitCodesEnum)
        ___BRDebug.EnterMethod()
        Dim fileName As String = GetStringSection2(Environment.CommandLine, "/filename", "=", False, " ", True)
        If fileName = "" Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show("No transport file was specified to Export to, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("No transport file specified")
            Return ExitCodesEnum.NoFileName
        End If
        ' "/extraFiles" is optional. It is read before the id checks but only used below.
        Dim extraFiles As String = GetStringSection2(Environment.CommandLine, "/extraFiles", "=", False, " ", True)

        Dim mediaId As Integer = CInt(Val(GetStringSection2(Environment.CommandLine, "/mediaId", "=", False, " ", True)))
        If mediaId = 0 Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show("No Media ID was specified to Export into, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("No media item specified")
            Return ExitCodesEnum.NoMediaId
        End If
        If Not _MyriadDatabase.Media.IsMediaIdValid(mediaId) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show($"The Media ID ({mediaId.ToString}) was not valid, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("invalid media id specified " & mediaId.ToString)
            Return ExitCodesEnum.InvalidMediaId
        End If

        With _MyriadDatabase
            Dim exportParams As New MyriadMedia.ExportTransportFileParams
            With exportParams
                If _ProgressWindow Is Nothing = False Then .Progress = _ProgressWindow.Progress
                ' Extra file paths are split on "|", so "a.txt|b.txt" gives two entries. An empty
                ' switch leaves ExtraFiles at its default.
                If extraFiles > "" Then .ExtraFiles = extraFiles.Split("|"c)
            End With
            If Await .Media.ExportTransportFileAsync(mediaId, fileName, exportParams, _CMDLineSilent) Then
                ___BRDebug.ExitMethod("Success")
                Return ExitCodesEnum.Success
            Else
                ___BRDebug.ExitMethod("Failed")
                Return ExitCodesEnum.ActionFailed
            End If
        End With
    End Function

    ''' <summary>
    ''' Deletes one media item after checking that the id is non-zero and known. The library's
    ''' Boolean result maps to Success or ActionFailed.
    ''' </summary>
    Private Async Function DeleteMediaAsync() As Task(Of ExitCodesEnum)
        ___BRDebug.EnterMethod()
        Dim mediaId As Integer = CInt(Val(GetStringSection2(Environment.CommandLine, "/mediaId", "=", False, " ", True)))
        If mediaId = 0 Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show("No Media ID was specified to delete, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("No media item specified")
            Return ExitCodesEnum.NoMediaId
        End If
        If Not _MyriadDatabase.Media.IsMediaIdValid(mediaId) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show($"The Media ID ({mediaId.ToString}) was not valid, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("invalid media id specified " & mediaId.ToString)
            Return ExitCodesEnum.InvalidMediaId
        End If

        With _MyriadDatabase
            ' The progress target is passed through "?.", so a windowless run deletes with Nothing
            ' as progress.
            If Await .Media.DeleteItemAsync(mediaId, _ProgressWindow?.Progress, _CMDLineSilent) Then
                ___BRDebug.ExitMethod("Success")
                Return ExitCodesEnum.Success
            Else
                ___BRDebug.ExitMethod("Failed")
                Return ExitCodesEnum.ActionFailed
            End If
        End With
    End Function

    ''' <summary>
    ''' Moves the content of one media item to another. Both ids are checked in order: source
    ''' present, source valid, destination present, destination valid. The first failure decides the
    ''' exit code, so a bad source hides any problem with the destination.
    ''' </summary>
    Private Async Function MoveMediaAsync() As Task(Of ExitCodesEnum)
        ___BRDebug.EnterMethod()
        Dim sourceMediaId As Integer = CInt(Val(GetStringSection2(Environment.CommandLine, "/sourceMediaId", "=", False, " ", True)))
        If sourceMediaId = 0 Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show("No Media ID was specified to move, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("No source media item specified")
            Return ExitCodesEnum.NoMediaId
        End If
        If Not _MyriadDatabase.Media.IsMediaIdValid(sourceMediaId) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show($"The Source Media ID ({sourceMediaId.ToString}) was not valid, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("invalid source media id specified " & sourceMediaId.ToString)
            Return ExitCodesEnum.InvalidMediaId
        End If
        Dim destMediaId As Integer = CInt(Val(GetStringSection2(Environment.CommandLine, "/destMediaId", "=", False, " ", True)))
        If destMediaId = 0 Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show("No Media ID was specified to move to, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("No dest media item specified")
            Return ExitCodesEnum.NoMediaId
        End If
        If Not _MyriadDatabase.Media.IsMediaIdValid(destMediaId) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show($"The Destination Media ID ({destMediaId.ToString}) was not valid, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("invalid dest media id specified " & destMediaId.ToString)
            Return ExitCodesEnum.InvalidMediaId
        End If

        With _MyriadDatabase
            If _ProgressWindow?.Progress Is Nothing = False Then
                ' The progress caption gets both ids added, for example "Move Media item 12 to
                ' 34", so the display shows which move is running.
                _ProgressWindow.Progress.MultiLineCaption = EnumFunctions.EnumDescription(ActionMode) & $" {sourceMediaId} to {destMediaId}"
            End If
            If Await .Media.MoveItemAsync(sourceMediaId, destMediaId, _ProgressWindow?.Progress, _CMDLineSilent) Then
                ___BRDebug.ExitMethod("Success")
                Return ExitCodesEnum.Success
            Else
                ___BRDebug.ExitMethod("Failed")
                Return ExitCodesEnum.ActionFailed
            End If
        End With
    End Function

    ''' <summary>
    ''' Copies one media item to another, with the same order of id checks and exit codes as
    ''' MoveMediaAsync.
    ''' </summary>
    Private Async Function CopyMediaAsync() As Task(Of ExitCodesEnum)
        ___BRDebug.EnterMethod()
        Dim sourceMediaId As Integer = CInt(Val(GetStringSection2(Environment.CommandLine, "/sourceMediaId", "=", False, " ", True)))
        If sourceMediaId = 0 Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show("No Media ID was specified to Copy, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("No source media item specified")
            Return ExitCodesEnum.NoMediaId
        End If
        If Not _MyriadDatabase.Media.IsMediaIdValid(sourceMediaId) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show($"The Source Media ID ({sourceMediaId.ToString}) was not valid, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("invalid source media id specified " & sourceMediaId.ToString)
            Return ExitCodesEnum.InvalidMediaId
        End If
        Dim destMediaId As Integer = CInt(Val(GetStringSection2(Environment.CommandLine, "/destMediaId", "=", False, " ", True)))
        If destMediaId = 0 Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show("No Media ID was specified to Copy to, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("No dest media item specified")
            Return ExitCodesEnum.NoMediaId
        End If
        If Not _MyriadDatabase.Media.IsMediaIdValid(destMediaId) Then
            If _ProgressWindow Is Nothing = False Then _ProgressWindow.Topmost = False
            MessageBox.Show($"The Destination Media ID ({destMediaId.ToString}) was not valid, please contact GaldeLio for more information", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod("invalid dest media id specified " & destMediaId.ToString)
            Return ExitCodesEnum.InvalidMediaId
        End If

        With _MyriadDatabase
            If _ProgressWindow?.Progress Is Nothing = False Then
                _ProgressWindow.Progress.MultiLineCaption = EnumFunctions.EnumDescription(ActionMode) & $" {sourceMediaId} to {destMediaId}"
            End If
            ' The library copy's Boolean result alone decides between Success and ActionFailed.
            If Await .Media.CopyItemAsync(sourceMediaId, destMediaId, _ProgressWindow?.Progress, _CMDLineSilent) Then
                ___BRDebug.ExitMethod("Success")
                Return ExitCodesEnum.Success
            Else
                ___BRDebug.ExitMethod("Failed")
                Return ExitCodesEnum.ActionFailed
            End If
        End With
    End Function

End Class
