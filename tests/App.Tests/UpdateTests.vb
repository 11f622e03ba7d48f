Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GalvaRa
Imports GalvaRa.Networking
Imports Xunit

''' <summary>
''' An HTTP server on 127.0.0.1 that serves the files put in Files and records the last request.
''' </summary>
Public Class LocalWebServer
    Implements IDisposable

    ''' <summary>
    ''' Keyed by URL path, such as /myapp/version.txt; any other path gets a 404.
    ''' </summary>
    Public ReadOnly Files As New Dictionary(Of String, Byte())
    Public ReadOnly BaseUrl As String
    Public LastMethod As String
    Public LastBody As String
    Private ReadOnly moListener As New HttpListener

    Public Sub New()
        ' Binding a listener to port 0 finds a free port, which is released before HttpListener
        ' takes it.
        Dim oPort As New TcpListener(IPAddress.Loopback, 0)
        oPort.Start()
        BaseUrl = "http://127.0.0.1:" & CType(oPort.LocalEndpoint, IPEndPoint).Port
        oPort.Stop()
        moListener.Prefixes.Add(BaseUrl & "/")
        moListener.Start()
        ' Requests are served one at a time on a background task while the listener is listening.
        Threading.Tasks.Task.Run(AddressOf Serve)
    End Sub

    Private Sub Serve()
        While moListener.IsListening
            Dim oContext = moListener.GetContext()
            LastMethod = oContext.Request.HttpMethod
            ' The body is read in full before the reply, so LastBody holds what the client
            ' uploaded.
            LastBody = New StreamReader(oContext.Request.InputStream).ReadToEnd()
            Dim abContent As Byte() = Nothing
            If Files.TryGetValue(oContext.Request.Url.AbsolutePath, abContent) Then
                oContext.Response.OutputStream.Write(abContent, 0, abContent.Length)
            Else
                oContext.Response.StatusCode = 404
            End If
            oContext.Response.Close()
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moListener.Close()
    End Sub
End Class

