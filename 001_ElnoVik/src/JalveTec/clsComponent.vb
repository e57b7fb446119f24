' Builds the HTML shell of a step-by-step installation page for the current HTTP request.
' DisplayHeader opens the document, the head styles, the step list and the content area, and
' DisplayFooter closes those same elements, so the two must be called as a pair around the page
' content. Both build their markup in a StringBlock and return it as a string; only send writes
' straight to the response. DisplayHeader also loads the language file text into a shared field
' and runs a test query through the clsDBOpen field. The helper functions double SQL quotes,
' decode HTML text and pull one tag's inner text out of an XML string.
Imports System.Web
Imports System.Web.UI
Imports ElnoVik.FSOScript

Namespace JalveTec
Partial Public Class clsComponent

    'Contextual Main Control
    Dim context As HttpContext = HttpContext.Current
    ''' <summary>
    ''' Shared by the class's methods; DisplayHeader uses it for its connection test query.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Holds the raw language file text once DisplayHeader has run. It stays empty when no Language
    ''' value is sent or the file is rejected.
    ''' </summary>
    Dim strLangXML As String = ""

    '------------------------------------------------------------
    ' FORMAT HTML
    '------------------------------------------------------------
    Public Function DisplayHeader() As String
        Dim c As New StringBlock
        'Enable buffering so header can be sent
        context.Response.Buffer = True
        ' Output is held in the buffer rather than sent as it is written, so headers can still be
        ' set after markup generation begins.
        context.Response.BufferOutput = True

        'Load Language Text
        strLangXML = Language_Load_XML()
        'Send the doc type
        'without it the pages width etc blows out
        c.Send("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Strict//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-strict.dtd"">")
        c.Send("<html xmlns=""http://www.w3.org/1999/xhtml"">")
        c.Send("<head>")
        c.Send("<title>Community Wizard Installation by EvbeZo, Inc.</title>")
        c.Send("<script src=""/scripts/other/install.js"" type=""text/javascript"" language=""JavaScript""></script>")
        c.Send("<style type=""text/css"" media=""all"">")
        c.Send("<!--")
        c.Send("@import url(""/skins/public/styles/install.css"");")
        c.Send("-->")
        c.Send("</style>")

        'Handles IE bug and positions column heights correctly.
        'Conditional IE rules.
        c.Send("<!--[if IE 5]>")
        c.Send("<style type=""text/css"">")
        c.Send("/* IE 5 does not use the standard box model, so the column widths are overidden to render the page correctly. */")
        c.Send("#outerWrapper #contentWrapper #leftColumn1 {")
        c.Send("width: 170px;")
        c.Send("}")
        c.Send("#outerWrapper #contentWrapper #rightColumn1 {")
        c.Send("width: 170px;")
        c.Send("}")
        c.Send("</style>")
        c.Send("<![endif]-->")
        c.Send("<!--[if IE]>")
        c.Send("<style type=""text/css"">")
        c.Send("#outerWrapper #contentWrapper, #outerWrapper #contentWrapper #content {")
        c.Send("zoom: 1;")
        c.Send("}")
        c.Send("</style>")
        c.Send("<![endif]-->")
        'IE 6, 5 PNG bug fix
        c.Send("<!--[if lt IE 7]>")
        c.Send("<style type=""text/css"">")
        c.Send("img, div {")
        c.Send("behavior: url(""/images/admin/iepngfix.htc"");")
        c.Send("}")
        c.Send("</style>")
        c.Send("<![endif]-->")
        c.Send("</head>")

        c.Send("<body>")
        c.Send("<br/><br/>")
        c.Send("<div id=""outerWrapper"">")
        'Header
        c.Send("<div id=""header"">Install Community Wizard by EvbeZo, Inc.</div>")
        c.Send("<div id=""contentWrapper"">")
        'Left Column
        c.Send("<div id=""leftColumn1"">")
        ' Each step gets an id, and only the introduction starts out bold.
        c.Send("<p id=""idIntro"" style=""font-weight:bold;"">1). Introduction</p>")
        c.Send("<p id=""iddbinfo"">2). Database Information</p>")
        c.Send("<p id=""idpersonal"">3). Personal Information</p>")
        c.Send("<p id=""idsmtp"">4). SMTP Server</p>")
        c.Send("<p id=""idactinfo"">5). Activation Information</p>")
        c.Send("<p id=""idinstall"">6). Installing</p>")

        c.Send("</div>")
        ' The content, contentWrapper and outerWrapper divs are left open here. DisplayFooter
        ' closes the first two, then adds the footer inside outerWrapper before closing it.
        c.Send("<div id=""content"">")

        'Check DB is connecting correctly.
        control.TestSQL(1, "SELECT UserID FROM Members")
        ' The test query's result is not used here, so any effect it has comes from clsDBOpen
        ' itself.
        Return c.HTMLsource
    End Function

    Public Function DisplayFooter() As String
        Dim c As New StringBlock
        c.Send("</div>")
        c.Send("</div>")
        c.Send("<div id=""footer"">[ <a href=""http://www.evbezo.example"" target=""_blank"">Visit EvbeZo.example</a> | <a href=""http://www.evbezo.example/activation/default.aspx"" target=""_blank"">Request Demo Activation Key</a> | <a href=""http://www.evbezo.example/portal_software/purchase.aspx"" target=""_blank"">Purchase Now</a> | <a href=""http://www.evbezo.example/contactus.aspx"" target=""_blank"">Contact Us</a> ]</div>")
        c.Send("</div>")
        c.Send("</body>")
        c.Send("</html>")
        'Send all the HTML
        Return c.HTMLsource
    End Function

    'Send some text
    Public Sub send(ByVal strText As String)
        ' Each call ends its text with a CR LF pair.
        context.Response.Write(strText & vbCrLf)
    End Sub

    Public Function fixword(ByVal strtext As String) As String
        Dim strTemp As String
        ' Doubles each single quote so the text can sit inside a single-quoted SQL literal, for
        ' example it's becomes it''s.
        strTemp = Replace(strtext, "'", "''")
        Return strTemp
    End Function

    Public Function LangText(ByVal strText As String) As String
        Return clsEncoding.HTMLDecode(strText)
    End Function

    Public Function ParseXML(ByRef fieldname As String, ByRef apstring As String) As String
        On Error Resume Next
        Dim First As Integer = 0
        Dim Last As Integer = 0
        ' Text comparison makes the tag match case-insensitive, and only the first opening tag is
        ' used.
        First = InStr(1, apstring, "<" & fieldname & ">", CompareMethod.Text)
        ' The search for the closing tag starts at the opening tag, so a closing tag that comes
        ' earlier is skipped.
        Last = InStr(First, apstring, "</" & fieldname & ">", CompareMethod.Text)
        ' With fieldname "a" and apstring "<a>xy</a>", First is 1 and Last is 6. Mid then starts
        ' at 1+1+2=4 and takes 6-1-1-2=2 characters, which gives "xy".
        Return Mid(apstring, First + Len(fieldname) + 2, Last - First - Len(fieldname) - 2)
    End Function

    ''' <summary>
    ''' Function to load all language text from XML.
    ''' </summary>
    ''' <returns>String</returns>
    Public Function Language_Load_XML() As String
        On Error Resume Next
        'Variables
        Dim objDS As New Data.DataSet
        Dim objFSO As New ElnoVik.FSOScript.FileSystemObject
        Dim strFile As String = ""
        Dim strBase As String = ""
        Dim strData As String = ""
        'Check language is set
        If context.Request("Language") <> "" Then
            'Set xml file.
            strBase = System.IO.Path.GetFullPath(context.Request.PhysicalApplicationPath & "skins\public\xml\")
            ' Language=en gives langen.xml in the xml folder. GetFullPath resolves any ".."
            ' segments, so the StartsWith test below compares normalized paths.
            strFile = System.IO.Path.GetFullPath(strBase & "lang" & context.Request("Language") & ".xml")
            'Check file stays in the language folder and exists
            If strBase <> "" AndAlso strFile.StartsWith(strBase, StringComparison.OrdinalIgnoreCase) AndAlso ElnoVik.FSOScript.FileSystemObject.FileExists(strFile) = True Then
                'Load XML from File
                Dim objText As ElnoVik.FSOScript.TextStream = ElnoVik.FSOScript.FileSystemObject.OpenTextFile(strFile, ElnoVik.FSOScript.IOMode.ForReading, True, TriState.False)
                ' Reads the whole file into one string, and the caller stores that string
                ' unparsed.
                strData = objText.ReadAll
                objText.Close()
            End If
        End If
        'Return Data
        Return strData
    End Function

End Class
End Namespace
