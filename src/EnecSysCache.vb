''' <summary>
''' What one gateway connection keeps between its buffered reads. The host gets it with every
''' cReadBytesBUFFERED and may set the throttle values.
''' </summary>
Public Class EnecSysCache
    Public DoLog As Boolean = False
    Public Blocked As Boolean = False
    Public LogTraffic As Boolean = False
    Public Processing As Boolean = False
    Public Running_As_Thread As Boolean = False
    Public MaxProcessThreads As Long = 0
    Public MaxWorker As Long = 0
    Public ShortestUpdateIntervall As Long = 0
    Public ThreadID As String = ""
    Public GW_LNGSerial As String = ""
End Class
