' STAND-IN for the ML30 terminal that ML30RS reaches on a serial line.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports Velvero.DALRADEXTools

''' <summary>
''' The ML30 terminal. A frame is 01, a message id, 00, a control byte (80 answers the peer's id,
''' 40 NACK, 20 data follows, 08 reset, 04 a 4-byte length follows), the XOR of the header bytes
''' after 01, then the data: a tunnel packet (F1 F1 F1, type, length, command number, application
''' type, connection or status, command, data length, data) between 02 and 03, each 10 or 03 in it
''' after a 10, ended by the XOR of all of it. It ACKs each data frame and answers a tunnel command
''' with a tunnel reply of the same command number: status 0 and, for a payment (BER-TLV with the
''' amount tag), the approval tag and the amount it was given. Options: nack (refuses each
''' data frame), silent (ACKs but never answers), request=&lt;application&gt;:&lt;command&gt;:&lt;text&gt;
''' (a request of its own, once at the start), split (writes a data frame's first three bytes, then
''' the rest a moment later), open (answers the first receipt open, 251, with 7: a receipt is open).
''' </summary>
Public Class ML30Terminal

    Private ReadOnly oReader, oWriter As Stream
    Private ReadOnly oOut As TextWriter
    Private ReadOnly bNack, bSilent, bSplit As Boolean
    Private bReceiptOpen As Boolean
    Private ReadOnly sRequest As String
    Private ReadOnly oAcks As New BlockingCollection(Of Integer)
    Private iMessageID As Integer

    Public Sub New(ByVal sDevice As String, ByVal arrOptions() As String, ByVal oOut As TextWriter)
        oReader = New FileStream(sDevice, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1, False)
        oWriter = New FileStream(sDevice, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1, False)
        Me.oOut = oOut
        bNack = arrOptions.Contains("nack")
        bSilent = arrOptions.Contains("silent")
        bSplit = arrOptions.Contains("split")
        bReceiptOpen = arrOptions.Contains("open")
        sRequest = arrOptions.FirstOrDefault(Function(sOption) sOption.StartsWith("request="))
    End Sub

    Private Sub Write(ByVal sText As String)
        SyncLock oOut
            oOut.WriteLine("ML30 " & sText)
            oOut.Flush()
        End SyncLock
    End Sub

#Region "Frames"
    Private Sub Send(ByVal iID As Integer, ByVal bControl As Byte, Optional ByVal arrData() As Byte = Nothing)
        Dim oFrame As New ByteArray
        oFrame.Append(CByte(iID))
        oFrame.Append(CByte(0))
        oFrame.Append(bControl)
        If arrData IsNot Nothing Then oFrame.Append(arrData.Length)
        Dim bCheck As Byte = 0
        For Each b As Byte In oFrame.ArrayGet()
            bCheck = bCheck Xor b
        Next
        oFrame.Append(bCheck)
        oFrame.Append(arrData)
        Dim arrFrame() As Byte = New Byte() {1}.Concat(oFrame.ArrayGet()).ToArray()
        SyncLock oWriter
            Dim iFirst As Integer = If(bSplit AndAlso arrData IsNot Nothing, 3, 0)
            If iFirst > 0 Then oWriter.Write(arrFrame, 0, iFirst) : oWriter.Flush() : Thread.Sleep(300)
            oWriter.Write(arrFrame, iFirst, arrFrame.Length - iFirst)
            oWriter.Flush()
        End SyncLock
    End Sub

    Private Function ReadBytes(ByVal iCount As Integer) As Byte()
        Dim arrBytes(iCount - 1) As Byte
        For i As Integer = 0 To iCount - 1
            Dim b As Integer = oReader.ReadByte()
            If b < 0 Then Throw New EndOfStreamException()
            arrBytes(i) = CByte(b)
        Next
        Return arrBytes
    End Function

    ''' <summary>02, the packet with each 10 and 03 after a 10, 03, then the XOR of all of it.</summary>
    Private Shared Function Wrap(ByVal arrPacket() As Byte) As Byte()
        Dim arrWrapped As New List(Of Byte) From {2}
        Dim bCheck As Byte = 0
        For Each b As Byte In arrPacket
            If b = &H10 OrElse b = 3 Then arrWrapped.Add(&H10) : bCheck = bCheck Xor CByte(&H10)
            arrWrapped.Add(b)
            bCheck = bCheck Xor b
        Next
        arrWrapped.Add(3)
        arrWrapped.Add(bCheck Xor CByte(3))
        Return arrWrapped.ToArray()
    End Function

    Private Shared Function Unwrap(ByVal arrWrapped() As Byte) As Byte()
        Dim arrPacket As New List(Of Byte)
        Dim i As Integer = Array.IndexOf(arrWrapped, CByte(2)) + 1
        Do While arrWrapped(i) <> 3
            If arrWrapped(i) = &H10 Then i += 1
            arrPacket.Add(arrWrapped(i))
            i += 1
        Loop
        Return arrPacket.ToArray()
    End Function

    ''' <summary>A tunnel packet: type &amp;HB for a command, &amp;HC for a reply (its status where a command has its connection).</summary>
    Private Shared Function Tunnel(ByVal bType As Byte, ByVal iNumber As Integer, ByVal iApplication As Integer, ByVal iStatus As Integer, ByVal iCommand As Integer, ByVal arrData() As Byte) As Byte()
        Dim oPacket As New ByteArray(New Byte() {&HF1, &HF1, &HF1, bType})
        oPacket.Append(20 + arrData.Length)
        For Each iValue As Integer In {iNumber, iApplication, iStatus, iCommand, arrData.Length}
            oPacket.Append(iValue)
        Next
        oPacket.Append(arrData)
        Return oPacket.ArrayGet()
    End Function
#End Region

    Public Sub Run()
        If sRequest IsNot Nothing Then
            Start(AddressOf OwnRequest)
        End If
        Do
            If oReader.ReadByte() <> 1 Then Continue Do
            Dim arrHeader() As Byte = ReadBytes(3)
            Dim iID As Integer = arrHeader(0), bControl As Byte = arrHeader(2)
            Dim iLength As Integer = 0
            If (bControl And &H4) <> 0 Then iLength = GeneralConvert.Bytes2Int(ReadBytes(4)) : ReadBytes(1) Else ReadBytes(1)
            If (bControl And &H80) <> 0 Then
                If (bControl And &H40) = 0 Then oAcks.Add(iID)
            ElseIf (bControl And &H8) <> 0 Then
                Write("reset")
            ElseIf (bControl And &H20) <> 0 Then
                Dim arrPacket() As Byte = Unwrap(ReadBytes(iLength))
                Received(iID, arrPacket)
            End If
        Loop
    End Sub

    Private Sub Received(ByVal iID As Integer, ByVal arrPacket() As Byte)
        Dim oPacket As New ByteArray(arrPacket)
        Dim iNumber As Integer = oPacket.ValueInt(8), iApplication As Integer = oPacket.ValueInt(12)
        Dim iStatus As Integer = oPacket.ValueInt(16), iCommand As Integer = oPacket.ValueInt(20)
        Dim arrData() As Byte = oPacket.ValueBytes(28, oPacket.ValueInt(24))
        If bNack Then
            Write("refuses " & CStr(iNumber))
            Send(iID, &HC0)
            Return
        End If
        Send(iID, &H80)
        If arrPacket(3) = &HC Then
            Write("answer " & CStr(iStatus) & " " & GeneralConvert.Bytes2String(arrData))
            Return
        End If
        Write("gets " & CStr(iNumber) & " " & CStr(iCommand) & " " & GeneralConvert.Bytes2Hex(arrData))
        If bSilent Then Return
        Dim iAnswerStatus As Integer = If(bReceiptOpen AndAlso iCommand = 251, 7, 0)
        If iCommand = 251 Then bReceiptOpen = False
        Start(Sub()
                  Thread.Sleep(300)
                  Send(NextID(), &H24, Wrap(Tunnel(&HC, iNumber, iApplication, iAnswerStatus, iCommand, Answer(arrData))))
              End Sub)
    End Sub

    ''' <summary>For a payment (BER-TLV with the amount tag), the approval tag and its amount; else the data.</summary>
    Private Shared Function Answer(ByVal arrData() As Byte) As Byte()
        Dim oRequest As New BER_TLV, oAnswer As New BER_TLV, arrAnswer() As Byte = Nothing
        If Not oRequest.MessagePut(arrData) OrElse oRequest.ReadTAG_Bytes("81") Is Nothing Then Return arrData
        oAnswer.WriteTAG("9F9907", GeneralConvert.Int2Bytes(0))
        oAnswer.WriteTAG("81", oRequest.ReadTAG_Bytes("81"))
        oAnswer.MessageGet(arrAnswer)
        Return arrAnswer
    End Function

    Private Function NextID() As Integer
        Return Interlocked.Increment(iMessageID) Mod 255
    End Function

    Private Sub OwnRequest()
        Thread.Sleep(1000)
        Dim arrParts() As String = sRequest.Substring(8).Split(":"c)
        Dim iID As Integer = NextID()
        Write("asks " & sRequest.Substring(8))
        Send(iID, &H24, Wrap(Tunnel(&HB, 1, CInt(arrParts(0)), 0, CInt(arrParts(1)), GeneralConvert.String2Bytes(arrParts(2)))))
    End Sub

End Class
