' Builds the HTML footer for a member administration list: a row of letter filter links, a search
' form and a go-to-username form, returned as one string. Every link and form repeats the current
' request's filter and sort values (Class, Key, Portal, Active, Order, OrderBy and the portal id),
' so moving between letters or searching keeps the rest of the view. ADM_Members_Footer reads the
' request values once into a base link, marks the chosen letter cell and the chosen search option
' with extra attribute text, and sends each HTML fragment to a StringBlock whose HTMLsource it
' returns. EncodeQueryValue prepares each request value that is placed in a link.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.Util
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Partial Public Class clsMembers

#Region "Component Variable"
#End Region

    ''' <summary>
    ''' strPageName is joined straight after "/cwadmin/" and directly before "class=", so it must
    ''' already end with a query delimiter for class to become a parameter. For example
    ''' "Members.aspx?" gives "/cwadmin/Members.aspx?class=...", and "Members.aspx?PortalID=3&amp;"
    ''' gives "/cwadmin/Members.aspx?PortalID=3&amp;class=...". The same name is also the target of
    ''' both forms.
    ''' </summary>
    Public Function ADM_Members_Footer(ByVal strPageName As String) As String
        Dim str As New StringBlock
        ' Each letter variable ends up as either an empty string or a background colour attribute,
        ' and at most one of them, or strAll, gets the attribute. Each one is concatenated into
        ' its own table cell below.
        Dim strReturn, strAll, str0To9, strA, strB, strC, strD, strE, strF, strG, strH, strI As String
        Dim strJ, strK, strL, strM, strN, strO, strP, strQ, strR, strS As String
        Dim strT, strU, strV, strW, strX, strY, strZ As String
        Dim strSearchInUsername, strSearchInEmailAddress, strSearchInFirstName, strSearchInLastName As String
        Dim strSearchInAll As String
        Dim strBaseHref As String

        ' Starting every marker empty means the cells that are not selected render with no extra
        ' attribute, and the search options render without selected.
        str0To9 = ""
        strA = ""
        strB = ""
        strC = ""
        strD = ""
        strE = ""
        strF = ""
        strG = ""
        strH = ""
        strI = ""
        strJ = ""
        strK = ""
        strL = ""
        strM = ""
        strN = ""
        strO = ""
        strP = ""
        strQ = ""
        strR = ""
        strS = ""
        strT = ""
        strU = ""
        strV = ""
        strW = ""
        strX = ""
        strY = ""
        strZ = ""
        strAll = ""
        strSearchInUsername = ""
        strSearchInEmailAddress = ""
        strSearchInFirstName = ""
        strSearchInLastName = ""
        strSearchInAll = ""
        strBaseHref = ""

        ' The letter is left out of the base link because each cell adds its own &letter= value.
        ' Every request value is encoded because the link is placed both in an HREF attribute and
        ' inside the single-quoted JavaScript string of window.location='...'. SearchFor, SearchIn
        ' and GoToUsername are carried along, so a letter click keeps the current search.
        strBaseHref = "/cwadmin/" & strPageName & "class=" & EncodeQueryValue(component.Request("Class", True)) _
            & "&Key=" & EncodeQueryValue(component.Request("Key", True)) & "&Portal=" & EncodeQueryValue(component.Request("Portal", True)) _
            & "&Active=" & EncodeQueryValue(component.Request("Active", True)) & "&Order=" & EncodeQueryValue(component.Request("Order", True)) _
            & "&OrderBy=" & EncodeQueryValue(component.Request("OrderBy", True)) & "&SearchFor=" & EncodeQueryValue(component.Request("SearchFor", True)) _
            & "&SearchIn=" & EncodeQueryValue(component.Request("SearchIn", True)) & "&GoToUsername=" & EncodeQueryValue(component.Request("GoToUsername", True))
        ' InStr returns 0 when the text is not found, and CompareMethod.Text makes the test ignore
        ' case. The portal id is therefore added only when the caller's page name does not already
        ' carry one, which avoids a duplicate parameter. It is appended without encoding.
        If InStr(strPageName, "PortalID=", CompareMethod.Text) = 0 Then
            strBaseHref += "&PortalID=" & component.intPortalID
        End If

        ' Letter is compared with "num" and the lowercase letters "a" to "z", the same values the
        ' cells below send. Any other value, including an empty one or "any", falls through to the
        ' Else branch and highlights the ANY cell.
        If component.Request("Letter", True) = "num" Then
            str0To9 = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "a" Then
            strA = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "b" Then
            strB = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "c" Then
            strC = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "d" Then
            strD = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "e" Then
            strE = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "f" Then
            strF = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "g" Then
            strG = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "h" Then
            strH = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "i" Then
            strI = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "j" Then
            strJ = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "k" Then
            strK = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "l" Then
            strL = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "m" Then
            strM = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "n" Then
            strN = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "o" Then
            strO = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "p" Then
            strP = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "q" Then
            strQ = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "r" Then
            strR = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "s" Then
            strS = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "t" Then
            strT = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "u" Then
            strU = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "v" Then
            strV = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "w" Then
            strW = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "x" Then
            strX = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "y" Then
            strY = "BGCOLOR=""#B1C9F1"""
        ElseIf component.Request("Letter", True) = "z" Then
            strZ = "BGCOLOR=""#B1C9F1"""
        Else
            strAll = "BGCOLOR=""#B1C9F1"""
        End If

        ' One table row holds 28 cells: 0-9, A to Z, and ANY.
        str.Send("<table align=""center"" width=""90%"" cellpadding=""2"" cellspacing=""0"" border=""1"" style=""border-collapse:collapse;"" BORDERCOLOR=""#BDCCE3""><tr>")

        ' Each cell navigates twice over, once through its onclick and once through its anchor,
        ' and both use the same URL. The digit cell sends letter=num so that the first test above
        ' picks it out on the next request.
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=num'"" align=""center"" " & str0To9 & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=num"">0-9</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=a'"" align=""center"" " & strA & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=a"">A</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=b'"" align=""center"" " & strB & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=b"">B</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=c'"" align=""center"" " & strC & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=c"">C</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=d'"" align=""center"" " & strD & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=d"">D</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=e'"" align=""center"" " & strE & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=e"">E</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=f'"" align=""center"" " & strF & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=f"">F</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=g'"" align=""center"" " & strG & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=g"">G</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=h'"" align=""center"" " & strH & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=h"">H</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=i'"" align=""center"" " & strI & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=i"">I</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=j'"" align=""center"" " & strJ & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=j"">J</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=k'"" align=""center"" " & strK & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=k"">K</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=l'"" align=""center"" " & strL & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=l"">L</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=m'"" align=""center"" " & strM & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=m"">M</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=n'"" align=""center"" " & strN & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=n"">N</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=o'"" align=""center"" " & strO & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=o"">O</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=p'"" align=""center"" " & strP & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=p"">P</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=q'"" align=""center"" " & strQ & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=q"">Q</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=r'"" align=""center"" " & strR & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=r"">R</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=s'"" align=""center"" " & strS & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=s"">S</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=t'"" align=""center"" " & strT & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=t"">T</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=u'"" align=""center"" " & strU & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=u"">U</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=v'"" align=""center"" " & strV & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=v"">V</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=w'"" align=""center"" " & strW & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=w"">W</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=x'"" align=""center"" " & strX & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=x"">X</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=y'"" align=""center"" " & strY & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=y"">Y</a></td>")
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=z'"" align=""center"" " & strZ & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=z"">Z</a></td>")
        ' The ANY cell sends letter=any. That value matches no branch above, so after the click
        ' the Else branch highlights this cell. Its label comes from LangText instead of being
        ' fixed text.
        str.Send("<td style=""cursor:hand;"" onclick=""window.location='" & strBaseHref & "&letter=any'"" align=""center"" " & strAll & "><a class=""HrefLetter"" HREF=""" & strBaseHref & "&letter=any"">" & component.LangText("ANY", True) & "</a></td>")

        str.Send("</tr></table><br/>")

        ' Picks which search option is pre-selected so the dropdown reflects the last search. The
        ' compared strings must stay identical to the option values written below. Anything
        ' unrecognised, including an empty value, selects All.
        If component.Request("SearchIn", True) = "Username" Then
            strSearchInUsername = " selected=""selected"""
        ElseIf component.Request("SearchIn", True) = "EmailAddress" Then
            strSearchInEmailAddress = " selected=""selected"""
        ElseIf component.Request("SearchIn", True) = "FirstName" Then
            strSearchInFirstName = " selected=""selected"""
        ElseIf component.Request("SearchIn", True) = "LastName" Then
            strSearchInLastName = " selected=""selected"""
        Else
            strSearchInAll = " selected=""selected"""
        End If

        str.Send("<table width=""95%"" border=""0"" align=""center""><tr>")
        ' The search form posts back to the same page. Its hidden fields re-send the current
        ' letter and the filter and sort values, while SearchFor and SearchIn come from the
        ' visible controls. PortalID is taken from intPortalID, not from the request.
        str.Send(component.startForm("/cwadmin/" & strPageName, "SearchFor", "post", False, "", ""))
        str.Send(component.insHidden("Letter", component.Request("Letter", True), ""))
        str.Send(component.insHidden("Class", component.Request("Class", True), ""))
        str.Send(component.insHidden("Key", component.Request("Key", True), ""))
        str.Send(component.insHidden("Portal", component.Request("Portal", True), ""))
        str.Send(component.insHidden("PortalID", CStr(component.intPortalID), ""))
        str.Send(component.insHidden("Active", component.Request("Active", True), ""))
        str.Send(component.insHidden("Order", component.Request("Order", True), ""))
        str.Send(component.insHidden("OrderBy", component.Request("OrderBy", True), ""))

        ' The textbox is filled with the previous SearchFor value, so the last search stays
        ' visible after the post.
        str.Send("<td align=""left"">" & component.LangText("Search for", True) & ": " & component.insTextbox("SearchFor", "150", "50", component.Request("SearchFor", True), "Textbox", "", "", "", "", "") & " ")
        str.Send(component.LangText("Search in", True) & ": <select name=""SearchIn"" class=""Dropdown"">")
        str.Send("<option value=""All""" & strSearchInAll & ">" & component.LangText("All", True) & "</option>")
        str.Send("<option value=""Username""" & strSearchInUsername & ">" & component.LangText("User Name", True) & "</option>")
        str.Send("<option value=""EmailAddress""" & strSearchInEmailAddress & ">" & component.LangText("Email Address", True) & "</option>")
        str.Send("<option value=""FirstName""" & strSearchInFirstName & ">" & component.LangText("First Name", True) & "</option>")
        str.Send("<option value=""LastName""" & strSearchInLastName & ">" & component.LangText("Last Name", True) & "</option>")
        str.Send("</select> ")
        ' The button's script reaches the form as document.SearchFor, so the form name given to
        ' startForm and this script must stay the same. Renaming one alone leaves the button with
        ' nothing to submit.
        str.Send(component.InsButton("Go", "javascript:document.SearchFor.submit()", "", "", "", "", "") & "</td>")

        ' The form is closed inside the first row, before the next row starts, so the two forms
        ' below stay separate and neither one posts the other's fields.
        str.Send(component.endForm())

        str.Send("</tr><tr>")

        ' The go-to form carries the same hidden letter and filter fields but not SearchFor or
        ' SearchIn. Posting it therefore sends the username without the current search terms. Its
        ' script uses document.GoTo, which must match the name given here.
        str.Send(component.startForm("/cwadmin/" & strPageName, "GoTo", "post", False, "", ""))
        str.Send(component.insHidden("Letter", component.Request("Letter", True), ""))
        str.Send(component.insHidden("Class", component.Request("Class", True), ""))
        str.Send(component.insHidden("Key", component.Request("Key", True), ""))
        str.Send(component.insHidden("Portal", component.Request("Portal", True), ""))
        str.Send(component.insHidden("PortalID", CStr(component.intPortalID), ""))
        str.Send(component.insHidden("Active", component.Request("Active", True), ""))
        str.Send(component.insHidden("Order", component.Request("Order", True), ""))
        str.Send(component.insHidden("OrderBy", component.Request("OrderBy", True), ""))

        ' The textbox is filled with the previous GoToUsername value, so the name just looked up
        ' stays in the box after the post.
        str.Send("<td align=""left"">" & component.LangText("Goto User Name", True) & ": " & component.insTextbox("GoToUsername", "150", "30", component.Request("GoToUsername", True), "Textbox", "", "", "", "", "") & " ")
        str.Send(component.InsButton("Go", "javascript:document.GoTo.submit()", "", "", "", "", "") & "</td>")
        str.Send(component.endForm())

        str.Send("</tr></table>")

        ' The whole footer is built in the StringBlock before this point and is handed back as a
        ' single string.
        strReturn = str.HTMLsource
        Return strReturn
    End Function

    ''' <summary>
    ''' Turns a request value into text that can sit in both the query string and the single-quoted
    ''' onclick script. Nothing becomes an empty string, so a missing parameter still yields "name="
    ''' in the link. HttpUtility.UrlEncode turns spaces into "+" and escapes reserved characters,
    ''' and Replace then makes sure any apostrophe in the result becomes %27 so it cannot end the
    ''' JavaScript string early. For example, "O'Brien Smith" becomes "O%27Brien+Smith".
    ''' </summary>
    Private Shared Function EncodeQueryValue(ByVal strValue As String) As String
        If strValue Is Nothing Then
            Return ""
        End If
        Return HttpUtility.UrlEncode(strValue).Replace("'", "%27")
    End Function

End Class
