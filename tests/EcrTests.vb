' Drives ECRInterface through FileRequestReader's In and Out folders, through GCFileConverter as
' the cash register runs it, and through the TCPTunnel port. Requests go in as files or tunnel
' commands, and the tests read the answer file or the command's status and data. Payment is
' shared, so BaxiTests sends its payments the same way. Two tests run FileRequestReader inside the
' test process rather than in a server.
Imports System.IO
Imports Velvero.DALRADEX.Application
Imports Velvero.DALRADEXTools
Imports Xunit

''' <summary>ECRInterface with FileRequestReader's mailbox and the GUI stand-in, in the started server.</summary>
Public Class EcrTests

    ''' <summary>
    ''' Each test instance gets its own tunnel port.
    ''' </summary>
    Private ReadOnly iTunnelPort As Integer = FreePort()

    ''' <summary>
    ''' The same module chain as BaxiTests without a terminal link. sMore appends more modules, such
    ''' as a test terminal application.
    ''' </summary>
    Private Function Modules(Optional ByVal sEcrSettings As String = "", Optional ByVal sMore As String = "") As String
        Return "<module class=""Velvero.DALRADEX.Server.TCPTunnel""><setting setting=""ServerIP"" value=""127.0.0.1""/><setting setting=""ServerPort"" value=""" & iTunnelPort & """/></module>" &
               "<module class=""Velvero.DALRADEX.Application.ECRInterface""><setting setting=""ApplicationFolder"" value=""ecr/""/>" & sEcrSettings & "</module>" &
               "<module class=""Velvero.DALRADEX.Application.FileRequestReader""><setting setting=""EcrAppId"" value=""20900""/>" &
               "<setting setting=""InputPath"" value=""In/""/><setting setting=""OutputPath"" value=""Out/""/></module>" &
               "<module class=""Velvero.Stubs.GuiClient"" assembly=""" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Stubs.exe") & """/>" & sMore
    End Function

    ''' <summary>Puts the message in the mailbox and waits for the answer file of the PosId.</summary>
    Private Shared Function Mailbox(ByVal oServer As ServerProcess, ByVal sMessage As String, ByVal sPosId As String) As String
        ' The server may not have made the folders yet, and the answer is read from Out.
        Directory.CreateDirectory(Path.Combine(oServer.Folder, "Out"))
        Directory.CreateDirectory(Path.Combine(oServer.Folder, "In"))
        File.WriteAllText(Path.Combine(oServer.Folder, "In", "xml_msg.dat"), sMessage & vbLf)
        Dim sAnswer As String = Path.Combine(oServer.Folder, "Out", "EFT" & sPosId & ".DAT")
        Assert.True(Until(Function() File.Exists(sAnswer)))
        ' The file may exist before its writer has finished, so the read waits briefly.
        Threading.Thread.Sleep(200)
        Return File.ReadAllText(sAnswer)
    End Function

    <Fact>
    Public Sub MailboxRequestsGetECRInterfacesAnswers()
        Using oServer As New ServerProcess(Modules())
            Dim sStatus As String = Mailbox(oServer, "<xLiteRq Cmd=""GET_POS_STATUS""><PosData PosId=""77""/></xLiteRq>", "77")
            Assert.Contains("Timeout = 10" & Environment.NewLine, sStatus)
            Assert.Contains("ResponseStatus = 0" & Environment.NewLine, sStatus)

            ' An unsupported command still gets status 0; only the text says it was not served.
            Dim sAnswer As String = Mailbox(oServer, "<xLiteRq Cmd=""PRINT_TEXT""><PosData PosId=""78""/></xLiteRq>", "78")
            Assert.Contains("ResponseStatus = 0" & Environment.NewLine, sAnswer)
            Assert.Contains("ResponseText = Unsupported message" & Environment.NewLine, sAnswer)
        End Using
    End Sub

    ''' <summary>
    ''' GCFileConverter, as the cash register runs it, writes the request file's payment into the
    ''' server's mailbox (In, Out); the answer file is returned once FileRequestReader writes it.
    ''' </summary>
    Public Shared Function Payment(ByVal oServer As ServerProcess, ByVal sPosId As String, ByVal sRequest As String) As String
        Dim sConverter As String = Path.Combine(oServer.Folder, "GCFileConverter.exe")
        ' The converter is copied only once per server folder and is given settings that point at
        ' that server's In and Out.
        If Not File.Exists(sConverter) Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GCFileConverter.exe"), sConverter)
        File.WriteAllText(Path.Combine(oServer.Folder, "GCFileConverter.xml"), "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & "<Settings>" & vbLf &
            "<type setting=""InputPath""><value>" & Path.Combine(oServer.Folder, "In") & "</value></type>" & vbLf &
            "<type setting=""OutputPath""><value>" & Path.Combine(oServer.Folder, "Out") & "</value></type>" & vbLf & "</Settings>" & vbLf)
        Directory.CreateDirectory(Path.Combine(oServer.Folder, "In"))
        File.WriteAllText(Path.Combine(oServer.Folder, "In", "POS" & sPosId & ".DAT"), sRequest)
        ' The converter is run from the server's folder, where its settings file is.
        Run.Program(sConverter, "/PosId:" & sPosId, oServer.Folder)

        Dim sAnswer As String = Path.Combine(oServer.Folder, "Out", "EFT" & sPosId & ".DAT")
        ' Payments through a terminal take longer, so this wait is given 60 rather than the
        ' default.
        Assert.True(Until(Function() File.Exists(sAnswer), 60))
        Threading.Thread.Sleep(200)
        Return File.ReadAllText(sAnswer)
    End Function

    <Fact>
    Public Sub MailboxIsReadAgainAfterARestart()
        Dim sFolder As String = TempFolder() & "/"
        Dim oReader As DALRADEXInterface.IApplication = New FileRequestReader
        ' Input and output share one folder, so an answer file lands where the request was.
        oReader.Settings.Write("InputPath", sFolder) : oReader.Settings.Write("OutputPath", sFolder)
        Assert.True(oReader.ServerStart())
        Assert.True(oReader.ServerStop())
        Threading.Thread.Sleep(1000)
        Assert.True(oReader.ServerStart())
        File.WriteAllText(sFolder & "xml_msg.dat", "<xLiteRq/>")
        ' The restarted reader must pick up and remove a new request file.
        Assert.True(Until(Function() Not File.Exists(sFolder & "xml_msg.dat")))
        oReader.ServerStop()
    End Sub

    <Fact>
    Public Sub PaymentWithoutTerminalAnswersItsErrorCode()
        Using oServer As New ServerProcess(Modules())
            ' With no terminal module loaded the payment fails with status 28, and the GUI log
            ' must still show commands 1 and 3.
            Assert.Contains("ResponseStatus = 28" & Environment.NewLine & "ResponseText = Command failed" & Environment.NewLine,
                            Payment(oServer, "1234567", "ReceiptId=12" & vbLf & "Amount=2500" & vbLf & "TransactionCode=0" & vbLf))
            Assert.True(oServer.WaitFor("GUI Command 1 "))
            Assert.True(oServer.WaitFor("GUI Command 3 "))
        End Using
    End Sub

    <Fact>
    Public Sub CommandsOverTheTunnel()
        Using New ServerProcess(Modules())
            Dim oPeer As New ServerTests.TunnelPeer(iTunnelPort)
            Dim arrUnsupported() As Byte = GeneralConvert.String2Bytes("<xLiteRq Cmd=""PRINT_TEXT""/>")

            ' A request that is not well-formed XML gets status 1.
            Assert.Equal(1, oPeer.Ask(20900, 1, GeneralConvert.String2Bytes("<xLiteRq")).Status)

            ' Command 5008 changes the language: with xx the text is the bare key
            ' UnsupportedMessage, and with en it is the English wording.
            Assert.Equal(0, oPeer.Ask(20900, 5008, GeneralConvert.String2Bytes("xx")).Status)
            Assert.Contains("ResponseText=""UnsupportedMessage""", GeneralConvert.Bytes2String(oPeer.Ask(20900, 1, arrUnsupported).Data))
            Assert.Equal(0, oPeer.Ask(20900, 5008, GeneralConvert.String2Bytes("en")).Status)
            Assert.Contains("ResponseText=""Unsupported message""", GeneralConvert.Bytes2String(oPeer.Ask(20900, 1, arrUnsupported).Data))

            Dim oFiles As ManCommand = oPeer.Ask(20900, 5000, GeneralConvert.Int2Bytes(20900))
            Assert.Equal(0, oFiles.Status)
            ' Command 5000 lists an application's files, Language.xml first; for 20901 it returns
            ' status 2.
            Assert.Equal("Language.xml", New ByteArray(oFiles.Data).ValueVarString(0))
            Assert.Equal(2, oPeer.Ask(20900, 5000, GeneralConvert.Int2Bytes(20901)).Status)
        End Using
    End Sub

    <Fact>
    Public Sub BatchJobsReachTheTerminalApplication()
        ' The terminal application's answer: TransactionStatus 0.
        Dim oTags As New BER_TLV, arrTags() As Byte = Nothing
        ' Tag 9F9907 with value 0 is the canned reply the test terminal application returns to
        ' every request.
        oTags.WriteTAG("9F9907", GeneralConvert.Int2Bytes(0))
        oTags.MessageGet(arrTags)
        Dim oReply As New ManCommand With {.PacketType = ManCommand.ePacketType.Normal, .Data = arrTags}
        ' Ten minutes in the past, so the batch close is already due at startup.
        Dim sEndOfDay As String = Now.AddMinutes(-10).ToString("HH:mm")

        Using oServer As New ServerProcess(Modules("<setting setting=""TerminalAppId"" value=""30001""/><setting setting=""EndOfDayTime"" value=""" & sEndOfDay & """/>",
                                                   ServerTests.TestModule(30001, GeneralConvert.Bytes2Hex(oReply.PacketGet()))), "requestjobs=""1""")
            ' The scheduled batch close: transaction type 6.
            Assert.True(oServer.WaitFor("Test30001 command 10 "))
            ' The BER-TLV dump shows tag 9F9901, one byte long, which carries the transaction
            ' type.
            Assert.True(oServer.WaitFor("9F-99-01-01-06"))
            Assert.True(oServer.WaitFor("AppECR Start"))

            Dim oPeer As New ServerTests.TunnelPeer(iTunnelPort)
            Assert.Equal(0, oPeer.Ask(20900, 101, Nothing).Status)
            Assert.Equal(0, oPeer.Ask(20900, 102, Nothing).Status)
            ' After commands 101 and 102, and again after 103, the test application must receive a
            ' request carrying another type value.
            Assert.True(oServer.WaitFor("9F-99-01-01-09"))
            Assert.Equal(0, oPeer.Ask(20900, 103, Nothing).Status)
            Assert.True(oServer.WaitFor("9F-99-01-01-08"))
        End Using
    End Sub

End Class
