''' <summary>
''' The helpers that the client threads share, each call under one lock.
''' </summary>
Module PlainHelperThreadSafe
    Private HelperLock As New Object
    Private Randomizer As New Random

    Public Property RegistryRW_STR(ByVal RegPath As String, Optional ByVal First As Boolean = True, Optional ByVal AsDWord As Boolean = False) As String
        Get
            SyncLock HelperLock
                Return PlainHelper.RegistryRW_STR(RegPath, First, AsDWord)
            End SyncLock
        End Get
        Set(value As String)
            SyncLock HelperLock
                PlainHelper.RegistryRW_STR(RegPath, First, AsDWord) = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' True where the current identity holds the administrator role.
    ''' </summary>
    Public ReadOnly Property IsElevated As Boolean
        Get
            On Error Resume Next
            SyncLock HelperLock
                Return New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent()).IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
            End SyncLock
        End Get
    End Property

    Public Function IsNumberChar(ByVal ToCheck As Char) As Boolean
        Return (ToCheck >= "0"c And ToCheck <= "9"c)
    End Function

    Public Sub WriteEventLog(ByVal LogText As String, Optional ByVal Source As String = "Selravio", Optional ByVal EntryType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal EventID As Integer = 0)
        SyncLock HelperLock
            PlainHelper.WriteEventLog(LogText, Source, EntryType, EventID)
        End SyncLock
    End Sub

    Public Sub WriteEventLog4Solar(ByVal LogText As String, ByVal EventID As Integer)
        WriteEventLog(LogText, "Solar", EventLogEntryType.Warning, EventID)
    End Sub

    ''' <summary>
    ''' Appends the line to the log file, behind the name where one is given.
    ''' </summary>
    Public Sub Logge(ByVal LogText As String, ByVal LogName As String)
        SyncLock HelperLock
            If (LogName <> "") Then LogText = LogName & ": " & LogText
            PlainHelper.logge(LogText)
        End SyncLock
    End Sub

    ''' <summary>
    ''' A random whole number from Lower to Upper, both included.
    ''' </summary>
    Public Function RandomNumberFromTo(ByVal Upper As Integer, Optional ByVal Lower As Integer = 0) As Integer
        On Error Resume Next
        SyncLock HelperLock
            Return Randomizer.Next(Lower, Upper + 1)
        End SyncLock
    End Function
End Module
