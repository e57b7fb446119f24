''' <summary>
''' Builds the file library's public and admin pages, and saves, counts, rates and approves
''' LibrariesFiles rows. Most functions collect markup in a StringBlock, using the shared
''' clsFunctions instance for requests, settings and text and the shared clsDBOpen instance for SQL.
''' USR_Library_Category checks access, writes the PlayAudioFile and UpdateCount scripts and picks a
''' per-type listing; the script from USR_Library_Update_Count rewrites that listing's
''' fcount&lt;FileID&gt; spans. New files go through PUB_Library_Modify, whose uploader names the
''' file after a GUID, then through PUB_Library_File_Save, which finds that file, saves the record
''' unapproved and runs the approval check.
''' </summary>
Public Class clsLibrary
    ''' <summary>
    ''' Database helper shared by all methods. ExecuteSQL returns a DataSet whose Tables(0) the
    ''' callers read and then Dispose; the UPDATE and INSERT calls ignore the result.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Shared helper behind nearly every request read, Setup lookup, LangText translation, markup
    ''' builder, rating call and redirect in this class. It also supplies the current portal through
    ''' intPortalID.
    ''' </summary>
    Dim component As New clsFunctions
    ''' <summary>
    ''' Library module ID, used for Setup keys, Upload_SQL_Select, ratings, activity entries,
    ''' approvals and comments. USR_Library_My_Downloads repeats it as the literal '10' in its SQL,
    ''' so both must change together. USR_Library_Main also passes it to PUB_Library_Newest as the
    ''' row count.
    ''' </summary>
    Private Const GetModuleID As Long = 10

