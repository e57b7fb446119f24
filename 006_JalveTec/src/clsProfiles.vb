Option Strict Off
Option Explicit On

''' <summary>
''' Renders the profile pages of the module numbered GetModuleID. This covers the public listing,
''' the create/edit form and its save, the single-profile view with ratings and friends, search, and
''' admin management. Each method builds HTML in a StringBlock and returns its HTMLsource; request,
''' session and setting values all come through the component helper.
''' </summary>
Public Class clsProfiles
    ''' <summary>
    ''' Database access object. Its ExecuteSQL takes 1 wherever a DataSet is read back and 0 for
    ''' most inserts, updates and deletes.
    ''' </summary>
    Private control As New clsDBOpen
    ''' <summary>
    ''' Shared helper that supplies settings (Setup), request and session values, language text, SQL
    ''' fragments and HTML widgets to every method here.
    ''' </summary>
    Private component As New clsFunctions
    ''' <summary>
    ''' Module number passed to settings, picture uploads, custom fields, reviews, comments and
    ''' approvals. Music uploads use the separate literal 630 and are keyed by profile id rather
    ''' than user id.
    ''' </summary>
    Const GetModuleID As Long = 63

    ''' <summary>
    ''' Returns one page of the public listing of approved profiles, followed by a page-list link
    ''' bar. Each entry is rendered by USR_Profiles_List, which reloads that member's details;
    ''' intCol is passed along only to alternate the row style.
    ''' </summary>
    Function USR_Profiles_Main() As String
        Dim objStrBlk As New StringBlock
        Dim arrRecord As DataSet
        Dim intPage As Integer = 0
        Dim intRecordCount As Integer = 0
        Dim lngOffset As Integer = 0
        Dim lngFirstRec As Integer = 0
        Dim lngLastRec As Integer = 0
        Dim intTotalPages As Integer = 0
        Dim intCounter As Integer
        Dim intCol As Integer = 0
        Dim strLayout As String

        ' A value of "Yes" switches to a two-column table in which each loop pass renders two
        ' profiles.
        strLayout = component.Setup(GetModuleID, "Profiles2Col")
        ' RequireLogin runs first; CompareKeys on the same security value then decides access, and
        ' when it is False the caller gets the markup of error 300 without any query being run.
        component.RequireLogin(component.Security("ProfilesAccess"))
        If component.CompareKeys(component.Security("ProfilesAccess"), True, "") = False Then
            Return component.Error_Show(300)
        Else
            arrRecord = New Data.DataSet
            ' Members are joined to their approved Profiles and ordered by username. When
            ' PortalProfiles (setting of module 60) is "Yes" profiles from every portal are
            ' listed; otherwise only those with the current PortalID.
            arrRecord = control.ExecuteSQL(1, "SELECT M.UserID,P.Views FROM Members M,Profiles P WHERE M.UserID=P.UserID AND P.Approved='1'" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND P.PortalID='" & component.intPortalID & "'") & " ORDER BY M.Username")

            ' Val turns a missing or non-numeric Page parameter into 0, which the check below
            ' treats as page 1.
            intPage = Val(component.Request("Page"))
            ' lngOffset is one less than the records-per-page setting, so the inclusive window
            ' lngFirstRec to lngLastRec holds exactly RecPerAPage rows. The same value is handed
            ' to PageList below.
            lngOffset = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intRecordCount = arrRecord.Tables(0).Rows.Count
            intTotalPages = If(lngOffset > 0, intRecordCount / lngOffset, 0)
            If intRecordCount Mod 20 Then intTotalPages = intTotalPages + 0
            ' Page 0, 1 or a negative page all start at row 0, and intPage is reset to 1 so the
            ' page list marks the first page.
            If intPage <= 1 Then
                lngFirstRec = 0
                intPage = 1
            Else
                ' With RecPerAPage 10 (lngOffset 9), page 2 gives 18 - 9 + 2 - 1 = 10 and page 3
                ' gives 27 - 9 + 3 - 1 = 20. Each page therefore starts RecPerAPage rows after the
                ' previous one.
                lngFirstRec = (intPage * (lngOffset)) - lngOffset + intPage - 1
            End If
            lngLastRec = lngFirstRec + lngOffset
            ' Clamps the window to the data: 15 records on page 2 gives lngLastRec 19, which is
            ' lowered to 14. With 19 records lngLastRec stays 19, and the Exit For inside the loop
            ' stops at index 19 instead.
            If intRecordCount < lngLastRec Then lngLastRec = intRecordCount - 1

            If arrRecord.Tables(0).Rows.Count > 0 Then
                If strLayout = "Yes" Then
                    objStrBlk.Send("<table width=""100%"">")
                End If
                For intCounter = lngFirstRec To lngLastRec
                    ' Stops once the zero-based index equals the row count, which covers a window
                    ' reaching one past the data.
                    If arrRecord.Tables(0).Rows.Count = intCounter Then Exit For
                    If strLayout = "Yes" Then
                        objStrBlk.Send("<tr><td valign=""top"">")
                        ' Only the UserID and Views columns of the listing row are handed on;
                        ' every other field of the card comes from USR_Profiles_List's own query.
                        objStrBlk.Send(USR_Profiles_List(component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("UserID")), component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("Views")), intCol))
                        objStrBlk.Send("</td>")
                        objStrBlk.Send("<td valign=""top"">")
                        ' Advances the loop variable by hand so the second cell shows the next
                        ' record. Together with Next, the loop moves two records per pass: 0 and
                        ' 1, then 2 and 3.
                        intCounter = intCounter + 1
                        ' When the first cell held the final record, the loop ends before the
                        ' second cell is written.
                        If arrRecord.Tables(0).Rows.Count = intCounter Then Exit For
                        ' intCol rises once per rendered profile, so the row class chosen inside
                        ' USR_Profiles_List alternates per profile, not per table row.
                        intCol = intCol + 1
                        objStrBlk.Send(USR_Profiles_List(component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("UserID")), component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("Views")), intCol))
                        objStrBlk.Send("</td></tr>")
                        intCol = intCol + 1
                    Else
                        ' Single-column layout: one card per loop pass, and each card is its own
                        ' table.
                        objStrBlk.Send(USR_Profiles_List(component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("UserID")), component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("Views")), intCol))
                        intCol = intCol + 1
                    End If
                Next
                If strLayout = "Yes" Then
                    objStrBlk.Send("</table>")
                End If
            End If
            arrRecord.Dispose()

            ' The page list receives the full record count, not just this page's rows, together
            ' with lngOffset and the current page number.
            objStrBlk.Send(component.PageList(intRecordCount, lngOffset, intPage, "profiles.aspx?", ""))

            Return objStrBlk.HTMLsource
        End If
    End Function
    ''' <summary>
    ''' Renders one profile card for the listing. A fresh Members query supplies username, gender,
    ''' location, last login, zip code and picture, while intViews comes from the caller. The third
    ''' parameter only feeds OffSetRows, which picks TableBody1 or TableBody2 for the card.
    ''' </summary>
    Function USR_Profiles_List(ByVal strUserID As String, ByVal intViews As Long, ByVal intRecordCount As Long) As String
        Dim objStrBlk As New StringBlock
        Dim strMemberID As String = ""
        Dim strAge As String = ""
        Dim strPhoto As String = ""
        Dim strGender As String = ""
        Dim strLocation As String = ""
        Dim strZipCode As String = ""
        Dim dateLastLogin As Date = Date.Now
        Dim strUsername As String = ""
        Dim strLink As String = ""
        Dim arrRecord As Data.DataSet

        objStrBlk.Send("<table width=""95%"" border=""0"" align=""center"">")
        If component.OffSetRows(intRecordCount) Then
            objStrBlk.Send("<tr class=""TableBody1"">")
        Else
            objStrBlk.Send("<tr class=""TableBody2"">")
        End If
        arrRecord = New Data.DataSet
        ' Upload_SQL_Select adds a FileName column for this module's picture of the user, so the
        ' photo and the member fields arrive in one row.
        arrRecord = control.ExecuteSQL(1, "SELECT M.Username,M.Male,M.City,M.State,M.BirthDate,M.LastLogin,M.ZipCode," & component.Upload_SQL_Select("", GetModuleID, "1", "FileName", "M.UserID") & " FROM Members AS M WHERE M.UserID='" & component.FixWord(strUserID) & "'")
        ' When no member row exists every local keeps its default: empty strings, and the current
        ' time for the last login.
        If arrRecord.Tables(0).Rows.Count > 0 Then
            strPhoto = component.openNull(arrRecord.Tables(0).Rows(0).Item("FileName"))
            If component.openBoolean(arrRecord.Tables(0).Rows(0).Item("Male")) Then
                strGender = "Male"
            Else
                strGender = "Female"
            End If
            strLocation = component.openNull(arrRecord.Tables(0).Rows(0).Item("City")) & ", " & component.openNull(arrRecord.Tables(0).Rows(0).Item("State"))
            ' strMemberID is only set here, so the profile link below carries an empty UserID when
            ' the member was not found.
            strMemberID = strUserID
            ' Age comes from GetUserAge with the member id, not from the BirthDate column selected
            ' above.
            strAge = component.GetUserAge(strMemberID)
            dateLastLogin = component.openNull(arrRecord.Tables(0).Rows(0).Item("LastLogin"))
            strZipCode = component.openNull(arrRecord.Tables(0).Rows(0).Item("ZipCode"))
            strUsername = component.openNull(arrRecord.Tables(0).Rows(0).Item("Username"))
        End If
        arrRecord.Dispose()
        ' The same ViewProfile link, with the member id URL-encoded, is used for both the photo
        ' and the username.
        strLink = "profiles.aspx?DoAction=ViewProfile&UserID=" & UrlEncode(strMemberID)

        objStrBlk.Send("<td><table width=""100%""><tr>")

        objStrBlk.Send("<td width=""50%"" valign=""top"">" & component.insHref(strLink, component.LoadImage(strPhoto, GetModuleID, 1, False, "left", ""), "", False))
        objStrBlk.Send("<b>" & component.insHref(strLink, strUsername, "", False) & "</b><br/>")
        objStrBlk.Send(component.LangText("Last Login") & ": " & component.Format_Date(dateLastLogin, 1, 1) & "<br/>")
        objStrBlk.Send(component.LangText("Views") & ": " & intViews & "</td>")

        objStrBlk.Send("<td width=""50%"" valign=""top"">")
        ' The age and gender lines appear only when this module's AskBirthDate and AskGender
        ' settings are "Yes".
        If component.Setup(GetModuleID, "AskBirthDate") = "Yes" Then objStrBlk.Send(component.LangText("Age") & ": " & strAge & "<br/>")
        If component.Setup(GetModuleID, "AskGender") = "Yes" Then objStrBlk.Send(component.LangText("Gender") & ": " & component.LangText(strGender) & "<br/>")
        ' When City and State are both empty the location is ", ", which trims to "," and so
        ' suppresses the line.
        If Trim(strLocation) <> "," Then objStrBlk.Send(component.LangText("Location") & ": " & strLocation & "<br/>")

        ' The distance line needs a zip code for the signed-in viewer and a SearchRadius setting
        ' (module 3) other than "No". Radius_findZipDistance receives the viewer's zip first and
        ' the listed member's second.
        If component.GetUserInformation("ZipCode") <> "" And component.Setup(3, "SearchRadius") <> "No" Then
            objStrBlk.Send("" & component.LangText("Distance") & ": " & component.Radius_findZipDistance(component.GetUserInformation("ZipCode"), strZipCode) & " " & component.LangText("Miles") & "")
        End If
        objStrBlk.Send("</td></tr></table></td></tr>")
        objStrBlk.Send("</table><br/>")

        Return objStrBlk.HTMLsource
    End Function
    ''' <summary>
    ''' Builds the create-or-edit profile form. fromAdmin decides whose profile is edited (UserID
    ''' from the request for an admin, the session user otherwise) and where the form posts.
    ''' strTitle, set to "Create Profile" or "Edit Profile" after the lookup, is the flag later
    ''' branches test to tell a new profile from an existing one.
    ''' </summary>
    Function PUB_Profiles_Modify(ByVal fromAdmin As Boolean) As String
        Dim objStrBlk As New StringBlock
        Dim objComment As New clsComments
        Dim strUserID As String = ""
        Dim strUsername As String = ""
        Dim intWidth As Integer = 0
        Dim lngProfileType As Long = 0
        Dim lngTotalPhotos As Long = 0
        Dim strAboutMe As String = ""
        Dim strAboutMyMatch As String = ""
        Dim strEnableComment As String = ""
        Dim strEnableMatch As String = ""
        Dim strHotOrNot As String = ""
        Dim strTitle As String = ""
        Dim lngStartingPhotos As Long = 0
        Dim lngLeft As Long = 0
        Dim intWeight As Integer = 0
        Dim arrRecord As Data.DataSet
        Dim strProfileID As String = ""

        component.RequireLogin(component.Security("ProfilesModify"))
        If fromAdmin Then
            strUserID = component.Request("UserID")
            strUsername = component.UserIDRead(strUserID)
        Else
            strUserID = component.Session_User_ID
            ' On the user path the profile is always the session user's own.
            strUsername = component.Session_User_Name
        End If

        'Delete music profile
        If component.Request("DoAction") = "DeleteMusic" Then
            control.ExecuteSQL(0, "DELETE FROM Uploads WHERE UploadID='" & component.FixWord(component.Request("UploadID")) & "' AND UserID='" & component.FixWord(component.Session_User_ID) & "'")
        End If

        arrRecord = New Data.DataSet
        ' Upload_SQL_Select_Count adds a FileCount column, the user's uploads for this module,
        ' which is read below as lngTotalPhotos and passed to Upload_Select_Files.
        arrRecord = control.ExecuteSQL(1, "SELECT P.*," & component.Upload_SQL_Select_Count("UploadID", GetModuleID, "P.UserID") & " FROM Profiles AS P WHERE P.UserID='" & component.FixWord(strUserID) & "'" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND P.PortalID='" & component.intPortalID & "'"))
        ' No row means the user has no profile yet in this portal, or in any portal when
        ' PortalProfiles is "Yes".
        If arrRecord.Tables(0).Rows.Count = 0 Then 'Add a new profile
            If fromAdmin = False Then
                ' Only the user path calls Points_Check_Redirect before a profile is created;
                ' admins skip it.
                component.Points_Check_Redirect(GetModuleID, "PostAddProfile")
            End If
            ' A new profile starts with all three checkboxes ticked.
            strHotOrNot = " checked=""checked"""
            strEnableComment = " checked=""checked"""
            strEnableMatch = " checked=""checked"""
            strTitle = "Create Profile"
        Else 'Modify profile
            ' Val turns a missing or non-numeric ProfileType into 0, which matches none of the
            ' options 1 to 3, so no option is preselected.
            lngProfileType = Val(component.openNull(arrRecord.Tables(0).Rows(0).Item("ProfileType")))
            strProfileID = component.openNull(arrRecord.Tables(0).Rows(0).Item("ProfileID"))
            lngTotalPhotos = component.openNull(arrRecord.Tables(0).Rows(0).Item("FileCount"))
            strAboutMe = component.openNull(arrRecord.Tables(0).Rows(0).Item("AboutMe"))
            strAboutMyMatch = component.openNull(arrRecord.Tables(0).Rows(0).Item("AboutMyMatch"))
            ' Each checkbox string stays empty unless its stored flag is true, and an empty string
            ' renders the box unticked.
            If component.openBoolean(arrRecord.Tables(0).Rows(0).Item("EnableComment")) Then strEnableComment = " checked=""checked"""
            If component.openBoolean(arrRecord.Tables(0).Rows(0).Item("EnableMatch")) Then strEnableMatch = " checked=""checked"""
            If component.openBoolean(arrRecord.Tables(0).Rows(0).Item("HotOrNot")) Then strHotOrNot = " checked=""checked"""
            strTitle = "Edit Profile"
        End If
        arrRecord.Dispose()

        'Form Start
        objStrBlk.Send(component.Verify_Form("frmProfile", "", "", "", "START", "", "", "Verify", False, 1))

        ' When pictures are required (ProfilesRPic) on a new profile, the script compares the text
        ' of idTotalFiles with the translated "no pictures" and "0 total pictures" messages. If
        ' either matches, it appends a required-field message to atext.
        If component.Setup(GetModuleID, "ProfilesRPic") = "Yes" And strTitle = "Create Profile" Then
            objStrBlk.Send("if(document.getElementById('idTotalFiles').innerHTML == unescape('" & EscQuotes(component.LangText("(No Pictures Selected)")) & "') || document.getElementById('idTotalFiles').innerHTML == unescape('" & EscQuotes(component.LangText("(~~0~~) Total Pictures")) & "'))")
            objStrBlk.Send("{atext = atext + unescape('" & EscQuotes("Your Picture") & ": " & component.LangText("Required field.") & "<br/>');}")
        End If

        objStrBlk.Send(component.Verify_Form_Custom("frmProfile", GetModuleID))
        ' The script copies the oEdit2 editor body into the AboutMyMatch field before submission.
        ' It is only emitted under the same ProfilesMatch condition that renders that editor
        ' below.
        If component.Setup(GetModuleID, "ProfilesMatch") = "Yes" Then objStrBlk.Send("document.frmProfile.elements.AboutMyMatch.value = oEdit2.getHTMLBody();")
        objStrBlk.Send(component.Verify_Form("frmProfile", "AboutMe", "About Me", "WYSIWYG", "END", "", "", "Verify", False, 1))

        ' An existing profile also gets an ImageVerify routine for the UploadPhoto form's FileName
        ' field.
        If strTitle <> "Create Profile" Then
            objStrBlk.Send(component.Verify_Form("UploadPhoto", "FileName", "Image File", "Image", "START", "", "", "ImageVerify", False, 1))
            objStrBlk.Send(component.Verify_Form("UploadPhoto", "", "", "", "END", "", "", "Verify", False, 1))
        End If

        If fromAdmin Then
            ' The admin form posts to the admin page and carries the current PortalID.
            objStrBlk.Send(component.startFieldset("/cwadmin/admprofiles.aspx?DoAction=SaveProfile&PortalID=" & component.intPortalID, strTitle, "Profile", True))
        Else
            ' When the audio library setting (module 10) is not "No", the user form posts to
            ' upload.aspx with hidden fields naming the upload directory, file type, return page
            ' and module number. Otherwise it posts straight to profiles.aspx.
            If component.Setup(10, "LibraryAudioPro") <> "No" Then
                objStrBlk.Send(component.startFieldset("upload.aspx?DoAction=SaveProfile", strTitle, "Profile", True, True))
                objStrBlk.Send(component.insHidden("UploadDirectory", "ImageDir"))
                objStrBlk.Send(component.insHidden("FileType", "Audio"))
                objStrBlk.Send(component.insHidden("PageName", "profiles.aspx"))
                objStrBlk.Send(component.insHidden("ModuleID", GetModuleID))
            Else
                objStrBlk.Send(component.startFieldset("profiles.aspx?DoAction=SaveProfile", strTitle, "Profile", True))
            End If
        End If
        ' The hidden UserID is posted with every form, but PUB_Profiles_Save reads it only when
        ' fromAdmin is true and uses the session user otherwise.
        objStrBlk.Send(component.insHidden("UserID", strUserID))
        ' Admin forms also carry the current filter inputs from Filter_Inputs, as the form in
        ' ADM_Profiles_Manage does.
        If fromAdmin Then objStrBlk.Send(component.Filter_Inputs(GetModuleID))

        ' The type dropdown appears only if at least one of the three ProfilesType labels is
        ' configured. Each option's value is its number 1, 2 or 3, and its text is the setting
        ' itself.
        If component.Setup(GetModuleID, "ProfilesType1") <> "" Or component.Setup(GetModuleID, "ProfilesType2") <> "" Or component.Setup(GetModuleID, "ProfilesType3") <> "" Then
            objStrBlk.Send(component.makeLabel("Profile Type"))
            objStrBlk.Send("<select name=""ProfileType"">")
            If component.Setup(GetModuleID, "ProfilesType1") <> "" Then
                objStrBlk.Send("<option value=""1""" & IIf(lngProfileType = 1, " selected=""selected""", "") & ">" & component.Setup(GetModuleID, "ProfilesType1") & "</option>")
            End If
            If component.Setup(GetModuleID, "ProfilesType2") <> "" Then
                objStrBlk.Send("<option value=""2""" & IIf(lngProfileType = 2, " selected=""selected""", "") & ">" & component.Setup(GetModuleID, "ProfilesType2") & "</option>")
            End If
            If component.Setup(GetModuleID, "ProfilesType3") <> "" Then
                objStrBlk.Send("<option value=""3""" & IIf(lngProfileType = 3, " selected=""selected""", "") & ">" & component.Setup(GetModuleID, "ProfilesType3") & "</option>")
            End If
            objStrBlk.Send("</select><br/>")
        End If

        objStrBlk.Send(component.makeLabel("Username"))
        objStrBlk.Send(strUsername & "<br/>")
        ' For an admin the target user's id is passed to Upload_Select_Files; for a user an empty
        ' string is passed.
        objStrBlk.Send(component.Upload_Select_Files(lngTotalPhotos, GetModuleID, "", IIf(fromAdmin, strUserID, "")))
        ' The Hot or Not checkbox is offered only when HotNotEnable (module 40) is "Enable" and
        ' HotNotProfiles is not "No". Otherwise a hidden HotOrNot of 1 is posted, so the saved
        ' value is 1.
        If component.Setup(40, "HotNotEnable") = "Enable" And component.Setup(40, "HotNotProfiles") <> "No" Then
            objStrBlk.Send(component.insCheckbox("HotOrNot", "1", strHotOrNot) & " " & component.LangText("Show Pictures in Hot or Not") & "<br/>")
        Else
            objStrBlk.Send(component.insHidden("HotOrNot", "1"))
        End If

        ' Age, sex and location are shown read-only from the member record and are not posted with
        ' the form.
        objStrBlk.Send(component.makeLabel("Age"))
        objStrBlk.Send(component.GetUserInformation("Age", strUserID) & "<br/>")
        objStrBlk.Send(component.makeLabel("Sex"))
        objStrBlk.Send(component.GetUserInformation("Sex", strUserID) & "<br/>")
        objStrBlk.Send(component.makeLabel("City/Location"))
        objStrBlk.Send(component.GetUserInformation("City", strUserID) & ", " & component.GetUserInformation("State", strUserID) & "<br/>")
        ' Lists this module's custom fields for the edited user; the same call with "MatchMaker"
        ' below lists the match-maker group.
        objStrBlk.Send(component.Custom_Fields_User_List("frmProfile", GetModuleID, "0", strUserID, "", "1m"))
        objStrBlk.Send(component.insCheckbox("EnableComment", "1", strEnableComment) & " " & component.LangText("Allow users to leave you comments?") & "<br/>")

        objStrBlk.Send(component.LangText("About Me") & "<br/>")
        ' The AboutMe editor is created with index "1"; the AboutMyMatch editor below uses "2".
        objStrBlk.Send(component.insWYSIWYG("AboutMe", "540", "300", "Profile", strAboutMe, False, "", "1", False))
        If component.Setup(GetModuleID, "ProfilesMatch") = "Yes" Then
            objStrBlk.Send(component.LangText("About My Match (Optional)") & "<br/>")
            objStrBlk.Send(component.insWYSIWYG("AboutMyMatch", "540", "300", "Profile", strAboutMyMatch, False, "", "2", False))
            objStrBlk.Send(component.Custom_Fields_User_List("frmProfile", GetModuleID, "0", strUserID, "MatchMaker", "1m"))
            objStrBlk.Send(component.insCheckbox("EnableMatch", "1", strEnableMatch) & " " & component.LangText("Include profile on the match maker search") & "<br/>")
        Else
            ' With match making off, hidden fields post EnableMatch 0 and an empty AboutMyMatch,
            ' so saving clears both.
            objStrBlk.Send(component.insHidden("EnableMatch", "0"))
            objStrBlk.Send(component.insHidden("AboutMyMatch", ""))
        End If

        ' The music section is shown only on the user path and only when the audio library is on.
        ' It looks for an upload of module 630 whose UniqueID is this profile's id; for a new
        ' profile strProfileID is empty.
        If component.Setup(10, "LibraryAudioPro") <> "No" And fromAdmin = False Then
            arrRecord = control.ExecuteSQL(1, "SELECT UploadID FROM Uploads WHERE ModuleID='630' AND UniqueID='" & component.FixWord(strProfileID) & "' AND UserID='" & component.FixWord(component.Session_User_ID) & "'")
            ' With no music stored a file input is offered. Otherwise a DeleteMusic link back to
            ' this page is shown, carrying the upload id and guarded by a confirmation prompt.
            If arrRecord.Tables(0).Rows.Count = 0 Then
                objStrBlk.Send(component.makeLabel("Upload Music"))
                objStrBlk.Send(component.insFileUpload("200", "FileName") & "<br/>")
            Else
                objStrBlk.Send(component.makeLabel("Upload Music"))
                objStrBlk.Send(component.insHref("profiles.aspx?DoAction=DeleteMusic&UploadID=" & component.openNull(arrRecord.Tables(0).Rows(0).Item("UploadID")), "Delete Current Music", "", True, "", "if(confirm(unescape('" & EscQuotes(component.LangText("Are you sure you want to delete this file?")) & "'))) return true; else return false;", "", "", "", True) & "<br/>")
            End If
            arrRecord.Dispose()
        End If
        ' The Save button runs the Verify script assembled at the start of the form.
        objStrBlk.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
        objStrBlk.Send(component.endFieldset())

        ' Comment management applies only to an existing profile, decided by comparing the
        ' translated title with the translated "Create Profile".
        If component.LangText(strTitle) <> component.LangText("Create Profile") Then
            objComment.PUB_Comments_Manage(GetModuleID, strProfileID, "profiles.aspx")
        End If

        Return objStrBlk.HTMLsource
    End Function
    ''' <summary>
    ''' Stores the posted form as an insert or an update of the user's profile row. It then saves
    ''' uploads, custom field answers, the approval state and any music file. A user gets a success
    ''' message back; an admin gets an empty string.
    ''' </summary>
    Function PUB_Profiles_Save(ByVal fromAdmin As Boolean) As String
        Dim objStrBlk As New StringBlock
        Dim objApproval As New clsApproval
        Dim strUserID As String = ""
        Dim strContent As String = ""
        Dim lngWidth As Long = 0
        Dim intCount As Integer = 0
        Dim strProfileID As String = ""
        Dim arrRecord As Data.DataSet

        component.RequireLogin(component.Security("ProfilesModify"))
        If fromAdmin Then
            strUserID = component.Request("UserID")
        Else
            strUserID = component.Session_User_ID
        End If
        arrRecord = New Data.DataSet
        ' The existence check follows the same portal rule as the other queries: one profile per
        ' user per portal, unless PortalProfiles is "Yes".
        arrRecord = control.ExecuteSQL(1, "SELECT ProfileID FROM Profiles WHERE UserID='" & component.FixWord(strUserID) & "'" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND PortalID='" & component.intPortalID & "'"))
        If arrRecord.Tables(0).Rows.Count = 0 Then
            ' A new profile gets its id from GetIdentity; the approval check and the music upload
            ' below both need it.
            strProfileID = GetIdentity()
            strContent = component.LangText("Profile successfully added") & vbCrLf
            ' Activity_Write logs ADDPROFILE or EDITPROFILE with the translated message.
            component.Activity_Write("ADDPROFILE", strContent, GetModuleID, "", "", "")
            ' A new row starts with Views 0, Approved 0 and the current time formatted by
            ' Format_Date style 6. Checkbox values pass through Val, so an unticked box, which
            ' posts nothing, is stored as 0.
            control.ExecuteSQL(0, "INSERT INTO Profiles (ProfileID,UserID,EnableComment,EnableMatch,AboutMe,AboutMyMatch,PortalID,HotOrNot,Views,Approved,DatePosted,ProfileType) VALUES('" & strProfileID & "','" & component.FixWord(strUserID) & "','" & Val(component.Request("EnableComment")) & "','" & Val(component.Request("EnableMatch")) & "','" & component.FixWord(component.Request("AboutMe")) & "','" & component.FixWord(component.Request("AboutMyMatch")) & "','" & component.intPortalID & "','" & Val(component.Request("HotOrNot")) & "','0','0','" & component.Format_Date(Now(), 6, 0) & "','" & component.FixWord(component.Request("ProfileType")) & "')")
            ' Upload_Save_Temp is called here with an empty user id, and on every save again below
            ' with strUserID.
            component.Upload_Save_Temp(GetModuleID, "", "")
        Else
            ' An existing profile keeps its stored id for the approval check and the music upload.
            strProfileID = component.openNull(arrRecord.Tables(0).Rows(0).Item("ProfileID"))
            strContent = component.LangText("Profile successfully edited") & vbCrLf
            component.Activity_Write("EDITPROFILE", strContent, GetModuleID, "", "", "")

            ' The update changes only the posted fields. Views, Approved, DatePosted and PortalID
            ' keep their stored values.
            control.ExecuteSQL(0, "UPDATE Profiles SET EnableComment='" & Val(component.Request("EnableComment")) & "',EnableMatch='" & Val(component.Request("EnableMatch")) & "',AboutMe='" & component.FixWord(component.Request("AboutMe")) & "',AboutMyMatch='" & component.FixWord(component.Request("AboutMyMatch")) & "',HotOrNot='" & Val(component.Request("HotOrNot")) & "',ProfileType='" & component.FixWord(component.Request("ProfileType")) & "' WHERE UserID='" & component.FixWord(strUserID) & "'" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND PortalID='" & component.intPortalID & "'"))
        End If
        arrRecord.Dispose()

        component.Upload_Save_Temp(GetModuleID, "", strUserID)
        component.Custom_Fields_Answers_Save(GetModuleID, "0", strUserID, "")
        ' The approval check runs after the row exists, with the profile id, for both new and
        ' edited profiles.
        objApproval.USR_Approval_Check(GetModuleID, strProfileID, False)
        ' Any posted FileName is saved as an upload of module 630 keyed by the profile id.
        ' PUB_Profiles_Modify and USR_Profiles_View look up music by that same key.
        component.Upload_Save_Record(630, strProfileID, "ImageDir", "1", component.Request("FileName"), "", "")

        If fromAdmin = False Then
            objStrBlk.Send("<p class=""successMsg"">" & component.LangText("Your profile has been successfully saved.") & "</p>")
        End If
        Return objStrBlk.HTMLsource
    End Function
    ''' <summary>
    ''' Shows one member's full profile page for the UserID in the request. The page holds header
    ''' buttons, pictures and a music player, member details, About Me with custom fields, the
    ''' review form, friends, About My Match and comments. Each view adds one to the stored view
    ''' count.
    ''' </summary>
    Function USR_Profiles_View() As String
        Dim objStrBlk As New StringBlock
        Dim objComment As New clsComments
        Dim strProfileID As String = ""
        Dim strUsername As String = ""
        Dim strAboutMe As String = ""
        Dim strAboutMyMatch As String = ""
        Dim bolEnableMatch As Boolean = False
        Dim bolEnableComment As Boolean = False
        Dim lngUserID As Long = 0
        Dim lngCalStars As Long
        Dim lngRatingCount As Long
        Dim strUserID As String
        Dim strGender As String = ""
        Dim strLocation As String = ""
        Dim strAge As String = ""
        Dim dateLastLogin As Date = Date.Now
        Dim dateCreateDate As Date = Date.Now
        Dim lngViews As Long = 0
        Dim intCount As Integer = 0
        Dim lngStarTotal As Long = 0
        Dim lngStars As Long = 0
        Dim bolAlreadyReviewed As Boolean
        Dim lngMusicNum As Long
        Dim arrRecord As Data.DataSet
        Dim arrReview As Data.DataSet
        Dim lngCurrentRating As Long = 0

        lngRatingCount = 0
        lngCalStars = 0
        lngMusicNum = 0
        bolAlreadyReviewed = False

        'View Profile
        strUserID = component.Request("UserID")

        arrRecord = New Data.DataSet
        ' The username comes from a correlated subquery on Members rather than a join.
        arrRecord = control.ExecuteSQL(1, "SELECT *,(SELECT Username FROM Members WHERE UserID=Profiles.UserID) AS Username FROM Profiles WHERE UserID='" & component.FixWord(strUserID) & "'" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND PortalID='" & component.intPortalID & "'"))
        ' An unknown user id ends the page with the markup of error 102.
        If arrRecord.Tables(0).Rows.Count = 0 Then
            objStrBlk.Send(component.Error_Show(102))
            arrRecord.Dispose()
            Return objStrBlk.HTMLsource
        End If
        strProfileID = component.openNull(arrRecord.Tables(0).Rows(0).Item("ProfileID"))
        strUsername = component.openNull(arrRecord.Tables(0).Rows(0).Item("Username"))
        strAboutMe = component.openNull(arrRecord.Tables(0).Rows(0).Item("AboutMe"))
        bolEnableMatch = component.openBoolean(arrRecord.Tables(0).Rows(0).Item("EnableMatch"))
        strAboutMyMatch = component.openNull(arrRecord.Tables(0).Rows(0).Item("AboutMyMatch"))
        bolEnableComment = component.openBoolean(arrRecord.Tables(0).Rows(0).Item("EnableComment"))
        ' The displayed count is the stored value plus one, matching the increment written below,
        ' so the visitor's own view is already counted.
        lngViews = CLng(component.openNull(arrRecord.Tables(0).Rows(0).Item("Views"))) + 1
        arrRecord.Dispose()

        ' Member details come from a separate query; without a member row, gender, location and
        ' age stay empty.
        arrRecord = control.ExecuteSQL(1, "SELECT * FROM Members WHERE UserID='" & component.FixWord(strUserID) & "'")
        If arrRecord.Tables(0).Rows.Count > 0 Then
            If component.openBoolean(arrRecord.Tables(0).Rows(0).Item("Male")) = True Then
                strGender = "Male"
            Else
                strGender = "Female"
            End If
            strLocation = component.openNull(arrRecord.Tables(0).Rows(0).Item("City")) & ", " & component.openNull(arrRecord.Tables(0).Rows(0).Item("State")) & " " & component.openNull(arrRecord.Tables(0).Rows(0).Item("Country"))
            strAge = component.GetUserAge(strUserID)
            ' The IsDate checks keep the default of the current time when LastLogin or CreateDate
            ' is missing or not a date.
            If IsDate(component.openNull(arrRecord.Tables(0).Rows(0).Item("LastLogin"))) = True Then dateLastLogin = component.openNull(arrRecord.Tables(0).Rows(0).Item("LastLogin"))
            If IsDate(component.openNull(arrRecord.Tables(0).Rows(0).Item("CreateDate"))) = True Then dateCreateDate = component.openNull(arrRecord.Tables(0).Rows(0).Item("CreateDate"))
        End If
        arrRecord.Dispose()
        ' The stored count is incremented in SQL rather than by writing lngViews back.
        control.ExecuteSQL(1, "UPDATE Profiles SET Views=Views+1 WHERE UserID='" & component.FixWord(strUserID) & "'" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND PortalID='" & component.intPortalID & "'"))

        objStrBlk.Send("<table class=""Table"" width=""100%"" align=""center"">")
        objStrBlk.Send("<tr class=""TableHeader"">")

        objStrBlk.Send("<td colspan=""2""><b>" & strUsername & "</b><br/>")
        ' Other visitors see Add to Friends, while the owner sees Edit Profile instead. Everyone
        ' sees Send Message and User Information, with names and ids URL-encoded in the links.
        If strUserID <> component.Session_User_ID Then
            objStrBlk.Send(component.InsButton("Add to Friends", "account.aspx?DoAction=SaveFriend&Username=" & UrlEncode(strUsername), "", "") & " ")
        Else
            objStrBlk.Send(component.InsButton("Edit Profile", "profiles.aspx?DoAction=Profile", "", "") & " ")
        End If
        objStrBlk.Send(component.InsButton("Send Message", "messenger.aspx?DoAction=Compose&ToUsername=" & UrlEncode(strUsername), "", "") & " " & component.InsButton("User Information", "userinfo.aspx?UserID=" & UrlEncode(strUserID), "", "") & "</td>")
        objStrBlk.Send("</tr><tr class=""TableBody1"">")

        'Left Column
        objStrBlk.Send("<td>")
        ' Pictures are this module's uploads for the member, keyed by user id.
        objStrBlk.Send(component.Upload_Image_Display("", GetModuleID, strUserID))

        ' Music is an upload of module 630 keyed by the profile id and owned by the member. Only
        ' the first match is played.
        arrRecord = control.ExecuteSQL(1, "SELECT FileName FROM Uploads WHERE ModuleID='630' AND UniqueID='" & component.FixWord(strProfileID) & "' AND UserID='" & component.FixWord(strUserID) & "'")
        If arrRecord.Tables(0).Rows.Count > 0 Then
            ' Emits a PlayAudioFile script that writes an audioplayer.swf object, 240 by 17 with
            ' autostart on, into the idPlayer div, then calls it with the stored file name under
            ' /images/. The div is output before the call that writes into it.
            objStrBlk.Send("<script type=""text/javascript"">")
            objStrBlk.Send("function PlayAudioFile(sFile){")
            objStrBlk.Send("var s2 = new SWFObject(""audioplayer.swf"", ""single"", ""240"", ""17"", ""7"");")
            objStrBlk.Send("s2.addVariable(""file"",""/images/""+sFile);")
            objStrBlk.Send("s2.addVariable(""SendPlayStateChangeEvents"",""True"");")
            objStrBlk.Send("s2.addVariable(""backcolor"",""0xFFFFFF"");")
            objStrBlk.Send("s2.addVariable(""frontcolor"",""0x000000"");")
            objStrBlk.Send("s2.addVariable(""lightcolor"",""0xAAAAAA"");")
            objStrBlk.Send("s2.addVariable(""screencolor"",""0xAAAAAA"");")
            objStrBlk.Send("s2.addVariable(""displayheight"",""0"");")
            objStrBlk.Send("s2.addVariable(""autostart"",""true"");")
            objStrBlk.Send("s2.addVariable(""shuffle"",""false"");")
            objStrBlk.Send("s2.addVariable(""width"",""240"");")
            objStrBlk.Send("s2.addVariable(""height"",""17"");")
            objStrBlk.Send("s2.write('idPlayer');")
            objStrBlk.Send("}")
            objStrBlk.Send("</script>")
            objStrBlk.Send("<br/><div id=""idPlayer"" style=""margin-left:20px;""></div>")
            objStrBlk.Send("<script type=""text/javascript"" language=""JavaScript"">PlayAudioFile('" & component.openNull(arrRecord.Tables(0).Rows(0).Item("FileName")) & "')</script><br/>")
        End If
        arrRecord.Dispose()

        objStrBlk.Send("</td>")

        'Right Column
        objStrBlk.Send("<td valign=""top"" width=""100%""><table>")
        ' The age and gender rows follow the same AskBirthDate and AskGender settings as the
        ' listing cards.
        If component.Setup(GetModuleID, "AskBirthDate") = "Yes" Then
            objStrBlk.Send("<tr>")
            objStrBlk.Send("<td><b>" & component.LangText("Age") & "</b></td>")
            objStrBlk.Send("<td>" & strAge & "<td>")
            objStrBlk.Send("</tr>")
        End If
        If component.Setup(GetModuleID, "AskGender") = "Yes" Then
            objStrBlk.Send("<tr>")
            objStrBlk.Send("<td><b>" & component.LangText("Gender") & "</b></td>")
            objStrBlk.Send("<td>" & strGender & "<td>")
            objStrBlk.Send("</tr>")
        End If
        objStrBlk.Send("<tr>")
        objStrBlk.Send("<td><b>" & component.LangText("Location") & "</b></td>")
        objStrBlk.Send("<td>" & strLocation & "<td>")
        objStrBlk.Send("</tr><tr>")
        objStrBlk.Send("<td><b>" & component.LangText("Member Since") & "</b></td>")
        objStrBlk.Send("<td>" & component.Format_Date(dateCreateDate, 1, 1) & "</td>")
        objStrBlk.Send("</tr><tr>")
        objStrBlk.Send("<td><b>" & component.LangText("Last Login Date") & "</b></td>")
        objStrBlk.Send("<td>" & component.Format_Date(dateLastLogin, 1, 1) & "<td>")
        objStrBlk.Send("</tr><tr>")
        objStrBlk.Send("<td><b>" & component.LangText("Last Login Time") & "</b></td>")
        objStrBlk.Send("<td>" & component.Format_Date(dateLastLogin, 4, 1) & "<td>")
        objStrBlk.Send("</tr><tr>")
        objStrBlk.Send("<td><b>" & component.LangText("Views") & "</b></td>")
        objStrBlk.Send("<td>" & lngViews & "<td>")
        objStrBlk.Send("</tr><tr>")
        objStrBlk.Send("<td colspan=""2"">")

        objStrBlk.Send("</td>")
        objStrBlk.Send("</tr>")
        objStrBlk.Send("</table></td>")
        objStrBlk.Send("</tr>")
        objStrBlk.Send("</table><br/>")

        'About Me Section
        objStrBlk.Send("<table class=""Table"" width=""100%"" align=""center"">")
        objStrBlk.Send("<tr class=""TableHeader"">")
        objStrBlk.Send("<td colspan=""2""><b>" & component.LangText("About Me") & "</b></td>")
        objStrBlk.Send("</tr><tr class=""TableBody1"">")
        objStrBlk.Send("<td colspan=""2"">" & strAboutMe & "<br/><br/>")
        ' This module's custom fields for the member follow the About Me text.
        objStrBlk.Send(component.Custom_Fields_Display(strUserID, "0", GetModuleID))
        objStrBlk.Send("</td>")
        objStrBlk.Send("</tr>")
        objStrBlk.Send("</table><br/>")

        ' Review questions are the Reviews rows whose pipe-delimited ModuleIDs contains this
        ' module's number between pipes. They are ordered by Weight, then Question.
        arrRecord = control.ExecuteSQL(1, "SELECT * FROM Reviews WHERE ModuleIDs LIKE '%|" & GetModuleID & "|%' ORDER BY Weight,Question")
        If arrRecord.Tables(0).Rows.Count > 0 Then
            arrReview = New Data.DataSet
            lngRatingCount = arrRecord.Tables(0).Rows.Count
            objStrBlk.Send("<table class=""Table"" width=""100%"" align=""center"">")
            ' The form posts to DoAction=ReviewMe with the rated member's UserID hidden.
            ' USR_Profiles_Review_User reads one "Review" plus ReviewID field per question.
            objStrBlk.Send(component.startForm("profiles.aspx?DoAction=ReviewMe", "frmReview", "post"))
            objStrBlk.Send(component.insHidden("UserID", strUserID))
            objStrBlk.Send("<tr class=""TableHeader"">")
            objStrBlk.Send("<td colspan=""3""><b>" & component.LangText("Review Me") & "</b></td>")
            objStrBlk.Send("</tr>")
            For Each fRow As DataRow In arrRecord.Tables(0).Rows
                objStrBlk.Send("<tr class=""TableBody1"">")
                objStrBlk.Send("<td valign=""top"" width=""180""><b>" & component.openNull(fRow.Item("Question")) & "</b></td>")
                ' ReviewsUsers keeps a running TotalStars and TotalUsers for each question and
                ' rated member.
                arrReview = control.ExecuteSQL(1, "SELECT * FROM ReviewsUsers WHERE ReviewID='" & component.openNull(fRow.Item("ReviewID"), True) & "' AND UserID='" & component.FixWord(strUserID) & "'")
                If arrReview.Tables(0).Rows.Count = 0 Then
                    objStrBlk.Send("<td valign=""top"">" & component.LangText("Not Rated") & "</td>")
                Else
                    ' The average is TotalStars divided by TotalUsers, stored in a Long and so
                    ' rounded: 14 stars from 3 users is 4.67, shown as 5 stars.
                    lngCurrentRating = CLng(component.openNull(arrReview.Tables(0).Rows(0).Item("TotalStars"))) / CLng(component.openNull(arrReview.Tables(0).Rows(0).Item("TotalUsers")))
                    objStrBlk.Send("<td valign=""top"">" & component.GetRateStars(Val(lngCurrentRating)) & "</td>")
                End If
                arrReview.Dispose()

                objStrBlk.Send("<td valign=""top"">")

                ' Check_Rating decides whether this question is already rated. Only unrated
                ' questions get a dropdown named "Review" plus the ReviewID, with values 5 down to
                ' 1.
                If component.Check_Rating(GetModuleID, component.openNull(fRow.Item("ReviewID")), strUserID) = False Then
                    bolAlreadyReviewed = False
                    objStrBlk.Send("<select name=""Review" & component.openNull(fRow.Item("ReviewID")) & """ class=""Dropdown"">")
                    objStrBlk.Send("<option value=""5"">" & component.LangText("5 Stars") & "</option>")
                    objStrBlk.Send("<option value=""4"">" & component.LangText("4 Stars") & "</option>")
                    objStrBlk.Send("<option value=""3"">" & component.LangText("3 Stars") & "</option>")
                    objStrBlk.Send("<option value=""2"">" & component.LangText("2 Stars") & "</option>")
                    objStrBlk.Send("<option value=""1"">" & component.LangText("1 Stars") & "</option>")
                    objStrBlk.Send("</select>")
                Else
                    ' bolAlreadyReviewed is overwritten for each question, so after the loop it
                    ' reflects only the last question, and that alone decides whether the Save row
                    ' is shown.
                    bolAlreadyReviewed = True
                End If

                objStrBlk.Send("</td>")
                objStrBlk.Send("</tr>")

                control.ExecuteSQL(1, "SELECT ActivityID FROM Activities WHERE ModuleID='" & GetModuleID & "' AND UniqueID='" & component.openNull(fRow.Item("ReviewID"), True) & "' AND UserID='" & component.FixWord(strUserID) & "' AND ActType='RATING'")
                If arrReview.Tables(0).Rows.Count > 0 Then
                    lngCalStars = lngCalStars + 1
                End If
                arrReview.Dispose()
            Next
            If bolAlreadyReviewed = False Then
                objStrBlk.Send("<tr class=""TableBody1"">")
                objStrBlk.Send("<td colspan=""2""></td>")
                objStrBlk.Send("<td>" & component.InsButton("Save", "javascript:document.frmReview.submit()", "", "") & "</td>")
                objStrBlk.Send("</tr>")
            End If
            objStrBlk.Send(component.endForm())
            objStrBlk.Send("</table><br/>")
        End If
        arrRecord.Dispose()

        ' USR_Profiles_View_Friends reads the same UserID request value as this page.
        objStrBlk.Send(USR_Profiles_View_Friends())

        ' About My Match is shown only when the member enabled it, wrote something, and match
        ' making is on for the site.
        If bolEnableMatch = True And strAboutMyMatch <> "" And component.Setup(GetModuleID, "ProfilesMatch") = "Yes" Then
            objStrBlk.Send("<table class=""Table"" width=""100%"" align=""center"">")
            objStrBlk.Send("<tr class=""TableHeader"">")
            objStrBlk.Send("<td><b>" & component.LangText("About My Match") & "</b></td>")
            objStrBlk.Send("</tr><tr class=""TableBody1"">")
            objStrBlk.Send("<td>" & strAboutMyMatch & "</td>")
            ' The GBook anchor is added only for a signed-in visitor on a profile with comments
            ' enabled.
            If bolEnableComment = True And component.Session_User_Name <> "" Then objStrBlk.Send("<A name=""GBook""></a>")
            objStrBlk.Send("</tr>")
            objStrBlk.Send("</table><br/>")
        End If

        ' Comments need both the member's EnableComment flag and the CNRCEnable setting (module
        ' 8). The post form appears only when PUB_Comments_Check returns False for this profile.
        If bolEnableComment = True Then
            If component.Setup(8, "CNRCEnable") = "Yes" Then
                objStrBlk.Send("<br/>")
                objStrBlk.Send(objComment.PUB_Comments_View(strProfileID, GetModuleID, False, strUserID))
                If objComment.PUB_Comments_Check(GetModuleID, strProfileID) = False Then
                    objStrBlk.Send(objComment.PUB_Comments_Post("comment.aspx?ProfileID=" & UrlEncode(strProfileID) & "&UserID=" & UrlEncode(strUserID) & "&"))
                End If
            End If
        End If

        Return objStrBlk.HTMLsource
    End Function
    ''' <summary>
    ''' Returns a box of up to eight approved friends of the UserID in the request, four per row.
    ''' Each entry shows the friend's picture and name, and a More Friends link is added when there
    ''' are more than eight.
    ''' </summary>
    Function USR_Profiles_View_Friends() As String
        Dim objStrBlk As New StringBlock
        Dim arrRecord As New Data.DataSet
        Dim lngTotalFriends As Long = 0
        Dim intCount As Integer

        ' Joins FriendsList to Members on the added user, so ordering is by the friend's username.
        ' The picture column comes from Upload_SQL_Select on FL.AddedUserID.
        arrRecord = control.ExecuteSQL(1, "SELECT FL.ID,FL.AddedUserID,M.BirthDate,M.Male,FL.Approved," & component.Upload_SQL_Select("", GetModuleID, "1", "FileName", "FL.AddedUserID") & ",(SELECT Username FROM Members WHERE UserID=FL.AddedUserID) AS AddedUsername FROM FriendsList AS FL,Members AS M WHERE M.UserID=FL.AddedUserID AND FL.UserID='" & component.FixWord(component.Request("UserID")) & "' AND FL.Approved='1' ORDER BY M.Username")
        If arrRecord.Tables(0).Rows.Count > 0 Then
            lngTotalFriends = arrRecord.Tables(0).Rows.Count
            objStrBlk.Send("<table class=""Table"" width=""100%"" align=""center"">")
            objStrBlk.Send("<tr class=""TableHeader"">")
            ' The header cell spans as many columns as there are friends.
            objStrBlk.Send("<td colspan=""" & lngTotalFriends & """><table cellpadding=""0"" cellspacing=""0"" width=""100%""><tr><td><b>" & component.LangText("My Friends") & "</b></td>")
            If arrRecord.Tables(0).Rows.Count > 8 Then
                objStrBlk.Send("<td align=""right"">.. " & component.insHref("profiles.aspx?DoAction=Friends&UserID=" & UrlEncode(component.Request("UserID")), "More Friends", "", True) & "&nbsp;</td>")
            End If
            objStrBlk.Send("</tr></table></td>")
            objStrBlk.Send("</tr><tr class=""TableBody1"">")
            ' Indexes 0 to 7 cover at most eight friends. Exit For stops earlier when there are
            ' fewer, and index 4 starts the second row.
            For intCount = 0 To 7
                If arrRecord.Tables(0).Rows.Count = intCount Then Exit For
                If intCount = 4 Then
                    objStrBlk.Send("</tr><tr class=""TableBody1"">")
                End If
                ' Both the picture and the name lead to userinfo.aspx with the friend's id, not to
                ' the friend's profile page.
                objStrBlk.Send("<td align=""center"">" & component.LoadImage(component.openNull(arrRecord.Tables(0).Rows(intCount).Item("FileName")), GetModuleID, 1, False, "", "") & "<br/>")
                objStrBlk.Send(component.insHref("userinfo.aspx?UserID=" & component.openNull(arrRecord.Tables(0).Rows(intCount).Item("AddedUserID")), component.openNull(arrRecord.Tables(0).Rows(intCount).Item("AddedUsername")), "", False) & "</td>")
            Next
            objStrBlk.Send("</tr>")
            objStrBlk.Send("</table><br/>")
        End If
        arrRecord.Dispose()

        Return objStrBlk.HTMLsource
    End Function
    ''' <summary>
    ''' Records the ratings posted from USR_Profiles_View's review form for the member named by the
    ''' UserID request value. For each question whose "Review" plus ReviewID field holds 1 to 5, it
    ''' adds the stars to that member's running total and count in ReviewsUsers. It then logs the
    ''' rating with Write_Rating.
    ''' </summary>
    Sub USR_Profiles_Review_User()
        Dim lngAvgStars As Long = 0
        Dim lngTotalUsers As Long = 0
        Dim arrRecord As New Data.DataSet
        Dim arrAvg As Data.DataSet

        arrRecord = control.ExecuteSQL(1, "SELECT * FROM Reviews WHERE ModuleIDs LIKE '%|" & GetModuleID & "|%' ORDER BY Weight,Question")
        If arrRecord.Tables(0).Rows.Count > 0 Then
            arrAvg = New Data.DataSet
            For Each fRow As DataRow In arrRecord.Tables(0).Rows
                ' Values outside 1 to 5, including a missing field that Val reads as 0, leave the
                ' question untouched.
                If Val(component.Request("Review" & component.openNull(fRow.Item("ReviewID")))) >= 1 And Val(component.Request("Review" & component.openNull(fRow.Item("ReviewID")))) <= 5 Then
                    arrAvg = control.ExecuteSQL(1, "SELECT * FROM ReviewsUsers WHERE ReviewID='" & component.openNull(fRow.Item("ReviewID"), True) & "' AND UserID='" & component.FixWord(component.Request("UserID")) & "'")
                    ' With no stored totals, the first rating starts them: the stars as given, and
                    ' one user.
                    If arrAvg.Tables(0).Rows.Count <= 0 Then
                        lngAvgStars = Val(component.Request("Review" & component.openNull(fRow.Item("ReviewID"))))
                        lngTotalUsers = 1
                    Else
                        ' Otherwise the new stars and one more user are added. For example, a
                        ' stored 14 stars from 3 users plus a 5 gives 19 from 4, an average of
                        ' 4.75.
                        lngAvgStars = CLng(component.openNull(arrAvg.Tables(0).Rows(0).Item("TotalStars"))) + CLng(Val(component.Request("Review" & component.openNull(fRow.Item("ReviewID")))))
                        lngTotalUsers = CLng(component.openNull(arrAvg.Tables(0).Rows(0).Item("TotalUsers"))) + 1
                    End If
                    arrAvg.Dispose()
                    ' UpdateRecord receives the key columns UserID,ReviewID with their values. It
                    ' also receives a column list and a value list, each joined by "|%|", with the
                    ' two lists separated by "|$$|".
                    component.UpdateRecord("UserID", "ReviewsUsers", "UserID,ReviewID", component.Request("UserID") & "," & component.openNull(fRow.Item("ReviewID")), "ReviewID|%|TotalStars|%|TotalUsers|$$|" & component.openNull(fRow.Item("ReviewID")) & "|%|" & lngAvgStars & "|%|" & lngTotalUsers, "")
                    ' Write_Rating records the rating for this module, question and member. The
                    ' view page calls Check_Rating with the same three values.
                    component.Write_Rating(GetModuleID, component.openNull(fRow.Item("ReviewID")), component.Request("UserID"))
                End If
            Next
        End If
        arrRecord.Dispose()
    End Sub
    ''' <summary>
    ''' Renders the GET search form, prefilled from the current request, followed by
    ''' PUB_Profiles_Search's results for the same request.
    ''' </summary>
    Function USR_Profiles_Search() As String
        Dim objStrBlk As New StringBlock
        Dim strMatchProfiles As String = ""
        Dim strStandardProfiles As String = ""
        Dim strMilesSelect1 As String = ""
        Dim strMilesSelect2 As String = ""
        Dim strMilesSelect3 As String = ""
        Dim strMilesSelect4 As String = ""
        Dim strMilesSelect5 As String = ""
        Dim strMilesSelect6 As String = ""
        Dim strMileSelection As String = ""
        Dim strPostalCode As String = ""
        Dim strToSex1 As String = ""
        Dim strToSex2 As String = ""
        Dim strDefaultPostalCode As String = ""

        objStrBlk.Send(component.startForm("profiles.aspx", "frmProfileSearch", "get"))
        objStrBlk.Send(component.insHidden("DoAction", "Search"))
        objStrBlk.Send("<table align=""center"">")
        objStrBlk.Send("<tr><td><b>" & component.LangText("Keywords") & "</b> " & component.insTextbox("Keywords", "150", "200", component.Request("Keywords")) & " " & component.InsButton("Go", "javascript:document.frmProfileSearch.submit()", "", "") & "</td></tr>")
        ' Marks the option matching the previous Miles value. Anything other than 5, 10, 25, 50 or
        ' 100, including no value, selects ANY.
        Select Case component.Request("Miles")
            Case "5"
                strMilesSelect1 = " selected=""selected"""
            Case "10"
                strMilesSelect2 = " selected=""selected"""
            Case "25"
                strMilesSelect3 = " selected=""selected"""
            Case "50"
                strMilesSelect4 = " selected=""selected"""
            Case "100"
                strMilesSelect5 = " selected=""selected"""
            Case Else
                strMilesSelect6 = " selected=""selected"""
        End Select
        ' The postal code box defaults to the signed-in user's zip code when the request has none.
        If component.Request("PostalCode") <> "" Then
            strDefaultPostalCode = component.Request("PostalCode")
        Else
            strDefaultPostalCode = component.GetUserInformation("ZipCode")
        End If
        ' ToSex defaults to 0 (Female) when absent; a value other than "1" or "0" selects neither
        ' option.
        If component.Request("ToSex") <> "" Then
            If component.Request("ToSex") = "1" Then strToSex1 = " selected=""selected"""
            If component.Request("ToSex") = "0" Then strToSex2 = " selected=""selected"""
        Else
            strToSex2 = " selected=""selected"""
        End If
        ' The gender and distance controls appear only with match making on, and distance also
        ' needs SearchRadius to be other than "No".
        If component.Setup(GetModuleID, "ProfilesMatch") = "Yes" Then
            objStrBlk.Send("<tr><td>")
            objStrBlk.Send(component.LangText("Browsing by") & " <select name=""ToSex"" class=""Dropdown"">")
            objStrBlk.Send("<option value=""1""" & strToSex1 & ">" & component.LangText("Male") & "</option>")
            objStrBlk.Send("<option value=""0""" & strToSex2 & ">" & component.LangText("Female") & "</option>")
            objStrBlk.Send("</select> " & component.LangText("Profiles") & "</td></tr>")
            If component.Setup(3, "SearchRadius") <> "No" Then
                objStrBlk.Send("<tr><td>" & component.LangText("Within") & " <select name=""Miles"" class=""Dropdown"">")
                objStrBlk.Send("<option value=""5""" & strMilesSelect1 & ">5</option>")
                objStrBlk.Send("<option value=""10""" & strMilesSelect2 & ">10</option>")
                objStrBlk.Send("<option value=""25""" & strMilesSelect3 & ">25</option>")
                objStrBlk.Send("<option value=""50""" & strMilesSelect4 & ">50</option>")
                objStrBlk.Send("<option value=""100""" & strMilesSelect5 & ">100</option>")
                objStrBlk.Send("<option value=""ANY""" & strMilesSelect6 & ">" & component.LangText("Any") & "</option>")
                objStrBlk.Send("</select> " & component.LangText("miles from") & " " & component.insTextbox("PostalCode", "100", "12", strDefaultPostalCode) & " " & component.LangText("Postal/Zip Code") & "</td></tr>")
            End If
        End If
        If component.Request("Match") = "Yes" Then strMatchProfiles = " checked=""checked"""
        If component.Request("Standard") = "Yes" Then strStandardProfiles = " checked=""checked"""
        ' Without keywords both result checkboxes are ticked, whatever the request held.
        If component.Request("Keywords") = "" Then strMatchProfiles = " checked=""checked""" : strStandardProfiles = " checked=""checked"""
        If component.Setup(GetModuleID, "ProfilesMatch") = "Yes" Then
            objStrBlk.Send("<tr><td>" & component.insCheckbox("Match", "Yes", strMatchProfiles) & " " & component.LangText("Show match maker results") & "</td></tr>")
        End If
        objStrBlk.Send("<tr><td>" & component.insCheckbox("Standard", "Yes", strStandardProfiles) & " " & component.LangText("Show standard profile results") & "</td></tr>")
        objStrBlk.Send("<tr><td>" & component.Custom_Fields_Search_Form(GetModuleID) & "</td></tr>")
        objStrBlk.Send("</table>")
        objStrBlk.Send(component.endForm())
        ' The results link base ends in "&" so that PUB_Profiles_Search can append its parameters.
        objStrBlk.Send(PUB_Profiles_Search("profiles.aspx?DoAction=Search&"))

        Return objStrBlk.HTMLsource
    End Function
    ''' <summary>
    ''' Lists every approved friend of the requested user, four per table row, followed by a link
    ''' back to that user's profile.
    ''' </summary>
    Function USR_Profiles_Friends() As String
        Dim objStrBlk As New StringBlock
        Dim lngTotalFriends As Long = 0
        Dim lngStartCount As Long = 0
        Dim arrRecord As New Data.DataSet
        Dim intCount As Integer

        arrRecord = control.ExecuteSQL(1, "SELECT FL.ID,FL.AddedUserID,M.BirthDate,M.Male,FL.Approved," & component.Upload_SQL_Select("", GetModuleID, "1", "FileName", "FL.AddedUserID") & ",(SELECT Username FROM Members WHERE UserID=FL.AddedUserID) AS AddedUsername FROM FriendsList AS FL,Members AS M WHERE M.UserID=FL.AddedUserID AND FL.UserID='" & component.FixWord(component.Request("UserID")) & "' AND FL.Approved='1' ORDER BY M.Username")
        If arrRecord.Tables(0).Rows.Count > 0 Then
            lngTotalFriends = arrRecord.Tables(0).Rows.Count
            objStrBlk.Send("<table class=""Table"" width=""95%"" align=""center"">")
            objStrBlk.Send("<tr class=""TableHeader"">")
            objStrBlk.Send("<td colspan=""" & lngTotalFriends & """><b>" & component.UserIDRead(component.Request("UserID")) & " " & component.LangText("Friends") & "</b></td>")
            objStrBlk.Send("</tr><tr class=""TableBody1"">")
            For intCount = 0 To arrRecord.Tables(0).Rows.Count - 1
                ' lngStartCount counts the cells in the current row and resets after four, so a
                ' new row starts before the fifth, ninth and later friends.
                If lngStartCount = 4 Then
                    objStrBlk.Send("</tr><tr class=""TableBody1"">")
                    lngStartCount = 0
                End If
                objStrBlk.Send("<td align=""center"">" & component.LoadImage(component.openNull(arrRecord.Tables(0).Rows(intCount).Item("FileName")), GetModuleID, 1, False, "", "") & "<br/>")
                objStrBlk.Send(component.insHref("userinfo.aspx?UserID=" & component.openNull(arrRecord.Tables(0).Rows(intCount).Item("AddedUserID")), component.openNull(arrRecord.Tables(0).Rows(intCount).Item("AddedUsername")), "", False) & "</td>")
                lngStartCount = lngStartCount + 1
            Next
            objStrBlk.Send("</tr>")
            objStrBlk.Send("</table><br/>")
        End If
        arrRecord.Dispose()
        objStrBlk.Send("<p align=""center"">" & component.insHref("profiles.aspx?DoAction=ViewProfile&UserID=" & UrlEncode(component.Request("UserID")), "Go Back", "", True) & "</p>")

        Return objStrBlk.HTMLsource
    End Function

    ''' <summary>
    ''' Builds the admin table of profiles for the current portal under the active admin filter. It
    ''' adds checkboxes for the bulk delete, approve and unapprove actions, plus a page list.
    ''' </summary>
    Function ADM_Profiles_Manage() As String
        Dim objStrBlk As New StringBlock
        Dim arrList As ArrayList
        Dim arrValue As ArrayList
        Dim intPage As Integer = 0
        Dim intNumPages As Integer = 0
        Dim intRow As Integer = 0
        Dim lngPageSize As Integer = 0
        Dim arrRecord As Data.DataSet
        Dim lngFirstRecord As Integer = 0
        Dim lngLastRecord As Integer = 0
        Dim intCounter As Integer
        Dim intTotalCount As Integer = 0
        Dim lngCountApproved As Long = 0
        Dim lngCountUnapproved As Long = 0
        Dim strViewLink As String = ""
        Dim strFilter As String = ""

        arrList = New ArrayList
        arrValue = New ArrayList

        ' Filter_Where_Clause with False is appended after an existing condition and with True
        ' straight after the table name. The "P." form is used once the table is aliased in the
        ' listing join.
        strFilter = component.Filter_Where_Clause(GetModuleID, False)

        arrRecord = New Data.DataSet
        ' These count approved and unapproved profiles under the filter; without a result row the
        ' counts stay 0.
        arrRecord = control.ExecuteSQL(1, "SELECT Count(UserID) AS Counter FROM Profiles WHERE Approved='1'" & strFilter)
        If arrRecord.Tables(0).Rows.Count > 0 Then lngCountApproved = component.openNull(arrRecord.Tables(0).Rows(0).Item("Counter"))
        arrRecord.Dispose()

        arrRecord = control.ExecuteSQL(1, "SELECT Count(UserID) AS Counter FROM Profiles WHERE Approved='0'" & strFilter)
        If arrRecord.Tables(0).Rows.Count > 0 Then lngCountUnapproved = component.openNull(arrRecord.Tables(0).Rows(0).Item("Counter"))
        arrRecord.Dispose()

        strFilter = component.Filter_Where_Clause(GetModuleID, True)

        arrRecord = control.ExecuteSQL(1, "SELECT Count(UserID) AS Counter FROM Profiles" & strFilter)
        If arrRecord.Tables(0).Rows.Count > 0 Then intTotalCount = component.openNull(arrRecord.Tables(0).Rows(0).Item("Counter"))
        arrRecord.Dispose()

        strFilter = component.Filter_Where_Clause(GetModuleID, False, "P.")

        objStrBlk.Send(component.Filter_Effect(GetModuleID))
        ' The listing is always limited to the current PortalID, whatever PortalProfiles says.
        arrRecord = control.ExecuteSQL(1, "SELECT M.Username,P.UserID,P.Views,P.Approved,P.DatePosted FROM Members AS M,Profiles AS P WHERE P.UserID=M.UserID AND P.PortalID='" & component.intPortalID & "'" & strFilter & " ORDER BY M.Username")
        If arrRecord.Tables(0).Rows.Count = 0 Then
            objStrBlk.Send("<p class=""errorMsg"">" & component.LangText("No profiles have been added.") & "</p>")
        Else
            objStrBlk.Send(component.startForm("/cwadmin/admprofiles.aspx?PortalID=" & component.intPortalID, "frmProfiles", "post"))
            objStrBlk.Send(component.Filter_Inputs(GetModuleID))

            ' Labels and action values are added in pairs, so the same index in arrList and
            ' arrValue belongs together for drawFilterTable.
            arrList.Add("Delete profiles")
            arrValue.Add("DeleteProfile")

            arrList.Add("Approve profiles")
            arrValue.Add("ApproveProfile")
            arrList.Add("Unapprove profiles")
            arrValue.Add("UnapproveProfile")

            objStrBlk.Send(component.drawFilterTable(arrList, arrValue, "frmProfiles", True))

            objStrBlk.Send(component.startTable(GetModuleID))
            ' The title bar spans 5 columns, matching the five drawColumn calls in each row.
            objStrBlk.Send(component.drawTitleBar("Manage User Profiles", "5"))
            objStrBlk.Send(component.startRow())
            objStrBlk.Send(component.drawColumn(1, , component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            objStrBlk.Send(component.drawColumn(2, , "Username", True))
            objStrBlk.Send(component.drawColumn(3, , "Approved", True))
            objStrBlk.Send(component.drawColumn(4, , "Date Posted", True))
            objStrBlk.Send(component.drawColumn(5, , "Views", True))
            objStrBlk.Send(component.endRow())

            intPage = Val(component.Request("Page"))

            ' Paging matches USR_Profiles_Main: RecPerAPage minus one, so 10 per page gives
            ' windows 0 to 9, then 10 to 19.
            lngPageSize = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1

            ' The row count of the filtered listing replaces the count read earlier, so paging
            ' uses the rows actually returned.
            intTotalCount = arrRecord.Tables(0).Rows.Count
            intNumPages = If(lngPageSize > 0, intTotalCount / lngPageSize, 0)
            If intTotalCount Mod 20 Then intNumPages = intNumPages + 0
            If intPage <= 1 Then
                lngFirstRecord = 0
                intPage = 1
            Else
                lngFirstRecord = (intPage * (lngPageSize)) - lngPageSize + intPage - 1
            End If
            lngLastRecord = lngFirstRecord + lngPageSize
            If intTotalCount < lngLastRecord Then lngLastRecord = intTotalCount - 1

            ' intRow is incremented before use, so data rows are numbered from 2 for startRow and
            ' drawColumn.
            intRow = 1
            For intCounter = lngFirstRecord To lngLastRecord
                If arrRecord.Tables(0).Rows.Count = intCounter Then Exit For
                intRow = intRow + 1
                ' The edit link carries the user id, module number, filter query string and
                ' portal. It is attached to every column except the checkbox.
                strViewLink = "/cwadmin/admprofiles.aspx?DoAction=EditProfile&UserID=" & component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("UserID")) & "&ModuleID=" & GetModuleID & component.Filter_QueryString(GetModuleID, True) & "&PortalID=" & component.intPortalID
                objStrBlk.Send(component.startRow(intRow))
                ' Every checkbox is named UserID and holds the user id as its value;
                ' ADM_Profiles_Approve splits the posted UserID value on commas.
                objStrBlk.Send(component.drawColumn(1, intRow, component.insCheckbox("UserID", component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("UserID"))), False))
                objStrBlk.Send(component.drawColumn(2, intRow, component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("Username")), False, , , strViewLink, , , , True))
                objStrBlk.Send(component.drawColumn(3, intRow, component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("Approved")), False, , , strViewLink, , , , True))
                objStrBlk.Send(component.drawColumn(4, intRow, component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("DatePosted")), False, , , strViewLink, , , , True))
                objStrBlk.Send(component.drawColumn(5, intRow, component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("Views")), False, , , strViewLink, , , , True))
                objStrBlk.Send(component.endRow())
            Next
            objStrBlk.Send(component.endTable())
            objStrBlk.Send(component.endForm())
            ' Page links keep the portal and the filter query string.
            objStrBlk.Send(component.PageList(intTotalCount, lngPageSize, intPage, "/cwadmin/admprofiles.aspx?PortalID=" & component.intPortalID & component.Filter_QueryString(GetModuleID, False) & "&", ""))
        End If
        arrRecord.Dispose()

        Return objStrBlk.HTMLsource
    End Function
    ''' <summary>
    ''' Sets Approved to 1 for each comma-separated UserID when DoAction is ApproveProfile, and to 0
    ''' for any other DoAction. An empty UserID yields one empty element and so one update.
    ''' </summary>
    Sub ADM_Profiles_Approve()
        Dim arrID() As String = Nothing
        Dim intLoop As Integer

        arrID = Split(component.Request("UserID"), ",")
        For intLoop = 0 To UBound(arrID)
            If component.Request("DoAction") = "ApproveProfile" Then
                control.ExecuteSQL(0, "UPDATE Profiles SET Approved='1' WHERE UserID='" & component.FixWord(arrID(intLoop)) & "'")
            Else
                control.ExecuteSQL(0, "UPDATE Profiles SET Approved='0' WHERE UserID='" & component.FixWord(arrID(intLoop)) & "'")
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns a table of the newest profiles, at most intTop of them, using the query
    ''' Data_Table_Reader builds for the Profiles table. The output stays empty unless
    ''' ProfilesEnable is "Enable", and fromHome adds a Read More link.
    ''' </summary>
    Function PUB_Profiles_Newest(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        Dim strLocation As String = ""
        Dim strZipCode As String = ""
        Dim dateLastLogin As Date = Date.Now
        Dim intNumRows As Integer = 0
        Dim arrRecord As Data.DataSet
        Dim objStrBlk As New StringBlock
        Dim strShowAge As String
        Dim strShowGender As String
        Dim strAge As String = ""
        Dim strGender As String = ""
        Dim strUserID As String = ""

        ' Age and gender visibility here comes from the settings of module 994, not of this
        ' module.
        strShowAge = component.Setup(994, "AskBirthDate")
        strShowGender = component.Setup(994, "AskGender")

        If component.Setup(GetModuleID, "ProfilesEnable") = "Enable" Then
            arrRecord = New Data.DataSet
            ' The query text from Data_Table_Reader must supply the Male, City, State, UserID,
            ' LastLogin, ZipCode, FileName, Username and Views columns read below.
            arrRecord = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Profiles, intTop, "", ""))
            If arrRecord.Tables(0).Rows.Count > 0 Then
                objStrBlk.Send("<table width=""100%"" align=""center"" class=""Table"">")
                objStrBlk.Send("<tr class=""TableTitle"">")
                ' The count is placed between "~~" markers inside the text given to LangText.
                objStrBlk.Send("<td width=""100%"" colspan=""4""><b>" & component.LangText("Top ~~" & intTop & "~~ Newest Profiles") & "</b></td>")
                objStrBlk.Send("</tr>")
                For Each fRow As DataRow In arrRecord.Tables(0).Rows
                    ' intNumRows counts rendered profiles from 1 and drives the alternating row
                    ' class.
                    intNumRows = intNumRows + 1
                    If component.openBoolean(fRow.Item("Male")) Then strGender = "Male" Else strGender = "Female"
                    strLocation = component.openNull(fRow.Item("City")) & ", " & component.openNull(fRow.Item("State"))
                    strUserID = component.openNull(fRow.Item("UserID"))
                    strAge = component.GetUserAge(strUserID)
                    dateLastLogin = component.openNull(fRow.Item("LastLogin"))
                    strZipCode = component.openNull(fRow.Item("ZipCode"))
                    If component.OffSetRows(intNumRows) = True Then
                        objStrBlk.Send("<tr class=""TableBody1"">")
                    Else
                        objStrBlk.Send("<tr class=""TableBody2"">")
                    End If
                    objStrBlk.Send("<td><table width=""100%""><tr>")
                    objStrBlk.Send("<td width=""50%"" valign=""top"">" & component.LoadImage(component.openNull(fRow.Item("FileName")), GetModuleID, 1, False, "left", ""))
                    objStrBlk.Send("<b>" & component.insHref("profiles.aspx?DoAction=ViewProfile&UserID=" & UrlEncode(strUserID), component.openNull(fRow.Item("Username")), "", False) & "</b><br/>")
                    objStrBlk.Send(component.LangText("Last Login") & ": " & component.Format_Date(dateLastLogin, 1, 1) & "<br/>")
                    objStrBlk.Send(component.LangText("Views") & ": " & component.openNull(fRow.Item("Views")) & "</td>")
                    objStrBlk.Send("<td width=""50%"" valign=""top"">")
                    If strShowAge = "Yes" Then objStrBlk.Send(component.LangText("Age") & ": " & strAge & "<br/>")
                    If strShowGender = "Yes" Then objStrBlk.Send(component.LangText("Gender") & ": " & strGender & "<br/>")
                    objStrBlk.Send(component.LangText("Location") & ": " & strLocation & "<br/>")
                    ' A distance is shown whenever the viewer has a zip code; unlike
                    ' USR_Profiles_List, the SearchRadius setting is not consulted.
                    If component.GetUserInformation("ZipCode") <> "" Then objStrBlk.Send(component.LangText("Distance") & ": " & component.Radius_findZipDistance(component.GetUserInformation("ZipCode"), strZipCode) & " " & component.LangText("Miles"))
                    objStrBlk.Send("</td></tr></table></td></tr>")
                Next
                objStrBlk.Send("</table>")
                If fromHome = True Then
                    objStrBlk.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("profiles.aspx", "Read More", "", True) & "</div>")
                End If
            End If
        End If
        Return objStrBlk.HTMLsource
    End Function
    ''' <summary>
    ''' Returns one link per newest profile, at most intTop, each with the NewestSimple class. A
    ''' Read More link is added when fromHome is true.
    ''' </summary>
    Function PUB_Profiles_Newest_Simple(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        Dim arrRecord As Data.DataSet
        Dim objStrBlk As New StringBlock

        If component.Setup(GetModuleID, "ProfilesEnable") = "Enable" Then
            arrRecord = New Data.DataSet
            arrRecord = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Profiles, intTop, "", ""))
            If arrRecord.Tables(0).Rows.Count > 0 Then
                For Each fRow As DataRow In arrRecord.Tables(0).Rows
                    objStrBlk.Send(component.insHref("profiles.aspx?DoAction=ViewProfile&UserID=" & component.openNull(fRow.Item("UserID")), component.openNull(fRow.Item("Username")), "", False, "NewestSimple") & "<br/>")
                Next
                If fromHome = True Then
                    objStrBlk.Send(component.insHref("profiles.aspx", "Read More", "", True, "topmore"))
                End If
            End If
            arrRecord.Dispose()
        End If
        Return objStrBlk.HTMLsource
    End Function
    ''' <summary>
    ''' Shows intItems randomly chosen approved profiles, or all of them if fewer exist, in the same
    ''' card layout as PUB_Profiles_Newest.
    ''' </summary>
    Function PUB_Profiles_Random(ByVal intItems As Integer, ByVal fromHome As Boolean) As String
        Dim objStrBlk As New StringBlock
        Dim strLocation As String = ""
        Dim strZipCode As String = ""
        Dim dateLastLogin As Date = Date.Now
        Dim intNumRows As Integer = 0
        Dim lngNumRows As Integer = 0
        Dim strFiles() As String = Nothing
        Dim intNumRecords As Integer = 0
        Dim intCounter As Integer
        Dim intCol As Integer = 0
        Dim arrRecord As Data.DataSet
        Dim strResults As String = ""
        Dim strShowAge As String
        Dim strShowGender As String
        Dim strAge As String = ""
        Dim strGender As String = ""
        Dim strUserID As String = ""

        strShowAge = component.Setup(994, "AskBirthDate")
        strShowGender = component.Setup(994, "AskGender")

        If component.Setup(GetModuleID, "ProfilesEnable") = "Enable" Then
            arrRecord = New Data.DataSet
            ' The candidate list is ordered newest first, and the random picks index into that
            ' order.
            arrRecord = control.ExecuteSQL(1, "SELECT M.UserID,M.Username,M.Male,M.City,M.State,M.BirthDate,M.LastLogin,M.ZipCode,P.Views," & component.Upload_SQL_Select("", GetModuleID, "1", "FileName", "M.UserID") & " FROM Profiles AS P, Members AS M WHERE P.UserID=M.UserID" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND P.PortalID='" & component.intPortalID & "'") & " AND P.Approved='1' ORDER BY P.DatePosted DESC")
            If arrRecord.Tables(0).Rows.Count > 0 Then
                lngNumRows = arrRecord.Tables(0).Rows.Count
                ' intNumRecords is the smaller of intItems and the row count: 12 profiles with
                ' intItems 5 gives 5, while 3 profiles gives 3.
                If lngNumRows > intItems Then
                    intNumRecords = intItems
                Else
                    intNumRecords = lngNumRows
                End If

                ' RandomNumberMultiple returns a comma-separated list of numbers; an empty result
                ' leaves the output empty.
                strResults = component.RandomNumberMultiple(lngNumRows, 1, intNumRecords)
                If strResults <> "" Then
                    strFiles = Split(strResults, ",")
                    objStrBlk.Send("<table width=""100%"" align=""center"" class=""Table"">")
                    objStrBlk.Send("<tr class=""TableTitle"">")
                    objStrBlk.Send("<td width=""100%"" colspan=""4""><b>" & component.LangText("Random Profiles") & "</b></td>")
                    objStrBlk.Send("</tr>")
                    For intCounter = 0 To UBound(strFiles)
                        intNumRows = intNumRows + 1
                        ' Each number is one-based, so "7" selects row index 6.
                        intCol = CInt(Val(strFiles(intCounter))) - 1
                        If component.openBoolean(arrRecord.Tables(0).Rows(intCol).Item("Male")) Then strGender = "Male" Else strGender = "Female"
                        strLocation = component.openNull(arrRecord.Tables(0).Rows(intCol).Item("City")) & ", " & component.openNull(arrRecord.Tables(0).Rows(intCol).Item("State"))
                        strUserID = component.openNull(arrRecord.Tables(0).Rows(intCol).Item("UserID"))
                        strAge = component.GetUserAge(strUserID)
                        dateLastLogin = component.openNull(arrRecord.Tables(0).Rows(intCol).Item("LastLogin"))
                        strZipCode = component.openNull(arrRecord.Tables(0).Rows(intCol).Item("ZipCode"))
                        If component.OffSetRows(intNumRows) Then
                            objStrBlk.Send("<tr class=""TableBody1"">")
                        Else
                            objStrBlk.Send("<tr class=""TableBody2"">")
                        End If
                        objStrBlk.Send("<td><table width=""100%""><tr>")
                        objStrBlk.Send("<td width=""50%"" valign=""top"">" & component.LoadImage(component.openNull(arrRecord.Tables(0).Rows(intCol).Item("FileName")), GetModuleID, 1, False, "left", ""))
                        objStrBlk.Send("<b>" & component.insHref("profiles.aspx?DoAction=ViewProfile&UserID=" & UrlEncode(strUserID), component.openNull(arrRecord.Tables(0).Rows(intCol).Item("Username")), "", False) & "</b><br/>")
                        objStrBlk.Send(component.LangText("Last Login") & ": " & component.Format_Date(dateLastLogin, 1, 1) & "<br/>")
                        objStrBlk.Send(component.LangText("Views") & ": " & component.openNull(arrRecord.Tables(0).Rows(intCol).Item("Views")) & "</td>")
                        objStrBlk.Send("<td width=""50%"" valign=""top"">")
                        If strShowAge = "Yes" Then objStrBlk.Send(component.LangText("Age") & ": " & strAge & "<br/>")
                        If strShowGender = "Yes" Then objStrBlk.Send(component.LangText("Gender") & ": " & strGender & "<br/>")
                        objStrBlk.Send(component.LangText("Location") & ": " & strLocation & "<br/>")
                        If component.GetUserInformation("ZipCode") <> "" Then objStrBlk.Send(component.LangText("Distance") & ": " & component.Radius_findZipDistance(component.GetUserInformation("ZipCode"), strZipCode) & " " & component.LangText("Miles"))
                        objStrBlk.Send("</td></tr></table></td></tr>")
                    Next
                    objStrBlk.Send("</table>")
                    If fromHome = True Then
                        objStrBlk.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("profiles.aspx", "Read More", "", True) & "</div>")
                    End If
                End If
            End If
            arrRecord.Dispose()
        End If
        Return objStrBlk.HTMLsource
    End Function
    ''' <summary>
    ''' Runs the profile search for the current request and renders the matches with paging. With no
    ''' Keywords, PostalCode, State or ToSex in the request it returns an empty string. strPageName
    ''' is the page-list link base and must end with "?" or "&amp;".
    ''' </summary>
    Function PUB_Profiles_Search(ByVal strPageName As String) As String
        Dim objStrBlk As New StringBlock
        Dim strGender As String = ""
        Dim strLocation As String = ""
        Dim dateLastLogin As Date = Date.Now
        Dim strTemp As String = ""
        Dim bolDistance As Boolean = False
        Dim lngFirstRec As Integer = 0
        Dim lngOffset As Integer = 0
        Dim intPage As Integer = 0
        Dim intTotalPages As Integer = 0
        Dim intRow As Integer = 0
        Dim lngLastRec As Integer = 0
        Dim intRecordCount As Integer = 0
        Dim intCounter As Integer
        Dim arrRecord As Data.DataSet
        Dim intAge As Integer = 0

        If component.Request("Keywords") <> "" Or component.Request("PostalCode") <> "" Or component.Request("State") <> "" Or component.Request("ToSex") <> "" Then
            ' The base condition joins each member to an approved profile of the current portal;
            ' unlike the listings, the PortalProfiles setting is not consulted.
            strTemp = " (M.UserID=P.UserID AND P.Approved='1' AND P.PortalID='" & component.intPortalID & "'"
            If component.Request("ToSex") <> "" Then
                ' Gender is compared as Male = 0 or 1 from ToSex. Match=Yes adds the EnableMatch
                ' condition, but only together with a gender.
                strTemp = strTemp & " AND M.Male='" & CInt(Val(component.Request("ToSex"))) & "'" & IIf(component.Request("Match") = "Yes", " AND P.EnableMatch=1", "")
            End If
            strTemp = strTemp & ")"

            ' Keywords filter only when Standard is "Yes", and then only by exact match on
            ' username, first name or last name.
            If component.Request("Standard") = "Yes" And component.Request("Keywords") <> "" Then
                strTemp = strTemp & " AND (M.Username='" & component.FixWord(component.Request("Keywords")) & "' OR M.FirstName='" & component.FixWord(component.Request("Keywords")) & "' OR M.LastName='" & component.FixWord(component.Request("Keywords")) & "')"
            End If

            arrRecord = New Data.DataSet
            ' Custom_Fields_Select_Clause extends the FROM list, and Custom_Fields_Where_Clause
            ' adds conditions tied to P.UserID for the custom field search inputs.
            arrRecord = control.ExecuteSQL(1, "SELECT M.Username,M.ZipCode,M.City,M.State,M.Male,M.LastLogin,M.BirthDate,P.UserID,P.Views," & component.Upload_SQL_Select("", GetModuleID, "1", "FileName", "M.UserID") & " FROM Members AS M,Profiles AS P" & component.Custom_Fields_Select_Clause(GetModuleID) & " WHERE" & strTemp & component.Custom_Fields_Where_Clause(GetModuleID, "P.UserID") & " ORDER BY M.Username")

            intPage = Val(component.Request("Page"))
            ' Uses the same window arithmetic as USR_Profiles_Main: 10 per page gives rows 0 to 9,
            ' then 10 to 19.
            lngOffset = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intRecordCount = arrRecord.Tables(0).Rows.Count
            intTotalPages = If(lngOffset > 0, intRecordCount / lngOffset, 0)
            If intRecordCount Mod 20 Then intTotalPages = intTotalPages + 0
            If intPage <= 1 Then
                lngFirstRec = 0
                intPage = 1
            Else
                lngFirstRec = (intPage * (lngOffset)) - lngOffset + intPage - 1
            End If
            lngLastRec = lngFirstRec + lngOffset
            If intRecordCount < lngLastRec Then lngLastRec = intRecordCount - 1

            If arrRecord.Tables(0).Rows.Count > 0 Then
                objStrBlk.Send("<table width=""90%"" border=""0"" align=""center"">")
                For intCounter = lngFirstRec To lngLastRec
                    If arrRecord.Tables(0).Rows.Count = intCounter Then Exit For
                    ' A row is near when Miles is not ANY and its distance from the requested
                    ' postal code is below Miles: 12 against 25 is near, 30 is not.
                    If component.Request("Miles") <> "ANY" And Val(component.Radius_findZipDistance(component.Request("PostalCode"), component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("ZipCode")))) < Val(component.Request("Miles")) Then
                        bolDistance = True
                    Else
                        bolDistance = False
                    End If

                    ' The distance test is applied per row inside the page window, after paging. A
                    ' page can therefore show fewer rows than the page size, while PageList still
                    ' counts every row of the query.
                    If bolDistance = True Or component.Request("Miles") = "ANY" Or component.Request("PostalCode") = "" Then
                        If component.openBoolean(arrRecord.Tables(0).Rows(intCounter).Item("Male")) Then strGender = "Male" Else strGender = "Female"
                        strLocation = component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("City")) & ", " & component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("State"))
                        ' Age is the year difference, minus one when this year's birthday is still
                        ' ahead: a year difference of 34 with the birthday next month is shown as
                        ' 33.
                        intAge = DateDiff(DateInterval.Year, component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("BirthDate")), Today)
                        If DateAdd(DateInterval.Year, intAge, CDate(component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("BirthDate")))) > Today Then intAge = intAge - 1
                        dateLastLogin = component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("LastLogin"))

                        ' intRow counts only displayed rows, so the stripes alternate over what is
                        ' actually shown.
                        If component.OffSetRows(intRow) = True Then
                            objStrBlk.Send("<tr class=""TableBody1"">")
                        Else
                            objStrBlk.Send("<tr class=""TableBody2"">")
                        End If
                        objStrBlk.Send("<td><table width=""100%""><tr>")
                        objStrBlk.Send("<td width=""50%"" valign=""top"">" & component.LoadImage(component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("FileName")), GetModuleID, 1, False, "left", ""))
                        objStrBlk.Send("<b>" & component.insHref("profiles.aspx?DoAction=ViewProfile&UserID=" & component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("UserID")), component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("Username")), "", False) & "</b><br/>")
                        objStrBlk.Send(component.LangText("Last Login") & ": " & component.Format_Date(dateLastLogin, 1, 1) & "<br/>")
                        objStrBlk.Send(component.LangText("Views") & ": " & component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("Views")) & "</td>")
                        objStrBlk.Send("<td width=""50%"" valign=""top"">" & component.LangText("Age") & ": " & intAge & "<br/>")
                        objStrBlk.Send(component.LangText("Gender") & ": " & strGender & "<br/>")
                        objStrBlk.Send(component.LangText("Location") & ": " & strLocation & "<br/>")
                        ' A distance is shown only when a postal code was searched.
                        If component.Request("PostalCode") <> "" Then objStrBlk.Send("" & component.LangText("Distance") & ": " & component.Radius_findZipDistance(component.Request("PostalCode"), component.openNull(arrRecord.Tables(0).Rows(intCounter).Item("ZipCode"))) & " " & component.LangText("Miles") & "")
                        objStrBlk.Send("</td></tr></table></td></tr>")
                        intRow = intRow + 1
                    End If
                Next
                objStrBlk.Send("</table><br/>")
                ' Page links repeat the search parameters so that each page reruns the same
                ' search.
                objStrBlk.Send(component.PageList(intRecordCount, lngOffset, intPage, strPageName & "Keywords=" & UrlEncode(component.Request("Keywords")) & "&ToSex=" & UrlEncode(component.Request("ToSex")) & "&PostalCode=" & UrlEncode(component.Request("PostalCode")) & "&Miles=" & UrlEncode(component.Request("Miles")) & "&Standard=" & UrlEncode(component.Request("Standard")) & "&Match=" & UrlEncode(component.Request("Match")) & "&", ""))
            Else
                ' An empty result set shows the no-match message and no page list.
                objStrBlk.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no matching record was found.") & "</p>")
            End If
            arrRecord.Dispose()
        End If
        Return objStrBlk.HTMLsource
    End Function
    ''' <summary>
    ''' Shows a small two-column grid of pictures and usernames of all approved profiles in random
    ''' order, only when ProfilesEnable is "Enable".
    ''' </summary>
    Function PUB_Profiles_Random_Pictures() As String
        Dim objStrBlk As New StringBlock
        Dim strLocation As String = ""
        Dim strZipCode As String = ""
        Dim strAge As String = ""
        Dim strGender As String = ""
        Dim strUserID As String = ""
        Dim strUsername As String = ""
        Dim intNumRows As Integer = 0
        Dim lngNumRows As Integer = 0
        Dim strFiles() As String = Nothing
        Dim intNumRecords As Integer = 0
        Dim intCounter As Integer
        Dim intCol As Integer = 0
        Dim arrRecord As Data.DataSet
        Dim strResults As String = ""

        If component.Setup(GetModuleID, "ProfilesEnable") = "Enable" Then
            arrRecord = New Data.DataSet
            arrRecord = control.ExecuteSQL(1, "SELECT M.UserID,M.Username,M.Male,M.City,M.State,M.BirthDate,M.LastLogin,M.ZipCode,P.Views," & component.Upload_SQL_Select("", GetModuleID, "1", "FileName", "M.UserID") & " FROM Profiles AS P, Members AS M WHERE P.UserID=M.UserID" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND P.PortalID='" & component.intPortalID & "'") & " AND P.Approved='1' ORDER BY P.DatePosted DESC")
            If arrRecord.Tables(0).Rows.Count > 0 Then
                lngNumRows = arrRecord.Tables(0).Rows.Count
                ' Every profile is requested, so the number of picks equals the row count.
                intNumRecords = lngNumRows

                strResults = component.RandomNumberMultiple(lngNumRows, 1, intNumRecords)
                If strResults <> "" Then
                    strFiles = Split(strResults, ",")
                    ' The fixed 170-pixel table holds two 85-pixel cells per row.
                    objStrBlk.Send("<table width=""170"">")
                    For intCounter = 0 To UBound(strFiles)
                        ' Converts the one-based pick to a row index.
                        intCol = CInt(Val(strFiles(intCounter))) - 1
                        If intNumRows = 0 Or intNumRows = 2 Or intNumRows = 4 Or intNumRows = 6 Or intNumRows = 8 Then objStrBlk.Send("<tr>")
                        objStrBlk.Send("<td align=""center"" valign=""Bottom"" width=""85"">" & component.LoadImage(component.openNull(arrRecord.Tables(0).Rows(intCol).Item("FileName")), GetModuleID, 1, False, "left", "") & "<br/>" & component.insHref("profiles.aspx?DoAction=ViewProfile&UserID=" & component.openNull(arrRecord.Tables(0).Rows(intCol).Item("UserID")), component.openNull(arrRecord.Tables(0).Rows(intCol).Item("Username")), "", False) & "</td>")
                        ' Advances by hand to the next pick for the second cell; together with
                        ' Next, the loop steps two picks per pass.
                        intCounter = intCounter + 1
                        ' Any exception while rendering the second cell, such as the index running
                        ' past the last pick, ends the loop.
                        Try
                            intCol = CInt(Val(strFiles(intCounter))) - 1
                            objStrBlk.Send("<td align=""center"" valign=""Bottom"" width=""85"">" & component.LoadImage(component.openNull(arrRecord.Tables(0).Rows(intCol).Item("FileName")), GetModuleID, 1, False, "left", "") & "<br/>" & component.insHref("profiles.aspx?DoAction=ViewProfile&UserID=" & component.openNull(arrRecord.Tables(0).Rows(intCol).Item("UserID")), component.openNull(arrRecord.Tables(0).Rows(intCol).Item("Username")), "", False) & "</td>")
                        Catch ex As Exception
                            Exit For
                        End Try

                        If intCounter - 1 = UBound(strFiles) Then Exit For
                        If intNumRows = 0 Or intNumRows = 2 Or intNumRows = 4 Or intNumRows = 6 Or intNumRows = 8 Then objStrBlk.Send("</tr>")
                        ' intNumRows counts the pairs written so far and decides where the tr tags
                        ' are written.
                        intNumRows = intNumRows + 1
                    Next
                    objStrBlk.Send("</table>")
                End If
            End If
            arrRecord.Dispose()
        End If
        Return objStrBlk.HTMLsource
    End Function
    ''' <summary>
    ''' Fixed message shown after saving a profile that still awaits approval.
    ''' </summary>
    Function USR_Profiles_Waiting_Approval() As String
        Return "<p class=""SuccessMsg"">" & component.LangText("The profile that you have just posted is waiting for approval.") & "</p>"
    End Function
End Class
