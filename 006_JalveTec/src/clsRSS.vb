' Builds an RSS 2.0 feed for one content area of the site and writes it straight into the current
' HTTP response. Load_RSS_Feed reads the DoAction request value and calls one of thirteen feed
' builders. Each builder follows the same steps: read the site name, run a table query through
' clsDBOpen, then, only if rows came back, send an XML prolog, an rss/channel header and one item
' per row through clsFunctions.send. The builders share the request context and the two helper
' objects held in the class fields. Load_RSS_Feed sets the content type before any builder writes,
' and ends the request only after the builder returns.
Imports System.Web
Imports System.Web.UI
Imports System.Data
Imports System.Web.HttpContext
Imports System.Xml
Imports System.Web.SessionState
Imports System.Configuration.ConfigurationManager

''' <summary>
''' Handles one request: the fields are filled when the object is created, so an instance belongs to
''' the request that was current at construction time.
''' </summary>
Public Class clsRSS
    ''' <summary>
    ''' Captured once at construction; outside a request HttpContext.Current is Nothing, and then
    ''' every use of context in this class would fail.
    ''' </summary>
    Dim context As HttpContext = HttpContext.Current
    ''' <summary>
    ''' Database helper; each feed builder uses its ExecuteSQL to get the DataSet it turns into
    ''' items.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Shared helper used for request reading, settings lookup, query building, null handling, date
    ''' formatting and all output through send.
    ''' </summary>
    Dim component As New clsFunctions

    ''' <summary>
    ''' Entry point. It picks exactly one feed builder by comparing DoAction against thirteen fixed
    ''' strings. A value that matches none of them, including an empty one, writes no body at all,
    ''' but the request is still completed.
    ''' </summary>
    Public Sub Load_RSS_Feed()

        ' Set before any builder runs, so the header is in place before the first send writes
        ' output.
        context.Response.ContentType = "text/plain"
        ' The value is compared with = against literals such as "RealEstate" and "FAQ", so it must
        ' match one of them exactly as spelled here to produce a feed.
        Dim DoAction As String = component.Request("DoAction", True)
        ' Each branch maps one DoAction value to one builder. A new feed needs both a new branch
        ' here and a new builder method.
        If (DoAction = "Articles") Then
            RSS_Articles()
        ElseIf (DoAction = "Auction") Then
            RSS_Auctions()
        ElseIf (DoAction = "Blog") Then
            RSS_Blogs()
        ElseIf (DoAction = "Business") Then
            RSS_Business()
        ElseIf (DoAction = "Classified") Then
            RSS_Classifieds()
        ElseIf (DoAction = "Events") Then
            RSS_Events()
        ElseIf (DoAction = "FAQ") Then
            RSS_FAQ()
        ElseIf (DoAction = "Forums") Then
            RSS_Forums()
        ElseIf (DoAction = "Jobs") Then
            RSS_Jobs()
        ElseIf (DoAction = "Links") Then
            RSS_Links()
        ElseIf (DoAction = "News") Then
            RSS_News()
        ElseIf (DoAction = "Products") Then
            RSS_Products()
        ElseIf (DoAction = "RealEstate") Then
            RSS_Real_Estate()
        End If
        ' Runs after whichever builder was chosen, or none, and skips the rest of the ASP.NET
        ' pipeline for this request, so later page or handler output is not appended to the feed.
        context.ApplicationInstance.CompleteRequest()

    End Sub

    ''' <summary>
    ''' Product feed. Items link to shopmall.aspx and carry ProductID, CatID and ListUnder from each
    ''' row.
    ''' </summary>
    Sub RSS_Products()

        Dim WebsiteName As String = component.Setup(992, "WebsiteName")
        ' The query text comes from Data_Table_Reader for the Products table and goes straight to
        ' ExecuteSQL. Only the first table of the returned DataSet is read below.
        Dim oDataSet As DataSet = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Products, 10, "", ""))
        ' With no rows nothing at all is sent, not even the XML prolog or an empty channel, so the
        ' response body stays empty.
        If (oDataSet.Tables(0).Rows.Count > 0) Then
            ' The prolog must be the first thing written, which is why nothing is sent before this
            ' check passes.
            component.send("<?xml version=""1.0"" encoding=""UTF-8""?>")
            component.send("<rss version=""2.0"">")
            component.send("<channel>")
            ' Channel header block. Its order and content are repeated verbatim in every builder,
            ' so a change to the channel must be made in all thirteen.
            component.send("<title>" & clsEncoding.HTMLEncode(WebsiteName) & "</title>")
            component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host) & "</link>")
            component.send("<description></description>")
            component.send("<language>en-us</language>")
            component.send("<copyright>" & clsEncoding.HTMLEncode("Copyright " & Today.Year & " " & WebsiteName) & "</copyright>")
            ' Uses the server's current time at the moment the feed is built, not any date taken
            ' from the rows.
            component.send("<lastBuildDate>" & clsEncoding.HTMLEncode(Now) & "</lastBuildDate>")
            ' Rows are written in the order the query returned them; no sorting or filtering
            ' happens here.
            For Each oRow As DataRow In oDataSet.Tables(0).Rows
                component.send("<item>")
                ' openNull wraps each column read, so a database null in the row is handled by
                ' that helper before encoding.
                component.send("<title>" & clsEncoding.HTMLEncode(component.openNull(oRow("ProductName"))) & "</title>")
                ' The whole URL, including its & separators and the row values, is passed through
                ' HTMLEncode as one string. Row values are joined into the query string as they
                ' are, with no URL encoding of their own.
                component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host & "/shopmall.aspx?DoAction=Display" & _
                "&ProductID=" & component.openNull(oRow("ProductID")) & "&CatID=" & component.openNull(oRow("CatID")) & _
                "&ListUnder=" & component.openNull(oRow("ListUnder"))) & "</link>")
                component.send("<description>" & clsEncoding.HTMLEncode(component.openNull(oRow("Description"))) & "</description>")
                component.send("<author>" & clsEncoding.HTMLEncode(WebsiteName) & "</author>")
                ' pubDate is the row's DatePosted value as openNull returns it; no date formatting
                ' is applied here.
                component.send("<pubDate>" & clsEncoding.HTMLEncode(component.openNull(oRow("DatePosted"))) & "</pubDate>")
                component.send("</item>")
            Next
            ' The closing tags are only reached inside the row check, so every feed that is
            ' started is also closed.
            component.send("</channel>")
            component.send("</rss>")
        End If
        ' Runs whether or not any rows were found, but it is skipped if a send or column read
        ' throws first.
        oDataSet.Dispose()
        oDataSet = Nothing
        
    End Sub

    ''' <summary>
    ''' Real estate feed. Items link to realestate.aspx and are keyed by the row's PropertyID
    ''' column together with CatID.
    ''' </summary>
    Sub RSS_Real_Estate()

        Dim WebsiteName As String = component.Setup(992, "WebsiteName")
        Dim oDataSet As New DataSet
        ' The DataSet created on the declaration line is replaced at once by the one ExecuteSQL
        ' returns; only that returned set is disposed below.
        oDataSet = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.RealEstate, 10, "", ""))
        If (oDataSet.Tables(0).Rows.Count > 0) Then
            component.send("<?xml version=""1.0"" encoding=""UTF-8""?>")
            component.send("<rss version=""2.0"">")
            component.send("<channel>")
            component.send("<title>" & clsEncoding.HTMLEncode(WebsiteName) & "</title>")
            component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host) & "</link>")
            component.send("<description></description>")
            component.send("<language>en-us</language>")
            component.send("<copyright>" & clsEncoding.HTMLEncode("Copyright " & Today.Year & " " & WebsiteName) & "</copyright>")
            component.send("<lastBuildDate>" & clsEncoding.HTMLEncode(Now) & "</lastBuildDate>")
            For Each oRow As DataRow In oDataSet.Tables(0).Rows
                component.send("<item>")
                component.send("<title>" & clsEncoding.HTMLEncode(component.openNull(oRow("Title"))) & "</title>")
                ' Unlike the product, forum, classified, business and auction feeds, this link has
                ' no ListUnder parameter.
                component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host & "/realestate.aspx?DoAction=Display" & _
                "&PropertyID=" & component.openNull(oRow("PropertyID")) & "&CatID=" & component.openNull(oRow("CatID"))) & "</link>")
                component.send("<description>" & clsEncoding.HTMLEncode(component.openNull(oRow("Description"))) & "</description>")
                component.send("<author>" & clsEncoding.HTMLEncode(WebsiteName) & "</author>")
                component.send("<pubDate>" & clsEncoding.HTMLEncode(component.openNull(oRow("DatePosted"))) & "</pubDate>")
                component.send("</item>")
            Next
            component.send("</channel>")
            component.send("</rss>")
        End If
        oDataSet.Dispose()
        oDataSet = Nothing

    End Sub

    ''' <summary>
    ''' News feed. Items link to news.aspx by NewsID alone, with no DoAction parameter.
    ''' </summary>
    Sub RSS_News()

        Dim WebsiteName As String = component.Setup(992, "WebsiteName")
        Dim oDataSet As New DataSet
        oDataSet = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.News, 10, "", ""))
        If (oDataSet.Tables(0).Rows.Count > 0) Then
            component.send("<?xml version=""1.0"" encoding=""UTF-8""?>")
            component.send("<rss version=""2.0"">")
            component.send("<channel>")
            component.send("<title>" & clsEncoding.HTMLEncode(WebsiteName) & "</title>")
            component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host) & "</link>")
            component.send("<description></description>")
            component.send("<language>en-us</language>")
            component.send("<copyright>" & clsEncoding.HTMLEncode("Copyright " & Today.Year & " " & WebsiteName) & "</copyright>")
            component.send("<lastBuildDate>" & clsEncoding.HTMLEncode(Now) & "</lastBuildDate>")
            For Each oRow As DataRow In oDataSet.Tables(0).Rows
                component.send("<item>")
                ' The title joins the Topic with the posting date in brackets. Format_Date's
                ' result has every "/" replaced by "-", so a formatted date "a/b/c" gives the
                ' title "Topic (a-b-c)". The date is read through openNull before formatting.
                component.send("<title>" & clsEncoding.HTMLEncode(component.openNull(oRow("Topic")) & " (" & Replace(component.Format_Date(component.openNull(oRow("DatePosted")), 1, 1), "/", "-") & ")") & "</title>")
                component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host & _
                "/news.aspx?NewsID=" & component.openNull(oRow("NewsID"))) & "</link>")
                ' The description is the Headline when it is not empty, otherwise the Message. IIf
                ' evaluates both branches, so Message is always read even when Headline is used.
                component.send("<description>" & clsEncoding.HTMLEncode(IIf(component.openNull(oRow("Headline")) <> "", _
                component.openNull(oRow("Headline")), component.openNull(oRow("Message")))) & "</description>")
                component.send("<author>" & clsEncoding.HTMLEncode(WebsiteName) & "</author>")
                ' The raw DatePosted is used here, unlike the title above, where the same value
                ' was formatted.
                component.send("<pubDate>" & clsEncoding.HTMLEncode(component.openNull(oRow("DatePosted"))) & "</pubDate>")
                component.send("</item>")
            Next
            component.send("</channel>")
            component.send("</rss>")
        End If
        oDataSet.Dispose()
        oDataSet = Nothing

    End Sub

    ''' <summary>
    ''' Link directory feed. Items point to a redirect page on this site, not directly to the linked
    ''' address.
    ''' </summary>
    Sub RSS_Links()

        Dim WebsiteName As String = component.Setup(992, "WebsiteName")
        Dim oDataSet As New DataSet
        ' Unlike every other builder, this one passes "DatePosted" as the third Data_Table_Reader
        ' argument; the others pass an empty string there.
        oDataSet = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Links, 10, "DatePosted", ""))
        If (oDataSet.Tables(0).Rows.Count > 0) Then
            component.send("<?xml version=""1.0"" encoding=""UTF-8""?>")
            component.send("<rss version=""2.0"">")
            component.send("<channel>")
            component.send("<title>" & clsEncoding.HTMLEncode(WebsiteName) & "</title>")
            component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host) & "</link>")
            component.send("<description></description>")
            component.send("<language>en-us</language>")
            component.send("<copyright>" & clsEncoding.HTMLEncode("Copyright " & Today.Year & " " & WebsiteName) & "</copyright>")
            component.send("<lastBuildDate>" & clsEncoding.HTMLEncode(Now) & "</lastBuildDate>")
            For Each oRow As DataRow In oDataSet.Tables(0).Rows
                component.send("<item>")
                component.send("<title>" & clsEncoding.HTMLEncode(component.openNull(oRow("LinkName"))) & "</title>")
                ' The item link goes through links.aspx with DoAction=Redirect and the LinkID, so
                ' readers who follow it pass through this site first.
                component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host & _
                "/links.aspx?DoAction=Redirect&LinkID=" & component.openNull(oRow("LinkID"))) & "</link>")
                component.send("<description>" & clsEncoding.HTMLEncode(component.openNull(oRow("Description"))) & "</description>")
                component.send("<author>" & clsEncoding.HTMLEncode(WebsiteName) & "</author>")
                component.send("<pubDate>" & clsEncoding.HTMLEncode(component.openNull(oRow("DatePosted"))) & "</pubDate>")
                component.send("</item>")
            Next
            component.send("</channel>")
            component.send("</rss>")
        End If
        oDataSet.Dispose()
        oDataSet = Nothing

    End Sub

    ''' <summary>
    ''' Job feed. Each item's link needs three keys from the row: CompanyID, JobID and TitleID.
    ''' </summary>
    Sub RSS_Jobs()

        Dim WebsiteName As String = component.Setup(992, "WebsiteName")
        Dim oDataSet As New DataSet
        oDataSet = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Jobs, 10, "", ""))
        If (oDataSet.Tables(0).Rows.Count > 0) Then
            component.send("<?xml version=""1.0"" encoding=""UTF-8""?>")
            component.send("<rss version=""2.0"">")
            component.send("<channel>")
            component.send("<title>" & clsEncoding.HTMLEncode(WebsiteName) & "</title>")
            component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host) & "</link>")
            component.send("<description></description>")
            component.send("<language>en-us</language>")
            component.send("<copyright>" & clsEncoding.HTMLEncode("Copyright " & Today.Year & " " & WebsiteName) & "</copyright>")
            component.send("<lastBuildDate>" & clsEncoding.HTMLEncode(Now) & "</lastBuildDate>")
            For Each oRow As DataRow In oDataSet.Tables(0).Rows
                component.send("<item>")
                component.send("<title>" & clsEncoding.HTMLEncode(component.openNull(oRow("JobTitle"))) & "</title>")
                ' All three IDs are appended in the order company, job, title; a missing column in
                ' the query result would make the row read fail.
                component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host & "/jobs.aspx?DoAction=Display" & _
                "&CompanyID=" & component.openNull(oRow("CompanyID")) & "&JobID=" & component.openNull(oRow("JobID")) & _
                "&TitleID=" & component.openNull(oRow("TitleID"))) & "</link>")
                component.send("<description>" & clsEncoding.HTMLEncode(component.openNull(oRow("Description"))) & "</description>")
                component.send("<author>" & clsEncoding.HTMLEncode(WebsiteName) & "</author>")
                component.send("<pubDate>" & clsEncoding.HTMLEncode(component.openNull(oRow("DatePosted"))) & "</pubDate>")
                component.send("</item>")
            Next
            component.send("</channel>")
            component.send("</rss>")
        End If
        oDataSet.Dispose()
        oDataSet = Nothing

    End Sub

    ''' <summary>
    ''' Forum feed built from topic rows: Subject becomes the title and Message the description.
    ''' </summary>
    Sub RSS_Forums()

        Dim WebsiteName As String = component.Setup(992, "WebsiteName")
        Dim oDataSet As New DataSet
        oDataSet = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Forums, 10, "", ""))
        If (oDataSet.Tables(0).Rows.Count > 0) Then
            component.send("<?xml version=""1.0"" encoding=""UTF-8""?>")
            component.send("<rss version=""2.0"">")
            component.send("<channel>")
            component.send("<title>" & clsEncoding.HTMLEncode(WebsiteName) & "</title>")
            component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host) & "</link>")
            component.send("<description></description>")
            component.send("<language>en-us</language>")
            component.send("<copyright>" & clsEncoding.HTMLEncode("Copyright " & Today.Year & " " & WebsiteName) & "</copyright>")
            component.send("<lastBuildDate>" & clsEncoding.HTMLEncode(Now) & "</lastBuildDate>")
            For Each oRow As DataRow In oDataSet.Tables(0).Rows
                component.send("<item>")
                component.send("<title>" & clsEncoding.HTMLEncode(component.openNull(oRow("Subject"))) & "</title>")
                component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host & "/forums.aspx?DoAction=Display" & _
                "&TopicID=" & component.openNull(oRow("TopicID")) & "&CatID=" & component.openNull(oRow("CatID")) & _
                "&ListUnder=" & component.openNull(oRow("ListUnder"))) & "</link>")
                ' The full Message text is encoded into the description with no shortening.
                component.send("<description>" & clsEncoding.HTMLEncode(component.openNull(oRow("Message"))) & "</description>")
                component.send("<author>" & clsEncoding.HTMLEncode(WebsiteName) & "</author>")
                component.send("<pubDate>" & clsEncoding.HTMLEncode(component.openNull(oRow("DatePosted"))) & "</pubDate>")
                component.send("</item>")
            Next
            component.send("</channel>")
            component.send("</rss>")
        End If
        oDataSet.Dispose()
        oDataSet = Nothing

    End Sub

    ''' <summary>
    ''' FAQ feed. The Question becomes the title and the Answer the description.
    ''' </summary>
    Sub RSS_FAQ()

        Dim WebsiteName As String = component.Setup(992, "WebsiteName")
        Dim oDataSet As New DataSet
        oDataSet = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.FAQs, 10, "", ""))
        If (oDataSet.Tables(0).Rows.Count > 0) Then
            component.send("<?xml version=""1.0"" encoding=""UTF-8""?>")
            component.send("<rss version=""2.0"">")
            component.send("<channel>")
            component.send("<title>" & clsEncoding.HTMLEncode(WebsiteName) & "</title>")
            component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host) & "</link>")
            component.send("<description></description>")
            component.send("<language>en-us</language>")
            component.send("<copyright>" & clsEncoding.HTMLEncode("Copyright " & Today.Year & " " & WebsiteName) & "</copyright>")
            component.send("<lastBuildDate>" & clsEncoding.HTMLEncode(Now) & "</lastBuildDate>")
            For Each oRow As DataRow In oDataSet.Tables(0).Rows
                component.send("<item>")
                component.send("<title>" & clsEncoding.HTMLEncode(component.openNull(oRow("Question"))) & "</title>")
                ' The link carries only CatID and ListUnder, with no question identifier, so all
                ' questions in the same category share one item link.
                component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host & "/faq.aspx?CatID=" & component.openNull(oRow("CatID")) & _
                "&ListUnder=" & component.openNull(oRow("ListUnder"))) & "</link>")
                component.send("<description>" & clsEncoding.HTMLEncode(component.openNull(oRow("Answer"))) & "</description>")
                component.send("<author>" & clsEncoding.HTMLEncode(WebsiteName) & "</author>")
                component.send("<pubDate>" & clsEncoding.HTMLEncode(component.openNull(oRow("DatePosted"))) & "</pubDate>")
                component.send("</item>")
            Next
            component.send("</channel>")
            component.send("</rss>")
        End If
        oDataSet.Dispose()
        oDataSet = Nothing

    End Sub

    ''' <summary>
    ''' Event feed. Items take their description from Notes and open through DoAction=ViewEvent.
    ''' </summary>
    Sub RSS_Events()

        Dim WebsiteName As String = component.Setup(992, "WebsiteName")
        Dim oDataSet As New DataSet
        oDataSet = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Events, 10, "", ""))
        If (oDataSet.Tables(0).Rows.Count > 0) Then
            component.send("<?xml version=""1.0"" encoding=""UTF-8""?>")
            component.send("<rss version=""2.0"">")
            component.send("<channel>")
            component.send("<title>" & clsEncoding.HTMLEncode(WebsiteName) & "</title>")
            component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host) & "</link>")
            component.send("<description></description>")
            component.send("<language>en-us</language>")
            component.send("<copyright>" & clsEncoding.HTMLEncode("Copyright " & Today.Year & " " & WebsiteName) & "</copyright>")
            component.send("<lastBuildDate>" & clsEncoding.HTMLEncode(Now) & "</lastBuildDate>")
            For Each oRow As DataRow In oDataSet.Tables(0).Rows
                component.send("<item>")
                component.send("<title>" & clsEncoding.HTMLEncode(component.openNull(oRow("Subject"))) & "</title>")
                ' The link needs only the EventID; no category keys are added.
                component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host & _
                "/events.aspx?DoAction=ViewEvent&EventID=" & component.openNull(oRow("EventID"))) & "</link>")
                component.send("<description>" & clsEncoding.HTMLEncode(component.openNull(oRow("Notes"))) & "</description>")
                component.send("<author>" & clsEncoding.HTMLEncode(WebsiteName) & "</author>")
                ' The only builder whose pubDate comes from EventDate rather than a posting date,
                ' so the item date is the event's own date.
                component.send("<pubDate>" & clsEncoding.HTMLEncode(component.openNull(oRow("EventDate"))) & "</pubDate>")
                component.send("</item>")
            Next
            component.send("</channel>")
            component.send("</rss>")
        End If
        oDataSet.Dispose()
        oDataSet = Nothing

    End Sub

    ''' <summary>
    ''' Classified ads feed. Items link to classifieds.aspx with AdID, CatID and ListUnder.
    ''' </summary>
    Sub RSS_Classifieds()

        Dim WebsiteName As String = component.Setup(992, "WebsiteName")
        Dim oDataSet As New DataSet
        oDataSet = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Classifieds, 10, "", ""))
        If (oDataSet.Tables(0).Rows.Count > 0) Then
            component.send("<?xml version=""1.0"" encoding=""UTF-8""?>")
            component.send("<rss version=""2.0"">")
            component.send("<channel>")
            component.send("<title>" & clsEncoding.HTMLEncode(WebsiteName) & "</title>")
            component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host) & "</link>")
            component.send("<description></description>")
            component.send("<language>en-us</language>")
            component.send("<copyright>" & clsEncoding.HTMLEncode("Copyright " & Today.Year & " " & WebsiteName) & "</copyright>")
            component.send("<lastBuildDate>" & clsEncoding.HTMLEncode(Now) & "</lastBuildDate>")
            For Each oRow As DataRow In oDataSet.Tables(0).Rows
                component.send("<item>")
                component.send("<title>" & clsEncoding.HTMLEncode(component.openNull(oRow("Title"))) & "</title>")
                ' Uses the same AdID/CatID/ListUnder key set as the auction feed, but points at
                ' classifieds.aspx instead of auction.aspx.
                component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host & "/classifieds.aspx?DoAction=Display" & _
                "&AdID=" & component.openNull(oRow("AdID")) & "&CatID=" & component.openNull(oRow("CatID")) & _
                "&ListUnder=" & component.openNull(oRow("ListUnder"))) & "</link>")
                component.send("<description>" & clsEncoding.HTMLEncode(component.openNull(oRow("Description"))) & "</description>")
                component.send("<author>" & clsEncoding.HTMLEncode(WebsiteName) & "</author>")
                component.send("<pubDate>" & clsEncoding.HTMLEncode(component.openNull(oRow("DatePosted"))) & "</pubDate>")
                component.send("</item>")
            Next
            component.send("</channel>")
            component.send("</rss>")
        End If
        oDataSet.Dispose()
        oDataSet = Nothing

    End Sub

    ''' <summary>
    ''' Business directory feed. BusinessName becomes the item title.
    ''' </summary>
    Sub RSS_Business()

        Dim WebsiteName As String = component.Setup(992, "WebsiteName")
        Dim oDataSet As New DataSet
        oDataSet = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Business, 10, "", ""))
        If (oDataSet.Tables(0).Rows.Count > 0) Then
            component.send("<?xml version=""1.0"" encoding=""UTF-8""?>")
            component.send("<rss version=""2.0"">")
            component.send("<channel>")
            component.send("<title>" & clsEncoding.HTMLEncode(WebsiteName) & "</title>")
            component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host) & "</link>")
            component.send("<description></description>")
            component.send("<language>en-us</language>")
            component.send("<copyright>" & clsEncoding.HTMLEncode("Copyright " & Today.Year & " " & WebsiteName) & "</copyright>")
            component.send("<lastBuildDate>" & clsEncoding.HTMLEncode(Now) & "</lastBuildDate>")
            For Each oRow As DataRow In oDataSet.Tables(0).Rows
                component.send("<item>")
                component.send("<title>" & clsEncoding.HTMLEncode(component.openNull(oRow("BusinessName"))) & "</title>")
                ' The link is keyed by BusinessID together with CatID and ListUnder from the same
                ' row.
                component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host & "/businesses.aspx?DoAction=Display" & _
                "&BusinessID=" & component.openNull(oRow("BusinessID")) & "&CatID=" & component.openNull(oRow("CatID")) & _
                "&ListUnder=" & component.openNull(oRow("ListUnder"))) & "</link>")
                component.send("<description>" & clsEncoding.HTMLEncode(component.openNull(oRow("Description"))) & "</description>")
                component.send("<author>" & clsEncoding.HTMLEncode(WebsiteName) & "</author>")
                component.send("<pubDate>" & clsEncoding.HTMLEncode(component.openNull(oRow("DatePosted"))) & "</pubDate>")
                component.send("</item>")
            Next
            component.send("</channel>")
            component.send("</rss>")
        End If
        oDataSet.Dispose()
        oDataSet = Nothing

    End Sub

    ''' <summary>
    ''' Blog feed. The BlogName is the item title and the post Message is the description.
    ''' </summary>
    Sub RSS_Blogs()

        Dim WebsiteName As String = component.Setup(992, "WebsiteName")
        Dim oDataSet As New DataSet
        oDataSet = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Blogs, 10, "", ""))
        If (oDataSet.Tables(0).Rows.Count > 0) Then
            component.send("<?xml version=""1.0"" encoding=""UTF-8""?>")
            component.send("<rss version=""2.0"">")
            component.send("<channel>")
            component.send("<title>" & clsEncoding.HTMLEncode(WebsiteName) & "</title>")
            component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host) & "</link>")
            component.send("<description></description>")
            component.send("<language>en-us</language>")
            component.send("<copyright>" & clsEncoding.HTMLEncode("Copyright " & Today.Year & " " & WebsiteName) & "</copyright>")
            component.send("<lastBuildDate>" & clsEncoding.HTMLEncode(Now) & "</lastBuildDate>")
            For Each oRow As DataRow In oDataSet.Tables(0).Rows
                component.send("<item>")
                component.send("<title>" & clsEncoding.HTMLEncode(component.openNull(oRow("BlogName"))) & "</title>")
                ' Blog items open through DoAction=BlogRead keyed only by BlogID.
                component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host & _
                "/blogs.aspx?DoAction=BlogRead&BlogID=" & component.openNull(oRow("BlogID"))) & "</link>")
                component.send("<description>" & clsEncoding.HTMLEncode(component.openNull(oRow("Message"))) & "</description>")
                component.send("<author>" & clsEncoding.HTMLEncode(WebsiteName) & "</author>")
                component.send("<pubDate>" & clsEncoding.HTMLEncode(component.openNull(oRow("DatePosted"))) & "</pubDate>")
                component.send("</item>")
            Next
            component.send("</channel>")
            component.send("</rss>")
        End If
        oDataSet.Dispose()
        oDataSet = Nothing

    End Sub

    ''' <summary>
    ''' Auction feed. Its row columns and link parameters match the classified feed; only the target
    ''' page differs.
    ''' </summary>
    Sub RSS_Auctions()

        Dim WebsiteName As String = component.Setup(992, "WebsiteName")
        Dim oDataSet As New DataSet
        oDataSet = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Auctions, 10, "", ""))
        If (oDataSet.Tables(0).Rows.Count > 0) Then
            component.send("<?xml version=""1.0"" encoding=""UTF-8""?>")
            component.send("<rss version=""2.0"">")
            component.send("<channel>")
            component.send("<title>" & clsEncoding.HTMLEncode(WebsiteName) & "</title>")
            component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host) & "</link>")
            component.send("<description></description>")
            component.send("<language>en-us</language>")
            component.send("<copyright>" & clsEncoding.HTMLEncode("Copyright " & Today.Year & " " & WebsiteName) & "</copyright>")
            component.send("<lastBuildDate>" & clsEncoding.HTMLEncode(Now) & "</lastBuildDate>")
            For Each oRow As DataRow In oDataSet.Tables(0).Rows
                component.send("<item>")
                component.send("<title>" & clsEncoding.HTMLEncode(component.openNull(oRow("Title"))) & "</title>")
                ' AdID, CatID and ListUnder are read from the auction row and appended in that
                ' order.
                component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host & "/auction.aspx?DoAction=Display" & _
                "&AdID=" & component.openNull(oRow("AdID")) & "&CatID=" & component.openNull(oRow("CatID")) & _
                "&ListUnder=" & component.openNull(oRow("ListUnder"))) & "</link>")
                component.send("<description>" & clsEncoding.HTMLEncode(component.openNull(oRow("Description"))) & "</description>")
                component.send("<author>" & clsEncoding.HTMLEncode(WebsiteName) & "</author>")
                component.send("<pubDate>" & clsEncoding.HTMLEncode(component.openNull(oRow("DatePosted"))) & "</pubDate>")
                component.send("</item>")
            Next
            component.send("</channel>")
            component.send("</rss>")
        End If
        oDataSet.Dispose()
        oDataSet = Nothing

    End Sub

    ''' <summary>
    ''' Article feed. It is the only builder whose item author and date come from the row rather
    ''' than from the site name and DatePosted.
    ''' </summary>
    Sub RSS_Articles()

        Dim WebsiteName As String = component.Setup(992, "WebsiteName")
        Dim oDataSet As New DataSet
        oDataSet = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Articles, 10, "", ""))
        If (oDataSet.Tables(0).Rows.Count > 0) Then
            component.send("<?xml version=""1.0"" encoding=""UTF-8""?>")
            component.send("<rss version=""2.0"">")
            component.send("<channel>")
            component.send("<title>" & clsEncoding.HTMLEncode(WebsiteName) & "</title>")
            component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host) & "</link>")
            component.send("<description></description>")
            component.send("<language>en-us</language>")
            component.send("<copyright>" & clsEncoding.HTMLEncode("Copyright " & Today.Year & " " & WebsiteName) & "</copyright>")
            component.send("<lastBuildDate>" & clsEncoding.HTMLEncode(Now) & "</lastBuildDate>")
            For Each oRow As DataRow In oDataSet.Tables(0).Rows
                component.send("<item>")
                component.send("<title>" & clsEncoding.HTMLEncode(component.openNull(oRow("Headline"))) & "</title>")
                component.send("<link>" & clsEncoding.HTMLEncode("http://" & context.Request.Url.Host & "/articles.aspx?DoAction=Display" & _
                "&ArticleID=" & component.openNull(oRow("ArticleID")) & "&CatID=" & component.openNull(oRow("CatID"))) & "</link>")
                component.send("<description>" & clsEncoding.HTMLEncode(component.openNull(oRow("Summary"))) & "</description>")
                ' Author is the row's Author column, so each item can name a different writer; all
                ' other feeds use the site name here.
                component.send("<author>" & clsEncoding.HTMLEncode(component.openNull(oRow("Author"))) & "</author>")
                ' The date comes from the Headline_Date column, so the Articles query result must
                ' contain that column instead of DatePosted for this line to work.
                component.send("<pubDate>" & clsEncoding.HTMLEncode(component.openNull(oRow("Headline_Date"))) & "</pubDate>")
                component.send("</item>")
            Next
            component.send("</channel>")
            component.send("</rss>")
        End If
        oDataSet.Dispose()
        oDataSet = Nothing

    End Sub

End Class
