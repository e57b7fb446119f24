Imports Microsoft.VisualBasic
Imports System.Xml
Imports System.Data
Imports System.Web
Public Class clsFacebook

    ''' <summary>
    ''' Shared helpers: component reads request fields and site settings, and control runs the
    ''' queries.
    ''' </summary>
    Dim component As clsFunctions = New clsFunctions
    Dim control As clsDBOpen = New clsDBOpen

    ''' <summary>
    ''' Builds a bare HTML page whose head holds a title and Open Graph meta tags describing the
    ''' item picked by the ModuleID request value; the body is left empty. Each case adds its own
    ''' tags, and og:site_name is added after every case.
    ''' </summary>
    Public Function Load_Page() As String

        Dim strReturn As String
        Dim strXML As New StringBlock
        Dim ds, dsImage As New DataSet
        Dim strAbsLoc As String = "http://" & System.Web.HttpContext.Current.Request.ServerVariables("SERVER_NAME")
        Dim strRedirect As String = ""
        Dim component2 As clsTemplate = New clsTemplate

        strXML.Send("<html>")

        strXML.Send("<head>")

        ' Val turns a missing or non-numeric ModuleID into 0, which falls to Case Else.
        Select Case Val(component.Request("ModuleID", True))

            ' Business listing: if no business matches BusinessID, this case writes no tags at all
            ' and the head gets only og:site_name.
            Case 20
                ds = control.ExecuteSQL(1, "SELECT BusinessName FROM BusinessListings WHERE BusinessID='" & component.FixWord(component.Request("BusinessID", True)) & "'")
                If ds.Tables(0).Rows.Count > 0 Then
                    strXML.Send("<title>" & clsEncoding.HTMLEncode(component.openNull(ds.Tables(0).Rows(0)("BusinessName"), False)) & "</title>")
                    strXML.Send("<meta property=""og:title"" content=""" & clsEncoding.HTMLEncode(component.openNull(ds.Tables(0).Rows(0)("BusinessName"), False)) & """/>")
                    strXML.Send("<meta property=""og:type"" content=""company""/>")
                    ' Looks for an approved, non-temporary upload of pType 1 for this module and
                    ' business; only the first row is used.
                    dsImage = control.ExecuteSQL(1, "SELECT FileName FROM Uploads WHERE ModuleID='" & Val(component.Request("ModuleID", True)) & "' AND UniqueID='" & component.FixWord(component.Request("BusinessID", True)) & "' AND isTemp='0' AND Approved='1' AND pType='1'")
                    ' The site logo stands in both when no upload row exists and when the first
                    ' row's FileName is empty.
                    If dsImage.Tables(0).Rows.Count = 0 Then
                        strXML.Send("<meta property=""og:image"" content=""" & clsEncoding.HTMLEncode(strAbsLoc & "/" & component2.REP_Site_Logo()) & """/>")
                    Else
                        If component.openNull(dsImage.Tables(0).Rows(0)("FileName"), False) <> "" Then
                            strXML.Send("<meta property=""og:image"" content=""" & clsEncoding.HTMLEncode(strAbsLoc & "/images/" & component.openNull(dsImage.Tables(0).Rows(0)("FileName"), False)) & """/>")
                        Else
                            strXML.Send("<meta property=""og:image"" content=""" & clsEncoding.HTMLEncode(strAbsLoc & "/" & component2.REP_Site_Logo()) & """/>")
                        End If
                    End If
                    dsImage.Dispose()
                    ' Query values are URL-encoded first, then the whole URL is HTML-encoded so
                    ' that each & becomes &amp; inside the attribute.
                    strXML.Send("<meta property=""og:url"" content=""" & clsEncoding.HTMLEncode(component.GetMasterDomain(True) & "/businesses.aspx?DoAction=Display&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&BusinessID=" & clsEncoding.UrlEncode(component.Request("BusinessID", True))) & """/>")
                End If
                ds.Dispose()

            ' Affiliate join page: title and type do not depend on the database, only the image
            ' does, and the image tag is skipped when UploadID matches no row.
            Case 39
                strXML.Send("<title>Join " & clsEncoding.HTMLEncode(component.Setup(992, "WebSiteName")) & "</title>")
                strXML.Send("<meta property=""og:title"" content=""Join " & clsEncoding.HTMLEncode(component.Setup(992, "WebSiteName")) & """/>")
                strXML.Send("<meta property=""og:type"" content=""website""/>")
                ds = control.ExecuteSQL(1, "SELECT FileName FROM Uploads WHERE UploadID='" & component.FixWord(component.Request("UploadID", True)) & "'")
                If ds.Tables(0).Rows.Count > 0 Then
                    strXML.Send("<meta property=""og:image"" content=""" & clsEncoding.HTMLEncode(strAbsLoc & "/images/" & component.openNull(ds.Tables(0).Rows(0)("FileName"), False)) & """/>")
                End If
                ds.Dispose()
                ' The affiliate link target comes from the AffiliateReturnPage setting; for
                ' example, a blank setting yields the master domain followed by
                ' /default.aspx?AffiliateID= and the request value.
                If Trim(component.Setup(39, "AffiliateReturnPage")) <> "" Then
                    strRedirect = Trim(component.Setup(39, "AffiliateReturnPage"))
                Else
                    strRedirect = "default.aspx"
                End If
                strXML.Send("<meta property=""og:url"" content=""" & clsEncoding.HTMLEncode(component.GetMasterDomain(True) & "/" & strRedirect & "?AffiliateID=" & component.Request("AffiliateID", True)) & """/>")

            Case 61
                ' The lookup is limited to the current portal, and title, type and image are
                ' written only when the blog is found.
                ds = control.ExecuteSQL(1, "SELECT BlogName FROM Blog WHERE BlogID='" & component.FixWord(component.Request("BlogID", True)) & "' AND PortalID='" & component.intPortalID & "'")
                If ds.Tables(0).Rows.Count > 0 Then
                    strXML.Send("<title>" & clsEncoding.HTMLEncode(component.openNull(ds.Tables(0).Rows(0)("BlogName"), False)) & "</title>")
                    strXML.Send("<meta property=""og:title"" content=""" & clsEncoding.HTMLEncode(component.openNull(ds.Tables(0).Rows(0)("BlogName"), False)) & """/>")
                    strXML.Send("<meta property=""og:type"" content=""company""/>")
                    strXML.Send("<meta property=""og:image"" content=""" & clsEncoding.HTMLEncode(strAbsLoc & "/" & component2.REP_Site_Logo()) & """/>")
                End If
                ds.Dispose()
                ' Unlike the title tags, og:url is written whether or not the blog was found.
                strXML.Send("<meta property=""og:url"" content=""" & clsEncoding.HTMLEncode(component.GetMasterDomain(True) & "/blogs.aspx?DoAction=BlogRead&UserID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&BlogID=" & clsEncoding.UrlEncode(component.Request("BlogID", True))) & """/>")

            ' Any other module, including 0, describes the site itself, with the logo as image and
            ' the bare absolute base as URL.
            Case Else
                strXML.Send("<title>" & clsEncoding.HTMLEncode(component.Setup(992, "WebSiteName")) & "</title>")
                strXML.Send("<meta property=""og:title"" content=""" & clsEncoding.HTMLEncode(component.Setup(992, "WebSiteName")) & """/>")
                strXML.Send("<meta property=""og:type"" content=""website""/>")
                strXML.Send("<meta property=""og:image"" content=""" & clsEncoding.HTMLEncode(strAbsLoc & "/" & component2.REP_Site_Logo()) & """/>")
                strXML.Send("<meta property=""og:url"" content=""" & clsEncoding.HTMLEncode(strAbsLoc) & """/>")

        End Select
        strXML.Send("<meta property=""og:site_name"" content=""" & clsEncoding.HTMLEncode(component.Setup(992, "WebSiteName")) & """/>")

        strXML.Send("</head>")

        strXML.Send("<body>")

        strXML.Send("</body>")

        strXML.Send("</html>")

        strReturn = strXML.HTMLsource
        Return strReturn

    End Function

End Class
