''' <summary>
''' Values kept in memory for the life of the process, by name and key. An unset value reads "".
''' </summary>
Public Module EasyIniDatei
    Private MemValues As New Dictionary(Of String, String)
    Private MemValuesLock As New Object

    Public Property MemProperty(ByVal Name As String, ByVal Key As String) As String
        Get
            SyncLock MemValuesLock
                If (MemValues.ContainsKey(Name & "\" & Key)) Then Return MemValues(Name & "\" & Key)
            End SyncLock
            Return ""
        End Get
        Set(value As String)
            SyncLock MemValuesLock
                MemValues(Name & "\" & Key) = value
            End SyncLock
        End Set
    End Property
End Module
