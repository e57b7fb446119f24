Partial Public Class clsFunctions

#Region "Request and session"

    ''' <summary>
    ''' A value the browser sent, "" when it sent none. With bFormOnly the query string and the
    ''' posted form are read; otherwise cookies and server variables are read after them too, as
    ''' Request(name) does.
    ''' </summary>
    Public Function Request(ByVal strName As String, Optional ByVal bFormOnly As Boolean = False) As String
        Dim objRequest As HttpRequest
        Dim strValue As String = Nothing

        If HttpContext.Current Is Nothing Then Return ""
        objRequest = HttpContext.Current.Request

        strValue = objRequest.QueryString(strName)
        If strValue Is Nothing Then strValue = objRequest.Form(strName)
        If strValue Is Nothing And Not bFormOnly Then
            If Not objRequest.Cookies(strName) Is Nothing Then strValue = objRequest.Cookies(strName).Value
            If strValue Is Nothing Then
                Try
                    strValue = objRequest.ServerVariables(strName)
                Catch ex As Exception
                    strValue = Nothing
                End Try
            End If
        End If

        If strValue Is Nothing Then Return ""
        Return strValue
    End Function

    ''' <summary>
    ''' The portal this request belongs to: the PortalID the admin pages pass along, else the id in
    ''' the _portalid.cfg of the portal folder the page is in (clsPortals writes it), else 0 (main site).
    ''' </summary>
    Public ReadOnly Property intPortalID As Integer
        Get
            Dim ctx As HttpContext = HttpContext.Current
            Dim intID As Integer = 0
            Dim strFile As String

            If ctx Is Nothing Then Return 0
            If Not ctx.Items("clsFunctions.intPortalID") Is Nothing Then Return CInt(ctx.Items("clsFunctions.intPortalID"))

            If IsNumeric(Request("PortalID")) Then
                intID = CInt(Val(Request("PortalID")))
            Else
                Try
                    strFile = IO.Path.Combine(IO.Path.GetDirectoryName(ctx.Request.PhysicalPath), "_portalid.cfg")
                    If IO.File.Exists(strFile) Then intID = CInt(Val(IO.File.ReadAllText(strFile)))
                Catch ex As Exception
                    intID = 0
                End Try
            End If

            ctx.Items("clsFunctions.intPortalID") = intID
            Return intID
        End Get
    End Property

    ''' <summary>The session value clsLogin.USR_Validate_User and clsSignup write under the site's name.</summary>
    Private Function Session_Value(ByVal strName As String) As String
        If HttpContext.Current Is Nothing OrElse HttpContext.Current.Session Is Nothing Then Return ""
        Dim objValue As Object = HttpContext.Current.Session(Left(GetSiteName(), 5) & strName)
        If objValue Is Nothing Then Return ""
        Return CStr(objValue)
    End Function

    Public Function Session_User_ID() As String
        Return Session_Value("UserID")
    End Function

    Public Function Session_User_Name() As String
        Return Session_Value("Username")
    End Function

    ''' <summary>The member row of a user id (the logged in member when none is given), or Nothing.</summary>
    Private Function Member_Row(ByVal strUserID As String) As DataRow
        Dim control As New clsDBOpen
        Dim ds As DataSet

        If strUserID = "" Then strUserID = Session_User_ID()
        If strUserID = "" Then Return Nothing

        ds = control.ExecuteSQL(1, "SELECT * FROM Members WHERE UserID='" & FixWord(strUserID) & "'")
        If ds Is Nothing OrElse ds.Tables(0).Rows.Count = 0 Then Return Nothing
        Return ds.Tables(0).Rows(0)
    End Function

    Public Function GetUserID(ByVal strUsername As Object) As String
        Dim control As New clsDBOpen
        Dim ds As DataSet

        ds = control.ExecuteSQL(1, "SELECT UserID FROM Members WHERE Username='" & FixWord(openNull(strUsername, False)) & "'")
        GetUserID = ""
        If ds.Tables(0).Rows.Count > 0 Then GetUserID = openNull(ds.Tables(0).Rows(0).Item("UserID"), False)
        ds.Dispose()
    End Function

    Public Function UserIDRead(ByVal strUserID As Object) As String
        Dim control As New clsDBOpen
        Dim ds As DataSet

        ds = control.ExecuteSQL(1, "SELECT Username FROM Members WHERE UserID='" & FixWord(openNull(strUserID, False)) & "'")
        UserIDRead = ""
        If ds.Tables(0).Rows.Count > 0 Then UserIDRead = openNull(ds.Tables(0).Rows(0).Item("Username"), False)
        ds.Dispose()
    End Function

    ''' <summary>
    ''' A column of a member's row (the logged in member when no user id is given); "Age" and "Sex"
    ''' are worked out from BirthDate and Male. "" for a guest or an unknown column.
    ''' </summary>
    Public Function GetUserInformation(ByVal strField As String, Optional ByVal strUserID As Object = "") As String
        Dim drMember As DataRow = Member_Row(openNull(strUserID, False))

        If drMember Is Nothing Then Return ""
        Select Case LCase(strField)
            Case "age"
                Return Member_Age(drMember)
            Case "sex"
                Return LangText(IIf(openBoolean(drMember.Item("Male")), "Male", "Female"), True)
            Case Else
                If Not drMember.Table.Columns.Contains(strField) Then Return ""
                Return openNull(drMember.Item(strField), False)
        End Select
    End Function

    Private Function Member_Age(ByVal drMember As DataRow) As String
        Dim strBirth As String = openNull(drMember.Item("BirthDate"), False)
        Dim dtBirth As Date
        Dim intAge As Integer

        If Not IsDate(strBirth) Then Return ""
        dtBirth = CDate(strBirth)
        intAge = Year(Today) - Year(dtBirth)
        If DateSerial(Year(Today), Month(dtBirth), Microsoft.VisualBasic.DateAndTime.Day(dtBirth)) > Today Then intAge = intAge - 1
        Return CStr(intAge)
    End Function

    Public Function GetUserAge(ByVal strUserID As String) As String
        Dim drMember As DataRow = Member_Row(strUserID)
        If drMember Is Nothing Then Return ""
        Return Member_Age(drMember)
    End Function

    Public Function GetUserZip(ByVal strUserID As String) As String
        If strUserID = "" Then Return ""
        Return GetUserInformation("ZipCode", strUserID)
    End Function

    Public Function GetUserIP() As String
        If HttpContext.Current Is Nothing Then Return ""
        Return CStr(IIf(HttpContext.Current.Request.UserHostAddress Is Nothing, "", HttpContext.Current.Request.UserHostAddress))
    End Function

    ''' <summary>The logged in member is in the Administrator class (2), as the installer makes the admin.</summary>
    Public ReadOnly Property isAdmin As Boolean
        Get
            Return Val(GetUserInformation("AccessClass")) = 2
        End Get
    End Property

    ''' <summary>The page the browser asked for, without its query string (e.g. /cwadmin/admsetup.aspx).</summary>
    Public Function GetPageName() As String
        If HttpContext.Current Is Nothing Then Return ""
        Return HttpContext.Current.Request.Path
    End Function

    ''' <summary>A link a member typed, made absolute: "www.x.com" becomes "http://www.x.com".</summary>
    Public Function Get_URL(ByVal strURL As Object) As String
        Dim strLink As String = Trim(openNull(strURL, False))

        If strLink = "" Then Return ""
        If Left(strLink, 1) = "/" Or System.Text.RegularExpressions.Regex.IsMatch(strLink, "^[A-Za-z][A-Za-z0-9+.-]*:") Then Return strLink
        Return "http://" & strLink
    End Function

