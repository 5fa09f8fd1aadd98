' A dialog for choosing the edit and recording audio devices held in the MediaDevicesSettings
' object passed to its constructor. The constructor loads the full device list and builds two
' OtherMediaDevice rows, each with its current device id and the devices it may offer. The rows
' are exposed through OtherMediaDevices for binding. Only OK writes the rows' DeviceId values back
' into the settings object and saves application settings.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Imports GaldeLio.Multimedia5
Imports GaldeLio.Common5

Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Ui
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.Ui
Imports GaldeLio.MyriadPlayoutCore5

Imports Xceed.Wpf.Toolkit

''' <summary>
''' Interaction logic for SmoothEditSettingsWindow.xaml
''' </summary>
Partial Friend Class SmoothEditSettingsWindow : Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Rebuilds the rows from _MediaDevices; with no settings object the collection stays empty,
    ''' and OK then writes nothing. The edit row offers AllowedAudioDevices, while the record row
    ''' offers wave-in devices only.
    ''' </summary>
    Private Sub SetupOtherMediaDevices()
        _OtherMediaDevices.Clear()
        If _MediaDevices Is Nothing Then Exit Sub
        _OtherMediaDevices.Add(New OtherMediaDevice(OtherMediaDevice.OtherDeviceTypeEnum.Edit) With {.Caption = "Edit Audio Device", .DeviceId = _MediaDevices.EditAudio, .AllowedAudioDevices = Me.AllowedAudioDevices})
        _OtherMediaDevices.Add(New OtherMediaDevice(OtherMediaDevice.OtherDeviceTypeEnum.Record) With {.Caption = "Recording Audio Device", .DeviceId = _MediaDevices.RecordAudio, .AllowedAudioDevices = Multimedia5Shared.GetAllWaveInDevices(True)})
    End Sub

    ''' <summary>
    ''' AllowedAudioDevices must be filled before SetupOtherMediaDevices, because the edit row
    ''' copies that list reference.
    ''' </summary>
    Public Sub New(ByVal mediaDevices As MediaDevicesSettings)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.AllowedAudioDevices = Multimedia5Shared.GetAllMediaDevices(Multimedia5Shared.MediaDeviceTypeEnum.All)
        _MediaDevices = mediaDevices
        SetupOtherMediaDevices()
    End Sub

    Private _MediaDevices As MediaDevicesSettings

    Private ReadOnly _WindowWatcher = New Metrics.WindowWatcher(Me)

    ''' <summary>
    ''' Values are written back by row type, so the order of rows in the collection does not matter.
    ''' When the dialog is shown modally, setting DialogResult closes it with a True result.
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        With _MediaDevices
            For Each otherDevice As OtherMediaDevice In _OtherMediaDevices
                Select Case otherDevice.DeviceType
                    Case OtherMediaDevice.OtherDeviceTypeEnum.Record
                        .RecordAudio = otherDevice.DeviceId
                    Case OtherMediaDevice.OtherDeviceTypeEnum.Edit
                        .EditAudio = otherDevice.DeviceId
                End Select
            Next
        End With

        Try
            ' A save failure is ignored so the dialog still closes as accepted.
            My.Settings.Save()
        Catch ex As Exception
        End Try

        _WindowWatcher.UserClickedOk()
        Me.DialogResult = True
    End Sub

    ''' <summary>
    ''' Only the metrics watcher is told; the settings object is left unchanged.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        _WindowWatcher.UserClickedCancel()
    End Sub

    Private _AllowedAudioDevices As List(Of Multimedia5Shared.MediaDevice)
    Public Property AllowedAudioDevices As List(Of Multimedia5Shared.MediaDevice)
        Get
            Return _AllowedAudioDevices
        End Get
        Set(ByVal obj As List(Of Multimedia5Shared.MediaDevice))
            ' List.Equals compares references, so assigning a different list with the same
            ' contents still raises PropertyChanged.
            If _AllowedAudioDevices Is Nothing OrElse Not _AllowedAudioDevices.Equals(obj) Then
                _AllowedAudioDevices = obj
                NotifyPropertyChanged("AllowedAudioDevices")
            End If
        End Set
    End Property

    ''' <summary>
    ''' One row of the dialog. Its type is fixed at construction, and the parameterless constructor
    ''' is private, so every row must be given a type.
    ''' </summary>
    Public Class OtherMediaDevice
        Public Enum OtherDeviceTypeEnum
            Record
            Edit
        End Enum
        Public Property DeviceType As OtherDeviceTypeEnum
        Public Property Caption As String
        Public Property DeviceId As Integer
        Public Property AllowedAudioDevices As List(Of Multimedia5Shared.MediaDevice)

        Private Sub New()

        End Sub

        Public Sub New(ByVal deviceType As OtherDeviceTypeEnum)
            Me.DeviceType = deviceType
        End Sub

    End Class

    Private _OtherMediaDevices = New ObjectModel.ObservableCollection(Of OtherMediaDevice)
    Public Property OtherMediaDevices As ObjectModel.ObservableCollection(Of OtherMediaDevice)
        Get
            Return Me._OtherMediaDevices
        End Get
        Set(value As ObjectModel.ObservableCollection(Of OtherMediaDevice))
            If Me._OtherMediaDevices Is Nothing OrElse Not Me._OtherMediaDevices.Equals(value) Then
                Me._OtherMediaDevices = value
                Me.NotifyPropertyChanged("OtherMediaDevices")
            End If
        End Set
    End Property

End Class
