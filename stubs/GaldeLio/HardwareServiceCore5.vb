' Stand-in for the maker's GaldeLio.HardwareServiceCore5 library: the hardware line states.
Namespace GaldeLio.HardwareServiceCore5

    Public Enum HardwareLineStateEnum
        None = 0
        LogicLow = 1
        LogicHigh = 2
        AnyChange = 3
    End Enum

End Namespace
