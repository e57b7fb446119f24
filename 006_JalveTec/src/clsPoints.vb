''' <summary>
''' Builds the admin page where costs and rewards in points are set for each module, and saves what
''' is submitted. ADM_Pointing_System_Main checks the admin key, then either saves
''' (DoAction=SavePoints) or lays out a page with the module list from ADM_Show_Contents beside the
''' forms from ADM_Points_Main. Every page method takes module IDs and names from
''' Pointing_Module_Array and pairs them by index, so both lists must keep the same order and
''' length. All settings live as one tagged text in a single Scripts row of type POINTS, which
''' ADM_Points_Save replaces whole and ADM_Points_Main reads back.
''' </summary>
Public Class clsPoints
	Dim control As New clsDBOpen
	Dim component As New clsFunctions
	''' <summary>
	''' ADM_Points_Save passes this as the first argument of ExecuteSQL, while the read in
	''' ADM_Points_Main passes 1.
	''' </summary>
	Private Const GetModuleID As Long = 0

    Public Function ADM_Pointing_System_Main() As String
        Dim sSource As New StringBlock

        ' The key check comes before the action switch, so a save request also fails with error
        ' 300 when the key does not match.
        component.RequireLogin(component.Security("AdminPointSys"))

        If component.CompareKeys(component.Security("AdminPointSys"), True) = False Then
            Return component.Error_Show(300)
        End If

        'DO ACTION
        Select Case component.Request("DoAction", True)
            ' The form built by ADM_Points_Main posts here with DoAction=SavePoints, so a submit
            ' stores the values and then returns to the plain page.
            Case "SavePoints"
                ADM_Points_Save()
                component.Redirect("/cwadmin/admpoints.aspx?PortalID=" & component.intPortalID)
            ' Any other action value, including none, renders the two-column page.
            Case Else
                sSource.Send("<a id=""formtop""></a>")
                sSource.Send("<table width=""100%"">")
                'TOP BAR
                sSource.Send("<tr>")
                'CONTENTS
                sSource.Send("<td width=""180"" valign=""top"">")
                sSource.Send(ADM_Show_Contents())
                sSource.Send("</td>")
                'MAIN CONTENT
                sSource.Send("<td valign=""top"">")
                sSource.Send(ADM_Points_Main())
                sSource.Send("</td>")
                sSource.Send("</tr>") 'End Top Bar   
                sSource.Send("</table>") 'End Table
        End Select

        Return sSource.HTMLsource
    End Function

	Function ADM_Points_Main() As String
		Dim sSource As New StringBlock
		Dim ModuleArrapa() As String
		Dim VarArray() As String
		Dim QuestArray() As String
		Dim ModuleNames() As String
		Dim GetVariable As String = ""
		Dim PostVariable As String = "" 
		Dim onChange As String = ""
		Dim ModuleName As String = ""
		Dim x As Integer = 0

        Dim Pointing_Option_XML As String = ""

        component.RequireLogin(component.Security("AdminPointSys"))

        If component.CompareKeys(component.Security("AdminPointSys"), True) = False Then
            Return component.Error_Show(300)
        End If

        Dim dsIDs As New DataSet
        ' Only the row with every scope at zero is read, which is the same scope ADM_Points_Save
        ' inserts. If no row exists, Pointing_Option_XML stays empty and every lookup below works
        ' on empty text.
        dsIDs = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='POINTS' AND ModuleIDs LIKE '%|0|%' AND PortalIDs LIKE '%|0|%' AND UserID='0' AND CatIDs LIKE '%|0|%'")
        If dsIDs.Tables(0).Rows.Count > 0 Then
            Pointing_Option_XML = component.openNull(dsIDs.Tables(0).Rows(0)("ScriptText"))
        End If
        dsIDs.Dispose()

        ' The argument 1 converts to True and returns the module IDs, and 0 converts to False and
        ' returns the display names. So ModuleArrapa holds IDs and ModuleNames holds names, and the
        ' two are matched by index.
        ModuleArrapa = Split(Pointing_Module_Array(1), "||")
        ModuleNames = Split(Pointing_Module_Array(0), "||")


        sSource.Send(component.startForm("/cwadmin/admpoints.aspx?DoAction=SavePoints&PortalID=" & component.intPortalID, "frmPoints", "post"))
        ' Each module gets its own table with id "Module" plus its ID. Only the first table (index
        ' 0, module 989) starts visible, and showHelp in ADM_Show_Contents switches between the
        ' tables by these ids.
        For x = 0 To UBound(ModuleArrapa)
            ' ModuleName holds the module's display name, and the title bar shows it.
            ModuleName = ModuleNames(x)
            sSource.Send(component.insHidden("ModuleID", ModuleArrapa(x)))
            ' When any box in this module changes, the matching "CModule" span in the contents
            ' list turns bold, which marks modules with unsaved edits. The try/catch keeps the
            ' handler quiet if the span is absent.
            onChange = " onchange=""try{document.getElementById('CModule" & ModuleArrapa(x) & "').style.fontWeight='bold';}catch(e){}"""
            If x = 0 Then
                sSource.Send("<table class=""Table"" width=""100%"" id=""Module" & ModuleArrapa(x) & """>")
            Else
                sSource.Send("<table class=""Table"" width=""100%"" id=""Module" & ModuleArrapa(x) & """ style=""Display:none"">")
            End If
            sSource.Send(component.drawTitleBar(("Setup Points for ~~" & ModuleName & "~~"), , , , , True))
            sSource.Send("<tr class=""TableHeader"">")
            sSource.Send("<td width=""100%"" valign=""top"">" & component.LangText("Option to receive points or cost points.", True) & "</td>")
            sSource.Send("<td valign=""top"">" & component.LangText("Cost", True) & "</td>")
            sSource.Send("<td valign=""top"">" & component.LangText("Receive", True) & "</td>")
            sSource.Send("</tr>")

            ' Variables and questions are paired by index, so Pointing_Array must return at least
            ' as many questions as variables for each module, or QuestArray(i) goes out of range.
            VarArray = Split(component.Pointing_Array(ModuleArrapa(x), "Variable"), "||")
            QuestArray = Split(component.Pointing_Array(ModuleArrapa(x), "Question"), "||")

            For i As Integer = 0 To UBound(VarArray)
                ' The field names "Get"/"Post" plus the variable are the same names
                ' ADM_Points_Save reads from the request and writes as tags, so a value saved
                ' there is found here on the next load.
                GetVariable = component.ParseXML("Get" & VarArray(i), Pointing_Option_XML)
                PostVariable = component.ParseXML("Post" & VarArray(i), Pointing_Option_XML)

                sSource.Send("<tr class=""TableBody1"">")
                ' Question text for module 989 is shown as stored, without going through LangText.
                If ModuleArrapa(x) <> "989" Then
                    sSource.Send("<td width=""100%"" valign=""top"">" & component.LangText(QuestArray(i), True) & "</td>")
                Else
                    sSource.Send("<td width=""100%"" valign=""top"">" & QuestArray(i) & "</td>")
                End If

                'autopointing
                sSource.Send("<td valign=""top"">")
                ' For modules 989, 39, 40, 43 and 997 no Post box is drawn and the cell shows N/A.
                ' ADM_Points_Save still writes a Post tag for them from whatever the request holds
                ' for that name.
                If ModuleArrapa(x) <> "989" And ModuleArrapa(x) <> "39" And ModuleArrapa(x) <> "40" And ModuleArrapa(x) <> "43" And ModuleArrapa(x) <> "997" Then
                    ' Val turns the stored text into a number, so a missing or non-numeric value
                    ' shows as 0 and "12abc" shows as 12.
                    sSource.Send(component.insTextbox("Post" & VarArray(i), "60", "4", Val(PostVariable), "Textbox", onChange))
                Else
                    sSource.Send(component.LangText("N/A", True))
                End If
                sSource.Send("</td>")
                'deduct
                sSource.Send("<td valign=""top"">" & component.insTextbox("Get" & VarArray(i), "60", "4", Val(GetVariable), "Textbox", onChange) & "</td>")
                sSource.Send("</tr>")
            Next
            sSource.Send("</table>")
        Next

        ' The button submits frmPoints through script. The form's action carries
        ' DoAction=SavePoints, which routes the post to the save branch.
        sSource.Send("<p align=""center"">" & component.InsButton("Save", "javascript:document.frmPoints.submit()") & "</p>")
		sSource.Send(component.endForm())

		Return sSource.HTMLsource
	End Function

	''' <summary>
	''' Rebuilds the whole settings text from the request, wraps each module's values in a Module
	''' tag, and replaces the stored row. For module 35 with a variable V it adds
	''' "&lt;Module35&gt;", "&lt;PostV&gt;n&lt;/PostV&gt;", "&lt;GetV&gt;n&lt;/GetV&gt;" and
	''' "&lt;/Module35&gt;", each on its own line.
	''' </summary>
	Sub ADM_Points_Save()
		Dim ModuleArrapa() As String
		Dim PointArray() As String
		Dim QuestArray() As String
		Dim VarArray() As String
		Dim result As String = ""
		Dim x As Integer = 0

		VarArray = Nothing
		QuestArray = Nothing
		ModuleArrapa = Nothing
		PointArray = Nothing

		ModuleArrapa = Split(Pointing_Module_Array(1), "||")
		PointArray = Split(Pointing_Module_Array(0), "||")

		For i As Integer = 0 To UBound(ModuleArrapa) 'each module
			result = result & "<Module" & ModuleArrapa(i) & ">" & vbNewLine
			VarArray = Split(component.Pointing_Array(ModuleArrapa(i), "Variable"), "||")
			QuestArray = Split(component.Pointing_Array(ModuleArrapa(i), "Question"), "||")
			For x = 0 To UBound(VarArray) 'each item

				' Val keeps each stored value numeric: "abc" becomes 0 and "7.5" stays 7.5.
				result = result & "<Post" & VarArray(x) & ">" & Val(component.Request("Post" & VarArray(x), True)) & "</Post" & VarArray(x) & ">" & vbNewLine
				result = result & "<Get" & VarArray(x) & ">" & Val(component.Request("Get" & VarArray(x), True)) & "</Get" & VarArray(x) & ">" & vbNewLine
			Next
			result = result & "</Module" & ModuleArrapa(i) & ">" & vbNewLine
		Next

		' Every POINTS row with UserID '0' is removed, whatever its portal, module or category
		' scope, so only the row inserted next remains. If the insert then fails, no settings are
		' left.
		Call control.ExecuteSQL(GetModuleID, "DELETE FROM Scripts WHERE ScriptType='POINTS' AND UserID='0'")

		' The built text passes through FixWord before it goes into the quoted SQL value. The row
		' gets the all-zero scope that ADM_Points_Main queries.
		Call control.ExecuteSQL(GetModuleID, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,ScriptText,DatePosted,Description) VALUES('|0|','|0|','0','|0|','POINTS','" & component.FixWord(result) & "','" & component.Format_Date(Now(), 6) & "','Pointing Options')")

        'Send to list
        component.Redirect("/cwadmin/admpoints.aspx?PortalID=" & component.intPortalID)
	End Sub

	''' <summary>
	''' Builds the left-hand menu. The emitted showHelp script hides every module table by id, shows
	''' the chosen one and scrolls to the top, so it needs a table "Module"+ID on the page for each
	''' ID listed here.
	''' </summary>
	Function ADM_Show_Contents() As String
		Dim sSource As New StringBlock
		Dim ModuleArrapa() As String
		Dim ModuleNames() As String
		Dim x2 As Integer = 0

		ModuleArrapa = Nothing
		ModuleNames = Nothing

		ModuleArrapa = Split(Pointing_Module_Array(1), "||")
		ModuleNames = Split(Pointing_Module_Array(0), "||")

		sSource.Send("<script type=""text/javascript"" language=""JavaScript"">")
		sSource.Send("function showHelp(modid)")
		sSource.Send("{")
		For y As Integer = 0 To UBound(ModuleArrapa)
			sSource.Send("document.getElementById('Module" & ModuleArrapa(y) & "').style.display='none';")
		Next
		sSource.Send("document.getElementById(modid).style.display='';")
		sSource.Send("window.scrollTo(0,0);")
		sSource.Send("}")
		sSource.Send("</script>")
		sSource.Send(component.startTable)

		For x As Integer = 0 To UBound(ModuleArrapa)
			' The row counter starts at 1 and is passed to both startRow and drawColumn.
			x2 = x2 + 1
			sSource.Send(component.startRow(x2))
			sSource.Send(component.drawColumn(0, x2, "<span id=""CModule" & ModuleArrapa(x) & """>" & ModuleNames(x) & "</span>", , , , "javascript:showHelp('Module" & ModuleArrapa(x) & "')", , , , True))
			sSource.Send(component.endRow)
		Next

		sSource.Send(component.endTable)

		Return sSource.HTMLsource
	End Function

    ''' <summary>
    ''' Holds the fixed list of 30 modules, with IDs and translated names at matching indexes, and
    ''' returns one of the two lists joined with "||", e.g. "989||39||35||…||36" for True. Each call
    ''' rebuilds both arrays and translates every name.
    ''' </summary>
    Function Pointing_Module_Array(ByVal ReturnIDs As Boolean) As String
        Dim ModuleArrapa() As String = Nothing
        Dim ModuleNamepa() As String = Nothing

        ' Both arrays start as Nothing, so these lines just size them to slots 0 to 29. Adding a
        ' module means raising both bounds and filling the same new index in each array.
        ReDim Preserve ModuleArrapa(29)
        ReDim Preserve ModuleNamepa(29)

        ModuleArrapa(0) = "989"
        ModuleNamepa(0) = component.LangText("Access Class", True)
        ModuleArrapa(1) = "39"
        ModuleNamepa(1) = component.LangText("Affiliate Program", True)
        ModuleArrapa(2) = "35"
        ModuleNamepa(2) = component.LangText("Articles", True)
        ModuleArrapa(3) = "31"
        ModuleNamepa(3) = component.LangText("Auction", True)
        ModuleArrapa(4) = "61"
        ModuleNamepa(4) = component.LangText("Blogger", True)
        ModuleArrapa(5) = "20"
        ModuleNamepa(5) = component.LangText("Business Directory", True)
        ModuleArrapa(6) = "44"
        ModuleNamepa(6) = component.LangText("Classified Ads", True)
        ModuleArrapa(7) = "8"
        ModuleNamepa(7) = component.LangText("Comments & Ratings", True)
        ModuleArrapa(8) = "62"
        ModuleNamepa(8) = component.LangText("Countdown Auction", True)
        ModuleArrapa(9) = "5"
        ModuleNamepa(9) = component.LangText("Discount System", True)
        ModuleArrapa(10) = "46"
        ModuleNamepa(10) = component.LangText("Event Calendar", True)
        ModuleArrapa(11) = "10"
        ModuleNamepa(11) = component.LangText("File Libraries", True)
        ModuleArrapa(12) = "13"
        ModuleNamepa(12) = component.LangText("Form Creator", True)
        ModuleArrapa(13) = "12"
        ModuleNamepa(13) = component.LangText("Forums", True)
        ModuleArrapa(14) = "14"
        ModuleNamepa(14) = component.LangText("Guestbook", True)
        ModuleArrapa(15) = "40"
        ModuleNamepa(15) = component.LangText("Hot or Not", True)
        ModuleArrapa(16) = "48"
        ModuleNamepa(16) = component.LangText("Job Listings", True)
        ModuleArrapa(17) = "19"
        ModuleNamepa(17) = component.LangText("Links", True)
        ModuleArrapa(18) = "18"
        ModuleNamepa(18) = component.LangText("Match Maker", True)
        ModuleArrapa(19) = "17"
        ModuleNamepa(19) = component.LangText("Messenger", True)
        ModuleArrapa(20) = "28"
        ModuleNamepa(20) = component.LangText("Photo Albums", True)
        ModuleArrapa(21) = "52"
        ModuleNamepa(21) = component.LangText("Photo Gallery", True)
        ModuleArrapa(22) = "25"
        ModuleNamepa(22) = component.LangText("Polls", True)
        ModuleArrapa(23) = "51"
        ModuleNamepa(23) = component.LangText("Postcards", True)
        ModuleArrapa(24) = "32"
        ModuleNamepa(24) = component.LangText("Real Estate", True)
        ModuleArrapa(25) = "43"
        ModuleNamepa(25) = component.LangText("Refer a Friend", True)
        ModuleArrapa(26) = "997"
        ModuleNamepa(26) = component.LangText("Signup Setup", True)
        ModuleArrapa(27) = "7"
        ModuleNamepa(27) = component.LangText("User Pages", True)
        ModuleArrapa(28) = "63"
        ModuleNamepa(28) = component.LangText("User Profiles", True)
        ModuleArrapa(29) = "36"
        ModuleNamepa(29) = component.LangText("User Reviews", True)

        If ReturnIDs = True Then
            Pointing_Module_Array = Join(ModuleArrapa, "||")
        Else
            Pointing_Module_Array = Join(ModuleNamepa, "||")
        End If
    End Function

End Class
