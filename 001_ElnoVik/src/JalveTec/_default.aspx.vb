Imports System.Data.OleDb
Imports System.Web.Security
Imports System.Web

Namespace JalveTec
Partial Public Class [_Default]
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Builds the complete text of a web.config file and returns it as a string; it does not write
    ''' the file. Each line ends in vbCrLf, and sections are separated by a blank line. The
    ''' database, Unicode and SMTP values come from the same posted field names that Page_Load_Setup
    ''' renders, so renaming a form field there means changing the matching context.Request key here
    ''' as well.
    ''' </summary>
    Public Function Generate_WebConfig() As String
        ' The text grows by repeated &= concatenation, starting from an empty string so that the
        ' first append needs no special case.
        Dim WebConfigSource As String = ""
        WebConfigSource &= "<?xml version=""1.0"" ?>" & vbCrLf
        WebConfigSource &= "<configuration xmlns=""http://schemas.microsoft.com/.NetConfiguration/v2.0"">" & vbCrLf & vbCrLf
        WebConfigSource &= "<appSettings>" & vbCrLf
        ' The whole connection string is assembled first and then HTML-encoded once, so quotes,
        ' ampersands or angle brackets in any field cannot end the value attribute early. For
        ' example, a password of a"b&c is written as a&quot;b&amp;c, and an XML reader returns the
        ' original a"b&c. Missing request fields become empty segments, such as DATABASE=;, rather
        ' than causing an error.
        WebConfigSource &= vbTab & "<add key=""CONNECTION_STRING"" value=""" & HttpUtility.HtmlEncode("DATABASE=" & context.Request("db_name") & ";SERVER=" & context.Request("db_address") & ";user id=" & context.Request("db_username") & ";PASSWORD=" & context.Request("db_password") & ";") & """ />" & vbCrLf
        WebConfigSource &= vbTab & "<add key=""CONNECTION_DATABASETYPE"" value=""OleDb"" />" & vbCrLf
        ' CONNECTION_SCHEMA and CONNECTION_CATALOG are always written with empty values, whatever
        ' was posted.
        WebConfigSource &= vbTab & "<add key=""CONNECTION_SCHEMA"" value="""" />" & vbCrLf
        WebConfigSource &= vbTab & "<add key=""CONNECTION_CATALOG"" value="""" />" & vbCrLf
        ' The posted value is one of the db_unicode select options rendered in Page_Load_Setup:
        ' empty for No or "N" for Yes. It is copied through as it is, encoded only for the
        ' attribute.
        WebConfigSource &= vbTab & "<add key=""Unicode"" value=""" & HttpUtility.HtmlEncode(context.Request("db_unicode")) & """ />" & vbCrLf
        WebConfigSource &= vbTab & "<add key=""OdbcDataAdapter1.AcceptChangesDuringFill"" value=""True"" />" & vbCrLf
        WebConfigSource &= vbTab & "<add key=""Grid_Page_Size"" value=""50"" />" & vbCrLf
        ' MailServerIP is always emitted, even when smtp_server was left blank, in which case the
        ' value is simply empty.
        WebConfigSource &= vbTab & "<add key=""MailServerIP"" value=""" & HttpUtility.HtmlEncode(context.Request("smtp_server")) & """/>" & vbCrLf
        ' In VB a missing request value (Nothing) compares equal to "", so the MailServerUser key
        ' is left out entirely both when the field is absent and when it is blank.
        If Not context.Request("smtp_username") = "" Then
            WebConfigSource &= vbTab & "<add key=""MailServerUser"" value=""" & HttpUtility.HtmlEncode(context.Request("smtp_username")) & """/>" & vbCrLf
        End If
        ' MailServerPass is handled the same way and is independent of the username check, so a
        ' password can be written without a username, or the other way round.
        If Not context.Request("smtp_password") = "" Then
            WebConfigSource &= vbTab & "<add key=""MailServerPass"" value=""" & HttpUtility.HtmlEncode(context.Request("smtp_password")) & """/>" & vbCrLf
        End If
        WebConfigSource &= vbTab & "<add key=""PortalID"" value=""0"" />" & vbCrLf
        ' Every directory key is built from the server's physical application root plus a fixed
        ' subfolder. For a root of C:\site\ this line yields C:\site\images\. These paths are
        ' inserted without HtmlEncode, unlike the request-derived values above.
        WebConfigSource &= vbTab & "<add key=""ImageDir"" value=""" & context.Request.PhysicalApplicationPath() & "images\""/>" & vbCrLf
        WebConfigSource &= vbTab & "<add key=""AttachmentDir"" value=""" & context.Request.PhysicalApplicationPath() & "attachments\""/>" & vbCrLf
        WebConfigSource &= vbTab & "<add key=""LibraryDir"" value=""" & context.Request.PhysicalApplicationPath() & "library\""/>" & vbCrLf
        WebConfigSource &= vbTab & "<add key=""MemberDir"" value=""" & context.Request.PhysicalApplicationPath() & "members\""/>" & vbCrLf
        WebConfigSource &= vbTab & "<add key=""PortalsDir"" value=""" & context.Request.PhysicalApplicationPath() & "portals\""/>" & vbCrLf
        WebConfigSource &= vbTab & "<add key=""SkinsDir"" value=""" & context.Request.PhysicalApplicationPath() & "skins\""/>" & vbCrLf
        ' This key points two levels deeper than PortalsDir, into portals\temp\skins\default\
        ' under the same root.
        WebConfigSource &= vbTab & "<add key=""PortalsSkinsDir"" value=""" & context.Request.PhysicalApplicationPath() & "portals\temp\skins\default\""/>" & vbCrLf
        WebConfigSource &= "</appSettings>" & vbCrLf & vbCrLf
        WebConfigSource &= "<system.web>" & vbCrLf
        ' Everything in the system.web section is a fixed literal; nothing here depends on the
        ' posted form, so the generated output differs between installs only in appSettings.
        WebConfigSource &= vbTab & "<compilation defaultLanguage=""vb"" debug=""false"" />" & vbCrLf
        WebConfigSource &= vbTab & "<customErrors mode=""RemoteOnly"" />" & vbCrLf
        WebConfigSource &= vbTab & "<authentication mode=""Windows"" />" & vbCrLf
        WebConfigSource &= vbTab & "<authorization>" & vbCrLf
        ' A single allow rule for all users makes up the whole authorization block. Under Windows
        ' authentication this lets every request through at this level.
        WebConfigSource &= vbTab & vbTab & "<allow users=""*"" /> " & vbCrLf
        WebConfigSource &= vbTab & "</authorization>" & vbCrLf
        WebConfigSource &= vbTab & "<trace enabled=""false"" requestLimit=""10"" pageOutput=""false"" traceMode=""SortByTime"" localOnly=""true"" />" & vbCrLf
        ' With mode InProc, ASP.NET keeps session data in the worker process and does not consult
        ' the stateConnectionString or sqlConnectionString attributes. They are carried along in
        ' the output but have no effect.
        WebConfigSource &= vbTab & "<sessionState  mode=""InProc"" stateConnectionString=""tcpip=127.0.0.1:42424"" sqlConnectionString=""data source=127.0.0.1;Trusted_Connection=yes"" cookieless=""false"" timeout=""20"" />" & vbCrLf
        WebConfigSource &= vbTab & "<globalization requestEncoding=""utf-8"" responseEncoding=""utf-8"" />" & vbCrLf
        WebConfigSource &= vbTab & "<pages validateRequest=""false"" />" & vbCrLf
        ' The numeric request-size limit and the validation mode are written as fixed literals.
        ' They go together with validateRequest="false" on the line above.
        WebConfigSource &= vbTab & "<httpRuntime maxRequestLength=""200192"" enable=""True"" requestValidationMode=""2.0"" enableVersionHeader=""false"" />" & vbCrLf
        WebConfigSource &= "</system.web>" & vbCrLf & vbCrLf
        WebConfigSource &= "<system.webServer>" & vbCrLf
        WebConfigSource &= vbTab & "<defaultDocument>" & vbCrLf
        WebConfigSource &= vbTab & vbTab & "<files>" & vbCrLf
        ' The clear element removes inherited default documents before the two below are added, so
        ' only Default.aspx and then index.html are tried, in that order.
        WebConfigSource &= vbTab & vbTab & vbTab & "<clear />" & vbCrLf
        WebConfigSource &= vbTab & vbTab & vbTab & "<add value=""Default.aspx"" />" & vbCrLf
        WebConfigSource &= vbTab & vbTab & vbTab & "<add value=""index.html"" />" & vbCrLf
        WebConfigSource &= vbTab & vbTab & "</files>" & vbCrLf
        WebConfigSource &= vbTab & "</defaultDocument>" & vbCrLf
        WebConfigSource &= "</system.webServer>" & vbCrLf & vbCrLf
        WebConfigSource &= "</configuration>"
        Return WebConfigSource
    End Function

    ''' <summary>
    ''' Renders the installer as one HTML form made of six div panels: introduction, database,
    ''' personal details, SMTP, activation and the progress notice. Only one panel is meant to be
    ''' visible at a time. The Back and Continue buttons call the client functions step1() through
    ''' step6(), so the numbering of those calls must follow the panel order. Each field's value is
    ''' refilled from the current request, so a re-rendered page keeps what the user typed.
    ''' </summary>
    Public Function Page_Load_Setup(ByVal failedInstall As Boolean) As String
        ' Markup fragments are passed to objStr.Send in document order, and the result is whatever
        ' objStr.HTMLsource holds at the end. The order of the Send calls is therefore the order
        ' of the page.
        Dim objStr As New StringBlock
        ' The country script is emitted ahead of the form, before any of the form markup.
        objStr.Send(cComponent.CountryJavaScript)
        ' The form name frmInstall is also passed to insCountryList further down, so the two must
        ' stay the same. All panels post together in this single form to install.aspx with
        ' DoAction=RunInstall.
        objStr.Send("<form action=""install.aspx?DoAction=RunInstall"" name=""frmInstall"" method=""post"">")
        ' The introduction gets display:none only when failedInstall is True. The activation panel
        ' uses the opposite test, so exactly one of the two starts visible.
        objStr.Send("<div id=""contentintro""" & IIf(failedInstall, " style=""display:none""", "") & ">")
        objStr.Send("<h1>" & cComponent.LangText("Introduction") & "</h1>")
        objStr.Send("<hr />")
        objStr.Send("<p>" & cComponent.LangText("Welcome to the Community Wizard by EvbeZo, Inc. installation wizard! This wizard will guide you through the installation process in a user-friendly manner.") & "</p>")
        objStr.Send("<p><b>" & cComponent.LangText("The Web Server Requirements Are:") & "</b></p>")
        objStr.Send("<ul>")
        objStr.Send("<li>" & cComponent.LangText("Windows 2003 or 2008 Server with IIS installed") & "</li>")
        objStr.Send("<li>" & cComponent.LangText("Microsoft .NET Framework 4.0") & "</li>")
        objStr.Send("<li>" & cComponent.LangText("Microsoft SQL Server 2005 or 2008 with a ""Blank Database"" already created") & "</li>")
        objStr.Send("<li>" & cComponent.LangText("Access to set security permissions on a few of your website directories") & "</li>")
        objStr.Send("</ul>")
        objStr.Send("<br/><br/>")
        ' Continue calls step2(), moving to the database panel. The other buttons follow the same
        ' pattern: step(n-1) for Back and step(n+1) for Continue.
        objStr.Send("<p align=""center""><input type=""button"" onclick=""step2()"" value=""Continue""/></p>")
        objStr.Send("</div>")
        ' The database panel always starts hidden, whatever failedInstall is.
        objStr.Send("<div id=""contentdatabase"" style=""display:none"">")
        objStr.Send("<h1>" & cComponent.LangText("Database Information") & "</h1>")
        objStr.Send("<p>" & cComponent.LangText("Please enter your Microsoft SQL Server database information down below. The database must be created already and Community Wizard will create the tables / default data thats necessarily for Community Wizard to operate.") & "</p>")
        objStr.Send("<table width=""420"" cellspacing=""0"" align=""center"">")
        objStr.Send("<tr>")
        objStr.Send("<td colspan=""2"" class=""TableHeader"">" & cComponent.LangText("Database Information") & "<td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"" style=""width:220px"">" & cComponent.LangText("IP Address / Domain") & "</td>")
        ' IIf evaluates both of its branches. HtmlEncode therefore always runs, but its result is
        ' used only when db_address is non-empty; otherwise the box is prefilled with 127.0.0.1.
        objStr.Send("<td class=""colField""><input type=""text"" name=""db_address"" style=""width:200px"" maxlength=""255"" value=""" & IIf(Not context.Request("db_address") = "", HttpUtility.HtmlEncode(context.Request("db_address")), "127.0.0.1") & """></td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"">" & cComponent.LangText("Database Name") & "</td>")
        objStr.Send("<td class=""colField""><input type=""text"" name=""db_name"" style=""width:200px"" maxlength=""255"" value=""" & HttpUtility.HtmlEncode(context.Request("db_name")) & """></td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"">" & cComponent.LangText("Username") & "</td>")
        ' The username defaults to sa in the same way when nothing has been posted.
        objStr.Send("<td class=""colField""><input type=""text"" name=""db_username"" style=""width:200px"" maxlength=""255"" value=""" & IIf(Not context.Request("db_username") = "", HttpUtility.HtmlEncode(context.Request("db_username")), "sa") & """></td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"">" & cComponent.LangText("Password") & "</td>")
        ' The password is written back into the value attribute, so a redisplayed form keeps it.
        ' Without this line, returning to the page would leave the field blank.
        objStr.Send("<td class=""colField""><input type=""password"" name=""db_password"" style=""width:200px"" maxlength=""255"" value=""" & HttpUtility.HtmlEncode(context.Request("db_password")) & """></td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"">" & cComponent.LangText("Use Unicode?") & "</td>")
        ' The two db_unicode options produce exactly the values Generate_WebConfig copies into the
        ' Unicode key: "" for No and "N" for Yes.
        objStr.Send("<td class=""colField""><select name=""db_unicode"">")
        objStr.Send("<option value="""">" & cComponent.LangText("No") & "</option>")
        ' Only an exact "N" marks Yes as selected. Any other posted value leaves No, the first
        ' option, which the browser shows by default.
        objStr.Send("<option value=""N""" & IIf(context.Request("db_unicode") = "N", " selected=""selected""", "") & ">" & cComponent.LangText("Yes") & "</option>")
        objStr.Send("</select></td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"">" & cComponent.LangText("Language to Install") & "</td>")
        objStr.Send("<td class=""colField""><select name=""db_language"">")
        ' Each language option is marked selected only when db_language equals its code exactly.
        ' If none match, including on the first visit, the browser falls back to the first option,
        ' EN-US.
        objStr.Send("<option value=""EN-US""" & IIf(context.Request("db_language") = "EN-US", " selected=""selected""", "") & ">English (United States)</option>")
        objStr.Send("<option value=""NL-NL""" & IIf(context.Request("db_language") = "NL-NL", " selected=""selected""", "") & ">Dutch (The Netherlands)</option>")
        objStr.Send("<option value=""FR-CA""" & IIf(context.Request("db_language") = "FR-CA", " selected=""selected""", "") & ">French (Canada)</option>")
        objStr.Send("<option value=""FR-FR""" & IIf(context.Request("db_language") = "FR-FR", " selected=""selected""", "") & ">French (France)</option>")
        objStr.Send("<option value=""MS-MY""" & IIf(context.Request("db_language") = "MS-MY", " selected=""selected""", "") & ">Malaya (Malaysia)</option>")
        objStr.Send("<option value=""PT-BR""" & IIf(context.Request("db_language") = "PT-BR", " selected=""selected""", "") & ">Portuguese (Brazil)</option>")
        objStr.Send("<option value=""RU-RU""" & IIf(context.Request("db_language") = "RU-RU", " selected=""selected""", "") & ">Russian (Russia)</option>")
        objStr.Send("<option value=""ES-MX""" & IIf(context.Request("db_language") = "ES-MX", " selected=""selected""", "") & ">Spanish (Mexico)</option>")
        objStr.Send("<option value=""ES-ES""" & IIf(context.Request("db_language") = "ES-ES", " selected=""selected""", "") & ">Spanish (Spain)</option>")
        objStr.Send("</select></td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"">" & cComponent.LangText("Add Commonly Used Categories") & "</td>")
        objStr.Send("<td class=""colField""><select name=""AddCats"">")
        ' Val turns a missing, empty or non-numeric AddCats into 0, so No is selected by default.
        ' Val("1") gives 1 and selects Yes. A value such as 2 matches neither option, so neither
        ' is marked and the browser shows the first.
        objStr.Send("<option value=""0""" & IIf(Val(context.Request("AddCats")) = 0, " selected=""selected""", "") & ">No</option>")
        objStr.Send("<option value=""1""" & IIf(Val(context.Request("AddCats")) = 1, " selected=""selected""", "") & ">Yes</option>")
        objStr.Send("</select></td>")
        objStr.Send("</tr>")
        objStr.Send("</table>")
        ' The database-check message starts hidden. It has its own id so that it can be shown
        ' while a check is in progress.
        objStr.Send("<br/><div id=""checkingDB"" class=""clsError"" align=""center"" style=""display:none"">" & cComponent.LangText("Checking to see if the database exists... Please Wait...") & "</div>")
        ' The Back and Continue buttons here carry the ids dbBack and dbContinue, which the other
        ' panels' buttons lack. This lets these two be addressed individually.
        objStr.Send("<p align=""center""><input type=""button"" onclick=""step1()"" id=""dbBack"" value=""" & cComponent.LangText("Back") & """/> <input type=""button"" onclick=""step3()"" id=""dbContinue"" value=""" & cComponent.LangText("Continue") & """/></p>")
        objStr.Send("</div>")
        objStr.Send("<div id=""contentpersonal"" style=""display:none"">")
        objStr.Send("<h1>" & cComponent.LangText("Personal Information") & "</h1>")
        ' The personal-information fields use the usr_ prefix, except State and Country, whose
        ' names come from the insStateList and insCountryList helpers below.
        objStr.Send("<p>" & cComponent.LangText("Enter your personal information that will be created for your Administrator account down below. Please note that your First Name / Last Name and Email Address must match our records when you requested or bought a serial number from us.") & "</p>")
        objStr.Send("<table width=""420"" cellspacing=""0"" align=""center"">")
        objStr.Send("<tr>")
        objStr.Send("<td colspan=""2"" class=""TableHeader"">" & cComponent.LangText("Personal Information") & "<td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"" style=""width:220px"">" & cComponent.LangText("Username") & "</td>")
        ' Each personal field is refilled from the request and HTML-encoded, so a value containing
        ' a quote cannot break out of the value attribute.
        objStr.Send("<td class=""colField""><input type=""text"" name=""usr_username"" style=""width:200px"" maxlength=""255"" value=""" & HttpUtility.HtmlEncode(context.Request("usr_username")) & """></td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"">" & cComponent.LangText("Password") & "</td>")
        objStr.Send("<td class=""colField""><input type=""password"" name=""usr_password"" style=""width:200px"" maxlength=""255"" value=""" & HttpUtility.HtmlEncode(context.Request("usr_password")) & """></td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"">" & cComponent.LangText("Email Address") & "</td>")
        objStr.Send("<td class=""colField""><input type=""text"" name=""usr_emailaddress"" style=""width:200px"" maxlength=""255"" value=""" & HttpUtility.HtmlEncode(context.Request("usr_emailaddress")) & """></td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"">" & cComponent.LangText("First Name") & "</td>")
        objStr.Send("<td class=""colField""><input type=""text"" name=""usr_firstname"" style=""width:200px"" maxlength=""255"" value=""" & HttpUtility.HtmlEncode(context.Request("usr_firstname")) & """></td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"">" & cComponent.LangText("Last Name") & "</td>")
        objStr.Send("<td class=""colField""><input type=""text"" name=""usr_lastname"" style=""width:200px"" maxlength=""255"" value=""" & HttpUtility.HtmlEncode(context.Request("usr_lastname")) & """></td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"">" & cComponent.LangText("Street Address") & "</td>")
        objStr.Send("<td class=""colField""><input type=""text"" name=""usr_address"" style=""width:200px"" maxlength=""255"" value=""" & HttpUtility.HtmlEncode(context.Request("usr_address")) & """></td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"">" & cComponent.LangText("City") & "</td>")
        objStr.Send("<td class=""colField""><input type=""text"" name=""usr_city"" style=""width:200px"" maxlength=""255"" value=""" & HttpUtility.HtmlEncode(context.Request("usr_city")) & """></td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"">" & cComponent.LangText("State") & "</td>")
        ' The state list reads its current selection from the State field and is given the current
        ' Country as well as the width 200, the same width as the text boxes.
        objStr.Send("<td class=""colField"">" & cComponent.insStateList(context.Request("State"), context.Request("Country"), "200") & "</td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"">" & cComponent.LangText("Postal Code") & "</td>")
        objStr.Send("<td class=""colField""><input type=""text"" name=""usr_postal_code"" style=""width:200px"" maxlength=""255"" value=""" & HttpUtility.HtmlEncode(context.Request("usr_postal_code")) & """></td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"">" & cComponent.LangText("Country") & "</td>")
        objStr.Send("<td class=""colField"">" & cComponent.insCountryList(context.Request("Country"), "frmInstall", "200", "Country") & "</td>")
        objStr.Send("</tr>")
        objStr.Send("</table>")
        objStr.Send("<p align=""center""><input type=""button"" onclick=""step2()"" value=""" & cComponent.LangText("Back") & """/> <input type=""button"" onclick=""step4()"" value=""" & cComponent.LangText("Continue") & """/></p>")
        objStr.Send("</div>")
        ' The SMTP panel's three fields feed MailServerIP, MailServerUser and MailServerPass in
        ' Generate_WebConfig. The two optional ones are left out of the config when blank.
        objStr.Send("<div id=""contentsmtp"" style=""display:none"">")
        objStr.Send("<h1>" & cComponent.LangText("SMTP Server Information") & "</h1>")
        objStr.Send("<p>" & cComponent.LangText("Please provide your SMTP Server information down below. This information is used to send out emails from your website. If you do not know your SMTP Server information than you can request this from your hosting provider / ISP.") & "</p>")
        objStr.Send("<table width=""420"" cellspacing=""0"" align=""center"">")
        objStr.Send("<tr>")
        objStr.Send("<td colspan=""2"" class=""TableHeader"">" & cComponent.LangText("SMTP Server") & "<td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"" style=""width:220px"">" & cComponent.LangText("SMTP Server") & "</td>")
        objStr.Send("<td class=""colField""><input type=""text"" name=""smtp_server"" style=""width:200px"" maxlength=""255"" value=""" & HttpUtility.HtmlEncode(context.Request("smtp_server")) & """></td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"">" & cComponent.LangText("SMTP Username (Optional)") & "</td>")
        objStr.Send("<td class=""colField""><input type=""text"" name=""smtp_username"" style=""width:200px"" maxlength=""255"" value=""" & HttpUtility.HtmlEncode(context.Request("smtp_username")) & """></td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"">" & cComponent.LangText("SMTP Password (Optional)") & "</td>")
        ' The SMTP password is echoed back in the same way as the database password, so it
        ' survives a redisplay.
        objStr.Send("<td class=""colField""><input type=""password"" name=""smtp_password"" style=""width:200px"" maxlength=""255"" value=""" & HttpUtility.HtmlEncode(context.Request("smtp_password")) & """></td>")
        objStr.Send("</tr>")
        objStr.Send("</table>")
        objStr.Send("<p align=""center""><input type=""button"" onclick=""step3()"" value=""" & cComponent.LangText("Back") & """/> <input type=""button"" onclick=""step5()"" value=""" & cComponent.LangText("Continue") & """/></p>")
        objStr.Send("</div>")
        ' This panel is visible only when failedInstall is True, which sends the user straight
        ' back to the serial number after a failed attempt.
        objStr.Send("<div id=""contentactinfo""" & IIf(failedInstall, "", " style=""display:none""") & ">")
        objStr.Send("<h1>" & cComponent.LangText("Activation Information") & "</h1>")
        objStr.Send("<p>" & cComponent.LangText("Please enter your serial number below. If you do not have a serial number than leave the field below blank to install a demo of our software.") & "</p>")
        objStr.Send("<table width=""420"" cellspacing=""0"" align=""center"">")
        objStr.Send("<tr>")
        objStr.Send("<td colspan=""2"" class=""TableHeader"">" & cComponent.LangText("Activation Information") & "<td>")
        objStr.Send("</tr><tr>")
        objStr.Send("<td class=""colName"" style=""width:200px"">" & cComponent.LangText("Serial Number") & "</td>")
        ' The serial number is placed between textarea tags, not in an attribute. HtmlEncode stops
        ' a value containing markup from closing the textarea early.
        objStr.Send("<td class=""colField""><textarea name=""act_serial"" style=""width:200px;height:40px;"">" & HttpUtility.HtmlEncode(context.Request("act_serial")) & "</textarea></td>")
        objStr.Send("</tr>")
        objStr.Send("</table>")
        ' The ids actBack and actContinue let this panel's buttons be addressed directly, as in
        ' the database panel. Continue calls step6(), which leads to the final panel.
        objStr.Send("<p align=""center""><input type=""button"" onclick=""step4()"" id=""actBack"" value=""" & cComponent.LangText("Back") & """/> <input type=""button"" onclick=""step6()"" id=""actContinue"" value=""" & cComponent.LangText("Continue") & """/></p>")
        objStr.Send("</div>")
        ' The final panel has no inputs or buttons. It holds only the progress message and the
        ' image, and it starts hidden.
        objStr.Send("<div id=""contentinstall"" style=""display:none"">")
        objStr.Send("<h1>" & cComponent.LangText("Community Wizard is installing on your web server.") & "</h1>")
        objStr.Send("<p>" & cComponent.LangText("Do not hit your browser refresh otherwise your database might get corrupted.") & "</p>")
        objStr.Send("<p>" & cComponent.LangText("This may take a few minutes to complete... Please Wait ...") & "</p>")
        objStr.Send("<p><img src=""/images/admin/progress_bar.gif"" border=""0"" alt=""Progress Bar""/></p>")
        objStr.Send("</div>")
        ' The form closes after the last panel, so every field in every panel, hidden or visible,
        ' lies inside it and is posted together.
        objStr.Send("</form>")
        ' The fragments sent above come back as objStr.HTMLsource.
        Return objStr.HTMLsource
    End Function

End Class
End Namespace
