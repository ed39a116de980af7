Imports System.Threading

Imports Velvero.TCPTools
Imports Velvero.DALRADEXTools

Friend Class Tunnel

    ''' <summary>
    ''' Raised on an Execute worker thread, not on the caller's thread, for an incoming Tunnel
    ''' packet whose Connection is 0. The handler must assign oResponse, because the reply is built
    ''' from its Status and Data.
    ''' </summary>
    Public Event CommandApplication(ByVal iApplicationID As Integer, ByVal lSenderConnectionID As Long, ByVal oCommand As DALRADEXInterface.IMTMSCommand, ByRef oResponse As DALRADEXInterface.IMTMSResponse)
    ''' <summary>
    ''' Raised on an Execute worker thread for an incoming Tunnel packet with a nonzero Connection,
    ''' which arrives here as lTargetConnectionID.
    ''' </summary>
    Public Event CommandConnection(ByVal lTargetConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As DALRADEXInterface.IMTMSCommand, ByRef oResponse As DALRADEXInterface.IMTMSResponse)

    ''' <summary>
    ''' Its Received and Message events drive oClient_Received and oClient_Message. Assigning the
    ''' field through Client moves those handlers to the new client.
    ''' </summary>
    Private WithEvents oClient As TCPClient



    ''' <summary>
    ''' Every Catch in this class writes here, and so do the skipped-byte messages. Nothing in this
    ''' class assigns it.
    ''' </summary>
    Protected Friend Log As LogWriter
    ''' <summary>
    ''' Taken from bytes 0 to 3 of a command 370004's data; iTunnelRef is taken from bytes 4 to 7.
    ''' </summary>
    Protected Friend iTerminalID As Integer

    Protected Friend iTunnelRef As Integer


    ''' <summary>
    ''' There is one entry per outgoing Tunnel command that waits for a reply. Command polls it, and
    ''' oClient_Received fills Response, sets Executed and signals ReplyEvent when a TunnelReply
    ''' with the same CommandNumber arrives.
    ''' </summary>
    Private Class CommandPool
        Protected Friend CommandNumber As Integer
        Protected Friend Executed As Boolean
        Protected Friend Response As DALRADEXInterface.IMTMSResponse
        ''' <summary>
        ''' Manual reset, so once Set it stays signalled and every later WaitOne in Command's loop
        ''' returns at once.
        ''' </summary>
        Protected Friend ReplyEvent As New ManualResetEvent(False)
        Sub New(ByVal iCommandNumber As Integer, ByVal bExecuted As Boolean)
            Me.CommandNumber = iCommandNumber
            Me.Executed = bExecuted
        End Sub
    End Class

    ''' <summary>
    ''' Runs one incoming Tunnel command off the receive path, so oClient_Received returns before
    ''' the command's handler has finished.
    ''' </summary>
    Private Class Execute
        Public Event CommandApplication(ByVal iApplicationID As Integer, ByVal lSenderConnectionID As Long, ByVal oCommand As DALRADEXInterface.IMTMSCommand, ByRef oResponse As DALRADEXInterface.IMTMSResponse)
        Public Event CommandConnection(ByVal lTargetConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As DALRADEXInterface.IMTMSCommand, ByRef oResponse As DALRADEXInterface.IMTMSResponse)

        Private oPacket As ManCommand
        Private oSender As TCPClient

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The packet and sender go into fields that the new thread reads. oClient_Received
        ''' therefore makes a fresh Execute for each packet.
        ''' </summary>
        Public Sub Command(ByRef oSender As TCPClient, ByRef oCommand As ManCommand)
            oPacket = oCommand
            Me.oSender = oSender
            Dim oThread As New Thread(AddressOf ThreadExecute)
            oThread.Start()
        End Sub

        ''' <summary>
        ''' The incoming packet object is reused as its own reply, so CommandNumber, ApplicationType
        ''' and Command carry over. That lets the sender's pending entry match the reply.
        ''' </summary>
        Private Sub ThreadExecute()
            Dim oCommand As New DALRADEXInterface.DALRADEXCommand(oPacket.Command, oPacket.Data)
            ' oSender.TimeOut is 5000 only while the handler runs, and it is back to 0 before the
            ' reply is sent.
            oSender.TimeOut = 5000
            Dim oResponse As DALRADEXInterface.IMTMSResponse = Nothing
            ' Connection 0 addresses an application type. Any other value names the connection the
            ' command is forwarded to.
            If oPacket.Connection = 0 Then
                RaiseEvent CommandApplication(oPacket.ApplicationType, oSender.ConnectionID, oCommand, oResponse)
            Else
                RaiseEvent CommandConnection(oPacket.Connection, oPacket.ApplicationType, oCommand, oResponse)
            End If
            oSender.TimeOut = 0
            oPacket.PacketType = ManCommand.ePacketType.TunnelReply
            oPacket.Status = oResponse.Status
            oPacket.Data = oResponse.Data
            oSender.Send(oPacket.PacketGet())
        End Sub
    End Class

    ''' <summary>
    ''' Pending CommandPool entries, shared between threads that call Command and the thread that
    ''' raises oClient.Received.
    ''' </summary>
    Private arrCommandPool As New SafeCollection
    ' How long Command waits for its reply: ten minutes, as the Tunnel application waits for its own.
    Private Const iReplyTimeout As Integer = 600000


    Public Sub New(ByRef oClient As TCPClient)
        Me.oClient = oClient
    End Sub

    ''' <summary>
    ''' Setting this rebinds the WithEvents field, so received packets are then read from the new
    ''' client.
    ''' </summary>
    Public Property Client() As TCPClient
        Get
            Return oClient
        End Get
        Set(ByVal Value As TCPClient)
            oClient = Value
        End Set
    End Property

    ''' <summary>
    ''' Built once for the class: a ClientLink packet with ACUFrame off. Command sends it when
    ''' iApplicationID is -1.
    ''' </summary>
    Private Shared ReadOnly ClientLinkControl As Byte() = InitClientLinkControl()
    Private Shared Function InitClientLinkControl() As Byte()
        Dim oLink As New ManCommand
        With oLink
            .PacketType = ManCommand.ePacketType.ClientLink
            .ACUFrame = False
            Return .PacketGet()
        End With
    End Function

    ''' <summary>
    ''' Has three paths. -1 sends only the link packet. bReceiveReply False sends a TunnelNoReply
    ''' and returns once Send reports. Otherwise it sends a Tunnel packet and waits for the matching
    ''' TunnelReply, a disconnect, or the deadline. lConnectionID is placed in the packet on none of
    ''' these paths.
    ''' </summary>
    Public Function Command(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As DALRADEXInterface.IMTMSCommand, Optional ByVal bReceiveReply As Boolean = True) As DALRADEXInterface.IMTMSResponse
        Try
            Dim oPacket As ManCommand
            Dim oPool As CommandPool
            If iApplicationID = -1 Then
                If oClient.Send(ClientLinkControl) Then
                    Return DALRADEXInterface.DALRADEXResponse.Status_OK
                Else
                    Return DALRADEXInterface.DALRADEXResponse.Status_FAILED
                End If
            End If

            oPacket = New ManCommand


            ' For application 10008, oCommand.Data already holds a whole encoded packet. PacketSet
            ' reads its header fields from there, and iApplicationID and oCommand.Command are not
            ' applied.
            If iApplicationID = 10008 Then
                oPacket.PacketSet(oCommand.Data)
                oPacket.ACUFrame = False
            Else
                With oPacket
                    .ACUFrame = False
                    .ApplicationType = iApplicationID
                    .Command = oCommand.Command
                    .Data = oCommand.Data
                End With
            End If


            If Not bReceiveReply Then
                oPacket.PacketType = ManCommand.ePacketType.TunnelNoReply
                If oClient.Send(oPacket.PacketGet()) Then
                    Return DALRADEXInterface.DALRADEXResponse.Status_OK
                Else
                    Return DALRADEXInterface.DALRADEXResponse.Status_FAILED
                End If
            End If

            oPacket.PacketType = ManCommand.ePacketType.Tunnel

            ' Keyed by the CommandNumber the packet carries. A reply matches only if it carries
            ' the same number.
            oPool = New CommandPool(oPacket.CommandNumber, False)

            ' The entry is registered before sending, so a reply that arrives before Send returns
            ' still finds it.
            arrCommandPool.Add(oPool)

            ' On a failed send the entry is taken out again; nothing would ever mark it Executed.
            If Not oClient.Send(oPacket.PacketGet()) Then
                arrCommandPool.Remove(oPool)
                Return DALRADEXInterface.DALRADEXResponse.Status_FAILED
            End If

            Dim oReplyEnd As Date = Now.AddMilliseconds(iReplyTimeout)
            ' Each pass sleeps 50 ms and then waits up to 200 ms on ReplyEvent. A reply that
            ' arrives during the wait ends the wait at once, and the next pass sees Executed.
            ' After a disconnect the loop stops within about 250 ms.
            Do While oClient.IsConnected AndAlso Now < oReplyEnd
                If oPool.Executed Then
                    arrCommandPool.Remove(oPool)
                    ' A new response is returned rather than the entry's own. Its Data is the
                    ' whole reply packet as PacketGet encodes it, not just the packet's data
                    ' field.
                    Return New DALRADEXInterface.DALRADEXResponse(oPool.Response.Status, oPool.Response.Data)
                Else
                    Thread.Sleep(50)
                    oPool.ReplyEvent.WaitOne(200, False)
                End If
            Loop
            arrCommandPool.Remove(oPool)
            Return DALRADEXInterface.DALRADEXResponse.Status_FAILED
        Catch
            Log.AppError("Command")
            Return DALRADEXInterface.DALRADEXResponse.Status_FAILED
        End Try
    End Function


    ''' <summary>
    ''' Takes at most one complete packet off the front of oSender's receive buffer. Bytes before an
    ''' F1 are dropped one by one, and the header is checked. The buffer is consumed only by the
    ''' length PacketSet reports, so an incomplete packet stays buffered for a later Received.
    ''' </summary>
    Private Function ReceivePacket(ByRef oSender As TCPClient) As ManCommand
        Try
            Dim arrBuffer() As Byte
            Dim iPacketLen As Integer
            Dim oPacket As New ManCommand

            ' Example: a buffer starting 00 7A F1 loses 00 and then 7A, with each byte logged, and
            ' the loop stops at F1.
            Do
                If oSender.ReceiveBufferLen = 0 Then Return Nothing

                arrBuffer = oSender.Peek()
                If arrBuffer Is Nothing Then Return Nothing

                If arrBuffer(0) = &HF1 Then Exit Do

                oSender.Receive(1)
                Log.Write("Receive Byte before header " & GeneralConvert.Byte2Hex(arrBuffer(0)), oSender.ConnectionID)

            Loop

            ' Fewer than 5 bytes cannot hold the header checked next. They are left in place until
            ' more arrive.
            If arrBuffer.Length < 5 Then
                Return Nothing

            End If


            ' The header must be three F1 bytes and a packet type from ClientLink to TunnelReply.
            ' Otherwise only the first byte is dropped, so the next Received rescans from the
            ' following byte. For example, F1 F1 00 loses one F1.
            If arrBuffer(0) <> &HF1 OrElse arrBuffer(1) <> &HF1 OrElse arrBuffer(2) <> &HF1 OrElse arrBuffer(3) < ManCommand.ePacketType.ClientLink OrElse arrBuffer(3) > ManCommand.ePacketType.TunnelReply Then
                oSender.Receive(1)
                Log.Write("Receive2 Byte before header " & GeneralConvert.Byte2Hex(arrBuffer(0)), oSender.ConnectionID)
                Return Nothing
            End If

            oPacket.ACUFrame = False
            ' A result of 0 or less means no whole packet decodes yet, and nothing is consumed.
            iPacketLen = oPacket.PacketSet(arrBuffer)

            If iPacketLen <= 0 Then
                Return Nothing
            End If

            ' Exactly the decoded length is consumed, so the bytes of a following packet stay in
            ' the buffer.
            oSender.Receive(iPacketLen)
            Return oPacket
        Catch
            Log.AppError("ReceivePacket")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The Handles clauses below bind to this field. The Execute objects made in oClient_Received
    ''' reach the same subs through AddHandler.
    ''' </summary>
    Private WithEvents oExecuteEventSink As Execute

    ''' <summary>
    ''' oResponse is passed ByRef through both events, so whatever the outer handler assigns flows
    ''' back to ThreadExecute.
    ''' </summary>
    Private Sub oExecuteEventSink_CommandApplication(ByVal iApplicationID As Integer, ByVal lSenderConnectionID As Long, ByVal oCommand As DALRADEXInterface.IMTMSCommand, ByRef oResponse As DALRADEXInterface.IMTMSResponse) Handles oExecuteEventSink.CommandApplication
        RaiseEvent CommandApplication(iApplicationID, lSenderConnectionID, oCommand, oResponse)
    End Sub

    Private Sub oExecuteEventSink_CommandConnection(ByVal lTargetConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As DALRADEXInterface.IMTMSCommand, ByRef oResponse As DALRADEXInterface.IMTMSResponse) Handles oExecuteEventSink.CommandConnection
        RaiseEvent CommandConnection(lTargetConnectionID, iApplicationID, oCommand, oResponse)
    End Sub

    ''' <summary>
    ''' Reads at most one packet per Received event. Further packets already buffered wait for the
    ''' next event.
    ''' </summary>
    Private Sub oClient_Received(ByVal oSender As TCPTools.TCPClient, ByVal iBytes As Integer) Handles oClient.Received
        Try
            If oSender.ReceiveBufferLen = 0 Then Exit Sub

            Dim oPacket As ManCommand = ReceivePacket(oSender)
            If oPacket Is Nothing Then Exit Sub

            If oPacket.PacketType = ManCommand.ePacketType.Tunnel Then          '=11

                ' The sender's ConnectionID is appended to this command's data after the terminal
                ' and tunnel fields are read, so handlers receive it with the command.
                If oPacket.Command = 370004 Then
                    Dim oData As New ByteArray(oPacket.Data)
                    iTerminalID = GeneralConvert.Bytes2Int(oData.ValueBytes(0, 4, True))
                    iTunnelRef = GeneralConvert.Bytes2Int(oData.ValueBytes(4, 4))


                    oData.Append(oSender.ConnectionID)
                    oPacket.Data = oData.ArrayGet
                End If


                ' Application 20910 from any connection other than TCPTunnel.lActiveConnectionID
                ' is answered at once with status 0 and no data, without raising an event. Command
                ' 1101 is the exception.
                If oPacket.ApplicationType = 20910 AndAlso TCPTunnel.lActiveConnectionID <> oSender.ConnectionID AndAlso oPacket.Command <> 1101 Then
                    Dim oReply As New ManCommand
                    oReply.PacketType = ManCommand.ePacketType.TunnelReply  '=12
                    oReply.CommandNumber = oPacket.CommandNumber
                    oReply.ApplicationType = oPacket.ApplicationType
                    oReply.Command = oPacket.Command
                    oReply.Status = 0
                    oSender.Send(oReply.PacketGet())
                Else


                    Dim oExec As New Execute
                    AddHandler oExec.CommandApplication, AddressOf oExecuteEventSink_CommandApplication
                    AddHandler oExec.CommandConnection, AddressOf oExecuteEventSink_CommandConnection
                    oExec.Command(oSender, oPacket)
                End If
            Else
                ' Every pending entry with this CommandNumber is completed. If none matches, the
                ' reply is dropped without a log line.
                If oPacket.PacketType = ManCommand.ePacketType.TunnelReply Then
                    Dim oPool As CommandPool
                    For Each oPool In arrCommandPool
                        If oPool.CommandNumber = oPacket.CommandNumber Then
                            oPool.Response = New DALRADEXInterface.DALRADEXResponse(oPacket.Status, oPacket.PacketGet)
                            oPool.Executed = True
                            oPool.ReplyEvent.Set()
                        End If
                    Next
                Else
                    Log.Write("ClientReceived: Unknown packet", oSender.ConnectionID)
                End If
            End If

        Catch
            Log.AppError("oClient_Received")
        End Try
    End Sub

    Private Sub oClient_Message(ByVal oSender As TCPTools.TCPClient, ByVal sMessage As String) Handles oClient.Message
        Log.Write(sMessage, oSender.ConnectionID)
    End Sub
End Class
