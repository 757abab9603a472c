Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the built site with start.sh, as a person would, on free loopback ports, from a copy of the
''' web root that holds no plug-in App_Data yet; each test begins with an empty database and the
''' stand-in's seed data.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    Public ReadOnly Repo As String
    ''' <summary>
    ''' Each fixture gets its own temporary web root, named with a GUID in "N" form (32 hex digits,
    ''' no hyphens), so runs never share files; Dispose deletes it recursively.
    ''' </summary>
    Public ReadOnly WebRoot As String = Path.Combine(Path.GetTempPath(), "livesupport-test-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Field initializers run before the constructor body, so the HTTP port is already chosen when
    ''' it is handed to start.sh as PORT.
    ''' </summary>
    Public ReadOnly Port As Integer = FreePort()
    ''' <summary>
    ''' The constructor deletes App_Data from the copied tree before start-up, so True here means
    ''' the site itself created the database while starting.
    ''' </summary>
    Public ReadOnly AppDataMadeAtStart As Boolean
    Private ReadOnly site As Process

    Public Sub New()
        ' Walks upward from the test binaries' directory until it reaches one that holds start.sh;
        ' all source, stub and script paths are resolved from there.
        Repo = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(Repo, "start.sh"))
            ' BaseDirectory ends in a separator, and GetDirectoryName of "/a/b/" gives "/a/b", so
            ' the trailing slash is trimmed first to reach the parent.
            Repo = Path.GetDirectoryName(Repo.TrimEnd("/"c))
        Loop
        Dim src = Path.Combine(Repo, "src")
        ' Only bin, LiveSupport, Web.config and Global.asax are copied; Copy builds the target
        ' directories as it goes.
        Copy(Path.Combine(src, "bin"), Path.Combine(WebRoot, "bin"))
        Copy(Path.Combine(src, "LiveSupport"), Path.Combine(WebRoot, "LiveSupport"))
        ' Directory.Delete throws if the source tree had no LiveSupport/App_Data folder, so the
        ' constructor requires it to exist.
        Directory.Delete(Path.Combine(WebRoot, "LiveSupport", "App_Data"), True)
        File.Copy(Path.Combine(src, "Web.config"), Path.Combine(WebRoot, "Web.config"))
        File.Copy(Path.Combine(src, "Global.asax"), Path.Combine(WebRoot, "Global.asax"))

        ' UseShellExecute False is required both for redirecting stdout and for setting
        ' EnvironmentVariables below.
        Dim start As New ProcessStartInfo("bash", Path.Combine(Repo, "start.sh")) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        start.EnvironmentVariables("WEBROOT") = WebRoot
        start.EnvironmentVariables("PORT") = Port.ToString()
        ' The FastCGI port is a second free port, chosen independently of the HTTP port.
        start.EnvironmentVariables("FASTCGI_PORT") = FreePort().ToString()
        site = Process.Start(start)
        ' Blocks until the script prints a line exactly equal to "ready"; other lines are
        ' discarded, and end of output means the script exited, so the fixture fails and no test
        ' in the collection runs.
        Do
            Dim line = site.StandardOutput.ReadLine()
            If line Is Nothing Then Throw New InvalidOperationException("start.sh ended before the site was ready")
            If line = "ready" Then Exit Do
        Loop
        AppDataMadeAtStart = File.Exists(Path.Combine(WebRoot, "LiveSupport", "App_Data", "LiveSupport.db"))
    End Sub

    Public ReadOnly Property BaseUrl As String
        Get
            Return String.Format("http://127.0.0.1:{0}/LiveSupport/", Port)
        End Get
    End Property

    Public ReadOnly Property ServerFile As String
        Get
            ' This is WebRoot's own App_Data, not the LiveSupport/App_Data folder that holds the
            ' database.
            Return Path.Combine(WebRoot, "App_Data", "OMServer.xml")
        End Get
    End Property

    Public Sub Reset()
        ' The state file is overwritten from the repository's stubs first, then four tables are
        ' emptied, so every caller starts from the same data.
        File.Copy(Path.Combine(Repo, "stubs", "OM", "OMServer.xml"), ServerFile, True)
        Sql("DELETE FROM ChatSessions; DELETE FROM DepartmentUsers; DELETE FROM Departments; DELETE FROM Settings;")
    End Sub

    ''' <summary>Runs SQL on the site's database with sqlite3 and returns what it prints</summary>
    Public Function Sql(query As String) As String
        ' Database path and query go to sqlite3 as two double-quoted arguments; output is read to
        ' the end before WaitForExit so a full pipe cannot stall the child.
        Dim p = Process.Start(New ProcessStartInfo("sqlite3", """" & Path.Combine(WebRoot, "LiveSupport", "App_Data", "LiveSupport.db") & """ """ & query & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output
    End Function

    ''' <summary>Changes the stand-in's state file, as a person editing it would</summary>
    Public Sub EditServer(change As Action(Of XElement))
        ' The whole document is loaded, changed in place by the callback and saved back over the
        ' same file.
        Dim doc = XDocument.Load(ServerFile)
        change(doc.Root)
        doc.Save(ServerFile)
    End Sub

    Public Function Server() As XElement
        Return XDocument.Load(ServerFile).Root
    End Function

    Public Sub SetOnline(userKey As String)
        ' Single throws unless exactly one User element has that UserKey; setting the attribute
        ' adds it if absent.
        EditServer(Sub(root) root.Elements("User").Single(Function(u) u.@UserKey = userKey).@Online = "true")
    End Sub

    ''' <summary>Adds a signed-in visitor account, as the pre-chat form makes one, and returns its token</summary>
    Public Function AddVisitor(userKey As String, created As Date) As String
        Dim token = Guid.NewGuid().ToString("N")
        EditServer(Sub(root) root.Add(New XElement("User", New XAttribute("UserKey", userKey), New XAttribute("UserName", userKey & "@example.com"),
            New XAttribute("Password", "LS_x"), New XAttribute("Role", "User"), New XAttribute("GroupName", "Live Visitors"),
            New XAttribute("DisplayName", userKey & " (Visitor)"), New XAttribute("CreatedDate", created), New XAttribute("Online", "true"), New XAttribute("Token", token))))
        Return token
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the OS pick a free loopback port; the listener is stopped at once so the
        ' site can bind it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Private Shared Sub Copy(from As String, [to] As String)
        Directory.CreateDirectory([to])
        For Each f In Directory.GetFiles(from)
            ' File.Copy without overwrite throws on an existing target, which cannot occur in the
            ' fresh web root.
            File.Copy(f, Path.Combine([to], Path.GetFileName(f)))
        Next
        For Each d In Directory.GetDirectories(from)
            Copy(d, Path.Combine([to], Path.GetFileName(d)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends SIGTERM to the bash process running start.sh, waits up to 30 seconds for it to
        ' exit, then removes the web root.
        Process.Start("kill", "-TERM " & site.Id).WaitForExit()
        site.WaitForExit(30000)
        Directory.Delete(WebRoot, True)
    End Sub
End Class

''' <summary>
''' xUnit makes one SiteFixture for all classes marked Collection("Site"), runs them one after
''' another, and disposes it after the last.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class
