Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

' Starts the licence server stand-in from stubs/ on a free port of this machine and points the
' proxy setting at it, so the program's calls to the vendor's server reach the stand-in.
Public Class LicenceServerFixture
    Implements IDisposable

    Private ReadOnly server As Process

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LicenceServer.exe")
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & port)
        If Type.GetType("Mono.Runtime") Is Nothing Then info = New ProcessStartInfo(exe, port.ToString)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        server = Process.Start(info)
        ' The stand-in's first line says that it listens.
        server.StandardOutput.ReadLine()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub
End Class

Public Class LicensingTests
    Implements IClassFixture(Of LicenceServerFixture)

    ' What MainWindow.Window_Loaded starts; returns once done_cb has run.
    Private Shared Function StartLicensing() As Licensing
        Dim called As New ManualResetEvent(False)
        Dim lic As New Licensing(Sub() called.Set())
        Assert.True(called.WaitOne(60000))
        Return lic
    End Function

    <Fact>
    Public Sub StartUp_RefusedByTheServer_LeavesTheLicenceWindowStateAndNoUpdate()
        Dim lic = StartLicensing()
        Assert.Contains("403", lic.failmsg)
        Assert.Equal(LicenseState.HASH_CHECHK_FAILED, lic.LicState)
        Assert.Equal("", lic.UPDATE_URI)
        Assert.Equal("2.0.1", lic.Version)
    End Sub

    <Fact>
    Public Sub Authorize_WithATypedKeyThatIsNoAuthorization_FailsAndStoresReceiptAndKey()
        Dim lic = StartLicensing()
        ' As LicenceWindow.cmdAuth_Click: the server is asked first and refuses, so the typed
        ' key is checked.
        lic.receipt = "receipt-1234"
        Assert.Equal("", lic.retrieveLicDat(5000))
        Assert.Contains("403", lic.failmsg)
        lic.auth_string = Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("typed key"))
        lic.LicenseCheck()
        lic.saveLicDat()
        Assert.Equal(LicenseState.HASH_CHECHK_FAILED, lic.LicState)
        Dim again = StartLicensing()
        Assert.Equal("receipt-1234", again.receipt)
        Assert.Equal(lic.auth_string, again.auth_string)
    End Sub
End Class
