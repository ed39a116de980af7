
Imports Velvero.DALRADEX.Application
Imports Velvero.DALRADEXTools
Imports Velvero.TCPTools
Imports Xunit

''' <summary>
''' Each test starts the server program, or a TCPSDI object inside this process, on the two ports
''' below and talks to it over loopback TCP. The helpers build the settings elements and the byte
''' frames.
''' </summary>
Public Class ServerTests

    ''' <summary>
    ''' FreePort lets the system pick a loopback port and then releases it, so each instance gets
    ''' ports that were free just before the server binds them. xUnit makes a new instance for each
    ''' test.
    ''' </summary>
    Private ReadOnly iSDIPort As Integer = FreePort()
    Private ReadOnly iTunnelPort As Integer = FreePort()

    Public Function Servers(Optional ByVal sSDISettings As String = "") As String
        Return "<module class=""Velvero.DALRADEX.Server.TCPSDI""><setting setting=""ServerIP"" value=""127.0.0.1""/><setting setting=""ServerPort"" value=""" & iSDIPort & """/>" & sSDISettings & "</module>" &
               "<module class=""Velvero.DALRADEX.Server.TCPTunnel""><setting setting=""ServerIP"" value=""127.0.0.1""/><setting setting=""ServerPort"" value=""" & iTunnelPort & """/></module>"
    End Function

    ''' <summary>
    ''' The assembly attribute points at Tests.dll beside the test binary, so the server loads
    ''' TestModule from this build. With an empty Reply, the module answers each command with that
    ''' command's own data.
    ''' </summary>
    Public Shared Function TestModule(ByVal iApplicationID As Integer, Optional ByVal sReply As String = "") As String
        Return "<module class=""Velvero.Tests.TestModule"" assembly=""" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tests.dll") & """><setting setting=""ApplicationID"" value=""" & iApplicationID & """/>" &
               "<setting setting=""Reply"" value=""" & sReply & """/></module>"
    End Function

    ''' <summary>A terminal on TCPTunnel: it asks with a Tunnel packet and reads the TunnelReply.</summary>
    Public Class TunnelPeer
        Public ReadOnly Client As New TCPClient

        Public Sub New(ByVal iPort As Integer)
            ' Fails the test at once when nothing accepts on iPort, instead of later inside Ask.
            Assert.True(Client.Connect("127.0.0.1", iPort))
        End Sub

        ''' <summary>
        ''' Sends one Tunnel packet and returns the first whole packet that comes back. It checks
        ''' that this packet is a TunnelReply carrying the same command number.
        ''' </summary>
        Public Function Ask(ByVal iApplicationType As Integer, ByVal iCommand As Integer, ByVal arrData() As Byte, Optional ByVal iConnection As Integer = 0) As ManCommand
            Dim oAsk As New ManCommand With {.PacketType = ManCommand.ePacketType.Tunnel, .ApplicationType = iApplicationType, .Command = iCommand, .Data = arrData, .Connection = iConnection}
            Assert.True(Client.Send(oAsk.PacketGet()))
            Dim oReply As New ManCommand, iLength As Integer
            ' Polls the client's buffer without taking anything from it. The loop ends once
            ' PacketSet reports a positive length for a whole packet, so a reply split over
            ' several reads waits here for up to 15 s.
            Assert.True(Until(Function()
                                  iLength = oReply.PacketSet(Client.Peek())
                                  Return iLength > 0
                              End Function))
            ' Takes exactly that packet's bytes off the buffer and leaves any later bytes for the
            ' next Ask.
            Client.Receive(iLength)
            Assert.Equal(ManCommand.ePacketType.TunnelReply, oReply.PacketType)
            Assert.Equal(oAsk.CommandNumber, oReply.CommandNumber)
            Return oReply
        End Function
    End Class

    ''' <summary>
    ''' Strings go through String2Bytes, and any other part goes to Append as it is. Callers
    ''' therefore fix a number's width with CShort or CByte.
    ''' </summary>
    Public Shared Function Bytes(ByVal ParamArray arrParts() As Object) As Byte()
        Dim oBytes As New ByteArray
        For Each oPart As Object In arrParts
            If TypeOf oPart Is String Then oBytes.Append(GeneralConvert.String2Bytes(CStr(oPart))) Else oBytes.Append(oPart)
        Next
        Return oBytes.ArrayGet()
    End Function

    <Fact>
    Public Sub FrameToTCPSDIGetsTheAnswerOfItsApplication()
        ' These settings give TCPSDI application 20901 and command 230. That is the same pair the
        ' tunnel test sends as 20901 and &HE6, and both tests expect the same answer bytes.
        Using New ServerProcess(Servers("<setting setting=""CommandApplicationID"" value=""20901""/><setting setting=""CommandApplicationCMD"" value=""230""/>") &
                               "<module class=""Velvero.DALRADEX.Application.ECRTCP""/>")
            Dim oPeer As New TCPClient
            Assert.True(oPeer.Connect("127.0.0.1", iSDIPort))
            oPeer.Send(Bytes(CShort(10), "127.0.0.1", CByte(0)))
            Assert.True(oPeer.WaitData(5000, 4))
            Assert.Equal({1, 0, 0, 127}, oPeer.Receive())
        End Using
    End Sub

    <Fact>
    Public Sub TunnelCommandGetsItsApplicationsReply()
        Using New ServerProcess(Servers() & "<module class=""Velvero.DALRADEX.Application.ECRTCP""/>")
            Dim oPeer As New TunnelPeer(iTunnelPort)
            ' &HE6 is 230. The data is the SDI frame's data without its leading Short.
            Dim oReply As ManCommand = oPeer.Ask(20901, &HE6, Bytes("127.0.0.1", CByte(0)))
            Assert.Equal(0, oReply.Status)
            Assert.Equal({1, 0, 0, 127}, oReply.Data)

            ' 20999 is an application ID that no loaded module has, and the test expects status 2
            ' for it.
            Assert.Equal(2, oPeer.Ask(20999, 1, Nothing).Status)
        End Using
    End Sub

    <Fact>
    Public Sub TCPSDICommandWithoutReplyOnlySends()
        ' Runs TCPSDI inside the test so that its events can be handled directly. arrAsked
        ' collects the data of each command the peer sends toward the host.
        Dim oSDI As New Velvero.DALRADEX.Server.TCPSDI, arrAsked As New List(Of Byte())
        ' Gives every new connection ID 5, which IsConnection and Command below rely on.
        AddHandler oSDI.ConnectionOpen, Sub(ByRef sConnection As String, ByRef lConnectionID As Long) lConnectionID = 5
        AddHandler oSDI.CommandApplication, Sub(iApplicationID As Integer, lConnectionID As Long, ByRef oCommand As DALRADEXInterface.IMTMSCommand, ByRef oResponse As DALRADEXInterface.IMTMSResponse)
                                                SyncLock arrAsked : arrAsked.Add(oCommand.Data) : End SyncLock
                                                ' Any command from the peer is answered with status
                                                ' 0 and the single byte 7.
                                                oResponse = New DALRADEXInterface.DALRADEXResponse(0, {7})
                                            End Sub
        oSDI.Settings.Write("ServerIP", "127.0.0.1") : oSDI.Settings.Write("ServerPort", iSDIPort)
        Assert.True(oSDI.ServerStart())
        Try
            Dim oPeer As New TCPClient
            Assert.True(oPeer.Connect("127.0.0.1", iSDIPort))
            ' Connect can return before the server has handled the connection, so the test waits
            ' until ID 5 is registered.
            Assert.True(Until(Function() oSDI.IsConnection(5)))

            Dim oStart As Date = Now
            ' The False argument is what the test is about. The call must return status 0 within 5
            ' s instead of waiting for an answer from the peer, which sends none before the call
            ' returns.
            Assert.Equal(0, oSDI.Command(5, 0, New DALRADEXInterface.DALRADEXCommand(0, {1, 2}), False).Status)
            Assert.True((Now - oStart).TotalSeconds < 5)
            ' The peer's buffer must then hold exactly the two command data bytes.
            Assert.True(oPeer.WaitData(5000, 2))
            Assert.Equal({1, 2}, oPeer.Receive())

            ' The next frame from the peer is the host's, not the reply to that command.
            oPeer.Send(Bytes(CShort(1), CByte(9)))
            ' If this frame had been taken as the awaited reply, the handler would never see it
            ' and arrAsked would stay empty.
            Assert.True(Until(Function() arrAsked.Count = 1))
            Assert.Equal({9}, arrAsked(0))
        Finally
            ' Stops the in-process server even when an assertion has failed.
            oSDI.ServerStop()
        End Try
    End Sub

    <Fact>
    Public Sub ConnectionsReachEveryApplication()
        ' Two TestModule instances, with IDs 30001 and 30002, are loaded beside the two server
        ' modules.
        Using oServer As New ServerProcess(Servers() & TestModule(30001) & TestModule(30002))
            Dim oPeer As New TunnelPeer(iTunnelPort)
            ' The connection name is matched only up to the colon, so whatever follows the colon
            ' is not checked.
            Dim sName As String = "ServerTCPTunnel127.0.0.1:"
            ' TestModule logs open and close lines with the source Test plus its ID. Both modules
            ' must hear of the one tunnel connection opening, and of its close after Quit.
            Assert.True(oServer.WaitFor("Test30001 [1] open " & sName))
            Assert.True(oServer.WaitFor("Test30002 [1] open " & sName))
            oPeer.Client.Quit()
            Assert.True(oServer.WaitFor("Test30001 [1] close " & sName))
            Assert.True(oServer.WaitFor("Test30002 [1] close " & sName))
        End Using
    End Sub

    <Fact>
    Public Sub ECRTCPCarriesATCPConnection()
        ' ECRTCP takes the port as a Short.
        Dim iPort As Integer = 20000 + New Random().Next(10000)
        ' Random.Next(10000) gives 0 to 9999, so the port falls between 20000 and 29999, below the
        ' Short limit of 32767. The listener plays the remote host that ECRTCP connects to.
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, iPort)
        oListener.Start()
        Using New ServerProcess(Servers() & "<module class=""Velvero.DALRADEX.Application.ECRTCP""><setting setting=""TCPTimeOut"" value=""3000""/></module>")
            Dim oPeer As New TunnelPeer(iTunnelPort)

            ' The data is the port as a Short, the host name and a zero byte. After this command,
            ' the listener has a connection to accept.
            Dim oConnect As ManCommand = oPeer.Ask(20901, &HE0, Bytes(CShort(iPort), "localhost", CByte(0)))
            Assert.Equal(0, oConnect.Status)
            ' The reply's first byte must be 0. An Integer read from offset 1 is the ID that the
            ' later commands pass first.
            Dim oData As New ByteArray(oConnect.Data), iPos As Integer = 1
            Assert.Equal(0, oData.ValueByte(0))
            Dim iID As Integer = oData.ValueInt(iPos)
            ' Blocks until ECRTCP's connection arrives; oRemote is the far end of that connection.
            Dim oRemote As Net.Sockets.Socket = oListener.AcceptSocket()

            ' &HE2 carries the ID and hello, and the remote end must then read hello.
            Assert.Equal({0, 0, 0, 0, 5}, oPeer.Ask(20901, &HE2, Bytes(iID, "hello")).Data)
            ' An upper bound of 4 gives a five-byte buffer, the length of both hello and world.
            Dim arrHello(4) As Byte
            oRemote.Receive(arrHello)
            Assert.Equal("hello", GeneralConvert.Bytes2String(arrHello))

            oRemote.Send(GeneralConvert.String2Bytes("world"))
            ' The remote sends world before these two asks, so &HE3 with the ID and 10 gets a zero
            ' byte followed by the five bytes of world.
            Assert.Equal({0}, oPeer.Ask(20901, &HE7, Bytes(iID, 100)).Data)
            Assert.Equal(Bytes(CByte(0), "world"), oPeer.Ask(20901, &HE3, Bytes(iID, 10)).Data)

            ' An ID one past the open one is expected to name no connection, so ECRTCP answers it
            ' with status 1.
            Dim oBad As ManCommand = oPeer.Ask(20901, &HE2, Bytes(iID + 1, "x"))
            Assert.Equal(1, oBad.Status)
            Assert.Equal({0, 0, 0, 1}, oBad.Data)

            ' After &HE1, the remote Receive returns 0, which on a socket means the other side has
            ' closed the connection.
            Dim oDisconnect As ManCommand = oPeer.Ask(20901, &HE1, Bytes(iID))
            Assert.Equal(0, oDisconnect.Status)
            Assert.Equal(0, oRemote.Receive(arrHello))
        End Using
        oListener.Stop()
    End Sub

End Class
