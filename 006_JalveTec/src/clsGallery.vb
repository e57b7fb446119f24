''' <summary>
''' Builds the HTML and does the database work for a photo gallery module, with a public side and an
''' admin side. Visitors see a category layout, a paged three-column grid of approved photos with
''' optional star ratings, and an upload form. A rating handler adds a 1 to 5 score to a photo's
''' totals. USR_Gallery_Save stores an upload with Approved '0' and runs the approval check; the
''' Posted=Y flag it redirects with makes USR_Gallery_Category show a success notice. Admins list
''' photos with filters and bulk actions, approve or unapprove by ID list, and add or edit single
''' photos through ADM_Gallery_Modify, all through the shared control and component fields and the
''' module number GetModuleID.
''' </summary>
Public Class clsGallery

    ''' <summary>
    ''' Runs every SQL statement in the class; its ExecuteSQL result is read as a DataSet wherever
    ''' rows are needed.
    ''' </summary>
    Private control As New clsDBOpen
    ''' <summary>
    ''' Supplies request values, setup lookups, translated text, HTML builders, date formatting and
    ''' redirects to every method here.
    ''' </summary>
    Private component As New clsFunctions
    ''' <summary>
    ''' Module number passed to the setup, category, upload, points, rating and activity helpers so
    ''' each works on this gallery's data.
    ''' </summary>
    Const GetModuleID As Long = 52

