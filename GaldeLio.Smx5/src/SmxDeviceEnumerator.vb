' Builds lists of active audio render or capture endpoints through the Core Audio device
' enumerator held by Smx. Each endpoint is described by its name, its ID, its mix format, an
' output count derived from that format and, when one can be obtained, a legacy wave device
' number. EnumerateDevices loads dsound.dll to get the property-set object used for that number,
' walks the active endpoints and turns each into an SmxDeviceInfo through GetDevice. It then sorts
' the result by name, marks the entry that matches the default endpoint and publishes the list
' into the shared RenderDevices or CaptureDevices property. The two default-device lookups reuse
' GetDevice without the property set.
Imports System.Runtime.InteropServices
Imports GaldeLio.Smx5.Internal

Public NotInheritable Class SmxDeviceEnumerator

    Public Shared Property RenderDevices As List(Of SmxDeviceInfo) = New List(Of SmxDeviceInfo)

    Public Shared Property CaptureDevices As List(Of SmxDeviceInfo) = New List(Of SmxDeviceInfo)

    Public Shared ReadOnly Property WaveDeviceIdsEnabled As Boolean

    Public Shared Function EnumerateDevices(deviceType As Smx.DeviceTypeEnum) As IEnumerable(Of SmxDeviceInfo)

        ' This check runs before EnterMethod, so the early throw needs no matching ExitMethod; the
        ' shared Core Audio enumerator used below depends on initialisation.
        If Smx.IsInitialised = False Then
            Throw New InvalidOperationException(String.Format("The Smx library must be initialised before {0} can be used.", NameOf(SmxDeviceEnumerator)))
        End If

        EnterMethod()


        Dim pClassFactory As IClassFactory = Nothing
        Dim pKsPropertySet As IKsPropertySet = Nothing
        Dim pDevices As MediaFoundation.IMMDeviceCollection = Nothing
        Dim pDevice As MediaFoundation.IMMDevice = Nothing
        Dim ret As New List(Of SmxDeviceInfo)
        Dim defDevice As SmxDeviceInfo


        'reading wave mapper id
        Dim hDSoundDLL As IntPtr
        ' Failures here are swallowed and only set WaveDeviceIdsEnabled to False; pKsPropertySet
        ' may then be Nothing, and GetDevice leaves every wave device number at -1.
        Try
            Dim getClassObjDelegate As DllGetClassObjectDelegate
            hDSoundDLL = NativeMethods.LoadLibraryW("dsound.dll")
            getClassObjDelegate = CType(System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(NativeMethods.GetProcAddress(hDSoundDLL, "DllGetClassObject"), GetType(DllGetClassObjectDelegate)), DllGetClassObjectDelegate)

            Dim hres As Integer = getClassObjDelegate(MediaFoundation.Guids.CLSID_DirectSoundPrivate, MediaFoundation.Guids.IID_IClassFactory, pClassFactory)
            Marshal.ThrowExceptionForHR(hres)
            hres = pClassFactory.CreateInstance(Nothing, MediaFoundation.Guids.IID_IKsPropertySet, pKsPropertySet)
            Marshal.ThrowExceptionForHR(hres)
            ' Shared state that is rewritten on every call, so it reflects the most recent
            ' enumeration of either device type.
            _WaveDeviceIdsEnabled = True
        Catch ex As Exception
            _WaveDeviceIdsEnabled = False
        End Try


        Try

            ' The shared list is cleared first and replaced only at the end; if anything below
            ' throws, that list stays empty while the exception is logged and rethrown.
            If deviceType = Smx.DeviceTypeEnum.Render Then
                RenderDevices.Clear()
                defDevice = GetDefaultRenderDevice()
            ElseIf deviceType = Smx.DeviceTypeEnum.Capture Then
                CaptureDevices.Clear()
                defDevice = GetDefaultCaptureDevice()
            Else
                ' Raised inside the Try block, so it is logged by AppendException2 before it
                ' propagates to the caller.
                Throw New ArgumentException("The device type specified is invalid.")
            End If

            Smx.MMDeviceEnumerator.EnumAudioEndpoints(If(deviceType = Smx.DeviceTypeEnum.Render, MediaFoundation.DataFlow.Render, MediaFoundation.DataFlow.Capture), CoreAudio.DeviceState.DEVICE_STATE_ACTIVE, pDevices)
            Dim deviceCount As Integer
            pDevices.GetCount(deviceCount)
            For lIndex As Integer = 0 To deviceCount - 1 Step 1
                ' Releases the device from the previous pass before fetching the next one, and the
                ' last one is released in Finally. An index whose fetch fails is skipped.
                FinalReleaseComObject(pDevice, NameOf(pDevice))
                Try
                    pDevices.Item(lIndex, pDevice)
                Catch ex As Exception
                    Continue For
                End Try
                ' GetDevice returns Nothing on any error, so a failing endpoint is left out
                ' instead of aborting the whole enumeration.
                Dim o As SmxDeviceInfo = GetDevice(pDevice, deviceType, lIndex, pKsPropertySet)
                If o IsNot Nothing Then
                    ret.Add(o)
                End If
            Next
            ' Index keeps the enumeration position, so after this sort a device's Index generally
            ' no longer matches its place in the returned list. The comparison is the
            ' culture-sensitive String.CompareTo.
            ret.Sort(Function(a, b) a.Name.CompareTo(b.Name))

            ' The default lookup logs its errors and returns Nothing; in that case no device is
            ' marked and every IsDefault stays False.
            If defDevice IsNot Nothing Then
                For Each dev As SmxDeviceInfo In ret
                    ' The match uses the endpoint ID rather than the name, so two devices that
                    ' share a friendly name are still told apart.
                    dev.IsDefault = dev.ID.Equals(defDevice.ID)
                Next
            End If

            If deviceType = Smx.DeviceTypeEnum.Render Then
                RenderDevices = ret
            ElseIf deviceType = Smx.DeviceTypeEnum.Capture Then
                CaptureDevices = ret
            End If
        Catch ex As Exception
            AppendException2(ex)
            Throw
        Finally
            FinalReleaseComObject(pDevices, NameOf(pDevices))
            FinalReleaseComObject(pDevice, NameOf(pDevice))
            FinalReleaseComObject(pClassFactory, NameOf(pClassFactory))
            FinalReleaseComObject(pKsPropertySet, NameOf(pKsPropertySet))
            ' Runs after the objects created from dsound.dll have been released, so the module is
            ' not unloaded while they are still in use.
            NativeMethods.FreeLibrary(hDSoundDLL)
            ExitMethod()
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Uses the Console role. Errors are logged and yield Nothing rather than an exception. Because
    ''' it passes index -1 and no property set, the result has Index -1 and wave device number -1.
    ''' </summary>
    Public Shared Function GetDefaultRenderDevice() As SmxDeviceInfo

        EnterMethod()

        Dim pDevice As MediaFoundation.IMMDevice = Nothing
        Dim ret As SmxDeviceInfo = Nothing

        Try
            Smx.MMDeviceEnumerator.GetDefaultAudioEndpoint(MediaFoundation.DataFlow.Render, MediaFoundation.Role.Console, pDevice)
            ret = GetDevice(pDevice, Smx.DeviceTypeEnum.Render, -1, Nothing)
        Catch ex As Exception
            AppendException2(ex)
        Finally
            FinalReleaseComObject(pDevice, NameOf(pDevice))
            ExitMethod()
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Works like the render lookup but for the capture data flow, with the same Nothing result on
    ''' error.
    ''' </summary>
    Public Shared Function GetDefaultCaptureDevice() As SmxDeviceInfo

        EnterMethod()

        Dim pDevice As MediaFoundation.IMMDevice = Nothing
        Dim ret As SmxDeviceInfo = Nothing

        Try
            Smx.MMDeviceEnumerator.GetDefaultAudioEndpoint(MediaFoundation.DataFlow.Capture, MediaFoundation.Role.Console, pDevice)
            ret = GetDevice(pDevice, Smx.DeviceTypeEnum.Capture, -1, Nothing)
        Catch ex As Exception
            AppendException2(ex)
        Finally
            FinalReleaseComObject(pDevice, NameOf(pDevice))
            ExitMethod()
        End Try

        Return ret

    End Function

    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function DllGetClassObjectDelegate(<[In](), MarshalAs(UnmanagedType.LPStruct)> clsid As Guid,
                                                       <[In](), MarshalAs(UnmanagedType.LPStruct)> iid As Guid,
                                                       <Out(), MarshalAs(UnmanagedType.IUnknown)> ByRef obj As Object) As Integer

    ''' <summary>
    ''' Builds one SmxDeviceInfo from an endpoint: the mix format comes from an activated
    ''' IAudioClient, and the friendly name and ID come from the property store and the endpoint.
    ''' The wave number comes from the property set, when one is given. Any failure in the main
    ''' block is logged and yields Nothing. A failure in the wave-number step alone keeps the
    ''' device, with -1 as its number.
    ''' </summary>
    Private Shared Function GetDevice(pDevice As MediaFoundation.IMMDevice,
                                      deviceType As Smx.DeviceTypeEnum,
                                      index As Integer,
                                      pKsPropertySet As IKsPropertySet) As SmxDeviceInfo

        EnterMethod()

        Dim pWaveFormatEx As IntPtr = IntPtr.Zero
        Dim ppstrId As IntPtr = IntPtr.Zero
        Dim client As CoreAudio.IAudioClient = Nothing
        Dim propStore As COM.IPropertyStore = Nothing
        Dim ret As SmxDeviceInfo = Nothing

        Try

            Dim hr As Integer
            Dim oWaveFormatEx As SmxTypes.WAVEFORMATEX
            Dim numSmxOutputs As UInteger
            Dim audioFrequency As Integer
            Dim bitsPerSample As Integer
            Dim numChannels As Integer
            Dim m_ppv As Object = Nothing
            Dim propVariantValue As COM.PropVariant
            Dim ID_DSP As Integer = -1


            pDevice.Activate(MediaFoundation.Guids.IID_IAudioClient, COM.CLS_CTX.INPROC_SERVER, IntPtr.Zero, m_ppv)
            client = m_ppv

            ' A block the size of WAVEFORMATEX is handed to GetMixFormat, then copied into a
            ' managed structure; Finally frees it.
            pWaveFormatEx = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(System.Runtime.InteropServices.Marshal.SizeOf(oWaveFormatEx))
            client.GetMixFormat(pWaveFormatEx)
            oWaveFormatEx = System.Runtime.InteropServices.Marshal.PtrToStructure(pWaveFormatEx, GetType(SmxTypes.WAVEFORMATEX))
            ' For more than one channel the output count is half the channel count, so 2 channels
            ' give 1 and 6 give 3. CUInt rounds halves to even, so 3 channels (1.5) give 2, and 5
            ' channels (2.5) also give 2. A mono device gives 1.
            If oWaveFormatEx.nChannels > 1 Then
                numSmxOutputs = CUInt(oWaveFormatEx.nChannels / 2)
            Else
                numSmxOutputs = CUInt(oWaveFormatEx.nChannels)
            End If
            audioFrequency = CInt(oWaveFormatEx.nSamplesPerSec)
            bitsPerSample = oWaveFormatEx.wBitsPerSample
            numChannels = oWaveFormatEx.nChannels

            pDevice.OpenPropertyStore(COM.StorageAccessMode.STGM_READ, propStore)
            Dim key As New COM.PropertyKey(COM.PropertyKeys.PKEY_Device_FriendlyName, 14)
            propStore.GetValue(key, propVariantValue)

            pDevice.GetId(ppstrId)
            Dim deviceId As String = Marshal.PtrToStringUni(ppstrId)
            Dim friendlyName As String = Marshal.PtrToStringUni(propVariantValue.pointerValue)
            ' The string is the caller's to free, as PropVariantClear would for VT_LPWSTR.
            Marshal.FreeCoTaskMem(propVariantValue.pointerValue)

            ' Attempted only during a full enumeration, because the default-device lookups pass no
            ' property set.
            If WaveDeviceIdsEnabled AndAlso pKsPropertySet IsNot Nothing Then

                Dim ppUnk As IntPtr

                Dim target As IntPtr
                Dim pcbBytesReturned As Integer

                Try

                    Dim key_ds As New COM.PropertyKey(MediaFoundation.Guids.PKEY_AudioEndpoint_GUID, 4)
                    Dim val As SmxTypes.DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION_DATA = Nothing
                    ' propVariantValue is reused here; the friendly name has already been
                    ' copied into a string above and its memory freed.
                    propStore.GetValue(key_ds, propVariantValue)

                    ' The endpoint GUID arrives as a string and is parsed into the request's
                    ' DeviceId. A value that cannot be parsed throws into the Catch below, which
                    ' leaves ID_DSP at -1.
                    val.DeviceId = Guid.Parse(Marshal.PtrToStringAuto(propVariantValue.pointerValue))
                    Marshal.FreeCoTaskMem(propVariantValue.pointerValue)

                    ppUnk = Marshal.AllocHGlobal(Marshal.SizeOf(val))
                    Marshal.StructureToPtr(val, ppUnk, True)

                    hr = pKsPropertySet.Get(MediaFoundation.Guids.DSPROPSETID_DirectSoundDevice,
                                            6, IntPtr.Zero, 0, ppUnk, Marshal.SizeOf(val), pcbBytesReturned)

                    ' The byte count reported by the first Get call sizes this buffer. The second
                    ' call is the one whose result is checked, and its output is read back for the
                    ' wave device number.
                    target = Marshal.AllocHGlobal(pcbBytesReturned)
                    Marshal.StructureToPtr(val, target, True)
                    Marshal.ThrowExceptionForHR(pKsPropertySet.Get(MediaFoundation.Guids.DSPROPSETID_DirectSoundDevice,
                                                                  6, IntPtr.Zero, 0, target, pcbBytesReturned,
                                                                  pcbBytesReturned))
                    val = Marshal.PtrToStructure(target, GetType(SmxTypes.DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION_DATA))
                    ID_DSP = val.WaveDeviceId

                Catch ex As Exception
                    AppendException2(ex)
                Finally
                    Marshal.FreeHGlobal(ppUnk)
                    Marshal.FreeHGlobal(target)
                End Try

            End If


            ' The ID and name are trimmed; ID_DSP stays -1 unless the wave lookup above succeeded.
            ret = New SmxDeviceInfo(deviceId.Trim, friendlyName.Trim, deviceType, numSmxOutputs, index, ID_DSP)
            ret.SetFormat(New SmxAudioFormat(audioFrequency, bitsPerSample, numChannels))


            Append2(___BRDebug.DebugMode, $"Found '{ret.Name}', {audioFrequency}Hz, {deviceType.ToString}")

        Catch ex As Exception
            AppendException2(ex)
        Finally
            ' The unmanaged buffers and the COM objects are released whether or not the device was
            ' built.
            Marshal.FreeCoTaskMem(pWaveFormatEx)
            Marshal.FreeCoTaskMem(ppstrId)
            FinalReleaseComObject(client, NameOf(client))
            FinalReleaseComObject(propStore, NameOf(propStore))
            ExitMethod()
        End Try

        Return ret

    End Function

End Class
