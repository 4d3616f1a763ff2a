''' <summary>
''' Checks the two shared socket settings against the registry. A value under 1000 is refused, and
''' the getter then reads back a fixed fallback. The registry is written only while
''' DoNotWrite2Registry is False. Each test runs inside a RegistryCleanup.
''' </summary>
<Collection("Tunnels")>
Public Class SSLsharedTests
    <Fact>
    Public Sub BufferSizesFallsBackToASaved8192AndSavesOnly1000OrMore()
        Using Cleanup As New RegistryCleanup
            Const Key As String = "HKLM\Software\Selravio\WebServer\BufferSizes"
            ' 500 is under the floor, so the getter returns the fallback 8192, and that fallback
            ' is also stored under the key.
            SSLshared.BufferSizes = 500
            Assert.Equal(8192, SSLshared.BufferSizes)
            Assert.Equal("8192", PlainHelper.RegistryRW_STR(Key))
            SSLshared.BufferSizes = 2000
            Assert.Equal("2000", PlainHelper.RegistryRW_STR(Key))
            ' 999 is refused without any write, so both the key and the getter keep the earlier
            ' 2000.
            SSLshared.BufferSizes = 999
            Assert.Equal("2000", PlainHelper.RegistryRW_STR(Key))
            Assert.Equal(2000, SSLshared.BufferSizes)
        End Using
    End Sub

    <Fact>
    Public Sub NoActivityTimeOutFallsBackTo5000AndWritesNothingWhileAsked()
        Using Cleanup As New RegistryCleanup
            Const Key As String = "HKLM\Software\Selravio\WebServer\NoActivityTimeOut"
            Try
                SSLshared.DoNotWrite2Registry = True
                SSLshared.NoActivityTimeOut = 500
                Assert.Equal(5000, SSLshared.NoActivityTimeOut)
                ' With DoNotWrite2Registry True, 7000 changes nothing in the registry, so the key
                ' still reads back empty.
                SSLshared.NoActivityTimeOut = 7000
                Assert.Equal("", PlainHelper.RegistryRW_STR(Key))
                SSLshared.DoNotWrite2Registry = False
                SSLshared.NoActivityTimeOut = 6000
                Assert.Equal("6000", PlainHelper.RegistryRW_STR(Key))
                SSLshared.NoActivityTimeOut = 999
                Assert.Equal(6000, SSLshared.NoActivityTimeOut)
            Finally
                ' Reset in Finally because the flag is shared state and would otherwise stay True
                ' for the tests that follow.
                SSLshared.DoNotWrite2Registry = False
            End Try
        End Using
    End Sub
End Class
