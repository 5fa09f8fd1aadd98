Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5

Partial Class Application

    ''' <summary>
    ''' Loads the settings of the /Profile= profile (Profile1 when absent), opens the /Database=
    ''' database and takes the station and the media item to edit from /stationId= and /mediaId=.
    ''' Each failure returns its own exit code.
    ''' </summary>
    Private Async Function StartApplicationAsync() As Task(Of ExitCodesEnum)
        EnterMethod()
        ProfileName = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)
        If ProfileName = "" Then ProfileName = "Profile1"

        SharedSettings = New SharedSettings
        Dim res = SharedSettings.LoadProfile(ProfileName, True, SharedSettings.LoadProfileReportingLevelFlags.All)
        If res <> SharedSettings.LoadSettingsResultEnum.Loaded AndAlso res <> SharedSettings.LoadSettingsResultEnum.LoadedWithWarnings Then
            MessageBox.Show($"The Shared Settings could not be loaded for the profile '{ProfileName}'", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ExitMethod("failed to SharedSettings.LoadProfile")
            Return ExitCodesEnum.SettingsNotLoaded
        End If

        Dim databaseName As String = GetStringSection2(Environment.CommandLine, "/Database", "=", False, " ", True)
        If databaseName = "" Then
            MessageBox.Show("The database was not specified, please contact GaldeLio for more information", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ExitMethod("No database specified")
            Return ExitCodesEnum.NoDatabaseSpecified
        End If
        MyriadDatabase = New MyriadDatabase(Nothing, SharedSettings.FileLocations)
        If Not Await MyriadDatabase.OpenDatabaseAsync(databaseName, SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, False, False) Then
            MessageBox.Show($"The database '{databaseName}' could not be opened, please contact GaldeLio for more information", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ExitMethod("Failed to open the database")
            Return ExitCodesEnum.DatabaseNotOpened
        End If

        _StationId = CInt(Val(GetStringSection2(Environment.CommandLine, "/stationId", "=", False, " ", True)))
        _EditMediaId = CInt(Val(GetStringSection2(Environment.CommandLine, "/mediaId", "=", False, " ", True)))
        ExitMethod("Success")
        Return ExitCodesEnum.Success
    End Function

End Class