''' <summary>
''' xunit.runner.json runs the tests in the test host's own AppDomain, where the entry assembly is
''' testhost.net48.exe (in a separate AppDomain it would be Nothing). AutoUpdate works beside the
''' entry assembly whatever the current directory, which each test moves to a folder of its own;
''' the files a test leaves beside the test host are removed after it.
''' </summary>
Public Class UpdateTests
    Implements IDisposable

    Private ReadOnly msOldFolder As String = Directory.GetCurrentDirectory()
    Private ReadOnly msFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "galvara-update-" & Guid.NewGuid().ToString("N"))).FullName
    ''' <summary>
    ''' The helper installer that the test project puts beside its own assembly.
    ''' </summary>
    Private ReadOnly msInstaller As String = Path.Combine(Path.GetDirectoryName(GetType(UpdateTests).Assembly.Location), "Installer.exe")
    Private ReadOnly msAppFolder As String = Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location)
    ''' <summary>
    ''' AutoUpdate keeps a downloaded installer under this name beside the entry assembly. It starts
    ''' the installer under the running name below, and a .args file beside that holds the arguments
    ''' it got.
    ''' </summary>
    Private ReadOnly msLocalInstaller As String = Path.Combine(msAppFolder, Common.GetAssemblyName(False) & "_install.exe")
    Private ReadOnly msRunning As String = Path.Combine(msAppFolder, Common.GetAssemblyName(False) & "_install_running.exe")
    Private ReadOnly moServer As New LocalWebServer

    Public Sub New()
        ' Moving away from the test host's folder shows that AutoUpdate does not depend on the
        ' current directory.
        Directory.SetCurrentDirectory(msFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moServer.Dispose()
        ' The old directory is restored before the temporary one is deleted.
        Directory.SetCurrentDirectory(msOldFolder)
        Directory.Delete(msFolder, True)
        For Each sFile In {msLocalInstaller, msRunning, msRunning & ".args"}
            File.Delete(sFile)
        Next
    End Sub

    Private Function CheckAgainst(ByVal sServerVersion As String) As Boolean
        ' The version line ends in CRLF, which does not upset the comparison, and the subfolder
        ' MyApp is fetched in lower case.
        moServer.Files("/myapp/version.txt") = Text.Encoding.ASCII.GetBytes(sServerVersion & vbCrLf)
        moServer.Files("/myapp/install.exe") = Text.Encoding.ASCII.GetBytes("new installer")
        Dim oUpdate As New AutoUpdate("MyApp", moServer.BaseUrl) With {.AssemblyVersion = New Version(1, 0, 0, 0)}
        Return oUpdate.CheckForUpdate().Result
    End Function

    <Fact>
    Public Sub CheckForUpdateDownloadsOnlyANewerVersion()
        ' Equal and older versions return False and download nothing.
        Assert.False(CheckAgainst("1.0.0.0"))
        Assert.False(CheckAgainst("0.9"))
        Assert.False(File.Exists(msLocalInstaller))
        Assert.True(CheckAgainst("1.0.1"))
        Assert.Equal("new installer", File.ReadAllText(msLocalInstaller))
    End Sub

    <Fact>
    Public Sub CheckForUpdateReplacesAnInstallerOfAnotherVersion()
        File.Copy(msInstaller, msLocalInstaller)
        Assert.True(CheckAgainst("2.0.0.0"))
        Assert.Equal(File.ReadAllBytes(msInstaller), File.ReadAllBytes(msLocalInstaller))
        Assert.True(CheckAgainst("3.0.0.0"))
        Assert.Equal("new installer", File.ReadAllText(msLocalInstaller))
    End Sub

    <Fact>
    Public Sub InstallUpdateStartsANewInstallerAndDeletesACurrentOne()
        File.Copy(msInstaller, msLocalInstaller)
        Assert.False(New AutoUpdate("myapp") With {.AssemblyVersion = New Version(2, 0, 0, 0)}.InstallUpdate())
        Assert.False(File.Exists(msLocalInstaller))

        File.Copy(msInstaller, msLocalInstaller)
        Assert.True(New AutoUpdate("myapp") With {.AssemblyVersion = New Version(1, 0, 0, 0)}.InstallUpdate())
        Assert.False(File.Exists(msLocalInstaller))
        For i = 1 To 100
            If File.Exists(msRunning & ".args") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' The extra pause lets the arguments file finish being written after it appears.
        Threading.Thread.Sleep(100)
        Assert.Equal("/silent", File.ReadAllText(msRunning & ".args"))
    End Sub

    <Fact>
    Public Sub WebCallsReturnWhatTheServerSent()
        moServer.Files("/echo") = Text.Encoding.UTF8.GetBytes("pong")
        Using oClient As New CustomWebClient()
            ' Download sends GET. Upload sends POST with the body by default, and the longer form
            ' sets the method and a timeout.
            Assert.Equal("pong", oClient.DownloadStringTaskAsyncWithTimeout(moServer.BaseUrl & "/echo").Result)
            Assert.Equal("GET", moServer.LastMethod)
            Assert.Equal("pong", oClient.UploadStringTaskAsyncWithTimeout(moServer.BaseUrl & "/echo", "a=1").Result)
            Assert.Equal("POST", moServer.LastMethod)
            Assert.Equal("a=1", moServer.LastBody)
            Assert.Equal("pong", oClient.UploadStringTaskAsyncWithTimeout(moServer.BaseUrl & "/echo", "PUT", "b=2", 5).Result)
            Assert.Equal("PUT", moServer.LastMethod)
            Assert.Equal("b=2", moServer.LastBody)
        End Using
    End Sub

    <Fact>
    Public Sub WebCallsGiveUpAfterTheTimeout()
        ' This listener never accepts or answers, so each call can end only by its timeout.
        Dim oSilent As New TcpListener(IPAddress.Loopback, 0)
        oSilent.Start()
        Dim sUrl = "http://127.0.0.1:" & CType(oSilent.LocalEndpoint, IPEndPoint).Port & "/"
        Try
            Using oClient As New CustomWebClient(1)
                Dim oWatch = Stopwatch.StartNew()
                Assert.ThrowsAny(Of Exception)(Function() oClient.DownloadStringTaskAsyncWithTimeout(sUrl).Result)
                Assert.InRange(oWatch.Elapsed.TotalSeconds, 0.9, 5)
                oClient.TimeoutSeconds = 30
                oWatch.Restart()
                ' The one-second timeout given to the call overrides the client's 30, as the
                ' elapsed time shows.
                Assert.ThrowsAny(Of Exception)(Function() oClient.UploadStringTaskAsyncWithTimeout(sUrl, "PUT", "x", 1).Result)
                Assert.InRange(oWatch.Elapsed.TotalSeconds, 0.9, 5)
            End Using
        Finally
            oSilent.Stop()
        End Try
    End Sub

End Class
