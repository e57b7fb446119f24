''' <summary>
''' Named numeric codes for well-known system folders, two of which sit apart from the three low
''' values.
''' </summary>
Public Enum SpecialFolderConst
    SystemFolder = 1
    TemporaryFolder = 2
    WindowsFolder = 0

    Desktop = 16
    ProgramFiles = 38
End Enum
