''' <summary>
''' The script library's names (TristateFalse …) for 004, and VB's names ([False] …), which the
''' other classes here reach as TriState because VB names ignore case.
''' </summary>
Public Enum Tristate
    TristateFalse = 0
    TristateMixed = -2
    TristateTrue = -1
    TristateUseDefault = -2

    [False] = 0
    [True] = -1
    UseDefault = -2
End Enum
