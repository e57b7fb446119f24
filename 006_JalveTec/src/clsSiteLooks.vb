Imports JalveTec.FSOScript

Public Class clsSiteLooks
    ''' <summary>
    ''' Database helper whose only use in this class is the portal list query in Directory_Folders.
    ''' </summary>
    Private control As New clsDBOpen
    ''' <summary>
    ''' Shared helper that supplies request values, the permission check, translated text, directory
    ''' settings and the HTML builders that every method here writes through.
    ''' </summary>
    Private component As New clsFunctions

    ''' <summary>
    ''' Passed as the ModuleID hidden field of the upload form that Directory_Folders builds.
    ''' </summary>
    Const GetModuleID As Long = 0

    ''' <summary>
    ''' Resolves strPath to an absolute path, then tests it against the SkinsDir and PortalsDir
    ''' settings in turn. It returns True only when the path lies strictly below one of them. For
    ''' example, with a base of C:\site\skins\, the path C:\site\skins\Default\ passes, while
    ''' C:\site\skins\..\web.config resolves to C:\site\web.config and fails. The base folder itself
    ''' also fails, so callers that must accept the root compare against it separately.
    ''' </summary>
    Private Function IsUnderLooksDir(ByVal strPath As String) As Boolean
        Try
            Dim fullPath As String = System.IO.Path.GetFullPath(strPath)
            ' Both settings are read fresh on each call, so a change to either setting takes
            ' effect on the next check.
            For Each baseDir As String In New String() {component.GetDirValue("SkinsDir", False), component.GetDirValue("PortalsDir", False)}
                ' An empty setting is resolved as ".", which GetFullPath turns into the process's
                ' current directory rather than raising an error.
                Dim fullBase As String = System.IO.Path.GetFullPath(If(baseDir = "", ".", baseDir))
                ' The trailing separator stops a sibling that shares the prefix from matching. For
                ' example, C:\a\skinsOld\x does not start with C:\a\skins\.
                If Not fullBase.EndsWith("\") AndAlso Not fullBase.EndsWith("/") Then fullBase &= "\"
                ' The length test rejects the base folder itself. The ordinal, case-insensitive
                ' prefix test matches Windows path comparison.
                If fullPath.Length > fullBase.Length AndAlso fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
        Catch ex As Exception
            ' Any exception, such as illegal path characters thrown by GetFullPath, counts as
            ' outside the allowed folders.
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the icon markup for a file name, taken from the helper. Directory_Files uses it for
    ''' the Name column. Without the AdminSiteLooks permission it returns an empty string.
    ''' </summary>
    Public Function ShowImageForType(ByVal strName As String) As String
        Dim strImgTmp As String = ""
        ' The same AdminSiteLooks check opens the methods below. When it fails, they return an
        ' empty string, so the page gets no markup or script.
        If Not component.CompareKeys(component.Security("AdminSiteLooks"), True, "") Then
            ShowImageForType = ""
            Exit Function
        End If
        ShowImageForType = component.ShowImageForType(strName)
    End Function

    ''' <summary>
    ''' Handles the CreateDirectory post from the hidden frame form built in Directory_Folders. It
    ''' creates CurrentDir plus DirectoryName when that path is inside the looks folders and does
    ''' not yet exist. It then returns script that hides the create row, clears the name box and
    ''' reloads the file list a second later.
    ''' </summary>
    Public Function Directory_Create() As String
        Dim tmpSource As New StringBlock
        Dim fs As New FileSystemObject

        If Not component.CompareKeys(component.Security("AdminSiteLooks"), True, "") Then
            Directory_Create = ""
            Exit Function
        End If

        ' An empty DirectoryName skips all file system work and only raises the "no name" alert
        ' before the common reload script.
        If component.Request("DirectoryName", True) <> "" Then
            ' CurrentDir arrives URL-encoded from the hidden field and is decoded here, while
            ' DirectoryName is used as posted. The simple concatenation relies on CurrentDir
            ' ending in a backslash, as the folder paths built in this class do. An existing
            ' folder lands in the error branch as well.
            If IsUnderLooksDir(clsEncoding.UrlDecode(component.Request("CurrentDir", True)) & component.Request("DirectoryName", True)) AndAlso Not FileSystemObject.FolderExists(clsEncoding.UrlDecode(component.Request("CurrentDir", True)) & component.Request("DirectoryName", True)) Then
                FileSystemObject.CreateFolder(clsEncoding.UrlDecode(component.Request("CurrentDir", True)) & component.Request("DirectoryName", True))
            Else
                tmpSource.Send("<script type=""text/javascript"" language=""JavaScript"">")
                ' The failing path is quote-escaped and wrapped in unescape so that it can sit
                ' inside the single-quoted alert string.
                tmpSource.Send("alert('" & component.LangText("Error creating directory", True) & "\n\n'+unescape('" & clsEncoding.EscQuotes(clsEncoding.UrlDecode(component.Request("CurrentDir", True)) & component.Request("DirectoryName", True)) & "'));")
                tmpSource.Send("</script>")
            End If
        Else
            tmpSource.Send("<script type=""text/javascript"" language=""JavaScript"">")
            tmpSource.Send("alert('" & component.LangText("No directory name specified", True) & "');")
            tmpSource.Send("</script>")
        End If

        ' This block runs on success and failure alike. The ids cDirectory and DirectoryName refer
        ' to the create row and text box in the parent page.
        tmpSource.Send("<script type=""text/javascript"" language=""JavaScript"">")
        tmpSource.Send("parent.document.getElementById('cDirectory').style.display='none';")
        tmpSource.Send("parent.document.getElementById('DirectoryName').value='';")
        ' After a 1000 ms delay, ajaxLoadPage fetches the OpenFiles listing into the filelist
        ' element. It passes back the same CurrentDir, parent and sublevel, so the list shows the
        ' folder the user was in.
        tmpSource.Send("setTimeout('ajaxLoadPage(\'admlooks.aspx?DoAction=OpenFiles&Directory=" & clsEncoding.UrlEncode(component.Request("CurrentDir", True)) & "&parent=" & clsEncoding.UrlEncode(component.Request("parent", True)) & "&sublevel=" & clsEncoding.UrlEncode(component.Request("sublevel", True)) & "\',\'filelist\',\'yes\',\'no\')',1000);")
        tmpSource.Send("</script>")

        Directory_Create = tmpSource.HTMLsource
    End Function

    ''' <summary>
    ''' Handles the DeleteDirectory link from Directory_Files. It removes CurrentDir plus
    ''' DirectoryName when that folder exists inside the looks folders, and otherwise raises an
    ''' alert. Unlike Directory_Create, it touches no form fields and only reloads the file list.
    ''' </summary>
    Public Function Directory_Delete() As String
        Dim tmpSource As New StringBlock
        Dim fs As New FileSystemObject

        If Not component.CompareKeys(component.Security("AdminSiteLooks"), True, "") Then
            Directory_Delete = ""
            Exit Function
        End If

        If component.Request("DirectoryName", True) <> "" Then
            ' The folder must both pass the containment check and exist, so a missing or outside
            ' folder goes to the alert.
            If IsUnderLooksDir(clsEncoding.UrlDecode(component.Request("CurrentDir", True)) & component.Request("DirectoryName", True)) AndAlso FileSystemObject.FolderExists(clsEncoding.UrlDecode(component.Request("CurrentDir", True)) & component.Request("DirectoryName", True)) Then
                FileSystemObject.DeleteFolder(clsEncoding.UrlDecode(component.Request("CurrentDir", True)) & component.Request("DirectoryName", True))
            Else
                tmpSource.Send("<script type=""text/javascript"" language=""JavaScript"">")
                ' The SkinsDir prefix is removed from the still-encoded CurrentDir before
                ' decoding, so the alert shows the path relative to the skins folder. Under
                ' PortalsDir the prefix usually does not match and the full path is shown.
                tmpSource.Send("alert('" & component.LangText("Error deleting directory", True) & "\n\n'+unescape('" & clsEncoding.EscQuotes(clsEncoding.UrlDecode(Replace(component.Request("CurrentDir", True), component.GetDirValue("SkinsDir", False), "")) & component.Request("DirectoryName", True)) & "'));")
                tmpSource.Send("</script>")
            End If
        Else
            tmpSource.Send("<script type=""text/javascript"" language=""JavaScript"">")
            tmpSource.Send("alert('" & component.LangText("No directory name specified", True) & "');")
            tmpSource.Send("</script>")

        End If

        tmpSource.Send("<script type=""text/javascript"" language=""JavaScript"">")
        ' This reload script is the same as the one in Directory_Create, with the same 1000 ms
        ' delay and target.
        tmpSource.Send("setTimeout('ajaxLoadPage(\'admlooks.aspx?DoAction=OpenFiles&Directory=" & clsEncoding.UrlEncode(component.Request("CurrentDir", True)) & "&parent=" & clsEncoding.UrlEncode(component.Request("parent", True)) & "&sublevel=" & clsEncoding.UrlEncode(component.Request("sublevel", True)) & "\',\'filelist\',\'yes\',\'no\')',1000);")
        tmpSource.Send("</script>")

        Directory_Delete = tmpSource.HTMLsource
    End Function

    ''' <summary>
    ''' Writes no file itself. When the uploaded name is a site template, it clears the saved
    ''' template copy under AttachmentDir. It then calls Cache_Remove and returns script that hides
    ''' the upload row and reloads the listing.
    ''' </summary>
    Public Function Directory_File_Upload() As String
        Dim tmpSource As New StringBlock
        Dim fs As FileSystemObject

        If Not component.CompareKeys(component.Security("AdminSiteLooks"), True, "") Then
            Directory_File_Upload = ""
            Exit Function
        End If

        ' "template.master" is 15 characters long, so both template.master and template.master.vb
        ' match this prefix test.
        If Left(component.Request("FileName", True), 15) = "template.master" Then
            fs = New FileSystemObject
            ' The CurrentTemp folder is deleted only when it exists.
            If FileSystemObject.FolderExists(component.GetDirValue("AttachmentDir", False) & "templates\saved\CurrentTemp\") Then
                FileSystemObject.DeleteFolder(component.GetDirValue("AttachmentDir", False) & "templates\saved\CurrentTemp\")
            End If
        End If
        ' Cache_Remove runs for every upload that passes the permission check, whatever the file
        ' type.
        component.Cache_Remove()
        tmpSource.Send("<script type=""text/javascript"" language=""JavaScript"">")
        tmpSource.Send("parent.document.getElementById('uFile').style.display='none';")
        tmpSource.Send("setTimeout('ajaxLoadPage(\'admlooks.aspx?DoAction=OpenFiles&Directory=" & clsEncoding.UrlEncode(component.Request("CurrentDir", True)) & "&parent=" & clsEncoding.UrlEncode(component.Request("parent", True)) & "&sublevel=" & clsEncoding.UrlEncode(component.Request("sublevel", True)) & "\',\'filelist\',\'yes\',\'no\')',1000);")
        tmpSource.Send("</script>")

        Directory_File_Upload = tmpSource.HTMLsource
    End Function

    ''' <summary>
    ''' Handles the DeleteFile link from Directory_Files. It deletes CurrentDir plus FileName when
    ''' the file exists inside the looks folders, and otherwise shows an alert naming the path
    ''' relative to SkinsDir. Either way the file list then reloads.
    ''' </summary>
    Public Function Directory_File_Delete() As String
        Dim tmpSource As New StringBlock
        Dim fs As New FileSystemObject
        If Not component.CompareKeys(component.Security("AdminSiteLooks"), True, "") Then
            Directory_File_Delete = ""
            Exit Function
        End If

        If component.Request("FileName", True) <> "" Then
            ' As with folders, CurrentDir is URL-decoded and FileName is used as received.
            If IsUnderLooksDir(clsEncoding.UrlDecode(component.Request("CurrentDir", True)) & component.Request("FileName", True)) AndAlso FileSystemObject.FileExists(clsEncoding.UrlDecode(component.Request("CurrentDir", True)) & component.Request("FileName", True)) Then
                FileSystemObject.DeleteFile(clsEncoding.UrlDecode(component.Request("CurrentDir", True)) & component.Request("FileName", True))
            Else
                tmpSource.Send("<script type=""text/javascript"" language=""JavaScript"">")
                tmpSource.Send("alert('" & component.LangText("Error deleting file", True) & "\n\n'+unescape('" & clsEncoding.EscQuotes(clsEncoding.UrlDecode(Replace(component.Request("CurrentDir", True), component.GetDirValue("SkinsDir", False), "")) & component.Request("FileName", True)) & "'));")
                tmpSource.Send("</script>")
            End If
        Else
            tmpSource.Send("<script type=""text/javascript"" language=""JavaScript"">")
            tmpSource.Send("alert('" & component.LangText("No file name specified", True) & "');")
            tmpSource.Send("</script>")

        End If

        tmpSource.Send("<script type=""text/javascript"" language=""JavaScript"">")
        tmpSource.Send("setTimeout('ajaxLoadPage(\'admlooks.aspx?DoAction=OpenFiles&Directory=" & clsEncoding.UrlEncode(component.Request("CurrentDir", True)) & "&parent=" & clsEncoding.UrlEncode(component.Request("parent", True)) & "&sublevel=" & clsEncoding.UrlEncode(component.Request("sublevel", True)) & "\',\'filelist\',\'yes\',\'no\')',1000);")
        tmpSource.Send("</script>")

        Directory_File_Delete = tmpSource.HTMLsource
    End Function

    ' download_file.aspx: sends the file Name (under the folder Path) from the folder the setting Dir names
    ' (AttachmentDir, SkinsDir, PortalsDir); a name that leaves that folder is refused.
    Public Sub Download_File()
        Dim context As HttpContext = HttpContext.Current
        ' Dir holds a setting name, and its folder is made absolute so that the prefix test below
        ' compares like with like.
        Dim strFolder As String = System.IO.Path.GetFullPath(component.GetDirValue(component.Request("Dir", True), False))
        ' Backslashes in Path and Name become the platform separator, and GetFullPath collapses
        ' any ".." segments. For example, a folder of C:\site\skins\ with Path Default\ and Name
        ' style.css gives C:\site\skins\Default\style.css.
        Dim strFile As String = System.IO.Path.GetFullPath(strFolder & (component.Request("Path", True) & component.Request("Name", True)).Replace("\"c, System.IO.Path.DirectorySeparatorChar))

        ' Or evaluates both tests. A path outside the folder and a missing file both produce the
        ' same Error_Show(102) output.
        If Not strFile.StartsWith(strFolder, StringComparison.OrdinalIgnoreCase) Or Not System.IO.File.Exists(strFile) Then
            context.Response.Write(component.Error_Show(102))
            Exit Sub
        End If
        ' The generic binary type plus the attachment disposition makes the browser save the file
        ' rather than display it. The suggested name is only the final segment of the resolved
        ' path.
        context.Response.ContentType = "application/octet-stream"
        context.Response.AddHeader("content-disposition", "attachment;filename=" & System.IO.Path.GetFileName(strFile))
        context.Response.WriteFile(strFile)
    End Sub

    ''' <summary>
    ''' Builds the folder tree for the skins manager and works in two modes. With no DoAction, it
    ''' renders the whole pane: an optional portal selector, the Root link, the top-level folders,
    ''' the hidden create and upload forms, and the file list from Directory_Files. With
    ''' DoAction=OpenFolder, it renders only the child folder rows of Directory, indented for the
    ''' requested sublevel. Any other DoAction falls through to the child rows of the default root.
    ''' </summary>
    Public Function Directory_Folders() As String
        Dim tmpSource As New StringBlock
        Dim folder As Folder, parentName As String, iLoop As Integer
        Dim fsoFolder As New FileSystemObject
        Dim subFolder As Folder
        Dim portal As DataSet
        Dim folderLink As String, parentLink As String

        ' iLoop numbers the element ids. parentLink and folderLink start empty before the branches
        ' below fill them.
        iLoop = 0 : parentLink = "" : folderLink = ""
        Dim portalDir As String = component.GetDirValue("SkinsDir", False)
        Dim portalIndent As String = "0"
        Dim folderName As String = ""


        If Not component.CompareKeys(component.Security("AdminSiteLooks"), True, "") Then
            Directory_Folders = ""
            Exit Function
        End If

        ' A non-zero PortalID switches the root to that portal's skins folder. For example,
        ' PortalID 3 gives PortalsDir & "3\skins\". Val turns a non-numeric value into 0, which
        ' keeps the master SkinsDir.
        If Val(component.Request("PortalID", True)) <> 0 Then
            portalDir = component.GetDirValue("PortalsDir", False) & CStr(Val(component.Request("PortalID", True))) & "\skins\"
        End If

        ' The portal's skins folder is created on the first visit, so the check that follows finds
        ' it.
        If Not FileSystemObject.FolderExists(portalDir) Then
            FileSystemObject.CreateFolder(portalDir)
        End If

        If component.Request("DoAction", True) = "OpenFolder" Then
            ' The requested folder is kept only when it is the root itself, which IsUnderLooksDir
            ' rejects, or lies below a looks folder. Otherwise portalDir is cleared.
            If component.Request("Directory", True) = portalDir OrElse IsUnderLooksDir(component.Request("Directory", True)) Then portalDir = component.Request("Directory", True) Else portalDir = ""
            ' Each sublevel indents the child rows by 10 pixels. For example, sublevel 2 gives
            ' "20", and a missing sublevel gives "0", which draws no spacer.
            portalIndent = CStr(Val(component.Request("sublevel", True)) * 10)
        End If

        If FileSystemObject.FolderExists(portalDir) Then
            If component.Request("DoAction", True) = "" Then
                ' The portal dropdown appears only when setup item 60 reads "Enable" and a second
                ' AdminSiteLooks check passes.
                If component.Setup(60, "PortalsEnable") = "Enable" Then
                    If component.CompareKeys(component.Security("AdminSiteLooks"), False, "") Then
                        tmpSource.Send(component.startForm("/cwadmin/admlooks.aspx", "frmPortals", "get", False, "", ""))
                        ' Changing the selection submits the GET form, which reloads this page
                        ' with the new PortalID.
                        tmpSource.Send("<select name=""PortalID"" style=""width:150px"" onchange=""document.frmPortals.submit()"">")
                        tmpSource.Send("<option value=""0"">" & component.LangText("Master Portal", True) & "</option>")
                        portal = New DataSet
                        ' Portals are listed by title after the fixed "Master Portal" option,
                        ' which has value 0.
                        portal = control.ExecuteSQL(1, "SELECT PortalID,PortalTitle FROM Portals ORDER BY PortalTitle")
                        For Each R As DataRow In portal.Tables(0).Rows
                            ' Both sides go through Val, so the option whose id equals the
                            ' requested PortalID is marked selected.
                            tmpSource.Send("<option value=""" & component.openNull(R("PortalID"), False) & """" & IIf(Val(component.openNull(R("PortalID"), False)) = Val(component.Request("PortalID", True)), " selected=""selected""", "") & ">" & component.openNull(R("PortalTitle"), False) & "</option>")
                        Next
                        portal.Dispose()
                        tmpSource.Send("</select>")
                        tmpSource.Send(component.endForm())
                    End If
                End If
                tmpSource.Send("<div style=""float:left;width:150px;overflow:auto;top:0px;left:0px;padding-left:5px;"" id=""folterlist"">")
                ' Root opens the file list of the root folder itself, using the URL-encoded path.
                tmpSource.Send("<span onclick=""fm_openFiles('" & clsEncoding.UrlEncode(portalDir) & "','','');"" style=""cursor:pointer;"">")
                tmpSource.Send(component.insImage("/images/admin/tree/fm_folder.gif", "Folder", "", "", True, "folder" & iLoop, "") & " ")
                tmpSource.Send(component.LangText("Root", True) & "</span><br/>")
            End If
            ' The root image took id folder0. Incrementing here means the first subfolder,
            ' incremented again in the loop, gets index 2, keeping ids distinct within one
            ' response.
            iLoop += 1
            folder = FileSystemObject.GetFolder(portalDir, "", "")

            ' folder.SubFolders is read once before the loop variable reuses the name folder.
            ' After the loop, folder therefore holds the last child, not the root.
            For Each folder In folder.SubFolders
                ' Folders named Public are left out of the tree.
                If folder.Name <> "Public" Then
                    ' The child is opened only to learn whether it has subfolders of its own,
                    ' which decides between an expand icon and a plain spacer.
                    subFolder = FileSystemObject.GetFolder(portalDir & folder.Name & "\", "", "")
                    iLoop += 1
                    If component.Request("parent", True) <> "" Then
                        ' The parent id is stripped of quotes, backslashes, angle brackets,
                        ' ampersands and line breaks, then extended with the folder name, next
                        ' sublevel and iLoop. For example, parent skinsDefault12, folder css,
                        ' sublevel 1 and iLoop 3 give skinsDefault12css23.
                        folderLink = System.Text.RegularExpressions.Regex.Replace(component.Request("parent", True), "['""\\<>&\r\n]", "") & folder.Name & Val(Val(component.Request("sublevel", True)) + 1) & iLoop
                    Else
                        ' At the top level the folder name is used twice. For example, css at
                        ' sublevel 0 with iLoop 2 gives csscss12.
                        folderLink = folder.Name & folder.Name & Val(Val(component.Request("sublevel", True)) + 1) & iLoop
                    End If
                    If portalIndent <> "0" Then tmpSource.Send("<img src=""/images/admin/spacer.gif"" border=""0"" style=""width:" & portalIndent & "px;height:15px;"" id=""indent" & iLoop & """/>")
                    ' Folders with children get a clickable close icon and name, both calling
                    ' fm_uploadUpdate and then fm_expandTree with 'no' and the current portal.
                    ' Folders without children get a 10-pixel spacer and a link that only calls
                    ' fm_openFiles.
                    If subFolder.SubFolders.Count > 0 Then
                        tmpSource.Send(component.insImage("/images/admin/tree/fm_close.gif", "Close Folder", "", "", True, "subs" & folderLink, " onclick=""fm_uploadUpdate(unescape('" & clsEncoding.EscQuotes(portalDir & folder.Name & "\") & "'),'" & CStr(Val(Val(component.Request("sublevel", True)) + 1)) & "','" & folderLink & "');fm_expandTree('" & clsEncoding.UrlEncode(portalDir & folder.Name & "\") & "','" & CStr(iLoop) & "','" & CStr(Val(Val(component.Request("sublevel", True)) + 1)) & "','" & folderLink & "','" & folder.Name & "','no','" & component.intPortalID & "')"" style=""cursor:pointer;"""))
                        tmpSource.Send("<span onclick=""fm_uploadUpdate(unescape('" & clsEncoding.EscQuotes(portalDir & folder.Name & "\") & "'),'" & CStr(Val(Val(component.Request("sublevel", True)) + 1)) & "','" & folderLink & "');fm_expandTree('" & clsEncoding.UrlEncode(portalDir & folder.Name & "\") & "','" & CStr(iLoop) & "','" & CStr(Val(Val(component.Request("sublevel", True)) + 1)) & "','" & folderLink & "','" & folder.Name & "','no','" & component.intPortalID & "');"" style=""cursor:pointer;"">")
                    Else
                        tmpSource.Send("<img src=""/images/admin/spacer.gif"" border=""0"" style=""width:10px;height:15px;"" id=""blank" & iLoop & """/>")
                        tmpSource.Send("<span onclick=""fm_openFiles('" & clsEncoding.UrlEncode(portalDir & folder.Name & "\") & "','" & folderLink & "');"" style=""cursor:pointer;"">")
                    End If
                    tmpSource.Send(component.insImage("/images/admin/tree/fm_folder.gif", "Folder", "", "", True, "folder" & iLoop, "") & " ")
                    tmpSource.Send(folder.Name & "</span><br/>")
                    ' An empty hidden container is emitted only for folders with children. Its id,
                    ' opensubs plus folderLink, matches the subs icon id of the same row.
                    If subFolder.SubFolders.Count > 0 Then tmpSource.Send("<div id=""opensubs" & folderLink & """ style=""display:none;""></div>")
                End If
            Next
            ' The closing list div, the forms and the file list belong only to the full-page mode,
            ' not to OpenFolder responses.
            If component.Request("DoAction", True) = "" Then
                tmpSource.Send("</div>")
                tmpSource.Send("<div style=""float:right;overflow:auto;position:absolute;top:20px;left:160px;"">")
                tmpSource.Send(component.startTable(0))
                ' The form posts into the hidden ajaxpublicframe. CurrentDir is URL-encoded here
                ' and decoded again by Directory_Create.
                tmpSource.Send(component.startForm("/cwadmin/admlooks.aspx", "frmDirectory", "post", False, "ajaxpublicframe", ""))
                tmpSource.Send(component.insHidden("DoAction", "CreateDirectory", ""))
                tmpSource.Send(component.insHidden("CurrentDir", clsEncoding.UrlEncode(portalDir), "DirCurDir"))
                tmpSource.Send(component.insHidden("parent", component.Request("parent", True), "DirCurPar"))
                tmpSource.Send(component.insHidden("sublevel", component.Request("sublevel", True), "DirCurLev"))
                ' The create and upload rows start hidden. Their ids, cDirectory and uFile, are
                ' the ones the scripts from Directory_Create and Directory_File_Upload hide again.
                tmpSource.Send(component.startRow(iLoop, "cDirectory", " style=""display:none"""))
                tmpSource.Send(component.drawColumn(1, iLoop, component.LangText("Create Directory", True) & " " & component.insTextbox("DirectoryName", "210", "150", "", "Textbox", "", "", "", "", "") & " " & component.InsButton("Create", "javascript:document.frmDirectory.submit()", "", "", "", "", "") & " " & component.InsButton("Cancel", "javascript:document.getElementById('cDirectory').style.display='none';", "", "", "", "", ""), False, "", 5, "", "", "", "", True, "", "", ""))
                tmpSource.Send(component.endForm())
                tmpSource.Send(component.endRow())
                ' Uploads go to upload.aspx with the target folder in UploadDirectory as a plain
                ' path. CurrentDir, parent and sublevel are sent encoded, in the form the reload
                ' script in Directory_File_Upload reads.
                tmpSource.Send(component.startForm("/cwadmin/upload.aspx?DoAction=UploadFile", "frmUpload", "post", True, "ajaxpublicframe", ""))
                tmpSource.Send(component.insHidden("UploadDirectory", portalDir, ""))
                tmpSource.Send(component.insHidden("PageName", "/cwadmin/admlooks.aspx", ""))
                tmpSource.Send(component.insHidden("ModuleID", GetModuleID, ""))
                tmpSource.Send(component.insHidden("NoRename", "True", ""))
                tmpSource.Send(component.insHidden("FileType", "All", ""))
                tmpSource.Send(component.insHidden("PortalID", CStr(component.intPortalID), ""))
                tmpSource.Send(component.insHidden("CurrentDir", clsEncoding.UrlEncode(portalDir), "UplCurDir"))
                tmpSource.Send(component.insHidden("parent", component.Request("parent", True), "UplCurPar"))
                tmpSource.Send(component.insHidden("sublevel", component.Request("sublevel", True), "UplCurLev"))
                tmpSource.Send(component.startRow(iLoop, "uFile", " style=""display:none"""))
                tmpSource.Send(component.drawColumn(1, iLoop, component.LangText("Upload File", True) & " " & component.insFileUpload("245", "FileName") & " " & component.InsButton("Upload", "javascript:document.frmUpload.submit()", "", "", "", "", "") & " " & component.InsButton("Cancel", "javascript:document.getElementById('uFile').style.display='none';", "", "", "", "", ""), False, "", 5, "", "", "", "", True, "", "", ""))
                tmpSource.Send(component.endForm())
                tmpSource.Send(component.endRow())
                tmpSource.Send(component.endTable())

                tmpSource.Send("<div id=""filelist"">")
                ' Directory_Files runs in the same request, so the first listing uses the same
                ' PortalID and Directory request values as the tree.
                tmpSource.Send(Directory_Files())
                tmpSource.Send("</div>")
                tmpSource.Send("</div>")
                tmpSource.Send("<script type=""text/javascript"" language=""JavaScript"">")
                tmpSource.Send("adminnav_Width('filelist','180');")
                tmpSource.Send("</script>")

                tmpSource.Send(component.insHidden("currentitem", "", ""))
                ' The root path is also kept in the page as a plain hidden value named currentdir.
                tmpSource.Send(component.insHidden("currentdir", portalDir, ""))
            End If
        Else
            ' This message appears when the root folder cannot be found, or when a cleared or
            ' unknown folder was requested in OpenFolder mode.
            tmpSource.Send("<p class=""errorMsg"">" & component.LangText("Directory does not exist on the server", True) & "</p>")
        End If
        fsoFolder = Nothing
        folder = Nothing
        subFolder = Nothing
        Directory_Folders = tmpSource.HTMLsource
    End Function

    ''' <summary>
    ''' Renders the listing table for one folder: subfolder rows first, then file rows, each with
    ''' date, type, size and a delete link. Clicking a folder row expands the tree. Clicking an
    ''' image opens it from its public URL, and other files open through download_file.aspx. Delete
    ''' links load the DeleteDirectory or DeleteFile action into the hidden frame.
    ''' </summary>
    Public Function Directory_Files() As String
        Dim tmpSource As New StringBlock
        Dim folder As Folder, li_File As File, folderName As String, iLoop As Integer
        Dim fsoFolder As New FileSystemObject
        Dim subFolder As Folder
        Dim folderLink As String

        iLoop = 0 : folderName = "" : folderLink = ""
        Dim portalDir As String = component.GetDirValue("SkinsDir", False)
        Dim portalIndent As String = "0"
        Dim imgName As String = ""
        Dim imgType As String = ""
        Dim parentDir As String = ""


        If Not component.CompareKeys(component.Security("AdminSiteLooks"), True, "") Then
            Directory_Files = ""
            Exit Function
        End If

        ' parentDir is the root for the chosen portal. For the master portal, portalDir and
        ' parentDir are both SkinsDir.
        If Val(component.Request("PortalID", True)) <> 0 Then
            portalDir = component.GetDirValue("PortalsDir", False) & CStr(Val(component.Request("PortalID", True))) & "\skins\"
            parentDir = component.GetDirValue("PortalsDir", False) & CStr(Val(component.Request("PortalID", True))) & "\skins\"
        Else
            parentDir = component.GetDirValue("SkinsDir", False)
        End If

        ' Directory comes URL-encoded from the tree links and the reload scripts, so it is decoded
        ' before use.
        If component.Request("Directory", True) <> "" Then portalDir = clsEncoding.UrlDecode(component.Request("Directory", True))
        ' The root is accepted by the equality test because IsUnderLooksDir rejects a base folder
        ' itself. Any folder outside the looks folders clears portalDir.
        If portalDir <> parentDir AndAlso Not IsUnderLooksDir(portalDir) Then portalDir = ""

        ' When the folder is missing, the method returns an empty string with no error text.
        If FileSystemObject.FolderExists(portalDir) Then
            tmpSource.Send(component.startTable(0))
            ' The title shows the folder relative to the root with forward slashes. For example, a
            ' root of C:\site\skins\ and a folder of C:\site\skins\Default\css\ give
            ' ~~/skins/Default/css/~~.
            tmpSource.Send(component.drawTitleBar("Current Folder: ~~/skins/" & IIf(portalDir <> parentDir, Replace(Replace(portalDir, parentDir, ""), "\", "/"), "") & "~~", "5", "", True, "", True))
            tmpSource.Send(component.startRow(0, "", ""))
            tmpSource.Send(component.drawColumn(1, 0, "Name", True, "", 0, "", "", "", "", True, "", "", ""))
            tmpSource.Send(component.drawColumn(2, 0, "Date Modified", True, "", 0, "", "", "", "", True, "", "", ""))
            tmpSource.Send(component.drawColumn(3, 0, "Type", True, "", 0, "", "", "", "", True, "", "", ""))
            tmpSource.Send(component.drawColumn(4, 0, "Size", True, "", 0, "", "", "", "", True, "", "", ""))
            tmpSource.Send(component.drawColumn(5, 0, "Del", True, "", 0, "", "", "", "", True, "", "", ""))
            tmpSource.Send(component.endRow())
            folder = FileSystemObject.GetFolder(portalDir, "", "")
            If folder.SubFolders.Count > 0 Then
                ' The ids follow the same rule as in Directory_Folders, but fm_expandTree receives
                ' 'yes' here instead of 'no'.
                For Each folder In folder.SubFolders
                    If folder.Name <> "Public" Then
                        iLoop += 1
                        If component.Request("parent", True) <> "" Then
                            folderLink = System.Text.RegularExpressions.Regex.Replace(component.Request("parent", True), "['""\\<>&\r\n]", "") & folder.Name & Val(Val(component.Request("sublevel", True)) + 1) & iLoop
                        Else
                            folderLink = folder.Name & folder.Name & Val(Val(component.Request("sublevel", True)) + 1) & iLoop
                        End If
                        ' One javascript link is built per folder and attached to every column of
                        ' its row, so a click anywhere in the row opens that folder.
                        folderName = "javascript:fm_uploadUpdate(unescape('" & clsEncoding.EscQuotes(portalDir & folder.Name & "\") & "'),'" & CStr(Val(Val(component.Request("sublevel", True)) + 1)) & "','" & folderLink & "');fm_expandTree('" & clsEncoding.UrlEncode(portalDir & folder.Name & "\") & "','" & CStr(iLoop) & "','" & CStr(Val(Val(component.Request("sublevel", True)) + 1)) & "','" & folderLink & "','" & folder.Name & "','yes','" & component.intPortalID & "');"
                        tmpSource.Send(component.startRow(iLoop, "", ""))
                        tmpSource.Send(component.drawColumn(1, iLoop, component.insImage("/images/admin/tree/fm_folder.gif", "Folder", "", "", True, "", "") & " " & folder.Name, False, "", 0, folderName, "", "", "", True, "", "", ""))
                        tmpSource.Send(component.drawColumn(2, iLoop, folder.DateLastModified, False, "", 0, folderName, "", "", "", True, "", "", ""))
                        tmpSource.Send(component.drawColumn(3, iLoop, component.LangText("File Folder", True), False, "", 0, folderName, "", "", "", True, "", "", ""))
                        tmpSource.Send(component.drawColumn(4, iLoop, folder.Size, False, "", 0, folderName, "", "", "", True, "", "", ""))
                        ' The confirm text names the folder. CurrentDir and DirectoryName are sent
                        ' URL-encoded, and Directory_Delete decodes only CurrentDir.
                        tmpSource.Send(component.drawColumn(5, iLoop, component.insHref("#", "Del", "", True, "", "if(confirm('" & component.LangText("Are you sure you want to delete this folder", True) & "\n\n" & folder.Name & "')){document.getElementById('ajaxpublicframe').src='/cwadmin/admlooks.aspx?DoAction=DeleteDirectory&CurrentDir=" & clsEncoding.UrlEncode(portalDir) & "&DirectoryName=" & clsEncoding.UrlEncode(folder.Name) & "&parent=" & clsEncoding.UrlEncode(component.Request("parent", True)) & "&sublevel=" & clsEncoding.UrlEncode(component.Request("sublevel", True)) & "';return false;};", "", "", "", True, ""), False, "", 0, "", "", "", "", True, "", "", ""))
                        tmpSource.Send(component.endRow())
                    End If
                Next
            End If

            ' The root folder is fetched again because the loop above left the variable folder on
            ' its last subfolder.
            folder = FileSystemObject.GetFolder(portalDir, "", "")

            ' iLoop carries on from the folder rows, so file rows get the next row indices.
            For Each li_File In folder.Files
                iLoop += 1
                imgName = li_File.Name
                imgType = ShowImageForType(imgName)
                ' Only the last four characters are compared, so names ending .jpg, .gif or .png
                ' open directly. For example, a name ending .jpeg has jpeg as its last four
                ' characters and goes to the download link.
                If Right(imgName, 4) = ".jpg" Or Right(imgName, 4) = ".gif" Or Right(imgName, 4) = ".png" Then
                    ' The URL root follows the helper's current portal, not the requested
                    ' PortalID. For example, a folder of C:\site\skins\Default\ with logo.gif
                    ' gives /skins/Default/logo.gif.
                    If component.intPortalID = 0 Then
                        folderName = "javascript:window.open('/skins/" & IIf(portalDir <> component.GetDirValue("SkinsDir", False), Replace(Replace(portalDir, component.GetDirValue("SkinsDir", False), ""), "\", "/"), "") & clsEncoding.EscQuotes(imgName) & "')"
                    Else
                        ' With the PortalsDir prefix removed, the URL keeps the portal folder. For
                        ' example, a folder of PortalsDir & "3\skins\" gives /portals/3/skins/
                        ' followed by the file name.
                        folderName = "javascript:window.open('/portals/" & IIf(portalDir <> component.GetDirValue("PortalsDir", False), Replace(Replace(portalDir, component.GetDirValue("PortalsDir", False), ""), "\", "/"), "") & clsEncoding.EscQuotes(imgName) & "')"
                    End If
                Else
                    If component.intPortalID = 0 Then
                        ' Path is the folder relative to the setting named in Dir, still using
                        ' backslashes, which Download_File converts before resolving the path.
                        folderName = "javascript:window.open('/cwadmin/download_file.aspx?Dir=SkinsDir&Name=" & clsEncoding.EscQuotes(clsEncoding.UrlEncode(imgName)) & "&Path=" & clsEncoding.UrlEncode(Replace(portalDir, component.GetDirValue("SkinsDir", False), "")) & "')"
                    Else
                        folderName = "javascript:window.open('/cwadmin/download_file.aspx?Dir=PortalsDir&Name=" & clsEncoding.EscQuotes(clsEncoding.UrlEncode(imgName)) & "&Path=" & clsEncoding.UrlEncode(Replace(portalDir, component.GetDirValue("PortalsDir", False), "")) & "')"
                    End If
                End If
                tmpSource.Send(component.startRow(iLoop, "", ""))
                tmpSource.Send(component.drawColumn(1, iLoop, imgType & " " & imgName, False, "", 0, folderName, "", "", "", True, "", "", ""))
                tmpSource.Send(component.drawColumn(2, iLoop, li_File.DateLastModified, False, "", 0, folderName, "", "", "", True, "", "", ""))
                tmpSource.Send(component.drawColumn(3, iLoop, li_File.Type, False, "", 0, folderName, "", "", "", True, "", "", ""))
                tmpSource.Send(component.drawColumn(4, iLoop, li_File.Size, False, "", 0, folderName, "", "", "", True, "", "", ""))
                ' The file delete link mirrors the folder link, calling the DeleteFile action with
                ' CurrentDir and FileName URL-encoded.
                tmpSource.Send(component.drawColumn(5, iLoop, component.insHref("#", "Del", "", True, "", "if(confirm('" & component.LangText("Are you sure you want to delete this file", True) & "\n\n'+unescape('" & clsEncoding.EscQuotes(imgName) & "'))){document.getElementById('ajaxpublicframe').src='/cwadmin/admlooks.aspx?DoAction=DeleteFile&CurrentDir=" & clsEncoding.UrlEncode(portalDir) & "&FileName=" & clsEncoding.UrlEncode(imgName) & "&parent=" & clsEncoding.UrlEncode(component.Request("parent", True)) & "&sublevel=" & clsEncoding.UrlEncode(component.Request("sublevel", True)) & "';return false;};", "", "", "", True, ""), False, "", 0, "", "", "", "", True, "", "", ""))
                tmpSource.Send(component.endRow())

            Next
            tmpSource.Send(component.endTable())
        End If
        fsoFolder = Nothing
        folder = Nothing
        subFolder = Nothing

        Directory_Files = tmpSource.HTMLsource
    End Function

    ''' <summary>
    ''' Renders the template chooser. The dropdown lists each .master file in SkinsDir\Predefined\,
    ''' and Verify_Form's START and END calls produce a VerifyTemplate check that the Template field
    ''' is filled. The form posts SaveTemplate with the current portal id into the hidden frame.
    ''' </summary>
    Public Function Change_Template() As String
        Dim tmpSource As New StringBlock
        Dim fso As New FileSystemObject
        Dim strPrefTemp As New Folder
        Dim C_File As File

        If Not component.CompareKeys(component.Security("AdminSiteLooks"), True, "") Then
            Change_Template = ""
            Exit Function
        End If
        strPrefTemp = FileSystemObject.GetFolder(component.GetDirValue("SkinsDir", False) & "Predefined\", "", "")

        tmpSource.Send(component.Verify_Form("frmTemplate", "Template", "Template", "String", "START", "", "", "VerifyTemplate"))
        tmpSource.Send(component.Verify_Form("frmTemplate", "", "", "", "END", "", "", "VerifyTemplate"))
        tmpSource.Send("<br/><b>" & component.LangText("Change Template", True) & "</b><br/>")
        tmpSource.Send("<p>" & component.LangText("By selecting a template from the dropdown below will overwrite your existing template for your selected portal. Please be sure to backup your existing template before proceeding.", True) & "</p>")
        tmpSource.Send(component.startForm("/cwadmin/admlooks.aspx", "frmTemplate", "post", False, "ajaxpublicframe", ""))
        tmpSource.Send(component.insHidden("DoAction", "SaveTemplate", ""))
        tmpSource.Send(component.insHidden("PortalID", component.intPortalID, ""))
        tmpSource.Send("<p align=""center""><select name=""Template"" class=""Dropdown"">")
        tmpSource.Send("<option value="""">" & component.LangText("Select a Predefined Template", True) & "</option>")
        For Each C_File In strPrefTemp.Files
            ' The last seven characters must be .master, so code-behind files ending .master.vb
            ' are not offered.
            If Right(C_File.Name, 7) = ".master" Then
                ' The option value keeps the full file name, which Change_Template_Save expects.
                ' The label drops ".master".
                tmpSource.Send("<option value=""" & C_File.Name & """>" & Replace(C_File.Name, ".master", "") & "</option>")
            End If
        Next
        tmpSource.Send("</select> " & component.InsButton("Go", "javascript:VerifyTemplate()", "", "", "", "", "") & "</p>")
        tmpSource.Send(component.endForm())
        Change_Template = tmpSource.HTMLsource
    End Function

    ''' <summary>
    ''' Replaces a portal's template with a predefined one. Both the template and its matching .vb
    ''' file must exist in SkinsDir\Predefined\, and the target skins folder must exist, or nothing
    ''' happens. The existing files are copied into SkinsDir\backups and deleted, the new pair is
    ''' copied in, and any menu1 to menu7.html files from the template's own folder follow.
    ''' </summary>
    Public Sub Change_Template_Save(ByVal iPortalID As Long, ByVal sTemplate As String)
        Dim fso As New FileSystemObject
        Dim baseDir As String = component.GetDirValue("SkinsDir", False), portalDir As String = ""

        If Not component.CompareKeys(component.Security("AdminSiteLooks"), True, "") Then
            Exit Sub
        End If

        ' A non-zero portal id targets PortalsDir & id & "\skins\". Zero targets the master
        ' SkinsDir.
        If iPortalID <> 0 Then
            portalDir = component.GetDirValue("PortalsDir", False) & CStr(iPortalID) & "\skins\"
        Else
            portalDir = baseDir
        End If

        ' And evaluates both tests, and both files must exist before anything is changed.
        If FileSystemObject.FileExists(baseDir & "Predefined\" & sTemplate) And FileSystemObject.FileExists(baseDir & "Predefined\" & sTemplate & ".vb") Then
            If FileSystemObject.FolderExists(portalDir) Then

                ' All backups go to the master SkinsDir\backups folder, whichever portal is being
                ' changed.
                If Not FileSystemObject.FolderExists(component.GetDirValue("SkinsDir", False) & "backups") Then
                    FileSystemObject.CreateFolder(component.GetDirValue("SkinsDir", False) & "backups")
                End If
                If FileSystemObject.FileExists(portalDir & "template.master") Then
                    ' The backup name is year-month-day, without zero padding, followed by a value
                    ' from modIdentity.GetIdentity. The original is deleted only after the copy
                    ' call returns.
                    FileSystemObject.CopyFile((portalDir & "template.master"), (component.GetDirValue("SkinsDir", False) & "backups\" & CStr(Year(Today.Date)) & "-" & CStr(Month(Today.Date)) & "-" & CStr(Day(Today.Date)) & "-" & modIdentity.GetIdentity() & ".master"))
                    FileSystemObject.DeleteFile(portalDir & "template.master")
                End If
                If FileSystemObject.FileExists(portalDir & "template.master.vb") Then
                    FileSystemObject.CopyFile((portalDir & "template.master.vb"), (component.GetDirValue("SkinsDir", False) & "backups\" & CStr(Year(Today.Date)) & "-" & CStr(Month(Today.Date)) & "-" & CStr(Day(Today.Date)) & "-" & modIdentity.GetIdentity() & ".master.vb"))
                    FileSystemObject.DeleteFile(portalDir & "template.master.vb")
                End If
                ' Because the old files were just removed, these checks normally pass and copy in
                ' the predefined pair. A file that was not removed is left in place.
                If Not FileSystemObject.FileExists(portalDir & "template.master") Then
                    FileSystemObject.CopyFile(baseDir & "Predefined\" & sTemplate, portalDir & "template.master")
                End If
                If Not FileSystemObject.FileExists(portalDir & "template.master.vb") Then
                    FileSystemObject.CopyFile(baseDir & "Predefined\" & sTemplate & ".vb", portalDir & "template.master.vb")
                End If

                ' Menu files are read from a folder named after the full template file name. For
                ' example, a sTemplate of Blue.master reads Predefined\Blue.master\menu1.html.
                ' Each of the seven is copied only when present.
                If FileSystemObject.FileExists(baseDir & "Predefined\" & sTemplate & "\menu1.html") Then
                    FileSystemObject.CopyFile(baseDir & "Predefined\" & sTemplate & "\menu1.html", portalDir & "menu1.html")
                End If
                If FileSystemObject.FileExists(baseDir & "Predefined\" & sTemplate & "\menu2.html") Then
                    FileSystemObject.CopyFile(baseDir & "Predefined\" & sTemplate & "\menu2.html", portalDir & "menu2.html")
                End If
                If FileSystemObject.FileExists(baseDir & "Predefined\" & sTemplate & "\menu3.html") Then
                    FileSystemObject.CopyFile(baseDir & "Predefined\" & sTemplate & "\menu3.html", portalDir & "menu3.html")
                End If
                If FileSystemObject.FileExists(baseDir & "Predefined\" & sTemplate & "\menu4.html") Then
                    FileSystemObject.CopyFile(baseDir & "Predefined\" & sTemplate & "\menu4.html", portalDir & "menu4.html")
                End If
                If FileSystemObject.FileExists(baseDir & "Predefined\" & sTemplate & "\menu5.html") Then
                    FileSystemObject.CopyFile(baseDir & "Predefined\" & sTemplate & "\menu5.html", portalDir & "menu5.html")
                End If
                If FileSystemObject.FileExists(baseDir & "Predefined\" & sTemplate & "\menu6.html") Then
                    FileSystemObject.CopyFile(baseDir & "Predefined\" & sTemplate & "\menu6.html", portalDir & "menu6.html")
                End If
                If FileSystemObject.FileExists(baseDir & "Predefined\" & sTemplate & "\menu7.html") Then
                    FileSystemObject.CopyFile(baseDir & "Predefined\" & sTemplate & "\menu7.html", portalDir & "menu7.html")
                End If
            End If
        End If

        fso = Nothing
    End Sub

End Class
