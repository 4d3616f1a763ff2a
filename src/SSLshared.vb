''' <summary>
''' Keeps process-wide server settings and provides two helpers for parsing raw byte buffers.
''' BufferSizes and NoActivityTimeOut cache a registry value in a private field and treat anything
''' below 1000 as unset. On a read that finds them unset, they load the stored value or fall back to
''' a default and persist it. ByteParser walks a byte array line by line and hands out ByteString
''' views that share that array instead of copying it, and ByteString indexes, searches, splits and
''' decodes relative to its own offset and length.
''' </summary>
Module SSLshared
    Public DoEnd As Boolean = False
    Private _BufferSizes As Integer = 0
    Public TimeOutSEC As Integer = 60
    Public ConnectionCount As Long = 0
    Private _NoActivityTimeOut As Long = 0
    ''' <summary>
    ''' Only NoActivityTimeOut checks this flag; BufferSizes writes to the registry regardless of
    ''' it.
    ''' </summary>
    Public DoNotWrite2Registry As Boolean = False
    Public Property BufferSizes As Integer
        Get
            On Error Resume Next
            ' A cached value of 1000 or more skips the registry. Otherwise the stored string is
            ' converted to Integer; if it is missing or not numeric, the error is swallowed and
            ' the field keeps its old value.
            If _BufferSizes < 1000 Then _BufferSizes = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\WebServer\BufferSizes", True, True))
            ' Both statements after Then belong to the single-line If, so 8192 is assigned and
            ' written back only when the value is still below 1000. Example: a stored 500 becomes
            ' 8192 in memory and in the registry.
            If _BufferSizes < 1000 Then _BufferSizes = 8192 : PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\WebServer\BufferSizes", True, True) = _BufferSizes
            Err.Clear()
            Return _BufferSizes
        End Get
        Set(value As Integer)
            On Error Resume Next
            ' Values below 1000 stay in memory but are not persisted, and the getter treats them
            ' as unset. Example: setting 500, then reading, returns the registry value, or 8192 if
            ' none is stored.
            If value > 999 Then PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\WebServer\BufferSizes", True, True) = value
            _BufferSizes = value
            Err.Clear()
        End Set
    End Property

    Public Property NoActivityTimeOut As Long
        Get
            On Error Resume Next
            If _NoActivityTimeOut < 1000 Then _NoActivityTimeOut = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\WebServer\NoActivityTimeOut", True, True))
            ' The nested If is part of the outer single-line If, so 5000 is assigned only when
            ' nothing usable was found, and it is written back only when DoNotWrite2Registry is
            ' False.
            If _NoActivityTimeOut < 1000 Then _NoActivityTimeOut = 5000 : If Not SSLshared.DoNotWrite2Registry Then PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\WebServer\NoActivityTimeOut", True, True) = _NoActivityTimeOut
            Err.Clear()
            Return _NoActivityTimeOut
        End Get
        Set(value As Long)
            On Error Resume Next
            If value > 999 And Not SSLshared.DoNotWrite2Registry Then PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\WebServer\NoActivityTimeOut", True, True) = value
            _NoActivityTimeOut = value
            Err.Clear()
        End Set
    End Property
End Module

''' <summary>
''' Used to read from an array of bytes.
''' </summary>
Class ByteParser
    Private _bytes As Byte()
    Private _pos As Integer

    Friend Sub New(ByVal bytes As Byte())
        _bytes = bytes
    End Sub

    ''' <summary>
    ''' Gets the current reading position.
    ''' </summary>
    Friend ReadOnly Property CurrentOffset() As Integer
        Get
            Return _pos
        End Get
    End Property

    ''' <summary>
    ''' Reads one line where lines are terminated with CRLF. The
    ''' CRLF is not included.
    ''' </summary>
    Friend Function ReadLine() As ByteString
        ' Scans from _pos for a line feed and drops one carriage return directly before it.
        ' Example: for A B CR LF C, the first call returns AB and sets _pos to 4, the second
        ' returns C, and the third returns Nothing. A bare LF gives an empty ByteString, not
        ' Nothing.
        Dim line As ByteString = Nothing
        For n As Integer = _pos To _bytes.Length - 1
            If _bytes(n) = 10 Then
                Dim lineLen As Integer = n - _pos
                If lineLen > 0 AndAlso _bytes(n - 1) = 13 Then
                    lineLen -= 1
                End If
                line = New ByteString(_bytes, _pos, lineLen)
                _pos = n + 1
                Return line
            End If
        Next
        If _pos < _bytes.Length Then
            line = New ByteString(_bytes, _pos, _bytes.Length - _pos)
        End If
        _pos = _bytes.Length
        Return line
    End Function
