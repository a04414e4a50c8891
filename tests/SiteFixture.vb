Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http

' Serves a copy of tests/site through the project's start script (nginx in front of
' mono-fastcgi-server4) with the assemblies of this build.
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' The same port is used for starting and stopping the site and for the clients' base address.
    ''' </summary>
    Public Const Port As Integer = 8081
    ''' <summary>
    ''' Deleted and rebuilt on every construction, so files left by an earlier run do not carry
    ''' over.
    ''' </summary>
    Public ReadOnly SiteDir As String = Path.Combine(Path.GetTempPath(), "mivito-test-site")
    Private ReadOnly _repo As String

    Public Sub New()
        ' Walks up from the test output folder until it reaches a folder holding the start script.
        ' The trailing separator is trimmed first, because otherwise GetDirectoryName would return
        ' the same folder again.
        _repo = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(_repo, "start"))
            _repo = Path.GetDirectoryName(_repo.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        If Directory.Exists(SiteDir) Then Directory.Delete(SiteDir, True)
        Directory.CreateDirectory(Path.Combine(SiteDir, "bin"))
        ' Copies only the top-level files of tests/site; subfolders are not copied.
        For Each f As String In Directory.GetFiles(Path.Combine(_repo, "tests", "site"))
            File.Copy(f, Path.Combine(SiteDir, Path.GetFileName(f)))
        Next
        ' The assemblies come from the test output folder, so the site runs the code of this
        ' build.
        For Each name As String In New String() {"C1.Web.MiviTo.dll", "ChartEngine.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(SiteDir, "bin", name))
        Next
        RunStart(SiteDir, Port.ToString())
    End Sub

    Private Sub RunStart(ByVal ParamArray args As String())
        ' Runs the start script under bash with the given arguments and with both environment
        ' variables set to 1. A nonzero exit code throws.
        Dim info As New ProcessStartInfo("bash", """" & Path.Combine(_repo, "start") & """ " & String.Join(" ", args))
        info.UseShellExecute = False
        info.EnvironmentVariables("START_NO_BUILD") = "1"
        info.EnvironmentVariables("START_BACKGROUND") = "1"
        Using p As Process = Process.Start(info)
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception("start failed: " & p.ExitCode)
        End Using
    End Sub

    ' A client of its own per test, with its own session cookie.
    Public Function NewClient() As HttpClient
        Dim handler As New HttpClientHandler()
        handler.CookieContainer = New CookieContainer()
        ' Redirects are not followed, so tests see the status code the site actually returns.
        handler.AllowAutoRedirect = False
        Dim client As New HttpClient(handler)
        client.BaseAddress = New Uri("http://127.0.0.1:" & Port & "/")
        client.Timeout = TimeSpan.FromMinutes(3)
        Return client
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passes "stop" and the port to the same script.
        RunStart("stop", Port.ToString())
    End Sub
End Class
