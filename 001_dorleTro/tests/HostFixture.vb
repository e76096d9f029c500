Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The host's part from stubs/CertHost: the user's certificate, which the test command installs
''' (CertHost install), and a timestamp authority started here on a free port.
''' </summary>
Public Class HostFixture
    Implements IDisposable

    Public ReadOnly Thumbprint As String
    Public ReadOnly TsaUrl As String
    Private ReadOnly tsa As Process

    Public Sub New()
        Dim root = AppContext.BaseDirectory
        Do Until Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root)
        Loop
        Dim port = FreePort()
        tsa = Process.Start(New ProcessStartInfo("dotnet", $"""{Path.Combine(root, "stubs", "CertHost", "bin", "Debug", "net10.0", "CertHost.dll")}"" tsa {port}") With {.RedirectStandardOutput = True})
        tsa.StandardOutput.ReadLine()
        TsaUrl = $"http://127.0.0.1:{port}/"
        Thumbprint = (From c As Object In New dorleTro.Signer().GetCertificatesList() Where c.Name.StartsWith("MARIA DA SILVA STANDIN") Select CStr(c.Thumbprint)).Single()
    End Sub

    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        tsa.Kill()
        tsa.WaitForExit()
    End Sub
End Class
