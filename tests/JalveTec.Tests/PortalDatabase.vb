''' <summary>
''' A portal database on the SQL Server stand-in, made by the installer's scripts, with the site's
''' configuration pointed at it: within a request Mono reads appSettings from the site's web
''' configuration, so the key is given there too.
''' </summary>
Public MustInherit Class PortalDatabase
    Implements IDisposable

    Public ReadOnly Server As New SqlServerStub()

    Protected Sub New(ByVal ParamArray scripts() As String)
        Use()
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(dir, "001_ElnoVik"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        For Each script In scripts
            For Each statement In Split(File.ReadAllText(Path.Combine(dir, "001_ElnoVik", "site", "attachments", "sql", script)), "[[GO]]")
                If Trim(statement) <> "" Then Execute(statement)
            Next
        Next
    End Sub

    ''' <summary>Points the site's configuration at this server (other fixtures point it elsewhere).</summary>
    Public Sub Use()
        Server.UseAsAppSetting()
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        WebContext.Open("default.aspx")
        Settings.Remove("CONNECTION_STRING")
        Settings.Add("CONNECTION_STRING", Server.ConnectionString())
    End Sub

    Protected ReadOnly Property Settings As System.Configuration.KeyValueConfigurationCollection
        Get
            Return System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration("/").AppSettings.Settings
        End Get
    End Property

    Public Sub Execute(ByVal sql As String)
        Using connection As New SqlConnection(Server.ConnectionString())
            connection.Open()
            Call New SqlCommand(sql, connection).ExecuteNonQuery()
        End Using
    End Sub

    Public Function Value(ByVal sql As String) As String
        Using connection As New SqlConnection(Server.ConnectionString())
            connection.Open()
            Return Convert.ToString(New SqlCommand(sql, connection).ExecuteScalar())
        End Using
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class
