Namespace JalveTec
Partial Public Class clsComponent

    ''' <summary>
    ''' Records a stock image as the default, approved picture of one record (UniqueID) of a module,
    ''' in the Uploads table the portal reads its pictures from (ModuleID + UniqueID, pType 1, file in
    ''' ImageDir).
    ''' </summary>
    Public Sub Upload_Save_Record(ByVal ModuleID As String, ByVal UniqueID As String, ByVal FileName As String, ByVal UserID As String)
        control.ExecuteSQL(0, "INSERT INTO Uploads (UploadID,UniqueID,UserID,ModuleID,FileContents,FileName,FileSize,DatePosted,ContentType,isTemp,pType,pDir,Approved,TotalRates,UserRates,PortalID) VALUES (@UploadID,@UniqueID,@UserID,@ModuleID,'',@FileName,'0',@DatePosted,'','0','1','ImageDir','1','0','0','0')", _
            New SqlParameter("@UploadID", modIdentity.GetIdentity()), New SqlParameter("@UniqueID", UniqueID), New SqlParameter("@UserID", UserID), _
            New SqlParameter("@ModuleID", ModuleID), New SqlParameter("@FileName", FileName), New SqlParameter("@DatePosted", Date.Now))
    End Sub

End Class
End Namespace
