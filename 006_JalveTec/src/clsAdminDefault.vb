' Builds the HTML and inline script for an admin navigation tree that is filtered by the user's
' permissions. ADM_Tree_Load walks a fixed list of sections in order and checks each one against
' security keys and the current portal ID. It calls ADM_Tree_Item to render every node, giving
' each node a number from a running counter. Installed modules are read from the ModulesNPages
' table and are listed only when both ADM_Module_Manage_Keys and ADM_Module_Permissions allow
' them. Each folder node opens a hidden div that a later closing item must end, and the folder
' numbers are written out as the script array divlist.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web.UI.WebControls

Public Class clsAdminDefault

    ''' <summary>
    ''' Used here only for ExecuteSQL, which fills the module list in ADM_Tree_Load.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Supplies the portal ID, security keys, language text, setup values, directories, image tags
    ''' and href formatting that every method in this class relies on.
    ''' </summary>
    Dim component As New clsFunctions

    Const GetModuleID As Long = 0

    ''' <summary>
    ''' Returns the whole tree as one string: the loading script first, then the nodes in section
    ''' order, then the divlist array. Every item passes through ADM_Tree_Item, so the markup for
    ''' each node type is defined in one place.
    ''' </summary>
    Public Function ADM_Tree_Load() As String

        Dim strContent As String
        Dim strURL As String
        ' Holds the number of each folder node, each with a leading comma. The leading comma is
        ' removed before the list is written to the script at the end.
        Dim strDivList As String = ""
        ' A running node number that is incremented before every item, so each item gets a
        ' distinct number. ADM_Tree_Item uses it in element ids such as l{n}, d{n} and img{n},
        ' which the client script addresses.
        Dim iSubID As Long
        Dim ds As DataSet
        Dim dRow As DataRow
        Dim getdir As FSOScript.FileSystemObject

        Dim sbBuffer As New StringBlock


        iSubID = 0
        strContent = ""
        strURL = ""

        sbBuffer.Send("<script type=""text/javascript"" language=""JavaScript"">SetEnv(0,false)</script>")

        ' Defines callLoading, which the generated onclick handlers call to show the idLoadingPic
        ' element by clearing its display style.
        sbBuffer.Send("<script type=""text/javascript"" language=""JavaScript"">")
        sbBuffer.Send("function callLoading()")
        sbBuffer.Send("{")
        sbBuffer.Send("document.getElementById('idLoadingPic').style.display='';")
        sbBuffer.Send("}")
        sbBuffer.Send("</script>")


        '//root leave item
        iSubID = iSubID + 1
        ' Home is the type 1 top item and always gets number 1, because the counter starts at 0.
        sbBuffer.Send(ADM_Tree_Item(component.LangText("Home", True), "/cwadmin/dashboard.aspx?PortalID=" & component.intPortalID, iSubID, 1, False, True))
        '//get all installed modules
        ds = New DataSet
        ' The Modules folder and its children appear only when the AdminModuleMan key passes
        ' CompareKeys.
        If component.CompareKeys(component.Security("AdminModuleMan"), True, "") Then
            iSubID = iSubID + 1
            ' Type 2 opens a hidden div d{n}. The type 4 item at the end of this block closes it,
            ' so the two must stay paired or every later section ends up inside this folder.
            sbBuffer.Send(ADM_Tree_Item("Modules", "#", iSubID, 2, False, True))
            strDivList = strDivList & "," & iSubID
            ' Only activated modules that have an admin page are returned, sorted by their link
            ' text.
            ds = control.ExecuteSQL(1, "SELECT ID,ModuleID,LinkText,AdminPageName FROM ModulesNPages WHERE Activated=1 AND AdminPageName <> '' ORDER BY LinkText")
            For Each dRow In ds.Tables(0).Rows
                '//get administration permissions
                If component.CompareKeys(ADM_Module_Manage_Keys(CLng(component.openNull(dRow.Item("ModuleID"), False))), True, "") = True Then
                    If ADM_Module_Permissions(CLng(component.openNull(dRow.Item("ModuleID"), False))) = True Then
                        iSubID = iSubID + 1
                        ' Every module link carries the current PortalID so the admin page opens
                        ' in the same portal context.
                        strURL = component.openNull(dRow.Item("AdminPageName"), False) & "?PortalID=" & component.intPortalID
                        ' Module IDs 58, 59 and 53 also get TopMenu=False added to the query
                        ' string.
                        If Val(component.openNull(dRow.Item("ModuleID"), False)) = 58 Or Val(component.openNull(dRow.Item("ModuleID"), False)) = 59 Or Val(component.openNull(dRow.Item("ModuleID"), False)) = 53 Then
                            strURL = strURL & "&TopMenu=False"
                        End If
                        sbBuffer.Send(ADM_Tree_Item(component.openNull(dRow.Item("LinkText"), False), strURL, iSubID, 3, False, True))
                    End If
                End If
            Next
            ds.Dispose()

            '//close item
            iSubID = iSubID + 1
            ' An empty name with type 4 renders only the closing div tag for the Modules folder.
            sbBuffer.Send(ADM_Tree_Item("", "#", iSubID, 4, False, True))
        End If

        '//Admin User management
        If component.CompareKeys(component.Security("AdminUserMan"), True, "") Then

            iSubID = iSubID + 1
            ' Portal 0 opens the members page directly. Other portals reach their members through
            ' admportals.aspx with DoAction=Members.
            If component.intPortalID = 0 Then
                sbBuffer.Send(ADM_Tree_Item(component.LangText("Members", True), "/cwadmin/admmembers.aspx?DoAction=Main&PortalID=" & component.intPortalID, iSubID, 2, False, True))
            Else
                sbBuffer.Send(ADM_Tree_Item(component.LangText("Members", True), "/cwadmin/admportals.aspx?DoAction=Members&PortalID=" & component.intPortalID, iSubID, 2, False, True))
            End If
            strDivList = strDivList & "," & iSubID

            ' This item and the next three appear only on portal 0. The Invoices item below has no
            ' portal condition.
            If component.CompareKeys(component.Security("AffiliateAdmin"), True, "") And component.intPortalID = 0 Then
                iSubID = iSubID + 1
                sbBuffer.Send(ADM_Tree_Item(component.LangText("Affiliate", True), "/cwadmin/admaffiliate.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, True))
            End If

            If component.CompareKeys(component.Security("GroupLists"), True, "") And component.intPortalID = 0 Then
                iSubID = iSubID + 1
                sbBuffer.Send(ADM_Tree_Item(component.LangText("Group Lists", True), "/cwadmin/admgrouplist.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, True))
            End If

            If component.CompareKeys(component.Security("AdminSecurity"), True, "") And component.intPortalID = 0 Then
                iSubID = iSubID + 1
                sbBuffer.Send(ADM_Tree_Item(component.LangText("Classes/Keys", True), "/cwadmin/admclasses.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, True))
            End If

            If component.CompareKeys(component.Security("NewsletAdmin"), True, "") And component.intPortalID = 0 Then
                iSubID = iSubID + 1
                sbBuffer.Send(ADM_Tree_Item(component.LangText("Newsletters", True), "/cwadmin/admnewsletters.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, True))
            End If

            If component.CompareKeys(component.Security("ShopCartAdmin"), True, "") Then
                iSubID = iSubID + 1
                sbBuffer.Send(ADM_Tree_Item(component.LangText("Invoices", True), "/cwadmin/adminvoices.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, True))
            End If

            '//close item
            iSubID = iSubID + 1
            sbBuffer.Send(ADM_Tree_Item("", "#", iSubID, 4, False, True))
        End If
        '//Admin Web pages
        If component.CompareKeys(component.Security("AdminEditPage"), True, "") Then
            iSubID = iSubID + 1
            If component.intPortalID = 0 Then
                sbBuffer.Send(ADM_Tree_Item(component.LangText("Web Pages", True), "/cwadmin/admwpages.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, False))
            Else
                sbBuffer.Send(ADM_Tree_Item(component.LangText("Web Pages", True), "/cwadmin/admportals.aspx?DoAction=WPages&PortalID=" & component.intPortalID, iSubID, 3, False, False))
            End If
        End If
        '//Admin Site Looks
        If (component.Setup(60, "PortalSiteLooks") = "Yes" Or component.intPortalID = 0) And component.CompareKeys(component.Security("AdminSiteLooks"), True, "") Then
            '//get saved template 
            getdir = New FSOScript.FileSystemObject
            ' If a saved template folder exists under the attachment directory, the item links to
            ' the template builder. Otherwise it links to the looks page. Either way exactly one
            ' item is added.
            If getdir.FolderExists(component.GetDirValue("AttachmentDir", False) & "templates\saved\CurrentTemp\") = True Then
                iSubID = iSubID + 1
                sbBuffer.Send(ADM_Tree_Item(component.LangText("Site Template", True), "/cwadmin/admtemplates.aspx?DoAction=TempBuilder&PortalID=" & component.intPortalID, iSubID, 3, False, False))
            Else
                iSubID = iSubID + 1
                sbBuffer.Send(ADM_Tree_Item(component.LangText("Site Looks", True), "/cwadmin/admlooks.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, False))
            End If
        End If

        '//Admin Statistics
        If component.CompareKeys(component.Security("AdminStats"), True, "") Then

            ' The Stats/Reports folder always contains Site Statistics. The remaining reports are
            ' added only on portal 0.
            iSubID = iSubID + 1
            sbBuffer.Send(ADM_Tree_Item(component.LangText("Stats/Reports", True), "#", iSubID, 2, False, True))
            strDivList = strDivList & "," & iSubID
            iSubID = iSubID + 1
            sbBuffer.Send(ADM_Tree_Item(component.LangText("Site Statistics", True), "/cwadmin/admsitestats.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, True))

            If component.intPortalID = 0 Then
                If component.CompareKeys(component.Security("AdminActivities"), False, "") Then
                    iSubID = iSubID + 1
                    sbBuffer.Send(ADM_Tree_Item(component.LangText("Activities", True), "/cwadmin/admactivities.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, True))
                End If
                If component.CompareKeys(component.Security("AdminModuleMan"), False, "") Then
                    iSubID = iSubID + 1
                    sbBuffer.Send(ADM_Tree_Item(component.LangText("Module Stats", True), "/cwadmin/admmodulestats.aspx?DoAction=ModuleStats&PortalID=" & component.intPortalID, iSubID, 3, False, True))
                End If
                iSubID = iSubID + 1
                sbBuffer.Send(ADM_Tree_Item(component.LangText("Custom Reports", True), "/cwadmin/admreports.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, True))

                ' One key controls both error log pages, which take two consecutive node numbers.
                If component.CompareKeys(component.Security("AdminErrorLogs"), False, "") Then
                    iSubID = iSubID + 1
                    sbBuffer.Send(ADM_Tree_Item(component.LangText("Member Errors", True), "/cwadmin/admmembererrors.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, True))
                    iSubID = iSubID + 1
                    sbBuffer.Send(ADM_Tree_Item(component.LangText("Log File Errors", True), "/cwadmin/admlogerrors.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, True))
                End If
            End If

            '//close item
            iSubID = iSubID + 1
            sbBuffer.Send(ADM_Tree_Item("", "#", iSubID, 4, False, True))
        End If
        '//Utilities
        If component.CompareKeys(component.Security("AdminAdvance"), False, "") And component.intPortalID = 0 Then
            iSubID = iSubID + 1
            sbBuffer.Send(ADM_Tree_Item(component.LangText("Utilities", True), "#", iSubID, 2, False, True))
            strDivList = strDivList & "," & iSubID
            iSubID = iSubID + 1
            sbBuffer.Send(ADM_Tree_Item(component.LangText("Approval Chains", True), "/cwadmin/admapproval.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, True))
            iSubID = iSubID + 1
            sbBuffer.Send(ADM_Tree_Item(component.LangText("Category Setup", True), "/cwadmin/admcategory.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, True))
            iSubID = iSubID + 1
            sbBuffer.Send(ADM_Tree_Item(component.LangText("Email Templates", True), "/cwadmin/admemailtemp.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, True))
            iSubID = iSubID + 1
            sbBuffer.Send(ADM_Tree_Item(component.LangText("Change Domain", True), "/cwadmin/admchangedomain.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, True))
            iSubID = iSubID + 1
            sbBuffer.Send(ADM_Tree_Item(component.LangText("Image Sizing", True), "/cwadmin/admimgsizes.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, True))
            iSubID = iSubID + 1
            sbBuffer.Send(ADM_Tree_Item(component.LangText("Import Utility", True), "/cwadmin/admimport.aspx?DoAction=Import&PortalID=" & component.intPortalID, iSubID, 3, False, True))

            iSubID = iSubID + 1
            sbBuffer.Send(ADM_Tree_Item(component.LangText("Search Optimization", True), "/cwadmin/admsearch.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, True))
            '//close item
            iSubID = iSubID + 1
            sbBuffer.Send(ADM_Tree_Item("", "#", iSubID, 4, False, True))
        End If
        '//Admin Setup
        If component.CompareKeys(component.Security("AdminSetup"), True, "") Then

            ' General Setup, like Web Pages, is a standalone level-3 item without indentation. Its
            ' target page depends on whether the portal is 0.
            iSubID = iSubID + 1
            If component.intPortalID = 0 Then
                sbBuffer.Send(ADM_Tree_Item(component.LangText("General Setup", True), "/cwadmin/admsetup.aspx?ModuleID=33&PortalID=" & component.intPortalID, iSubID, 3, False, False))

            Else
                sbBuffer.Send(ADM_Tree_Item(component.LangText("General Setup", True), "/cwadmin/admportals.aspx?DoAction=Setup&PortalID=" & component.intPortalID, iSubID, 3, False, False))
            End If
        End If

        If component.CompareKeys(component.Security("AdminSecurity"), False, "") And component.intPortalID = 0 Then
            iSubID = iSubID + 1
            sbBuffer.Send(ADM_Tree_Item(component.LangText("Security Roles", True), "/cwadmin/admsecurity.aspx?ModuleID=994&PortalID=" & component.intPortalID, iSubID, 3, False, False))
        End If

        If component.CompareKeys(component.Security("AdminPointSys"), False, "") And component.intPortalID = 0 Then
            iSubID = iSubID + 1
            sbBuffer.Send(ADM_Tree_Item(component.LangText("Pointing System", True), "/cwadmin/admpoints.aspx?PortalID=" & component.intPortalID, iSubID, 3, False, False))
        End If

        ' Launch Phone appears only on portal 0. All five Asterisk setup values must be enabled or
        ' non-empty, and the current user must have an AsteriskExt value.
        If component.intPortalID = 0 And component.Setup(54, "AsteriskEnable") = "Enable" And component.Setup(54, "AsteriskAddress") <> "" And component.Setup(54, "AsteriskPort") <> "" And component.Setup(54, "AsteriskUser") <> "" And component.Setup(54, "AsteriskPass") <> "" And component.GetUserInformation("AsteriskExt", "") <> "" Then
            iSubID = iSubID + 1
            ' The URL starts with "javascript:", so ADM_Tree_Item type 3 runs OpenWindow directly
            ' instead of loading a page. ExcludeLoading is True, so callLoading is not called.
            sbBuffer.Send(ADM_Tree_Item(component.LangText("Launch Phone", True), "javascript:OpenWindow('/cwadmin/admasterisk.aspx?DoAction=LoadPhone&PortalID=" & component.intPortalID & "&TopMenu=False','phonedialer','no','no','346','240','no','no','no','no');", iSubID, 3, True, False))
        End If

        iSubID = iSubID + 1
        ' Type 5 renders the closing bottom item of the tree. ExcludeLoading suppresses the
        ' loading picture because this link does not load into the admin frame.
        sbBuffer.Send(ADM_Tree_Item(component.LangText("Help Manual", True), "http://help.portal.example", iSubID, 5, True, True))

        sbBuffer.Send("<script type=""text/javascript"" language=""JavaScript"">")
        ' Mid from position 2 drops the leading comma. For example, if Modules gets number 2 and
        ' holds two modules (3 and 4), its close item takes 5 and Members takes 6; strDivList is
        ' then ",2,6" and this writes "divlist = [2,6];". With no folders the result is "divlist =
        ' [];".
        sbBuffer.Send("divlist = [" & Mid(strDivList, 2) & "];")
        sbBuffer.Send("</script>")

        Return sbBuffer.HTMLsource
    End Function

    ''' <summary>
    ''' On portal 0 every module is allowed. On other portals, IDs 1, 2, 7, 24, 39, 60 and 995
    ''' return False, so ADM_Tree_Load leaves those modules out of the tree.
    ''' </summary>
    Public Function ADM_Module_Permissions(ByVal intModuleID As Long) As Boolean
        If component.intPortalID = 0 Then
            Return True
        End If
        Select Case (intModuleID)
            Case 1, 2, 7, 24, 39, 60, 995
                Return False
            Case Else
                Return True
        End Select
    End Function


    ''' <summary>
    ''' Renders one node and returns its markup, or an empty string when enType is not 1 to 5. strID
    ''' is the node number, a Long despite its prefix. enType selects the shape: 1 top item, 2
    ''' folder that opens a div, 3 leaf, 4 div close, 5 bottom item.
    ''' </summary>
    Public Function ADM_Tree_Item(ByVal strName As String, ByVal strURL As String, ByVal strID As Long, ByVal enType As Long, Optional ByVal ExcludeLoading As Boolean = False, Optional ByVal bDoIndent As Boolean = True) As String

        Dim sbBuffer As New StringBlock

        ' The URL is passed through FormatHref before any of the checks against "#" below.
        strURL = component.FormatHref(strURL)

        Select Case enType
            Case 1
                sbBuffer.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/tree/downangle.gif", "Admin Tree", "", "AdminTree", True, "", ""))
                ' The onclick handler is built in pieces. callLoading is added only for a real URL
                ' when loading is not excluded. The adminnav src is set only when the URL is not
                ' "#". The name is then written into navlocation with quotes escaped. Finally the
                ' handler returns LinkClick with id '0', since the top item has no folder.
                sbBuffer.Send("<a href=""#"" class=""TreeItem"" onclick=""" & IIf(strURL <> "#" And ExcludeLoading = False, "callLoading();", "") & IIf(strURL <> "#", "parent.document.getElementById('adminnav').src='" & strURL & "';", "") & "parent.document.getElementById('navlocation').innerHTML=unescape('" & clsEncoding.EscQuotes(strName) & "');return LinkClick('0',false,true)"" title=""" & strName & """ onmousemove=""window.status=unescape('" & clsEncoding.EscQuotes(strName) & "')"">")
                sbBuffer.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/tree/nav-document.gif", "Admin Tree", "", "AdminTree", True, "", "") & " ")
                sbBuffer.Send("<span id=""l" & strID & """ class=""unselected"">" & strName & "</span>")
                sbBuffer.Send("</a><br/>")
            Case 2
                ' The expander image gets the id imgn{n}, and NodeClick receives the same number
                ' so the client script can find this folder's image and its div d{n}.
                sbBuffer.Send("<a href=""#"" onclick=""return NodeClick('" & strID & "')"">")
                sbBuffer.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/tree/tplus.gif", "Admin Tree", "", "AdminTree", True, "imgn" & strID, ""))
                sbBuffer.Send("</a>")
                ' A folder can still navigate: with a URL other than "#" it loads into adminnav
                ' just like a leaf. It also wires a double-click handler, and passes true as
                ' LinkClick's second argument where items of types 1, 3 and 5 pass false.
                sbBuffer.Send("<a href=""#"" class=""TreeItem"" onclick=""" & IIf(strURL <> "#" And ExcludeLoading = False, "callLoading();", "") & IIf(strURL <> "#", "parent.document.getElementById('adminnav').src='" & strURL & "';", "") & "parent.document.getElementById('navlocation').innerHTML=unescape('" & clsEncoding.EscQuotes(strName) & "');return LinkClick('" & strID & "',true,false);"" ondblclick=""return LinkDblClick('" & strID & "')"" title=""" & strName & """ onmousemove=""window.status=unescape('" & clsEncoding.EscQuotes(strName) & "')"">")
                sbBuffer.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/tree/nav-bookclose.gif", "Admin Tree", "", "AdminTree", True, "img" & strID, ""))
                sbBuffer.Send("<span id=""l" & strID & """ class=""unselected"">" & strName & "</span>")
                sbBuffer.Send("</a><br/>")
                ' The div starts hidden, and every item sent after it falls inside it until a type
                ' 4 item closes it.
                sbBuffer.Send("<div id=""d" & strID & """ style=""display:none"">")
            Case 3
                ' bDoIndent adds the vertical line image in front of children inside a folder.
                ' ADM_Tree_Load sets it False for standalone items.
                If bDoIndent = True Then
                    sbBuffer.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/tree/line.gif", "Admin Tree", "", "AdminTree", True, "", ""))
                End If
                sbBuffer.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/tree/tshaped.gif", "Admin Tree", "", "AdminTree", True, "", ""))
                ' A "javascript:" prefix is stripped so the rest runs as script in onclick. Any
                ' other URL is wrapped in an assignment to adminnav's src. After wrapping, the
                ' string can no longer equal "#", so in this case callLoading depends only on
                ' ExcludeLoading.
                If Left(strURL, 11) = "javascript:" Then
                    strURL = Replace(strURL, "javascript:", "")
                Else
                    strURL = "parent.document.getElementById('adminnav').src='" & strURL & "';"
                End If
                sbBuffer.Send("<a href=""#"" class=""TreeItem"" onclick=""" & IIf(strURL <> "#" And ExcludeLoading = False, "callLoading();", "") & IIf(strURL <> "#", strURL, "") & "parent.document.getElementById('navlocation').innerHTML=unescape('" & clsEncoding.EscQuotes(strName) & "');return LinkClick('" & strID & "',false,true)"" title=""" & strName & """ onmousemove=""window.status=unescape('" & clsEncoding.EscQuotes(strName) & "')"">")
                sbBuffer.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/tree/nav-document.gif", "Admin Tree", "", "AdminTree", True, "", "") & " ")
                sbBuffer.Send("<span id=""l" & strID & """ class=""unselected"">" & strName & "</span>")
                sbBuffer.Send("</a><br/>")
            Case 4
                ' Closes the div opened by the most recent type 2 item. It ignores its name and
                ' URL.
                sbBuffer.Send("</div>")
            Case 5
                ' Identical to type 1 except for the upangle image, which marks the last item of
                ' the tree.
                sbBuffer.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/tree/upangle.gif", "Admin Tree", "", "AdminTree", True, "", ""))
                sbBuffer.Send("<a href=""#"" class=""TreeItem"" onclick=""" & IIf(strURL <> "#" And ExcludeLoading = False, "callLoading();", "") & IIf(strURL <> "#", "parent.document.getElementById('adminnav').src='" & strURL & "';", "") & "parent.document.getElementById('navlocation').innerHTML=unescape('" & clsEncoding.EscQuotes(strName) & "');return LinkClick('0',false,true)"" title=""" & strName & """ onmousemove=""window.status=unescape('" & clsEncoding.EscQuotes(strName) & "')"">")
                sbBuffer.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/tree/nav-document.gif", "Admin Tree", "", "AdminTree", True, "", "") & " ")
                sbBuffer.Send("<span id=""l" & strID & """ class=""unselected"">" & strName & "</span>")
                sbBuffer.Send("</a><br/>")

        End Select

        Return sbBuffer.HTMLsource
    End Function

    '//get administration permissions to manage modules
    Private Function ADM_Module_Manage_Keys(ByVal iModuleID As Long) As String

        Select Case (iModuleID)
            Case 1
                Return component.Security("CRManage")
            Case 2
                Return component.Security("AdsAdmin")
            Case 5
                Return component.Security("DiscountsAdmin")
            Case 7
                Return component.Security("UPagesManage")
            Case 9
                Return component.Security("FAQAdmin")
            Case 10
                Return component.Security("LibraryAdmin")
            Case 12
                Return component.Security("ForumsAdmin")
            Case 13
                Return component.Security("FormsAdmin")
            Case 14
                Return component.Security("GuestbookAdmin")
            Case 18
                Return component.Security("MatchAdmin")
            Case 19
                Return component.Security("LinksAdmin")
            Case 20
                Return component.Security("BusinessAdmin")
            Case 23
                Return component.Security("NewsAdmin")
            Case 25
                Return component.Security("PollsAdmin")
            Case 28
                Return component.Security("PhotosAdmin")
            Case 31
                Return component.Security("AuctionAdmin")
            Case 32
                Return component.Security("RStateAdmin")
            Case 35
                Return component.Security("ArticlesAdmin")
            Case 36
                Return component.Security("ReviewsAdmin")
            Case 37
                Return component.Security("ELearningAdmin")
            Case 40
                Return component.Security("HotNotAdmin")
            Case 41
                Return component.Security("ShopMallAdmin")
            Case 44
                Return component.Security("ClassifiedAdmin")
            Case 45
                Return component.Security("SportsAdmin")
            Case 46
                Return component.Security("EventsAdmin")
            Case 47
                Return component.Security("GamesAdmin")
            Case 48
                Return component.Security("JobListAdmin")
            Case 49
                Return component.Security("AlumniAdmin")
            Case 50
                Return component.Security("SpeakerAdmin")
            Case 51
                Return component.Security("PostcardsAdmin")
            Case 52
                Return component.Security("GalleryAdmin")
            Case 60
                Return component.Security("PortalsAdmin")
            Case 61
                Return component.Security("BlogsAdmin")
            Case 63
                Return component.Security("ProfilesAdmin")
            ' Module IDs not listed above return the literal "2". That value is then checked by
            ' CompareKeys like any other key string.
            Case Else
                Return "2"
        End Select

    End Function

End Class
