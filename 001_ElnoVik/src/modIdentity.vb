''' <summary>
''' Record ids made by the application, which the installer and the portal write into their INSERTs.
''' </summary>
Public Module modIdentity

    Private lngLastID As Long = 0
    Private ReadOnly objLock As New Object

    ''' <summary>
    ''' A new numeric id of 15 digits, like '938475778847501': microseconds since 2000-01-01 (UTC),
    ''' one higher than the last id given when the clock has not moved on, so ids made in one run
    ''' never repeat.
    ''' </summary>
    Public Function GetIdentity() As String
        Dim lngID As Long = (DateTime.UtcNow.Ticks - New DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc).Ticks) \ 10
        SyncLock objLock
            If lngID <= lngLastID Then lngID = lngLastID + 1
            lngLastID = lngID
        End SyncLock
        Return CStr(lngID)
    End Function

    ''' <summary>
    ''' A new GUID as text (36 characters with dashes), for member ids, activation codes and file names.
    ''' </summary>
    Public Function Generate_GUID() As String
        Return System.Guid.NewGuid().ToString()
    End Function

End Module
