' STAND-IN for the payment terminal that BaxiTCP (on TCPSDI) and BaxiLink (on a serial line) reach.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading

''' <summary>
''' A payment terminal as the cash register's Baxi application sees it. It answers the cash
''' register's messages: the device attributes (`) with its status (b), a transfer (Q) with a
''' transaction, an admin message (S) with its receipt and result, an interrupt (S…12) by refusing
''' the transaction that waits. A transaction shows a text (A), can ask the bank through the cash
''' register (I10, answered by I11), prints a customer and a control receipt (B) with the type and
''' amount it was given, and ends with its result (D), approved or, with "decline", refused.
''' </summary>
Public Class Terminal

    Private ReadOnly oLink As Link
    Private ReadOnly oOut As TextWriter
    Private ReadOnly bDecline, bWait, bBank As Boolean
    Private ReadOnly sTerminalID As String = "12345678"
    Private ReadOnly oAnswers As New BlockingCollection(Of String)
    Private ReadOnly oCommands As New BlockingCollection(Of String)
    Private ReadOnly oBankAnswers As New BlockingCollection(Of String)
    Private iStan As Integer
    Private bWaiting As Boolean

    Public Sub New(ByVal oLink As Link, ByVal arrOptions() As String, ByVal oOut As TextWriter)
        Me.oLink = oLink
        Me.oOut = oOut
        bDecline = arrOptions.Contains("decline")
        bWait = arrOptions.Contains("wait")
        bBank = arrOptions.Contains("bank")
        For Each sOption As String In arrOptions
            If sOption.StartsWith("id=") Then sTerminalID = sOption.Substring(3)
        Next
        oLink.Start(AddressOf Arrived)
    End Sub

    Private Sub Write(ByVal sText As String)
        SyncLock oOut
            oOut.WriteLine("Terminal " & sText)
            oOut.Flush()
        End SyncLock
    End Sub

    ''' <summary>The cash register answers the terminal's messages with a standard response "[..]".</summary>
    Private Sub Arrived(ByVal sMessage As String)
        If sMessage.StartsWith("[") Then oAnswers.Add(sMessage) Else oCommands.Add(sMessage)
    End Sub

    Private Function Ask(ByVal sMessage As String) As String
        Write("sends " & sMessage.Replace(vbLf, "|"))
        oLink.Write(sMessage)
        Dim sAnswer As String = Nothing
        oAnswers.TryTake(sAnswer, 10000)
        Return sAnswer
    End Function

    Public Sub Run()
        Do
            Dim sMessage As String = oCommands.Take()
            Write("gets " & sMessage)
            Select Case sMessage(0)
                Case "`"c
                    oLink.Answer("b  " & sTerminalID.PadRight(8).Substring(0, 8) & "SITE01" & "0100")
                Case "Q"c
                    oLink.Answer("[00]")
                    Dim sType As String = sMessage.Substring(26, 1)
                    Dim lAmount As Long = CLng(sMessage.Substring(27, 11))
                    If bWait Then
                        Write("waits")
                        bWaiting = True
                    Else
                        Start(Sub() Transaction(sType, lAmount))
                    End If
                Case "S"c
                    oLink.Answer("[00]")
                    Dim sCode As String = sMessage.Substring(25, 2)
                    If sCode = "12" Then
                        Write("interrupted")
                        If bWaiting Then bWaiting = False : Start(Sub() Ask("D!"))
                    Else
                        Start(Sub() Admin(sCode))
                    End If
                Case "I"c
                    oLink.Answer("[00]")
                    oBankAnswers.Add(sMessage.Substring(11))
                Case Else
                    oLink.Answer("[00]")
            End Select
        Loop
    End Sub

    Private Shared Function TypeName(ByVal sType As String) As String
        Select Case sType
            Case "0" : Return "PURCHASE"
            Case "1" : Return "REFUND"
            Case "2" : Return "REVERSAL"
            Case "4" : Return "PRE-AUTH"
            Case Else : Return "TYPE " & sType
        End Select
    End Function

    Private Sub Transaction(ByVal sType As String, ByVal lAmount As Long)
        ' The cash register waits for the result only after its transfer is answered.
        Thread.Sleep(500)
        Ask("A000INSERT CARD")
        iStan += 1
        Dim sAuth As String = (123456 + iStan).ToString()
        If bBank Then
            Ask("I10" & "0" & "0000" & "000" & "0" & "000" & "0" & "AUTH " & sType & " " & CStr(lAmount) & " " & sTerminalID)
            Dim sBank As String = Nothing
            If Not oBankAnswers.TryTake(sBank, 20000) Then sBank = ""
            Write("bank answers " & sBank)
            If sBank.StartsWith("APPROVED ") Then sAuth = sBank.Substring(9, 6)
        End If
        Dim sResult As String = If(bDecline, "DECLINED", "APPROVED")
        Dim sAmount As String = (lAmount \ 100).ToString() & "." & (lAmount Mod 100).ToString("00")
        ' Baxi takes the first receipt as the control receipt, the second as the customer's; each
        ' line ends with its line feed.
        For Each sReceipt As String In {"MERCHANT", "CUSTOMER"}
            Ask("B0 0" & sReceipt & vbLf & TypeName(sType) & " " & sAmount & vbLf & "CARD ****0010" & vbLf & "AUTH " & sAuth & vbLf & sResult & vbLf)
        Next
        If bDecline Then
            Ask("D!")
        Else
            Ask(Result(sAuth))
        End If
    End Sub

    Private Sub Admin(ByVal sCode As String)
        Thread.Sleep(500)
        Ask("B0 0ADMIN " & sCode & vbLf & "OK")
        iStan += 1
        Ask(Result((123456 + iStan).ToString()))
    End Sub

    ''' <summary>
    ''' The approved result: result and kind, issuer, PAN;, two spare characters, date and time,
    ''' a spare, the PIN as verification, five spares, the trace number and the authorisation code,
    ''' then 22 empty fields.
    ''' </summary>
    Private Function Result(ByVal sAuth As String) As String
        Return "D  03" & "492500******0010;" & "00" & Now.ToString("yyMMdd") & Now.ToString("HHmmss") & "0" & "1" & "0" & "000" & "0" &
               iStan.ToString("000000") & sAuth & New String(";"c, 22)
    End Function

