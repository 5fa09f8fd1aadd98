' Drives the editor's startup and shutdown. On Startup it sets up debugging, checks for the
' required runtimes and a command-line validation code, and starts metrics. It then awaits
' StartApplicationAsync, logs in the current Windows user, and opens a SmoothEditWindow on the
' media item to edit. Each failing step shuts the application down with its own exit code and
' stops the sequence, so later steps can assume the earlier ones succeeded. Login reads
' SharedSettings, so it must run after startup has filled it in. On Exit, settings are saved, the
' main window is closed, and the database is closed and released.
Imports System.Windows

Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Ui
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.Ui
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.Multimedia5

Imports Xceed.Wpf.Toolkit

Partial Class Application

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.
    Public AppMetrics As New Common5.Metrics(Me, False)

    Public Property ProfileName As String = ""

    Public Property SharedSettings As SharedSettings

    Public Property PlayoutSettings As PlayoutSettingsCore

    Public Property MyriadDatabase As MyriadDatabase

    Private _StationId As Integer = 0
    Private _EditMediaId As Integer = 0

    Public Property CurrentUser As MyriadUser

    ''' <summary>
    ''' Uses the Windows account name as both display name and login name. CurrentUser is replaced
    ''' only when that user's preferences load from the Users folder under the data location;
    ''' otherwise False is returned and CurrentUser keeps its previous value.
    ''' </summary>
    Public Function Login(ByVal silentMode As Boolean) As Boolean
        EnterMethod()
        Dim newUser = New MyriadUser
        With newUser
            .Name = Environment.UserName
            .LoginName = Environment.UserName
            Dim newPreferences = GaldeLio.MyriadDatabaseCore5.Preferences.LoadUserPreferences(.LoginName, SharedSettings.FileLocations.Data & "\Users", False)
            If Not newPreferences Is Nothing Then
                .Preferences = newPreferences

                ' A fresh permissions list is created, both favourites edit rights are granted,
                ' and the rights are then synced into that list so the collection matches them.
                .PermissionsCollection = New GaldeLio.Directory5.PermissionsList
                With .MyriadPermissions
                    .Favourites.CanEditPersonal = True
                    .Favourites.CanEditShared = True
                End With
                .MyriadPermissions.SyncMyriadPermissionsToPermissions(.PermissionsCollection)
            Else
                ExitMethod("failed to Preferences.LoadUserPreferences")
                Return False
            End If
        End With
        Me.CurrentUser = newUser
        ExitMethod("Completed")
        Return True
    End Function

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        ' A failed settings save is ignored so that the window and database are still closed
        ' below.
        Try
            My.Settings.Save()
        Catch ex As Exception
        End Try

        If Not Me.MainWindow Is Nothing Then
            Me.MainWindow.Close()
        End If

        ' The reference is cleared after closing so nothing later reuses a closed database.
        If Not Me.MyriadDatabase Is Nothing Then
            Me.MyriadDatabase.CloseDatabase()
            Me.MyriadDatabase = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes the macro command list as text and as HTML into the local file directory, then tries
    ''' to open the HTML file with its associated program. A failure to launch is silently ignored,
    ''' while a failure to write is reported.
    ''' </summary>
    Public Sub DisplayAvailableMacroCommands()
        Const fileName As String = "Myriadv5Commands.txt"
        Const htmlFileName As String = "Myriadv5Commands.html"
        Dim commandsFilePath = IO.Path.Combine(My.Application.SharedSettings.MyriadLocalFileDirectory, fileName)
        Dim htmlFilePath = IO.Path.Combine(My.Application.SharedSettings.MyriadLocalFileDirectory, htmlFileName)

        Try
            IO.File.WriteAllText(commandsFilePath, Commands.ProcessorBase.GetAvailableCommandsText)
            IO.File.WriteAllText(htmlFilePath, Commands.ProcessorBase.GetAvailableCommandsHtml)
            Try
                Process.Start(htmlFilePath)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ReportError("displaying the list of available commands", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' As an Async Sub event handler, code after each Await resumes later, so every check that
    ''' fails must both shut down and exit the handler.
    ''' </summary>
    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Licenser.LicenseKey = "YOUR-XCEED-LICENSE-KEY"

        ' Debugging is configured from the command-line arguments before the first EnterMethod
        ' trace call.
        InitDebug(Environment.GetCommandLineArgs.ToList)
        EnterMethod()
        If CheckAndPromptForVS2015Runtimes("PSSStream4WAS") = False Then
            ExitMethod("VS2015 Runtimes not found")
            Me.Shutdown(96)
            Exit Sub
        End If

        Append("Setting library debug modes", DebugMode.Normal, DebugIndent.None)
        ' Each library is given the same debug mode as the application so their traces match.
        Common5.CommonShared.SetDebugMode("", ___BRDebug.DebugMode)
        MediaEngCoreShared.SetDebugMode("", ___BRDebug.DebugMode)
        MediaEngCoreUiShared.SetDebugMode("", ___BRDebug.DebugMode)
        DbCoreShared.SetDebugMode("", ___BRDebug.DebugMode)
        DbCoreUiShared.SetDebugMode("", ___BRDebug.DebugMode)

        ' The lowercased value given with the /validation switch on the command line must pass the
        ' database core check; otherwise the user is warned and the editor exits.
        If DbCoreShared.CheckValidationCode(GetStringSection2(Environment.CommandLine, "/validation", "=", False, " ", True).ToLower) = False Then
            System.Windows.MessageBox.Show("The editor was not opened correctly, please contact GaldeLio for more information", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Me.Shutdown(2)
            Exit Sub
        End If

        AppMetrics.InitializeApplication("YOUR-METRICS-APP-ID", "YOUR-METRICS-APP-ID", "SmoothEdit")
        Common5.Metrics.SetUserId(My.Computer.Name)

        ' Any result other than Success is passed straight through as the process exit code.
        Dim startAppResult = Await Me.StartApplicationAsync()
        If startAppResult <> ExitCodesEnum.Success Then
            Me.Shutdown(startAppResult)
            Exit Sub
        End If

        If Not My.Application.Login(False) Then
            Me.Shutdown(91)
            Exit Sub
        End If

        ' Open media
        Dim smoothEditWindow = New SmoothEditWindow
        With smoothEditWindow
            ' Settings are loaded before the station ids are set. The attributes id is looked up
            ' in MyriadDatabase, so the database must be open by this point. The media is opened
            ' only after the window is shown.
            Await .LoadSettingsAsync
            .StationId = Me._StationId
            .AttributesStationId = My.Application.MyriadDatabase.GetStationAttributesId(Me._StationId)
            .Show()
            Await .OpenMediaAsync(Me._EditMediaId, Nothing, EditMediaTypeEnum.Normal, True)
        End With
        ' Registering the window as MainWindow lets Application_Exit close it.
        Me.MainWindow = smoothEditWindow
        Me.MainWindow.Show()

        AppMetrics.ApplicationStartupFinished()
        ExitMethod()
    End Sub

End Class
