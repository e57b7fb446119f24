' Shows and saves per-module image sizing settings: an enabled flag, a height and a width. A fixed
' table of 18 module names and IDs drives both saving and display. A hyphen in a name adds the
' trimmed text after it as a key suffix, which gives the three entries sharing ID 45 distinct
' keys. On DoAction=Save, the posted fields are serialised into tagged text and written to the
' IMGSIZES Scripts record. Otherwise that record is loaded, or defaults come from clsUpload when
' it is absent. The form is then drawn from that text, so after a save it shows the values just
' posted.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.IO.Directory
Imports System.IO.Path
Imports System.Globalization.DateTimeFormatInfo
Imports System.Web.Mail

Public Class clsImgSizes
	''' <summary>
	''' control runs SQL queries; component supplies request access, HTML builders and XML parsing.
	''' </summary>
	Dim control As clsDBOpen = New clsDBOpen
	Dim component As clsFunctions = New clsFunctions

	Public Function ADM_Image_Sizing() As String
		Dim sb As New StringBlock
		Dim strScriptText As String = ""
		Dim strParsed As String = ""
		Dim lngID As Long = 0
		Dim lngModuleID As Long = 0
		Dim rsCursor As DataSet
           Dim module_name() As String = Nothing
           Dim module_id() As String = Nothing
           Dim cat_array() As String = Nothing
           Dim cat_id As String = ""
		Dim iCount As Integer

		' Upper bound 17 gives 18 slots; the bound must grow if an entry is added.
		ReDim Preserve module_name(17)
		ReDim Preserve module_id(17)

		module_name(0) = "User Profiles"
		module_id(0) = "63"

		module_name(1) = "File Libraries"
		module_id(1) = "10"

           module_name(2) = "Real Estate"
           module_id(2) = "32"

           module_name(3) = "Shopping Mall"
           module_id(3) = "41"

           module_name(4) = "Match Maker"
           module_id(4) = "18"

		module_name(5) = "News"
           module_id(5) = "23"

		module_name(6) = "Articles"
           module_id(6) = "35"

           module_name(7) = "Auction"
           module_id(7) = "31"

           module_name(8) = "Business Directory"
           module_id(8) = "20"

		module_name(9) = "Classified Ads"
           module_id(9) = "44"

		module_name(10) = "Event Calendar"
           module_id(10) = "46"

		module_name(11) = "Photo Gallery"
           module_id(11) = "52"

		module_name(12) = "Photo Albums"
           module_id(12) = "28"

		module_name(13) = "Postcards"
           module_id(13) = "51"

           module_name(14) = "Speaker's Bureau"
           module_id(14) = "50"

           ' Entries 15 to 17 share ID 45. "Sports Manager - Player" splits on "-" and trims to
           ' the suffix "Player", giving the key MODULE45Player and field names such as
           ' Enable45Player.
           module_name(15) = "Sports Manager - Player"
           module_id(15) = "45"

           module_name(16) = "Sports Manager - Team"
           module_id(16) = "45"

           module_name(17) = "Sports Manager - Coach"
           module_id(17) = "45"

           If component.Request("DoAction") = "Save" Then
               For iCount = 0 To UBound(module_name)
                   ' cat_id is reset so a suffix from a hyphenated entry does not carry over to
                   ' the next one.
                   cat_id = ""

                   If InStr(module_name(iCount), "-", CompareMethod.Text) > 0 Then
                       cat_array = Split(module_name(iCount), "-")
                       cat_id = Trim(cat_array(1))
                   End If

                   ' Each module is wrapped in its own tag, e.g.
                   ' <MODULE45Coach><ENABLE>…</ENABLE><HEIGHT>…</HEIGHT><WIDTH>…</WIDTH></MODULE45Coach>,
                   ' which ParseXML reads back when the form is displayed.
                   strScriptText = strScriptText & "<MODULE" & module_id(iCount) & cat_id & ">"
                   strScriptText = strScriptText & "<ENABLE>" & component.Request("Enable" & module_id(iCount) & cat_id) & "</ENABLE>"
                   strScriptText = strScriptText & "<HEIGHT>" & component.Request("Height" & module_id(iCount) & cat_id) & "</HEIGHT>"
                   strScriptText = strScriptText & "<WIDTH>" & component.Request("Width" & module_id(iCount) & cat_id) & "</WIDTH>"
                   strScriptText = strScriptText & "</MODULE" & module_id(iCount) & cat_id & ">"
               Next
               ' Column names before "$$" pair in order with the "|%|"-separated values after it,
               ' so ScriptType receives IMGSIZES and ScriptText receives the built text; the table
               ' and ScriptType arguments match the SELECT in the load branch.
               component.UpdateRecord("DatePosted", "Scripts", "ScriptType", "IMGSIZES", "ModuleIDs|%|CatIDs|%|UserID|%|PortalIDs|%|ScriptType|%|ScriptText|$$||0||%||0||%|0|%||0||%|IMGSIZES|%|" & strScriptText)
           Else
               rsCursor = New DataSet

               rsCursor = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='IMGSIZES'")
               ' With no stored record, sizing defaults come from clsUpload; only the first row is
               ' used otherwise.
               If rsCursor.Tables(0).Rows.Count = 0 Then
                   Dim clsUpload As clsUpload = New clsUpload
                   strScriptText = clsUpload.Image_Load_Sizes_Default()
               Else
                   strScriptText = component.openNull(rsCursor.Tables(0).Rows(0).Item("ScriptText"))
               End If
               rsCursor.Dispose()
           End If

		sb.Send(component.startForm("/cwadmin/admimgsizes.aspx?DoAction=Save&PortalID=" & component.intPortalID, "frmImgSize", "post"))
		sb.Send(component.startTable2(0, "Table", "100%", "center"))
		sb.Send(component.drawTitleBar("Configure Image Sizing", "4"))
		sb.Send(component.drawColumn(1, 0, "Option", True, "", 0, "", "", "", "", True))
		sb.Send(component.drawColumn(2, 0, "Enabled?", True, "", 0, "", "", "", "center", True))
		sb.Send(component.drawColumn(3, 0, "Height", True, "", 0, "", "", "", "center", True))
		sb.Send(component.drawColumn(4, 0, "Width", True, "", 0, "", "", "", "center", True))

		' Display loop; lngID numbers rows from 1 and is passed to the row and column builders.
		For iCount = 0 To UBound(module_name)
			lngID = lngID + 1 : cat_id = ""

			If InStr(module_name(iCount), "-", CompareMethod.Text) > 0 Then
                   cat_array = Split(module_name(iCount), "-")
                   cat_id = Trim(cat_array(1))
               End If

               ' Val turns "45" into 45, which concatenates back as "45", so the keys built here
               ' match those used when saving.
               lngModuleID = Val(module_id(iCount))
               ' The module's block is extracted first, then ENABLE, HEIGHT and WIDTH are parsed
               ' from that block alone.
               strParsed = component.ParseXML("MODULE" & lngModuleID & cat_id, strScriptText)

               sb.Send(component.startRow(lngID))
               sb.Send(component.drawColumn(1, CInt(lngID), component.LangText(module_name(iCount)), False, "", 0, "", "", "100%", "", True))
               ' The checkbox posts "Yes" and is pre-checked only when the stored ENABLE equals
               ' "Yes".
               sb.Send(component.drawColumn(2, lngID, component.insCheckbox("Enable" & lngModuleID & cat_id, "Yes", IIf(component.ParseXML("ENABLE", strParsed) = "Yes", "checked=""checked""", "")), False, "", 0, "", "", "", "center", True))
               sb.Send(component.drawColumn(3, lngID, component.insTextbox("Height" & lngModuleID & cat_id, "60", "3", component.ParseXML("HEIGHT", strParsed)), False, "", 0, "", "", "", "center", True))
               sb.Send(component.drawColumn(4, lngID, component.insTextbox("Width" & lngModuleID & cat_id, "60", "3", component.ParseXML("WIDTH", strParsed)), False, "", 0, "", "", "", "center", True))
               sb.Send(component.endRow)
           Next

           sb.Send(component.endTable)
           ' The Save button submits frmImgSize to its action URL, which carries DoAction=Save and
           ' routes the next request into the save branch.
           sb.Send("<p align=""center"">" & component.InsButton("Save", "javascript:document.frmImgSize.submit()") & "</p>")
           sb.Send(component.endForm)
           ADM_Image_Sizing = sb.HTMLsource()
       End Function
   End Class
