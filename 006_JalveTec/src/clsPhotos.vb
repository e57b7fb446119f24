Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Public Class clsPhotos
    ''' <summary>
    ''' Database helper for this class. Every ExecuteSQL call whose DataSet is read passes 1 as the
    ''' first argument, and every call whose result is ignored (INSERT, UPDATE, DELETE) passes 0.
    ''' </summary>
    Private control As New clsDBOpen
    ''' <summary>
    ''' Shared helper that supplies request values, the session user, the portal ID, translated text
    ''' and all HTML builders. Every method here reads its input through it instead of from the
    ''' page.
    ''' </summary>
    Private component As New clsFunctions
    ''' <summary>
    ''' Module number stored on Uploads rows, activity entries, images and tables for this photo
    ''' feature. Queries that match uploads by ModuleID depend on it staying the same.
    ''' </summary>
    Private Const GetModuleID As Long = 28

    ''' <summary>
    ''' Builds the public gallery: one table row per member who has shared albums, with the member's
    ''' picture and links on the left and that member's shared albums in a grid on the right. It
    ''' runs one query for the members, then one more query per member for their albums.
    ''' </summary>
    Public Function USR_Photos_Main() As String
        Dim RowCount, PageCount As Integer
        Dim SQLcmd As String = ""
        Dim tmpSql As String = ""
        Dim RS, tmpRS As DataSet
        Dim thisData, tmpData As DataRow
        Dim strOutput As String
        Dim CSS1 As String
        Dim strHTML As New StringBlock
        PageCount = 0
        RowCount = 0
        ' A non-empty UserID narrows the gallery to that one member. Both queries keep the portal
        ' and SharedAlbum='1' filters, so private albums and other portals never show.
        If component.Request("UserID", True) <> "" Then
            ' The picture column is built by Upload_SQL_Select and read back below as FileName.
            ' This call passes module number 63, not GetModuleID, so the member picture comes from
            ' uploads filed under a different module than the album covers.
            tmpSql = "SELECT DISTINCT P.UserID,M.Username," & component.Upload_SQL_Select("", 63, "1", "FileName", "M.UserID") & " FROM PhotoAlbums AS P,Members AS M WHERE P.UserID=M.UserID AND P.SharedAlbum='1' AND P.PortalID='" & component.intPortalID & "' AND P.UserID='" & component.FixWord(component.Request("UserID", True)) & "' ORDER BY M.Username"
        Else
            tmpSql = "SELECT DISTINCT P.UserID,M.Username," & component.Upload_SQL_Select("", 63, "1", "FileName", "M.UserID") & " FROM PhotoAlbums AS P,Members AS M WHERE P.UserID=M.UserID AND P.SharedAlbum='1' AND P.PortalID='" & component.intPortalID & "' ORDER BY M.Username"
        End If
        RS = New DataSet()
        RS = control.ExecuteSQL(1, tmpSql)
        ' When no member has a shared album, the method returns the message at once and never
        ' opens the outer table.
        If RS.Tables(0).Rows.Count = 0 Then
            strHTML.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no users have created any photo albums.", True) & "</p>")
            RS.Dispose()
            Return strHTML.HTMLsource
        End If
        tmpRS = New DataSet()
        strHTML.Send("<table width=""95%"" border=""0"" align=""center"">")
        For Each thisData In RS.Tables(0).Rows
            ' Gets this member's shared albums with their cover image; the Upload_SQL_Select
            ' fragment is keyed on PA.AlbumID under this module. Disposing at the end of each pass
            ' releases every per-member DataSet, including those that render nothing.
            tmpRS = control.ExecuteSQL(1, "SELECT PA.*," & component.Upload_SQL_Select("PA.AlbumID", GetModuleID, "1", "FileName", "") & " FROM PhotoAlbums AS PA WHERE PA.SharedAlbum='1' AND PA.UserID='" & component.openNull(thisData("UserID"), False) & "' AND PA.PortalID='" & component.intPortalID & "' ORDER BY PA.AlbumName")
            ' Members whose second query comes back empty produce no row and do not advance
            ' PageCount, so the alternating row style stays in step with the rows actually drawn.
            If tmpRS.Tables(0).Rows.Count > 0 Then
                ' PageCount is 1 for the first member drawn; the OffSetRows result for it chooses
                ' between the TableBody2 and TableBody1 styles.
                PageCount = PageCount + 1
                If component.OffSetRows(PageCount) Then
                    strHTML.Send("<tr class=""TableBody2"">")
                Else
                    strHTML.Send("<tr class=""TableBody1"">")
                End If
                strHTML.Send("<td width=""180"" valign=""top"">")
                strHTML.Send(component.LoadImage(component.openNull(thisData("FileName"), False), GetModuleID, 1, False, "", ""))
                strHTML.Send("<br/><b>" & component.openNull(thisData("Username"), False) & "</b><br/>")
                ' Both links carry the member's UserID, so the messenger and user information
                ' pages open for the member shown, not for the viewer.
                strHTML.Send(component.insHref("messenger.aspx?DoAction=Compose&ToUserID=" & component.openNull(thisData("UserID"), False), "Send a Message", "", True, "", "", "", "", "", True, "") & "<br/>")
                strHTML.Send(component.insHref("userinfo.aspx?UserID=" & component.openNull(thisData("UserID"), False), "User Information", "", True, "", "", "", "", "", True, ""))
                strHTML.Send("</td>")
                strHTML.Send("<td valign=""top""><table width=""98%"" align=""center"">")
                ' Resetting RowCount for each member makes every album grid start on a fresh row.
                RowCount = 0
                For Each tmpData In tmpRS.Tables(0).Rows
                    ' The same OffSetRows test opens a row when it is False and closes it when it
                    ' is True. If the result alternates between consecutive counts, albums pair up
                    ' two per row in the 50% cells.
                    If component.OffSetRows(RowCount) = False Then strHTML.Send("<tr>")
                    strHTML.Send("<td width=""50%"" valign=""top"">")
                    strHTML.Send(component.LoadImage(component.openNull(tmpData("FileName"), False), GetModuleID, 1, False, "left", ""))
                    ' The link carries the owner's UserID as well as AlbumID, because the album
                    ' view passes UserID on to its "View my Information" link.
                    strHTML.Send(component.insHref("photos.aspx?DoAction=ViewAlbum&AlbumID=" & component.openNull(tmpData("AlbumID"), False) & "&UserID=" & component.openNull(thisData("UserID"), False), component.openNull(tmpData("AlbumName"), False), "", False, "", "", "", "", "", True, ""))
                    strHTML.Send("<br/>" & component.openNull(tmpData("Description"), False) & "</td>")
                    If component.OffSetRows(RowCount) Then strHTML.Send("</tr>")
                    RowCount += 1
                Next
                strHTML.Send("</table></td>")
                strHTML.Send("</tr>")
            End If
            tmpRS.Dispose()
        Next
        strHTML.Send("</table>")
        RS.Dispose()
        Return strHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Album management page for the logged-in member. A SaveAlbum post inserts or updates the
    ''' album and redirects back here. Otherwise the page shows the add/edit form, repairs the
    ''' default picture, and then shows either the album's picture grid and upload form (with an
    ''' AlbumID) or the member's list of albums (without one).
    ''' </summary>
    Public Function USR_Photos_Album_Modify() As String
        ' An empty session user name sends the visitor to login, with a return address back to
        ' this page.
        If component.Session_User_Name() = "" Then
            component.Redirect("login.aspx?ComeBackTo=" & clsEncoding.UrlEncode("photos.aspx?DoAction=Modify"))
        End If
        Dim RS, RSC As DataSet
        Dim RowCount As Integer
        Dim NewID As String = ""
        Dim SQLcmd As String = ""
        Dim ReturnValue As String = ""
        Dim thisData As DataRow
        Dim CSS1, AlbumName, Description, AlbumPassword, Title, [Shared] As String
        Dim strHTML As New StringBlock
        Title = ""
        [Shared] = ""
        AlbumName = ""
        Description = ""
        AlbumPassword = ""
        RowCount = 0
        CSS1 = ""
        SQLcmd = ""
        RS = New DataSet()
        ' Save branch: the SELECT is scoped to the session user, so an AlbumID that is empty or
        ' belongs to someone else finds no row and becomes a new album with a fresh ID.
        If component.Request("DoAction", True) = "SaveAlbum" Then
            RS = control.ExecuteSQL(1, "SELECT * FROM PhotoAlbums WHERE UserID='" & component.Session_User_ID() & "' AND AlbumID='" & component.FixWord(component.Request("AlbumID", True)) & "' AND PortalID='" & component.intPortalID & "'")
            If RS.Tables(0).Rows.Count = 0 Then
                NewID = GetIdentity()
                ReturnValue = component.LangText("Album successfully added", True) & vbCrLf
                ' The activity entry is written before the INSERT runs, keyed by the new album ID.
                component.Activity_Write("ADDALBUM", ReturnValue, GetModuleID, NewID, "", "")
                ' Val turns the checkbox into 1 or 0. A ticked box posts "1", giving 1; an
                ' unticked box sends nothing, and Val of an empty string is 0.
                control.ExecuteSQL(0, "INSERT INTO PhotoAlbums (AlbumID,UserID,AlbumName,Description,SharedAlbum,PortalID,Password) VALUES('" & component.FixWord(NewID) & "','" & component.Session_User_ID() & "','" & component.FixWord(component.Request("AlbumName", True)) & "','" & component.FixWord(component.Request("Description", True)) & "','" & Val(component.Request("SharedAlbum", True)) & "','" & component.intPortalID & "','" & component.FixWord(component.Request("Password", True)) & "')")
            Else
                NewID = component.Request("AlbumID", True)
                ReturnValue = component.LangText("Album successfully edited", True) & vbCrLf
                component.Activity_Write("EDITALBUM", ReturnValue, GetModuleID, component.Request("AlbumID", True), "", "")
                ' The UPDATE matches only on AlbumID and PortalID; ownership was settled by the
                ' user-scoped SELECT above, which must find the row before this branch runs.
                control.ExecuteSQL(0, "UPDATE PhotoAlbums SET AlbumName='" & component.FixWord(component.Request("AlbumName", True)) & "',Description='" & component.FixWord(component.Request("Description", True)) & "',Password='" & component.FixWord(component.Request("Password", True)) & "',SharedAlbum='" & Val(component.Request("SharedAlbum", True)) & "' WHERE AlbumID='" & component.FixWord(component.Request("AlbumID", True)) & "' AND PortalID='" & component.intPortalID & "'")
            End If
            RS.Dispose()
            ' Redirecting after the write means a browser refresh reloads the form instead of
            ' posting the save again. Posted=Y selects the success message below.
            component.Redirect("photos.aspx?DoAction=Modify&AlbumID=" & clsEncoding.UrlEncode(NewID) & "&Posted=Y")
        End If
        ' Loads the album again for the form. No row means add mode, which requires
        ' Points_Check_Redirect for PostCreateAlbum and ticks "share" by default.
        RS = control.ExecuteSQL(1, "SELECT * FROM PhotoAlbums WHERE UserID='" & component.Session_User_ID() & "' AND AlbumID='" & component.FixWord(component.Request("AlbumID", True)) & "' AND PortalID='" & component.intPortalID & "'")
        If RS.Tables(0).Rows.Count = 0 Then
            component.Points_Check_Redirect(GetModuleID, "PostCreateAlbum")
            Title = "Add Album"
            [Shared] = " checked=""checked"""
        Else
            Title = "Edit Album"
            If component.openBoolean(RS.Tables(0).Rows(0)("SharedAlbum")) Then [Shared] = " checked=""checked"""
            AlbumName = component.openNull(RS.Tables(0).Rows(0)("AlbumName"), False)
            Description = component.openNull(RS.Tables(0).Rows(0)("Description"), False)
            AlbumPassword = component.openNull(RS.Tables(0).Rows(0)("Password"), False)
        End If
        RS.Dispose()
        ' Default-picture repair. If none of this member's uploads for the album has pType '1',
        ' the first one found is promoted. This runs on every visit, so the album gets a default
        ' again after its default picture is deleted.
        RS = control.ExecuteSQL(1, "SELECT UploadID FROM Uploads WHERE pType='1' AND ModuleID='" & GetModuleID & "' AND UniqueID='" & component.FixWord(component.Request("AlbumID", True)) & "' AND UserID='" & component.Session_User_ID() & "'")
        If RS.Tables(0).Rows.Count = 0 Then
            RSC = control.ExecuteSQL(1, "SELECT UploadID FROM Uploads WHERE ModuleID='" & GetModuleID & "' AND UniqueID='" & component.FixWord(component.Request("AlbumID", True)) & "' AND UserID='" & component.Session_User_ID() & "'")
            If RSC.Tables(0).Rows.Count > 0 Then
                ' The lookup has no ORDER BY, so the promoted upload is whichever row the query
                ' returns first. UniqueID and UserID scope the UPDATE to this member's album.
                control.ExecuteSQL(0, "UPDATE Uploads SET pType='1' WHERE UploadID='" & component.openNull(RSC.Tables(0).Rows(0)("UploadID"), False) & "' AND UniqueID='" & component.FixWord(component.Request("AlbumID", True)) & "' AND UserID='" & component.Session_User_ID() & "'")
            End If
            RSC.Dispose()
        End If
        RS.Dispose()
        ' Posted=Y comes from the save redirect above; Posted=P comes from the UploadImage
        ' redirect in USR_Photos_Album_Save.
        If component.Request("Posted", True) = "Y" Then
            strHTML.Send("<p class=""successMsg"">" & component.LangText("You have successfully added a new photo album on our website.", True) & "</p>")
        End If
        If component.Request("Posted", True) = "P" Then
            strHTML.Send("<p class=""successMsg"">" & component.LangText("You have successfully uploaded a image to your photo album.", True) & "</p>")
        End If
        ' The START and END Verify_Form calls together produce the client-side Verify script that
        ' checks AlbumName and Description. The Save button's javascript:Verify() depends on both
        ' calls being sent before the form.
        strHTML.Send(component.Verify_Form("frmAlbum", "AlbumName", "Album Name", "String", "START", "", "", "Verify", False, "1", False, True))
        strHTML.Send(component.Verify_Form("frmAlbum", "Description", "Description", "String", "END", "", "", "Verify", False, "1", False, True))
        strHTML.Send(component.startFieldset("photos.aspx?DoAction=SaveAlbum", Title, "Album", True, False, "", True, ""))
        strHTML.Send(component.insHidden("AlbumID", component.Request("AlbumID", True), ""))
        strHTML.Send(component.makeLabel("Album Name", True, True, False, False, "", "", ""))
        strHTML.Send(component.insTextbox("AlbumName", "250", "50", AlbumName, "Textbox", "", "", "", "", "") & "<br/>")
        strHTML.Send(component.makeLabel("Description", True, True, False, False, "", "", ""))
        strHTML.Send(component.insTextarea("Description", "250", "70", Description, "") & "<br/>")
        ' The password box appears only when the PhotosPassword security key passes CompareKeys.
        ' Without it, a save posts no Password value.
        If component.CompareKeys(component.Security("PhotosPassword"), True, "") Then
            strHTML.Send(component.makeLabel("Album Password", False, True, False, False, "", "", ""))
            strHTML.Send(component.insTextbox("Password", "250", "20", AlbumPassword, "Textbox", "", "", "", "", "") & "<br/>")
        End If
        strHTML.Send(component.makeLabel("Share Album?", False, True, False, False, "", "", ""))
        ' The checkbox value "1" is what the Val call in the save branch turns into SharedAlbum 1.
        strHTML.Send(component.insCheckbox("SharedAlbum", "1", [Shared], "", "") & "<br/>")
        strHTML.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
        strHTML.Send(component.endFieldset())
        ' The picture grid and upload form appear only for an AlbumID that the re-query shows
        ' belongs to the session user.
        If component.Request("AlbumID", True) <> "" Then
            RS = control.ExecuteSQL(1, "SELECT * FROM PhotoAlbums WHERE UserID='" & component.Session_User_ID() & "' AND AlbumID='" & component.FixWord(component.Request("AlbumID", True)) & "' AND PortalID='" & component.intPortalID & "'")
            If RS.Tables(0).Rows.Count > 0 Then
                RSC = New DataSet()
                ' Pictures are matched by album ID and module, and only approved uploads are
                ' listed. Ownership comes from the album check above, not from the upload rows.
                RSC = control.ExecuteSQL(1, "SELECT UploadID,FileName,pType FROM Uploads WHERE UniqueID='" & component.openNull(RS.Tables(0).Rows(0)("AlbumID"), True) & "' AND ModuleID='" & GetModuleID & "' AND Approved='1'")
                If RSC.Tables(0).Rows.Count = 0 Then
                    strHTML.Send("<p class=""errorMsg"">" & component.LangText("There currently aren't any photo's in this album.", True) & "</p>")
                Else
                    strHTML.Send("<table width=""270"" border=""0"" align=""center"">")
                    ' Lays out three pictures per table row. RowCount, not x, indexes the rows and
                    ' advances once per cell, so one pass can use up to three pictures, and the
                    ' loop exits once RowCount reaches the count. For example, with 4 pictures the
                    ' first pass draws 0, 1 and 2 and closes the row. The second pass draws
                    ' picture 3 and then two blank cells before closing, and leaves the loop.
                    For x As Integer = 0 To RSC.Tables(0).Rows.Count - 1
                        strHTML.Send("<tr><td WIDTH-""33%"" align=""center"" valign=""Bottom"">" & component.LoadImage(component.openNull(RSC.Tables(0).Rows(RowCount)("FileName"), False), GetModuleID, 1, False, "", ""))
                        strHTML.Send("<br/>")
                        ' pType 1 marks the album's default picture, which shows as plain text.
                        ' Every other picture gets a link that asks USR_Photos_Album_Save to make
                        ' it the default.
                        If Val(component.openNull(RSC.Tables(0).Rows(RowCount)("pType"), False)) = 1 Then
                            strHTML.Send(component.LangText("Default", True))
                        Else
                            strHTML.Send(component.insHref("photos.aspx?DoAction=DefaultPicture&UploadID=" & component.openNull(RSC.Tables(0).Rows(RowCount)("UploadID"), False) & "&AlbumID=" & clsEncoding.UrlEncode(component.Request("AlbumID", True)), "Default", "", True, "", "", "", "", "", True, ""))
                        End If
                        strHTML.Send("<br/>" & component.insHref("photos.aspx?DoAction=DeletePicture&UploadID=" & component.openNull(RSC.Tables(0).Rows(RowCount)("UploadID"), False) & "&AlbumID=" & clsEncoding.UrlEncode(component.Request("AlbumID", True)), "Delete", "", True, "", "", "", "", "", True, "") & "</td>")
                        RowCount += 1
                        ' If the last picture was just drawn, the second cell is left blank. The
                        ' check that follows is then also true, so it adds a third blank cell and
                        ' closes the row.
                        If RSC.Tables(0).Rows.Count = RowCount Then
                            strHTML.Send("<td>&nbsp;</td>")
                        Else
                            strHTML.Send("<td WIDTH-""33%"" align=""center"" valign=""Bottom"">" & component.LoadImage(component.openNull(RSC.Tables(0).Rows(RowCount)("FileName"), False), GetModuleID, 1, False, "", ""))
                            strHTML.Send("<br/>")
                            If Val(component.openNull(RSC.Tables(0).Rows(RowCount)("pType"), False)) = 1 Then
                                strHTML.Send(component.LangText("Default", True))
                            Else
                                strHTML.Send(component.insHref("photos.aspx?DoAction=DefaultPicture&UploadID=" & component.openNull(RSC.Tables(0).Rows(RowCount)("UploadID"), False) & "&AlbumID=" & clsEncoding.UrlEncode(component.Request("AlbumID", True)), "Default", "", True, "", "", "", "", "", True, ""))
                            End If
                            strHTML.Send("<br/>" & component.insHref("photos.aspx?DoAction=DeletePicture&UploadID=" & component.openNull(RSC.Tables(0).Rows(RowCount)("UploadID"), False) & "&AlbumID=" & clsEncoding.UrlEncode(component.Request("AlbumID", True)), "Delete", "", True, "", "", "", "", "", True, "") & "</td>")
                            RowCount += 1
                        End If
                        ' Third cell of the row. Whether it holds a picture or a blank, this step
                        ' always ends with the closing </tr>.
                        If RSC.Tables(0).Rows.Count = RowCount Then
                            strHTML.Send("<td>&nbsp;</td></tr>")
                        Else
                            strHTML.Send("<td WIDTH-""33%"" align=""center"" valign=""Bottom"">" & component.LoadImage(component.openNull(RSC.Tables(0).Rows(RowCount)("FileName"), False), GetModuleID, 1, False, "", ""))
                            strHTML.Send("<br/>")
                            If Val(component.openNull(RSC.Tables(0).Rows(RowCount)("pType"), False)) = 1 Then
                                strHTML.Send(component.LangText("Default", True))
                            Else
                                strHTML.Send(component.insHref("photos.aspx?DoAction=DefaultPicture&UploadID=" & component.openNull(RSC.Tables(0).Rows(RowCount)("UploadID"), False) & "&AlbumID=" & clsEncoding.UrlEncode(component.Request("AlbumID", True)), "Default", "", True, "", "", "", "", "", True, ""))
                            End If
                            strHTML.Send("<br/>" & component.insHref("photos.aspx?DoAction=DeletePicture&UploadID=" & component.openNull(RSC.Tables(0).Rows(RowCount)("UploadID"), False) & "&AlbumID=" & clsEncoding.UrlEncode(component.Request("AlbumID", True)), "Delete", "", True, "", "", "", "", "", True, "") & "</td></tr>")
                            RowCount += 1
                        End If
                        ' Leaves the loop as soon as every picture has been placed, because a
                        ' single pass can use up to three rows.
                        If RSC.Tables(0).Rows.Count = RowCount Then
                            Exit For
                        End If
                    Next
                    strHTML.Send("</table>")
                End If
                RSC.Dispose()
                ' The upload form is offered only when the PostCreateAlbum points check returns
                ' False.
                If component.Points_Check_Return(GetModuleID, "PostCreateAlbum") = False Then
                    strHTML.Send(component.Verify_Form("frmUploadFile", "FileName", "Image", "Image", "START", "", "", "VerifyUpload", False, "1", False, True))
                    strHTML.Send(component.Verify_Form("frmUploadFile", "", "", "", "END", "", "", "Verify_Upload", False, "1", False, True))
                    strHTML.Send("<div id=""idUPhoto"">")
                    strHTML.Send(component.startForm("upload.aspx?DoAction=UploadImage", "frmUploadFile", "post", True, "", ""))
                    ' These hidden fields tell upload.aspx where to store the file and which page,
                    ' module and album it belongs to. USR_Photos_Album_Save's UploadImage case
                    ' reads the AlbumID to file the picture under the album.
                    strHTML.Send(component.insHidden("UploadDirectory", "ImageDir", ""))
                    strHTML.Send(component.insHidden("PageName", "photos.aspx", ""))
                    strHTML.Send(component.insHidden("ModuleID", GetModuleID, ""))
                    strHTML.Send(component.insHidden("AlbumID", component.Request("AlbumID", True), ""))
                    strHTML.Send("<p align=""center""><b>" & component.LangText("Upload a Photo", True) & "</b> ")
                    strHTML.Send("<input type=""File"" name=""FileName"" size=""23"" maxlength=""60""> ")
                    strHTML.Send(component.InsButton("Upload", "javascript:VerifyUpload()", "", "", "", "", ""))
                    strHTML.Send("</p>")
                    strHTML.Send(component.endForm())
                    strHTML.Send("</div>")
                End If
            End If
            RS.Dispose()
        End If
        ' With no AlbumID, the page lists all of the member's albums, with Edit links back to this
        ' page and Del links whose DoAction=DeleteAlbum is handled in USR_Photos_Album_Save.
        If component.Request("AlbumID", True) = "" Then
            RS = control.ExecuteSQL(1, "SELECT * FROM PhotoAlbums WHERE UserID='" & component.Session_User_ID() & "' AND PortalID='" & component.intPortalID & "' ORDER BY AlbumName")
            If RS.Tables(0).Rows.Count = 0 Then
                strHTML.Send("<p class=""errorMsg"">" & component.LangText("You currently do not have any albums to list.", True) & "</p>")
            Else
                strHTML.Send("<table width=""95%"" align=""center"" class=""Table"">")
                strHTML.Send("<tr class=""TableHeader"">")
                strHTML.Send("<td valign=""top""><b>" & component.LangText("Album Name", True) & "</b></td>")
                strHTML.Send("<td valign=""top""><b>" & component.LangText("Description", True) & "</b></td>")
                strHTML.Send("<td valign=""top""><b>" & component.LangText("Shared", True) & "</b></td>")
                strHTML.Send("<td valign=""top"" width=""30"" align=""center""><b>" & component.LangText("Edit", True) & "</b></td>")
                strHTML.Send("<td valign=""top"" width=""30"" align=""center""><b>" & component.LangText("Del", True) & "</b></td>")
                strHTML.Send("</tr>")
                For Each thisData In RS.Tables(0).Rows
                    strHTML.Send("<tr class=""TableBody1"">")
                    strHTML.Send("<td valign=""top"">" & component.openNull(thisData("AlbumName"), False) & "</td>")
                    strHTML.Send("<td valign=""top"">" & component.openNull(thisData("Description"), False) & "</td>")
                    If component.openBoolean(thisData("SharedAlbum")) Then
                        strHTML.Send("<td valign=""top"">" & component.LangText("Yes", True) & "</td>")
                    Else
                        strHTML.Send("<td valign=""top"">" & component.LangText("No", True) & "</td>")
                    End If
                    strHTML.Send("<td valign=""top"" width=""30"" align=""center"">" & component.InsButton("Edit", "photos.aspx?DoAction=Modify&AlbumID=" & component.openNull(thisData("AlbumID"), False), "", "", "", "", "") & "</td>")
                    strHTML.Send("<td valign=""top"" width=""30"" align=""center"">" & component.InsButton("Del", "photos.aspx?DoAction=DeleteAlbum&AlbumID=" & component.openNull(thisData("AlbumID"), False) & "&Action=ConfirmDelAlbum", "", "", "", "", "") & "</td>")
                    strHTML.Send("</tr>")
                Next
                strHTML.Send("</table>")
            End If
            RS.Dispose()
        End If
        Return strHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Shows one album's pictures. It asks for the album's password first when one is set and has
    ''' not yet been entered correctly on this request.
    ''' </summary>
    Public Function USR_Photos_Album_View() As String
        Dim CSS1, HTML1, FoundPass As String
        Dim strHTML As New StringBlock
        Dim RS As DataSet
        Dim iFound As Boolean = False
        RS = New DataSet()
        ' A row comes back only if the album is shared, has a non-empty password, or belongs to
        ' the viewer. An unshared album without a password is hidden from everyone but its owner,
        ' who gets Error_Show(102) in its place.
        RS = control.ExecuteSQL(1, "SELECT Password FROM PhotoAlbums WHERE AlbumID='" & component.FixWord(component.Request("AlbumID", True)) & "' AND PortalID='" & component.intPortalID & "' AND (SharedAlbum='1' OR Password<>'' OR UserID='" & component.Session_User_ID() & "')")
        If RS.Tables(0).Rows.Count = 0 Then
            strHTML.Send(component.Error_Show(102))
        Else
            ' The entered password is compared with the stored value as plain strings. A match
            ' sets iFound for this request only, so the next visit asks again.
            If component.Request("EnterPass", True) = "Yes" Then
                If component.openNull(RS.Tables(0).Rows(0)("Password"), False) = component.Request("Password", True) Then
                    iFound = True
                Else
                    strHTML.Send("<p class=""errorMsg"">" & component.LangText("You have entered an invalid password", True) & "</p>")
                End If
            End If
            ' Any album with a password, including the viewer's own, shows the password form until
            ' iFound is set. For example, with password "abc", the first visit shows the form, a
            ' post with "abc" shows the pictures, and a wrong value shows the error and the form
            ' again.
            If component.openNull(RS.Tables(0).Rows(0)("Password"), False) <> "" And iFound = False Then
                strHTML.Send(component.startForm("photos.aspx", "frmPhotoPass", "post", False, "", ""))
                strHTML.Send(component.insHidden("DoAction", "ViewAlbum", ""))
                strHTML.Send(component.insHidden("EnterPass", "Yes", ""))
                strHTML.Send(component.insHidden("AlbumID", component.Request("AlbumID", True), ""))
                ' UserID travels through the password post so the "View my Information" link below
                ' still points at the album owner.
                strHTML.Send(component.insHidden("UserID", component.Request("UserID", True), ""))
                strHTML.Send("<p align=""center""><b>" & component.LangText("Enter Password to Access this Photo Album:", True) & "</b> " & component.insPassword("Password", "150", "20", "", "Textbox", "") & " " & component.InsButton("GO", "javascript:frmPhotoPass.submit()", "", "", "", "", "") & "</p>")
                strHTML.Send(component.endForm())
            Else
                strHTML.Send(component.Upload_Image_Display(component.Request("AlbumID", True), GetModuleID, "", False, False))
            End If
            ' Requests marked From=AJAX get only the album content, without the navigation links.
            If component.Request("From", True) <> "AJAX" Then
                strHTML.Send("<p align=""center"">[ " & component.insHref("userinfo.aspx?UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)), "View my Information", "", True, "", "", "", "", "", True, "") & " | " & component.insHref("javascript:history.back(1)", "Go Back", "", True, "", "", "", "", "", True, "") & " ]</p>")
            End If
        End If
        RS.Dispose()
        Return strHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Admin listing of every album in the portal, paged and grouped under a header row per member.
    ''' Each header and album carries a checkbox for the "Delete albums" filter action, and each
    ''' album links to ModifyAlbum.
    ''' </summary>
    Public Function ADM_Photos_Manage() As String
        Dim RS As DataSet
        Dim thisData As DataRow
        Dim strOutput, sGroupName, sAlbumName, DisplayURL As String
        Dim CSSadmin, ImageAdditions, CSS1, ColumnCss, iLink As String
        Dim i, intStart, RowCount, intPageNo, intEnd, TotalRows, intPage As Integer
        Dim strHTML As New StringBlock
        intStart = 0
        intPageNo = 0
        RowCount = 0
        TotalRows = 0
        intPage = 0
        sGroupName = ""
        sAlbumName = ""
        CSS1 = ""
        DisplayURL = ""
        ImageAdditions = ""
        Dim ARRparams As New ArrayList()
        Dim ARRvalues As New ArrayList()
        RS = New DataSet()
        RS = control.ExecuteSQL(1, "SELECT P.*,M.Username FROM PhotoAlbums AS P,Members AS M WHERE P.UserID=M.UserID AND P.PortalID='" & component.intPortalID & "' ORDER BY M.Username")
        If RS.Tables(0).Rows.Count = 0 Then
            strHTML.Send("<p class=""errorMsg"">" & component.LangText("No one has created any photo albums.", True) & "</p>")
        Else
            strHTML.Send(component.startForm("/cwadmin/admphotos.aspx?PortalID=" & component.intPortalID, "frmPhotos", "post", False, "", ""))
            strHTML.Send(component.insHidden("Page", component.Request("Page", True), ""))
            ARRparams.Add("Delete albums")
            ARRvalues.Add("DeleteAlbums")
            strHTML.Send(component.drawFilterTable(ARRparams, ARRvalues, "frmPhotos", False, "DoAction"))
            strHTML.Send(component.startTable(GetModuleID))
            strHTML.Send(component.drawTitleBar("Manage Photo Albums", "3", "", True, "", True))
            intPage = Val(component.Request("Page", True))
            ' intPageNo holds the records per page minus one, that is, the last offset within a
            ' page.
            intPageNo = (CInt(Val(component.Setup(992, "RecPerAPage"))) - 1)
            TotalRows = RS.Tables(0).Rows.Count
            If intPage <= 1 Then
                intStart = 0
                intPage = 1
            Else
                ' This works out to (intPage - 1) * RecPerAPage. With RecPerAPage 20, intPageNo is
                ' 19, and page 3 starts at 3*19 - 19 + 3 - 1 = 40.
                intStart = intPage * intPageNo - intPageNo + intPage - 1
            End If
            intEnd = intStart + intPageNo
            ' Clamps the last index for a short final page. For example, with 45 rows, page 3 runs
            ' from 40 to 59 and is cut to 44. With exactly 59 rows the end stays 59, and the Exit
            ' For below stops at index 59.
            If TotalRows < intEnd Then
                intEnd = TotalRows - 1
            End If
            RowCount = 1
            For i = intStart To intEnd
                If RS.Tables(0).Rows.Count = i Then
                    Exit For
                Else
                    ' Rows are sorted by Username, so a header row is emitted each time the member
                    ' changes. sGroupName starts empty, so every page opens with a header even
                    ' when it continues a member from the previous page.
                    If sGroupName <> component.openNull(RS.Tables(0).Rows(i)("Username"), False) Then
                        strHTML.Send(component.startRow(0, "", ""))
                        strHTML.Send(component.drawColumn(1, 0, component.insCheckbox("UserID", component.openNull(component.openNull(RS.Tables(0).Rows(i)("UserID"), False), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                        strHTML.Send(component.drawColumn(2, 0, component.insImage(component.GetDirValue("ImageDir", True) & "admin/dir_dir.gif", "Folder", "", "", True, "", "") & " " & component.openNull(RS.Tables(0).Rows(i)("Username"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                        strHTML.Send(component.drawColumn(3, 0, component.LangText("Description", True), False, "", 0, "", "", "", "", True, "", "", ""))
                        strHTML.Send(component.endRow())
                    End If
                    sGroupName = component.openNull(RS.Tables(0).Rows(i)("Username"), False)
                    ' An album row is drawn only when AlbumName differs from the previous row's,
                    ' so consecutive rows with the same album name produce one line. RowCount is
                    ' passed to drawColumn for each drawn album.
                    If sAlbumName <> component.openNull(RS.Tables(0).Rows(i)("AlbumName"), False) Then
                        RowCount = RowCount + 1
                        ' The current Page value is carried into the edit link so
                        ' ADM_Photos_Modify can return the admin to the same page of the listing.
                        DisplayURL = "/cwadmin/admphotos.aspx?DoAction=ModifyAlbum&AlbumID=" & component.openNull(RS.Tables(0).Rows(i)("AlbumID"), False) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & component.intPortalID
                        strHTML.Send(component.startRow(0, "", ""))
                        strHTML.Send(component.drawColumn(1, RowCount, component.insCheckbox("AlbumID", component.openNull(RS.Tables(0).Rows(i)("AlbumID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                        strHTML.Send(component.drawColumn(2, RowCount, component.insImage(component.GetDirValue("ImageDir", True) & "admin/folder.gif", "Folder", "", "", True, "", " style=""padding-left:15px;""") & " " & component.openNull(RS.Tables(0).Rows(i)("AlbumName"), False), False, "", 0, DisplayURL, "", "", "", True, "", "", ""))
                        strHTML.Send(component.drawColumn(3, RowCount, component.openNull(RS.Tables(0).Rows(i)("Description"), False), False, "", 0, DisplayURL, "", "", "", True, "", "", ""))
                        strHTML.Send(component.endRow())
                    End If
                    sAlbumName = component.openNull(RS.Tables(0).Rows(i)("AlbumName"), False)
                End If
            Next
            strHTML.Send(component.endTable())
            strHTML.Send(component.endForm())
            ' PageList receives intPageNo (records per page minus one) along with the total and
            ' the current page.
            strHTML.Send(component.PageList(TotalRows, intPageNo, intPage, "/cwadmin/admphotos.aspx?PortalID=" & component.intPortalID & "&", ""))
        End If
        RS.Dispose()
        Return strHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Saves the admin edit form from ADM_Photos_Modify. The "Shared" checkbox posts the text
    ''' "True" when ticked, which becomes SharedAlbum 1; anything else becomes 0.
    ''' </summary>
    Public Sub ADM_Photos_Save()
        Dim gShared As Long = 0
        If component.Request("Shared", True) = "True" Then gShared = 1 Else gShared = 0
        ' Extra fields are passed to UpdateRecord as a name and a value joined by "|$$|".
        ' AlbumName and Description are listed by name.
        component.UpdateRecord("AlbumName,Description", "PhotoAlbums", "AlbumID", component.Request("AlbumID", True), "SharedAlbum|$$|" & gShared, "AlbumID|$$|" & GetIdentity())
    End Sub

    ''' <summary>
    ''' Admin edit form for one album, looked up by AlbumID alone with no portal or owner filter. It
    ''' posts to SaveAlbum with AlbumID and Page as hidden fields.
    ''' </summary>
    Public Function ADM_Photos_Modify() As String
        Dim RS As DataSet
        Dim strHTML As New StringBlock
        Dim CSS1 As String = ""
        strHTML.Send(component.Verify_Form("frmAlbum", "AlbumName", "Album Name", "String", "START", "", "", "Verify", False, "1", False, True))
        strHTML.Send(component.Verify_Form("frmAlbum", "Description", "Description", "String", "END", "", "", "Verify", False, "1", False, True))
        RS = New DataSet()
        RS = control.ExecuteSQL(1, "SELECT * FROM PhotoAlbums WHERE AlbumID='" & component.FixWord(component.Request("AlbumID", True)) & "'")
        ' An unknown AlbumID yields an empty string, not an error.
        If RS.Tables(0).Rows.Count > 0 Then
            strHTML.Send(component.startForm("/cwadmin/admphotos.aspx?DoAction=SaveAlbum&PortalID=" & component.intPortalID, "frmAlbum", "post", False, "", ""))
            strHTML.Send(component.insHidden("AlbumID", component.Request("AlbumID", True), ""))
            strHTML.Send(component.insHidden("Page", component.Request("Page", True), ""))
            strHTML.Send("<table align=""center"" class=""Table"">")
            strHTML.Send("<tr class=""TableTitle"">")
            strHTML.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Edit Photo Album", True) & "</b></td>")
            strHTML.Send("</tr><tr class=""TableBody1"">")
            strHTML.Send("<td width=""100""><b>" & component.LangText("Album Name", True) & "</b></td>")
            strHTML.Send("<td>" & component.insTextbox("AlbumName", "200", "50", component.openNull(RS.Tables(0).Rows(0)("AlbumName"), False), "Textbox", "", "", "", "", "") & "</td>")
            strHTML.Send("</tr><tr class=""TableBody1"">")
            strHTML.Send("<td width=""100"" valign=""top""><b>" & component.LangText("Description", True) & "</b></td>")
            strHTML.Send("<td>" & component.insTextarea("Description", "200", "70", component.openNull(RS.Tables(0).Rows(0)("Description"), False), "") & "</td>")
            strHTML.Send("</tr><tr class=""TableBody1"">")
            Dim [Shared] As String = ""
            If component.openBoolean(RS.Tables(0).Rows(0)("SharedAlbum")) Then [Shared] = " checked=""checked"""
            ' The checkbox value "True" must match the comparison in ADM_Photos_Save, or saving
            ' would always clear SharedAlbum.
            strHTML.Send("<td colspan=""2""><b>" & component.LangText("Share this album?", True) & "</b> " & component.insCheckbox("Shared", "True", [Shared], "", "") & "</td>")
            strHTML.Send("</tr><tr class=""TableBody1"">")
            strHTML.Send("<td align=""center"" colspan=""2"">")
            strHTML.Send(component.InsButton("Cancel", "javascript:history.back(1)", "", "", "", "", "") & " ")
            strHTML.Send(component.InsButton("Save", "javascript:Verify()", "", "", "", "", "") & "</td>")
            strHTML.Send("</tr>")
            strHTML.Send("</table>")
            strHTML.Send(component.endForm())
        End If
        RS.Dispose()
        Return strHTML.HTMLsource
    End Function
    ''' <summary>
    ''' What the album page's links and its upload form ask for (upload.aspx hands the saved picture on
    ''' as FileName): UploadImage adds the picture to the album, DefaultPicture and DeletePicture act on
    ''' one of the member's pictures, DeleteAlbum removes the album with its pictures; then the album page.
    ''' </summary>
    Public Sub USR_Photos_Album_Save()
        Dim strAlbumID As String = component.Request("AlbumID", True)
        Dim strUserID As String = component.Session_User_ID()

        ' Without a session user, the member is sent to login and nothing is changed. Every
        ' statement below uses strUserID to limit changes to the member's own rows.
        If strUserID = "" Then
            component.Redirect("login.aspx?ComeBackTo=" & clsEncoding.UrlEncode("photos.aspx?DoAction=Modify"))
            Exit Sub
        End If
        Select Case component.Request("DoAction", True)
            Case "UploadImage"
                ' Upload_Save_Record is given the album ID as the upload's key. That key is the
                ' UniqueID that the Modify page's picture grid and default-picture queries match
                ' on.
                component.Upload_Save_Record(GetModuleID, strAlbumID, "ImageDir", "0")
                ' Posted=P makes the Modify page show the upload success message. Exit Sub stops
                ' the method from reaching the plain redirect at the end.
                component.Redirect("photos.aspx?DoAction=Modify&AlbumID=" & clsEncoding.UrlEncode(strAlbumID) & "&Posted=P")
                Exit Sub
            Case "DefaultPicture"
                ' A single statement sets the chosen upload to '1' and every other upload of this
                ' member's album to '0'. For example, with uploads 7, 8 and 9 and UploadID=8, only
                ' 8 ends up as '1'. If the ID matches none of them, all become '0', and the repair
                ' step in USR_Photos_Album_Modify promotes one on the next visit.
                control.ExecuteSQL(0, "UPDATE Uploads SET pType=CASE WHEN UploadID=@p0 THEN '1' ELSE '0' END WHERE ModuleID=@p1 AND UniqueID=@p2 AND UserID=@p3", component.Request("UploadID", True), GetModuleID, strAlbumID, strUserID)
            Case "DeletePicture"
                ' The field names and values are passed as matching comma-separated lists:
                ' UploadID with the requested ID, and UserID with the session user.
                component.Upload_Delete_File("UploadID,UserID", component.Request("UploadID", True) & "," & strUserID, GetModuleID)
            Case "DeleteAlbum"
                ' The album's uploads are deleted first, then the album row, both limited to this
                ' member. Clearing strAlbumID makes the final redirect open the member's album
                ' list instead of the deleted album.
                component.Upload_Delete_File("UniqueID,UserID", strAlbumID & "," & strUserID, GetModuleID)
                control.ExecuteSQL(0, "DELETE FROM PhotoAlbums WHERE AlbumID=@p0 AND UserID=@p1", strAlbumID, strUserID)
                strAlbumID = ""
        End Select
        ' DefaultPicture, DeletePicture and DeleteAlbum all end here, back on the Modify page. Any
        ' other DoAction value changes nothing and lands on the same page.
        component.Redirect("photos.aspx?DoAction=Modify&AlbumID=" & clsEncoding.UrlEncode(strAlbumID))
    End Sub

End Class
