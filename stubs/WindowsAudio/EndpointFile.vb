' Stand-in for the Windows audio system's device enumerator (MMDeviceEnumerator) and its endpoints.
' The endpoints come from a text file, one a line, fields separated by "|":
'   data flow (Render or Capture) | state (Active, Disabled, NotPresent, Unplugged) | id |
'   friendly name | channels | sample rate | bits per sample | Default, or nothing
' Blank lines and lines starting with # are skipped.
Imports System.IO
Imports System.Runtime.InteropServices
Imports GaldeLio.Smx5.Internal

Public Class EndpointFileEnumerator
    Implements MediaFoundation.IMMDeviceEnumerator

    Friend Const E_NOTFOUND As Integer = &H80070490
    Friend Const E_INVALIDARG As Integer = &H80070057

    ''' <summary>
    ''' The DEVICE_STATE_XXX bit of each state name.
    ''' </summary>
    Private Enum EndpointState
        Active = 1
        Disabled = 2
        NotPresent = 4
        Unplugged = 8
    End Enum

    Private ReadOnly _Endpoints As New List(Of Endpoint)

    Public Sub New(endpointFile As String)
        For Each line As String In File.ReadAllLines(endpointFile)
            If line.Trim = "" OrElse line.TrimStart.StartsWith("#") Then Continue For
            Dim f As String() = line.Split("|"c)
            _Endpoints.Add(New Endpoint With {
                .Flow = [Enum].Parse(GetType(MediaFoundation.DataFlow), f(0).Trim, True),
                .State = [Enum].Parse(GetType(EndpointState), f(1).Trim, True),
                .Id = f(2),
                .FriendlyName = f(3),
                .Channels = CUShort(f(4)),
                .SampleRate = CUInt(f(5)),
                .Bits = CUShort(f(6)),
                .IsDefault = f.Length > 7 AndAlso f(7).Trim.Equals("Default", StringComparison.OrdinalIgnoreCase)})
        Next
    End Sub

    Public Sub EnumAudioEndpoints(dataFlow As MediaFoundation.DataFlow, dwStateMask As CoreAudio.DeviceState, ByRef ppDevices As MediaFoundation.IMMDeviceCollection) Implements MediaFoundation.IMMDeviceEnumerator.EnumAudioEndpoints
        ' Each endpoint's flow is compared for equality, so a flow meaning both directions (eAll
        ' in Windows) matches no endpoint here, while Windows returns render and capture endpoints
        ' together.
        ppDevices = New EndpointCollection(_Endpoints.Where(Function(e) e.Flow = dataFlow AndAlso (e.State And dwStateMask) <> 0).ToList)
    End Sub

    ''' <summary>
    ''' As Windows: the active endpoint marked default, or E_NOTFOUND.
    ''' </summary>
    Public Sub GetDefaultAudioEndpoint(dataFlow As MediaFoundation.DataFlow, role As MediaFoundation.Role, ByRef ppEndpoint As MediaFoundation.IMMDevice) Implements MediaFoundation.IMMDeviceEnumerator.GetDefaultAudioEndpoint
        ' The role argument is ignored, so one endpoint marked Default answers for every role,
        ' whereas Windows keeps a separate default per role.
        ppEndpoint = _Endpoints.FirstOrDefault(Function(e) e.Flow = dataFlow AndAlso e.State = EndpointState.Active AndAlso e.IsDefault)
        If ppEndpoint Is Nothing Then Throw New COMException("Element not found.", E_NOTFOUND)
    End Sub

End Class

Friend Class EndpointCollection
    Implements MediaFoundation.IMMDeviceCollection

    Private ReadOnly _Endpoints As List(Of Endpoint)

    Friend Sub New(endpoints As List(Of Endpoint))
        _Endpoints = endpoints
    End Sub

    Public Sub GetCount(ByRef pcDevices As Integer) Implements MediaFoundation.IMMDeviceCollection.GetCount
        pcDevices = _Endpoints.Count
    End Sub

    Public Sub Item(nDevice As Integer, ByRef ppDevice As MediaFoundation.IMMDevice) Implements MediaFoundation.IMMDeviceCollection.Item
        If nDevice < 0 OrElse nDevice >= _Endpoints.Count Then Throw New COMException("The parameter is incorrect.", EndpointFileEnumerator.E_INVALIDARG)
        ppDevice = _Endpoints(nDevice)
    End Sub

End Class

