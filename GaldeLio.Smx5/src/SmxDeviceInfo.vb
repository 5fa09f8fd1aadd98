Imports GaldeLio.Smx5.Internal

''' <summary>
''' Represents a physical sound card installed on a computer.
''' </summary>
<DebuggerDisplay("{Name} ({Type}), WaveID: {WaveDeviceId}, {SmxOutputCount} Smx Devices")>
Public Class SmxDeviceInfo

    Private _Type As Smx.DeviceTypeEnum
    Private _Name As String
    Private _SmxOutputCount As UInteger
    Private _ID As String
    ''' <summary>
    ''' -1 means no wave device number was found, or the lookup was not tried.
    ''' </summary>
    Private _WaveDeviceId As Short = -1
    ''' <summary>
    ''' -1 for objects returned by GetDefaultRenderDevice and GetDefaultCaptureDevice.
    ''' </summary>
    Private _Index As Integer = -1
    Private _isDefault As Boolean
    Private _format As SmxAudioFormat

    ''' <summary>
    ''' Gets the Smx device direction.
    ''' </summary>
    Public ReadOnly Property Type As Smx.DeviceTypeEnum
        Get
            Return _Type
        End Get
    End Property

    ''' <summary>
    ''' Gets the user-friendly device name.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of usable SMX output streams on this sound card.
    ''' </summary>
    Public ReadOnly Property SmxOutputCount As UInteger
        Get
            Return _SmxOutputCount
        End Get
    End Property

    ''' <summary>
    ''' Gets the device identifier.
    ''' </summary>
    Public ReadOnly Property ID As String
        Get
            Return _ID
        End Get
    End Property

    ''' <summary>
    ''' Gets the Windows MME wave-out device identifier.
    ''' </summary>
    ''' <remarks>
    ''' This identifier can change based on the number of Smx devices right now (it
    ''' seems).
    ''' </remarks>
    Public ReadOnly Property WaveDeviceId As Short
        Get
            Return _WaveDeviceId
        End Get
    End Property

    ''' <summary>
    ''' Position in the active-endpoint collection at enumeration time, taken before the list is
    ''' sorted by name.
    ''' </summary>
    Public ReadOnly Property Index As Integer
        Get
            Return _Index
        End Get
    End Property

    ''' <summary>
    ''' Only the library sets this, after enumeration. It stays False on every device when the
    ''' default endpoint could not be read.
    ''' </summary>
    Public Property IsDefault As Boolean
        Get
            Return _isDefault
        End Get
        Friend Set(value As Boolean)
            _isDefault = value
        End Set
    End Property

    Public Enum ChannelsEnum

        Mono = 1

        Stereo = 2

    End Enum

    Friend Sub New(deviceId As String,
                   deviceName As String,
                   deviceType As Smx.DeviceTypeEnum,
                   numSmxOutputs As UInteger,
                   index As Integer,
                   waveDeviceIndex As Short)

        _ID = deviceId
        _Name = deviceName
        _Type = deviceType
        _SmxOutputCount = numSmxOutputs
        _Index = index
        _WaveDeviceId = waveDeviceIndex

    End Sub

    ''' <summary>
    ''' Until this is called, Format holds the structure's zero values.
    ''' </summary>
    Friend Sub SetFormat(devFormat As SmxAudioFormat)

        _format = devFormat

    End Sub

    Public ReadOnly Property Format As SmxAudioFormat
        Get
            Return _format
        End Get
    End Property

End Class


<DebuggerDisplay("{Frequency}Hz, {BitsPerSample}-bit, {Channels}")>
Public Structure SmxAudioFormat

    Private _Frequency As Integer
    Private _BitsPerSample As Integer
    Private _Channels As SmxDeviceInfo.ChannelsEnum

    Public ReadOnly Property Frequency As Integer
        Get
            Return _Frequency
        End Get
    End Property

    Public ReadOnly Property BitsPerSample As Integer
        Get
            Return _BitsPerSample
        End Get
    End Property

    Public ReadOnly Property Channels As SmxDeviceInfo.ChannelsEnum
        Get
            Return _Channels
        End Get
    End Property

    ''' <summary>
    ''' The channel count is stored as given, so a value such as 6 is kept even though
    ''' ChannelsEnum names only 1 and 2.
    ''' </summary>
    Public Sub New(audioFrequency As Integer, bitsPerSample As Integer, audioChannels As SmxTypes.SmxChannelsEnum)
        Me._Frequency = audioFrequency
        Me._BitsPerSample = bitsPerSample
        Me._Channels = audioChannels
    End Sub

End Structure
