Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates


Public Class SelravioSSL


#Region "Class Controls"

    ''' <summary>
    ''' Shuts the instance down in three steps. It sets the DoEnd flag that the listener, read and
    ''' chat loops in this file poll, then stops the listener so a blocked AcceptTcpClient in
    ''' ListenThread fails out of its wait, then gives the listener thread 999 ms before aborting
    ''' it. Each step's error is ignored, so it can run when ServerListen or LThread is already
    ''' Nothing.
    ''' </summary>
    Public Sub StopALL()

        On Error Resume Next
        ' DoEnd lives in SSLshared rather than on this instance, so setting it ends the client
        ' chat loops of every instance; the main constructor clears it again for ordinary ports.
        SSLshared.DoEnd = True
        If (ServerListen Is Nothing) Then
        Else
            ' TcpListener.Stop makes a pending AcceptTcpClient throw; ListenThread's Catch logs
            ' that and the thread ends.
            ServerListen.Stop()
            ServerListen = Nothing
        End If

        ' StartAsync waits on its own flag and wait handle, not on DoEnd, so for the async
        ' listener the Join normally times out and Abort is what ends the thread.
        LThread.Join(999) : LThread.Abort() : LThread = Nothing
        System.GC.Collect()
        Err.Clear()
    End Sub
#End Region

#Region "Class Control Loggers"

    ''' <summary>
    ''' License helper read only by Licenses, for the evaluation check and the per-product licensed
    ''' user counts.
    ''' </summary>
    Private LK As New LicKey("LICENSE_PASSPHRASE_PLACEHOLDER")
    Public Event Logging(ByVal LoggingData As String)

    ''' <summary>
    ''' Blank text is ignored. Otherwise the trimmed text is raised as Logging and appended through
    ''' PlainHelper. The log file name is set on each call because PlainHelper holds it, not this
    ''' instance.
    ''' </summary>
    Private Sub DoLog(ByVal LoggingData As String)
        On Error Resume Next
        If (Trim(LoggingData) = "") Then
        Else
            LoggingData = Trim(LoggingData)
            RaiseEvent Logging(LoggingData)
            PlainHelper.LogFileName = "SSH.log"
            PlainHelper.logge(LoggingData)
        End If

        Err.Clear()
    End Sub
#End Region

    ''' <summary>
    ''' Total license count, cached in LicenseCache. Evaluation builds get 9999. Otherwise a
    ''' positive cache is returned as is. A zero cache makes it sum the licensed user counts of four
    ''' products from their registry CSV values, and when that sum is below 1 it takes PlainHelper's
    ''' highest licensed count. A result of 0 is recomputed on every call, so a license added later
    ''' is picked up by the next check.
    ''' </summary>
    Private ReadOnly Property Licenses As Integer
        Get
            On Error Resume Next
            If (LK.IsEvalVersion = True) Then
                LicenseCache = 9999
                Licenses = LicenseCache
            Else
                If (LicenseCache > 0) Then
                    Licenses = LicenseCache
                Else
                    LicenseCache = 0
                    Err.Clear()
                    ' Under On Error Resume Next a failing lookup abandons only its own statement,
                    ' so that product adds nothing and the remaining products are still summed.
                    LicenseCache = LicenseCache + LK.LicensedUser(LK.RegistryLicenseCSV(LicKey.Products.Mail), LicKey.Products.Mail)
                    LicenseCache = LicenseCache + LK.LicensedUser(LK.RegistryLicenseCSV(LicKey.Products.SSLMapper), LicKey.Products.SSLMapper)
                    LicenseCache = LicenseCache + LK.LicensedUser(LK.RegistryLicenseCSV(LicKey.Products.Timestamper), LicKey.Products.Timestamper)
                    LicenseCache = LicenseCache + LK.LicensedUser(LK.RegistryLicenseCSV(LicKey.Products.EnecSysMonitor), LicKey.Products.EnecSysMonitor)
                    ' Example: four products returning 0, 2, 0 and 0 give 2 and no fallback; all
                    ' four returning 0 make the cache take LicensedHighestCount.
                    If (LicenseCache < 1) Then LicenseCache = PlainHelper.LicensedHighestCount
                End If
                Licenses = LicenseCache
            End If
            Err.Clear()
        End Get
    End Property

#Region "init and check certificate"

    ''' <summary>
    ''' Relay destination for every client. The constructor replaces these from arguments or
    ''' settings, and the host text swallow means no outbound connection is made.
    ''' </summary>
    Private _TargetHost As String = "localhost"
    Private _TargetPort As Integer = 80
    ''' <summary>
    ''' Listening port behind Port; the values 5039, 5040 and 5041 select the StartAsync listener
    ''' instead of ListenThread.
    ''' </summary>
    Private _port As Integer = 443
    Private _localHostOnly As Boolean = False
    ''' <summary>
    ''' Listener for ordinary ports. The constructor builds it, ListenThread starts it, and
    ''' ListenThread also stops and clears it when the accept loop ends.
    ''' </summary>
    Private ServerListen As TcpListener = Nothing
    ''' <summary>
    ''' Runs StartAsync or ListenThread; StopALL joins and aborts it.
    ''' </summary>
    Private WithEvents LThread As Thread = Nothing
#End Region

#Region "Local Variables"

    'The certificate will be used to encrypt the data when it is sent across the network and to prove our identity
    Private _cert As X509Certificate2 = Nothing
    ''' <summary>
    ''' Identifier from the constructor's certificate argument; Certificate uses it when called
    ''' without an argument, ahead of the registry settings.
    ''' </summary>
    Private _certhash As String = ""
    ''' <summary>
    ''' Set once any licensing check passes; ListenThread is only started when it is True.
    ''' </summary>
    Private _licensed As Boolean = False
    Private LicenseCache As Integer = 0
    ''' <summary>
    ''' When True, no certificate is looked up and every client is relayed as plain TCP.
    ''' </summary>
    Private _noSSL As Boolean = False
    ''' <summary>
    ''' Seconds, passed to each handleClient, whose DoChat raises the shared no-activity limit to it
    ''' when larger.
    ''' </summary>
    Private _ForcedNoActivityTimeoutSEC As Long = 0
    ''' <summary>
    ''' When True, reads are cut after the last _BufferEmptyChar and only complete delimited parts
    ''' are given to handlers, the rest waiting for the next read.
    ''' </summary>
    Private _ForceBuffering As Boolean = False
    ''' <summary>
    ''' Delimiter byte for buffered mode; 13 is carriage return.
    ''' </summary>
    Private _BufferEmptyChar As Byte = 13
    Private _IPBlackList As New Dictionary(Of String, String)
    ''' <summary>
    ''' Whitelisted clients skip the blacklist lookup entirely.
    ''' </summary>
    Private _IPWhiteList As New Dictionary(Of String, String)
    ''' <summary>
    ''' One-entry cache of Normalized_IP: the last input and its padded form.
    ''' </summary>
    Private NormalizedIPIn As String = ""
    Private NormalizedIPOut As String = ""
    ''' <summary>
    ''' When True no target connection is made; client bytes only reach the read events, and the
    ''' host is reported as swallow.
    ''' </summary>
    Private _SwallowTraffic As Boolean = False
    ''' <summary>
    ''' Passed through to each handleClient; the TLS reader treats one value, the Gen2 intent,
    ''' specially.
    ''' </summary>
    Private _intent As String = ""

    ''' <summary>
    ''' Last Gen2 text forwarded, so the same report arriving twice in a row is raised once.
    ''' </summary>
    Private LastChecker As String = ""

    ''' <summary>
    ''' Signalled by ListenAsync after each accept, successful or not. StartAsync waits on it before
    ''' starting the next accept, so only one accept is pending at a time.
    ''' </summary>
    Private connectionWaitHandle As New AutoResetEvent(False)

    ''' <summary>
    ''' Loop condition of StartAsync.
    ''' </summary>
    Private StopAsyncLoop As Boolean = False
    ''' <summary>
    ''' Gates both the blacklist refusal in ListenAsync and the recording and closing in
    ''' BlockedSystem.
    ''' </summary>
    Private DisconnectBlackistedIP As Boolean = False

    ''' <summary>
    ''' Addresses recorded by BlockedSystem, with the raw IP as both key and value; ListenAsync
    ''' refuses clients found among the values.
    ''' </summary>
    Private BlackListedIPs As New Dictionary(Of String, String)
    ''' <summary>
    ''' Guards BlackListedIPs, which the listener callback and the client worker threads touch from
    ''' different threads.
    ''' </summary>
    Private BlacklistedIPsObjLock As New Object
#End Region

#Region "Properties"

    ''' <summary>
    ''' Seconds; copied into each handleClient when it is started, so a change affects only later
    ''' clients.
    ''' </summary>
    Public Property Forced_NoActivityTimeoutSEC As Long
        Get
            Return _ForcedNoActivityTimeoutSEC
        End Get
        Set(value As Long)
            _ForcedNoActivityTimeoutSEC = value
        End Set
    End Property

    ''' <summary>
    ''' Read by StartAsync, which resets anything but the three async ports to 5040. Also read by
    ''' the constructor, which may replace the argument with a setting or 443.
    ''' </summary>
    Public Property Port As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            _port = value
        End Set
    End Property

    ''' <summary>
    ''' Only read when the constructor builds the ordinary listener, choosing Loopback over Any;
    ''' StartAsync always binds Any.
    ''' </summary>
    Public Property LocalHostOnly As Boolean
        Get
            Return _localHostOnly
        End Get
        Set(value As Boolean)
            _localHostOnly = value
        End Set
    End Property

    ''' <summary>
    ''' When True, Certificate returns Nothing and handleClient runs its plain worker.
    ''' </summary>
    Public Property NO_SSL As Boolean
        Get
            Return _noSSL
        End Get
        Set(value As Boolean)
            _noSSL = value
        End Set
    End Property
#End Region