''' <summary>
''' One endpoint: the device itself, its audio client and its property store.
''' </summary>
Friend Class Endpoint
    Implements MediaFoundation.IMMDevice, CoreAudio.IAudioClient, COM.IPropertyStore

    Private Const VT_EMPTY As UShort = 0
    Private Const VT_LPWSTR As UShort = 31
    Private Const WAVE_FORMAT_PCM As UShort = 1
    Private Shared ReadOnly PKEY_AudioEndpoint_GUID As New Guid("1DA5D803-D492-4EDD-8C23-E0C0FFEE7F0E")

    Friend Flow As MediaFoundation.DataFlow
    Friend State As Integer
    Friend Id As String
    Friend FriendlyName As String
    Friend Channels As UShort
    Friend SampleRate As UInteger
    Friend Bits As UShort
    Friend IsDefault As Boolean

    Public Sub Activate(ByRef iid As Guid, dwClsCtx As COM.CLS_CTX, pActivationParams As IntPtr, ByRef ppInterface As Object) Implements MediaFoundation.IMMDevice.Activate
        ' Only IAudioClient can be activated, and every call returns this same object; Windows
        ' also activates other interfaces, such as IAudioEndpointVolume, and gives a new audio
        ' client each time.
        If iid <> GetType(CoreAudio.IAudioClient).GUID Then Throw New InvalidCastException("No such interface supported")
        ppInterface = Me
    End Sub

    Public Sub OpenPropertyStore(stgmAccess As COM.StorageAccessMode, ByRef ppProperties As COM.IPropertyStore) Implements MediaFoundation.IMMDevice.OpenPropertyStore
        ppProperties = Me
    End Sub

    Public Sub GetId(ByRef ppstrId As IntPtr) Implements MediaFoundation.IMMDevice.GetId
        ppstrId = Marshal.StringToCoTaskMemUni(Id)
    End Sub

    Public Sub GetMixFormat(ByRef ppDeviceFormat As IntPtr) Implements CoreAudio.IAudioClient.GetMixFormat
        ' Windows usually reports an extensible floating-point mix format; this gives plain PCM
        ' built from the file's fields.
        Dim format As New GaldeLio.Smx5.SmxTypes.WAVEFORMATEX With {
            .wFormatTag = WAVE_FORMAT_PCM, .nChannels = Channels, .nSamplesPerSec = SampleRate,
            .nBlockAlign = CUShort(Channels * Bits \ 8), .wBitsPerSample = Bits}
        format.nAvgBytesPerSec = SampleRate * format.nBlockAlign
        ppDeviceFormat = Marshal.AllocCoTaskMem(Marshal.SizeOf(format))
        Marshal.StructureToPtr(format, ppDeviceFormat, False)
    End Sub

    ''' <summary>
    ''' The friendly name, and the endpoint GUID (the part of the id after its last dot); any other
    ''' key gives VT_EMPTY, as Windows does.
    ''' </summary>
    Public Sub GetValue(ByRef key As COM.PropertyKey, ByRef pv As COM.PropVariant) Implements COM.IPropertyStore.GetValue
        pv = New COM.PropVariant With {.vt = VT_EMPTY}
        Dim value As String = Nothing
        If key.fmtid = COM.PropertyKeys.PKEY_Device_FriendlyName AndAlso key.pid = 14 Then value = FriendlyName
        If key.fmtid = PKEY_AudioEndpoint_GUID AndAlso key.pid = 4 Then value = Id.Substring(Id.LastIndexOf("."c) + 1)
        If value IsNot Nothing Then
            pv.vt = VT_LPWSTR
            pv.pointerValue = Marshal.StringToCoTaskMemUni(value)
        End If
    End Sub

#Region " Slots before the last one called; nothing calls them "

    ''' <summary>
    ''' These throw NotImplementedException, where Windows would initialize the stream or report its
    ''' buffer, latency, padding, format support or the store's properties.
    ''' </summary>
    Public Sub Initialize(shareMode As Integer, streamFlags As Integer, hnsBufferDuration As Long, hnsPeriodicity As Long, pFormat As IntPtr, audioSessionGuid As IntPtr) Implements CoreAudio.IAudioClient.Initialize
        Throw New NotImplementedException
    End Sub

    Public Sub GetBufferSize(ByRef pNumBufferFrames As Integer) Implements CoreAudio.IAudioClient.GetBufferSize
        Throw New NotImplementedException
    End Sub

    Public Sub GetStreamLatency(ByRef phnsLatency As Long) Implements CoreAudio.IAudioClient.GetStreamLatency
        Throw New NotImplementedException
    End Sub

    Public Sub GetCurrentPadding(ByRef pNumPaddingFrames As Integer) Implements CoreAudio.IAudioClient.GetCurrentPadding
        Throw New NotImplementedException
    End Sub

    Public Sub IsFormatSupported(shareMode As Integer, pFormat As IntPtr, ByRef ppClosestMatch As IntPtr) Implements CoreAudio.IAudioClient.IsFormatSupported
        Throw New NotImplementedException
    End Sub

    Public Sub GetCount(ByRef cProps As Integer) Implements COM.IPropertyStore.GetCount
        Throw New NotImplementedException
    End Sub

    Public Sub GetAt(iProp As Integer, ByRef pkey As COM.PropertyKey) Implements COM.IPropertyStore.GetAt
        Throw New NotImplementedException
    End Sub

#End Region

End Class
