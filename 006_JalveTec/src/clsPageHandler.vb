''' <summary>
''' Serves every portal page (.aspx) of the site from the dispatch table pages.tsv in the site root:
''' the row of the page that fits the request names the module class, its entry member and the
''' arguments. The member's HTML is written inside the skin's layout (as the skin's master page lays
''' it out), alone for AJAX fragments, or not at all when the member saves and redirects or writes
''' the response itself. Pages under /cwadmin/ first ask for the admin key of their row.
''' </summary>
Public Class clsPageHandler
    Implements IHttpHandler, SessionState.IRequiresSessionState

    Private Shared ReadOnly PageRows As New Dictionary(Of String, List(Of String()))(StringComparer.OrdinalIgnoreCase)
    Private Shared PageFileTime As Date

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim component As New clsFunctions
        Dim strPage As String = Page_Name(context.Request.Path)
        Dim strRow() As String = Page_Row(strPage, context.Request)
        Dim strHTML As String = ""
        Dim lngModuleID As Long

        If strRow Is Nothing Then
            context.Response.StatusCode = 404
            context.Response.Write("<h1>404 - " & HttpUtility.HtmlEncode(strPage) & " was not found</h1>")
            Exit Sub
        End If
        lngModuleID = Val(strRow(5))

        If strPage.StartsWith("cwadmin/", StringComparison.OrdinalIgnoreCase) Then
            ' The admin check the module pages make themselves: login first, then the page's key.
            component.RequireLogin(component.Security(strRow(7)), True)
            If Redirected(context) Then Exit Sub
            If Not component.CompareKeys(component.Security(strRow(7)), True) Then
                context.Response.Write(Admin_Layout(component.Error_Show(300), False))
                Exit Sub
            End If
        End If

        Dim objMethod As Reflection.MethodInfo = Nothing
        Dim objResult As Object = Call_Member(strRow, context.Request, objMethod)
        ' goto:<url> - a member that saves and sends the browser nowhere: the browser goes on to the url (@Name = Request(Name)).
        If strRow(6).StartsWith("goto:") AndAlso Not Redirected(context) Then component.Redirect(Text.RegularExpressions.Regex.Replace(strRow(6).Substring(5), "@(\w+)", Function(m) HttpUtility.UrlEncode(context.Request(m.Groups(1).Value) & "")))
        ' A Sub that saved without sending the visitor on, or a member in mode "then" (what it shows heads the
        ' page): the page goes on with its next row that fits (its list).
        Do While (strRow(6) = "then" OrElse (objMethod.ReturnType Is GetType(Void) AndAlso strRow(6) = "page")) AndAlso Not Redirected(context)
            If strRow(6) = "then" Then strHTML &= CStr(objResult)
            strRow = Page_Row(strPage, context.Request, strRow)
            If strRow Is Nothing Then Exit Sub
            objMethod = Nothing
            objResult = Call_Member(strRow, context.Request, objMethod)
        Loop
        If Redirected(context) OrElse objMethod.ReturnType Is GetType(Void) OrElse strRow(6) = "none" Then Exit Sub
        strHTML &= CStr(objResult)
        If strRow(6) = "page" Then strHTML = Page_Links(strPage, context.Request) & strHTML
        ' A module's admin page opens with the module's top menu (clsTemplate), unless it is asked for without (TopMenu=False).
        If strRow(6) = "page" AndAlso lngModuleID > 0 AndAlso strPage.StartsWith("cwadmin/", StringComparison.OrdinalIgnoreCase) AndAlso context.Request("TopMenu") <> "False" Then strHTML = New clsTemplate().Menu_Admin_Top_Menu(lngModuleID) & strHTML

        Select Case strRow(6)
            Case "bare"
                context.Response.Write(strHTML)
            Case "check"
                ' The page's script posts only when the check answers "200 Success"; otherwise it shows the answer.
                context.Response.Write(If(strHTML = "", "200 Success", Replace(strHTML, vbNewLine, "<br/>")))
            Case "adminhome"
                context.Response.Write(Admin_Layout(strHTML, True))
            Case Else
                If strPage.StartsWith("cwadmin/", StringComparison.OrdinalIgnoreCase) Then
                    context.Response.Write(Admin_Layout(strHTML, False))
                Else
                    context.Response.Write(Skin_Layout(strHTML, lngModuleID))
                End If
        End Select
    End Sub

    ''' <summary>Whether the member sent the browser elsewhere (Mono clears IsRequestBeingRedirected when Redirect returns).</summary>
    Private Shared Function Redirected(ByVal context As HttpContext) As Boolean
        Return context.Response.RedirectLocation <> "" OrElse (context.Response.StatusCode >= 300 AndAlso context.Response.StatusCode < 400)
    End Function

    ''' <summary>The page's path under the site root, without a portal's /portals/N/ folder: "faq.aspx", "cwadmin/admfaq.aspx".</summary>
    Public Shared Function Page_Name(ByVal strPath As String) As String
        Dim strRoot As String = HttpRuntime.AppDomainAppVirtualPath
        If strRoot Is Nothing Then strRoot = "/"
        If Not strRoot.EndsWith("/") Then strRoot &= "/"
        If strPath.StartsWith(strRoot, StringComparison.OrdinalIgnoreCase) Then strPath = strPath.Substring(strRoot.Length)
        strPath = Text.RegularExpressions.Regex.Replace(strPath.TrimStart("/"c), "^portals/\d+/", "", Text.RegularExpressions.RegexOptions.IgnoreCase)
        If strPath = "" OrElse strPath.EndsWith("/") Then strPath &= "default.aspx"
        Return LCase(strPath)
    End Function

    ''' <summary>The first row of the page (after the row strAfter, when given) whose condition fits the request (Nothing for a page the table lacks).</summary>
    Public Shared Function Page_Row(ByVal strPage As String, ByVal objRequest As HttpRequest, Optional ByVal strAfter() As String = Nothing) As String()
        Dim objRows As List(Of String()) = Nothing
        SyncLock PageRows
            Dim strFile As String = IO.Path.Combine(HttpRuntime.AppDomainAppPath, "pages.tsv")
            If IO.File.GetLastWriteTimeUtc(strFile) <> PageFileTime Then
                PageRows.Clear()
                For Each strLine As String In IO.File.ReadAllLines(strFile)
                    If strLine = "" OrElse strLine.StartsWith("#") Then Continue For
                    Dim strFields() As String = strLine.Split(ControlChars.Tab)
                    ReDim Preserve strFields(8)
                    If strFields(8) Is Nothing Then strFields(8) = ""
                    If Not PageRows.ContainsKey(strFields(0)) Then PageRows(strFields(0)) = New List(Of String())
                    PageRows(strFields(0)).Add(strFields)
                Next
                PageFileTime = IO.File.GetLastWriteTimeUtc(strFile)
            End If
            If Not PageRows.TryGetValue(strPage, objRows) Then Return Nothing
        End SyncLock

        For Each strRow() As String In Linq.Enumerable.Skip(objRows, objRows.IndexOf(strAfter) + 1)
            Dim bFits As Boolean = True
            For Each strCondition As String In Split(strRow(1), "&")
                If strCondition = "" Then Continue For
                If strCondition.Contains("=") Then
                    If Not String.Equals(objRequest(Split(strCondition, "=")(0)), Split(strCondition, "=")(1), StringComparison.OrdinalIgnoreCase) Then bFits = False
                ElseIf objRequest(strCondition) = "" Then
                    bFits = False
                End If
            Next
            If bFits Then Return strRow
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The page's own links, above the module's content: one for each row of the page with a label (column link),
    ''' in the rows' order. The link asks for the row's DoAction (or other Name=value) and carries the request's values of the other names
    ''' of its condition (a row whose names the request lacks gives no link), ModuleID and PortalID.
    ''' </summary>
    Public Shared Function Page_Links(ByVal strPage As String, ByVal objRequest As HttpRequest) As String
        Dim component As New clsFunctions
        Dim strLinks As New List(Of String)
        Dim objRows As List(Of String()) = Nothing
        SyncLock PageRows
            If Not PageRows.TryGetValue(strPage, objRows) Then Return ""
        End SyncLock

        For Each strRow() As String In objRows
            If strRow(8) = "" Then Continue For
            Dim strQuery As String = ""
            For Each strCondition As String In Split(strRow(1), "&")
                If strCondition.Contains("=") Then
                    strQuery &= "&" & strCondition
                ElseIf strCondition <> "" Then
                    If objRequest(strCondition) = "" Then strQuery = Nothing : Exit For
                    strQuery &= "&" & strCondition & "=" & HttpUtility.UrlEncode(objRequest(strCondition))
                End If
            Next
            If strQuery Is Nothing Then Continue For
            If objRequest("ModuleID") <> "" Then strQuery &= "&ModuleID=" & Val(objRequest("ModuleID"))
            If objRequest("PortalID") <> "" Then strQuery &= "&PortalID=" & component.intPortalID
            strLinks.Add(component.insHref(IO.Path.GetFileName(strPage) & IIf(strQuery <> "", "?" & Mid(strQuery, 2), ""), strRow(8), "", True))
        Next
        If strLinks.Count = 0 Then Return ""
        Return "<p class=""PageLinks"">[ " & String.Join(" | ", strLinks) & " ]</p>"
    End Function

    ''' <summary>Creates the row's class and calls its member with the row's arguments (True/False, numbers, "text", @Name = Request(Name)).</summary>
    Public Shared Function Call_Member(ByVal strRow() As String, ByVal objRequest As HttpRequest, ByRef objMethod As Reflection.MethodInfo) As Object
        Dim objType As Type = GetType(clsPageHandler).Assembly.GetType("JalveTec." & strRow(2), False, True)
        If objType Is Nothing Then Throw New HttpException(404, strRow(0) & " is rendered by no class of the library")
        Dim strArgs As New List(Of String)
        If strRow(4) <> "" Then strArgs.AddRange(strRow(4).Split(","c))

        For Each objCandidate As Reflection.MethodInfo In objType.GetMethods(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
            If String.Equals(objCandidate.Name, strRow(3), StringComparison.OrdinalIgnoreCase) AndAlso objCandidate.GetParameters().Length >= strArgs.Count Then
                If objMethod Is Nothing OrElse objCandidate.GetParameters().Length < objMethod.GetParameters().Length Then objMethod = objCandidate
            End If
        Next
        If objMethod Is Nothing Then Throw New MissingMethodException(objType.Name, strRow(3))

        Dim objParams() As Reflection.ParameterInfo = objMethod.GetParameters()
        Dim objValues(objParams.Length - 1) As Object
        For i As Integer = 0 To objParams.Length - 1
            If i >= strArgs.Count Then
                objValues(i) = objParams(i).DefaultValue
                Continue For
            End If
            Dim strArg As String = strArgs(i).Trim()
            Dim objValue As Object
            If strArg.StartsWith("@") Then
                objValue = objRequest(strArg.Substring(1)) & ""
            ElseIf strArg.StartsWith("""") Then
                objValue = strArg.Trim(""""c)
            ElseIf strArg = "True" OrElse strArg = "False" Then
                objValue = (strArg = "True")
            Else
                objValue = CLng(Val(strArg))
            End If
            Dim objParamType As Type = objParams(i).ParameterType
            If objParamType.IsByRef Then objParamType = objParamType.GetElementType()
            ' A number the request may leave out (admcategory.aspx?PortalID=0 names no ModuleID) reads as 0, as Val gives.
            If TypeOf objValue Is String AndAlso objParamType.IsPrimitive AndAlso objParamType IsNot GetType(Boolean) AndAlso objParamType IsNot GetType(Char) Then objValue = Val(objValue)
            objValues(i) = CTypeDynamic(objValue, objParamType)
        Next

        Try
            Return objMethod.Invoke(Activator.CreateInstance(objType), objValues)
        Catch ex As Reflection.TargetInvocationException When ex.InnerException IsNot Nothing AndAlso Not TypeOf ex.InnerException Is Threading.ThreadAbortException
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The page as the skin's master page lays it out: head with the page's title, description and
    ''' keywords, the scripts and styles; the page statistics; the skin's header with its [[tokens]];
    ''' the module menu, the module's page text and the module HTML; the skin's footer.
    ''' </summary>
    Public Shared Function Skin_Layout(ByVal strModuleHTML As String, ByVal iModuleID As Long) As String
        Dim component As New clsFunctions
        Dim objTemplate As New clsTemplate
        Dim S As New StringBlock
        Dim strSkin As String = "default"
        Dim strSkinDir As String = component.GetDirValue("SkinsDir", False)
        Dim arrHeader() As String

        If HttpContext.Current.Session IsNot Nothing AndAlso CStr(HttpContext.Current.Session("UserSkin")) <> "" Then
            If IO.Directory.Exists(IO.Path.Combine(strSkinDir.Replace("\"c, IO.Path.DirectorySeparatorChar), IO.Path.GetFileName(CStr(HttpContext.Current.Session("UserSkin"))), "layout")) Then strSkin = IO.Path.GetFileName(CStr(HttpContext.Current.Session("UserSkin")))
        End If

        arrHeader = Split(objTemplate.USR_Page_SEO(iModuleID, ""), "|$$|")
        ReDim Preserve arrHeader(2)

        S.Send("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">")
        S.Send("<html xmlns=""http://www.w3.org/1999/xhtml"" xml:lang=""en"">")
        S.Send("<head>")
        S.Send("<title>" & arrHeader(0) & "</title>")
        S.Send("<meta name=""Description"" content=""" & arrHeader(1) & """/>")
        S.Send("<meta name=""Keywords"" content=""" & arrHeader(2) & """/>")
        For Each strScript As String In {"ajax", "popup", "tools", "main", "charts", "tablehighlight"}
            S.Send("<script src=""/scripts/other/" & strScript & ".js"" type=""text/javascript"" language=""JavaScript""></script>")
        Next
        For Each strStyle As String In {"colors", "menus", "layout"}
            S.Send("<link rel=""stylesheet"" type=""text/css"" href=""/skins/" & strSkin & "/styles/" & strStyle & ".css""/>")
        Next
        S.Send("<link rel=""alternate"" type=""application/rss+xml"" title=""Latest Forums"" href=""rss.aspx?DoAction=Forums"" />")
        S.Send("<link rel=""alternate"" type=""application/rss+xml"" title=""Latest News"" href=""rss.aspx?DoAction=News"" />")
        S.Send("</head>")
        S.Send("<body>")
        S.Send("<span id=""idPageLoad"">" & objTemplate.User_Page_Stats(iModuleID) & "</span>")
        S.Send("<div class=""contentstyle"" id=""ajaxpublic"" style=""display:none""><iframe id=""ajaxpublicframe"" name=""ajaxpublicframe"" style=""overflow: visible; width: 0px; height: 0px"" marginwidth=""0"" marginheight=""0"" src="""" frameborder=""0"" scrolling=""no""></iframe></div>")
        S.Send("<div style=""position:absolute;display:none;"" id=""ajaxpublicalert""></div>")
        S.Send(Skin_Part(strSkinDir & strSkin & "\layout\header.html", iModuleID, arrHeader(0)))
        S.Send("<span id=""idModuleMenu"">" & objTemplate.Menu_User_Top_Menu(iModuleID) & "</span>")
        S.Send("<span id=""idPageContent"">" & If(iModuleID = 0, "", objTemplate.REP_Page_Text(iModuleID)) & "</span>")   ' a site page (module 0) writes its own text
        S.Send("<span id=""idModuleContent"">" & strModuleHTML & "</span>")
        S.Send(Skin_Part(strSkinDir & strSkin & "\layout\footer.html", iModuleID, arrHeader(0)))
        S.Send("</body>")
        S.Send("</html>")
        Return S.HTMLsource
    End Function

    ''' <summary>A layout file of the skin with its [[tokens]] filled: the three the library's clsReplace leaves to the master page here, the rest by clsReplace.</summary>
    Private Shared Function Skin_Part(ByVal strFile As String, ByVal iModuleID As Long, ByVal strTitle As String) As String
        Dim objTemplate As New clsTemplate
        Dim strText As String = IO.File.ReadAllText(strFile.Replace("\"c, IO.Path.DirectorySeparatorChar))
        If InStr(strText, "[[Languages]]", CompareMethod.Text) > 0 Then strText = Replace(strText, "[[Languages]]", objTemplate.REP_Languages(), , , CompareMethod.Text)
        If InStr(strText, "[[TitleBar]]", CompareMethod.Text) > 0 Then strText = Replace(strText, "[[TitleBar]]", objTemplate.REP_Title_Bar(iModuleID, strTitle), , , CompareMethod.Text)
        If InStr(strText, "[[UserZipCode]]", CompareMethod.Text) > 0 Then strText = Replace(strText, "[[UserZipCode]]", objTemplate.REP_User_Postal_Code(), , , CompareMethod.Text)
        ' Replace_Functions takes module 7 for a member's own mini-site page, which shows none of the site's
        ' boxes and menus; the user pages module's page of the site takes them as every other page does.
        Return New clsReplace().Replace_Functions(strText, If(iModuleID = 7, 0, iModuleID), New clsFunctions().GetSiteDomain())
    End Function

    ''' <summary>An admin page: the admin styles and scripts around the module HTML; the admin home holds the tree beside the frame the tree's links open in.</summary>
    Public Shared Function Admin_Layout(ByVal strHTML As String, ByVal bHome As Boolean) As String
        Dim component As New clsFunctions
        Dim S As New StringBlock
        S.Send("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">")
        S.Send("<html xmlns=""http://www.w3.org/1999/xhtml"" xml:lang=""en"">")
        S.Send("<head>")
        S.Send("<title>" & component.LangText("Administration", True) & "</title>")
        For Each strScript As String In {"ajax", "popup", "tools", "main", "charts", "tablehighlight"}
            S.Send("<script src=""/scripts/other/" & strScript & ".js"" type=""text/javascript"" language=""JavaScript""></script>")
        Next
        S.Send("<link rel=""stylesheet"" type=""text/css"" href=""/skins/public/styles/admin.css""/>")
        S.Send("</head>")
        S.Send("<body>")
        S.Send("<div class=""contentstyle"" id=""ajaxpublic"" style=""display:none""><iframe id=""ajaxpublicframe"" name=""ajaxpublicframe"" style=""overflow: visible; width: 0px; height: 0px"" marginwidth=""0"" marginheight=""0"" src="""" frameborder=""0"" scrolling=""no""></iframe></div>")
        S.Send("<div style=""position:absolute;display:none;"" id=""ajaxpublicalert""></div>")
        If bHome Then
            S.Send("<table class=""AdminHome"" width=""100%"" cellpadding=""0"" cellspacing=""0""><tr>")
            S.Send("<td class=""AdminTree"" width=""200"" valign=""top"">" & strHTML & "</td>")
            S.Send("<td valign=""top""><div class=""AdminLocation""><span id=""navlocation"">" & component.LangText("Home", True) & "</span> <img id=""idLoadingPic"" src=""/images/admin/progress_bar.gif"" style=""display:none"" alt=""""/></div>")
            S.Send("<iframe id=""adminnav"" name=""adminnav"" src=""/cwadmin/dashboard.aspx?PortalID=" & component.intPortalID & """ width=""100%"" height=""600"" frameborder=""0"" onload=""document.getElementById('idLoadingPic').style.display='none'""></iframe></td>")
            S.Send("</tr></table>")
        Else
            S.Send("<div id=""admincontent"">" & strHTML & "</div>")
        End If
        S.Send("</body>")
        S.Send("</html>")
        Return S.HTMLsource
    End Function

End Class

''' <summary>Runs the library's friendly-URL rewriter (clsRewriteURL) at the start of each portal page request.</summary>
Public Class clsRewriteModule
    Implements IHttpModule

    Public Sub Init(ByVal context As HttpApplication) Implements IHttpModule.Init
        AddHandler context.BeginRequest, AddressOf Begin_Request
    End Sub

    Private Sub Begin_Request(ByVal sender As Object, ByVal e As EventArgs)
        Dim strPath As String = HttpContext.Current.Request.Path
        ' The install page runs before there is a database to read the friendly names from.
        If Not strPath.EndsWith(".aspx", StringComparison.OrdinalIgnoreCase) AndAlso Not strPath.EndsWith("/") Then Exit Sub
        If clsPageHandler.Page_Name(strPath) = "install.aspx" Then Exit Sub
        Call New clsRewriteURL().URL_Rewrite(strPath)
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub

End Class
