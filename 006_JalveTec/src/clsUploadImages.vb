Imports System.Web.HttpContext

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.String
Imports System.Math

''' <summary>
''' Builds the HTML shown inside the picture-upload popup frame, and performs the make-default,
''' delete and save actions that the popup's links and form request.
''' </summary>
Public Class clsUploadImages
 'Component Declarations for Common Components
 Private control As New clsDBOpen
 ''' <summary>
 ''' Supplies request values, session user, language text, HTML helpers and file storage to every
 ''' branch below.
 ''' </summary>
 Private component As New clsFunctions
 'Module Declarations
 Const GetModuleID As Long = 0

 ''' <summary>
 ''' Branches on the DoAction request value. MakeDefault, Delete and SaveImage each change data and
 ''' return only a script that reopens the popup. Any other value lists the user's pictures with an
 ''' upload form. The result is always the HTML string built in docHTML.
 ''' </summary>
 Public Function USR_Upload_Main(ByVal fromAdmin As Boolean) As String
  Dim docHTML As New StringBlock
  Dim SQL As String
  Dim fso As New FSOScript.FileSystemObject
  Dim isDefault As Integer = 0, isTemp As Long = 0
  Dim UniqueID As String, UserID As String
  Dim NumActive As Integer, sWhere As String = ""
  Dim drs As DataSet, dr As DataRow
  ' When called from admin, the target UserID is appended to every link and to the reload URL so
  ' later requests keep acting on that member.
  Dim sMemberLink As String = IIf(fromAdmin, "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID",true)), "")
  ' The login check runs before any script or database work.
  component.RequireLogin("2", True, "", False)
  UserID = ""
  SQL = ""
  UniqueID = ""
  NumActive = 0
  ' These scripts open every response. Each action branch relies on reloadWindow being defined
  ' here. The listing branch relies on UploadFile, which shows a message and stops when no file is
  ' chosen, and otherwise submits frmUploadImage.
  docHTML.Send("<script type=""text/javascript"" language=""JavaScript"">")
  docHTML.Send("var sUniqueID = '';")
  docHTML.Send("function UploadFile(){")
  docHTML.Send("if(document.frmUploadImage.FileName.value == ''){")
  docHTML.Send("document.getElementById('idUpload').innerHTML=unescape('" & clsEncoding.EscQuotes(component.LangText("You must select a picture to upload first.", true)) & "');")
  docHTML.Send("} else {")
  docHTML.Send("document.getElementById('idUpload').innerHTML=unescape('" & clsEncoding.EscQuotes(component.LangText("Uploading Image... Please Wait...", true)) & "');")
  docHTML.Send("document.frmUploadImage.submit();")
  docHTML.Send("}}")
  docHTML.Send("function reloadWindow()")
  docHTML.Send("{")
  ' Reopens the parent's Modalbox with an iframe back to uploadimages.aspx. The URL carries
  ' ModuleID, the current sUniqueID, PortalID and the member link, so the list redraws with the
  ' same scope.
  docHTML.Send("parent.Modalbox.show('<iframe name=\'ImageFrame\' width=\'100%\' height=\'350\' frameborder=\'0\' src=\'uploadimages.aspx?ModuleID=" & clsEncoding.UrlEncode(component.Request("ModuleID",true)) & "&UniqueID='+escape(sUniqueID)+'&PortalID=" & component.intPortalID & sMemberLink & "\'></iframe>'+unescape('" & clsEncoding.EscQuotes("<p align=""center""><input type=""button"" value=""" & component.LangText("OK", true) & """ onclick=""Modalbox.hide();""/></p>") & "'), {title: unescape('" & clsEncoding.EscQuotes(component.LangText("Select Pictures", true)) & "'), width: 430, height: 435});")
  docHTML.Send("}")
  docHTML.Send("</script>")
  ' An admin acts on the requested user only when UserID is present; otherwise, and for
  ' non-admins, the session user is used.
  If fromAdmin And component.Request("UserID",true) <> "" Then
    UserID = component.Request("UserID",true)
  Else
    UserID = component.Session_User_ID()
  End If
  If component.Request("DoAction",true) = "MakeDefault" Then
    ' A UniqueID other than "" or "0" narrows the change to that group, and non-admins are further
    ' limited to their own rows. Without one, all of the user's rows in the module are in scope.
    If component.Request("UniqueID",true) <> "" And component.Request("UniqueID",true) <> "0" Then
      sWhere = " AND UniqueID='" & component.FixWord(component.Request("UniqueID",true)) & "'" & IIf(fromAdmin, "", " AND UserID='" & component.FixWord(UserID) & "'")
    Else
      sWhere = " AND UserID='" & component.FixWord(UserID) & "'"
    End If
    ' The clear must run before the set. In the reverse order the clearing update would also reset
    ' the picture just made default.
    control.ExecuteSQL(0, "UPDATE Uploads SET pType='0' WHERE ModuleID='" & component.FixWord(component.Request("ModuleID",true)) & "'" & sWhere)
    control.ExecuteSQL(0, "UPDATE Uploads SET pType='1' WHERE UploadID='" & component.FixWord(component.Request("UploadID",true)) & "' AND ModuleID='" & component.FixWord(component.Request("ModuleID",true)) & "'" & sWhere)
    docHTML.Send("<script type=""text/javascript"" language=""JavaScript"">")
    ' An empty UniqueID is sent back as "0", which the reload treats like no group.
    docHTML.Send("sUniqueID='" & HttpUtility.JavaScriptStringEncode(CStr(IIf(component.Request("UniqueID",true) <> "", component.Request("UniqueID",true), "0"))) & "';setTimeout(reloadWindow,200);")
    docHTML.Send("</script>")
    USR_Upload_Main = docHTML.HTMLsource
  Else
    drs = New DataSet
    If component.Request("DoAction",true) = "Delete" Then
      ' Non-admins can only delete their own rows. Admins match on UploadID alone.
      If Not fromAdmin Then sWhere = " AND UserID='" & component.FixWord(UserID) & "'"
      drs = control.ExecuteSQL(1, "SELECT FileName FROM Uploads WHERE UploadID='" & component.FixWord(component.Request("UploadID",true)) & "'" & sWhere)
      ' Files are removed only when the row is found: the stored name plus its "large_" and
      ' "thumb_" variants in ImageDir, each only if it exists.
      If drs.Tables(0).Rows.Count > 0 Then
        If fso.FileExists(component.GetDirValue("ImageDir", False) & component.openNull(drs.Tables(0).Rows(0).Item("FileName"), False)) Then fso.DeleteFile(component.GetDirValue("ImageDir", False) & component.openNull(drs.Tables(0).Rows(0).Item("FileName"), False))
        If fso.FileExists(component.GetDirValue("ImageDir", False) & "large_" & component.openNull(drs.Tables(0).Rows(0).Item("FileName"), False)) Then fso.DeleteFile(component.GetDirValue("ImageDir", False) & "large_" & component.openNull(drs.Tables(0).Rows(0).Item("FileName"), False))
        If fso.FileExists(component.GetDirValue("ImageDir", False) & "thumb_" & component.openNull(drs.Tables(0).Rows(0).Item("FileName"), False)) Then fso.DeleteFile(component.GetDirValue("ImageDir", False) & "thumb_" & component.openNull(drs.Tables(0).Rows(0).Item("FileName"), False))
      End If
      drs.Dispose()
      control.ExecuteSQL(0, "DELETE FROM Uploads WHERE UploadID='" & component.FixWord(component.Request("UploadID",true)) & "'" & sWhere)
      docHTML.Send("<script type=""text/javascript"" language=""JavaScript"">")
      docHTML.Send("sUniqueID='" & HttpUtility.JavaScriptStringEncode(CStr(IIf(component.Request("UniqueID",true) <> "", component.Request("UniqueID",true), "0"))) & "';setTimeout(reloadWindow,200);")
      docHTML.Send("</script>")
      USR_Upload_Main = docHTML.HTMLsource
    ElseIf component.Request("DoAction",true) = "SaveImage" Then
      ' Uses the same scope rule as MakeDefault, but without the extra UserID filter on a group.
      If component.Request("UniqueID",true) <> "" And component.Request("UniqueID",true) <> "0" Then
        sWhere = " AND UniqueID='" & component.FixWord(component.openNull(component.Request("UniqueID",true), False)) & "'"
      Else
        sWhere = " AND UserID='" & component.FixWord(UserID) & "'"
      End If
      ' An explicit pType wins; Val turns a non-numeric value into 0. Otherwise the new upload
      ' becomes default only when no row in scope already has pType 1, so the first picture of a
      ' scope becomes its default.
      If component.Request("pType",true) <> "" Then
        isDefault = CInt(Val(component.Request("pType",true)))
      Else
        drs = control.ExecuteSQL(1, "SELECT UploadID FROM Uploads WHERE ModuleID='" & component.FixWord(component.Request("ModuleID",true)) & "' AND pType='1'" & sWhere)
        If drs.Tables(0).Rows.Count = 0 Then
          isDefault = 1
        Else
          isDefault = 0
        End If
        drs.Dispose()
      End If
      ' isTemp is 1 only when no row in scope has isTemp 0.
      drs = control.ExecuteSQL(1, "SELECT UploadID FROM Uploads WHERE ModuleID='" & component.FixWord(component.Request("ModuleID",true)) & "' AND isTemp='0'" & sWhere)
      If drs.Tables(0).Rows.Count > 0 Then
        isTemp = 0
      Else
        isTemp = 1
      End If
      drs.Dispose()
      ' One new identity serves as the UploadID and, when no group was given, as the UniqueID too.
      ' A first upload therefore heads a group whose UniqueID equals its own UploadID.
      SQL = modIdentity.GetIdentity()
      If component.Request("UniqueID",true) <> "" And component.Request("UniqueID",true) <> "0" Then
        UniqueID = component.Request("UniqueID",true)
      Else
        UniqueID = SQL
      End If
      ' Only the bare file name from the request path is stored. FileSize and ContentType are left
      ' empty, and the row is inserted already approved.
      control.ExecuteSQL(0, "INSERT INTO Uploads (UploadID,UniqueID,UserID,ModuleID,FileContents,FileName,FileSize,DatePosted,ContentType,isTemp,pType,pDir,Approved,TotalRates,UserRates,PortalID) VALUES ('" & SQL & "','" & component.FixWord(UniqueID) & "','" & component.FixWord(UserID) & "','" & component.FixWord(component.Request("ModuleID",true)) & "','','" & component.FixWord(IO.Path.GetFileName(component.Request("FileName",true))) & "','','" & component.Format_Date(CStr(Now), 6, 0) & "','','" & isTemp & "','" & isDefault & "','ImageDir','1','0','0','0')")
      ' Stores the file contents under the same identity that was just inserted as UploadID.
      component.Upload_Store_Contents(SQL, "ImageDir", component.Request("FileName",true))
      docHTML.Send("<script type=""text/javascript"" language=""JavaScript"">")
      docHTML.Send("sUniqueID='" & HttpUtility.JavaScriptStringEncode(CStr(IIf(component.Request("UniqueID",true) <> "", component.Request("UniqueID",true), "0"))) & "';setTimeout(reloadWindow,200);")
      docHTML.Send("</script>")
      USR_Upload_Main = docHTML.HTMLsource
    Else
      ' Target element for the messages written by UploadFile.
      docHTML.Send("<div style=""text-align:center;"" id=""idUpload""></div>")
      sWhere = ""
      ' Only when ModuleID evaluates to 41 is the list limited to names ending in .gif, .png, .jpg
      ' or .jpeg.
      If Val(component.Request("ModuleID",true)) = 41 Then
        sWhere = sWhere & " AND (right(FileName,4) = '.gif' or right(FileName,4) = '.png' or right(FileName,4) = '.jpg' or right(FileName,5) = '.jpeg')"
      End If
      If component.Request("UniqueID",true) <> "" And component.Request("UniqueID",true) <> "0" Then
        sWhere = sWhere & " AND UniqueID='" & component.FixWord(component.Request("UniqueID",true)) & "'"
      Else
        ' Without a group, only rows whose UploadID equals their UniqueID are listed, which are
        ' the rows that started their own group in SaveImage.
        sWhere = sWhere & " AND UploadID=UniqueID"
      End If
      drs = control.ExecuteSQL(1, "SELECT UploadID,FileName,pType FROM Uploads WHERE UserID='" & component.FixWord(UserID) & "' AND ModuleID='" & component.FixWord(component.Request("ModuleID",true)) & "' AND pDir='ImageDir'" & sWhere)
      If drs.Tables(0).Rows.Count > 0 Then
        docHTML.Send("<table width=""95%"" cellpadding=""0"" cellspacing=""0"" align=""center"" class=""Table"">")
        For Each dr In drs.Tables(0).Rows
          ' NumActive counts the listed rows. It decides the alternating row class and the
          ' total-pictures text below.
          NumActive = NumActive + 1
          If component.OffSetRows(NumActive) = True Then
            docHTML.Send("<tr class=""TableBody1"">")
          Else
            docHTML.Send("<tr class=""TableBody2"">")
          End If
          docHTML.Send("<td width=""120"" valign=""top"">" & component.LoadImage(component.openNull(dr.Item("FileName"), False), CInt(Val(component.Request("ModuleID",true))), 1, False, "", "") & "</td>")
          docHTML.Send("<td>&nbsp;&nbsp;</td>")
          docHTML.Send("<td width=""100%"" valign=""top"">")
          ' The current default shows plain text instead of a link, so it cannot be chosen again.
          If Val(component.openNull(dr.Item("pType"), False)) = 1 Then
            docHTML.Send(component.LangText("Make Default", true) & "<br/>")
          Else
            docHTML.Send(component.insHref("uploadimages.aspx?DoAction=MakeDefault&UploadID=" & component.openNull(dr.Item("UploadID"), False) & "&UniqueID=" & clsEncoding.UrlEncode(component.Request("UniqueID",true)) & "&ModuleID=" & clsEncoding.UrlEncode(component.Request("ModuleID",true)) & sMemberLink, "Make Default", "", true, "", "", "", "", "", true, "") & "<br/>")
          End If
          ' Delete link guarded by a browser confirmation, carrying the same UniqueID, ModuleID
          ' and member link as the default link.
          docHTML.Send(component.insHref("uploadimages.aspx?DoAction=Delete&UploadID=" & component.openNull(dr.Item("UploadID"), False) & "&UniqueID=" & clsEncoding.UrlEncode(component.Request("UniqueID",true)) & "&ModuleID=" & clsEncoding.UrlEncode(component.Request("ModuleID",true)) & sMemberLink, "Delete Image", "", true, "", "if(confirm('" & component.LangText("Are you sure you want to delete this image?", true) & "')) return true; else return false;", "", "", "", true, ""))
          docHTML.Send("</td>")
          docHTML.Send("</tr>")
        Next
        docHTML.Send("</table>")
      End If
      drs.Dispose()
      ' The form posts to upload.aspx with SaveImage. PageName and UploadDirectory tell that page
      ' where to return and store.
      docHTML.Send(component.startForm("upload.aspx?DoAction=SaveImage", "frmUploadImage", "post", true, "", " class=""clsForm"" id=""frmUpload"""))
      docHTML.Send(component.insHidden("UploadDirectory", "ImageDir", ""))
      docHTML.Send(component.insHidden("PageName", "uploadimages.aspx", ""))
      ' ModuleID is passed through Val, so a non-numeric value is posted as "0".
      docHTML.Send(component.insHidden("ModuleID", CStr(Val(component.Request("ModuleID",true))), ""))
      docHTML.Send(component.insHidden("UniqueID", component.Request("UniqueID",true), ""))
      If fromAdmin Then docHTML.Send(component.insHidden("UserID", component.Request("UserID",true), ""))
      docHTML.Send("<div style=""text-align:center"">" & component.insFileUpload("200", "FileName") & " " & component.InsButton("Upload", "javascript:UploadFile()", "", "", "", "", "") & "</div>")
      docHTML.Send(component.endForm())
      docHTML.Send("<script type=""text/javascript"" language=""JavaScript"">")
      ' Clears any message left in idUpload once the page has loaded.
      docHTML.Send("document.getElementById('idUpload').innerHTML='';")
      ' Updates the parent's idTotalFiles. For example, 3 rows send "(~~3~~) Total Pictures" to
      ' LangText, and 0 rows send "(No Pictures Selected)".
      If NumActive > 0 Then
        If NumActive = 1 Then
          docHTML.Send("parent.document.getElementById('idTotalFiles').innerHTML='" & component.LangText("(~~" & NumActive & "~~) Total Picture", true) & "';")
        Else
          docHTML.Send("parent.document.getElementById('idTotalFiles').innerHTML='" & component.LangText("(~~" & NumActive & "~~) Total Pictures", true) & "';")
        End If
      Else
        docHTML.Send("parent.document.getElementById('idTotalFiles').innerHTML='" & component.LangText("(No Pictures Selected)", true) & "';")
      End If
      docHTML.Send("</script>")
      USR_Upload_Main = docHTML.HTMLsource
    End If
  End If
 End Function

End Class
