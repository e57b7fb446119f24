''' <summary>
''' Sets HttpContext.Current to a request for the given page and query, with a session, as the
''' portal's page handler would have it, so module classes can be called directly.
''' </summary>
Public Class WebContext
    Public Shared Function Open(ByVal page As String, Optional ByVal query As String = "") As HttpContext
        Dim writer As New StringWriter()
        Dim ctx As New HttpContext(New HttpRequest(page, "http://127.0.0.1/" & page, query), New HttpResponse(writer))
        Dim session As New HttpSessionStateContainer("test", New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)
        SessionStateUtility.AddHttpSessionStateToContext(ctx, session)
        HttpContext.Current = ctx
        Return ctx
    End Function
End Class
