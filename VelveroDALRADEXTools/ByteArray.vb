''' <summary>
''' A growing byte array. Numbers are appended and read big-endian, as GeneralConvert makes them.
''' The readers take the position ByRef and move it past what they read when bAdvance is True.
''' </summary>
Public Class ByteArray

    ''' <summary>
    ''' Not locked, unlike BufferAllocated.
    ''' </summary>
    Private ReadOnly arrData As New List(Of Byte)

    Public Sub New()
    End Sub

    Public Sub New(ByVal arrBytes() As Byte)
        Append(arrBytes)
    End Sub

    ''' <summary>
    ''' The setter only shrinks the array. Setting 3 on five bytes keeps the first three, and a
    ''' value of Count or more changes nothing.
    ''' </summary>
    Public Property Len() As Integer
        Get
            Return arrData.Count
        End Get
        Set(ByVal iValue As Integer)
            If iValue < arrData.Count Then arrData.RemoveRange(iValue, arrData.Count - iValue)
        End Set
    End Property

    ''' <summary>
    ''' Both accessors copy. Setting Nothing leaves the array empty.
    ''' </summary>
    Public Property Array() As Byte()
        Get
            Return arrData.ToArray()
        End Get
        Set(ByVal arrValue As Byte())
            arrData.Clear()
            Append(arrValue)
        End Set
    End Property

    Public Function ArrayGet() As Byte()
        Return arrData.ToArray()
    End Function

#Region "Append"
    Public Sub Append(ByVal arrBytes() As Byte)
        If arrBytes IsNot Nothing Then arrData.AddRange(arrBytes)
    End Sub

    Public Sub Append(ByVal bValue As Byte)
        arrData.Add(bValue)
    End Sub

    Public Sub Append(ByVal iValue As Short)
        Append(GeneralConvert.Short2Bytes(iValue))
    End Sub

    Public Sub Append(ByVal iValue As Integer)
        Append(GeneralConvert.Int2Bytes(iValue))
    End Sub

    ''' <summary>
    ''' BitConverter follows the machine's byte order. After the reversal, on a little-endian
    ''' machine 1L becomes 00 00 00 00 00 00 00 01.
    ''' </summary>
    Public Sub Append(ByVal lValue As Long)
        Dim arrBytes() As Byte = BitConverter.GetBytes(lValue)
        System.Array.Reverse(arrBytes)
        Append(arrBytes)
    End Sub

    ''' <summary>The text's length as an Integer, then its bytes.</summary>
    Public Sub AppendVar(ByVal sText As String)
        Dim arrBytes() As Byte = GeneralConvert.String2Bytes(sText)
        Append(arrBytes.Length)
        Append(arrBytes)
    End Sub
#End Region

#Region "Value"
    ''' <summary>iLength bytes from iPos, fewer where the array ends first.</summary>
    Public Function ValueBytes(ByRef iPos As Integer, ByVal iLength As Integer, Optional ByVal bAdvance As Boolean = False) As Byte()
        ' The range is clipped to the array's end. With ten bytes, iPos 8 and iLength 4 give bytes
        ' 8 and 9 only, and an iPos past the end gives an empty array.
        Dim iStart As Integer = Math.Min(iPos, arrData.Count)
        Dim arrBytes() As Byte = arrData.GetRange(iStart, Math.Max(0, Math.Min(iLength, arrData.Count - iStart))).ToArray()
        ' The position advances by the length asked for, not by the bytes returned, so the example
        ' above leaves iPos at 12.
        If bAdvance Then iPos += iLength
        Return arrBytes
    End Function

    Public Function ValueByte(ByRef iPos As Integer, Optional ByVal bAdvance As Boolean = False) As Byte
        ' At or past the end, ValueBytes returns an empty array, and indexing element 0 then
        ' throws.
        Return ValueBytes(iPos, 1, bAdvance)(0)
    End Function

    Public Function ValueShort(ByRef iPos As Integer, Optional ByVal bAdvance As Boolean = False) As Short
        Return GeneralConvert.Bytes2Short(ValueBytes(iPos, 2, bAdvance))
    End Function

    Public Function ValueInt(ByRef iPos As Integer, Optional ByVal bAdvance As Boolean = False, Optional ByVal bMSBFirst As Boolean = True) As Integer
        Return GeneralConvert.Bytes2Int(ValueBytes(iPos, 4, bAdvance), bMSBFirst, 0)
    End Function

    Public Function ValueString(ByRef iPos As Integer, ByVal iLength As Integer, Optional ByVal bAdvance As Boolean = False) As String
        Return GeneralConvert.Bytes2String(ValueBytes(iPos, iLength, bAdvance))
    End Function

    ''' <summary>Reads what AppendVar wrote.</summary>
    Public Function ValueVarBytes(ByRef iPos As Integer, Optional ByVal bAdvance As Boolean = False) As Byte()
        ' A local copy is read through, so the caller's position moves only when bAdvance is set.
        ' Example: from iPos 0 with a length field of 3, the bytes are 4 to 6 and iPos becomes 7.
        Dim iStart As Integer = iPos
        Dim iLength As Integer = ValueInt(iStart, True)
        Dim arrBytes() As Byte = ValueBytes(iStart, iLength, True)
        If bAdvance Then iPos = iStart
        Return arrBytes
    End Function

    Public Function ValueVarString(ByRef iPos As Integer, Optional ByVal bAdvance As Boolean = False) As String
        Return GeneralConvert.Bytes2String(ValueVarBytes(iPos, bAdvance))
    End Function
#End Region

End Class
