Imports System.Configuration.ConfigurationSettings
Imports System.Data
Imports System.Web
Imports System.Net
Imports System.Security.Cryptography

Namespace JalveTec

Partial Public Class _Default

''' <summary>
''' Supplies the page header and footer, the translated text from LangText, and fixword, which every
''' request value except the generated user ID passes through before being concatenated into SQL.
''' </summary>
Dim cComponent As New clsComponent
''' <summary>
''' Every SQL statement on this page runs through ExecuteSQL; the SELECT at the install check
''' returns a DataSet. The first argument is 1 only for that query and 0 for every INSERT.
''' </summary>
Dim control As New clsDBOpen
Dim RS As New DataSet
''' <summary>
''' Captured once when the page object is created, so all Request reads in Load_Page see the request
''' that built this instance.
''' </summary>
Dim context As HttpContext = HttpContext.Current
''' <summary>
''' These three fields are filled at the start of every Load_Page call from the machine's own DNS
''' host name, whatever action was requested.
''' </summary>
Dim localHost As String
Dim IPHEntry As IPHostEntry
Dim IPAdd() As IPAddress

''' <summary>
''' Builds the whole response as one HTML string by appending to a StringBlock, dispatching on the
''' DoAction request value. RunInstall, no action and any unknown action get header and footer;
''' CheckDatabase and CheckSerial return their own output directly.
''' </summary>
Public Function Load_Page() As String
    Dim block As New StringBlock
    ' Starts True so that any outcome other than a successful, non-empty Members query lets the
    ' install run.
    Dim failure As Boolean = True
    Dim userid_new As String = ""

    localHost = Dns.GetHostName
    IPHEntry = Dns.GetHostByName(localHost)
    IPAdd = IPHEntry.AddressList

    ' The header is appended before dispatch, so the two early-return actions build it and then
    ' discard it with the block.
    block.Send(cComponent.DisplayHeader)

    If context.Request("DoAction") = "RunInstall" Then
        Try
            '*********************************************
            RS = control.ExecuteSQL(1, "SELECT UserID FROM Members")
            ' Only here does failure become False: the query must succeed and return at least one
            ' row. For example, zero rows leave failure True and the install proceeds.
            If RS.Tables(0).Rows.Count > 0 Then failure = False
            RS.Dispose()
        Catch ex As Exception
            ' Any error, such as the query failing on a database with no Members table yet, is
            ' treated the same as an empty database.
            failure = True
        End Try


        ' True here means the database was found empty or unreadable, so the full install runs;
        ' False means existing members were found.
        If failure = True Then
            block.Send("<h1>" & cComponent.LangText("Install Has Successfully Finished") & "</h1>")

            ' This one generated ID becomes the owner of every Scripts row, the first Members row,
            ' all six advertisements and the default postcards, so it must be created before any
            ' of those inserts.
            userid_new = Generate_UserID()

            '*********************************************
            ' Run SQL Data Script
            Run_SQL_Script("db-create.sql")
            ' Scripts run one after another in the listed order, all before any INSERT below. A
            ' script that throws stops the remaining steps and the page output.
            Run_SQL_Script("db-indexes.sql")
            Run_SQL_Script("db-data.sql")
            Run_SQL_Script("def-event-types-add.sql")
            Run_SQL_Script("def-job-titles-add.sql")
            '*********************************************
            ' Store SQL Insert in Script DB
            control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,Description,ScriptText,DatePosted) VALUES('|46|','','" & cComponent.fixword(userid_new) & "','','DEFETYPE','Default Data Insert','','" & Today.Date & "')")
            control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,Description,ScriptText,DatePosted) VALUES('|48|','','" & cComponent.fixword(userid_new) & "','','DEFJTITLE','Default Data Insert','','" & Today.Date & "')")
            control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,Description,ScriptText,DatePosted) VALUES('|51|','','" & cComponent.fixword(userid_new) & "','','DEFPCARDS','Default Data Insert','','" & Today.Date & "')")

            ' Val yields 0 for a missing or non-numeric AddCats, so the category scripts run only
            ' when the value evaluates to exactly 1; "1" runs them, "2" or blank skips them.
            If Val(System.Web.HttpContext.Current.Request("AddCats")) = 1 Then
                ' Twelve category scripts; the number in each file name matches the pipe-wrapped
                ' ModuleIDs of one DEFCATS row below, so adding or removing a script means
                ' changing both lists.
                Run_SQL_Script("cat-add-5.sql")
                Run_SQL_Script("cat-add-9.sql")
                Run_SQL_Script("cat-add-10.sql")
                Run_SQL_Script("cat-add-12.sql")
                Run_SQL_Script("cat-add-19.sql")
                Run_SQL_Script("cat-add-20.sql")
                Run_SQL_Script("cat-add-31.sql")
                Run_SQL_Script("cat-add-35.sql")
                Run_SQL_Script("cat-add-37.sql")
                Run_SQL_Script("cat-add-41.sql")
                Run_SQL_Script("cat-add-44.sql")
                Run_SQL_Script("cat-add-52.sql")


                ' One DEFCATS row per category script above, in the same order and with the same
                ' number.
                control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,Description,ScriptText,DatePosted) VALUES('|5|','','" & cComponent.fixword(userid_new) & "','','DEFCATS','Default Data Insert','','" & Today.Date & "')")
                control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,Description,ScriptText,DatePosted) VALUES('|9|','','" & cComponent.fixword(userid_new) & "','','DEFCATS','Default Data Insert','','" & Today.Date & "')")
                control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,Description,ScriptText,DatePosted) VALUES('|10|','','" & cComponent.fixword(userid_new) & "','','DEFCATS','Default Data Insert','','" & Today.Date & "')")
                control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,Description,ScriptText,DatePosted) VALUES('|12|','','" & cComponent.fixword(userid_new) & "','','DEFCATS','Default Data Insert','','" & Today.Date & "')")
                control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,Description,ScriptText,DatePosted) VALUES('|19|','','" & cComponent.fixword(userid_new) & "','','DEFCATS','Default Data Insert','','" & Today.Date & "')")
                control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,Description,ScriptText,DatePosted) VALUES('|20|','','" & cComponent.fixword(userid_new) & "','','DEFCATS','Default Data Insert','','" & Today.Date & "')")
                control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,Description,ScriptText,DatePosted) VALUES('|31|','','" & cComponent.fixword(userid_new) & "','','DEFCATS','Default Data Insert','','" & Today.Date & "')")
                control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,Description,ScriptText,DatePosted) VALUES('|35|','','" & cComponent.fixword(userid_new) & "','','DEFCATS','Default Data Insert','','" & Today.Date & "')")
                control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,Description,ScriptText,DatePosted) VALUES('|37|','','" & cComponent.fixword(userid_new) & "','','DEFCATS','Default Data Insert','','" & Today.Date & "')")
                control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,Description,ScriptText,DatePosted) VALUES('|41|','','" & cComponent.fixword(userid_new) & "','','DEFCATS','Default Data Insert','','" & Today.Date & "')")
                control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,Description,ScriptText,DatePosted) VALUES('|44|','','" & cComponent.fixword(userid_new) & "','','DEFCATS','Default Data Insert','','" & Today.Date & "')")
                control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,Description,ScriptText,DatePosted) VALUES('|52|','','" & cComponent.fixword(userid_new) & "','','DEFCATS','Default Data Insert','','" & Today.Date & "')")
            End If

            '*********************************************
            ' Insert Default Data
            control.ExecuteSQL(0, "insert into Members (UserID, UserName, Password, EmailAddress, FirstName, LastName, Male, BirthDate, AccessClass, AccessKeys, Active, LastLogin, CreateDate, PortalID, UserNotes, StreetAddress, City, State, ZipCode, PhoneNumber, Country, ApproveFriends, IPAddress, PayPal, ClassChanged, SkinFolder, Lang, Deleted, UserPoints, AffiliateID, Secret_Answer, Secret_Question) VALUES('" & userid_new & "','" & cComponent.fixword(context.Request("usr_username")) & "', '" & cComponent.fixword(MD5Hash_Encrypt(context.Request("usr_password"))) & "', '" & cComponent.fixword(context.Request("usr_emailaddress")) & "', '" & cComponent.fixword(context.Request("usr_firstname")) & "', '" & cComponent.fixword(context.Request("usr_lastname")) & "', '1', '" & Date.Now & "', '2', '|1|,|2|,|3|,|4|', '1', '" & Date.Now & "', '" & Date.Now & "', '0', '', '" & cComponent.fixword(context.Request("usr_address")) & "', '" & cComponent.fixword(context.Request("usr_city")) & "', '" & cComponent.fixword(context.Request("State")) & "', '" & cComponent.fixword(context.Request("usr_postal_code")) & "', '', '" & cComponent.fixword(context.Request("Country")) & "', 'Yes', '', '', '" & Date.Now & "', 'default', 'EN', '0', '0', '1', '" & cComponent.fixword(context.Request("usr_username")) & "', 'What is your user name?')")
            ' Six banner ads owned by the new user, differing only in the last AdID digit, image
            ' number and description. EndDate is four years after today via DateAdd, so a run on
            ' the first of a month ends on the same day four years later.
            control.ExecuteSQL(0, "insert into Advertisements (AdID, MaxClicks, MaxExposures, TotalClicks, TotalExposures, ImageURL, SiteURL, UserID, UseHTML, StartDate, AdType, CatIDs, PortalIDs, EndDate, Status, DatePosted, PageIDs, Description, HTMLCode) VALUES('938475778847501','100000', '100000', '1', '1', '/skins/images/banner1.gif', 'advertising.aspx', '" & userid_new & "', '0', '" & Today.Date & "', 'Banner', '|0|', '|0|','" & Microsoft.VisualBasic.DateAdd(DateInterval.Year, 4, Today.Date) & "','1','" & Date.Now & "', '|-1|', 'Advertise Here 1', '')")
            control.ExecuteSQL(0, "insert into Advertisements (AdID, MaxClicks, MaxExposures, TotalClicks, TotalExposures, ImageURL, SiteURL, UserID, UseHTML, StartDate, AdType, CatIDs, PortalIDs, EndDate, Status, DatePosted, PageIDs, Description, HTMLCode) VALUES('938475778847502','100000', '100000', '1', '1', '/skins/images/banner2.gif', 'advertising.aspx', '" & userid_new & "', '0', '" & Today.Date & "', 'Banner', '|0|', '|0|','" & Microsoft.VisualBasic.DateAdd(DateInterval.Year, 4, Today.Date) & "','1','" & Date.Now & "', '|-1|', 'Advertise Here 2', '')")
            control.ExecuteSQL(0, "insert into Advertisements (AdID, MaxClicks, MaxExposures, TotalClicks, TotalExposures, ImageURL, SiteURL, UserID, UseHTML, StartDate, AdType, CatIDs, PortalIDs, EndDate, Status, DatePosted, PageIDs, Description, HTMLCode) VALUES('938475778847503','100000', '100000', '1', '1', '/skins/images/banner3.gif', 'advertising.aspx', '" & userid_new & "', '0', '" & Today.Date & "', 'Banner', '|0|', '|0|','" & Microsoft.VisualBasic.DateAdd(DateInterval.Year, 4, Today.Date) & "','1','" & Date.Now & "', '|-1|', 'Advertise Here 3', '')")
            control.ExecuteSQL(0, "insert into Advertisements (AdID, MaxClicks, MaxExposures, TotalClicks, TotalExposures, ImageURL, SiteURL, UserID, UseHTML, StartDate, AdType, CatIDs, PortalIDs, EndDate, Status, DatePosted, PageIDs, Description, HTMLCode) VALUES('938475778847504','100000', '100000', '1', '1', '/skins/images/banner4.gif', 'advertising.aspx', '" & userid_new & "', '0', '" & Today.Date & "', 'Banner', '|0|', '|0|','" & Microsoft.VisualBasic.DateAdd(DateInterval.Year, 4, Today.Date) & "','1','" & Date.Now & "', '|-1|', 'Advertise Here 4', '')")
            control.ExecuteSQL(0, "insert into Advertisements (AdID, MaxClicks, MaxExposures, TotalClicks, TotalExposures, ImageURL, SiteURL, UserID, UseHTML, StartDate, AdType, CatIDs, PortalIDs, EndDate, Status, DatePosted, PageIDs, Description, HTMLCode) VALUES('938475778847505','100000', '100000', '1', '1', '/skins/images/banner5.gif', 'advertising.aspx', '" & userid_new & "', '0', '" & Today.Date & "', 'Banner', '|0|', '|0|','" & Microsoft.VisualBasic.DateAdd(DateInterval.Year, 4, Today.Date) & "','1','" & Date.Now & "', '|-1|', 'Advertise Here 5', '')")
            control.ExecuteSQL(0, "insert into Advertisements (AdID, MaxClicks, MaxExposures, TotalClicks, TotalExposures, ImageURL, SiteURL, UserID, UseHTML, StartDate, AdType, CatIDs, PortalIDs, EndDate, Status, DatePosted, PageIDs, Description, HTMLCode) VALUES('938475778847506','100000', '100000', '1', '1', '/skins/images/banner6.gif', 'advertising.aspx', '" & userid_new & "', '0', '" & Today.Date & "', 'Banner', '|0|', '|0|','" & Microsoft.VisualBasic.DateAdd(DateInterval.Year, 4, Today.Date) & "','1','" & Date.Now & "', '|-1|', 'Advertise Here 6', '')")
            ' Seeds one PageStats row for the install date with one page view and one unique view.
            control.ExecuteSQL(0, "INSERT INTO PageStats (StatDate, PageViews, UniqueViews, PortalID) VALUES ('" & Today.Date & "', '1', '1', '0')")

            ' Both calls run only after every insert above. The postcard step receives the same
            ' generated user ID as the DEFPCARDS Scripts row.
            DB_Setup_XML()
            Postcards_Default_Cards(userid_new)

            ' The page does not write web.config itself; the administrator copies the generated
            ' text and saves it by hand, and the site link below assumes that has been done.
            block.Send("<p>" & cComponent.LangText("Please copy and paste the text below into notepad and save the file as ""web.config"" into your web root folder.") & "</p>")
            ' Generate_WebConfig output is placed between the textarea tags exactly as returned.
            block.Send("<p><textarea name=""webconfig"" style=""width:650px;height:350px"">" & Generate_WebConfig() & "</textarea></p>")
            ' The folder names below are fixed text, shown on every successful install.
            block.Send("<p><b>" & cComponent.LangText("Important Note:") & "</b> " & cComponent.LangText("You MUST set the permissions on the following directories so your web user has ""Modify"" access.") & "</p>")
            block.Send("<ul>")
            block.Send("<li>attachments</li>")
            block.Send("<li>images</li>")
            block.Send("<li>library</li>")
            block.Send("<li>members</li>")
            block.Send("<li>portals</li>")
            block.Send("<li>skins</li>")
            block.Send("</ul>")
            block.Send("<p>" & cComponent.LangText("Once the information above has been entered in your web.config file than you can <a href=""default.aspx"">click here to visit your website</a>.") & "</p>")

        Else

            ' Reached only when Members already has at least one row; no script or insert has run
            ' at this point.
            block.Send("<h1>" & cComponent.LangText("Install Has Failed") & "</h1>")
            block.Send("<p class=""clsError"">" & cComponent.LangText("Error: Your database already contains records.") & "</p>")

            ' Display Database Setup for further install
            block.Send(Page_Load_Setup(True))

        End If

    ElseIf context.Request("DoAction") = "CheckDatabase" Then
        ' Returns at once, so the header already added to the block is discarded and no footer is
        ' added.
        Return Check_Database_Connection()
    ElseIf context.Request("DoAction") = "CheckSerial" Then
        Return Check_SerialNumber()
    Else
        ' A first visit, with no DoAction or an unrecognised one, shows the setup form with the
        ' flag False, unlike the True passed after a failed install.
        block.Send(Page_Load_Setup(False))

    End If

    ' Appended for RunInstall and for the default setup view, closing the HTML started by the
    ' header.
    block.Send(cComponent.DisplayFooter)

    ' Assigning to the function name sets the return value to everything appended to the block so
    ' far.
    Load_Page = block.HTMLsource

End Function

End Class

End Namespace
