Imports System.Security.Cryptography
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Xml

''' <summary>
''' Serves client requests for login checks, friend lists and friend add/remove, writing plain-text
''' codes or small XML replies straight to the current HTTP response. Request values come through
''' clsFunctions. clsDBOpen.ExecuteSQL is called with 1 where a DataSet is read back and with 0
''' where the result is discarded.
''' </summary>
Public Class clsTopCMM

	Private control As New clsDBOpen
	Private component As New clsFunctions

	Public Sub New()

	End Sub

	Public Sub Check_Login()

		Dim rs As New DataSet
		Dim sError, sLoginOK, sLoginFailed As String
		Dim sAccountDeleted, sAccountNotActive, sAccountBanned, sVideoChatOK As String
		Dim sGetInfo, sAccountApprovalPending As String

		' Each code is the entire response body. sGetInfo starts as "1", the same value as a
		' failed login.
		sLoginOK = "0"
		sLoginFailed = "1"
		sError = "2"
		sAccountNotActive = "3"
		sAccountDeleted = "4"
		sAccountBanned = "5"
		sAccountApprovalPending = "6"
		sVideoChatOK = "7"
		sGetInfo = "1"

		Dim sAge As String = ""
		Dim sGender As String = ""

		Dim uname As Object = component.Request("username", True)
		Dim pword As Object = component.Request("password", True)

		' An empty username gets "3" (not active) and ends the response before any query runs.
		If uname = "" Then
			HttpContext.Current.Response.Write(sAccountNotActive)
			HttpContext.Current.Response.End()
		End If

		rs = control.ExecuteSQL(1, "SELECT UserID,Password,BirthDate,Male,State,Active,Deleted FROM Members WHERE Username='" & component.FixWord(uname) & "' AND Password='" & component.FixWord(pword) & "'")

		If rs.Tables(0).Rows.Count = 0 Then
			sGetInfo = sLoginFailed
		Else
			Dim _password As Object = component.openNull(rs.Tables(0).Rows(0)("Password"), False)
			If _password = pword Then

				If IsDate(component.openNull(rs.Tables(0).Rows(0)("BirthDate"), False)) Then
					' Builds the birth date as yyyyMMdd. For example, 1985-03-07 gives "1985" &
					' "0" & "3" & "0" & "7" = "19850307". A two-digit year is prefixed with "00".
					sAge = CStr(IIf(Len(CStr(Year(CDate(component.openNull(rs.Tables(0).Rows(0)("BirthDate"), False))))) = 2, "00", "")) & Year(CDate(component.openNull(rs.Tables(0).Rows(0)("BirthDate"), False))) & CStr(IIf(Len(CStr(Month(CDate(component.openNull(rs.Tables(0).Rows(0)("BirthDate"), False))))) = 1, "0", "")) & Month(CDate(component.openNull(rs.Tables(0).Rows(0)("BirthDate"), False))) & CStr(IIf(Len(CStr(Day(CDate(component.openNull(rs.Tables(0).Rows(0)("BirthDate"), False))))) = 1, "0", "")) & Day(CDate(component.openNull(rs.Tables(0).Rows(0)("BirthDate"), False)))
					' Any year that is not four digits after padding, such as year 5 giving five
					' characters, leaves a length other than 8, so the age is sent empty.
					If Len(sAge) <> 8 Then sAge = ""
				End If

				' Gender code is "1" for a true Male value and "2" for anything else.
				If component.openBoolean(rs.Tables(0).Rows(0)("Male")) Then
					sGender = "1"
				Else
					sGender = "2"
				End If

				' A successful reply looks like "0|a=19850307&s=1&l=CA". Deleted is checked before
				' Active, and either one replaces the whole string with a bare code.
				sGetInfo = sLoginOK & "|a=" & sAge & "&s=" & sGender & "&l=" & component.openNull(rs.Tables(0).Rows(0)("State"), False)
				If component.openBoolean(rs.Tables(0).Rows(0)("Deleted")) Then
					sGetInfo = sAccountDeleted
				ElseIf Not component.openBoolean(rs.Tables(0).Rows(0)("Active")) Then
					sGetInfo = sAccountNotActive
				End If
			Else
				sGetInfo = sLoginFailed
			End If
		End If
		rs.Dispose()

		HttpContext.Current.Response.Write(sGetInfo)

	End Sub

	''' <summary>
	''' Builds one XML reply with two groups. "general" holds the requester's added friends, sorted
	''' by name. "stranger" holds every other member. Both groups list only active, non-deleted
	''' members.
	''' </summary>
	Public Sub Friends_List()

		Dim rs As New DataSet
		Dim rsFriend As DataRow
		Dim rsStranger As DataRow

		HttpContext.Current.Response.ContentType = "text/xml"

		component.send("<?xml version=""1.0"" encoding=""utf-8""?>")
		component.send("<UD>")
		component.send("<FL>")
		component.send("<g n=""general"">")

		rs = control.ExecuteSQL(1, "SELECT M.Username FROM FriendsList AS FL,Members AS M WHERE M.UserID=FL.AddedUserID AND FL.UserID='" & component.FixWord(component.GetUserID(component.Request("username", True))) & "' AND M.Active='1' AND M.Deleted='0' ORDER BY M.Username")
		For Each rsFriend In rs.Tables(0).Rows
			' Usernames are HTML-encoded because they are placed inside attribute quotes.
			component.send("<u n=""" & clsEncoding.HTMLEncode(component.openNull(rsFriend("Username"), False)) & """/>")
		Next
		rs.Dispose()

		component.send("</g>")
		component.send("<g n=""stranger"">")

		' The subquery removes the requester's friends. The requester is not removed here and is
		' skipped by the name check in the loop.
		rs = control.ExecuteSQL(1, "SELECT M.Username FROM Members AS M WHERE M.UserID NOT IN (SELECT M.UserID FROM FriendsList AS FL,Members AS M WHERE M.UserID=FL.AddedUserID AND FL.UserID='" & component.FixWord(component.GetUserID(component.Request("username", True))) & "') AND M.Active='1' AND M.Deleted='0'")
		For Each rsStranger In rs.Tables(0).Rows
			If component.Request("username", True) <> component.openNull(rsStranger("Username"), False) Then
				component.send("<u n=""" & clsEncoding.HTMLEncode(component.openNull(rsStranger("Username"), False)) & """/>")
			End If
		Next
		rs.Dispose()

		component.send("</g>")
		component.send("</FL>")
		component.send("</UD>")

		' CompleteRequest lets the response finish normally, unlike the Response.End used in
		' Check_Login.
		HttpContext.Current.ApplicationInstance.CompleteRequest()

	End Sub

	''' <summary>
	''' Adds a one-way friend entry from "username" to "destusername". Replies r=" 1" when the
	''' target member does not exist and r=" 0" otherwise; the attribute value includes a leading
	''' space.
	''' </summary>
	Public Sub Friends_Add()

		Debug_Log()

		HttpContext.Current.Response.ContentType = "text/xml"

		Dim sError As String = ""
		Dim sEmailAddress As String = ""

		Dim rs As DataSet
		Dim actRS As DataSet

		component.send("<?xml version=""1.0"" encoding=""utf-8""?>")

		rs = New DataSet
		rs = control.ExecuteSQL(1, "SELECT EmailAddress,ApproveFriends FROM Members WHERE UserID='" & component.FixWord(component.GetUserID(component.Request("destusername", True))) & "'")

		If rs.Tables(0).Rows.Count = 0 Then

			component.send("<FL r="" 1""/>")

		Else

			actRS = New DataSet
			actRS = control.ExecuteSQL(1, "SELECT UserID FROM FriendsList WHERE UserID='" & component.FixWord(component.GetUserID(component.Request("username", True))) & "' AND AddedUserID='" & component.FixWord(component.GetUserID(component.Request("destusername", True))) & "'")

			' When the pair already exists, it replies with the same " 0" as a successful insert
			' and jumps to FIN without inserting, so a duplicate add looks like a success.
			If actRS.Tables(0).Rows.Count > 0 Then
				component.send("<FL r="" 0""/>")
				GoTo FIN
			End If
			actRS.Dispose()

			' Approved is stored as 0 when the target's ApproveFriends is "Yes" and as 1 for any
			' other value, so only those targets get an unapproved entry.
			control.ExecuteSQL(0, "INSERT INTO FriendsList (UserID, AddedUserID, Approved) VALUES('" & component.FixWord(component.GetUserID(component.Request("username", True))) & "', '" & component.FixWord(component.GetUserID(component.Request("destusername", True))) & "', '" & IIf(component.openNull(rs.Tables(0).Rows(0)("ApproveFriends"), False) = "Yes", 0, 1) & "')")
			component.send("<FL r="" 0""/>")

		End If
		rs.Dispose()

		HttpContext.Current.ApplicationInstance.CompleteRequest()

