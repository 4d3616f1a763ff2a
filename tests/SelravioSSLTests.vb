Imports System.IO
Imports System.Net.Sockets
Imports Xunit

<Collection("Tunnels")>
Public Class SelravioSSLTests
    Private TestCert As TestCertificate

    Public Sub New(ByVal TestCert As TestCertificate)
        Me.TestCert = TestCert
    End Sub

    <Fact>
    Public Sub TlsTunnelRewritesHostAndRelaysTheReply()
        Using Cleanup As New RegistryCleanup, Target As New TestTarget("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 5" & vbCrLf & vbCrLf & "hello")
            Dim Port As Integer = FreePort()
            Dim Ev As New TunnelEvents(New SelravioSSL(Port, True, "127.0.0.1", Target.Port, TestCert.Cert.Thumbprint & "selravio"))
            Try
                Dim Tls = TlsClient(Port)
                Send(Tls, "GET /a HTTP/1.1" & vbCrLf & "Host: example.test" & vbCrLf & vbCrLf)
                Assert.EndsWith(vbCrLf & vbCrLf & "hello", ReadUntil(Tls, "hello"))
                Assert.Equal("GET /a HTTP/1.1" & vbCrLf & "Host: 127.0.0.1:" & Target.Port & vbCrLf & vbCrLf, Target.Received)
                Dim Seen As String = Ev.Seen
                Assert.Contains("log Returning Certificate: " & TestCert.Cert.Thumbprint, Seen)
                Assert.Contains("started 127.0.0.1", Seen)
                Assert.Contains("connected 127.0.0.1 " & Port & " 127.0.0.1 " & Target.Port, Seen)
                Assert.Contains("read False GET /a HTTP/1.1", Seen)
                Assert.Contains("read True HTTP/1.1 200 OK", Seen)
                Assert.Contains("write GET /a HTTP/1.1" & vbCrLf & "Host: 127.0.0.1:" & Target.Port, Seen)
                Assert.Contains("write HTTP/1.1 200 OK", Seen)
                Assert.Contains("Returning Certificate: " & TestCert.Cert.Thumbprint, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SSH.log")))
            Finally
                Ev.Tunnel.StopALL()
            End Try
            Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", Port).Close())
        End Using
    End Sub
End Class
