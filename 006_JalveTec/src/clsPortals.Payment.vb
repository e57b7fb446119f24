Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility
Imports System.Random
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web.HttpApplication
Imports System.XML

Partial Public Class clsPortals
	Public Function ADM_Portals_Payment() As String
		Dim SBPortal As New StringBlock
		Dim errMSG As String = ""
		Dim PayInfo(), Username, TransKey, Scripts As String
		Dim DS As New DataSet
		PayInfo = Nothing
		Username = ""
		TransKey = ""
		Scripts = ""
		If component.Request("DoAction", True) = "SavePayment" Then
			errMSG = "<PaymentGateway>"
			' The two Authorize.Net inputs share one element and are joined by a comma, so login
			' "abc" and key "k1" are stored as "abc,k1"; the read path splits on that comma. Each
			' posted value goes through HTMLEncode before it is wrapped in its tag.
			errMSG += "<AuthorizeNet>" & clsEncoding.HTMLEncode(component.Request("AuthorizeNet1", True)) & "," & clsEncoding.HTMLEncode(component.Request("AuthorizeNet2", True)) & "</AuthorizeNet>"
			errMSG += "<PayPal>" & clsEncoding.HTMLEncode(component.Request("PayPal", True)) & "</PayPal>"
			errMSG += "<GoogleMerchantID>" & clsEncoding.HTMLEncode(component.Request("GoogleMerchantID", True)) & "</GoogleMerchantID>"
			errMSG += "<eSelectAPIToken>" & clsEncoding.HTMLEncode(component.Request("eSelectAPIToken", True)) & "</eSelectAPIToken>"
			errMSG += "<eSelectStoreID>" & clsEncoding.HTMLEncode(component.Request("eSelectStoreID", True)) & "</eSelectStoreID>"
			errMSG += "<CheckEmailTo>" & clsEncoding.HTMLEncode(component.Request("CheckEmailTo", True)) & "</CheckEmailTo>"
			errMSG += "<CheckAddress>" & clsEncoding.HTMLEncode(component.Request("CheckAddress", True)) & "</CheckAddress>"
			errMSG += "<CheckInstructions>" & clsEncoding.HTMLEncode(component.Request("CheckInstructions", True)) & "</CheckInstructions>"
			errMSG += "<MSPAccountID>" & clsEncoding.HTMLEncode(component.Request("MSPAccountID", True)) & "</MSPAccountID>"
			errMSG += "<MSPSiteID>" & clsEncoding.HTMLEncode(component.Request("MSPSiteID", True)) & "</MSPSiteID>"
			errMSG += "<MSPSiteCode>" & clsEncoding.HTMLEncode(component.Request("MSPSiteCode", True)) & "</MSPSiteCode>"
			errMSG += "</PaymentGateway>"
			' This existence check chooses between INSERT and UPDATE, so saving repeatedly
			' rewrites ScriptText in one row instead of adding more PayGateways rows.
			DS = control.ExecuteSQL(1, "SELECT PortalID FROM PortalScripts WHERE PortalID=" & component.intPortalID & " AND ScriptType='" & "PayGateways" & "'")
			If DS.Tables(0).Rows.Count = 0 Then
				' A new row takes the localized "Payment Gateways" text as its ScriptName and
				' ListUnder '0'; the UPDATE branch changes only ScriptText.
				control.ExecuteSQL(0, "INSERT INTO PortalScripts (PortalID,ScriptType,ScriptName,ScriptText,ListUnder) VALUES('" & component.intPortalID & "','" & "PayGateways" & "','" & component.LangText("Payment Gateways", True) & "','" & component.FixWord(errMSG) & "','0')")
			Else
				control.ExecuteSQL(0, "UPDATE PortalScripts SET ScriptText='" & component.FixWord(errMSG) & "' WHERE PortalID=" & component.intPortalID & " AND ScriptType='" & "PayGateways" & "'")
			End If
			DS.Dispose()
			' The redirect target carries the same intPortalID used in the save queries.
			component.Redirect("/cwadmin/admportals.aspx?DoAction=ModifyPortal&PortalID=" & component.intPortalID)
		End If
		' Scripts, Username and TransKey start empty, so a portal with no PayGateways row gets a
		' form with every field blank.
		DS = control.ExecuteSQL(1, "SELECT * FROM PortalScripts WHERE PortalID='" & component.intPortalID & "' AND ScriptType='" & "PayGateways" & "'")
		If DS.Tables(0).Rows.Count > 0 Then
			' The whole stored XML is kept in Scripts so each textbox below can pull its own
			' element out of it with ParseXML.
			Scripts = component.openNull(DS.Tables(0).Rows(0)("ScriptText"), False)
			' The value is split only when it holds a comma; "abc,k1" gives Username "abc" and
			' TransKey "k1". A value with no comma leaves both empty. For "a,b,c", only the first
			' two parts, "a" and "b", are used.
			If InStr(component.ParseXML("AuthorizeNet", component.openNull(DS.Tables(0).Rows(0)("ScriptText"), False)), ",") Then
				PayInfo = Split(component.ParseXML("AuthorizeNet", component.openNull(DS.Tables(0).Rows(0)("ScriptText"), False)), ",")
				Username = PayInfo(0)
				TransKey = PayInfo(1)
			Else
				Username = ""
				TransKey = ""
			End If
		End If
		DS.Dispose()
		' The form posts back with DoAction=SavePayment, so the submission is handled by the save
		' branch at the top. Each textbox name below must match a Request key read there, or that
		' value is saved empty.
		SBPortal.Send(component.startForm("/cwadmin/admportals.aspx?DoAction=SavePayment", "frmPayment", "post", False, "", ""))
		' The portal id is also sent as a hidden PortalID field in the post.
		SBPortal.Send(component.insHidden("PortalID", component.intPortalID, ""))
		SBPortal.Send("<table align=""center"" class=""Table"">")
		SBPortal.Send("<tr class=""TableHeader"">")
		' Each gateway is drawn as a header row followed by one labelled textbox row per stored
		' element. Every textbox gets the same size arguments and the "Textbox" class.
		SBPortal.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Authorize.Net", True) & "</b></td>")
		SBPortal.Send("</tr><tr class=""TableBody1"">")
		SBPortal.Send("<td><b>" & component.LangText("Login Name", True) & "</b></td>")
		' AuthorizeNet1 and AuthorizeNet2 are filled from the split values, not directly from
		' ParseXML, because they share one stored element.
		SBPortal.Send("<td>" & component.insTextbox("AuthorizeNet1", "200", "255", Username, "Textbox", "", "", "", "", "") & "</td>")
		SBPortal.Send("</tr><tr class=""TableBody1"">")
		SBPortal.Send("<td><b>" & component.LangText("Transaction Key", True) & "</b></td>")
		SBPortal.Send("<td>" & component.insTextbox("AuthorizeNet2", "200", "255", TransKey, "Textbox", "", "", "", "", "") & "</td>")
		SBPortal.Send("</tr><tr class=""TableHeader"">")
		SBPortal.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("PayPal", True) & "</b></td>")
		SBPortal.Send("</tr><tr class=""TableBody1"">")
		SBPortal.Send("<td><b>" & component.LangText("PayPal Email", True) & "</b></td>")
		SBPortal.Send("<td>" & component.insTextbox("PayPal", "200", "255", component.ParseXML("PayPal", Scripts), "Textbox", "", "", "", "", "") & "</td>")
		SBPortal.Send("</tr><tr class=""TableHeader"">")
		SBPortal.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Google", True) & "</b></td>")
		SBPortal.Send("</tr><tr class=""TableBody1"">")
		SBPortal.Send("<td><b>" & component.LangText("Merchant ID", True) & "</b></td>")
		SBPortal.Send("<td>" & component.insTextbox("GoogleMerchantID", "200", "255", component.ParseXML("GoogleMerchantID", Scripts), "Textbox", "", "", "", "", "") & "</td>")
		SBPortal.Send("</tr><tr class=""TableHeader"">")
		SBPortal.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("eSelect Plus", True) & "</b></td>")
		SBPortal.Send("</tr><tr class=""TableBody1"">")
		SBPortal.Send("<td><b>" & component.LangText("API Token", True) & "</b></td>")
		SBPortal.Send("<td>" & component.insTextbox("eSelectAPIToken", "200", "255", component.ParseXML("eSelectAPIToken", Scripts), "Textbox", "", "", "", "", "") & "</td>")
		SBPortal.Send("</tr><tr class=""TableBody1"">")
		SBPortal.Send("<td><b>" & component.LangText("Store ID", True) & "</b></td>")
		SBPortal.Send("<td>" & component.insTextbox("eSelectStoreID", "200", "255", component.ParseXML("eSelectStoreID", Scripts), "Textbox", "", "", "", "", "") & "</td>")
		SBPortal.Send("</tr><tr class=""TableHeader"">")
		SBPortal.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Check / Money Order", True) & "</b></td>")
		SBPortal.Send("</tr><tr class=""TableBody1"">")
		SBPortal.Send("<td><b>" & component.LangText("Order Email Payments To", True) & "</b></td>")
		SBPortal.Send("<td>" & component.insTextbox("CheckEmailTo", "200", "255", component.ParseXML("CheckEmailTo", Scripts), "Textbox", "", "", "", "", "") & "</td>")
		SBPortal.Send("</tr><tr class=""TableBody1"">")
		SBPortal.Send("<td><b>" & component.LangText("Order Mail to Address", True) & "</b></td>")
		SBPortal.Send("<td>" & component.insTextbox("CheckAddress", "200", "255", component.ParseXML("CheckAddress", Scripts), "Textbox", "", "", "", "", "") & "</td>")
		SBPortal.Send("</tr><tr class=""TableBody1"">")
		SBPortal.Send("<td><b>" & component.LangText("Order Instructions", True) & "</b></td>")
		' Only CheckInstructions and MSPSiteCode are passed through HTMLDecode before display; the
		' other fields show the text exactly as ParseXML returns it.
		SBPortal.Send("<td>" & component.insTextbox("CheckInstructions", "200", "255", clsEncoding.HTMLDecode(component.ParseXML("CheckInstructions", Scripts)), "Textbox", "", "", "", "", "") & "</td>")
		SBPortal.Send("</tr><tr class=""TableHeader"">")
		SBPortal.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("MultiSafepay", True) & "</b></td>")
		SBPortal.Send("</tr><tr class=""TableBody1"">")
		SBPortal.Send("<td><b>" & component.LangText("Account ID", True) & "</b></td>")
		SBPortal.Send("<td>" & component.insTextbox("MSPAccountID", "200", "255", component.ParseXML("MSPAccountID", Scripts), "Textbox", "", "", "", "", "") & "</td>")
		SBPortal.Send("</tr><tr class=""TableBody1"">")
		SBPortal.Send("<td><b>" & component.LangText("Site ID", True) & "</b></td>")
		SBPortal.Send("<td>" & component.insTextbox("MSPSiteID", "200", "255", component.ParseXML("MSPSiteID", Scripts), "Textbox", "", "", "", "", "") & "</td>")
		SBPortal.Send("</tr><tr class=""TableBody1"">")
		SBPortal.Send("<td><b>" & component.LangText("Site Code", True) & "</b></td>")
		SBPortal.Send("<td>" & component.insTextbox("MSPSiteCode", "200", "255", clsEncoding.HTMLDecode(component.ParseXML("MSPSiteCode", Scripts)), "Textbox", "", "", "", "", "") & "</td>")
		SBPortal.Send("</tr><tr class=""TableBody1"">")
		SBPortal.Send("<td colspan=""2"" align=""center"">")
		' Cancel goes back one step in browser history without posting. Save submits the form
		' through the name frmPayment, which must match the name given to startForm.
		SBPortal.Send(component.InsButton("Cancel", "javascript:history.back(1)", "", "", "", "", "") & " ")
		SBPortal.Send(component.InsButton("Save", "javascript:document.frmPayment.submit()", "", "", "", "", "") & "</td>")
		SBPortal.Send("</tr>")
		SBPortal.Send("</table>")
		SBPortal.Send(component.endForm())
		' The form markup is returned as a string rather than written out, so the caller decides
		' where it appears.
		ADM_Portals_Payment = SBPortal.HTMLsource
	End Function
End Class
