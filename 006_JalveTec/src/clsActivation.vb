Imports Microsoft.VisualBasic
Imports System
Imports System.Math
Imports System.Drawing
Imports System.Web
Imports System.Xml
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO.Directory

''' <summary>
''' Issues and checks demo licence keys for the portal software. USR_Activation_Main runs only on
''' the vendor's own host. It shows a request form, and on submit it either creates a DEMO row in
''' SerialNumbers (a GUID activation code plus an encrypted serial) or reuses the row that already
''' exists, emailing the details either way. The serial is built by passing each field through
''' Serial_Convert, which turns each character into a two-digit code via GetNumbers; the pieces are
''' then joined, RC4-encrypted and Base64-encoded. USR_Activation_Check is an XML endpoint that
''' finds a DEMO row by activation code and compares name, email and serial against the request.
''' </summary>
Public Class clsActivation

    '**-- Database Connection --**
    Private control As New clsDBOpen

    '**-- Function Calls --**
    Private component As New clsFunctions

    '**-- Global Variables --**
    Const GetModuleID As Long = 0

#Region "System Level"

    ''' <summary>
    ''' Returns the page HTML collected in sbContent. When the server name does not contain the
    ''' vendor host (case-insensitive InStr), nothing is sent and the result is an empty string.
    ''' Without DoAction=Activate the form branch runs, and the form posts back with that action.
    ''' </summary>
    Function USR_Activation_Main() As String

        '**-- Variables --**
        Dim contentinfo As System.Data.DataSet
        Dim activationcode As String = ""
        Dim sbContent As New StringBlock

        '**-- Create Encryption Classes --**
        Dim rc4Crypto As New clsRC4

        Dim strEmailBody As String = ""
        Dim strDomainName As String = ""
        Dim strSerialNumberEncrypted As String = ""

        '**-- Do Actions --**
        If InStr(HttpContext.Current.Request.ServerVariables("SERVER_NAME"), "vendor.example", CompareMethod.Text) > 0 Then
            If component.Request("DoAction", True) = "Activate" Then
                ' Only DEMO rows for the entered email are read, so a repeat request from an
                ' address that already has one takes the Else branch and resends the stored values
                ' instead of inserting a second row.
                contentinfo = control.ExecuteSQL(1, "SELECT ActivationCode,SerialNumber,EmailAddress FROM SerialNumbers WHERE EmailAddress='" & component.FixWord(component.Request("EmailAddress", True)) & "' AND SerialType='DEMO'")
                If contentinfo.Tables(0).Rows.Count = 0 Then
                    ' The payload holds six segments in this order: email, full name, today's
                    ' date, an empty field, "0" and a fixed type tag. Each is converted and
                    ' separated by "||%||"; the empty field converts to "", so two separators end
                    ' up adjacent. RC4 with a fixed key is followed by Base64 so the binary cipher
                    ' output fits in an email and a text column. Reading it back needs the same
                    ' key, then Serial_Convert with False on each segment.
                    strSerialNumberEncrypted = clsEncoding.Base64Encode(rc4Crypto.RC4(Serial_Convert(component.Request("EmailAddress", True), True) & "||%||" & Serial_Convert(component.Request("FirstName", True) & " " & component.Request("LastName", True), True) & "||%||" & Serial_Convert(Date.Now.Date, True) & "||%||" & Serial_Convert("", True) & "||%||" & Serial_Convert("0", True) & "||%||" & Serial_Convert("DEMO82731", True), "sepsrl927364sfp928"))
                    ' This GUID is the value USR_Activation_Check later searches on.
                    activationcode = modIdentity.Generate_GUID()
                    strDomainName = Replace(Replace(component.Request("DomainName", True), "http://", ""), "www.", "")
                    strEmailBody &= component.LangText("Thank you for requesting a demo activation key.", True) & "<br/><br/>"
                    strEmailBody &= "<b>" & component.LangText("Activation Code", True) & ":</b> " & activationcode & "<br/>"
                    strEmailBody &= "<b>" & component.LangText("Serial Number", True) & ":</b> " & strSerialNumberEncrypted & "<br/><br/>"
                    strEmailBody &= component.LangText("If you have any issues or suggestions about our portal software than please feel free to contact us at sales@vendor.example or by phone at (555) 010-0199", True) & "<br/><br/>"
                    strEmailBody &= component.LangText("Regards,", True) & "<br/>"
                    strEmailBody &= component.LangText("TelbebexCity Sales Team", True) & "<br/>"
                    ' The row is stored already marked Activated '1' with today's date. The serial
                    ' stored is the same Base64 string that is emailed, which is what
                    ' USR_Activation_Check compares against. Request text and the serial go
                    ' through FixWord before concatenation; the GUID does not.
                    control.ExecuteSQL(0, "INSERT INTO SerialNumbers (ActivationCode,SerialNumber,SerialType,DatePurchased,EmailAddress,ClientName,Activated,DomainName) VALUES('" & activationcode & "','" & component.FixWord(strSerialNumberEncrypted) & "','DEMO','" & Date.Now.Date & "','" & component.FixWord(component.Request("EmailAddress", True)) & "','" & component.FixWord(component.Request("FirstName", True) & " " & component.Request("LastName", True)) & "','1','" & component.FixWord(strDomainName) & "')")
                    ' The new details go to the address typed into the form.
                    Call component.Send_Email(component.Request("EmailAddress", True), "sales@vendor.example", "sales@vendor.example", "TelbebexCity Portal Software Activation Details", strEmailBody, "")
                    sbContent.Send("<p>" & component.LangText("Thank you for requesting a demo activation key. Please check the email account that you provided us with instructions on how to activate our Portal Software", True) & "</p>")
                Else
                    ' Existing row: the email is rebuilt from the stored ActivationCode and
                    ' SerialNumber, so the user gets the same key as before and no new row is
                    ' written.
                    strEmailBody &= component.LangText("Thank you for requesting a demo activation key.", True) & "<br/><br/>"
                    strEmailBody &= "<b>" & component.LangText("Activation Code", True) & ":</b> " & component.openNull(contentinfo.Tables(0).Rows(0).Item("ActivationCode"), False) & "<br/>"
                    strEmailBody &= "<b>" & component.LangText("Serial Number", True) & ":</b> " & component.openNull(contentinfo.Tables(0).Rows(0).Item("SerialNumber"), False) & "<br/><br/>"
                    strEmailBody &= component.LangText("If you have any issues or suggestions about our portal software than please feel free to contact us at sales@vendor.example or by phone at (555) 010-0199", True) & "<br/><br/>"
                    strEmailBody &= component.LangText("Regards,", True) & "<br/>"
                    strEmailBody &= component.LangText("TelbebexCity Sales Team", True) & "<br/>"
                    ' Sent to the stored address rather than the one just typed, though the lookup
                    ' matched them by the email query.
                    Call component.Send_Email(component.openNull(contentinfo.Tables(0).Rows(0).Item("EmailAddress"), False), "sales@vendor.example", "sales@vendor.example", "TelbebexCity Portal Software Activation Details", strEmailBody, "")
                    sbContent.Send("<p>" & component.LangText("You have already requested an activation key from us. Please check your email at ~~" & component.openNull(contentinfo.Tables(0).Rows(0).Item("EmailAddress"), False) & "~~ for your activation key.", True) & "</p>")
                End If
                ' Disposed in both branches once the row values have been read into the email
                ' text.
                contentinfo.Dispose()
            Else
                ' The four Verify_Form calls bracket the field group with "START" on the first and
                ' "END" on the last. The Request button below calls the "javascript:Verify()"
                ' function rather than submitting directly.
                sbContent.Send(component.Verify_Form("frmActivate", "DomainName", "Domain Name", "String", "START", "", "", "Verify", False, "1", False, True))
                sbContent.Send(component.Verify_Form("frmActivate", "FirstName", "First Name", "String", "", "", "", "Verify", False, "1", False, True))
                sbContent.Send(component.Verify_Form("frmActivate", "LastName", "Last Name", "String", "", "", "", "Verify", False, "1", False, True))
                sbContent.Send(component.Verify_Form("frmActivate", "EmailAddress", "Email Address", "String", "END", "", "", "Verify", False, "1", False, True))
                sbContent.Send("<p>" & component.LangText("Enter your information in the fields below. Your activation code and serial number will be emailed to you once you click the ""Request"" button", True) & "</p>")
                ' The fieldset's target carries DoAction=Activate, which is what routes the
                ' submitted form into the branch above.
                sbContent.Send(component.startFieldset("default.aspx?DoAction=Activate", "Request Demo Key", "Activate", True, False, "", True, ""))
                sbContent.Send(component.makeLabel("Domain Name", False, True, False, False, "", "", ""))
                sbContent.Send(component.insTextbox("DomainName", "200", "40", "", "Textbox", "", "", "", "", "") & "<br/>")
                sbContent.Send(component.makeLabel("First Name", False, True, False, False, "", "", ""))
                sbContent.Send(component.insTextbox("FirstName", "200", "40", "", "Textbox", "", "", "", "", "") & "<br/>")
                sbContent.Send(component.makeLabel("Last Name", False, True, False, False, "", "", ""))
                sbContent.Send(component.insTextbox("LastName", "200", "40", "", "Textbox", "", "", "", "", "") & "<br/>")
                sbContent.Send(component.makeLabel("Email Address", False, True, False, False, "", "", ""))
                sbContent.Send(component.insTextbox("EmailAddress", "200", "40", "", "Textbox", "", "", "", "", "") & "<br/>")
                sbContent.Send(component.FieldsetButtons("javascript:Verify()", False, "Request"))
                sbContent.Send(component.endFieldset())
            End If
        End If

        '**-- Send Ouput to Browser --**
        USR_Activation_Main = sbContent.HTMLsource

    End Function

    ''' <summary>
    ''' Writes an XML reply of the form
    ''' &lt;root&gt;&lt;responseCode/&gt;&lt;response/&gt;&lt;/root&gt;. The request's
    ''' ActivationCode is read into strSerialNumber and is the lookup key, while SerialNumber is
    ''' compared afterwards. CompleteRequest at the end skips the remaining ASP.NET pipeline stages
    ''' so no page markup follows the XML.
    ''' </summary>
    Sub USR_Activation_Check()

        '**-- Variables --**
        Dim userinfo As New DataSet
        Dim strSerialNumber As String = component.Request("ActivationCode", True)
        Dim strActualSN As String = component.Request("SerialNumber", True)
        Dim strEmail As String = component.Request("EmailAddress", True)
        Dim strName As String = component.Request("FullName", True)
        Dim strCode As String = ""
        Dim strMessage As String = ""
        Dim blnLast As Boolean = False

        '**-- Start Output to XML --**
        HttpContext.Current.Response.AddHeader("ContentType", "text/xml")
        ' The opening and closing root tags sit outside the Try, so even the error reply (code 5)
        ' is a closed document.
        component.send("<root>")

        Try
            ' Response code 1 means no DEMO row has this activation code; the other checks only
            ' run when a row is found.
            userinfo = control.ExecuteSQL(1, "SELECT SerialNumber,EmailAddress,ClientName FROM SerialNumbers WHERE ActivationCode='" & component.FixWord(strSerialNumber) & "' AND SerialType='DEMO'")
            If userinfo.Tables(0).Rows.Count = 0 Then
                component.send("<responseCode>1</responseCode>")
                component.send("<response>Invalid activation code was entered</response>")
            Else
                ' All three comparisons ignore case. The stored ClientName was written as first
                ' name, a single space, then last name, so FullName must be sent in that form.
                ' Each failed check overwrites strCode, so when several fail the last one wins:
                ' serial (4) beats email (3), which beats name (2). For example, a wrong name and
                ' a wrong email report 3.
                If LCase(component.openNull(userinfo.Tables(0).Rows(0).Item("ClientName"), False)) <> LCase(strName) Then
                    blnLast = True
                    strCode = "2"
                    strMessage = "Your first name and last name does not match our records."
                End If
                If LCase(component.openNull(userinfo.Tables(0).Rows(0).Item("EmailAddress"), False)) <> LCase(strEmail) Then
                    blnLast = True
                    strCode = "3"
                    strMessage = "Your email address that you have entered does not match our records."
                End If
                If LCase(component.openNull(userinfo.Tables(0).Rows(0).Item("SerialNumber"), False)) <> LCase(strActualSN) Then
                    blnLast = True
                    strCode = "4"
                    strMessage = "You have entered an invalid serial number."
                End If
                ' blnLast is only set by a failed comparison, so 200 is sent only when name, email
                ' and serial all match.
                If blnLast Then
                    component.send("<responseCode>" & strCode & "</responseCode>")
                    component.send("<response>" & strMessage & "</response>")
                Else
                    component.send("<responseCode>200</responseCode>")
                    component.send("<response>Successfully Retrieved Serial Number</response>")
                End If
            End If
            userinfo.Dispose()
        Catch ex As Exception
            component.send("<responseCode>5</responseCode>")
            component.send("<response>An error was generated</response>")
        End Try

        '**-- End Output to XML --**
        component.send("</root>")

        '**-- Complete --***
        System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()

    End Sub

    ''' <summary>
    ''' Forward mode (toSerial True) maps each character through GetNumbers and joins the results
    ''' with "-": "AB1" gives "89-83-59". Reverse mode splits on "-" and maps each piece back, so
    ''' "89-83-59" gives "AB1". Lowercase letters come back uppercase because GetNumbers uppercases
    ''' its input. Empty input returns "" in forward mode because the loop runs from 0 to -1.
    ''' </summary>
    Function Serial_Convert(strNumber As String, toSerial As Boolean) As String

        '**-- Format Number --**
        Dim I As Long = 0
        Dim strNumberRet As String
        Dim strNumberArr As String()

        '**-- Clear Variables --**
        strNumberRet = ""
        strNumberArr = Nothing

        If toSerial Then
            ' The "-" character itself encodes to "40", so hyphens in the output are always
            ' separators. A character missing from the table encodes to "", which leaves an empty
            ' segment that reverse mode drops.
            For I = 0 To Len(strNumber) - 1
                strNumberRet += IIf(I > 0, "-", "") & GetNumbers(strNumber.Substring(I, 1), toSerial)
            Next I
        Else
            ' A non-numeric or unknown piece maps to "" in GetNumbers and simply adds nothing to
            ' the result.
            strNumberArr = Split(strNumber, "-")
            For I = 0 To UBound(strNumberArr)
                strNumberRet &= GetNumbers(strNumberArr(I), False)
            Next I
        End If

        Serial_Convert = strNumberRet

    End Function

    ''' <summary>
    ''' One table serves both directions: each Case lists a character and its two-digit code, and
    ''' toSerial picks which side is returned. Each code is two characters and each label character
    ''' one, so a Case can only match in its intended direction. The input is uppercased first,
    ''' which makes letters case-insensitive and leaves digit codes unchanged.
    ''' </summary>
    Function GetNumbers(strLetter As String, toSerial As Boolean) As String

        '**-- Variables --**
        Dim strReturn As String

        '**-- Translate To Numbers --**
        Select Case UCase(strLetter)
            ' Forward, "1" returns "59"; reverse, "59" returns "1".
            Case "1", "59"
                strReturn = IIf(toSerial, "59", "1")
            Case "2", "65"
                strReturn = IIf(toSerial, "65", "2")
            Case "3", "61"
                strReturn = IIf(toSerial, "61", "3")
            Case "4", "62"
                strReturn = IIf(toSerial, "62", "4")
            Case "5", "63"
                strReturn = IIf(toSerial, "63", "5")
            Case "6", "64"
                strReturn = IIf(toSerial, "64", "6")
            Case "7", "60"
                strReturn = IIf(toSerial, "60", "7")
            Case "8", "66"
                strReturn = IIf(toSerial, "66", "8")
            Case "9", "70"
                strReturn = IIf(toSerial, "70", "9")
            Case "0", "68"
                strReturn = IIf(toSerial, "68", "0")
            Case "A", "89"
                strReturn = IIf(toSerial, "89", "A")
            Case "B", "83"
                strReturn = IIf(toSerial, "83", "B")
            Case "C", "86"
                strReturn = IIf(toSerial, "86", "C")
            Case "D", "81"
                strReturn = IIf(toSerial, "81", "D")
            Case "E", "84"
                strReturn = IIf(toSerial, "84", "E")
            Case "F", "88"
                strReturn = IIf(toSerial, "88", "F")
            Case "G", "90"
                strReturn = IIf(toSerial, "90", "G")
            Case "H", "92"
                strReturn = IIf(toSerial, "92", "H")
            Case "I", "91"
                strReturn = IIf(toSerial, "91", "I")
            Case "J", "10"
                strReturn = IIf(toSerial, "10", "J")
            Case "K", "11"
                strReturn = IIf(toSerial, "11", "K")
            Case "L", "94"
                strReturn = IIf(toSerial, "94", "L")
            Case "M", "13"
                strReturn = IIf(toSerial, "13", "M")
            Case "N", "80"
                strReturn = IIf(toSerial, "80", "N")
            Case "O", "15"
                strReturn = IIf(toSerial, "15", "O")
            Case "P", "16"
                strReturn = IIf(toSerial, "16", "P")
            Case "Q", "79"
                strReturn = IIf(toSerial, "79", "Q")
            Case "R", "18"
                strReturn = IIf(toSerial, "18", "R")
            Case "S", "93"
                strReturn = IIf(toSerial, "93", "S")
            Case "T", "78"
                strReturn = IIf(toSerial, "78", "T")
            Case "U", "21"
                strReturn = IIf(toSerial, "21", "U")
            Case "V", "22"
                strReturn = IIf(toSerial, "22", "V")
            Case "W", "77"
                strReturn = IIf(toSerial, "77", "W")
            Case "X", "24"
                strReturn = IIf(toSerial, "24", "X")
            Case "Y", "25"
                strReturn = IIf(toSerial, "25", "Y")
            Case "Z", "26"
                strReturn = IIf(toSerial, "26", "Z")
            Case "~", "27"
                strReturn = IIf(toSerial, "27", "~")
            Case "`", "28"
                strReturn = IIf(toSerial, "28", "`")
            Case "!", "29"
                strReturn = IIf(toSerial, "29", "!")
            Case "@", "76"
                strReturn = IIf(toSerial, "76", "@")
            Case "#", "95"
                strReturn = IIf(toSerial, "95", "#")
            Case "$", "32"
                strReturn = IIf(toSerial, "32", "$")
            Case "%", "33"
                strReturn = IIf(toSerial, "33", "%")
            Case "^", "34"
                strReturn = IIf(toSerial, "34", "^")
            Case "&", "35"
                strReturn = IIf(toSerial, "35", "&")
            Case "*", "98"
                strReturn = IIf(toSerial, "98", "*")
            Case "(", "37"
                strReturn = IIf(toSerial, "37", "(")
            Case ")", "38"
                strReturn = IIf(toSerial, "38", ")")
            Case "_", "73"
                strReturn = IIf(toSerial, "73", "_")
            Case "-", "40"
                strReturn = IIf(toSerial, "40", "-")
            Case "+", "41"
                strReturn = IIf(toSerial, "41", "+")
            Case "=", "72"
                strReturn = IIf(toSerial, "72", "=")
            Case "{", "97"
                strReturn = IIf(toSerial, "97", "{")
            Case "[", "44"
                strReturn = IIf(toSerial, "44", "[")
            Case "}", "45"
                strReturn = IIf(toSerial, "45", "}")
            Case "]", "96"
                strReturn = IIf(toSerial, "96", "]")
            Case "|", "47"
                strReturn = IIf(toSerial, "47", "|")
            Case "\", "99"
                strReturn = IIf(toSerial, "99", "\")
            Case ":", "49"
                strReturn = IIf(toSerial, "49", ":")
            Case ";", "50"
                strReturn = IIf(toSerial, "50", ";")
            ' Chr(34) is the double quote, written this way so the label needs no doubled quotes
            ' in a string literal.
            Case Chr(34), "51"
                strReturn = IIf(toSerial, "51", Chr(34))
            Case "'", "52"
                strReturn = IIf(toSerial, "52", "'")
            Case "<", "53"
                strReturn = IIf(toSerial, "53", "<")
            Case ",", "54"
                strReturn = IIf(toSerial, "54", ",")
            Case ">", "55"
                strReturn = IIf(toSerial, "55", ">")
            Case ".", "56"
                strReturn = IIf(toSerial, "56", ".")
            Case "?", "57"
                strReturn = IIf(toSerial, "57", "?")
            Case "/", "58"
                strReturn = IIf(toSerial, "58", "/")
            ' The space maps to "12", which lets the first and last name in the payload keep their
            ' separating space through a round trip.
            Case " ", "12"
                strReturn = IIf(toSerial, "12", " ")
            ' Anything not listed, such as accented letters or an unknown code, returns an empty
            ' string instead of raising an error.
            Case Else
                strReturn = ""
        End Select

        '** Return Letters **
        GetNumbers = strReturn

    End Function

#End Region

End Class
