''' <summary>
''' The exit codes that StartApplicationAsync returns; the other checks of Startup give 2, 91 and 96.
''' </summary>
Public Enum ExitCodesEnum
    Success = 0
    SettingsNotLoaded = 11
    NoDatabaseSpecified = 52
    DatabaseNotOpened = 59
End Enum

Public Enum EditMediaTypeEnum
    Normal
End Enum