FIN:

	End Sub

	''' <summary>
	''' Removes only the requester-to-target row, not the reverse one. It replies " 0" whenever the
	''' target member exists, even if no row was deleted.
	''' </summary>
	Public Sub Friends_Delete()

		Debug_Log()

		HttpContext.Current.Response.ContentType = "text/xml"

		Dim sError As String = ""
		Dim sEmailAddress As String = ""

		Dim rs As DataSet
		component.send("<?xml version=""1.0"" encoding=""utf-8""?>")

		rs = New DataSet
		rs = control.ExecuteSQL(1, "SELECT EmailAddress,ApproveFriends FROM Members WHERE UserID='" & component.FixWord(component.GetUserID(component.Request("destusername", True))) & "'")

		If rs.Tables(0).Rows.Count = 0 Then

			component.send("<FL r="" 1""/>")

		Else

			control.ExecuteSQL(0, "DELETE FROM FriendsList WHERE UserID='" & component.FixWord(component.GetUserID(component.Request("username", True))) & "' AND AddedUserID='" & component.FixWord(component.GetUserID(component.Request("destusername", True))) & "'")
			component.send("<FL r="" 0""/>")

		End If
		rs.Dispose()

		HttpContext.Current.ApplicationInstance.CompleteRequest()

	End Sub

	''' <summary>
	''' Opens debug.log in the AttachmentDir folder, creating it if needed. ForWriting replaces the
	''' file's contents, so it only ever holds the latest call as
	''' action-username-destusername-friendgroup.
	''' </summary>
	Public Sub Debug_Log()
		Dim FSO As New FSOScript.FileSystemObject
		Dim DebugLog As FSOScript.TextStream
		DebugLog = FSOScript.FileSystemObject.OpenTextFile(component.GetDirValue("AttachmentDir", False) & "debug.log", FSOScript.IOMode.ForWriting, True, TriState.False)
		DebugLog.Write(component.Request("action", True) & "-" & component.Request("username", True) & "-" & component.Request("destusername", True) & "-" & component.Request("friendgroup", True))
		DebugLog.Close()
	End Sub

End Class
