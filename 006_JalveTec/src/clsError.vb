' Turns an ErrorID request value into a user-facing error page. The value is HTML-encoded and
' compared with a fixed set of code strings, each giving one translated message, and anything else
' shows Unknown Error. One code instead sends visitors without a session user to login, then
' checks ShopProducts to choose between an Access denied message and a redirect to the memberships
' page. The returned markup always ends with a Go Back link.
Imports System.IO
Imports System.Web


Public Class clsError

    Dim control As New clsDBOpen
    Dim component As New clsFunctions
    Const GetModuleID As Long = 0

    Public Function PUB_Error_Main() As String
        Dim rsCommon As System.Data.DataSet
        Dim ErrorOutput As New StringBlock
        Dim ErrorID As String
        Dim strArg As String = ""
        ErrorID = clsEncoding.HTMLEncode(component.Request("ErrorID", True))
        If ErrorID = "914201817" Then
            ErrorOutput.Send("<p class=""errorMsg"">" & component.LangText("Invalid request", True) & "</p>")
        ElseIf ErrorID = "451495" Then
            ' With no session user ID, the visitor is sent to login with ComeBackTo set to the
            ' path of the referring page.
            If component.Session_User_ID() = "" Then
                ' UrlReferrer is Nothing when the browser sent no Referer header, and reading
                ' AbsolutePath then throws, so the catch falls back to a plain login link.
                Try
                    component.Redirect("login.aspx?ComeBackTo=" & clsEncoding.UrlEncode(HttpContext.Current.Request.UrlReferrer.AbsolutePath))
                Catch ex As Exception
                    component.Redirect("login.aspx")
                End Try
            End If
            rsCommon = New System.Data.DataSet
            ' Any ShopProducts row with ModuleID '38' sends the visitor to the memberships page in
            ' Paying mode. With none, the page shows Access denied.
            rsCommon = control.ExecuteSQL(1, "SELECT * FROM ShopProducts WHERE ModuleID='38'")
            strArg = "No"
            If rsCommon.Tables(0).Rows.Count = 0 Then
                ErrorOutput.Send("<p class=""errorMsg"">" & component.LangText("Access denied", True) & "</p>")
            Else
                component.Redirect("memberships.aspx?DoAction=Paying")
            End If
            rsCommon.Dispose()
            rsCommon = Nothing
        ElseIf ErrorID = "491912" Then
            ErrorOutput.Send("<p class=""errorMsg"">" & component.LangText("Feature is disabled", True) & "</p>")
        ElseIf ErrorID = "19519195" Then
            ErrorOutput.Send("<p class=""errorMsg"">" & component.LangText("Sorry, your session has expired. Please try again", True) & "</p>")
        ElseIf ErrorID = "3151469" Then
            ErrorOutput.Send("<p class=""errorMsg"">" & component.LangText("The administrator has not configured this module", True) & "</p>")
        ElseIf ErrorID = "101951818" Then
            ErrorOutput.Send("<p class=""errorMsg"">" & component.LangText("Sorry, you must have a supported JavaScript web browser for our website", True) & "</p>")
        ElseIf ErrorID = "214513" Then
            ErrorOutput.Send("<p class=""errorMsg"">" & component.LangText("Your account must have a valid email address", True) & "</p>")
        ElseIf ErrorID = "16159142019" Then
            ErrorOutput.Send("<p class=""errorMsg"">" & component.LangText("Your account does not have the required points to access this area.", True) & "</p>")
        ElseIf ErrorID = "13351919" Then
            ErrorOutput.Send("<p class=""errorMsg"">" & component.LangText("Access not Permitted.", True) & "</p>")
        ElseIf ErrorID = "9893434" Then
            ErrorOutput.Send("<p class=""errorMsg"">" & component.LangText("This portal has been deactivated.", True) & "</p>")
        ElseIf ErrorID = "700" Then
            ErrorOutput.Send("<p class=""errorMsg"">" & component.LangText("The video file that was uploaded is invalid.", True) & "</p>")
        Else
            ' Missing or unlisted ErrorID values fall through to this message.
            ErrorOutput.Send("<p class=""errorMsg"">" & component.LangText("Unknown Error", True) & "</p>")
        End If
        ' history.back(1) returns the browser to the page it came from, so the link works
        ' whichever page raised the error.
        ErrorOutput.Send("<p align=""center"">" & component.insHref("javascript:history.back(1)", "Go Back", "", True, "", "", "", "", "", True, "") & "</p>")

        Return ErrorOutput.HTMLsource
    End Function
End Class
