''' <summary>
''' WebTranslator against the MyMemory stand-in, at which the default proxy setting points the
''' service's fixed address. Each test asks texts of its own, since the caches last.
''' </summary>
<Collection("Tunnels")>
Public Class WebTranslatorTests
    Implements IDisposable
    Private Port As Integer = FreePort()
    Private Server As New MyMemoryServer(Port)

    Public Sub New()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub

    <Fact>
    Public Sub TranslatesKeepingFirstLetterCaseMarkersAndLetters()
        Dim Quality As Double = 0
        Assert.Equal("Hallo stranger", WebTranslator.Translate_IT("Hello stranger", Quality, "en", "de"))
        ' Quality is passed by reference and is set from the service's answer.
        Assert.Equal(0.5, Quality)
        Assert.Equal("welt", WebTranslator.Translate_IT("world", Quality, "en", "de"))
        ' The %%br%% marker passes through untouched between the translated words.
        Assert.Equal("gut%%br%%Morgen", WebTranslator.Translate_IT("good%%br%%morning", Quality, "en", "de"))
        Assert.Equal("Schön Zähler ""Zitat""", WebTranslator.Translate_IT("Beautiful counter quote", Quality, "en", "de"))
        ' The same text again is served from the last result, so six calls make only five
        ' requests.
        Assert.Equal("Schön Zähler ""Zitat""", WebTranslator.Translate_IT("Beautiful counter quote", Quality, "en", "de"))
        Assert.Equal("gut Morgen", WebTranslator.Translate_IT("good morning", Quality, "en", "de"))
        Assert.Equal(5, Server.Requests)
    End Sub

    <Fact>
    Public Sub RepeatsAreServedFromTheLastResultAndTheTextCache()
        Assert.Equal("Gut Tag", WebTranslator.Translate_IT("Good day", 0, "en", "de"))
        Assert.Equal("Gut Tag", WebTranslator.Translate_IT("Good day", 0, "en", "de"))
        Assert.Equal(1, Server.Requests)
        Assert.Equal("Tag", WebTranslator.Translate_IT("Day", 0, "en", "de"))
        ' "Good day" is no longer the last result after "Day", but the text cache still answers it
        ' without a request.
        Assert.Equal("Gut Tag", WebTranslator.Translate_IT("Good day", 0, "en", "de"))
        Assert.Equal(2, Server.Requests)
    End Sub

    <Fact>
    Public Sub EmptyTextOrNoServiceGivesEmptyText()
        Assert.Equal("", WebTranslator.Translate_IT("", 0, "en", "de"))
        Assert.Equal(0, Server.Requests)
        Server.Stop()
        ' With the server stopped the request fails and the result is an empty string, not an
        ' exception.
        Assert.Equal("", WebTranslator.Translate_IT("hello morning", 0, "en", "de"))
    End Sub

    <Fact>
    Public Sub FirstLetterCaseHelpers()
        Assert.Equal("ÄBc", WebTranslator.UppercaseFirstLetter("äBc"))
        Assert.Equal("äBc", WebTranslator.LowercaseFirstLetter("ÄBc"))
        Assert.Equal("", WebTranslator.UppercaseFirstLetter(""))
        ' Nothing passes through unchanged, while an empty string stays empty.
        Assert.Null(WebTranslator.LowercaseFirstLetter(Nothing))
    End Sub
End Class
