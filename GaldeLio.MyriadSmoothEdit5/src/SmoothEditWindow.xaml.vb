Imports System.Windows
Imports GaldeLio.MyriadCore5.DataLocations
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5

''' <summary>
''' Shows the media item being edited (its title and file), and opens the device settings and the
''' list of macro commands.
''' </summary>
Class SmoothEditWindow

    Public Property StationId As Integer
    Public Property AttributesStationId As Integer

    ''' <summary>
    ''' Makes the media devices setting on first use, so that the settings dialog has one to edit.
    ''' </summary>
    Public Function LoadSettingsAsync() As Task
        If My.Settings.MediaDevices Is Nothing Then My.Settings.MediaDevices = New MediaDevicesSettings
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Reads the item from the database; False, with a message when reportErrors, if it can't.
    ''' </summary>
    Public Function OpenMediaAsync(mediaId As Integer, logItem As LogItem, editType As EditMediaTypeEnum, reportErrors As Boolean) As Task(Of Boolean)
        Dim media As MyriadMedia = My.Application.MyriadDatabase.Media
        Dim item As MediaItem = media.ReadItem(mediaId, Not reportErrors)
        If item Is Nothing Then
            If reportErrors Then MessageBox.Show(Me, $"The media item {mediaId} could not be read.", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return Task.FromResult(False)
        End If
        Title = $"{GetApplicationTitle()} - {mediaId}: {item.ItemTitle}"
        ItemTitleText.Text = item.ItemTitle
        ItemFileText.Text = media.ReadItemLocation(mediaId, LocationTypeEnum.Primary, Not reportErrors)
        Return Task.FromResult(True)
    End Function

    Private Sub SettingsButton_Click(sender As Object, e As RoutedEventArgs) Handles SettingsButton.Click
        Dim settingsWindow As New SmoothEditSettingsWindow(My.Settings.MediaDevices) With {.Owner = Me}
        settingsWindow.ShowDialog()
    End Sub

    Private Sub CommandsButton_Click(sender As Object, e As RoutedEventArgs) Handles CommandsButton.Click
        My.Application.DisplayAvailableMacroCommands()
    End Sub

End Class
