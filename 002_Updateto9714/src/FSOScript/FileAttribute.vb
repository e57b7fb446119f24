' Attribute flags, where ReadOnly, Hidden, System and Compressed share the
' System.IO.FileAttributes bit values.
Imports System
Imports System.Windows.Forms

Namespace FSOScript
Public Enum FileAttribute
    Normal = 0
    [ReadOnly] = 1
    Hidden = 2
    System = 4
    Compressed = 2048
End Enum
End Namespace
