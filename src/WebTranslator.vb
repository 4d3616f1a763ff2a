''' <summary>
''' Translates text through the MyMemory web API and caches the results so that repeated text is not
''' sent again. TranslateIT is the core: under a lock it checks the most recent result, then the
''' dictionary cache, and only then downloads the response and pulls the translation and a quality
''' number out of it by plain string searching. Successful results update both the last-result
''' fields and the dictionary. Translate_IT calls TranslateIT and then reads the module's
''' last-result fields to report a quality. UppercaseFirstLetter and LowercaseFirstLetter make the
''' output's first letter match the case of the input's first letter.
''' </summary>
Module WebTranslator

    ''' <summary>
    ''' Holds one cached translation, with its language pair and quality, as a dictionary value.
    ''' </summary>
    Private Structure TransCache
        Dim LastInput As String
        Dim LastOutput As String
        Dim LastInputLanguage As String
        Dim LastOutputLanguage As String
        Dim LastQuality As Double
    End Structure

    ''' <summary>
    ''' These fields hold the most recent successful web translation. They are checked before the
    ''' dictionary and are written only inside TranslateIT's lock.
    ''' </summary>
    Private LastInput As String = ""
    Private LastOutput As String = ""
    Private LastInputLanguage As String = ""
    Private LastOutputLanguage As String = ""
    Private LastQuality As Double = 0
    ''' <summary>
    ''' The key is the caller's text, trimmed and case-sensitive, and the language pair is not part
    ''' of it. If "Hello" is first stored for en→de, a later en→fr request for "Hello" finds the key
    ''' but fails the language check and goes to the web. Its result is not added, because the key
    ''' already exists.
    ''' </summary>
    Private TranslationCache As New Dictionary(Of String, TransCache)
    ''' <summary>
    ''' Scratch value reused for both lookups and stores. Because it is a structure, the dictionary
    ''' keeps a copy when it is added.
    ''' </summary>
    Private TransCacheItem As TransCache

    ''' <summary>
    ''' Returns the translation and sets Quality by reference. Quality is LastQuality only when the
    ''' result equals LastOutput after trimming, so a dictionary hit whose text differs from the
    ''' latest web result reports 0.
    ''' </summary>
    Public Function Translate_IT(ByVal ToBeTranslated As String,
                                 Optional ByRef Quality As Double = 0,
                                 Optional ByVal SourceLangauge As String = "en",
                                 Optional ByVal TargetLanguage As String = "de",
                                 Optional ByVal email As String = "") As String

        ' *************************************************
        Dim TranslatedOK As String

        ' Any error lets execution go on, and Err.Clear at the end hands the caller a clean Err
        ' object.
        On Error Resume Next

        TranslatedOK = TranslateIT(ToBeTranslated, SourceLangauge, TargetLanguage, email)

        If Trim(TranslatedOK) = Trim(LastOutput) Then
            Quality = LastQuality
        Else
            Quality = 0
        End If

        Translate_IT = TranslatedOK

        Err.Clear()

    End Function

    ''' <summary>
    ''' Changes only index 0, so "hallo welt" becomes "Hallo welt". Null or empty input comes back
    ''' unchanged.
    ''' </summary>
    Public Function UppercaseFirstLetter(ByVal val As String) As String

        On Error Resume Next

        If String.IsNullOrEmpty(val) Then Return val
        Dim array As Char() = val.ToCharArray()
        array(0) = Char.ToUpper(array(0))
        Return New String(array)
    End Function

    ''' <summary>
    ''' Mirrors UppercaseFirstLetter, so "Hallo welt" becomes "hallo welt".
    ''' </summary>
    Public Function LowercaseFirstLetter(ByVal val As String) As String

        On Error Resume Next

        If String.IsNullOrEmpty(val) Then Return val
        Dim array As Char() = val.ToCharArray()
        array(0) = Char.ToLower(array(0))
        Return New String(array)
    End Function

    ''' <summary>
    ''' Serializes every TranslateIT call, so the shared fields, the dictionary and the scratch
    ''' structure are used by one caller at a time. The web request also runs while the lock is
    ''' held, so other callers wait for it.
    ''' </summary>
    Private TranslateITLock As New Object()

    ''' <summary>
    ''' Looks up the last result, then the dictionary, then the web, and returns "" on empty input
    ''' or on any failure. The parameters make it a read-only property that takes arguments.
    ''' </summary>
    Public ReadOnly Property TranslateIT(ByVal ToBeTranslated As String,
                                Optional ByVal SourceLangauge As String = "en",
                                Optional ByVal TargetLanguage As String = "de",
                                Optional ByVal email As String = "") As String
        Get

            ' *************************************************

            On Error Resume Next
            ' Set before the lock so that the early exit and any error path return an empty
            ' string.
            TranslateIT = ""

            SyncLock TranslateITLock ' START OF  SyncLock TranslateITLock

                Dim TranslationResult As String


                Dim UseThisString As String
                Dim WebString As String
                Dim DownloadedString As String
                Dim FoundString As String
                Dim SplitResult() As String
                Dim StartPos As Integer
                Dim count As Integer
                Dim C As String

                Dim Check As String
                Dim FirstChar As Char
                Dim Quality As Double

                Dim FirstCharWasUppercase As Boolean
                Dim NewlinesExisted As Boolean

                Dim WebClient As System.Net.WebClient

                NewlinesExisted = False

                ' Replace makes one non-overlapping pass, so four spaces become two, not one.
                ToBeTranslated = Replace(ToBeTranslated, "  ", " ")

                Err.Clear()

                FirstCharWasUppercase = False
                ' If the conversion raises an error, the Err check leaves the flag False.
                FirstChar = Left(ToBeTranslated, 1)
                If Err.Number = 0 Then FirstCharWasUppercase = Char.IsUpper(FirstChar)
                Err.Clear()
                ' Empty input returns "" without touching the cache or the network. Exit Property
                ' still releases the SyncLock.
                If ToBeTranslated Is Nothing Then ToBeTranslated = ""
                If ToBeTranslated = "" Then
                    TranslateIT = ""
                    Exit Property
                End If

                Dim LanguageTranslated As Boolean
                LanguageTranslated = False

                ' The comparison trims and ignores case, so " Hello" for en→de matches a stored
                ' "hello". It also needs a non-blank stored output.
                If (Not LanguageTranslated) AndAlso
                        LCase(Trim(LastInputLanguage)) = LCase(Trim(SourceLangauge)) AndAlso
                        LCase(Trim(LastOutputLanguage)) = LCase(Trim(TargetLanguage)) AndAlso
                        LCase(Trim(ToBeTranslated)) = LCase(Trim(LastInput)) AndAlso
                            Trim(LastOutput) <> "" Then
                    TranslateIT = LastOutput
                    LanguageTranslated = True
                End If

                ' The key lookup is case-sensitive even though the value check after it ignores
                ' case, so "hello" does not find a key stored as "Hello".
                If (Not LanguageTranslated) AndAlso
                    TranslationCache.Count > 0 Then

                    If TranslationCache.ContainsKey(Trim(ToBeTranslated)) Then
                        TransCacheItem = TranslationCache(Trim(ToBeTranslated))
                        If LCase(Trim(TransCacheItem.LastInputLanguage)) = LCase(Trim(SourceLangauge)) AndAlso
                            LCase(Trim(TransCacheItem.LastOutputLanguage)) = LCase(Trim(TargetLanguage)) AndAlso
                            LCase(Trim(ToBeTranslated)) = LCase(Trim(TransCacheItem.LastInput)) AndAlso
                            Trim(TransCacheItem.LastOutput) <> "" Then
                            TranslateIT = TransCacheItem.LastOutput
                            LanguageTranslated = True
                        End If
                    End If
                End If

                If Not LanguageTranslated Then

                    ' A new client is made for each request, and its responses are decoded as
                    ' UTF-8.
                    WebClient = New System.Net.WebClient()
                    WebString = ""
                    UseThisString = ToBeTranslated
                    DownloadedString = ""
                    TranslationResult = ""
                    SplitResult = New String() {}
                    FoundString = ""
                    StartPos = 0
                    C = ""
                    count = 0
                    Check = ""
                    Quality = 0

                    WebClient.Encoding = System.Text.Encoding.UTF8

                    ' Markers are swapped for spaces before sending, and the flag restores markers
                    ' after translation.
                    If InStr(LCase(ToBeTranslated), "%%br%%") > 0 Then
                        UseThisString = Replace(ToBeTranslated, "%%br%%", " ")
                        NewlinesExisted = True
                    End If

                    ' The email goes into the "de" parameter only when it contains both "@" and
                    ' ".". Only the text itself is URL-escaped.
                    If InStr(email, "@") > 0 And InStr(email, ".") > 0 Then
                        WebString = "http://mymemory.translated.net/api/get?q={0}&langpair={1}|{2}&de={3}"
                        WebString = String.Format(WebString, Uri.EscapeDataString(UseThisString), SourceLangauge, TargetLanguage, email)
                    Else
                        WebString = "http://mymemory.translated.net/api/get?q={0}&langpair={1}|{2}"
                        WebString = String.Format(WebString, Uri.EscapeDataString(UseThisString), SourceLangauge, TargetLanguage)
                    End If

                    ' If the request throws, Resume Next goes on after the SyncLock block, so the
                    ' empty string set above is returned and nothing is cached.
                    DownloadedString = WebClient.DownloadString(WebString)
                    WebClient.Dispose()

                    If DownloadedString Is Nothing Then DownloadedString = ""

                    If DownloadedString <> "" Then
                        ' Translate Charactors Like \u003d Into letters
                        If InStr(LCase(DownloadedString), "\u") > 0 Then
                            count = 1
                            Do While count <= 65000 And InStr(StartPos + 1, LCase(DownloadedString), "\u") > 0
                                StartPos = InStr(StartPos + 1, LCase(DownloadedString), "\u")
                                If StartPos > 0 Then
                                    FoundString = Mid(DownloadedString, StartPos + 2, 4)
                                    Err.Clear()
                                    If Val("&H" & FoundString) > 0 And Err.Number = 0 Then
                                        Err.Clear()
                                        C = ChrW(Val("&H" & FoundString))
                                        If Err.Number = 0 And Trim(C) <> "" Then
                                            FoundString = Mid(DownloadedString, StartPos, 6)
                                            DownloadedString = Replace(DownloadedString, FoundString, C)
                                        End If
                                        Err.Clear()
                                    End If
                                End If
                                count = count + 1
                            Loop
                        End If

                        ' Key in on the translatedText Value  ("translatedText":"Counter")
                        FoundString = ""
                        C = ""
                        ' For ..."translatedText":"Counter","match":0.85}, Right keeps the text
                        ' from the key's second letter on, and C is everything up to the first
                        ' colon. What is left after that colon loses up to ten leading quotes,
                        ' giving Counter","match":0.85}...
                        StartPos = InStr(LCase(DownloadedString), "translatedtext")
                        If StartPos > 0 Then
                            FoundString = Trim(Right(DownloadedString, Len(DownloadedString) - StartPos))
                            C = Split(FoundString, ":")(0)
                            FoundString = Trim(Right(FoundString, Len(FoundString) - Len(C) - 1))
                            count = 1
                            Do While Left(FoundString, 1) = """" And count <= 10
                                FoundString = Trim(Right(FoundString, Len(FoundString) - 1))
                                count = count + 1
                            Loop
                            count = 1
                            Do While Right(FoundString, 1) = """" And count <= 10
                                FoundString = Trim(Left(FoundString, Len(FoundString) - 1))
                                count = count + 1
                            Loop

                            If InStr(FoundString, """,""") > 0 Then
                                ' The value before "," in quotes is the translation, "Counter".
                                ' Removing its length plus three leaves match":0.85}..., so Check
                                ' becomes "0.85".
                                TranslationResult = Split(FoundString, """,""")(0)
                                FoundString = Trim(Right(FoundString, Len(FoundString) - Len(TranslationResult) - 3))
                                count = 1
                                Do While Left(TranslationResult, 1) = """" And count <= 10
                                    TranslationResult = Trim(Right(TranslationResult, Len(TranslationResult) - 1))
                                    count = count + 1
                                Loop
                                count = 1
                                Do While Right(TranslationResult, 1) = """" And count <= 10
                                    TranslationResult = Trim(Left(TranslationResult, Len(TranslationResult) - 1))
                                    count = count + 1
                                Loop

                                Check = Trim(Split(FoundString, ":")(1))
                                Check = Trim(Split(Check, "}")(0))

                                If Check <> "" Then
                                    ' CStr(1.11) shows the current culture's decimal separator,
                                    ' and Check is rewritten to use it. Under a German culture,
                                    ' "0.85" becomes "0,85", so CDbl still yields 0.85.
                                    C = CStr(1.11)
                                    If InStr(C, ".") > 0 Then
                                        Check = Replace(Check, ",", ".")
                                    Else
                                        Check = Replace(Check, ".", ",")
                                    End If
                                    Quality = CDbl(Check)
                                End If

                            End If

                        End If

                    End If

                    If TranslationResult Is Nothing Then TranslationResult = ""

                    TranslationResult = Trim(TranslationResult)

                    ' Entities are decoded before storing, so cache hits return the decoded form.
                    ' "&amp;" is decoded after "&apos;" and "&quot;", so "&amp;quot;" ends as
                    ' "&quot;" rather than a quote.
                    TranslationResult = Replace(TranslationResult, "&apos;", "'")
                    TranslationResult = Replace(TranslationResult, "&quot;", """")
                    TranslationResult = Replace(TranslationResult, "&amp;", "&")
                    TranslationResult = Replace(TranslationResult, "&lt;", "<")
                    TranslationResult = Replace(TranslationResult, "&gt;", ">") ' in case there is <html>Something</html>

                    ' Only a non-empty result gets its case adjusted and is cached. An empty
                    ' result is returned but never stored.
                    If TranslationResult <> "" And UseThisString <> "" Then

                        ' Fix double spaces
                        TranslationResult = Replace(TranslationResult, "  ", " ")

                        If FirstCharWasUppercase Then
                            TranslationResult = UppercaseFirstLetter(TranslationResult)
                        Else
                            TranslationResult = LowercaseFirstLetter(TranslationResult)
                        End If

                        ' Every space becomes a marker, not only the original marker positions, so
                        ' "Hallo Welt" becomes "Hallo%%br%%Welt".
                        If NewlinesExisted AndAlso InStr(TranslationResult, " ") > 0 Then
                            TranslationResult = Replace(TranslationResult, " ", "%%br%%")
                        End If

                        ' The stored input is the caller's text, markers included, so that the same
                        ' words with plain spaces are not taken for it.
                        LastInput = ToBeTranslated
                        LastOutput = TranslationResult
                        LastInputLanguage = SourceLangauge
                        LastOutputLanguage = TargetLanguage
                        LastQuality = Quality

                        ' Fills the shared scratch structure, and Add stores a copy of it.
                        TransCacheItem.LastInput = ToBeTranslated
                        TransCacheItem.LastOutput = TranslationResult
                        TransCacheItem.LastInputLanguage = SourceLangauge
                        TransCacheItem.LastOutputLanguage = TargetLanguage
                        TransCacheItem.LastQuality = Quality

                        ' Adds only when the key is absent, so the first stored translation for a
                        ' key stays in place for every later language pair.
                        If TranslationCache.Count = 0 Then
                            TranslationCache.Add(Trim(ToBeTranslated), TransCacheItem)
                        Else
                            If Not TranslationCache.ContainsKey(Trim(ToBeTranslated)) Then
                                TranslationCache.Add(Trim(ToBeTranslated), TransCacheItem)
                            End If
                        End If

                    End If

                    ' *************************************************

                    TranslateIT = TranslationResult

                End If

            End SyncLock ' END OF SyncLock TranslateITLock

            ' Clears any error left by the lookup or parsing so that it does not reach the caller.
            Err.Clear()

        End Get
    End Property


End Module
