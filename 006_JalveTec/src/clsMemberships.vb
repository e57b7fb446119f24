''' <summary>
''' Builds the HTML for the membership page, collecting every fragment in one StringBlock and
''' returning its markup at the end. A "Paying" action adds an access-denied notice. A "SelectPlan"
''' action loads the member named by the UserID request value and checks it against the session
''' user. It then either emails an activation link or sets the member active at once, may notify the
''' admin, and adds thank-you text. Every path ends by appending the output of
''' clsAccount.USR_Memberships, so the plan list shows under any notice.
''' </summary>
Public Class clsMemberships
	Dim control As New clsDBOpen
	Dim component As New clsFunctions
	''' <summary>
	''' Every Setup lookup in this class is keyed to module 38, so all signup settings come from
	''' that module's configuration.
	''' </summary>
	Private Const GetModuleID As Long = 38

	Public Function USR_Memberships_Main() As String
		Dim Message As New StringBlock
		Dim account As New clsAccount
		Dim AdminEmail As String = ""
		Dim Subject As String = ""
		Dim Body As String = ""
		Dim sqlQuery As String
		Dim Results As DataSet
		' Only a notice is added here; the plan list still follows at the end of the method.
		If component.Request("DoAction", True) = "Paying" Then
			Message.Send("<p class=""errorMsg"">" & component.LangText("Access Denied", True) & "</p>")
			Message.Send("<p align=""center"">" & component.LangText("Please select a membership below to gain more access to our website.", True) & "</p>")
		End If
		If component.Request("DoAction", True) = "SelectPlan" Then
			Results = New DataSet
			sqlQuery = "SELECT UserName,Password,EmailAddress,FirstName,LastName " _
				& "FROM Members " _
				& "WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "'"
			Results = control.ExecuteSQL(1, sqlQuery)
			' Or evaluates both sides, so the session comparison runs even when no row came back.
			' An unknown UserID or one that differs from the session user gets error 100 instead
			' of any email or update.
			If Results.Tables(0).Rows.Count = 0 Or component.Request("UserID", True) <> component.Session_User_ID Then
				Message.Send(component.Error_Show(100))
			Else
				' With verification on, the account is left as it is and the emailed link to
				' login.aspx carries the activation. Otherwise the Members row is set Active='1'
				' directly.
				If component.Setup(GetModuleID, "SignupVerify") = "Yes" Then
					' EmailAdminNew wins as the sender address when it is set, and
					' AdminEmailAddress is only the fallback.
					If component.Setup(GetModuleID, "EmailAdminNew") <> "" Then
						AdminEmail = component.Setup(GetModuleID, "EmailAdminNew")
					Else
						AdminEmail = component.Setup(GetModuleID, "AdminEmailAddress")
					End If
					Subject = component.LangText("Login information for", True) & " " & component.GetSiteName
					' The same URL, with the UserID URL-encoded, is passed as both the link target
					' and its visible text. The body names the username but only refers to the
					' password.
					Body = component.LangText("Thank you for registering with us! The process is almost complete - all you need to do is click the link below. If you cannot click links within your email, you may need to cut and paste the link to the address bar of your web browser. This process will confirm your registration with our website, after which you will be able to login.", True) & "<br/><br/>" & component.insHref(component.GetSiteDomain & "login.aspx?Activate=Yes&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)), component.GetSiteDomain & "login.aspx?Activate=Yes&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)), "", False, "", "", "", "", "", True, "") & "<br/><br/><b>" & component.LangText("Username", True) & "</b> " & component.openNull(Results.Tables(0).Rows(0).Item("Username"), False) & "<br/><b>" & component.LangText("Password", True) & "</b> " & component.LangText("The password you chose when registering", True) & "<br/><br/>" & component.LangText("If you have any questions regarding this email or your account, please feel free to email us by responding to this message.", True)
					component.Send_Email(component.openNull(Results.Tables(0).Rows(0).Item("EmailAddress"), False), AdminEmail, AdminEmail, Subject, Body, "")
				Else
					control.ExecuteSQL(0, "UPDATE Members SET Active='1' WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "'")
				End If
				' This notice depends only on EmailAdminNew, so it is sent whether or not
				' verification is on. AdminEmail is reused to hold the member's address, which
				' fills the second and third Send_Email arguments, while EmailAdminNew is the
				' first.
				If component.Setup(GetModuleID, "EmailAdminNew") <> "" Then
					'EMAIL FROM NEW USER
					AdminEmail = component.openNull(Results.Tables(0).Rows(0).Item("EmailAddress"), False)
					Subject = component.LangText("New user has signed up at", True) & " " & component.GetSiteName
					Body = component.LangText("A new user has signed up with the following information", True) & "<br/>" _
					& "<b>" & component.LangText("Username", True) & "</b> " & component.openNull(Results.Tables(0).Rows(0).Item("Username"), False) _
					& "<br/>" _
					& "<b>" & component.LangText("Email Address", True) & "</b> " & component.openNull(Results.Tables(0).Rows(0).Item("EmailAddress"), False) _
					& "<br/>" _
					& "<b>" & component.LangText("Full Name", True) & "</b> " & component.openNull(Results.Tables(0).Rows(0).Item("FirstName"), False) & " " & component.openNull(Results.Tables(0).Rows(0).Item("LastName"), False)
					component.Send_Email(component.Setup(GetModuleID, "EmailAdminNew"), AdminEmail, AdminEmail, Subject, Body, "")
				End If
			End If
			' The DataSet is released here, before the closing messages, which read only request
			' and setup values.
			Results.Dispose()
			Message.Send("<p class=""successMsg"">" & component.LangText("Thank you for signing up on ~~" & component.GetSiteName & "~~.", True) & "</p>")
			If component.Setup(GetModuleID, "SignupVerify") = "Yes" Then Message.Send("<p align=""center"">" & component.LangText("We have sent a message to the email address you provided. After checking your email, you will need to retrieve your username and password and click the link before you can login.", True) & "</p>")
			' The profile reminder needs both settings: ProfilesEnable must be "Enable" and
			' ProfilesAskSignup must be "Yes".
			If component.Setup(GetModuleID, "ProfilesEnable") = "Enable" And component.Setup(GetModuleID, "ProfilesAskSignup") = "Yes" Then Message.Send("<p align=""center"">" & component.insHref("profiles.aspx?DoAction=Profile", "Don't forget to fill out your profile.", "", True, "", "", "", "", "", True, "") & "</p>")
			Message.Send("<p align=""center""><b>" & component.LangText("You may also login using your username and password you have specified.", True) & "</b></p>")
		End If
		Message.Send(account.USR_Memberships())
		Return Message.HTMLsource
	End Function

End Class
