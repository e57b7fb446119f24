Partial Public Class clsClassifieds

	''' <summary>
	''' Database access object; every query in this class goes through its ExecuteSQL with a first
	''' argument of 1.
	''' </summary>
	Private control As New clsDBOpen
	''' <summary>
	''' Shared helper that supplies request reading, settings lookups, security checks and the HTML
	''' builders used to assemble each page.
	''' </summary>
	Private component As New clsFunctions
	''' <summary>
	''' Passed to every module-scoped helper (category layout, setup, uploads, pricing, custom
	''' fields, points) so they all read the settings of this same module.
	''' </summary>
	Private Const GetModuleID As Long = 44

	''' <summary>
	''' 	Displays the category layout and the newest Classifieds ads
	''' </summary>
	Public Function USR_Classifieds_Main() As String
		' Fragments are appended in order and HTMLsource returns them joined, so the category
		' layout always comes before the newest listing.
		Dim sbData As New StringBlock

		sbData.Send(component.Category_Layout_Load(GetModuleID, "classifieds.aspx"))

		' The newest ads are added only when the setting is exactly "Yes"; any other value,
		' including an empty one, leaves just the category layout.
		If component.Setup(GetModuleID, "ClassifiedDisplayNewest") = "Yes" Then
			sbData.Send(PUB_Classifieds_Newest(10, False))
		End If

		Return sbData.HTMLsource
	End Function
	''' <summary>
	''' Builds a three-column table of the feedback sent to the user named by the request's UserID,
	''' showing each sender's username, rating and message.
	''' </summary>
	Public Function USR_Classifieds_Feedback() As String
		Dim sbData As New StringBlock
		' The header row is drawn with row index 0, so data rows are numbered 1, 2, 3 and so on as
		' they are added.
		Dim rowCount As Integer = 0
		Dim dsMembers As New DataSet
		Dim drData As DataRow
		' The join matches FromUserID against Members, so feedback whose sender has no Members row
		' does not appear.
		dsMembers = control.ExecuteSQL(1, "SELECT CF.Message,CF.Rating,M.Username FROM ClassifiedsFeedback AS CF,Members AS M WHERE CF.FromUserID=M.UserID AND CF.ToUserID='" & component.FixWord(component.Request("UserID", True)) & "'")

		sbData.Send(component.startTable(GetModuleID))
		sbData.Send(component.drawTitleBar("Feedback for ~~" & component.UserIDRead(component.Request("UserID", True)) & "~~", "3", , True, , True))
		sbData.Send(component.startRow())
		sbData.Send(component.drawColumn(1, 0, "From Username", True))
		sbData.Send(component.drawColumn(2, 0, "Rating", True))
		sbData.Send(component.drawColumn(3, 0, "Comments", True))
		sbData.Send(component.endRow())

		' With no feedback rows, the output is only the title bar, the header row and the table
		' end.
		For Each drData In dsMembers.Tables(0).Rows
			rowCount = rowCount + 1

			sbData.Send(component.startRow())
			sbData.Send(component.drawColumn(1, rowCount, component.openNull(drData("Username")), False))
			sbData.Send(component.drawColumn(2, rowCount, component.openNull(drData("Rating")), False))
			sbData.Send(component.drawColumn(3, rowCount, component.openNull(drData("Message")), False))
			sbData.Send(component.endRow())
		Next

		sbData.Send(component.endTable)

		dsMembers.Dispose()

		Return sbData.HTMLsource
	End Function

	''' <summary>
	''' 	Post/Modify Classified
	''' </summary>
	''' <param name="fromAdmin">This was called from the admin side</param>
	''' <returns>HTML for a frmClassified form</returns>
	Public Function PUB_Classifieds_Modify(fromAdmin As Boolean) As String
		Dim sbData As New StringBlock
		Dim needFilter As String = ""
		Dim newRec As String = "" , AdID As String = "", CatID As String = ""
		Dim FileCount As Long = 0
		Dim PortalID As String = ""
		Dim Title As String = "", Description As String = "", Price As String = "", Quantity As Long = 1
		Dim UserID As String = ""
		Dim CustomClasses As String = ""
		Dim FormTitle As String = ""

		' The login requirement is applied before the permission check, and both come before any
		' database read.
		component.RequireLogin("2")

		' Without the ClassifiedPost permission the method returns only the error HTML and builds
		' no form.
		If component.CompareKeys(component.Security("ClassifiedPost"), True) = False Then
			PUB_Classifieds_Modify = component.Error_Show(300)
			Exit Function
		End If
		UserID = component.Session_User_ID

		Dim dsData As New DataSet
		If fromAdmin = False Then
			' For non-admin callers the lookup also requires ownership, so an AdID belonging to
			' someone else finds no row and is treated as a new ad with a fresh AdID.
			needFilter = " AND CA.UserID='" & UserID & "'"
		End If
		dsData = control.ExecuteSQL(1, "SELECT CA.*," & component.Upload_SQL_Select_Count("CA.AdID", GetModuleID) & " FROM ClassifiedsAds AS CA WHERE CA.AdID='" & component.FixWord(component.Request("AdID", True)) & "'" & needFilter)
		If dsData.Tables(0).Rows.Count = 0 Then
			'new record
			AdID = GetIdentity()
			' NewRec is sent as "Y" in a hidden field for new ads and stays empty for edits.
			newRec = "Y"
			CatID = component.Request("CatID", True)
			PortalID = component.intPortalID
			If fromAdmin = True Then
				FormTitle = "Add Ad"
			Else
				FormTitle = "Post a Classified"
				'check classifieds points access
				component.Points_Check_Redirect(GetModuleID, "PostPostAd")
			End If
		Else
			'found
			FormTitle = "Edit Classified"
			AdID = component.Request("AdID", True)
			CatID = component.openNull(dsData.Tables(0).Rows(0).Item("CatID"))
			PortalID = component.openNull(dsData.Tables(0).Rows(0).Item("PortalID"))
			Title = component.openNull(dsData.Tables(0).Rows(0).Item("Title"))
			Description = component.openNull(dsData.Tables(0).Rows(0).Item("Description"))
			Price = component.openNull(dsData.Tables(0).Rows(0).Item("Price"))
			FileCount = CLng(component.openNull(dsData.Tables(0).Rows(0).Item("FileCount")))

			Dim dsQuantity As New DataSet
			' COUNT returns one row even when nothing matches, so an ad with no rows linked to it
			' shows a quantity of 0 here rather than the default of 1.
			dsQuantity = control.ExecuteSQL(1, "SELECT Count(AdID) As Quantity FROM ClassifiedsAds WHERE LinkID='" & component.FixWord(component.Request("AdID", True)) & "'")
			If dsQuantity.Tables(0).Rows.Count = 0 Then
				Quantity = 1
			Else
				Quantity = CLng(component.openNull(dsQuantity.Tables(0).Rows(0).Item("Quantity")))
			End If
			dsQuantity.Dispose()
		End If
		dsData.Dispose()

		' START opens and END closes the generated Verify script, with the custom-field checks
		' placed between them; the Verify() button added at the end runs it.
		sbData.Send(component.Verify_Form("frmClassified", "CatID", "Category", "String", "START", "", "", "Verify", False, "1"))
		sbData.Send(component.Verify_Form("frmClassified", "Title", "Title", "String", "", "", "", "Verify", False, "1"))
		sbData.Send(component.Verify_Form("frmClassified", "ClassifiedDescription", "Description", "WYSIWYG", "", "", "", "Verify", False, "1"))
		sbData.Send(component.Verify_Form("frmClassified", "Quantity", "Quantity", "Integer", "", "", "", "Verify", False, "1"))
		sbData.Send(component.Verify_Form("frmClassified", "Price", "Price", "Integer", "", "", "", "Verify", False, "1"))
		sbData.Send(component.Verify_Form_Custom("frmClassified", GetModuleID))
		sbData.Send(component.Verify_Form("frmClassified", , , , "END"))

		If fromAdmin = True Then
			' Admins submit to the admin page and users to classifieds.aspx, and both use the
			' SaveAd action.
			sbData.Send(component.startFieldset("/cwadmin/admclassifieds.aspx?DoAction=SaveAd", FormTitle, "Classified"))
		Else
			sbData.Send(component.startFieldset("classifieds.aspx?DoAction=SaveAd", FormTitle, "Classified"))
		End If

		sbData.Send(component.insHidden("CatID", CatID))
		sbData.Send(component.insHidden("AdID", AdID))
		sbData.Send(component.insHidden("NewRec", newRec))

		If fromAdmin Then
			sbData.Send(component.Filter_Inputs(GetModuleID))
		End If

		sbData.Send(component.Pricing_Show(GetModuleID, AdID))

		sbData.Send(component.Category_Select_Dropdown(GetModuleID, CatID, "frmClassified", , , , , , True))

		' The portal chooser appears only for admins when portals are enabled; otherwise PortalID
		' is sent back unchanged as a hidden field.
		If component.Setup(60, "PortalsEnable") = "Enable" And fromAdmin Then
			sbData.Send(component.makeLabel("List Under Portal") & component.insPortalSelect(PortalID) & "<br/>")
		Else
			sbData.Send(component.insHidden("PortalID", PortalID))
		End If

		sbData.Send(component.makeLabel("Title", True) & component.insTextbox("Title", "250", "100", Title) & "<br/>")

		sbData.Send(component.Custom_Fields_User_List("frmClassified", GetModuleID, component.Request("AdID", True), UserID))

		sbData.Send(component.Upload_Select_Files(FileCount, GetModuleID, AdID))

		sbData.Send(component.insWYSIWYG("ClassifiedDescription", "540", "300", "Classified", Description) & "<br/>")

		'get custom scripts 
		Dim dsScripts As New DataSet
		' Only the first CUSTOMCLASS script is read; if there is none, CustomClasses stays empty
		' for the lookups below.
		dsScripts = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='CUSTOMCLASS'")
		If dsScripts.Tables(0).Rows.Count > 0 Then
			CustomClasses = component.openNull(dsScripts.Tables(0).Rows(0).Item("ScriptText"))
		End If
		dsScripts.Dispose()

		' Keys are built from the request's CatID, and a field is shown unless its value is "No";
		' for example, with CatID 5, QUANTITY5 set to "No" and PRICE5 set to anything else, the
		' price box is shown and the quantity is sent hidden as 1.
		If component.ParseXML("PRICE" & component.Request("CatID", True), CustomClasses) <> "No" Or component.ParseXML("QUANTITY" & component.Request("CatID", True), CustomClasses) <> "No" Then
			If component.ParseXML("QUANTITY" & component.Request("CatID", True), CustomClasses) <> "No" Then
				sbData.Send(component.makeLabel("Quantity", True))
				sbData.Send(component.insTextbox("Quantity", "40", "3", CStr(Quantity)) & "<br/>")
			Else
				sbData.Send(component.insHidden("Quantity", "1"))
			End If

			If component.ParseXML("PRICE" & component.Request("CatID", True), CustomClasses) <> "No" Then
				sbData.Send(component.makeLabel("Price", True))
				sbData.Send(component.insTextbox("Price", "70", "8", Price) & "<br/>")
			Else
				sbData.Send(component.insHidden("Price", "0"))
			End If

		Else
			' When both fields are hidden, Quantity 1 and Price 0 are still submitted so the form
			' always carries both values.
			sbData.Send(component.insHidden("Quantity", "1"))
			sbData.Send(component.insHidden("Price", "0"))
		End If

		sbData.Send(component.FieldsetButtons("javascript:Verify()"))
		sbData.Send(component.endFieldset)

		Return sbData.HTMLsource
	End Function
End Class
