Imports System.IO
Imports Velvero.Stubs
Imports Xunit

''' <summary>Payments through Baxi and BaxiTCP or BaxiLink, with the terminal and bank host stand-ins.</summary>
Public Class BaxiTests

    Private ReadOnly iSDIPort As Integer = FreePort()
    Private ReadOnly iTunnelPort As Integer = FreePort()
    Private ReadOnly iBankPort As Integer = FreePort()
    Private ReadOnly oStandIns As New StringWriter
    Private Const sBaxiTCP As String = "<module class=""Velvero.DALRADEX.Application.BaxiTCP""><setting setting=""ApplicationFolder"" value=""baxitcp/""/></module>"
    Private Const sPurchase As String = "ReceiptId=5" & vbLf & "Amount=2500" & vbLf & "TransactionCode=0" & vbLf

    Private Function Modules(ByVal sLink As String, Optional ByVal sBaxiSettings As String = "", Optional ByVal sEcrSettings As String = "", Optional ByVal sGuiSettings As String = "") As String
        Return "<module class=""Velvero.DALRADEX.Server.TCPSDI""><setting setting=""ServerIP"" value=""127.0.0.1""/><setting setting=""ServerPort"" value=""" & iSDIPort & """/></module>" &
               "<module class=""Velvero.DALRADEX.Server.TCPTunnel""><setting setting=""ServerIP"" value=""127.0.0.1""/><setting setting=""ServerPort"" value=""" & iTunnelPort & """/></module>" &
               "<module class=""Velvero.DALRADEX.Application.ECRInterface""><setting setting=""ApplicationFolder"" value=""ecr/""/><setting setting=""TerminalAppId"" value=""20895""/>" & sEcrSettings & "</module>" &
               "<module class=""Velvero.DALRADEX.Application.FileRequestReader""><setting setting=""EcrAppId"" value=""20900""/>" &
               "<setting setting=""InputPath"" value=""In/""/><setting setting=""OutputPath"" value=""Out/""/></module>" &
               "<module class=""Velvero.Stubs.GuiClient"" assembly=""" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Stubs.exe") & """>" & sGuiSettings & "</module>" &
               "<module class=""Velvero.DALRADEX.Application.Baxi""><setting setting=""ApplicationFolder"" value=""baxi/""/>" &
               "<setting setting=""ServerIP"" value=""127.0.0.1""/><setting setting=""ServerPort"" value=""" & iBankPort & """/>" & sBaxiSettings & "</module>" & sLink
    End Function

    Private Function StandIns() As String
        SyncLock oStandIns
            Return oStandIns.ToString()
        End SyncLock
    End Function

    ''' <summary>A terminal on TCPSDI, once BaxiTCP has identified it.</summary>
    Private Sub Terminal(ByVal ParamArray arrOptions() As String)
        ' The terminal dials the server's TCPSDI port. The helper returns only once the terminal
        ' has logged a device attributes request (`), which BaxiTCP sends when it identifies a
        ' terminal.
        Dim oTerminal As New Terminal(New TcpLink(New Net.Sockets.TcpClient("127.0.0.1", iSDIPort).GetStream()), arrOptions, oStandIns)
        Start(AddressOf oTerminal.Run)
        Assert.True(Until(Function() StandIns().Contains("Terminal gets `")))
    End Sub

    <Fact>
    Public Sub PaymentThroughBaxiTCPIsApproved()
        Using oServer As New ServerProcess(Modules(sBaxiTCP))
            Terminal()
            Dim sAnswer As String = EcrTests.Payment(oServer, "77", sPurchase)
            Assert.Contains("Amount = 2500" & Environment.NewLine, sAnswer)
            Assert.Contains("CardNumber = 492500******0010" & Environment.NewLine, sAnswer)
            Assert.Contains("CU=CUSTOMER" & Environment.NewLine & "CU=PURCHASE 25.00" & Environment.NewLine & "CU=CARD ****0010" & Environment.NewLine, sAnswer)
            Assert.Contains("CO=MERCHANT" & Environment.NewLine & "CO=PURCHASE 25.00" & Environment.NewLine, sAnswer)
            Assert.Contains("CU=APPROVED" & Environment.NewLine, sAnswer)
            Assert.Contains("CVM = PIN verified" & Environment.NewLine, sAnswer)
            Assert.Contains("ResponseStatus = 0" & Environment.NewLine, sAnswer)
        End Using
    End Sub

    <Fact>
    Public Sub PaymentThroughBaxiLinkAsksTheBank()
        ' The serial line must exist before the server opens RsPort 100, and the bank host must
        ' listen before Baxi reaches for it.
        Using oLine As New SerialLine(100)
            Dim oBank As New BankHost(iBankPort, oStandIns)
            Start(AddressOf oBank.Run)
            Using oServer As New ServerProcess(Modules("<module class=""Velvero.DALRADEX.Application.BaxiLink""><setting setting=""RsPort"" value=""100""/><setting setting=""Parity"" value=""0""/></module>"),
                                               "", SerialLine.Shim)
                ' The terminal attaches to the other end of the line only after BaxiLink reports
                ' the PED connected.
                Assert.True(oServer.WaitFor("AppBaxiLink Ped connected"))
                Dim oTerminal As New Terminal(New SerialLink(oLine.Peer), {"bank"}, oStandIns)
                Start(AddressOf oTerminal.Run)

                Dim sAnswer As String = EcrTests.Payment(oServer, "78", sPurchase)
                ' The bank host logs the request the terminal relayed, with type 0, amount 2500
                ' and the default id 12345678, then its answer. The six characters after the arrow
                ' are the code it approved.
                Dim sCode As String = StandIns().Split({"Bank AUTH 0 2500 12345678 -> "}, StringSplitOptions.None)(1).Substring(0, 6)
                Assert.Contains("Terminal gets I1120000000APPROVED " & sCode, StandIns())
                Assert.Contains("AuthCode = " & sCode & Environment.NewLine, sAnswer)
                Assert.Contains("CU=AUTH " & sCode & Environment.NewLine, sAnswer)
                Assert.Contains("ResponseStatus = 0" & Environment.NewLine, sAnswer)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RefusedCardIsNotApproved()
        Using oServer As New ServerProcess(Modules(sBaxiTCP))
            Terminal("decline")
            Dim sAnswer As String = EcrTests.Payment(oServer, "79", sPurchase)
            Assert.Contains("ResponseStatus = 29" & Environment.NewLine, sAnswer)
            Assert.Contains("DECLINED", sAnswer)
        End Using
    End Sub

    ''' <summary>The link control's timeout (Baxi's 6002) and the operator's cancel (ECRInterface's 5006, with its extensions).</summary>
    <Theory>
    <InlineData(20895, 6002)>
    <InlineData(20900, 5006)>
    Public Sub InterruptEndsAWaitingPayment(ByVal iApplication As Integer, ByVal iCommand As Integer)
        Using oServer As New ServerProcess(Modules(sBaxiTCP, sEcrSettings:="<setting setting=""UseExtensions"" value=""True""/>"))
            Terminal("wait")
            Dim sAnswer As String = Nothing
            ' Payment blocks until the answer file appears, so it runs on its own thread while
            ' this test sends the interrupt.
            Start(Sub() sAnswer = EcrTests.Payment(oServer, "80", sPurchase))
            Assert.True(Until(Function() StandIns().Contains("Terminal waits")))

            Dim oInterrupted As Date = Now
            Assert.Equal(0, New ServerTests.TunnelPeer(iTunnelPort).Ask(iApplication, iCommand, Nothing).Status)

            Assert.True(Until(Function() StandIns().Contains("Terminal interrupted")))
            Assert.True(Until(Function() sAnswer IsNot Nothing))
            ' The answer must arrive within ten seconds of the interrupt being sent.
            Assert.True(Now < oInterrupted.AddSeconds(10))
            Assert.DoesNotContain("ResponseStatus = 0" & Environment.NewLine, sAnswer)
        End Using
    End Sub

    <Fact>
    Public Sub EndOfDayAndOfflineSendingThroughBaxi()
        Using oServer As New ServerProcess(Modules(sBaxiTCP))
            Terminal()
            ' Commands sent before BaxiTCP has added the terminal would not reach it, so the test
            ' waits for that log line and then a little longer.
            Assert.True(oServer.WaitFor("AppBaxiTCP Adding New terminal"))
            Threading.Thread.Sleep(500)
            Dim oPeer As New ServerTests.TunnelPeer(iTunnelPort)
            Assert.Equal(0, oPeer.Ask(20900, 101, Nothing).Status)
            Assert.Equal(0, oPeer.Ask(20900, 102, Nothing).Status)
        End Using
    End Sub

    <Fact>
    Public Sub AdminReadyReachesTheTerminal()
        ' An AdmReadyTime ten minutes in the past makes the scheduled job due as soon as the
        ' server starts.
        Dim sAdmReady As String = "<setting setting=""AdmReadySpan"" value=""1""/><setting setting=""AdmReadyTime"" value=""" & Now.AddMinutes(-10).ToString("HH:mm") & """/>"
        Using oServer As New ServerProcess(Modules(sBaxiTCP, sAdmReady), "requestjobs=""1""")
            Terminal()
            ' The scheduled job at AdmReadyTime.
            Assert.True(Until(Function() StandIns().Contains("11" & ChrW(&H1C))))
            Assert.True(oServer.WaitFor("AppBaxi AdminReady"))
            ' The terminal's result (D) ends the scheduled admin message, so command 15 cannot
            ' overlap it.
            Assert.True(Until(Function() StandIns().Contains("Terminal sends D")))
            Threading.Thread.Sleep(500)

            ' Command 15.
            Dim iBefore As Integer = StandIns().Split({"11" & ChrW(&H1C)}, StringSplitOptions.None).Length
            ' Split gives one more piece than there are matches, so a larger count means command
            ' 15 sent at least one more admin message with code 11.
            Assert.Equal(0, New ServerTests.TunnelPeer(iTunnelPort).Ask(20895, 15, Nothing).Status)
            Assert.True(StandIns().Split({"11" & ChrW(&H1C)}, StringSplitOptions.None).Length > iBefore)
        End Using
    End Sub

    ''' <summary>
    ''' An identification pass that fails (its device attributes unreadable) or that the GUI
    ''' can't answer (two terminals to name) ends, and command 1 is served again.
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub FailedIdentificationFreesCommandOne(ByVal bBrokenAttributes As Boolean)
        ' Each case gets its own folder, so the broken files cannot leak into other tests.
        Dim sFolder As String = TempFolder() & "/"
        If bBrokenAttributes Then
            File.WriteAllText(sFolder & "DeviceAttribute.xml", "<broken")
            File.WriteAllText(sFolder & "Terminals.xml", "<Terminals><Terminal ID=""12345678"" Name=""front""/></Terminals>")
        End If
        Using oServer As New ServerProcess(Modules("<module class=""Velvero.DALRADEX.Application.BaxiTCP""><setting setting=""ApplicationFolder"" value=""" & sFolder & """/></module>",
                                                   sGuiSettings:="<setting setting=""Answer"" value=""0""/>"))
            If bBrokenAttributes Then
                ' A bare connection that never answers the identification request; the server's
                ' connection list thread must have picked it up before the check.
                Dim oClient As New Net.Sockets.TcpClient("127.0.0.1", iSDIPort)
                Assert.True(oServer.WaitFor("ThreadConnectionList"))
            Else
                Terminal("id=AAAAAAAA") : Terminal("id=BBBBBBBB")
                Assert.True(oServer.WaitFor("Adding New terminal: BBBBBBBB"))
            End If
            Dim oPeer As New ServerTests.TunnelPeer(iTunnelPort)
            ' Command 1 of application 20796 is retried until it succeeds, which shows the failed
            ' pass has released it.
            Assert.True(Until(Function() oPeer.Ask(20796, 1, {97}).Status = 0))
        End Using
    End Sub

    <Fact>
    Public Sub RestartKeepsEachSavedTerminalOnce()
        Dim sFolder As String = TempFolder() & "/"
        File.WriteAllText(sFolder & "Terminals.xml", "<Terminals><Terminal ID=""12345678"" Name=""front""/></Terminals>")
        ' Runs BaxiTCP inside the test process, without a server, so only start and stop touch
        ' Terminals.xml.
        Dim oBaxiTCP As DALRADEXInterface.IApplication = New DALRADEX.Application.BaxiTCP
        oBaxiTCP.Settings.Write("ApplicationFolder", sFolder)
        For i As Integer = 1 To 2
            Assert.True(oBaxiTCP.ServerStart())
            Assert.True(oBaxiTCP.ServerStop())
        Next
        ' Two start and stop cycles must still leave exactly the one saved terminal.
        Assert.Single(Xml.Linq.XDocument.Load(sFolder & "Terminals.xml").Root.Elements("Terminal"))
    End Sub

    <Fact>
    Public Sub TerminalListShowsOnTheGui()
        Using oServer As New ServerProcess(Modules(sBaxiTCP))
            Terminal()
            Assert.Equal(0, New ServerTests.TunnelPeer(iTunnelPort).Ask(20796, 6002, Nothing).Status)
            Assert.True(oServer.WaitFor("GUI Text Terminal ID: 12345678 Name: Connected:True IP:127.0.0.1"))
        End Using
    End Sub

End Class
