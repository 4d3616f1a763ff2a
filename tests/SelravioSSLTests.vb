''' <summary>
''' Drives SelravioSSL tunnels end to end over loopback sockets. Each test builds a tunnel toward a
''' TestTarget, or a tunnel in gateway mode, then connects plain or TLS clients. It checks what the
''' target received, what came back to the client and the event lines TunnelEvents gathers in Seen.
''' Tests that get a listener stop it with StopALL in Finally, which closes the port as the first
''' test asserts. When the licence check leaves a tunnel without a listener, StartBehindLicence
''' supplies one by reflection.
''' </summary>
<Collection("Tunnels")>
Public Class SelravioSSLTests
    ''' <summary>
    ''' The test certificate, handed to the constructor by xUnit as a fixture and shared by the
    ''' tests.
    ''' </summary>
    Private TestCert As TestCertificate

    Public Sub New(ByVal TestCert As TestCertificate)
        Me.TestCert = TestCert
    End Sub

    <Fact>
    Public Sub TlsTunnelRewritesHostAndRelaysTheReply()
        Using Cleanup As New RegistryCleanup, Target As New TestTarget("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 5" & vbCrLf & vbCrLf & "hello")
            Dim Port As Integer = FreePort()
            Dim Ev As New TunnelEvents(New SelravioSSL(Port, True, "127.0.0.1", Target.Port, TestCert.Cert.Thumbprint & "selravio", IPBlackList:=New Dictionary(Of String, String) From {{"127.000.000.002", ""}}))
            Try
                Dim Tls = TlsClient(Port)
                Send(Tls, "GET /a HTTP/1.1" & vbCrLf & "Host: example.test" & vbCrLf & vbCrLf)
                Assert.EndsWith(vbCrLf & vbCrLf & "hello", ReadUntil(Tls, "hello"))
                ' The Host header is rewritten to the target's address and port before relaying.
                ' The request line and the rest of the request pass through unchanged.
                Assert.Equal("GET /a HTTP/1.1" & vbCrLf & "Host: 127.0.0.1:" & Target.Port & vbCrLf & vbCrLf, Target.Received)
                Dim Seen As String = Ev.Seen
                Assert.Contains("log Returning Certificate: " & TestCert.Cert.Thumbprint, Seen)
                Assert.Contains("started 127.0.0.1", Seen)
                Assert.Contains("connected 127.0.0.1 " & Port & " 127.0.0.1 " & Target.Port, Seen)
                ' The read events carry a flag; False marks the client's request and True the
                ' target's reply.
                Assert.Contains("read False GET /a HTTP/1.1", Seen)
                Assert.Contains("read True HTTP/1.1 200 OK", Seen)
                Assert.Contains("write GET /a HTTP/1.1" & vbCrLf & "Host: 127.0.0.1:" & Target.Port, Seen)
                Assert.Contains("write HTTP/1.1 200 OK", Seen)
                ' The certificate line also goes to SSH.log in the application's base directory,
                ' not only to the event.
                Assert.Contains("Returning Certificate: " & TestCert.Cert.Thumbprint, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SSH.log")))

                Dim Listed As New TcpClient(New IPEndPoint(IPAddress.Parse("127.0.0.2"), 0)) ' on the blacklist
                Listed.Connect("127.0.0.1", Port)
                Assert.True(ClosesSoon(Listed.GetStream()))
                ' The validation callback accepts any server certificate, so the failure below
                ' comes from the tunnel refusing TLS 1.0 and not from the certificate.
                Dim Tls10 As New SslStream(Connect(Port).GetStream(), False, Function(s, c, ch, e) True)
                Assert.ThrowsAny(Of Exception)(Sub() Tls10.AuthenticateAsClient("127.0.0.1", Nothing, SslProtocols.Tls, False))
                Dim NoTls As Stream = Connect(Port).GetStream()
                Send(NoTls, "GET /b HTTP/1.1" & vbCrLf & vbCrLf)
                ' Plain text sent to a TLS port fails the handshake and the tunnel closes the
                ' connection.
                Assert.True(ClosesSoon(NoTls))
                Dim Started As Date = Now ' the failed handshakes' targets are closed with them
                Assert.True(WaitFor(Function() Target.Closed = 2) AndAlso (Now - Started).TotalSeconds < 4)
            Finally
                Ev.Tunnel.StopALL()
            End Try
            ' After StopALL the port refuses connections, which shows the listener was closed.
            Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", Port).Close())
        End Using
    End Sub

    ''' <summary>
    ''' Gives a tunnel that the licence check refused its listener and starts its ListenThread, as
    ''' the constructor does once licensed.
    ''' </summary>
    Private Shared Sub StartBehindLicence(ByVal Tunnel As SelravioSSL, ByVal Port As Integer)
        Dim Flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        SSLshared.DoEnd = False
        ' Puts a loopback TcpListener on the given port into the private ServerListen field.
        GetType(SelravioSSL).GetField("ServerListen", Flags).SetValue(Tunnel, New TcpListener(System.Net.IPAddress.Loopback, Port))
        ' The thread runs the private ListenThread through reflection, and is a background thread
        ' so a hung listen loop cannot keep the test process alive.
        Dim Listen As New Threading.Thread(Sub() GetType(SelravioSSL).GetMethod("ListenThread", Flags).Invoke(Tunnel, Nothing))
        Listen.IsBackground = True
        GetType(SelravioSSL).GetProperty("LThread", Flags).SetValue(Tunnel, Listen)
        Listen.Start()
    End Sub

    <Fact>
    Public Sub PlainTunnelRelaysBothWaysForEachClient()
        Using Cleanup As New RegistryCleanup, Target As New TestTarget()
            Dim Port As Integer = FreePort()
            ' The last argument True with an empty certificate gives a plain tunnel, which the
            ' licence check leaves without a listener until StartBehindLicence adds one.
            Dim Tunnel As New SelravioSSL(Port, True, "127.0.0.1", Target.Port, "", True)
            StartBehindLicence(Tunnel, Port)
            Try
                ' Each word goes through a new client connection, so the tunnel must open a fresh
                ' target connection per client.
                For Each Word As String In {"ping", "pong"}
                    Dim Client As TcpClient = Connect(Port)
                    Send(Client.GetStream(), Word)
                    Assert.Equal(Word, ReadUntil(Client.GetStream(), Word))
                    Client.Close()
                Next
                Assert.Equal("pingpong", Target.Received)
                Target.Dispose()
                ' Once the target is disposed, a new client is accepted but closed soon, because
                ' its target connection fails.
                Assert.True(ClosesSoon(Connect(Port).GetStream())) ' the target refuses
            Finally
                Tunnel.StopALL()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CertificateIsFoundByThumbprintOrSerialAndFallsBack()
        Using Cleanup As New RegistryCleanup
            Dim Lookup As New SelravioSSL()
            Assert.Equal(TestCert.Cert.Thumbprint, Lookup.Certificate(TestCert.Cert.Thumbprint).Thumbprint)
            Assert.Equal(TestCert.Cert.Thumbprint, Lookup.Certificate(TestCert.Cert.SerialNumber).Thumbprint)
            ' A lower-cased thumbprint still counts as existing, and so does the serial number.
            Assert.True(SelravioSSL.CertificateExists(LCase(TestCert.Cert.Thumbprint)))
            Assert.True(SelravioSSL.CertificateExists(TestCert.Cert.SerialNumber))
            Assert.False(SelravioSSL.CertificateExists("00112233445566778899AABBCCDDEEFF00112233"))
            ' For an unknown thumbprint CertificateExists is False, yet Certificate still returns
            ' a certificate with a private key instead of failing.
            Assert.True(Lookup.Certificate("00112233445566778899AABBCCDDEEFF00112233").HasPrivateKey)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutLicenceTheTunnelTakesNoClient()
        Using Cleanup As New RegistryCleanup, Target As New TestTarget()
            Dim Port As Integer = FreePort()
            Dim Tunnel As New SelravioSSL(Port, True, "127.0.0.1", Target.Port, "", True)
            ' Without a licence nothing listens on the port, and the log ends with the stop
            ' message.
            Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", Port).Close())
            Assert.EndsWith("Stopped all because of missing license" & vbCrLf, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SSH.log")))
        End Using
    End Sub

    <Fact>
    Public Sub ListenLocalHostOnlySettingKeepsTheListenerOnLoopback()
        Using Cleanup As New RegistryCleanup, Target As New TestTarget()
            PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSLProxy\ListenLocalHostOnly") = "1"
            Dim Port As Integer = FreePort()
            Dim Tunnel As New SelravioSSL(Port, False, "127.0.0.1", Target.Port, TestCert.Cert.Thumbprint & "selravio")
            Try
                Connect(Port).Close()
                Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.2", Port).Close())
            Finally
                Tunnel.StopALL()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub IdleTunnelAsksTheHostWhichMayDisconnect()
        Using Cleanup As New RegistryCleanup, Target As New TestTarget()
            Dim Port As Integer = FreePort()
            ' IdleAnswer is what the host hands back when asked about an idle tunnel;
            ' "dodisconnect" makes the tunnel close.
            Dim Ev As New TunnelEvents(New SelravioSSL(Port, True, "127.0.0.1", Target.Port, TestCert.Cert.Thumbprint & "selravio")) With {.IdleAnswer = "dodisconnect"}
            Try
                Assert.True(ClosesSoon(TlsClient(Port)))
                Assert.Contains("idle 127.0.0.1", Ev.Seen)
                ' Closing the idle client also closes the one target connection the tunnel opened
                ' for it.
                Assert.True(WaitFor(Function() Target.Closed = 1))
            Finally
                Ev.Tunnel.StopALL()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub GatewayGetsKeepAliveAndHandsOnCrEndedData()
        Using Cleanup As New RegistryCleanup
            SSLshared.DoEnd = False
            ' Port 5040 with NoSSL runs the gateway side without TLS or a target.
            Dim Ev As New TunnelEvents(New SelravioSSL(5040, NoSSL:=True))
            Dim TlsEv As TunnelEvents = Nothing
            Try
                Dim Gateway As TcpClient = Connect(5040)
                ' On connect the gateway first receives a fixed CR-ended line before sending
                ' anything.
                Assert.Equal("0E0000000000cgAD83" & vbCr, ReadUntil(Gateway.GetStream(), vbCr))
                Send(Gateway.GetStream(), "AB" & vbCr & "CD" & vbCr & "EF")
                Assert.True(WaitFor(Function() Ev.Seen.Contains("buffered ")))
                ' Of "AB\rCD\rEF" only the part up to the last CR is handed on; "EF" is held back
                ' until its CR arrives.
                Assert.Matches("(?m)^buffered AB\rCD\r$", Ev.Seen)
                Assert.NotNull(Ev.Cache)
                Dim Second As TcpClient = Connect(5040)
                Send(Second.GetStream(), New String("X"c, 20000) & vbCr)
                Assert.True(WaitFor(Function() Ev.Seen.Contains("buffered X")))
                ' A 20000-character line ended by CR arrives as one buffered event, not split into
                ' chunks.
                Assert.Matches("(?m)^buffered X{20000}\r$", Ev.Seen)

                Dim Port As Integer = FreePort()
                ' ForceBuffering gives the TLS tunnel the same whole-line handing, so the 20000 Ys
                ' show up as one read event.
                TlsEv = New TunnelEvents(New SelravioSSL(Port, True, "swallow", 0, TestCert.Cert.Thumbprint & "selravio", ForceBuffering:=True))
                Dim Tls = TlsClient(Port)
                Send(Tls, New String("Y"c, 20000) & vbCr)
                Assert.True(WaitFor(Function() TlsEv.Seen.Contains("read False Y")))
                Assert.Matches("(?m)^read False Y{20000}\r$", TlsEv.Seen)
            Finally
                Ev.Tunnel.StopALL()
                If TlsEv IsNot Nothing Then TlsEv.Tunnel.StopALL()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PartnerGatewaysOutsideMaltaAreBlocked()
        Using Cleanup As New RegistryCleanup
            PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Solar\MailFrom") = "examplepartner"
            ' The nested handleClient is built through reflection with the shown constructor
            ' arguments so its private GeoIP check can be called directly.
            Dim Handler As Object = Activator.CreateInstance(GetType(SelravioSSL).GetNestedType("handleClient", Reflection.BindingFlags.NonPublic), {False, CByte(13), ""})
            Dim Blocked = Function(IP As String) CBool(Handler.GetType().GetMethod("IsIPBlackListedInGeoIP", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Handler, {IP}))
            ' With MailFrom "examplepartner", an address outside Malta is blocked, while a Maltese
            ' address and loopback are not.
            Assert.True(Blocked("8.8.8.8"))
            Assert.False(Blocked("78.133.1.1")) ' Malta in the GeoIP database
            Assert.False(Blocked("127.0.0.1"))
            PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Solar\MailFrom") = "other"
            ' With any other MailFrom value no address is blocked by GeoIP.
            Assert.False(Blocked("8.8.8.8"))
        End Using
    End Sub

    <Fact>
    Public Sub Gen2ReportOverTlsIsHandedOnAndContinued()
        Using Cleanup As New RegistryCleanup
            Dim Port As Integer = FreePort()
            ' The "enecsys_gen2" intent makes the tunnel recognise gateway reports and hand them
            ' to the host.
            Dim Ev As New TunnelEvents(New SelravioSSL(Port, True, "swallow", 0, TestCert.Cert.Thumbprint & "selravio", Intent:="enecsys_gen2"))
            Try
                Dim Body As String = "inverterreport [1,2,3]"
                Dim Header As String = "POST /report HTTP/1.1" & vbCrLf & "Host: gateway.test" & vbCrLf & "Expect: 100-continue" & vbCrLf & "Content-Length: " & Body.Length & vbCrLf & vbCrLf
                Dim Tls = TlsClient(Port)
                ' The body is split around a short pause so the report must be put together from
                ' two reads.
                Send(Tls, Header & Left(Body, 10))
                Threading.Thread.Sleep(20)
                Send(Tls, Mid(Body, 11))
                Assert.Contains("100 Continue", ReadUntil(Tls, "100 Continue"))
                ' The whole header and body are reported once, lower-cased, after the tunnel
                ' answers 100 Continue.
                Assert.Contains(vbLf & "gen2 " & LCase(Header & Body), Ev.Seen)

                Dim Other = TlsClient(Port)
                Send(Other, "GET / HTTP/1.1" & vbCrLf & "Host: gateway.test" & vbCrLf & vbCrLf)
                Assert.True(ClosesSoon(Other))
                ' A request that is not a report is closed and not reported, so exactly one gen2
                ' event stays.
                Assert.Single(Regex.Matches(Ev.Seen, "gen2 "))
            Finally
                Ev.Tunnel.StopALL()
            End Try
        End Using
    End Sub
End Class
