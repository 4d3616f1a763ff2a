' Stand-in for the vendor's licence-key component, which is not to be had here. It knows no
' key and no evaluation: every check refuses, whatever passphrase it is given.
Class LicKey
    Public Enum Products
        Mail
        SSLMapper
        Timestamper
        EnecSysMonitor
    End Enum

    Public Sub New(ByVal Passphrase As String)
    End Sub

    Public Shared ReadOnly Property IsAnythingLicensed As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsEvalVersion As Boolean
        Get
            Return False
        End Get
    End Property

    Public Function RegistryLicenseCSV(ByVal Product As Products) As String
        Return ""
    End Function

    Public Function LicensedUser(ByVal LicenseCSV As String, ByVal Product As Products) As Integer
        Return 0
    End Function
End Class
