Namespace JalveTec
Partial Public Class clsComponent

    ''' <summary>
    ''' Records a stock image as the default, approved picture of one record (UniqueID) of a module,
    ''' in the Uploads table the portal reads its pictures from (ModuleID + UniqueID, pType 1, file in
    ''' ImageDir), the file kept in the row too, as getupload.aspx serves it.
    ''' </summary>
    Public Sub Upload_Save_Record(ByVal ModuleID As String, ByVal UniqueID As String, ByVal FileName As String, ByVal UserID As String)
        Dim strPath As String = context.Request.PhysicalApplicationPath & "images/" & FileName
        control.ExecuteSQL(0, "INSERT INTO Uploads (UploadID,UniqueID,UserID,ModuleID,FileContents,FileName,FileSize,DatePosted,ContentType,isTemp,pType,pDir,Approved,TotalRates,UserRates,PortalID) VALUES (@UploadID,@UniqueID,@UserID,@ModuleID,@FileContents,@FileName,'0',@DatePosted,@ContentType,'0','1','ImageDir','1','0','0','0')", _
            New SqlParameter("@UploadID", modIdentity.GetIdentity()), New SqlParameter("@UniqueID", UniqueID), New SqlParameter("@UserID", UserID), _
            New SqlParameter("@ModuleID", ModuleID), New SqlParameter("@FileName", FileName), New SqlParameter("@DatePosted", Date.Now), _
            New SqlParameter("@FileContents", If(IO.File.Exists(strPath), Convert.ToBase64String(IO.File.ReadAllBytes(strPath)), "")), New SqlParameter("@ContentType", System.Web.MimeMapping.GetMimeMapping(FileName)))
    End Sub

End Class
End Namespace
