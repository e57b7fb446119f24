Imports System.Web

''' <summary>
''' Builds HTML that sends users to an external recruiting site and copies member records there.
''' Every URL is built from the host and database ID read through component.Setup under the module
''' ID. The admin method writes a script that redirects the browser after a delay. The user method
''' gets a session ID from the site and, for a logged-in member, first runs the export so the member
''' has a candidate ID stored in PCRID. It then asks the site about that candidate and picks a login
''' or a registration page to show in an iframe. The export encodes the member's profile with
''' USR_PCR_User_XML.
''' </summary>
Public Class clsPCR

    '****************************************************************************
    ' Name         :    clsPCR.vb
    ' Type         :    Class
    ' Purpose      :    Contains the objects used to handle the pcr functions
    '****************************************************************************

    Dim control As New clsDBOpen '     Handle DB-read and DB-write
    Dim component As New clsFunctions '    Interaction with other classes
    ''' <summary>
    ''' Module key passed to every component.Setup call here. The host, database ID and admin login
    ''' all live under this one ID.
    ''' </summary>
    Const GetModuleID As Int64 = 58

#Region "ADMIN FUNCTIONS"

    Public Function ADM_PCR_Load_PCR() As String
        Dim oData As New StringBlock

        oData.Send("<p align=""center""><b>" & component.LangText("Loading PC Recruiter, please wait...", True) & "</b></p>")
        ' The browser shows the loading message, then after 3000 ms (3 seconds) goes to the site's
        ' auto-logon page with the admin user name and password from setup.
        oData.Send("<script type=""text/javascript"" language=""JavaScript"">setTimeout('document.location.href=\'http://" & component.Setup(GetModuleID, "PCRDomain") & "/pcrbin/default.asp?auto=autologon&databaseid=" & component.Setup(GetModuleID, "PCRDBID") & "&username=" & component.Setup(GetModuleID, "PCRUser") & "&password=" & component.Setup(GetModuleID, "PCRPass") & "\'', 3000)</script>")

        Return oData.HTMLsource
    End Function

#End Region

#Region "USER FUNCTIONS"
    Public Function USR_PCR_Load() As String
        Dim oData As New StringBlock
        Dim swPCR As New clsHTTPPost
        Dim strPCRDomain As String = component.Setup(GetModuleID, "PCRDomain")
        Dim strDBID As String = component.Setup(GetModuleID, "PCRDBID")
        Dim sSessionID As String = ""
        Dim sCheckURL As String = ""
        Dim sCheckResult As String = ""
        Dim sURL As String = ""

        ' The session ID is fetched for every visitor, but only the two logged-in URLs pass it on
        ' as pcr-id; the guest URL ignores it.
        sSessionID = component.ParseXML("session", swPCR.Send_Get("http://" & strPCRDomain & "/pcrbin/commwiz.exe?db=" & strDBID & "&DoAction=GetSession")) 'Get the user's session id

        If component.Session_User_ID() <> "" Then 'The user is logged into Seppuku
            ' Runs before the candidate check so a member not yet on the site is written first and
            ' gets a PCRID for the check below.
            PUB_PCR_Export(component.Session_User_ID())

            sCheckURL = "http://" & strPCRDomain & "/pcrbin/commwiz.exe?db=" & strDBID & "&DoAction=CheckCandidate&CandidateId=" & component.GetUserInformation("PCRID", component.Session_User_ID())
            sCheckResult = swPCR.Send_Get(sCheckURL)

            ' A status of "E" or "H" sends the member to the login page with their email and
            ' password. Any other status, including an empty or missing one, sends them to the
            ' registration menu instead.
            If component.ParseXML("status", sCheckResult) = "E" Or component.ParseXML("status", sCheckResult) = "H" Then

                sURL = "http://" & strPCRDomain & "/pcrbin/empl3.exe?email=" & HttpUtility.UrlEncode(component.GetUserInformation("EmailAddress", "")) & "&pair2=PUBLIC&pair3=LOGIN&pair4=Blank&pair5=Blank&pair6=Blank&pair7=Blank&pair8=Blank&password=" & HttpUtility.UrlEncode(component.GetUserInformation("Password", "")) & "&pair10=WEBGUEST&pcr-id=" & sSessionID
            Else
                sURL = "http://" & strPCRDomain & "/pcrbin/regmenu.exe?pair1=PUBLIC&pcr-wel=Y&pair3=NAME&pair6=Blank&pair7=Blank&email=" & HttpUtility.UrlEncode(component.GetUserInformation("EmailAddress", "")) & "&password=" & HttpUtility.UrlEncode(component.GetUserInformation("Password", "")) & "&pair8=Blank&regopt=&pair10=" & strDBID & "&pcr-id=" & sSessionID
            End If
        Else 'The user is a guest
            sURL = "http://" & strPCRDomain & "/pcrbin/regmenu.exe?uid=" & strDBID
        End If

        oData.Send("<iframe frameborder=""0"" width=""100%"" height=""600"" src=""" & sURL & """></iframe>")

        Return oData.HTMLsource
    End Function

    Public Sub PUB_PCR_Export(ByVal sUserID As String)
        ' A failing statement does not stop the sub. Execution moves on to the next line, so the
        ' caller's page still loads.
        On Error Resume Next 'Allow user to go to the site despite this operation failing

        Dim swPCR As New clsHTTPPost
        Dim strPCRDomain As String = component.Setup(GetModuleID, "PCRDomain")
        Dim strDBID As String = component.Setup(GetModuleID, "PCRDBID")
        Dim sResult As String = "" 'Result of attempting to write user
        Dim sCheckURL As String = "" 'The PCR URL used to check for the user's existence
        Dim sCheckResult As String = "" 'The result of attempting to check for the user's existence
        Dim sWriteURL As String = "" 'The PCR URL used to write the user



        sCheckURL = "http://" & strPCRDomain & "/pcrbin/commwiz.exe?db=" & strDBID & "&DoAction=CheckCandidate&CandidateId=" & component.GetUserInformation("PCRID", sUserID)
        sCheckResult = swPCR.Send_Get(sCheckURL)
        ' Stops only if the existence check raised an error. Without this, a failed request would
        ' be treated as "not found" and a write would be tried.
        If Err.Number <> 0 Then Exit Sub


        ' Val gives 0 for "0", an empty string or text that is not a number. So "0" or a missing
        ' result leads to a write, while "1" skips it.
        If Val(component.ParseXML("result", sCheckResult)) = 0 Then 'The user doesn't currently exist in PC Recruiter
            sWriteURL = "http://" & strPCRDomain & "/pcrbin/commwiz.exe?db=" & strDBID & "&DoAction=WriteCandidate&caInfo=" & USR_PCR_User_XML(sUserID)
            sResult = swPCR.Send(sWriteURL, "")

            If Val(component.ParseXML("result", sResult)) = 1 Then 'The user was successfully written
                Dim DBClass As New clsDBOpen
                ' Saves the candidate ID the site returned, so later checks look up this
                ' candidate. Both values go through FixWord before being placed in the SQL text.
                DBClass.ExecuteSQL(0, "UPDATE Members SET PCRID='" & component.FixWord(component.ParseXML("candidateid", sResult)) & "' WHERE UserID='" & component.FixWord(sUserID) & "'")
            End If
        End If

    End Sub
    ''' <summary>
    ''' Joins 15 profile fields with "|" in a fixed order, from Password through BirthDate, with no
    ''' trailing separator. For example: "pw|Ann|Lee|…|1990-01-01". The receiving side reads the
    ''' fields by position, so the order must not change.
    ''' </summary>
    Public Function USR_PCR_User_XML(ByVal sUserID As String) As String
        Dim sTemp As String = ""
        sTemp &= component.GetUserInformation("Password", sUserID) & "|"
        sTemp &= component.GetUserInformation("FirstName", sUserID) & "|"
        sTemp &= component.GetUserInformation("LastName", sUserID) & "|"
        sTemp &= component.GetUserInformation("EmailAddress", sUserID) & "|"
        sTemp &= component.GetUserInformation("PhoneNumber", sUserID) & "|"
        sTemp &= component.GetUserInformation("StreetAddress", sUserID) & "|"
        sTemp &= component.GetUserInformation("City", sUserID) & "|"
        sTemp &= component.GetUserInformation("State", sUserID) & "|"
        sTemp &= component.GetUserInformation("ZipCode", sUserID) & "|"
        sTemp &= component.GetUserInformation("Country", sUserID) & "|"
        sTemp &= component.GetUserInformation("Username", sUserID) & "|"
        sTemp &= component.GetUserInformation("AccessClass", sUserID) & "|"
        sTemp &= component.GetUserInformation("UserID", sUserID) & "|"
        sTemp &= component.GetUserInformation("Male", sUserID) & "|"
        sTemp &= component.GetUserInformation("BirthDate", sUserID)

        ' Base64 output can contain '+', '/' and '=', which have special meaning in a query
        ' string. The text is therefore URL-encoded after the Base64 step.
        Return clsEncoding.UrlEncode(clsEncoding.Base64Encode(sTemp))
    End Function
#End Region
End Class
