<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A certificate with its private key in the CurrentUser My store for the tests of one collection,
''' made with openssl and imported with Mono's certmgr; removed again, key included, at the end,
''' with what the tunnels' threads wrote to the registry after their tests.
''' </summary>
Public Class TestCertificate
    Implements IDisposable
    Public Cert As X509Certificate2
    Private Registry As New RegistryCleanup
    Private Folder As String = Path.Combine(Path.GetTempPath(), "ralnomex-cert-" & Guid.NewGuid().ToString("N"))
    Private KeyFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "keypairs")
    Private KeysBefore As New List(Of String)

    Public Sub New()
        Directory.CreateDirectory(Folder)
        If Directory.Exists(KeyFolder) Then KeysBefore.AddRange(Directory.GetFiles(KeyFolder))
        ' Mono finds no private key where a part of the key is a byte shorter than usual, as openssl
        ' makes now and then: such a certificate is removed and another one made, ten times at most.
        For Attempt As Integer = 1 To 10
            If Cert IsNot Nothing Then RemoveCert()
            Run("openssl", "req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 2 -subj /CN=127.0.0.1")
            Run("openssl", "x509 -outform der -in cert.pem -out cert.cer")
            Run("openssl", "pkcs12 -export -in cert.pem -inkey key.pem -out cert.pfx -passout pass:test -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1")
            Run("certmgr", "-importKey -c -p test My cert.pfx")
            Run("certmgr", "-add -c My cert.cer")
            Cert = New X509Certificate2(Path.Combine(Folder, "cert.cer"))
            If HasKey() Then Exit For
        Next
        Assert.True(HasKey())
    End Sub

    Private Function HasKey() As Boolean
        Dim Store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        Store.Open(OpenFlags.ReadOnly)
        HasKey = Store.Certificates.Find(X509FindType.FindByThumbprint, Cert.Thumbprint, False)(0).HasPrivateKey
        Store.Close()
    End Function

    Private Sub RemoveCert()
        Dim Store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        Store.Open(OpenFlags.ReadWrite) : Store.Remove(Cert) : Store.Close()
    End Sub

    Private Sub Run(ByVal Command As String, ByVal Arguments As String)
        Dim Info As New ProcessStartInfo(Command, Arguments) With {.WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using P As Process = Process.Start(Info)
            P.StandardOutput.ReadToEnd() : P.StandardError.ReadToEnd()
            Assert.True(P.WaitForExit(60000) AndAlso P.ExitCode = 0, Command & " " & Arguments)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveCert()
        If Directory.Exists(KeyFolder) Then
            For Each F As String In Directory.GetFiles(KeyFolder)
                If Not KeysBefore.Contains(F) Then File.Delete(F)
            Next
        End If
        Directory.Delete(Folder, True)
        Registry.Dispose()
    End Sub
End Class

<CollectionDefinition("Tunnels")>
Public Class TunnelCollection
    Implements ICollectionFixture(Of TestCertificate)
End Class

''' <summary>
''' Deletes at the end the Selravio registry keys that a test's code writes under HKLM and HKCU,
''' where they were not there before.
''' </summary>
Public Class RegistryCleanup
    Implements IDisposable
    Private Shared Hives() As Microsoft.Win32.RegistryKey = {Microsoft.Win32.Registry.LocalMachine, Microsoft.Win32.Registry.CurrentUser}
    Private Existed() As Boolean = New Boolean(1) {}

    Public Sub New()
        For i As Integer = 0 To 1
            Existed(i) = Hives(i).OpenSubKey("Software\Selravio") IsNot Nothing
        Next
    End Sub

    ''' <summary>
    ''' Deletes once the stopped tunnels' threads have had a second to end, since Mono's registry
    ''' keeps a key that is written while its tree is deleted; tries again for up to two seconds.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Thread.Sleep(1000)
        For i As Integer = 0 To 1
            For Attempt As Integer = 1 To 20
                Try
                    If Not Existed(i) Then Hives(i).DeleteSubKeyTree("Software\Selravio", False)
                    Exit For
                Catch ex As Exception
                    Thread.Sleep(100)
                End Try
            Next
        Next
    End Sub
