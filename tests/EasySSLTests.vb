''' <summary>
''' Runs EasySSL against tunnel definitions written to the registry, with the collection's test
''' certificate as each tunnel's certificate and a TestTarget on the plain side. The tests check
''' that nothing listens or is written while no licence is held. They check that enabled definitions
''' start TLS listeners that relay to the target until StopAll, and that an HKLM definition takes a
''' port over an HKCU one. RegistryCleanup removes what each test writes.
''' </summary>
<Collection("Tunnels")>
Public Class EasySSLTests
    Private TestCert As TestCertificate

    Public Sub New(ByVal TestCert As TestCertificate)
        Me.TestCert = TestCert
    End Sub

    ''' <summary>
    ''' Writes one definition under Software\Selravio\SSLProxy\Name in the given hive; Enabled is
    ''' the text stored as its enabled value.
    ''' </summary>
    Private Sub Define(ByVal Hive As String, ByVal Name As String, ByVal SSLPort As Integer, ByVal PlainPort As Integer, ByVal Enabled As String)
        Dim Key As String = Hive & "\Software\Selravio\SSLProxy\" & Name & "\"
        PlainHelper.RegistryRW_STR(Key & "SSLPort") = CStr(SSLPort)
        PlainHelper.RegistryRW_STR(Key & "PlainPort") = CStr(PlainPort)
        PlainHelper.RegistryRW_STR(Key & "TargetHost") = "127.0.0.1"
        PlainHelper.RegistryRW_STR(Key & "enabled") = Enabled
        PlainHelper.RegistryRW_STR(Key & "NoSSL") = "0"
        PlainHelper.RegistryRW_STR(Key & "SSLCertificate") = TestCert.Cert.Thumbprint
    End Sub

    ''' <summary>
    ''' An EasySSL that loads the registry's definitions, as its constructor does once licensed.
    ''' </summary>
    Private Shared Function LoadedBehindLicence() As EasySSL
        Dim Tunnels As New EasySSL()
        ' LoadSettings is private, so reflection calls it. LicKey refuses every check, so the
        ' constructor alone loads nothing, and the first test relies on that.
        GetType(EasySSL).GetMethod("LoadSettings", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Tunnels, Nothing)
        Return Tunnels
    End Function

    Private Shared Function Ask(ByVal Port As Integer) As String
        Dim Tls = TlsClient(Port)
        Send(Tls, "GET / HTTP/1.1" & vbCrLf & "Host: example.test" & vbCrLf & vbCrLf)
        ' Every target reply here ends with "!", so reading stops once the reply has come back
        ' through the tunnel.
        Return ReadUntil(Tls, "!")
    End Function

    <Fact>
    Public Sub WithoutLicenceNothingIsWrittenOrStarted()
        Using Cleanup As New RegistryCleanup, Target As New TestTarget("HTTP/1.1 200 OK" & vbCrLf & vbCrLf & "!")
            Dim Port As Integer = FreePort()
            Define("HKCU", "Web", Port, Target.Port, "1")
            Dim Tunnels As New EasySSL()
            ' The pause gives a listener time to open, so the refused connection shows that none
            ' did.
            Threading.Thread.Sleep(300)
            Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", Port).Close())
            Assert.Equal("", PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSLProxy\Comment"))
            Assert.Equal("", PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSLProxy\HTTP\Comment"))
        End Using
    End Sub

    <Fact>
    Public Sub DefinitionsStartTunnelsAndStopAllEndsThem()
        Using Cleanup As New RegistryCleanup, Target As New TestTarget("HTTP/1.1 200 OK" & vbCrLf & vbCrLf & "web!")
            Dim Port As Integer = FreePort(), OffPort As Integer = FreePort()
            Define("HKCU", "Web", Port, Target.Port, "1")
            Define("HKCU", "Off", OffPort, Target.Port, "0")
            ' An empty http key is created so that the test can see loading fill it with the
            ' default values checked below.
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Selravio\SSLProxy\http").Close()
            Dim Tunnels As EasySSL = LoadedBehindLicence()
            Try
                Assert.EndsWith("web!", Ask(Port))
                ' The definition whose enabled value is 0 gets no listener, although it uses the
                ' same target.
                Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", OffPort).Close())
                For Each Item In {"SSLPort=443", "PlainPort=80", "TargetHost=localhost", "enabled=0", "LocalHostOnly=0", "NoSSL=0"}
                    Assert.Equal(Split(Item, "=")(1), PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSLProxy\http\" & Split(Item, "=")(0)))
                Next
            Finally
                Tunnels.StopAll()
            End Try
            Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", Port).Close())
        End Using
    End Sub

    <Fact>
    Public Sub HklmDefinitionWinsOverHkcuOnTheSamePort()
        Using Cleanup As New RegistryCleanup, Machine As New TestTarget("HTTP/1.1 200 OK" & vbCrLf & vbCrLf & "machine!"), User As New TestTarget("HTTP/1.1 200 OK" & vbCrLf & vbCrLf & "user!")
            Dim Port As Integer = FreePort()
            ' Both hives define Web on the same port with different targets, so the reply shows
            ' which definition took the port.
            Define("HKLM", "Web", Port, Machine.Port, "1")
            Define("HKCU", "Web", Port, User.Port, "1")
            Dim Tunnels As EasySSL = LoadedBehindLicence()
            Try
                Assert.EndsWith("machine!", Ask(Port))
            Finally
                Tunnels.StopAll()
            End Try
        End Using
    End Sub
End Class
