' Maps a lowercased incoming request path to the real page and query string, then rewrites the
' request in place. URL_Rewrite first settles a portal ID: from clsFunctions, or from the first
' path segment. If neither gives one, it stays zero and the request host is matched against portal
' domains. It then walks every ISAPI row, builds that row's friendly form for its module, and on
' an exact match builds the target path. strRedirect is shared by all these steps, so a later
' match overwrites an earlier one, and a nonempty final value is handed to
' HttpContext.RewritePath.
Imports System.Web

Public Class clsRewriteURL

	''' <summary>
	''' Returns nothing; its only effects are rewriting the current HttpContext path and removing
	''' one HttpContext item, both only when a target was found.
	''' </summary>
	Sub URL_Rewrite(ByVal currentURL As String)
		Dim cDBO As New clsDBOpen
		Dim cFunctions As New clsFunctions
		Dim dsURL, dsURL2 As New DataSet
		Dim strTempURL, strISAPIURL, strTempID As String
		Dim lngPortalID As Long, boolIsArticle As Boolean = False
		Dim strRedirect As String

		strTempID = ""
		strISAPIURL = ""
		strTempURL = ""
		strRedirect = ""
		lngPortalID = cFunctions.intPortalID
		' Every comparison below is against lowercased built paths, so stored ISAPIURL values in
		' any case still match.
		currentURL = LCase(currentURL)

		If Left(currentURL, 9) = "/cwadmin/" Or Left(currentURL, 9) = "/members/" Then Exit Sub

		' The request is dropped only when it neither ends in .aspx nor starts with a slash; for
		' example "/shop-town/" continues because of its leading slash.
		If Right(currentURL, 5) <> ".aspx" And Left(currentURL, 1) <> "/" Then Exit Sub

		' A path under a portal's friendly folder ("/shop-town/faq.aspx") belongs to that portal.
		If lngPortalID = 0 And InStr(2, currentURL, "/") > 0 Then
			' Split on "/" gives an empty first element for the leading slash, so index 1 is the
			' first folder, e.g. "shop-town" from "/shop-town/faq.aspx".
			dsURL = cDBO.ExecuteSQL(1, "SELECT UniqueID FROM ISAPI WHERE ModuleID='60' AND ViewPage='0' AND ISAPIURL=@p0", Split(currentURL, "/")(1))
			' Only the first matching row is used; its UniqueID becomes the portal ID for the rest
			' of the method.
			If dsURL.Tables(0).Rows.Count > 0 Then lngPortalID = Val(cFunctions.openNull(dsURL.Tables(0).Rows(0).Item("UniqueID")))
			dsURL.Dispose()
		End If

		If lngPortalID = 0 Then
			'This is domain based (any domain for first portal)
			dsURL = cDBO.ExecuteSQL(1, "SELECT PortalID,DomainName FROM Portals WHERE DomainName IS NOT NULL")
			If dsURL.Tables(0).Rows.Count > 0 Then
				For Each row As DataRow In dsURL.Tables(0).Rows
					If Trim(cFunctions.openNull(row("DomainName"))) <> "" Then
						If LCase(Replace(System.Web.HttpContext.Current.Request.Url.Host, "www.", "")) = LCase(Replace(cFunctions.openNull(row("DomainName")), "www.", "")) Then
							' The whole request path is appended under the portal folder, e.g.
							' "/faq.aspx" with PortalID 7 becomes "/portals/7/faq.aspx";
							' lngPortalID stays zero, and any ISAPI match below replaces this
							' value.
							strRedirect = "/portals/" & cFunctions.openNull(row("PortalID")) & currentURL
						End If
					End If
				Next
			End If
			dsURL.Dispose()
		End If

		'SEO Rewrite URL for portal
		dsURL = cDBO.ExecuteSQL(1, "SELECT UniqueID,ISAPIURL,ModuleID,PortalID,ViewPage FROM ISAPI")
		' Each ISAPI row is tested on its own and nothing leaves the loop early, so when several
		' rows match, the last one decides strRedirect.
		For Each row As DataRow In dsURL.Tables(0).Rows
			' strISAPIURL is the prefix of the friendly form being matched and strTempURL the
			' prefix of the target; both stay "/" unless a portal is known.
			strISAPIURL = "/"
			strTempURL = "/"
			' Removes each ".0" from the stored ID, so a value read as "15.0" becomes "15" before
			' it goes into queries and query strings.
			strTempID = Replace(cFunctions.openNull(row("UniqueID")), ".0", "")
			If lngPortalID > 0 Then
				strISAPIURL = "/portals/" & lngPortalID & "/"
				' This portal lookup does not depend on the row, so it runs again with the same
				' result on each iteration.
				dsURL2 = cDBO.ExecuteSQL(1, "SELECT " & cFunctions.ISAPI_SQL_Select("P.PortalID", 60, False) & ",P.DomainName FROM Portals AS P WHERE P.PortalID='" & Val(lngPortalID) & "'")
				If dsURL2.Tables(0).Rows.Count() = 0 Then
					strTempURL = "/portals/" & lngPortalID & "/"
				Else
					' When the portal has a friendly folder, rows are matched under it, e.g.
					' "/shop-town/", while the target still uses "/portals/7/".
					If cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("ISAPIURL")) <> "" Then strISAPIURL = "/" & LCase(cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("ISAPIURL"))) & "/"
					strTempURL = "/portals/" & lngPortalID & "/"
				End If
				dsURL2.Dispose()
			End If
			' Category-style cases share one pattern: the category must exist, and the path must
			' equal prefix, ISAPIURL, "_" and the module number plus ".aspx". For example, prefix
			' "/shop-town/", ISAPIURL "Tools" and module 9 match "/shop-town/tools_9.aspx", which
			' becomes "/portals/7/faq.aspx?CatID=15&ListUnder=3".
			Select Case Val(cFunctions.openNull(row("ModuleID")))
				Case 9
					dsURL2 = cDBO.ExecuteSQL(1, "SELECT CAT.ListUnder FROM Categories AS CAT WHERE CAT.CatID='" & strTempID & "'")
					If dsURL2.Tables(0).Rows.Count > 0 Then
						If currentURL = LCase(strISAPIURL & cFunctions.openNull(row("ISAPIURL")) & "_9.aspx") Then
							strRedirect = strTempURL & "faq.aspx?CatID=" & strTempID & "&ListUnder=" & Val(cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("ListUnder")))
						End If
					End If
					dsURL2.Dispose()
					'TelbebexEnum_Module_Library
				Case 10
					dsURL2 = cDBO.ExecuteSQL(1, "SELECT CAT.ListUnder FROM Categories AS CAT WHERE CAT.CatID='" & strTempID & "'")
					If dsURL2.Tables(0).Rows.Count > 0 Then
						If currentURL = LCase(strISAPIURL & cFunctions.openNull(row("ISAPIURL")) & "_10.aspx") Then
							strRedirect = strTempURL & "library.aspx?CatID=" & strTempID & "&ListUnder=" & Val(cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("ListUnder")))
						End If
					End If
					dsURL2.Dispose()
					'TelbebexEnum_Module_Forums
				Case 12
					dsURL2 = cDBO.ExecuteSQL(1, "SELECT CAT.ListUnder FROM Categories AS CAT WHERE CAT.CatID='" & strTempID & "'")
					If dsURL2.Tables(0).Rows.Count > 0 Then
						If currentURL = LCase(strISAPIURL & cFunctions.openNull(row("ISAPIURL")) & "_12.aspx") Then
							strRedirect = strTempURL & "forums.aspx?CatID=" & strTempID & "&ListUnder=" & Val(cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("ListUnder")))
						End If
					End If
					dsURL2.Dispose()
					'TelbebexEnum_Module_Links
				Case 19
					dsURL2 = cDBO.ExecuteSQL(1, "SELECT CAT.ListUnder FROM Categories AS CAT WHERE CAT.CatID='" & strTempID & "'")
					If dsURL2.Tables(0).Rows.Count > 0 Then
						If currentURL = LCase(strISAPIURL & cFunctions.openNull(row("ISAPIURL")) & "_19.aspx") Then
							strRedirect = strTempURL & "links.aspx?CatID=" & strTempID & "&ListUnder=" & Val(cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("ListUnder")))
						End If
					End If
					dsURL2.Dispose()
					'TelbebexEnum_Module_Businesses
				Case 20
					dsURL2 = cDBO.ExecuteSQL(1, "SELECT CAT.ListUnder FROM Categories AS CAT WHERE CAT.CatID='" & strTempID & "'")
					If dsURL2.Tables(0).Rows.Count > 0 Then
						If currentURL = LCase(strISAPIURL & cFunctions.openNull(row("ISAPIURL")) & "_20.aspx") Then
							strRedirect = strTempURL & "businesses.aspx?CatID=" & strTempID & "&ListUnder=" & Val(cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("ListUnder")))
						End If
					End If
					dsURL2.Dispose()
					'TelbebexEnum_Module_RealEstate
				Case 32
					dsURL2 = cDBO.ExecuteSQL(1, "SELECT CAT.ListUnder FROM Categories AS CAT WHERE CAT.CatID='" & strTempID & "'")
					If dsURL2.Tables(0).Rows.Count > 0 Then
						If currentURL = LCase(strISAPIURL & cFunctions.openNull(row("ISAPIURL")) & "_32.aspx") Then
							strRedirect = strTempURL & "realestate.aspx?CatID=" & strTempID & "&ListUnder=" & Val(cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("ListUnder")))
						End If
					End If
					dsURL2.Dispose()
					'TelbebexEnum_Module_Article
				Case 35
					' Articles match the bare form without a module suffix; when the ID names no
					' article joined to a category, the row is retried below as a category with
					' the "_35.aspx" suffix.
					dsURL2 = cDBO.ExecuteSQL(1, "SELECT A.ArticleID,A.PortalID,Cat.CatID FROM Articles AS A,Categories AS Cat WHERE A.ArticleID='" & strTempID & "' AND A.CatID=Cat.CatID")
					If dsURL2.Tables(0).Rows.Count = 0 Then
						boolIsArticle = True
					Else
						boolIsArticle = False
						If currentURL = LCase(strISAPIURL & cFunctions.openNull(row("ISAPIURL")) & ".aspx") Then
							strRedirect = strTempURL & "articles.aspx?DoAction=Display&CatID=" & Val(cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("CatID"))) & "&ArticleID=" & cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("ArticleID"))
						End If
					End If
					dsURL2.Dispose()
					If boolIsArticle = True Then
						dsURL2 = cDBO.ExecuteSQL(1, "SELECT CAT.ListUnder FROM Categories AS CAT WHERE CAT.CatID='" & strTempID & "'")
						If dsURL2.Tables(0).Rows.Count > 0 Then
							If currentURL = LCase(strISAPIURL & cFunctions.openNull(row("ISAPIURL")) & "_35.aspx") Then
								strRedirect = strTempURL & "articles.aspx?CatID=" & strTempID & "&ListUnder=" & Val(cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("ListUnder")))
							End If
						End If
						dsURL2.Dispose()
					End If
					'TelbebexEnum_Module_Classifieds
				Case 44
					dsURL2 = cDBO.ExecuteSQL(1, "SELECT CAT.ListUnder FROM Categories AS CAT WHERE CAT.CatID='" & strTempID & "'")
					If dsURL2.Tables(0).Rows.Count > 0 Then
						If currentURL = LCase(strISAPIURL & cFunctions.openNull(row("ISAPIURL")) & "_44.aspx") Then
							strRedirect = strTempURL & "classifieds.aspx?CatID=" & strTempID & "&ListUnder=" & Val(cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("ListUnder")))
						End If
					End If
					dsURL2.Dispose()
					'TelbebexEnum_Module_Custom
				Case 60
					' Rows of this kind are used only once a portal is known; with portal ID zero
					' they never match.
					If lngPortalID > 0 Then
						If cFunctions.openNull(row("ViewPage")) = True Then
							dsURL2 = cDBO.ExecuteSQL(1, "SELECT ID,PageID,UserPageName FROM PortalPages WHERE ID='" & strTempID & "' AND PortalID='" & cFunctions.openNull(row("PortalID")) & "'")
							If dsURL2.Tables(0).Rows.Count > 0 Then
								' A PageID of 200 goes to viewpage.aspx by ID; any other page goes
								' to its stored UserPageName under the portal folder.
								If Val(cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("PageID"))) = 200 Then
									If currentURL = LCase(strISAPIURL & cFunctions.openNull(row("ISAPIURL")) & ".aspx") Then
										strRedirect = strTempURL & "viewpage.aspx?ID=" & strTempID
									End If
								Else
									If currentURL = LCase(strISAPIURL & cFunctions.openNull(row("ISAPIURL")) & ".aspx") Then
										strRedirect = strTempURL & cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("UserPageName"))
									End If
								End If
							End If
							dsURL2.Dispose()
						Else
							' Accepts three forms of the folder, e.g. "/portals/7/shop-town",
							' "/shop-town/" and "/shop-town", and sends each to the portal root
							' named by the row's own UniqueID.
							If currentURL = LCase(strISAPIURL & cFunctions.openNull(row("ISAPIURL"))) Or currentURL = LCase("/" & cFunctions.openNull(row("ISAPIURL")) & "/") Or currentURL = LCase("/" & cFunctions.openNull(row("ISAPIURL"))) Then
								strRedirect = "/portals/" & Val(strTempID) & "/"
							End If
						End If
					End If
					'TelbebexEnum_Module_Shopmall
				Case 41
					dsURL2 = cDBO.ExecuteSQL(1, "SELECT CAT.ListUnder FROM Categories AS CAT WHERE CAT.CatID='" & strTempID & "'")
					If dsURL2.Tables(0).Rows.Count > 0 Then
						If currentURL = LCase(strISAPIURL & cFunctions.openNull(row("ISAPIURL")) & "_41.aspx") Then
							strRedirect = strTempURL & "shopmall.aspx?CatID=" & strTempID & "&ListUnder=" & Val(cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("ListUnder")))
						End If
					End If
					dsURL2.Dispose()
				Case 65
					dsURL2 = cDBO.ExecuteSQL(1, "SELECT CAT.ListUnder FROM Categories AS CAT WHERE CAT.CatID='" & strTempID & "'")
					If dsURL2.Tables(0).Rows.Count > 0 Then
						If currentURL = LCase(strISAPIURL & cFunctions.openNull(row("ISAPIURL")) & "_65.aspx") Then
							strRedirect = strTempURL & "vouchers.aspx?CatID=" & strTempID & "&ListUnder=" & Val(cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("ListUnder")))
						End If
					End If
					dsURL2.Dispose()
				Case 0
					' Only without a portal; the bare "/name.aspx" form maps to the site-level
					' viewpage.aspx.
					If currentURL = LCase("/" & cFunctions.openNull(row("ISAPIURL")) & ".aspx") And lngPortalID = 0 Then
						strRedirect = "/viewpage.aspx?ID=" & strTempID
					End If
			End Select
			' Fallback for rows that belong to a portal: it runs only while nothing has been
			' matched yet, so any earlier value, including one from the domain step, skips it.
			If Val(cFunctions.openNull(row("PortalID"))) > 0 And strRedirect = "" Then
				dsURL2 = cDBO.ExecuteSQL(1, "SELECT TOP 1 ISAPIURL FROM ISAPI WHERE UniqueID='" & Val(cFunctions.openNull(row("PortalID"))) & "' AND ModuleID='60' AND ViewPage='0'")
				If dsURL2.Tables(0).Rows.Count > 0 Then
					If cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("ISAPIURL")) <> "" Then
						If InStr(currentURL, "/" & LCase(cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("ISAPIURL"))) & "/", CompareMethod.Text) > 0 Then
							' Replaces every occurrence of the folder, e.g. "/shop-town/faq.aspx"
							' with portal 7 becomes "/portals/7/faq.aspx".
							strRedirect = Replace(currentURL, "/" & LCase(cFunctions.openNull(dsURL2.Tables(0).Rows(0).Item("ISAPIURL"))) & "/", "/portals/" & Val(cFunctions.openNull(row("PortalID"))) & "/")
						End If
					End If
				End If
				dsURL2.Dispose()
			End If
		Next
		dsURL.Dispose()

		' RewritePath changes the path the rest of the request is served from without sending a
		' redirect to the browser.
		If strRedirect <> "" Then HttpContext.Current.RewritePath(strRedirect)
		' The portal read above came from the friendly path; the rewritten one names it.
		If strRedirect <> "" Then HttpContext.Current.Items.Remove("clsFunctions.intPortalID")
	End Sub

End Class
