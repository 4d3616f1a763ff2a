''' <summary>
''' Stand-in for the MyMemory translation web service, which is not to be had here. An HTTP server
''' on 127.0.0.1 that answers GET /api/get?q=TEXT&amp;langpair=FROM|TO in the service's JSON shape,
''' translating word by word from words.txt beside it; match is the share of words it knew. Letters
''' outside ASCII come as \uXXXX escapes and &amp; " &lt; &gt; as HTML entities, as from the service.
''' The library's fixed address reaches it through the standard proxy setting (http_proxy).
''' </summary>
Public Class MyMemoryServer
    Public Requests As Integer = 0
    Private Listener As TcpListener
    Private Words As New Dictionary(Of String, String)

    Public Sub New(ByVal Port As Integer)
        For Each Line As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "words.txt"))
            Dim Parts() As String = Split(Line, vbTab)
            If Parts.Length = 3 Then Words(LCase(Parts(0) & "|" & Parts(1))) = Parts(2)
        Next
        Listener = New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Listener.BeginAcceptTcpClient(AddressOf Accepted, Nothing)
    End Sub

    Public Sub [Stop]()
        Listener.Stop()
    End Sub

    Private Sub Accepted(ByVal ar As IAsyncResult)
        Try
            Using Client As TcpClient = Listener.EndAcceptTcpClient(ar)
                Listener.BeginAcceptTcpClient(AddressOf Accepted, Nothing)
                Dim Reader As New StreamReader(Client.GetStream(), Encoding.ASCII)
                Dim Target As String = Split(Reader.ReadLine(), " ")(1)
                While Reader.ReadLine() <> ""
                End While
                Dim Query As New Dictionary(Of String, String)
                For Each Pair As String In Split(Mid(Target, InStr(Target, "?") + 1), "&")
                    Query(Split(Pair, "=")(0)) = Uri.UnescapeDataString(Replace(Mid(Pair, InStr(Pair, "=") + 1), "+", " "))
                Next
                Threading.Interlocked.Increment(Requests)
                Dim Body() As Byte = Encoding.ASCII.GetBytes(Answer(Query("q"), Query("langpair")))
                Dim Header() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: application/json; charset=utf-8" & vbCrLf & "Content-Length: " & Body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                Client.GetStream().Write(Header, 0, Header.Length)
                Client.GetStream().Write(Body, 0, Body.Length)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Function Answer(ByVal Text As String, ByVal LangPair As String) As String
        Dim Parts() As String = Split(Text, " ")
        Dim Known As Integer = 0
        For i As Integer = 0 To Parts.Length - 1
            If Words.ContainsKey(LCase(LangPair & "|" & Parts(i))) Then Parts(i) = Words(LCase(LangPair & "|" & Parts(i))) : Known += 1
        Next
        Dim Translated As New StringBuilder
        For Each C As Char In Join(Parts, " ")
            Select Case C
                Case "&"c : Translated.Append("&amp;")
                Case """"c : Translated.Append("&quot;")
                Case "<"c : Translated.Append("&lt;")
                Case ">"c : Translated.Append("&gt;")
                Case "\"c : Translated.Append("\\")
                Case Else
                    If AscW(C) > 127 Then Translated.Append("\u" & LCase(Hex(AscW(C)).PadLeft(4, "0"c))) Else Translated.Append(C)
            End Select
        Next
        Return "{""responseData"":{""translatedText"":""" & Translated.ToString() & """,""match"":" & (Known / Parts.Length).ToString(Globalization.CultureInfo.InvariantCulture) & "},""responseStatus"":200}"
    End Function

    Public Shared Sub Main(ByVal Args() As String)
        Dim Port As Integer = 8089
        If Args.Length > 0 Then Port = CInt(Args(0))
        Dim Server As New MyMemoryServer(Port)
        Console.WriteLine("MyMemory stand-in on 127.0.0.1:" & Port & " (point http_proxy at it). Press Enter to stop.")
        Console.ReadLine()
        Server.Stop()
    End Sub
End Class
