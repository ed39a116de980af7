' Wraps byte payloads in frames and unwraps them again. A frame is STX (0x02), then the payload
' with each 0x10 or 0x03 byte preceded by a 0x10 escape, then ETX (0x03) and one XOR checksum
' byte. Write and both Read overloads checksum the payload bytes and the ETX. WriteSerial and
' ReadSerial also fold each escape byte into the checksum, so frames holding escaped bytes only
' check out with the matching reader. The ByRef Read reports how many buffer bytes it consumed,
' while the other readers return the payload or Nothing.
Imports Velvero.DALRADEXTools

Public Class ACUPacket
    ''' <summary>
    ''' Example: payload 41 03 becomes 02 41 10 03 03 41, because 0x41 xor 0x03 xor the ETX 0x03
    ''' gives 0x41 and the escape byte is not counted. The checksum byte is appended unescaped.
    ''' </summary>
    Public Shared Function Write(arrData() As Byte) As Byte()
        Dim i As Integer
        Dim sBuffer As New ByteArray
        Dim nChk As Byte = 0

        sBuffer.Append(CByte(2))
        For i = 0 To arrData.Length - 1
            ' Without the escape, a payload 0x10 would be read as an escape and a payload 0x03 as
            ' the end of the frame.
            If arrData(i) = &H10 Then
                sBuffer.Append(CByte(&H10))
            End If
            If arrData(i) = &H3 Then
                sBuffer.Append(CByte(&H10))
            End If
            nChk = nChk Xor arrData(i)
            sBuffer.Append(arrData(i))
        Next
        sBuffer.Append(CByte(&H3))
        nChk = nChk Xor &H3
        sBuffer.Append(nChk)

        Return sBuffer.Array
    End Function
    ''' <summary>
    ''' Example: payload 41 03 gives 0x41 xor 0x10 xor 0x03 xor 0x03 = 0x51, so the frame ends 03 51
    ''' instead of the 03 41 from Write.
    ''' </summary>
    Public Shared Function WriteSerial(arrData() As Byte) As Byte()
        Dim i As Integer
        Dim sBuffer As New ByteArray
        Dim nChk As Byte = 0

        sBuffer.Append(CByte(2))
        For i = 0 To arrData.Length - 1
            If arrData(i) = &H10 Then
                sBuffer.Append(CByte(&H10))
                nChk = nChk Xor CByte(&H10)
            End If
            If arrData(i) = &H3 Then
                sBuffer.Append(CByte(&H10))
                nChk = nChk Xor CByte(&H10)
            End If
            nChk = nChk Xor arrData(i)
            sBuffer.Append(arrData(i))
        Next
        sBuffer.Append(CByte(&H3))
        nChk = nChk Xor &H3
        sBuffer.Append(nChk)

        Return sBuffer.Array
    End Function
    ''' <summary>
    ''' Decodes the first frame in sData into sPacket and returns how many bytes of sData it used
    ''' up, counted from index 0, so bytes before the STX are included. A return of 0 means no
    ''' packet was taken. With bReturnOnlyCompletePacket False, a truncated or badly escaped frame
    ''' still yields its payload so far. Its checksum matches Write.
    ''' </summary>
    Public Shared Function Read(ByRef sPacket() As Byte, ByVal sData() As Byte, Optional ByVal bReturnOnlyCompletePacket As Boolean = True) As Integer
        Dim nStartIndex As Integer
        Dim sBuffer As New ByteArray
        Dim nPacketLength As Integer
        Dim nChk As Byte

        If sData Is Nothing Then Return 0

        Try
            nStartIndex = 0
            ' An empty array makes sData(0) throw, and the Catch turns that into 0.
            Do While sData(nStartIndex) <> &H2
                nStartIndex += 1
                If nStartIndex >= sData.Length Then
                    Return 0
                End If
            Loop
            nChk = 0
            nStartIndex += 1
            For nPacketLength = nStartIndex To sData.Length - 1
                Select Case sData(nPacketLength)
                    Case &H10
                        ' A trailing escape means the frame is incomplete, and partial mode counts
                        ' that escape byte as consumed.
                        If nPacketLength + 1 >= sData.Length Then
                            If bReturnOnlyCompletePacket Then
                                Return 0
                            End If
                            sPacket = sBuffer.Array
                            Return nPacketLength + 1
                        End If

                        Select Case sData(nPacketLength + 1)
                            Case &H10
                                sBuffer.Append(CByte(&H10))
                                nChk = nChk Xor &H10
                            Case &H3
                                sBuffer.Append(CByte(&H3))
                                nChk = nChk Xor &H3
                            ' Partial mode counts the bytes up to, but not including, the bad
                            ' escape.
                            Case Else
                                If bReturnOnlyCompletePacket Then
                                    Return 0
                                Else
                                    sPacket = sBuffer.Array
                                    Return nPacketLength
                                End If
                        End Select

                        ' Steps over the escaped byte, and the For loop then moves past it.
                        nPacketLength += 1
                    Case &H3
                        nChk = nChk Xor &H3

                        If nPacketLength + 1 >= sData.Length Then
                            If bReturnOnlyCompletePacket Then
                                Return 0
                            Else
                                sPacket = sBuffer.Array
                                Return nPacketLength + 1
                            End If
                        End If

                        ' A mismatch rejects the frame only in complete-only mode; otherwise the
                        ' payload is still returned.
                        If sData(nPacketLength + 1) <> nChk Then
                            If bReturnOnlyCompletePacket Then
                                Return 0
                            End If
                        End If

                        sPacket = sBuffer.Array
                        ' For 02 41 10 03 03 41 the ETX is at index 4, so 6 is returned, which
                        ' includes the checksum byte.
                        Return nPacketLength + 2
                    Case Else
                        nChk = nChk Xor sData(nPacketLength)
                        sBuffer.Append(sData(nPacketLength))
                End Select
            Next
            ' No ETX was found; after the loop nPacketLength equals sData.Length, so partial mode
            ' consumes the whole buffer.
            If bReturnOnlyCompletePacket Then
                Return 0
            Else
                sPacket = sBuffer.Array
                Return nPacketLength
            End If
        Catch
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Returns the payload of one whole frame, or Nothing on a missing STX, a bad escape, a
    ''' checksum mismatch or early end.
    ''' </summary>
    Public Shared Function Read(ByVal arrPacket() As Byte) As Byte()
        Dim nStartIndex As Integer
        Dim sBuffer As New ByteArray
        Dim nPacketLength As Integer
        Dim nChk As Byte

        If arrPacket Is Nothing Then Return Nothing

        Try
            nStartIndex = 0
            Do While arrPacket(nStartIndex) <> &H2
                nStartIndex += 1
                If nStartIndex >= arrPacket.Length Then
                    Return Nothing
                End If
            Loop
            nChk = 0
            nStartIndex += 1
            For nPacketLength = nStartIndex To arrPacket.Length - 1
                Select Case arrPacket(nPacketLength)
                    Case &H10
                        ' When the escape or ETX is the last byte, reading the next index throws
                        ' and the Catch returns Nothing.
                        Select Case arrPacket(nPacketLength + 1)
                            Case &H10
                                sBuffer.Append(CByte(&H10))
                                nChk = nChk Xor &H10
                            Case &H3
                                sBuffer.Append(CByte(&H3))
                                nChk = nChk Xor &H3
                            Case Else
                                Return Nothing
                        End Select
                        nPacketLength += 1
                    Case &H3
                        nChk = nChk Xor &H3
                        If arrPacket(nPacketLength + 1) <> nChk Then
                            Return Nothing
                        End If
                        Return sBuffer.Array
                    Case Else
                        nChk = nChk Xor arrPacket(nPacketLength)
                        sBuffer.Append(arrPacket(nPacketLength))
                End Select
            Next
        Catch
            Return Nothing
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Pairs with WriteSerial and differs from the one-argument Read only by also XORing each
    ''' escape byte into the checksum.
    ''' </summary>
    Public Shared Function ReadSerial(ByVal arrPacket() As Byte) As Byte()
        Dim nStartIndex As Integer
        Dim sBuffer As New ByteArray
        Dim nPacketLength As Integer
        Dim nChk As Byte

        If arrPacket Is Nothing Then Return Nothing

        Try
            nStartIndex = 0
            Do While arrPacket(nStartIndex) <> &H2
                nStartIndex += 1
                If nStartIndex >= arrPacket.Length Then
                    Return Nothing
                End If
            Loop
            nChk = 0
            nStartIndex += 1
            For nPacketLength = nStartIndex To arrPacket.Length - 1
                Select Case arrPacket(nPacketLength)
                    Case &H10
                        nChk = nChk Xor &H10
                        Select Case arrPacket(nPacketLength + 1)
                            Case &H10
                                sBuffer.Append(CByte(&H10))
                                nChk = nChk Xor &H10
                            Case &H3
                                sBuffer.Append(CByte(&H3))
                                nChk = nChk Xor &H3
                            Case Else
                                Return Nothing
                        End Select
                        nPacketLength += 1
                    Case &H3
                        nChk = nChk Xor &H3
                        If arrPacket(nPacketLength + 1) <> nChk Then
                            Return Nothing
                        End If
                        Return sBuffer.Array
                    Case Else
                        nChk = nChk Xor arrPacket(nPacketLength)
                        sBuffer.Append(arrPacket(nPacketLength))
                End Select
            Next
        Catch
            Return Nothing
        End Try
        Return Nothing
    End Function
End Class
