''' <summary>
''' The command kinds and date formats some modules pass to clsDBOpen.ExecuteSQL and
''' clsFunctions.Format_Date by name: each value is the number those members take.
''' </summary>
Public Class portalEnums
    Public Enum DBCommand
        ExecuteNonQuery = 0
        ExecuteReader = 1
    End Enum
    Public Enum DateFormat
        dtfShort = 1
        dtfISO = 6
    End Enum
    Public Enum TimeFormat
        tfNone = 0
    End Enum
End Class

Public Enum DB
    Write = 0
    Read = 1
End Enum

Public Enum enDateFormat
    YMD = clsFunctions.enumFormat_Date.YMD
End Enum
