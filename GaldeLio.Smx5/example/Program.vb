Imports GaldeLio.Smx5

''' <summary>
''' Lists the audio devices of the endpoint file named on the command line, as a host program does:
''' it hands the library the device enumerator, then asks for the devices.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: Smx5Example.exe ENDPOINT-FILE")
            Return 1
        End If
        Smx.Initialise(New WindowsAudio.EndpointFileEnumerator(args(0)))

        For Each deviceType As Smx.DeviceTypeEnum In {Smx.DeviceTypeEnum.Render, Smx.DeviceTypeEnum.Capture}
            Console.WriteLine($"{deviceType} devices:")
            For Each device As SmxDeviceInfo In SmxDeviceEnumerator.EnumerateDevices(deviceType)
                Console.WriteLine($"  {If(device.IsDefault, "*", " ")} {device.Name}  [{device.ID}]")
                Console.WriteLine($"      outputs {device.SmxOutputCount}, {Describe(device.Format)}, index {device.Index}, wave id {device.WaveDeviceId}")
            Next
        Next
        Console.WriteLine($"Wave device ids enabled: {SmxDeviceEnumerator.WaveDeviceIdsEnabled}")
        Console.WriteLine($"Default render device: {If(SmxDeviceEnumerator.GetDefaultRenderDevice()?.Name, "(none)")}")
        Console.WriteLine($"Default capture device: {If(SmxDeviceEnumerator.GetDefaultCaptureDevice()?.Name, "(none)")}")
        Return 0
    End Function

    Private Function Describe(format As SmxAudioFormat) As String
        Return $"{format.Frequency} Hz, {format.BitsPerSample}-bit, {CInt(format.Channels)} channels"
    End Function

End Module