End Class

''' <summary>How the terminal reaches the cash register.</summary>
Public MustInherit Class Link

    Protected oArrived As Action(Of String)

    Public Sub Start(ByVal oArrived As Action(Of String))
        Me.oArrived = oArrived
        Program.Start(AddressOf ThreadReceive)
    End Sub

    Protected MustOverride Sub ThreadReceive()

    ''' <summary>Sends a message of the terminal's own.</summary>
    Public MustOverride Sub Write(ByVal sMessage As String)

    ''' <summary>Answers a message of the cash register's.</summary>
    Public MustOverride Sub Answer(ByVal sMessage As String)

    Protected Shared Function Bytes(ByVal sText As String) As Byte()
        Return DALRADEXTools.GeneralConvert.String2Bytes(sText)
    End Function

    Protected Shared Function Text(ByVal arrBytes() As Byte) As String
        Return DALRADEXTools.GeneralConvert.Bytes2String(arrBytes)
    End Function

End Class

''' <summary>TCPSDI's frames: a 2-byte length, most significant first, then the message.</summary>
Public Class TcpLink
    Inherits Link

    Private ReadOnly oStream As Stream

    Public Sub New(ByVal oStream As Stream)
        Me.oStream = oStream
    End Sub

    Private Function ReadBytes(ByVal iCount As Integer) As Byte()
        Dim arrBytes(iCount - 1) As Byte, iRead As Integer
        Do While iRead < iCount
            Dim iNow As Integer = oStream.Read(arrBytes, iRead, iCount - iRead)
            If iNow <= 0 Then Return Nothing
            iRead += iNow
        Loop
        Return arrBytes
    End Function

    Protected Overrides Sub ThreadReceive()
        Do
            Dim arrLength() As Byte = ReadBytes(2)
            If arrLength Is Nothing Then Return
            Dim arrMessage() As Byte = ReadBytes(arrLength(0) * 256 + arrLength(1))
            If arrMessage Is Nothing Then Return
            If arrMessage.Length > 0 Then oArrived(Text(arrMessage))
        Loop
    End Sub

    Public Overrides Sub Write(ByVal sMessage As String)
        Dim arrMessage() As Byte = Bytes(sMessage)
        Dim arrFrame As New List(Of Byte) From {CByte(arrMessage.Length \ 256), CByte(arrMessage.Length Mod 256)}
        arrFrame.AddRange(arrMessage)
        SyncLock oStream
            oStream.Write(arrFrame.ToArray(), 0, arrFrame.Count)
        End SyncLock
    End Sub

    Public Overrides Sub Answer(ByVal sMessage As String)
        Write(sMessage)
    End Sub

