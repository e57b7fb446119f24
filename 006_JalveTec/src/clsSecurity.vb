Imports System.IO
Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Builds and saves the site-wide table of access keys for each module, as shown on the
''' administrator security page. Security_Array holds three parallel lists per module ID: question
''' text, key name and a True/False flag. Security_Main turns these lists into one hidden table per
''' activated module, plus a Verify script that copies each selection into a hidden field before
''' submitting. ADM_Show_Contents draws a module menu whose links reveal one table at a time. On
''' submit, ADM_Security_Main calls Security_Save, which rebuilds an XML-like string of all key
''' values and replaces the SECURITY rows for UserID 0 in Scripts with one new row, which
''' Security_Main reads back on the next visit.
''' </summary>
Public Class clsSecurity

    ' **************************************************
    ' DO NOT MODIFY CODE IN THIS SECTION
    ' **************************************************
    Private control As New clsDBOpen

    ''' <summary>
    ''' The control field runs the SQL in this class, with 1 passed where a DataSet is read and 0
    ''' for the DELETE and INSERT. The component field supplies request values, redirects, security
    ''' checks and HTML helpers. Both objects are created with each clsSecurity instance.
    ''' </summary>
    Private component As New clsFunctions
    ' **************************************************

    ' **************************************************
    ' IMPORTANT
    ' **************************************************
    Private Const GetModuleID As Long = 0 ' MODULE ID
    ' **************************************************

#Region "Administrator Control Panel"

    ''' <summary>
    ''' Entry point for the security page. A request with DoAction=SaveSecurity saves and redirects,
    ''' and any other request renders the editor. The page body is returned as an HTML string built
    ''' up in a StringBlock.
    ''' </summary>
    Public Function ADM_Security_Main() As String
        Dim Send As New StringBlock
        Dim objTemplate As clsTemplate
        ' Only the exact value SaveSecurity triggers a save; any other DoAction, including Main
        ' from the redirect below, renders the form.
        Dim DoAction As String = component.Request("DoAction", True)

        If DoAction = "SaveSecurity" Then
            ' Security_Save runs before the redirect below. When the form carried a ReturnPage
            ' field, Security_Save issues its own redirect to that page first.
            Call Security_Save()
            ' Sends the browser back to the Main view for the same module and portal. The ModuleID
            ' is URL-encoded because it is taken straight from the request.
            component.Redirect("/cwadmin/admsecurity.aspx?DoAction=Main&ModuleID=" & clsEncoding.UrlEncode(component.Request("ModuleID", True)) & "&PortalID=" & component.intPortalID)
        Else
            Send.send("<a id=""formtop""></a>")
            ' With a ModuleID other than 994, the admin top menu for that module is drawn, and
            ' Security_Main's tables stay hidden except the one whose id matches. An empty
            ' ModuleID, or 994, gets the two-column layout instead, with the module menu on the
            ' left.
            If component.Request("ModuleID", True) <> "" And component.Request("ModuleID", True) <> "994" Then
                objTemplate = New clsTemplate
                ' Val turns the request string into a number for the menu; a non-numeric ModuleID
                ' such as "abc" becomes 0, and "12abc" becomes 12.
                Send.send(objTemplate.Menu_Admin_Top_Menu(Val(component.Request("ModuleID", True)), ""))
                Send.send(Security_Main("admsecurity.aspx"))
            Else
                Send.send("<table width=""100%"" cellpadding=""0"" cellspacing=""0"">")
                Send.send("<tr>")
                Send.send("<td width=""180"" valign=""top"">")
                ' The menu must be emitted in the same page as Security_Main's output, because its
                ' showHelp script and the strOnChange handlers address the Module and CModule
                ' element ids that the two methods produce.
                Send.send(ADM_Show_Contents())
                Send.send("</td>")
                Send.send("<td valign=""top"">")
                Send.send(Security_Main("admsecurity.aspx"))
                Send.send("</td>")
                Send.send("</tr>")
                Send.send("</table>")
            End If
        End If

        ' Assigning to the function name sets the return value to the HTML gathered in the
        ' StringBlock.
        ADM_Security_Main = Send.HTMLsource
    End Function

    ''' <summary>
    ''' Renders the security editor: a Verify script and one form named frmSecurity, holding a table
    ''' of key selectors for each activated module. strPageName is used as the form action and in
    ''' the return page. The caller must therefore pass the page that routes DoAction=SaveSecurity
    ''' to Security_Save, as ADM_Security_Main does with admsecurity.aspx.
    ''' </summary>
    Public Function Security_Main(ByRef strPageName As String) As String
        Dim Send As New StringBlock
        Dim rstRecords As DataSet
        Dim ArrayList() As String, ArrayList2() As String, ArrayList3() As String
        Dim ModuleName As String = "", strOnChange As String = ""
        ' SecurityGroup holds the stored key text; ParseXML reads each key's current value from it
        ' when the selectors are drawn.
        Dim SecurityGroup As String = ""

        ArrayList = Nothing
        ArrayList2 = Nothing
        ArrayList3 = Nothing


        ' **************************************************
        ' REQUIRE LOGIN
        ' **************************************************
        component.RequireLogin(component.Security("AdminSecurity"))
        ' **************************************************

        ' **************************************************
        ' SECURITY CHECK
        ' **************************************************
        If component.CompareKeys(component.Security("AdminSecurity"), True) = False Then
            ' Users without the AdminSecurity keys get the error block for code 300 instead of the
            ' form, and the function exits before any query runs.
            Security_Main = component.Error_Show(300)
            Exit Function
        End If
        ' **************************************************


        rstRecords = New DataSet()
        ' Reads the stored key set. The '|0|' patterns and UserID '0' match the values that
        ' Security_Main's partner Security_Save inserts, so this finds the row that method writes.
        rstRecords = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='SECURITY' AND ModuleIDs LIKE '%|0|%' AND PortalIDs LIKE '%|0|%' AND UserID='0' AND CatIDs LIKE '%|0|%'")
        If rstRecords.Tables(0).Rows.Count = 0 Then
            ' With no saved row yet, the selectors are filled from the default XML supplied by
            ' component.
            SecurityGroup = component.Security_Default_XML()
        Else
            ' If several rows match, only the first one is read.
            SecurityGroup = component.openNull(rstRecords.Tables(0).Rows(0)("ScriptText"))
        End If
        rstRecords.Dispose()

        Send.send("<script type=""text/javascript"" language=""JavaScript"">")
        ' Verify is emitted before the form and runs when Save is clicked. For each key, it copies
        ' the selection gathered from the SelItems element named after the key into the hidden
        ' field of the same name. It then submits frmSecurity.
        Send.send("function Verify(){")
        ' This query and the one that builds the form below use the same filter and order, so
        ' Verify writes exactly the hidden fields the form creates. If one list of excluded IDs
        ' changes without the other, Verify addresses a missing field, and the resulting script
        ' error stops the submit.
        rstRecords = control.ExecuteSQL(1, "SELECT ModuleID,LinkText FROM ModulesNPages WHERE Activated=1 AND ModuleID <> '0' AND ModuleID <> '26' AND ModuleID <> '992' AND ModuleID <> '993' AND ModuleID <> '55' AND ModuleID <> '15' AND ModuleID <> '991' AND ModuleID <> '8' AND ModuleID <> '4' AND ModuleID <> '56' AND ModuleID <> '57' AND ModuleID <> '1' AND ModuleID <> '997' AND ModuleID <> '3' ORDER BY LinkText")
        If rstRecords.Tables(0).Rows.Count > 0 Then
            For Each pRow As DataRow In rstRecords.Tables(0).Rows
                ' An empty result from Security_Array splits into a single empty string, which the
                ' check on the next line skips.
                ArrayList2 = Split(Security_Array(Val(component.openNull(pRow("ModuleID"))), "Variable"), "||")
                For intCount As Integer = 0 To UBound(ArrayList2)
                    If ArrayList2(intCount) <> "" Then
                        ' For module 9, the first line emitted is
                        ' document.frmSecurity.FAQAccess.value =
                        ' GatherIDs(document.frmSecurity.SelItemsFAQAccess);
                        Send.send("document.frmSecurity." & ArrayList2(intCount) & ".value = GatherIDs(document.frmSecurity.SelItems" & ArrayList2(intCount) & ");")
                    End If
                Next
            Next
        End If
        rstRecords.Dispose()
        ' The submit call follows all the assignments, so the hidden fields are filled before the
        ' form is posted.
        Send.send("document.frmSecurity.submit();")
        Send.send("}")
        Send.send("</script>")


        ' Each returned module gets its own table inside one form, so a single save posts the keys
        ' of all activated modules at once.
        rstRecords = control.ExecuteSQL(1, "SELECT ModuleID,LinkText FROM ModulesNPages WHERE Activated=1 AND ModuleID <> '0' AND ModuleID <> '26' AND ModuleID <> '992' AND ModuleID <> '993' AND ModuleID <> '55' AND ModuleID <> '15' AND ModuleID <> '991' AND ModuleID <> '8' AND ModuleID <> '4' AND ModuleID <> '56' AND ModuleID <> '57' AND ModuleID <> '1' AND ModuleID <> '997' AND ModuleID <> '3' ORDER BY LinkText")
        If rstRecords.Tables(0).Rows.Count > 0 Then
            ' The form posts back to strPageName with DoAction=SaveSecurity, which
            ' ADM_Security_Main routes to Security_Save.
            Send.send(component.startForm(strPageName & "?DoAction=SaveSecurity", "frmSecurity"))
            If component.Request("ModuleID", True) <> "" Then
                ' ReturnPage is added only when a ModuleID was requested. Security_Save redirects
                ' to it after saving, using DoAction=Security rather than Main.
                Send.send(component.insHidden("ReturnPage", strPageName & "?DoAction=Security&ModuleID=" & component.Request("ModuleID", True) & "&PortalID=" & component.intPortalID, ""))
            End If
            For Each pRow As DataRow In rstRecords.Tables(0).Rows
                ModuleName = component.openNull(pRow("LinkText"))
                ' One ModuleID hidden field is emitted per module, so the POST carries the name
                ' ModuleID repeated once per table.
                Send.send(component.insHidden("ModuleID", component.openNull(pRow("ModuleID")), ""))
                ' Handler passed to each key selector: changing a value bolds the module's CModule
                ' entry in the menu from ADM_Show_Contents. The try/catch stops a missing span
                ' from raising a script error. The span is missing in the single-module layout,
                ' and for module 33, which the menu query leaves out while this query keeps it.
                strOnChange = "try{document.getElementById('CModule" & component.openNull(pRow("ModuleID")) & "').style.fontWeight='bold';}catch(e){}"
                ' Only the table of the requested module starts visible. Val of an empty ModuleID
                ' is 0, and ID 0 is excluded by the query, so with no ModuleID every table starts
                ' hidden until a menu link calls showHelp. For example, ModuleID=12 shows table
                ' Module12 and hides the rest.
                If Val(component.Request("ModuleID", True)) = Val(component.openNull(pRow("ModuleID"))) Then
                    Send.send("<table class=""Table"" width=""100%"" id=""Module" & component.openNull(pRow("ModuleID")) & """>")
                Else
                    Send.send("<table class=""Table"" width=""100%"" id=""Module" & component.openNull(pRow("ModuleID")) & """ style=""Display:none"">")
                End If
                Send.send(component.drawTitleBar("Security ~~" & ModuleName & "~~", "2"))
                ' The three lists come from Security_Array for the same module and are read at the
                ' same index: flags, key names and question texts.
                ArrayList = Split(Security_Array(Val(component.openNull(pRow("ModuleID"))), "Everyone"), "||", -1, CompareMethod.Binary)
                ArrayList2 = Split(Security_Array(Val(component.openNull(pRow("ModuleID"))), "Variable"), "||", -1, CompareMethod.Binary)
                ArrayList3 = Split(Security_Array(Val(component.openNull(pRow("ModuleID"))), "Question"), "||", -1, CompareMethod.Binary)
                ' The loop runs over the question list and reads the other two lists at the same
                ' index. Security_Array must therefore return lists of equal length, or this loop
                ' raises an index error.
                For intCount As Integer = 0 To UBound(ArrayList3)
                    ' Empty hidden field named after the key. Verify fills it from the selector
                    ' before submit, and Security_Save reads this same name from the request.
                    Send.send(component.insHidden(ArrayList2(intCount), "", ""))
                    Send.send("<tr class=""TableHeader"">")
                    ' The question text goes through LangText before display; this label row is
                    ' followed by a body row that holds the selector.
                    Send.send("<td valign=""top""><b>" & component.LangText(ArrayList3(intCount)) & "</b></td>")
                    Send.send("</tr><tr class=""TableBody1"">")
                    Send.send("<td valign=""top"">")
                    ' The fourth argument to GetAccessKeyList is the inverse of the key's flag
                    ' from Security_Array: False when the flag is "True", and True otherwise. The
                    ' current value comes from ParseXML, which looks up the key's element in
                    ' SecurityGroup.
                    If ArrayList(intCount) = "True" Then
                        Send.send(component.GetAccessKeyList(ArrayList2(intCount), component.ParseXML(ArrayList2(intCount), SecurityGroup), "frmSecurity", False, strOnChange))
                    Else
                        Send.send(component.GetAccessKeyList(ArrayList2(intCount), component.ParseXML(ArrayList2(intCount), SecurityGroup), "frmSecurity", True, strOnChange))
                    End If
                Next
                Send.send("</table>")
            Next
            ' The Save button calls Verify instead of submitting directly. A plain submit would
            ' post the hidden key fields empty, and Security_Save would store those empty values
            ' for each activated module.
            Send.send("<p align=""center"">" & component.InsButton("Save", "javascript:Verify()") & "</p>")
            Send.send(component.endForm())
        End If
        ' Disposes the second result set; the first one was disposed after the Verify loop.
        rstRecords.Dispose()

        Security_Main = Send.HTMLsource
    End Function

    ''' <summary>
    ''' Draws the left-hand module menu and the showHelp script that switches which of
    ''' Security_Main's module tables is visible. It must sit in the same page as Security_Main's
    ''' output, because the script looks those tables up by id.
    ''' </summary>
    Public Function ADM_Show_Contents() As String
        Dim Send As New StringBlock
        Dim rstRecords As DataSet, intCount As Integer = 0
        Dim LangText As String = ""

        Send.send("<script type=""text/javascript"" language=""JavaScript"">")
        Send.send("function showHelp(modid)")
        Send.send("{")
        rstRecords = New DataSet()
        ' This filter matches the one Security_Main uses for its tables, so each getElementById
        ' call finds a table. An ID listed here but not drawn there would make showHelp throw
        ' before it reaches the display line.
        rstRecords = control.ExecuteSQL(1, "SELECT ModuleID FROM ModulesNPages WHERE Activated=1 AND ModuleID <> '0' AND ModuleID <> '26' AND ModuleID <> '992' AND ModuleID <> '993' AND ModuleID <> '55' AND ModuleID <> '15' AND ModuleID <> '991' AND ModuleID <> '8' AND ModuleID <> '4' AND ModuleID <> '56' AND ModuleID <> '57' AND ModuleID <> '1' AND ModuleID <> '997' AND ModuleID <> '3' ORDER BY LinkText")
        For Each pRow As DataRow In rstRecords.Tables(0).Rows
            ' Hiding every table first leaves exactly one module table visible after a click.
            Send.send("document.getElementById('Module" & component.openNull(pRow("ModuleID")) & "').style.display='none';")
        Next
        rstRecords.Dispose()
        ' modid is the full element id, for example 'Module12', as written by the menu links
        ' below.
        Send.send("document.getElementById(modid).style.display='';")
        Send.send("window.scrollTo(0,0);")
        Send.send("}")
        Send.send("</script>")
        Send.send(component.startTable())
        ' Unlike the script query above, this one also excludes module 33 and selects Enable.
        ' Module 33's table is therefore hidden by showHelp but has no menu entry that shows it.
        rstRecords = control.ExecuteSQL(1, "SELECT ModuleID,LinkText,Enable FROM ModulesNPages WHERE Activated=1 AND ModuleID <> '0' AND ModuleID <> '26' AND ModuleID <> '992' AND ModuleID <> '993' AND ModuleID <> '55' AND ModuleID <> '15' AND ModuleID <> '991' AND ModuleID <> '8' AND ModuleID <> '4' AND ModuleID <> '56' AND ModuleID <> '57' AND ModuleID <> '1' AND ModuleID <> '997' AND ModuleID <> '3' AND ModuleID <> '33' ORDER BY LinkText")
        For Each pRow As DataRow In rstRecords.Tables(0).Rows
            ' 1-based row counter, passed to startRow and drawColumn.
            intCount = intCount + 1
            Send.send(component.startRow(intCount))
            ' Each entry wraps the module name in a span with id CModule<ID>, the target of
            ' Security_Main's strOnChange bolding, and adds a Disabled label when Enable is false.
            ' The link calls showHelp with the matching Module<ID> table id.
            Send.send(component.drawColumn(0, intCount, "<span id=""CModule" & component.openNull(pRow("ModuleID")) & """>" & component.openNull(pRow("LinkText")) & "</span>" & IIf(component.openBoolean(pRow("Enable")), "", " - <b>" & component.LangText("Disabled") & "</b>"), False, "", 0, "javascript:showHelp('Module" & component.openNull(pRow("ModuleID")) & "')"))
            Send.send(component.endRow())
        Next
        rstRecords.Dispose()
        Send.send(component.endTable())

        ADM_Show_Contents = Send.HTMLsource
    End Function

#End Region


    ''' <summary>
    ''' Fixed catalogue of access keys per module ID. Each Case fills three lists at the same
    ''' indexes: the question text shown to the administrator; the key name, used as form field,
    ''' JavaScript property and XML element name; and a "True"/"False" flag. ReturnValue picks which
    ''' list is joined with "||", and any value other than Question or Variable, such as Everyone,
    ''' returns the flags. For example, Security_Array(9, "Variable") returns "FAQAccess||FAQAdmin".
    ''' </summary>
    Public Function Security_Array(ByVal intModuleID As Long, ByVal ReturnValue As String) As String
        Dim ArrayList4() As String, ArrayList5() As String, ArrayList6() As String, Value As String

        ArrayList4 = Nothing
        ArrayList5 = Nothing
        ArrayList6 = Nothing

        ' A module ID with no Case leaves all three arrays Nothing. Adding a module means adding a
        ' Case here with lists of equal length, since Security_Main reads them index by index.
        Select Case intModuleID
            Case 1 ' Content Rotators
                ' ReDim Preserve on a Nothing array simply allocates it. The bound given is the
                ' last index, so (0) makes one element and (3) makes four.
                ReDim Preserve ArrayList4(0)
                ReDim Preserve ArrayList5(0)
                ReDim Preserve ArrayList6(0)
                ArrayList4(0) = "Keys to manage the content rotator"
                ' Key names serve as HTML field names, as JavaScript property names in Verify and
                ' as XML element names in Security_Save, so each must be valid in all three
                ' places; the ones here are plain letters.
                ArrayList5(0) = "CRManage"
                ArrayList6(0) = "False"
            Case 2 ' Advertising
                ReDim Preserve ArrayList4(3)
                ReDim Preserve ArrayList5(3)
                ReDim Preserve ArrayList6(3)
                ArrayList4(0) = "Keys to access the advertising page"
                ArrayList4(1) = "Keys a user must have to view their ad statistics"
                ArrayList4(2) = "Keys to be able to see all the statistics"
                ArrayList4(3) = "Keys to manage the advertisements"
                ArrayList5(0) = "AdsAccess"
                ArrayList5(1) = "AdsStats"
                ArrayList5(2) = "AdsAllStats"
                ArrayList5(3) = "AdsAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
                ArrayList6(3) = "False"
            Case 5 ' Discounts
                ReDim Preserve ArrayList4(2)
                ReDim Preserve ArrayList5(2)
                ReDim Preserve ArrayList6(2)
                ArrayList4(0) = "Keys to be able to access the discount module"
                ArrayList4(1) = "Keys to be able to post a discount"
                ArrayList4(2) = "Keys to be able to manage the discount system"
                ArrayList5(0) = "DiscountsAccess"
                ArrayList5(1) = "DiscountsPost"
                ArrayList5(2) = "DiscountsAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
            Case 7 ' User Pages
                ReDim Preserve ArrayList4(4)
                ReDim Preserve ArrayList5(4)
                ReDim Preserve ArrayList6(4)
                ArrayList4(0) = "Keys to access the user pages."
                ArrayList4(1) = "Keys to create a new web site."
                ArrayList4(2) = "Keys a user must have to password protect their site."
                ArrayList4(3) = "Keys a user must have to be able to use PayPal in their web pages."
                ArrayList4(4) = "Keys to manage the user pages."
                ArrayList5(0) = "UPagesAccess"
                ArrayList5(1) = "UPagesCreate"
                ArrayList5(2) = "UPagesPassword"
                ArrayList5(3) = "UPagesPayPal"
                ArrayList5(4) = "UPagesManage"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
                ArrayList6(3) = "False"
                ArrayList6(4) = "False"
            Case 9 ' Frequently Asked Questions
                ReDim Preserve ArrayList4(1)
                ReDim Preserve ArrayList5(1)
                ReDim Preserve ArrayList6(1)
                ArrayList4(0) = "Keys to access the frequency asked questions."
                ArrayList4(1) = "Keys to manage the frequency asked questions."
                ArrayList5(0) = "FAQAccess"
                ArrayList5(1) = "FAQAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
            Case 10 ' Libraries
                ReDim Preserve ArrayList4(2)
                ReDim Preserve ArrayList5(2)
                ReDim Preserve ArrayList6(2)
                ArrayList4(0) = "Keys to access the file libraries"
                ArrayList4(1) = "Keys to upload files"
                ArrayList4(2) = "Keys to manage the file libraries"
                ArrayList5(0) = "LibraryAccess"
                ArrayList5(1) = "LibraryUpload"
                ArrayList5(2) = "LibraryAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
            Case 12 ' Forums
                ReDim Preserve ArrayList4(2)
                ReDim Preserve ArrayList5(2)
                ReDim Preserve ArrayList6(2)
                ArrayList4(0) = "Keys to access the forums"
                ArrayList4(1) = "Keys to post a new topic"
                ArrayList4(2) = "Keys to manage the forums"
                ArrayList5(0) = "ForumsAccess"
                ArrayList5(1) = "ForumsPost"
                ArrayList5(2) = "ForumsAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
            Case 13 ' Forms
                ReDim Preserve ArrayList4(1)
                ReDim Preserve ArrayList5(1)
                ReDim Preserve ArrayList6(1)
                ArrayList4(0) = "Keys to access the forms."
                ArrayList4(1) = "Keys to manage the forms."
                ArrayList5(0) = "FormsAccess"
                ArrayList5(1) = "FormsAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
            Case 14 ' Guestbooks
                ReDim Preserve ArrayList4(2)
                ReDim Preserve ArrayList5(2)
                ReDim Preserve ArrayList6(2)
                ArrayList4(0) = "Keys to access the guestbook."
                ArrayList4(1) = "Keys to sign the guestbook."
                ArrayList4(2) = "Keys to manage the guestbook."
                ArrayList5(0) = "GuestbookAccess"
                ArrayList5(1) = "GuestbookSign"
                ArrayList5(2) = "GuestbookAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "True"
                ArrayList6(2) = "False"
            Case 17 ' Messenger
                ReDim Preserve ArrayList4(5)
                ReDim Preserve ArrayList5(5)
                ReDim Preserve ArrayList6(5)
                ArrayList4(0) = "Keys to access the messenger"
                ArrayList4(1) = "Keys to read a message"
                ArrayList4(2) = "Keys to find a user"
                ArrayList4(3) = "Keys to compose a new message"
                ArrayList4(4) = "Keys to reply to a message"
                ArrayList4(5) = "Keys to send messages to everyone."
                ArrayList5(0) = "MessengerAccess"
                ArrayList5(1) = "MessengerRead"
                ArrayList5(2) = "MessengerFind"
                ArrayList5(3) = "MessengerCompose"
                ArrayList5(4) = "MessengerReply"
                ArrayList5(5) = "MessengerMass"
                ArrayList6(0) = "False"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
                ArrayList6(3) = "False"
                ArrayList6(4) = "False"
                ArrayList6(5) = "False"
            Case 18 ' Match Maker
                ReDim Preserve ArrayList4(3)
                ReDim Preserve ArrayList5(3)
                ReDim Preserve ArrayList6(3)
                ArrayList4(0) = "Keys to access the match maker"
                ArrayList4(1) = "Keys to view other profiles"
                ArrayList4(2) = "Keys to add an entry or edit their profile"
                ArrayList4(3) = "Keys to manage the match maker"
                ArrayList5(0) = "MatchAccess"
                ArrayList5(1) = "MatchView"
                ArrayList5(2) = "MatchModify"
                ArrayList5(3) = "MatchAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "True"
                ArrayList6(2) = "False"
                ArrayList6(3) = "False"
            Case 19 ' Links
                ReDim Preserve ArrayList4(2)
                ReDim Preserve ArrayList5(2)
                ReDim Preserve ArrayList6(2)
                ArrayList4(0) = "Keys to access the links."
                ArrayList4(1) = "Keys to post a new link."
                ArrayList4(2) = "Keys to manage the links."
                ArrayList5(0) = "LinksAccess"
                ArrayList5(1) = "LinksPost"
                ArrayList5(2) = "LinksAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
            Case 20 ' BusinessLink
                ReDim Preserve ArrayList4(5)
                ReDim Preserve ArrayList5(5)
                ReDim Preserve ArrayList6(5)
                ArrayList4(0) = "Keys to access the business directory."
                ArrayList4(1) = "Keys to be able to post a business."
                ArrayList4(2) = "Keys to fill in the Site URL field."
                ArrayList4(3) = "Keys to view My Listings."
                ArrayList4(4) = "Keys for user businesses to show up in random businesses."
                ArrayList4(5) = "Keys to manage the business directory."
                ArrayList5(0) = "BusinessAccess"
                ArrayList5(1) = "BusinessPost"
                ArrayList5(2) = "BusinessSiteURL"
                ArrayList5(3) = "BusinessMyListings"
                ArrayList5(4) = "BusinessRandom"
                ArrayList5(5) = "BusinessAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
                ArrayList6(3) = "False"
                ArrayList6(4) = "False"
                ArrayList6(5) = "False"
            Case 23 ' News
                ReDim Preserve ArrayList4(1)
                ReDim Preserve ArrayList5(1)
                ReDim Preserve ArrayList6(1)
                ArrayList4(0) = "Keys to read the news"
                ArrayList4(1) = "Keys to manage the news"
                ArrayList5(0) = "NewsAccess"
                ArrayList5(1) = "NewsAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
            Case 24 ' Newsletters
                ReDim Preserve ArrayList4(1)
                ReDim Preserve ArrayList5(1)
                ReDim Preserve ArrayList6(1)
                ArrayList4(0) = "Keys to join a newsletter"
                ArrayList4(1) = "Keys to send out a newsletter"
                ArrayList5(0) = "NewsletJoin"
                ArrayList5(1) = "NewsletAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
            Case 25 ' Polls
                ReDim Preserve ArrayList4(2)
                ReDim Preserve ArrayList5(2)
                ReDim Preserve ArrayList6(2)
                ArrayList4(0) = "Keys to access the polls"
                ArrayList4(1) = "Keys to vote for a poll"
                ArrayList4(2) = "Keys to manage the polls"
                ArrayList5(0) = "PollsAccess"
                ArrayList5(1) = "PollsVote"
                ArrayList5(2) = "PollsAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "True"
                ArrayList6(2) = "False"
            Case 27 ' Live Support
                ReDim Preserve ArrayList4(0)
                ReDim Preserve ArrayList5(0)
                ReDim Preserve ArrayList6(0)
                ArrayList4(0) = "Keys to manage the live support."
                ArrayList5(0) = "LSupportAdmin"
                ArrayList6(0) = "False"
            Case 28 ' Photo Albums
                ReDim Preserve ArrayList4(4)
                ReDim Preserve ArrayList5(4)
                ReDim Preserve ArrayList6(4)
                ArrayList4(0) = "Keys to access the photo albums."
                ArrayList4(1) = "Keys to view shared photos."
                ArrayList4(2) = "Keys to create photo albums."
                ArrayList4(3) = "Keys to password protect a photo album."
                ArrayList4(4) = "Keys to manage the photo albums."
                ArrayList5(0) = "PhotosAccess"
                ArrayList5(1) = "PhotosShared"
                ArrayList5(2) = "PhotosCreate"
                ArrayList5(3) = "PhotosPassword"
                ArrayList5(4) = "PhotosAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "True"
                ArrayList6(2) = "False"
                ArrayList6(3) = "False"
                ArrayList6(4) = "False"
            Case 31 ' Auction
                ReDim Preserve ArrayList4(2)
                ReDim Preserve ArrayList5(2)
                ReDim Preserve ArrayList6(2)
                ArrayList4(0) = "Keys to access the auction."
                ArrayList4(1) = "Keys to post a new ad."
                ArrayList4(2) = "Keys to manage the auctions."
                ArrayList5(0) = "AuctionAccess"
                ArrayList5(1) = "AuctionPost"
                ArrayList5(2) = "AuctionAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
            Case 32 ' Real Estate
                ReDim Preserve ArrayList4(2)
                ReDim Preserve ArrayList5(2)
                ReDim Preserve ArrayList6(2)
                ArrayList4(0) = "Keys to access the real estate."
                ArrayList4(1) = "Keys to post property."
                ArrayList4(2) = "Keys to manage the real estate module."
                ArrayList5(0) = "RStateAccess"
                ArrayList5(1) = "RStatePost"
                ArrayList5(2) = "RStateAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
            Case 34 ' Who's Online?
                ReDim Preserve ArrayList4(0)
                ReDim Preserve ArrayList5(0)
                ReDim Preserve ArrayList6(0)
                ArrayList4(0) = "Keys to see who is online"
                ArrayList5(0) = "WhosOnline"
                ArrayList6(0) = "True"
            Case 35 ' Articles
                ReDim Preserve ArrayList4(2)
                ReDim Preserve ArrayList5(2)
                ReDim Preserve ArrayList6(2)
                ArrayList4(0) = "Keys to access the articles."
                ArrayList4(1) = "Keys to post a new article."
                ArrayList4(2) = "Keys to manage your articles."
                ArrayList5(0) = "ArticlesAccess"
                ArrayList5(1) = "ArticlesPost"
                ArrayList5(2) = "ArticlesAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
            Case 36 ' Reviews
                ReDim Preserve ArrayList4(2)
                ReDim Preserve ArrayList5(2)
                ReDim Preserve ArrayList6(2)
                ArrayList4(0) = "Keys to access the user reviews."
                ArrayList4(1) = "Keys to write a review."
                ArrayList4(2) = "Keys to manage the user reviews."
                ArrayList5(0) = "ReviewsAccess"
                ArrayList5(1) = "ReviewsWrite"
                ArrayList5(2) = "ReviewsAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
            Case 37 ' E-Learning
                ReDim Preserve ArrayList4(1)
                ReDim Preserve ArrayList5(1)
                ReDim Preserve ArrayList6(1)
                ArrayList4(0) = "Keys to access the E-Learning?"
                ArrayList4(1) = "Keys to manage the E-Learning?"
                ArrayList5(0) = "ELearningAccess"
                ArrayList5(1) = "ELearningAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
            Case 39 ' Affiliate Center
                ReDim Preserve ArrayList4(1)
                ReDim Preserve ArrayList5(1)
                ReDim Preserve ArrayList6(1)
                ArrayList4(0) = "Keys to join the affiliate program"
                ArrayList4(1) = "Keys to manage the affiliate program"
                ArrayList5(0) = "AffiliateJoin"
                ArrayList5(1) = "AffiliateAdmin"
                ArrayList6(0) = "False"
                ArrayList6(1) = "False"
            Case 40 ' Hot or Not
                ReDim Preserve ArrayList4(2)
                ReDim Preserve ArrayList5(2)
                ReDim Preserve ArrayList6(2)
                ArrayList4(0) = "Keys to access the hot or not"
                ArrayList4(1) = "Keys to upload images to the hot or not"
                ArrayList4(2) = "Keys to manage the hot or not"
                ArrayList5(0) = "HotNotAccess"
                ArrayList5(1) = "HotNotUpload"
                ArrayList5(2) = "HotNotAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
            Case 41 ' Shopping Mall
                ReDim Preserve ArrayList4(1)
                ReDim Preserve ArrayList5(1)
                ReDim Preserve ArrayList6(1)
                ArrayList4(0) = "Keys to access the shopping mall."
                ArrayList4(1) = "Keys to manage the shopping mall"
                ArrayList5(0) = "ShopMallAccess"
                ArrayList5(1) = "ShopMallAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
            Case 42 ' Teleconference
                ReDim Preserve ArrayList4(1)
                ReDim Preserve ArrayList5(1)
                ReDim Preserve ArrayList6(1)
                ArrayList4(0) = "Keys to access the teleconference."
                ArrayList4(1) = "Keys to manage the teleconference"
                ArrayList5(0) = "TeleAccess"
                ArrayList5(1) = "TeleAdmin"
                ArrayList6(0) = "False"
                ArrayList6(1) = "False"
            Case 43 ' Refer a Friend
                ReDim Preserve ArrayList4(1)
                ReDim Preserve ArrayList5(1)
                ReDim Preserve ArrayList6(1)
                ArrayList4(0) = "Keys to access the refer a friend module."
                ArrayList4(1) = "Keys to manage the refer a friend module."
                ArrayList5(0) = "ReferAccess"
                ArrayList5(1) = "ReferAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
            Case 44 ' Classifieds
                ReDim Preserve ArrayList4(3)
                ReDim Preserve ArrayList5(3)
                ReDim Preserve ArrayList6(3)
                ArrayList4(0) = "Keys to access the classified ads."
                ArrayList4(1) = "Keys to post a new ad."
                ArrayList4(2) = "Keys to view contact information."
                ArrayList4(3) = "Keys to manage the classified ads."
                ArrayList5(0) = "ClassifiedAccess"
                ArrayList5(1) = "ClassifiedPost"
                ArrayList5(2) = "ClassifiedContact"
                ArrayList5(3) = "ClassifiedAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "True"
                ArrayList6(3) = "False"
            Case 45 ' Sports Manager
                ReDim Preserve ArrayList4(1)
                ReDim Preserve ArrayList5(1)
                ReDim Preserve ArrayList6(1)
                ArrayList4(0) = "Keys to access the sports manager?"
                ArrayList4(1) = "Keys to manage the sports manager?"
                ArrayList5(0) = "SportsAccess"
                ArrayList5(1) = "SportsAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
            Case 46 ' Event Calendar
                ReDim Preserve ArrayList4(3)
                ReDim Preserve ArrayList5(3)
                ReDim Preserve ArrayList6(3)
                ArrayList4(0) = "Keys to be able to use the event calendar?"
                ArrayList4(1) = "Keys to post new events to the event calendar."
                ArrayList4(2) = "Keys to share their events."
                ArrayList4(3) = "Keys to manage the event calendar."
                ArrayList5(0) = "EventsAccess"
                ArrayList5(1) = "EventsPost"
                ArrayList5(2) = "EventsShared"
                ArrayList5(3) = "EventsAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
                ArrayList6(3) = "False"
            Case 47 ' Online Games
                ReDim Preserve ArrayList4(1)
                ReDim Preserve ArrayList5(1)
                ReDim Preserve ArrayList6(1)
                ArrayList4(0) = "Keys to access the online games."
                ArrayList4(1) = "Keys to manage online games."
                ArrayList5(0) = "GamesAccess"
                ArrayList5(1) = "GamesAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
            Case 48 ' Job Listings
                ReDim Preserve ArrayList4(5)
                ReDim Preserve ArrayList5(5)
                ReDim Preserve ArrayList6(5)
                ArrayList4(0) = "Keys to access the job listings."
                ArrayList4(1) = "Keys to apply for a job."
                ArrayList4(2) = "Keys to post a new job."
                ArrayList4(3) = "Keys to add a resume."
                ArrayList4(4) = "Keys to browse through resumes."
                ArrayList4(5) = "Keys to manage the job listings."
                ArrayList5(0) = "JobListAccess"
                ArrayList5(1) = "JobListApply"
                ArrayList5(2) = "JobListPost"
                ArrayList5(3) = "JobListAResume"
                ArrayList5(4) = "JobListBResume"
                ArrayList5(5) = "JobListAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
                ArrayList6(3) = "False"
                ArrayList6(4) = "False"
                ArrayList6(5) = "False"
            Case 49 ' Alumni Relations
                ReDim Preserve ArrayList4(1)
                ReDim Preserve ArrayList5(1)
                ReDim Preserve ArrayList6(1)
                ArrayList4(0) = "Keys to access the alumni relations?"
                ArrayList4(1) = "Keys to manage the alumni relations?"
                ArrayList5(0) = "AlumniAccess"
                ArrayList5(1) = "AlumniAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
            Case 50 ' Speakers Bureau
                ReDim Preserve ArrayList4(1)
                ReDim Preserve ArrayList5(1)
                ReDim Preserve ArrayList6(1)
                ArrayList4(0) = "Keys to access the speakers bureau?"
                ArrayList4(1) = "Keys to manage the speakers bureau?"
                ArrayList5(0) = "SpeakerAccess"
                ArrayList5(1) = "SpeakerAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
            Case 51 ' Postcards
                ReDim Preserve ArrayList4(2)
                ReDim Preserve ArrayList5(2)
                ReDim Preserve ArrayList6(2)
                ArrayList4(0) = "Keys to access the postcards."
                ArrayList4(1) = "Keys to send a postcard."
                ArrayList4(2) = "Keys to manage the postcards."
                ArrayList5(0) = "PostcardsAccess"
                ArrayList5(1) = "PostcardsSend"
                ArrayList5(2) = "PostcardsAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
            Case 52 ' Photo Gallery
                ReDim Preserve ArrayList4(2)
                ReDim Preserve ArrayList5(2)
                ReDim Preserve ArrayList6(2)
                ArrayList4(0) = "Keys to access the photo gallery."
                ArrayList4(1) = "Keys to upload a photo."
                ArrayList4(2) = "Keys to manage the photo gallery."
                ArrayList5(0) = "GalleryAccess"
                ArrayList5(1) = "GalleryUpload"
                ArrayList5(2) = "GalleryAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
            Case 60 ' Portals
                ReDim Preserve ArrayList4(2)
                ReDim Preserve ArrayList5(2)
                ReDim Preserve ArrayList6(2)
                ArrayList4(0) = "Keys to access the portal directory."
                ArrayList4(1) = "Keys to create new portals."
                ArrayList4(2) = "Keys to be able to manage the portals"
                ArrayList5(0) = "PortalsAccess"
                ArrayList5(1) = "PortalsCreate"
                ArrayList5(2) = "PortalsAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
            Case 61 ' Blog
                ReDim Preserve ArrayList4(2)
                ReDim Preserve ArrayList5(2)
                ReDim Preserve ArrayList6(2)
                ArrayList4(0) = "Keys to be able to access the blogs"
                ArrayList4(1) = "Keys to be able to create blogs"
                ArrayList4(2) = "Keys to manage the blogger"
                ArrayList5(0) = "BlogsAccess"
                ArrayList5(1) = "BlogsCreate"
                ArrayList5(2) = "BlogsAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
            Case 62 ' C2C Auction
                ReDim Preserve ArrayList4(2)
                ReDim Preserve ArrayList5(2)
                ReDim Preserve ArrayList6(2)
                ArrayList4(0) = "Keys to access the auction."
                ArrayList4(1) = "Keys to post a new ad."
                ArrayList4(2) = "Keys to manage the auctions."
                ArrayList5(0) = "CAuctionAccess"
                ArrayList5(1) = "CAuctionPost"
                ArrayList5(2) = "CAuctionAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
            Case 63 ' Profiles
                ReDim Preserve ArrayList4(3)
                ReDim Preserve ArrayList5(3)
                ReDim Preserve ArrayList6(3)
                ArrayList4(0) = "Keys to access the user profiles"
                ArrayList4(1) = "Keys to view other profiles"
                ArrayList4(2) = "Keys to add an entry or edit their profile"
                ArrayList4(3) = "Keys to manage the user profiles"
                ArrayList5(0) = "ProfilesAccess"
                ArrayList5(1) = "ProfilesView"
                ArrayList5(2) = "ProfilesModify"
                ArrayList5(3) = "ProfilesAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "True"
                ArrayList6(2) = "False"
                ArrayList6(3) = "False"
            Case 65 ' Vouchers
                ReDim Preserve ArrayList4(3)
                ReDim Preserve ArrayList5(3)
                ReDim Preserve ArrayList6(3)
                ArrayList4(0) = "Keys to access the vouchers"
                ArrayList4(1) = "Keys to purchase vouchers"
                ArrayList4(2) = "Keys to add new vouchers"
                ArrayList4(3) = "Keys to manage the vouchers"
                ArrayList5(0) = "VoucherAccess"
                ArrayList5(1) = "VoucherPurchase"
                ArrayList5(2) = "VoucherModify"
                ArrayList5(3) = "VoucherAdmin"
                ArrayList6(0) = "True"
                ArrayList6(1) = "True"
                ArrayList6(2) = "False"
                ArrayList6(3) = "False"


            ' Module 994 has keys here, but ADM_Security_Main gives ModuleID 994 the full
            ' two-column layout instead of the single-module view.
            Case 994 ' User Manager
                ReDim Preserve ArrayList4(1)
                ReDim Preserve ArrayList5(1)
                ReDim Preserve ArrayList6(1)
                ArrayList4(0) = "Keys to manage the users"
                ArrayList4(1) = "Keys to manage the group lists"
                ArrayList5(0) = "AdminUserMan"
                ArrayList5(1) = "GroupLists"
                ArrayList6(0) = "False"
                ArrayList6(1) = "False"
            Case 995 ' Store
                ReDim Preserve ArrayList4(0)
                ReDim Preserve ArrayList5(0)
                ReDim Preserve ArrayList6(0)
                ArrayList4(0) = "Keys to view and manage the invoices"
                ArrayList5(0) = "ShopCartAdmin"
                ArrayList6(0) = "False"
            Case 996 ' Administrator Console
                ReDim Preserve ArrayList4(10)
                ReDim Preserve ArrayList5(10)
                ReDim Preserve ArrayList6(10)
                ArrayList4(0) = "Keys to access the administration console"
                ArrayList4(1) = "Keys to edit the general setup"
                ArrayList4(2) = "Keys to edit the web page text"
                ArrayList4(3) = "Keys to edit the security"
                ArrayList4(4) = "Keys to view the website statistics"
                ArrayList4(5) = "Keys to use the utilities"
                ArrayList4(6) = "Keys to enter the module management"
                ArrayList4(7) = "Keys to manage the site looks"
                ArrayList4(8) = "Keys to view error logs"
                ArrayList4(9) = "Keys to view/edit user activities"
                ArrayList4(10) = "Keys to edit the pointing system"
                ArrayList5(0) = "AdminAccess"
                ArrayList5(1) = "AdminSetup"
                ArrayList5(2) = "AdminEditPage"
                ' AdminSecurity is the key that Security_Main passes to RequireLogin and
                ' CompareKeys before drawing this editor, so its saved value decides who can reach
                ' this page afterwards.
                ArrayList5(3) = "AdminSecurity"
                ArrayList5(4) = "AdminStats"
                ArrayList5(5) = "AdminAdvance"
                ArrayList5(6) = "AdminModuleMan"
                ArrayList5(7) = "AdminSiteLooks"
                ArrayList5(8) = "AdminErrorLogs"
                ArrayList5(9) = "AdminActivities"
                ArrayList5(10) = "AdminPointSys"
                ArrayList6(0) = "False"
                ArrayList6(1) = "False"
                ArrayList6(2) = "False"
                ArrayList6(3) = "False"
                ArrayList6(4) = "False"
                ArrayList6(5) = "False"
                ArrayList6(6) = "False"
                ArrayList6(7) = "False"
                ArrayList6(8) = "False"
                ArrayList6(9) = "False"
                ArrayList6(10) = "False"
        End Select

        ' Joining with "||" lets callers Split the result back into the same list, so no question
        ' text or key name may itself contain "||".
        Select Case ReturnValue
            Case "Question"
                Value = Join(ArrayList4, "||")
            Case "Variable"
                Value = Join(ArrayList5, "||")
            Case Else
                Value = Join(ArrayList6, "||")
        End Select

        Security_Array = Value
    End Function


    ''' <summary>
    ''' Rebuilds the full security text from the posted form and replaces the stored row that
    ''' Security_Main reads. The output nests one MODULE&lt;ID&gt; element per module, with one
    ''' element per key, for example
    ''' &lt;MODULE9&gt;&lt;FAQAccess&gt;…&lt;/FAQAccess&gt;&lt;FAQAdmin&gt;…&lt;/FAQAdmin&gt;&lt;/MODULE9&gt;.
    ''' Values are HTML-encoded, so angle brackets in a value are stored as entities rather than
    ''' read as tags.
    ''' </summary>
    Public Sub Security_Save()
        Dim rstRecords As DataSet
        Dim ModuleName As String = "", LangText As String = ""
        Dim ModuleID As Long, ArrayList() As String
        Dim SecurityGroup As String = ""

        ArrayList = Nothing

        ModuleID = 0
        rstRecords = New DataSet()
        ' This query has no Activated filter, so deactivated modules are written too; the
        ' Activated flag is read per row below.
        rstRecords = control.ExecuteSQL(1, "SELECT Activated,ModuleID FROM ModulesNPages WHERE ModuleID <> '0' AND ModuleID <> '26' AND ModuleID <> '992' AND ModuleID <> '993' AND ModuleID <> '55' AND ModuleID <> '15' AND ModuleID <> '991' AND ModuleID <> '8' AND ModuleID <> '4' AND ModuleID <> '56' AND ModuleID <> '57' AND ModuleID <> '1' AND ModuleID <> '997' AND ModuleID <> '33' ORDER BY LinkText")
        For Each pRow As DataRow In rstRecords.Tables(0).Rows
            ' The ID text is converted to Long on assignment. It is used both in Security_Array's
            ' Select Case and in the MODULE tag name.
            ModuleID = component.openNull(pRow("ModuleID"))
            ArrayList = Split(Security_Array(ModuleID, "Variable"), "||")
            ' The text starts empty, so the first module's opening tag begins the string; the
            ' modules are concatenated side by side with no enclosing root element.
            SecurityGroup = SecurityGroup & "<MODULE" & ModuleID & ">"
            For intCount As Integer = 0 To UBound(ArrayList)
                ' Activated modules take their values from the posted fields that Security_Main
                ' drew and Verify filled. Inactive modules have no fields on the form, so their
                ' current values from component.Security are written back instead, which keeps
                ' their keys through a save.
                If component.openBoolean(pRow("Activated")) = True Then
                    ' The request is read directly through HttpContext rather than
                    ' component.Request, using the key name as the field name.
                    SecurityGroup = SecurityGroup & "<" & ArrayList(intCount) & ">" & clsEncoding.HTMLEncode(System.Web.HttpContext.Current.Request(ArrayList(intCount))) & "</" & ArrayList(intCount) & ">"
                Else
                    SecurityGroup = SecurityGroup & "<" & ArrayList(intCount) & ">" & clsEncoding.HTMLEncode(component.Security(ArrayList(intCount))) & "</" & ArrayList(intCount) & ">"
                End If
            Next
            ' Closing tag for the module; it must repeat the same ID as the opening tag for
            ' ParseXML to find the keys within it.
            SecurityGroup = SecurityGroup & "</MODULE" & ModuleID & ">"
        Next
        rstRecords.Dispose()

        ' The delete runs before the insert, so after both statements the new row is the only
        ' SECURITY row with UserID 0, and Security_Main's first-row read picks it up. If the
        ' insert fails after the delete, no row remains and Security_Main falls back to the
        ' default XML.
        Call control.ExecuteSQL(0, "DELETE FROM Scripts WHERE ScriptType='SECURITY' AND UserID='0'")
        ' The values '|0|' for ModuleIDs, CatIDs and PortalIDs, and '0' for UserID, are the ones
        ' Security_Main's LIKE filters look for. SecurityGroup passes through FixWord before it is
        ' placed between the quotes of the SQL literal.
        Call control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,ScriptText,DatePosted,Description) VALUES('|0|','|0|','0','|0|','SECURITY','" & component.FixWord(SecurityGroup) & "','" & component.Format_Date(Now(), 6) & "','Website Security Options')")

        ' After a save from the single-module view, the browser goes back to the ReturnPage that
        ' Security_Main posted. Otherwise control returns to ADM_Security_Main, which redirects to
        ' its Main view.
        If component.Request("ReturnPage", True) <> "" Then
            component.Redirect(component.Request("ReturnPage", True))
        End If
    End Sub

End Class
