Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Velvero.DALRADEX.Application
Imports Velvero.DALRADEXTools
Imports Xunit

''' <summary>The Tunnel application with its tunnel server and the terminals on TCPTunnel, in the started server.</summary>
Public Class TunnelTests

    ''' <summary>
    ''' xUnit builds a new instance for each fact, so each test reads FreePort once and shares that
    ''' port between the server's configuration and every client it opens.
    ''' </summary>
    Private ReadOnly iTunnelPort As Integer = FreePort()

    Private Function Modules(ByVal iMobileServerPort As Integer, Optional ByVal sMore As String = "") As String
        Return "<module class=""Velvero.DALRADEX.Server.TCPTunnel""><setting setting=""ServerIP"" value=""127.0.0.1""/><setting setting=""ServerPort"" value=""" & iTunnelPort & """/></module>" &
               "<module class=""Velvero.DALRADEX.Application.Tunnel""><setting setting=""ApplicationFolder"" value=""tunnel/""/>" &
               "<setting setting=""MobileServerIP"" value=""127.0.0.1""/><setting setting=""MobileServerPort"" value=""" & iMobileServerPort & """/></module>" & sMore
    End Function

    ''' <summary>The cash register's command 10: a Big packet with the command and its data.</summary>
    Private Shared Function Packet(ByVal iCommand As Integer, ByVal arrData() As Byte) As Byte()
        ' The resulting bytes travel as the data of a tunnel request, not as a packet on their
        ' own.
        Return New ManCommand With {.PacketType = ManCommand.ePacketType.Big, .ApplicationType = 450, .Command = iCommand, .Data = arrData}.PacketGet()
    End Function

    ''' <summary>Reads ManCommand packets from a stream.</summary>
    Private Shared Function ReadPacket(ByVal oStream As Stream, ByVal oBuffer As List(Of Byte)) As ManCommand
        ' Complete packets already in oBuffer are returned before any read. Bytes past a packet's
        ' end stay in oBuffer, so the same buffer must be passed for every read from one stream.
        Do
            ' PacketSet returns the number of bytes one whole packet took, or 0 or less while the
            ' buffer holds only part of one.
            Dim oPacket As New ManCommand, iLength As Integer = oPacket.PacketSet(oBuffer.ToArray())
            If iLength > 0 Then
                oBuffer.RemoveRange(0, iLength)
                Return oPacket
            End If
            Dim arrRead(4095) As Byte, iRead As Integer = oStream.Read(arrRead, 0, arrRead.Length)
            ' A read of 0 means the peer closed the stream; callers get Nothing instead of a
            ' packet.
            If iRead <= 0 Then Return Nothing
            oBuffer.AddRange(arrRead.Take(iRead))
        Loop
    End Function

    ''' <summary>
    ''' A terminal on TCPTunnel from its own loopback address: it registers with the Tunnel
    ''' application (370004) and answers each command with status 0; a payment (222) with the
    ''' approval tag and its amount.
    ''' </summary>
    Private Class Terminal
        ''' <summary>
        ''' Serve adds to this list on its own thread while the test reads it through Received, so
        ''' both sides lock it.
        ''' </summary>
        Public ReadOnly Commands As New List(Of Integer)
        Private ReadOnly oStream As NetworkStream
        ''' <summary>
        ''' Shared by the constructor's read and Serve, so bytes that arrive behind the registration
        ''' reply are not lost.
        ''' </summary>
        Private ReadOnly oBuffer As New List(Of Byte)

        Public Sub New(ByVal sAddress As String, ByVal iPort As Integer, ByVal iTunnelRef As Integer)
            ' Binding the local end to sAddress gives each terminal its own source address. The
            ' selection dialog later lists terminals by that address.
            Dim oClient As New TcpClient(New IPEndPoint(IPAddress.Parse(sAddress), 0))
            oClient.Connect(IPAddress.Loopback, iPort)
            oStream = oClient.GetStream()
            Dim oData As New ByteArray
            oData.Append(1234) : oData.Append(iTunnelRef)
            Send(New ManCommand With {.PacketType = ManCommand.ePacketType.Tunnel, .ApplicationType = 20797, .Command = 370004, .Data = oData.ArrayGet()})
            ' The registration reply is read here, before Serve starts. Serve therefore only ever
            ' sees requests forwarded from the server.
            Assert.Equal(0, ReadPacket(oStream, oBuffer).Status)
            Stubs.Program.Start(AddressOf Serve)
        End Sub

        Private Sub Send(ByVal oPacket As ManCommand)
            Dim arrPacket() As Byte = oPacket.PacketGet()
            oStream.Write(arrPacket, 0, arrPacket.Length)
        End Sub

        ''' <summary>
        ''' Packets other than Tunnel ones are dropped unanswered. Every Tunnel packet gets exactly
        ''' one TunnelReply, and its inner command is recorded in arrival order.
        ''' </summary>
        Private Sub Serve()
            Do
                Dim oPacket As ManCommand = ReadPacket(oStream, oBuffer)
                If oPacket Is Nothing Then Return
                If oPacket.PacketType <> ManCommand.ePacketType.Tunnel Then Continue Do
                ' A Tunnel packet's data is itself a whole ManCommand, which carries the real
                ' terminal command.
                Dim oInner As New ManCommand(oPacket.Data)
                SyncLock Commands
                    Commands.Add(oInner.Command)
                End SyncLock
                Dim arrAnswer() As Byte = Nothing
                If oInner.Command = 222 Then
                    Dim oRequest As New BER_TLV, oAnswer As New BER_TLV
                    oRequest.MessagePut(oInner.Data)
                    ' The reply for 222 holds status 0 under 9F9907 and the request's tag 81
                    ' copied back unchanged. That copy is why the ECR answer can report the
                    ' requested amount. Other commands are answered with no data.
                    oAnswer.WriteTAG("9F9907", GeneralConvert.Int2Bytes(0))
                    oAnswer.WriteTAG("81", oRequest.ReadTAG_Bytes("81"))
                    oAnswer.MessageGet(arrAnswer)
                End If
                ' CommandNumber, ApplicationType and Command are copied from the request so the
                ' server can match the reply to what it sent.
                Send(New ManCommand With {.PacketType = ManCommand.ePacketType.TunnelReply, .CommandNumber = oPacket.CommandNumber,
                                          .ApplicationType = oPacket.ApplicationType, .Command = oPacket.Command, .Data = arrAnswer})
            Loop
        End Sub

        ''' <summary>
        ''' Returns a copy taken under the lock, so later arrivals don't change an array the test is
        ''' checking.
        ''' </summary>
        Public Function Received() As Integer()
            SyncLock Commands
                Return Commands.ToArray()
            End SyncLock
        End Function
    End Class

    <Fact>
    Public Sub RegistrationReachesTheTunnelServer()
        Using oServer As New ServerProcess(Modules(iTunnelPort))
            ' The registration with PosID 4711 goes to application 20797 as command 10. Because
            ' the mobile server port is the tunnel port, the server delivers it through the Tunnel
            ' application's own connection.
            Dim oReply As ManCommand = New ServerTests.TunnelPeer(iTunnelPort).Ask(20797, 10, Packet(370004, GeneralConvert.Int2Bytes(4711)))
            Assert.Equal(0, oReply.Status)
            Dim oAnswer As New ManCommand
            ' A positive length shows the reply's data holds one whole packet.
            Assert.True(oAnswer.PacketSet(oReply.Data) > 0)
            Assert.Equal(ManCommand.ePacketType.CommandResponseToTerminal, oAnswer.PacketType)
            Assert.True(oServer.WaitFor("AppTunnel Tunnel registered sequence: 1 PosID: 4711"))
        End Using
    End Sub

    <Fact>
    Public Sub TunnelServersRequestIsAnswered()
        Using oServer As New ServerProcess(Modules(iTunnelPort, ServerTests.TestModule(30001)))
            ' The peer's connection is 1, the Tunnel application's own is 2.
            Dim oPeer As New ServerTests.TunnelPeer(iTunnelPort)
            Assert.Equal(0, oPeer.Ask(20797, 10, Packet(370004, GeneralConvert.Int2Bytes(4711))).Status)

            ' The final 2 addresses the Tunnel application's connection. The test module's answer
            ' returns wrapped as a CommandResponseFromTerminal that carries the same "hi".
            Dim oReply As ManCommand = oPeer.Ask(30001, 7, GeneralConvert.String2Bytes("hi"), 2)
            Assert.Equal(0, oReply.Status)
            Assert.True(oServer.WaitFor("Test30001 command 7 68-69"))
            Dim oAnswer As New ManCommand
            Assert.True(oAnswer.PacketSet(oReply.Data) > 0)
            Assert.Equal(ManCommand.ePacketType.CommandResponseFromTerminal, oAnswer.PacketType)
            Assert.Equal("hi", GeneralConvert.Bytes2String(oAnswer.Data))
        End Using
    End Sub

    <Fact>
    Public Sub PaymentReachesTheChosenTerminal()
        Using oServer As New ServerProcess(Modules(iTunnelPort,
            "<module class=""Velvero.DALRADEX.Application.ECRInterface""><setting setting=""ApplicationFolder"" value=""ecr/""/>" &
            "<setting setting=""TerminalAppId"" value=""20797""/><setting setting=""UseExtensions"" value=""True""/></module>" &
            "<module class=""Velvero.DALRADEX.Application.FileRequestReader""><setting setting=""EcrAppId"" value=""20900""/><setting setting=""InputPath"" value=""In/""/><setting setting=""OutputPath"" value=""Out/""/></module>" &
            "<module class=""Velvero.Stubs.GuiClient"" assembly=""" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Stubs.exe") & """><setting setting=""Answer"" value=""2""/></module>"))
            ' Both terminals are registered and serving before the payment starts. Otherwise the
            ' dialog could list fewer choices.
            Dim oFirst As New Terminal("127.0.0.2", iTunnelPort, 5), oSecond As New Terminal("127.0.0.3", iTunnelPort, 9)

            Dim sAnswer As String = EcrTests.Payment(oServer, "82", "ReceiptId=5" & vbLf & "Amount=2500" & vbLf & "TransactionCode=0" & vbLf)

            Assert.True(oServer.WaitFor("GUI Dialog Select the terminal [127.0.0.2=5|127.0.0.3=9|-1=Cancel]: 127.0.0.3"))
            ' The whole exchange, 251, then 222, then 252, must reach the chosen terminal in that
            ' order and none of it the other.
            Assert.Equal({251, 222, 252}, oSecond.Received())
            Assert.Empty(oFirst.Received())
            ' Amount 2500 comes back through the tag 81 that the terminal copied.
            Assert.Contains("Amount = 2500" & Environment.NewLine, sAnswer)
            Assert.Contains("ResponseStatus = 0" & Environment.NewLine, sAnswer)
        End Using
    End Sub

    <Fact>
    Public Sub TerminalRegistersBesideUnregisteredConnections()
        Using oServer As New ServerProcess(Modules(iTunnelPort))
            ' Two plain connections that never register. Waiting for the second ConnectionOpen
            ' ensures both are open before the terminal registers, and the Terminal constructor
            ' asserts its status 0.
            Dim oFirst As New TcpClient("127.0.0.1", iTunnelPort), oSecond As New TcpClient("127.0.0.1", iTunnelPort)
            Assert.True(oServer.WaitFor("[2] ConnectionOpen"))
            Dim oTerminal As New Terminal("127.0.0.2", iTunnelPort, 5)
        End Using
    End Sub

    ''' <summary>A one-byte length counts 16 (commands) or 8 (replies) bytes besides the data; a frame it can't count isn't built.</summary>
    <Fact>
    Public Sub OneByteLengthFramesHoldWhatTheirLengthCounts()
        ' New Byte(238) holds 239 bytes. A command frame is 21 bytes plus data, and 16 + 239 = 255
        ' is the most one length byte can count, so 240 bytes gives Nothing. A reply frame is 13
        ' bytes plus data, and 8 + 247 = 255, so 248 bytes fails.
        Assert.Equal(21 + 239, New ManCommand With {.Data = New Byte(238) {}}.PacketGet().Length)
        Assert.Null(New ManCommand With {.Data = New Byte(239) {}}.PacketGet())
        Assert.Equal(13 + 247, New ManCommand With {.PacketType = ManCommand.ePacketType.NormalReply, .Data = New Byte(246) {}}.PacketGet().Length)
        Assert.Null(New ManCommand With {.PacketType = ManCommand.ePacketType.NormalReply, .Data = New Byte(247) {}}.PacketGet())
    End Sub

    <Fact>
    Public Sub StoppingClosesTheTunnelConnection()
        ' Port 0 lets the system choose. The Tunnel application is configured to connect to this
        ' listener, so the test sees what it sends.
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Dim oStream As NetworkStream
        Using New ServerProcess(Modules(CType(oListener.LocalEndpoint, IPEndPoint).Port))
            Dim oPeer As New ServerTests.TunnelPeer(iTunnelPort)
            ' Ask runs on a task because it blocks until the test answers the forwarded
            ' registration below.
            Dim oAsk As Threading.Tasks.Task(Of ManCommand) = Threading.Tasks.Task.Run(Function() oPeer.Ask(20797, 10, Packet(370004, GeneralConvert.Int2Bytes(4711))))
            oStream = oListener.AcceptTcpClient().GetStream()
            Dim oRegistration As ManCommand = ReadPacket(oStream, New List(Of Byte))
            Assert.Equal(370004, oRegistration.Command)
            ' The reply matches the registration only through CommandNumber.
            Dim arrReply() As Byte = New ManCommand With {.PacketType = ManCommand.ePacketType.TunnelReply, .CommandNumber = oRegistration.CommandNumber, .Data = {1}}.PacketGet()
            oStream.Write(arrReply, 0, arrReply.Length)
            Assert.Equal(0, oAsk.Result.Status)
        End Using
        ' This runs after Dispose has stopped the server. A read of 0 shows the server closed the
        ' Tunnel application's connection; a timeout would throw and fail the test.
        oStream.ReadTimeout = 5000
        Assert.Equal(0, oStream.Read(New Byte(9) {}, 0, 10))
        oListener.Stop()
    End Sub

End Class