#Region "Events"

    ''' <summary>
    ''' Raised with the client's stream and socket ByRef, before BlockedSystem closes them when
    ''' DisconnectBlackistedIP is set.
    ''' </summary>
    Public Event Blocked_System(ByVal IP As String, ByVal SerialNumaber As String, ByRef TheStream As NetworkStream, ByRef csocket As TcpClient)
    Public Event ClientThreadStarted(ByVal ID As Integer, ByVal IP As String)
    Public Event ClientThreadStopped(ByVal ID As Integer)
    ''' <summary>
    ''' A handler that sets DoDisconnect to true makes the worker close both sockets before any byte
    ''' is relayed.
    ''' </summary>
    Public Event cConnected(ByVal ClientIP As String, ByVal ClientPort As Integer, ByVal TargetHost As String, ByVal TargetPort As Integer, ByVal ThreadID As Integer, ByRef DoDisconnect As String)
    ''' <summary>
    ''' DataBytes is ByRef, and a replacement is what gets forwarded. FromTarget is True for bytes
    ''' read from the target. DoDisconnect set to true closes both sockets.
    ''' </summary>
    Public Event cReadBytes(ByRef DataBytes As Byte(), ByVal ClientIP As String, ByVal ClientPort As Integer, ByVal TargetHost As String, ByVal TargetPort As Integer, ByVal ThreadID As Integer, ByVal FromTarget As Boolean, ByRef DoDisconnect As String)
    ''' <summary>
    ''' Raised only in buffered plain mode with one complete delimited part. Returning notprocessed
    ''' in DoDisconnect keeps that part buffered for a later attempt, and Ene_Cache is the
    ''' connection's own cache.
    ''' </summary>
    Public Event cReadBytesBUFFERED(ByRef DataBytes As Byte(), ByVal ClientIP As String, ByVal ClientPort As Integer, ByVal TargetHost As String, ByVal TargetPort As Integer, ByVal ThreadID As Integer, ByVal FromTarget As Boolean, ByRef DoDisconnect As String, ByRef Ene_Cache As EnecSysCache)
    ''' <summary>
    ''' Raised with each chunk just before it is written; the chunk is ByRef, so a handler's
    ''' replacement is what goes out.
    ''' </summary>
    Public Event cWriteBytes(ByRef DataBytes As Byte(), ByVal ClientIP As String, ByVal ClientPort As Integer, ByVal TargetHost As String, ByVal TargetPort As Integer, ByVal ThreadID As Integer)

    ''' <summary>
    ''' A nonempty SendData is written back, to the target when Direction is True and to the client
    ''' otherwise; the text dodisconnect closes all streams and sockets instead. LastIdleTime is the
    ''' idle count at the previous such write.
    ''' </summary>
    Public Event cIdle(ByVal IdleTime As Long, ByRef SendData As Byte(), ByRef Direction As Boolean, ByVal ThreadID As Integer, ByVal ClientIP As String, ByVal LastIdleTime As Long)

    ''' <summary>
    ''' Raised once per distinct Gen2 report with its lowercased text, raw bytes and header length.
    ''' </summary>
    Public Event Gen2_Data(ByRef Gen2Str As String, ByRef Gen2Byte As Byte(), ByVal Gen2HeaderLen As Long, ByVal IPNumber As String)
#End Region

    ''' <summary>
    ''' Decides in Certificate whether the LocalMachine store is searched too.
    ''' </summary>
    ReadOnly Property IsElevated() As Boolean
        Get
            On Error Resume Next
            Return PlainHelperThreadSafe.IsElevated()
        End Get
    End Property

    Public ReadOnly Property IsNumberChar(ByVal ToCheck As Char) As Boolean
        Get
            On Error Resume Next
            Return PlainHelperThreadSafe.IsNumberChar(ToCheck)
        End Get
    End Property

    ''' <summary>
    ''' Completion callback of StartAsync's accept. It ends the accept as a TcpClient and refuses
    ''' clients whose address BlockedSystem recorded. Otherwise it starts a handleClient in forced
    ''' buffering and swallow mode without a certificate. connectionWaitHandle is set on both the
    ''' success and the failure path, because StartAsync blocks on it before starting another
    ''' accept; a failure is also logged and raises a restart value in the registry.
    ''' </summary>
    Private Sub ListenAsync(ByVal ar As IAsyncResult)

        Dim listener As TcpListener = CType(ar.AsyncState, TcpListener)

        Dim ClientThread As Thread = Nothing
        Dim IPEndPoint As Net.IPEndPoint

        Dim IP As String
        Dim ClientHandler As SelravioSSL.handleClient

        Try
            Dim client As TcpClient = listener.EndAcceptTcpClient(ar)

            Dim IPisBlackedOut As Boolean = False

            IPEndPoint = client.Client.RemoteEndPoint
            ' Address only, without the port, as BlockedSystem records it.
            IP = IPEndPoint.Address.ToString()

            ' Only IPv4 text with a dot is looked up; the lock keeps BlockedSystem from adding
            ' while this reads.
            If (DisconnectBlackistedIP) Then
                SyncLock BlacklistedIPsObjLock
                    If (Not IP Is Nothing AndAlso IP <> "") Then
                        If (InStr(IP, ".") > 0) Then
                            If (Not BlackListedIPs Is Nothing AndAlso BlackListedIPs.Count > 0) Then
                                ' ContainsValue scans every entry; BlockedSystem stores the same
                                ' IP as key and value, so either lookup would match.
                                If (BlackListedIPs.ContainsValue(IP) = True) Then
                                    IPisBlackedOut = True
                                End If
                            End If
                        End If
                    End If
                End SyncLock

            End If

            ' A refused client is closed without any event.
            If (IPisBlackedOut = True) Then
                client.Close()
            Else

                ' Sizes and timeouts come from SSLshared; timeouts are seconds there, e.g. 30
                ' gives 30000 ms on the socket.
                client.ReceiveBufferSize = SSLshared.BufferSizes
                client.SendBufferSize = SSLshared.BufferSizes
                client.ReceiveTimeout = SSLshared.TimeOutSEC * 1000
                client.SendTimeout = SSLshared.TimeOutSEC * 1000

                ' Forced buffering is always on for these clients, with this instance's delimiter;
                ' the intent is left empty here and set by startClient.
                ClientHandler = New SelravioSSL.handleClient(True, _BufferEmptyChar, "")
                ' Handlers are attached before startClient because its worker thread raises
                ' ThreadStarted straight away, and an event raised before AddHandler would be
                ' lost.
                AddHandler ClientHandler.ThreadComplete, AddressOf ThreadComplete
                AddHandler ClientHandler.ThreadStarted, AddressOf ThreadStarted
                AddHandler ClientHandler.Connected, AddressOf Connected
                AddHandler ClientHandler.ReadBytes, AddressOf ReadBytes
                AddHandler ClientHandler.ReadBytesBUFFERED, AddressOf ReadBytesBUFFERED
                AddHandler ClientHandler.WriteBytes, AddressOf WriteBytes
                AddHandler ClientHandler.Idle, AddressOf Idle
                AddHandler ClientHandler.Gen2Data, AddressOf Gen2Data
                AddHandler ClientHandler.Blocked_System, AddressOf BlockedSystem
                If (client Is Nothing) Then
                Else
                    ' No certificate makes startClient pick the plain worker, and the host text
                    ' swallow turns on swallow mode. The shared connection count is passed only as
                    ' the connection number text.
                    ClientHandler.startClient(client, Nothing, Convert.ToString(SSLshared.ConnectionCount), "swallow", _TargetPort, NO_SSL, Forced_NoActivityTimeoutSEC, True, _intent, ClientThread)
                End If
            End If
            ' Setting the handle after the handoff lets StartAsync begin the next accept only once
            ' this client is running.
            connectionWaitHandle.Set()
        Catch ex As Exception
            ' Also set on failure; otherwise StartAsync would wait on the handle forever.
            connectionWaitHandle.Set()
            Dim Msg As String = ex.Message
            PlainHelperThreadSafe.WriteEventLog("Listen Server STOPPED: " & Msg, "Selravio", EventLogEntryType.Error, 200)
            ' The restart value written here is also written by the buffered reader when it
            ' reaches its thread limit.
            PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Solar\restart", True, True) = "1"
        End Try

    End Sub
    ''' <summary>
    ''' Accept loop for the three async ports. It moves Port to 5040 unless it is already 5039, 5040
    ''' or 5041, and listens on every interface. Each pass begins one asynchronous accept, blocks
    ''' until ListenAsync signals that it handled it, polls the accept's completion briefly and
    ''' pauses 20 ms before the next pass. Errors are written to the event log and the listener is
    ''' stopped.
    ''' </summary>
    Private Sub StartAsync()

        Dim listener As TcpListener = Nothing

        Dim shutDown As Boolean = False

        ' Example: Port 443 becomes 5040; 5041 stays.
        If (Port <> 5040 And Port <> 5039 And Port <> 5041) Then Port = 5040
        Dim Counter As Integer = 0
        Try
            If (listener Is Nothing) Then
                ' LocalHostOnly is not applied on this path.
                listener = New TcpListener(IPAddress.Any, Port)
            End If
            listener.Start()
            shutDown = False
            While (StopAsyncLoop = False)

                ' The listener travels as the async state so ListenAsync can end the accept on it.
                Dim ar As IAsyncResult = listener.BeginAcceptSocket(AddressOf ListenAsync, listener)

                ' Reset after WaitOne clears any extra Set that arrived meanwhile, so the next
                ' pass waits for a fresh signal.
                connectionWaitHandle.WaitOne()
                connectionWaitHandle.Reset()

                ' Polls up to ten times, 111 ms apart, for the accept to report completion; a
                ' completed accept leaves the loop at once.
                For i = 1 To 10
                    If (ar.IsCompleted) Then Exit For
                    If (Counter < 10) Then
                        System.Threading.Thread.Sleep(111)
                    Else
                        shutDown = True
                    End If
                    If (shutDown) Then Exit For
                Next

                System.Threading.Thread.Sleep(20)

            End While

            ' Reached only once the loop condition turns False; the listener is stopped either
            ' here or in the Catch.
            If (listener Is Nothing) Then
            Else
                listener.Stop()
                listener = Nothing
            End If
        Catch ex As Exception
            Dim Msg As String = ex.Message

            PlainHelperThreadSafe.WriteEventLog("Listen Server STOPPED: " & Msg, "Selravio", EventLogEntryType.Error, 202)

            If (listener Is Nothing) Then
            Else
                listener.Stop()
                listener = Nothing
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Creates a throwaway instance through the parameterless constructor only to use its
    ''' Certificate lookup. It returns True only when the certificate returned matches the argument
    ''' by thumbprint or by serial number. Certificate falls back to any certificate with a private
    ''' key when nothing matches, so this comparison is what keeps such a fallback from counting.
    ''' Constructing the instance also logs and runs the license checks.
    ''' </summary>
    Public Shared ReadOnly Property CertificateExists(ByVal SerialORHash As String) As Boolean
        Get
            On Error Resume Next
            Dim RV As Boolean = False
            Dim cert As X509Certificate2 = Nothing


            Dim selravio As SelravioSSL = Nothing
            RV = False
            If (Trim(SerialORHash) <> "") Then
                selravio = New SelravioSSL()
                If (selravio Is Nothing) Then Return RV
                cert = selravio.Certificate(SerialORHash)
                selravio = Nothing
                If (cert Is Nothing) Then Return RV
                Err.Clear()
                ' Both sides are compared with spaces removed and upper-cased, e.g. a1 b2 c3
                ' matches thumbprint A1B2C3.
                If (UCase(Trim(Replace(cert.Thumbprint, " ", ""))) = UCase(Trim(Replace(SerialORHash, " ", "")))) Or UCase(Trim(Replace(cert.SerialNumber, " ", ""))) = UCase(Trim(Replace(SerialORHash, " ", ""))) Then
                    ' With On Error Resume Next, an error while evaluating the If condition
                    ' resumes inside the block, so this check keeps a failed comparison from being
                    ' taken as a match.
                    If (Err.Number = 0) Then
                        RV = True
                    End If
                End If
                cert = Nothing
            End If
            Err.Clear()
            Return RV
        End Get
    End Property

    '''<summary>
    ''' Gets or sets the User Setting
    ''' </summary>
    Private Property SelravioSettings(ByVal SettingName As String, Optional ByVal forceDWord As Boolean = False) As String
        Get
            ' Reads a value under the SSLProxy key of the product's registry branch. It tries the
            ' HKLM read, then a second HKLM read with the extra flag False, then HKCU, moving on
            ' whenever the previous try errored or gave an empty string. The stored text null
            ' counts as empty, and a value that is still missing comes back as an empty string.
            On Error Resume Next
            Dim RV As String = ""
            If (Trim(SettingName) <> "") Then
                Err.Clear()
                RV = PlainHelperThreadSafe.RegistryRW_STR("HKLM\Software\Selravio\SSLProxy\" & SettingName) : If (RV = "null") Then RV = ""
                If (Err.Number) Or (RV = "") Then
                    Err.Clear()
                    RV = PlainHelperThreadSafe.RegistryRW_STR("HKLM\Software\Selravio\SSLProxy\" & SettingName, False) : If (RV = "null") Then RV = ""
                End If

                If (Err.Number) Or (RV = "") Then
                    Err.Clear()
                    RV = PlainHelperThreadSafe.RegistryRW_STR("HKCU\Software\Selravio\SSLProxy\" & SettingName) : If (RV = "null") Then RV = ""
                End If
                If (Err.Number) Or (RV = "") Then Err.Clear() : RV = ""
            End If
            Err.Clear()
            Return RV
        End Get
        Set(value As String)
            On Error Resume Next
            ' Empty names or values are never written, so a setting cannot be cleared this way;
            ' callers write the text null, which the getter reads back as empty.
            If (Not Trim(SettingName) = "") And (Not Trim(value) = "") Then
                ' forceDWord makes the write pass both extra flags True, which the constructor
                ' uses for the port settings.
                If (forceDWord = False) Then
                    PlainHelperThreadSafe.RegistryRW_STR("HKLM\Software\Selravio\SSLProxy\" & SettingName) = value
                Else
                    PlainHelperThreadSafe.RegistryRW_STR("HKLM\Software\Selravio\SSLProxy\" & SettingName, True, True) = value
                End If
            End If
            Err.Clear()
        End Set
    End Property

#Region "Certificates"
    ''' <summary>
    ''' Returns the certificate to serve TLS with, or Nothing when NO_SSL is set. The identifier
    ''' comes from the argument, else _certhash, else the CertificateHash setting, else the
    ''' CertificateSerial setting. The CurrentUser personal store is searched, and when elevated the
    ''' LocalMachine personal store as well, first by comparing thumbprints as text, then with Find
    ''' by thumbprint and by serial number. Only certificates with a private key qualify. If none
    ''' matches, the first one with a private key in the CurrentUser personal store is returned, so
    ''' the result need not match the identifier.
    ''' </summary>
    ReadOnly Property Certificate(Optional ByVal SerialORHash As String = "") As X509Certificate2
        Get
            On Error Resume Next
            Dim store As X509Store = Nothing
            Dim xcerts As X509Certificate2Collection = New X509Certificate2Collection()
            Dim xfound As X509Certificate2Collection = New X509Certificate2Collection()
            Dim MyCert As X509Certificate2 = Nothing
            Dim xcert As X509Certificate2 = Nothing

            Dim B_Hash As String = ""
            Dim B_Srl As String = ""
            Dim countMax As Integer = 1
            Dim i As Integer = 0
            If (NO_SSL = True) Then
                MyCert = Nothing
            Else

                ' Example: with no argument and _certhash set, _certhash is used and neither
                ' setting is read.
                If (Trim(SerialORHash) = "" And Trim(_certhash) <> "") Then SerialORHash = _certhash

                If (Trim(SerialORHash) = "") Then
                    B_Hash = SelravioSettings("CertificateHash")
                    If (Trim(B_Hash) = "") Then
                        B_Srl = SelravioSettings("CertificateSerial")
                        If (B_Srl <> "") Then SerialORHash = B_Srl
                    Else
                        SerialORHash = B_Hash
                    End If
                End If

                ' With no identifier anywhere, both settings are set to null, because the setter
                ' refuses empty text; the getter reads null back as empty.
                If (Trim(SerialORHash) = "") Then
                    SelravioSettings("CertificateHash") = "null"
                    SelravioSettings("CertificateSerial") = "null"
                End If

                ' Two passes only when elevated: the first over the CurrentUser store, the second
                ' over LocalMachine.
                If (IsElevated() = True) Then
                    countMax = 2
                Else
                    countMax = 1
                End If

                For i = 1 To countMax
                    '1. CurrentUser:Personal
                    '2. LocalMachine:Personal
                    If (MyCert Is Nothing) Then
                        Err.Clear()
                        ' The store of the previous pass is closed before the next one is opened.
                        If (store Is Nothing) Then
                        Else
                            store.Close()
                            store = Nothing
                        End If
                        Err.Clear()
                        Select Case i
                            Case 1
                                store = New X509Store(StoreName.My, StoreLocation.CurrentUser)
                            Case 2
                                If (IsElevated() = True) Then
                                    store = New X509Store(StoreName.My, StoreLocation.LocalMachine)
                                Else
                                    store = New X509Store(StoreName.My, StoreLocation.CurrentUser)
                                End If
                        End Select
                        store.Open(OpenFlags.ReadOnly)
                        MyCert = Nothing
                        If (MyCert Is Nothing) Then
                            xcerts = store.Certificates
                            If (xcerts Is Nothing) Then
                            ElseIf (xcerts.Count > 0) Then

                                ' The manual pass tolerates spaces and case, e.g. a1 b2 matches
                                ' A1B2, which Find below would not.
                                If (SerialORHash <> "") Then
                                    For Each xcert In xcerts
                                        Err.Clear()
                                        If (xcert.Thumbprint <> "") Then
                                            ' These Err checks stop an exception in a condition,
                                            ' which Resume Next would carry into the block, from
                                            ' selecting a certificate.
                                            If (Err.Number = 0) Then
                                                If (LCase(Replace(xcert.Thumbprint, " ", "")) = LCase(Replace(SerialORHash, " ", ""))) Then
                                                    If (Err.Number = 0) Then
                                                        ' The TLS handshake needs the private key, so a
                                                        ' matching certificate without one is passed over.
                                                        If (xcert.HasPrivateKey = True) Then
                                                            If (Err.Number = 0) Then
                                                                MyCert = xcert
                                                                Exit For
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Else
                            Exit For
                        End If
                        ' Second attempt with the identifier exactly as given: first as a
                        ' thumbprint, then, if nothing is found, as a serial number. validOnly
                        ' False lets expired or untrusted certificates match.
                        If (MyCert Is Nothing And Trim(SerialORHash) <> "") Then
                            xfound = store.Certificates.Find(X509FindType.FindByThumbprint, SerialORHash, False)
                            If (xfound.Count = 0) Then
                                xfound = store.Certificates.Find(X509FindType.FindBySerialNumber, SerialORHash, False)
                            End If
                            If (xfound.Count > 0) Then
                                For Each xcert In xfound
                                    Err.Clear()
                                    If (xcert.HasPrivateKey = True) Then
                                        If (Err.Number = 0) Then
                                            MyCert = xcert
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        Err.Clear()
                        ' A certificate with a readable serial ends the search; otherwise the next
                        ' store is tried.
                        If (MyCert Is Nothing) Then
                        Else
                            If (Not MyCert.SerialNumber = "") Then
                                If (Err.Number = 0) Then
                                    Exit For
                                End If
                            End If
                        End If
                    Else
                        Exit For
                    End If
                Next

                ' Fallback when no store held a match: the first certificate with a private key in
                ' the CurrentUser personal store, in the store's enumeration order.
                If (MyCert Is Nothing) Then
                    store = New X509Store(StoreName.My, StoreLocation.CurrentUser)
                    store.Open(OpenFlags.ReadOnly)
                    Err.Clear()
                    For Each xcert In store.Certificates
                        If (Err.Number = 0) Then
                            If (xcert.HasPrivateKey = True) Then MyCert = xcert : Exit For
                        End If
                        Err.Clear()
                    Next

                    store.Close()
                    ' Each call logs its result, so the per-client calls from ListenThread log a
                    ' line per connection.
                    If (MyCert Is Nothing) Then
                        Call DoLog("Did not find any certificate")
                    Else
                        Call DoLog("Returning Certificate: " & MyCert.Thumbprint)
                    End If
                Else
                    Call DoLog("Returning Certificate: " & MyCert.Thumbprint)
                End If
            End If
            Err.Clear()
            Return MyCert
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Parameterless form used by CertificateExists. It logs, then settles _licensed from any
    ''' licensed product (which also caches 9999 as the count), then from Licenses, then from
    ''' PlainHelper's highest count. It starts no listener.
    ''' </summary>
    Public Sub New()
        On Error Resume Next
        Call DoLog("Creating object without parameter")


        If (_licensed = False) Then
            If LicKey.IsAnythingLicensed Then LicenseCache = 9999 : _licensed = True
        End If
        If (_licensed = False) Then
            If (Licenses > 0) Then _licensed = True
        End If
        If (_licensed = False) Then
            If (PlainHelper.LicensedHighestCount > 0) Then _licensed = True
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Main constructor. For ordinary ports it merges the arguments with registry settings and
    ''' writes defaults back for missing settings. It then looks up the certificate unless NoSSL,
    ''' and when licensed starts ListenThread on a listener bound to Loopback or Any. For ports
    ''' 5039, 5040 and 5041 all of that setup is skipped and StartAsync is started instead, with no
    ''' license check. Errors are swallowed by On Error Resume Next and reported only through DoLog.
    ''' </summary>
    Public Sub New(ByVal ListenPort As Integer, Optional ListenLocalHostOnly As Boolean = False, Optional TargetHost As String = "", Optional TargetPort As Integer = 0, Optional CertificateHashOrSerial As String = "", Optional NoSSL As Boolean = False, Optional ForcedNoActivityTimeoutSEC As Long = 0, Optional ForceBuffering As Boolean = False, Optional BufferEmptyChar As Byte = 13, Optional IPBlackList As Dictionary(Of String, String) = Nothing, Optional IPWhiteList As Dictionary(Of String, String) = Nothing, Optional SwallowTraffic As Boolean = False, Optional Intent As String = "")
        On Error Resume Next

        Dim SettingValue As String = ""
        Dim ls As TcpListener = Nothing
        Dim UseListener As Boolean = True

        Port = ListenPort

        ' UseListener stays True only for the three async ports.
        If (Not Port = 5040) And (Not Port = 5039) And (Not Port = 5041) Then
            UseListener = False
        End If

        If (UseListener = False) Then

            Call DoLog("Creating object with parameter")

            _ForceBuffering = ForceBuffering
            _BufferEmptyChar = BufferEmptyChar

            _intent = Intent

            ' A list is taken only when it has entries, and the caller's dictionary object itself
            ' is kept, so later changes to it by the caller are seen by ListenThread.
            If (IPBlackList Is Nothing) Then
            Else
                If (IPBlackList.Count > 0) Then _IPBlackList = IPBlackList
            End If
            If (IPWhiteList Is Nothing) Then
            Else
                If (IPWhiteList.Count > 0) Then _IPWhiteList = IPWhiteList
            End If

            _SwallowTraffic = SwallowTraffic

            ' Clearing the shared flag also lets loops run again after an earlier StopALL in this
            ' process.
            SSLshared.DoEnd = False
            Port = ListenPort
            LocalHostOnly = ListenLocalHostOnly
            _noSSL = NoSSL
            Forced_NoActivityTimeoutSEC = ForcedNoActivityTimeoutSEC

            ' Plain mode drops any certificate identifier, so no store search happens.
            If (NoSSL = True) Then
                _cert = Nothing
                _certhash = ""
                CertificateHashOrSerial = ""
            End If

            ' The setting can only force localhost-only on, never off.
            If (SelravioSettings("ListenLocalHostOnly") = "1") Then LocalHostOnly = True

            ' An empty argument takes the Targethost setting; localhost, empty or null gives
            ' localhost, which is then written back as the setting.
            If (TargetHost = "") Then
                SettingValue = SelravioSettings("Targethost")
                If (SettingValue = "localhost") Or (SettingValue = "") Or (SettingValue = "null") Then
                    TargetHost = "localhost"
                    SelravioSettings("Targethost") = TargetHost
                Else
                    TargetHost = SettingValue
                End If
                SettingValue = ""
            End If

            ' A port setting of 80, empty or null gives 80 and is written back; a setting of 8443
            ' gives 8443. Text that CInt cannot convert leaves TargetPort at 0, which the later
            ' guard turns into 80.
            If (TargetPort < 1) Then
                SettingValue = SelravioSettings("TargetPort")
                If (SettingValue = "80") Or (SettingValue = "") Or (SettingValue = "null") Then
                    TargetPort = 80
                    SelravioSettings("TargetPort", True) = CStr(TargetPort)
                Else
                    TargetPort = CInt(SettingValue)
                End If
                SettingValue = ""
            End If

            ' Only runs when no listen port was given. Example: NoSSL with target port 8080 and no
            ' SSLPort setting listens on 8080, while TLS listens on 443. The chosen port is
            ' written back.
            If (ListenPort < 1) Then
                SettingValue = SelravioSettings("SSLPort")
                If (SettingValue = "443") Or (SettingValue = "") Or (SettingValue = "null") Or (SettingValue = "0") Then
                    If (NoSSL = True And TargetPort > 0) Then
                        ListenPort = TargetPort
                        Port = TargetPort
                    Else
                        ListenPort = 443
                        Port = ListenPort
                    End If

                    SelravioSettings("SSLPort", True) = CStr(ListenPort)
                Else
                    ListenPort = CInt(SettingValue)
                    Port = ListenPort
                End If

                SettingValue = ""
            End If

            ' Last guards, so the listener and the relay never see an empty host or a port below
            ' 1.
            If (Trim(TargetHost) = "" Or Trim(TargetHost) = "null") Then TargetHost = "localhost"
            If (TargetPort < 1) Then TargetPort = 80
            If (ListenPort < 1) Then ListenPort = 443 : Port = 443

            ' Swallow mode can come from the flag or from the host text, and either one sets both.
            If (LCase(Trim(TargetHost)) = "swallow") Then _SwallowTraffic = True
            If (_SwallowTraffic = True) Then TargetHost = "swallow"

            _TargetHost = TargetHost
            _TargetPort = TargetPort

            If (_TargetHost = "") Then _TargetHost = "localhost"
            If (_TargetPort < 1) Then _TargetPort = 80

            ' An identifier containing a fixed marker string marks the instance licensed. The
            ' marker is removed, and whatever remains is kept as the certificate identifier,
            ' possibly nothing.
            If (Trim(CertificateHashOrSerial) <> "") Then
                If (InStr(CertificateHashOrSerial, "selravio") > 0) Then _licensed = True
                CertificateHashOrSerial = Replace(CertificateHashOrSerial, "selravio", "")
                If (Trim(CertificateHashOrSerial) <> "") Then _certhash = CertificateHashOrSerial
            End If

            If (_licensed = False) Then
                If (Licenses > 0) Then _licensed = True
            End If
            If (_licensed = False) Then
                If (PlainHelper.LicensedHighestCount > 0) Then _licensed = True
            End If

            If (NoSSL = True) Then
                _noSSL = True
            Else
                ' Looked up once here, but ListenThread still calls Certificate again for each
                ' client.
                If (_cert Is Nothing) Then _cert = Certificate()
            End If
        End If

        ' Without a certificate in TLS mode nothing is started. The async ports never look one up,
        ' so they only start when NoSSL is passed as True.
        If (_cert Is Nothing And NoSSL = False) Then
            Call DoLog("Stopped all because of missing certificate")
        Else
            ' The async ports get no listener object here; StartAsync makes its own.
            If (UseListener = False) Then
                Err.Clear()
                If (LocalHostOnly = True) Then
                    ls = New TcpListener(IPAddress.Loopback, Port)
                Else
                    ls = New TcpListener(IPAddress.Any, Port)
                End If
                ' Set before Start so no other socket can bind the same port alongside this one.
                ls.ExclusiveAddressUse = True
            End If

            ' Err.Number reflects a failure building the listener, e.g. an out-of-range port,
            ' which Resume Next turned into an error code.
            If (Err.Number) Then
                Call DoLog("Cannot start Listener on Port: " & Port & " / " & Err.Description)
            Else
                ' Three more ways to become licensed, including PlainHelper.TimeLicensed, tried
                ' only while still unlicensed.
                If (_licensed = False) Then
                    If (PlainHelper.TimeLicensed) Then _licensed = True
                End If
                If (_licensed = False) Then
                    If (PlainHelper.LicensedHighestCount > 0) Then _licensed = True
                End If
                If (_licensed = False) Then
                    If (Licenses > 0) Then _licensed = True
                End If

                ' The async listener starts regardless of _licensed.
                If (UseListener = True And (Port = 5039 Or Port = 5040 Or Port = 5041)) Then
                    LThread = New Thread(AddressOf StartAsync)
                    LThread.IsBackground = True : LThread.Priority = ThreadPriority.AboveNormal
                    LThread.Start()
                Else
                    ServerListen = ls
                    If (_licensed = True) Then

                        LThread = New Thread(AddressOf ListenThread)
                        LThread.IsBackground = True : LThread.Priority = ThreadPriority.AboveNormal
                        LThread.Start()
                    Else
                        ' StopALL sets the shared DoEnd, so an unlicensed instance also ends the
                        ' loops of any other instance in the process.
                        ls.Stop() : ls = Nothing
                        StopALL()
                        Call DoLog("Stopped all because of missing license")
                    End If
                End If

            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Accept loop for ordinary ports. It starts ServerListen and, until DoEnd is set, accepts a
    ''' client and drops it if it is blacklisted and not whitelisted. Otherwise it applies the
    ''' shared socket sizes and timeouts, wires a new handleClient's events to this instance's
    ''' forwarding handlers and starts it toward the configured target. AcceptTcpClient blocks, so
    ''' DoEnd is noticed only when a client arrives or StopALL stops the listener.
    ''' </summary>
    Private Sub ListenThread()
        Dim inClientSocket As TcpClient
        Dim BypassIPCheck As Boolean
        Dim IPisBlackedOut As Boolean
        Dim clientIP As String
        Dim isWhiteListedIPBypassed As Boolean

        Dim ClientHandler As SelravioSSL.handleClient
        Dim ClientThread As Threading.Thread

        Try
            inClientSocket = Nothing
            IPisBlackedOut = False
            isWhiteListedIPBypassed = False
            BypassIPCheck = False
            clientIP = ""

            ' The constructor may have found no certificate, so there is one more lookup here
            ' unless in plain mode.
            If (_cert Is Nothing And NO_SSL = False) Then _cert = Certificate()

            Err.Clear()
            ' A Start failure throws into the Catch, which writes the event log.
            ServerListen.Start()
            If (Err.Number = 0) Then
                While (SSLshared.DoEnd = False)
                    inClientSocket = ServerListen.AcceptTcpClient()
                    ' A client accepted after shutdown began is not handed to a worker.
                    If (SSLshared.DoEnd = True) Then Exit While


                    clientIP = Split(inClientSocket.Client.RemoteEndPoint.ToString(), ":")(0)

                    IPisBlackedOut = False
                    isWhiteListedIPBypassed = False

                    ' BypassIPCheck starts False and is not changed in this method, so every
                    ' client with an address is checked.
                    If (Not clientIP = "" And Not BypassIPCheck = True) Then

                        If (_IPWhiteList Is Nothing) Then
                        Else
                            ' Lookups use the padded form, so list keys must be padded too, e.g.
                            ' 192.000.002.005.
                            If (_IPWhiteList.Count > 0) Then If (_IPWhiteList.ContainsKey(Normalized_IP(clientIP))) Then isWhiteListedIPBypassed = True
                        End If

                        If (isWhiteListedIPBypassed = False) Then
                            If (_IPBlackList Is Nothing) Then
                            Else
                                If (_IPBlackList.Count > 0) Then If (_IPBlackList.ContainsKey(Normalized_IP(clientIP))) Then IPisBlackedOut = True
                            End If
                        End If
                    End If

                    ' A refused client is closed without any event.
                    If (IPisBlackedOut = True) Then
                        inClientSocket.Close()
                    Else

                        inClientSocket.ReceiveBufferSize = SSLshared.BufferSizes
                        inClientSocket.SendBufferSize = SSLshared.BufferSizes
                        inClientSocket.ReceiveTimeout = SSLshared.TimeOutSEC * 1000
                        inClientSocket.SendTimeout = SSLshared.TimeOutSEC * 1000

                        If (SSLshared.DoEnd = True) Then Exit While


                        ' This instance's buffering choice and delimiter apply; Blocked_System is
                        ' not wired on this path, unlike in ListenAsync.
                        ClientHandler = New SelravioSSL.handleClient(_ForceBuffering, _BufferEmptyChar, "")
                        AddHandler ClientHandler.ThreadComplete, AddressOf ThreadComplete
                        AddHandler ClientHandler.ThreadStarted, AddressOf ThreadStarted
                        AddHandler ClientHandler.Connected, AddressOf Connected
                        AddHandler ClientHandler.ReadBytes, AddressOf ReadBytes
                        AddHandler ClientHandler.ReadBytesBUFFERED, AddressOf ReadBytesBUFFERED
                        AddHandler ClientHandler.WriteBytes, AddressOf WriteBytes
                        AddHandler ClientHandler.Idle, AddressOf Idle
                        AddHandler ClientHandler.Gen2Data, AddressOf Gen2Data

                        If (inClientSocket Is Nothing) Then
                        Else
                            ClientThread = Nothing
                            ' Certificate() is evaluated for each client, repeating the store
                            ' search; in plain mode it is Nothing and the plain worker runs.
                            ClientHandler.startClient(inClientSocket, Certificate(), Convert.ToString(SSLshared.ConnectionCount), _TargetHost, _TargetPort, NO_SSL, Forced_NoActivityTimeoutSEC, _SwallowTraffic, _intent, ClientThread)
                        End If

                    End If

                End While
                Call PlainHelper.WriteEventLog("Leaving Port Listen Thread: SSLshared.DoEnd: " & CStr(SSLshared.DoEnd), "Selravio", EventLogEntryType.Information, 11)
            Else
                Call PlainHelper.WriteEventLog("Cannot listen on Port: " & Port & " / " & Err.Description, "Selravio", EventLogEntryType.Error, 1)
                Call DoLog("Cannot listen on Port: " & Port & " / " & Err.Description)
            End If

            ' The listener is released here when the loop ends; StopALL may already have done so.
            If (ServerListen Is Nothing) Then
            Else
                ServerListen.Stop()
                ServerListen = Nothing
            End If

        Catch ex As Exception
            Dim Msg As String = ex.Message

            PlainHelper.WriteEventLog("Listen Server STOPPED: " & Msg, "Selravio", EventLogEntryType.Error, 224)

        End Try
        Err.Clear()
    End Sub

#Region "Check for Gen2 Parse"

    ''' <summary>
    ''' Re-raises a Gen2 report as Gen2_Data only when three things hold: its trimmed text is not
    ''' empty, it differs from the last one forwarded by this instance, and its byte array is longer
    ''' than 10. LastChecker is one field for all clients of the instance, so the same report from
    ''' two clients in a row is raised once.
    ''' </summary>
    Private Sub Gen2Data(ByRef Gen2Str As String, ByRef Gen2Byte As Byte(), ByVal Gen2HeaderLen As Long, ByVal IPNumber As String)
        On Error Resume Next

        If (Trim(LastChecker) = "") Or (Not Trim(LastChecker) = Trim(Gen2Str)) Then
            If (Gen2Str Is Nothing) Then Gen2Str = ""
            If (Trim(Gen2Str) <> "") Then
                If (Gen2Byte.Length > 10) Then
                    RaiseEvent Gen2_Data(Gen2Str, Gen2Byte, Gen2HeaderLen, IPNumber)
                    LastChecker = Gen2Str
                End If
            End If
        End If

        Err.Clear()

    End Sub
#End Region

    Public ReadOnly Property Normalized_IP(ByVal IPNumber As String) As String
        Get
            On Error Resume Next

            Dim Arr() As String = {}
            Dim i As Integer = 0
            Dim norm As String = ""
            If (IPNumber Is Nothing) Then IPNumber = ""
            If (Not IPNumber = "") Then
                If (NormalizedIPOut Is Nothing) Then NormalizedIPOut = ""
                If (NormalizedIPIn Is Nothing) Then NormalizedIPIn = ""
                ' Cache hit: the same input as last time returns the stored result without
                ' splitting.
                If (Not NormalizedIPIn = "") And (Not NormalizedIPOut = "") And (NormalizedIPIn = IPNumber) Then
                    norm = NormalizedIPOut
                ElseIf (InStr(IPNumber, ".") > 0) Then
                    Arr = Split(IPNumber, ".")
                    If (Arr.Length > 0) Then
                        If (Err.Number = 0) Then
                            For i = LBound(Arr) To UBound(Arr)
                                ' Right keeps the last three characters, so a part longer than
                                ' three loses its leading characters, e.g. 1234 gives 234.
                                Arr(i) = Right("000" & Arr(i), 3)
                            Next
                            norm = Join(Arr, ".")
                            NormalizedIPIn = IPNumber
                            NormalizedIPOut = norm
                        End If
                    End If
                End If
            End If
            If (norm Is Nothing) Then norm = ""
            If (norm = "") Then norm = IPNumber
            Err.Clear()
            Return norm
        End Get
    End Property

#Region "Class Handler"

    ''' <summary>
    ''' Forwarding handlers: each handleClient event is re-raised as the public event of the same
    ''' meaning. ByRef arguments are passed through, so a host handler's changes reach the client
    ''' worker.
    ''' </summary>
    Private Sub Idle(ByVal IdleTime As Long, ByRef SendData() As Byte, ByRef Direction As Boolean, ThreadID As Integer, ByVal ClientIP As String, ByVal LastIdleTime As Long)
        On Error Resume Next
        RaiseEvent cIdle(IdleTime, SendData, Direction, ThreadID, ClientIP, LastIdleTime)
        Err.Clear()
    End Sub

    Private Sub WriteBytes(ByRef DataBytes() As Byte, ByVal ClientIP As String, ByVal ClientPort As Integer, ByVal TargetHost As String, ByVal TargetPort As Integer, ThreadID As Integer)
        On Error Resume Next
        RaiseEvent cWriteBytes(DataBytes, ClientIP, ClientPort, TargetHost, TargetPort, ThreadID)
        Err.Clear()
    End Sub

    Private Sub ReadBytes(ByRef DataBytes() As Byte, ByVal ClientIP As String, ByVal ClientPort As Integer, ByVal TargetHost As String, ByVal TargetPort As Integer, ByVal ThreadID As Integer, ByVal FromTarget As Boolean, ByRef DoDisconnect As String)
        On Error Resume Next
        RaiseEvent cReadBytes(DataBytes, ClientIP, ClientPort, TargetHost, TargetPort, ThreadID, FromTarget, DoDisconnect)
        Err.Clear()
    End Sub

    Private Sub ReadBytesBUFFERED(ByRef DataBytes() As Byte, ByVal ClientIP As String, ByVal ClientPort As Integer, ByVal TargetHost As String, ByVal TargetPort As Integer, ByVal ThreadID As Integer, ByVal FromTarget As Boolean, ByRef DoDisconnect As String, ByRef Ene_Cache As EnecSysCache)
        On Error Resume Next
        RaiseEvent cReadBytesBUFFERED(DataBytes, ClientIP, ClientPort, TargetHost, TargetPort, ThreadID, FromTarget, DoDisconnect, Ene_Cache)
        Err.Clear()
    End Sub

    Private Sub Connected(ByVal ClientIP As String, ByVal ClientPort As Integer, ByVal TargetHost As String, ByVal TargetPort As Integer, ByVal ThreadID As Integer, ByRef DoDisconnect As String)
        On Error Resume Next
        RaiseEvent cConnected(ClientIP, ClientPort, TargetHost, TargetPort, ThreadID, DoDisconnect)
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Handles a client reported as blocked, for IPv4 text only. When DisconnectBlackistedIP is
    ''' set, it records the IP under the lock so ListenAsync refuses its next connection. It then
    ''' raises Blocked_System with the live stream and socket, and only afterwards flushes and
    ''' closes both. Handlers therefore see the connection still open.
    ''' </summary>
    Private Sub BlockedSystem(ByVal IP As String, ByVal SerialNumaber As String, ByRef TheStream As NetworkStream, ByRef csocket As TcpClient)
        On Error Resume Next
        If (IP Is Nothing) Then
        Else
            If Not IP = "" Then
                If (InStr(IP, ".") > 0) Then

                    ' Recording happens before the event, so a reconnect during a slow handler is
                    ' already refused.
                    If (DisconnectBlackistedIP) Then
                        SyncLock BlacklistedIPsObjLock
                            If (Not BlackListedIPs Is Nothing) Then
                                If (BlackListedIPs.ContainsKey(IP) = False) Then
                                    BlackListedIPs.Add(IP, IP)
                                End If
                            End If
                        End SyncLock
                    End If

                    RaiseEvent Blocked_System(IP, SerialNumaber, TheStream, csocket)

                    ' Closing is gated by the same flag; without it the connection stays with the
                    ' worker.
                    If (DisconnectBlackistedIP) Then
                        If (TheStream Is Nothing) Then
                        Else
                            TheStream.Flush()
                            TheStream.Close()
                            TheStream = Nothing
                        End If

                        If (csocket Is Nothing) Then
                        Else
                            csocket.Close()
                            csocket = Nothing
                        End If
                    End If
                End If
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Forwarded with the worker's managed thread ID.
    ''' </summary>
    Private Sub ThreadComplete(ByVal ID As Integer)
        On Error Resume Next
        RaiseEvent ClientThreadStopped(ID)
        Err.Clear()
    End Sub

    Private Sub ThreadStarted(ByVal ID As Integer, ByVal C_IP As String)
        On Error Resume Next
        RaiseEvent ClientThreadStarted(ID, C_IP)
        Err.Clear()
    End Sub
#End Region

    ''' <summary>
    ''' One relayed connection. startClient keeps the settings and starts a low-priority background
    ''' worker: doPlain without a certificate, doSSL with one. The worker connects the target unless
    ''' swallowing, raises Connected, and runs the matching DoChat, which uses ClientSocket,
    ''' TargetSocket and SSLUnderlying until it closes them. Buffered remainders, the per-connection
    ''' cache and the throttling fields persist across reads of the one connection.
    ''' </summary>
    Private Class handleClient

#Region "Class Control"


        Private LK As New LicKey("LICENSE_PASSPHRASE_PLACEHOLDER")

        Public Event ThreadComplete(ByVal ThreadID As Integer)

        Public Event Blocked_System(ByVal IP As String, ByVal SerialNumaber As String, ByRef TheStream As NetworkStream, ByRef csocket As TcpClient)
        Public Event ThreadStarted(ByVal ThreadID As Integer, ByVal C_IP As String)
        Public Event Connected(ByVal ClientIP As String, ByVal ClientPort As Integer, ByVal TargetHost As String, ByVal TargetPort As Integer, ByVal ThreadID As Integer, ByRef DoDisconnect As String)
        Public Event ReadBytes(ByRef DataBytes() As Byte, ByVal ClientIP As String, ByVal ClientPort As Integer, ByVal TargetHost As String, ByVal TargetPort As Integer, ByVal ThreadID As Integer, ByVal FromTarget As Boolean, ByRef DoDisconnect As String)
        Public Event ReadBytesBUFFERED(ByRef DataBytes() As Byte, ByVal ClientIP As String, ByVal ClientPort As Integer, ByVal TargetHost As String, ByVal TargetPort As Integer, ByVal ThreadID As Integer, ByVal FromTarget As Boolean, ByRef DoDisconnect As String, ByRef Ene_Cache As EnecSysCache)
        Public Event WriteBytes(ByRef DataBytes() As Byte, ByVal ClientIP As String, ByVal ClientPort As Integer, ByVal TargetHost As String, ByVal TargetPort As Integer, ByVal ThreadID As Integer)

        Public Event Idle(ByVal IdleTime As Long, ByRef SendData() As Byte, ByRef Direction As Boolean, ThreadID As Integer, ByVal ClientIP As String, ByVal LastIdleTime As Long)

        Public Event Gen2Data(ByRef Gen2Str As String, ByRef Gen2Byte As Byte(), ByVal Gen2HeaderLen As Long, ByVal IPNumber As String)

        ''' <summary>
        ''' Both callers in this file pass an empty intent, which leaves _Intent for startClient to
        ''' set.
        ''' </summary>
        Public Sub New(Optional ByVal ForceBuffering As Boolean = False, Optional ByVal BufferEmptyChar As Byte = 13, Optional ByVal Intent As String = "")
            On Error Resume Next
            _ForceBuffering = ForceBuffering
            _BufferEmptyChar = BufferEmptyChar

            If (Trim(_Intent) = "") Then _Intent = Intent

            Err.Clear()
        End Sub
#End Region

        Dim _TargetHost As String = "localhost"
        Dim _TargetPort As Integer = 80
        ''' <summary>
        ''' Local port the client connected to; every event reports it as ClientPort.
        ''' </summary>
        Private _InPort As Integer = 0
        Dim ctThread As Thread = Nothing
        ''' <summary>
        ''' TLS wrapper over SSLUnderlying, created by doSSL.
        ''' </summary>
        Private WithEvents SSLData As SslStream = Nothing
        ''' <summary>
        ''' The client's raw stream in both modes. Its DataAvailable is how both modes test for
        ''' waiting client bytes, since SslStream has no such property.
        ''' </summary>
        Private WithEvents SSLUnderlying As NetworkStream = Nothing
        Private WithEvents ClientSocket As TcpClient = Nothing
        Private WithEvents TargetSocket As TcpClient = Nothing
        Private _noSSL As Boolean = False
        Private _ClientIP As String = ""
        ''' <summary>
        ''' Connection number text from the listener, kept only.
        ''' </summary>
        Private clineNo As String = ""
        Private _cert As X509Certificate2 = Nothing
        Private _ForcedNoActivityTimeoutSEC As Long = 0
        Private _ForceBuffering As Boolean = False
        Private _BufferEmptyChar As Byte = 13
        ''' <summary>
        ''' Bytes after the last delimiter, carried to the next plain read; _BufferSSL does the same
        ''' for TLS reads.
        ''' </summary>
        Private _BufferPlain As Byte() = New Byte() {}
        Private _BufferSSL As Byte() = New Byte() {}
        Private _SwallowTraffic As Boolean = False
        Private _Intent As String = ""

        ''' <summary>
        ''' Set when a Gen2-intent connection receives text IsStringEnecsys rejects. It is never
        ''' cleared, so each later read closes both sockets.
        ''' </summary>
        Private StopProcessing As Boolean = False
        ''' <summary>
        ''' Per-connection duplicate filter for Gen2Data.
        ''' </summary>
        Private LastChecker As String = ""
        ''' <summary>
        ''' Time of the last ReadBytesBUFFERED call, used to space the calls out in swallow mode.
        ''' </summary>
        Private LastReadEvent As Date = Now()
        ''' <summary>
        ''' False until the first buffered read event, which is always allowed.
        ''' </summary>
        Private ReadEventWasCalled As Boolean = False

        Private EneCache As EnecSysCache = New EnecSysCache
        ''' <summary>
        ''' Set when a handler answered notprocessed; a retry then needs only 5 to 10 seconds
        ''' instead of the normal spacing.
        ''' </summary>
        Private WasNotProcessed As Boolean = False

        ''' <summary>
        ''' Stores the target, swallow, timeout and intent settings, then starts the worker and
        ''' returns it through WorkerThread. NoSSL or a missing certificate start doPlain, and a
        ''' certificate with a private key starts doSSL. A certificate without a private key starts
        ''' no worker.
        ''' </summary>
        Public Sub startClient(ByVal inClientSocket As TcpClient, ByRef Certificate As X509Certificate2, ByVal clineNo As String, Optional ByVal TargetHost As String = "localhost", Optional ByVal TargetPort As Integer = 80, Optional ByVal NoSSL As Boolean = False, Optional ForcedNoActivityTimeoutSEC As Long = 0, Optional ByVal SwallowTraffic As Boolean = False, Optional Intent As String = "", Optional ByRef WorkerThread As Thread = Nothing)
            On Error Resume Next
            _SwallowTraffic = SwallowTraffic

            If (Trim(_Intent) = "") Then _Intent = Intent

            ' As in the outer constructor, swallow mode follows from either the flag or the host
            ' text.
            If (LCase(Trim(TargetHost)) = "swallow") Then _SwallowTraffic = True
            If (_SwallowTraffic = True) Then TargetHost = "swallow"

            _TargetHost = TargetHost
            _TargetPort = TargetPort
            _ForcedNoActivityTimeoutSEC = ForcedNoActivityTimeoutSEC

            ' Only ever switched on here, never back off.
            If (NoSSL = True) Then _noSSL = True

            If (Trim(_TargetHost) = "") Then _TargetHost = "localhost"
            If (_TargetPort < 1) Then _TargetPort = 80

            If (Not Trim(_TargetHost) = "") And (_TargetPort > 0) Then

                ' The socket's local endpoint gives the port the client dialled.
                Dim IPEndP As System.Net.IPEndPoint = inClientSocket.Client.LocalEndPoint
                _InPort = IPEndP.Port

                If (_noSSL = True) Then Certificate = Nothing
                ' Plain path: socket options are set again here, then the plain worker starts on
                ' its own thread.
                If (Certificate Is Nothing) Then

                    _noSSL = True
                    inClientSocket.ReceiveTimeout = SSLshared.TimeOutSEC * 1000
                    inClientSocket.SendTimeout = SSLshared.TimeOutSEC * 1000

                    inClientSocket.ReceiveBufferSize = SSLshared.BufferSizes
                    inClientSocket.SendBufferSize = SSLshared.BufferSizes
                    inClientSocket.LingerState.Enabled = True
                    inClientSocket.LingerState.LingerTime = 999

                    ClientSocket = inClientSocket

                    Me.clineNo = clineNo
                    _ClientIP = Split(inClientSocket.Client.RemoteEndPoint.ToString(), ":")(0)
                    ctThread = New Threading.Thread(AddressOf doPlain)
                    ' Lowest priority lets the listener and other threads run ahead of the
                    ' per-client workers.
                    ctThread.IsBackground = True : ctThread.Priority = ThreadPriority.Lowest
                    ctThread.Start()
                    WorkerThread = ctThread


                Else
                    ' The private key is needed for AuthenticateAsServer in doSSL.
                    If (Certificate.HasPrivateKey = True) Then

                        _cert = Certificate
                        inClientSocket.ReceiveTimeout = SSLshared.TimeOutSEC * 1000
                        inClientSocket.SendTimeout = SSLshared.TimeOutSEC * 1000

                        inClientSocket.ReceiveBufferSize = SSLshared.BufferSizes
                        inClientSocket.SendBufferSize = SSLshared.BufferSizes
                        inClientSocket.LingerState.Enabled = True
                        inClientSocket.LingerState.LingerTime = 999

                        ClientSocket = inClientSocket

                        Me.clineNo = clineNo
                        _ClientIP = Split(inClientSocket.Client.RemoteEndPoint.ToString(), ":")(0)
                        ctThread = New Threading.Thread(AddressOf doSSL)
                        ctThread.IsBackground = True : ctThread.Priority = ThreadPriority.Lowest
                        ctThread.Start()
                        WorkerThread = ctThread
                    End If
                End If
            End If
            Err.Clear()
        End Sub

        ''' <summary>
        ''' Writes a fixed notice line ending in CR to the client's raw stream, then holds this
        ''' worker for about 61 seconds. After that it raises Blocked_System with the raw stream and
        ''' client socket so the outer class can close them. It is called from the buffered plain
        ''' reader when the GeoIP check marked the connection blocked.
        ''' </summary>
        Public Sub BlockedSystem(ByVal IP As String, ByVal SerialNumaber As String)
            On Error Resume Next
            Dim Arr() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes("Not Licensed by http://www.vendor.example" & vbCr)

            Err.Clear()
            If (Not SSLUnderlying Is Nothing) Then
                If (SSLUnderlying.CanWrite = True) Then
                    Call writeBufferPlain(SSLUnderlying, Nothing, Arr, Arr.Length)
                    ' 61111 ms keeps the client waiting about a minute before the outer handler
                    ' may close it.
                    Threading.Thread.Sleep(61111)
                End If
            End If
            RaiseEvent Blocked_System(IP, SerialNumaber, SSLUnderlying, ClientSocket)
            Err.Clear()
        End Sub

        ''' <summary>
        ''' Returns True when the client's country, looked up by GeoIP, is not covered by the list
        ''' derived from the MailFrom registry value. Loopback addresses, one fixed address prefix
        ''' and non-IPv4 text are never checked. The only list ever set is the single code mt, added
        ''' when MailFrom contains one marker string, and four other marker strings clear it again;
        ''' with an empty list no lookup happens and the result is False. Example: with the list mt,
        ''' a client looked up as de gives True and is logged, while one looked up as mt gives
        ''' False.
        ''' </summary>
        Private Function IsIPBlackListedInGeoIP(ByRef IP2Test As String) As Boolean
            On Error Resume Next
            Dim Country As String = ""
            Dim Countries As String = ""
            Dim DoLog As Boolean = False
            Dim NewCheck As String = ""
            Dim returndoLog As Boolean = False
            Dim MTRelay As Boolean = False
            Dim MailServerIPv4 As String = ""


            If (IP2Test Is Nothing) Then
            Else
                ' Only dotted IPv4 text is checked.
                If (InStr(IP2Test, ".") > 0) Then
                    If (Left(IP2Test, 4) = "127.") Then
                    Else
                        If (Left(IP2Test, 10) = "203.0.113.") Then
                        Else

                            ' Read afresh for each connection, so a changed value takes effect on
                            ' the next client.
                            MailServerIPv4 = LCase(Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Solar\MailFrom")))
                            If (MailServerIPv4 Is Nothing) Then MailServerIPv4 = ""
                            Err.Clear()

                            If (InStr(LCase(MailServerIPv4), "examplepartner") > 0) Then
                                If (LCase(NewCheck) = "") Then
                                    NewCheck = "mt"
                                Else
                                    If (InStr(LCase(NewCheck), "mt" & ",") = 0) And (InStr(LCase(NewCheck), "," & "mt") = 0) And (Not LCase(NewCheck) = "mt") Then
                                        NewCheck = NewCheck & "," & "mt"
                                    End If
                                End If
                            End If

                            ' Each of these markers empties both lists, so no lookup happens and
                            ' the result is False.
                            If (InStr(LCase(MailServerIPv4), ".selravio") > 0) Then
                                NewCheck = ""
                                Countries = ""
                            End If

                            If (InStr(LCase(MailServerIPv4), "selravio.") > 0) Then
                                NewCheck = ""
                                Countries = ""
                            End If

                            If (InStr(LCase(MailServerIPv4), ".examplevendor") > 0) Then
                                NewCheck = ""
                                Countries = ""
                            End If

                            If (InStr(LCase(MailServerIPv4), "examplevendor.") > 0) Then
                                NewCheck = ""
                                Countries = ""
                            End If

                            ' Strips one leading and one trailing comma, e.g. ,mt, becomes mt.
                            If (Not NewCheck = "") Then
                                If (Left(NewCheck, 1) = ",") Then NewCheck = Right(NewCheck, Len(NewCheck) - 1)
                                If (Right(NewCheck, 1) = ",") Then NewCheck = Left(NewCheck, Len(NewCheck) - 1)
                            End If


                            If (Not Countries = "") Then
                                If (Left(Countries, 1) = ",") Then Countries = Right(Countries, Len(Countries) - 1)
                                If (Right(Countries, 1) = ",") Then Countries = Left(Countries, Len(Countries) - 1)
                            End If

                            ' Countries stays empty in this method, so in practice the lookup runs
                            ' only when NewCheck is set.
                            If (Not Trim(NewCheck) = "") Or (Not Trim(Countries) = "") Then

                                Err.Clear()
                                Country = LCase(Trim(GeoIP.ver1.Lookup_CountryCode(IP2Test)))
                                If (Country Is Nothing) Then Country = ""
                                ' A failed lookup gives an empty country, which fails the
                                ' two-letter test and returns False.
                                If (Err.Number) Then Err.Clear() : Country = ""

                                If (Country.Length = 2) Then
                                    If (Not NewCheck = "") Then

                                        ' InStr matches substrings, so a country code is found
                                        ' anywhere in the comma list.
                                        If (InStr(NewCheck, Country) > 0) Then
                                            MTRelay = True
                                        Else
                                            DoLog = True
                                        End If
                                    End If

                                    If (MTRelay = False) Then
                                        If (Not Countries = "") Then

                                            If (InStr(Countries, Country) > 0) Then
                                                DoLog = True
                                            End If
                                        End If
                                    Else
                                        DoLog = False
                                    End If

                                    ' The return value is whether the IP is reported, and the same
                                    ' flag writes the event log entry.
                                    returndoLog = DoLog

                                    If (DoLog = True) Then PlainHelperThreadSafe.WriteEventLog4Solar("IP Number: " & IP2Test & " not licensed on this system!", 5018)

                                End If
                            End If
                        End If
                    End If
                End If
            End If

            Err.Clear()
            Return returndoLog
        End Function

        ''' <summary>
        ''' Worker for plain and swallow connections. It reads the debug switch and the
        ''' traffic-logging IP list from the registry into EneCache, stores the GeoIP verdict and
        ''' raises ThreadStarted. It then connects the target unless swallowing, raises Connected so
        ''' a handler can refuse the client, and runs the plain DoChat on the client and target
        ''' streams. A connect failure is logged and both sockets closed, while any exception in
        ''' swallow mode reruns Connected and DoChat on the client stream alone. ThreadComplete is
        ''' raised at the end on every path.
        ''' </summary>
        Private Sub doPlain()
            Dim Stream2 As NetworkStream = Nothing
            Dim doReason As String


            Dim sMsg As String = ""
            Dim TargetConnected As Boolean = False

            doReason = ""

            Try
                ' Turns a Nothing client IP into an empty string so the Trim that follows cannot
                ' fail.
                Threading.Interlocked.CompareExchange(_ClientIP, "", Nothing)
                If (Not Trim(_ClientIP) = "") Then

                    ' Any value other than 1 or 0, including a missing one, is written back as 0
                    ' and treated as off.
                    Dim AllowLog As String = PlainHelperThreadSafe.RegistryRW_STR("HKLM\Software\Selravio\Solar\EnableDebugging")
                    Threading.Interlocked.CompareExchange(_ClientIP, "", Nothing)
                    If (Not AllowLog = "1") And (Not AllowLog = "0") Then

                        PlainHelperThreadSafe.RegistryRW_STR("HKLM\Software\Selravio\Solar\EnableDebugging", True, True) = "0"
                        EneCache.DoLog = False
                    ElseIf (AllowLog = "1") Then
                        EneCache.DoLog = True
                    Else
                        EneCache.DoLog = False
                    End If

                    ' Acted on only in ReadBufferPlain's buffered path, where the first allowed
                    ' delimited part calls BlockedSystem.
                    EneCache.Blocked = IsIPBlackListedInGeoIP(_ClientIP)


                    If (EneCache.DoLog = True) Then PlainHelperThreadSafe.Logge("Starting Client for IP: " & _ClientIP, "RB")
                    RaiseEvent ThreadStarted(Threading.Thread.CurrentThread.ManagedThreadId, _ClientIP)

                End If
            Catch ex As Exception

            End Try

            Dim AllowedIPs As String = ""

            Try


                AllowedIPs = ""

                AllowedIPs = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Solar\LogIPs")


                If (AllowedIPs Is Nothing) Then AllowedIPs = ""

                ' A missing list is written with a default value, but this connection still sees
                ' an empty list and leaves EneCache.LogTraffic unchanged.
                If (AllowedIPs = "") Then
                    PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Solar\LogIPs") = "1.1.1.1"
                End If

                If (Not AllowedIPs = "") Then
                    If (InStr(LCase(AllowedIPs), LCase(_ClientIP)) > 0) Then
                        EneCache.LogTraffic = True
                    Else
                        EneCache.LogTraffic = False
                    End If
                End If

            Catch ex As Exception

            End Try


            Try
                _cert = Nothing
                ' A new TcpClient is created unconnected; in swallow mode it is dropped again.
                If (TargetSocket Is Nothing) Then TargetSocket = New TcpClient

                If (_SwallowTraffic = True) Then
                    If (TargetSocket Is Nothing) Then
                    Else
                        TargetSocket.ReceiveTimeout = 10
                        TargetSocket.SendTimeout = 10
                    End If
                End If

                ' Connect blocks until the target answers or fails; a failure throws into the
                ' Catch, which logs it and closes the client.
                If (_SwallowTraffic = False) Then
                    TargetSocket.Connect(_TargetHost, _TargetPort)
                Else
                    TargetSocket = Nothing
                End If
                Try
                    If (TargetSocket Is Nothing) Then TargetConnected = False Else TargetConnected = TargetSocket.Connected
                Catch ex As Exception
                    TargetConnected = False
                End Try

                ' Swallow mode continues without any target connection.
                If (TargetConnected = True Or _SwallowTraffic = True) Then

                    Try
                        ' The handler may set doReason to true to refuse the client.
                        RaiseEvent Connected(_ClientIP, _InPort, _TargetHost, _TargetPort, Threading.Thread.CurrentThread.ManagedThreadId, doReason)
                    Catch ex As Exception
                        ' just to avoid problems in event sender
                    End Try

                    ' A refusal closes the client and, unless swallowing, the target, then jumps
                    ' past DoChat to ThreadComplete.
                    If (doReason = "true") Then
                        Try
                            If (ClientSocket Is Nothing) Then
                            Else
                                ClientSocket.Close()
                            End If
                        Catch ex As Exception

                        End Try

                        Try
                            If (_SwallowTraffic = True) Then
                            Else
                                If (TargetSocket Is Nothing) Then
                                Else
                                    TargetSocket.Close()
                                End If
                            End If

                        Catch ex As Exception

                        End Try

                        Try
                            GoTo outstanding
                        Catch ex As Exception
                            GoTo outstanding
                        End Try
                    End If

                    Try
                        If (_SwallowTraffic = True) Then
                        Else
                            If (TargetSocket Is Nothing) Then
                            Else
                                ' Target reads may wait only 1 ms while writes may wait 50 s, so a
                                ' slow target can delay sending but never holds up a read.
                                TargetSocket.ReceiveTimeout = 1
                                TargetSocket.SendTimeout = 50000
                                TargetSocket.LingerState.Enabled = True
                                TargetSocket.LingerState.LingerTime = 999
                                TargetSocket.Client.Blocking = True
                            End If
                        End If
                    Catch exx As Exception
                    End Try


                    Try
                        ' Kept in SSLUnderlying because DoChat and ReadBufferPlain test the client
                        ' side through that field.
                        SSLUnderlying = ClientSocket.GetStream()
                    Catch ex As Exception
                    End Try

                    Try
                        If (_SwallowTraffic = True) Then
                            Stream2 = Nothing
                        Else
                            Stream2 = TargetSocket.GetStream()
                        End If
                    Catch ex As Exception
                    End Try

                    ' In swallow mode Stream2 is Nothing, which DoChat accepts only when
                    ' swallowing.
                    Call DoChat(SSLUnderlying, Stream2)
                End If

outstanding:

            Catch ex As Exception

                ' In swallow mode an unexpected exception does not end the client: Connected is
                ' raised again and DoChat restarts on the client stream alone.
                If (_SwallowTraffic = True) Then
                    Try
                        RaiseEvent Connected(_ClientIP, _InPort, _TargetHost, _TargetPort, Threading.Thread.CurrentThread.ManagedThreadId, doReason)
                    Catch ex2 As Exception
                        ' just to avoid problems in event sender
                    End Try

                    ' The same refusal as before, honoured again on the retry.
                    If (doReason = "true") Then
                        Try
                            If (ClientSocket Is Nothing) Then

                            Else
                                ClientSocket.Close()
                            End If
                        Catch exxx As Exception

                        End Try

                        Try
                            GoTo outstanding2
                        Catch ex1111 As Exception
                            GoTo outstanding2

                        End Try
                    End If

                    Try
                        If (ClientSocket Is Nothing) Then
                        Else
                            SSLUnderlying = ClientSocket.GetStream()
                        End If
                    Catch ex4 As Exception
                    End Try

                    Stream2 = Nothing

                    System.Threading.Thread.Sleep(10)
                    Call DoChat(SSLUnderlying, Stream2)
                    System.Threading.Thread.Sleep(10)
                Else
                    ' In relay mode the exception, e.g. a refused connect, is logged and both
                    ' sockets are closed.
                    sMsg = ex.Message
                    Call CloseSockets(sMsg)
                End If
outstanding2:
            End Try
            Try
                ' Raised on every path that reaches this point, so the outer class always sees the
                ' worker end.
                RaiseEvent ThreadComplete(Threading.Thread.CurrentThread.ManagedThreadId)
            Catch ex As Exception

            End Try

            Try

            Catch exx As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Worker for TLS connections. It raises ThreadStarted, connects the target unless
        ''' swallowing, and raises Connected so a handler can refuse the client. It then wraps the
        ''' client's stream in an SslStream, completes the server handshake and runs the TLS DoChat.
        ''' Unlike doPlain it reads no registry settings and does no GeoIP check. Failures of the
        ''' connect, the handshake or the chat are logged and both sockets closed, and
        ''' ThreadComplete follows on every path.
        ''' </summary>
        Private Sub doSSL()
            Dim Stream2 As NetworkStream = Nothing
            Dim doReason As String
            Dim sMsg As String = ""
            doReason = ""
            Dim TargetConnected As Boolean = False


            Try
                Threading.Interlocked.CompareExchange(_ClientIP, "", Nothing)
                If (Not Trim(_ClientIP) = "") Then

                    RaiseEvent ThreadStarted(Threading.Thread.CurrentThread.ManagedThreadId, _ClientIP)


                End If
            Catch ex As Exception

            End Try

            Try
                ' Without a usable certificate the worker skips straight to ThreadComplete.
                If (_cert Is Nothing) Then
                    Exit Try
                Else
                    If (_cert.HasPrivateKey = False) Then
                        Exit Try
                    End If
                End If

                If (TargetSocket Is Nothing) Then TargetSocket = New TcpClient

                If (_SwallowTraffic = True) Then
                    If (TargetSocket Is Nothing) Then
                    Else
                        TargetSocket.ReceiveTimeout = 10
                        TargetSocket.SendTimeout = 10
                    End If
                End If

                If (_SwallowTraffic = False) Then
                    TargetSocket.Connect(_TargetHost, _TargetPort)
                Else
                    TargetSocket = Nothing
                End If
                Try
                    If (TargetSocket Is Nothing) Then TargetConnected = False Else TargetConnected = TargetSocket.Connected
                Catch ex As Exception
                    TargetConnected = False
                End Try

                ' Swallow mode goes on without a target; otherwise only a connected target
                ' continues.
                If (TargetConnected = True Or _SwallowTraffic = True) Then

                    Try
                        RaiseEvent Connected(_ClientIP, _InPort, _TargetHost, _TargetPort, Threading.Thread.CurrentThread.ManagedThreadId, doReason)
                    Catch ex As Exception
                        ' just to avoid problems in event sender
                    End Try

                    ' A refusal closes the client and, unless swallowing, the target, and skips
                    ' the handshake.
                    If (doReason = "true") Then
                        Try
                            If (ClientSocket Is Nothing) Then
                            Else
                                ClientSocket.Close()
                            End If
                        Catch ex As Exception

                        End Try

                        Try
                            If (_SwallowTraffic = True) Then
                            Else
                                If (TargetSocket Is Nothing) Then
                                Else
                                    TargetSocket.Close()
                                End If
                            End If

                        Catch ex As Exception

                        End Try

                        Try
                            GoTo outstanding
                        Catch ex As Exception
                            GoTo outstanding
                        End Try
                    End If

                    Try
                        If (_SwallowTraffic = True) Then
                        Else
                            If (TargetSocket Is Nothing) Then
                            Else
                                ' Same target timeouts as doPlain: reads bounded at 1 ms, writes
                                ' at 50 s.
                                TargetSocket.ReceiveTimeout = 1
                                TargetSocket.SendTimeout = 50000
                                TargetSocket.LingerState.Enabled = True
                                TargetSocket.LingerState.LingerTime = 999
                                TargetSocket.Client.Blocking = True
                            End If
                        End If
                    Catch exx As Exception
                    End Try

                    Try
                        SSLUnderlying = ClientSocket.GetStream()
                        SSLData = New SslStream(SSLUnderlying)
                        ' Server-side handshake with the stored certificate: no client certificate
                        ' is required, only TLS 1.2 is offered and revocation is not checked. A
                        ' client that cannot do TLS 1.2 fails here and is logged.
                        SSLData.AuthenticateAsServer(_cert, False, SslProtocols.Tls12, False)
                        ' A 10 ms read timeout keeps an SSL read short; a timed-out read throws
                        ' into ReadBufferSSL's Catch, which returns what was gathered so far.
                        SSLData.ReadTimeout = 10
                        SSLData.WriteTimeout = 50000

                        ' In swallow mode there is no target stream, and DoChat runs on the client
                        ' alone.
                        If (TargetSocket Is Nothing) Then
                            Stream2 = Nothing
                        Else
                            If (_SwallowTraffic = False) Then
                                Stream2 = TargetSocket.GetStream()
                            Else
                                Stream2 = Nothing
                            End If
                        End If

                        Call DoChat(SSLData, Stream2)
                    Catch ex As Exception
                        sMsg = ex.Message
                        Call CloseSockets(sMsg)
                    End Try
                End If
outstanding:

            Catch ex As Exception
                ' Reached for a failed connect or any other exception outside the handshake's own
                ' Try; the message goes to the event log through CloseSockets.
                sMsg = ex.Message
                Call CloseSockets(sMsg)
            End Try
            Try
                RaiseEvent ThreadComplete(Threading.Thread.CurrentThread.ManagedThreadId)
            Catch ex As Exception

            End Try


        End Sub
        ''' <summary>
        ''' After a failed connect, handshake or chat: writes its message to the event log and closes the
        ''' client's and the target's sockets.
        ''' </summary>
        Private Sub CloseSockets(ByVal sMsg As String)
            On Error Resume Next
            PlainHelper.WriteEventLog("Client Exception: " & sMsg, "Selravio", EventLogEntryType.Information, 0)
            If (Not ClientSocket Is Nothing) Then ClientSocket.Close()
            If (Not TargetSocket Is Nothing) Then TargetSocket.Close()
            Err.Clear()
        End Sub
        ''' <summary>
        ''' Reads from readerSSL (the client side) or, when that is Nothing, from reader (the target
        ''' side) into OutputBuffer, and returns the byte count. It loops up to 100 times and reads
        ''' only while bytes are already waiting, so it never waits for data. It also stops when the
        ''' data ends in a blank line, when a Content-Length header shows the whole message is in,
        ''' when DoEnd is set, or when a socket closes. Each read is offered to ReadBytes, or in
        ''' forced buffering to ReadBytesBUFFERED one delimited part at a time, and a handler answer
        ''' of true closes both sockets.
        ''' </summary>
        Private Function ReadBufferPlain(ByRef readerSSL As NetworkStream, ByRef reader As NetworkStream, ByRef OutputBuffer() As Byte, Optional ByVal bSize As Integer = 8192, Optional ByRef GotCRLF As Boolean = False) As Integer

            Dim count As Integer
            Dim hasdata As Boolean
            Dim ContLength As Long = 0
            Dim contLoadOrDefault As Integer = 0
            Dim theBuffer() As Byte = New Byte(bSize) {}
            Dim theCount As Integer = 0
            Dim extBuffer() As Byte = New Byte(bSize) {}
            Dim header As String = ""
            Dim errDesc As String = ""
            Dim iteration As Integer = 0
            Dim TotalExpected As Long = 0
            Dim tmpbuf() As Byte = New Byte() {}

            Dim errFLG As Boolean = False
            Dim checker As String = ""

            Dim Connected As Boolean = False

            If (TargetSocket Is Nothing) Then
                Connected = False
            Else
                Connected = TargetSocket.Connected
            End If

            Dim CheckBufferLen As Integer = 0
            ' Outputs are reset first, so an early exit returns an empty buffer and GotCRLF False.
            Array.Resize(OutputBuffer, 0)
            Array.Resize(tmpbuf, 0)
            GotCRLF = False
            If (bSize < 1) Then bSize = 8192
            ' And binds tighter than Or, so reading is skipped in three cases: both streams are
            ' Nothing, the client is gone, or the target is gone outside swallow mode.
            If (reader Is Nothing And readerSSL Is Nothing Or Not ClientSocket.Connected = True Or (Connected = False And _SwallowTraffic = False)) Then
            Else

                Try
                    iteration = 1
                    Do While (iteration <= 100)
                        extBuffer = theBuffer
                        count = 0
                        If (readerSSL Is Nothing) Then
                            If (reader Is Nothing) Then hasdata = False Else hasdata = reader.CanRead
                        ElseIf (readerSSL Is Nothing) Then
                            hasdata = False
                        Else
                            hasdata = readerSSL.CanRead
                        End If

                        If (hasdata = False) Then
                        Else

                            If (TargetSocket Is Nothing) Then Connected = False Else Connected = TargetSocket.Connected
                            If (ClientSocket.Connected = False Or (Connected = False And _SwallowTraffic = False)) Then errDesc = "socket closed" : GoTo outstanding
                            Array.Resize(extBuffer, bSize)
                            If (readerSSL Is Nothing) Then
                                ' NetworkStream.Read would block for data, so the loop leaves as
                                ' soon as nothing is waiting.
                                If (reader.DataAvailable = False) Then Exit Do
                                count = reader.Read(extBuffer, 0, bSize)
                                ' errFLG becomes the FromTarget argument: True for target bytes,
                                ' False for client bytes.
                                errFLG = True
                            Else
                                ' Client bytes are tested on SSLUnderlying, which in plain mode is
                                ' the same raw stream.
                                If (SSLUnderlying.DataAvailable = False) Then Exit Do
                                count = readerSSL.Read(extBuffer, 0, bSize)
                                errFLG = False
                            End If

                            If (TargetSocket Is Nothing) Then Connected = False Else Connected = TargetSocket.Connected
                            If (ClientSocket.Connected = False Or (Connected = False And _SwallowTraffic = False)) Then errDesc = "socket closed" : GoTo outstanding


                            ' Appends to the running total, e.g. reads of 1460 and 500 bytes give
                            ' a tmpbuf of 1960 bytes and CheckBufferLen 1960.
                            If (count > 0) Then

                                theCount = tmpbuf.Length
                                Array.Resize(tmpbuf, theCount + count) 'Dimension
                                Array.Copy(extBuffer, 0, tmpbuf, theCount, count)
                                CheckBufferLen = tmpbuf.Length
                                checker = ""
                                ' Buffered mode: the new bytes join the carried remainder in
                                ' _BufferPlain, and everything up to and including the last
                                ' delimiter becomes one part. That part goes to ReadBytesBUFFERED
                                ' if throttling allows, and what follows the delimiter waits for
                                ' the next read.
                                If (_ForceBuffering = True) Then

                                    ' Its Checking for any new _BufferEmptyChar(s)


                                    Dim lowLeft As Long = _BufferPlain.Length
                                    Dim BufferStep1() As Byte = New Byte() {}
                                    Dim ByteSearch() As Byte = New Byte(0) {}
                                    Dim lowLoc As Long = 0
                                    Dim BufferFound() As Byte = New Byte() {}

                                    ' The delimiter configured for this connection, carriage
                                    ' return by default.
                                    ByteSearch(0) = _BufferEmptyChar


                                    If (tmpbuf.Length > 0) Then


                                        ' Lets Copy the remaining Buffer with the new data to process
                                        Array.Resize(_BufferPlain, _BufferPlain.Length + count)
                                        Array.Copy(extBuffer, 0, _BufferPlain, lowLeft, count)

                                        ' Lets start searching for the last _BufferEmptyChar
                                        '"RIGHT TO LEFT"
                                        lowLoc = PlainHelper.SearchByteArray(_BufferPlain, ByteSearch, _BufferPlain.Length - 1, _BufferPlain.Length, True)

                                        ' A Byte Char was found,
                                        If (lowLoc > 0) Then

                                            ' Example: _BufferPlain holding AB, CR, CD, CR, EF has
                                            ' its last CR at index 5, so BufferStep1 takes the six
                                            ' bytes up to it and EF stays behind. A delimiter
                                            ' found only at index 0 is not taken as found.
                                            Array.Resize(BufferStep1, lowLoc + 1)

                                            Array.Copy(_BufferPlain, 0, BufferStep1, 0, lowLoc + 1)

                                            checker = ""
                                            BufferFound = BufferStep1

                                            Dim responseData As String = ""
                                            Dim processTime As Long = 0
                                            Dim CanMore As Long = 0


                                            ' Whole seconds since the last buffered read event.
                                            Dim SecondsFromLast As Long = Math.Abs(DateDiff(DateInterval.Second, LastReadEvent, Now()))

                                            Dim allowMore As Boolean = False


                                            Dim notMore As Boolean = False

                                            Dim ClientIP As String = _ClientIP

                                            ' Threads of the whole process, compared with the
                                            ' limits in EneCache.
                                            Dim ActiveThreadCount As Long = Process.GetCurrentProcess().Threads.Count

                                            Dim WorkTime As Boolean = False

                                            Dim shortest As Long = 0
                                            Dim rand As Long = 0

                                            ' The first delimited part of a connection is always
                                            ' delivered at once.
                                            If (ReadEventWasCalled = False) Then

                                                allowMore = True
                                                SecondsFromLast = 0
                                                processTime = 0

                                            Else
                                                ' Spacing applies only in swallow mode; relayed
                                                ' connections deliver every part.
                                                If (_SwallowTraffic = True) Then

                                                    ' Under heavy load (MaxProcessThreads set and more
                                                    ' threads than 1.5 times MaxWorker, e.g. over 30 for
                                                    ' 20), the wait is the full interval plus a random
                                                    ' part bounded by it. Otherwise it is two thirds of
                                                    ' the interval plus a random part bounded by one
                                                    ' third.
                                                    If (EneCache.MaxProcessThreads > 0 And ActiveThreadCount > 0 And ActiveThreadCount > (EneCache.MaxWorker * 1.5)) Then
                                                        shortest = EneCache.ShortestUpdateIntervall
                                                        rand = PlainHelperThreadSafe.RandomNumberFromTo(EneCache.ShortestUpdateIntervall)
                                                    Else
                                                        shortest = EneCache.ShortestUpdateIntervall / 3 * 2
                                                        rand = PlainHelperThreadSafe.RandomNumberFromTo(EneCache.ShortestUpdateIntervall / 3)
                                                    End If
                                                    ' Example: an interval of 60 under normal load needs
                                                    ' more than 40 seconds plus the random part since
                                                    ' the last event.
                                                    If (SecondsFromLast > shortest + rand) Then WorkTime = True
                                                    ' After a handler answered notprocessed, 5 seconds
                                                    ' plus a random part is enough to retry.
                                                    If (WorkTime = False And WasNotProcessed = True) Then
                                                        If (SecondsFromLast > (5 + PlainHelperThreadSafe.RandomNumberFromTo(5))) Then
                                                            WorkTime = True
                                                        End If
                                                    End If
                                                    If (WorkTime = True) Then
                                                        allowMore = True
                                                        If (EneCache.Running_As_Thread = True) Then

                                                            ' Over the process thread limit, the part is held
                                                            ' back, the event is logged, and a restart value is
                                                            ' written to the registry.
                                                            If (EneCache.MaxProcessThreads > 0 And ActiveThreadCount > 0 And ActiveThreadCount > EneCache.MaxProcessThreads) Then
                                                                allowMore = False : notMore = True
                                                                If (EneCache.DoLog = True) Then PlainHelperThreadSafe.Logge("Max Threads reached, CurrentThreds: " & CStr(ActiveThreadCount), "")
                                                                PlainHelperThreadSafe.WriteEventLog("Max Threads reached: " & ActiveThreadCount & " of " & EneCache.MaxProcessThreads, "Selravio", EventLogEntryType.Information, 0)


                                                                PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Solar\restart", True, True) = "1"
                                                            Else
                                                                ' Start time of the cache's thread in seconds from
                                                                ' midnight, as stored in memory by EasyIniDatei; 0
                                                                ' or a missing value means no check.
                                                                responseData = EasyIniDatei.MemProperty("ThreadstartTime", EneCache.ThreadID)
                                                                If (responseData Is Nothing) Then responseData = ""
                                                                If (responseData = "0") Then responseData = ""
                                                                If (Not responseData = "") Then
                                                                    Err.Clear()
                                                                    processTime = CType(responseData, Long)
                                                                    If (Err.Number = 0) Then
                                                                        ' Example: a thread started at 36000 and now at
                                                                        ' 36200 gives 200, under 300, so the part is held
                                                                        ' back. Between 300 and 600 the earlier allowMore
                                                                        ' stays True.
                                                                        CanMore = Math.Abs(PlainHelper.SecondsFromMidnight - processTime)
                                                                        If (CanMore < 5 * 60) Then
                                                                            If (EneCache.DoLog = True) Then PlainHelperThreadSafe.Logge("Time did not pass the 300 seconds", "")
                                                                            allowMore = False : notMore = True
                                                                        ElseIf (CanMore > 10 * 60) Then
                                                                            If (EneCache.DoLog = True) Then PlainHelperThreadSafe.Logge("Time passed the 600 seconds", "")
                                                                            allowMore = True : notMore = False
                                                                        End If
                                                                    Else
                                                                        allowMore = True
                                                                    End If
                                                                End If
                                                            End If
                                                            If (notMore = True) Then allowMore = False
                                                        End If

                                                    Else
                                                        If (EneCache.DoLog = True) Then PlainHelperThreadSafe.Logge("Not enough time passed", "")
                                                    End If
                                                Else
                                                    allowMore = True
                                                    SecondsFromLast = 0
                                                    processTime = 0
                                                End If
                                            End If
                                            ' Only one event at a time per connection: Processing
                                            ' shows the cache is already in use.
                                            If (allowMore = True And notMore = False) Then

                                                checker = ""
                                                If (EneCache.Processing = False) Then
                                                    EneCache.Processing = True
                                                    WasNotProcessed = False
                                                    ' A GeoIP-blocked connection gets the notice and the
                                                    ' wait from BlockedSystem instead of any read event,
                                                    ' and the read returns at once.
                                                    If (EneCache.Blocked = True) Then

                                                        If (EneCache.DoLog = True) Then PlainHelperThreadSafe.Logge("This GW: " & EneCache.GW_LNGSerial & " is blocked", "")
                                                        Call BlockedSystem(_ClientIP, EneCache.GW_LNGSerial)
                                                        EneCache.Processing = False : GoTo outstanding


                                                    Else
                                                        If (EneCache.DoLog = True) Then PlainHelperThreadSafe.Logge("Raising Read Event for GW: " & EneCache.GW_LNGSerial, "")

                                                        If (EneCache.LogTraffic = True) Then

                                                            ' Per-IP text file under c:\logs, with each CR
                                                            ' written as CRLF so the parts show as lines.
                                                            System.IO.File.AppendAllText("c:\logs\" & ClientIP & ".txt", Replace(System.Text.Encoding.ASCII.GetString(BufferStep1), vbCr, vbCrLf) & vbCrLf, System.Text.Encoding.ASCII)
                                                        End If

                                                        ' BufferStep1 is ByRef, but the prefix removed from
                                                        ' _BufferPlain afterwards uses the length taken
                                                        ' before the event.
                                                        RaiseEvent ReadBytesBUFFERED(BufferStep1, ClientIP, _InPort, _TargetHost, _TargetPort, Threading.Thread.CurrentThread.ManagedThreadId, errFLG, checker, EneCache)
                                                    End If

                                                    ' A handler answer of notprocessed keeps the part in
                                                    ' _BufferPlain, so it is offered again, together
                                                    ' with anything newer, on a later read.
                                                    If (checker = "notprocessed") Then WasNotProcessed = True
                                                    LastReadEvent = Now()
                                                    ReadEventWasCalled = True
                                                    EneCache.Processing = False
                                                Else
                                                    ' Busy or held back: wait, then keep the data
                                                    ' buffered by treating it as not processed.
                                                    System.Threading.Thread.Sleep(555)
                                                    checker = "notprocessed"
                                                End If

                                            Else
                                                System.Threading.Thread.Sleep(555)
                                                checker = "notprocessed"
                                            End If

                                            ' Drops the delivered part and keeps only the bytes
                                            ' after it, e.g. EF in the earlier example.
                                            If (Not checker = "notprocessed") Then
                                                Dim dummy() As Byte = New Byte() {}
                                                If (BufferFound.Length < _BufferPlain.Length) Then
                                                    Array.Resize(dummy, _BufferPlain.Length - BufferFound.Length)
                                                    Array.Copy(_BufferPlain, BufferFound.Length, dummy, 0, _BufferPlain.Length - BufferFound.Length)
                                                End If
                                                _BufferPlain = dummy
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Unbuffered: tmpbuf holds everything read in this call so
                                    ' far, so with several reads the handler sees the earlier
                                    ' bytes again. A replaced array is what OutputBuffer returns.
                                    RaiseEvent ReadBytes(tmpbuf, _ClientIP, _InPort, _TargetHost, _TargetPort, Threading.Thread.CurrentThread.ManagedThreadId, errFLG, checker)
                                End If

                                ' A handler answer of true closes both sockets; the next pass then
                                ' finds the client closed and returns.
                                If (checker = "true") Then
                                    checker = ""
                                    Try
                                        ClientSocket.Close()
                                    Catch ex As Exception

                                    End Try

                                    If (TargetSocket Is Nothing) Then Connected = False Else Connected = TargetSocket.Connected
                                    If (Connected = True) Then
                                        Try
                                            TargetSocket.Close()
                                        Catch ex As Exception

                                        End Try
                                    End If

                                    Try
                                        GoTo continueLoop
                                    Catch ex As Exception
                                        GoTo continueLoop
                                    End Try
                                End If

                                ' The caller forwards OutputBuffer, which in buffered mode is
                                ' still the whole read, not only the delivered part.
                                OutputBuffer = tmpbuf


                                header = ""
                                header = System.Text.ASCIIEncoding.ASCII.GetString(tmpbuf)

                                ' A read ending in a blank line, e.g. a GET without a body, is
                                ' taken as complete.
                                If (Right(header, 4) = vbCrLf & vbCrLf) Then
                                    GotCRLF = True
                                    GoTo outstanding
                                End If

                                ' Content-Length is parsed once per call, from the first read that
                                ' contains it.
                                If (ContLength = 0 And InStr(LCase(header), "content-length") > 0) Then
                                    If (ContLength = 0) Then ContLength = ContentLength(header)
                                End If

                                If (ContLength > 0) And (contLoadOrDefault = 0) Then

                                    Dim seek As Byte() = System.Text.Encoding.ASCII.GetBytes(vbCrLf & vbCrLf)
                                    contLoadOrDefault = PlainHelper.SearchByteArray(tmpbuf, seek)

                                    If (contLoadOrDefault > 0) Then
                                        ' The search gives the index of the first CR of the blank
                                        ' line, and adding 3 gives the index of its last LF.
                                        contLoadOrDefault = contLoadOrDefault + 3
                                    End If

                                End If
                                If (ContLength > 0) And (contLoadOrDefault > 0) And (TotalExpected = 0) Then
                                    ' Example: a blank line at index 96 gives 99, and with
                                    ' Content-Length 10 the total is 110, the byte count of header
                                    ' plus body.
                                    TotalExpected = contLoadOrDefault + ContLength + 1
                                End If


                            End If
                        End If
continueLoop:
                        ' Stops once at least the expected total has arrived, e.g. 110 or more
                        ' bytes.
                        If (CheckBufferLen > 0 And TotalExpected > 0) Then
                            If (CheckBufferLen > TotalExpected - 1) Then
                                GoTo outstanding
                            End If
                        End If
                        If (SSLshared.DoEnd = True) Then GoTo outstanding
                        iteration = iteration + 1
                    Loop
                Catch ex As Exception
                    ' A failure is logged and both the output and the buffered remainder are
                    ' dropped, while the count read so far is still returned.
                    errDesc = ex.Message
                    PlainHelper.WriteEventLog("ReadBuffer Exception: " & errDesc, "Selravio", EventLogEntryType.Information, 0)

                    Try
                        Array.Resize(OutputBuffer, 0)
                        Array.Resize(_BufferPlain, 0)
                    Catch ex1 As Exception

                    End Try
                End Try
            End If
outstanding:
            Return CheckBufferLen

        End Function
        ''' <summary>
        ''' TLS counterpart of ReadBufferPlain: readerSSL is the client's SslStream and reader the
        ''' target stream, with the same 100-pass loop, completion tests and socket checks. Buffered
        ''' parts go to ReadBytes rather than ReadBytesBUFFERED, with no throttling. With the Gen2
        ''' intent no read event is raised; Gen2 text is read until its body is complete and raised
        ''' as Gen2Data, and any other text closes the connection. The Catch keeps the buffers and
        ''' logs nothing.
        ''' </summary>
        Private Function ReadBufferSSL(ByRef readerSSL As SslStream, ByRef reader As NetworkStream, ByRef OutputBuffer() As Byte, Optional ByVal bSize As Integer = 8192, Optional ByRef GotCRLF As Boolean = False) As Integer

            Dim count As Integer
            Dim hasdata As Boolean
            Dim ContLength As Long = 0
            Dim contLoadOrDefault As Integer = 0
            Dim theBuffer() As Byte = New Byte(bSize) {}
            Dim theCount As Integer = 0
            Dim extBuffer() As Byte = New Byte(bSize) {}
            Dim header As String = ""
            Dim errDesc As String = ""
            Dim iteration As Integer = 0
            Dim TotalExpected As Long = 0
            Dim tmpbuf() As Byte = New Byte() {}

            Dim errFLG As Boolean = False

            Dim checker As String = ""

            Dim Connected As Boolean = False

            If (TargetSocket Is Nothing) Then
                Connected = False
            Else
                Connected = TargetSocket.Connected
            End If

            Dim CheckBufferLen As Integer = 0
            Array.Resize(OutputBuffer, 0)
            Array.Resize(tmpbuf, 0)
            GotCRLF = False
            If (bSize < 1) Then bSize = 8192
            ' Same precedence as in ReadBufferPlain: both streams Nothing, the client gone, or the
            ' target gone outside swallow mode.
            If (reader Is Nothing And readerSSL Is Nothing Or Not ClientSocket.Connected = True Or (Connected = False And _SwallowTraffic = False)) Then
            Else

                Try
                    iteration = 1
                    Do While (iteration <= 100)
                        extBuffer = theBuffer
                        count = 0
                        If (readerSSL Is Nothing) Then
                            hasdata = reader.CanRead
                        Else
                            hasdata = readerSSL.CanRead
                        End If

                        If (hasdata = False) Then
                        Else

                            If (TargetSocket Is Nothing) Then Connected = False Else Connected = TargetSocket.Connected
                            If (ClientSocket.Connected = False Or (Connected = False And _SwallowTraffic = False)) Then errDesc = "socket closed" : GoTo outstanding
                            Array.Resize(extBuffer, bSize)
                            If (readerSSL Is Nothing) Then
                                If (reader.DataAvailable = False) Then Exit Do
                                count = reader.Read(extBuffer, 0, bSize)
                                errFLG = True
                            Else
                                ' SslStream has no DataAvailable, so the raw stream underneath is
                                ' tested instead.
                                If (SSLUnderlying.DataAvailable = False) Then Exit Do
                                count = readerSSL.Read(extBuffer, 0, bSize)
                                errFLG = False
                            End If

                            If (TargetSocket Is Nothing) Then Connected = False Else Connected = TargetSocket.Connected
                            If (ClientSocket.Connected = False Or (Connected = False And _SwallowTraffic = False)) Then errDesc = "socket closed" : GoTo outstanding


                            If (count > 0) Then

                                theCount = tmpbuf.Length
                                Array.Resize(tmpbuf, theCount + count) 'Dimension
                                Array.Copy(extBuffer, 0, tmpbuf, theCount, count)
                                CheckBufferLen = tmpbuf.Length
                                checker = ""
                                ' Same delimiter cut as in ReadBufferPlain, over _BufferSSL.
                                If (_ForceBuffering = True) Then
                                    ' Its Checking for any new _BufferEmptyChar(s)


                                    Dim lowLeft As Long = _BufferSSL.Length
                                    Dim BufferStep1() As Byte = New Byte() {}
                                    Dim ByteSearch() As Byte = New Byte(0) {}
                                    Dim lowLoc As Long = 0
                                    Dim BufferFound() As Byte = New Byte() {}

                                    ByteSearch(0) = _BufferEmptyChar


                                    If (tmpbuf.Length > 0) Then


                                        ' Lets Copy the remaining Buffer with the new data to process
                                        Array.Resize(_BufferSSL, _BufferSSL.Length + count)
                                        Array.Copy(extBuffer, 0, _BufferSSL, lowLeft, count)

                                        ' Lets start searching for the last _BufferEmptyChar
                                        '"RIGHT TO LEFT"
                                        lowLoc = PlainHelper.SearchByteArray(_BufferSSL, ByteSearch, _BufferSSL.Length - 1, _BufferSSL.Length, True)

                                        ' A Byte Char was found,
                                        If (lowLoc > 0) Then

                                            Array.Resize(BufferStep1, lowLoc + 1)

                                            Array.Copy(_BufferSSL, 0, BufferStep1, 0, lowLoc + 1)

                                            checker = ""
                                            BufferFound = BufferStep1


                                            ' With the Gen2 intent no event is raised and checker
                                            ' stays empty, so the part is dropped from _BufferSSL
                                            ' unseen.
                                            If (Trim(LCase(_Intent)) <> "enecsys_gen2") Then


                                                RaiseEvent ReadBytes(BufferStep1, _ClientIP, _InPort, _TargetHost, _TargetPort, Threading.Thread.CurrentThread.ManagedThreadId, errFLG, checker)
                                            End If
                                            If (Not checker = "notprocessed") Then
                                                Dim dummy() As Byte = New Byte() {}
                                                If (BufferFound.Length < _BufferSSL.Length) Then
                                                    Array.Resize(dummy, _BufferSSL.Length - BufferFound.Length)
                                                    Array.Copy(_BufferSSL, BufferFound.Length, dummy, 0, _BufferSSL.Length - BufferFound.Length)
                                                End If
                                                _BufferSSL = dummy
                                            End If
                                        End If
                                    End If
                                Else
                                    If (Trim(LCase(_Intent)) <> "enecsys_gen2") Then
                                        RaiseEvent ReadBytes(tmpbuf, _ClientIP, _InPort, _TargetHost, _TargetPort, Threading.Thread.CurrentThread.ManagedThreadId, errFLG, checker)
                                    End If
                                End If

                                ' A handler answer of true closes both sockets, and the next pass
                                ' returns.
                                If (checker = "true") Then
                                    checker = ""
                                    Try
                                        If (ClientSocket Is Nothing) Then
                                        Else
                                            ClientSocket.Close()
                                        End If

                                    Catch ex As Exception

                                    End Try

                                    Try
                                        If (TargetSocket Is Nothing) Then
                                        Else
                                            TargetSocket.Close()
                                        End If

                                    Catch ex As Exception

                                    End Try

                                    Try
                                        GoTo continueLoop
                                    Catch ex As Exception
                                        GoTo continueLoop
                                    End Try
                                End If

                                OutputBuffer = tmpbuf


                                header = ""
                                header = System.Text.ASCIIEncoding.ASCII.GetString(tmpbuf)


                                ' Gen2 intent only: parses the read as text, completes its body if
                                ' needed, and raises Gen2Data for inverter reports.
                                If (Not Trim(_Intent) = "") Then
                                    If (Trim(LCase(_Intent)) = "enecsys_gen2") Then
                                        Dim NB As String = Trim(LCase(header))
                                        If (NB Is Nothing) Then
                                        Else
                                            If (Not NB = "") Then
                                                If (NB.Length > 10) Then

                                                    ' Text IsStringEnecsys rejects sets StopProcessing,
                                                    ' which closes the connection.
                                                    If (IsStringEnecsys(NB)) Then
                                                        Dim lcntLen As Long = 0
                                                        ' lcntLen is the header length including its blank
                                                        ' line, or 0 when the blank line has not arrived.
                                                        Dim CLength As Long = ExtractContentLength(NB, lcntLen)
                                                        ' Example: a 120-character header and Content-Length
                                                        ' 500, with 300 characters read so far, leave 180 of
                                                        ' 500, so more is read.
                                                        If (CLength > 0 And NB.Length - lcntLen < CLength And lcntLen > 0) Then
                                                            ' wir erwarten mehr Daten im Netstream
                                                            Dim addbuffer() As Byte = New Byte(bSize) {}
                                                            Dim addcount As Integer = 0
                                                            Dim addcurrentCount As Long = 0
                                                            Dim addi As Integer = 0
                                                            ' A short pause lets the rest of the body reach the
                                                            ' socket before reading.
                                                            System.Threading.Thread.Sleep(44)
                                                            For addi = 1 To 100
                                                                If (CLength > 0 And NB.Length - lcntLen < CLength) Then
                                                                    addcount = 0
                                                                    Array.Resize(addbuffer, 0)
                                                                    Array.Resize(addbuffer, bSize)
                                                                    If (readerSSL Is Nothing) Then
                                                                        If (reader.DataAvailable = True) Then
                                                                            addcount = reader.Read(addbuffer, 0, bSize)
                                                                            errFLG = True
                                                                        End If
                                                                    Else
                                                                        ' This SSL read does not check DataAvailable and
                                                                        ' relies on the 10 ms read timeout from doSSL; a
                                                                        ' timeout throws into the Catch, which returns what
                                                                        ' is in OutputBuffer.
                                                                        addcount = readerSSL.Read(addbuffer, 0, bSize)
                                                                        errFLG = False
                                                                    End If

                                                                    If (addcount > 0) Then
                                                                        addcurrentCount = tmpbuf.Length
                                                                        Array.Resize(tmpbuf, addcurrentCount + addcount) 'Dimension
                                                                        Array.Copy(addbuffer, 0, tmpbuf, addcurrentCount, addcount)
                                                                        OutputBuffer = tmpbuf
                                                                        CheckBufferLen = tmpbuf.Length
                                                                        header = System.Text.ASCIIEncoding.ASCII.GetString(tmpbuf)
                                                                        NB = Trim(LCase(header))
                                                                        ' Stops as soon as the body has at least the
                                                                        ' announced length.
                                                                        If (NB.Length - lcntLen = CLength Or NB.Length - lcntLen > CLength) Then Exit For

                                                                    End If
                                                                Else
                                                                    Exit For
                                                                End If
                                                            Next
                                                        End If

                                                        ' Only text containing inverterreport and both
                                                        ' square brackets is forwarded.
                                                        If (InStr(LCase(NB), LCase("inverterreport")) > 0) Then
                                                            If (InStr(LCase(NB), "[") > 0) And (InStr(LCase(NB), "]") > 0) Then
                                                                If ((Trim(LastChecker) = "") Or (Not Trim(LastChecker) = Trim(NB))) Then

                                                                    ' NB is the trimmed lower-case text, so handlers
                                                                    ' receive it lower-cased; tmpbuf keeps the original
                                                                    ' bytes.
                                                                    RaiseEvent Gen2Data(NB, tmpbuf, lcntLen, _ClientIP)
                                                                    LastChecker = NB
                                                                End If
                                                            End If

                                                        End If
                                                    Else

                                                        StopProcessing = True

                                                    End If
                                                End If

                                            End If
                                        End If
                                    End If
                                End If

                                ' Closes both sockets; the next pass then finds the client closed
                                ' and returns.
                                If (StopProcessing = True) Then
                                    checker = ""
                                    Try
                                        If (ClientSocket Is Nothing) Then
                                        Else
                                            ClientSocket.Close()
                                        End If

                                    Catch ex As Exception

                                    End Try

                                    Try
                                        If (TargetSocket Is Nothing) Then
                                        Else
                                            TargetSocket.Close()
                                        End If

                                    Catch ex As Exception

                                    End Try

                                    Try
                                        GoTo continueLoop
                                    Catch ex As Exception
                                        GoTo continueLoop
                                    End Try

                                End If

                                ' Same completion tests as in ReadBufferPlain.
                                If (Right(header, 4) = vbCrLf & vbCrLf) Then
                                    GotCRLF = True
                                    GoTo outstanding
                                End If

                                If (ContLength = 0 And InStr(LCase(header), "content-length") > 0) Then
                                    If (ContLength = 0) Then ContLength = ContentLength(header)
                                End If

                                If (ContLength > 0) And (contLoadOrDefault = 0) Then

                                    Dim seek As Byte() = System.Text.Encoding.ASCII.GetBytes(vbCrLf & vbCrLf)
                                    contLoadOrDefault = PlainHelper.SearchByteArray(tmpbuf, seek)

                                    If (contLoadOrDefault > 0) Then
                                        contLoadOrDefault = contLoadOrDefault + 3
                                    End If

                                End If
                                If (ContLength > 0) And (contLoadOrDefault > 0) And (TotalExpected = 0) Then
                                    TotalExpected = contLoadOrDefault + ContLength + 1
                                End If


                            End If
                        End If
continueLoop:
                        If (CheckBufferLen > 0 And TotalExpected > 0) Then
                            If (CheckBufferLen > TotalExpected - 1) Then
                                GoTo outstanding
                            End If
                        End If
                        If (SSLshared.DoEnd = True) Then GoTo outstanding
                        iteration = iteration + 1
                    Loop
                Catch ex As Exception
                    ' A timed-out SSL read ends up here, and the count gathered so far is
                    ' returned.
                    errDesc = ex.Message
                End Try
            End If
outstanding:
            Return CheckBufferLen

        End Function
        ''' <summary>
        ''' True for trimmed lower-case text longer than 10 characters that contains none of eight
        ''' fixed substrings, among them get / and autodiscover. There is no positive marker, so
        ''' e.g. a POST to any other path passes.
        ''' </summary>
        Private Function IsStringEnecsys(ByRef TestString As String) As Boolean
            On Error Resume Next

            Dim IsIt As String = TestString
            Dim done As Boolean = False

            ' TestString is ByRef, so a Nothing argument comes back as an empty string.
            If (TestString Is Nothing) Then TestString = ""
            IsIt = Trim(LCase(TestString))

            If (Not IsIt = "") Then
                If (IsIt.Length > 10) Then


                    If (InStr(IsIt, "exchange") = 0 And InStr(IsIt, "android") = 0 And InStr(IsIt, "get /") = 0 And InStr(IsIt, "autodiscover") = 0) Then
                        If (InStr(IsIt, "activesync") = 0 And InStr(IsIt, "vnd.ms-sync.wbxml") = 0) Then

                            If (InStr(IsIt, "/ews/") = 0 And InStr(IsIt, "exchange.asmx") = 0) Then
                                done = True
                            End If

                        End If
                    End If

                End If
            End If
            Err.Clear()
            Return done
        End Function
        ''' <summary>
        ''' Relay loop for plain and swallow connections. Each pass sleeps 5 ms and reads one side:
        ''' the client when it is the client's turn or client bytes wait, otherwise the target.
        ''' Client bytes go to the target and hand the turn to the target, and target bytes go to
        ''' the client and hand it back. currentBufferTimeOut grows with each pass and with time
        ''' since the last transfer; past the shared no-activity limit everything is closed, and
        ''' each further second of idleness raises Idle. In swallow mode nothing is forwarded; a
        ''' fixed payload is written to the client at the first empty read and then at most about
        ''' once a minute.
        ''' </summary>
        Private Sub DoChat(ByRef ClientSTR As NetworkStream, ByRef TargetSTR As NetworkStream)

            ' Time of the last forwarded transfer. Only forwarding updates it, so in swallow mode
            ' it stays at the loop's start, and the connection ends once the no-activity limit has
            ' passed since then.
            Dim cSTRLastRWD As Date = Now()

            ' Idle count at the last write supplied by Idle, passed to Idle as LastIdleTime and
            ' reset to 0 by real traffic.
            Dim sPending As Long = 0

            Dim TimePassed As Long = 0
            Dim currentBufferTimeOut As Long = 0

            Dim passedTime As Long = 0

            ' Swallow mode: -1 until the first empty read sends the payload, then counts passes
            ' toward the next send.
            Dim NextProcessCount As Long = -1

            ' Seconds from midnight at the last payload send; a new send needs a difference of
            ' more than 60 seconds.
            Dim LastSent2Midnight As Long = 0

            Dim SleepCount As Integer = 5

            Dim idleBuffer() As Byte = New Byte() {}
            ' Set by Idle handlers: True writes their bytes to the target, False to the client.
            Dim WriteFromRevDirection As Boolean = False

            Dim receiveCount As Integer = 0
            Dim receiveCount2 As Integer = 0

            Dim theBuffer() As Byte = New Byte() {}
            Dim WasComplete As Boolean = False

            Dim SecondsFromLast As Long = 0
            Dim CurrentSeconds As Long = 0
            ' Turn flag: True means the client is read next, False the target.
            Dim allowTxt As Boolean = True

            ' Fixed ASCII payload ending in CR, written to swallow-mode clients.
            Dim delayedBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes("0E0000000000cgAD83" & vbCr)

            Dim string2Classify As String = ""


            Dim loadByte() As Byte = New Byte() {}
            Dim loadStr As String = ""

            Dim isConnected As Boolean = False

            ' Relaying needs both streams unless swallowing, where the target stream is Nothing.
            If (ClientSTR Is Nothing Or TargetSTR Is Nothing) And _SwallowTraffic = False Then

            Else
                If (_SwallowTraffic = True) Then allowTxt = True

                If (TargetSocket Is Nothing Or TargetSTR Is Nothing) Then
                    isConnected = False
                Else
                    isConnected = TargetSocket.Connected
                End If

                Try
                    ' Runs until DoEnd, while the client is connected and either the target is
                    ' connected or the connection swallows.
                    While (ClientSocket.Connected = True And isConnected = True And SSLshared.DoEnd = False) Or (ClientSocket.Connected = True And _SwallowTraffic = True And SSLshared.DoEnd = False)
                        receiveCount = 0
                        receiveCount2 = 0
                        Call Threading.Thread.Sleep(SleepCount)
                        ' Each pass adds its sleep to the idle count, e.g. 200 idle passes add
                        ' about 1000.
                        currentBufferTimeOut = currentBufferTimeOut + SleepCount

                        If (TargetSocket Is Nothing Or TargetSTR Is Nothing) Then
                            isConnected = False
                        Else
                            isConnected = TargetSocket.Connected
                        End If

                        If (ClientSocket.Connected = True And (isConnected = True Or _SwallowTraffic = True)) Then
                            Try

                                If (_SwallowTraffic = True) Then
                                    allowTxt = True
                                Else
                                    ' If it is the client's turn but no client bytes wait, the
                                    ' turn goes to the target; if it is the target's turn and
                                    ' nothing waits there, it comes back to the client.
                                    If (allowTxt = True And SSLUnderlying.DataAvailable = False) Then allowTxt = False
                                    If (allowTxt = False And TargetSTR.DataAvailable = False) Then allowTxt = True
                                End If

                            Catch ex As Exception
                                If (Trim(string2Classify) = "") Then string2Classify = ex.Message
                            End Try

                            Try
                                ' Client bytes that are already waiting are read even on the
                                ' target's turn.
                                If (ClientSTR.CanRead = True And (allowTxt = True Or SSLUnderlying.DataAvailable = True)) Then
                                    receiveCount = 0
                                    ' A short wait lets more of the client's bytes arrive before
                                    ' the read; swallow mode waits longer.
                                    Call Threading.Thread.Sleep(9)
                                    If (_SwallowTraffic = True) Then Call Threading.Thread.Sleep(90)

                                    If (ClientSTR Is Nothing) Then
                                    Else
                                        ' The client stream is passed as the first stream, so the
                                        ' read reports FromTarget as False.
                                        receiveCount = ReadBufferPlain(ClientSTR, Nothing, theBuffer, ClientSocket.ReceiveBufferSize, WasComplete)
                                        If (receiveCount > 0) Then

                                            ' In swallow mode every successful read also counts
                                            ' toward the periodic payload, which needs more than
                                            ' 60 counted passes and more than 60 seconds since the
                                            ' last send.
                                            If (_SwallowTraffic = True) Then
                                                NextProcessCount = NextProcessCount + 1
                                                If (NextProcessCount > 60) Then
                                                    CurrentSeconds = PlainHelper.SecondsFromMidnight()
                                                    If (Math.Abs(CurrentSeconds - LastSent2Midnight)) > 60 Then

                                                        NextProcessCount = 0
                                                        loadByte = delayedBuffer
                                                        Try
                                                            If (ClientSTR Is Nothing) Then
                                                            Else
                                                                If (ClientSTR.CanWrite = True) Then
                                                                    Call writeBufferPlain(ClientSTR, Nothing, loadByte, ClientSocket.SendBufferSize)
                                                                    ClientSTR.Flush()
                                                                End If
                                                            End If
                                                        Catch incom As Exception
                                                            loadStr = incom.Message
                                                            If (Trim(string2Classify) = "") Then string2Classify = loadStr
                                                        End Try
                                                        Array.Resize(loadByte, 0)
                                                        LastSent2Midnight = CurrentSeconds
                                                    End If
                                                End If
                                            End If
                                        Else
                                            If (_SwallowTraffic = True) Then
                                                ' The first empty read of a swallow connection sends
                                                ' the payload at once.
                                                If (NextProcessCount = -1) Then
                                                    'just began ReadTimeout
                                                    NextProcessCount = NextProcessCount + 1
                                                    loadByte = delayedBuffer
                                                    Try
                                                        If (ClientSTR Is Nothing) Then
                                                        Else
                                                            If (ClientSTR.CanWrite = True) Then
                                                                Call writeBufferPlain(ClientSTR, Nothing, loadByte, ClientSocket.SendBufferSize)
                                                                ClientSTR.Flush()
                                                            End If
                                                        End If
                                                    Catch incom As Exception
                                                        loadStr = incom.Message
                                                    End Try
                                                    Array.Resize(loadByte, 0)
                                                    LastSent2Midnight = PlainHelper.SecondsFromMidnight()

                                                Else
                                                    NextProcessCount = NextProcessCount + 1
                                                    If (NextProcessCount > 60) Then
                                                        CurrentSeconds = PlainHelper.SecondsFromMidnight()
                                                        If (Math.Abs(CurrentSeconds - LastSent2Midnight)) > 60 Then

                                                            NextProcessCount = 0
                                                            loadByte = delayedBuffer
                                                            Try
                                                                If (ClientSTR Is Nothing) Then
                                                                Else
                                                                    If (ClientSTR.CanWrite = True) Then
                                                                        Call writeBufferPlain(ClientSTR, Nothing, loadByte, ClientSocket.SendBufferSize)
                                                                        ClientSTR.Flush()
                                                                    End If
                                                                End If
                                                            Catch incom As Exception
                                                            End Try
                                                            Array.Resize(loadByte, 0)
                                                            LastSent2Midnight = CurrentSeconds
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If


                                Else
                                    ' Target side of a relayed connection, read when it is the
                                    ' target's turn or target bytes wait.
                                    If (_SwallowTraffic = False) Then
                                        If (TargetSocket Is Nothing Or TargetSTR Is Nothing) Then

                                        Else
                                            If (TargetSTR.CanRead = True And (allowTxt = False Or TargetSTR.DataAvailable = True)) Then
                                                receiveCount2 = 0
                                                Call Threading.Thread.Sleep(9)
                                                If (TargetSTR Is Nothing) Then
                                                Else
                                                    ' The target stream is passed as the second stream,
                                                    ' so the read reports FromTarget as True.
                                                    receiveCount2 = ReadBufferPlain(Nothing, TargetSTR, loadByte, TargetSocket.ReceiveBufferSize, WasComplete)
                                                End If

                                            End If
                                        End If

                                    Else

                                        ' Swallow passes with nothing from the client still count
                                        ' toward the periodic payload.
                                        NextProcessCount = NextProcessCount + 1
                                        If (NextProcessCount > 60) Then
                                            CurrentSeconds = PlainHelper.SecondsFromMidnight()
                                            If (Math.Abs(CurrentSeconds - LastSent2Midnight)) > 60 Then

                                                NextProcessCount = 0
                                                loadByte = delayedBuffer
                                                Try
                                                    If (ClientSTR Is Nothing) Then
                                                    Else
                                                        If (ClientSTR.CanWrite = True) Then
                                                            Call writeBufferPlain(ClientSTR, Nothing, loadByte, ClientSocket.SendBufferSize)
                                                            ClientSTR.Flush()
                                                        End If
                                                    End If
                                                Catch incom As Exception
                                                End Try
                                                Array.Resize(loadByte, 0)
                                                LastSent2Midnight = CurrentSeconds
                                            End If
                                        End If

                                        ' TargetSTR is Nothing in swallow mode, so this read is
                                        ' skipped there.
                                        If (TargetSocket Is Nothing Or TargetSTR Is Nothing) Then

                                        Else
                                            If (TargetSTR.CanRead = True And (allowTxt = False Or TargetSTR.DataAvailable = True)) Then
                                                receiveCount2 = 0
                                                Call Threading.Thread.Sleep(9)
                                                receiveCount2 = ReadBufferPlain(Nothing, TargetSTR, loadByte, TargetSocket.ReceiveBufferSize, WasComplete)

                                            End If

                                        End If
                                    End If

                                End If
                            Catch incm As Exception
                                If (Trim(string2Classify) = "") Then string2Classify = incm.Message
                            End Try

                        Else
                            receiveCount2 = 0
                            receiveCount = 0
                        End If


                        ' Forwarding client bytes happens only outside swallow mode.
                        If (receiveCount > 0) Then

                            If (TargetSocket Is Nothing Or TargetSTR Is Nothing) Then
                                isConnected = False
                            Else
                                isConnected = TargetSocket.Connected
                            End If
                            ' In swallow mode the read is discarded and the idle count set to
                            ' 9999, which closes the connection at the next check whenever the
                            ' no-activity limit is below that.
                            If (isConnected = True Or allowTxt = True Or SSLUnderlying.DataAvailable = True) And (_SwallowTraffic = False) Then


                                currentBufferTimeOut = 0
                                sPending = 0
                                passedTime = 0

                                cSTRLastRWD = Now()
                                Call Threading.Thread.Sleep(9)

                                If (TargetSTR Is Nothing) Then
                                Else
                                    ' writeBufferPlain consumes theBuffer, leaving it empty for
                                    ' the next read.
                                    Call writeBufferPlain(Nothing, TargetSTR, theBuffer, TargetSocket.SendBufferSize)
                                End If
                                If (TargetSTR Is Nothing) Then
                                Else
                                    TargetSTR.Flush()
                                End If

                                ' After sending to the target, the target gets the next turn to
                                ' answer.
                                allowTxt = False

                            Else
                                receiveCount = 0
                                Array.Resize(theBuffer, 0)
                                currentBufferTimeOut = 9999
                            End If
                        ElseIf (receiveCount2 > 0) Then
                            ' Target bytes are written to the client only while it is still
                            ' connected.
                            If (ClientSocket.Connected = True) Then


                                currentBufferTimeOut = 0
                                sPending = 0
                                passedTime = 0

                                cSTRLastRWD = Now()
                                Call Threading.Thread.Sleep(9)

                                If (ClientSTR Is Nothing) Then
                                Else
                                    Call writeBufferPlain(ClientSTR, Nothing, loadByte, ClientSocket.SendBufferSize)
                                End If
                                If (ClientSTR Is Nothing) Then
                                Else
                                    ClientSTR.Flush()
                                End If
                                Array.Resize(loadByte, 0)
                                ' After the answer reaches the client, the client gets the next
                                ' turn.
                                allowTxt = True

                            Else
                                receiveCount2 = 0
                                Array.Resize(loadByte, 0)
                                currentBufferTimeOut = 9999
                            End If
                        End If


                        If (TargetSocket Is Nothing Or TargetSTR Is Nothing) Then
                            ' Swallow mode counts as connected without a target.
                            If (_SwallowTraffic = True) Then isConnected = True Else isConnected = False
                        Else
                            If (_SwallowTraffic = True) Then isConnected = True Else isConnected = TargetSocket.Connected
                        End If


                        ' A closed side sets the idle count to 9999.
                        If (ClientSocket.Connected = False Or isConnected = False) Then currentBufferTimeOut = 9999

                        If (SSLshared.DoEnd = True) Then
                            currentBufferTimeOut = 9999
                        End If

                        ' Only the milliseconds part of the elapsed time, 0 to 999; whole seconds
                        ' come from SecondsFromLast.
                        TimePassed = Math.Abs(Now().Subtract(cSTRLastRWD).Milliseconds)
                        ' Example: 2.4 seconds since the last transfer give about 400 and 2 here,
                        ' so the idle count becomes at least 2000.
                        SecondsFromLast = Math.Abs(DateDiff(DateInterval.Second, Now(), cSTRLastRWD))

                        ' The idle count becomes at least the real time since the last transfer,
                        ' whichever is larger.
                        If (TimePassed > currentBufferTimeOut) Then currentBufferTimeOut = TimePassed
                        If (SecondsFromLast * 1000 > currentBufferTimeOut) Then currentBufferTimeOut = SecondsFromLast * 1000

                        ' Raises the shared limit for every connection when this one's forced
                        ' value is larger, e.g. 120 s against 60000 ms gives 120000; it is never
                        ' lowered here. DoNotWrite2Registry is set only around this assignment.
                        If (_ForcedNoActivityTimeoutSEC * 1000 > SSLshared.NoActivityTimeOut) Then
                            SSLshared.DoNotWrite2Registry = True
                            SSLshared.NoActivityTimeOut = _ForcedNoActivityTimeoutSEC * 1000
                            SSLshared.DoNotWrite2Registry = False
                        End If

                        ' A limit below one second is replaced by 10 seconds.
                        If (SSLshared.NoActivityTimeOut < 1000) Then SSLshared.NoActivityTimeOut = 10 * 1000


                        ' No-activity timeout checker
                        If (currentBufferTimeOut > SSLshared.NoActivityTimeOut) Then

                            ' A last second for outstanding bytes before everything is closed.
                            Call Threading.Thread.Sleep(999)

                            Try
                                If (ClientSTR Is Nothing) Then
                                Else
                                    ClientSTR.Flush()
                                    ClientSTR.Close()
                                End If
                            Catch ex As Exception
                                If (Trim(string2Classify) = "") Then string2Classify = ex.Message
                            End Try

                            Try
                                If (SSLUnderlying Is Nothing) Then
                                Else
                                    SSLUnderlying.Flush()
                                    SSLUnderlying.Close()
                                End If
                            Catch ex As Exception
                                If (Trim(string2Classify) = "") Then string2Classify = ex.Message
                            End Try

                            ' The target stream is closed in both modes; the branches differ only
                            ' in where the Try sits.
                            If (_SwallowTraffic = False) Then
                                Try
                                    If (TargetSTR Is Nothing) Then
                                    Else
                                        TargetSTR.Flush()
                                        TargetSTR.Close()
                                    End If

                                Catch ex As Exception
                                    If (Trim(string2Classify) = "") Then string2Classify = ex.Message
                                End Try
                            Else
                                If (TargetSTR Is Nothing) Then
                                Else
                                    Try
                                        TargetSTR.Flush()
                                        TargetSTR.Close()
                                    Catch ex As Exception
                                        If (Trim(string2Classify) = "") Then string2Classify = ex.Message
                                    End Try
                                End If

                            End If


                            Try
                                If (ClientSocket Is Nothing) Then
                                Else
                                    ClientSocket.Close()
                                End If
                            Catch ex As Exception
                                If (Trim(string2Classify) = "") Then string2Classify = ex.Message
                            End Try

                            If (_SwallowTraffic = True) Then
                                ' necessary to avoid blocking
                                Exit While
                            End If

                            ' Relay mode also closes the target socket and leaves the method
                            ' directly.
                            If (TargetSocket Is Nothing) Then
                            Else
                                Try
                                    TargetSocket.Close()
                                Catch ex As Exception
                                    If (Trim(string2Classify) = "") Then string2Classify = ex.Message
                                End Try
                            End If

                            Exit Sub

                        End If
                        Try
                            ' And binds tighter than Or: Idle is raised when the count first
                            ' exceeds one second, then whenever it has moved more than a second
                            ' from the last raise, e.g. at 1200, then above 2200.
                            If (passedTime < 1 And currentBufferTimeOut > 1000 Or Math.Abs(currentBufferTimeOut - passedTime) > 1000) Then
                                Array.Resize(idleBuffer, 0)
                                RaiseEvent Idle(currentBufferTimeOut, idleBuffer, WriteFromRevDirection, Threading.Thread.CurrentThread.ManagedThreadId, _ClientIP, sPending)
                                ' Remembers this raise so the next one waits for another second.
                                passedTime = currentBufferTimeOut
                                If (idleBuffer Is Nothing) Then

                                Else

                                    If (idleBuffer.Length > 0) Then
                                        loadStr = System.Text.ASCIIEncoding.ASCII.GetString(idleBuffer)
                                        If (loadStr Is Nothing) Then loadStr = ""

                                        ' The text dodisconnect closes both streams and sockets;
                                        ' the loop then sees them closed and ends.
                                        If LCase(Trim(loadStr)) = "dodisconnect" Then
                                            Try
                                                If (ClientSTR Is Nothing) Then
                                                Else
                                                    ClientSTR.Flush()
                                                    ClientSTR.Close()
                                                End If
                                            Catch ex As Exception
                                            End Try

                                            Try
                                                If (ClientSocket Is Nothing) Then
                                                Else
                                                    ClientSocket.Close()
                                                End If
                                            Catch ex As Exception
                                            End Try

                                            Try
                                                If (TargetSTR Is Nothing) Then
                                                Else
                                                    TargetSTR.Flush()
                                                    TargetSTR.Close()
                                                End If
                                            Catch ex As Exception
                                            End Try

                                            Try
                                                If (TargetSocket Is Nothing) Then
                                                Else
                                                    TargetSocket.Close()
                                                End If
                                            Catch ex As Exception
                                            End Try


                                        Else
                                            ' Any other bytes are written, and the idle count is
                                            ' stored as LastIdleTime for the next Idle.
                                            sPending = currentBufferTimeOut
                                            ' Swallow mode has no target, so bytes aimed at it are
                                            ' dropped.
                                            If (WriteFromRevDirection = True) Then
                                                If (_SwallowTraffic = True) Then
                                                Else
                                                    If (TargetSocket Is Nothing Or TargetSTR Is Nothing) Then
                                                    Else
                                                        Call writeBufferPlain(Nothing, TargetSTR, idleBuffer, idleBuffer.Length)
                                                    End If
                                                End If
                                            Else
                                                If (ClientSTR Is Nothing) Then
                                                Else
                                                    Call writeBufferPlain(ClientSTR, Nothing, idleBuffer, idleBuffer.Length)
                                                End If
                                            End If
                                        End If
                                    End If


                                End If

                            End If
                        Catch inerr As Exception
                        End Try


                        If (TargetSocket Is Nothing Or TargetSTR Is Nothing) Then
                            isConnected = False
                        Else
                            isConnected = TargetSocket.Connected
                        End If
                        ' Swallow mode adds about a second per pass, so its reads and payloads are
                        ' spaced out.
                        If (_SwallowTraffic = True) Then
                            System.Threading.Thread.Sleep(999)
                        End If
                    End While
                Catch ex As Exception

                End Try

            End If


        End Sub

        ''' <summary>
        ''' TLS relay loop, the counterpart of the plain DoChat. Client bytes are read through the
        ''' SslStream and target bytes from the target stream, taking turns the same way, with the
        ''' same idle count, no-activity limit and Idle handling, and client bytes go to the target.
        ''' In swallow mode they are not forwarded; only with the Gen2 intent does recognised text
        ''' reset the idle count, and a 100-continue in it gets a short fixed reply. It sends no
        ''' periodic payload and clears both buffered remainders when the loop ends.
        ''' </summary>
        Private Sub DoChat(ByRef ClientSTR As SslStream, ByRef TargetSTR As NetworkStream)

            Dim cSTRLastRWD As Date = Now()

            Dim sPending As Long = 0

            Dim TimePassed As Long = 0
            Dim currentBufferTimeOut As Long = 0

            Dim passedTime As Long = 0

            Dim SleepCount As Integer = 5

            Dim idleBuffer() As Byte = New Byte() {}
            Dim WriteFromRevDirection As Boolean = False

            Dim receiveCount As Integer = 0
            Dim receiveCount2 As Integer = 0

            Dim SecondsFromLast As Long = 0

            Dim allowTxt As Boolean = True

            Dim responseStr As String = ""
            Dim theBuffer() As Byte = New Byte() {}
            Dim responseBuffer() As Byte = New Byte() {}
            Dim WasComplete As Boolean = False

            Dim loadStr As String = ""

            Dim isConnected As Boolean = False

            ' As in the plain loop, relaying needs both streams unless swallowing.
            If (ClientSTR Is Nothing Or TargetSTR Is Nothing) And _SwallowTraffic = False Then

            Else

                If (TargetSocket Is Nothing) Then
                    isConnected = False
                Else
                    isConnected = TargetSocket.Connected
                End If

                ' Runs until DoEnd, while the client is connected and either the target is
                ' connected or the connection swallows.
                While (ClientSocket.Connected = True And (isConnected = True Or _SwallowTraffic = True) And SSLshared.DoEnd = False)
                    receiveCount = 0
                    receiveCount2 = 0
                    Call Threading.Thread.Sleep(SleepCount)
                    currentBufferTimeOut = currentBufferTimeOut + SleepCount

                    If (TargetSocket Is Nothing) Then
                        isConnected = False
                    Else
                        isConnected = TargetSocket.Connected
                    End If

                    If (ClientSocket.Connected = True And (isConnected = True Or _SwallowTraffic = True)) Then

                        If (_SwallowTraffic = True) Then
                            allowTxt = True
                        Else
                            Try
                                ' Turn-taking as in the plain loop, with client bytes tested on
                                ' the raw stream under the SslStream.
                                If (allowTxt = True And SSLUnderlying.DataAvailable = False) Then allowTxt = False
                                If (allowTxt = False And TargetSTR.DataAvailable = False) Then allowTxt = True
                            Catch ex As Exception
                            End Try
                        End If

                        Try

                            ' Reads either the client or the target in one pass, never both.
                            If (ClientSTR.CanRead = True And (allowTxt = True Or SSLUnderlying.DataAvailable = True)) Then
                                receiveCount = 0
                                Call Threading.Thread.Sleep(9)

                                ' Returns the byte count; theBuffer receives the client's
                                ' decrypted bytes.
                                receiveCount = ReadBufferSSL(ClientSTR, Nothing, theBuffer, ClientSocket.ReceiveBufferSize, WasComplete)
                            ElseIf (TargetSTR.CanRead = True And (allowTxt = False Or TargetSTR.DataAvailable = True)) Then
                                receiveCount2 = 0
                                Call Threading.Thread.Sleep(9)

                                receiveCount2 = ReadBufferSSL(Nothing, TargetSTR, responseBuffer, TargetSocket.ReceiveBufferSize, WasComplete)
                            End If

                        Catch ex As Exception
                        End Try

                    Else
                        receiveCount2 = 0
                        receiveCount = 0
                    End If


                    If (receiveCount > 0) Then

                        ' No target socket means swallow mode; otherwise only a connected target
                        ' receives the bytes.
                        If (TargetSocket Is Nothing) Then
                            If (_SwallowTraffic = True) Then
                                ' Only the Gen2 intent, in this exact lower-case spelling, gets
                                ' special handling here.
                                If (_Intent = "enecsys_gen2") Then
                                    responseStr = ""

                                    responseStr = System.Text.ASCIIEncoding.ASCII.GetString(theBuffer)

                                    If (Trim(responseStr) <> "") Then
                                        ' Only text IsStringEnecsys accepts counts as activity;
                                        ' other swallowed bytes leave the idle count growing.
                                        If (IsStringEnecsys(responseStr)) Then

                                            currentBufferTimeOut = 0
                                            sPending = 0
                                            passedTime = 0
                                            cSTRLastRWD = Now()
                                            Call Threading.Thread.Sleep(9)

                                            If (InStr(LCase(responseStr), "100-continue") > 0) Then

                                                ' Fixed text reply, written through the SslStream so
                                                ' it reaches the client encrypted.
                                                responseBuffer = System.Text.Encoding.ASCII.GetBytes("100 Continue" & vbCrLf & "Server: Selravio" & vbCrLf)
                                                Call writeBufferSSL(ClientSTR, Nothing, responseBuffer, ClientSocket.SendBufferSize)
                                                ClientSTR.Flush()
                                                Array.Resize(responseBuffer, 0)
                                                allowTxt = True
                                            End If

                                        End If

                                    End If
                                End If
                            End If
                        ElseIf (TargetSocket.Connected = True) Then

                            ' Client bytes are forwarded to the target, and the target gets the
                            ' next turn.
                            currentBufferTimeOut = 0
                            sPending = 0
                            passedTime = 0

                            cSTRLastRWD = Now()
                            Call Threading.Thread.Sleep(9)

                            Call writeBufferSSL(Nothing, TargetSTR, theBuffer, TargetSocket.SendBufferSize)
                            TargetSTR.Flush()

                            allowTxt = False

                        Else
                            ' A target that dropped discards the bytes and sets the idle count to
                            ' 9999.
                            receiveCount = 0
                            Array.Resize(theBuffer, 0)
                            currentBufferTimeOut = 9999
                        End If

                    ElseIf (receiveCount2 > 0) Then
                        ' Target bytes are written through the SslStream while the client is
                        ' connected.
                        If (ClientSocket.Connected = True) Then

                            currentBufferTimeOut = 0
                            sPending = 0
                            passedTime = 0

                            cSTRLastRWD = Now()
                            Call Threading.Thread.Sleep(9)

                            Call writeBufferSSL(ClientSTR, Nothing, responseBuffer, ClientSocket.SendBufferSize)
                            ClientSTR.Flush()
                            Array.Resize(responseBuffer, 0)
                            allowTxt = True

                        Else
                            receiveCount2 = 0
                            Array.Resize(responseBuffer, 0)
                            currentBufferTimeOut = 9999
                        End If
                    End If


                    If (TargetSocket Is Nothing) Then
                        isConnected = False
                    Else
                        isConnected = TargetSocket.Connected
                    End If

                    ' Unlike the plain loop, a missing target in swallow mode does not count as
                    ' closed.
                    If (ClientSocket.Connected = False Or (isConnected = False And _SwallowTraffic = False)) Then currentBufferTimeOut = 9999

                    If (SSLshared.DoEnd = True) Then
                        currentBufferTimeOut = 9999
                    End If

                    ' Same time accounting as the plain loop: the milliseconds part plus whole
                    ' seconds.
                    TimePassed = Math.Abs(Now().Subtract(cSTRLastRWD).Milliseconds)
                    SecondsFromLast = Math.Abs(DateDiff(DateInterval.Second, Now(), cSTRLastRWD))

                    If (TimePassed > currentBufferTimeOut) Then currentBufferTimeOut = TimePassed
                    If (SecondsFromLast * 1000 > currentBufferTimeOut) Then currentBufferTimeOut = SecondsFromLast * 1000


                    ' This loop does not apply the forced timeout itself; it uses the shared
                    ' limit, which the plain loop may have raised.
                    If (SSLshared.NoActivityTimeOut < 1000) Then SSLshared.NoActivityTimeOut = 10 * 1000


                    ' No-activity timeout checker
                    If (currentBufferTimeOut > SSLshared.NoActivityTimeOut) Then

                        Call Threading.Thread.Sleep(999)

                        Try
                            If (ClientSTR Is Nothing) Then
                            Else
                                ClientSTR.Flush()
                                ClientSTR.Close()
                            End If
                        Catch ex As Exception
                        End Try

                        Try
                            If (SSLUnderlying Is Nothing) Then

                            Else
                                SSLUnderlying.Flush()
                                SSLUnderlying.Close()
                            End If

                        Catch ex As Exception
                        End Try

                        Try
                            If (TargetSTR Is Nothing) Then

                            Else
                                TargetSTR.Flush()
                                TargetSTR.Close()
                            End If

                        Catch ex As Exception
                        End Try


                        Try
                            If (ClientSocket Is Nothing) Then

                            Else
                                ClientSocket.Close()
                            End If

                        Catch ex As Exception
                        End Try

                        Try
                            If (TargetSocket Is Nothing) Then

                            Else
                                TargetSocket.Close()
                            End If

                        Catch ex As Exception
                        End Try

                        ' Leaves the loop so the buffer cleanup after it still runs.
                        Exit While

                    End If

                    Try
                        ' Same Idle schedule as the plain loop.
                        If (passedTime < 1 And currentBufferTimeOut > 1000 Or Math.Abs(currentBufferTimeOut - passedTime) > 1000) Then
                            Array.Resize(idleBuffer, 0)
                            RaiseEvent Idle(currentBufferTimeOut, idleBuffer, WriteFromRevDirection, Threading.Thread.CurrentThread.ManagedThreadId, _ClientIP, sPending)
                            passedTime = currentBufferTimeOut
                            If (idleBuffer Is Nothing) Then

                            Else

                                If (idleBuffer.Length > 0) Then
                                    loadStr = System.Text.ASCIIEncoding.ASCII.GetString(idleBuffer)
                                    If (loadStr Is Nothing) Then loadStr = ""

                                    ' The text dodisconnect closes both streams and sockets.
                                    If LCase(Trim(loadStr)) = "dodisconnect" Then
                                        Try
                                            If (ClientSTR Is Nothing) Then
                                            Else
                                                ClientSTR.Close()
                                            End If

                                        Catch ex As Exception
                                        End Try

                                        Try
                                            If (ClientSocket Is Nothing) Then
                                            Else
                                                ClientSocket.Close()
                                            End If

                                        Catch ex As Exception
                                        End Try

                                        Try
                                            If (TargetSTR Is Nothing) Then
                                            Else
                                                TargetSTR.Close()
                                            End If

                                        Catch ex As Exception
                                        End Try

                                        Try
                                            If (TargetSocket Is Nothing) Then
                                            Else
                                                TargetSocket.Close()
                                            End If

                                        Catch ex As Exception
                                        End Try


                                    Else
                                        ' Other bytes go through the same write path as relayed
                                        ' data, to the target when the handler asked for it, else
                                        ' to the client.
                                        sPending = currentBufferTimeOut
                                        If (WriteFromRevDirection = True) Then
                                            If (TargetSTR Is Nothing) Then
                                            Else
                                                Call writeBufferSSL(Nothing, TargetSTR, idleBuffer, idleBuffer.Length)
                                            End If
                                        Else
                                            If (ClientSTR Is Nothing) Then
                                            Else
                                                Call writeBufferSSL(ClientSTR, Nothing, idleBuffer, idleBuffer.Length)
                                            End If
                                        End If
                                    End If
                                End If


                            End If

                        End If
                    Catch inerr As Exception
                    End Try

                    If (TargetSocket Is Nothing) Then
                        isConnected = False
                    Else
                        isConnected = TargetSocket.Connected
                    End If
                End While


                Try

                Catch ex As Exception
                    Array.Resize(responseBuffer, 0)
                End Try
                Try
                    ' Clears both remainders at the end of the connection.
                    Array.Resize(_BufferPlain, 0)
                Catch ex As Exception
                End Try
                Try
                    Array.Resize(_BufferSSL, 0)
                Catch ex As Exception
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Writes OutputBuffer to writerSSL (the client side) or else writer (the target side) in
        ''' chunks of at most bSize bytes, up to 1000 chunks, raising WriteBytes with each chunk
        ''' just before it is written. On the first chunk, when the buffer starts like an HTTP
        ''' request or response and has a blank line, RewriteInBuffer swaps the Host header for the
        ''' target's. It stops as soon as the client closes or, outside swallow mode, the target
        ''' does. A completely written buffer is left empty for the caller.
        ''' </summary>
        Private Sub writeBufferPlain(ByRef writerSSL As NetworkStream, ByRef writer As NetworkStream, ByRef OutputBuffer() As Byte, Optional ByVal bSize As Integer = 8192)
            Dim chunk() As Byte = New Byte() {}
            Dim counter As Integer = 0
            Dim count As Integer = 0
            Dim errDesc As String = ""
            Dim callstr As String = ""
            Dim headeraction As Boolean = False
            Dim Scounter As Long = 0
            Dim firstRun As Boolean = False

            Dim dummyBuf() As Byte = {}

            Dim Connected As Boolean = False
            If (TargetSocket Is Nothing) Then Connected = False Else Connected = TargetSocket.Connected

            If (bSize < 1) Then bSize = 8192
            ' In swallow mode the write goes ahead even with both streams Nothing; nothing is
            ' written then, but WriteBytes is still raised.
            If (writer Is Nothing And writerSSL Is Nothing And _SwallowTraffic = False) Then
            Else
                If (OutputBuffer Is Nothing) Then

                Else
                    If (OutputBuffer.Length > 0) Then
                        ' ASCII text of the whole buffer, used only for the HTTP check on the
                        ' first chunk.
                        callstr = System.Text.ASCIIEncoding.ASCII.GetString(OutputBuffer)
                        If (Left(Scounter, 1) = "9") Then
                            Array.Resize(OutputBuffer, 0)
                            errDesc = ""
                        Else
                            errDesc = ""
                            counter = 1
                            ' At most 1000 chunks per call, e.g. 8192000 bytes at 8192 per chunk.
                            While (counter <= 1000)

                                Try

                                    count = 0
                                    headeraction = False
                                    If (firstRun = False) Then
                                        firstRun = True
                                        ' GET, POST or an HTTP/ status line, in any case, followed
                                        ' somewhere by a blank line.
                                        If (Left(UCase(callstr), 4) = "GET " Or Left(UCase(callstr), 5) = "POST " Or Left(UCase(callstr), 5) = "HTTP/") Then
                                            If (InStr(callstr, vbCrLf & vbCrLf) > 0) Then

                                                ' Searching for Host:
                                                ' Replacement
                                                ' Replace with Target

                                                headeraction = True
                                            End If
                                        End If

                                    End If
                                    If (count = 0) Then
                                        count = bSize
                                    End If


                                    ' Example: 20000 bytes with bSize 8192 go out as 8192, 8192
                                    ' and 3616.
                                    If (count > OutputBuffer.Length) Then count = OutputBuffer.Length
                                    Array.Resize(chunk, 0)
                                    Array.Resize(chunk, count)
                                    Array.Copy(OutputBuffer, chunk, count)

                                    Array.Resize(dummyBuf, 0)
                                    ' The remainder is sized from the unrewritten count, so a
                                    ' rewritten Host header of a different length does not shift
                                    ' the next chunk.
                                    Array.Resize(dummyBuf, OutputBuffer.Length - count)

                                    If (headeraction = True) Then

                                        headeraction = False

                                        ' Only the first chunk is rewritten, so a Host line beyond
                                        ' the first bSize bytes is passed on unchanged.
                                        Call RewriteInBuffer(chunk)

                                    End If

                                    If (TargetSocket Is Nothing) Then Connected = False Else Connected = TargetSocket.Connected
                                    ' Writing stops and the buffer is emptied when the client is
                                    ' gone, or when the target is gone outside swallow mode.
                                    If (ClientSocket.Connected = False Or (Connected = False And _SwallowTraffic = False)) Then errDesc = "socket closed" : Array.Resize(dummyBuf, 0) : Array.Resize(OutputBuffer, 0) : Exit While
                                    If (chunk.Length > 0) Then

                                        ' The chunk is ByRef, so a handler's replacement is what
                                        ' gets written.
                                        RaiseEvent WriteBytes(chunk, _ClientIP, _InPort, _TargetHost, _TargetPort, Threading.Thread.CurrentThread.ManagedThreadId)
                                        If (writerSSL Is Nothing) Then
                                            If (writer Is Nothing) Then Else writer.Write(chunk, 0, chunk.Length)
                                        Else
                                            If (writerSSL Is Nothing) Then Else writerSSL.Write(chunk, 0, chunk.Length)
                                        End If
                                    Else
                                        Exit While
                                    End If

                                    If (TargetSocket Is Nothing) Then Connected = False Else Connected = TargetSocket.Connected
                                    If (ClientSocket.Connected = False Or (Connected = False And _SwallowTraffic = False)) Then errDesc = "socket closed" : Array.Resize(dummyBuf, 0) : Array.Resize(OutputBuffer, 0) : Exit While
                                    ' Shifts the unwritten bytes to the front for the next pass.
                                    If (dummyBuf.Length > 0) Then
                                        Array.Copy(OutputBuffer, count, dummyBuf, 0, dummyBuf.Length)
                                        OutputBuffer = dummyBuf
                                        Array.Resize(dummyBuf, 0)

                                    Else
                                        Array.Resize(OutputBuffer, 0)
                                    End If
                                    If (OutputBuffer.Length < 1) Then Exit While
                                    If (SSLshared.DoEnd = True) Then Exit While


                                Catch ex As Exception
                                    errDesc = ex.Message
                                    Exit While
                                End Try
                                counter = counter + 1
                            End While
                        End If
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' TLS counterpart of writeBufferPlain, with writerSSL the client's SslStream and writer
        ''' the target stream. It splits, rewrites and raises events the same way. The socket check
        ''' reads the target only outside swallow mode, and when both streams are Nothing nothing is
        ''' written or raised.
        ''' </summary>
        Private Sub writeBufferSSL(ByRef writerSSL As SslStream, ByRef writer As NetworkStream, ByRef OutputBuffer() As Byte, Optional ByVal bSize As Integer = 8192)
            Dim chunk() As Byte = New Byte() {}
            Dim counter As Integer = 0
            Dim count As Integer = 0
            Dim errDesc As String = ""
            Dim callstr As String = ""
            Dim headeraction As Boolean = False
            Dim Scounter As Long = 0
            Dim firstRun As Boolean = False

            Dim dummyBuf() As Byte = {}


            If (bSize < 1) Then bSize = 8192
            If (writer Is Nothing And writerSSL Is Nothing) Then
            Else
                If (OutputBuffer Is Nothing) Then

                Else
                    If (OutputBuffer.Length > 0) Then
                        callstr = System.Text.ASCIIEncoding.ASCII.GetString(OutputBuffer)
                        If (Left(Scounter, 1) = "9") Then
                            Array.Resize(OutputBuffer, 0)
                            errDesc = ""
                        Else
                            errDesc = ""
                            counter = 1
                            While (counter <= 1000)

                                Try

                                    count = 0
                                    headeraction = False
                                    If (firstRun = False) Then
                                        firstRun = True
                                        If (Left(UCase(callstr), 4) = "GET " Or Left(UCase(callstr), 5) = "POST " Or Left(UCase(callstr), 5) = "HTTP/") Then
                                            If (InStr(callstr, vbCrLf & vbCrLf) > 0) Then

                                                ' Searching for Host:
                                                ' Replacement
                                                ' Replace with Target

                                                headeraction = True
                                            End If
                                        End If

                                    End If
                                    If (count = 0) Then
                                        count = bSize
                                    End If


                                    If (count > OutputBuffer.Length) Then count = OutputBuffer.Length
                                    Array.Resize(chunk, 0)
                                    Array.Resize(chunk, count)
                                    Array.Copy(OutputBuffer, chunk, count)

                                    Array.Resize(dummyBuf, 0)
                                    Array.Resize(dummyBuf, OutputBuffer.Length - count)

                                    If (headeraction = True) Then

                                        headeraction = False

                                        Call RewriteInBuffer(chunk)

                                    End If

                                    ' AndAlso means a missing target socket is not touched in
                                    ' swallow mode.
                                    If (ClientSocket.Connected = False Or (_SwallowTraffic = False AndAlso TargetSocket.Connected = False)) Then errDesc = "socket closed" : Array.Resize(dummyBuf, 0) : Array.Resize(OutputBuffer, 0) : Exit While


                                    If (chunk.Length > 0) Then
                                        RaiseEvent WriteBytes(chunk, _ClientIP, _InPort, _TargetHost, _TargetPort, Threading.Thread.CurrentThread.ManagedThreadId)

                                        ' With writerSSL Nothing the target stream is used.
                                        If (writerSSL Is Nothing) Then
                                            writer.Write(chunk, 0, chunk.Length)
                                        Else
                                            writerSSL.Write(chunk, 0, chunk.Length)
                                        End If
                                    Else
                                        Exit While
                                    End If

                                    If (ClientSocket.Connected = False Or (_SwallowTraffic = False AndAlso TargetSocket.Connected = False)) Then errDesc = "socket closed" : Array.Resize(dummyBuf, 0) : Array.Resize(OutputBuffer, 0) : Exit While
                                    If (dummyBuf.Length > 0) Then
                                        Array.Copy(OutputBuffer, count, dummyBuf, 0, dummyBuf.Length)
                                        OutputBuffer = dummyBuf
                                        Array.Resize(dummyBuf, 0)

                                    Else
                                        Array.Resize(OutputBuffer, 0)
                                    End If
                                    If (OutputBuffer.Length < 1) Then Exit While
                                    If (SSLshared.DoEnd = True) Then Exit While


                                Catch ex As Exception
                                    errDesc = ex.Message
                                    Exit While
                                End Try
                                counter = counter + 1
                            End While
                        End If
                    End If
                End If
            End If
        End Sub


        ''' <summary>
        ''' Status code of an HTTP status line, e.g. HTTP/1.1 404 Not Found gives 404. Text not
        ''' starting with http/ gives 0, as does a second word of other than three characters or a
        ''' three-character word that is not a number.
        ''' </summary>
        Private ReadOnly Property HTTPResponseCode(ByVal databuffer As String) As Long
            Get
                On Error Resume Next
                Dim HTTPCode2ReturnLNG As Long = 0
                Dim HTTPCode2ReturnSTR As String = ""

                If (Left(LCase(databuffer), Len("http/")) = "http/") Then
                    ' Keeps only the first line, cut at LF and then at CR.
                    If (InStr(databuffer, vbLf) > 0) Then databuffer = Split(databuffer, vbLf)(0)
                    If (InStr(databuffer, vbCr) > 0) Then databuffer = Split(databuffer, vbCr)(0)
                    HTTPCode2ReturnSTR = Trim(Split(databuffer, " ")(1))
                    If (HTTPCode2ReturnSTR.Length = 3) Then
                        Err.Clear()
                        ' A non-numeric code such as abc fails the conversion, and the following
                        ' check then returns 0.
                        HTTPCode2ReturnLNG = HTTPCode2ReturnSTR
                        If (Err.Number) Then Err.Clear() : HTTPCode2ReturnLNG = 0
                    End If

                End If
                Err.Clear()
                Return HTTPCode2ReturnLNG
            End Get
        End Property
        ''' <summary>
        ''' An error from the character overload, e.g. a non-numeric value, makes this statement
        ''' resume past the Return, so the result is 0.
        ''' </summary>
        Private ReadOnly Property ContentLength(ByVal theBuffer As String) As Long
            Get
                On Error Resume Next
                Return ContentLength(theBuffer.ToCharArray)
            End Get
        End Property
        ''' <summary>
        ''' Value of the first line that starts with content-length:, with case ignored and lines
        ''' split by the separator Separator detects, e.g. Content-Length: 348 gives 348. It returns
        ''' 0 for 5 characters or fewer, for text with no such header or no line break, and when the
        ''' target host or port is unset.
        ''' </summary>
        Private ReadOnly Property ContentLength(ByVal theBuffer() As Char) As Long
            Get
                Dim BufferText As String = New String(theBuffer)
                Dim CrLf As String = Separator(theBuffer)
                Dim Arr() As String = {}
                Dim tv As String = ""
                Dim cValue As Long = 0

                cValue = 0
                If theBuffer.Length > 5 Then
                    If (Not _TargetHost = "") And (_TargetPort > 0) Then
                        If (InStr(LCase(BufferText), "content-length:") > 0) And (InStr(BufferText, vbLf) > 0 Or InStr(BufferText, vbCr) > 0) Then
                            If Not CrLf = "" Then
                                ' Splits on the detected line break, so CRLF, LF and CR headers
                                ' all divide into lines.
                                Arr = Split(BufferText, CrLf)
                                Err.Clear()
                                If (Arr.Length > 0) Then
                                    For Each line In Arr
                                        tv = ""
                                        tv = Trim(line)
                                        If (Not tv = "") Then
                                            If (Left(LCase(tv), Len("content-length:")) = "content-length:") Then
                                                Err.Clear()
                                                ' The text after the first colon, trimmed and
                                                ' converted to Long.
                                                cValue = Trim(Split(tv, ":")(1))
                                                If (Err.Number = 0) Then
                                                    Exit For
                                                Else
                                                    cValue = 0
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                                Err.Clear()
                            End If
                        End If
                    End If
                End If
                Return cValue
            End Get
        End Property
        ''' <summary>
        ''' The Content-Length of the HTTP header in theBuffer, with HeaderLength set to where the
        ''' body starts; HeaderLength stays 0 where the header has no end.
        ''' </summary>
        Private Function ExtractContentLength(ByVal theBuffer As String, ByRef HeaderLength As Long) As Long
            On Error Resume Next
            ' InStr is 1-based, so adding 3 gives the count of characters up to and including the
            ' blank line's last LF, e.g. a blank line starting at 120 gives 123.
            HeaderLength = InStr(theBuffer, vbCrLf & vbCrLf)
            If (HeaderLength > 0) Then HeaderLength = HeaderLength + 3
            Return ContentLength(theBuffer)
        End Function
        Private ReadOnly Property Separator(ByVal theBuffer As String) As String
            Get
                On Error Resume Next
                Return Separator(theBuffer.ToCharArray)
            End Get
        End Property
        ''' <summary>
        ''' Picks the line break used in the text from the first LF and the first CR. CR directly
        ''' before LF gives CRLF, LF directly before CR gives LF then CR, and otherwise whichever
        ''' appears first is used alone. Example: A, CR, LF, B gives CRLF.
        ''' </summary>
        Private ReadOnly Property Separator(ByVal theBuffer() As Char) As String
            Get

                Dim SeparatorLF As Integer = 0
                Dim SeparatorCR As Integer = 0
                Dim BufferText As String = New String(theBuffer)
                Dim tv As String = ""

                SeparatorLF = InStr(BufferText, vbLf)
                SeparatorCR = InStr(BufferText, vbCr)
                If (SeparatorLF > 0 And SeparatorCR > 0) Then
                    If (SeparatorLF + 1 = SeparatorCR) Then
                        tv = vbLf & vbCr
                    Else
                        If (SeparatorLF = SeparatorCR + 1) Then
                            tv = vbCr & vbLf
                        Else
                            If (SeparatorLF < SeparatorCR) Then
                                tv = vbLf
                            Else
                                tv = vbCr
                            End If
                        End If
                    End If
                Else
                    If (SeparatorLF > 0) Then
                        tv = vbLf
                    ElseIf (SeparatorCR > 0) Then
                        tv = vbCr
                    End If
                End If

                ' Text without any line break defaults to CRLF.
                If (tv = "") Then tv = vbCrLf

                Return tv
            End Get
        End Property

        ''' <summary>
        ''' Replaces the first Host header line in theBuffer with Host: plus the target host, adding
        ''' :port unless the port is 80, e.g. target backend and port 8080 turn Host: site into
        ''' Host: backend:8080. The line is found as text, located in the bytes by searching for its
        ''' trimmed form, and cut up to the next line break, which is kept. Returns True when a Host
        ''' line was found, even if the splice did not happen.
        ''' </summary>
        Private Function RewriteInBuffer(ByRef theBuffer() As Byte) As Boolean
            On Error Resume Next
            Dim BufferText As String = System.Text.ASCIIEncoding.ASCII.GetString(theBuffer)
            Dim HostEndPos As Integer = 0
            Dim tv As String = ""
            Dim Separator As String = ""
            Dim HostPos As Integer = 0
            Dim findHost As String = ""
            Dim newHost As String = ""
            Dim Arr() As String = {}
            Dim preCut() As Byte = {}
            Dim postCut() As Byte = {}

            Dim insertBytes() As Byte = {}

            Dim newBuffer() As Byte = {}

            Dim isReplaced As Boolean = False

            If theBuffer.Length > 5 Then
                If (Not _TargetHost = "") And (_TargetPort > 0) Then
                    ' Only buffers containing host: text and some line break are searched.
                    If (InStr(LCase(BufferText), "host:") > 0) And (InStr(BufferText, vbLf) > 0 Or InStr(BufferText, vbCr) > 0) Then
                        Separator = Me.Separator(BufferText)
                        If Not Separator = "" Then
                            Arr = Split(BufferText, Separator)
                            Err.Clear()
                            If (Arr.Length > 0) Then
                                For Each line In Arr
                                    tv = ""
                                    tv = Trim(line)
                                    If (Not tv = "") Then
                                        ' Header names are matched case-insensitively after
                                        ' trimming.
                                        If (Left(LCase(tv), Len("host:")) = "host:") Then
                                            findHost = tv
                                            isReplaced = True
                                            tv = Trim(Right(tv, Len(tv) - Len("host:")))
                                            newHost = "Host: " & _TargetHost
                                            If _TargetPort > 0 Then
                                                If Not _TargetPort = 80 Then
                                                    newHost = newHost & ":" & _TargetPort
                                                End If
                                            End If
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                            Err.Clear()
                        End If
                    End If
                End If

            End If
            If Not Trim(newHost) = "" Then

                If Not Trim(findHost) = "" Then
                    If Not Separator = "" Then

                        ' Position of the found line's text, used as the length of the part kept
                        ' in front.
                        HostPos = PlainHelper.SearchByteArray(theBuffer, System.Text.Encoding.ASCII.GetBytes(findHost))

                        If (HostPos > 0) Then
                            ' The next line break after the header name ends the cut, so the break
                            ' itself stays in postCut.
                            HostEndPos = PlainHelper.SearchByteArray(theBuffer, System.Text.Encoding.ASCII.GetBytes(Separator), HostPos + 5)
                            If (HostEndPos > 0 And HostEndPos > HostPos) Then
                                Err.Clear()
                                Array.Resize(preCut, HostPos)
                                Array.Copy(theBuffer, 0, preCut, 0, HostPos)


                                Array.Resize(postCut, theBuffer.Length - HostEndPos)
                                Array.Copy(theBuffer, HostEndPos, postCut, 0, theBuffer.Length - HostEndPos)

                                insertBytes = System.Text.Encoding.ASCII.GetBytes(newHost)

                                Array.Resize(newBuffer, preCut.Length + insertBytes.Length + postCut.Length)

                                Array.Copy(preCut, 0, newBuffer, 0, preCut.Length)
                                Array.Copy(insertBytes, 0, newBuffer, preCut.Length, insertBytes.Length)
                                Array.Copy(postCut, 0, newBuffer, preCut.Length + insertBytes.Length, postCut.Length)

                                ' The buffer is replaced only when every copy succeeded.
                                If (Err.Number = 0) Then
                                    theBuffer = newBuffer
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            Err.Clear()
            Return isReplaced
        End Function

    End Class

End Class
