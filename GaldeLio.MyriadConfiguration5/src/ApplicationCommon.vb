' Runs startup and shutdown for the WPF configuration utility. Startup sets each library's debug
' mode and stops if IsApplicationAlreadyRunning reports true. It then initialises metrics and
' calls StartApplication, which picks a profile, sets up per-profile logging and the profile
' directory, and loads the shared settings. The main window is shown only after all of that
' succeeds. On exit the settings are saved, the window is closed, and the exit code is overridden
' when the shared settings never loaded.
Imports System.Windows
Imports System.Windows.Media
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' Set from the command line in StartApplication; it lowers the reporting level for directory
    ''' creation and profile loading.
    ''' </summary>
    Friend CmdLineSilent As Boolean = False
    Friend AppMetrics As New Metrics(Me, False)

    ''' <summary>
    ''' Filled in by StartApplication, whose local variable of the same name hides this property
    ''' until the explicit Me.ProfileName assignment.
    ''' </summary>
    Friend Property ProfileName As String
    Friend Property SharedSettings As MyriadDatabaseCore5.SharedSettings

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Xceed.Wpf.Toolkit.Licenser.LicenseKey = "XXXXX-XXXXX-XXXXX-XXXX"
        Dim ExitCode As ExitCodesEnum
        Dim win As MainWindow

        ' Debug setup reads the raw command-line arguments first, so the DebugMode passed to every
        ' library below reflects them.
        InitDebug(Environment.GetCommandLineArgs.ToList)
        EnterMethod()

        Append("Setting library debug modes", DebugMode.Normal, DebugIndent.None)
        CommonShared.SetDebugMode("", DebugMode)
        MediaEngCoreShared.SetDebugMode("", DebugMode)
        MyriadMediaEngineCore5.Ui.MediaEngCoreUiShared.SetDebugMode("", DebugMode)
        MyriadDatabaseCore5.DbCoreShared.SetDebugMode("", DebugMode)
        MyriadDatabaseCore5.Ui.DbCoreUiShared.SetDebugMode("", DebugMode)
        MyriadPlayoutCore5.PlayoutCoreShared.SetDebugMode("", DebugMode)
        MyriadPlayoutCore5.Ui.PlayoutCoreUiShared.SetDebugMode("", DebugMode)

        'Make sure a previous version isn't still running (it can do a lot of damage if it is)
        If IsApplicationAlreadyRunning(False) Then
            ' Shutdown only requests the exit, so Exit Sub is still needed to keep metrics,
            ' profile loading and the main window from starting.
            Shutdown(99)
            Exit Sub
        End If

        'Initialise metrics
        Append("Initialising Statistics", DebugMode.Normal, DebugIndent.None)
        AppMetrics.InitializeApplication("00000000-0000-0000-0000-000000000000", "00000000-0000-0000-0000-000000000000", "ConfigurationUtility")
        Metrics.SetUserId(My.Computer.Name)

        'Start the application
        ExitCode = StartApplication()

        ' Any failure code from StartApplication becomes the process exit code, and no main window
        ' is created, so MainWindow stays Nothing for the exit handler.
        If ExitCode <> ExitCodesEnum.NoError Then
            Shutdown(ExitCode)
            Exit Sub
        End If

        'Show the main window, trigger startup of everything
        win = New MainWindow
        Me.MainWindow = win
        Me.MainWindow.Show()

        ExitMethod()
    End Sub

    Private Function StartApplication() As ExitCodesEnum
        Dim ProfileName As String
        Dim DirName As String

        EnterMethod()

        ' Matches "/silent" anywhere in the command line, ignoring case.
        CmdLineSilent = (Environment.CommandLine.IndexOf("/silent", StringComparison.InvariantCultureIgnoreCase) >= 0)

        Append("Selecting Profile", DebugMode.Normal, DebugIndent.None)
        ProfileName = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)
        ' An empty name means no profile was given on the command line. In single-profile mode the
        ' fallback is "Profile1"; otherwise the user picks one, starting from the last-used
        ' profile.
        If ProfileName = "" Then
            If Profiles.IsMultiProfilesEnabled = False Then
                ProfileName = "Profile1"
            Else
                Dim p As New SelectProfileParams With {.SelectedProfileName = My.Settings.LastProfile, .Background = CType(FindResource("DarkBlueBackground"), Brush)}
                ProfileName = SelectProfileWindow.Show(ProfileDescription.LocationTypeFlags.Remote Or ProfileDescription.LocationTypeFlags.Local, "Select profile", p)
                ' The returned name only signals cancellation; the name actually used is read back
                ' from the params object.
                If ProfileName = "" Then
                    ExitMethod("No profile selected")
                    Return ExitCodesEnum.NoProfileSelected
                End If
                ProfileName = p.SelectedProfileName
            End If
        End If
        Me.ProfileName = ProfileName

        ' Logging can only start here, because the log folder lies under the chosen profile's
        ' local files directory.
        MediaEngCoreShared.AppLog.SetupLogging(GetLocalFilesDirectory(ProfileName) & "\Logs\MyriadConfigurationUtility5", AppLog.FileFlags.Daily)
        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "", "Loaded Profile " & ProfileName)
        My.Settings.LastProfile = ProfileName
        ' A failed save of the last-used profile is ignored, so it never blocks startup.
        Try
            My.Settings.Save()
        Catch ex As Exception
        End Try

        DirName = MediaEngCoreShared.GetMyriadLocalFilesDirectory(ProfileName)
        If SharedMethods.CreateDirectory(DirName, CmdLineSilent) = False Then
            ExitMethod(String.Format("Failed to create Profile directory '{0}'", DirName))
            Return ExitCodesEnum.CannotCreateProfileDirectory
        End If

        SharedSettings = New MyriadDatabaseCore5.SharedSettings
        ' Only Warning is reported to the user. NotLoaded and Valid both fall through, so startup
        ' still returns NoError, and a NotLoaded state is reported later through the exit code.
        Select Case SharedSettings.LoadProfile(ProfileName, True, If(CmdLineSilent, MyriadDatabaseCore5.SharedSettings.LoadProfileReportingLevelFlags.None, MyriadDatabaseCore5.SharedSettings.LoadProfileReportingLevelFlags.All))
            Case MyriadDatabaseCore5.SharedSettings.ValidationResultFlags.Warning
                MessageBox.Show("There is a problem with your Settings, please review the settings.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Case MyriadDatabaseCore5.SharedSettings.ValidationResultFlags.NotLoaded
            Case MyriadDatabaseCore5.SharedSettings.ValidationResultFlags.Valid
        End Select

        ExitMethod("Success")
        Return ExitCodesEnum.NoError
    End Function

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "", "Closing")

        Try
            My.Settings.Save()
        Catch
        End Try

        ' Nothing when startup stopped before the main window was created.
        If MainWindow IsNot Nothing Then
            MainWindow.Close()
        End If

        ' Nothing when startup stopped before the settings were created. Otherwise the settings
        ' are re-validated silently, and a NotLoaded result replaces whatever exit code was
        ' requested.
        If SharedSettings IsNot Nothing Then
            If SharedSettings.ValidateSettings(MyriadDatabaseCore5.SharedSettings.LoadProfileReportingLevelFlags.None) = MyriadDatabaseCore5.SharedSettings.ValidationResultFlags.NotLoaded Then
                e.ApplicationExitCode = ExitCodesEnum.SettingsFileNotLoaded
            End If
        End If

        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "", "Closed - Final tidyup complete.")
    End Sub
End Class
