' Builds the HTML body of one content page, chosen by the request's "ID" value, and returns it as
' a string. A portal ID above zero selects an activated row from PortalPages; otherwise the row
' comes from ModulesNPages and is shown only to users whose keys match the row's AccessKeys. A
' found row may get an edit link, has its Visits counter raised in the database, and its text goes
' through RSS parsing and/or Replace_Functions into a StringBlock. A missing row gives a
' translated "no longer exists" message instead.
Option Strict Off
Option Explicit On

Imports System.Web

Public Class clsViewPage
    Dim control As New clsDBOpen
    Dim component As New clsFunctions

    Const GetModuleID As Long = 0

    Public Function USR_ViewPage_Main() As String
        Dim strOutput As New StringBlock
        Dim tmpSQL As String
        Dim dsList As DataSet
        Dim objReplace As New clsReplace
        Dim iDo As Long
        Dim strTextArray As String

        ' If the client has disconnected, no query runs and the still-empty StringBlock's HTML is
        ' returned.
        If HttpContext.Current.Response.IsClientConnected Then

            Dim strModuleName As String
            Dim strView As String
            Dim strMessage As String
            Dim strJavaArray() As String
            Dim blnCheckKeys As Boolean
            Dim strMyKey As String

            dsList = New DataSet

            If component.intPortalID > 0 Then

                ' Val turns the requested ID into a number, so a non-numeric value becomes 0
                ' before it is placed in the query.
                dsList = control.ExecuteSQL(1, "SELECT Visits,PageText,LinkText FROM PortalPages WHERE ID='" & Val(component.Request("ID")) & "' AND Activated='1'")

                If dsList.Tables(0).Rows.Count > 0 Then

                    'Build Page
                    If component.CompareKeys(component.Security("AdminEditPage"), True, "") = True Then
                        ' Portal pages decide the edit link from the site-wide "AdminEditPage"
                        ' security keys, not from keys stored on the page row.
                        strOutput.Send("<p align=""center"">" & component.insHref("javascript:OpenWindow('/cwadmin/admportals.aspx?DoAction=ModifyWPage&ID=" & Val(component.Request("ID")) & "&PortalID=" & component.intPortalID & "','_blank','yes','no','650','900','yes','no','no','yes')", "Edit Page Text", "", True) & "</p>")
                    End If

                    ' The counter is raised in the database, so the Visits value read above is not
                    ' used for it.
                    control.ExecuteSQL(1, "UPDATE PortalPages SET Visits=Visits+1 WHERE ID='" & Val(component.Request("ID")) & "' AND Activated='1'")

                    ' Both "[RSS]" and "[/RSS]" must appear, matched case-insensitively; text
                    ' holding only "[RSS]" goes to Replace_Functions instead. On portal pages the
                    ' RSS output is not passed through Replace_Functions.
                    If InStr(component.openNull(dsList.Tables(0).Rows.Item(0).Item("PageText")), "[RSS]", CompareMethod.Text) > 0 And InStr(component.openNull(dsList.Tables(0).Rows.Item(0).Item("PageText")), "[/RSS]", CompareMethod.Text) > 0 Then
                        strOutput.Send(component.RSS_Feed_Parse(component.openNull(dsList.Tables(0).Rows.Item(0).Item("PageText"))))
                    Else
                        strOutput.Send(objReplace.Replace_Functions(component.openNull(dsList.Tables(0).Rows.Item(0).Item("PageText")), Val(component.Request("ID")), (HttpContext.Current.Request.ServerVariables("SERVER_NAME"))))
                    End If

                Else
                    strOutput.Send("<p class=""errorMsg"">" & component.LangText("Sorry, this page no longer exists on our website.") & "</p>")
                End If

                dsList.Dispose()

            Else
                dsList = control.ExecuteSQL(1, "SELECT AccessKeys,EditKeys,PageText,Visits,LinkText FROM ModulesNPages WHERE ID='" & Val(component.Request("ID")) & "'")

                If dsList.Tables(0).Rows.Count > 0 Then

                    ' The edit link depends only on EditKeys and is sent before the separate
                    ' AccessKeys check below.
                    If component.CompareKeys(component.openNull(dsList.Tables(0).Rows.Item(0).Item("EditKeys")), True, "") = True Then
                        strOutput.Send("<p align=""center"">" & component.insHref("javascript:OpenWindow('/cwadmin/admwpages.aspx?DoAction=EditPage&ID=" & Val(component.Request("ID")) & "','_blank','yes','no','650','900','yes','no','no','yes')", "Edit Page Text", "", True) & "</p>")
                    End If

                    If component.CompareKeys(component.openNull(dsList.Tables(0).Rows.Item(0).Item("AccessKeys")), True, "") = True Then

                        ' Module page visits are counted only after the access check passes.
                        control.ExecuteSQL(1, "UPDATE ModulesNPages SET Visits=Visits+1 WHERE ID='" & Val(component.Request("ID")) & "'")

                        If InStr(component.openNull(dsList.Tables(0).Rows.Item(0).Item("PageText")), "[RSS]", CompareMethod.Text) > 0 And InStr(component.openNull(dsList.Tables(0).Rows.Item(0).Item("PageText")), "[/RSS]", CompareMethod.Text) > 0 Then
                            ' Module pages run the RSS-parsed text through Replace_Functions as
                            ' well.
                            strOutput.Send(objReplace.Replace_Functions(component.RSS_Feed_Parse(component.openNull(dsList.Tables(0).Rows.Item(0).Item("PageText"))), Val(component.Request("ID")), (HttpContext.Current.Request.ServerVariables("SERVER_NAME"))))
                        Else
                            strOutput.Send(objReplace.Replace_Functions(component.openNull(dsList.Tables(0).Rows.Item(0).Item("PageText")), Val(component.Request("ID")), (HttpContext.Current.Request.ServerVariables("SERVER_NAME"))))
                        End If

                    Else
                        ' Users without matching access keys are sent to the error page with a
                        ' fixed ErrorID rather than shown any page text.
                        component.Redirect("error.aspx?ErrorID=451495")
                    End If
                Else
                    strOutput.Send("<p class=""errorMsg"">" & component.LangText("Sorry, this page no longer exists on our website.") & "</p>")
                End If

                dsList.Dispose()

            End If

        End If

        ' Holds whatever was sent above, which is nothing when the client had disconnected.
        Return strOutput.HTMLsource

    End Function

End Class
