Imports System.Configuration.ConfigurationManager
Imports JalveTec.FSOScript.FileSystemObject

''' <summary>
''' Builds the HTML for an image asset picker: one entry function dispatches on DoAction, and the
''' pages it emits call back into it through iframes and links.
''' </summary>
Public Class clsAssetManager
    Private control As clsDBOpen = New clsDBOpen()
    Private component As clsFunctions = New clsFunctions()
    Private Const GetModuleID As Long = 0

    ''' <summary>
    ''' The default branch renders the picker page, whose iframes request ShowImage (blank preview)
    ''' and ImageDir (file list); list links request DeleteImage, and the UploadImage branch emits
    ''' script that updates the parent page after an upload.
    ''' </summary>
    Function ADM_Assets_Main() As String

        Dim sb As StringBlock = New StringBlock()
        Dim GetDir As String = ""
        Dim GetDirUser As String = ""


        Dim fso As New FSOScript.FileSystemObject

        ' Subfolder name taken from the request; it is appended to both the disk path and the URL,
        ' so the two stay parallel.
        Dim rffilter As String = component.Request("ffilter", True)


        ' Login is checked before any path is built or file touched.
        component.RequireLogin("2", True, "", False)


        ' GetDir is a disk path ending in a backslash and GetDirUser the matching URL ending in a
        ' slash. Example: for portal 3 they end in 3\skins\public\ and /portals/3/skins/public/;
        ' for Members both end in the session user's name.
        If component.Request("UserAction", True) = "Members" Then

            GetDir = component.GetDirValue("MemberDir", False) & component.Session_User_Name() & "\"
            GetDirUser = "/members/" & component.Session_User_Name() & "/"

        Else
            If component.intPortalID = 0 Then
                GetDir = component.GetDirValue("SkinsDir", False) & "public\"
                GetDirUser = "/skins/public/"
            Else
                GetDir = component.GetDirValue("PortalsDir", False) & component.intPortalID & "\skins\public\"
                GetDirUser = component.GetMasterDomain(False) & "/portals/" & component.intPortalID & "/skins/public/"
            End If
        End If

        ' The root folder is made up front so listing and upload find it.
        If Not fso.FolderExists(GetDir) Then
            fso.CreateFolder(GetDir)
        End If


        'Do Actions
        If component.Request("DoAction", True) = "UploadImage" Then

            sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
            ' EscQuotes keeps the URL from ending the single-quoted script string; the same URL
            ' fills the text box and the preview frame.
            sb.Send("parent.document.getElementById('imageurl').value=unescape('" & clsEncoding.EscQuotes(GetDirUser & rffilter & "/" & component.Request("FileName", True)) & "');")
            sb.Send("parent.document.getElementById('iimage').src=unescape('" & clsEncoding.EscQuotes(GetDirUser & rffilter & "/" & component.Request("FileName", True)) & "');")
            sb.Send("parent.document.getElementById('iimagetext').innerHTML='';")
            ' Reloading the list frame with the same UserAction, ffilter and PortalID makes the
            ' uploaded file appear.
            sb.Send("parent.document.getElementById('iimagedir').src='/cwadmin/assetmanager.aspx?DoAction=ImageDir" & "&UserAction=" & clsEncoding.UrlEncode(component.Request("UserAction", True)) & "&ffilter=" & clsEncoding.UrlEncode(rffilter) & "&PortalID=" & component.intPortalID & "';")
            sb.Send(component.Verify_Alert_Box("Successful", "Image Successfully Uploaded.", False, True, True, True, "400", ""))
            sb.Send("</script>")
            Return sb.HTMLsource

        ElseIf component.Request("DoAction", True) = "DeleteImage" Then

            ' Both ffilter and FileName come from the request; IsWithinFolder resolves the
            ' combined path and deletion happens only when it falls under GetDir, so a name with
            ' .. segments reaching outside is silently ignored.
            Dim DeletePath As String = GetDir & rffilter & "\" & component.Request("FileName", True)
            If IsWithinFolder(GetDir, DeletePath) AndAlso fso.FileExists(DeletePath) Then
                fso.DeleteFile(DeletePath)
            End If
            fso = Nothing
            ' Sends the browser back to the file list with the same query values; sb is still
            ' empty, so the return value is an empty string.
            component.Redirect("/cwadmin/assetmanager.aspx?DoAction=ImageDir" & "&UserAction=" & clsEncoding.UrlEncode(component.Request("UserAction", True)) & "&ffilter=" & clsEncoding.UrlEncode(rffilter) & "&PortalID=" & component.intPortalID)

            Return sb.HTMLsource
        ElseIf component.Request("DoAction", True) = "ShowImage" Then

            ' Preview frame starts empty; file links in the list target it by name.
            Return sb.HTMLsource
        ElseIf component.Request("DoAction", True) = "ImageDir" Then

            sb.Send(Asset_Show_Images(GetDir, GetDirUser))

            Return sb.HTMLsource
        Else

            sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
            sb.Send("function doOk()")
            sb.Send("{")
            ' doOk hands the text box URL to setAssetValue on the opener, or on openerWin when
            ' opener is unset, then closes the window; an empty box does nothing.
            sb.Send("var sURL=document.getElementById('imageurl').value;")
            sb.Send("if(sURL=='')return;")
            sb.Send("(opener?opener:openerWin).setAssetValue(sURL);")
            sb.Send("self.close();")
            sb.Send("}")
            sb.Send("</script>")


            ' Zero-size frame named as the upload form's target, so the page answering the post
            ' loads out of sight and can reach this page through parent, as the UploadImage
            ' branch's script does.
            sb.Send("<iframe id=""iupload"" name=""iupload"" style=""OVERFLOW: visible; width: 0px; height: 0px"" marginwidth=""0"" marginheight=""0"" src="""" frameborder=""0"" scrolling=""auto""></iframe>")
            sb.Send("<table width=""100%"" height=""350"" class=""Table"" border=""0""><tr><td valign=""top"">")

            sb.Send("<table width=""580"" align=""center"" class=""Table"" border=""0"" cellpadding=""0"" cellspacing=""0"">")

            sb.Send("<tr>")
            sb.Send("<td width=""290"" align=""left""><iframe id=""iimage"" name=""iimage"" style=""overflow: visible; width: 288px; height: 250px"" marginwidth=""0"" marginheight=""0"" SRC=""/cwadmin/assetmanager.aspx?DoAction=ShowImage" & "&UserAction=" & clsEncoding.UrlEncode(component.Request("UserAction", True)) & "&ffilter=" & clsEncoding.UrlEncode(component.Request("ffilter", True)) & "&PortalID=" & component.intPortalID & """ frameborder=""0"" scrolling=""auto""></iframe></td>")
            sb.Send("<td width=""290"" align=""right""><iframe id=""iimagedir"" name=""iimagedir"" style=""overflow: visible; width: 288px; height: 250px"" marginwidth=""0"" marginheight=""0"" SRC=""/cwadmin/assetmanager.aspx?DoAction=ImageDir" & "&UserAction=" & clsEncoding.UrlEncode(component.Request("UserAction", True)) & "&ffilter=" & clsEncoding.UrlEncode(component.Request("ffilter", True)) & "&PortalID=" & component.intPortalID & """ frameborder=""0"" scrolling=""auto""></iframe></td>")

            sb.Send("</tr><tr>")

            sb.Send("<td>" & component.insTextbox("imageurl", "288", "100", "", "Textbox", "", "", "", "", "") & "</td>")

            sb.Send("<td id=""iimagetext""></td>")

            sb.Send("</tr><tr>")

            sb.Send(component.startForm("/cwadmin/upload.aspx?DoAction=UploadImage", "frmFileUpload", "post", True, "iupload", ""))
            ' The upload target is sent as a disk path, the selected subfolder under GetDir.
            sb.Send(component.insHidden("UploadDirectory", GetDir & rffilter & "\", ""))
            sb.Send(component.insHidden("PageName", "/cwadmin/assetmanager.aspx", ""))
            sb.Send(component.insHidden("ModuleID", GetModuleID, ""))
            sb.Send(component.insHidden("NoRename", "True", ""))
            sb.Send(component.insHidden("FileType", "All", ""))
            sb.Send(component.insHidden("NoResize", "True", ""))
            sb.Send(component.insHidden("PortalID", component.intPortalID, ""))
            sb.Send(component.insHidden("ffilter", rffilter, ""))
            sb.Send(component.insHidden("UserAction", component.Request("UserAction", True), ""))


            ' Pressing Upload shows a progress message in iimagetext before submitting; the
            ' UploadImage script later clears it.
            sb.Send("<td colspan=""2"">" & component.LangText("Upload File:", True) & " " & component.insFileUpload("200", "FileName") & " " & component.InsButton("Upload", "javascript:document.frmFileUpload.submit()", "", "document.getElementById('iimagetext').innerHTML='" & component.LangText("Image is currently uploading...", True) & "'", "", "", "") & "</td>")


            sb.Send("</tr><tr>")
            sb.Send("<td colspan=""2"" align=""right"">" & component.InsButton("Ok", "javascript:doOk()", "", "", "", "", "") & "</td>")
            sb.Send(component.endForm())
            sb.Send("</tr>")
            sb.Send("</table>")
            sb.Send("</td></tr></table>")

            Return sb.HTMLsource
        End If
    End Function

    Function Asset_Show_Images(ByVal GetDir As String, ByVal GetDirUser As String) As String

        Dim objFSO As JalveTec.FSOScript.FileSystemObject
        Dim Afilename As JalveTec.FSOScript.File
        Dim AInfolder As JalveTec.FSOScript.Folder

        Dim strHTML As String = ""
        objFSO = New JalveTec.FSOScript.FileSystemObject

        Dim offsetcounter As Integer = 0
        Dim rffilter As String = component.Request("ffilter", True)

        ' The subfolder from the request is used only if its resolved path stays under GetDir;
        ' otherwise nothing is created and the error message is returned.
        Dim FolderInside As Boolean = IsWithinFolder(GetDir, GetDir & rffilter & "\")

        If FolderInside Then
            ' The subfolder is created before the existence check below, on every listing.
            JalveTec.FSOScript.FileSystemObject.CreateFolder(GetDir & rffilter & "\")
        End If

        If FolderInside AndAlso JalveTec.FSOScript.FileSystemObject.FolderExists(GetDir & rffilter & "\") Then

            AInfolder = JalveTec.FSOScript.FileSystemObject.GetFolder(GetDir & rffilter & "\", "", "")

            strHTML = strHTML & "<table width=""100%"" align=""center"" class=""Table"">"
            strHTML = strHTML & "<tr class=""TableTitle"">"
            strHTML = strHTML & "<td colspan=""3"" align=""center""><b>" & component.LangText("Image Management", True) & "</b></td>"
            strHTML = strHTML & "</tr><tr class=""TableHeader"">"
            strHTML = strHTML & "<td><b>" & component.LangText("File Name", True) & "</b></td>"
            strHTML = strHTML & "<td align=""right""><b>" & component.LangText("File Size", True) & "</b></td>"
            strHTML = strHTML & "<td><b>" & component.LangText("Del", True) & "</b></td>"
            strHTML = strHTML & "</tr>"

            For Each Afilename In AInfolder.Files

                offsetcounter = offsetcounter + 1
                ' Row class is picked by OffSetRows from the 1-based position of the file.
                If component.OffSetRows(offsetcounter) Then
                    strHTML = strHTML & "<tr class=""TableBody2"">"
                Else
                    strHTML = strHTML & "<tr class=""TableBody1"">"
                End If

                ' The file link opens in the iimage frame and copies its URL into the parent's
                ' text box.
                strHTML = strHTML & "<td>" & component.ShowImageForType(Afilename.Name) & " " & component.insHref(GetDirUser & rffilter & "/" & Afilename.Name, Afilename.Name, "iimage", False, "", "parent.document.getElementById('imageurl').value=unescape('" & clsEncoding.EscQuotes(GetDirUser & rffilter & "/" & Afilename.Name) & "')", "", "", "", True, "") & "</td>"
                ' Size shown in kilobytes with one decimal: 1536 bytes gives 1.5.
                strHTML = strHTML & "<td align=""right"">" & FormatNumber(Afilename.Size / 1024, 1) & "</td>"
                ' Deletion asks for confirmation, then loads DeleteImage with the file name
                ' URL-encoded and quote-escaped for the script string, keeping the current
                ' UserAction, ffilter and PortalID.
                strHTML = strHTML & "<td>" & component.insHref("javascript:if(confirm('" & component.LangText("Are you sure you want to delete the following image:", True) & "\n\n" & clsEncoding.EscQuotes(Afilename.Name) & "')){document.location.href='/cwadmin/assetmanager.aspx?DoAction=DeleteImage" & "&UserAction=" & clsEncoding.UrlEncode(component.Request("UserAction", True)) & "&FileName=" & clsEncoding.EscQuotes(clsEncoding.UrlEncode(Afilename.Name)) & "&ffilter=" & clsEncoding.UrlEncode(rffilter) & "&PortalID=" & component.intPortalID & "'}", "Del", "", True, "", "", "", "", "", True, "") & "</td>"
                strHTML = strHTML & "</tr>"
            Next

            strHTML = strHTML & "</table>"

        Else
            strHTML = strHTML & ("<p class=""errorMsg"">" & component.LangText("Directory does not exist on the server", True) & "</p>")
        End If

        objFSO = Nothing
        AInfolder = Nothing
        Afilename = Nothing

        Return strHTML

    End Function

    ''' <summary>
    ''' Resolves both paths with GetFullPath, so . and .. segments are applied before comparing; any
    ''' exception, such as from illegal path characters, yields False.
    ''' </summary>
    Private Function IsWithinFolder(ByVal baseDir As String, ByVal target As String) As Boolean
        Try
            Dim root As String = System.IO.Path.GetFullPath(baseDir)
            ' A trailing separator on the root stops a sibling sharing its prefix from matching:
            ' with root C:\skins\public\, C:\skins\publicX\a.gif fails the prefix test.
            If Not root.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                root = root & System.IO.Path.DirectorySeparatorChar
            End If
            Dim full As String = System.IO.Path.GetFullPath(target)
            ' The root itself given without a trailing separator counts as inside.
            If Not full.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) AndAlso String.Equals(full & System.IO.Path.DirectorySeparatorChar, root, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
            ' Comparison ignores case.
            Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function


End Class
