''' <summary>
''' The process exit codes, as the actions and the startup document them.
''' </summary>
Friend Enum ExitCodesEnum
    Success = 0
    InvalidValidationCode = 2
    SettingsNotLoaded = 11
    NoStationId = 41
    InvalidStationId = 42
    NoDatabaseSpecified = 52
    DirectoryDatabaseNotOpened = 58
    DatabaseNotOpened = 59
    ActionFailed = 100
    DisplaySettingsFailed = 101
    UnknownAction = 121
    NoStartDate = 122
    NoEndDate = 123
    StartAfterEnd = 124
    NoFileName = 161
    FileNotFound = 162
    NoMediaId = 171
    InvalidMediaId = 172
End Enum
