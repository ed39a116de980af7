Imports System.Text

''' <summary>
''' Conversions between numbers, bytes and text. Numbers are big-endian (most significant byte
''' first); text is one byte per character (ISO-8859-1).
''' </summary>
Public NotInheritable Class GeneralConvert

    Private Shared ReadOnly oLatin1 As Encoding = Encoding.GetEncoding("ISO-8859-1")

    Private Sub New()
    End Sub

#Region "Numbers"
    Public Shared Function Int2Bytes(ByVal iValue As Integer) As Byte()
        Dim arrBytes(3) As Byte
        Int2Bytes(arrBytes, 0, iValue)
        Return arrBytes
    End Function

    ''' <summary>Writes the 4 bytes of iValue into arrBuffer at iOffset.</summary>
    Public Shared Sub Int2Bytes(ByVal arrBuffer() As Byte, ByVal iOffset As Integer, ByVal iValue As Integer)
        For i As Integer = 0 To 3
            arrBuffer(iOffset + i) = CByte((iValue >> (8 * (3 - i))) And &HFF)
        Next
    End Sub

    Public Shared Function Short2Bytes(ByVal iValue As Short) As Byte()
        Return New Byte() {CByte((iValue >> 8) And &HFF), CByte(iValue And &HFF)}
    End Function

    Public Shared Function Byte2Bytes(ByVal bValue As Byte) As Byte()
        Return New Byte() {bValue}
    End Function

    ''' <summary>Up to 8 bytes from iOffset, most or least significant first.</summary>
    Private Shared Function Bytes2Number(ByVal arrBytes() As Byte, ByVal iOffset As Integer, ByVal iCount As Integer, ByVal bMSBFirst As Boolean) As Long
        Dim lValue As Long = 0
        iCount = Math.Min(iCount, arrBytes.Length - iOffset)
        For i As Integer = 0 To iCount - 1
            If bMSBFirst Then
                lValue = (lValue << 8) Or arrBytes(iOffset + i)
            Else
                lValue = lValue Or (CLng(arrBytes(iOffset + i)) << (8 * i))
            End If
        Next
        Return lValue
    End Function

    Public Shared Function Bytes2Int(ByVal arrBytes() As Byte) As Integer
        Return Bytes2Int(arrBytes, True, 0)
    End Function

    Public Shared Function Bytes2Int(ByVal arrBytes() As Byte, ByVal bMSBFirst As Boolean, ByVal iOffset As Integer) As Integer
        Return BitConverter.ToInt32(BitConverter.GetBytes(Bytes2Number(arrBytes, iOffset, 4, bMSBFirst)), 0)
    End Function

    ''' <summary>Signed, so 0xFFFF gives -1.</summary>
    Public Shared Function Bytes2Short(ByVal arrBytes() As Byte) As Short
        Return BitConverter.ToInt16(BitConverter.GetBytes(Bytes2Number(arrBytes, 0, 2, True)), 0)
    End Function

    Public Shared Function Bytes2Long(ByVal arrBytes() As Byte) As Long
        Return Bytes2Number(arrBytes, 0, 8, True)
    End Function

    Public Shared Function Int2IP(ByVal iIP As Integer) As String
        Dim arrBytes() As Byte = Int2Bytes(iIP)
        Return String.Join(".", Array.ConvertAll(arrBytes, Function(b) CStr(b)))
    End Function

    Public Shared Function IP2Int(ByVal sIP As String) As Integer
        Return Bytes2Int(Net.IPAddress.Parse(sIP).GetAddressBytes())
    End Function
#End Region

#Region "Text and hex"
    Public Shared Function String2Bytes(ByVal sText As String) As Byte()
        If sText Is Nothing Then Return New Byte() {}
        Return oLatin1.GetBytes(sText)
    End Function

    Public Shared Function Bytes2String(ByVal arrBytes() As Byte) As String
        If arrBytes Is Nothing Then Return ""
        Return oLatin1.GetString(arrBytes)
    End Function

    Public Shared Function Byte2Hex(ByVal bValue As Byte) As String
        Return bValue.ToString("X2")
    End Function

    Public Shared Function Bytes2Hex(ByVal arrBytes() As Byte) As String
        If arrBytes Is Nothing Then Return ""
        Return BitConverter.ToString(arrBytes).Replace("-", "")
    End Function

    ''' <summary>"0A1B" gives 0A 1B.</summary>
    Public Shared Function Hex2Bytes(ByVal sHex As String) As Byte()
        Dim arrBytes(sHex.Length \ 2 - 1) As Byte
        For i As Integer = 0 To arrBytes.Length - 1
            arrBytes(i) = Convert.ToByte(sHex.Substring(2 * i, 2), 16)
        Next
        Return arrBytes
    End Function

    Public Shared Function String2Hex(ByVal sText As String) As String
        Return Bytes2Hex(String2Bytes(sText))
    End Function

    Public Shared Function Hex2String(ByVal sHex As String) As String
        Return Bytes2String(Hex2Bytes(sHex))
    End Function

    ''' <summary>"10100001" for &amp;HA1, most significant bit first.</summary>
    Public Shared Function Byte2BitString(ByVal bValue As Byte) As String
        Return Convert.ToString(bValue, 2).PadLeft(8, "0"c)
    End Function

    ''' <summary>A terminal's text without its control characters; line ends and tabs stay.</summary>
    Public Shared Function EFT2Str(ByVal sText As String) As String
        Dim oText As New StringBuilder
        For Each c As Char In sText
            If c >= " "c OrElse c = vbCr OrElse c = vbLf OrElse c = vbTab Then oText.Append(c)
        Next
        Return oText.ToString()
    End Function

    ''' <summary>The text with the characters that XML reserves escaped.</summary>
    Public Shared Function Str2Xml(ByVal sText As String) As String
        Return Security.SecurityElement.Escape(sText)
    End Function
#End Region

#Region "Byte arrays"
    ''' <summary>The first iLength bytes.</summary>
    Public Shared Function GetBytes(ByVal arrBytes() As Byte, ByVal iLength As Integer) As Byte()
        Dim arrResult(iLength - 1) As Byte
        Array.Copy(arrBytes, arrResult, iLength)
        Return arrResult
    End Function

    ''' <summary>The index of the first occurrence of arrFind in arrBytes, -1 when there is none.</summary>
    Public Shared Function BytesFind(ByVal arrBytes() As Byte, ByVal arrFind() As Byte) As Integer
        For i As Integer = 0 To arrBytes.Length - arrFind.Length
            Dim j As Integer = 0
            Do While j < arrFind.Length AndAlso arrBytes(i + j) = arrFind(j)
                j += 1
            Loop
            If j = arrFind.Length Then Return i
        Next
        Return -1
    End Function

    ''' <summary>The bytes before index iEnd; all of them when iEnd is negative.</summary>
    Public Shared Function BytesCut(ByVal arrBytes() As Byte, ByVal iEnd As Integer) As Byte()
        If iEnd < 0 Then Return arrBytes
        Return GetBytes(arrBytes, iEnd)
    End Function
#End Region

#Region "Strings"
    ''' <summary>Pads with zeros on the left to iLength characters.</summary>
    Public Shared Function TeeAlkuNolla(ByVal sText As String, ByVal iLength As Integer) As String
        Return TeeEtuMerkki(sText, "0", iLength)
    End Function

    ''' <summary>Pads with sChar on the left to iLength characters.</summary>
    Public Shared Function TeeEtuMerkki(ByVal sText As String, ByVal sChar As String, ByVal iLength As Integer) As String
        Return sText.PadLeft(iLength, CChar(sChar))
    End Function

    ''' <summary>Pads with spaces on the right to iLength characters.</summary>
    Public Shared Function TeeLoppuSpace(ByVal sText As String, ByVal iLength As Integer) As String
        Return TeeLoppuMerkki(sText, " ", iLength)
    End Function

    ''' <summary>Pads with sChar on the right to iLength characters.</summary>
    Public Shared Function TeeLoppuMerkki(ByVal sText As String, ByVal sChar As String, ByVal iLength As Integer) As String
        Return sText.PadRight(iLength, CChar(sChar))
    End Function

    ''' <summary>The text without the sChar characters that lead it.</summary>
    Public Shared Function PoistaEtuMerkki(ByVal sText As String, ByVal sChar As String) As String
        Return sText.TrimStart(CChar(sChar))
    End Function

    ''' <summary>The text before the first sSeparator; sText keeps what follows it (nothing when there is none).</summary>
    Public Shared Function CutString(ByRef sText As String, ByVal sSeparator As String) As String
        Dim iPos As Integer = sText.IndexOf(sSeparator, StringComparison.Ordinal)
        Dim sHead As String
        If iPos < 0 Then
            sHead = sText
            sText = ""
        Else
            sHead = sText.Substring(0, iPos)
            sText = sText.Substring(iPos + sSeparator.Length)
        End If
        Return sHead
    End Function
#End Region

End Class