#End Region

#Region "Security: access keys and roles"

    ''' <summary>The key ids of a stored list, in either form the code writes: "|1|,|2|" or "1,2" ("0", which a module's own web page form posts for its keys, is none).</summary>
    Private Function Keys_Split(ByVal strKeys As String) As ArrayList
        Dim arrKeys As New ArrayList
        For Each strKey As String In Split(Replace(strKeys, "|", ""), ",")
            If Trim(strKey) <> "" AndAlso Trim(strKey) <> "0" Then arrKeys.Add(Trim(strKey))
        Next
        Return arrKeys
    End Function

    ''' <summary>
    ''' The keys a member holds: the Everyone key (1) and the member's AccessKeys. A guest holds the
    ''' Everyone key alone.
    ''' </summary>
    Private Function User_Keys(ByVal strUserID As String) As ArrayList
        Dim arrKeys As ArrayList
        Dim drMember As DataRow
        Dim ctx As HttpContext = HttpContext.Current

        If strUserID = "" Then strUserID = Session_User_ID()
        If Not ctx Is Nothing AndAlso Not ctx.Items("clsFunctions.Keys." & strUserID) Is Nothing Then Return CType(ctx.Items("clsFunctions.Keys." & strUserID), ArrayList)

        drMember = Member_Row(strUserID)
        If drMember Is Nothing Then
            arrKeys = New ArrayList
        Else
            arrKeys = Keys_Split(openNull(drMember.Item("AccessKeys"), False))
        End If
        If Not arrKeys.Contains("1") Then arrKeys.Add("1")
        If Not ctx Is Nothing Then ctx.Items("clsFunctions.Keys." & strUserID) = arrKeys
        Return arrKeys
    End Function

    ''' <summary>
    ''' True when the member (the logged in one when strUserID is "") holds any key of the list. An
    ''' empty list grants access only when bEmptyAllows is set.
    ''' </summary>
    Public Function CompareKeys(ByVal strKeys As Object, Optional ByVal bEmptyAllows As Boolean = False, Optional ByVal strUserID As String = "") As Boolean
        Dim arrNeeded As ArrayList = Keys_Split(openNull(strKeys, False))
        Dim arrHeld As ArrayList

        If arrNeeded.Count = 0 Then Return bEmptyAllows
        arrHeld = User_Keys(strUserID)
        For Each strKey As String In arrNeeded
            If arrHeld.Contains(strKey) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The keys that may use a module action (e.g. "AdminSecurity"), as clsSecurity saves them in
    ''' the SECURITY script; actions never saved take their value from Security_Default_XML.
    ''' </summary>
    Public Function Security(ByVal strKey As String) As String
        Dim strXML As String = ""
        Dim ctx As HttpContext = HttpContext.Current

        If Not ctx Is Nothing AndAlso Not ctx.Items("clsFunctions.Security") Is Nothing Then
            strXML = CStr(ctx.Items("clsFunctions.Security"))
        Else
            strXML = Load_Script("SECURITY")
            If Not ctx Is Nothing Then ctx.Items("clsFunctions.Security") = strXML
        End If

        If InStr(strXML, "<" & strKey & ">", CompareMethod.Text) = 0 Then strXML = Security_Default_XML()
        Return ParseXML(strKey, strXML)
    End Function

    ''' <summary>
    ''' The security script as it stands before an administrator saves one: per module of
    ''' clsSecurity.Security_Array, actions open to everyone get the Everyone key, the others the
    ''' Administrator key.
    ''' </summary>
    Public Function Security_Default_XML() As String
        If Not HttpContext.Current Is Nothing AndAlso Not HttpContext.Current.Items("clsFunctions.SecurityDefault") Is Nothing Then Return CStr(HttpContext.Current.Items("clsFunctions.SecurityDefault"))
        Dim objSecurity As New clsSecurity
        Dim arrVariables() As String, arrEveryone() As String
        Dim sb As New System.Text.StringBuilder
        Dim lngModules() As Long = {1, 2, 5, 7, 9, 10, 12, 13, 14, 17, 18, 19, 20, 23, 24, 25, 27, 28, 31, 32, 34, 35, 36, 37, 39, 40, 41, 42, 43, 44, 45, 46, 47, 48, 49, 50, 51, 52, 60, 61, 62, 63, 65, 994, 995, 996}

        For Each lngModuleID As Long In lngModules
            arrVariables = Split(objSecurity.Security_Array(lngModuleID, "Variable"), "||")
            arrEveryone = Split(objSecurity.Security_Array(lngModuleID, "Everyone"), "||")
            sb.Append("<MODULE" & lngModuleID & ">")
            For i As Integer = 0 To UBound(arrVariables)
                sb.Append("<" & arrVariables(i) & ">" & IIf(arrEveryone(i) = "True", "|1|", "|2|") & "</" & arrVariables(i) & ">")
            Next
            sb.Append("</MODULE" & lngModuleID & ">")
        Next
        If Not HttpContext.Current Is Nothing Then HttpContext.Current.Items("clsFunctions.SecurityDefault") = sb.ToString()
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The access key picker: a multiple select "SelItems" &amp; name listing the AccessKeys (the
    ''' Everyone key left out when bNoEveryone), with the stored keys selected, and the hidden field
    ''' "Sel" &amp; name that the form's GatherIDs fills before posting.
    ''' </summary>
    Public Function GetAccessKeyList(ByVal strName As String, ByVal strSelected As Object, Optional ByVal strFormName As String = "", Optional ByVal bNoEveryone As Boolean = False, Optional ByVal strOnChange As String = "") As String
        Dim control As New clsDBOpen
        Dim sb As New StringBlock
        Dim ds As DataSet
        Dim arrSelected As ArrayList = Keys_Split(openNull(strSelected, False))
        Dim strID As String

        sb.Send("<input type=""hidden"" name=""Sel" & strName & """ value=""" & clsEncoding.HTMLEncode(openNull(strSelected, False)) & """/>")
        sb.Send("<select name=""SelItems" & strName & """ id=""SelItems" & strName & """ multiple=""multiple"" size=""5"" class=""Dropdown""" & IIf(strOnChange <> "", " onchange=""" & strOnChange & """", "") & ">")
        ds = control.ExecuteSQL(1, "SELECT ID,KeyName FROM AccessKeys ORDER BY ID")
        For Each dRow As DataRow In ds.Tables(0).Rows
            strID = openNull(dRow.Item("ID"), False)
            If Not (bNoEveryone And strID = "1") Then
                sb.Send("<option value=""|" & strID & "|""" & IIf(arrSelected.Contains(strID), " selected=""selected""", "") & ">" & clsEncoding.HTMLEncode(openNull(dRow.Item("KeyName"), False)) & "</option>")
            End If
        Next
        ds.Dispose()
        sb.Send("</select>")
        Return sb.HTMLsource
    End Function

    ''' <summary>The statement that reads an access key (ID, KeyName) by its id, in either stored form.</summary>
    Public Function Access_Key_Select(ByVal strKeyID As String) As String
        Dim arrKeys As ArrayList = Keys_Split(strKeyID)
        Dim strIDs As String = "''"

        For Each strKey As String In arrKeys
            strIDs = strIDs & ",'" & FixWord(strKey) & "'"
        Next
        Return "SELECT ID,KeyName FROM AccessKeys WHERE ID IN (" & strIDs & ")"
    End Function

    ''' <summary>
    ''' Sends a guest to the login page when the keys do not include one a guest holds (the
    ''' Everyone key), coming back to this page (or strComeBackTo) afterwards. Admin pages log in
    ''' through the admin login (fromAdmin). bKeepQuery keeps this page's query in the way back.
    ''' </summary>
    Public Sub RequireLogin(ByVal strKeys As Object, Optional ByVal fromAdmin As Boolean = False, Optional ByVal strComeBackTo As String = "", Optional ByVal bKeepQuery As Boolean = True)
        Dim strQuery As String = ""

        If Session_User_ID() <> "" Then Exit Sub
        If CompareKeys(strKeys, False, "") Then Exit Sub

        If strComeBackTo = "" Then
            strComeBackTo = GetPageName()
            If bKeepQuery And Not HttpContext.Current Is Nothing Then strQuery = HttpContext.Current.Request.QueryString.ToString()
            If strQuery <> "" Then strComeBackTo = strComeBackTo & "?" & strQuery
        End If

        If fromAdmin Then
            Redirect("/login.aspx?fromAdmin=Yes&comebackto=" & clsEncoding.UrlEncode(strComeBackTo))
        Else
            Redirect("login.aspx?comebackto=" & clsEncoding.UrlEncode(strComeBackTo))
        End If
    End Sub

    ''' <summary>
    ''' Sends the browser elsewhere and ends the response, as Response.Redirect does: in a request the
    ''' site runs, nothing after the call runs; a later Redirect in the same request does not change
    ''' where it goes.
    ''' </summary>
    Public Sub Redirect(ByVal strURL As String)
        Dim ctx As HttpContext = HttpContext.Current

        If ctx Is Nothing Then Exit Sub
        If ctx.Response.IsRequestBeingRedirected Then Exit Sub
        ctx.Response.Redirect(strURL, False)
        If Not ctx.ApplicationInstance Is Nothing Then
            ctx.ApplicationInstance.CompleteRequest()
            ctx.Response.End()
        End If
    End Sub

#End Region

#Region "Errors"

    ''' <summary>The message of an error number, as the module pages show it.</summary>
    Public Function Error_Show(ByVal intError As Integer) As String
        Dim strMessage As String

        Select Case intError
            Case 100 : strMessage = "Invalid request."
            Case 101 : strMessage = "Your account must have a valid email address."
            Case 102 : strMessage = "The record you requested could not be found."
            Case 200 : strMessage = "This feature is disabled."
            Case 202 : strMessage = "The administrator has not configured this module."
            Case 300 : strMessage = "Access denied. You do not have the keys required to view this area."
            Case 301 : strMessage = "Invalid username or password."
            Case 302 : strMessage = "Your membership time has expired."
            Case 303 : strMessage = "Your account is not active yet."
            Case 500 : strMessage = "This password reset request is invalid or has expired."
            Case 501 : strMessage = "The secret answer or password you entered is not valid."
            Case Else : strMessage = "Unknown Error"
        End Select

        Return "<p class=""errorMsg"">" & LangText(strMessage, True) & "</p>"
    End Function

    ''' <summary>The notice the read-only build shows in place of pages that change data.</summary>
    Public ReadOnly Property ShowUpdateError As String
        Get
            Return "<p class=""errorMsg"">" & LangText("This feature is not available in the read-only version of this website.", True) & "</p>"
        End Get
    End Property

    ''' <summary>Logs the error of a member's generated page (Activities, type ERROR) and returns its notice.</summary>
    Public Function sendError(ByVal strMessage As String) As String
        Activity_Write("ERROR", strMessage, 0)
        Return "<p class=""errorMsg"">" & LangText("An error has occurred: ~~" & clsEncoding.HTMLEncode(strMessage) & "~~", True) & "</p>"
    End Function

#End Region

#Region "Form checks"

    ''' <summary>
    ''' Client-side form check. "START" (or a call naming the form alone) opens the script and the function strFunctionName (with
    ''' atext, the list of problems); each field adds its check; "END" shows the problems or, when
    ''' there are none, submits the form (or returns true with bReturnValue). A select list
    ''' (strSelectName) is gathered into the field by strGatherFunction instead of being checked,
    ''' where the form has both (a form whose list is the field itself posts it as it is).
    ''' Types: String, Integer, Email, Date, Domain, Url, Image, Checkbox, WYSIWYG (editor number
    ''' strEditor). bOptional checks a field's form only when it is filled; bAlertBox shows the
    ''' problems in Verify_Alert_Box rather than alert().
    ''' </summary>
    Public Function Verify_Form(ByVal strFormName As String, Optional ByVal strFieldName As Object = "", Optional ByVal strLabel As Object = "", Optional ByVal strType As String = "", Optional ByVal strPosition As String = "", Optional ByVal strSelectName As String = "", Optional ByVal strGatherFunction As String = "", Optional ByVal strFunctionName As String = "Verify", Optional ByVal bOptional As Boolean = False, Optional ByVal strEditor As Object = "1", Optional ByVal bReturnValue As Boolean = False, Optional ByVal bAlertBox As Boolean = False) As String
        Dim sb As New StringBlock
        Dim strField As String = openNull(strFieldName, False)
        Dim strTitle As String = openNull(strLabel, False)
        Dim strValue As String
        Dim strTest As String = ""
        Dim strProblem As String = "Required field."

        If strFunctionName = "" Then strFunctionName = "Verify"

        If UCase(strPosition) = "START" Or (strField = "" And strPosition = "") Then
            sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
            sb.Send("function " & strFunctionName & "(){")
            sb.Send("var atext = '';")
        End If

        If strField <> "" Then
            strValue = "document." & strFormName & "." & strField
            If strSelectName <> "" And strGatherFunction <> "" Then
                sb.Send("if (document." & strFormName & " && " & strValue & " && document." & strFormName & "." & strSelectName & ") " & strValue & ".value = " & strGatherFunction & "(document." & strFormName & "." & strSelectName & ");")
            Else
                Select Case UCase(strType)
                    Case "INTEGER"
                        strTest = "isNaN(" & strValue & ".value)"
                        strProblem = "Must be a number."
                    Case "EMAIL"
                        strTest = "!/^[^@\s]+@[^@\s]+\.[^@\s]+$/.test(" & strValue & ".value)"
                        strProblem = "Must be a valid email address."
                    Case "DATE"
                        strTest = "isNaN(Date.parse(" & strValue & ".value))"
                        strProblem = "Invalid date format."
                    Case "DOMAIN"
                        strTest = "!/^[A-Za-z0-9-]+(\.[A-Za-z0-9-]+)+$/.test(" & strValue & ".value)"
                        strProblem = "Must be a valid domain name."
                    Case "URL"
                        strTest = "!/^((https?|ftp):\/\/)?[^\s.\/]+\.[^\s]+$/i.test(" & strValue & ".value)"
                        strProblem = "Must be a valid web address."
                    Case "IMAGE"
                        strTest = "!/\.(jpe?g|gif|png|bmp)$/i.test(" & strValue & ".value)"
                        strProblem = "Must be an image file (jpg, gif, png or bmp)."
                    Case "WYSIWYG"
                        sb.Send("try{" & strValue & ".value = oEdit" & openNull(strEditor, False) & ".getHTMLBody();}catch(e){}")
                End Select

                If UCase(strType) = "CHECKBOX" Then
                    strTest = "!" & strValue & ".checked"
                ElseIf strTest = "" Then
                    strTest = "fieldValue(" & strValue & ").replace(/^\s+|\s+$/g, '') == ''"
                ElseIf bOptional Then
                    strTest = strValue & ".value != '' && " & strTest
                Else
                    strTest = strValue & ".value == '' || " & strTest
                End If

                sb.Send("if (" & strTest & "){")
                sb.Send(strValue & ".className = 'requiredField';")
                sb.Send("atext = atext + unescape('" & clsEncoding.EscQuotes(LangText(strTitle, True) & ": " & LangText(strProblem, True)) & "<br/>');")
                sb.Send("}")
            End If
        End If

        If UCase(strPosition) = "END" Then
            sb.Send("if (atext != ''){")
            If bAlertBox Then
                sb.Send(Verify_Alert_Box("The Following Fields Are Required:", "atext", False, False, True, True, "400"))
            Else
                sb.Send("alert(unescape('" & clsEncoding.EscQuotes(LangText("The Following Fields Are Required:", True)) & "') + '\n\n' + atext.replace(/<br\/>/g, '\n'));")
            End If
            sb.Send("return false;")
            sb.Send("}")
            If bReturnValue Then
                sb.Send("return true;")
            Else
                sb.Send("document." & strFormName & ".submit();")
            End If
            sb.Send("}")
            sb.Send("</script>")
        End If

        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' The checks of a module's required custom fields (inputs "Custom" &amp; FieldID) for this
    ''' portal, of one item's fields when strUniqueID is given; sent between START and END.
    ''' </summary>
    Public Function Verify_Form_Custom(ByVal strFormName As String, ByVal lngModuleID As Long, Optional ByVal strUniqueID As Object = "") As String
        Dim control As New clsDBOpen
        Dim sb As New StringBlock
        Dim ds As DataSet
        Dim strSQL As String
        Dim strUnique As String = openNull(strUniqueID, False)

        strSQL = "SELECT FieldID,FieldName FROM CustomFields WHERE Required='1' AND ModuleIDs LIKE '%|" & lngModuleID & "|%' AND PortalIDs LIKE '%|" & intPortalID & "|%'"
        If strUnique <> "" Then strSQL = strSQL & " AND UniqueIDs LIKE '%|" & FixWord(strUnique) & "|%'"
        ds = control.ExecuteSQL(1, strSQL & " ORDER BY Weight")
        For Each dRow As DataRow In ds.Tables(0).Rows
            sb.Send(Verify_Form(strFormName, "Custom" & openNull(dRow.Item("FieldID"), False), openNull(dRow.Item("FieldName"), False), "String"))
        Next
        ds.Dispose()
        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' Script that shows a message box (Modalbox). The message is text, or a script expression
    ''' (a variable such as atext, or a call) when it is not translated and reads as one.
    ''' bReturnFalse ends the calling function; bTranslate and bTranslateTitle pass message and
    ''' title through LangText; bOKButton adds an OK button that closes the box.
    ''' </summary>
    Public Function Verify_Alert_Box(ByVal strTitle As String, ByVal strMessage As String, Optional ByVal bReturnFalse As Boolean = False, Optional ByVal bTranslate As Boolean = False, Optional ByVal bOKButton As Boolean = False, Optional ByVal bTranslateTitle As Boolean = False, Optional ByVal strWidth As String = "", Optional ByVal strHeight As String = "") As String
        Dim strContent As String
        Dim strOptions As String

        If bTranslate Then strMessage = LangText(strMessage, True)
        If bTranslateTitle Then strTitle = LangText(strTitle, True)

        If Not bTranslate And System.Text.RegularExpressions.Regex.IsMatch(strMessage, "^[a-z_$][\w$]*(\(.*\))?$", System.Text.RegularExpressions.RegexOptions.Singleline) Then
            strContent = strMessage
        Else
            strContent = "unescape('" & clsEncoding.EscQuotes(strMessage) & "')"
        End If
        ' The markup goes through unescape too: the script may stand in an onclick or href attribute.
        strContent = "unescape('" & clsEncoding.EscQuotes("<div class=""MB_alert"">") & "') + " & strContent & " + unescape('" & clsEncoding.EscQuotes(IIf(bOKButton, "<p align=""center""><input type=""button"" class=""Button"" value=""" & clsEncoding.HTMLEncode(LangText("OK", True)) & """ onclick=""Modalbox.hide()""/></p>", "") & "</div>") & "')"

        strOptions = "title: unescape('" & clsEncoding.EscQuotes(strTitle) & "')"
        If Val(strWidth) > 0 Then strOptions = strOptions & ", width: " & CInt(Val(strWidth))
        If Val(strHeight) > 0 Then strOptions = strOptions & ", height: " & CInt(Val(strHeight))

        Return "Modalbox.show(" & strContent & ", {" & strOptions & "});" & IIf(bReturnFalse, "return false;", "")
    End Function

    ''' <summary>True when the text holds a character signup refuses in a username.</summary>
    Public Function Check_Special_Characters(ByVal strText As Object) As Boolean
        Dim strValue As String = openNull(strText, False)
        For Each c As Char In "~`!@#$%^&*()+={}|[]\:"";'<>?,./ "
            If InStr(strValue, c) > 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>The form passwords are stored in (Members.Password): the installer's own hash.</summary>
    Public Function MD5Hash_Encrypt(ByVal strText As String) As String
        Return clsEncoding.MD5Hash_Encrypt(strText)
    End Function

#End Region

#Region "Licence"

    Public Enum enSerialReturn
        NumPortals
        checkModule
        isDemo
        isEvbeZo
        isTelbebexCity
    End Enum

    ' The demo's limits: portals beyond the main site that may be created.
    Private Const DemoNumPortals As String = "1"

    ''' <summary>
    ''' What the licence grants. The serial the installer stores (SerialNum of the site settings) or
    ''' strSerial is an encrypted, encoded string; this library holds no means of reading it, so no
    ''' serial validates and the portal runs as a demo: isDemo "True", the demo's number of portals,
    ''' no module granted by checkModule and none of the editions (isEvbeZo, isTelbebexCity).
    ''' </summary>
    Public Function Serial_Information(ByVal lngModuleID As Long, ByVal enReturn As enSerialReturn, Optional ByVal strSerial As String = "") As String
        If strSerial = "" Then strSerial = Setup(992, "SerialNum")

        Select Case enReturn
            Case enSerialReturn.isDemo
                Return "True"
            Case enSerialReturn.NumPortals
                Return DemoNumPortals
            Case Else
                Return "False"
        End Select
    End Function

    ''' <summary>
    ''' "True" when the module (1 to 99) is one of the site's modules and a serial has been entered (posted or stored), so the
    ''' licence decides its activation; a demo install (no serial) keeps the modules it installed.
    ''' </summary>
    Public Function Serial_Check_Module(ByVal lngModuleID As Long) As String
        Dim control As New clsDBOpen
        Dim ds As DataSet

        If lngModuleID < 1 Or lngModuleID > 99 Or Trim(Request("SerialNum", True) & Setup(992, "SerialNum")) = "" Then Return "False"
        ds = control.ExecuteSQL(1, "SELECT ModuleID FROM ModulesNPages WHERE ModuleID='" & lngModuleID & "'")
        Serial_Check_Module = IIf(ds.Tables(0).Rows.Count > 0, "True", "False")
        ds.Dispose()
    End Function

    ''' <summary>A private site: new members would join the signup's start class, and that class is private.</summary>
    Public Function CheckPriSite() As Boolean
        Dim control As New clsDBOpen
        Dim ds As DataSet

        ds = control.ExecuteSQL(1, "SELECT PrivateClass FROM AccessClasses WHERE ID='" & FixWord(CStr(Val(Setup(997, "StartupClass")))) & "'")
        CheckPriSite = False
        If ds.Tables(0).Rows.Count > 0 Then CheckPriSite = openBoolean(ds.Tables(0).Rows(0).Item("PrivateClass"))
        ds.Dispose()
    End Function

#End Region

#Region "Points"

    ''' <summary>The POINTS script clsPoints saves (one Module block per module, Post = cost, Get = award).</summary>
    Private Function Points_XML() As String
        Return Load_Script("POINTS")
    End Function

    ''' <summary>The points value of a variable (e.g. "GetCreateAccount"), "0" when none is set.</summary>
    Public Function Points_Setup(ByVal strVariable As String) As String
        Return CStr(Val(ParseXML(strVariable, Points_XML())))
    End Function

    ''' <summary>The points a module charges for an action (e.g. "PostViewArticle").</summary>
    Private Function Points_Cost(ByVal lngModuleID As Long, ByVal strVariable As String) As Double
        Dim strXML As String = Points_XML()
        Dim strModule As String = ParseXML("Module" & lngModuleID, strXML)

        If InStr(strModule, "<" & strVariable & ">", CompareMethod.Text) > 0 Then strXML = strModule
        Return Val(ParseXML(strVariable, strXML))
    End Function

    ''' <summary>True when the action costs points the member (a guest has none) does not have.</summary>
    Public Function Points_Check_Return(ByVal lngModuleID As Long, ByVal strVariable As String) As Boolean
        Dim dblCost As Double = Points_Cost(lngModuleID, strVariable)

        If dblCost <= 0 Then Return False
        Return Val(GetUserInformation("UserPoints")) < dblCost
    End Function

    ''' <summary>Sends a member without the points an action costs to the points error page.</summary>
    Public Sub Points_Check_Redirect(ByVal lngModuleID As Long, ByVal strVariable As String)
        If Points_Check_Return(lngModuleID, strVariable) Then Redirect("error.aspx?ErrorID=16159142019")
    End Sub

    ''' <summary>
    ''' The point variables of a module of clsPoints' list ("Variable") or their descriptions
    ''' ("Question"), "||"-joined. Module 989 lists the access classes.
    ''' </summary>
    Public Function Pointing_Array(ByVal strModuleID As String, ByVal strReturn As String) As String
        Dim control As New clsDBOpen
        Dim ds As DataSet
        Dim strVariables As String = ""
        Dim strQuestions As String = ""

        Select Case Val(strModuleID)
            Case 989
                ds = control.ExecuteSQL(1, "SELECT ID,ClassName FROM AccessClasses ORDER BY ID")
                For Each dRow As DataRow In ds.Tables(0).Rows
                    strVariables = strVariables & IIf(strVariables <> "", "||", "") & "Class" & openNull(dRow.Item("ID"), False)
                    strQuestions = strQuestions & IIf(strQuestions <> "", "||", "") & openNull(dRow.Item("ClassName"), False)
                Next
                ds.Dispose()
            Case 39 : strVariables = "AffiliateSignup" : strQuestions = "A member you referred signs up"
            Case 35 : strVariables = "ViewArticle" : strQuestions = "View an article"
            Case 31, 62 : strVariables = "AddAction||BidItem||ViewAuction" : strQuestions = "Post an auction||Bid on an item||View an auction"
            Case 61 : strVariables = "AddBlog||ViewBlog" : strQuestions = "Create a blog||View a blog"
            Case 20 : strVariables = "PostBusiness||ViewBusiness" : strQuestions = "Post a business listing||View a business listing"
            Case 44 : strVariables = "PostAd||ViewAd||PurchaseItem" : strQuestions = "Post a classified ad||View a classified ad||Purchase an item"
            Case 8 : strVariables = "LeaveComment||RateList" : strQuestions = "Leave a comment||Rate an item"
            Case 5 : strVariables = "AddCoupon" : strQuestions = "Post a discount coupon"
            Case 46 : strVariables = "PostEvent||ViewEvent" : strQuestions = "Post an event||View an event"
            Case 10 : strVariables = "DownloadFile||UploadFile" : strQuestions = "Download a file||Upload a file"
            Case 13, 14 : strVariables = "SubmitForm" : strQuestions = "Submit a form"
            Case 12 : strVariables = "PostTopic||ReplyTopic" : strQuestions = "Post a new topic||Reply to a topic"
            Case 40 : strVariables = "RatePicture" : strQuestions = "Rate a picture"
            Case 48 : strVariables = "AddCompany||AddResume||PostJob" : strQuestions = "Add a company||Add a resume||Post a job"
            Case 19 : strVariables = "PostLink||ViewLink" : strQuestions = "Post a link||Visit a link"
            Case 18 : strVariables = "CreateProfile" : strQuestions = "Create a match maker profile"
            Case 17 : strVariables = "SendMessage" : strQuestions = "Send a message"
            Case 28 : strVariables = "CreateAlbum" : strQuestions = "Create a photo album"
            Case 52 : strVariables = "UploadPhoto" : strQuestions = "Upload a photo"
            Case 25 : strVariables = "VotePoll" : strQuestions = "Vote in a poll"
            Case 51 : strVariables = "SendPostcard" : strQuestions = "Send a postcard"
            Case 32 : strVariables = "PostProperty||ViewProperty" : strQuestions = "Post a property||View a property"
            Case 43 : strVariables = "ReferFriend" : strQuestions = "Refer a friend"
            Case 997 : strVariables = "CreateAccount" : strQuestions = "Create an account"
            Case 7 : strVariables = "CreateSite" : strQuestions = "Create a web site"
            Case 63 : strVariables = "AddProfile" : strQuestions = "Create a profile"
            Case 36 : strVariables = "PostReview" : strQuestions = "Post a review"
        End Select

        If strReturn = "Question" Then Return strQuestions
        Return strVariables
    End Function

#End Region

End Class
