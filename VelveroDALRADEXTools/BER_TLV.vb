''' <summary>
''' BER-TLV tags, as EMV writes them: a tag of one byte, or more where its low five bits are all
''' set (then each further byte with its high bit set is followed by another); a length of one
''' byte below 128, else 81 or 82 and one or two length bytes; then the value. Tags keep the order
''' in which they were first written.
''' </summary>
Public Class BER_TLV

    Private ReadOnly arrTags As New List(Of KeyValuePair(Of String, Byte()))

    Public ReadOnly Property Count() As Integer
        Get
            Return arrTags.Count
        End Get
    End Property

    Private Function IndexOf(ByVal sTag As String) As Integer
        Return arrTags.FindIndex(Function(oTag) String.Equals(oTag.Key, sTag, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Sub DeleteTag(ByVal iIndex As Integer)
        arrTags.RemoveAt(iIndex)
    End Sub

#Region "Write"
    ''' <summary>Sets the tag's value, in place of an earlier one.</summary>
    Public Sub WriteTAG(ByVal sTag As String, ByVal arrValue() As Byte)
        If arrValue Is Nothing Then arrValue = New Byte() {}
        Dim oTag As New KeyValuePair(Of String, Byte())(sTag.ToUpperInvariant(), arrValue)
        Dim iIndex As Integer = IndexOf(sTag)
        If iIndex < 0 Then arrTags.Add(oTag) Else arrTags(iIndex) = oTag
    End Sub

    Public Sub WriteTAG(ByVal arrTag() As Byte, ByVal arrValue() As Byte)
        WriteTAG(GeneralConvert.Bytes2Hex(arrTag), arrValue)
    End Sub
#End Region

#Region "Read"
    ''' <summary>False when the tag is missing.</summary>
    Public Function ReadTAG(ByVal sTag As String, ByRef arrValue() As Byte) As Boolean
        Dim iIndex As Integer = IndexOf(sTag)
        If iIndex < 0 Then Return False
        arrValue = arrTags(iIndex).Value
        Return True
    End Function

    Public Function ReadTAG(ByVal arrTag() As Byte, ByRef arrValue() As Byte) As Boolean
        Return ReadTAG(GeneralConvert.Bytes2Hex(arrTag), arrValue)
    End Function

    ''' <summary>Nothing when the tag is missing.</summary>
    Public Function ReadTAG_Bytes(ByVal sTag As String) As Byte()
        Dim arrValue() As Byte = Nothing
        ReadTAG(sTag, arrValue)
        Return arrValue
    End Function

    ''' <summary>The value as a big-endian number; 0 when the tag is missing.</summary>
    Public Function ReadTAG_Integer(ByVal sTag As String) As Integer
        Dim arrValue() As Byte = Nothing
        If Not ReadTAG(sTag, arrValue) OrElse arrValue.Length = 0 Then Return 0
        Dim iValue As Integer = 0
        For Each b As Byte In arrValue
            iValue = (iValue << 8) Or b
        Next
        Return iValue
    End Function

    ''' <summary>The value as text; "" when the tag is missing.</summary>
    Public Function ReadTAG_String(ByVal sTag As String) As String
        Return GeneralConvert.Bytes2String(ReadTAG_Bytes(sTag))
    End Function
#End Region

#Region "Message"
    ''' <summary>The tags encoded one after another.</summary>
    Public Function MessageGet(ByRef arrMessage() As Byte) As Boolean
        Dim oMessage As New ByteArray
        For Each oTag As KeyValuePair(Of String, Byte()) In arrTags
            oMessage.Append(GeneralConvert.Hex2Bytes(oTag.Key))
            Dim iLength As Integer = oTag.Value.Length
            If iLength < &H80 Then
                oMessage.Append(CByte(iLength))
            ElseIf iLength <= &HFF Then
                oMessage.Append(CByte(&H81))
                oMessage.Append(CByte(iLength))
            Else
                oMessage.Append(CByte(&H82))
                oMessage.Append(CShort(iLength))
            End If
            oMessage.Append(oTag.Value)
        Next
        arrMessage = oMessage.ArrayGet()
        Return True
    End Function

    ''' <summary>Takes the tags of an encoded message in place of the ones held; False when it does not decode.</summary>
    Public Function MessagePut(ByVal arrMessage() As Byte) As Boolean
        arrTags.Clear()
        Try
            Dim iPos As Integer = 0
            Do While arrMessage IsNot Nothing AndAlso iPos < arrMessage.Length
                Dim iStart As Integer = iPos
                iPos += 1
                If (arrMessage(iStart) And &H1F) = &H1F Then
                    Do While (arrMessage(iPos) And &H80) <> 0
                        iPos += 1
                    Loop
                    iPos += 1
                End If
                Dim arrTag(iPos - iStart - 1) As Byte
                Array.Copy(arrMessage, iStart, arrTag, 0, arrTag.Length)
                Dim iLength As Integer = arrMessage(iPos)
                iPos += 1
                If iLength > &H80 Then
                    Dim iBytes As Integer = iLength And &H7F
                    iLength = 0
                    For i As Integer = 1 To iBytes
                        iLength = (iLength << 8) Or arrMessage(iPos)
                        iPos += 1
                    Next
                End If
                Dim arrValue(iLength - 1) As Byte
                Array.Copy(arrMessage, iPos, arrValue, 0, iLength)
                iPos += iLength
                WriteTAG(arrTag, arrValue)
            Loop
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>One "tag=value" line per tag, both in hex.</summary>
    Public ReadOnly Property DebugMessage() As String
        Get
            Dim oText As New Text.StringBuilder
            For Each oTag As KeyValuePair(Of String, Byte()) In arrTags
                oText.Append(oTag.Key & "=" & GeneralConvert.Bytes2Hex(oTag.Value) & vbCrLf)
            Next
            Return oText.ToString()
        End Get
    End Property
#End Region

End Class
