Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web

Partial Public Class clsMembers
	
    ''' <summary>
    ''' Builds the admin form for adding an access key to the selected members and returns it as
    ''' HTML; nothing is written to the database here.
    ''' </summary>
    Function ADM_Members_Add_Key(ByVal strPageName As String) As String
        Dim myString As JalveTec.StringBlock = New JalveTec.StringBlock()
        Dim objDR As System.Data.DataRow
        Dim objDS As New System.Data.DataSet

        ' The form posts back to the admin page whose name the caller passes, so one builder can
        ' serve any page that handles DoAction=KeyChange.
        myString.Send(component.startForm("/cwadmin/" & strPageName, "frmAddKey", "post", False, "", ""))
        ' The list's filter, sort and search state is echoed into hidden fields so the page can
        ' rebuild the same member list after the key action is posted.
        myString.Send(component.insHidden("Letter", component.Request("Letter", True), ""))
        myString.Send(component.insHidden("Class", component.Request("Class", True), ""))
        myString.Send(component.insHidden("Key", component.Request("Key", True), ""))
        myString.Send(component.insHidden("Portal", component.Request("Portal", True), ""))
        myString.Send(component.insHidden("Active", component.Request("Active", True), ""))
        myString.Send(component.insHidden("Order", component.Request("Order", True), ""))
        myString.Send(component.insHidden("OrderBy", component.Request("OrderBy", True), ""))
        myString.Send(component.insHidden("GoToUsername", component.Request("GoToUsername", True), ""))
        myString.Send(component.insHidden("SearchFor", component.Request("SearchFor", True), ""))
        myString.Send(component.insHidden("SearchIn", component.Request("SearchIn", True), ""))
        ' UserID carries the selected members through unchanged; it may hold several IDs separated
        ' by commas.
        myString.Send(component.insHidden("UserID", component.Request("UserID", True), ""))
        myString.Send(component.insHidden("DoAction", "KeyChange", ""))
        myString.Send("<table width=""330"" border=""0"" align=""center"" class=""Table"">")
        myString.Send("<tr class=""TableHeader"">")
        myString.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Add Key to Members", True) & "</b></td>")
        myString.Send("</tr><tr class=""TableBody1"">")
        myString.Send("<td width=""170""><b>" & component.LangText("Key Name", True) & "</b></td>")
        myString.Send("<td width=""160""><select name=""KeyName"" style=""width:160px"">")
        ' Every row of AccessKeys becomes an option, sorted by KeyName; an empty table leaves the
        ' select with no options.
        objDS = control.ExecuteSQL(1, "SELECT * FROM AccessKeys ORDER BY KeyName")
        For Each objDR In objDS.Tables(0).Rows
            ' Each option value wraps the key ID in pipes, so key 7 is posted as "|7|" while its
            ' name is what the admin sees.
            myString.Send("<option value=""|" & component.openNull(objDR.Item("ID"), False) & "|"">" & component.openNull(objDR.Item("KeyName"), False) & "</option>")
        Next
        myString.Send("</select></td>")
        myString.Send("</tr><tr class=""TableBody1"">")
        myString.Send("<td colspan=""2"" align=""center"">")
        myString.Send(component.InsButton("Cancel", "javascript:history.back(1)", "", "", "", "", "") & " ")
        myString.Send(component.InsButton("Add Key", "javascript:document.frmAddKey.submit()", "", "", "", "", "") & "</td>")
        myString.Send("</tr>")
        myString.Send("</table>")
        myString.Send(component.endForm)

        ADM_Members_Add_Key = myString.HTMLsource
    End Function
	
	''' <summary>
	''' Removes one key from the AccessKeys list of each member named in the posted UserID list,
	''' reading the UserID and KeyName fields that ADM_Members_Remove_Key's form posts.
	''' </summary>
	Public Sub ADM_Members_Save_RKey()
		
		Dim strKeyName As String
		Dim strAccessKeyNames As String()
		Dim strUserIDs As String()
		Dim var As Integer
		Dim objDS As New System.Data.DataSet
		Dim intAccessKey As Long
		
		var = 0
		strUserIDs = Nothing
		strAccessKeyNames = Nothing
		strKeyName = ""
		intAccessKey = 0
		
		' UserID is split on commas, so "12,15" gives two passes of the loop; an empty value gives
		' one pass with an empty ID, which matches no member.
		strUserIDs = Split(component.Request("UserID", True), ",")
		
		Dim t As Integer
		For t = 0 To UBound(strUserIDs)
			' A member ID with no matching row is skipped without error.
			objDS = control.ExecuteSQL(1, "SELECT ID, AccessKeys FROM Members WHERE UserID='" & component.FixWord(strUserIDs(t)) & "'")
			If objDS.Tables(0).Rows.Count > 0 Then
				strKeyName = ""
				strAccessKeyNames = Split(component.openNull(objDS.Tables(0).Rows(0).Item("AccessKeys"), False), ",")
				' The stored list is rebuilt without every entry equal to the posted KeyName;
				' duplicates of that entry are all dropped, and each kept entry gets a trailing
				' comma.
				For var = 0 To UBound(strAccessKeyNames)
					If strAccessKeyNames(var) <> component.Request("KeyName", True) Then
						strKeyName = strKeyName & strAccessKeyNames(var)
						strKeyName = strKeyName & ","
					End If
				Next 
				' Drops the last trailing comma: stored "a,b,c" with KeyName "b" builds "a,c," and
				' becomes "a,c"; if every entry is dropped the text stays empty.
				If Len(strKeyName) > 0 Then
					strKeyName = Left(strKeyName, Len(strKeyName) - 1)
				End If
				' The row is rewritten even when no entry matched, so a member without the key
				' keeps the same list.
				control.ExecuteSQL(0, "UPDATE Members SET AccessKeys='" & component.FixWord(strKeyName) & "' WHERE UserID='" & component.FixWord(strUserIDs(t)) & "'")
			End If
		Next 
	End Sub
	
    ''' <summary>
    ''' Builds the confirmation form for removing an access key from the selected members; it
    ''' matches ADM_Members_Add_Key except for the form name, the action value and the button.
    ''' </summary>
    Function ADM_Members_Remove_Key(ByVal strPageName As String) As String
        Dim myString As JalveTec.StringBlock = New JalveTec.StringBlock()
        Dim objDR As System.Data.DataRow
        Dim objDS As New System.Data.DataSet

        myString.Send(component.startForm("/cwadmin/" & strPageName, "frmRemoveKey", "post", False, "", ""))
        myString.Send(component.insHidden("Letter", component.Request("Letter", True), ""))
        myString.Send(component.insHidden("Class", component.Request("Class", True), ""))
        myString.Send(component.insHidden("Key", component.Request("Key", True), ""))
        myString.Send(component.insHidden("Portal", component.Request("Portal", True), ""))
        myString.Send(component.insHidden("Active", component.Request("Active", True), ""))
        myString.Send(component.insHidden("Order", component.Request("Order", True), ""))
        myString.Send(component.insHidden("OrderBy", component.Request("OrderBy", True), ""))
        myString.Send(component.insHidden("GoToUsername", component.Request("GoToUsername", True), ""))
        myString.Send(component.insHidden("SearchFor", component.Request("SearchFor", True), ""))
        myString.Send(component.insHidden("SearchIn", component.Request("SearchIn", True), ""))
        myString.Send(component.insHidden("UserID", component.Request("UserID", True), ""))
        ' RKeyChange marks the post as a removal so the page can tell it apart from the KeyChange
        ' post of the add form.
        myString.Send(component.insHidden("DoAction", "RKeyChange", ""))
        myString.Send("<table width=""330"" border=""0"" align=""center"" class=""Table"">")
        myString.Send("<tr class=""TableHeader"">")
        myString.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Add Key to Members", True) & "</b></td>")
        myString.Send("</tr><tr class=""TableBody1"">")
        myString.Send("<td width=""170""><b>" & component.LangText("Key Name", True) & "</b></td>")
        myString.Send("<td width=""160""><select name=""KeyName"" style=""width:160px"">")
        objDS = control.ExecuteSQL(1, "SELECT * FROM AccessKeys ORDER BY KeyName")
        For Each objDR In objDS.Tables(0).Rows
            ' Options carry the key ID in pipes, the same format ADM_Members_Add_Key uses.
            myString.Send("<option value=""|" & component.openNull(objDR.Item("ID"), False) & "|"">" & component.openNull(objDR.Item("KeyName"), False) & "</option>")
        Next
        myString.Send("</select></td>")
        myString.Send("</tr><tr class=""TableBody1"">")
        myString.Send("<td colspan=""2"" align=""center"">")
        myString.Send(component.InsButton("Cancel", "javascript:history.back(1)", "", "", "", "", "") & " ")
        myString.Send(component.InsButton("Remove Key", "javascript:document.frmRemoveKey.submit()", "", "", "", "", "") & "</td>")
        myString.Send("</tr>")
        myString.Send("</table>")
        myString.Send(component.endForm)

        ADM_Members_Remove_Key = myString.HTMLsource
    End Function
	
	''' <summary>
	''' Saves a member edited in the admin console from the posted form: it updates the Members row,
	''' optionally syncs the WHMCS client, saves custom fields, logs the edit, applies a class
	''' change and rebuilds newsletter subscriptions.
	''' </summary>
	Public Sub ADM_Members_Save()
		
		Dim strSQLQuery As String
		Dim objDS As New System.Data.DataSet
		Dim objCDS As New System.Data.DataSet
		Dim objDR As System.Data.DataRow
		Dim strAccessKeys As String
		Dim strOldClassName As String
		Dim strActivity As String
		Dim strAffiliateInfo As String
		Dim strBirthDate As String
		Dim objWHMCS As clsWHMCS
		
		strAccessKeys = ""
		strSQLQuery = ""
		strActivity = ""
		strOldClassName = ""
		strBirthDate = ""
		strAffiliateInfo = ""
		
		' Month, day and year are joined as M/D/Y and kept only if the result parses as a date;
		' 2/30/2000 does not, so it falls to the default.
		If IsDate(component.Request("BirthMonth", True) & "/" & component.Request("BirthDay", True) & "/" & component.Request("BirthYear", True)) Then
			strBirthDate = component.Request("BirthMonth", True) & "/" & component.Request("BirthDay", True) & "/" & component.Request("BirthYear", True)
		Else
			' With no valid birth date the stored value becomes 21 years before today.
			strBirthDate = DateAdd(DateInterval.Year, -21, Today.Date)
		End If
		' A referral username is turned into that member's AffiliateID; when the name is unknown,
		' strAffiliateInfo stays empty and ReferralID is left unchanged.
		If component.Request("Referral", True) <> "" Then
			objDS = control.ExecuteSQL(1, "SELECT AffiliateID FROM Members WHERE Username='" & component.FixWord(component.Request("Referral", True)) & "'")
			If objDS.Tables(0).Rows.Count > 0 Then
				strAffiliateInfo = ", ReferralID='" & component.openNull(objDS.Tables(0).Rows(0).Item("AffiliateID"), False) & "'"
			End If
			objDS.Dispose()
		End If
		
		' Password is only changed when the posted value is not blank after trimming, and is
		' stored through MD5Hash_Encrypt; SkinFolder and Lang change only when posted non-empty.
		' UserPoints and AsteriskExt go through Val, so non-numeric text saves as 0. AccessKeys
		' comes from Sel1 with pipes removed, so "|3|,|7|" is stored as "3,7".
		control.ExecuteSQL(0, "UPDATE Members SET Username='" & component.FixWord(component.Request("Username", True)) & "'" & IIf(Trim(component.Request("Password", True)) <> "", ", Password='" & component.FixWord(component.MD5Hash_Encrypt(component.Request("Password", True))) & "'", "") & ", EmailAddress='" & component.FixWord(component.Request("EmailAddress", True)) & "', FirstName='" & component.FixWord(component.Request("FirstName", True)) & "', LastName='" & component.FixWord(component.Request("LastName", True)) & "', Male='" & component.FixWord(component.Request("Gender", True)) & "', BirthDate='" & component.FixWord(strBirthDate) & "', StreetAddress='" & component.FixWord(component.Request("StreetAddress", True)) & "', City='" & component.FixWord(component.Request("City", True)) & "', State='" & component.FixWord(component.Request("State", True)) & "', ZipCode='" & component.FixWord(component.Request("ZipCode", True)) & "', Country='" & component.FixWord(component.Request("Country", True)) & "', PhoneNumber='" & component.FixWord(component.Request("PhoneNumber", True)) & "', AccessKeys='" & component.FixWord(Replace(component.Request("Sel1", True), "|", "")) & "', Accessclass='" & component.FixWord(component.Request("AccessClass", True)) & "', PortalID='" & component.intPortalID & "'" & IIf(component.Request("SkinFolder", True) <> "", ", SkinFolder='" & component.FixWord(component.Request("SkinFolder", True)) & "'", "") & IIf(component.Request("Lang", True) <> "", ", Lang='" & component.FixWord(component.Request("Lang", True)) & "'", "") & ", PayPal='" & component.FixWord(component.Request("PayPal", True)) & "', UserPoints='" & Val(component.Request("UserPoints", True)) & "', AsteriskExt='" & Val(component.Request("AsteriskExt", True)) & "'" & strAffiliateInfo & " WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "'")
		
		' The WHMCS client is updated only when this serial check returns the text "True".
		If component.Serial_Information(0, clsFunctions.enSerialReturn.isEvbeZo, "") = "True" Then
			objWHMCS = New clsWHMCS
			objDS = control.ExecuteSQL(1, "SELECT WHMCS_Id FROM Members WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "'")
			If objDS.Tables(0).Rows.Count > 0 Then
				' Members with an empty WHMCS_Id have no linked client, so no update is sent; the
				' raw posted password, possibly empty, is passed along.
				If component.openNull(objDS.Tables(0).Rows(0).Item("WHMCS_Id"), False) <> "" Then
					objWHMCS.Update_User(component.openNull(objDS.Tables(0).Rows(0).Item("WHMCS_Id"), False), component.Request("FirstName", True), component.Request("LastName", True), component.Request("EmailAddress", True), component.Request("StreetAddress", True), component.Request("City", True), component.Request("State", True), component.Request("ZipCode", True), component.Request("Country", True), component.Request("PhoneNumber", True), component.Request("Password", True))
				End If
			End If
			objDS.Dispose()
		End If
		
		'Save Custom Fields [ Delete Fields then insert values ]
		component.Custom_Fields_Answers_Save(29, "29", component.Request("UserID", True), "")
		
		'Insert Activity Log
		component.Activity_Write("EDITUSER", component.LangText("[[Username]] has been edited in the admin console", True) & vbNewLine, 994, "", component.Request("UserID", True), "")
		
		'UPDATE NEWSLETTERS
		'If flag changed delete records where email = use email
		If component.Request("OldEmail", True) <> component.Request("EmailAddress", True) Then
			' A changed email drops every subscription under the old address; the newsletter loop
			' below then adds the ticked ones under the new address.
			control.ExecuteSQL(0, "DELETE FROM NewslettersUsers WHERE EmailAddress='" & component.FixWord(component.Request("OldEmail", True)) & "'")
		End If
		'SET NEW ACCESS CLASS ALSO IF CHANGED
		If component.Request("OldClass", True) <> component.Request("AccessClass", True) Then
			' The old class name is needed only for the log text; an ID with no row logs as "N/A".
			objDS = control.ExecuteSQL(1, "SELECT ClassName FROM AccessClasses WHERE ID='" & component.FixWord(component.Request("OldClass", True)) & "'")
			If objDS.Tables(0).Rows.Count = 0 Then
				strOldClassName = "N/A"
			Else
				strOldClassName = component.openNull(objDS.Tables(0).Rows(0).Item("ClassName"), False)
			End If
			objDS.Dispose()
			'GET NEW KEY IDs
			strSQLQuery = "SELECT * FROM AccessClasses WHERE ID='" & component.FixWord(component.Request("AccessClass", True)) & "'"
			' If the new class ID has no row, nothing is logged and the keys saved from Sel1 stay
			' in place.
			objDS = control.ExecuteSQL(1, strSQLQuery)
			If objDS.Tables(0).Rows.Count > 0 Then
				strActivity = strActivity & component.LangText("[[Username]] access class has been changed", True) & vbNewLine
				strActivity = strActivity & component.LangText("From Class: ~~" & strOldClassName & "~~", True) & vbNewLine
				strActivity = strActivity & component.LangText("To Class: ~~" & component.openNull(objDS.Tables(0).Rows(0).Item("ClassName"), False) & "~~", True) & vbNewLine
				
				'Save Activity Log
				component.Activity_Write("CHANGECLASS", strActivity, 989, "", component.Request("UserID", True), "")
				' The class's KeyIDs replace the member's keys, overriding what the main update
				' wrote from Sel1; this must run after that update or the Sel1 list would win.
				strAccessKeys = component.openNull(objDS.Tables(0).Rows(0).Item("KeyIDs"), False)
				'CHANGE ACCESS KEYS BECAUSE NEW CLASS
				control.ExecuteSQL(0, "UPDATE Members SET AccessKeys='" & component.FixWord(strAccessKeys) & "' WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "'")
			End If
			objDS.Dispose()
		End If
		
		' Each newsletter is checked against a form field named by its LetterID, so every
		' newsletter ends either subscribed or removed for this member.
		objDS = control.ExecuteSQL(1, "SELECT LetterID FROM Newsletters ORDER BY NewsletName")
		For Each objDR In objDS.Tables(0).Rows
			' The raw request collection is read directly; a missing field gives Val 0 and counts
			' as not subscribed, and only the value 1 subscribes.
			If Val(System.Web.HttpContext.Current.Request.Item(component.openNull(objDR.Item("LetterID"), False))) = 1 Then
				objCDS = control.ExecuteSQL(1, "SELECT * FROM NewslettersUsers WHERE EmailAddress='" & component.FixWord(component.Request("EmailAddress", True)) & "' AND LetterID='" & component.openNull(objDR.Item("LetterID"), True) & "'")
				' A row is inserted only when none exists for this email and letter, so saving
				' twice never duplicates a subscription.
				If objCDS.Tables(0).Rows.Count = 0 Then
					control.ExecuteSQL(0, "INSERT INTO NewslettersUsers (NUserID, LetterID, UserID, EmailAddress) VALUES('" & modIdentity.GetIdentity() & "','" & component.openNull(objDR.Item("LetterID"), True) & "','" & component.FixWord(component.Request("UserID", True)) & "','" & component.FixWord(component.Request("EmailAddress", True)) & "')")
				End If
				objCDS.Dispose()
			Else
				' Unsubscribing matches on UserID, not on email, so rows stored under an older
				' address for this member are removed as well.
				control.ExecuteSQL(1, "DELETE FROM NewslettersUsers WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "' AND LetterID='" & component.openNull(objDR.Item("LetterID"), True) & "'")
			End If
		Next 
		objDS.Dispose()
		
	End Sub
	
    ''' <summary>
    ''' Builds the delete confirmation form for the selected members; it always posts to
    ''' admmembers.aspx with DoAction=DeleteUsers in the URL.
    ''' </summary>
    Function ADM_Members_Confirm_Delete() As String
        Dim myString As JalveTec.StringBlock = New JalveTec.StringBlock()

        myString.Send(component.startForm("/cwadmin/admmembers.aspx?DoAction=DeleteUsers", "frmConfirm", "post", False, "", ""))
        ' UserID carries the selected IDs through, and the other hidden fields keep the list state
        ' for the page that handles the delete.
        myString.Send(component.insHidden("UserID", component.Request("UserID", True), ""))
        myString.Send(component.insHidden("Letter", component.Request("Letter", True), ""))
        myString.Send(component.insHidden("Class", component.Request("Class", True), ""))
        myString.Send(component.insHidden("Key", component.Request("Key", True), ""))
        myString.Send(component.insHidden("Portal", component.Request("Portal", True), ""))
        myString.Send(component.insHidden("Active", component.Request("Active", True), ""))
        myString.Send(component.insHidden("Order", component.Request("Order", True), ""))
        myString.Send(component.insHidden("OrderBy", component.Request("OrderBy", True), ""))
        myString.Send(component.insHidden("GoToUsername", component.Request("GoToUsername", True), ""))
        myString.Send(component.insHidden("SearchFor", component.Request("SearchFor", True), ""))
        myString.Send(component.insHidden("SearchIn", component.Request("SearchIn", True), ""))
        myString.Send("<br/><br/><br/><table width=""400"" align=""center"" cellpadding=""0"" cellspacing=""0"">")
        myString.Send("<tr class=""TableTitle"">")
        myString.Send("<td align=""center""><b>" & component.LangText("Confirm Delete", True) & "</b></td>")
        myString.Send("</tr><tr class=""TableBody2"">")
        myString.Send("<td align=""center"">" & component.LangText("Are you sure you want to delete the selected records?", True) & "<br/><br/></td>")
        myString.Send("</tr><tr class=""TableBody2"">")
        ' The BanIP checkbox posts "Yes" only when ticked; the box is unticked by default.
        myString.Send("<td>" & component.insCheckbox("BanIP", "Yes", "", "", "") & " " & component.LangText("Ban last logged in IP Address", True) & "</td>")
        myString.Send("</tr><tr class=""TableBody2"">")
        myString.Send("<td align=""center"">" & component.InsButton("Cancel", "javascript:history.back(1)", "", "", "", "", "") & " " & component.InsButton("Delete", "javascript:document.frmConfirm.submit()", "", "", "", "", "") & "</td>")
        myString.Send("</tr>")
        myString.Send("</table>")
        myString.Send(component.endForm)

        ADM_Members_Confirm_Delete = myString.HTMLsource
    End Function
	
	
End Class
