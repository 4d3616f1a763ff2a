Namespace GeoIP
    ''' <summary>
    ''' The country of an IPv4 address, from the GeoIP country database through libGeoIP
    ''' (Debian: geoip-database and libgeoip1).
    ''' </summary>
    Module ver1
        Private Declare Function GeoIP_new Lib "libGeoIP.so.1" (ByVal Flags As Integer) As IntPtr
        Private Declare Ansi Function GeoIP_country_code_by_addr Lib "libGeoIP.so.1" (ByVal GI As IntPtr, ByVal Address As String) As IntPtr
        Private GI As IntPtr = IntPtr.Zero
        Private GILock As New Object

        ''' <summary>
        ''' The two-letter country code, or "" where the address or the database gives none.
        ''' </summary>
        Public Function Lookup_CountryCode(ByVal IPNumber As String) As String
            On Error Resume Next
            Dim Code As String = ""
            SyncLock GILock
                If (GI = IntPtr.Zero) Then GI = GeoIP_new(0)
                If (GI <> IntPtr.Zero) Then Code = System.Runtime.InteropServices.Marshal.PtrToStringAnsi(GeoIP_country_code_by_addr(GI, IPNumber))
            End SyncLock
            If (Code Is Nothing) Then Code = ""
            Err.Clear()
            Return Code
        End Function
    End Module
End Namespace