#Region "User Functions"

    ''' <summary>
    ''' Lays out the library front page: the category layout, then a two-cell table. The left cell
    ''' holds the newest files (by DatePosted) when LibraryDisplayNewest is Yes, and the right cell
    ''' the most downloaded (by Downloads) when LibraryDisplayPopular is Yes. Any other setting
    ''' leaves its cell empty, but the table is still written.
    ''' </summary>
    Public Function USR_Library_Main() As String
        Dim strStringBuilder As New StringBlock

        strStringBuilder.Send(component.Category_Layout_Load(GetModuleID, "library.aspx"))

        strStringBuilder.Send("<table width=""100%"" border=""0"" align=""center"" cellpadding=""5"" cellspacing=""5"">")
        strStringBuilder.Send("<tr><td width=""50%"" valign=""top"">")

        If component.Setup(GetModuleID, "LibraryDisplayNewest") = "Yes" Then
            ' GetModuleID (10) is passed as intTop, so this box lists ten files under a Top 10
            ' heading. False leaves out the Read More link.
            strStringBuilder.Send(PUB_Library_Newest(GetModuleID, "DatePosted", False))
        End If

        strStringBuilder.Send("</td><td width=""50%"" valign=""top"">")

        If component.Setup(GetModuleID, "LibraryDisplayPopular") = "Yes" Then
            ' The column name Downloads is what makes PUB_Library_Newest choose the Popular
            ' heading and a Downloads column instead of dates.
            strStringBuilder.Send(PUB_Library_Newest(GetModuleID, "Downloads", False))
        End If

        strStringBuilder.Send("</td></tr></table>")

        USR_Library_Main = strStringBuilder.HTMLsource
    End Function

    ''' <summary>
    ''' Shows one category's files after an access check. The visitor gets the listing when
    ''' CompareKeys accepts the category's AccessKeys, or when it refuses them but AccessHide is
    ''' off. With AccessHide on and no accepted key, or with no Categories row for the posted CatID,
    ''' only the layout and any posted message are returned, with no scripts and no listing.
    ''' </summary>
    Public Function USR_Library_Category() As String
        Dim strStringBuilder As New StringBlock
        Dim strCategoryType As String
        Dim dsCategory As DataSet
        Dim blnAction As Boolean

        strCategoryType = ""
        blnAction = False

        ' PUB_Library_File_Save's return link for users adds Posted=Y, so this message appears on
        ' the category page right after a user's save.
        If component.Request("Posted", True) = "Y" Then
            strStringBuilder.Send("<p class=""successMsg"">" & component.LangText("You have successfully posted a download on our website.") & "</p>")
        End If

        strStringBuilder.Send(component.Category_Layout_Load(GetModuleID, "library.aspx"))

        dsCategory = New DataSet
        ' One query gives both the listing type (CatType) and the access rule (AccessKeys,
        ' AccessHide). The posted CatID passes through FixWord before being quoted.
        dsCategory = control.ExecuteSQL(1, "SELECT CatType,AccessKeys,AccessHide FROM Categories WHERE CatID='" & component.FixWord(component.Request("CatID", True)) & "'")
        If dsCategory.Tables(0).Rows.Count > 0 Then
            strCategoryType = component.openNull(dsCategory.Tables(0).Rows(0)("CatType"))
            If component.CompareKeys(component.openNull(dsCategory.Tables(0).Rows(0)("AccessKeys")), True) Then
                blnAction = True
            Else
                ' Reached only when the keys did not match: an AccessHide that openBoolean reads
                ' as False keeps the category open to everyone.
                If component.openBoolean(dsCategory.Tables(0).Rows(0)("AccessHide")) = False Then
                    blnAction = True
                Else
                    blnAction = False
                End If
            End If
        End If
        dsCategory.Dispose()

        ' The two script functions are written once per page, ahead of the listing, because the
        ' listings' links call them by name.
        If blnAction = True Then
            strStringBuilder.Send("<script type=""text/javascript"">")

            ' Builds a Flash audio player for the file named by strFile under the LibraryDir URL
            ' and writes it into the element player<intid>. The other SWFObject variables fix its
            ' colours, size and autostart.
            strStringBuilder.Send("function PlayAudioFile(intid,strFile){")
            strStringBuilder.Send("var s2 = new SWFObject(""audioplayer.swf"", ""single"", ""240"", ""17"", ""7"");")
            strStringBuilder.Send("s2.addVariable(""file"",""" & component.GetDirValue("LibraryDir", True) & """+strFile);")
            strStringBuilder.Send("s2.addVariable(""backcolor"",""0xFFFFFF"");")
            strStringBuilder.Send("s2.addVariable(""frontcolor"",""0x000000"");")
            strStringBuilder.Send("s2.addVariable(""lightcolor"",""0xAAAAAA"");")
            strStringBuilder.Send("s2.addVariable(""screencolor"",""0xAAAAAA"");")
            strStringBuilder.Send("s2.addVariable(""displayheight"",""0"");")
            strStringBuilder.Send("s2.addVariable(""autostart"",""true"");")
            strStringBuilder.Send("s2.addVariable(""shuffle"",""false"");")
            strStringBuilder.Send("s2.addVariable(""width"",""240"");")
            strStringBuilder.Send("s2.addVariable(""height"",""17"");")
            strStringBuilder.Send("s2.write('player'+intid);")
            strStringBuilder.Send("}")

            ' Counts a play without leaving the page. Pointing the element libraryupdateframe at
            ' library.aspx?DoAction=UpdateCount&FileID=<id> issues the count request, and the
            ' script that request returns rewrites the parent's fcount<id> span. The video,
            ' document, image and software listings call this from their links' click handlers.
            strStringBuilder.Send("function UpdateCount(intFileID){")
            strStringBuilder.Send("document.getElementById('libraryupdateframe').src='library.aspx?DoAction=UpdateCount&FileID='+intFileID+'';")
            strStringBuilder.Send("}")

            strStringBuilder.Send("</script>")

            ' An empty or unknown CatType, including one left blank on the category, falls through
            ' to the software listing.
            Select Case strCategoryType
                Case "Audio"
                    strStringBuilder.Send(PUB_Library_Get_Audio)
                Case "Document"
                    strStringBuilder.Send(PUB_Library_Get_Document)
                Case "Video"
                    strStringBuilder.Send(PUB_Library_Get_Video)
                Case "Image"
                    strStringBuilder.Send(PUB_Library_Get_Image)
                Case Else
                    strStringBuilder.Send(PUB_Library_Get_Software)
            End Select
        End If

        USR_Library_Category = strStringBuilder.HTMLsource
    End Function

    ''' <summary>
    ''' Handles one download or play of FileID. When LibrariesFiles has the file, it applies the
    ''' PostDownloadFile points check and writes a DOWNLOADFILE activity entry. Only if Check_Rating
    ''' returns False for this module and file does it add one to Downloads, record that with
    ''' Write_Rating and return a script that updates the count on the parent page. Separately, with
    ''' DownloadFile=Yes and an Uploads row for this ID, it redirects to the stored file. When no
    ''' count is added, the returned string is empty.
    ''' </summary>
    Public Function USR_Library_Update_Count() As String
        Dim strStringBuilder As New StringBlock
        Dim strFileID As String = component.Request("FileID", True)
        Dim strImageText As String = ""
        Dim dsCount As DataSet

        dsCount = New DataSet
        ' Downloads is read before the increment, so the count written to the page is this read
        ' plus one; e.g. 41 stored shows 42.
        dsCount = control.ExecuteSQL(1, "SELECT Downloads FROM LibrariesFiles WHERE FileID='" & component.FixWord(strFileID) & "'")
        If dsCount.Tables(0).Rows.Count > 0 Then
            ' Runs for every existing file, before the activity entry and before the Check_Rating
            ' test decides whether to count.
            component.Points_Check_Redirect(GetModuleID, "PostDownloadFile")

            strImageText = component.LangText("File successfully being downloaded") & vbNewLine

            ' The activity entry is written on every call that finds the file, whatever
            ' Check_Rating returns below.
            Call component.Activity_Write("DOWNLOADFILE", strImageText, GetModuleID, strFileID)

            ' The UPDATE and Write_Rating run together under this one test, so the count and the
            ' rating record stay in step.
            If component.Check_Rating(GetModuleID, strFileID) = False Then
                control.ExecuteSQL(0, "UPDATE LibrariesFiles SET Downloads=Downloads+1 WHERE FileID='" & component.FixWord(strFileID) & "'")
                Call component.Write_Rating(GetModuleID, strFileID)

                ' JavaScriptStringEncode keeps the posted FileID from breaking the quoted element
                ' ID. Val turns the read count into a number before adding one. The try/catch
                ' keeps the script quiet when the parent page has no matching span.
                strStringBuilder.Send("<script type=""text/javascript"" language=""JavaScript"">try{parent.document.getElementById('fcount" & System.Web.HttpUtility.JavaScriptStringEncode(strFileID) & "').innerHTML='" & Val(component.openNull(dsCount.Tables(0).Rows(0)("Downloads"))) + 1 & "';}catch(e){}</script>")
            End If
        End If
        dsCount.Dispose()

        ' The physical file name comes from Uploads, keyed by the same FileID and this module. A
        ' file with no upload row never redirects, even when DownloadFile=Yes is posted.
        dsCount = control.ExecuteSQL(1, "SELECT FileName FROM Uploads WHERE UniqueID='" & component.FixWord(strFileID) & "' AND ModuleID='" & GetModuleID & "'")
        If dsCount.Tables(0).Rows.Count > 0 Then
            ' Without DownloadFile=Yes, as in the request sent by the UpdateCount script, only the
            ' counting part runs and its script is the whole response.
            If component.Request("DownloadFile", True) = "Yes" Then
                component.Redirect(component.GetDirValue("LibraryDir", True) & component.openNull(dsCount.Tables(0).Rows(0)("FileName")))
            End If
        End If
        dsCount.Dispose()

        USR_Library_Update_Count = strStringBuilder.HTMLsource
    End Function

    ''' <summary>
    ''' Writes the keyword search box unless TopMenu is exactly False, then always appends
    ''' PUB_Library_Search, which returns nothing when neither Keywords nor UserID is posted.
    ''' </summary>
    Public Function USR_Library_Search() As String
        Dim strStringBuilder As New StringBlock

        If component.Request("TopMenu", True) <> "False" Then
            strStringBuilder.Send(component.startForm("library.aspx?DoAction=Search", "frmLibSearch"))
            strStringBuilder.Send("<p align=""center"">")
            ' The box is refilled with the current Keywords, so a results page shows the term that
            ' produced it.
            strStringBuilder.Send(component.LangText("Search") & " " & component.insTextbox("Keywords", "150", "200", component.Request("Keywords", True)) & " " & component.InsButton("Go", "javascript:document.frmLibSearch.submit()") & "</p>")
            strStringBuilder.Send(component.endForm)
        End If
        ' The prefix ends in & because PUB_Library_Search appends Keywords, UserID and the page
        ' number to it for its pager.
        strStringBuilder.Send(PUB_Library_Search("library.aspx?DoAction=Search&"))

        USR_Library_Search = strStringBuilder.HTMLsource
    End Function

    ''' <summary>
    ''' Builds a star-rating form that posts to DoAction=SaveRate. CatID, ListUnder and FileID ride
    ''' along as hidden fields, so USR_Library_Save_Rate can store the rating and link back to the
    ''' same category. When LibraryRatings is not Yes, the Error_Show(200) markup is returned
    ''' instead.
    ''' </summary>
    Public Function USR_Library_Rate() As String
        Dim strStringBuilder As New StringBlock

        If component.Setup(GetModuleID, "LibraryRatings") = "Yes" Then
            strStringBuilder.Send(component.startForm("library.aspx?DoAction=SaveRate", "frmRating"))
            strStringBuilder.Send(component.insHidden("CatID", component.Request("CatID", True)))
            strStringBuilder.Send(component.insHidden("ListUnder", component.Request("ListUnder", True)))
            strStringBuilder.Send(component.insHidden("FileID", component.Request("FileID", True)))
            strStringBuilder.Send("<select name=""UserRating"" class=""Dropdown"">")
            ' Options run from 5 down to 1, so 5 is preselected by HTML's first-option default.
            ' The chosen value is stored as given in LibraryRatings.UserRating.
            strStringBuilder.Send("<option value=""5"">" & component.LangText("5 Stars") & "</option>")
            strStringBuilder.Send("<option value=""4"">" & component.LangText("4 Stars") & "</option>")
            strStringBuilder.Send("<option value=""3"">" & component.LangText("3 Stars") & "</option>")
            strStringBuilder.Send("<option value=""2"">" & component.LangText("2 Stars") & "</option>")
            strStringBuilder.Send("<option value=""1"">" & component.LangText("1 Stars") & "</option>")
            strStringBuilder.Send("</select> " & component.InsButton("Rate", "javascript:document.frmRating.submit()", "", "", "", "", ""))
            strStringBuilder.Send(component.endForm)
        Else
            strStringBuilder.Send(component.Error_Show(200))
        End If

        USR_Library_Rate = strStringBuilder.HTMLsource
    End Function

    ''' <summary>
    '''  Subroutine used to save the files and approve file
    ''' </summary>
    ''' <param name="fromAdmin"> Boolean (True or False) If can only be accesses by administrator(s) </param>
    Public Sub PUB_Library_File_Save(ByVal fromAdmin As Boolean)
        ' Saves the posted library record and its upload, then redirects. The order is: resolve
        ' the stored file name, swap video names for their .flv, choose the return URL, settle the
        ' record ID and write the activity entry, stop for non-admins on another user's record,
        ' write LibrariesFiles, record the upload, run the approval check. A missing .flv
        ' redirects to error.aspx with ErrorID 700 and saves nothing. A record owned by another
        ' user makes the sub return with no write and no redirect.
        Dim objApproval As New clsApproval
        Dim strUniqueID As String = ""
        Dim strReturnTo As String = ""
        Dim fso As New FSOScript.FileSystemObject
        ' For a new file this is the GUID that PUB_Library_Modify gave the uploader; for an edit
        ' it is the stored name. When that exact name is not in LibraryDir, the first file whose
        ' name starts with it is used instead; e.g. a posted abc with abc-clip.mp4 on disk gives
        ' abc-clip.mp4. GetFileName strips any path from the posted value, and with no match
        ' FirstOrDefault's Nothing joined to "" yields an empty name.
        Dim strNewFileName As String = component.Request("FileName", True)
        Dim arrNewFileName() As String
        ' The library's uploader (clsUpload.Library_Upload) saves the file as the form's FileName and the end of the file's own name.
        If strNewFileName <> "" AndAlso Not fso.FileExists(component.GetDirValue("LibraryDir", False) & strNewFileName) Then strNewFileName = IO.Path.GetFileName(Linq.Enumerable.FirstOrDefault(IO.Directory.GetFiles(component.GetDirValue("LibraryDir", False), IO.Path.GetFileName(strNewFileName) & "*")) & "")

        ' A name ending in one of these video endings must already have an .flv with the same base
        ' name in LibraryDir, and the record then stores the .flv name. The test compares the
        ' ending with these lower-case strings, taking five characters for .mpeg and .movi.
        If Microsoft.VisualBasic.Right(strNewFileName, 4) = ".avi" Or Microsoft.VisualBasic.Right(strNewFileName, 5) = ".mpeg" Or Microsoft.VisualBasic.Right(strNewFileName, 4) = ".wmv" Or Microsoft.VisualBasic.Right(strNewFileName, 4) = ".mpg" Or Microsoft.VisualBasic.Right(strNewFileName, 4) = ".asf" Or Microsoft.VisualBasic.Right(strNewFileName, 4) = ".mov" Or Microsoft.VisualBasic.Right(strNewFileName, 5) = ".movi" Or Microsoft.VisualBasic.Right(strNewFileName, 4) = ".mp4" Or Microsoft.VisualBasic.Right(strNewFileName, 4) = ".swf" Then
            ' Split keeps everything before the first dot, so clip.v2.mp4 becomes clip.flv, not
            ' clip.v2.flv.
            arrNewFileName = Split(strNewFileName, ".")
            strNewFileName = arrNewFileName(0) & ".flv"
            If fso.FileExists(component.GetDirValue("LibraryDir", False) & strNewFileName) = False Then
                ' Leaving here means no activity entry, record, upload row or approval check is
                ' written for this post.
                component.Redirect("error.aspx?ErrorID=700")
                Exit Sub
            End If
        End If

        ' Admins return to the manage list of the posted CatID in their portal. Users return to
        ' the category listing with Posted=Y, which USR_Library_Category turns into a success
        ' message.
        If fromAdmin = True Then
            strReturnTo = "/cwadmin/admlibrary.aspx?DoAction=ManageFiles&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&PortalID=" & component.intPortalID
        Else
            strReturnTo = "library.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&Posted=Y"
        End If

        ' Any NewRec other than Y is treated as an edit of the posted FileID. For new files
        ' PUB_Library_Modify already posts a FileID made by GetIdentity, so GetIdentity here runs
        ' only when a new record arrives without one.
        If component.Request("NewRec", True) <> "Y" Then
            strUniqueID = component.Request("FileID", True)
            Call component.Activity_Write("EDITFILE", component.LangText("File has been modified in the file libraries.") & vbNewLine, GetModuleID, strUniqueID)
        Else
            If component.Request("FileID", True) <> "" Then
                strUniqueID = component.Request("FileID", True)
            Else
                strUniqueID = GetIdentity()
            End If
            Call component.Activity_Write("ADDFILE", component.LangText("File has been successfully uploaded in the file libraries.") & vbNewLine, GetModuleID, strUniqueID)
        End If

        ' Non-admins may not overwrite a record that Record_Owned_By_Other reports as held by
        ' someone else. The check comes after the activity entry, so that entry exists even when
        ' nothing is saved.
        If fromAdmin = False AndAlso component.Record_Owned_By_Other("LibrariesFiles", "FileID", strUniqueID) Then Exit Sub

        ' Writes the posted CatID, Field1 to Field4 and PortalID to the LibrariesFiles row keyed
        ' by FileID. Each of the last two arguments lists column names, then |$$|, then values in
        ' the same order, with items split by |%|. The first sets Approved 0 and eDownload to
        ' Val(OfferPrice), so a ticked OfferPrice box (value 1) gives 1 and no box gives 0. The
        ' second sets Downloads 0, FileID, DatePosted (Format_Date style 2) and the session user.
        Call component.UpdateRecord("CatID,Field1,Field2,Field3,Field4,PortalID", "LibrariesFiles", "FileID", strUniqueID, "Approved|%|eDownload|$$|0|%|" & Val(component.Request("OfferPrice", True)), "Downloads|%|FileID|%|DatePosted|%|UserID|$$|0|%|" & strUniqueID & "|%|" & component.Format_Date(Date.Now(), 2) & "|%|" & component.Session_User_ID())

        ' Stores the resolved file name for this module and FileID under LibraryDir. The view
        ' pages and USR_Library_Update_Count later look the name up in Uploads by the same FileID
        ' and module.
        Call component.Upload_Save_Record(GetModuleID, strUniqueID, "LibraryDir", "1", strNewFileName)
        ' Runs only after the record and upload exist, so the approval step sees a complete,
        ' unapproved entry.
        Call objApproval.USR_Approval_Check(GetModuleID, strUniqueID, False)

        ' Every path that gets this far ends in a redirect, so the sub produces no markup of its
        ' own.
        component.Redirect(strReturnTo)
    End Sub

    ''' <summary>
    ''' Stores at most one rating per user and file. When LibraryRatings already has a row for the
    ''' session user and posted FileID, nothing is written and the sorry message is shown. Otherwise
    ''' the posted UserRating is inserted after FixWord, with a new GetIdentity RateID. Both
    ''' outcomes end with a link back to the category given by CatID and ListUnder.
    ''' </summary>
    Public Function USR_Library_Save_Rate() As String
        Dim strStringBuilder As New StringBlock
        Dim strQuery As String = ""
        Dim dsCount As DataSet

        dsCount = New DataSet
        ' The lookup and the insert both key on the session user and the FixWord-treated FileID,
        ' so the check matches what the insert would write.
        dsCount = control.ExecuteSQL(1, "SELECT * FROM LibraryRatings WHERE UserID='" & component.Session_User_ID() & "' AND FileID='" & component.FixWord(component.Request("FileID", True)) & "'")
        If dsCount.Tables(0).Rows.Count <= 0 Then
            ' The rating value is stored as the posted text in quotes; the rating form offers only
            ' 1 to 5.
            control.ExecuteSQL(0, "INSERT INTO LibraryRatings (RateID, UserID, FileID, UserRating) VALUES('" & GetIdentity() & "','" & component.Session_User_ID() & "', '" & component.FixWord(component.Request("FileID", True)) & "', '" & component.FixWord(component.Request("UserRating", True)) & "')")
            strQuery = "Successful"
        Else
            strQuery = "Unsuccessful"
        End If
        dsCount.Dispose()

        ' strQuery carries only the outcome word here, never SQL, and exactly one of the two
        ' messages is sent.
        If strQuery = "Successful" Then strStringBuilder.Send("<p class=""successMsg"">" & component.LangText("Thank you for taking the time to rate a download.") & "</p>")
        If strQuery = "Unsuccessful" Then strStringBuilder.Send("<p class=""errorMsg"">" & component.LangText("Sorry, you have already rated this download.") & "</p>")
        strStringBuilder.Send("<p align=""center"">" & component.insHref("library.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)), "Go Back", , True))

        USR_Library_Save_Rate = strStringBuilder.HTMLsource
    End Function
#End Region

#Region "Admin Functions"

    ''' <summary>
    ''' Admin list of library files that pass the module filter, newest first, one page at a time.
    ''' Each row has a FileID check box inside the FileList form, so the bulk action chosen from the
    ''' filter table applies to every ticked file. Each cell links to the ModifyFile page for its
    ''' row. With no matching files, only a message is returned.
    ''' </summary>
    Public Function ADM_Library_Manage() As String
        Dim strStringBuilder As New StringBlock
        Dim intPage As Integer = 0
        Dim intLoopEnd As Integer = 0
        Dim intLoopNum As Integer = 0
        Dim strModuleLink As String = ""
        Dim intResultsPerPage As Integer = 0
        Dim intTotalPages As Integer = 0
        Dim intTotalResults As Integer = 0
        Dim lngCountApproved As Long = 0
        Dim lngCountNotApproved As Long = 0
        Dim strQuery As String = ""
        Dim strFilterSQL As String = ""
        Dim arrFilter As New ArrayList
        Dim arrValue As New ArrayList
        Dim dsDatabase As DataSet

        ' The clause is built for the Mod. prefix because all three queries alias LibrariesFiles
        ' as Mod.
        strFilterSQL = component.Filter_Where_Clause(GetModuleID, False, "Mod.")
        strStringBuilder.Send(component.Filter_Effect(GetModuleID))

        dsDatabase = New DataSet
        ' The approved and unapproved totals come from two queries that differ only in the
        ' Approved test; each is disposed before the next runs.
        strQuery = "SELECT Mod.FileID FROM LibrariesFiles AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(strFilterSQL & " AND Mod.Approved='1'")
        dsDatabase = control.ExecuteSQL(1, strQuery)
        lngCountApproved = dsDatabase.Tables(0).Rows.Count
        dsDatabase.Dispose()
        strQuery = "SELECT Mod.FileID FROM LibrariesFiles AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(strFilterSQL & " AND Mod.Approved='0'")
        dsDatabase = control.ExecuteSQL(1, strQuery)
        lngCountNotApproved = dsDatabase.Tables(0).Rows.Count
        dsDatabase.Dispose()

        ' The Username subquery finds the poster's name per row without joining Members, so a file
        ' whose user row is gone still appears, with a null Username.
        strQuery = "SELECT Mod.*,(SELECT Username FROM Members WHERE UserID=MOD.UserID) AS Username FROM LibrariesFiles AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(strFilterSQL) & " ORDER BY Mod.DatePosted DESC"
        dsDatabase = control.ExecuteSQL(1, strQuery)
        If dsDatabase.Tables(0).Rows.Count = 0 Then
            strStringBuilder.Send("<p class=""errorMsg"">" & component.LangText("No files have been added.") & "</p>")
        Else
            strStringBuilder.Send(component.startForm("/cwadmin/admlibrary.aspx?PortalID=" & component.intPortalID, "FileList", "post"))
            strStringBuilder.Send(component.Filter_Inputs(GetModuleID))

            ' Labels and values are paired by position in the two lists. ADM_Library_Approve reads
            ' the chosen value from DoAction, treating ApproveFile as approve and anything else as
            ' unapprove.
            arrFilter.Add("Delete files")
            arrValue.Add("DeleteFile")
            arrFilter.Add("Approve files")
            arrValue.Add("ApproveFile")
            arrFilter.Add("Unapprove files")
            arrValue.Add("UnapproveFile")
            arrFilter.Add("Copy to category")
            arrValue.Add("CopyCategory")
            arrFilter.Add("Move to category")
            arrValue.Add("MoveCategory")

            strStringBuilder.Send(component.drawFilterTable(arrFilter, arrValue, "FileList", True))

            strStringBuilder.Send(component.startTable(GetModuleID))
            strStringBuilder.Send(component.drawTitleBar("Manage Files", 5))
            strStringBuilder.Send(component.startRow())
            strStringBuilder.Send(component.drawColumn(1, , component.insCheckbox("checkall", "1", "", "", " onclick=""checkAll(this.form);"""), True))
            strStringBuilder.Send(component.drawColumn(2, , "Date Posted", True))
            strStringBuilder.Send(component.drawColumn(3, , "Username", True))
            strStringBuilder.Send(component.drawColumn(4, , "Program / Title", True))
            strStringBuilder.Send(component.drawColumn(5, , "Approved", True))
            strStringBuilder.Send(component.endRow())

            ' Paging is shared with the public listings and the search. intResultsPerPage is k =
            ' RecPerAPage minus one, and page n starts at n*k - k + n - 1, which equals
            ' (n-1)*RecPerAPage. With RecPerAPage 10, page 1 covers rows 0 to 9, page 2 rows 10 to
            ' 19 and page 3 rows 20 to 29. A missing, zero or negative Page becomes page 1.
            intPage = Val(component.Request("Page", True))
            ' k is the distance from a page's first row index to its last, not a row count. A
            ' missing or zero RecPerAPage gives -1; page 1 then ends at -1, so its loop draws no
            ' rows.
            intResultsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intTotalResults = dsDatabase.Tables(0).Rows.Count
            If intResultsPerPage <> 0 Then intTotalPages = intTotalResults / intResultsPerPage
            If (intTotalResults Mod 20) <> 0 Then
                intTotalPages = intTotalPages
            End If

            If intPage <= 1 Then
                intLoopNum = 0
                intPage = 1
            Else
                intLoopNum = (intPage * intResultsPerPage) - intResultsPerPage + intPage - 1
            End If

            intLoopEnd = intLoopNum + intResultsPerPage
            ' Clamps the last page: with 25 rows, page 3 would end at 29 and is cut to 24. When
            ' the total equals the computed end, e.g. 19 rows on page 2 ending at 19, this test
            ' does not fire, and the Exit For below stops at index 19 instead.
            If intTotalResults < intLoopEnd Then intLoopEnd = intTotalResults - 1

            ' intCounter is raised before each row, so the first data row gets 2. It is the row
            ' number handed to startRow and drawColumn.
            Dim intCounter As Integer = 1
            For intLoopNum = intLoopNum To intLoopEnd
                ' Catches the index that the clamp above lets reach Rows.Count when the total
                ' equals the computed end.
                If dsDatabase.Tables(0).Rows.Count = intLoopNum Then Exit For
                intCounter = intCounter + 1

                ' The edit link carries FileID, CatID, the current filter query string and the
                ' portal, so the filter travels with the edit request.
                strModuleLink = "/cwadmin/admlibrary.aspx?DoAction=ModifyFile&FileID=" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("FileID")) & "&CatID=" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("CatID")) & component.Filter_QueryString(GetModuleID) & "&PortalID=" & component.intPortalID

                strStringBuilder.Send(component.startRow(intCounter, , ""))
                strStringBuilder.Send(component.drawColumn(1, intCounter, component.insCheckbox("FileID", component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("FileID")), "", "", "")))
                strStringBuilder.Send(component.drawColumn(2, intCounter, component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("DatePosted")), , , , strModuleLink, , , , True))
                strStringBuilder.Send(component.drawColumn(3, intCounter, component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Username")), , , , strModuleLink, , , , True))
                strStringBuilder.Send(component.drawColumn(4, intCounter, component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Field1")), , , , strModuleLink, , , , True))
                strStringBuilder.Send(component.drawColumn(5, intCounter, IIf(component.openBoolean(dsDatabase.Tables(0).Rows(intLoopNum)("Approved")) = False, component.LangText("No"), component.LangText("Yes")), , , , strModuleLink, , , , True))
                strStringBuilder.Send(component.endRow())
            Next

            strStringBuilder.Send(component.endTable())
            strStringBuilder.Send(component.endForm)

            ' PageList gets the same total, per-page figure and page as the loop. Its link keeps
            ' the filter, so later pages stay filtered.
            strStringBuilder.Send(component.PageList(intTotalResults, intResultsPerPage, intPage, "/cwadmin/admlibrary.aspx?DoAction=ManageFiles&PortalID=" & component.intPortalID & component.Filter_QueryString(GetModuleID, False) & "&"))
        End If
        dsDatabase.Dispose()

        ADM_Library_Manage = strStringBuilder.HTMLsource
    End Function

    ''' <summary>
    ''' Sets Approved for every FileID in the post. Several ticked FileID boxes arrive as one
    ''' comma-joined value, which Split breaks apart. DoAction ApproveFile writes 1; any other
    ''' action, such as UnapproveFile, writes 0. An empty FileID still splits into one element, so
    ''' one UPDATE runs against an empty ID.
    ''' </summary>
    Public Sub ADM_Library_Approve()
        Dim arrFileID() As String = Nothing
        Dim intLoopNum As Integer

        arrFileID = Split(component.Request("FileID", True), ",")
        For intLoopNum = 0 To UBound(arrFileID)
            If component.Request("DoAction", True) = "ApproveFile" Then
                control.ExecuteSQL(0, "UPDATE LibrariesFiles SET Approved='1' WHERE FileID='" & component.FixWord(arrFileID(intLoopNum)) & "'")
            Else
                control.ExecuteSQL(0, "UPDATE LibrariesFiles SET Approved='0' WHERE FileID='" & component.FixWord(arrFileID(intLoopNum)) & "'")
            End If
        Next
    End Sub

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Lists approved audio files of the requested CatID, newest first, one page at a time, with
    ''' the same paging as ADM_Library_Manage. A file qualifies when it sits in the current portal
    ''' or its category is shared. Each entry shows Album - Song Title (Field2 - Field1), an
    ''' optional rating form, the count, the Field3 description, a Download or Play Audio link and
    ''' the poster's profile link.
    ''' </summary>
    Public Function PUB_Library_Get_Audio() As String
        Dim strStringBuilder As New StringBlock
        Dim intPage As Integer = 0
        Dim intLoopEnd As Integer = 0
        Dim intLoopNum As Integer = 0
        Dim intResultsPerPage As Integer = 0
        Dim intTotalPages As Integer = 0
        Dim intTotalResults As Integer = 0
        Dim strDownloadAudio As String
        Dim strFileID As String = ""
        Dim strLink As String = ""
        Dim strTarget As String = ""
        Dim strProfileSharingApp As String
        Dim dsDatabase As DataSet

        ' Read once before the loop, this decides link address, link text, window target and
        ' counter wording for every row. Yes downloads and says Downloaded; anything else plays
        ' and says Played.
        strDownloadAudio = component.Setup(GetModuleID, "LibraryDownload")
        ' The CNRREnable setting switches the star display and rating form on each row.
        strProfileSharingApp = component.Setup(8, "CNRREnable")

        'RESULT SET
        dsDatabase = New DataSet
        ' AND binds tighter than OR, so the final condition reads (same CatID and current portal)
        ' or (same CatID and a shared category). Upload_SQL_Select adds the upload's FileName
        ' column for each FileID.
        dsDatabase = control.ExecuteSQL(1, "SELECT FL.UserID,FL.CatID,FL.Downloads,FL.FileID,FL.Field1,FL.Field2,FL.Field3,FL.Field4,FL.DatePosted,M.Username,Cat.ListUnder," & component.Upload_SQL_Select("FL.FileID", GetModuleID, "1", "FileName") & " FROM LibrariesFiles AS FL, Members AS M, Categories AS Cat WHERE FL.UserID=M.UserID AND FL.CatID=CAT.CatID AND FL.Approved='1' AND (FL.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND FL.PortalID='" & component.intPortalID & "' OR FL.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='1') ORDER BY DatePosted DESC")

        intPage = Val(component.Request("Page", True))

        intResultsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        intTotalResults = dsDatabase.Tables(0).Rows.Count
        If intResultsPerPage <> 0 Then intTotalPages = intTotalResults / intResultsPerPage
        If (intTotalResults Mod 20) <> 0 Then
            intTotalPages = intTotalPages
        End If

        ' Same paging as ADM_Library_Manage: page n starts at (n-1)*RecPerAPage, and Page values
        ' of 1 or less mean the first page.
        If intPage <= 1 Then
            intLoopNum = 0
            intPage = 1
        Else
            intLoopNum = (intPage * intResultsPerPage) - intResultsPerPage + intPage - 1
        End If

        intLoopEnd = intLoopNum + intResultsPerPage
        ' With 25 files and RecPerAPage 10, page 3 ends at 29 and is cut to 24. An empty result
        ' gives -1, and the row check below skips the loop anyway.
        If intTotalResults < intLoopEnd Then intLoopEnd = intTotalResults - 1

        'DISPLAY DOWNLOADS
        If dsDatabase.Tables(0).Rows.Count > 0 Then
            For intLoopNum = intLoopNum To intLoopEnd
                ' Stops when the index reaches Rows.Count, which the clamp above allows when the
                ' total equals the computed end.
                If dsDatabase.Tables(0).Rows.Count = intLoopNum Then Exit For
                strFileID = component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("FileID"))

                If strDownloadAudio = "Yes" Then
                    strLink = "library.aspx?DoAction=UpdateCount&FileID=" & clsEncoding.UrlEncode(strFileID) & "&DownloadFile=Yes"
                    ' strTarget is set only in download mode and never cleared, which holds up
                    ' because the mode is fixed for the whole page.
                    strTarget = "_blank"
                Else
                    ' The file ID is URL-encoded in both link forms of this listing.
                    strLink = "library.aspx?DoAction=ViewAudio&FileID=" & clsEncoding.UrlEncode(strFileID)
                End If

                strStringBuilder.Send("<table width=""100%"" align=""center"" class=""Table"">")
                strStringBuilder.Send("<tr class=""TableHeader"">")
                strStringBuilder.Send("<td><table width=""96%"" border=""0"" cellpadding=""1"" cellspacing=""0""><tr class=""TableHeader"">")
                strStringBuilder.Send("<td width=""33%"" valign=""top""><b>" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Field2")) & " - " & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Field1")) & "</b></td>")
                strStringBuilder.Send("<td width=""50%"" valign=""top"" align=""center"" nowrap=""nowrap"">")
                ' Each row opens its own frmRating form posting to rating.aspx. The stars appear
                ' whenever CNRREnable is Yes; the hidden fields, dropdown and Rate It button
                ' appear only while Rating_Check returns False for this file.
                strStringBuilder.Send(component.startForm("rating.aspx?DoAction=SaveRating", "frmRating"))
                If strProfileSharingApp = "Yes" Then
                    strStringBuilder.Send("<b>" & component.LangText("Rated:") & " " & component.Rating_Stars(GetModuleID, strFileID) & " ")
                    If component.Rating_Check(GetModuleID, strFileID) = False And strProfileSharingApp = "Yes" Then
                        strStringBuilder.Send(component.insHidden("FileID", strFileID))
                        strStringBuilder.Send(component.insHidden("CatID", component.Request("CatID", True)))
                        strStringBuilder.Send(component.insHidden("ListUnder", component.Request("ListUnder", True)))
                        strStringBuilder.Send(component.Rating_Dropdown())
                        strStringBuilder.Send(" " & component.InsButton("Rate It", "javascript:document.frmRating.submit()"))
                    End If
                End If
                strStringBuilder.Send(component.endForm)
                strStringBuilder.Send("</td>")
                ' The span fcount<FileID> is the element the UpdateCount response rewrites. Counts
                ' below 2 use time, so 0 and 1 read time and 2 or more read times.
                strStringBuilder.Send("<td width=""33%"" valign=""top"" align=""right""><b>" & IIf(strDownloadAudio = "Yes", component.LangText("Downloaded"), component.LangText("Played")) & " <span id=""fcount" & strFileID & """>" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Downloads")) & "</span> " & IIf(Val(component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Downloads"))) < 2, component.LangText("time"), component.LangText("times")) & "</b></td>")
                strStringBuilder.Send("</tr></table></td>")
                strStringBuilder.Send("</tr><tr class=""TableBody1"">")
                strStringBuilder.Send("<td>" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Field3")) & "</a>")
                strStringBuilder.Send("<table width=""96%"" border=""0"" cellpadding=""1"" cellspacing=""0""><tr class=""TableBody1"">")
                strStringBuilder.Send("<td valign=""top""><b>" & component.insHref(strLink, IIf(strDownloadAudio = "Yes", "Download", "Play Audio"), strTarget, True) & "</b></td>")
                strStringBuilder.Send("<td align=""right"" valign=""top""><b>" & component.LangText("Posted By:") & "</b> ")
                strStringBuilder.Send(component.insHref("userinfo.aspx?UserID=" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("UserID")), component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Username")), , False, , , , , , True))
                strStringBuilder.Send("</div></td></tr></table></td>")
                strStringBuilder.Send("</tr>")
                strStringBuilder.Send("</table><br/>")
            Next
        End If
        dsDatabase.Dispose()

        ' The pager is written even for an empty category. Its link keeps CatID and ListUnder, so
        ' later pages list the same category.
        strStringBuilder.Send(component.PageList(intTotalResults, intResultsPerPage, intPage, "library.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&", ""))

        PUB_Library_Get_Audio = strStringBuilder.HTMLsource
    End Function

    ''' <summary>
    ''' Lists approved videos of the requested CatID like the audio listing, titled by Field1. With
    ''' LibraryDownload Yes, the link downloads through UpdateCount in a new window. Otherwise it
    ''' points at ViewVideo, and its click handler toggles the link text between Play Movie and Stop
    ''' Movie, shows or hides the row's player div, and calls UpdateCount each time it switches to
    ''' Stop Movie.
    ''' </summary>
    Public Function PUB_Library_Get_Video() As String
        Dim strStringBuilder As New StringBlock
        Dim intPage As Integer = 0
        Dim intLoopEnd As Integer = 0
        Dim intLoopNum As Integer = 0
        Dim intResultsPerPage As Integer = 0
        Dim intTotalPages As Integer = 0
        Dim intTotalResults As Integer = 0
        Dim strDownloadVideo As String
        Dim strFileID As String = ""
        Dim strLink As String = ""
        Dim strTarget As String = ""
        Dim strProfileSharingApp As String
        Dim dsDatabase As DataSet

        strDownloadVideo = component.Setup(GetModuleID, "LibraryDownload")
        strProfileSharingApp = component.Setup(8, "CNRREnable")

        'RESULT SET
        dsDatabase = New DataSet
        ' Same portal-or-shared condition as the audio listing, ordered explicitly by
        ' FL.DatePosted.
        dsDatabase = control.ExecuteSQL(1, "SELECT Cat.ListUnder,FL.CatID,FL.UserID,FL.Downloads,FL.FileID,FL.Field1,FL.Field2,FL.Field3,FL.Field4,FL.DatePosted,M.Username," & component.Upload_SQL_Select("FL.FileID", GetModuleID, "1", "FileName") & " FROM LibrariesFiles AS FL, Members AS M, Categories AS Cat WHERE FL.UserID=M.UserID AND FL.CatID=CAT.CatID AND FL.Approved='1' AND (FL.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND FL.PortalID='" & component.intPortalID & "' OR FL.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='1') ORDER BY FL.DatePosted DESC")

        intPage = Val(component.Request("Page", True))

        intResultsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        intTotalResults = dsDatabase.Tables(0).Rows.Count
        If intResultsPerPage <> 0 Then intTotalPages = intTotalResults / intResultsPerPage
        If (intTotalResults Mod 20) <> 0 Then
            intTotalPages = intTotalPages
        End If

        If intPage <= 1 Then
            intLoopNum = 0
            intPage = 1
        Else
            intLoopNum = (intPage * intResultsPerPage) - intResultsPerPage + intPage - 1
        End If

        intLoopEnd = intLoopNum + intResultsPerPage
        If intTotalResults < intLoopEnd Then intLoopEnd = intTotalResults - 1

        'DISPLAY DOWNLOADS
        If dsDatabase.Tables(0).Rows.Count > 0 Then
            For intLoopNum = intLoopNum To intLoopEnd
                If dsDatabase.Tables(0).Rows.Count = intLoopNum Then Exit For
                strFileID = component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("FileID"))

                strStringBuilder.Send("<table width=""100%"" align=""center"" class=""Table"">")
                strStringBuilder.Send("<tr class=""TableHeader"">")
                strStringBuilder.Send("<td><table width=""96%"" border=""0"" cellpadding=""1"" cellspacing=""0""><tr class=""TableHeader"">")
                strStringBuilder.Send("<td width=""33%"" valign=""top""><b>" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Field1")) & "</b></td>")
                strStringBuilder.Send("<td width=""50%"" valign=""top"" align=""center"" nowrap=""nowrap"">")
                strStringBuilder.Send(component.startForm("rating.aspx?DoAction=SaveRating", "frmRating"))
                If strProfileSharingApp = "Yes" Then
                    strStringBuilder.Send("<b>" & component.LangText("Rated:") & " " & component.Rating_Stars(GetModuleID, strFileID) & " ")
                    If component.Rating_Check(GetModuleID, strFileID) = False And strProfileSharingApp = "Yes" Then
                        strStringBuilder.Send(component.insHidden("FileID", strFileID))
                        strStringBuilder.Send(component.insHidden("CatID", component.Request("CatID", True)))
                        strStringBuilder.Send(component.insHidden("ListUnder", component.Request("ListUnder", True)))
                        strStringBuilder.Send(component.Rating_Dropdown())
                        strStringBuilder.Send(" " & component.InsButton("Rate It", "javascript:document.frmRating.submit()"))
                    End If
                End If
                strStringBuilder.Send(component.endForm)
                strStringBuilder.Send("</td>")
                ' Unlike the audio listing, times is used for every count, including 1.
                strStringBuilder.Send("<td width=""33%"" valign=""top"" align=""right""><b>" & IIf(strDownloadVideo = "Yes", component.LangText("Downloaded"), component.LangText("Played")) & " <span id=""fcount" & strFileID & """>" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Downloads")) & "</span> " & component.LangText("times") & "</b></td>")
                strStringBuilder.Send("</tr></table></td>")
                strStringBuilder.Send("</tr><tr class=""TableBody1"">")
                strStringBuilder.Send("<td>" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Field3")) & "</a><br/>")
                strStringBuilder.Send("<table width=""96%"" border=""0"" cellpadding=""1"" cellspacing=""0""><tr class=""TableBody1"">")
                If strDownloadVideo = "Yes" Then
                    ' The file ID goes into these links as stored, without URL-encoding.
                    strLink = "library.aspx?DoAction=UpdateCount&FileID=" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("FileID")) & "&DownloadFile=Yes"
                    strTarget = "_blank"
                Else
                    strLink = "library.aspx?DoAction=ViewVideo&FileID=" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("FileID"))
                End If
                ' The handler uses the element IDs play<FileID> and player<FileID>, both built
                ' from this row's FileID, so each link toggles only its own player.
                strStringBuilder.Send("<td valign=""top""><b>" & component.insHref(strLink, IIf(strDownloadVideo = "Yes", "Download Movie", "Play Movie"), strTarget, True, , "if(document.getElementById('play" & strFileID & "').innerHTML=='" & component.LangText("Play Movie") & "'){document.getElementById('play" & strFileID & "').innerHTML='" & component.LangText("Stop Movie") & "';UpdateCount('" & strFileID & "');document.getElementById('player" & strFileID & "').style.display='';}else{document.getElementById('play" & strFileID & "').innerHTML='" & component.LangText("Play Movie") & "';document.getElementById('player" & strFileID & "').style.display='none';}", "play" & strFileID) & "</b>")
                strStringBuilder.Send("<div id=""player" & strFileID & """ style=""display:none""></div></td>")
                strStringBuilder.Send("<td align=""right"" valign=""top""><b>" & component.LangText("Username") & "</b> ")
                strStringBuilder.Send(component.insHref("userinfo.aspx?UserID=" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("UserID")), component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Username")), , False, , , , , , True))
                strStringBuilder.Send("</div></td></tr></table></td>")
                strStringBuilder.Send("</tr>")
                strStringBuilder.Send("</table><br/>")
            Next
        End If
        dsDatabase.Dispose()

        strStringBuilder.Send(component.PageList(intTotalResults, intResultsPerPage, intPage, "library.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&", ""))

        PUB_Library_Get_Video = strStringBuilder.HTMLsource
    End Function

    ''' <summary>
    ''' Lists approved documents of the requested CatID, newest first, one page at a time. Each
    ''' entry has a title row, download count, formatted date, optional rating form, the Field3
    ''' description and a Download Now link. The link opens UpdateCount with DownloadFile=Yes in a
    ''' new window, and its click handler also calls UpdateCount for the row.
    ''' </summary>
    Public Function PUB_Library_Get_Document() As String
        Dim strStringBuilder As New StringBlock
        Dim intPage As Integer = 0
        Dim intLoopEnd As Integer = 0
        Dim intLoopNum As Integer = 0
        Dim intResultsPerPage As Integer = 0
        Dim intTotalPages As Integer = 0
        Dim intTotalResults As Integer = 0
        Dim strFileID As String = ""
        Dim strProfileSharingApp As String
        Dim dsDatabase As DataSet

        strProfileSharingApp = component.Setup(8, "CNRREnable")

        dsDatabase = New DataSet
        ' No upload column is selected because the download goes through UpdateCount, which looks
        ' the file up in Uploads itself.
        dsDatabase = control.ExecuteSQL(1, "SELECT FL.CatID,Cat.ListUnder,FL.UserID,FL.Downloads,FL.FileID,FL.Field1,FL.Field2,FL.Field3,FL.Field4,FL.DatePosted,M.Username FROM LibrariesFiles AS FL, Members AS M, Categories AS Cat WHERE FL.UserID=M.UserID AND FL.CatID=CAT.CatID AND FL.Approved='1' AND (FL.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND FL.PortalID='" & component.intPortalID & "' OR FL.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='1') ORDER BY DatePosted DESC")

        intPage = Val(component.Request("Page", True))

        intResultsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        intTotalResults = dsDatabase.Tables(0).Rows.Count
        If intResultsPerPage <> 0 Then intTotalPages = intTotalResults / intResultsPerPage
        If (intTotalResults Mod 20) <> 0 Then
            intTotalPages = intTotalPages
        End If

        If intPage <= 1 Then
            intLoopNum = 0
            intPage = 1
        Else
            intLoopNum = (intPage * intResultsPerPage) - intResultsPerPage + intPage - 1
        End If

        intLoopEnd = intLoopNum + intResultsPerPage
        If intTotalResults < intLoopEnd Then intLoopEnd = intTotalResults - 1

        If dsDatabase.Tables(0).Rows.Count > 0 Then
            For intLoopNum = intLoopNum To intLoopEnd
                If dsDatabase.Tables(0).Rows.Count = intLoopNum Then Exit For
                strFileID = component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("FileID"))

                strStringBuilder.Send("<table width=""100%"" align=""center"" class=""Table"">")
                strStringBuilder.Send("<tr class=""TableTitle"">")
                strStringBuilder.Send("<td>&nbsp;&nbsp;&nbsp;<b>" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Field1")) & "</b></td>")
                strStringBuilder.Send("</tr><tr class=""TableHeader"">")
                strStringBuilder.Send("<td><table width=""96%"" border=""0"" cellpadding=""1"" cellspacing=""0""><tr class=""TableHeader"">")
                ' The fcount<FileID> span is what the UpdateCount response script rewrites after a
                ' counted download.
                strStringBuilder.Send("<td width=""33%"" valign=""top""><b>" & component.LangText("Downloads:") & "</b> <span id=""fcount" & strFileID & """>" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Downloads")) & "</span></td>")
                ' Format_Date receives the stored DatePosted text with arguments 1, 1, the same
                ' form used by the image and software listings and the newest-files box.
                strStringBuilder.Send("<td width=""33%"" valign=""top"" align=""center""><b>" & component.LangText("Date Posted") & "</b> " & component.Format_Date(component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("DatePosted")), 1, 1) & "</td>")
                strStringBuilder.Send("<td width=""50%"" valign=""top"" align=""center"" nowrap=""nowrap"">")
                strStringBuilder.Send(component.startForm("rating.aspx?DoAction=SaveRating", "frmRating"))
                If strProfileSharingApp = "Yes" Then
                    strStringBuilder.Send("<b>" & component.LangText("Rated:") & "</b> " & component.Rating_Stars(GetModuleID, strFileID) & " ")
                    If component.Rating_Check(GetModuleID, strFileID) = False And strProfileSharingApp = "Yes" Then
                        strStringBuilder.Send(component.insHidden("FileID", strFileID))
                        strStringBuilder.Send(component.insHidden("CatID", component.Request("CatID", True)))
                        strStringBuilder.Send(component.insHidden("ListUnder", component.Request("ListUnder", True)))
                        strStringBuilder.Send(component.Rating_Dropdown())
                        strStringBuilder.Send(" " & component.InsButton("Rate It", "javascript:document.frmRating.submit()"))
                    End If
                End If
                strStringBuilder.Send(component.endForm)
                strStringBuilder.Send("</td></tr></table></td>")
                strStringBuilder.Send("</tr><tr class=""TableBody1"">")
                strStringBuilder.Send("<td>" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Field3")) & "<br/>")
                strStringBuilder.Send("<table width=""96%"" border=""0"" cellpadding=""1"" cellspacing=""0"">")
                strStringBuilder.Send("<tr class=""TableBody1"">")
                ' ListUnder is taken from row 0 for every row. That gives the right value because
                ' the query limits all rows to one CatID and so joins a single Categories row.
                strStringBuilder.Send("<td valign=""top""><b>" & component.insHref("library.aspx?DoAction=UpdateCount&DownloadFile=Yes&FileID=" & clsEncoding.UrlEncode(strFileID) & "&CatID=" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("CatID")) & "&ListUnder=" & component.openNull(dsDatabase.Tables(0).Rows(0)("ListUnder")), "Download Now", "_blank", True, , "UpdateCount('" & strFileID & "')", , , , True) & "</b></td>")
                strStringBuilder.Send("<td align=""right""><b>" & component.LangText("Posted By:") & "</b> ")
                strStringBuilder.Send(component.insHref("userinfo.aspx?UserID=" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("UserID")), component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Username")), , False, , , , , , True))
                strStringBuilder.Send("</td></tr>")
                strStringBuilder.Send("</table></td>")
                strStringBuilder.Send("</tr>")
                strStringBuilder.Send("</table><br/>")
            Next
        End If
        dsDatabase.Dispose()

        strStringBuilder.Send(component.PageList(intTotalResults, intResultsPerPage, intPage, "library.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&", ""))

        PUB_Library_Get_Document = strStringBuilder.HTMLsource
    End Function

    ''' <summary>
    ''' Lists approved images of the requested CatID, newest first, one page at a time. Each entry
    ''' has a thumbnail, an Open Image link to the full file, caption, date, poster and download
    ''' count, plus a rating cell when CNRREnable is Yes.
    ''' </summary>
    Public Function PUB_Library_Get_Image() As String
        Dim strStringBuilder As New StringBlock
        Dim intPage As Integer = 0
        Dim intLoopEnd As Integer = 0
        Dim intLoopNum As Integer = 0
        Dim intResultsPerPage As Integer = 0
        Dim intTotalPages As Integer = 0
        Dim intTotalResults As Integer = 0
        Dim strFileID As String = ""
        Dim strProfileSharingApp As String
        Dim dsDatabase As DataSet

        strProfileSharingApp = component.Setup(8, "CNRREnable")

        If component.Request("Page", True) <> "" Then intPage = Val(component.Request("Page", True)) Else intPage = 1

        dsDatabase = New DataSet
        ' Upload_SQL_Select supplies FileName, which this listing needs for both the thumbnail and
        ' the full-size link.
        dsDatabase = control.ExecuteSQL(1, "SELECT FL.CatID,Cat.ListUnder,FL.UserID,FL.Downloads,FL.FileID,FL.Field1,FL.Field2,FL.Field3,FL.Field4,FL.DatePosted,M.Username," & component.Upload_SQL_Select("FL.FileID", GetModuleID, "1", "FileName") & " FROM LibrariesFiles AS FL, Members AS M, Categories AS Cat WHERE FL.UserID=M.UserID AND FL.CatID=CAT.CatID AND FL.Approved='1' AND (FL.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND FL.PortalID='" & component.intPortalID & "' OR FL.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='1') ORDER BY FL.DatePosted DESC")

        ' This second read of Page is the one the paging uses, so a missing Page gives 0 and is
        ' then treated as page 1.
        intPage = Val(component.Request("Page", True))

        intResultsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        intTotalResults = dsDatabase.Tables(0).Rows.Count
        If intResultsPerPage <> 0 Then intTotalPages = intTotalResults / intResultsPerPage
        If (intTotalResults Mod 20) <> 0 Then
            intTotalPages = intTotalPages
        End If

        If intPage <= 1 Then
            intLoopNum = 0
            intPage = 1
        Else
            intLoopNum = (intPage * intResultsPerPage) - intResultsPerPage + intPage - 1
        End If

        intLoopEnd = intLoopNum + intResultsPerPage
        If intTotalResults < intLoopEnd Then intLoopEnd = intTotalResults - 1

        'DISPLAY DOWNLOADS
        If dsDatabase.Tables(0).Rows.Count > 0 Then
            For intLoopNum = intLoopNum To intLoopEnd
                If dsDatabase.Tables(0).Rows.Count = intLoopNum Then Exit For
                strFileID = component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("FileID"))

                strStringBuilder.Send("<table align=""center"" width=""80%"" class=""Table"" cellpadding=""0"" cellspacing=""0"">")
                strStringBuilder.Send("<tr class=""TableBody1"">")
                ' The thumbnail URL is the LibraryDir URL plus thumb_ plus the stored file name,
                ' with the caption as its alternate text.
                strStringBuilder.Send("<td><table cellpadding=""2"" cellspacing=""1""><tr><td width=""98"" align=""center"" valign=""top"">" & component.insImage("" & component.GetDirValue("LibraryDir", True) & "thumb_" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("FileName")), component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Field1")), "", "", False) & "<br/>")
                ' The full image is linked under /library/ on the master domain and marked
                ' lightbox. Its click handler calls UpdateCount, which is how an image view gets
                ' counted.
                strStringBuilder.Send("" & component.insHref(component.GetMasterDomain() & "/library/" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("FileName")), "Open Image", "", True, , "UpdateCount('" & strFileID & "');", , , , True, "lightbox") & "</td>")
                strStringBuilder.Send("<td width=""190"" valign=""top""><b>" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Field1")) & "</b><br/>")
                strStringBuilder.Send("<b>" & component.LangText("Date Posted") & "</b> " & component.Format_Date(component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("DatePosted")), 1, 1) & "<br/>")
                strStringBuilder.Send("<b>" & component.LangText("Username") & "</b> ")
                strStringBuilder.Send(component.insHref("userinfo.aspx?UserID=" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("UserID")), component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Username")), , False, , , , , , True))
                strStringBuilder.Send("<br/>")
                strStringBuilder.Send("<b>" & component.LangText("Downloads:") & " <span id=""fcount" & strFileID & """>" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Downloads")) & "</span></b></td>")
                strStringBuilder.Send("</tr></table></td>")
                ' Without CNRREnable Yes, the row gets no rating cell at all, not an empty one.
                If strProfileSharingApp = "Yes" Then
                    strStringBuilder.Send("<td width=""50%"" valign=""top"" align=""right"" nowrap=""nowrap"">")
                    strStringBuilder.Send(component.startForm("rating.aspx?DoAction=SaveRating", "frmRating"))
                    strStringBuilder.Send("<b>" & component.LangText("Rated:") & "</b> " & component.Rating_Stars(GetModuleID, strFileID) & "<br/>")
                    If component.Rating_Check(GetModuleID, strFileID) = False And strProfileSharingApp = "Yes" Then
                        strStringBuilder.Send(component.insHidden("FileID", strFileID))
                        strStringBuilder.Send(component.insHidden("CatID", component.Request("CatID", True)))
                        strStringBuilder.Send(component.insHidden("ListUnder", component.Request("ListUnder", True)))
                        strStringBuilder.Send(component.Rating_Dropdown())
                        strStringBuilder.Send(" " & component.InsButton("Rate It", "javascript:document.frmRating.submit()"))
                    End If
                    strStringBuilder.Send(component.endForm)
                    strStringBuilder.Send("</td>")
                End If
                strStringBuilder.Send("</tr>")
                strStringBuilder.Send("</table><br/>")
            Next
        End If
        dsDatabase.Dispose()

        strStringBuilder.Send(component.PageList(intTotalResults, intResultsPerPage, intPage, "library.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&"))

        PUB_Library_Get_Image = strStringBuilder.HTMLsource
    End Function

    ''' <summary>
    ''' Lists approved programs of the requested CatID, newest first, one page at a time. Each entry
    ''' shows name, optional version (Field2), price (Field4), downloads, date, rating form,
    ''' description and a Download Now link. Unlike the other listings, each rating form gets its
    ''' own name, and the pager is written only when the category has rows.
    ''' </summary>
    Public Function PUB_Library_Get_Software() As String
        Dim strStringBuilder As New StringBlock
        Dim intPage As Integer = 0
        Dim intLoopEnd As Integer = 0
        Dim intLoopNum As Integer = 0
        Dim intResultsPerPage As Integer = 0
        Dim intTotalPages As Integer = 0
        Dim intTotalResults As Integer = 0
        Dim strFileID As String = ""
        Dim strProfileSharingApp As String
        Dim dsDatabase As DataSet

        strProfileSharingApp = component.Setup(8, "CNRREnable")

        dsDatabase = New DataSet
        dsDatabase = control.ExecuteSQL(1, "SELECT FL.CatID,Cat.ListUnder,FL.UserID,FL.Downloads,FL.FileID,FL.Field1,FL.Field2,FL.Field3,FL.Field4,FL.DatePosted,M.Username FROM LibrariesFiles AS FL, Members AS M, Categories AS Cat WHERE FL.UserID=M.UserID AND FL.CatID=CAT.CatID AND FL.Approved='1' AND (FL.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND FL.PortalID='" & component.intPortalID & "' OR FL.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='1') ORDER BY DatePosted DESC")

        intPage = Val(component.Request("Page", True))

        intResultsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        intTotalResults = dsDatabase.Tables(0).Rows.Count
        If intResultsPerPage <> 0 Then intTotalPages = intTotalResults / intResultsPerPage
        If (intTotalResults Mod 20) <> 0 Then
            intTotalPages = intTotalPages
        End If

        If intPage <= 1 Then
            intLoopNum = 0
            intPage = 1
        Else
            intLoopNum = (intPage * intResultsPerPage) - intResultsPerPage + intPage - 1
        End If

        intLoopEnd = intLoopNum + intResultsPerPage
        If intTotalResults < intLoopEnd Then intLoopEnd = intTotalResults - 1

        If dsDatabase.Tables(0).Rows.Count > 0 Then
            For intLoopNum = intLoopNum To intLoopEnd
                If dsDatabase.Tables(0).Rows.Count = intLoopNum Then Exit For
                strFileID = component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("FileID"))

                strStringBuilder.Send("<table width=""100%"" align=""center"" class=""Table"">")
                strStringBuilder.Send("<tr class=""TableTitle"">")
                strStringBuilder.Send("<td><table width=""96%"" border=""0"" cellpadding=""0"" cellspacing=""0"" align=""center""><tr><td width=""33%"" valign=""top""><b>" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Field1")) & "</b></td>")
                strStringBuilder.Send("<td width=""33%"" valign=""top"" align=""center"">")
                ' An empty Field2 leaves the version cell blank rather than showing an empty
                ' Version label.
                If component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Field2")) <> "" Then
                    strStringBuilder.Send("<b>" & component.LangText("Version") & "</b> " & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Field2")))
                End If
                strStringBuilder.Send("</td>")
                ' A Field4 of "0" or empty shows Free. Any other text goes to Format_Currency, so
                ' a stored 0.00 is not caught by this test and is formatted as a price.
                If component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Field4")) <> "0" And component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Field4")) <> "" Then
                    strStringBuilder.Send("<td width=""33%"" valign=""top"" align=""right""><b>" & component.LangText("Price") & "</b> " & component.Format_Currency(component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Field4"))) & "</td>")
                Else
                    strStringBuilder.Send("<td width=""33%"" valign=""top"" align=""right""><b>" & component.LangText("Price") & "</b> " & component.LangText("Free") & "</td>")
                End If
                strStringBuilder.Send("</tr></table></td>")
                strStringBuilder.Send("</tr><tr class=""TableHeader"">")
                strStringBuilder.Send("<td><table width=""96%"" border=""0"" cellpadding=""1"" cellspacing=""0""><tr class=""TableHeader""><td width=""33%"" valign=""top""><b>" & component.LangText("Downloads:") & "</b> <span id=""fcount" & strFileID & """>" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Downloads")) & "</span></td>")
                strStringBuilder.Send("<td width=""33%"" valign=""top"" align=""center""><b>" & component.LangText("Date Posted") & "</b> " & component.Format_Date(component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("DatePosted")), 1, 1) & "</td>")
                strStringBuilder.Send("<td width=""50%"" valign=""top"" align=""center"" nowrap=""nowrap"">")
                ' Naming each form frmRating plus the row index lets its Rate It button submit
                ' only that row's form; e.g. frmRating10 for the first row of page 2 when
                ' RecPerAPage is 10.
                strStringBuilder.Send(component.startForm("rating.aspx?DoAction=SaveRating", "frmRating" & intLoopNum))
                If strProfileSharingApp = "Yes" Then
                    strStringBuilder.Send("<b>" & component.LangText("Rated:") & "</b> " & component.Rating_Stars(GetModuleID, strFileID) & " ")
                    If component.Rating_Check(GetModuleID, strFileID) = False And strProfileSharingApp = "Yes" Then
                        strStringBuilder.Send(component.insHidden("FileID", strFileID))
                        strStringBuilder.Send(component.insHidden("CatID", component.Request("CatID", True)))
                        strStringBuilder.Send(component.insHidden("ListUnder", component.Request("ListUnder", True)))
                        strStringBuilder.Send(component.Rating_Dropdown())
                        strStringBuilder.Send(" " & component.InsButton("Rate It", "javascript:document.frmRating" & intLoopNum & ".submit()"))
                    End If
                End If
                strStringBuilder.Send(component.endForm)
                strStringBuilder.Send("</td>")
                strStringBuilder.Send("</tr></table></td>")
                strStringBuilder.Send("</tr><tr class=""TableBody1"">")
                strStringBuilder.Send("<td>" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Field3")) & "<br/>")
                strStringBuilder.Send("<table width=""96%"" border=""0"" cellpadding=""1"" cellspacing=""0""><tr class=""TableBody1"">")
                ' Uses the same row-0 ListUnder as the document listing, valid because every row
                ' shares one CatID. This link opens in the current window.
                strStringBuilder.Send("<td valign=""top""><b>" & component.insHref("library.aspx?DoAction=UpdateCount&DownloadFile=Yes&FileID=" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("FileID")) & "&CatID=" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("CatID")) & "&ListUnder=" & component.openNull(dsDatabase.Tables(0).Rows(0)("ListUnder")), "Download Now", , True, , "UpdateCount('" & strFileID & "')", , , , True) & "</b></td>")
                strStringBuilder.Send("<td align=""right""><b>" & component.LangText("Username") & "</b> ")
                strStringBuilder.Send(component.insHref("userinfo.aspx?UserID=" & component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("UserID")), component.openNull(dsDatabase.Tables(0).Rows(intLoopNum)("Username")), , False, , , , , , True))
                strStringBuilder.Send("</td></tr></table></td>")
                strStringBuilder.Send("</tr>")
                strStringBuilder.Send("</table><br/>")
            Next
            ' Sits inside the row check, so an empty category gets neither entries nor a pager.
            strStringBuilder.Send(component.PageList(intTotalResults, intResultsPerPage, intPage, "library.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&"))
        End If

        dsDatabase.Dispose()

        PUB_Library_Get_Software = strStringBuilder.HTMLsource
    End Function

    ''' <summary>
    ''' Builds the add or edit form for a library file, together with its scripts. A posted FileID
    ''' with a record loads that record; otherwise a new ID and the request values are used, and
    ''' non-admins pass the PostUploadFile points check. The category's CatType picks labels,
    ''' required fields and uploader type, with From=Profile forcing Audio. New files go Next,
    ''' Verify, Flash upload, then UploadCompleted submits; edits go Save, Verify, submit, keeping
    ''' the stored file.
    ''' </summary>
    Public Function PUB_Library_Modify(ByVal fromAdmin As Boolean) As String
        Dim strStringBuilder As New StringBlock
        Dim strReturnTo As String = ""
        Dim strValidation As String = ""
        Dim strUniqueID As String = ""
        Dim strAction As String = ""
        Dim strCatID As String = ""
        Dim strCatType As String = ""
        Dim strFileName As String = ""
        Dim strField1 As String = ""
        Dim strField2 As String = ""
        Dim strField3 As String = ""
        Dim strField4 As String = ""
        Dim strPortalID As String = ""
        Dim blnLoad As Boolean = False
        Dim blnModify As Boolean = False
        ' Fresh GUID handed to the uploader as the file name and posted as FileName for new files,
        ' so PUB_Library_File_Save can find the uploaded file by this prefix.
        Dim strUniqueFileID As String = Generate_GUID()
        Dim dsCategory As DataSet

        ' The login check comes before any record is read.
        component.RequireLogin("2")

        '******************************************************************************************
        ' ADD OR MODIFY RECORD
        '******************************************************************************************
        dsCategory = New DataSet
        ' Upload_SQL_Select adds the FileName of the record's upload, which is needed to show and
        ' keep the existing file on an edit.
        dsCategory = control.ExecuteSQL(1, "SELECT LF.*," & component.Upload_SQL_Select("LF.FileID", GetModuleID, "1", "FileName") & " FROM LibrariesFiles AS LF WHERE LF.FileID='" & component.FixWord(component.Request("FileID", True)) & "'")
        ' No row for the posted FileID means a new file. The field values come from the request,
        ' so any values already posted are shown again.
        If dsCategory.Tables(0).Rows.Count = 0 Then
            If fromAdmin = False Then
                component.Points_Check_Redirect(GetModuleID, "PostUploadFile")
            End If

            strPortalID = component.intPortalID.ToString
            ' The new ID is posted back as FileID with NewRec=Y, so PUB_Library_File_Save keeps it
            ' instead of making another.
            strUniqueID = GetIdentity()
            strAction = "Y"

            strCatID = component.Request("CatID", True)
            strField1 = component.Request("Field1", True)
            strField2 = component.Request("Field2", True)
            strField3 = component.Request("Field3", True)
            strField4 = component.Request("Field4", True)
        Else
            ' blnModify switches the final button from Next to Save, so edits never open the
            ' uploader.
            blnModify = True
            strUniqueID = component.openNull(dsCategory.Tables(0).Rows(0)("FileID"))
            strFileName = component.openNull(dsCategory.Tables(0).Rows(0)("FileName"))

            strField1 = component.openNull(dsCategory.Tables(0).Rows(0)("Field1"))
            strField2 = component.openNull(dsCategory.Tables(0).Rows(0)("Field2"))
            strField3 = component.openNull(dsCategory.Tables(0).Rows(0)("Field3"))
            strField4 = component.openNull(dsCategory.Tables(0).Rows(0)("Field4"))

            ' On an edit, PortalID and CatID come from the stored record, so the form shows where
            ' the file already lives.
            strPortalID = component.openNull(dsCategory.Tables(0).Rows(0)("PortalID"))
            strCatID = component.openNull(dsCategory.Tables(0).Rows(0)("CatID"))
        End If
        dsCategory.Dispose()

        '******************************************************************************************
        ' CHECK CATEGORY TYPE
        '******************************************************************************************
        dsCategory = control.ExecuteSQL(1, "SELECT CatType FROM Categories WHERE CatID='" & component.FixWord(strCatID) & "'")
        ' With no Categories row for strCatID, strCatType stays empty and every type choice below
        ' falls to the software case.
        If dsCategory.Tables(0).Rows.Count > 0 Then
            strCatType = component.openNull(dsCategory.Tables(0).Rows(0)("CatType"))
        End If
        dsCategory.Dispose()

        ' From=Profile forces the Audio labels, checks and uploader, whatever the category row
        ' says.
        If component.Request("From", True) = "Profile" Then
            strCatType = "Audio"
        End If

        '******************************************************************************************
        ' JAVASCRIPT VALIDATION CHECK
        '******************************************************************************************
        strStringBuilder.Send("<script type=""text/javascript"" language=""JavaScript"">")
        ' Target of the uploader's completeFunction. It closes the modal box and submits
        ' frmLibrary, which posts DoAction=SaveFile with the GUID as FileName.
        strStringBuilder.Send("function UploadCompleted()")
        strStringBuilder.Send("{")
        strStringBuilder.Send("Modalbox.hide();")
        strStringBuilder.Send("document.frmLibrary.submit();")
        strStringBuilder.Send("}")

        ' Restores the Back and Next buttons that getFlashString hides, for when the upload is
        ' abandoned.
        strStringBuilder.Send("function CancelUpload(){")
        strStringBuilder.Send("document.getElementById('<<_Back').style.display='';")
        strStringBuilder.Send("document.getElementById('Next_>>').style.display='';")
        strStringBuilder.Send("Modalbox.hide();")
        strStringBuilder.Send("}")

        ' Collects the labels of empty required fields in atext, choosing the set by the hidden
        ' CatType value, and alerts and returns false when any are missing. The final else covers
        ' software and any other type, where Price must also pass the Integer check.
        strStringBuilder.Send("function Verify()")
        strStringBuilder.Send("{")
        strStringBuilder.Send("var atext = '';")

        strStringBuilder.Send("if(document.frmLibrary.CatType.value=='Audio')")
        strStringBuilder.Send("{")
        strStringBuilder.Send(component.Verify_Form("frmLibrary", "CatID", "Category", "String", "", "", "", "Verify", False, "1", , True))
        strStringBuilder.Send(component.Verify_Form("frmLibrary", "Field1", "Song Title", "String", "", "", "", "Verify", False, "1", , True))
        strStringBuilder.Send(component.Verify_Form("frmLibrary", "Field2", "Album", "String", "", "", "", "Verify", False, "1", , True))
        strStringBuilder.Send("} else {")

        strStringBuilder.Send("if(document.frmLibrary.CatType.value=='Document')")
        strStringBuilder.Send("{")
        strStringBuilder.Send(component.Verify_Form("frmLibrary", "CatID", "Category", "String", "", "", "", "Verify", False, "1", , True))
        strStringBuilder.Send(component.Verify_Form("frmLibrary", "Field1", "Document Title", "String", "", "", "", "Verify", False, "1", , True))
        strStringBuilder.Send(component.Verify_Form("frmLibrary", "Field3", "Description", "String", "", "", "", "Verify", False, "1", , True))
        strStringBuilder.Send("} else {")

        strStringBuilder.Send("if(document.frmLibrary.CatType.value=='Image')")
        strStringBuilder.Send("{")
        strStringBuilder.Send(component.Verify_Form("frmLibrary", "CatID", "Category", "String", "", "", "", "Verify", False, "1", , True))
        strStringBuilder.Send(component.Verify_Form("frmLibrary", "Field1", "Caption", "String", "", "", "", "Verify", False, "1", , True))
        strStringBuilder.Send("} else {")

        strStringBuilder.Send("if(document.frmLibrary.CatType.value=='Video')")
        strStringBuilder.Send("{")
        strStringBuilder.Send(component.Verify_Form("frmLibrary", "CatID", "Category", "String", "", "", "", "Verify", False, "1", , True))
        strStringBuilder.Send(component.Verify_Form("frmLibrary", "Field1", "Video Title", "String", "", "", "", "Verify", False, "1", , True))
        strStringBuilder.Send("} else {")

        strStringBuilder.Send(component.Verify_Form("frmLibrary", "CatID", "Category", "String", "", "", "", "Verify", False, "1", , True))
        strStringBuilder.Send(component.Verify_Form("frmLibrary", "Field1", "Program Name", "String", "", "", "", "Verify", False, "1", , True))
        strStringBuilder.Send(component.Verify_Form("frmLibrary", "Field2", "Version", "String", "", "", "", "Verify", False, "1", , True))
        strStringBuilder.Send(component.Verify_Form("frmLibrary", "Field4", "Price", "Integer", "", "", "", "Verify", False, "1", , True))
        strStringBuilder.Send(component.Verify_Form("frmLibrary", "Field3", "Description", "String", "", "", "", "Verify", False, "1", , True))

        ' Closes the four nested else blocks opened above.
        strStringBuilder.Send("}}}}")

        strStringBuilder.Send("if (atext != '')")
        strStringBuilder.Send("{")
        strStringBuilder.Send(component.Verify_Alert_Box("The Following Fields Are Required:", "atext"))
        strStringBuilder.Send("return false;")
        strStringBuilder.Send("} else {")
        strStringBuilder.Send("return true;")
        strStringBuilder.Send("}")
        strStringBuilder.Send("}")

        ' Picks the uploader by CatType, passing Audio, Text, Image, Video or, for any other type,
        ' Compress as FileType. Each PUB_Flash_Upload result is an unescape(...) expression, so
        ' sreturn holds the uploader markup when the script runs.
        strStringBuilder.Send("function getFlashString()")
        strStringBuilder.Send("{")
        strStringBuilder.Send("var sreturn = '';")

        strStringBuilder.Send("if(document.frmLibrary.CatType.value=='Audio')")
        strStringBuilder.Send("{")
        strStringBuilder.Send("sreturn = " & PUB_Flash_Upload(strUniqueFileID, "Audio") & ";")
        strStringBuilder.Send("} else {")

        strStringBuilder.Send("if(document.frmLibrary.CatType.value=='Document')")
        strStringBuilder.Send("{")
        strStringBuilder.Send("sreturn = " & PUB_Flash_Upload(strUniqueFileID, "Text") & ";")
        strStringBuilder.Send("} else {")

        strStringBuilder.Send("if(document.frmLibrary.CatType.value=='Image')")
        strStringBuilder.Send("{")
        strStringBuilder.Send("sreturn = " & PUB_Flash_Upload(strUniqueFileID, "Image") & ";")
        strStringBuilder.Send("} else {")

        strStringBuilder.Send("if(document.frmLibrary.CatType.value=='Video')")
        strStringBuilder.Send("{")
        strStringBuilder.Send("sreturn = " & PUB_Flash_Upload(strUniqueFileID, "Video") & ";")
        strStringBuilder.Send("} else {")

        strStringBuilder.Send("sreturn = " & PUB_Flash_Upload(strUniqueFileID, "Compress") & ";")

        strStringBuilder.Send("}}}}")

        'Turn Back and Next Off
        strStringBuilder.Send("document.getElementById('<<_Back').style.display='none';")
        strStringBuilder.Send("document.getElementById('Next_>>').style.display='none';")

        ' Hands the uploader markup, held in the sreturn variable, to Verify_Alert_Box for display
        ' once Back and Next are hidden.
        strStringBuilder.Send(component.Verify_Alert_Box("Select File To Upload", "sreturn", , , False, False))
        strStringBuilder.Send("}")
        strStringBuilder.Send("</script>")
        '****************************************************************************************************************

        Select Case strCatType
            ' The Case chooses only the fieldset heading; the inputs themselves come from
            ' PUB_Library_AJAX_Modify.
            Case "Audio"
                strValidation = component.LangText("Upload Music/Audio")
            Case "Document"
                strValidation = component.LangText("Upload Document")
            Case "Image"
                strValidation = component.LangText("Upload Image/Picture")
            Case "Video"
                strValidation = component.LangText("Upload Movie/Video")
            Case Else
                strValidation = component.LangText("Upload Program/Software")
        End Select

        ' Admins post to admlibrary.aspx and users to library.aspx; both carry DoAction=SaveFile
        ' in the hidden field below.
        If fromAdmin = True Then
            strStringBuilder.Send(component.startFieldset("/cwadmin/admlibrary.aspx", strValidation, "Library", True))
        Else
            strStringBuilder.Send(component.startFieldset("library.aspx", strValidation, "Library", True))
        End If

        ' PUB_Library_File_Save reads CatID, FileID and NewRec (Y only for new files) from these
        ' fields; CatType serves the Verify and getFlashString scripts.
        strStringBuilder.Send(component.insHidden("CatID", strCatID))
        strStringBuilder.Send(component.insHidden("DoAction", "SaveFile"))
        strStringBuilder.Send(component.insHidden("CatType", strCatType))
        strStringBuilder.Send(component.insHidden("FileID", strUniqueID))
        strStringBuilder.Send(component.insHidden("NewRec", strAction))

        If fromAdmin = True Then
            ' Admin forms repeat the filter inputs so the filter survives the save.
            strStringBuilder.Send(component.Filter_Inputs(GetModuleID))
        End If

        ' An existing file keeps its stored name and shows a link to it under /library/. A new one
        ' posts the GUID, which PUB_Library_File_Save turns into the uploaded file's real name.
        If strFileName <> "" Then
            strStringBuilder.Send(component.insHidden("FileName", strFileName))
            strStringBuilder.Send(component.insHref("/library/" & strFileName, strFileName, "", False) & "<br/>")
        Else
            strStringBuilder.Send(component.insHidden("FileName", strUniqueFileID))
        End If

        ' The CatID dropdown lets the poster choose the category, and Verify requires it for every
        ' type.
        strStringBuilder.Send(component.Category_Select_Dropdown(GetModuleID, strCatID, "frmLibrary", "CatID"))

        ' Only admins, and only when PortalsEnable is Enable, may pick another portal. Everyone
        ' else posts the current or stored PortalID unchanged.
        If component.Setup(60, "PortalsEnable") = "Enable" And fromAdmin = True Then
            strStringBuilder.Send(component.makeLabel("List Under Portal", True))
            strStringBuilder.Send(component.insPortalSelect(strPortalID) & "<br/>")
        Else
            strStringBuilder.Send(component.insHidden("PortalID", strPortalID))
        End If

        strStringBuilder.Send("<div id=""libraryDetails"">")
        ' Called with fromAJAX False, so it uses the values already loaded above. The
        ' libraryDetails div holds the type-specific inputs.
        strStringBuilder.Send(PUB_Library_AJAX_Modify(False, strCatType, strField1, strField2, strField3, strField4, strFileName, strUniqueFileID))
        strStringBuilder.Send("</div>")

        strStringBuilder.Send("<div class=""fieldsetButton"">")
        strStringBuilder.Send(component.InsButton("<< Back", "javascript:history.back(1)", , , , , "<<_Back") & " ")

        ' New files must upload first, so Next runs Verify and then getFlashString, and the form
        ' is submitted only by UploadCompleted. Edits submit right after Verify.
        If blnModify = False Then
            strStringBuilder.Send(component.InsButton("Next >>", "javascript:if(Verify() == true){getFlashString()}", , , , , "Next_>>"))
        Else
            strStringBuilder.Send(component.InsButton("Save", "javascript:if(Verify() == true){document.frmLibrary.submit()}"))
        End If

        strStringBuilder.Send("</div>")
        strStringBuilder.Send(component.endFieldset)

        PUB_Library_Modify = strStringBuilder.HTMLsource
    End Function

    ''' <summary>
    ''' Builds the Flash uploader for fileUpload.swf, 300 by 100. Its FlashVars send the upload to
    ''' /library_upload.aspx with the URL-encoded FileName and FileType, and name UploadCompleted()
    ''' as the function to call when done. The result is a JavaScript expression, unescape('...')
    ''' around the markup after EscQuotes, rather than raw markup, so generated script can assign it
    ''' directly, as getFlashString does.
    ''' </summary>
    Public Function PUB_Flash_Upload(ByVal strFileName As String, Optional ByVal strFileType As String = "") As String
        Dim strStringBuilder As New StringBlock

        strStringBuilder.Send("<object classid=""clsid:d27cdb6e-ae6d-11cf-96b8-444553540000"" ")
        strStringBuilder.Send("codebase=""http://fpdownload.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=9,0,0,0"" ")
        strStringBuilder.Send("width=""300"" height=""100"" id=""fileUpload"" align=""middle"">")
        strStringBuilder.Send("<param name=""allowScriptAccess"" value=""sameDomain"" />")
        strStringBuilder.Send("<param name=""movie"" value=""fileUpload.swf"" />")
        strStringBuilder.Send("<param name=""quality"" value=""high"" />")
        strStringBuilder.Send("<param name=""wmode"" value=""transparent"">")
        ' The same FlashVars string is written for the object param and for the embed tag, so
        ' either element passes the same upload target.
        strStringBuilder.Send("<param name=FlashVars value=""uploadPage=/library_upload.aspx?FileName=" & clsEncoding.UrlEncode(strFileName) & "&FileType=" & clsEncoding.UrlEncode(strFileType) & "&completeFunction=UploadCompleted()"">")
        strStringBuilder.Send("<embed src=""fileUpload.swf"" ")
        strStringBuilder.Send("FlashVars=""uploadPage=/library_upload.aspx?FileName=" & clsEncoding.UrlEncode(strFileName) & "&FileType=" & clsEncoding.UrlEncode(strFileType) & "&completeFunction=UploadCompleted()"" ")
        strStringBuilder.Send("quality=""high"" wmode=""transparent"" width=""300"" height=""100"" ")
        strStringBuilder.Send("name=""fileUpload"" align=""middle"" allowScriptAccess=""sameDomain"" ")
        strStringBuilder.Send("type=""application/x-shockwave-flash"" ")
        strStringBuilder.Send("pluginspage=""http://www.macromedia.com/go/getflashplayer"" />")
        strStringBuilder.Send("</object>")

        PUB_Flash_Upload = "unescape('" & clsEncoding.EscQuotes(strStringBuilder.HTMLsource) & "')"
    End Function

    ''' <summary>
    ''' Builds a Top N table of newest or most downloaded files when LibraryEnable is Enable. It
    ''' returns an empty string otherwise, or when Data_Table_Reader's query finds nothing. SelItems
    ''' Downloads gives the Popular heading and a Downloads column; any other value gives Newest and
    ''' a date column. Each row's CatType picks the icon and link: ViewAudio, ViewVideo, a lightbox
    ''' link for existing .jpg, .gif or .jpeg images, or DoAction=Download for documents, other
    ''' images and software.
    ''' </summary>
    Public Function PUB_Library_Newest(ByRef intTop As Long, ByRef SelItems As String, ByVal fromHome As Boolean) As String
        Dim strStringBuilder As New StringBlock
        Dim strHeading As String = ""
        Dim lngCounter As Integer = 0
        Dim strTypeImage As String = ""
        Dim strFileInfo As String = ""
        Dim dsApps As DataSet
        Dim fso As New FSOScript.FileSystemObject

        strHeading = ""
        If SelItems = "Downloads" Then
            strHeading = "Popular"
        Else
            strHeading = "Newest"
        End If

        If component.Setup(GetModuleID, "LibraryEnable") = "Enable" Then
            dsApps = New DataSet
            dsApps = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Files, intTop, SelItems, ""))
            If dsApps.Tables(0).Rows.Count > 0 Then
                strStringBuilder.Send(component.startTable(GetModuleID))
                ' The count sits between ~~ markers in the title text given to drawTitleBar; with
                ' intTop 10, the raw title is Top ~~10~~ Popular Files.
                strStringBuilder.Send(component.drawTitleBar("Top ~~" & intTop & "~~ " & strHeading & " Files", "3", "", True))
                strStringBuilder.Send(component.startRow())
                strStringBuilder.Send(component.drawColumn(1, , "", True))
                strStringBuilder.Send(component.drawColumn(2, , "Name / Title", True))
                If strHeading = "Popular" Then
                    strStringBuilder.Send(component.drawColumn(3, , "Downloads", True))
                Else
                    strStringBuilder.Send(component.drawColumn(3, , "Date Posted", True))
                End If
                strStringBuilder.Send(component.endRow())

                For Each drRows As DataRow In dsApps.Tables(0).Rows
                    ' lngCounter numbers the rows from 1 and is passed to each drawColumn.
                    lngCounter = lngCounter + 1

                    Select Case component.openNull(drRows("CatType"))
                        Case "Audio"
                            strTypeImage = component.insImage(component.GetDirValue("ImageDir") & "admin/libaudio.gif", "Audio")
                            strFileInfo = component.insHref("library.aspx?DoAction=ViewAudio&FileID=" & component.openNull(drRows("FileID")) & "&CatID=" & component.openNull(drRows("CatID")) & "&ListUnder=" & component.openNull(drRows("ListUnder")), component.openNull(drRows("Field1")))
                        Case "Document"
                            strTypeImage = component.insImage(component.GetDirValue("ImageDir") & "admin/libdocs.gif", "Document")
                            strFileInfo = component.insHref("library.aspx?DoAction=Download&FileID=" & component.openNull(drRows("FileID")) & "&CatID=" & component.openNull(drRows("CatID")) & "&ListUnder=" & component.openNull(drRows("ListUnder")), component.openNull(drRows("Field1")))
                        Case "Video"
                            strTypeImage = component.insImage(component.GetDirValue("ImageDir") & "admin/libaudio.gif", "Video")
                            strFileInfo = component.insHref("library.aspx?DoAction=ViewVideo&FileID=" & component.openNull(drRows("FileID")) & "&CatID=" & component.openNull(drRows("CatID")) & "&ListUnder=" & component.openNull(drRows("ListUnder")), component.openNull(drRows("Field1")))
                        Case "Image"
                            strTypeImage = component.insImage(component.GetDirValue("ImageDir") & "admin/libimage.gif", "Image")
                            ' Cleared first, so an image whose file is missing from LibraryDir
                            ' leaves an empty link cell and the row shows only its icon.
                            strFileInfo = ""
                            If fso.FileExists(component.GetDirValue("LibraryDir", False) & component.openNull(drRows("FileName"))) = True Then
                                ' Only these three endings open in the lightbox; any other image,
                                ' e.g. a .png, gets a Download link in a new window.
                                If Microsoft.VisualBasic.Right(component.openNull(drRows("FileName")), 4) = ".jpg" Or Microsoft.VisualBasic.Right(component.openNull(drRows("FileName")), 4) = ".gif" Or Microsoft.VisualBasic.Right(component.openNull(drRows("FileName")), 5) = ".jpeg" Then
                                    strFileInfo = component.insHref(component.GetMasterDomain() & "/library/" & component.openNull(drRows("FileName")), component.openNull(drRows("Field1")), , , , , , , , True, "lightbox")
                                Else
                                    strFileInfo = component.insHref("library.aspx?DoAction=Download&FileID=" & component.openNull(drRows("FileID")) & "&CatID=" & component.openNull(drRows("CatID")) & "&ListUnder=" & component.openNull(drRows("ListUnder")), component.openNull(drRows("Field1")), "_blank", False)
                                End If
                            End If
                        Case Else
                            strTypeImage = component.insImage(component.GetDirValue("ImageDir") & "admin/libsoft.gif", "Software")
                            strFileInfo = component.insHref("library.aspx?DoAction=Download&FileID=" & component.openNull(drRows("FileID")) & "&CatID=" & component.openNull(drRows("CatID")) & "&ListUnder=" & component.openNull(drRows("ListUnder")), component.openNull(drRows("Field1")))
                    End Select

                    strStringBuilder.Send(component.startRow())
                    strStringBuilder.Send(component.drawColumn(1, lngCounter, strTypeImage))
                    strStringBuilder.Send(component.drawColumn(2, lngCounter, strFileInfo))
                    If strHeading = "Popular" Then
                        ' Popular rows show the raw Downloads value; Newest rows show DatePosted
                        ' through Format_Date with arguments 1, 1.
                        strStringBuilder.Send(component.drawColumn(3, lngCounter, component.openNull(drRows("Downloads"))))
                    Else
                        strStringBuilder.Send(component.drawColumn(3, lngCounter, component.Format_Date(component.openNull(drRows("DatePosted")), 1, 1)))
                    End If
                    strStringBuilder.Send(component.endRow())
                Next
                strStringBuilder.Send(component.endTable())

                ' fromHome adds a Read More link to library.aspx below the table; USR_Library_Main
                ' passes False.
                If fromHome = True Then
                    strStringBuilder.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("library.aspx", "Read More", , True, , , , , , True) & "</div>")
                End If
            End If
            dsApps.Dispose()
        End If

        PUB_Library_Newest = strStringBuilder.HTMLsource
    End Function

    ''' <summary>
    ''' Same selection and per-type links as PUB_Library_Newest, but written as a plain run of
    ''' NewestSimple links with no table, icons, counts or dates. An image whose file is missing
    ''' adds nothing, and a LibraryEnable other than Enable returns an empty string.
    ''' </summary>
    Public Function PUB_Library_Newest_Simple(ByRef intTop As Long, ByRef SelItems As String, ByVal fromHome As Boolean) As String
        Dim strStringBuilder As New StringBlock
        Dim strFileInfo As String = ""
        Dim dsApps As DataSet
        Dim fso As New FSOScript.FileSystemObject

        If component.Setup(GetModuleID, "LibraryEnable") = "Enable" Then
            dsApps = New DataSet
            dsApps = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Files, intTop, SelItems, ""))
            If dsApps.Tables(0).Rows.Count > 0 Then

                For Each drRows As DataRow In dsApps.Tables(0).Rows
                    Select Case component.openNull(drRows("CatType"))
                        Case "Audio"
                            strFileInfo = component.insHref("library.aspx?DoAction=ViewAudio&FileID=" & component.openNull(drRows("FileID")) & "&CatID=" & component.openNull(drRows("CatID")) & "&ListUnder=" & component.openNull(drRows("ListUnder")), component.openNull(drRows("Field1")), , False, "NewestSimple")
                        Case "Document"
                            strFileInfo = component.insHref("library.aspx?DoAction=Download&FileID=" & component.openNull(drRows("FileID")) & "&CatID=" & component.openNull(drRows("CatID")) & "&ListUnder=" & component.openNull(drRows("ListUnder")), component.openNull(drRows("Field1")), , False, "NewestSimple")
                        Case "Video"
                            strFileInfo = component.insHref("library.aspx?DoAction=ViewVideo&FileID=" & component.openNull(drRows("FileID")) & "&CatID=" & component.openNull(drRows("CatID")) & "&ListUnder=" & component.openNull(drRows("ListUnder")), component.openNull(drRows("Field1")), , False, "NewestSimple")
                        Case "Image"
                            ' Cleared so that a missing image file sends an empty string instead
                            ' of the previous row's link.
                            strFileInfo = ""
                            If fso.FileExists(component.GetDirValue("LibraryDir", False) & component.openNull(drRows("FileName"))) = True Then
                                If Microsoft.VisualBasic.Right(component.openNull(drRows("FileName")), 4) = ".jpg" Or Microsoft.VisualBasic.Right(component.openNull(drRows("FileName")), 4) = ".gif" Or Microsoft.VisualBasic.Right(component.openNull(drRows("FileName")), 5) = ".jpeg" Then
                                    strFileInfo = component.insHref(component.GetMasterDomain() & "/library/" & component.openNull(drRows("FileName")), component.openNull(drRows("Field1")), , False, "NewestSimple", , , , , True, "lightbox")
                                Else
                                    strFileInfo = component.insHref("library.aspx?DoAction=Download&FileID=" & component.openNull(drRows("FileID")) & "&CatID=" & component.openNull(drRows("CatID")) & "&ListUnder=" & component.openNull(drRows("ListUnder")), component.openNull(drRows("Field1")), "_blank", False, "NewestSimple")
                                End If
                            End If
                        Case Else
                            strFileInfo = component.insHref("library.aspx?DoAction=Download&FileID=" & component.openNull(drRows("FileID")) & "&CatID=" & component.openNull(drRows("CatID")) & "&ListUnder=" & component.openNull(drRows("ListUnder")), component.openNull(drRows("Field1")), , False, "NewestSimple")
                    End Select
                    strStringBuilder.Send(strFileInfo)
                Next
                If fromHome = True Then
                    strStringBuilder.Send(component.insHref("library.aspx", "Read More", , True, "topmore"))
                End If
            End If
            dsApps.Dispose()
        End If

        PUB_Library_Newest_Simple = strStringBuilder.HTMLsource
    End Function

    ''' <summary>
    ''' Searches approved files visible in the current portal and returns result blocks with a
    ''' pager, or a no-match message. Nothing is returned unless Keywords or UserID is posted.
    ''' Keywords win when both are present and are matched with LIKE against Field1 to Field4.
    ''' Otherwise the member's own files are listed, narrowed to one CatType when one is posted.
    ''' </summary>
    Public Function PUB_Library_Search(ByVal strPageName As String) As String
        Dim strStringBuilder As New StringBlock
        Dim strLink As String = ""
        Dim dblWordCount As Double = 0
        Dim dblDocument As Double = 0
        Dim dblCount As Double = 0
        Dim intPage As Integer = 0
        Dim intLoopEnd As Integer = 0
        Dim intLoopNum As Integer = 0
        Dim intResultsPerPage As Integer = 0
        Dim intTotalPages As Integer = 0
        Dim intTotalResults As Integer = 0
        Dim intCounter As Integer = 0
        Dim strQuery As String = ""
        Dim dsSearch As DataSet

        If component.Request("Keywords", True) <> "" Or component.Request("UserID", True) <> "" Then
            If component.Request("Keywords", True) <> "" Then
                ' A non-shared category needs the file in the current portal and the category
                ' linked to that portal in CategoriesPortals. A shared category needs a link to
                ' the current portal or to portal -1, whatever the file's portal.
                strQuery = "SELECT FL.FileID,FL.Field1,FL.Field2,FL.Field3,FL.Field4,FL.Downloads,CAT.CatID,CAT.ListUnder FROM LibrariesFiles AS FL,Categories CAT WHERE FL.Approved='1' AND (CAT.Sharing='0' AND FL.PortalID='" & component.intPortalID & "'" & " AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE PortalID='" & component.intPortalID & "' AND CatID=CAT.CatID) OR (CAT.Sharing='1' AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID))) AND (FL.Field1 LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR FL.Field2 LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR FL.Field3 LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR FL.Field4 LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%') ORDER BY FL.DatePosted DESC"
            Else
                strQuery = "SELECT FL.FileID,FL.Field1,FL.Field2,FL.Field3,FL.Field4,FL.Downloads,CAT.CatID,CAT.ListUnder FROM LibrariesFiles AS FL,Categories CAT WHERE FL.Approved='1'" & IIf(component.Request("CatType", True) <> "", " AND CAT.CatType='" & component.FixWord(component.Request("CatType", True)) & "'", "") & " AND (CAT.Sharing='0' AND FL.PortalID='" & component.intPortalID & "'" & " AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE PortalID='" & component.intPortalID & "' AND CatID=CAT.CatID) OR (CAT.Sharing='1' AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID))) AND FL.UserID='" & component.FixWord(component.Request("UserID", True)) & "' ORDER BY FL.DatePosted DESC"
            End If

            dsSearch = New DataSet
            dsSearch = control.ExecuteSQL(1, strQuery)

            intPage = Val(component.Request("Page", True))
            ' Same paging as the listings, with page n starting at (n-1)*RecPerAPage.
            intResultsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intTotalResults = dsSearch.Tables(0).Rows.Count
            If intResultsPerPage <> 0 Then intTotalPages = intTotalResults / intResultsPerPage
            If (intTotalResults Mod 20) <> 0 Then
                intTotalPages = intTotalPages
            End If

            If intPage <= 1 Then
                intLoopNum = 0
                intPage = 1
            Else
                intLoopNum = (intPage * intResultsPerPage) - intResultsPerPage + intPage - 1
            End If

            intLoopEnd = intLoopNum + intResultsPerPage
            ' Uses <=, unlike the listings, so a total equal to the computed end is also cut to
            ' total minus one. Example: 25 rows, RecPerAPage 10, page 3 gives start 20 and end 29
            ' cut to 24, so the heading reads Search Results 21 - 25 of about 25.
            If intTotalResults <= intLoopEnd Then intLoopEnd = intTotalResults - 1

            If dsSearch.Tables(0).Rows.Count > 0 Then
                ' The heading shows one-based positions, hence the +1 on both indexes.
                strStringBuilder.Send("<div style=""width:100%"" class=""TableTitle"">" & component.LangText("Search Results") & " " & intLoopNum + 1 & " - " & intLoopEnd + 1 & " " & component.LangText("of about") & " " & intTotalResults & "</div><br/>")

                For intLoopNum = intLoopNum To intLoopEnd
                    If dsSearch.Tables(0).Rows.Count = intLoopNum Then Exit For
                    ' Every result links to DoAction=Download with its FileID, CatID and
                    ' ListUnder, whatever the file type.
                    strLink = "library.aspx?DoAction=Download&FileID=" & component.openNull(dsSearch.Tables(0).Rows(intLoopNum)("FileID")) & "&CatID=" & component.openNull(dsSearch.Tables(0).Rows(intLoopNum)("CatID")) & "&ListUnder=" & component.openNull(dsSearch.Tables(0).Rows(intLoopNum)("ListUnder"))

                    strStringBuilder.Send("<b>" & component.insHref(strLink, component.openNull(dsSearch.Tables(0).Rows(intLoopNum)("Field1")) & " " & component.openNull(dsSearch.Tables(0).Rows(intLoopNum)("Field2")), , , "SearchTitle", , , , , True) & "</b><br/>")
                    ' An empty Field3 is replaced by a translated placeholder, so every result has
                    ' a description line.
                    If component.openNull(dsSearch.Tables(0).Rows(intLoopNum)("Field3")) <> "" Then
                        strStringBuilder.Send(component.openNull(dsSearch.Tables(0).Rows(intLoopNum)("Field3")) & "<br/>")
                    Else
                        strStringBuilder.Send(component.LangText("(No Description Available)") & "<br/>")
                    End If
                    ' The second link shows the full address: the site domain plus the relative
                    ' link, as formatted by FormatHref.
                    strStringBuilder.Send(component.insHref(strLink, component.FormatHref(component.GetSiteDomain() & strLink), , , "SearchURL", , , , , True) & "<br/>")
                    strStringBuilder.Send("<span class=""SearchVisits"">" & component.LangText("Visits:") & " " & Val(component.openNull(dsSearch.Tables(0).Rows(intLoopNum)("Downloads"))) & "</span>")
                    strStringBuilder.Send("<br/><br/>")
                    intCounter = intCounter + 1
                Next
                ' The pager keeps Keywords and UserID, so later pages repeat the same search.
                strStringBuilder.Send(component.PageList(intTotalResults, intResultsPerPage, intPage, strPageName & "Keywords=" & clsEncoding.UrlEncode(component.Request("Keywords", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&", ""))
            Else
                strStringBuilder.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no matching record was found.") & "</p>")
            End If
            dsSearch.Dispose()
        End If

        PUB_Library_Search = strStringBuilder.HTMLsource
    End Function

    ''' <summary>
    ''' Plays one video found by joining Uploads and LibrariesFiles on FileID for this module; no
    ''' match returns the Error_Show(102) markup. A view that reaches the update adds one to
    ''' Downloads, after the PostDownloadFile points check, which is skipped when Posted=Y. The
    ''' Views figure is the value read before the increment. Under the player come the rating form,
    ''' a purchase link for sold files, the view count and, with CNRCEnable Yes, comments.
    ''' </summary>
    Public Function USR_Library_View_Video() As String
        Dim strStringBuilder As New StringBlock
        Dim strProfileSharingApp As String
        Dim strVideoName As String = ""
        Dim lngTotalDownloads As Long = 0
        Dim dsVideo As DataSet
        Dim strCheckout_Button As String = ""
        Dim dblCheckout_Price As Double = 0
        Dim blnCheckout As Boolean = False
        Dim objComments As New clsComments

        strProfileSharingApp = component.Setup(8, "CNRREnable")

        dsVideo = New DataSet
        dsVideo = control.ExecuteSQL(1, "SELECT UL.FileName,FL.Downloads,FL.Field1,FL.Field4,FL.eDownload FROM Uploads AS UL,LibrariesFiles AS FL WHERE UL.UniqueID=FL.FileID AND UL.UniqueID='" & component.FixWord(component.Request("FileID", True)) & "' AND UL.ModuleID='" & GetModuleID & "'")
        If dsVideo.Tables(0).Rows.Count = 0 Then
            USR_Library_View_Video = component.Error_Show(102)
        Else
            strVideoName = component.openNull(dsVideo.Tables(0).Rows(0)("FileName"))
            lngTotalDownloads = component.openNull(dsVideo.Tables(0).Rows(0)("Downloads"))

            ' A file is sold when eDownload is set and Field4 is a non-zero number, e.g. 4.99.
            ' Field1 becomes the cart item name, which USR_Library_My_Downloads later matches
            ' against Invoices_Products.ProductName.
            If component.openBoolean(dsVideo.Tables(0).Rows(0)("eDownload")) = True And Val(component.openNull(dsVideo.Tables(0).Rows(0)("Field4"))) <> 0 Then
                blnCheckout = True
                strCheckout_Button = component.openNull(dsVideo.Tables(0).Rows(0)("Field1"))
                dblCheckout_Price = Val(component.openNull(dsVideo.Tables(0).Rows(0)("Field4")))
            End If
            dsVideo.Dispose()

            If component.Request("Posted", True) <> "Y" Then
                component.Points_Check_Redirect(GetModuleID, "PostDownloadFile")
            End If
            ' Unlike USR_Library_Update_Count, this increment has no Check_Rating test, so each
            ' load of the page counts.
            control.ExecuteSQL(0, "UPDATE LibrariesFiles SET Downloads=Downloads+1 WHERE FileID='" & component.FixWord(component.Request("FileID", True)) & "'")

            strStringBuilder.Send("<table align=""center"" width=""480"">")

            strStringBuilder.Send("<tr><td colspan=""3"">")
            ' LCase makes the .flv test ignore case, so CLIP.FLV also gets the Flash player. Any
            ' other ending gets the media object below, with the file's URL as a param.
            If LCase(Microsoft.VisualBasic.Right(strVideoName, 4)) = ".flv" Then
                strStringBuilder.Send("<div id=""container"" align=""center""></div>")
                strStringBuilder.Send("<script type=""text/javascript"">")
                strStringBuilder.Send("var s1 = new SWFObject(""mediaplayer.swf"",""mediaplayer"",""480"",""360"",""8"");")
                strStringBuilder.Send("s1.addParam(""allowfullscreen"",""true"");")
                strStringBuilder.Send("s1.addVariable(""width"",""480"");")
                strStringBuilder.Send("s1.addVariable(""height"",""360"");")
                ' The whole file URL is URL-encoded before it is handed to the player as its file
                ' variable.
                strStringBuilder.Send("s1.addVariable(""file"",""" & clsEncoding.UrlEncode(component.GetDirValue("LibraryDir", True) & strVideoName) & """);")
                strStringBuilder.Send("s1.addVariable(""autostart"",""true"");")
                strStringBuilder.Send("s1.write(""container"");")
                strStringBuilder.Send("</script>")
            Else
                strStringBuilder.Send("<object id=""VIDEO"" width=""480"" height=""360"" CLASSID=""CLSID:6BF52A52-394A-11d3-B153-00C04F79FAA6"" type=""application/x-oleobject"">")
                strStringBuilder.Send("<param name=""URL"" value=""" & component.GetDirValue("LibraryDir", True) & strVideoName & """>'")
                strStringBuilder.Send("<param name=""SendPlayStateChangeEvents"" value=""True"">")
                strStringBuilder.Send("<param name=""AutoStart"" value=""True"">")
                strStringBuilder.Send("<param name=""uiMode"" value=""none"">")
                strStringBuilder.Send("<param name=""PlayCount"" value=""0"">")
                strStringBuilder.Send("</object>")
            End If
            strStringBuilder.Send("</td></tr>")

            strStringBuilder.Send("<tr><td width=""33%"" valign=""top"" nowrap=""nowrap"">")
            If strProfileSharingApp = "Yes" Then
                strStringBuilder.Send(component.LangText("Rating:") & " " & component.Rating_Stars(GetModuleID, component.Request("FileID", True)))
                ' The rating form posts Show=ViewVideo along with FileID, CatID and ListUnder, so
                ' the rating page knows which view it came from.
                If component.Rating_Check(GetModuleID, component.Request("FileID", True)) = False And strProfileSharingApp = "Yes" Then
                    strStringBuilder.Send(component.startForm("rating.aspx?DoAction=SaveRating", "frmRating"))
                    strStringBuilder.Send(component.insHidden("FileID", component.Request("FileID", True)))
                    strStringBuilder.Send(component.insHidden("CatID", component.Request("CatID", True)))
                    strStringBuilder.Send(component.insHidden("ListUnder", component.Request("ListUnder", True)))
                    strStringBuilder.Send(component.insHidden("Show", "ViewVideo"))
                    strStringBuilder.Send(component.LangText("Rate Video") & " ")
                    strStringBuilder.Send(component.Rating_Dropdown())
                    strStringBuilder.Send(" " & component.InsButton("Rate It", "javascript:document.frmRating.submit()"))
                    strStringBuilder.Send(component.endForm)
                End If
            End If
            strStringBuilder.Send("</td><td width=""33%"" align=""center"" valign=""top"">")
            If blnCheckout = True Then
                ' The Add_Cart_Item result, built from the title, quantity 1, the price and module
                ' ID 10, is used as the link address.
                strStringBuilder.Send(component.insHref(component.Add_Cart_Item(strCheckout_Button, 1, dblCheckout_Price, 0, 0, "1m", GetModuleID), "Purchase Download", , True))
            End If
            strStringBuilder.Send("</td><td width=""33%"" align=""right"" valign=""top"">")
            strStringBuilder.Send(component.LangText("Views:") & " " & lngTotalDownloads)
            strStringBuilder.Send("</td></tr>")
            strStringBuilder.Send("<tr><td colspan=""3"" align=""center""><br/>")

            ' Comments show only when CNRCEnable is Yes, and the post form only while
            ' PUB_Comments_Check returns False for this file. The post link carries CatID,
            ' ListUnder and FileID.
            If component.Setup(8, "CNRCEnable") = "Yes" Then
                strStringBuilder.Send(objComments.PUB_Comments_View(component.Request("FileID", True), GetModuleID))
                If objComments.PUB_Comments_Check(GetModuleID, component.Request("FileID", True)) = False Then
                    strStringBuilder.Send(objComments.PUB_Comments_Post("comment.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&FileID=" & clsEncoding.UrlEncode(component.Request("FileID", True)) & "&"))
                End If
            End If

            strStringBuilder.Send("</td></tr>")
            strStringBuilder.Send("</table>")

            USR_Library_View_Video = strStringBuilder.HTMLsource
        End If
    End Function

    ''' <summary>
    ''' Plays one audio file, structured like USR_Library_View_Video: lookup by FileID through
    ''' Uploads, optional points check, a Downloads increment with no Check_Rating test, then
    ''' player, rating, purchase link, views and comments. A .wma file is played by a media object
    ''' and any other by the Flash audioplayer.swf; both are written into idPlayer by PlayAudioFile.
    ''' The upload's UploadID feeds the Add to my Profile link.
    ''' </summary>
    Public Function USR_Library_View_Audio() As String
        Dim strStringBuilder As New StringBlock
        Dim strAudioID As String = ""
        Dim strAudioName As String = ""
        Dim lngTotalDownloads As Long = 0
        Dim dsAudio As DataSet
        Dim strCheckout_Button As String = ""
        Dim dblCheckout_Price As Double = 0
        Dim blnCheckout As Boolean = False
        Dim objComments As New clsComments

        dsAudio = New DataSet
        dsAudio = control.ExecuteSQL(1, "SELECT UL.UploadID,UL.FileName,FL.Downloads,FL.Field1,FL.Field4,FL.eDownload FROM Uploads AS UL,LibrariesFiles AS FL WHERE UL.UniqueID=FL.FileID AND UL.UniqueID='" & component.FixWord(component.Request("FileID", True)) & "' AND UL.ModuleID='" & GetModuleID & "'")
        If dsAudio.Tables(0).Rows.Count = 0 Then
            USR_Library_View_Audio = component.Error_Show(102)
        Else
            strAudioID = component.openNull(dsAudio.Tables(0).Rows(0)("UploadID"))
            strAudioName = component.openNull(dsAudio.Tables(0).Rows(0)("FileName"))
            ' Views shows this pre-increment value, so the first play of a file shows 0.
            lngTotalDownloads = component.openNull(dsAudio.Tables(0).Rows(0)("Downloads"))

            If component.openBoolean(dsAudio.Tables(0).Rows(0)("eDownload")) = True And Val(component.openNull(dsAudio.Tables(0).Rows(0)("Field4"))) <> 0 Then
                blnCheckout = True
                strCheckout_Button = component.openNull(dsAudio.Tables(0).Rows(0)("Field1"))
                dblCheckout_Price = Val(component.openNull(dsAudio.Tables(0).Rows(0)("Field4")))
            End If
            dsAudio.Dispose()

            If component.Request("Posted", True) <> "Y" Then
                component.Points_Check_Redirect(GetModuleID, "PostDownloadFile")
            End If
            control.ExecuteSQL(0, "UPDATE LibrariesFiles SET Downloads=Downloads+1 WHERE FileID='" & component.FixWord(component.Request("FileID", True)) & "'")

            ' LCase makes the ending test ignore case, so TRACK.WMA also takes the media-object
            ' branch.
            If LCase(Microsoft.VisualBasic.Right(strAudioName, 4)) = ".wma" Then
                strStringBuilder.Send("<script type=""text/javascript"">")
                strStringBuilder.Send("function PlayAudioFile(){")
                strStringBuilder.Send("var strText = '';")
                strStringBuilder.Send("strText = strText + '<OBJECT id=""audiofile"" width=""320"" height=""240"" CLASSID=""CLSID:6BF52A52-394A-11d3-B153-00C04F79FAA6"" type=""application/x-oleobject"">';")
                strStringBuilder.Send("strText = strText + '<PARAM name=""URL"" value=""" & component.GetDirValue("LibraryDir", True) & strAudioName & """>';")
                strStringBuilder.Send("strText = strText + '<PARAM name=""SendPlayStateChangeEvents"" value=""True"">';")
                strStringBuilder.Send("strText = strText + '<PARAM name=""AutoStart"" value=""True"">';")
                strStringBuilder.Send("strText = strText + '<PARAM name=""uiMode"" value=""none"">';")
                strStringBuilder.Send("strText = strText + '<PARAM name=""PlayCount"" value=""0"">';")
                strStringBuilder.Send("strText = strText + '</OBJECT>'")
                ' The object markup is built as a string and written into idPlayer, so nothing
                ' plays until PlayAudioFile runs.
                strStringBuilder.Send("document.getElementById('idPlayer').innerHTML=strText;")
                strStringBuilder.Send("}")
                strStringBuilder.Send("</script>")
            Else
                strStringBuilder.Send("<script type=""text/javascript"">")

                strStringBuilder.Send("function PlayAudioFile(){")
                strStringBuilder.Send("var s2 = new SWFObject(""audioplayer.swf"", ""single"", ""240"", ""17"", ""7"");")
                strStringBuilder.Send("s2.addVariable(""file"",""" & component.GetDirValue("LibraryDir", True) & strAudioName & """);")
                strStringBuilder.Send("s2.addVariable(""backcolor"",""0xFFFFFF"");")
                strStringBuilder.Send("s2.addVariable(""frontcolor"",""0x000000"");")
                strStringBuilder.Send("s2.addVariable(""lightcolor"",""0xAAAAAA"");")
                strStringBuilder.Send("s2.addVariable(""screencolor"",""0xAAAAAA"");")
                strStringBuilder.Send("s2.addVariable(""displayheight"",""0"");")
                strStringBuilder.Send("s2.addVariable(""autostart"",""true"");")
                strStringBuilder.Send("s2.addVariable(""shuffle"",""false"");")
                strStringBuilder.Send("s2.addVariable(""width"",""240"");")
                strStringBuilder.Send("s2.addVariable(""height"",""17"");")
                strStringBuilder.Send("s2.write('idPlayer');")

                strStringBuilder.Send("}")

                strStringBuilder.Send("</script>")
            End If

            strStringBuilder.Send("<table align=""center"" width=""480"">")
            strStringBuilder.Send("<tr><td colspan=""3"" align=""center"">")
            strStringBuilder.Send("<div id=""idPlayer""></div>")
            ' The call sits right after the idPlayer div so that the element exists when
            ' PlayAudioFile writes into it.
            strStringBuilder.Send("<script type=""text/javascript"" language=""JavaScript"">PlayAudioFile()</script>")
            ' The profile link appears unless LibraryAudioPro is exactly No, and never for .wma
            ' files.
            If component.Setup(GetModuleID, "LibraryAudioPro") <> "No" And LCase(Microsoft.VisualBasic.Right(strAudioName, 4)) <> ".wma" Then
                strStringBuilder.Send(component.insHref("profiles.aspx?DoAction=AttachFile&UploadID=" & clsEncoding.UrlEncode(strAudioID), "Add to my Profile", , True))
            End If
            strStringBuilder.Send("</td></tr>")

            strStringBuilder.Send("<tr><td width=""33%"" valign=""top"">")
            If component.Setup(8, "CNRREnable") = "Yes" Then
                strStringBuilder.Send(component.LangText("Rating:") & " " & component.Rating_Stars(GetModuleID, component.Request("FileID", True)))

                ' The rating form posts Show=ViewAudio along with FileID, CatID and ListUnder.
                If component.Rating_Check(GetModuleID, component.Request("FileID", True)) = False And component.Setup(8, "CNRREnable") = "Yes" Then
                    strStringBuilder.Send(component.startForm("rating.aspx?DoAction=SaveRating", "frmRating"))
                    strStringBuilder.Send(component.insHidden("FileID", component.Request("FileID", True)))
                    strStringBuilder.Send(component.insHidden("CatID", component.Request("CatID", True)))
                    strStringBuilder.Send(component.insHidden("ListUnder", component.Request("ListUnder", True)))
                    strStringBuilder.Send(component.insHidden("Show", "ViewAudio"))
                    strStringBuilder.Send(component.LangText("Rate Video") & " ")
                    strStringBuilder.Send(component.Rating_Dropdown())
                    strStringBuilder.Send(" " & component.InsButton("Rate It", "javascript:document.frmRating.submit()"))
                    strStringBuilder.Send(component.endForm)
                End If
            End If

            strStringBuilder.Send("</td><td width=""33%"" align=""center"" valign=""top"">")
            If blnCheckout = True Then
                strStringBuilder.Send(component.insHref(component.Add_Cart_Item(strCheckout_Button, 1, dblCheckout_Price, 0, 0, "1m", GetModuleID) & "", "Purchase Download", , True))
            End If
            strStringBuilder.Send("</td><td width=""33%"" align=""right"" valign=""top"">")
            strStringBuilder.Send(component.LangText("Views:") & " " & lngTotalDownloads)
            strStringBuilder.Send("</td></tr>")
            strStringBuilder.Send("<tr><td colspan=""3"" align=""center""><br/>")

            If component.Setup(8, "CNRCEnable") = "Yes" Then
                strStringBuilder.Send(objComments.PUB_Comments_View(component.Request("FileID", True), GetModuleID))
                If objComments.PUB_Comments_Check(GetModuleID, component.Request("FileID", True)) = False Then
                    strStringBuilder.Send(objComments.PUB_Comments_Post("comment.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&FileID=" & clsEncoding.UrlEncode(component.Request("FileID", True)) & "&"))
                End If
            End If

            strStringBuilder.Send("</td></tr>")
            strStringBuilder.Send("</table>")

            USR_Library_View_Audio = strStringBuilder.HTMLsource
        End If
    End Function

    ''' <summary>
    ''' Lists files the session user has bought: that user's invoices whose module '10' products are
    ''' named like a LibrariesFiles title (Field1) with eDownload set, latest order first. Each row
    ''' links to UpdateCount with DownloadFile=Yes, which may count the download and redirects to
    ''' the file when an Uploads row exists. Matching is by title through a join, so two files
    ''' sharing one Field1 both appear, and a file bought twice is listed twice.
    ''' </summary>
    Public Function USR_Library_My_Downloads() As String
        Dim strStringBuilder As New StringBlock
        Dim lngCounter As Integer = 0
        Dim dsDocuments As DataSet

        component.RequireLogin("2")

        dsDocuments = New DataSet
        dsDocuments = control.ExecuteSQL(1, "SELECT FL.FileID,FL.CatID,FL.Field1,FL.DatePosted FROM LibrariesFiles AS FL,Invoices AS INV,Invoices_Products AS IP WHERE INV.InvoiceID=IP.InvoiceID AND IP.ProductName=FL.Field1 AND IP.ModuleID='10' AND INV.UserID='" & component.Session_User_ID() & "' AND FL.eDownload='1' ORDER BY INV.OrderDate DESC")
        If dsDocuments.Tables(0).Rows.Count = 0 Then
            strStringBuilder.Send("<p class=""errorMsg"">" & component.LangText("No files available for download.") & "</p>")
        Else
            strStringBuilder.Send(component.startTable(GetModuleID))
            strStringBuilder.Send(component.drawTitleBar("My Downloads", "3", "", True))
            strStringBuilder.Send(component.startRow())
            strStringBuilder.Send(component.drawColumn(1, , "Program / Title", True))
            strStringBuilder.Send(component.drawColumn(2, , "Date Posted", True))
            strStringBuilder.Send(component.drawColumn(3, , "Download", True))
            strStringBuilder.Send(component.endRow())

            For Each drRows As DataRow In dsDocuments.Tables(0).Rows
                lngCounter = lngCounter + 1
                strStringBuilder.Send(component.startRow())
                strStringBuilder.Send(component.drawColumn(1, lngCounter, component.openNull(drRows("Field1"))))
                strStringBuilder.Send(component.drawColumn(2, lngCounter, component.openNull(drRows("DatePosted"))))
                strStringBuilder.Send(component.drawColumn(3, lngCounter, component.insHref("library.aspx?DoAction=UpdateCount&DownloadFile=Yes&FileID=" & component.openNull(drRows("FileID")) & "&CatID=" & component.openNull(drRows("CatID")), "Download", , True)))
                strStringBuilder.Send(component.endRow())
            Next

            strStringBuilder.Send(component.endTable())
        End If
        dsDocuments.Dispose()

        USR_Library_My_Downloads = strStringBuilder.HTMLsource
    End Function

    ''' <summary>
    ''' Builds the type-specific inputs of the library form. With fromAJAX True it loads its own
    ''' values: from the record for the posted FileID when there is one, otherwise from the posted
    ''' fields. With False it keeps the passed values and takes only CatID from the request. Either
    ''' way a matching category row replaces GetCatType, so a passed type, such as Audio forced by
    ''' From=Profile, survives only when no category row matches.
    ''' </summary>
    Public Function PUB_Library_AJAX_Modify(ByVal fromAJAX As Boolean, Optional ByVal GetCatType As String = "", Optional ByVal GetField1 As String = "", Optional ByVal GetField2 As String = "", Optional ByVal GetField3 As String = "", Optional ByVal GetField4 As String = "", Optional ByVal GetFileName As String = "", Optional ByVal strFileName As String = "") As String
        Dim strStringBuilder As New StringBlock
        Dim strCatID As String = ""
        Dim blnAppChecks As Boolean = False
        Dim dsCategory As DataSet

        If fromAJAX = True Then
            dsCategory = New DataSet
            ' On an edit, the FileName column from Upload_SQL_Select replaces any GetFileName
            ' passed in.
            dsCategory = control.ExecuteSQL(1, "SELECT LF.*," & component.Upload_SQL_Select("LF.FileID", GetModuleID, "1", "FileName") & " FROM LibrariesFiles AS LF WHERE LF.FileID='" & component.FixWord(component.Request("FileID", True)) & "'")
            If dsCategory.Tables(0).Rows.Count = 0 Then
                strCatID = component.Request("CatID", True)

                GetField1 = component.Request("Field1", True)
                GetField2 = component.Request("Field2", True)
                GetField3 = component.Request("Field3", True)
                GetField4 = component.Request("Field4", True)
            Else
                strCatID = component.openNull(dsCategory.Tables(0).Rows(0)("CatID"))
                GetFileName = component.openNull(dsCategory.Tables(0).Rows(0)("FileName"))

                GetField1 = component.openNull(dsCategory.Tables(0).Rows(0)("Field1"))
                GetField2 = component.openNull(dsCategory.Tables(0).Rows(0)("Field2"))
                GetField3 = component.openNull(dsCategory.Tables(0).Rows(0)("Field3"))
                GetField4 = component.openNull(dsCategory.Tables(0).Rows(0)("Field4"))
            End If
            dsCategory.Dispose()
            strFileName = Generate_GUID()
        Else
            strCatID = component.Request("CatID", True)
        End If

        ' Runs in both modes, so the category row, not the caller, decides the type whenever one
        ' is found.
        dsCategory = control.ExecuteSQL(1, "SELECT CatType FROM Categories WHERE CatID='" & component.FixWord(strCatID) & "'")
        If dsCategory.Tables(0).Rows.Count > 0 Then
            GetCatType = component.openNull(dsCategory.Tables(0).Rows(0)("CatType"))
        End If
        dsCategory.Dispose()

        ' Every branch posts Field1, Field2 and Field3 in some form, visible or hidden, so
        ' PUB_Library_File_Save's field list always receives them.
        Select Case GetCatType
            Case "Audio"
                strStringBuilder.Send(component.makeLabel("Song Title", True))
                strStringBuilder.Send(component.insTextbox("Field1", "200", "60", GetField1) & "<br/>")

                strStringBuilder.Send(component.makeLabel("Album", True))
                strStringBuilder.Send(component.insTextbox("Field2", "200", "60", GetField2) & "<br/>")

                strStringBuilder.Send(component.insHidden("Field3", GetField3))

                ' Non-admins do not see the price but post the stored one back as a hidden Field4.
                ' For Audio and Video an admin gets the price box in the OfferPrice block below;
                ' for Document and Image an admin gets no Field4 input.
                If component.CompareKeys(component.Security("LibraryAdmin"), True) = False Then
                    strStringBuilder.Send(component.insHidden("Field4", GetField4))
                End If

                ' blnAppChecks marks the media types that may offer a cart purchase. The software
                ' branch leaves it False because its price box is always shown.
                blnAppChecks = True
            Case "Document"
                strStringBuilder.Send(component.makeLabel("Document Title", True))
                strStringBuilder.Send(component.insTextbox("Field1", "200", "60", GetField1) & "<br/>")

                strStringBuilder.Send(component.makeLabel("Description", True))
                strStringBuilder.Send(component.insTextarea("Field3", "200", "70", GetField3) & "<br/>")

                strStringBuilder.Send(component.insHidden("Field2", GetField2))

                If component.CompareKeys(component.Security("LibraryAdmin"), True) = False Then
                    strStringBuilder.Send(component.insHidden("Field4", GetField4))
                End If

                blnAppChecks = True
            Case "Video"
                strStringBuilder.Send(component.makeLabel("Video Title", True))
                strStringBuilder.Send(component.insTextbox("Field1", "200", "60", GetField1) & "<br/>")

                strStringBuilder.Send(component.makeLabel("Description", True))
                strStringBuilder.Send(component.insTextarea("Field3", "200", "70", GetField3) & "<br/>")

                strStringBuilder.Send(component.insHidden("Field2", GetField2))

                If component.CompareKeys(component.Security("LibraryAdmin"), True) = False Then
                    strStringBuilder.Send(component.insHidden("Field4", GetField4))
                End If

                blnAppChecks = True
            Case "Image"
                strStringBuilder.Send(component.makeLabel("Caption", True))
                strStringBuilder.Send(component.insTextbox("Field1", "200", "100", GetField1) & "<br/>")

                strStringBuilder.Send(component.insHidden("Field2", GetField2))

                strStringBuilder.Send(component.insHidden("Field3", GetField3))

                If component.CompareKeys(component.Security("LibraryAdmin"), True) = False Then
                    strStringBuilder.Send(component.insHidden("Field4", GetField4))
                End If

                blnAppChecks = True
            Case Else
                strStringBuilder.Send(component.makeLabel("Program Name", True))
                strStringBuilder.Send(component.insTextbox("Field1", "200", "60", GetField1) & "<br/>")

                strStringBuilder.Send(component.makeLabel("Version", True))
                strStringBuilder.Send(component.insTextbox("Field2", "200", "60", GetField2) & "<br/>")

                strStringBuilder.Send(component.makeLabel("Price", True))
                ' The software price is a visible input for everyone, and Verify checks it as an
                ' Integer.
                strStringBuilder.Send(component.insTextbox("Field4", "200", "60", GetField4) & "<br/>")

                strStringBuilder.Send(component.makeLabel("Description", True))
                strStringBuilder.Send(component.insTextarea("Field3", "200", "70", GetField3) & "<br/>")
        End Select

        ' Only LibraryAdmin holders on Audio or Video see this block. Ticking OfferPrice posts 1,
        ' which PUB_Library_File_Save stores as eDownload. The click handler only shows or hides
        ' the price span, which starts hidden.
        If component.CompareKeys(component.Security("LibraryAdmin"), True) = True And blnAppChecks = True And (GetCatType = "Audio" Or GetCatType = "Video") Then
            strStringBuilder.Send(component.insCheckbox("OfferPrice", "1", "", "", " onclick=""try{if(document.frmLibrary.OfferPrice.checked == true){document.getElementById('idShowPrice').style.display='';}else{document.getElementById('idShowPrice').style.display='none';}}catch(e){}""") & " " & component.LangText("Offer downloadable purchase through the shopping cart") & "<br/>")
            strStringBuilder.Send("<span id=""idShowPrice"" style=""display:none"">")
            strStringBuilder.Send(component.makeLabel("Price", False))
            strStringBuilder.Send(component.insTextbox("Field4", "200", "60", GetField4) & "<br/>")
            strStringBuilder.Send("</span>")
        End If

        PUB_Library_AJAX_Modify = strStringBuilder.HTMLsource()
    End Function

    ''' <summary>
    ''' Fixed message shown after a post that awaits approval; it reads no request or database
    ''' values.
    ''' </summary>
    Public Function USR_Library_Waiting_Approval() As String
        USR_Library_Waiting_Approval = "<p class=""SuccessMsg"">" & component.LangText("The file that you have just posted is waiting for approval.") & "</p>"
    End Function

#End Region

End Class
