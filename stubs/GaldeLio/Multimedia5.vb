' Stand-in for the maker's GaldeLio.Multimedia5 library: it lists audio devices through
' GaldeLio.Smx5 (render devices as media devices, capture devices as wave-in devices).
Imports GaldeLio.Smx5

Namespace GaldeLio.Multimedia5

    Public NotInheritable Class Multimedia5Shared

        Public Enum MediaDeviceTypeEnum
            All
        End Enum

        Public Class MediaDevice
            ''' <summary>
            ''' The wave device id.
            ''' </summary>
            Public Property Id As Integer
            Public Property Name As String

            Public Overrides Function ToString() As String
                Return Name
            End Function
        End Class

        Public Shared Function GetAllMediaDevices(deviceType As MediaDeviceTypeEnum) As List(Of MediaDevice)
            Return ToMediaDevices(Devices(Smx.DeviceTypeEnum.Render))
        End Function

        ''' <summary>
        ''' With refresh False, the capture devices that Smx5 listed last.
        ''' </summary>
        Public Shared Function GetAllWaveInDevices(refresh As Boolean) As List(Of MediaDevice)
            Return ToMediaDevices(If(refresh, Devices(Smx.DeviceTypeEnum.Capture), SmxDeviceEnumerator.CaptureDevices))
        End Function

        Private Shared Function Devices(deviceType As Smx.DeviceTypeEnum) As IEnumerable(Of SmxDeviceInfo)
            If Not Smx.IsInitialised Then Smx.Initialise()
            Return SmxDeviceEnumerator.EnumerateDevices(deviceType)
        End Function

        Private Shared Function ToMediaDevices(devices As IEnumerable(Of SmxDeviceInfo)) As List(Of MediaDevice)
            Return devices.Select(Function(d) New MediaDevice With {.Id = d.WaveDeviceId, .Name = d.Name}).ToList
        End Function

    End Class

End Namespace