End Class

''' <summary>
''' BaxiLink's frames: DLE STX, the message with each DLE doubled, DLE ETX, then the XOR of the
''' message bytes, DLE and ETX. The receiver answers a frame with ACK, and the sender then ends
''' with EOT; NAK asks for the frame again. The ACK is the answer to a cash register's message.
''' </summary>
Public Class SerialLink
    Inherits Link

    Private Const DLE As Byte = &H10, STX As Byte = &H2, ETX As Byte = &H3, ACK As Byte = &H6, EOT As Byte = &H4, NAK As Byte = &H15
    Private ReadOnly oReader, oWriter As Stream
    Private ReadOnly oAcked As New AutoResetEvent(False)
    Private arrLastFrame() As Byte

    ''' <summary>The device is opened twice, so that reading and writing do not share a buffer.</summary>
    Public Sub New(ByVal sDevice As String)
        oReader = New FileStream(sDevice, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1, False)
        oWriter = New FileStream(sDevice, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1, False)
    End Sub

    Private Sub Send(ByVal arrBytes() As Byte)
        SyncLock oWriter
            oWriter.Write(arrBytes, 0, arrBytes.Length)
            oWriter.Flush()
        End SyncLock
    End Sub

    Private Function ReadByte() As Integer
        Return oReader.ReadByte()
    End Function

    Protected Overrides Sub ThreadReceive()
        Do
            Dim b As Integer = ReadByte()
            Select Case b
                Case -1
                    Return
                Case ACK
                    Send({EOT})
                    oAcked.Set()
                Case NAK
                    If arrLastFrame IsNot Nothing Then Send(arrLastFrame)
                Case DLE
                    If ReadByte() <> STX Then Continue Do
                    Dim arrMessage As New List(Of Byte), bCheck As Byte = 0
                    Do
                        b = ReadByte()
                        If b = DLE Then
                            b = ReadByte()
                            If b = ETX Then Exit Do
                        End If
                        arrMessage.Add(CByte(b))
                        bCheck = bCheck Xor CByte(b)
                    Loop
                    If ReadByte() = (bCheck Xor DLE Xor ETX) Then
                        Send({ACK})
                        oArrived(Text(arrMessage.ToArray()))
                    Else
                        Send({NAK})
                    End If
            End Select
        Loop
    End Sub

    Public Overrides Sub Write(ByVal sMessage As String)
        Dim arrFrame As New List(Of Byte) From {DLE, STX}
        Dim bCheck As Byte = 0
        For Each b As Byte In Bytes(sMessage)
            If b = DLE Then arrFrame.Add(DLE)
            arrFrame.Add(b)
            bCheck = bCheck Xor b
        Next
        arrFrame.AddRange({DLE, ETX, CByte(bCheck Xor DLE Xor ETX)})
        arrLastFrame = arrFrame.ToArray()
        For i As Integer = 1 To 3
            Send(arrLastFrame)
            If oAcked.WaitOne(2000) Then Return
        Next
    End Sub

    Public Overrides Sub Answer(ByVal sMessage As String)
    End Sub

End Class
