' Builds an HTML snippet showing a membership's price: a one-off price or setup fee, then any
' recurring fee with its billing period. Labels pass through component.LangText, amounts through
' component.Format_Currency, and the pieces are gathered in a StringBlock whose HTML source is
' returned.
Imports System.Security.Cryptography
Imports System.Web.HttpContext
Imports System.Web.UI.Page

Partial Public Class clsMembers

    Public Function USR_Memberships_Pricing(ByVal strUnitPrice As Double, ByVal strRecurringPrice As Double, ByVal strRecurringCycle As String) As String

        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
        ' Returns membership pricing HTML
        '
        ' Arguments
        '~~~~~~~~~~
        ' [strUnitPrice]        Unit Price
        ' [strRecurringPrice]   Recurring Price
        ' [strRecurringCycle]   Recurring Cycle
        '
        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

        ' conetnt
        Dim content As New StringBlock

        ' Membership price ~~
        If Val(strUnitPrice) <> 0 Then
            ' When both prices are nonzero, the unit price is labelled as a setup fee; for
            ' example, unit 10 and recurring 5 give a setup fee line, then a recurring fee line.
            If Val(strRecurringPrice) <> 0 Then
                content.Send(component.LangText("Setup Fee:", True) & " ")
            Else
                content.Send(component.LangText("Price:", True) & " ")
            End If
            ' The break keeps the recurring fee on its own line.
            content.Send(component.Format_Currency(strUnitPrice) & "<br/>")
        End If

        ' Recurring fee
        If Val(strRecurringPrice) <> 0 And Val(strUnitPrice) <> 0 Then
            ' This label appears only under a unit price line, so a recurring-only membership
            ' shows its amount unlabelled.
            content.Send(component.LangText("Recurring Fee:", True) & " ")
        End If

        ' Recurring price ~~
        If Val(strRecurringPrice) <> 0 Then
            ' Only "3m", "6m" and "1y" pick a named period; any other value, including empty, is
            ' shown as per month.
            Select Case strRecurringCycle
                Case "3m"
                    content.Send(component.LangText("~~" & component.Format_Currency(strRecurringPrice) & "~~/3 months", True))
                Case "6m"
                    content.Send(component.LangText("~~" & component.Format_Currency(strRecurringPrice) & "~~/6 months", True))
                Case "1y"
                    content.Send(component.LangText("~~" & component.Format_Currency(strRecurringPrice) & "~~/year", True))
                Case Else
                    content.Send(component.LangText("~~" & component.Format_Currency(strRecurringPrice) & "~~/month", True))
            End Select
        End If

        ' Return data
        Return content.HTMLsource

    End Function


End Class
