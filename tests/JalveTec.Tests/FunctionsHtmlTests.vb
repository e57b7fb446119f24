''' <summary>
''' clsFunctions.Html.vb (the HTML builders) through the module classes that draw with them, and
''' the rules those pages rest on: paging by Page and RecPerAPage, row alternation, escaping and
''' the checked/selected branches of the inputs. Settings are handed to the request as Setup's
''' read of table Scripts would leave them, so no database is needed.
''' </summary>
Public Class FunctionsHtmlTests

    Public Sub New()
        ' The test folder is set as the site root, just as the database fixture does. No database
        ' is opened.
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
    End Sub

    ''' <summary>
    ''' The settings give RecPerAPage 10, and modules adds extra module sections. The clsFunctions
    ''' is created after the request is open.
    ''' </summary>
    Private Shared Function Site(ByVal page As String, Optional ByVal query As String = "", Optional ByVal modules As String = "") As clsFunctions
        Dim ctx = WebContext.Open(page, query)
        ctx.Items("clsFunctions.SetupXML") = "<ROOTLEVEL><MODULE992><SiteLang>EN-US</SiteLang><RecPerAPage>10</RecPerAPage></MODULE992>" & modules & "</ROOTLEVEL>"
        Return New clsFunctions
    End Function

    <Fact>
    Public Sub MemberListRowsAlternateAndOpenTheMember()
        Site("admmembers.aspx")
        Dim errors As New clsMemberErrors
        ' The quote in "u\"1" and the "<" in "ann<" must come out encoded. Row 1 takes class
        ' TableBody1 and row 2 TableBody2.
        Dim row1 = errors.ADM_Members_Show_Row(1, "u""1", "ann<", "Ann", "Lee", "a@b.test", "True", "", "")
        Assert.Contains("<tr class=""TableBody1"">", row1)
        Assert.Contains("<input type=""checkbox"" name=""UserID"" value=""u&quot;1""/>", row1)
        Assert.Contains("<td class=""TableBody1"" onclick=""document.location.href=", row1)
        Assert.Contains("admmembers.aspx?DoAction=ModifyMember", row1)
        Assert.Contains(" style=""cursor:pointer"">ann&lt;</td>", row1)
        Assert.Contains("<td class=""TableBody2""", errors.ADM_Members_Show_Row(2, "u2", "bob", "", "", "", "", "", ""))
    End Sub

    <Fact>
    Public Sub WeatherFormIsAFieldsetThatPostsToItsPage()
        Site("weather.aspx", "", "<MODULE55><WeatherEnable>Enable</WeatherEnable></MODULE55>")
        Dim html = New clsWeather().USR_Weather_Main()
        Assert.Contains("<form action=""weather.aspx"" name=""frmWeather"" id=""idWeather"" method=""post""", html)
        Assert.Contains("onsubmit=""try{Verify();return false;}catch(e){return true;}""", html)
        Assert.Contains("<legend id=""lgWeather"">", html)
        Assert.Contains("<label class=""formLabel"">Postal Code</label>", html)
        Assert.Contains("name=""ZipCode"" id=""ZipCode"" value="""" maxlength=""12"" class=""Textbox"" style=""width:100px;""", html)
        ' FieldsetButtons without Cancel, then endFieldset closes fieldset, form and box.
        Assert.Contains("<div class=""fieldsetButton""><a href=""javascript:document.frmWeather.submit()"" class=""button""><span>Display</span></a></div>", html)
        Assert.DoesNotContain("Cancel", html)
        Assert.Contains("</fieldset>" & vbNewLine & "</form>" & vbNewLine & "</div>", html)
    End Sub

    <Fact>
    Public Sub TitleHeaderAndSortCells()
        Dim component = Site("auction.aspx", "OrderBy=AA.Title")
        ' The ~~ markers are dropped from the title, so "Top ~~5~~ Newest Auctions" shows as "Top
        ' 5 Newest Auctions".
        Dim title = component.drawTitleBar("Top ~~5~~ Newest Auctions", "4", "rss.aspx?DoAction=Auction", True)
        Assert.StartsWith("<tr class=""TableTitle""><td width=""100%"" colspan=""4""><a href=""rss.aspx?DoAction=Auction"" target=""_blank""", title)
        Assert.EndsWith("<b>Top 5 Newest Auctions</b></td></tr>", title)
        ' Row 0 is the header row unless the caller says otherwise.
        Assert.Equal("<td class=""TableHeader"">Title</td>", component.drawColumn(1, 0, "Title"))
        Assert.Equal("<td class=""EventBlank""></td>", component.drawColumn(0, 0, "", False, "", 0, "", "", "", "", True, "EventBlank", "", ""))
        Assert.Equal("<td width=""33%"" align=""center"">x</td>", component.drawColumn(1, 3, "x", False, "", 0, "", "", "33%", "center", False, "", "", ""))
        ' The list is in AA.Title order, so its header link reverses it; another column sorts by itself.
        Assert.Contains("href=""auction.aspx?OrderBy=AA.Title+DESC""", component.drawSortColumn(1, 0, "Title", "auction.aspx?OrderBy=[[OrderBy]]", "AA.Title"))
        Assert.Contains("href=""auction.aspx?OrderBy=M.Username""", component.drawSortColumn(2, 0, "Username", "auction.aspx?OrderBy=[[OrderBy]]", "M.Username"))
    End Sub

    <Fact>
    Public Sub InputsEncodeValuesAndMarkTheirChoice()
        Dim component = Site("account.aspx")
        ' & becomes &amp; and " becomes &quot; inside the value attribute.
        Assert.Equal("<input type=""hidden"" name=""ComeBackTo"" value=""a.aspx?x=1&amp;y=&quot;2&quot;"" id=""ComeBackTo""/>", component.insHidden("ComeBackTo", "a.aspx?x=1&y=""2"""))
        Assert.Contains(">&lt;/textarea&gt;&lt;b&gt;</textarea>", component.insTextarea("Description", "250", "70", "</textarea><b>"))
        ' insCheckbox accepts either the bare word "checked" or a full attribute, and both produce
        ' checked="checked".
        Assert.Contains(" checked=""checked""/>", component.insCheckbox("Shared", "1", "checked"))
        Assert.Contains(" checked=""checked"" onclick=""x()""/>", component.insCheckbox("Shared", "1", " checked=""checked""", "", " onclick=""x()"""))
        Assert.DoesNotContain("checked", component.insCheckbox("Shared", "1", ""))
        Assert.Contains("value=""0"" checked=""checked""/>", component.insRadio("Gender", "0", " checked=""checked"""))
        Assert.DoesNotContain("checked", component.insRadio("Gender", "1", ""))
        Assert.Contains("<option value=""Yes"" selected=""selected"">Yes</option><option value=""No"">No</option>", component.insSelect_YN("ShowMain", True))
        Assert.Contains("<option value=""No"" selected=""selected"">", component.insSelect_YN("Price1", False))
        ' With 3 and 2, the list ends at option 3 and has 2 selected, and changing it posts
        ' DoAction=UpdateWeight.
        Dim weight = component.insWeight(3, 2, "/cwadmin/admfaq.aspx?FAQID=7&", "UpdateWeight")
        Assert.Contains("<option value=""2"" selected=""selected"">2</option><option value=""3"">3</option></select>", weight)
        Assert.Contains("DoAction=UpdateWeight", weight)
    End Sub

    <Fact>
    Public Sub PagesFollowThePageValueAndRecPerAPage()
        Dim component = Site("links.aspx", "Page=3")
        ' Callers pass RecPerAPage - 1 (9 here): 25 rows make three pages of ten.
        Dim pages = component.PageList(25, 9, 2, "links.aspx?CatID=4&")
        Assert.Contains("href=""links.aspx?CatID=4&amp;Page=1""", pages)
        Assert.Contains("<b class=""PageCurrent"">2</b>", pages)
        Assert.Contains("href=""links.aspx?CatID=4&amp;Page=3""", pages)
        Assert.DoesNotContain("Page=4", pages)
        ' Ten rows fit on one page, so no page list is drawn at all.
        Assert.Equal("", component.PageList(10, 9, 1, "links.aspx?"))
        ' Without the caller's values the page comes from the request and the size from RecPerAPage.
        Assert.Contains("<b class=""PageCurrent"">3</b>", component.PageList(25, 0, 0, "links.aspx?"))
        ' A target frame turns each link into an ajaxLoadPage call. The text is HTML-decoded
        ' before comparing.
        Assert.Contains("parent.ajaxLoadPage('comment.aspx?Page=1','idCommentShow');return false;", HttpUtility.HtmlDecode(component.PageList(12, 9, 2, "comment.aspx?", "parent.idCommentShow")))
        ' Odd rows 1 and 3 give True and row 2 gives False. `And` evaluates both calls.
        Assert.True(component.OffSetRows(1) And component.OffSetRows(3))
        Assert.False(component.OffSetRows(2))
    End Sub
End Class
