''' <summary>
''' Specifies the category to which SmxException class instances belong.
''' </summary>
Public Enum SmxLireErrorCategoryEnum

    ''' <summary>
    ''' Indicates that a method call could not proceed because the Smx information holder has not been opened.
    ''' </summary>
    DeviceNotOpen

    ''' <summary>
    ''' Indicates that a method call could not proceed because the player is already playing.
    ''' </summary>
    PlayerBusy

    ''' <summary>
    ''' Indicates that an argument supplied to a method or property exceeds the allowed range of values.
    ''' </summary>
    InvalidArgument

    ''' <summary>
    ''' Indicates that an argument supplied to a method or property contained a null reference.
    ''' </summary>
    NullArgument

    ''' <summary>
    ''' Indicates that a general operating system error has occurred.
    ''' </summary>
    SmxSystem

    ''' <summary>
    ''' Indicates that an error occurred in the multimedia system.
    ''' </summary>
    MultimediaSystem

    ''' <summary>
    ''' Indicates that the requested action is not supported.
    ''' </summary>
    NotSupported

End Enum

Namespace Internal

    Partial Module modSmx5

        ''' <summary>
        ''' Members have no explicit values, so they are 0, 1 and 2 in declaration order. Adding or
        ''' reordering members changes the numbers that any stored or compared value relies on.
        ''' </summary>
        Friend Enum SoundTouchWrapperTempoChangeSequenceEnum

            FirstBlock

            MiddleBlock

            LastBlock

        End Enum

    End Module

End Namespace
