''' <summary>
''' Chooses how TextStream.Open opens a file: for reading, for writing (which overwrites) or for
''' appending.
''' </summary>
Public Enum IOMode
    ForAppending = 8
    ForReading = 1
    ForWriting = 2
End Enum
