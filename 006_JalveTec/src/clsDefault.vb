Option Strict Off
Option Explicit On
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports System.Net.Mail
Imports System.Math
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Xml.XPath
Imports System.Xml.Xsl

''' <summary>
''' Serves the default page: USR_Load acts on the DoAction request value and returns HTML, and
''' GetPageCounter and DisplayImg build the optional visitor counter that USR_Load appends at the
''' end.
''' </summary>
Public Class clsDefault
    ''' <summary>
    ''' Shared by every method here to run SQL; a first argument of 1 is used where a DataSet is
    ''' read back, and 0 where the result is ignored.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Shared helper for request values, session user, settings, language text, redirects and image
    ''' tags; each method reads input only through it or through HttpContext.
    ''' </summary>
    Dim component As New clsFunctions
    Const GetModuleID As Long = 16

    ''' <summary>
    ''' Each action block is a separate If tested against the same DoAction value, so at most one
    ''' action runs per request. The counter markup is then appended whatever the action was, and
    ''' the accumulated Builder text is returned to the caller.
    ''' </summary>
    Public Function USR_Load() As String
        Dim Builder As New StringBlock
        Dim LangText As String = ""
        Dim HasSubScribed As Boolean = False
        Dim ErrorMsg As String = ""
        Dim FoundItems As Integer = 0
        Dim rs As New Data.DataSet
        Dim rsC As Data.DataSet

        If component.Request("DoAction", True) = "JoinNewsletter" Then  'Newsletter
            If Len(component.Request("EmailAddress", True)) < 6 Or InStr(component.Request("EmailAddress", True), "@") = 0 Or InStr(component.Request("EmailAddress", True), ".") = 0 Then
                LangText = component.LangText("Either you didn't specify a correct email or someone has\nalready joined with the email address you specified.", True)
            Else
                ' Every newsletter is loaded so its LetterID can be matched against a posted form
                ' field of the same name.
                rs = control.ExecuteSQL(1, "SELECT LetterID FROM Newsletters ORDER BY NewsletName")
                If rs.Tables(0).Rows.Count > 0 Then
                    rsC = New Data.DataSet
                    For Each dbrow As DataRow In rs.Tables(0).Rows
                        ' A non-empty field named after the LetterID means the visitor selected
                        ' that newsletter; unselected newsletters are skipped and not counted.
                        If HttpContext.Current.Request(component.openNull(dbrow("LetterID"), False)) <> "" Then
                            ' Checks whether this email already has a row for this newsletter, so
                            ' the same pair is never inserted twice.
                            rsC = control.ExecuteSQL(1, "SELECT LetterID FROM NewslettersUsers WHERE EmailAddress='" & component.FixWord(component.Request("EmailAddress", True)) & "' AND LetterID='" & component.openNull(dbrow("LetterID"), True) & "'")
                            If rsC.Tables(0).Rows.Count = 0 Then
                                ' The thanks text is set when at least one new subscription is
                                ' inserted, even if other selected newsletters were already
                                ' joined.
                                LangText = component.LangText("Thank you for joining our newsletter!", True)
                                control.ExecuteSQL(0, "INSERT INTO NewslettersUsers (NUserID, LetterID, UserID, EmailAddress) VALUES('" & GetIdentity() & "','" & component.openNull(dbrow("LetterID"), True) & "','" & component.Session_User_ID & "','" & component.FixWord(component.Request("EmailAddress", True)) & "')")
                            Else
                                ' Duplicates are only flagged here; the message is chosen after
                                ' the loop, once the number of selected newsletters is known.
                                HasSubScribed = True
                            End If
                            rsC.Dispose()
                            ' Counts every selected newsletter, new or duplicate. With one
                            ' duplicate among two selections FoundItems is 2, so the plural
                            ' message is shown alongside the thanks alert.
                            FoundItems += 1
                        End If
                    Next
                    If HasSubScribed = True Then
                        ErrorMsg = IIf(FoundItems = 1, component.LangText("You have already joined this newsletter", True), component.LangText("You have already joined one of the selected newsletters", True))
                    End If
                End If
                rs.Dispose()
            End If
            ' The error alert is written before the thanks alert, so when both are set the visitor
            ' sees both, error first.
            If ErrorMsg <> "" Then
                Builder.Send("<script type=""text/javascript"" language=""JavaScript"">alert(unescape('" & clsEncoding.EscQuotes(ErrorMsg) & "'))" & "</script>")
            End If
            If LangText <> "" Then
                Builder.Send("<script type=""text/javascript"" language=""JavaScript"">alert(unescape('" & clsEncoding.EscQuotes(LangText) & "'))</script>")
                ' Replaces the contents of the idNewsLetBox element in the parent window's
                ' document with the same message.
                Builder.Send("<script type=""text/javascript"" language=""JavaScript"">parent.document.getElementById('idNewsLetBox').innerHTML=unescape('" & clsEncoding.EscQuotes(LangText) & "');</script>")
            End If
        End If

        ' The click is counted and the redirect issued only when the AdID matches a row; an
        ' unknown AdID produces no output from this block.
        If component.Request("DoAction", True) = "AdRedirect" Then  'Ad Countdown
            rs = control.ExecuteSQL(1, "SELECT SiteURL FROM Advertisements WHERE AdID='" & component.FixWord(component.Request("AdID", True)) & "'")
            If rs.Tables(0).Rows.Count > 0 Then
                control.ExecuteSQL(0, "UPDATE Advertisements SET TotalClicks=TotalClicks+1 WHERE AdID='" & component.FixWord(component.Request("AdID", True)) & "'")
                component.Redirect(component.openNull(rs.Tables(0).Rows(0).Item("SiteURL"), False))
            End If
            rs.Dispose()
        End If

        If component.Request("DoAction", True) = "ChangeSkin" Then  'Change Skin
            ' The skin is saved to the member record only for a logged-in user, but the session
            ' value is always set, so anonymous visitors keep the skin for the rest of their
            ' session.
            If component.Session_User_ID <> "" Then
                control.ExecuteSQL(0, "UPDATE Members SET SkinFolder='" & component.FixWord(component.Request("Skins", True)) & "' WHERE UserID='" & component.Session_User_ID & "'")
            End If
            HttpContext.Current.Session("UserSkin") = component.Request("Skins", True)
            component.Redirect("default.aspx")
        End If

        If component.Request("DoAction", True) = "ChangeLang" Then  'Change Language
            ' The language choice is kept only in the session and is not written to any member
            ' record.
            HttpContext.Current.Session("UserLang") = component.Request("Language", True)
            component.Redirect("default.aspx")
        End If

        If component.Request("DoAction", True) = "ChangePortal" Then  'Change Community
            ' Val returns 0 for an empty or non-numeric PortalID, which sends the visitor to the
            ' master domain root; a PortalID of "7" goes to /portals/7/.
            If Val(component.Request("PortalID", True)) = 0 Then
                component.Redirect(component.GetMasterDomain(False) & "/")
            Else
                component.Redirect(component.GetMasterDomain(False) & "/portals/" & component.Request("PortalID", True) & "/")
            End If
        End If

        ' The address is URL-decoded before the lookup. One delete removes every subscription row
        ' for that address, across all newsletters.
        If component.Request("DoAction", True) = "NewsletterRemove" And component.Request("EmailAddress", True) <> "" Then  'Newsletter remove
            rs = control.ExecuteSQL(1, "SELECT NUserID FROM NewslettersUsers WHERE EmailAddress='" & component.FixWord(clsEncoding.UrlDecode(component.Request("EmailAddress", True))) & "'")
            If rs.Tables(0).Rows.Count > 0 Then
                control.ExecuteSQL(0, "DELETE FROM NewslettersUsers WHERE EmailAddress='" & component.FixWord(clsEncoding.UrlDecode(component.Request("EmailAddress", True))) & "'")
                Builder.Send("<p class=""successMsg"">" & component.LangText("You have successfully been removed from our newsletter.", True) & "</p>")
            Else
                Builder.Send("<p class=""errorMsg"">" & component.LangText("The email address you have specified does not exist.", True) & "</p>")
            End If
            rs.Dispose()
        End If

        ' Portal 0 reads the counter switch from the site-wide Setup values, while any other
        ' portal uses its own PortalSetup flag.
        If component.intPortalID = 0 Then
            If component.Setup(26, "StatsEnableCounter") = "Yes" Then
                Builder.Send(GetPageCounter(0))
            End If
        Else
            If component.PortalSetup("SiteCounter") = "Yes" Then
                Builder.Send(GetPageCounter(component.intPortalID))
            End If
        End If

        Return Builder.HTMLsource
    End Function

    ''' <summary>
    ''' Emits a three-cell table: the before text, the digit images for the total of UniqueViews for
    ''' the portal, then the after text.
    ''' </summary>
    Public Function GetPageCounter(ByRef GetPortalID As Long) As String
        Dim Builder As New StringBlock
        Dim rs As New Data.DataSet

        Builder.Send("<table align=""center""><tr><td>")
        ' The before and after texts come from the site-wide Setup values even when a nonzero
        ' portal is passed.
        Builder.Send(component.Setup(26, "StatsBeforeText") & "</td><td>")
        ' An aggregate without GROUP BY returns one row even when no PageStats rows match, so the
        ' Else branch is reached only if the query itself returns no rows; a portal with no stats
        ' goes through openNull instead.
        rs = control.ExecuteSQL(1, "SELECT Sum(UniqueViews) AS TotalCount FROM PageStats WHERE PortalID='" & GetPortalID & "'")
        If rs.Tables(0).Rows.Count > 0 Then
            Builder.Send(DisplayImg(component.openNull(rs.Tables(0).Rows(0).Item("TotalCount"), False)))
        Else
            Builder.Send(DisplayImg("0"))
        End If
        rs.Dispose()
        Builder.Send("</td><td>" & component.Setup(26, "StatsAfterText") & "</td></tr></table>")

        Return Builder.HTMLsource
    End Function

    ''' <summary>
    ''' Writes one image per character of intNum, taken from the image set named by the
    ''' StatsCounterImage setting. For style "4" and number "305" the files are admin/043.gif,
    ''' admin/040.gif and admin/045.gif.
    ''' </summary>
    Public Function DisplayImg(ByRef intNum As Object) As String
        Dim Builder As New StringBlock
        Dim i As Integer = 0
        Dim strNum As String = ""

        ' Works on the text form of the value, so an empty string produces no images and each
        ' character, digit or not, becomes part of a file name.
        For i = 1 To Len(CStr(intNum))
            strNum = Mid(intNum, i, 1)
            ' The setting is read again for every character; each numbered case builds the file
            ' name from its own two-digit prefix and passes the style number as the second
            ' argument.
            Select Case component.Setup(26, "StatsCounterImage")
                Case "1"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/01" & strNum & ".gif", "1", "", "", True, "", ""))
                Case "2"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/02" & strNum & ".gif", "2", "", "", True, "", ""))
                Case "3"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/03" & strNum & ".gif", "3", "", "", True, "", ""))
                Case "4"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/04" & strNum & ".gif", "4", "", "", True, "", ""))
                Case "5"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/05" & strNum & ".gif", "5", "", "", True, "", ""))
                Case "6"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/06" & strNum & ".gif", "6", "", "", True, "", ""))
                Case "7"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/07" & strNum & ".gif", "7", "", "", True, "", ""))
                Case "8"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/08" & strNum & ".gif", "8", "", "", True, "", ""))
                Case "9"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/09" & strNum & ".gif", "9", "", "", True, "", ""))
                Case "10"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/10" & strNum & ".gif", "10", "", "", True, "", ""))
                Case "11"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/11" & strNum & ".gif", "11", "", "", True, "", ""))
                Case "12"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/12" & strNum & ".gif", "12", "", "", True, "", ""))
                Case "13"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/13" & strNum & ".gif", "13", "", "", True, "", ""))
                Case "14"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/14" & strNum & ".gif", "14", "", "", True, "", ""))
                Case "15"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/15" & strNum & ".gif", "15", "", "", True, "", ""))
                Case "16"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/16" & strNum & ".gif", "16", "", "", True, "", ""))
                Case "17"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/17" & strNum & ".gif", "17", "", "", True, "", ""))
                Case "18"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/18" & strNum & ".gif", "18", "", "", True, "", ""))
                Case "19"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/19" & strNum & ".gif", "19", "", "", True, "", ""))
                Case "20"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/20" & strNum & ".gif", "20", "", "", True, "", ""))
                Case "21"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/21" & strNum & ".gif", "21", "", "", True, "", ""))
                Case "22"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/22" & strNum & ".gif", "22", "", "", True, "", ""))
                Case "23"
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/23" & strNum & ".gif", "23", "", "", True, "", ""))
                ' Any style value outside "1" to "23" uses the "03" image files but passes "24" as
                ' the second argument.
                Case Else
                    Builder.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/03" & strNum & ".gif", "24", "", "", True, "", ""))
            End Select
        Next

        Return Builder.HTMLsource
    End Function

End Class
