Imports System.IO
Imports Xunit

''' <summary>
''' Through SmxDeviceEnumerator as a program calls it, with the Windows audio stand-in over an
''' endpoint file that each test writes. One class, as the library's state is shared.
''' </summary>
Public Class SmxDeviceEnumeratorTests

    Private Shared Sub UseEndpoints(ParamArray lines As String())
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllLines(path, lines)
        Smx.Initialise(New WindowsAudio.EndpointFileEnumerator(path))
        File.Delete(path)
    End Sub

    <Fact>
    Public Sub ListsRenderDevices()
        UseEndpoints("Render|Active|{r1}|Speakers|2|48000|24|Default")
        Dim device As SmxDeviceInfo = SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render).Single
        Assert.Equal("Speakers", device.Name)
        Assert.Equal("{r1}", device.ID)
        Assert.Equal(Smx.DeviceTypeEnum.Render, device.Type)
        Assert.Equal(48000, device.Format.Frequency)
        Assert.Equal(24, device.Format.BitsPerSample)
        Assert.Equal(SmxDeviceInfo.ChannelsEnum.Stereo, device.Format.Channels)
        Assert.Equal(-1S, device.WaveDeviceId)
        Assert.Same(SmxDeviceEnumerator.RenderDevices.Single, device)
    End Sub

    <Fact>
    Public Sub ListsCaptureDevices()
        UseEndpoints("Render|Active|{r1}|Speakers|2|48000|16|", "Capture|Active|{c1}|Microphone|1|44100|16|")
        Dim device As SmxDeviceInfo = SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Capture).Single
        Assert.Equal("Microphone", device.Name)
        Assert.Equal(Smx.DeviceTypeEnum.Capture, device.Type)
        Assert.Same(SmxDeviceEnumerator.CaptureDevices.Single, device)
    End Sub

    <Fact>
    Public Sub GivesTheDefaultDevices()
        UseEndpoints("Render|Active|{r1}|Speakers|2|48000|16|", "Render|Active|{r2}|Headphones|2|48000|16|Default",
                     "Capture|Active|{c1}|Microphone|1|44100|16|Default")
        Dim render As SmxDeviceInfo = SmxDeviceEnumerator.GetDefaultRenderDevice()
        Assert.Equal("{r2}", render.ID)
        Assert.Equal(-1, render.Index)
        Assert.Equal("Microphone", SmxDeviceEnumerator.GetDefaultCaptureDevice().Name)
    End Sub

    <Fact>
    Public Sub SortsByNameWhileIndexKeepsTheEndpointPosition()
        UseEndpoints("Render|Active|{r1}|Zeta|2|48000|16|", "Render|Active|{r2}|Alpha|2|48000|16|", "Render|Active|{r3}|Mid|2|48000|16|")
        Dim devices = SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render).ToList
        Assert.Equal({"Alpha", "Mid", "Zeta"}, devices.Select(Function(d) d.Name))
        Assert.Equal({1, 2, 0}, devices.Select(Function(d) d.Index))
    End Sub

    <Fact>
    Public Sub MarksOnlyTheDefaultDevice()
        UseEndpoints("Render|Active|{r1}|A|2|48000|16|", "Render|Active|{r2}|B|2|48000|16|Default", "Render|Active|{r3}|C|2|48000|16|")
        Dim devices = SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render)
        Assert.Equal({False, True, False}, devices.Select(Function(d) d.IsDefault))
    End Sub

    <Fact>
    Public Sub CountsOutputsAsChannelPairs()
        UseEndpoints("Render|Active|{r1}|A mono|1|48000|16|", "Render|Active|{r2}|B stereo|2|48000|16|", "Render|Active|{r3}|C eight|8|48000|16|")
        Dim devices = SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render)
        Assert.Equal({1UI, 1UI, 4UI}, devices.Select(Function(d) d.SmxOutputCount))
        Assert.Equal(8, CInt(devices.Last.Format.Channels))
    End Sub

    <Fact>
    Public Sub TrimsIdAndName()
        UseEndpoints("Render|Active|  {r1} |  Speakers  |2|48000|16|")
        Dim device = SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render).Single
        Assert.Equal("{r1}", device.ID)
        Assert.Equal("Speakers", device.Name)
    End Sub

    <Fact>
    Public Sub LeavesOutInactiveEndpointsAndTheOtherFlow()
        UseEndpoints("Render|Disabled|{r1}|Off|2|48000|16|", "Render|Unplugged|{r2}|Out|2|48000|16|",
                     "Render|Active|{r3}|On|2|48000|16|", "Capture|Active|{c1}|Mic|1|48000|16|")
        Assert.Equal({"On"}, SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render).Select(Function(d) d.Name))
    End Sub

    <Fact>
    Public Sub ReplacesRenderDevicesAndEmptiesTheEarlierList()
        UseEndpoints("Render|Active|{r1}|Speakers|2|48000|16|")
        SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render)
        Dim earlier As List(Of SmxDeviceInfo) = SmxDeviceEnumerator.RenderDevices
        Dim result = SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render)
        Assert.Empty(earlier)
        Assert.Same(result, SmxDeviceEnumerator.RenderDevices)
        Assert.Single(SmxDeviceEnumerator.RenderDevices)
    End Sub

    <Fact>
    Public Sub NotInitialisedGivesInvalidOperationException()
        Dim field = GetType(Smx).GetField("_IsInitialised", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        field.SetValue(Nothing, False)
        Assert.Throws(Of InvalidOperationException)(Function() SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render))
    End Sub

    <Fact>
    Public Sub InvalidDeviceTypeGivesArgumentExceptionAndLeavesTheListsAlone()
        UseEndpoints("Render|Active|{r1}|Speakers|2|48000|16|", "Capture|Active|{c1}|Mic|1|48000|16|")
        SmxDeviceEnumerator.RenderDevices = New List(Of SmxDeviceInfo)
        SmxDeviceEnumerator.CaptureDevices = New List(Of SmxDeviceInfo)
        Assert.Throws(Of ArgumentException)(Function() SmxDeviceEnumerator.EnumerateDevices(CType(7, Smx.DeviceTypeEnum)))
        Assert.Empty(SmxDeviceEnumerator.RenderDevices)
        Assert.Empty(SmxDeviceEnumerator.CaptureDevices)
    End Sub

    <Fact>
    Public Sub NoDefaultEndpointGivesNothing()
        UseEndpoints("Render|Active|{r1}|Speakers|2|48000|16|", "Render|Disabled|{r2}|Off|2|48000|16|Default")
        Assert.Null(SmxDeviceEnumerator.GetDefaultRenderDevice())
        Assert.False(SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render).Single.IsDefault)
    End Sub

End Class