#Region " USER "

    ''' <summary>
    ''' Returns only the category layout for this module, with gallery.aspx as the page name and no
    ''' photo listing.
    ''' </summary>
    Public Function USR_Gallery_Main() As String
        Dim strTB As StringBlock = New StringBlock
        strTB.Send(component.Category_Layout_Load(GetModuleID, "gallery.aspx"))

        USR_Gallery_Main = strTB.HTMLsource
    End Function

    Public Function USR_Gallery_Post() As String
        Dim strTB As StringBlock = New StringBlock
        Dim strName As String

        ' Runs before any of the form is built, so whatever it does to the response happens ahead
        ' of the upload form.
        component.Points_Check_Redirect(GetModuleID, "PostUploadPhoto")

        ' The START and END markers on the first and last calls group the three checked fields
        ' into one script named Verify, which the Save button calls through javascript:Verify().
        strTB.Send(component.Verify_Form("frmGallery", "CatID", "Category", "String", "START", "", "", "Verify", False, "1", False, True))
        strTB.Send(component.Verify_Form("frmGallery", "Caption", "Caption", "String", "", "", "", "Verify", False, "1", False, True))
        strTB.Send(component.Verify_Form("frmGallery", "FileName", "Image File", "Image", "END", "", "", "Verify", False, "1", False, True))

        ' Posts to upload.aspx with DoAction=SavePost. The hidden UploadDirectory, PageName and
        ' ModuleID fields carry the upload settings, and CatID keeps the category the visitor came
        ' from.
        strTB.Send(component.startFieldset("upload.aspx?DoAction=SavePost", "Upload a Photo", "Gallery", True, True, "", True, ""))
        strTB.Send(component.insHidden("CatID", component.Request("CatID", True), ""))
        strTB.Send(component.insHidden("UploadDirectory", "ImageDir", ""))
        strTB.Send(component.insHidden("PageName", "gallery.aspx", ""))
        strTB.Send(component.insHidden("ModuleID", GetModuleID, ""))
        ' Preselects the request's CatID and binds the dropdown to the frmGallery form and the
        ' CatID field checked above.
        strTB.Send(component.Category_Select_Dropdown(GetModuleID, component.Request("CatID", True), "frmGallery", "CatID", 0, "", "", False, True))
        strTB.Send(component.makeLabel("Caption", True, True, False, False, "", "", ""))
        strTB.Send(component.insTextbox("Caption", "250", "60", "", "Textbox", "", "", "", "", "") & "<br/>")
        strTB.Send(component.makeLabel("Image File", True, True, False, False, "", "", ""))
        strTB.Send(component.insFileUpload("250", "FileName") & "<br/>")
        strTB.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
        strTB.Send(component.endFieldset())

        USR_Gallery_Post = strTB.HTMLsource
    End Function

    ''' <summary>
    ''' Returns one category's approved photos as a page of a three-per-row table, with optional
    ''' ratings and page links.
    ''' </summary>
    Public Function USR_Gallery_Category() As String
        Dim strTB As StringBlock = New StringBlock
        Dim ds As DataSet
        Dim I, intEnd As Integer
        Dim intStart, intPage, intMaxDisplay As Integer
        Dim intRecords, intPages As Integer
        Dim intFormNumber As Integer
        Dim dblRate As Double = 0
        Dim strContent As String = ""
        Dim strCategoryName As String

        ' Rating display and voting are built only when this setup value is exactly "Yes".
        Dim RateEnable As String = component.Setup(GetModuleID, "GalleryRating")
        intPage = 0
        intMaxDisplay = 0
        intEnd = 0
        intPages = 0
        intStart = 0
        intRecords = 0
        intFormNumber = 0
        strContent = ""

        ' Posted=Y comes from the redirect at the end of USR_Gallery_Save, so the notice shows
        ' right after an upload.
        If component.Request("Posted", True) = "Y" Then
            strTB.Send("<p class=""successMsg"">" & component.LangText("You have successfully uploaded a photo on our website.", True) & "</p>")
        End If

        strTB.Send(component.Category_Layout_Load(GetModuleID, "gallery.aspx"))
        ds = New DataSet()
        ' Selects only approved photos in the requested category. A category with Sharing '1'
        ' shows photos from any portal, while Sharing '0' limits them to the current portal.
        ' Newest come first, and the Upload_SQL_Select fragment adds the FileName column that
        ' LoadImage uses below.
        ds = control.ExecuteSQL(1, "SELECT GL.PhotoID,GL.DatePosted,GL.Caption,GL.RatingUsers,GL.TotalRatings,GL.CatID," & component.Upload_SQL_Select("GL.PhotoID", GetModuleID, "1", "FileName", "") & " FROM GalleryPhotos AS GL, Categories AS CAT WHERE GL.CatID=CAT.CatID AND GL.Approved='1' AND (CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='1' OR CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='0' AND GL.PortalID='" & component.intPortalID & "') ORDER BY GL.DatePosted DESC")

        intPage = CInt(Val(component.Request("Page", True)))
        ' Page size comes from module 992's RecPerAPage setting. One is taken off, so
        ' intMaxDisplay is the offset from a page's first index to its last; for example, 12 per
        ' page gives 11.
        intMaxDisplay = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        intRecords = ds.Tables(0).Rows.Count
        ' For example, 30 records at 12 per page gives Ceiling(2.5) = 3 pages.
        intPages = CInt(Math.Ceiling(intRecords / (intMaxDisplay + 1)))

        If intRecords Mod 20 = 0 Then
            intPages = intPages
        Else
            intPages = intPages
        End If

        ' A Page of 0, 1, a negative number or a missing value (Val of a non-number is 0) all show
        ' the first page.
        If intPage <= 1 Then
            intStart = 0
            intPage = 1
        Else
            ' Gives the zero-based index of the page's first row. With intMaxDisplay 11, page 2
            ' starts at (22 - 11) + 2 - 1 = 12 and page 3 at (33 - 11) + 3 - 1 = 24.
            intStart = (intPage * intMaxDisplay - intMaxDisplay) + intPage - 1
        End If

        ' Last index of the page, clipped when the page runs past the data: page 3 of 30 rows
        ' gives 24 + 11 = 35, cut to 29.
        intEnd = intStart + intMaxDisplay
        If intRecords < intEnd Then
            intEnd = intRecords - 1
        End If

        If ds.Tables(0).Rows.Count > 0 Then
            strTB.Send(component.startTable2(GetModuleID, "", "100%", "center", "", "", "idTable", ""))
            For I = intStart To intEnd
                ' When intRecords equals intEnd, the clip above leaves intEnd one past the last
                ' row, so this exit stops the loop before Rows(I) is read out of range.
                If ds.Tables(0).Rows.Count = I Then
                    Exit For
                End If

                strTB.Send(component.startRow(0, "", ""))

                ' Each photo gets its own form named frmGalleryVote plus a counter. It posts
                ' DoAction=Rate with the PhotoID in the query string and keeps CatID and
                ' ListUnder, the values USR_Gallery_Rating reads and redirects back with.
                strContent = component.startForm("gallery.aspx?DoAction=Rate&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&PhotoID=" & component.openNull(ds.Tables(0).Rows(I).Item("PhotoID"), False), "frmGalleryVote" & intFormNumber, "post", False, "", "")
                strContent = strContent & component.LoadImage(component.openNull(ds.Tables(0).Rows(I).Item("FileName"), False), GetModuleID, 1, True, "", "") & "<br/>"
                ' Captions are HTML-encoded because USR_Gallery_Save stores them as the uploader
                ' typed them.
                strContent = strContent & System.Web.HttpUtility.HtmlEncode(component.openNull(ds.Tables(0).Rows(I).Item("Caption"), False)) & "<br/>"
                strContent = strContent & component.LangText("Date:", True) & " " & component.Format_Date(component.openNull(ds.Tables(0).Rows(I).Item("DatePosted"), False), 1, 1) & "<br/>"
                If RateEnable = "Yes" Then
                    dblRate = 0
                    ' The average is computed only when RatingUsers is non-zero, so it never
                    ' divides by zero; for example, TotalRatings 14 over RatingUsers 4 gives 3.5.
                    If Val(component.openNull(ds.Tables(0).Rows(I).Item("RatingUsers"), False)) <> 0 Then
                        dblRate = Val(component.openNull(ds.Tables(0).Rows(I).Item("TotalRatings"), False)) / Val(component.openNull(ds.Tables(0).Rows(I).Item("RatingUsers"), False))
                    End If

                    ' An unrated photo, whose average stays 0, shows no rating line.
                    If dblRate > 0 Then
                        strContent = strContent & component.LangText("Rating:", True) & " " & component.GetRateStars(dblRate, "") & "<br/>"
                    End If

                    ' The star dropdown is added only when Check_Rating returns False for this
                    ' photo. Its script submits the form with the same number, so the counter must
                    ' stay in step with the form name.
                    If Not component.Check_Rating(GetModuleID, component.openNull(ds.Tables(0).Rows(I).Item("PhotoID"), False), "") Then
                        strContent = strContent & component.Rating_Stars_Dropdown("document.frmGalleryVote" & intFormNumber & ".submit()", CStr(intFormNumber))
                    End If

                End If
                strContent = strContent & component.endForm()
                strContent = strContent & "<br/>"

                strTB.Send(component.drawColumn(1, I, strContent, False, "", 0, "", "", "33%", "center", False, "", "", ""))
                ' Incremented after each cell so every vote form and dropdown on the page gets a
                ' distinct number.
                intFormNumber = intFormNumber + 1

                ' If this photo was the last record or the page's last index, the two remaining
                ' cells are drawn empty and the row is closed, so each row ends with three
                ' columns.
                If intRecords - 1 = I Or I >= intEnd Then
                    strTB.Send(component.drawColumn(2, I, "", False, "", 0, "", "", "", "", False, "", "", ""))
                    strTB.Send(component.drawColumn(3, I, "", False, "", 0, "", "", "", "", False, "", "", ""))
                    strTB.Send(component.endRow())
                Else
                    ' Moves to the next photo for the middle cell; the code below repeats the
                    ' first cell's build in column 2.
                    I = I + 1
                    strContent = component.startForm("gallery.aspx?DoAction=Rate&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&PhotoID=" & component.openNull(ds.Tables(0).Rows(I).Item("PhotoID"), False), "frmGalleryVote" & intFormNumber, "post", False, "", "")
                    strContent = strContent & component.LoadImage(component.openNull(ds.Tables(0).Rows(I).Item("FileName"), False), GetModuleID, 1, True, "", "") & "<br/>"
                    strContent = strContent & System.Web.HttpUtility.HtmlEncode(component.openNull(ds.Tables(0).Rows(I).Item("Caption"), False)) & "<br/>"
                    strContent = strContent & component.LangText("Date:", True) & " " & component.Format_Date(component.openNull(ds.Tables(0).Rows(I).Item("DatePosted"), False), 1, 1) & "<br/>"
                    If RateEnable = "Yes" Then
                        dblRate = 0
                        If Val(component.openNull(ds.Tables(0).Rows(I).Item("RatingUsers"), False)) <> 0 Then
                            dblRate = Val(component.openNull(ds.Tables(0).Rows(I).Item("TotalRatings"), False)) / Val(component.openNull(ds.Tables(0).Rows(I).Item("RatingUsers"), False))
                        End If

                        If dblRate > 0 Then
                            strContent = strContent & component.LangText("Rating:", True) & " " & component.GetRateStars(dblRate, "") & "<br/>"
                        End If

                        If Not component.Check_Rating(GetModuleID, component.openNull(ds.Tables(0).Rows(I).Item("PhotoID"), False), "") Then
                            strContent = strContent & component.Rating_Stars_Dropdown("document.frmGalleryVote" & intFormNumber & ".submit()", CStr(intFormNumber))
                        End If

                    End If
                    strContent = strContent & component.endForm()
                    strContent = strContent & "<br/>"

                    strTB.Send(component.drawColumn(2, I, strContent, False, "", 0, "", "", "33%", "center", False, "", "", ""))
                    intFormNumber = intFormNumber + 1
                End If

                ' The same end test after the middle cell; here only column 3 needs an empty pad.
                If intRecords - 1 = I Or I >= intEnd Then
                    strTB.Send(component.drawColumn(3, I, "", False, "", 0, "", "", "", "", False, "", "", ""))
                    strTB.Send(component.endRow())
                Else
                    I = I + 1
                    strContent = component.startForm("gallery.aspx?DoAction=Rate&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&PhotoID=" & component.openNull(ds.Tables(0).Rows(I).Item("PhotoID"), False), "frmGalleryVote" & intFormNumber, "post", False, "", "")
                    strContent = strContent & component.LoadImage(component.openNull(ds.Tables(0).Rows(I).Item("FileName"), False), GetModuleID, 1, True, "", "") & "<br/>"
                    strContent = strContent & System.Web.HttpUtility.HtmlEncode(component.openNull(ds.Tables(0).Rows(I).Item("Caption"), False)) & "<br/>"
                    strContent = strContent & component.LangText("Date:", True) & " " & component.Format_Date(component.openNull(ds.Tables(0).Rows(I).Item("DatePosted"), False), 1, 1) & "<br/>"
                    If RateEnable = "Yes" Then
                        dblRate = 0
                        If Val(component.openNull(ds.Tables(0).Rows(I).Item("RatingUsers"), False)) <> 0 Then
                            dblRate = Val(component.openNull(ds.Tables(0).Rows(I).Item("TotalRatings"), False)) / Val(component.openNull(ds.Tables(0).Rows(I).Item("RatingUsers"), False))
                        End If

                        If dblRate > 0 Then
                            strContent = strContent & component.LangText("Rating:", True) & " " & component.GetRateStars(dblRate, "") & "<br/>"
                        End If

                        If Not component.Check_Rating(GetModuleID, component.openNull(ds.Tables(0).Rows(I).Item("PhotoID"), False), "") Then
                            strContent = strContent & component.Rating_Stars_Dropdown("document.frmGalleryVote" & intFormNumber & ".submit()", CStr(intFormNumber))
                        End If

                    End If
                    strContent = strContent & component.endForm()
                    strContent = strContent & "<br/>"

                    strTB.Send(component.drawColumn(3, I, strContent, False, "", 0, "", "", "33%", "center", False, "", "", ""))
                    strTB.Send(component.endRow())
                    intFormNumber = intFormNumber + 1
                End If
            Next
            strTB.Send(component.endTable())
            strTB.Send("<br/>")

            ' Page links appear only when there are more records than intMaxDisplay. Each link
            ' keeps CatID and ListUnder, and the page equal to the request's Page number is shown
            ' bold instead of linked.
            If intRecords > intMaxDisplay Then
                strTB.Send("<p align=""center"">" & component.LangText("Pages", True) & " [")
                For intPage = 1 To intPages
                    If intPage = Val(component.Request("Page", True)) Then
                        strTB.Send(" <b>" & intPage & "</b> ")
                    Else
                        strTB.Send(" " & component.insHref("gallery.aspx?Page=" & CStr(intPage) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)), CStr(intPage), "", False, "", "", "", "", "", True, "") & " ")
                    End If
                Next
                strTB.Send("]</p>")
            End If
        End If
        ds.Dispose()

        USR_Gallery_Category = strTB.HTMLsource
    End Function

    ''' <summary>
    ''' Stores a visitor's upload and then redirects back to the category listing.
    ''' </summary>
    Public Sub USR_Gallery_Save()
        Dim objApproval As New clsApproval
        Dim strCategoryName As String = ""
        Dim dr As DataSet
        Dim strName, strWhat As String

        ' One generated ID ties together the activity log entry, the GalleryPhotos row, the upload
        ' record and the approval check below.
        Dim strPhotoID As String = GetIdentity()
        strName = ""
        dr = New DataSet
        ' Looks up the category name for the posted CatID; when no category matches, the name
        ' stays empty.
        dr = control.ExecuteSQL(1, "SELECT CategoryName FROM Categories WHERE CatID='" & component.FixWord(component.Request("CatID", True)) & "'")
        If dr.Tables(0).Rows.Count > 0 Then
            strCategoryName = component.openNull(dr.Tables(0).Rows(0).Item("CategoryName"), False)
        End If
        dr.Dispose()

        strName = component.LangText("Picture successfully uploaded to the photo gallery", True) & vbCrLf
        ' Logged under ADDGALLERY with the new PhotoID before the photo row is inserted.
        component.Activity_Write("ADDGALLERY", strName, GetModuleID, strPhotoID, "", "")

        ' New photos start with zero ratings, zero voters and Approved '0', so
        ' USR_Gallery_Category does not list them until they are approved. The date uses
        ' Format_Date style 2, and the portal and user come from component.
        control.ExecuteSQL(1, "INSERT INTO GalleryPhotos (PhotoID,CatID,Caption,PortalID,UserID,DatePosted,TotalRatings,RatingUsers,Approved) VALUES('" & component.FixWord(strPhotoID) & "','" & component.FixWord(component.Request("CatID", True)) & "', '" & component.FixWord(component.Request("Caption", True)) & "', '" & component.intPortalID & "', '" & component.Session_User_ID & "', '" & component.Format_Date(Now(), 2, 0) & "', '0', '0', '0')")
        ' Records the file uploaded to ImageDir against the new PhotoID, which is what
        ' Upload_SQL_Select later returns as FileName.
        component.Upload_Save_Record(GetModuleID, strPhotoID, "ImageDir", "", "", "", "")

        ' Runs after the row and upload record exist, so the check works on a complete photo.
        objApproval.USR_Approval_Check(GetModuleID, strPhotoID, False)

        ' Posted=Y makes the category page show the upload notice.
        component.Redirect("gallery.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&Posted=Y")
    End Sub

    ''' <summary>
    ''' Adds a visitor's vote to one photo, records the vote through Write_Rating and returns to the
    ''' listing.
    ''' </summary>
    Public Sub USR_Gallery_Rating()
        Dim dr As DataSet
        Dim dblTotalRatings, dblNewVotes As Long
        dblTotalRatings = 0
        dblNewVotes = 0
        dr = New DataSet()
        dr = control.ExecuteSQL(1, "SELECT * FROM GalleryPhotos WHERE PhotoID='" & component.FixWord(component.Request("PhotoID", True)) & "'")
        If dr.Tables(0).Rows.Count > 0 Then
            dblTotalRatings = CLng(component.openNull(dr.Tables(0).Rows(0).Item("TotalRatings"), False)) + CLng(Val(component.Request("Rating", True)))
            dblNewVotes = CLng(component.openNull(dr.Tables(0).Rows(0).Item("RatingUsers"), False)) + 1
        End If
        dr.Dispose()
        ' Only ratings from 1 to 5 change the row. The score goes in as parameter @p0 and both
        ' totals are incremented inside the UPDATE, so the listing's average moves as expected:
        ' 14/4, then a vote of 5, gives 19/5 = 3.8.
        If CLng(Val(component.Request("Rating", True))) >= 1 And CLng(Val(component.Request("Rating", True))) <= 5 Then control.ExecuteSQL(0, "update GalleryPhotos set TotalRatings=TotalRatings+@p0,RatingUsers=RatingUsers+1 WHERE PhotoID='" & component.FixWord(component.Request("PhotoID", True)) & "'", CLng(Val(component.Request("Rating", True))))

        dr = control.ExecuteSQL(1, "SELECT * FROM GalleryPhotos WHERE PhotoID='" & component.FixWord(component.Request("PhotoID", True)) & "'")
        ' Write_Rating gets the same module and PhotoID pair that USR_Gallery_Category passes to
        ' Check_Rating when it decides whether to show the vote dropdown.
        component.Write_Rating(GetModuleID, component.Request("PhotoID", True), "")
        ' Returns to the listing with the same CatID and ListUnder that the vote form carried.
        component.Redirect("gallery.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)))
    End Sub

#End Region

#Region " ADMIN "

    ''' <summary>
    ''' Either saves the posted photo and returns the management list, or returns the add or edit
    ''' form for the requested PhotoID.
    ''' </summary>
    Public Function ADM_Gallery_Modify() As String
        Dim strName As String
        Dim strHead As String = ""
        Dim strCategory As String = ""
        Dim strPhotoID As String = ""
        Dim strCaption As String = ""
        Dim datePosted As Date = Now()
        Dim strUsername As String = ""
        Dim strImage As String = ""
        Dim strPortalID As String = ""
        Dim ds As DataSet

        Dim strTB As New StringBlock

        ' DoAction=SaveGallery comes from either form action built below, for adds and edits
        ' alike.
        If component.Request("DoAction", True) = "SaveGallery" Then
            ' An empty PhotoID means a new photo, which gets a fresh ID from GetIdentity.
            If component.Request("PhotoID", True) <> "" Then
                strPhotoID = component.Request("PhotoID", True)
            Else
                strPhotoID = GetIdentity()
            End If

            ' Besides the CatID, Caption and PortalID fields, the delimited strings carry Approved
            ' with 1 and UserID with the ID that GetUserID finds for the posted username. They
            ' also carry PhotoID and DatePosted, with the ID and Now() as values.
            component.UpdateRecord("CatID,Caption,PortalID", "GalleryPhotos", "PhotoID", strPhotoID, "Approved|%|UserID|$$|1|%|" & component.GetUserID(component.Request("Username", True)), "PhotoID|%|DatePosted|$$|" & strPhotoID & "|%|" & Now())

            component.Upload_Save_Record(GetModuleID, strPhotoID, "ImageDir", "", "", "", "")

            ' After saving, the method returns the management list instead of the form.
            strName = ADM_Gallery_Manage()
        Else
            ds = New DataSet()
            ' The inner join on Members finds a photo only when its UserID matches a member. No
            ' row at all, including for an empty PhotoID, puts the form in Add mode.
            ds = control.ExecuteSQL(1, "SELECT G.*,M.Username," & component.Upload_SQL_Select("G.PhotoID", GetModuleID, "1", "FileName", "") & " FROM GalleryPhotos AS G, Members AS M WHERE G.UserID=M.UserID AND G.PhotoID='" & component.FixWord(component.Request("PhotoID", True)) & "'")

            ' Add mode fills in the session's username and today's date.
            If ds.Tables(0).Rows.Count = 0 Then
                strHead = "Add Photo"
                strUsername = component.Session_User_Name
                datePosted = Today()
                strCategory = component.Request("CatID", True)
            Else
                strHead = "Edit Photo"
                strCategory = component.Request("CatID", True)
                strPhotoID = component.Request("PhotoID", True)
                strCaption = component.openNull(ds.Tables(0).Rows(0).Item("Caption"), False)
                strUsername = component.openNull(ds.Tables(0).Rows(0).Item("Username"), False)
                ' CDate turns the stored DatePosted into the Date shown in the date textbox.
                datePosted = CDate(component.openNull(ds.Tables(0).Rows(0).Item("DatePosted"), False))
                strImage = component.openNull(ds.Tables(0).Rows(0).Item("FileName"), False)
                strPortalID = component.openNull(ds.Tables(0).Rows(0).Item("PortalID"), False)
            End If
            ds.Dispose()

            ' START and END again group the five checks into the one Verify script that the Save
            ' button calls.
            strTB.Send(component.Verify_Form("frmGallery", "CatID", "Category", "", "START", "", "", "Verify", False, "1", False, True))
            strTB.Send(component.Verify_Form("frmGallery", "Caption", "Caption", "", "", "", "", "Verify", False, "1", False, True))
            strTB.Send(component.Verify_Form("frmGallery", "Username", "Username", "String", "", "", "", "Verify", False, "1", False, True))
            strTB.Send(component.Verify_Form("frmGallery", "DatePosted", "Date Posted", "Date", "", "", "", "Verify", False, "1", False, True))
            strTB.Send(component.Verify_Form("frmGallery", "FileName", "Image File", "Image", "END", "", "", "Verify", False, "1", False, True))

            ' New photos post through upload.aspx because the form carries a file field. Edits
            ' post straight to admgallery.aspx and keep the existing file name in a hidden field
            ' further down.
            If strHead = "Add Photo" Then
                strTB.Send(component.startFieldset("/cwadmin/upload.aspx?DoAction=SaveGallery", strHead, "Gallery", True, True, "", True, ""))
            Else
                strTB.Send(component.startFieldset("/cwadmin/admgallery.aspx?DoAction=SaveGallery", strHead, "Gallery", True, True, "", True, ""))
            End If
            strTB.Send(component.insHidden("CatID", strCategory, ""))
            strTB.Send(component.insHidden("PhotoID", strPhotoID, ""))
            strTB.Send(component.insHidden("UploadDirectory", "ImageDir", ""))
            strTB.Send(component.insHidden("PageName", "/cwadmin/admgallery.aspx", ""))
            strTB.Send(component.insHidden("ModuleID", GetModuleID, ""))
            ' Page is carried through so the save can come back to the same list page.
            strTB.Send(component.insHidden("Page", component.Request("Page", True), ""))

            strTB.Send(component.Category_Select_Dropdown(GetModuleID, strCategory, "frmGallery", "CatID", 0, "", "", False, True))
            strTB.Send(component.makeLabel("Caption", True, True, False, False, "", "", ""))
            strTB.Send(component.insTextbox("Caption", "230", "255", strCaption, "Textbox", "", "", "", "", "") & "<br/>")
            strTB.Send(component.makeLabel("Username", True, True, False, False, "", "", ""))
            strTB.Send(component.insTextbox("Username", "230", "25", strUsername, "Textbox", "", "", "", "", "") & "<br/>")
            strTB.Send(component.makeLabel("Date Posted", True, True, False, False, "", "", ""))
            strTB.Send(component.insTextbox("DatePosted", "90", "10", CStr(datePosted), "Textbox", "", "", "", "", "") & "<br/>")

            ' Portal choice is offered only when module 60's PortalsEnable setting is "Enable";
            ' otherwise the stored PortalID is kept in a hidden field.
            If component.Setup(60, "PortalsEnable") = "Enable" Then
                strTB.Send(component.makeLabel("List Under Portal", False, True, False, False, "", "", ""))
                strTB.Send(component.insPortalSelect(strPortalID, "", False, False) & "<br/>")
            Else
                strTB.Send(component.insHidden("PortalID", strPortalID, ""))
            End If

            If strHead = "Add Photo" Then
                strTB.Send(component.makeLabel("Image File", True, True, False, False, "", "", ""))
                strTB.Send(component.insFileUpload("200", "FileName") & "<br/>")
            Else
                strTB.Send(component.insHidden("FileName", strImage, ""))
            End If

            strTB.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
            strTB.Send(component.endFieldset())

            ' With an image on record, the page previews it from the ImageDir directory and offers
            ' a DeleteImage link for this photo and category.
            If Not strImage = "" Then
                strTB.Send("<p align=""center"">" & component.insImage(component.GetDirValue("ImageDir", True) & strImage, "Photo Gallery Image", "", "", True, "", "") & "<br/>")
                strTB.Send(component.insHref("/cwadmin/admgallery.aspx?DoAction=DeleteImage&PhotoID=" & clsEncoding.UrlEncode(component.Request("PhotoID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&PortalID=" & component.intPortalID, "Delete Image", "", True, "", "", "", "", "", True, "") & "</p>")
            End If

            ' An edited photo without an image gets a second form posting to upload.aspx with
            ' DoAction=UploadImage. ADM_Gallery_Upload_Image stores a FileName for a PhotoID and
            ' returns to this edit page.
            If strImage = "" And strHead = "Edit Photo" Then
                strTB.Send(component.startFieldset("/cwadmin/upload.aspx?DoAction=UploadImage&PortalID=" & component.intPortalID, "Upload Image", "Upload", True, True, "", True, ""))
                strTB.Send(component.insHidden("UploadDirectory", "ImageDir", ""))
                strTB.Send(component.insHidden("PageName", "/cwadmin/admgallery.aspx", ""))
                strTB.Send(component.insHidden("ModuleID", GetModuleID, ""))
                strTB.Send(component.insHidden("PhotoID", component.Request("PhotoID", True), ""))
                strTB.Send(component.insHidden("CatID", component.Request("CatID", True), ""))
                strTB.Send(component.insFileUpload("200", "FileName") & "<br/>")
                strTB.Send(component.FieldsetButtons("javascript:document.frmUpload.submit()", False, "Upload"))
                strTB.Send(component.endFieldset())
            End If

            strName = strTB.HTMLsource
        End If

        ADM_Gallery_Modify = strName
    End Function

    ''' <summary>
    ''' Builds the admin list of photos, with bulk actions, checkboxes, edit links and page links.
    ''' </summary>
    Public Function ADM_Gallery_Manage() As String
        Dim strName, strLink, strWhereClause As String
        Dim strControlName, strControlValue As ArrayList
        Dim ds As DataSet
        Dim intPage, X As Integer
        Dim intEnd, intPerPage As Integer
        Dim intRow As Integer
        Dim NumOfRecs, intPages As Integer
        Dim dayStamp As Long
        Dim maxStamp As Long
        Dim TB As StringBlock = New StringBlock

        X = 0
        intPage = 0
        intPerPage = 0
        intRow = 0
        intPages = 0
        NumOfRecs = 0
        intEnd = 0
        dayStamp = 0
        maxStamp = 0
        strLink = ""
        strWhereClause = ""
        strControlName = New ArrayList
        strControlValue = New ArrayList

        ' The filter clause is built for the Mod alias that GalleryPhotos takes in the queries
        ' below.
        strWhereClause = component.Filter_Where_Clause(GetModuleID, False, "Mod.")

        TB.Send(component.Filter_Effect(GetModuleID))

        ds = New DataSet()
        ds = control.ExecuteSQL(1, "SELECT Mod.PhotoID FROM GalleryPhotos AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(strWhereClause & " AND Approved='0'"))
        dayStamp = ds.Tables(0).Rows.Count
        ds.Dispose()

        ds = control.ExecuteSQL(1, "SELECT Mod.PhotoID FROM GalleryPhotos AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(strWhereClause & " AND Approved='0'"))
        maxStamp = ds.Tables(0).Rows.Count
        ds.Dispose()

        strWhereClause = component.Filter_Where_Clause(GetModuleID, False, "Mod.")
        ' Lists every filtered photo, approved or not, newest first, with FileName added by
        ' Upload_SQL_Select for the thumbnails.
        ds = control.ExecuteSQL(1, "SELECT Mod.*," & component.Upload_SQL_Select("Mod.PhotoID", GetModuleID, "1", "FileName", "") & " FROM GalleryPhotos AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(strWhereClause) & " ORDER BY Mod.DatePosted DESC")
        If ds.Tables(0).Rows.Count = 0 Then
            TB.Send("<p class=""errorMsg"">" & component.LangText("No photos have been uploaded.", True) & "</p>")
        Else
            ' The checkboxes and the action selector share the GalleryList form, which posts back
            ' to admgallery.aspx with the current portal, CatID and Page.
            TB.Send(component.startForm("/cwadmin/admgallery.aspx?PortalID=" & component.intPortalID, "GalleryList", "post", False, "", ""))
            TB.Send(component.insHidden("CatID", component.Request("CatID", True), ""))
            TB.Send(component.insHidden("Page", component.Request("Page", True), ""))
            ' Each label is paired by position with the DoAction value sent when it is chosen.
            ' ApproveGallery and UnapproveGallery are the values ADM_Gallery_Approve tests.
            strControlName.Add("Delete photo")
            strControlValue.Add("DeleteGallery")
            strControlName.Add("Approve photo")
            strControlValue.Add("ApproveGallery")
            strControlName.Add("Unapprove photo")
            strControlValue.Add("UnapproveGallery")
            strControlName.Add("Copy to category")
            strControlValue.Add("CopyCategory")
            strControlName.Add("Move to category")
            strControlValue.Add("MoveCategory")
            TB.Send(component.drawFilterTable(strControlName, strControlValue, "GalleryList", True, "DoAction"))
            TB.Send(component.startTable(GetModuleID))
            TB.Send(component.drawTitleBar("Manage Photo Gallery", "5", "", True, "", True))
            TB.Send(component.startRow(0, "", ""))
            ' The header checkbox calls checkAll on the form. Every row checkbox is named PhotoID,
            ' so the checked rows post together.
            TB.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""checkAll(this.form);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            TB.Send(component.drawColumn(2, 0, "Date Posted", True, "", 0, "", "", "", "", True, "", "", ""))
            TB.Send(component.drawColumn(3, 0, "Photo", True, "", 0, "", "", "", "", True, "", "", ""))
            TB.Send(component.drawColumn(4, 0, "Caption", True, "", 0, "", "", "", "", True, "", "", ""))
            TB.Send(component.drawColumn(5, 0, "Approved", True, "", 0, "", "", "", "", True, "", "", ""))
            TB.Send(component.endRow())
            intPage = CInt(Val(component.Request("Page", True)))

            ' Uses the same page-size rule as the public grid: module 992's RecPerAPage minus one.
            intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            NumOfRecs = ds.Tables(0).Rows.Count
            ' The guard avoids dividing by zero when RecPerAPage is 1. For example, 30 records
            ' with intPerPage 11 gives CInt(2.73) = 3.
            If intPerPage <> 0 Then intPages = CInt(NumOfRecs / intPerPage)

            If NumOfRecs Mod 20 = 0 Then
                intPages = intPages
            Else
                intPages = intPages
            End If

            If intPage <= 1 Then
                X = 0
                intPage = 1
            Else
                ' Uses the same start formula as USR_Gallery_Category: page 2 with intPerPage 11
                ' starts at index 12.
                X = (intPage * intPerPage - intPerPage) + intPage - 1
            End If

            intEnd = X + intPerPage
            If NumOfRecs < intEnd Then
                intEnd = NumOfRecs - 1
            End If

            ' The header used row 0, and the increment at the top of the loop numbers data rows
            ' from 2 upward.
            intRow = 1
            For X = X To intEnd
                ' Stops when the clipped end equals the row count, as in the public grid.
                If ds.Tables(0).Rows.Count = X Then
                    Exit For
                End If
                intRow = intRow + 1
                ' Each data cell links to ADM_Gallery_Modify for its photo, carrying the photo's
                ' own CatID and the current Page.
                strLink = "/cwadmin/admgallery.aspx?DoAction=ModifyPhoto&PhotoID=" & component.openNull(ds.Tables(0).Rows(X).Item("PhotoID"), False) & "&CatID=" & component.openNull(ds.Tables(0).Rows(X).Item("CatID"), False) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & component.intPortalID
                TB.Send(component.startRow(intRow, "", ""))
                TB.Send(component.drawColumn(1, intRow, component.insCheckbox("PhotoID", component.openNull(ds.Tables(0).Rows(X).Item("PhotoID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                TB.Send(component.drawColumn(2, intRow, component.openNull(ds.Tables(0).Rows(X).Item("DatePosted"), False), False, "", 0, strLink, "", "", "", True, "", "", ""))
                TB.Send(component.drawColumn(3, intRow, component.LoadImage(component.openNull(ds.Tables(0).Rows(X).Item("FileName"), False), GetModuleID, 1, False, "", ""), False, "", 0, strLink, "", "", "", True, "", "", ""))
                TB.Send(component.drawColumn(4, intRow, System.Web.HttpUtility.HtmlEncode(component.openNull(ds.Tables(0).Rows(X).Item("Caption"), False)), False, "", 0, strLink, "", "", "", True, "", "", ""))
                TB.Send(component.drawColumn(5, intRow, component.openNull(ds.Tables(0).Rows(X).Item("Approved"), False), False, "", 0, strLink, "", "", "", True, "", "", ""))
                TB.Send(component.endRow())
            Next
            TB.Send(component.endTable())
            TB.Send(component.endForm())

            ' PageList builds the page links from the record count, page size and current page.
            ' The links go back to DoAction=DisplayGallery with the current category and portal.
            TB.Send(component.PageList(NumOfRecs, intPerPage, intPage, "/cwadmin/admgallery.aspx?DoAction=DisplayGallery&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&PortalID=" & component.intPortalID & "&", ""))
        End If
        ds.Dispose()

        ADM_Gallery_Manage = TB.HTMLsource
    End Function

    ''' <summary>
    ''' Sets Approved to '1' or '0' on every photo ID posted from the management list.
    ''' </summary>
    Public Sub ADM_Gallery_Approve()
        Dim strSplit() As String = Nothing
        Dim I As Integer

        ' The checked boxes in ADM_Gallery_Manage all share the name PhotoID, so the IDs arrive as
        ' one comma-separated string. An empty value still splits into one empty element and so
        ' runs one UPDATE.
        strSplit = Split(component.Request("PhotoID", True), ",")
        For I = 0 To UBound(strSplit)
            ' Any DoAction other than ApproveGallery sets Approved back to '0'.
            If component.Request("DoAction", True) = "ApproveGallery" Then
                control.ExecuteSQL(0, "UPDATE GalleryPhotos SET Approved='1' WHERE PhotoID='" & component.FixWord(strSplit(I)) & "'")
            Else
                control.ExecuteSQL(0, "UPDATE GalleryPhotos SET Approved='0' WHERE PhotoID='" & component.FixWord(strSplit(I)) & "'")
            End If
        Next
    End Sub

    Public Sub ADM_Gallery_Upload_Image()
        ' Writes the posted file name onto the photo, then sends the admin back to that photo's
        ' edit page, where the image preview now replaces the upload form.
        control.ExecuteSQL(0, "UPDATE GalleryPhotos SET FileName='" & component.FixWord(component.Request("FileName", True)) & "' WHERE PhotoID='" & component.FixWord(component.Request("PhotoID", True)) & "'")
        component.Redirect("/cwadmin/admgallery.aspx?DoAction=ModifyPhoto&PhotoID=" & clsEncoding.UrlEncode(component.Request("PhotoID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&PortalID=" & component.intPortalID)
    End Sub

#End Region

    ''' <summary>
    ''' Returns a fixed notice, translated by LangText, for a posted photo that is still awaiting
    ''' approval.
    ''' </summary>
    Public Function USR_Gallery_Waiting_Approval() As String
        USR_Gallery_Waiting_Approval = "<p class=""SuccessMsg"">" & component.LangText("The photo that you have just posted is waiting for approval.", True) & "</p>"
    End Function

End Class
