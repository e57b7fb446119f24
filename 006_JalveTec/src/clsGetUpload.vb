Imports System.Web
Imports System.Web.HttpContext

Public Class clsGetUpload

    ''' <summary>
    ''' Captured when the object is constructed, so an instance must be created while a web request
    ''' is being handled.
    ''' </summary>
    Dim context As HttpContext = System.Web.HttpContext.Current
    Dim component As clsFunctions = New clsFunctions
    Dim control As clsDBOpen = New clsDBOpen


    Sub Load_Module()
        Dim RetrieveDS As DataSet = New DataSet

        ' Only the first row returned for the requested UploadID is used below.
        RetrieveDS = control.ExecuteSQL(1, "SELECT ContentType,FileName,FileSize,FileContents FROM Uploads WHERE UploadID='" + component.FixWord(component.Request("UploadID", True)) + "'")

        ' When no row matches, nothing is written and the response is left unchanged.
        If RetrieveDS.Tables(0).Rows.Count > 0 Then
            context.Response.ContentType = component.openNull(RetrieveDS.Tables(0).Rows(0).Item("ContentType"), False)
            'If file must be downloaded - add header and set content disposition
            If component.Request("Download", True) = "Yes" Then
                ' Forces a save dialog only when the Download value is exactly "Yes"; otherwise
                ' the browser may display the file inline.
                context.Response.AddHeader("content-disposition", "attachment; filename=""" + component.openNull(RetrieveDS.Tables(0).Rows(0).Item("FileName"), False) + """")
            End If
            ' FileContents is stored as Base64 text, and invalid Base64 throws here.
            context.Response.BinaryWrite(Convert.FromBase64String(component.openNull(RetrieveDS.Tables(0).Rows(0).Item("FileContents"), False)))
            ' Skips the remaining pipeline events so nothing else is appended to the file bytes.
            context.ApplicationInstance.CompleteRequest()

        End If

        RetrieveDS.Dispose()
    End Sub

End Class
