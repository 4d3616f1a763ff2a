''' <summary>
''' Starts a set of port-forwarding listeners configured in the registry and stops them again. The
''' constructor exits early unless the Licenses property reports at least one license. Otherwise it
''' writes labelled protocol subkeys under the SSLProxy key, then calls LoadSettings, which reads
''' every subkey of the HKLM and then the HKCU SSLProxy key. LoadSettings fills in missing values
''' with defaults, resolves a certificate and passes each complete, enabled entry to
''' AddNewConnection. That method keeps at most one SelravioSSL object per SSL port in SSLArray,
''' which StopAll later walks to shut each one down and then empties.
''' </summary>
Public Class EasySSL
    Private LK As New LicKey("PhiNieJoe")
    ''' <summary>
    ''' Zero means not yet computed; 9999 is used for an evaluation key and 999 when anything is
    ''' licensed.
    ''' </summary>
    Private LicenseCache As Integer = 0
    Private Structure SSLConnection
        Public SSLPort As Integer
        Public PlainPort As Integer
        Public TargetHost As String
        Public SSLCertificate As String
        Public LocalHostOnly As Boolean
        Public SSLObject As SelravioSSL
        Public NOSSL As Boolean
    End Structure
    ''' <summary>
    ''' Connections grows one slot at a time with ReDim Preserve, and Count counts the slots holding
    ''' a successfully created SSLObject.
    ''' </summary>
    Private Structure SSLConnections
        Public Count As Integer
        Public Connections() As SSLConnection
    End Structure
    Private SSLArray As New SSLConnections

    Private ReadOnly Property Licenses As Integer
        Get
            On Error Resume Next
            ' In evaluation mode, 9999 is returned on every call before the cache is checked.
            If LK.IsEvalVersion Then Me.LicenseCache = 9999 : Return Me.LicenseCache
            If Me.LicenseCache < 1 Then If LicKey.IsAnythingLicensed Then Me.LicenseCache = 999
            If Me.LicenseCache > 0 Then Return Me.LicenseCache
            ' The license count is the sum of the three products' counts. A call that raises an
            ' error is skipped under Resume Next and adds nothing, and
            ' PlainHelper.LicensedHighestCount is used only when the sum is below 1.
            Me.LicenseCache = 0 : Err.Clear()
            Me.LicenseCache += Me.LK.LicensedUser(Me.LK.RegistryLicenseCSV(LicKey.Products.Mail), LicKey.Products.Mail)
            Me.LicenseCache += Me.LK.LicensedUser(Me.LK.RegistryLicenseCSV(LicKey.Products.SSLMapper), LicKey.Products.SSLMapper)
            Me.LicenseCache += Me.LK.LicensedUser(Me.LK.RegistryLicenseCSV(LicKey.Products.Timestamper), LicKey.Products.Timestamper)
            If Me.LicenseCache < 1 Then Me.LicenseCache = PlainHelper.LicensedHighestCount
            Err.Clear()
            Return Me.LicenseCache
        End Get
    End Property
    Public Sub New()
        On Error Resume Next
        ' An empty array rather than Nothing lets later Length checks and For Each loops run
        ' without a null test.
        Me.SSLArray.Count = 0 : ReDim Me.SSLArray.Connections(-1)
        ' Without a license, no registry keys are written and no listener is created, so StopAll
        ' on this instance finds nothing to stop.
        If Me.Licenses < 1 Then Exit Sub

        ' HKCU is always written and HKLM only for an elevated process. Creating the POP3, IMAP,
        ' SMTP and HTTP subkeys here means LoadSettings finds them and writes their default ports,
        ' so LoadSettings must run after these writes.
        PlainHelperThreadSafe.RegistryRW_STR("HKCU\Software\Selravio\SSLProxy\Comment", True, False) = "SSL Proxy Configuration"
        If PlainHelperThreadSafe.IsElevated Then PlainHelperThreadSafe.RegistryRW_STR("HKLM\Software\Selravio\SSLProxy\Comment", True, False) = "SSL Proxy Configuration"

        PlainHelperThreadSafe.RegistryRW_STR("HKCU\Software\Selravio\SSLProxy\POP3\Comment", True, False) = "SSL POP3 Mapper"
        If PlainHelperThreadSafe.IsElevated Then PlainHelperThreadSafe.RegistryRW_STR("HKLM\Software\Selravio\SSLProxy\POP3\Comment", True, False) = "SSL POP3 Mapper"

        PlainHelperThreadSafe.RegistryRW_STR("HKCU\Software\Selravio\SSLProxy\IMAP\Comment", True, False) = "SSL IMAP Mapper"
        If PlainHelperThreadSafe.IsElevated Then PlainHelperThreadSafe.RegistryRW_STR("HKLM\Software\Selravio\SSLProxy\IMAP\Comment", True, False) = "SSL IMAP Mapper"

        PlainHelperThreadSafe.RegistryRW_STR("HKCU\Software\Selravio\SSLProxy\SMTP\Comment", True, False) = "SSL SMTP Mapper"
        If PlainHelperThreadSafe.IsElevated Then PlainHelperThreadSafe.RegistryRW_STR("HKLM\Software\Selravio\SSLProxy\SMTP\Comment", True, False) = "SSL SMTP Mapper"

        PlainHelperThreadSafe.RegistryRW_STR("HKCU\Software\Selravio\SSLProxy\HTTP\Comment", True, False) = "SSL HTTP Mapper"
        If PlainHelperThreadSafe.IsElevated Then PlainHelperThreadSafe.RegistryRW_STR("HKLM\Software\Selravio\SSLProxy\HTTP\Comment", True, False) = "SSL HTTP Mapper"

        LoadSettings()
        Err.Clear()
    End Sub

    Private Sub LoadSettings()
        On Error Resume Next
        Dim TMP As String
        Dim SSLEnabled As Boolean
        Dim MainKey As String
        Dim Paths() As String = PlainHelper.RegistryKeys("HKCU\Software\Selravio\SSLProxy", True)
        Dim Paths2() As String = PlainHelper.RegistryKeys("HKLM\Software\Selravio\SSLProxy", True)
        Dim LC As Integer
        Dim SubKeys() As String = {}
        MainKey = "" : LC = 0
        Dim LocalHostOnly As Boolean, No_SSL As Boolean
        Dim PlainPort As Integer = 0, SSLPort As Integer = 0
        Dim TargetHost As String = "", SSLCertificate As String = ""

        SSLEnabled = False : TMP = "" : LocalHostOnly = False : No_SSL = False
        ' HKLM is processed first, and AddNewConnection ignores an SSL port that is already taken,
        ' so an HKLM entry wins over an HKCU entry with the same SSLPort.
        For LC = 1 To 2
            Err.Clear()
            Select Case LC
                Case 1 : MainKey = "HKLM\Software\Selravio\SSLProxy" : SubKeys = Paths2
                Case 2 : MainKey = "HKCU\Software\Selravio\SSLProxy" : SubKeys = Paths
            End Select
            If Err.Number = 0 Then
                If Right(MainKey, 1) = "\" Then MainKey = Left(MainKey, Len(MainKey) - 1)
                If Left(MainKey, 1) = "\" Then MainKey = Right(MainKey, Len(MainKey) - 1)
                Err.Clear()
                ' If SubKeys.Length raises an error inside the condition, Resume Next continues
                ' into the If body, which is why Err.Number is tested again before the loop.
                If SubKeys.Length > 0 And MainKey <> "" Then
                    If Err.Number = 0 Then
                        For Each SubKey As String In SubKeys
                            If Trim(SubKey) <> "" Then
                                ' Every per-entry value is reset so nothing carries over from the
                                ' previous subkey.
                                SSLPort = 0 : PlainPort = 0 : TargetHost = "" : SSLEnabled = False : SSLCertificate = "" : LocalHostOnly = False : No_SSL = False : TMP = ""
                                TMP = Trim(PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\NoSSL", True, False))
                                ' A missing NoSSL is written as 0. Only the exact strings 1, true
                                ' and wahr turn NoSSL on, so True with a capital letter leaves it
                                ' off.
                                If Trim(TMP) = "" Then
                                    PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\NoSSL", True, True) = CStr(0) : TMP = "0" : No_SSL = False
                                ElseIf TMP = "1" Or TMP = "true" Or TMP = "wahr" Then
                                    No_SSL = True
                                Else
                                    No_SSL = False
                                End If
                                Err.Clear()
                                TMP = "" : TMP = PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\SSLPort", True, False)
                                If Trim(TMP) <> "" Then
                                    ' Converting through CInt and back validates the value and
                                    ' normalizes it, so 0995 becomes 995. A non-numeric value sets
                                    ' Err and leaves SSLPort at 0.
                                    Err.Clear() : TMP = CStr(CInt(Trim(TMP)))
                                    If Err.Number = 0 And TMP <> "" Then SSLPort = CInt(Trim(TMP))
                                Else
                                    ' A missing port is written to the registry for subkeys named
                                    ' pop, pop3, imap, imap3, smtp or http, but SSLPort stays 0 in
                                    ' this pass. Example: a new POP3 subkey gets 995 stored and is
                                    ' skipped until settings are loaded again. Other names get no
                                    ' default.
                                    If Trim(LCase(SubKey)) = "pop" Or Trim(LCase(SubKey)) = "pop3" Then
                                        PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\SSLPort", True, True) = CStr(995)
                                    ElseIf Trim(LCase(SubKey)) = "imap" Or Trim(LCase(SubKey)) = "imap3" Then
                                        PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\SSLPort", True, True) = CStr(993)
                                    ElseIf Trim(LCase(SubKey)) = "smtp" Then
                                        PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\SSLPort", True, True) = CStr(465)
                                    ElseIf Trim(LCase(SubKey)) = "http" Then
                                        PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\SSLPort", True, True) = CStr(443)
                                    End If
                                End If
                                TMP = ""
                                TMP = PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\PlainPort", True, False)
                                If Trim(TMP) <> "" Then
                                    Err.Clear() : TMP = CStr(CInt(Trim(TMP)))
                                    If Err.Number = 0 And TMP <> "" Then PlainPort = CInt(Trim(TMP))
                                Else
                                    ' Same scheme for the plain port, with defaults of 110, 143,
                                    ' 25 and 80 for the same subkey names.
                                    If Trim(LCase(SubKey)) = "pop" Or Trim(LCase(SubKey)) = "pop3" Then
                                        PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\PlainPort", True, True) = CStr(110)
                                    ElseIf Trim(LCase(SubKey)) = "imap" Or Trim(LCase(SubKey)) = "imap3" Then
                                        PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\PlainPort", True, True) = CStr(143)
                                    ElseIf Trim(LCase(SubKey)) = "smtp" Then
                                        PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\PlainPort", True, True) = CStr(25)
                                    ElseIf Trim(LCase(SubKey)) = "http" Then
                                        PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\PlainPort", True, True) = CStr(80)
                                    End If
                                End If
                                TMP = ""
                                TMP = Trim(PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\TargetHost", True, False))
                                If TMP <> "" Then
                                    TargetHost = TMP
                                Else
                                    ' TargetHost stays empty after writing "localhost", so the entry
                                    ' fails the check before AddNewConnection until settings are
                                    ' loaded again.
                                    PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\TargetHost", True, False) = "localhost"
                                End If
                                SSLCertificate = "" : TMP = ""
                                TMP = Trim(PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\SSLCertificate", True, False))
                                If TMP <> "" Then
                                    SSLCertificate = TMP
                                Else
                                    PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\SSLCertificate", True, False) = ""
                                End If
                                ' Certificate lookup order: the subkey's SSLCertificate, then the
                                ' hive's CertificateHash, then CertificateSerial, then the HKLM
                                ' WebServer and SMTP certificates, then the thumbprint from
                                ' SelravioSSL.Certificate(""). The stored value "null" counts as
                                ' empty.
                                If SSLCertificate = "" Then
                                    TMP = ""
                                    ' CertificateHash and CertificateSerial sit at hive level and
                                    ' are shared by all subkeys. An empty one is marked with null,
                                    ' and whichever later step finds a certificate stores it in
                                    ' CertificateHash, so following subkeys resolve it at this
                                    ' step.
                                    TMP = Trim(PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\CertificateHash", True, False))
                                    If TMP = "null" Then TMP = ""
                                    If TMP <> "" Then SSLCertificate = TMP Else PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\CertificateHash", True, False) = "null"
                                End If
                                If SSLCertificate = "" Then
                                    TMP = ""
                                    TMP = Trim(PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\CertificateSerial", True, False))
                                    If TMP = "null" Then TMP = ""
                                    If TMP <> "" Then SSLCertificate = TMP Else PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\CertificateSerial", True, False) = "null"
                                End If
                                If SSLCertificate = "" Then
                                    TMP = ""
                                    TMP = Trim(PlainHelperThreadSafe.RegistryRW_STR("HKLM\Software\Selravio\WebServer\SSLCertificate", True, False))
                                    If TMP = "null" Then TMP = ""
                                    If TMP <> "" Then
                                        SSLCertificate = TMP
                                        PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\CertificateHash", True, False) = TMP
                                    End If
                                End If
                                If SSLCertificate = "" Then
                                    TMP = ""
                                    TMP = Trim(PlainHelperThreadSafe.RegistryRW_STR("HKLM\Software\Selravio\SMTP\SSLCertificate", True, False))
                                    If TMP = "null" Then TMP = ""
                                    If TMP <> "" Then
                                        SSLCertificate = TMP
                                        PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\CertificateHash", True, False) = TMP
                                    End If
                                End If
                                If SSLCertificate = "" Then
                                    Dim SSL As New SelravioSSL
                                    ' If the certificate lookup raises an error or returns an
                                    ' empty thumbprint, nothing is stored and SSLCertificate stays
                                    ' empty.
                                    Err.Clear() : TMP = SSL.Certificate("").Thumbprint
                                    If Err.Number = 0 And TMP <> "" Then PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\CertificateHash", True, False) = TMP : SSLCertificate = TMP
                                    SSL = Nothing
                                End If
                                TMP = "" : SSLEnabled = False
                                TMP = PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\enabled", True, False)
                                If Trim(TMP) <> "" Then
                                    ' After integer normalization, only 1 enables the entry.
                                    ' Example: 01 becomes 1 and enables, while 2 disables. A
                                    ' missing value is written as 0, so new entries start
                                    ' disabled.
                                    Err.Clear() : TMP = CStr(CInt(Trim(TMP)))
                                    If Err.Number = 0 And TMP <> "" Then
                                        If TMP = "1" Then SSLEnabled = True Else SSLEnabled = False
                                    End If
                                Else
                                    PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\enabled", True, True) = "0"
                                End If
                                TMP = "" : LocalHostOnly = False
                                TMP = PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\LocalHostOnly", True, False)
                                If Trim(TMP) <> "" Then
                                    ' Same parsing as enabled: only a value that normalizes to 1
                                    ' restricts the listener to local connections, and a missing
                                    ' value is written as 0.
                                    Err.Clear() : TMP = CStr(CInt(Trim(TMP)))
                                    If Err.Number = 0 And TMP <> "" Then
                                        If TMP = "1" Then LocalHostOnly = True Else LocalHostOnly = False
                                    End If
                                Else
                                    PlainHelperThreadSafe.RegistryRW_STR(MainKey & "\" & SubKey & "\LocalHostOnly", True, True) = "0"
                                End If
                                ' All four conditions must hold, so an entry whose ports or target
                                ' host were just defaulted, or whose enabled value is not 1, is
                                ' not started in this pass.
                                If SSLEnabled And SSLPort > 0 And PlainPort > 0 And TargetHost <> "" Then Call Me.AddNewConnection(SSLPort, PlainPort, TargetHost, LocalHostOnly, SSLCertificate, No_SSL)
                            End If
                        Next
                    End If
                End If
            End If
        Next
        Err.Clear()
    End Sub

    Private Sub AddNewConnection(ByVal SSLPort As Integer, ByVal PlainPort As Integer, ByVal Targethost As String, Optional ByVal LocalHostOnly As Boolean = False, Optional ByVal SSLCertificate As String = "", Optional ByVal No_SSL As Boolean = False)
        On Error Resume Next
        Dim FoundSSL As Boolean = False, ENT As SSLConnection
        ' The first entry registered for an SSL port wins, and later entries with the same port
        ' are silently ignored.
        If SSLPort > 0 And PlainPort > 0 And Targethost <> "" Then
            Err.Clear()
            ' Count is reset to 0 whenever the array is empty or cannot be read, so the new entry
            ' lands in slot 0.
            If Me.SSLArray.Count > 0 Then
                If Me.SSLArray.Connections.Length > 0 Then
                    If Err.Number = 0 Then
                        FoundSSL = False
                        For Each ENT In Me.SSLArray.Connections
                            If ENT.SSLPort = SSLPort Then FoundSSL = True : Exit For
                        Next
                    Else
                        Me.SSLArray.Count = 0
                    End If
                Else
                    Me.SSLArray.Count = 0
                End If
            Else
                Me.SSLArray.Count = 0
            End If
            If FoundSSL = False Then
                ' Resizing to upper bound Count adds one slot at index Count. When an earlier
                ' construction failed, Count was never raised, so this call keeps the same size
                ' and reuses that slot.
                ReDim Preserve Me.SSLArray.Connections(Me.SSLArray.Count)
                Err.Clear()
                Me.SSLArray.Connections(Me.SSLArray.Count).SSLPort = SSLPort
                Me.SSLArray.Connections(Me.SSLArray.Count).PlainPort = PlainPort
                Me.SSLArray.Connections(Me.SSLArray.Count).SSLCertificate = SSLCertificate
                Me.SSLArray.Connections(Me.SSLArray.Count).TargetHost = Targethost
                Me.SSLArray.Connections(Me.SSLArray.Count).NOSSL = No_SSL
                Me.SSLArray.Connections(Me.SSLArray.Count).SSLObject.StopALL()
                Me.SSLArray.Connections(Me.SSLArray.Count).SSLObject = Nothing
                Err.Clear()
                Me.SSLArray.Connections(Me.SSLArray.Count).SSLObject = New SelravioSSL(SSLPort, LocalHostOnly, Targethost, PlainPort, SSLCertificate & "selravio", No_SSL, 0, False, 13, Nothing, Nothing, False, "")
                ' Count is raised only after a successful construction, so a failed listener
                ' leaves a slot beyond Count that StopAll still visits but skips because its
                ' SSLObject is Nothing.
                If Err.Number <> 0 Or Me.SSLArray.Connections(Me.SSLArray.Count).SSLObject Is Nothing Then Exit Sub
                Me.SSLArray.Count += 1
            End If
        End If
        Err.Clear()
    End Sub
    Public Sub StopAll()
        On Error Resume Next
        ' All three statements belong to the single-line If: when Count is below 1, it is rebuilt
        ' from the array length so existing objects are still stopped, and a failed read resets it
        ' to 0.
        If Me.SSLArray.Count < 1 Then Err.Clear() : Me.SSLArray.Count = Me.SSLArray.Connections.Length : If Err.Number <> 0 Then Me.SSLArray.Count = 0
        Err.Clear()
        If Me.SSLArray.Count > 0 Then
            Err.Clear()
            If Me.SSLArray.Connections.Length > 0 Then
                If Err.Number = 0 Then
                    Dim ENT As SSLConnection
                    For Each ENT In Me.SSLArray.Connections
                        If ENT.SSLObject Is Nothing Then Continue For Else ENT.SSLObject.StopALL()
                        ENT.LocalHostOnly = False : ENT.PlainPort = 0 : ENT.SSLCertificate = "" : ENT.SSLObject = Nothing : ENT.SSLPort = 0 : ENT.TargetHost = ""
                    Next
                    ' Replacing the array with an empty one and zeroing Count lets a second
                    ' StopAll do nothing and lets later entries start again at slot 0.
                    ReDim Me.SSLArray.Connections(-1)
                    Me.SSLArray.Count = 0
                Else

                End If
            Else

            End If
        Else

        End If
    End Sub
End Class
