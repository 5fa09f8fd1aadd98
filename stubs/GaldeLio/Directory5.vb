' Stand-in for the maker's GaldeLio.Directory5 library (the directory database of events and
' permissions): a plain stand-in that keeps the events in a text file under the profile's data location.
Imports System.IO
Imports GaldeLio.Common5

Namespace GaldeLio.Directory5

    Public Class ProductInfo
        Public ReadOnly Property LicenceName As String
        Public ReadOnly Property ProductCode As String
        Public ReadOnly Property ApplicationName As String
        Public ReadOnly Property ProductId As Integer

        Public Sub New(licenceName As String, productCode As String, applicationName As String, productId As Integer)
            Me.LicenceName = licenceName
            Me.ProductCode = productCode
            Me.ApplicationName = applicationName
            Me.ProductId = productId
        End Sub
    End Class

    Public Class EventItem
        Public Enum DirectoryEventStatusEnum
            Failed = 0
            Success = 1
        End Enum

        Public Property EventDateTimeUtc As Date = Date.UtcNow
        Public Property Text As String
        Public Property Status As DirectoryEventStatusEnum = DirectoryEventStatusEnum.Success
    End Class

    Public NotInheritable Class SecurityLogging
        Public Enum ScheduledLogEventIdsEnum
            LogImported = 21
        End Enum
    End Class

    ''' <summary>
    ''' The names of the permissions granted.
    ''' </summary>
    Public Class PermissionsList
        Inherits List(Of String)
    End Class

    ''' <summary>
    ''' Events are appended to the file DatabaseName-Events.txt in the profile's data location.
    ''' </summary>
    Public Class DirectoryDatabase

        Private ReadOnly _ProductInfo As ProductInfo
        Private _DataFolder As String
        Private _EventsFile As String

        Public Property SqlConnectionSettings As SqlConnectionSettings
        Public Property DatabaseName As String = "Directory"

        Public Sub New(productInfo As ProductInfo)
            _ProductInfo = productInfo
        End Sub

        Public Sub LoadProfile(profileName As String, silent As Boolean)
            Dim settings As New MyriadDatabaseCore5.SharedSettings
            settings.LoadProfile(profileName, False, If(silent, MyriadDatabaseCore5.SharedSettings.LoadProfileReportingLevelFlags.None, MyriadDatabaseCore5.SharedSettings.LoadProfileReportingLevelFlags.All))
            _DataFolder = settings.FileLocations?.Data
        End Sub

        ''' <summary>
        ''' False when the profile's data location does not exist.
        ''' </summary>
        Public Function OpenDefaultDatabaseAsync(silent As Boolean) As Task(Of Boolean)
            If Not Directory.Exists(_DataFolder) Then Return Task.FromResult(False)
            _EventsFile = Path.Combine(_DataFolder, DatabaseName & "-Events.txt")
            Return Task.FromResult(True)
        End Function

        Public Function LogApplicationLoadedAsync(info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo) As Task
            Return AddEventAsync(New EventItem With {.Text = $"{_ProductInfo.ApplicationName} loaded: {info.AssemblyName} {info.Version}"})
        End Function

        Public Function AddEventAsync(eventItem As EventItem) As Task
            If _EventsFile IsNot Nothing Then File.AppendAllText(_EventsFile, $"{eventItem.EventDateTimeUtc:o}{vbTab}{eventItem.Status}{vbTab}{eventItem.Text}{Environment.NewLine}")
            Return Task.CompletedTask
        End Function

        Public Function CloseDatabaseAsync(silent As Boolean) As Task
            _EventsFile = Nothing
            Return Task.CompletedTask
        End Function

    End Class

End Namespace
