' clsFunctions: settings, text, formatting and site values.
Partial Public Class clsFunctions

    ' The class's own connection (the module classes call theirs control).
    Private cDBO As New clsDBOpen
    Private Const SetupItemKey As String = "clsFunctions.SetupXML"
    Private Const PortalSetupItemKey As String = "clsFunctions.PortalSetupXML"
    Private Const LanguageItemKey As String = "clsFunctions.Language."
    Private Shared CurrencySymbols As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared LanguageCache As New Dictionary(Of String, KeyValuePair(Of Date, Dictionary(Of String, String)))(StringComparer.OrdinalIgnoreCase)

    Public Enum enumFormat_Date
        YMD = 6
    End Enum

    '------------------------------------------------------------
    ' DATA VALUES
    '------------------------------------------------------------
    ''' <summary>
    ''' A database value with DBNull and Nothing as Nothing; dates and flags keep their type, numbers come
    ''' as text, since callers compare them with "" and with text.
    ''' </summary>
    Public Function openNull(ByVal objValue As Object) As Object
        If objValue Is Nothing OrElse IsDBNull(objValue) Then Return Nothing
        If TypeOf objValue Is Date OrElse TypeOf objValue Is Boolean Then Return objValue
        Return CStr(objValue)
    End Function

    ''' <summary>A database value as text ("" for DBNull); with bFixWord True quoted for a SQL string literal.</summary>
    Public Function openNull(ByVal objValue As Object, ByVal bFixWord As Boolean) As String
        Dim strValue As String = ""
        If Not (objValue Is Nothing OrElse IsDBNull(objValue)) Then strValue = CStr(objValue)
        If bFixWord Then strValue = FixWord(strValue)
        Return strValue
    End Function

    ''' <summary>True for a bit/number other than 0, "True", "Yes", "On" or "Enable"; DBNull is False.</summary>
    Public Function openBoolean(ByVal objValue As Object) As Boolean
        Dim strValue As String = Trim(openNull(objValue, False))
        If strValue = "" Then Return False
        If IsNumeric(strValue) Then Return Val(strValue) <> 0
        Select Case UCase(strValue)
            Case "TRUE", "YES", "Y", "ON", "ENABLE"
                Return True
        End Select
        Return False
    End Function

    Public Function FixWord(ByVal strText As Object) As String
        ' Doubles each single quote for use inside a SQL string literal, so O'Brien becomes
        ' O''Brien.
        Return openNull(strText, False).Replace("'", "''")
    End Function

    Public Function ParseXML(ByVal fieldname As String, ByVal apstring As Object) As String
        Dim strXML As String = openNull(apstring, False)
        Dim First As Integer = 0
        Dim Last As Integer = 0
        First = InStr(1, strXML, "<" & fieldname & ">", CompareMethod.Text)
        If First = 0 Then Return ""
        Last = InStr(First, strXML, "</" & fieldname & ">", CompareMethod.Text)
        If Last = 0 Then Return ""
        ' Skips the opening tag, which is Len(fieldname) + 2 characters long. For "<a>xy</a>" and
        ' "a": First = 1, Last = 6, start = 4, length = 2, giving "xy". Matching ignores case and
        ' uses only the first opening tag.
        Return Mid(strXML, First + Len(fieldname) + 2, Last - First - Len(fieldname) - 2)
    End Function

    '------------------------------------------------------------
    ' LANGUAGE
    '------------------------------------------------------------
    ''' <summary>
    ''' The text in the site language (with bUserLanguage True, in the language the visitor chose,
    ''' Session("UserLang")), from skins\public\xml\lang&lt;code&gt;.xml:
    ''' &lt;LANGUAGE&gt;&lt;PHRASE&gt;&lt;ORIGINAL&gt;Posted By: ~~1~~&lt;/ORIGINAL&gt;&lt;TRANSLATION&gt;Geplaatst door: ~~1~~&lt;/TRANSLATION&gt;&lt;/PHRASE&gt;...
    ''' Parts between ~~ are values: they are matched as ~~1~~, ~~2~~ ... and put back unchanged.
    ''' Without a translation the text comes back with the ~~ marks removed.
    ''' </summary>
    Public Function LangText(ByVal strText As Object, Optional ByVal bUserLanguage As Boolean = False) As String
        Dim strSource As String = openNull(strText, False)
        Dim strParts() As String = Split(strSource, "~~")
        Dim strKey As String = ""
        Dim strLang As String = ""
        Dim strResult As String = Nothing
        Dim i As Integer

        For i = 0 To UBound(strParts)
            strKey &= IIf(i Mod 2 = 1, "~~" & ((i + 1) \ 2) & "~~", strParts(i))
        Next

        If bUserLanguage AndAlso HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then
            strLang = openNull(HttpContext.Current.Session("UserLang"), False)
        End If
        If strLang = "" Then strLang = GetSiteLanguage()

        Dim objItems As IDictionary = Request_Items()
        Dim objPhrases As Dictionary(Of String, String)
        If objItems IsNot Nothing AndAlso objItems.Contains(LanguageItemKey & strLang) Then
            objPhrases = CType(objItems(LanguageItemKey & strLang), Dictionary(Of String, String))
        Else
            objPhrases = Language_Phrases(strLang)
            If objItems IsNot Nothing Then objItems(LanguageItemKey & strLang) = objPhrases
        End If
        If objPhrases.TryGetValue(strSource, strResult) OrElse objPhrases.TryGetValue(strKey, strResult) Then
            strResult = clsEncoding.HTMLDecode(strResult)
            For i = UBound(strParts) - 1 + (UBound(strParts) Mod 2) To 1 Step -2
                strResult = Replace(strResult, "~~" & ((i + 1) \ 2) & "~~", strParts(i))
            Next
            Return strResult
        End If

        Return Join(strParts, "")
    End Function

    ''' <summary>The phrases of one language file, read again when the file changes.</summary>
    Private Function Language_Phrases(ByVal strLang As String) As Dictionary(Of String, String)
        Dim objPhrases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim strBase As String = LocalPath(GetDirValue("SkinsDir", False) & "public\xml\")
        Dim strFile As String

        If strLang = "" Then Return objPhrases
        strFile = Path.GetFullPath(strBase & "lang" & strLang & ".xml")
        ' The file must stay in the language folder: the code may come from the visitor.
        If Not strFile.StartsWith(Path.GetFullPath(strBase), StringComparison.OrdinalIgnoreCase) OrElse Not File.Exists(strFile) Then Return objPhrases

        SyncLock LanguageCache
            Dim objCached As KeyValuePair(Of Date, Dictionary(Of String, String))
            If LanguageCache.TryGetValue(strFile, objCached) AndAlso objCached.Key = File.GetLastWriteTimeUtc(strFile) Then Return objCached.Value
        End SyncLock

        Dim objXML As New XmlDocument
        objXML.Load(strFile)
        For Each objNode As XmlNode In objXML.SelectNodes("//PHRASE")
            If objNode("ORIGINAL") IsNot Nothing AndAlso objNode("TRANSLATION") IsNot Nothing Then
                objPhrases(objNode("ORIGINAL").InnerText) = objNode("TRANSLATION").InnerText
            End If
        Next

        SyncLock LanguageCache
            LanguageCache(strFile) = New KeyValuePair(Of Date, Dictionary(Of String, String))(File.GetLastWriteTimeUtc(strFile), objPhrases)
        End SyncLock
        Return objPhrases
    End Function

    '------------------------------------------------------------
    ' SETTINGS
    '------------------------------------------------------------
    ''' <summary>
    ''' A module setting from the SETUP script (table Scripts, one &lt;MODULEnnn&gt; element per
    ''' module). A key the module element lacks is looked up in the whole script, then in
    ''' Settings_Default_XML. Values come back as stored, HTML-encoded (callers that need plain
    ''' text decode them).
    ''' </summary>
    Public Function Setup(ByVal lngModuleID As Object, ByVal strKey As String) As String
        Dim strXML As String = Setup_XML()
        Dim strModule As String = ParseXML("MODULE" & Val(lngModuleID), strXML)

        If InStr(1, strModule, "<" & strKey & ">", CompareMethod.Text) > 0 Then
            Return ParseXML(strKey, strModule)
        ElseIf InStr(1, strXML, "<" & strKey & ">", CompareMethod.Text) > 0 Then
            Return ParseXML(strKey, strXML)
        End If
        Return ParseXML(strKey, Settings_Default_XML)
    End Function

    ''' <summary>The SETUP script, read once per request.</summary>
    Private Function Setup_XML() As String
        Dim objItems As IDictionary = Request_Items()
        If objItems IsNot Nothing AndAlso objItems.Contains(SetupItemKey) Then Return CStr(objItems(SetupItemKey))

        Dim strXML As String = Load_Script("SETUP")
        If objItems IsNot Nothing Then objItems(SetupItemKey) = strXML
        Return strXML
    End Function

    ''' <summary>A setting of the current portal from its SETTINGS script (table PortalScripts), as stored.</summary>
    Public Function PortalSetup(ByVal strKey As String) As String
        Dim objItems As IDictionary = Request_Items()
        Dim strItem As String = PortalSetupItemKey & intPortalID
        Dim strXML As String

        If objItems IsNot Nothing AndAlso objItems.Contains(strItem) Then
            strXML = CStr(objItems(strItem))
        Else
            strXML = ""
            Dim objData As DataSet = cDBO.ExecuteSQL(1, "SELECT ScriptText FROM PortalScripts WHERE PortalID='" & intPortalID & "' AND ScriptType='SETTINGS'")
            If objData IsNot Nothing AndAlso objData.Tables.Count > 0 AndAlso objData.Tables(0).Rows.Count > 0 Then
                strXML = openNull(objData.Tables(0).Rows(0)("ScriptText"), False)
            End If
            If objData IsNot Nothing Then objData.Dispose()
            If objItems IsNot Nothing Then objItems(strItem) = strXML
        End If

        Return ParseXML(strKey, strXML)
    End Function

    ''' <summary>Default values of the site-wide settings, as the installer writes them.</summary>
    Public ReadOnly Property Settings_Default_XML As String
        Get
            Dim S As New StringBlock
            S.Send("<ROOTLEVEL>")
            S.Send("<MODULE991><AdminFullName></AdminFullName><AdminEmailAddress></AdminEmailAddress><CompanyName>Company Name</CompanyName><CompanySlogan>Your Company Slogan</CompanySlogan></MODULE991>")
            S.Send("<MODULE992><WebSiteName>Website Name</WebSiteName><CurrencyCode>USD</CurrencyCode><BadWordFilter>fucking,fuckin,fucker,fuck,asshole,ass,bitch</BadWordFilter>" &
                   "<RecPerAPage>20</RecPerAPage><MaxImageSize>256</MaxImageSize><SiteLang>EN-US</SiteLang><FCURDEC>Yes</FCURDEC><ENABLEISAPI>No</ENABLEISAPI>" &
                   "<CatCount>Yes</CatCount><TimeOffset>0</TimeOffset><CatLowestLvl>Yes</CatLowestLvl></MODULE992>")
            S.Send("<MODULE993><Menu1Text>Top Menu</Menu1Text><Menu2Text>Recerved Menu 1</Menu2Text><Menu3Text>Member Menu</Menu3Text><Menu4Text>Recerved Menu 2</Menu4Text>" &
                   "<Menu5Text>Recerved Menu 3</Menu5Text><Menu6Text>Recerved Menu 4</Menu6Text><Menu7Text>Bottom Menu</Menu7Text><TempCols>1</TempCols></MODULE993>")
            S.Send("<MODULE994><AskGender>Yes</AskGender><ReqGender>No</ReqGender><AskPhoneNumber>Yes</AskPhoneNumber><ReqPhoneNumber>No</ReqPhoneNumber><AskBirthDate>Yes</AskBirthDate><ReqBirthDate>No</ReqBirthDate></MODULE994>")
            S.Send("<MODULE997><StartupClass>4</StartupClass><SignupVerify>Yes</SignupVerify><SignupAge>13</SignupAge><LoginEmail>No</LoginEmail><VerImgFore>black</VerImgFore><VerImgBack>white</VerImgBack></MODULE997>")
            S.Send("</ROOTLEVEL>")
            Return S.HTMLsource
        End Get
    End Property

    ''' <summary>Replaces the site-wide script of a type in table Scripts.</summary>
    Public Sub Scripts_Save(ByVal strScriptType As String, ByVal strScriptText As String, ByVal strDescription As String, Optional ByVal strModuleIDs As String = "", Optional ByVal strCatIDs As String = "", Optional ByVal strUserID As String = "", Optional ByVal strPortalIDs As String = "")
        If strModuleIDs = "" Then strModuleIDs = "|0|"
        If strCatIDs = "" Then strCatIDs = "|0|"
        If strUserID = "" Then strUserID = "0"
        If strPortalIDs = "" Then strPortalIDs = "|0|"
        cDBO.ExecuteSQL(0, "DELETE FROM Scripts WHERE ScriptType='" & FixWord(strScriptType) & "' AND UserID='" & FixWord(strUserID) & "'")
        cDBO.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,ScriptText,DatePosted,Description) VALUES('" & FixWord(strModuleIDs) & "','" & FixWord(strCatIDs) & "','" & FixWord(strUserID) & "','" & FixWord(strPortalIDs) & "','" & FixWord(strScriptType) & "','" & FixWord(strScriptText) & "','" & Format_Date(Now(), 6, 0) & "','" & FixWord(strDescription) & "')")
        Cache_Remove()
    End Sub

    ''' <summary>The site-wide script of a type from table Scripts ("" when there is none).</summary>
    Public Function Load_Script(ByVal strScriptType As String) As String
        Dim strText As String = ""
        Dim objData As DataSet = cDBO.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='" & FixWord(strScriptType) & "' AND UserID='0'")
        If objData IsNot Nothing AndAlso objData.Tables.Count > 0 AndAlso objData.Tables(0).Rows.Count > 0 Then
            strText = openNull(objData.Tables(0).Rows(0)("ScriptText"), False)
        End If
        If objData IsNot Nothing Then objData.Dispose()
        Return strText
    End Function

    ''' <summary>Forgets the settings read in this request and the language files read so far.</summary>
    Public Sub Cache_Remove()
        Dim objItems As IDictionary = Request_Items()
        If objItems IsNot Nothing Then
            Dim objKeys As New List(Of Object)
            For Each objKey As Object In objItems.Keys
                If TypeOf objKey Is String AndAlso (CStr(objKey).StartsWith(SetupItemKey) OrElse CStr(objKey).StartsWith(PortalSetupItemKey) OrElse CStr(objKey).StartsWith(LanguageItemKey)) Then objKeys.Add(objKey)
            Next
            For Each objKey As Object In objKeys
                objItems.Remove(objKey)
            Next
        End If
        SyncLock LanguageCache
            LanguageCache.Clear()
        End SyncLock
    End Sub

    Private Function Request_Items() As IDictionary
        If HttpContext.Current Is Nothing Then Return Nothing
        Return HttpContext.Current.Items
    End Function

    '------------------------------------------------------------
    ' SITE VALUES
    '------------------------------------------------------------
    ''' <summary>
    ''' A site folder: ImageDir, MemberDir (MembersDir), SkinsDir, PortalsDir, LibraryDir or
    ''' AttachmentDir, as the physical path from web.config's appSettings (False; falling back to
    ''' the folder under the site root) or as its URL (True). Both end with a separator.
    ''' </summary>
    Public Function GetDirValue(ByVal strDir As String, Optional ByVal bURL As Boolean = False) As String
        Dim strFolder As String
        Select Case LCase(strDir)
            Case "imagedir" : strFolder = "images"
            Case "memberdir", "membersdir" : strDir = "MemberDir" : strFolder = "members"
            Case "skinsdir" : strFolder = "skins"
            Case "portalsdir" : strFolder = "portals"
            Case "librarydir" : strFolder = "library"
            Case "attachmentdir" : strFolder = "attachments"
            Case Else
                ' Other keys (the upload form posts its folder's key) are web.config's own, or the images folder.
                strFolder = "images"
                If bURL OrElse System.Configuration.ConfigurationManager.AppSettings(strDir) = "" Then strDir = "ImageDir"
        End Select

        If bURL Then Return "/" & strFolder & "/"

        Dim strPath As String = System.Configuration.ConfigurationManager.AppSettings(strDir)
        If strPath = "" Then strPath = Site_Root() & strFolder & "\"
        If Not strPath.EndsWith("\") AndAlso Not strPath.EndsWith("/") Then strPath &= "\"
        Return LocalPath(strPath)
    End Function

    Private Function Site_Root() As String
        Dim strRoot As String = HttpRuntime.AppDomainAppPath
        If strRoot = "" Then strRoot = AppDomain.CurrentDomain.BaseDirectory
        If Not strRoot.EndsWith("\") AndAlso Not strRoot.EndsWith("/") Then strRoot &= "\"
        Return strRoot
    End Function

    ''' <summary>A path written with "\" as this host's file system spells it.</summary>
    Private Function LocalPath(ByVal strPath As String) As String
        Return strPath.Replace("\"c, Path.DirectorySeparatorChar)
    End Function

    ''' <summary>"http://host[:port]" of this request; with bRequestScheme True "https://" when the request came that way.</summary>
    Public Function GetMasterDomain(Optional ByVal bRequestScheme As Boolean = False) As String
        Dim objURL As Uri = HttpContext.Current.Request.Url
        Dim strScheme As String = IIf(bRequestScheme, objURL.Scheme, "http")
        Return strScheme & "://" & objURL.Host & IIf(objURL.IsDefaultPort, "", ":" & objURL.Port)
    End Function

    ''' <summary>The address of the current site, ending in "/": the portal's own domain, its folder, or the master site.</summary>
    Public Function GetSiteDomain() As String
        If intPortalID > 0 Then
            Dim strDomain As String = ""
            Dim objData As DataSet = cDBO.ExecuteSQL(1, "SELECT DomainName FROM Portals WHERE PortalID='" & intPortalID & "'")
            If objData IsNot Nothing AndAlso objData.Tables.Count > 0 AndAlso objData.Tables(0).Rows.Count > 0 Then
                strDomain = Trim(openNull(objData.Tables(0).Rows(0)("DomainName"), False))
            End If
            If objData IsNot Nothing Then objData.Dispose()
            If strDomain <> "" Then Return IIf(InStr(strDomain, "://") > 0, "", "http://") & strDomain.TrimEnd("/"c) & "/"
            Return GetMasterDomain(False) & "/portals/" & intPortalID & "/"
        End If
        Return GetMasterDomain(False) & "/"
    End Function

    Public Function GetSiteName() As String
        Return Setup(992, "WebSiteName")
    End Function

    ''' <summary>The site language code in capitals (EN-US, NL-NL ...): the portal's, else the site's.</summary>
    Public Function GetSiteLanguage() As String
        Dim strLang As String = ""
        If intPortalID > 0 Then strLang = PortalSetup("SITELANG")
        If strLang = "" Then strLang = Setup(992, "SiteLang")
        Return UCase(Trim(strLang))
    End Function

    Private Function Site_Culture() As CultureInfo
        Try
            Return CultureInfo.CreateSpecificCulture(GetSiteLanguage())
        Catch ex As ArgumentException
            Return CultureInfo.GetCultureInfo("en-US")
        End Try
    End Function

    ''' <summary>True when the site language writes dates month first (as CDate reads them).</summary>
    Public ReadOnly Property isUSDate As Boolean
        Get
            Return UCase(Site_Culture.DateTimeFormat.ShortDatePattern).StartsWith("M")
        End Get
    End Property

    ''' <summary>The site's date order for the calendar script, e.g. %m/%d/%Y or %d-%m-%Y.</summary>
    Public ReadOnly Property GetDateFormat As String
        Get
            Dim strSep As String = Site_Culture.DateTimeFormat.DateSeparator
            If isUSDate Then Return "%m" & strSep & "%d" & strSep & "%Y"
            If UCase(Site_Culture.DateTimeFormat.ShortDatePattern).StartsWith("Y") Then Return "%Y" & strSep & "%m" & strSep & "%d"
            Return "%d" & strSep & "%m" & strSep & "%Y"
        End Get
    End Property

    '------------------------------------------------------------
    ' FORMATS
    '------------------------------------------------------------
    ''' <summary>
    ''' A date as text. intFormat: 1 date, 2 or 6 (enumFormat_Date.YMD) date and time, 3 long date,
    ''' 4 time. intTime 1 shows it to a reader: in the site language, moved by the site's
    ''' TimeOffset hours; otherwise the sortable form the database takes (yyyy-MM-dd HH:mm:ss).
    ''' A value that is no date comes back as it is.
    ''' </summary>
    Public Function Format_Date(ByVal objDate As Object, Optional ByVal intFormat As Object = 1, Optional ByVal intTime As Object = 0) As Object
        Dim strValue As String = openNull(objDate, False)
        Dim dtDate As Date
        Dim bDisplay As Boolean = (Val(intTime) = 1)

        If TypeOf objDate Is Date Then
            dtDate = CDate(objDate)
        ElseIf IsDate(strValue) Then
            dtDate = CDate(strValue)
        Else
            Return strValue
        End If

        If bDisplay Then
            dtDate = dtDate.AddHours(Val(Setup(992, "TimeOffset")))
            Select Case Val(intFormat)
                Case 2, 6 : Return dtDate.ToString("g", Site_Culture)
                Case 3 : Return dtDate.ToString("D", Site_Culture)
                Case 4 : Return dtDate.ToString("t", Site_Culture)
                Case Else : Return dtDate.ToString("d", Site_Culture)
            End Select
        End If

        Select Case Val(intFormat)
            Case 2, 6 : Return dtDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            Case 4 : Return dtDate.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
            Case Else : Return dtDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Select
    End Function

    ''' <summary>A number from a value or text (currency signs and group separators allowed), to the cent, a half cent up; 0 when none.</summary>
    Public Function Format_Double(ByVal objValue As Object) As Double
        Dim strValue As String = Trim(openNull(objValue, False))
        Dim dblValue As Double = 0
        If TypeOf objValue Is Double OrElse TypeOf objValue Is Decimal OrElse TypeOf objValue Is Integer OrElse TypeOf objValue Is Long OrElse TypeOf objValue Is Single Then
            dblValue = CDbl(objValue)
        Else
            strValue = System.Text.RegularExpressions.Regex.Replace(strValue, "[^0-9,.\-]", "")
            If Not Double.TryParse(strValue, NumberStyles.Number, CultureInfo.InvariantCulture, dblValue) Then
                Double.TryParse(strValue, NumberStyles.Number, CultureInfo.CurrentCulture, dblValue)
            End If
        End If
        Return CDbl(Math.Round(CDec(dblValue), 2, MidpointRounding.AwayFromZero))
    End Function

    ''' <summary>An amount in the site's currency (CurrencyCode), with two decimals when FCURDEC is Yes.</summary>
    Public Function Format_Currency(ByVal objValue As Object) As String
        Dim dblValue As Double = Format_Double(objValue)
        Dim strCode As String = UCase(Trim(Setup(992, "CurrencyCode")))
        Dim objCulture As CultureInfo = Site_Culture()
        Dim strSymbol As String = strCode

        If strCode = "" OrElse (objCulture.Name <> "" AndAlso New RegionInfo(objCulture.Name).ISOCurrencySymbol = strCode) Then
            strSymbol = objCulture.NumberFormat.CurrencySymbol
        Else
            SyncLock CurrencySymbols
                If CurrencySymbols.Count = 0 Then
                    For Each objOther As CultureInfo In CultureInfo.GetCultures(CultureTypes.SpecificCultures)
                        Dim strISO As String = New RegionInfo(objOther.Name).ISOCurrencySymbol
                        If Not CurrencySymbols.ContainsKey(strISO) Then CurrencySymbols(strISO) = objOther.NumberFormat.CurrencySymbol
                    Next
                End If
                If CurrencySymbols.ContainsKey(strCode) Then strSymbol = CurrencySymbols(strCode)
            End SyncLock
        End If

        Return IIf(dblValue < 0, "-", "") & strSymbol & Math.Abs(dblValue).ToString(IIf(Setup(992, "FCURDEC") = "No", "#,##0.##", "#,##0.00"), objCulture)
    End Function

    ''' <summary>A phone number as digits only, for dialling.</summary>
    Public Function Format_Phone(ByVal strPhone As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(openNull(strPhone, False), "[^0-9]", "")
    End Function

    ''' <summary>How long ago a date was, in the largest whole unit: "3 days", "1 hour" ...</summary>
    Public Function Time_Long_Difference(ByVal objDate As Object) As String
        Dim strValue As String = openNull(objDate, False)
        If Not IsDate(strValue) Then Return ""
        Dim lngSeconds As Long = DateDiff(DateInterval.Second, CDate(strValue), Now())
        Dim lngUnits() As Long = {31536000, 2592000, 604800, 86400, 3600, 60, 1}
        Dim strUnits() As String = {"year", "month", "week", "day", "hour", "minute", "second"}
        Dim i As Integer
        If lngSeconds < 0 Then lngSeconds = 0
        For i = 0 To UBound(lngUnits)
            If lngSeconds >= lngUnits(i) OrElse i = UBound(lngUnits) Then
                Dim lngCount As Long = lngSeconds \ lngUnits(i)
                Return LangText("~~" & lngCount & "~~ " & strUnits(i) & IIf(lngCount = 1, "", "s"), True)
            End If
        Next
        Return ""
    End Function

    '------------------------------------------------------------
    ' TEXT
    '------------------------------------------------------------
    ''' <summary>The text without HTML tags, comments and scripts, entities decoded.</summary>
    Public Function RemoveHTML(ByVal objText As Object) As String
        Dim strText As String = openNull(objText, False)
        strText = System.Text.RegularExpressions.Regex.Replace(strText, "<(script|style)[^>]*>.*?</\1\s*>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
        strText = System.Text.RegularExpressions.Regex.Replace(strText, "<!--.*?-->", "", System.Text.RegularExpressions.RegexOptions.Singleline)
        strText = System.Text.RegularExpressions.Regex.Replace(strText, "<[^>]*>", "")
        Return clsEncoding.HTMLDecode(strText)
    End Function

    ''' <summary>Only letters, digits and "_" remain: a name safe for a file or a script variable.</summary>
    Public Function ReplaceSpecial(ByVal strText As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(openNull(strText, False), "[^A-Za-z0-9_]", "")
    End Function

    ''' <summary>Smiley codes in a message become the face images in ImageDir\faces.</summary>
    Public Function CleanFaces(ByVal objText As Object) As String
        Dim strText As String = openNull(objText, False)
        ' The codes and images of the chat's face picker (clsTeleconference).
        Dim strCodes() As String = {"[:)]", "[:D]", "[8D]", "[:I]", "[:p]", "[}:)]", "[;)]", "[:o)]", "[B)]", "[8]", "[:(]", "[8)]", "[:0]", "[:(!]", "[xx(]", "[|)]", "[:X]", "[^]", "[V]", "[?]"}
        Dim strFaces() As String = {"smile", "big", "cool", "blush", "tongue", "evil", "wink", "clown", "blackeye", "8ball", "sad", "shy", "shock", "angry", "dead", "sleepy", "kisses", "approve", "disapprove", "question"}
        Dim i As Integer
        For i = 0 To UBound(strCodes)
            strText = Replace(strText, strCodes(i), "<img src=""" & GetDirValue("ImageDir", True) & "admin/" & strFaces(i) & ".gif"" alt=""" & strFaces(i) & """ border=""0"" />", 1, -1, CompareMethod.Text)
        Next
        Return strText
    End Function

    ''' <summary>Whole words of the site's BadWordFilter list become asterisks.</summary>
    Public Function Replace_Bad_Words(ByVal strText As String) As String
        Dim strResult As String = openNull(strText, False)
        For Each strWord As String In Split(Setup(992, "BadWordFilter"), ",")
            strWord = Trim(strWord)
            If strWord <> "" Then
                strResult = System.Text.RegularExpressions.Regex.Replace(strResult, "\b" & System.Text.RegularExpressions.Regex.Escape(strWord) & "\b", New String("*"c, Len(strWord)), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            End If
        Next
        Return strResult
    End Function

    ''' <summary>intCount different random whole numbers from intLow to intHigh, joined by ",".</summary>
    Public Function RandomNumberMultiple(ByVal intHigh As Integer, ByVal intLow As Integer, ByVal intCount As Integer) As String
        Dim objNumbers As New List(Of Integer)
        Dim objRandom As New Random()
        Dim i As Integer
        For i = intLow To intHigh
            objNumbers.Add(i)
        Next
        Dim strResult As New List(Of String)
        Do While strResult.Count < intCount AndAlso objNumbers.Count > 0
            i = objRandom.Next(objNumbers.Count)
            strResult.Add(CStr(objNumbers(i)))
            objNumbers.RemoveAt(i)
        Loop
        Return Join(strResult.ToArray(), ",")
    End Function

    '------------------------------------------------------------
    ' MODULES, PAGES, PORTALS, ZONES
    '------------------------------------------------------------
    ''' <summary>A module's link text; with bPortal True the current portal's own link text first.</summary>
    Public Function Get_Mod_Name(ByVal lngModuleID As Object, Optional ByVal bPortal As Boolean = False) As String
        Dim objData As DataSet
        Dim strName As String = ""
        If bPortal AndAlso intPortalID > 0 Then
            objData = cDBO.ExecuteSQL(1, "SELECT LinkText FROM PortalPages WHERE PortalID='" & intPortalID & "' AND PageID='" & Val(lngModuleID) & "'")
            If objData IsNot Nothing AndAlso objData.Tables(0).Rows.Count > 0 Then strName = openNull(objData.Tables(0).Rows(0)("LinkText"), False)
        End If
        If strName = "" Then
            objData = cDBO.ExecuteSQL(1, "SELECT LinkText FROM ModulesNPages WHERE ModuleID > 0 AND ModuleID='" & Val(lngModuleID) & "' ORDER BY ID")
            If objData IsNot Nothing AndAlso objData.Tables(0).Rows.Count > 0 Then strName = openNull(objData.Tables(0).Rows(0)("LinkText"), False)
        End If
        Return strName
    End Function

    ''' <summary>The module ids a feature serves (the modules whose classes call it).</summary>
    Public Function Module_Group_IDs(ByVal strGroup As String) As String
        Select Case LCase(strGroup)
            Case "categories" : Return "5,9,10,12,19,20,31,35,36,37,41,44,52,60,62,65"
            Case "customfields" : Return "7,18,19,20,29,31,32,33,35,41,44,62,63,64,995"
            Case "approval" : Return "10,18,19,20,32,33,35,52,63,65"
            Case "additional" : Return "49,35,31,61,20,44,37,46,9,13,14,57,40,56,48,19,27,18,47,28,52,60,51,32,43,50,45,7,36,55"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' The installed modules of a group as a comma list: strReturn "IDs" gives the module ids,
    ''' anything else ("Names", "ModuleName") their link texts, in the same order. "Baseline" is
    ''' every module below 100 that is not sold as "Additional".
    ''' </summary>
    Public Function GetModuleArray(ByVal strGroup As String, ByVal strReturn As String) As String
        Dim strSQL As String = "SELECT ModuleID,LinkText FROM ModulesNPages WHERE "
        If LCase(strGroup) = "baseline" Then
            strSQL &= "ModuleID > 0 AND ModuleID < 100 AND ModuleID NOT IN (" & Module_Group_IDs("Additional") & ")"
        Else
            strSQL &= "ModuleID IN (" & IIf(Module_Group_IDs(strGroup) = "", "-1", Module_Group_IDs(strGroup)) & ")"
        End If
        Dim objData As DataSet = cDBO.ExecuteSQL(1, strSQL & " ORDER BY LinkText")
        Dim objSeen As New List(Of String)
        Dim objValues As New List(Of String)
        If objData IsNot Nothing AndAlso objData.Tables.Count > 0 Then
            For Each objRow As DataRow In objData.Tables(0).Rows
                Dim strID As String = CStr(Val(openNull(objRow("ModuleID"), False)))
                If Not objSeen.Contains(strID) Then
                    objSeen.Add(strID)
                    objValues.Add(IIf(LCase(strReturn) = "ids", strID, Replace(openNull(objRow("LinkText"), False), ",", " ")))
                End If
            Next
            objData.Dispose()
        End If
        Return Join(objValues.ToArray(), ",")
    End Function

    ''' <summary>A multiple choice list: posts the chosen "|id|" values, comma separated, as strField.</summary>
    Private Function Multi_Select(ByVal strField As String, ByVal strSelected As String, ByVal strForm As String, ByVal objIDs As List(Of String), ByVal objNames As List(Of String)) As String
        Dim S As New StringBlock
        Dim i As Integer
        S.Send("<select name=""" & strField & """ id=""" & strField & """ multiple=""multiple"" size=""" & Math.Min(Math.Max(objIDs.Count, 2), 8) & """ class=""Dropdown"" style=""width:250px"">")
        For i = 0 To objIDs.Count - 1
            S.Send("<option value=""|" & objIDs(i) & "|""" & IIf(InStr(1, strSelected, "|" & objIDs(i) & "|", CompareMethod.Text) > 0, " selected=""selected""", "") & ">" & clsEncoding.HTMLEncode(objNames(i)) & "</option>")
        Next
        S.Send("</select><br/>")
        S.Send("<a href=""javascript:void(0)"" onclick=""for(var i=0;i<document." & strForm & "." & strField & ".options.length;i++){document." & strForm & "." & strField & ".options[i].selected=true;}"">" & LangText("Select All", True) & "</a>")
        Return S.HTMLsource
    End Function

    Private Function Multi_Select_SQL(ByVal strField As String, ByVal strSelected As String, ByVal strForm As String, ByVal strSQL As String, Optional ByVal strFirstID As String = "", Optional ByVal strFirstName As String = "") As String
        Dim objIDs As New List(Of String)
        Dim objNames As New List(Of String)
        If strFirstName <> "" Then objIDs.Add(strFirstID) : objNames.Add(strFirstName)
        Dim objData As DataSet = cDBO.ExecuteSQL(1, strSQL)
        If objData IsNot Nothing AndAlso objData.Tables.Count > 0 Then
            For Each objRow As DataRow In objData.Tables(0).Rows
                objIDs.Add(openNull(objRow(0), False))
                objNames.Add(openNull(objRow(1), False))
            Next
            objData.Dispose()
        End If
        Return Multi_Select(strField, strSelected, strForm, objIDs, objNames)
    End Function

    ''' <summary>The modules of a group to choose from, posted as ModuleIDs.</summary>
    Public Function GetModuleList(ByVal strGroup As String, ByVal strSelected As String, ByVal strForm As String) As String
        Dim objIDs As New List(Of String)(Split(GetModuleArray(strGroup, "IDs"), ","))
        Dim objNames As New List(Of String)(Split(GetModuleArray(strGroup, "Names"), ","))
        If objIDs.Count = 1 AndAlso objIDs(0) = "" Then objIDs.Clear() : objNames.Clear()
        Return Multi_Select("ModuleIDs", strSelected, strForm, objIDs, objNames)
    End Function

    ''' <summary>
    ''' The pages to choose from, posted as SelPageIDs: with bUserPages the site's own pages
    ''' (UserPageName), with bModules the module pages.
    ''' </summary>
    Public Function GetPagesList(ByVal strSelected As String, ByVal strForm As String, Optional ByVal bUserPages As Boolean = True, Optional ByVal bModules As Boolean = True) As String
        Dim strWhere As String = "Activated='1'"
        If bUserPages And Not bModules Then strWhere &= " AND PageID >= 200"
        If bModules And Not bUserPages Then strWhere &= " AND PageID < 200"
        Return Multi_Select_SQL("SelPageIDs", strSelected, strForm, "SELECT PageID,LinkText FROM ModulesNPages WHERE " & strWhere & " ORDER BY LinkText")
    End Function

    ''' <summary>The portals to choose from, posted as PortalIDs; with bMaster the master portal (0) first.</summary>
    Public Function GetPortalList(ByVal strSelected As String, Optional ByVal strForm As String = "", Optional ByVal bMaster As Boolean = False) As String
        Return Multi_Select_SQL("PortalIDs", strSelected, strForm, "SELECT PortalID,PortalTitle FROM Portals ORDER BY PortalTitle", "0", IIf(bMaster, LangText("Master Portal", True), ""))
    End Function

    ''' <summary>The advertising zones to choose from, posted as SelZonesIDs.</summary>
    Public Function GetZoneList(ByVal strSelected As String, ByVal strForm As String) As String
        Return Multi_Select_SQL("SelZonesIDs", strSelected, strForm, "SELECT ZoneID,ZoneName FROM TargetZones ORDER BY ZoneName")
    End Function

    '------------------------------------------------------------
    ' FRIENDLY URLS (table ISAPI)
    '------------------------------------------------------------
    ''' <summary>Where the current portal's friendly URLs start: "/", "/name/" or "/portals/N/".</summary>
    Public ReadOnly Property sPortalISAPI As String
        Get
            If intPortalID = 0 Then Return "/"
            Dim strName As String = ""
            Dim objData As DataSet = cDBO.ExecuteSQL(1, "SELECT ISAPIURL FROM ISAPI WHERE UniqueID='" & intPortalID & "' AND ModuleID='60' AND ViewPage='0'")
            If objData IsNot Nothing AndAlso objData.Tables(0).Rows.Count > 0 Then strName = openNull(objData.Tables(0).Rows(0)("ISAPIURL"), False)
            If strName <> "" Then Return "/" & LCase(strName) & "/"
            Return "/portals/" & intPortalID & "/"
        End Get
    End Property

    ''' <summary>A select column "(...) AS ISAPIURL" giving a record's friendly name; with bPortal only the current portal's; intViewPage 1 a portal page's (module 60).</summary>
    Public Function ISAPI_SQL_Select(ByVal strIDColumn As String, Optional ByVal lngModuleID As Long = 0, Optional ByVal bPortal As Boolean = False, Optional ByVal intViewPage As Integer = 0) As String
        Return "(SELECT TOP 1 ISAPIURL FROM ISAPI WHERE ISAPI.UniqueID=" & strIDColumn & " AND ISAPI.ModuleID='" & lngModuleID & "' AND ISAPI.ViewPage='" & intViewPage & "'" & IIf(bPortal, " AND ISAPI.PortalID='" & intPortalID & "'", "") & ") AS ISAPIURL"
    End Function

    ''' <summary>
    ''' Stores the friendly name of a record, the one typed in its form's ISAPIURL field, else made
    ''' from its title: module 0 a site page (a module's own page, whose form has no such field,
    ''' gets none), 60 a portal (intViewPage 1: a portal page), 35 an article, other modules a category.
    ''' </summary>
    Public Sub ISAPI_Save_Record(ByVal lngModuleID As Long, ByVal objUniqueID As Object, Optional ByVal intViewPage As Integer = 0, Optional ByVal lngPortalID As Long = 0)
        Dim strID As String = FixWord(objUniqueID)
        Dim strSQL As String
        Select Case lngModuleID
            Case 0 : strSQL = "SELECT LinkText FROM ModulesNPages WHERE ID='" & strID & "'"
            Case 60 : strSQL = IIf(intViewPage = 1, "SELECT LinkText FROM PortalPages WHERE ID='" & strID & "'", "SELECT PortalTitle FROM Portals WHERE PortalID='" & strID & "'")
            Case 35 : strSQL = "SELECT Headline FROM Articles WHERE ArticleID='" & strID & "'"
            Case Else : strSQL = "SELECT CategoryName FROM Categories WHERE CatID='" & strID & "'"
        End Select

        Dim strTitle As String = ""
        Dim objData As DataSet = cDBO.ExecuteSQL(1, strSQL)
        If (objData Is Nothing OrElse objData.Tables(0).Rows.Count = 0) AndAlso lngModuleID = 35 Then
            objData = cDBO.ExecuteSQL(1, "SELECT CategoryName FROM Categories WHERE CatID='" & strID & "'")
        End If
        If objData IsNot Nothing AndAlso objData.Tables(0).Rows.Count > 0 Then strTitle = openNull(objData.Tables(0).Rows(0)(0), False)

        Dim strTyped As String = If(HttpContext.Current Is Nothing, Nothing, HttpContext.Current.Request("ISAPIURL"))
        If strTyped <> "" Then strTitle = strTyped
        If strTyped Is Nothing AndAlso lngModuleID = 0 Then
            ISAPI_Delete_Record(lngModuleID, openNull(objUniqueID, False))
            Exit Sub
        End If
        Dim strName As String = Trim(System.Text.RegularExpressions.Regex.Replace(LCase(RemoveHTML(strTitle)), "[^a-z0-9]+", "-").Trim("-"c))
        If strName = "" Then strName = ReplaceSpecial(openNull(objUniqueID, False))

        ISAPI_Delete_Record(lngModuleID, openNull(objUniqueID, False), intViewPage)
        cDBO.ExecuteSQL(0, "INSERT INTO ISAPI (UniqueID,ISAPIURL,ModuleID,PortalID,ViewPage) VALUES('" & strID & "','" & FixWord(strName) & "','" & lngModuleID & "','" & IIf(intViewPage = 1, intPortalID, lngPortalID) & "','" & intViewPage & "')")
    End Sub

    ''' <summary>Deletes the friendly name of a record (module 60: a portal, intViewPage 1: a portal page).</summary>
    Public Sub ISAPI_Delete_Record(ByVal lngModuleID As Long, ByVal strUniqueID As String, Optional ByVal intViewPage As Integer = 0)
        cDBO.ExecuteSQL(0, "DELETE FROM ISAPI WHERE ModuleID='" & lngModuleID & "' AND UniqueID='" & FixWord(strUniqueID) & "' AND ViewPage=@p0", intViewPage)
    End Sub

    '------------------------------------------------------------
    ' RSS
    '------------------------------------------------------------
    ''' <summary>The items of the RSS feed at strURL as a list of links with their descriptions.</summary>
    Public Function RSS_Feed_Read(ByVal strURL As String) As String
        Dim S As New StringBlock
        Dim objXML As New XmlDocument
        Try
            Using objClient As New System.Net.WebClient()
                objClient.Encoding = System.Text.Encoding.UTF8
                objXML.LoadXml(objClient.DownloadString(strURL))
            End Using
        Catch ex As Exception When TypeOf ex Is System.Net.WebException OrElse TypeOf ex Is XmlException OrElse TypeOf ex Is UriFormatException OrElse TypeOf ex Is NotSupportedException
            Return "<p class=""errorMsg"">" & LangText("The news feed could not be read.", True) & "</p>"
        End Try

        Dim objTitle As XmlNode = objXML.SelectSingleNode("/rss/channel/title")
        S.Send("<div class=""RSSFeed"">")
        If objTitle IsNot Nothing Then S.Send("<h3>" & clsEncoding.HTMLEncode(objTitle.InnerText) & "</h3>")
        S.Send("<ul>")
        For Each objItem As XmlNode In objXML.SelectNodes("//item")
            Dim strLink As String = IIf(objItem("link") Is Nothing, "", objItem("link").InnerText)
            Dim strTitle As String = IIf(objItem("title") Is Nothing, strLink, objItem("title").InnerText)
            S.Send("<li><a href=""" & clsEncoding.HTMLEncode(strLink) & """ target=""_blank"">" & clsEncoding.HTMLEncode(strTitle) & "</a>")
            If objItem("description") IsNot Nothing Then S.Send("<br/>" & clsEncoding.HTMLEncode(RemoveHTML(objItem("description").InnerText)))
            S.Send("</li>")
        Next
        S.Send("</ul>")
        S.Send("</div>")
        Return S.HTMLsource
    End Function

    ''' <summary>Page text with each [RSS]url[/RSS] replaced by that feed's items.</summary>
    Public Function RSS_Feed_Parse(ByVal objText As Object) As String
        Dim strText As String = openNull(objText, False)
        Dim intStart As Integer = InStr(1, strText, "[RSS]", CompareMethod.Text)
        Do While intStart > 0
            Dim intEnd As Integer = InStr(intStart, strText, "[/RSS]", CompareMethod.Text)
            If intEnd = 0 Then Exit Do
            Dim strURL As String = Trim(Mid(strText, intStart + 5, intEnd - intStart - 5))
            Dim strFeed As String = RSS_Feed_Read(RemoveHTML(strURL))
            strText = Left(strText, intStart - 1) & strFeed & Mid(strText, intEnd + 6)
            intStart = InStr(intStart + Len(strFeed), strText, "[RSS]", CompareMethod.Text)
        Loop
        Return strText
    End Function

    '------------------------------------------------------------
    ' RADIUS SEARCH
    '------------------------------------------------------------
    ''' <summary>
    ''' Miles between two postal codes by their latitude and longitude in table ZipCodes
    ''' (ZipCode, Latitude, Longitude); "" when either code is unknown.
    ''' </summary>
    Public Function Radius_findZipDistance(ByVal strZip1 As String, ByVal objZip2 As Object) As String
        Dim strZip2 As String = Trim(openNull(objZip2, False))
        strZip1 = Trim(openNull(strZip1, False))
        If strZip1 = "" Or strZip2 = "" Then Return ""
        Dim objData As DataSet = cDBO.ExecuteSQL(1, "SELECT ZipCode,Latitude,Longitude FROM ZipCodes WHERE ZipCode='" & FixWord(strZip1) & "' OR ZipCode='" & FixWord(strZip2) & "'")
        If objData Is Nothing OrElse objData.Tables.Count = 0 Then Return ""
        Dim objFrom, objTo As DataRow
        objFrom = Nothing : objTo = Nothing
        For Each objRow As DataRow In objData.Tables(0).Rows
            If String.Equals(Trim(openNull(objRow("ZipCode"), False)), strZip1, StringComparison.OrdinalIgnoreCase) Then objFrom = objRow
            If String.Equals(Trim(openNull(objRow("ZipCode"), False)), strZip2, StringComparison.OrdinalIgnoreCase) Then objTo = objRow
        Next
        If objFrom Is Nothing Or objTo Is Nothing Then Return ""

        Dim dblLat1 As Double = Val(openNull(objFrom("Latitude"), False)) * Math.PI / 180
        Dim dblLat2 As Double = Val(openNull(objTo("Latitude"), False)) * Math.PI / 180
        Dim dblDLat As Double = dblLat2 - dblLat1
        Dim dblDLon As Double = (Val(openNull(objTo("Longitude"), False)) - Val(openNull(objFrom("Longitude"), False))) * Math.PI / 180
        Dim dblA As Double = Math.Sin(dblDLat / 2) ^ 2 + Math.Cos(dblLat1) * Math.Cos(dblLat2) * Math.Sin(dblDLon / 2) ^ 2
        ' 3958.8 miles: the earth's mean radius.
        Return CStr(Math.Round(3958.8 * 2 * Math.Atan2(Math.Sqrt(dblA), Math.Sqrt(1 - dblA)), 1)).Replace(",", ".")
    End Function

End Class
