' Builds an HTML sitemap as one string, with a bold heading and an unordered list of links for
' each menu. When component.intPortalID is 0 it reads ModulesNPages and shows only menus whose
' module setting Menu{MenuID}Sitemap is "Yes", with headings from Menu{MenuID}Text. Otherwise it
' reads PortalPages for the current portal and takes headings from the SiteMenu{MenuID} portal
' setting. Both branches depend on the query ordering rows by MenuID, so that each menu's links
' arrive together and are grouped by watching for MenuID changes.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Net.Mail
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Security.Cryptography


Public Class clsSitemap

    Dim control As clsDBOpen = New clsDBOpen()
    Dim component As clsFunctions = New clsFunctions()
    ''' <summary>
    ''' Module ID passed to every component.Setup lookup in this class.
    ''' </summary>
    Const GetModuleID As Long = 30

    Public Function USR_Sitemap_Main() As String

        Dim response As New StringBlock()
        Dim temp As String
        ' Last MenuID seen. It starts at 0 and both queries exclude MenuID 0, so the first written
        ' row always opens a new group.
        Dim MenuID As Long = 0
        Dim href As String = ""
        ' Counts rows written. A value above 1 at a group change means an earlier list is still
        ' open and must be closed first.
        Dim count As Integer = 0

        Dim oResults As New DataSet()

        If component.intPortalID = 0 Then
            oResults = control.ExecuteSQL(1, "SELECT * FROM ModulesNPages WHERE MenuID <> 0 AND Enable=1 AND Activated=1 AND UserPageName <> '' ORDER BY MenuID, Weight, LinkText")
            If oResults.Tables(0).Rows.Count > 0 Then
                MenuID = 0
                For Each oRow As DataRow In oResults.Tables(0).Rows
                    ' The setting key depends only on MenuID, so all of a menu's rows are either
                    ' shown or skipped together.
                    If component.Setup(GetModuleID, "Menu" & (component.openNull(oRow.Item("MenuID"), False)) & "Sitemap") = "Yes" Then

                        count += 1
                        ' Example: rows with MenuIDs 3, 3, 5 give heading 3, <ul>, two items, then
                        ' </ul>, heading 5, <ul> and one item.
                        If MenuID <> Val(component.openNull(oRow.Item("MenuID"), False)) Then
                            If count > 1 Then
                                response.Send("</ul>")
                            End If
                            response.Send("<br/><br/><b>" & component.Setup(GetModuleID, "Menu" & (component.openNull(oRow.Item("MenuID"), False)) & "Text") & "</b>")
                            response.Send("<ul>")
                        End If

                        ' Page type 200 links to the page name with the row ID as a query string,
                        ' for example page.aspx?ID=12. Type 201 and any other value use the page
                        ' name alone.
                        Select Case Val(component.openNull(oRow.Item("PageID"), False))
                            Case 201
                                href = component.openNull(oRow.Item("UserPageName"), False)
                            Case 200
                                href = component.openNull(oRow.Item("UserPageName"), False) & "?ID=" & component.openNull(oRow.Item("ID"), False)
                            Case Else
                                href = component.openNull(oRow.Item("UserPageName"), False)
                        End Select

                        ' An empty TargetWindow falls back to _self.
                        response.Send("<li>" & component.insHref(href, component.openNull(oRow.Item("LinkText"), False), CStr(IIf(component.openNull(oRow.Item("TargetWindow"), False) <> "", component.openNull(oRow.Item("TargetWindow"), False), "_self")), False, "", "", "", "", "", True, "") & "</li>")

                    End If
                    ' Updated even for skipped rows. Because skipping is decided per menu, this
                    ' cannot stop an included menu from getting its heading.
                    MenuID = CLng(component.openNull(oRow.Item("MenuID"), False))
                Next
                ' Closes the final list only if something was written, since every menu may have
                ' been skipped.
                If count > 0 Then
                    response.Send("</ul>")
                End If
            End If

            oResults.Dispose()

        Else
            ' Matches pages owned by this portal, or whose pipe-delimited PortalIDs list contains
            ' this portal's ID or -1.
            oResults = control.ExecuteSQL(1, "SELECT * FROM PortalPages WHERE MenuID <> 0 AND Enable='1' AND Activated='1' AND UserPageName <> '' AND (PortalID='" & component.intPortalID & "' OR PortalIDs LIKE '%|" & component.intPortalID & "|%' OR PortalIDs LIKE '%|-1|%') ORDER BY MenuID, Weight, LinkText")
            If oResults.Tables(0).Rows.Count > 0 Then
                MenuID = 0
                For Each oRow As DataRow In oResults.Tables(0).Rows

                    count += 1
                    If MenuID <> Val(component.openNull(oRow.Item("MenuID"), False)) Then
                        If count > 1 Then
                            response.Send("</ul>")
                        End If
                        response.Send("<br/><br/><b>" & component.PortalSetup("SiteMenu" & (component.openNull(oRow.Item("MenuID"), False))) & "</b>")
                        response.Send("<ul>")
                    End If

                    Select Case Val(component.openNull(oRow.Item("PageID"), False))
                        Case 201
                            href = component.openNull(oRow.Item("UserPageName"), False)
                        Case 200
                            href = component.openNull(oRow.Item("UserPageName"), False) & "?ID=" & component.openNull(oRow.Item("ID"), False)
                        Case Else
                            href = component.openNull(oRow.Item("UserPageName"), False)
                    End Select

                    response.Send("<li>" & component.insHref(href, component.openNull(oRow.Item("LinkText"), False), CStr(IIf(component.openNull(oRow.Item("TargetWindow"), False) <> "", component.openNull(oRow.Item("TargetWindow"), False), "_self")), False, "", "", "", "", "", True, "") & "</li>")
                    MenuID = CLng(component.openNull(oRow.Item("MenuID"), False))
                Next
                ' This branch has no per-menu filter, so any row opens a list and the closing tag
                ' is unconditional.
                response.Send("</ul>")
            End If

            oResults.Dispose()

        End If


        ' Collects the accumulated markup from the StringBlock; with no rows it holds no list
        ' tags.
        temp = response.HTMLsource

        Return temp

    End Function

End Class
