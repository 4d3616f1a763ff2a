''' <summary>
''' Checks ByteParser and ByteString on ASCII text: reading lines ended by CRLF or a bare LF, Split
''' with repeated and leading separators, and that a Substring's indices, IndexOf results and copies
''' count from its own offset rather than from the shared buffer.
''' </summary>
Public Class ByteParserTests
    Private Shared Function Bytes(ByVal Text As String) As ByteString
        Dim Buffer() As Byte = Encoding.ASCII.GetBytes(Text)
        Return New ByteString(Buffer, 0, Buffer.Length)
    End Function

    <Fact>
    Public Sub ReadLineTakesCrLfOrLfAndEndsWithNothing()
        Dim Parser As New ByteParser(Encoding.ASCII.GetBytes("AB" & vbCrLf & vbLf & "C" & vbLf & "D"))
        Assert.Equal("AB", Parser.ReadLine().GetString())
        ' The offset is 4 because the LF is at index 3 in A, B, CR, LF: the CR is dropped from the
        ' line but still consumed.
        Assert.Equal(4, Parser.CurrentOffset)
        ' The bare LF that follows gives an empty ByteString, not Nothing; Nothing comes only once
        ' the buffer is used up, after the unterminated "D".
        Assert.True(Parser.ReadLine().IsEmpty)
        Assert.Equal("C", Parser.ReadLine().GetString())
        Assert.Equal("D", Parser.ReadLine().GetString())
        Assert.Null(Parser.ReadLine())
    End Sub

    <Fact>
    Public Sub SplitCollapsesSeparatorsButKeepsALeadingEmptyPart()
        Assert.Equal({"a", "b"}, Array.ConvertAll(Bytes("a,,b,").Split(","c), Function(Part) Part.GetString()))
        Assert.Equal({"", "a"}, Array.ConvertAll(Bytes(",a").Split(","c), Function(Part) Part.GetString()))
    End Sub

    <Fact>
    Public Sub PartsCountFromTheirOwnOffset()
        Dim Part As ByteString = Bytes("key=value;x").Substring(4)
        Assert.Equal("value;x", Part.GetString())
        ' The ";" is at buffer index 9 but at 5 within the part, and the "=" at buffer index 3
        ' lies before the part, so it is not found.
        Assert.Equal(5, Part.IndexOf(";"c))
        Assert.Equal(-1, Part.IndexOf("="c))
        Assert.Equal(AscW("v"c), Part(0))
        Assert.Equal(Encoding.ASCII.GetBytes("val"), Part.Substring(0, 3).GetBytes())
        ' Substring(7) on a part of length 7 has length 0, so GetBytes gives an empty array.
        Assert.Empty(Part.Substring(7).GetBytes())
    End Sub
End Class
