''' <summary>
''' The portal site as a new user meets it: scripts/site.sh lays it out in a folder of its own and
''' starts the SQL Server stand-in, fastcgi-mono-server4 and nginx on free ports; the install page
''' fills the database; then the site is started with its connection string. Stopped on Dispose.
''' </summary>
Public Class PortalSite
    Implements IDisposable

    Public ReadOnly Root As String
    Public ReadOnly WorkDir As String = Path.Combine(Path.GetTempPath(), "portal-tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly SitePort As Integer = FreePort(), FcgiPort As Integer = FreePort(), SqlPort As Integer = FreePort()

    Public Sub New()
        Root = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(Root, "scripts", "site.sh"))
            Root = Path.GetDirectoryName(Root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Site("install")
        Dim install = New Browser(Me).Post("install.aspx", "DoAction=RunInstall&db_address=127.0.0.1," & SqlPort & "&db_name=portal&db_username=sa&db_password=sa&usr_username=admin&usr_password=Secret1&usr_emailaddress=admin@example.com&AddCats=0")
        If Not install.Contains("Install Has Successfully Finished") Then Throw New Exception("install failed: " & install)
        Site("start")
    End Sub

    ''' <summary>Runs scripts/site.sh with this site's ports and folders.</summary>
    Public Sub Site(ByVal mode As String)
        Dim info As New ProcessStartInfo("bash", "scripts/site.sh " & mode) With {.WorkingDirectory = Root, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("SITE_PORT") = SitePort.ToString()
        info.EnvironmentVariables("FCGI_PORT") = FcgiPort.ToString()
        info.EnvironmentVariables("SQL_PORT") = SqlPort.ToString()
        info.EnvironmentVariables("SITE_DIR") = Path.Combine(WorkDir, "site")
        info.EnvironmentVariables("RUN_DIR") = Path.Combine(WorkDir, "run")
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception("site.sh " & mode & " failed: " & output)
        End Using
        ' The stand-in started again: connections to the one before are gone.
        SqlConnection.ClearAllPools()
    End Sub

    ''' <summary>A browser logged in through the login page, which sends the member on to My Account.</summary>
    Public Function LoggedIn(ByVal user As String, ByVal password As String) As Browser
        Dim b As New Browser(Me)
        b.Post("login.aspx?DoAction=Validate", "Username=" & user & "&Password=" & password)
        Assert.Equal("/account.aspx", b.Location)
        Return b
    End Function

    ''' <summary>The first column of the first row a query gives, from the site's database.</summary>
    Public Function Scalar(ByVal sql As String) As Object
        Using cn As New SqlConnection("DATABASE=portal;SERVER=127.0.0.1," & SqlPort & ";user id=sa;PASSWORD=sa;")
            cn.Open()
            Return New SqlCommand(sql, cn).ExecuteScalar()
        End Using
    End Function

    ' Below the system's ephemeral range, where the stand-ins that site.sh starts on port 0 land, so no
    ' port handed out here is taken by one of them before its site binds it.
    Private Shared lastPort As Integer = 20000 + (Process.GetCurrentProcess().Id Mod 250) * 40

    Private Shared Function FreePort() As Integer
        SyncLock GetType(PortalSite)
            Do
                lastPort += 1
                Try
                    Dim listener As New TcpListener(IPAddress.Loopback, lastPort)
                    listener.Start()
                    listener.Stop()
                    Return lastPort
                Catch ex As SocketException
                End Try
            Loop
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Site("stop")
        Try
            Directory.Delete(WorkDir, True)
        Catch ex As IOException
        End Try
    End Sub

End Class

''' <summary>One visitor: keeps the session cookie, does not follow redirects (Location is kept).</summary>
Public Class Browser
    Private ReadOnly mySite As PortalSite
    Private ReadOnly myCookies As New CookieContainer()
    Public Status As Integer
    Public Location As String = ""
    Public Url As String = ""

    Public Sub New(ByVal site As PortalSite)
        mySite = site
    End Sub

    Public Function [Get](ByVal page As String) As String
        Return Send("GET", page, Nothing)
    End Function

    Public Function Post(ByVal page As String, ByVal body As String) As String
        Return Send("POST", page, body)
    End Function

    ''' <summary>Posts a form of a page as a browser would: its fields with their values, some of them changed.</summary>
    Public Function Submit(ByVal html As String, ByVal formName As String, ByVal changes As Dictionary(Of String, String)) As String
        Dim form As String = Regex.Match(html, "<form[^>]*name=""" & formName & """.*?</form>", RegexOptions.Singleline Or RegexOptions.IgnoreCase).Value
        Dim action As String = WebUtility.HtmlDecode(Regex.Match(form, "action=""([^""]*)""").Groups(1).Value)
        Dim fields As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(form, "<input([^>]*)>", RegexOptions.IgnoreCase)
            Dim name As String = Regex.Match(m.Groups(1).Value, "name=""([^""]*)""").Groups(1).Value
            Dim type As String = LCase(Regex.Match(m.Groups(1).Value, "type=""([^""]*)""").Groups(1).Value)
            If name = "" OrElse ((type = "checkbox" OrElse type = "radio") AndAlso Not m.Groups(1).Value.Contains("checked")) Then Continue For
            fields(name) = WebUtility.HtmlDecode(Regex.Match(m.Groups(1).Value, "value=""([^""]*)""").Groups(1).Value)
        Next
        For Each m As Match In Regex.Matches(form, "<select[^>]*name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Dim chosen As New List(Of String)
            For Each o As Match In Regex.Matches(m.Groups(2).Value, "<option[^>]*value=""([^""]*)""[^>]*selected", RegexOptions.IgnoreCase)
                chosen.Add(WebUtility.HtmlDecode(o.Groups(1).Value))
            Next
            If chosen.Count = 0 AndAlso Not m.Value.Contains("multiple") Then chosen.Add(WebUtility.HtmlDecode(Regex.Match(m.Groups(2).Value, "<option[^>]*value=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value))
            fields(m.Groups(1).Value) = String.Join(",", chosen)
            ' What the form's GatherIDs does before posting: the hidden field takes the picker's keys.
            If m.Groups(1).Value.StartsWith("SelItems") Then fields(m.Groups(1).Value.Substring(8)) = String.Join(",", chosen)
        Next
        For Each m As Match In Regex.Matches(form, "<textarea[^>]*name=""([^""]*)""[^>]*>(.*?)</textarea>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            fields(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        ' The page script's GatherIDs lines for this form, as the browser runs them before posting: the field takes
        ' the list's keys ('' for a list the form lacks); a line that first asks for both is skipped without them,
        ' one that sets a field the form lacks stops the script, so nothing is posted.
        Dim names As New List(Of String)
        For Each m As Match In Regex.Matches(form, "name=""([^""]*)""")
            names.Add(m.Groups(1).Value)
        Next
        For Each m As Match In Regex.Matches(html, "(if \(document\." & formName & " && [^)]*\) )?document\." & formName & "\.(\w+)\.value = GatherIDs\(document\." & formName & "\.(\w+)\);")
            If m.Groups(1).Success AndAlso Not (names.Contains(m.Groups(2).Value) AndAlso names.Contains(m.Groups(3).Value)) Then Continue For
            If Not names.Contains(m.Groups(2).Value) Then Throw New InvalidOperationException("TypeError: the script of " & formName & " sets " & m.Groups(2).Value & ", which the form lacks")
            fields(m.Groups(2).Value) = If(names.Contains(m.Groups(3).Value) AndAlso fields.ContainsKey(m.Groups(3).Value), fields(m.Groups(3).Value), "")
        Next
        For Each change In changes
            fields(change.Key) = change.Value
        Next
        Dim body As New List(Of String)
        For Each field In fields
            body.Add(Uri.EscapeDataString(field.Key) & "=" & Uri.EscapeDataString(field.Value))
        Next
        ' The action is relative to the page the form came from.
        Return Post(New Uri(New Uri(Url), action).ToString(), String.Join("&", body))
    End Function

    ''' <summary>Clicks the link of a page with the given text (the address is relative to the page it came from).</summary>
    Public Function Follow(ByVal html As String, ByVal text As String) As String
        Dim link As Match = Regex.Match(html, "<a href=""([^""]*)""[^>]*>" & Regex.Escape(text) & "</a>")
        Assert.True(link.Success, "no link " & text & " in " & html)
        Return [Get](New Uri(New Uri(Url), WebUtility.HtmlDecode(link.Groups(1).Value)).ToString())
    End Function

    Private Function Send(ByVal method As String, ByVal page As String, ByVal body As String) As String
        Dim url As String = If(page.StartsWith("http"), page, "http://127.0.0.1:" & mySite.SitePort & "/" & page.TrimStart("/"c))
        Me.Url = url
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = method
        request.AllowAutoRedirect = False
        request.CookieContainer = myCookies
        request.UserAgent = "Mozilla/5.0 (X11; Linux x86_64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/120.0 Safari/537.36"
        request.Timeout = 300000
        If body IsNot Nothing Then
            request.ContentType = "application/x-www-form-urlencoded"
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(body)
            Using s As Stream = request.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using response
            Status = CInt(response.StatusCode)
            Location = If(response.Headers("Location"), "")
            Using reader As New StreamReader(response.GetResponseStream())
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

End Class