End Class

''' <summary>
''' Represents a string that is to be parsed within a buffer.
''' 
''' Careful: What this class may gain in performance it loses in
''' safety and usability.
''' </summary>
Class ByteString
    Private _bytes As Byte()
    Private _offset As Integer
    Private _length As Integer

    Friend Sub New(ByVal bytes As Byte(), ByVal offset As Integer, ByVal length As Integer)
        _bytes = bytes
        _offset = offset
        _length = length
    End Sub

    Friend ReadOnly Property Bytes() As Byte()
        Get
            Return _bytes
        End Get
    End Property

    Friend ReadOnly Property IsEmpty() As Boolean
        Get
            Return (_bytes Is Nothing) OrElse (_length = 0)
        End Get
    End Property

    Friend ReadOnly Property Length() As Integer
        Get
            Return _length
        End Get
    End Property

    Friend ReadOnly Property Offset() As Integer
        Get
            Return _offset
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As Byte
        Get
            ' The index is relative to _offset, and the only range check is the array's own, so an
            ' index past _length reads neighbouring bytes of the shared buffer.
            Return _bytes(_offset + index)
        End Get
    End Property

    Friend Function GetString() As String
        Return GetString(System.Text.Encoding.UTF8)
    End Function

    Friend Function GetString(ByVal enc As System.Text.Encoding) As String
        If IsEmpty Then
            Return String.Empty
        End If
        Return enc.GetString(_bytes, _offset, _length)
    End Function

    Friend Function GetBytes() As Byte()
        Dim copy As Byte() = New Byte(_length - 1) {}
        If _length > 0 Then
            System.Buffer.BlockCopy(_bytes, _offset, copy, 0, _length)
        End If
        Return copy
    End Function

    Friend Overloads Function IndexOf(ByVal ch As Char) As Integer
        Return IndexOf(ch, 0)
    End Function

    Friend Overloads Function IndexOf(ByVal ch As Char, ByVal offset As Integer) As Integer
        For n As Integer = offset To _length - 1
            ' Each byte is compared with the character code converted to Byte, so ch needs a code
            ' below 256 or CByte throws; the result is relative to this view.
            If Me(n) = CByte(AscW(ch)) Then
                Return n
            End If
        Next
        Return -1
    End Function

    Friend Overloads Function Substring(ByVal offset As Integer) As ByteString
        Return Substring(offset, _length - offset)
    End Function

    Friend Overloads Function Substring(ByVal offset As Integer, ByVal len As Integer) As ByteString
        Return New ByteString(_bytes, _offset + offset, len)
    End Function

    Friend Function Split(ByVal sep As Char) As ByteString()
        Dim list As New List(Of ByteString)()
        Dim offset As Integer = 0
        ' Runs of separators collapse, a leading separator gives an empty first part, and trailing
        ' ones add nothing. Example: a,,b, splits into a and b, because after b the offset reaches
        ' the length 5.
        While offset < _length
            Dim index As Integer = IndexOf(sep, offset)
            If index < 0 Then
                Exit While
            End If
            list.Add(Substring(offset, index - offset))
            offset = index + 1
            While (offset < _length) AndAlso (Me(offset) = CByte(AscW(sep)))
                offset += 1
            End While
        End While
        If offset < _length Then
            list.Add(Substring(offset))
        End If
        Return list.ToArray()
    End Function

End Class
