' Define the argument objects handed to subscribers of player, loop, connection, buffering and
' seek notifications. Eight of the fourteen classes carry no data and only signal that a state
' change happened. The other six take every value through their constructor and expose it through
' read-only properties, so one handler cannot change what later handlers of the same event see.
' The single exception is LoopExitType on the loop-ended arguments, a public field that stays
' writable after construction. Every class is sealed and derives directly from EventArgs.
#Region " Public Event Args "

''' <summary>
''' Reports the opened source together with its total duration; both are fixed when the object is
''' built and cannot be changed afterwards.
''' </summary>
Public NotInheritable Class SmxPlayerOpenedEventArgs

    Inherits System.EventArgs

    Private _Duration As TimeSpan

    Private _Source As String

    Public ReadOnly Property Duration As TimeSpan
        Get
            Return _Duration
        End Get
    End Property


    Public ReadOnly Property Source As String
        Get
            Return _Source
        End Get
    End Property

    ''' <summary>
    ''' The source string is stored exactly as given, with no null or empty check, so Source is
    ''' Nothing if the caller passes Nothing.
    ''' </summary>
    Public Sub New(audioSource As String, duration As TimeSpan)

        _Source = audioSource
        _Duration = duration

    End Sub

End Class

Public NotInheritable Class SmxPlayerCuedEventArgs

    Inherits System.EventArgs

End Class

Public NotInheritable Class SmxPlayerStartedEventArgs

    Inherits System.EventArgs

End Class

''' <summary>
''' Carries how much audio had been played when playback stopped, as a TimeSpan supplied by the code
''' raising the event rather than computed here.
''' </summary>
Public NotInheritable Class SmxPlayerStoppedEventArgs

    Inherits System.EventArgs

    Private _PlayedDuration As TimeSpan

    Public ReadOnly Property PlayedDuration As TimeSpan
        Get
            Return _PlayedDuration
        End Get
    End Property

    Public Sub New(durationPlayed As TimeSpan)

        _PlayedDuration = durationPlayed

    End Sub

End Class

Public NotInheritable Class SmxPlayerPausedEventArgs

    Inherits System.EventArgs

End Class

Public NotInheritable Class SmxPlayerClosedEventArgs

    Inherits System.EventArgs

End Class

''' <summary>
''' Pairs a reason code with a separate text description. Both are stored independently, so nothing
''' here keeps ReasonDescription consistent with Reason.
''' </summary>
Public NotInheritable Class SmxPlayerAudioEndReachedEventArgs

    Inherits System.EventArgs

    Private _Reason As SmxTypes.AudioEndReachedReasonEnum

    Private _ReasonDescription As String

    Private _PlayedDuration As TimeSpan

    Public ReadOnly Property Reason As SmxTypes.AudioEndReachedReasonEnum
        Get
            Return _Reason
        End Get
    End Property

    Public ReadOnly Property ReasonDescription As String
        Get
            Return _ReasonDescription
        End Get
    End Property

    Public ReadOnly Property PlayedDuration As TimeSpan
        Get
            Return _PlayedDuration
        End Get
    End Property

    Public Sub New(reason As SmxTypes.AudioEndReachedReasonEnum, reasonDescription As String, playedDuration As TimeSpan)

        _Reason = reason
        _ReasonDescription = reasonDescription
        _PlayedDuration = playedDuration

    End Sub

End Class

''' <summary>
''' Carries the loop's reference number, the clock position supplied with the event and the count of
''' repeats finished so far, all fixed at construction.
''' </summary>
Public NotInheritable Class SmxLoopStartedEventArgs

    Inherits System.EventArgs

    Private _LoopReference As Long

    Private _ClockPosition As TimeSpan

    Private _RepeatsCompleted As Long

    Public ReadOnly Property LoopReference As Long
        Get
            Return _LoopReference
        End Get
    End Property

    Public ReadOnly Property ClockPosition As TimeSpan
        Get
            Return _ClockPosition
        End Get
    End Property

    Public ReadOnly Property RepeatsCompleted As Long
        Get
            Return _RepeatsCompleted
        End Get
    End Property

    Public Sub New(reference As Long, position As TimeSpan, repeatsDone As Long)

        _LoopReference = reference
        _ClockPosition = position
        _RepeatsCompleted = repeatsDone

    End Sub

End Class

Public NotInheritable Class SmxLoopEndedEventArgs

    Inherits System.EventArgs

    Private _LoopReference As Long

    Private _ClockPosition As TimeSpan

    Private _RepeatsCompleted As Long

    ''' <summary>
    ''' Unlike the other values, this is a public field, so any handler can overwrite it and later
    ''' handlers of the same event will see the change.
    ''' </summary>
    Public LoopExitType As Smx.LoopExitedType

    Public ReadOnly Property LoopReference As Long
        Get
            Return _LoopReference
        End Get
    End Property

    Public ReadOnly Property ClockPosition As TimeSpan
        Get
            Return _ClockPosition
        End Get
    End Property

    Public ReadOnly Property RepeatsCompleted As Long
        Get
            Return _RepeatsCompleted
        End Get
    End Property

    Public Sub New(reference As Long, position As TimeSpan, repeatsDone As Long, exitType As Smx.LoopExitedType)

        _LoopReference = reference
        _ClockPosition = position
        _RepeatsCompleted = repeatsDone
        LoopExitType = exitType

    End Sub

End Class

Public NotInheritable Class SmxConnectStartedEventArgs

    Inherits System.EventArgs

End Class

Public NotInheritable Class SmxConnectEndedEventArgs

    Inherits System.EventArgs

End Class

Public NotInheritable Class SmxBufferingStartedEventArgs

    Inherits System.EventArgs

End Class

Public NotInheritable Class SmxBufferingEndedEventArgs

    Inherits System.EventArgs

End Class

''' <summary>
''' Keeps the positions before and after the seek so a handler can derive the jump, for example
''' 00:01:00 to 00:00:30 is a backward move of 30 seconds.
''' </summary>
Public NotInheritable Class SmxPlayerSeekedEventArgs

    Inherits System.EventArgs

    Private _OldPosition As TimeSpan
    Private _NewPosition As TimeSpan

    Public ReadOnly Property OldPosition As TimeSpan
        Get
            Return _OldPosition
        End Get
    End Property

    Public ReadOnly Property NewPosition As TimeSpan
        Get
            Return _NewPosition
        End Get
    End Property


    Public Sub New(fromPosition As TimeSpan, toPosition As TimeSpan)

        _OldPosition = fromPosition
        _NewPosition = toPosition

    End Sub

End Class

#End Region
