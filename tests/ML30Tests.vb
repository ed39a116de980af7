' Runs the server process with ML30RS on COM 101 and drives it in one of two ways: through the TCP
' tunnel with TunnelPeer.Ask, or through ECRInterface. The other end of the serial line,
' SerialLine.Peer, is served by an ML30Terminal, which writes what it sees into oStandIn. Tests
' then poll that text with Until. Each Using block disposes the server before the line, and the
' terminal is created only after ServerProcess has seen "Server Start".
Imports System.IO
Imports Velvero.DALRADEX.Application
Imports Velvero.DALRADEXTools
Imports Velvero.Stubs
Imports Xunit

''' <summary>ML30RS on a serial line with the ML30 stand-in, in the started server.</summary>
Public Class ML30Tests

    ''' <summary>
    ''' Each instance gets its own port. The TCPTunnel module is configured to listen on it, and
    ''' TunnelPeer connects to it.
    ''' </summary>
    Private ReadOnly iTunnelPort As Integer = FreePort()
    ''' <summary>
    ''' Written by the terminal and read by the test. StandIn takes its copy under a lock on this
    ''' writer.
    ''' </summary>
    Private ReadOnly oStandIn As New StringWriter

    Private Function StandIn() As String
        SyncLock oStandIn
            Return oStandIn.ToString()
        End SyncLock
    End Function

    ''' <summary>The server with ML30RS on COM 101, and the ML30 stand-in at the line's other end.</summary>
    Private Function Server(ByVal oLine As SerialLine, ByVal sSettings As String, ByVal ParamArray arrOptions() As String) As ServerProcess
        Dim oServer As New ServerProcess(
            "<module class=""Velvero.DALRADEX.Server.TCPTunnel""><setting setting=""ServerIP"" value=""127.0.0.1""/><setting setting=""ServerPort"" value=""" & iTunnelPort & """/></module>" &
            "<module class=""Velvero.Stubs.GuiClient"" assembly=""" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Stubs.exe") & """><setting setting=""Input"" value=""101""/></module>" &
            ServerTests.TestModule(30001) &
            "<module class=""Velvero.DALRADEX.Application.ML30RS""><setting setting=""RsPort"" value=""101""/><setting setting=""ApplicationFolder"" value=""ml30/""/>" & sSettings & "</module>",
            "", SerialLine.Shim)
        ' arrOptions are the terminal's own options, such as "request=…", "split", "nack" or
        ' "silent".
        Dim oTerminal As New ML30Terminal(oLine.Peer, arrOptions, oStandIn)
        Start(AddressOf oTerminal.Run)
        Return oServer
    End Function

    ''' <summary>A payment packet as ECRInterface builds it: Big, application 450, command 222, the amount tag.</summary>
    Private Shared Function Payment(ByVal iAmount As Integer) As Byte()
        ' The packet is built from two tags: 9F9901 with one zero byte, and 81 holding the amount
        ' from Int2Bytes. MessageGet serialises them into arrTags, and ManCommand wraps that as a
        ' Big packet.
        Dim oTags As New BER_TLV, arrTags() As Byte = Nothing
        oTags.WriteTAG("9F9901", {0})
        oTags.WriteTAG("81", GeneralConvert.Int2Bytes(iAmount))
        oTags.MessageGet(arrTags)
        Return New ManCommand With {.PacketType = ManCommand.ePacketType.Big, .ApplicationType = 450, .Command = 222, .Data = arrTags}.PacketGet()
    End Function

    <Fact>
    Public Sub CommandsReachTheTerminal()
        Using oLine As New SerialLine(101), oServer As ServerProcess = Server(oLine, "")
            Dim oPeer As New ServerTests.TunnelPeer(iTunnelPort)

            ' Status 0 only says the tunnel call succeeded. The reply packet itself lies in Data
            ' and must parse, since PacketSet returns more than 0. Its tag 81 echoes the 4200 that
            ' was sent.
            Dim oAnswer As ManCommand = oPeer.Ask(20896, 10, Payment(4200))
            Assert.Equal(0, oAnswer.Status)
            Dim oReply As New ManCommand
            Assert.True(oReply.PacketSet(oAnswer.Data) > 0)
            Assert.Equal(ManCommand.ePacketType.NormalReplyBig, oReply.PacketType)
            Dim oTags As New BER_TLV
            oTags.MessagePut(oReply.Data)
            Assert.Equal(0, oTags.ReadTAG_Integer("9F9907"))
            Assert.Equal(4200, oTags.ReadTAG_Integer("81"))

            Assert.Equal(0, oPeer.Ask(20896, 11, Payment(99)).Status)
            ' 99 is hex 63, so the terminal's log shows the amount as 00000063.
            Assert.True(Until(Function() StandIn().Contains("00000063")))
        End Using
    End Sub

    ''' <summary>Approved; with the extensions, also on a terminal that still holds a receipt open.</summary>
    <Theory>
    <InlineData("")>
    <InlineData("open")>
    Public Sub PaymentFromECRInterfaceIsApproved(ByVal sReceiptOpen As String)
        ' This server is configured differently from Server: it has no tunnel, and payments enter
        ' through FileRequestReader and ECRInterface. UseExtensions becomes "True" only for
        ' "open", because CStr(True) is "True".
        Using oLine As New SerialLine(101), oServer As New ServerProcess(
            "<module class=""Velvero.DALRADEX.Application.ECRInterface""><setting setting=""ApplicationFolder"" value=""ecr/""/><setting setting=""TerminalAppId"" value=""20896""/>" &
            "<setting setting=""UseExtensions"" value=""" & CStr(sReceiptOpen <> "") & """/></module>" &
            "<module class=""Velvero.DALRADEX.Application.FileRequestReader""><setting setting=""EcrAppId"" value=""20900""/><setting setting=""InputPath"" value=""In/""/><setting setting=""OutputPath"" value=""Out/""/></module>" &
            "<module class=""Velvero.Stubs.GuiClient"" assembly=""" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Stubs.exe") & """/>" &
            "<module class=""Velvero.DALRADEX.Application.ML30RS""><setting setting=""RsPort"" value=""101""/><setting setting=""ApplicationFolder"" value=""ml30/""/></module>",
            "", SerialLine.Shim)
            Dim oTerminal As New ML30Terminal(oLine.Peer, {sReceiptOpen}, oStandIn)
            Start(AddressOf oTerminal.Run)

            Dim sAnswer As String = EcrTests.Payment(oServer, "81", "ReceiptId=5" & vbLf & "Amount=2500" & vbLf & "TransactionCode=0" & vbLf)
            Assert.Contains("ML30 gets ", StandIn())
            ' 2500 is hex 9C4, so tag 81 arrives with length 04 and value 000009C4.
            Assert.Contains("81" & "04000009C4", StandIn())
            Assert.Contains("Amount = 2500" & Environment.NewLine, sAnswer)
            Assert.Contains("ResponseStatus = 0" & Environment.NewLine, sAnswer)
        End Using
    End Sub

    ''' <summary>The terminal's request, whole or with its frame in two writes.</summary>
    <Theory>
    <InlineData("")>
    <InlineData("split")>
    Public Sub TerminalRequestIsAnswered(ByVal sSplit As String)
        ' The terminal itself sends command 7 with data "hello" to application 30001. With
        ' "split", the frame of that request is written in two parts.
        Using oLine As New SerialLine(101), oServer As ServerProcess = Server(oLine, "", "request=30001:7:hello", sSplit)
            Assert.True(oServer.WaitFor("Test30001 command 7 68-65-6C-6C-6F"))
            Assert.True(Until(Function() StandIn().Contains("ML30 answer 0 hello")))
        End Using
    End Sub

    <Fact>
    Public Sub PortStateAndLanguage()
        Using oLine As New SerialLine(101), oServer As ServerProcess = Server(oLine, "")
            Dim oPeer As New ServerTests.TunnelPeer(iTunnelPort)
            ' Command 6000 answers 5 before 6001 has been sent and 0 after it, so the order of
            ' these calls matters.
            Assert.Equal(5, oPeer.Ask(20896, 6000, Nothing).Status)
            Assert.Equal(0, oPeer.Ask(20896, 6001, Nothing).Status)
            Assert.Equal(0, oPeer.Ask(20896, 6000, Nothing).Status)

            ' The GUI text is Finnish until command 5008 switches the language to "en". An unknown
            ' code such as "xx" returns 1.
            Assert.Equal(0, oPeer.Ask(20896, 6002, Nothing).Status)
            Assert.True(oServer.WaitFor("GUI Text Portti 101 Tila Yhdistetty"))
            Assert.Equal(0, oPeer.Ask(20896, 5008, GeneralConvert.String2Bytes("en")).Status)
            Assert.Equal(0, oPeer.Ask(20896, 6002, Nothing).Status)
            Assert.True(oServer.WaitFor("GUI Text Port 101 State Connected"))
            Assert.Equal(1, oPeer.Ask(20896, 5008, GeneralConvert.String2Bytes("xx")).Status)
        End Using
    End Sub

    <Theory>
    <InlineData("nack")>
    <InlineData("silent")>
    Public Sub UnansweredCommandFails(ByVal sOption As String)
        ' The two shortened timeouts bound how long the call waits. With "nack" or "silent",
        ' command 10 ends with status 1.
        Using oLine As New SerialLine(101), oServer As ServerProcess = Server(oLine, "<setting setting=""WaitAckTimeout"" value=""300""/><setting setting=""WaitTerminalResponse"" value=""1500""/>", sOption)
            Assert.Equal(1, New ServerTests.TunnelPeer(iTunnelPort).Ask(20896, 10, Payment(100)).Status)
        End Using
    End Sub

End Class
