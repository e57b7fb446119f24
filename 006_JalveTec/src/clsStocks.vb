Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Web.HttpContext
''' <summary>
''' Builds the HTML for a per-user stock quote page, saving a submitted symbol list and then showing
''' a quote widget with an edit form. A "Save" request inserts or updates the user's Stocks row and
''' redirects back to the page. Otherwise the page reads that row and falls back to this module's
''' setup default when the user has none. Logged-in users see the widget, shown only when symbols
''' exist, plus the form; other visitors get a login link.
''' </summary>
Public Class clsStocks
    Private control As New clsDBOpen
    Private component As New clsFunctions
    ''' <summary>
    ''' Module id passed to component.Setup to look up the default symbol list.
    ''' </summary>
    Const GetModuleID As Long = 15

    Public Function USR_Stocks_Main() As String
        Dim objDataSet As DataSet
        Dim strReturn As String
        Dim objStringBlock As New StringBlock
        Dim StockSymbols As String

        StockSymbols = ""
        component.RequireLogin("2")
        objDataSet = New DataSet

        If component.Request("DoAction", True) = "Save" Then
            objDataSet = control.ExecuteSQL(1, "SELECT *  FROM Stocks WHERE UserID='" & component.Session_User_ID() & "'")
            ' No row yet means this is the user's first save, so it inserts; later saves update
            ' the existing row instead of adding another.
            If objDataSet.Tables(0).Rows.Count = 0 Then
                control.ExecuteSQL(0, "INSERT INTO Stocks (UserID,Symbols) VALUES('" & component.Session_User_ID() & "', '" & component.FixWord(component.Request("StockSymbols", True)) & "')")
            Else
                control.ExecuteSQL(0, "UPDATE Stocks SET Symbols='" & component.FixWord(component.Request("StockSymbols", True)) & "' WHERE UserID='" & component.Session_User_ID() & "'")
            End If
            objDataSet.Dispose()
            component.Redirect("stocks.aspx?DoAction=Successfull")
        End If

        objDataSet = control.ExecuteSQL(1, "SELECT *  FROM Stocks WHERE UserID='" & component.Session_User_ID() & "'")
        ' A user who has never saved gets the configured default list.
        If objDataSet.Tables(0).Rows.Count <= 0 Then
            StockSymbols = component.Setup(GetModuleID, "StocksSymbols")
        Else
            StockSymbols = component.openNull(objDataSet.Tables(0).Rows(0)("Symbols"))
        End If

        objDataSet.Dispose()
        If component.Session_User_Name <> "" Then
            If StockSymbols <> "" Then
                ' The symbol list is HTML-attribute-encoded and placed in the widget URL path; for
                ' example "MSFT,IBM" gives .../instrument/1.0/MSFT,IBM/badge;...
                objStringBlock.Send("<p align=""center""><iframe allowtransparency=""true"" marginwidth=""0"" marginheight=""0"" hspace=""0"" vspace=""0"" frameborder=""0"" scrolling=""no"" src=""http://api.finance.yahoo.com/instrument/1.0/" & System.Web.HttpUtility.HtmlAttributeEncode(StockSymbols) & "/badge;quote/HTML/f.white?AppID=YOUR_APP_ID&sig=YOUR_SIGNATURE&t=1185941307500"" width=""160px"" height=""326px""></iframe></p>")
            End If

            ' The START and END calls bracket the client-side check for the StockSymbols field,
            ' which the Save button runs through Verify().
            objStringBlock.Send(component.Verify_Form("frmStocks", "StockSymbols", "Stock Symbols", "String", "START"))
            objStringBlock.Send(component.Verify_Form("frmStocks", "", "", "", "END"))

            objStringBlock.Send(component.startFieldset("stocks.aspx?DoAction=Save", "Customize Stocks", "Stocks"))
            objStringBlock.Send(component.makeLabel("Stock Symbols"))
            ' The textbox is prefilled with the user's saved list or the default.
            objStringBlock.Send(component.insTextbox("StockSymbols", "250", "200", StockSymbols) & "<br/>")
            objStringBlock.Send("<div class=""fieldsetButton"">" & component.InsButton("Save", "javascript:Verify()") & "</div>")
            objStringBlock.Send(component.endFieldset())

            objStringBlock.Send("<p align=""center""><b>" & component.LangText("Note") & "</b> " & component.LangText("Seperate symbols by comma's") & "</p>")
        Else
            objStringBlock.Send("<p align=""center"">" & component.insHref("login.aspx", "Login to customize your stock quotes.") & "</p>")
        End If
        strReturn = objStringBlock.HTMLsource
        Return strReturn
    End Function

End Class
