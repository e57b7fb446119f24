''' <summary>
''' Bit flags for file attributes: each value is a power of two and can be combined with Or, while
''' Normal is zero and sets no bit.
''' </summary>
Public Enum FileAttribute
    [Alias] = 2 ^ 10
    Archive = 2 ^ 5
    Compressed = 2 ^ 11
    Directory = 2 ^ 4
    Hidden = 2 ^ 1
    Normal = 0
    [ReadOnly] = 2 ^ 0
    System = 2 ^ 2
    Volume = 2 ^ 3
End Enum