End Class

Public Module Wire
    Public Function FreePort() As Integer
        Dim L As New TcpListener(IPAddress.Loopback, 0)
        L.Start()
        FreePort = CType(L.LocalEndpoint, IPEndPoint).Port
        L.Stop()
    End Function

    ''' <summary>
    ''' Connects to the port on 127.0.0.1, trying for up to ten seconds while the listener starts; its
    ''' reads wait ten seconds at most.
    ''' </summary>
    Public Function Connect(ByVal Port As Integer) As TcpClient
        Dim Client As TcpClient = Nothing
        WaitFor(Function()
                    Try
                        If Client Is Nothing Then Client = New TcpClient("127.0.0.1", Port)
                    Catch ex As SocketException
                    End Try
                    Return Client IsNot Nothing
                End Function)
        Assert.NotNull(Client)
        Client.ReceiveTimeout = 10000
        Return Client
    End Function

    Public Function TlsClient(ByVal Port As Integer) As SslStream
        Dim Tls As New SslStream(Connect(Port).GetStream(), False, Function(s, c, ch, e) True)
        Tls.ReadTimeout = 10000
        Tls.AuthenticateAsClient("127.0.0.1", Nothing, SslProtocols.Tls12, False)
        Return Tls
    End Function

    ''' <summary>
    ''' Reads until the text holds Expected, the stream ends or ten seconds pass.
    ''' </summary>
    Public Function ReadUntil(ByVal S As Stream, ByVal Expected As String) As String
        Dim Text As String = ""
        Dim Buffer(8191) As Byte
        Dim Until As Date = Now.AddSeconds(10)
        Try
            While Not Text.Contains(Expected) AndAlso Now < Until
                Dim N As Integer = S.Read(Buffer, 0, Buffer.Length)
                If N <= 0 Then Exit While
                Text &= Encoding.ASCII.GetString(Buffer, 0, N)
            End While
        Catch ex As IOException
        End Try
        Return Text
    End Function

    ''' <summary>
    ''' True where the other side closes the stream within four seconds.
    ''' </summary>
    Public Function ClosesSoon(ByVal S As Stream) As Boolean
        Dim Started As Date = Now
        S.ReadTimeout = 5000
        Return ReadUntil(S, vbNullChar) = "" AndAlso (Now - Started).TotalSeconds < 4
    End Function

    Public Sub Send(ByVal S As Stream, ByVal Text As String)
        Dim Bytes() As Byte = Encoding.ASCII.GetBytes(Text)
        S.Write(Bytes, 0, Bytes.Length)
        S.Flush()
    End Sub

    ''' <summary>
    ''' Waits up to ten seconds for the condition.
    ''' </summary>
    Public Function WaitFor(ByVal Condition As Func(Of Boolean)) As Boolean
        Dim Until As Date = Now.AddSeconds(10)
        While Not Condition() AndAlso Now < Until
            Thread.Sleep(20)
        End While
        Return Condition()
    End Function
End Module

''' <summary>
''' A target on 127.0.0.1 that the tests run: it keeps what each client sent, and answers an HTTP
''' request with Reply once its header has ended, or, where Reply is "", echoes every read.
''' </summary>
Public Class TestTarget
    Implements IDisposable
    Public Port As Integer = FreePort()
    Public Received As String = ""
    Public Closed As Integer = 0
    Private Reply As String
    Private Listener As New TcpListener(IPAddress.Loopback, Port)

    Public Sub New(Optional ByVal Reply As String = "")
        Me.Reply = Reply
        Listener.Start()
        Listener.BeginAcceptTcpClient(AddressOf Accepted, Nothing)
    End Sub

    Private Sub Accepted(ByVal ar As IAsyncResult)
        Try
            Dim Client As TcpClient = Listener.EndAcceptTcpClient(ar)
            Listener.BeginAcceptTcpClient(AddressOf Accepted, Nothing)
            Dim S As NetworkStream = Client.GetStream()
            Dim Buffer(8191) As Byte
            Dim Request As String = ""
            Do
                Dim N As Integer = S.Read(Buffer, 0, Buffer.Length)
                If N <= 0 Then Exit Do
                Request &= Encoding.ASCII.GetString(Buffer, 0, N)
                SyncLock Me
                    Received &= Encoding.ASCII.GetString(Buffer, 0, N)
                End SyncLock
                If Reply = "" Then
                    S.Write(Buffer, 0, N)
                ElseIf Request.Contains(vbCrLf & vbCrLf) Then
                    Send(S, Reply) : Request = ""
                End If
            Loop
            Client.Close()
        Catch ex As Exception
        End Try
        Threading.Interlocked.Increment(Closed)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
    End Sub
End Class

''' <summary>
''' Keeps, one line each, the events a tunnel raises; answers cIdle with IdleAnswer.
''' </summary>
Public Class TunnelEvents
    Public WithEvents Tunnel As SelravioSSL
    Public IdleAnswer As String = ""
    Public Cache As EnecSysCache
    Private Lines As New List(Of String)

    Public Sub New(ByVal Tunnel As SelravioSSL)
        Me.Tunnel = Tunnel
    End Sub

    Public Sub Add(ByVal Line As String)
        SyncLock Lines
            Lines.Add(Line)
        End SyncLock
    End Sub

    Public ReadOnly Property Seen As String
        Get
            SyncLock Lines
                Return String.Join(vbLf, Lines.ToArray())
            End SyncLock
        End Get
    End Property

    Private Sub Logged(ByVal Text As String) Handles Tunnel.Logging
        Add("log " & Text)
    End Sub

    Private Sub Started(ByVal ID As Integer, ByVal IP As String) Handles Tunnel.ClientThreadStarted
        Add("started " & IP)
    End Sub

    Private Sub Connected(ByVal IP As String, ByVal InPort As Integer, ByVal Host As String, ByVal TargetPort As Integer, ByVal ID As Integer, ByRef DoDisconnect As String) Handles Tunnel.cConnected
        Add("connected " & IP & " " & InPort & " " & Host & " " & TargetPort)
    End Sub

    Private Sub Read(ByRef Data As Byte(), ByVal IP As String, ByVal InPort As Integer, ByVal Host As String, ByVal TargetPort As Integer, ByVal ID As Integer, ByVal FromTarget As Boolean, ByRef DoDisconnect As String) Handles Tunnel.cReadBytes
        Add("read " & FromTarget & " " & Encoding.ASCII.GetString(Data))
    End Sub

    Private Sub ReadBuffered(ByRef Data As Byte(), ByVal IP As String, ByVal InPort As Integer, ByVal Host As String, ByVal TargetPort As Integer, ByVal ID As Integer, ByVal FromTarget As Boolean, ByRef DoDisconnect As String, ByRef Cache As EnecSysCache) Handles Tunnel.cReadBytesBUFFERED
        Me.Cache = Cache
        Add("buffered " & Encoding.ASCII.GetString(Data))
    End Sub

    Private Sub Written(ByRef Data As Byte(), ByVal IP As String, ByVal InPort As Integer, ByVal Host As String, ByVal TargetPort As Integer, ByVal ID As Integer) Handles Tunnel.cWriteBytes
        Add("write " & Encoding.ASCII.GetString(Data))
    End Sub

    Private Sub Idle(ByVal IdleTime As Long, ByRef SendData As Byte(), ByRef Direction As Boolean, ByVal ID As Integer, ByVal IP As String, ByVal LastIdleTime As Long) Handles Tunnel.cIdle
        Add("idle " & IP)
        SendData = Encoding.ASCII.GetBytes(IdleAnswer)
    End Sub

    Private Sub Gen2(ByRef Text As String, ByRef Data As Byte(), ByVal HeaderLength As Long, ByVal IP As String) Handles Tunnel.Gen2_Data
        Add("gen2 " & Text)
    End Sub
End Class
