''' <summary>
''' Registry, byte search, time, event log, log file and licence helpers.
''' </summary>
Module PlainHelper
    ''' <summary>
    ''' The log file beside the program that logge appends to.
    ''' </summary>
    Public LogFileName As String = "Selravio.log"
    Private LogLock As New Object

    ''' <summary>
    ''' A registry value as text. The path is HKLM\... or HKCU\..., its last part the value's name;
    ''' First reads the 64-bit view, otherwise the 32-bit one. Get gives "" where the key or value
    ''' is missing. Set creates the key and writes text, or a DWord where AsDWord is True.
    ''' </summary>
    Public Property RegistryRW_STR(ByVal RegPath As String, Optional ByVal First As Boolean = True, Optional ByVal AsDWord As Boolean = False) As String
        Get
            On Error Resume Next
            Dim RV As String = ""
            Dim Key As Microsoft.Win32.RegistryKey = OpenKey(Left(RegPath, InStrRev(RegPath, "\") - 1), First, False)
            If (Key Is Nothing) Then Return ""
            RV = CStr(Key.GetValue(Mid(RegPath, InStrRev(RegPath, "\") + 1), ""))
            Key.Close()
            Err.Clear()
            Return RV
        End Get
        Set(value As String)
            On Error Resume Next
            Dim Key As Microsoft.Win32.RegistryKey = OpenKey(Left(RegPath, InStrRev(RegPath, "\") - 1), First, True)
            If (Key Is Nothing) Then Exit Property
            If (AsDWord) Then
                Key.SetValue(Mid(RegPath, InStrRev(RegPath, "\") + 1), CInt(value), Microsoft.Win32.RegistryValueKind.DWord)
            Else
                Key.SetValue(Mid(RegPath, InStrRev(RegPath, "\") + 1), value, Microsoft.Win32.RegistryValueKind.String)
            End If
            Key.Close()
            Err.Clear()
        End Set
    End Property

    ''' <summary>
    ''' The names of the key's subkeys; an empty array where the key is missing.
    ''' </summary>
    Public Function RegistryKeys(ByVal KeyPath As String, Optional ByVal First As Boolean = True) As String()
        On Error Resume Next
        Dim Names() As String = {}
        Dim Key As Microsoft.Win32.RegistryKey = OpenKey(KeyPath, First, False)
        If (Key Is Nothing) Then Return Names
        Names = Key.GetSubKeyNames()
        Key.Close()
        Err.Clear()
        Return Names
    End Function

    Private Function OpenKey(ByVal KeyPath As String, ByVal First As Boolean, ByVal ForWriting As Boolean) As Microsoft.Win32.RegistryKey
        Dim Hive As Microsoft.Win32.RegistryHive = Microsoft.Win32.RegistryHive.CurrentUser
        Dim View As Microsoft.Win32.RegistryView = Microsoft.Win32.RegistryView.Registry32
        If (UCase(Left(KeyPath, 5)) = "HKLM\") Then Hive = Microsoft.Win32.RegistryHive.LocalMachine
        If (First) Then View = Microsoft.Win32.RegistryView.Registry64
        KeyPath = Mid(KeyPath, InStr(KeyPath, "\") + 1)
        If (ForWriting) Then Return Microsoft.Win32.RegistryKey.OpenBaseKey(Hive, View).CreateSubKey(KeyPath)
        Return Microsoft.Win32.RegistryKey.OpenBaseKey(Hive, View).OpenSubKey(KeyPath)
    End Function

    ''' <summary>
    ''' The 0-based index of Needle in Haystack at or after Start, or with Reverse the last one at
    ''' or before Start, looking at Count places at most; -1 where there is none.
    ''' </summary>
    Public Function SearchByteArray(ByVal Haystack() As Byte, ByVal Needle() As Byte, Optional ByVal Start As Integer = 0, Optional ByVal Count As Integer = -1, Optional ByVal Reverse As Boolean = False) As Integer
        Dim StepBy As Integer = 1
        Dim Found As Boolean = False
        If (Haystack Is Nothing Or Needle Is Nothing) Then Return -1
        If (Needle.Length = 0) Then Return -1
        If (Count < 0) Then Count = Haystack.Length
        If (Reverse = True) Then StepBy = -1
        Dim LastPos As Integer = Start + StepBy * (Count - 1)
        For Pos As Integer = Start To LastPos Step StepBy
            If (Pos >= 0 And Pos + Needle.Length <= Haystack.Length) Then
                Found = True
                For i As Integer = 0 To Needle.Length - 1
                    If (Haystack(Pos + i) <> Needle(i)) Then Found = False : Exit For
                Next
                If (Found = True) Then Return Pos
            End If
        Next
        Return -1
    End Function

    Public Function SecondsFromMidnight() As Long
        Return CLng(Int(Now.TimeOfDay.TotalSeconds))
    End Function

    Public Sub WriteEventLog(ByVal LogText As String, Optional ByVal Source As String = "Selravio", Optional ByVal EntryType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal EventID As Integer = 0)
        On Error Resume Next
        EventLog.WriteEntry(Source, LogText, EntryType, EventID)
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Appends a dated line to LogFileName beside the program.
    ''' </summary>
    Public Sub logge(ByVal LogText As String)
        On Error Resume Next
        SyncLock LogLock
            System.IO.File.AppendAllText(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, LogFileName), Format(Now, "yyyy-MM-dd HH:mm:ss") & " " & LogText & vbCrLf)
        End SyncLock
        Err.Clear()
    End Sub

    ''' <summary>
    ''' The highest user count that any product's licence holds.
    ''' </summary>
    Public ReadOnly Property LicensedHighestCount As Integer
        Get
            On Error Resume Next
            Dim LK As New LicKey("")
            Dim Highest As Integer = 0
            For Each Product As LicKey.Products In [Enum].GetValues(GetType(LicKey.Products))
                Highest = Math.Max(Highest, LK.LicensedUser(LK.RegistryLicenseCSV(Product), Product))
            Next
            Err.Clear()
            Return Highest
        End Get
    End Property

    ''' <summary>
    ''' True while a time-limited licence is in force.
    ''' </summary>
    Public ReadOnly Property TimeLicensed As Boolean
        Get
            On Error Resume Next
            Return New LicKey("").IsEvalVersion
        End Get
    End Property
End Module
