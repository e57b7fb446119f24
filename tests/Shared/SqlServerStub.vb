' Test helper: starts the SQL Server stand-in (stubs/sqlserver/server.py) on a free port with its own
' data folder, and stops it on Dispose. Link this file into a test project:
'   <Compile Include="..\Shared\SqlServerStub.vb" Link="SqlServerStub.vb" />

Public Class SqlServerStub
    Implements IDisposable

    Private ReadOnly myProcess As Process
    Private ReadOnly myErrors As New System.Text.StringBuilder()

    Public ReadOnly Property Port As Integer
    Public ReadOnly Property DataDirectory As String

    ''' <summary>"127.0.0.1,port": the server address the install page posts as db_address.</summary>
    Public ReadOnly Property Address As String
        Get
            Return "127.0.0.1," & Port
        End Get
    End Property

    ''' <summary>A connection string of the form the installer writes to web.config (any login is accepted).</summary>
    Public ReadOnly Property ConnectionString(Optional ByVal database As String = "portal") As String
        Get
            Return "DATABASE=" & database & ";SERVER=" & Address & ";user id=sa;PASSWORD=stub;"
        End Get
    End Property

    ''' <summary>What the server wrote on stderr (tracebacks), for test failure messages.</summary>
    Public ReadOnly Property ErrorOutput As String
        Get
            SyncLock myErrors
                Return myErrors.ToString()
            End SyncLock
        End Get
    End Property

    ' One port for the stand-ins of a test process while they don't overlap: on Mono a page's appSettings
    ' stay as first read, so a later fixture's server must answer at the address an earlier one had.
    Private Shared thePort As Integer, theLive As Integer
    Private myDisposed As Boolean

    Public Sub New()
        SyncLock GetType(SqlServerStub)
            If theLive > 0 OrElse thePort = 0 Then
                Dim listener As New TcpListener(IPAddress.Loopback, 0)
                listener.Start()
                thePort = CType(listener.LocalEndpoint, IPEndPoint).Port
                listener.Stop()
            End If
            Port = thePort
            theLive += 1
        End SyncLock
        DataDirectory = Path.Combine(Path.GetTempPath(), "sqlstub-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(DataDirectory)

        Dim info As New ProcessStartInfo("python3", """" & FindServer() & """ --port " & Port & " --dir """ & DataDirectory & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        myProcess = Process.Start(info)
        AddHandler myProcess.ErrorDataReceived, Sub(s, e)
                                                    SyncLock myErrors
                                                        myErrors.AppendLine(e.Data)
                                                    End SyncLock
                                                End Sub
        myProcess.BeginErrorReadLine()
        Dim firstLine = myProcess.StandardOutput.ReadLineAsync()
        If Not firstLine.Wait(20000) OrElse firstLine.Result Is Nothing OrElse Not firstLine.Result.StartsWith("READY") Then
            Dispose()
            Throw New InvalidOperationException("SQL Server stand-in did not start: " & ErrorOutput)
        End If
    End Sub

    ''' <summary>Makes ConfigurationManager.AppSettings(key) give this server's connection string,
    ''' as web.config does for the portal's clsDBOpen.</summary>
    Public Sub UseAsAppSetting(Optional ByVal key As String = "CONNECTION_STRING", Optional ByVal database As String = "portal")
        SetAppSetting(key, ConnectionString(database))
    End Sub

    ''' <summary>Makes ConfigurationManager.AppSettings(key) give value, as a web.config line would.</summary>
    Public Shared Sub SetAppSetting(ByVal key As String, ByVal value As String)
        Const Hidden = Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Dim manager = Type.GetType("System.Configuration.ConfigurationManager, System.Configuration, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")
        Dim system = manager.GetProperty("ConfigurationSystem", Hidden)?.GetValue(Nothing)
        Dim configuration = system?.GetType().GetProperty("Configuration", Hidden)?.GetValue(system)
        If configuration IsNot Nothing Then
            ' Mono builds AppSettings anew from the loaded configuration on every call: change that.
            Dim section = configuration.GetType().GetProperty("AppSettings").GetValue(configuration)
            Dim settings = section.GetType().GetProperty("Settings").GetValue(section)
            settings.GetType().GetMethod("Remove", {GetType(String)}).Invoke(settings, {key})
            settings.GetType().GetMethod("Add", {GetType(String), GetType(String)}).Invoke(settings, {key, value})
        Else
            ' .NET Framework caches one read-only collection: unlock it.
            Dim appSettings = CType(manager.GetProperty("AppSettings").GetValue(Nothing), System.Collections.Specialized.NameValueCollection)
            GetType(System.Collections.Specialized.NameObjectCollectionBase).GetProperty("IsReadOnly", Hidden).SetValue(appSettings, False)
            appSettings(key) = value
        End If
    End Sub

    Private Shared Function FindServer() As String
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Do While dir IsNot Nothing
            Dim candidate = Path.Combine(dir, "stubs", "sqlserver", "server.py")
            If IO.File.Exists(candidate) Then Return candidate
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Throw New FileNotFoundException("stubs/sqlserver/server.py not found above " & AppDomain.CurrentDomain.BaseDirectory)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If myDisposed Then Return
        myDisposed = True
        System.Data.SqlClient.SqlConnection.ClearAllPools()
        Try
            If Not myProcess.HasExited Then myProcess.Kill()
            myProcess.WaitForExit(5000)
        Catch ex As InvalidOperationException
        End Try
        SyncLock GetType(SqlServerStub)
            theLive -= 1
        End SyncLock
        Try
            Directory.Delete(DataDirectory, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
