''' <summary>
''' The process exit codes; 99 (another copy is running) is given as a number.
''' </summary>
Friend Enum ExitCodesEnum
    NoError = 0
    NoProfileSelected = 1
    CannotCreateProfileDirectory = 2
    SettingsFileNotLoaded = 3
End Enum
