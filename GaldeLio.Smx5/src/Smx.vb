Imports System.Runtime.InteropServices
Imports GaldeLio.Smx5.Internal

''' <summary>
''' Entry point of the library: Initialise must be called before any device is enumerated.
''' </summary>
Public NotInheritable Class Smx

    Public Enum DeviceTypeEnum
        Render
        Capture
    End Enum

    ''' <summary>
    ''' How a loop ended: all its repeats were played, or it was left before that.
    ''' </summary>
    Public Enum LoopExitedType
        RepeatsCompleted
        Exited
    End Enum

    Private Shared _IsInitialised As Boolean
    Private Shared _MMDeviceEnumerator As MediaFoundation.IMMDeviceEnumerator

    Public Shared ReadOnly Property IsInitialised As Boolean
        Get
            Return _IsInitialised
        End Get
    End Property

    Friend Shared ReadOnly Property MMDeviceEnumerator As MediaFoundation.IMMDeviceEnumerator
        Get
            Return _MMDeviceEnumerator
        End Get
    End Property

    ''' <summary>
    ''' Activates Windows' Core Audio device enumerator.
    ''' </summary>
    Public Shared Sub Initialise()
        Initialise(CType(New MediaFoundation.MMDeviceEnumeratorComObject, MediaFoundation.IMMDeviceEnumerator))
    End Sub

    ''' <summary>
    ''' Uses the device enumerator that the caller hands in.
    ''' </summary>
    Public Shared Sub Initialise(deviceEnumerator As MediaFoundation.IMMDeviceEnumerator)
        _MMDeviceEnumerator = deviceEnumerator
        _IsInitialised = True
    End Sub

End Class

Public NotInheritable Class SmxTypes

    Public Enum AudioEndReachedReasonEnum
        EndOfAudio
        [Error]
    End Enum

    ''' <summary>
    ''' Each value is the channel count.
    ''' </summary>
    Public Enum SmxChannelsEnum
        Mono = 1
        Stereo = 2
    End Enum

    <StructLayout(LayoutKind.Sequential, Pack:=2)>
    Public Structure WAVEFORMATEX
        Public wFormatTag As UShort
        Public nChannels As UShort
        Public nSamplesPerSec As UInteger
        Public nAvgBytesPerSec As UInteger
        Public nBlockAlign As UShort
        Public wBitsPerSample As UShort
        Public cbSize As UShort
    End Structure

    ''' <summary>
    ''' The Unicode form (DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION_W, property 6); the strings
    ''' are pointers owned by DirectSound.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION_DATA
        Public Type As Integer
        Public DataFlow As Integer
        Public DeviceId As Guid
        Public Description As IntPtr
        Public [Module] As IntPtr
        Public [Interface] As IntPtr
        Public WaveDeviceId As Integer
    End Structure

End Class
