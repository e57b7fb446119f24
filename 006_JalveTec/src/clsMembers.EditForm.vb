' Builds the admin form for editing one member and returns it as a single HTML string. The member
' row is loaded by the UserID request value. A client-side Verify script is written first. The
' form is then filled from that row, with sections shown or hidden by setup values and by whether
' the page name starts with "admportals". Portals, referrer, access classes, custom fields and
' newsletters each come from their own query, disposed after use. The form posts back to the
' calling page with DoAction=SaveUser and carries the stored email and class as hidden fields
' alongside the edited values.
Partial Public Class clsMembers

    ''' <summary>
    ''' Returns the full page fragment, script included, read from HTML.HTMLsource at the end.
    ''' strPageName sets the form's action under /cwadmin/ and, through its first ten characters,
    ''' whether the portal, class and access key controls are editable. If no member matches the
    ''' UserID, the result is the script followed by the output of Error_Show(100), and no form is
    ''' written.
    ''' </summary>
    Public Function ADM_Members_Modify(ByVal strPageName As String) As String

        ' rsNewsletters is reused in turn for the portal list, the referrer lookup, the access
        ' classes, the custom fields and the newsletters, and is disposed after each use. strData
        ' holds the stored birth date split into parts. intC counts newsletter rows to lay them
        ' out two to a row.
        Dim HTML As New StringBlock, rsData As New DataSet, rsNewsletters As New DataSet, rsNLU As DataSet, strSQL As String, SQL As String = "", strData() As String = Nothing, _
            row As DataRow, rowN As DataRow, rowIN As DataRow, rowNL As DataRow, fldType As String = "", fldNextID As String = "", intC As Integer = 0, strReturn As String

        ' The country script goes out ahead of the form, so it is already on the page before the
        ' country and state controls written further down.
        HTML.Send(component.CountryJavaScript())
        
		HTML.Send("<script type=""text/javascript"" language=""JavaScript"">")

		' Verify is what the Save button at the bottom calls. It stops at the first failed check
		' by returning false; when every check passes it submits frmEditMember itself, so the Save
		' button never submits directly.
		HTML.Send("function Verify(){")
            HTML.Send("var j = new RegExp();")
			' Sel1 is filled from SelItems1 before any check runs, so the gathered IDs are in
			' place whenever the form is finally submitted.
			HTML.Send("document.frmEditMember.Sel1.value = GatherIDs(document.frmEditMember.SelItems1);")

            ' The pattern is just '@', so any value containing an at sign passes. For example "a@"
            ' is accepted and "abc" is rejected.
            HTML.Send("j.compile('@');")
            HTML.Send("if (!j.test(document.frmEditMember.EmailAddress.value)) { ")
            ' Verify_Alert_Box returns script text that is placed inside the if block, so the
            ' alert runs just before the early return.
            HTML.Send(component.Verify_Alert_Box("The Following Fields Are Required:", "Email Address: Must be a valid email address.", False, True, True, True, "400"))
            HTML.Send("return false;}")

            ' Months are compared as the strings the selects post. The day test uses >=, so for
            ' month '2' any day from 29 to 31 is rejected, in every year. For the four 30-day
            ' months below, only day 31 is rejected. For example, month 4 with day 31 alerts and
            ' stops; month 4 with day 30 passes on.
            HTML.Send("if (document.frmEditMember.BirthMonth.value == '2'){ ")
            HTML.Send("if (document.frmEditMember.BirthDay.value >= 29){ ")
            HTML.Send(component.Verify_Alert_Box("The Following Fields Are Required:", "February only has 28 days: Invalid date format.", False, True, True, True, "400"))
            HTML.Send("return false; } } ")

            HTML.Send("if (document.frmEditMember.BirthMonth.value == '4'){ ")
            HTML.Send("if (document.frmEditMember.BirthDay.value >= 31){ ")
            HTML.Send(component.Verify_Alert_Box("The Following Fields Are Required:", "April only has 30 days: Invalid date format.", False, True, True, True, "400"))
            HTML.Send("return false; } } ")

            HTML.Send("if (document.frmEditMember.BirthMonth.value == '6'){ ")
            HTML.Send("if (document.frmEditMember.BirthDay.value >= 31){ ")
            HTML.Send(component.Verify_Alert_Box("The Following Fields Are Required:", "June only has 30 days: Invalid date format.", False, True, True, True, "400"))
            HTML.Send("return false; } } ")

            HTML.Send("if (document.frmEditMember.BirthMonth.value == '9'){ ")
            HTML.Send("if (document.frmEditMember.BirthDay.value >= 31){ ")
            HTML.Send(component.Verify_Alert_Box("The Following Fields Are Required:", "September only has 30 days: Invalid date format.", False, True, True, True, "400"))
            HTML.Send("return false; } }")

            HTML.Send("if (document.frmEditMember.BirthMonth.value == '11'){ ")
            HTML.Send("if (document.frmEditMember.BirthDay.value >= 31){ ")
            HTML.Send(component.Verify_Alert_Box("The Following Fields Are Required:", "November only has 30 days: Invalid date format.", False, True, True, True, "400"))
            HTML.Send("return false; } } ")

            ' Reached only when none of the checks above returned false.
            HTML.Send("document.frmEditMember.submit();}")
        HTML.Send("</script>")

        ' Every field below reads from Rows(0) of this result. The request UserID passes through
        ' FixWord before it is placed between the quotes of the query.
        strSQL = "SELECT * FROM Members WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "'"
        rsData = control.ExecuteSQL(1, strSQL)
        ' With no matching member, only the error text follows the script already written; the
        ' else branch holds the whole form.
        If rsData.Tables(0).Rows.Count = 0 Then
            HTML.Send(component.Error_Show(100))
        Else
            ' Shown when the request carries Export=Successful, on top of the normal form.
            If component.Request("Export", True) = "Successful" Then HTML.Send("<p class=""successMsg"">" & component.LangText("User has been successfuly exported.", True) & "</p>")

            ' The action is built from the page name. For example, strPageName "admmembers.aspx"
            ' gives "/cwadmin/admmembers.aspx", so the post returns to the page that rendered the
            ' form.
            HTML.Send(component.startForm("/cwadmin/" & strPageName, "frmEditMember", "post"))
            HTML.Send(component.insHidden("DoAction", "SaveUser"))
            ' UserID is echoed from the request as received. OldEmail and OldClass hold the values
            ' stored when the page was built, so the post carries both the stored and the edited
            ' email and class.
            HTML.Send(component.insHidden("UserID", component.Request("UserID", True)))
            HTML.Send(component.insHidden("OldEmail", component.openNull(rsData.Tables(0).Rows(0).Item("EmailAddress"))))
            HTML.Send(component.insHidden("OldClass", component.openNull(rsData.Tables(0).Rows(0).Item("AccessClass"))))
            ' Page carries the current request's Page value through the post; the extra empty
            ' argument is passed to insHidden as given.
            HTML.Send(component.insHidden("Page", component.Request("Page", True), ""))
            HTML.Send("<table align=""center"" class=""Table"">")
            HTML.Send("<tr class=""TableTitle"">")
            HTML.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Edit a Member") & "</b></td>")
            HTML.Send("</tr><tr class=""TableBody1"">")
            HTML.Send("<td><b>" & component.LangText("User Name") & "</b></td>")
            HTML.Send("<td>" & _
            component.insTextbox("Username", "200", "25", component.openNull(rsData.Tables(0).Rows(0).Item("Username"))) _
            & "</td>")
            HTML.Send("</tr><tr class=""TableBody1"">")
            HTML.Send("<td><b>" & component.LangText("Password") & "</b></td>")

            '' Added for the password reset on customer help
            HTML.Send("<td>" & component.insHref("#", "Reset Password", "", True, "", "if(document.getElementById('changePassword').style.display==''){document.getElementById('changePassword').style.display='none';}else{document.getElementById('changePassword').style.display='';}return false;") & "</td>")

            HTML.Send("</tr><tr class=""TableBody1"">")
            HTML.Send("<td colspan=""2"">")

            ' The div starts hidden and both password boxes start blank, so no stored password
            ' value is written into the page.
            HTML.Send("<div id=""changePassword"" style=""display:none"">")


            ' Both labels are produced by makeLabel with the same two True flags. The boxes are
            ' 200 wide and limited to 15 characters.
            HTML.Send(component.makeLabel("Password", True, True))
            HTML.Send(component.insPassword("Password", "200", "15", "") & "<br/>")

            '' Retype password verification box
            HTML.Send(component.makeLabel("Re-type Password", True, True))
            ' The retype box sits in the same hidden div, so it appears and disappears with the
            ' first one.
            HTML.Send(component.insPassword("PasswordRe", "200", "15", "") & "<br/>")

            HTML.Send("</div>")

            HTML.Send("</td>")

            HTML.Send("</tr><tr class=""TableBody1"">")
            HTML.Send("<td width=""130""><b>" & component.LangText("Email Address") & "</b></td>")
            ' The same EmailAddress field is what Verify tests for an at sign before submitting.
            HTML.Send("<td>" & component.insTextbox("EmailAddress", "200", "100", component.openNull(rsData.Tables(0).Rows(0).Item("EmailAddress"))) & "</td>")
            HTML.Send("</tr><tr class=""TableBody1"">")
            HTML.Send("<td width=""130""><b>" & component.LangText("First", True) & " / " & component.LangText("Last Name") & "</b></td>")
            HTML.Send("<td>" & component.insTextbox("FirstName", "90", "30", component.openNull(rsData.Tables(0).Rows(0).Item("FirstName"))) & " " & component.insTextbox("LastName", "90", "30", component.openNull(rsData.Tables(0).Rows(0).Item("LastName"))) & "</td>")
            HTML.Send("</tr><tr class=""TableBody1"">")
            HTML.Send("<td width=""130""><b>" & component.LangText("Gender") & "</b></td>")
            ' Any Male value that openBoolean does not read as True pre-checks Female (value "0").
            ' A True value pre-checks Male (value "1").
            If component.openBoolean(rsData.Tables(0).Rows(0).Item("Male")) = True Then
                HTML.Send("<td>" & _
                component.insRadio("Gender", "1", "checked") _
                & " " & component.LangText("Male", True) & " " & _
                component.insRadio("Gender", "0") _
                & " " & component.LangText("Female", True) & "</td>")
            Else
                HTML.Send("<td>" & _
                component.insRadio("Gender", "1") _
                & " " & component.LangText("Male", True) & " " & _
                component.insRadio("Gender", "0", "checked") _
                & " " & component.LangText("Female", True) & "</td>")
            End If
            HTML.Send("</tr>")
            ' The date selects appear only when setup 994 has AskBirthDate set to "Yes". Otherwise
            ' hidden fields are written instead.
            If component.Setup(994, "AskBirthDate") = "Yes" Then
                HTML.Send("<tr class=""TableBody1"">")
                HTML.Send("<td width=""130""><b>" & component.LangText("Birth Date") & "</b></td>")
                ' The stored date is read as month/day/year. ReDim Preserve forces exactly three
                ' slots, so strData(1) and strData(2) always exist. For example, "7/4/1980" gives
                ' ("7","4","1980"). An empty date gives one empty part padded with two Nothing
                ' slots; Val then yields 0 for all three, and each select falls back to its blank
                ' first option. Extra parts beyond the third are cut off.
                strData = Split(component.openNull(rsData.Tables(0).Rows(0).Item("BirthDate")), "/")
                ReDim Preserve strData(2)
                HTML.Send("<td><select name=""BirthMonth"">")
                HTML.Send("<option value="""">" & component.LangText("Month", True) & "</option>")
                ' Val makes the match numeric, so a stored "07" still selects option 7.
                HTML.Send("<option value=""1""" & IIf(Val(strData(0)) = 1, " selected=""selected""", "") & ">1</option>")
                HTML.Send("<option value=""2""" & IIf(Val(strData(0)) = 2, " selected=""selected""", "") & ">2</option>")
                HTML.Send("<option value=""3""" & IIf(Val(strData(0)) = 3, " selected=""selected""", "") & ">3</option>")
                HTML.Send("<option value=""4""" & IIf(Val(strData(0)) = 4, " selected=""selected""", "") & ">4</option>")
                HTML.Send("<option value=""5""" & IIf(Val(strData(0)) = 5, " selected=""selected""", "") & ">5</option>")
                HTML.Send("<option value=""6""" & IIf(Val(strData(0)) = 6, " selected=""selected""", "") & ">6</option>")
                HTML.Send("<option value=""7""" & IIf(Val(strData(0)) = 7, " selected=""selected""", "") & ">7</option>")
                HTML.Send("<option value=""8""" & IIf(Val(strData(0)) = 8, " selected=""selected""", "") & ">8</option>")
                HTML.Send("<option value=""9""" & IIf(Val(strData(0)) = 9, " selected=""selected""", "") & ">9</option>")
                HTML.Send("<option value=""10""" & IIf(Val(strData(0)) = 10, " selected=""selected""", "") & ">10</option>")
                HTML.Send("<option value=""11""" & IIf(Val(strData(0)) = 11, " selected=""selected""", "") & ">11</option>")
                HTML.Send("<option value=""12""" & IIf(Val(strData(0)) = 12, " selected=""selected""", "") & ">12</option>")
                HTML.Send("</select> / ")
                HTML.Send("<select name=""BirthDay"">")
                HTML.Send("<option value="""">" & component.LangText("Day", True) & "</option>")
                ' Every month gets days 1 to 31. Impossible month and day pairs are caught only by
                ' Verify on the client.
                HTML.Send("<option value=""1""" & IIf(Val(strData(1)) = 1, " selected=""selected""", "") & ">1</option>")
                HTML.Send("<option value=""2""" & IIf(Val(strData(1)) = 2, " selected=""selected""", "") & ">2</option>")
                HTML.Send("<option value=""3""" & IIf(Val(strData(1)) = 3, " selected=""selected""", "") & ">3</option>")
                HTML.Send("<option value=""4""" & IIf(Val(strData(1)) = 4, " selected=""selected""", "") & ">4</option>")
                HTML.Send("<option value=""5""" & IIf(Val(strData(1)) = 5, " selected=""selected""", "") & ">5</option>")
                HTML.Send("<option value=""6""" & IIf(Val(strData(1)) = 6, " selected=""selected""", "") & ">6</option>")
                HTML.Send("<option value=""7""" & IIf(Val(strData(1)) = 7, " selected=""selected""", "") & ">7</option>")
                HTML.Send("<option value=""8""" & IIf(Val(strData(1)) = 8, " selected=""selected""", "") & ">8</option>")
                HTML.Send("<option value=""9""" & IIf(Val(strData(1)) = 9, " selected=""selected""", "") & ">9</option>")
                HTML.Send("<option value=""10""" & IIf(Val(strData(1)) = 10, " selected=""selected""", "") & ">10</option>")
                HTML.Send("<option value=""11""" & IIf(Val(strData(1)) = 11, " selected=""selected""", "") & ">11</option>")
                HTML.Send("<option value=""12""" & IIf(Val(strData(1)) = 12, " selected=""selected""", "") & ">12</option>")
                HTML.Send("<option value=""13""" & IIf(Val(strData(1)) = 13, " selected=""selected""", "") & ">13</option>")
                HTML.Send("<option value=""14""" & IIf(Val(strData(1)) = 14, " selected=""selected""", "") & ">14</option>")
                HTML.Send("<option value=""15""" & IIf(Val(strData(1)) = 15, " selected=""selected""", "") & ">15</option>")
                HTML.Send("<option value=""16""" & IIf(Val(strData(1)) = 16, " selected=""selected""", "") & ">16</option>")
                HTML.Send("<option value=""17""" & IIf(Val(strData(1)) = 17, " selected=""selected""", "") & ">17</option>")
                HTML.Send("<option value=""18""" & IIf(Val(strData(1)) = 18, " selected=""selected""", "") & ">18</option>")
                HTML.Send("<option value=""19""" & IIf(Val(strData(1)) = 19, " selected=""selected""", "") & ">19</option>")
                HTML.Send("<option value=""20""" & IIf(Val(strData(1)) = 20, " selected=""selected""", "") & ">20</option>")
                HTML.Send("<option value=""21""" & IIf(Val(strData(1)) = 21, " selected=""selected""", "") & ">21</option>")
                HTML.Send("<option value=""22""" & IIf(Val(strData(1)) = 22, " selected=""selected""", "") & ">22</option>")
                HTML.Send("<option value=""23""" & IIf(Val(strData(1)) = 23, " selected=""selected""", "") & ">23</option>")
                HTML.Send("<option value=""24""" & IIf(Val(strData(1)) = 24, " selected=""selected""", "") & ">24</option>")
                HTML.Send("<option value=""25""" & IIf(Val(strData(1)) = 25, " selected=""selected""", "") & ">25</option>")
                HTML.Send("<option value=""26""" & IIf(Val(strData(1)) = 26, " selected=""selected""", "") & ">26</option>")
                HTML.Send("<option value=""27""" & IIf(Val(strData(1)) = 27, " selected=""selected""", "") & ">27</option>")
                HTML.Send("<option value=""28""" & IIf(Val(strData(1)) = 28, " selected=""selected""", "") & ">28</option>")
                HTML.Send("<option value=""29""" & IIf(Val(strData(1)) = 29, " selected=""selected""", "") & ">29</option>")
                HTML.Send("<option value=""30""" & IIf(Val(strData(1)) = 30, " selected=""selected""", "") & ">30</option>")
                HTML.Send("<option value=""31""" & IIf(Val(strData(1)) = 31, " selected=""selected""", "") & ">31</option>")
                HTML.Send("</select> / ")
                HTML.Send("<select name=""BirthYear"">")

                HTML.Send("<option value="""">" & component.LangText("Year", True) & "</option>")
                ' Years run downward from 2000 to 1930. A stored year outside that range matches
                ' no option, so the blank "Year" option shows. Submitting unchanged then posts an
                ' empty year.
                HTML.Send("<option value=""2000""" & IIf(Val(strData(2)) = 2000, " selected=""selected""", "") & ">2000</option>")
                HTML.Send("<option value=""1999""" & IIf(Val(strData(2)) = 1999, " selected=""selected""", "") & ">1999</option>")
                HTML.Send("<option value=""1998""" & IIf(Val(strData(2)) = 1998, " selected=""selected""", "") & ">1998</option>")
                HTML.Send("<option value=""1997""" & IIf(Val(strData(2)) = 1997, " selected=""selected""", "") & ">1997</option>")
                HTML.Send("<option value=""1996""" & IIf(Val(strData(2)) = 1996, " selected=""selected""", "") & ">1996</option>")
                HTML.Send("<option value=""1995""" & IIf(Val(strData(2)) = 1995, " selected=""selected""", "") & ">1995</option>")
                HTML.Send("<option value=""1994""" & IIf(Val(strData(2)) = 1994, " selected=""selected""", "") & ">1994</option>")
                HTML.Send("<option value=""1993""" & IIf(Val(strData(2)) = 1993, " selected=""selected""", "") & ">1993</option>")
                HTML.Send("<option value=""1992""" & IIf(Val(strData(2)) = 1992, " selected=""selected""", "") & ">1992</option>")
                HTML.Send("<option value=""1991""" & IIf(Val(strData(2)) = 1991, " selected=""selected""", "") & ">1991</option>")
                HTML.Send("<option value=""1990""" & IIf(Val(strData(2)) = 1990, " selected=""selected""", "") & ">1990</option>")
                HTML.Send("<option value=""1989""" & IIf(Val(strData(2)) = 1989, " selected=""selected""", "") & ">1989</option>")
                HTML.Send("<option value=""1988""" & IIf(Val(strData(2)) = 1988, " selected=""selected""", "") & ">1988</option>")
                HTML.Send("<option value=""1987""" & IIf(Val(strData(2)) = 1987, " selected=""selected""", "") & ">1987</option>")
                HTML.Send("<option value=""1986""" & IIf(Val(strData(2)) = 1986, " selected=""selected""", "") & ">1986</option>")
                HTML.Send("<option value=""1985""" & IIf(Val(strData(2)) = 1985, " selected=""selected""", "") & ">1985</option>")
                HTML.Send("<option value=""1984""" & IIf(Val(strData(2)) = 1984, " selected=""selected""", "") & ">1984</option>")
                HTML.Send("<option value=""1983""" & IIf(Val(strData(2)) = 1983, " selected=""selected""", "") & ">1983</option>")
                HTML.Send("<option value=""1982""" & IIf(Val(strData(2)) = 1982, " selected=""selected""", "") & ">1982</option>")
                HTML.Send("<option value=""1981""" & IIf(Val(strData(2)) = 1981, " selected=""selected""", "") & ">1981</option>")
                HTML.Send("<option value=""1980""" & IIf(Val(strData(2)) = 1980, " selected=""selected""", "") & ">1980</option>")
                HTML.Send("<option value=""1979""" & IIf(Val(strData(2)) = 1979, " selected=""selected""", "") & ">1979</option>")
                HTML.Send("<option value=""1978""" & IIf(Val(strData(2)) = 1978, " selected=""selected""", "") & ">1978</option>")
                HTML.Send("<option value=""1977""" & IIf(Val(strData(2)) = 1977, " selected=""selected""", "") & ">1977</option>")
                HTML.Send("<option value=""1976""" & IIf(Val(strData(2)) = 1976, " selected=""selected""", "") & ">1976</option>")
                HTML.Send("<option value=""1975""" & IIf(Val(strData(2)) = 1975, " selected=""selected""", "") & ">1975</option>")
                HTML.Send("<option value=""1974""" & IIf(Val(strData(2)) = 1974, " selected=""selected""", "") & ">1974</option>")
                HTML.Send("<option value=""1973""" & IIf(Val(strData(2)) = 1973, " selected=""selected""", "") & ">1973</option>")
                HTML.Send("<option value=""1972""" & IIf(Val(strData(2)) = 1972, " selected=""selected""", "") & ">1972</option>")
                HTML.Send("<option value=""1971""" & IIf(Val(strData(2)) = 1971, " selected=""selected""", "") & ">1971</option>")
                HTML.Send("<option value=""1970""" & IIf(Val(strData(2)) = 1970, " selected=""selected""", "") & ">1970</option>")
                HTML.Send("<option value=""1969""" & IIf(Val(strData(2)) = 1969, " selected=""selected""", "") & ">1969</option>")
                HTML.Send("<option value=""1968""" & IIf(Val(strData(2)) = 1968, " selected=""selected""", "") & ">1968</option>")
                HTML.Send("<option value=""1967""" & IIf(Val(strData(2)) = 1967, " selected=""selected""", "") & ">1967</option>")
                HTML.Send("<option value=""1966""" & IIf(Val(strData(2)) = 1966, " selected=""selected""", "") & ">1966</option>")
                HTML.Send("<option value=""1965""" & IIf(Val(strData(2)) = 1965, " selected=""selected""", "") & ">1965</option>")
                HTML.Send("<option value=""1964""" & IIf(Val(strData(2)) = 1964, " selected=""selected""", "") & ">1964</option>")
                HTML.Send("<option value=""1963""" & IIf(Val(strData(2)) = 1963, " selected=""selected""", "") & ">1963</option>")
                HTML.Send("<option value=""1962""" & IIf(Val(strData(2)) = 1962, " selected=""selected""", "") & ">1962</option>")
                HTML.Send("<option value=""1961""" & IIf(Val(strData(2)) = 1961, " selected=""selected""", "") & ">1961</option>")
                HTML.Send("<option value=""1960""" & IIf(Val(strData(2)) = 1960, " selected=""selected""", "") & ">1960</option>")
                HTML.Send("<option value=""1959""" & IIf(Val(strData(2)) = 1959, " selected=""selected""", "") & ">1959</option>")
                HTML.Send("<option value=""1958""" & IIf(Val(strData(2)) = 1958, " selected=""selected""", "") & ">1958</option>")
                HTML.Send("<option value=""1957""" & IIf(Val(strData(2)) = 1957, " selected=""selected""", "") & ">1957</option>")
                HTML.Send("<option value=""1956""" & IIf(Val(strData(2)) = 1956, " selected=""selected""", "") & ">1956</option>")
                HTML.Send("<option value=""1955""" & IIf(Val(strData(2)) = 1955, " selected=""selected""", "") & ">1955</option>")
                HTML.Send("<option value=""1954""" & IIf(Val(strData(2)) = 1954, " selected=""selected""", "") & ">1954</option>")
                HTML.Send("<option value=""1953""" & IIf(Val(strData(2)) = 1953, " selected=""selected""", "") & ">1953</option>")
                HTML.Send("<option value=""1952""" & IIf(Val(strData(2)) = 1952, " selected=""selected""", "") & ">1952</option>")
                HTML.Send("<option value=""1951""" & IIf(Val(strData(2)) = 1951, " selected=""selected""", "") & ">1951</option>")
                HTML.Send("<option value=""1950""" & IIf(Val(strData(2)) = 1950, " selected=""selected""", "") & ">1950</option>")
                HTML.Send("<option value=""1949""" & IIf(Val(strData(2)) = 1949, " selected=""selected""", "") & ">1949</option>")
                HTML.Send("<option value=""1948""" & IIf(Val(strData(2)) = 1948, " selected=""selected""", "") & ">1948</option>")
                HTML.Send("<option value=""1947""" & IIf(Val(strData(2)) = 1947, " selected=""selected""", "") & ">1947</option>")
                HTML.Send("<option value=""1946""" & IIf(Val(strData(2)) = 1946, " selected=""selected""", "") & ">1946</option>")
                HTML.Send("<option value=""1945""" & IIf(Val(strData(2)) = 1945, " selected=""selected""", "") & ">1945</option>")

                HTML.Send("<option value=""1944""" & IIf(Val(strData(2)) = 1944, " selected=""selected""", "") & ">1944</option>")
                HTML.Send("<option value=""1943""" & IIf(Val(strData(2)) = 1943, " selected=""selected""", "") & ">1943</option>")
                HTML.Send("<option value=""1942""" & IIf(Val(strData(2)) = 1942, " selected=""selected""", "") & ">1942</option>")
                HTML.Send("<option value=""1941""" & IIf(Val(strData(2)) = 1941, " selected=""selected""", "") & ">1941</option>")
                HTML.Send("<option value=""1940""" & IIf(Val(strData(2)) = 1940, " selected=""selected""", "") & ">1940</option>")
                HTML.Send("<option value=""1939""" & IIf(Val(strData(2)) = 1939, " selected=""selected""", "") & ">1939</option>")
                HTML.Send("<option value=""1938""" & IIf(Val(strData(2)) = 1938, " selected=""selected""", "") & ">1938</option>")
                HTML.Send("<option value=""1937""" & IIf(Val(strData(2)) = 1937, " selected=""selected""", "") & ">1937</option>")
                HTML.Send("<option value=""1936""" & IIf(Val(strData(2)) = 1936, " selected=""selected""", "") & ">1936</option>")
                HTML.Send("<option value=""1935""" & IIf(Val(strData(2)) = 1935, " selected=""selected""", "") & ">1935</option>")
                HTML.Send("<option value=""1934""" & IIf(Val(strData(2)) = 1934, " selected=""selected""", "") & ">1934</option>")
                HTML.Send("<option value=""1933""" & IIf(Val(strData(2)) = 1933, " selected=""selected""", "") & ">1933</option>")
                HTML.Send("<option value=""1932""" & IIf(Val(strData(2)) = 1932, " selected=""selected""", "") & ">1932</option>")
                HTML.Send("<option value=""1931""" & IIf(Val(strData(2)) = 1931, " selected=""selected""", "") & ">1931</option>")

                HTML.Send("<option value=""1930""" & IIf(Val(strData(2)) = 1930, " selected=""selected""", "") & ">1930</option>")

                HTML.Send("</select></td>")
                HTML.Send("</tr>")
            Else
                ' With the birth date question off, the stored date is not shown at all. Today's
                ' month, day and year are posted in its place, and Verify still checks them as a
                ' date.
                HTML.Send(component.insHidden("BirthMonth", Month(Today)))
                HTML.Send(component.insHidden("BirthDay", Day(Today)))
                HTML.Send(component.insHidden("BirthYear", Year(Today)))
            End If
            HTML.Send("<tr class=""TableBody1"">")
            HTML.Send("<td width=""130""><b>" & component.LangText("Street Address") & "</b></td>")
            HTML.Send("<td>" & component.insTextbox("StreetAddress", "200", "100", component.openNull(rsData.Tables(0).Rows(0).Item("StreetAddress"))) & "</td>")
            HTML.Send("</tr><tr class=""TableBody1"">")
            HTML.Send("<td width=""130""><b>" & component.LangText("City/Town") & "</b></td>")
            HTML.Send("<td>" & component.insTextbox("City", "200", "50", component.openNull(rsData.Tables(0).Rows(0).Item("City"))) & "</td>")
            HTML.Send("</tr><tr class=""TableBody1"">")
            HTML.Send("<td width=""130""><b>" & component.LangText("State/Province") & "</b></td>")
            ' The state list is given both the stored state and the stored country, so it can be
            ' built for that country.
            HTML.Send("<td>" & component.insStateList(component.openNull(rsData.Tables(0).Rows(0).Item("State")), component.openNull(rsData.Tables(0).Rows(0).Item("Country")), "200") & "</td>")
            HTML.Send("</tr><tr class=""TableBody1"">")
            HTML.Send("<td width=""130""><b>" & component.LangText("Postal Code") & "</b></td>")
            HTML.Send("<td>" & component.insTextbox("ZipCode", "50", "10", component.openNull(rsData.Tables(0).Rows(0).Item("ZipCode"))) & "</td>")
            HTML.Send("</tr><tr class=""TableBody1"">")
            HTML.Send("<td><b>" & component.LangText("Country") & "</b></td>")
            ' The country list gets the form name and "Country" as its field name, matching the
            ' form opened above.
            HTML.Send("<td>" & component.insCountryList(component.openNull(rsData.Tables(0).Rows(0).Item("Country")), "frmEditMember", "200", "Country") & "</td>")
            HTML.Send("</tr><tr class=""TableBody1"">")
            HTML.Send("<td width=""130""><b>" & component.LangText("Phone Number") & "</b></td>")
            ' The phone cell is left open so the optional Call link can be added before it is
            ' closed below.
            HTML.Send("<td>" & component.insTextbox("PhoneNumber", "180", "30", component.openNull(rsData.Tables(0).Rows(0).Item("PhoneNumber"))))
            ' The Call link needs all of these: setup 54 enabled, every connection setting
            ' non-empty, a non-empty AsteriskExt from GetUserInformation, and a stored phone
            ' number for this member. Clicking it points the element with id ajaxpublicframe at
            ' admasterisk.aspx with DoAction=SendCall, the URL-encoded UserID and the current
            ' portal ID, and returns false so the page stays put.
            If component.Setup(54, "AsteriskEnable") = "Enable" And component.Setup(54, "AsteriskAddress") <> "" And component.Setup(54, "AsteriskPort") <> "" And component.Setup(54, "AsteriskUser") <> "" And component.Setup(54, "AsteriskPass") <> "" And component.GetUserInformation("AsteriskExt") <> "" And component.openNull(rsData.Tables(0).Rows(0).Item("PhoneNumber")) <> "" Then _
                HTML.Send(" " & component.insHref("#", "Call", "", True, "", "document.getElementById('ajaxpublicframe').src='/cwadmin/admasterisk.aspx?DoAction=SendCall&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&PortalID=" & component.intPortalID & "';return false;"))
            HTML.Send("</td>")
            HTML.Send("</tr>")
            ' Only page names whose first ten characters are "admportals" skip the portal select.
            ' For example, "admportals.aspx" gets the hidden field and "admmembers.aspx" gets the
            ' dropdown.
            If Left(strPageName, 10) <> "admportals" Then
                HTML.Send("<tr class=""TableBody1"">")
                HTML.Send("<td width=""130""><b>" & component.LangText("Portal") & "</b></td>")
                HTML.Send("<td><select name=""PortalID"" class=""Dropdown"">")
                ' Value 0 stands for root level. When the stored PortalID matches no listed
                ' portal, no option is marked, and this first option is the one displayed.
                HTML.Send("<option value=""0"">" & component.LangText("Root Level") & "</option>")
                rsNewsletters = control.ExecuteSQL(1, "SELECT * FROM Portals ORDER BY PortalTitle")
                For Each rowN In rsNewsletters.Tables(0).Rows
                    ' Both sides go through Val, so a null or non-numeric stored PortalID compares
                    ' as 0 and selects no portal row. Each title is prefixed with "... ".
                    HTML.Send("<option value=""" & component.openNull(rowN.Item("PortalID")) & """" & IIf(Val(component.openNull(rsData.Tables(0).Rows(0).Item("PortalID"))) = Val(component.openNull(rowN.Item("PortalID"))), " selected=""selected""", "") & ">... " & component.openNull(rowN.Item("PortalTitle")) & "</option>")
                Next
                rsNewsletters.Dispose()
                HTML.Send("</select></td>")
                HTML.Send("</tr>")
            Else
                ' This is to ensure forced users to stay in current portal
                HTML.Send(component.insHidden("PortalID", Val(component.openNull(rsData.Tables(0).Rows(0).Item("PortalID")))))
            End If
            ' The referral row appears only when setup 39 has AffiliateEnable set to "Enable".
            If component.Setup(39, "AffiliateEnable") = "Enable" Then
                HTML.Send("<tr class=""TableBody1"">")
                HTML.Send("<td width=""130""><b>" & component.LangText("Referral (Username)") & "</b></td>")
                HTML.Send("<td>")
                ' Finds the member whose AffiliateID equals this member's ReferralID. AffiliateIDs
                ' that are empty or '0' are excluded, so a ReferralID of '' or '0' finds no one.
                strSQL = "SELECT UserID,Username FROM Members WHERE AffiliateID <> '' AND AffiliateID <> '0' AND AffiliateID='" & component.openNull(rsData.Tables(0).Rows(0).Item("ReferralID"), True) & "' ORDER BY Username"
                rsNewsletters = control.ExecuteSQL(1, strSQL)
                ' With no referrer found, an empty Referral box is offered. With one found, a link
                ' to that referrer's edit page is shown instead, and no Referral value is posted.
                ' Only the first match is used.
                If rsNewsletters.Tables(0).Rows.Count = 0 Then
                    HTML.Send(component.insTextbox("Referral", "200", "30", ""))
                Else
                    HTML.Send(component.insHref("/cwadmin/admmembers.aspx?DoAction=ModifyMember&UserID=" & component.openNull(rsNewsletters.Tables(0).Rows(0).Item("UserID")) & "&PortalID=" & component.intPortalID, component.openNull(rsNewsletters.Tables(0).Rows(0).Item("Username"))))
                End If
                rsNewsletters.Dispose()
                HTML.Send("</td>")
                HTML.Send("</tr>")
            End If
            HTML.Send("<tr class=""TableBody1"">")
            HTML.Send("<td width=""130""><b>" & component.LangText("PayPal Email") & "</b></td>")
            HTML.Send("<td>" & component.insTextbox("PayPal", "200", "100", component.openNull(rsData.Tables(0).Rows(0).Item("PayPal"))) & "</td>")
            HTML.Send("</tr><tr class=""TableBody1"">")
            HTML.Send("<td width=""130""><b>" & component.LangText("Points") & "</b></td>")
            ' Points are shown as stored text in a box 50 wide with a 10-character limit; no
            ' numeric check is made here or in Verify.
            HTML.Send("<td>" & component.insTextbox("UserPoints", "50", "10", component.openNull(rsData.Tables(0).Rows(0).Item("UserPoints"))) & "</td>")
            HTML.Send("</tr>")
            If Left(strPageName, 10) <> "admportals" Then
                HTML.Send("<tr class=""TableBody1"">")
                HTML.Send("<td valign=""top""><b>" & component.LangText("Class") & "</b></td>")
                HTML.Send("<td>")
                ' The onchange alert only warns; the form does nothing else when the class
                ' changes.
                HTML.Send("<select name=""AccessClass"" onchange=""javascript:alert('" & component.LangText("This option will also update the users keys for the new class.") & "')"">")
                ' Admins for whom CompareKeys on AdminSecurity fails get a list without class ID
                ' '2', so they cannot pick that class. Class 2 is also the class that unlocks the
                ' Asterisk extension field below.
                If component.CompareKeys(component.Security("AdminSecurity"), True) = False Then
                    strSQL = "SELECT * FROM AccessClasses WHERE ID <> '2' ORDER BY ClassName"
                Else
                    strSQL = "SELECT * FROM AccessClasses ORDER BY ClassName"
                End If
                rsNewsletters = control.ExecuteSQL(1, strSQL)
                For Each rowN In rsNewsletters.Tables(0).Rows
                strSQL = "SELECT * FROM Members WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "'"
                rsData = control.ExecuteSQL(1, strSQL)
                    ' A non-empty UpdateClass request value takes precedence over the stored class
                    ' when marking the selected option. For example, UpdateClass=3 selects class 3
                    ' whatever the member has stored.
                    If component.Request("UpdateClass", True) <> "" Then
                        HTML.Send("<option value=""" & component.openNull(rowN.Item("ID")) & """" & IIf(Val(component.Request("UpdateClass", True)) = Val(component.openNull(rowN.Item("ID"))), " selected=""selected""", "") & ">" & component.openNull(rowN.Item("ClassName")) & "</option>")
                    Else
                        ' Without UpdateClass, the option whose ID equals the stored AccessClass
                        ' is selected. Both sides are compared through Val.
                        HTML.Send("<option value=""" & component.openNull(rowN.Item("ID")) & """" & IIf(Val(component.openNull(rsData.Tables(0).Rows(0).Item("AccessClass"))) = Val(component.openNull(rowN.Item("ID"))), " selected=""selected""", "") & ">" & component.openNull(rowN.Item("ClassName")) & "</option>")
                    End If
                    rsData.Dispose()
                Next
                HTML.Send("</select>")
                rsNewsletters.Dispose()
                HTML.Send("</td>")
                HTML.Send("</tr>")

                '' Access keys controls
                HTML.Send("<tr class=""TableHeader"">")
                ' The key picker is built from the stored AccessKeys string for this member.
                HTML.Send("<td colspan=""2""><b>" & component.LangText("Access keys for this user") & ":</b></td>")
                HTML.Send("</tr><tr class=""TableBody1"">")
                HTML.Send("<td colspan=""2"">")
                ' GetAccessKeyList receives "1", the stored keys and the form name, and its output
                ' is placed whole in the cell.
                HTML.Send(component.GetAccessKeyList("1", component.openNull(rsData.Tables(0).Rows(0).Item("AccessKeys")), "frmEditMember"))
                HTML.Send("</td>")
                HTML.Send("</tr>")
            Else
                ' This is to ensure forced users to stay in current portal
                HTML.Send(component.insHidden("Sel1", component.openNull(rsData.Tables(0).Rows(0).Item("AccessKeys"))))
                HTML.Send(component.insHidden("AccessClass", component.openNull(rsData.Tables(0).Rows(0).Item("AccessClass"))))
            End If

            ' The extension box appears only for members whose stored AccessClass is 2 and only
            ' when every Asterisk setting in setup 54 is filled. An UpdateClass override does not
            ' affect this test.
            If Val(component.openNull(rsData.Tables(0).Rows(0).Item("AccessClass"))) = 2 And component.Setup(54, "AsteriskEnable") = "Enable" And component.Setup(54, "AsteriskAddress") <> "" And component.Setup(54, "AsteriskPort") <> "" And component.Setup(54, "AsteriskUser") <> "" And component.Setup(54, "AsteriskPass") <> "" Then
                HTML.Send("<tr class=""TableBody1"">")
                HTML.Send("<td width=""130""><b>" & component.LangText("Asterisk Extension") & "</b></td>")
                HTML.Send("<td>" & component.insTextbox("AsteriskExt", "50", "12", component.openNull(rsData.Tables(0).Rows(0).Item("AsteriskExt"))) & "</td>")
                HTML.Send("</tr>")
            End If
            ' Custom Fields
            strSQL = "SELECT * FROM CustomFields WHERE ModuleIDs LIKE '%|29|%' AND PortalIDs LIKE '%|" & component.intPortalID & "|%' ORDER BY Weight,FieldName"
            rsNewsletters = control.ExecuteSQL(1, strSQL)

            If rsNewsletters.Tables(0).Rows.Count > 0 Then
                For Each rowNL In rsNewsletters.Tables(0).Rows
                    ' AnswerType and FieldID of each custom field decide which input
                    ' Custom_Fields_Input renders and which field it is tied to.
                    fldType = component.openNull(rowNL("AnswerType"))
                    fldNextID = component.openNull(rowNL("FieldID"))

                    HTML.Send("<tr class=""TableBody1"">")
                    HTML.Send("<td valign=""top""><b>" & component.openNull(rowNL("FieldName")) & "</b></td>")
                    HTML.Send("<td>")
                    ' The member's ID and module 29, given both as a number and as text, are
                    ' passed along with "1m". Each input is named and filled by
                    ' Custom_Fields_Input, not here.
                    HTML.Send(component.Custom_Fields_Input("frmEditMember", fldType, fldNextID, component.Request("UserId", True), 29, "29", "1m"))
                    HTML.Send("</td>")
                    HTML.Send("</tr>")
                Next
            End If
            rsNewsletters.Dispose()

            ' Newsletters are laid out two per row. intC counts rows from 1, and each odd count
            ' opens a new <tr>. For example, with three newsletters, counts 1 and 3 open rows and
            ' count 2 fills the second cell of the first row.
            rsNewsletters = control.ExecuteSQL(1, "SELECT * FROM Newsletters ORDER BY NewsletName")
            If rsNewsletters.Tables(0).Rows.Count > 0 Then
                rsNLU = New DataSet
                HTML.Send("<tr class=""TableBody1""><td colspan=""2""><b>" & component.LangText("Select the Newsletters you wish to join", True) & ":</b>")
                HTML.Send("<table width=""90%"" border=""0"" align=""center"">")
                For Each rowIN In rsNewsletters.Tables(0).Rows
                    intC += 1
                    If intC Mod 2 = 1 Then HTML.Send("<tr>")
                    ' Rows(intC - 1) is the same row as rowIN, since intC rises by one per row. A
                    ' separate NewslettersUsers query per newsletter checks whether this member is
                    ' subscribed.
                    rsNLU = control.ExecuteSQL(1, "SELECT * FROM NewslettersUsers WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "' AND LetterID='" & component.openNull(rsNewsletters.Tables(0).Rows(intC - 1).Item("LetterID"), True) & "'")
                    If rsNLU.Tables(0).Rows.Count > 0 Then
                        ' The checkbox is named by LetterID with value "1" and is pre-checked when
                        ' a subscription row exists.
                        HTML.Send("<td width=""50%"">" & component.insCheckbox(component.openNull(rsNewsletters.Tables(0).Rows(intC - 1).Item("LetterID")), "1", "checked") & " " & component.openNull(rsNewsletters.Tables(0).Rows(intC - 1).Item("NewsletName")) & "</td>")
                    Else
                        HTML.Send("<td width=""50%"">" & component.insCheckbox(component.openNull(rsNewsletters.Tables(0).Rows(intC - 1).Item("LetterID")), "1") & " " & component.openNull(rsNewsletters.Tables(0).Rows(intC - 1).Item("NewsletName")) & "</td>")
                    End If
                    rsNLU.Dispose()
                Next
                HTML.Send("</table>")
                HTML.Send("</td></tr>")
            End If
            ' Disposed whether or not any newsletters were found, since the query always runs.
            rsNewsletters.Dispose()
            HTML.Send("<tr class=""TableBody1"">")
            ' Cancel goes back one page in the browser history without posting. Save runs Verify,
            ' which submits only when its checks pass.
            HTML.Send("<td colspan=""2"" align=""center""><table border=""0""><tr><td>" & component.InsButton("Cancel", "javascript:history.back(1)") & "</td><td>" & component.InsButton("Save", "javascript:Verify()") & "</td></tr></table></td>")
            HTML.Send("</tr></table>")
            HTML.Send(component.endForm)
        End If
        ' rsData is disposed on both paths, after the error message or after the form is complete.
        rsData.Dispose()
        ' The accumulated StringBlock text, script and form together, is the method's only output.
        strReturn = HTML.HTMLsource
        Return strReturn

    End Function

End Class
