' Bridges the host framework to a terminal on a serial port. Host commands 10 and 11 become tunnel
' packets, framed with a header and LRC, and are sent with ACK/NACK retries; command 10 then
' blocks until the terminal's reply arrives. A worker thread polls the port, rebuilds frames from
' raw bytes and passes them to HandleMessage, which decodes the header flag bits into ACKs, NACKs,
' abort, reset and inner packets. Tunnel requests from the terminal are queued, and a checker
' thread forwards each one to another application through CommandRedirect, then sends the answer
' back. The three SafeCollection queues, oResp and oWaitResp are shared by the calling thread and
' both workers. ServerStart must run before Command accepts work, and ServerStop sets the flag
' both threads poll.
Option Explicit On

Imports Velvero.DALRADEXTools
Imports System.Threading
Imports Velvero.DALRADEXInterface
Imports Velvero.RSTools
Imports Velvero.DALRADEXClientTools
Imports System.Xml

''' <summary>
''' Acts as its own ISettings and ISettingsProvider: Settings returns Me, so setting reads and
''' writes go through SettingRead and SettingWrite below.
''' </summary>
Public Class ML30RS
    Implements Velvero.DALRADEXInterface.IApplication
    Implements IStatProvider
    Implements ISettingsProvider
    Implements ISettings

    '/// EVENTS ///
    Public Event CommandRedirect(ByVal iTargetApplicationID As Integer, ByVal iSourceApplicationID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandRedirect
    Public Event CommandConnection(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandConnection
    Public Event CommandConnectionNoResponse(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As IMTMSCommand) Implements IApplication.CommandConnectionNoResponse

    '/// Constants, Variables, Enum, Types  ///
    Private Const iDefaultApplicationID As Integer = 20896
    Private Const sDefaultShortName As String = "AppML30RS"
    Private sLongName As String = "AppML30RS" & " v" & Mid(System.Reflection.Assembly.GetExecutingAssembly().FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly().FullName, "Version=") + 8, 3)
    Private Log As New LogWriter("AppML30RS.Application", sDefaultShortName)
    '/// Workers ///
    Private oWorker As New Thread(AddressOf ThreadWorker)
    ''' <summary>
    ''' Both threads are built here but only started by StartThreads; a Thread cannot be started
    ''' twice, so StartThreads builds new ones after a stop.
    ''' </summary>
    Private oChecker As New Thread(AddressOf ThreadChecker)
    '/// Structures, Classes and Enums ///
    Private ReadOnly oMux As New Mux
    ''' <summary>
    ''' Signalled by HandleMessage when a TunnelReply arrives for a packet that expects a reply, and
    ''' by the abort, reset and failure paths, to wake the caller waiting in Command10_SendReceive.
    ''' </summary>
    Private ReadOnly oWaitResp As New WaitHandle
    '/// TunnelClasses ///
    Private ReadOnly arrTunnelPacketsReceived As New SafeCollection
    ''' <summary>
    ''' Outbound packets: ACKs are matched against their MsgID, and TunnelReply packets against
    ''' their CmdSeq.
    ''' </summary>
    Private ReadOnly arrTunnelPacketsSent As New SafeCollection
    ''' <summary>
    ''' ACK and NACK records written by UpdateACK and consumed one at a time by CheckACKStatus while
    ''' a sender polls.
    ''' </summary>
    Private ReadOnly arrAcks As New SafeCollection
    '/// CLASSES ///
    Private Setting As New SettingPrivate
    Private oStats As New StatsPrivate
    ''' <summary>
    ''' WithEvents lets oRS_Message handle the client's Message event.
    ''' </summary>
    Private WithEvents oRS As New RSClient
    '/// Variables ///
    Private bApplicationRunning As Boolean = False
    ''' <summary>
    ''' Stays Nothing when the language file is missing, unreadable or has no entries for the
    ''' current language; GetTextByEnum then falls back to enum names.
    ''' </summary>
    Private arrMessages As SafeCollection
    ''' <summary>
    ''' True when BroadCast starts with "INST_"; the default "INST_TerminalConnection" makes it
    ''' True, so Install.dat is read at start.
    ''' </summary>
    Private bInstallSupport As Boolean
    ''' <summary>
    ''' Feeds GetCommandNumber; Interlocked keeps increments atomic across the caller and checker
    ''' threads.
    ''' </summary>
    Private CommandNumberCounter As Long
    ''' <summary>
    ''' Feeds GetCommandNumber2, the source of frame message ids.
    ''' </summary>
    Private CommandNumberCounter2 As Long
    ''' <summary>
    ''' Set by HandleMessage from a TunnelReply and read by Command10_SendReceive after the wait
    ''' ends; cleared on both sides so a reply is taken at most once.
    ''' </summary>
    Private oResp() As Byte
    '/// Thread worker control ///
    Private bQuit As Boolean = False
    Private iPollDelay As Integer = 20
    ''' <summary>
    ''' Milliseconds ThreadWorker waits per WaitData call for at least iMinBytes bytes before it
    ''' sleeps iPollDelay and checks bQuit again.
    ''' </summary>
    Private iTimeOut As Integer = 500
    Private iMinBytes As Integer = 1

    ''' <summary>
    ''' Each value is a message Id looked up in the language file; the member names double as
    ''' display text when no entry is found.
    ''' </summary>
    Private Enum eMessages
        Unknown
        Yes = 2
        No = 3
        [Continue] = 4
        Cancel = 5
        GetRSPort = 6
        ParameterRetry = 8
        Port = 9
        State = 11
        Connected = 12
        NotConnected = 13
    End Enum
#Region " Implemented By IApplication "
    ''' <summary>
    ''' One request from the terminal. MsgID is the frame's message id, and CmdSeq is echoed in the
    ''' TunnelReply that CheckTunnelMessages sends back.
    ''' </summary>
    Private Class TunnelPacketReceived
        Protected Friend MsgID As Integer
        Protected Friend CmdSeq As Integer
        Protected Friend AppType As Integer
        Protected Friend Connection As Integer
        Protected Friend Command As Integer
        Protected Friend DataLen As Integer
        Protected Friend Data As Byte()
        Protected Friend ResponseData As Byte()
        Protected Friend SendCounter As Integer
    End Class
    ''' <summary>
    ''' One outbound packet. WholePacket holds the framed bytes, and ReplyExpected decides whether a
    ''' matching TunnelReply wakes the waiting caller.
    ''' </summary>
    Private Class TunnelPacketSend
        Protected Friend MsgID As Integer
        Protected Friend CmdSeq As Integer
        Protected Friend AppType As Integer
        Protected Friend Connection As Integer
        Protected Friend Command As Integer
        Protected Friend DataLen As Integer
        Protected Friend Data As Byte()
        Protected Friend ResponseData As Byte()
        Protected Friend WholePacket As Byte()
        Protected Friend SendCounter As Integer
        Protected Friend ReplyExpected As Boolean
    End Class
    ''' <summary>
    ''' ACK is True for an acknowledgement and False for a NACK of the frame with that MsgID.
    ''' </summary>
    Private Class AcksAndNacks
        Protected Friend MsgID As Integer
        Protected Friend ACK As Boolean
    End Class

    ''' <summary>
    ''' Dispatches host commands. Until ServerStart sets bApplicationRunning, every call gets
    ''' Status_NotAvailable. Every listed case returns inside its own branch, so the code after the
    ''' Select runs only for unmatched command numbers. Any exception becomes Status_FAILED.
    ''' </summary>
    Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As DALRADEXInterface.IMTMSCommand) As DALRADEXInterface.IMTMSResponse Implements DALRADEXInterface.IApplication.Command
        Try
            Log.Debug("ML30RSoCommand.Command: " & oCommand.Command)
            If Not bApplicationRunning Then Return DALRADEXResponse.Status_NotAvailable
            Select Case oCommand.Command
                Case 10, 11
                    '/// THIS COMMAND REQUIRES COMPORT AVAILABE ///
                    If Not oRS.IsConnected Then
                        Log.Write("COM PORT NOT CONNECTED...TRYING TO RECONNECT")
                        ' Commands 10 and 11 try a single reconnect; if Connect fails, the command
                        ' fails without reaching the terminal.
                        If Not oRS.Connect() Then
                            Log.Write("FAILED TO CONNECT TO COM PORT")
                            Return DALRADEXResponse.Status_FAILED
                        Else
                            Log.Write("COM PORT CONNECTED")
                        End If
                    End If
                    Select Case oCommand.Command
                        Case 10
                            '/// SEND AND RECEIVE COMMAND HAS REPLY ///
                            oStats.SendReceive += 1
                            ' Blocks this caller until the terminal replies, the wait times out or
                            ' an abort or reset releases it.
                            Return Command10_SendReceive(oCommand.Data)

                        Case 11
                            '/// SEND AND RECEIVE COMMAND NO REPLY ///
                            oStats.SendReceive += 1
                            ' With bReplyExpected False, success means the terminal ACKed the
                            ' frame. A later TunnelReply is still matched, stored and ACKed by
                            ' HandleMessage, but it wakes nobody.
                            If SendCommandTunnel(oCommand.Data, 11, False) Then
                                Return DALRADEXResponse.Status_OK
                            Else
                                ' On failure all queues are cleared and the event is set, so a
                                ' caller blocked in Command10_SendReceive stops waiting instead of
                                ' running to WaitTerminalResponse.
                                EmptyQueues()
                                oWaitResp.SetEvent()
                                Return DALRADEXResponse.Status_FAILED
                            End If
                    End Select
                Case 5008 ' Set Language
                    ' The language is changed before the reload because LoadMessages keeps only
                    ' entries whose Language attribute equals Setting.Language.
                    Setting.Language = GeneralConvert.Bytes2String(oCommand.Data)
                    If IO.File.Exists(Setting.ApplicationFolder & "Language.xml") Then
                        arrMessages = LoadMessages(FileMisc.FileRead(Setting.ApplicationFolder & "Language.xml"))
                        If arrMessages Is Nothing Then
                            oStats.LoadMessagesFailed += 1
                            Return DALRADEXResponse.Status_FAILED
                        Else
                            Return DALRADEXResponse.Status_OK
                        End If
                    Else
                        Return DALRADEXResponse.Status_FAILED
                    End If

                Case 6000
                    Dim sComPort As String
                    FileMisc.FileRead(Setting.ApplicationFolder & "Install.dat", sComPort)
                    ' OK only when the port is open and Install.dat yielded a non-empty port
                    ' string.
                    If oRS.IsConnected AndAlso sComPort <> "" Then
                        Return DALRADEXResponse.Status_OK
                    Else
                        Log.Write("No valid RS Port")
                        Return DALRADEXResponse.Status_NotOK
                    End If

                Case 6001
                    '/// Load Rs-Port ///
                    Dim sPort As String
                    ' Repeats the port prompt until a valid port number is given and the port is
                    ' open, or until the user declines to retry. If the port is already open, the
                    ' loop ends without reopening it on the new number.
                    Do
                        If GetRSPort(GetTextByEnum(eMessages.GetRSPort), sPort) Then
                            Setting.RsPort = CInt(sPort)
                            oRS.Port = CInt(sPort)

                            If oRS.IsConnected Then
                                Exit Do
                            ElseIf Not oRS.Connect Then
                                Log.Write("FAILED TO CONNECT TO COM PORT " & sPort)
                                Return DALRADEXResponse.Status_FAILED
                            Else
                                Exit Do
                            End If
                        Else
                            If Not GetConfirm(GetTextByEnum(eMessages.ParameterRetry)) Then
                                Return DALRADEXResponse.Status_FAILED
                            End If
                        End If
                    Loop
                    '/// Save Install Data to file ///
                    FileMisc.FileWrite(Setting.ApplicationFolder & "Install.dat", sPort)
                    ' Install.dat is written only after a successful pass through the loop, so
                    ' LoadInstallationParameters later reads a port that was accepted.
                    Return DALRADEXResponse.Status_OK

                Case 6002
                    '/// Connection Status ///
                    If oRS.IsConnected Then
                        ' With no language file loaded, GetTextByEnum returns enum names, so the
                        ' text reads for example "Port 1 State Connected".
                        SetDisplayText(GetTextByEnum(eMessages.Port) & " " & Setting.RsPort & " " & GetTextByEnum(eMessages.State) & " " & GetTextByEnum(eMessages.Connected))
                    Else
                        SetDisplayText(GetTextByEnum(eMessages.Port) & " " & Setting.RsPort & " " & GetTextByEnum(eMessages.State) & " " & GetTextByEnum(eMessages.NotConnected))
                    End If
                    Return DALRADEXResponse.Status_OK
            End Select
            ' Reached only when no case above matched.
            oStats.UnknownCommand += 1
            Log.Write("UnknownCommand", lConnectionID)
            Return DALRADEXResponse.Status_UnknownCommand
        Catch
            Log.AppError("Command", lConnectionID)
            Return DALRADEXResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Start order matters: the folder and language file come first, then Install.dat may override
    ''' RsPort before the port settings are copied to oRS, then Connect runs and finally the threads
    ''' start. Returns True even when the port fails to open; ThreadWorker simply skips reading
    ''' while disconnected.
    ''' </summary>
    Public Function ServerStart() As Boolean Implements DALRADEXInterface.IApplication.ServerStart
        ' Set first so Command accepts calls as soon as start begins.
        bApplicationRunning = True

        ' The default language file is copied only when the data folder is first created, so later
        ' edits in the data folder are kept.
        If Not IO.Directory.Exists(Setting.ApplicationFolder) Then
            IO.Directory.CreateDirectory(Setting.ApplicationFolder)
            ' Copy language file to data folder if exists
            If IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & iDefaultApplicationID & "_Language.xml") Then
                IO.File.Copy(System.AppDomain.CurrentDomain.BaseDirectory & iDefaultApplicationID & "_Language.xml", _
                             Setting.ApplicationFolder & "Language.xml")
            End If
        End If

        '/// Load language file ///
        If IO.File.Exists(Setting.ApplicationFolder & "Language.xml") Then
            arrMessages = LoadMessages(FileMisc.FileRead(Setting.ApplicationFolder & "Language.xml"))
        End If
        ' Counts both a missing file and a file that LoadMessages rejected.
        If arrMessages Is Nothing Then
            oStats.LoadMessagesFailed += 1
        End If

        '/// Load installation settings ///
        bInstallSupport = (Mid(Setting.BroadCast, 1, 5) = "INST_")
        If bInstallSupport Then LoadInstallationParameters()

        oRS.DebugMode = Setting.DebugMode
        oRS.Speed = Setting.RsSpeed
        oRS.Port = Setting.RsPort
        If oRS.Connect() Then
            Log.Write("Com port " & oRS.Port & " connected")
            ' Sends a header-only frame with a fresh message id and flag byte 00001000 (decimal
            ' 8). ServerStop and the terminal-reboot path in HandleMessage send the same frame.
            SendFrameResponse(-1, "00001000")
        End If

        '/// Start threads ///
        StartThreads()
        ' Name adds " (DebugMode)" when debug mode is on.
        Log.Write("Start " & Name)
        Return True
    End Function
    ''' <summary>
    ''' Clears the running flag first so new commands are refused, then closes the port. The threads
    ''' are not joined here; they leave their loops on their next bQuit check, and StartThreads
    ''' joins them before starting new ones.
    ''' </summary>
    Public Function ServerStop() As Boolean Implements DALRADEXInterface.IApplication.ServerStop
        bApplicationRunning = False

        If oRS.IsConnected Then SendFrameResponse(-1, "00001000")
        oRS.Quit()

        bQuit = True

        Log.Write("Stop " & Name)
        Return True
    End Function
    Public Sub NotifyConnectionClose(ByVal sConnectioName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionClose
    End Sub
    ''' <summary>
    ''' Always declines clients.
    ''' </summary>
    Public Function AddClient(ByRef oNodeSettings As XmlNode) As Boolean Implements IApplication.AddClient
        Return False
    End Function
    Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionOpen
    End Sub
#End Region

#Region " Applicaation "
    ''' <summary>
    ''' Rebuilds the caller's packet with a tunnel command number, frames it, queues it and sends it
    ''' with retries. Each attempt polls CheckACKStatus until WaitAckTimeout expires: an ACK returns
    ''' True, and a NACK cuts the attempt short and resends. With the defaults (3 attempts, 3000 ms,
    ''' 100 ms polls) it gives up after about 9 s. A failed serial write returns False at once. If
    ''' SendRetryCounter is 0 or less, nothing is sent and it returns False.
    ''' </summary>
    Private Function SendCommandTunnel(ByVal sCommand() As Byte, ByVal PacketType As Integer, ByVal bReplyExpected As Boolean) As Boolean
        Try
            Dim iMsgID, iRetry As Integer
            Dim oMan As New ManCommand
            ' Loads the caller's bytes so their fields can be copied into oPck before the packet
            ' is rebuilt with a new type, frame flag and command number.
            oMan.PacketSet(sCommand, True)
            oMan.PacketType = PacketType
            oMan.ACUFrame = Setting.ACUFrame
            ' The +100000 offset marks tunnel command numbers: a counter value of 5 gives CmdSeq
            ' 100005, which HandleMessage later matches against the CommandNumber of a
            ' TunnelReply.
            oMan.CommandNumber = GetCommandNumber() + 100000

            Dim oPck As New TunnelPacketSend
            oPck.AppType = oMan.ApplicationType
            oPck.CmdSeq = oMan.CommandNumber
            oPck.Connection = oMan.Connection
            oPck.Command = oMan.Command
            oPck.DataLen = oMan.DataLen
            oPck.Data = oMan.Data

            ' Takes the rebuilt inner packet, which now carries the new type and command number.
            sCommand = oMan.PacketGet

            ' MSGID -1 makes MakeHeader draw a fresh message id and return it in iMsgID; flags
            ' 00100100 mark a long header with data following.
            sCommand = MakeHeader(sCommand, -1, "00100100", iMsgID)
            oPck.MsgID = iMsgID
            oPck.WholePacket = sCommand
            oPck.SendCounter = 1
            oPck.ReplyExpected = bReplyExpected
            ' The packet is queued before the first send because UpdateACK only records ACKs for
            ' message ids in arrTunnelPacketsSent. It stays queued after the ACK so HandleMessage
            ' can find it by CmdSeq when the TunnelReply arrives, until its message id comes
            ' round again: an older packet under the same id is dropped here.
            RemoveSentPackagesFromQueues(iMsgID)
            ' From here UpdateACK can record ACKs and NACKs for iMsgID.
            arrTunnelPacketsSent.Add(oPck)

            ' Each pass resends the same framed bytes under the same message id.
            For iRetry = 1 To Setting.SendRetryCounter
                Dim iTimeoutToCheck As Integer = Setting.WaitAckTimeout
                If iRetry > 1 Then Log.Write("Sending command tunnel counter: " & iRetry)
                If Not oRS.Send(sCommand) Then
                    Log.Write("SendCommandTunnel: Send failed")
                    oStats.SendCommandTunnelFailed += 1
                    Return False
                End If

                ' DateTime ticks are 100 ns, so dividing by 10000 gives milliseconds.
                Dim lTimeNow As Long = Now.Ticks \ 10000
                Do While Now.Ticks \ 10000 - lTimeNow < iTimeoutToCheck
                    ' CheckACKStatus removes the record it reports, so each ACK or NACK is acted
                    ' on once.
                    Select Case CheckACKStatus(iMsgID)
                        Case Is = 1
                            Return True
                        Case Is = 2
                            Exit Do 'go around again
                        Case Else
                            Thread.Sleep(Setting.SendCommandTunnelTimeout)
                    End Select
                Loop

                ' Counts every attempt that timed out or was NACKed, not just the final failure.
                oStats.SendCommandTunnelFailed += 1
            Next
            Log.Write("SendCommandTunnel no Ack or Nack from terminal")
            Return False
        Catch
            oStats.SendCommandTunnelFailed += 1
            Log.AppError("SendCommandTunnel")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends a frame made only of a header: no data and no length field, so it is the 5-byte short
    ''' form. MSGID -1 draws a new id; otherwise the id of the received frame is echoed, which is
    ''' how ACK, NACK and abort answers reach the terminal.
    ''' </summary>
    Private Function SendFrameResponse(ByVal MSGID As Integer, ByVal sBitmask As String) As Boolean
        Try
            Dim iMsgID As Integer
            Dim sData() As Byte = MakeHeader(Nothing, MSGID, sBitmask, iMsgID)
            If Not oRS.Send(sData) Then
                Log.Write("SendFrameResponse: Send failed")
                oStats.SendFrameResponseFailed += 1
                Return False
            Else
                Return True
            End If
        Catch
            Log.AppError("SendFrameResponse")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends an already framed response and waits for the terminal's ACK under iMsgID, with the
    ''' same retry and timeout scheme as SendCommandTunnel.
    ''' </summary>
    Private Function SendResponseToTerminal(ByVal sCommand() As Byte, ByVal iMsgID As Integer) As Boolean
        'This function returns false also when the send fails
        Try
            Dim oNewPck As New TunnelPacketSend()
            ' Only MsgID is set, because this entry exists just so UpdateACK records ACKs and
            ' NACKs for iMsgID.
            oNewPck.MsgID = iMsgID
            arrTunnelPacketsSent.Add(oNewPck)

            Dim iRetry As Integer
            For iRetry = 1 To Setting.SendRetryCounter
                Dim iTimeoutToCheck As Integer = Setting.WaitAckTimeout
                If iRetry > 1 Then Log.Write("SendResponseToTerminal counter: " & iRetry)

                If Not oRS.Send(sCommand) Then
                    Log.Write("SendResponseToTerminal: Send failed")
                    oStats.SendResponseToTerminalFailed += 1
                    Return False
                End If

                Dim lTimeNow As Long = Now.Ticks \ 10000
                Do While Now.Ticks \ 10000 - lTimeNow < iTimeoutToCheck
                    Select Case CheckACKStatus(iMsgID)
                        Case Is = 1
                            Return True
                        Case Is = 2
                            Exit Do 'go around again
                        Case Else
                            Thread.Sleep(Setting.SendResponseToTerminalTimeout)
                    End Select
                Loop

                oStats.SendResponseToTerminalFailed += 1
            Next
            Log.Write("SendResponseToTerminal Failed")
            Return False
        Catch
            Log.AppError("SendResponseToTerminal")
            Return False
        Finally
            ' Finally runs on every exit, including the Returns above, so the placeholder never
            ' stays in the sent queue.
            RemoveSentPackagesFromQueues(iMsgID)
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds frames from the port buffer. Bytes are read one at a time until a start byte 1
    ''' appears; anything else is dropped and counted. It then pulls whatever is buffered and walks
    ''' it: a 1 begins a header, 5 bytes short or 9 bytes long, checked by LRC; a 2 begins an inner
    ''' packet that FindPacketEnd delimits; other bytes are counted as unknown. If a part is
    ''' incomplete, it waits for more data within WaitResolveTime and rescans. Headers and inner
    ''' packets from every frame read in this call go to HandleMessage together, in order.
    ''' </summary>
    Private Sub oPedRS_Received_Extented_Frame(ByVal oSender As RSTools.RSClient, ByVal iReceived As Integer)
        Try
            Dim bAbort As Boolean
            Dim iStep, iCounter As Integer
            Dim arrToSend As New ByteArray, arrMultiPacket As New ByteArray, arrFrameBytes As New ByteArray
            Dim lTicks As Long

            '/// Loop trough bytes received until buffer is empty ///
            '/// response is framed in RS232 pad ///
            bAbort = False
            Do While oSender.ReceiveBufferLen > 0
                ' Reads a single byte so that leading garbage can be dropped byte by byte before a
                ' frame start.
                arrToSend.Append(oSender.Receive(1))
                If arrToSend.ValueByte(0) <> 1 Then
                    '/// Invalid character received, remove byte and try to resolve again ///
                    oStats.RemoveByteBeforeFrame += 1
                    Log.Write("Byte removed before frame " & GeneralConvert.Bytes2Hex(arrToSend.Array()))
                    arrToSend.Array = Nothing
                    Continue Do
                End If

                ' Start of the WaitResolveTime budget. The GoTo restarts below jump past this
                ' line, so all waits for one frame share it: after 1500 ms of a 2000 ms budget,
                ' WaitData waits at most 500 ms more.
                lTicks = Now.Ticks \ 10000
                If arrToSend.ValueByte(0) = 1 Then
                    '/// Resolve Frame ///
ReadFirst:
                    ' Runs once unless a GoTo restarts it. Each restart appends the new bytes to
                    ' arrToSend and rescans it from index 0, so arrMultiPacket is cleared first to
                    ' keep pieces from being added twice.
                    Do
                        arrToSend.Append(oSender.Receive())
                        For iStep = 0 To arrToSend.Len - 1
                            '/// ------------------Check for header start-----------------
                            If arrToSend.ValueByte(iStep) = 1 Then
                                ' The flag byte sits three bytes after the start byte, so at least
                                ' iStep+4 bytes must be buffered: a start at index 0 needs Len 4.
                                If arrToSend.Len < iStep + 4 Then
                                    '/// Could not get header start byte ///
                                    Log.Debug("oPedRS_Received_Extented_Frame: Could not resolve header start - waiting " & Setting.WaitResolveTime)

                                    If Now.Ticks \ 10000 - lTicks < Setting.WaitResolveTime AndAlso _
                                       oSender.WaitData(CInt(Setting.WaitResolveTime - (Now.Ticks \ 10000 - lTicks)), 1) Then
                                        oStats.ReceiveResolve += 1
                                        '/// Restart from beginning ///
                                        arrMultiPacket.Len = 0
                                        GoTo ReadFirst
                                    Else
                                        Log.Write("oPedRS_Received_Extented_Frame Reading Header Start Failed")
                                        ' Leaving here drops everything collected in this call;
                                        ' HandleMessage is not reached.
                                        Exit Sub
                                    End If
                                Else
                                    '/// enough bytes fetched to be able to read low preamble part of the header///
                                    Dim sPreamble As String = GeneralConvert.Byte2BitString(arrToSend.ValueByte(iStep + 3))
                                    Dim arrToCheck As New ByteArray
                                    Select Case Mid(sPreamble, 6, 1)
                                        Case 1
                                            '/// Long header ///
                                            arrToCheck.Append(arrToSend.ValueBytes(iStep + 1, 8))
                                            If Not CheckHeaderLRC(arrToCheck.Array) Then
                                                bAbort = True
                                            Else
                                                bAbort = False
                                                arrMultiPacket.Append(arrToSend.ValueBytes(iStep, 9))
                                                iStep += 8
                                            End If
                                        Case 0
                                            '/// Short header ///
                                            arrToCheck.Append(arrToSend.ValueBytes(iStep + 1, 4))
                                            If Not CheckHeaderLRC(arrToCheck.Array) Then
                                                bAbort = True
                                            Else
                                                bAbort = False
                                                arrMultiPacket.Append(arrToSend.ValueBytes(iStep, 5))
                                                iStep += 4
                                            End If
                                    End Select
                                    ' After the wait expires, scanning simply goes on from the
                                    ' next byte; the rejected header is not kept.
                                    If bAbort Then
                                        '/// Could not resolve Frame Header ///
                                        Log.Debug("oPedRS_Received_Extented_Frame: Could not resolve Header Failed - waiting " & Setting.WaitResolveTime)

                                        If Now.Ticks \ 10000 - lTicks < Setting.WaitResolveTime AndAlso _
                                           oSender.WaitData(CInt(Setting.WaitResolveTime - (Now.Ticks \ 10000 - lTicks)), 1) Then
                                            oStats.ReceiveResolve += 1
                                            '/// Restart from beginning ///
                                            arrMultiPacket.Len = 0
                                            GoTo ReadFirst
                                        Else
                                            Log.Write("oPedRS_Received_Extented_Frame Reading: Could not resolve Header")
                                        End If
                                    End If
                                End If
                                '/// --------------------------Check for Inner part---------------------------
                            ElseIf arrToSend.ValueByte(iStep) = 2 Then
                                ' Copies from the 2 byte to the end of the buffer so FindPacketEnd
                                ' can look for the packet's end.
                                Dim arrCheck(arrToSend.Len - iStep - 1) As Byte
                                Array.Copy(arrToSend.Array, iStep, arrCheck, 0, arrToSend.Len - iStep)
                                Dim arrFound() As Byte = FindPacketEnd(arrCheck)
                                If arrFound IsNot Nothing Then
                                    arrMultiPacket.Append(arrFound)
                                    ' Moves to the packet's last byte; the For's increment then
                                    ' steps past it.
                                    iStep += arrFound.Length - 1
                                Else
                                    '/// Could not resolve Frame Man Data ///
                                    Log.Debug("oPedRS_Received_Extented_Frame: Could not resolve Man data - waiting " & Setting.WaitResolveTime)

                                    If Now.Ticks \ 10000 - lTicks < Setting.WaitResolveTime AndAlso _
                                       oSender.WaitData(CInt(Setting.WaitResolveTime - (Now.Ticks \ 10000 - lTicks)), 1) Then
                                        oStats.ReceiveResolve += 1
                                        '/// Restart from beginning ///
                                        arrMultiPacket.Len = 0
                                        GoTo ReadFirst
                                    Else
                                        Log.Write("oPedRS_Received_Extented_Frame: Could not resolve Man data")
                                        ' When no end arrives in time, the rest of the buffer is
                                        ' passed on as it is, and iStep jumps past the end, which
                                        ' finishes the scan.
                                        arrMultiPacket.Append(arrCheck)
                                        iStep += arrCheck.Length
                                    End If
                                End If
                            Else
                                If Setting.DebugMode Then Log.Write("oPedRS_Received_Extented_Frame: UNK received Inner " & GeneralConvert.Byte2Hex(arrToSend.ValueByte(iStep)))
                                oStats.ReceiveUNK += 1
                            End If
                        Next
                        '/// Whole packet resolved, exit loop ///
                        Exit Do
                    Loop
                    ' The frame is collected; bytes that came meanwhile start afresh.
                    arrToSend.Array = Nothing
                End If
            Loop
            ' Runs once after the port buffer is drained, so HandleMessage may get several frames
            ' joined end to end.
            HandleMessage(arrMultiPacket.Array)
        Catch
            Log.AppError("oPedRS_Received_Extented_Frame")
        End Try
    End Sub
    ''' <summary>
    ''' Returns the bytes from the first 2 up to the end byte 3, plus the single byte after it. A 16
    ''' escapes the next byte, which must be 16 or 3; any other byte there makes the packet invalid.
    ''' For example, [2,65,16,3,66,3,9] returns all seven bytes, because the escaped 3 does not end
    ''' the packet. Nothing is returned when the start, the end or the trailing byte is missing, or
    ''' when an escape runs past the array and the exception is caught.
    ''' </summary>
    Private Function FindPacketEnd(ByVal arrPacket() As Byte) As Byte()
        If arrPacket Is Nothing Then Return Nothing
        Dim iStep As Integer
        Dim arrToSend As New ByteArray
        Try
            iStep = 0
            Do While arrPacket(iStep) <> 2
                iStep += 1
                If iStep >= arrPacket.Length Then
                    '/// Request was not valid - return nothing ///
                    Return Nothing
                End If
            Loop

            '/// Start command ///
            arrToSend.Append(arrPacket(iStep))
            iStep += 1

            '/// go thru the inner part of the packet till end command is found ///
            Do While iStep < arrPacket.Length
                Select Case arrPacket(iStep)
                    Case 16
                        '/// ESC command found ///
                        arrToSend.Append(arrPacket(iStep))
                        Select Case arrPacket(iStep + 1)
                            Case 16
                                '/// 16 Found ///
                                arrToSend.Append(CByte(16))
                            Case 3
                                '/// 03 Found ///
                                arrToSend.Append(CByte(3))
                            Case Else
                                '/// Request was not valid ///
                                Return Nothing
                        End Select
                        ' Skips the escaped byte, which has already been appended.
                        iStep += 1
                    Case 3
                        '/// End command ///
                        arrToSend.Append(arrPacket(iStep))
                        ' The end byte must be followed by one more byte; without it the packet
                        ' counts as incomplete.
                        If iStep + 1 >= arrPacket.Length Then
                            Return Nothing 'Could not resolve End Command
                        Else
                            arrToSend.Append(arrPacket(iStep + 1))
                            Return arrToSend.Array
                        End If
                    Case Else
                        '/// doesn't matter what byte is found, add it to array! ///
                        arrToSend.Append(arrPacket(iStep))
                End Select
                iStep += 1
            Loop

            'Request was not valid - return nothing
            Return Nothing
        Catch
            Log.AppError("FindPacketEnd")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sends command 1004 with the dialog text to the GUI application through CommandRedirect. The
    ''' handler fills oResponse by reference, and a non-zero Status is treated as failure.
    ''' </summary>
    Private Sub SetDisplayText(ByVal sDisplayText As String)
        Try
            Dim sDialogText As String = DialogMessage.DialogText(sDisplayText, Setting.MTMSID)
            Dim oCommand As DALRADEXCommand = New DALRADEXCommand(1004)
            oCommand.Data = GeneralConvert.String2Bytes(sDialogText)

            Dim oResponse As IMTMSResponse
            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCommand, oResponse)

            If oResponse.Status Then
                Log.Write("SetDisplayText: User request failed")
            End If
        Catch
            Log.AppError("SetDisplayText")
        End Try
    End Sub
    ''' <summary>
    ''' Shows a Yes/No list through command 1002, with choice ids 1 for Yes and 2 for No. Returns
    ''' True only when selection id 1 comes back.
    ''' </summary>
    Private Function GetConfirm(ByVal sDisplayText As String) As Boolean
        Try
            Dim sDialogText As String = DialogMessage.DialogSelectList_YesNo(sDisplayText, Setting.MTMSID, 1, GetTextByEnum(eMessages.Yes), 2, GetTextByEnum(eMessages.No))
            Dim oCommand As DALRADEXCommand = New DALRADEXCommand(1002)
            oCommand.Data = GeneralConvert.String2Bytes(sDialogText)

            Dim oResponse As IMTMSResponse
            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCommand, oResponse)

            If oResponse.Status Then
                Log.Write("GetConfirm: User request failed")
                Return False
            End If

            ' ReadSelectionId gives 0 when no valid selection can be read from the response data.
            Dim iResponse As Integer = DialogMessage.ReadSelectionId(oResponse.Data)
            Select Case iResponse
                Case 0
                    Log.Write("GetConfirm: Not valid selection id")
                    Return False
                Case 1
                    Return True
                Case Else
                    Log.Write("GetConfirm: User declined")
                    Return False
            End Select
        Catch
            Log.AppError("GetConfirm")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Asks for a port number through an input dialog (command 1001). ReadInput fills sInput by
    ''' reference and returns the chosen button id, 1 for Continue. The text must then parse as a
    ''' number above 0; non-numeric text makes CDbl throw, which the Catch turns into False.
    ''' </summary>
    Private Function GetRSPort(ByVal sDisplayText As String, ByRef sInput As String) As Boolean
        Try
            Dim sDialogText As String = DialogMessage.DialogInput_YesNo(sDisplayText, 2, Setting.MTMSID, 1, GetTextByEnum(eMessages.Continue), 2, GetTextByEnum(eMessages.Cancel))
            Dim oCommand As DALRADEXCommand = New DALRADEXCommand(1001)
            oCommand.Data = GeneralConvert.String2Bytes(sDialogText)

            Dim oResponse As IMTMSResponse
            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCommand, oResponse)

            If oResponse.Status Then
                Log.Write("GetRSPort: User request failed")
                Return False
            End If
            Dim iResponse As Integer = DialogMessage.ReadInput(oResponse.Data, sInput)

            Select Case iResponse
                Case 0
                    Log.Write("GetRSPort: Not valid selection id")
                    Return False
                ' Continue has no action of its own, so execution falls through to the port check
                ' below.
                Case 1
                Case Else
                    Log.Write("GetRSPort: User declined")
                    Return False
            End Select

            If CDbl(sInput) > 0 Then
                Return True
            Else
                Log.Write("GetRSPort: Not a valid Port: " & sInput)
                Return False
            End If
        Catch
            Log.AppError("GetRSPort")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Parses the language XML. Its root element must be Messages, and each child message element
    ''' carries Language, Id and Value attributes; only entries for Setting.Language are kept.
    ''' Returns Nothing when parsing fails, the root is missing or no entry matches, so callers
    ''' treat all of these as failure. A missing attribute throws, and the outer Catch also returns
    ''' Nothing.
    ''' </summary>
    Private Function LoadMessages(ByRef sXML As String) As SafeCollection
        Try
            Dim xmlDoc As XmlDocument
            Try
                xmlDoc = New XmlDocument
                ' With no resolver, external DTDs and entities in the file are not fetched.
                xmlDoc.XmlResolver = Nothing
                xmlDoc.LoadXml(sXML)
            Catch
                Log.Write("Failed to load messages")
                Return Nothing
            End Try

            Dim arrMess As New SafeCollection
            Dim oNode As XmlNode = xmlDoc("Messages")

            If oNode Is Nothing Then
                Log.Write("LoadMessages: Messages not found")
                Return Nothing
            End If

            '/// Check Parameter file version ///
            If oNode.Attributes("ApplicationVersion").Value <> GetAssemplyVersion() Then
                Log.Write("Differerence in parameter and assembly version.")
            End If

            ' The loop variable reuses oNode; the ChildNodes collection is taken from the root
            ' once, when the loop starts.
            For Each oNode In oNode.ChildNodes
                Select Case LCase(oNode.Name)
                    Case "#comment"
                    Case "message"
                        Dim oMessage As New Message
                        If oNode.Attributes("Language").Value = Setting.Language Then
                            oMessage.ID = CInt(oNode.Attributes("Id").Value)
                            oMessage.Value = oNode.Attributes("Value").Value
                            arrMess.Add(oMessage)
                        End If
                    Case Else
                        Log.Write("LoadScript: Unknown node " & oNode.Name)
                End Select
            Next

            If arrMess.Count > 0 Then
                Log.Write("Language file loaded OK")
                Return arrMess
            Else
                Log.Write("No messages in language xml")
                Return Nothing
            End If
        Catch
            Log.AppError("LoadMessages")
            Return Nothing
        End Try
    End Function
    Private Function GetAssemplyVersion() As String
        Try
            Dim sVersion As String = Mid(System.Reflection.Assembly.GetExecutingAssembly().FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly.FullName, "Version=") + 8, 3)
            Return Replace(sVersion, ".", "")
        Catch
            Log.AppError("GetAssemplyVersion")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the language text for the enum's numeric id, or the enum's name when no entry
    ''' exists: eMessages.Port becomes "Port".
    ''' </summary>
    Private Function GetTextByEnum(ByVal eMsg As eMessages) As String
        Try
            Dim oMsg As Message = GetMessageByID(CInt(eMsg))
            If oMsg Is Nothing Then
                Return eMsg.ToString
            Else
                Return oMsg.Value
            End If
        Catch
            Log.AppError("GetTextByEnum")
            Return ""
        End Try
    End Function
    Private Function GetMessageByID(ByVal ID As Integer) As Message
        Try
            If arrMessages Is Nothing Then Return Nothing
            For Each oMsg As Message In arrMessages
                If ID = oMsg.ID Then Return oMsg
            Next
            Log.Write("Message ID " & ID & " not found.")
            Return Nothing
        Catch
            Log.AppError("GetMessageByID")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' SyncLock Me lets only one request-reply exchange run at a time, because a single oResp and
    ''' oWaitResp serve every caller. The event and oResp are cleared before sending so an earlier
    ''' signal or reply is not taken as this one. The wait lasts WaitTerminalResponse ms (300000 by
    ''' default), and each BigLinkControl packet restarts it. If an abort or reset set the event
    ''' instead of a reply, oResp is Nothing and the response has status 0 with no data.
    ''' </summary>
    Private Function Command10_SendReceive(ByRef sData() As Byte) As IMTMSResponse
        Try
            Dim oResponseForGui As New DALRADEXResponse

            SyncLock Me
                oWaitResp.Reset()
                oResp = Nothing
                If Not SendCommandTunnel(sData, 11, True) Then Return DALRADEXResponse.Status_FAILED

                If Not oWaitResp.WaitOne(Setting.WaitTerminalResponse) Then
                    Log.Write("Command10_SendReceive WaitTerminalResponse timeout")
                    oStats.WaitTerminalResponseTimeout += 1
                    Return DALRADEXResponse.Status_FAILED
                End If

                If oResp IsNot Nothing Then oResponseForGui.Data = oResp
                oResp = Nothing
            End SyncLock

            oStats.SendReceiveOK += 1
            ' Status 0 is success here, the same value SetDisplayText and the dialog helpers
            ' accept.
            Return New DALRADEXResponse(0, oResponseForGui.Data)

        Catch
            Log.AppError("Command10_SendReceive")
            Return DALRADEXResponse.Status_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Reads the port stored by command 6001. Returns False when the file is absent or unreadable,
    ''' leaving the configured RsPort.
    ''' </summary>
    Private Function LoadInstallationParameters() As Boolean
        'Load installation parameters
        Try
            Log.Debug("LoadInstallationParameters")

            'Installed RS port
            If IO.File.Exists(Setting.ApplicationFolder & "Install.dat") Then
                Dim sComPort As String
                If FileMisc.FileRead(Setting.ApplicationFolder & "Install.dat", sComPort) Then
                    Setting.RsPort = CInt(sComPort)
                    Return True
                End If
            End If
            Log.Write("Installation parameters not available")
            Return False
        Catch
            Log.AppError("LoadInstallationParameters")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The counter is 64-bit, and the Mod keeps the result inside Integer range for CInt.
    ''' </summary>
    Private Function GetCommandNumber() As Integer
        Return CInt(Interlocked.Increment(CommandNumberCounter) Mod Integer.MaxValue)
    End Function
    ''' <summary>
    ''' Mod 255 makes ids run 1 to 254 and then 0 (counter 255 gives 0, 256 gives 1), so every id
    ''' fits the single header byte. The same id comes round again every 255 frames.
    ''' </summary>
    Private Function GetCommandNumber2() As Integer
        Return CInt(Interlocked.Increment(CommandNumberCounter2) Mod 255)
    End Function

    ''' <summary>
    ''' For each queued terminal request, the command and data go to the application whose id is the
    ''' packet's AppType. The answer is wrapped in a TunnelReply carrying the request's CmdSeq,
    ''' framed under a new message id and sent until the terminal ACKs it. A failed send ends this
    ''' pass; requests still queued are tried again on the checker's next pass.
    ''' </summary>
    Private Function CheckTunnelMessages(ByVal TunnelPackets As SafeCollection) As Boolean
        Try
            For Each oPck As TunnelPacketReceived In TunnelPackets
                '/// At this point I should find a suitable receiver app for message ///
                'or it could be forwarded to GUI as it is gui messages (set custom message)

                Dim oMsg As New DALRADEXCommand
                Dim oResponse As IMTMSResponse
                oMsg.Command = oPck.Command
                oMsg.Data = oPck.Data

                ' The target application fills oResponse by reference; its Data and Status become
                ' the reply.
                RaiseEvent CommandRedirect(oPck.AppType, ApplicationID, 0, oMsg, oResponse)

                Dim iMsgId As Integer
                Dim sData() As Byte = MakeResponseExtentedFrame(oResponse.Data, oResponse.Status, oPck.CmdSeq)
                ' Flags 00100100 give a long header with data following, the same as outgoing
                ' tunnel commands.
                sData = MakeHeader(sData, -1, "00100100", iMsgId)

                '/// Send response to terminal ///
                If Not SendResponseToTerminal(sData, iMsgId) Then
                    RemoveAnsweredPackagesFromQueues(iMsgId)
                    Return True
                Else
                    ' Removed only after the terminal ACKed the reply, so a request whose reply
                    ' was NACKed stays queued.
                    TunnelPackets.Remove(oPck)
                End If
            Next
            Return True
        Catch
            Log.AppError("CheckTunnelMessages")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds a TunnelReply with the ACU frame flag always on, whatever Setting.ACUFrame says.
    ''' </summary>
    Private Function MakeResponseExtentedFrame(ByRef sData() As Byte, ByVal iStatus As DALRADEXInterface.DALRADEXStatus, ByVal iSeq As Integer) As Byte()
        Try
            Dim oMan As New ManCommand
            oMan.ACUFrame = True
            oMan.CommandNumber = iSeq
            oMan.Status = iStatus
            oMan.Data = sData
            oMan.PacketType = ManCommand.ePacketType.TunnelReply
            Return oMan.PacketGet()
        Catch
            Log.AppError("MakeResponseExtentedFrame")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the serial header: start byte 1, message id, 0, flag byte and, when data is present,
    ''' its length, followed by the LRC and then the data. With data the header is 9 bytes (the
    ''' length fills four of them); without, it is 5. MsgIDToRetry is set only when an id is
    ''' generated.
    ''' </summary>
    Private Function MakeHeader(ByVal sData() As Byte, ByVal MSGID As Integer, ByVal sBitmask As String, ByRef MsgIDToRetry As Integer) As Byte()
        Try
            Dim arrRs As New ByteArray
            Dim iStep, iLRC As Integer
            Dim bLRC As Byte = CByte(0)
            arrRs.Append(CByte(1))

            Dim iMsgId As Integer
            If MSGID = -1 Then
                iMsgId = GetCommandNumber2()
                MsgIDToRetry = iMsgId
            Else
                iMsgId = MSGID
            End If

            arrRs.Append(CByte(iMsgId))
            arrRs.Append(CByte(0))
            ' The flag string is read as binary: "00100100" is 36 and "10000000" is 128.
            arrRs.Append(CByte(Convert.ToInt32(sBitmask, 2)))

            If sData IsNot Nothing Then arrRs.Append(GeneralConvert.Int2Bytes(sData.Length))

            ' Starting at 1 cancels the start byte 1 in the XOR, so the LRC covers only the bytes
            ' after it, as CheckHeaderLRC expects. For id 5 and flags 8 without data: 1 xor 1 xor
            ' 5 xor 0 xor 8 = 13.
            iLRC = 1
            For iStep = 0 To arrRs.Array.Length - 1
                iLRC = iLRC Xor arrRs.Array(iStep)
            Next
            arrRs.Append(CByte(iLRC))
            If sData IsNot Nothing Then arrRs.Append(sData)
            Return arrRs.Array
        Catch
            Log.AppError("MakeHeader")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' XORs every byte but the last and compares the result with the last byte. When the loop ends,
    ''' iStep is Length-1, which indexes the last byte. For example, [5,0,8,13] passes because 5 xor
    ''' 0 xor 8 = 13. An empty array throws at the index and the Catch returns False.
    ''' </summary>
    Private Function CheckHeaderLRC(ByVal sData() As Byte) As Boolean
        Try
            ' -- LRC check RS232 head --
            Dim iLrc, iStep As Integer
            Dim bLrc As Byte = CByte(0)
            If sData Is Nothing Then Return False
            For iStep = 0 To sData.Length - 2
                bLrc = CByte(bLrc Xor sData(iStep))
            Next

            If sData(iStep) <> bLrc Then
                oStats.CheckHeaderLRCFailed += 1
                Log.Write("CheckHeaderLRC LRC Check failed")
                Log.Write(CStr(bLrc) & " : " & sData(iStep))
                Return False
            End If
            Return True
        Catch
            Log.AppError("CheckHeaderLRC")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Walks the bytes HandleMessage receives, which may hold several frames. At each start byte 1
    ''' it reads the flag byte three places later. The first flag bit separates a request from the
    ''' terminal (id kept in iMsg) from an answer to one of our frames (id kept in i1). The next
    ''' bits mean NACK, data follows, abort, reset, long header and terminal reboot. ACKs and NACKs
    ''' are recorded, and abort, reset and reboot clear state and end the scan. When data follows
    ''' and the header LRC holds, the inner packet is decoded and handled by its packet type.
    ''' </summary>
    Private Sub HandleMessage(ByVal arrPacket() As Byte)
        Try
            Dim iStep, iControl, i1, iMsg As Integer
            Dim sS0, sS11, sS12_13_14, sS15Advanced, sS16 As String
            Dim bxS11, bxS12, bxS13 As Boolean
            Dim bAckReceived, bNackReceived, bLongHeader As Boolean
            Dim bHeaderLRCReceived, bMustBeResponsedBeforeSend As Boolean

            Dim oValue As New ByteArray(arrPacket)
            For iStep = 0 To oValue.Len - 1
                bxS11 = False
                bxS12 = False
                bAckReceived = False
                bNackReceived = False
                bxS13 = False
                bLongHeader = False
                bHeaderLRCReceived = False

                If arrPacket(iStep) = 1 Then
                    iStep += 1
                    ' iStep now points at the id byte, so two places further is the flag byte.
                    sS15Advanced = GeneralConvert.Byte2BitString(arrPacket(iStep + 2))

                    '/// USING S20 MSGID ///
                    sS16 = Mid(sS15Advanced, 1, 1)
                    ' The first flag bit decides which variable receives the id byte below.
                    Select Case sS16
                        Case 0
                            bxS11 = True
                        Case 1
                            bxS12 = True
                    End Select

                    If bxS11 Then
                        iMsg = arrPacket(iStep)
                    End If
                    If bxS12 Then
                        i1 = arrPacket(iStep)
                    End If

                    ' The two increments move iStep onto the flag byte, which is read again into
                    ' sS11; the next increment leaves iStep just after it.
                    iStep += 1
                    iStep += 1
                    sS11 = GeneralConvert.Byte2BitString(arrPacket(iStep))
                    iStep += 1

                    sS0 = Mid(sS11, 1, 1)
                    Select Case sS0
                        Case 0
                            bxS11 = True
                        Case 1
                            bxS12 = True
                    End Select

                    ' A 0 here is an ACK and a 1 a NACK; only an answer to one of our frames
                    ' (bxS12) updates the ACK list, but both cases are counted.
                    sS12_13_14 = Mid(sS11, 2, 1)
                    Select Case sS12_13_14
                        Case 0
                            bAckReceived = True
                            If bxS12 = True Then
                                '/// Good ack received ///
                                UpdateACK(i1, True)
                            End If
                            oStats.ReceiveACK += 1
                        Case 1
                            bNackReceived = True
                            If bxS12 = True Then
                                '/// Nack received ///
                                UpdateACK(i1, False)
                            End If
                            oStats.ReceiveNACK += 1
                    End Select

                    'S13
                    Dim sS13 As String = Mid(sS11, 3, 1)
                    ' The third bit says an inner packet follows the header; it is read only for
                    ' requests, below.
                    Select Case sS13
                        Case 0
                            bxS13 = False
                        Case 1
                            bxS13 = True
                    End Select

                    'S14
                    Dim sS14 As String = Mid(sS11, 4, 1)
                    ' Abort drops queued requests with id i1 and releases any waiting caller.
                    If sS14 = "1" Then
                        'This is to abort communication. All waiting transfers for response should be cancelled with respons generated here

                        '/// RESOLVE MESSAGES WAITING DATA FROM TERMINAL ///
                        RemoveAnsweredPackagesFromQueues(i1)
                        oWaitResp.SetEvent()

                        Log.Write("Abort message received")
                        oStats.AbortReceived += 1
                        Exit For
                    End If

                    'S15
                    Dim sS15 As String = Mid(sS11, 5, 1)
                    ' A reset clears every queue and releases any waiting caller; nothing after it
                    ' in the buffer is handled.
                    If sS15 = "1" Then
                        '/// Reset comes from terminal and wants to send commands to GUI ///
                        EmptyQueues()
                        oWaitResp.SetEvent()
                        Log.Write("Reset message received")
                        Exit For
                    End If

                    'S16
                    sS16 = Mid(sS11, 6, 1)
                    ' Selects how many header bytes the LRC check covers and how far iStep moves
                    ' past the header.
                    Select Case sS16
                        Case 1
                            bLongHeader = True
                        Case 0
                            bLongHeader = False
                    End Select

                    'S17
                    If Mid(sS11, 7, 1) = "1" Then
                        '/// Reset message comes from terminal ///

                        '/// Clean all queues ///
                        EmptyQueues()

                        ' The seventh bit means the terminal is rebooting: queues are cleared, the
                        ' waiting caller is released and the port is closed and reopened.
                        Log.Write("Releasing com handle.")
                        oWaitResp.SetEvent()

                        If oRS.IsConnected Then SendFrameResponse(-1, "00001000")

                        oRS.Quit()

                        Log.Write("Give time for ML30 to reboot. Setting.RebootSleepTime = " + CStr(Setting.RebootSleepTime))
                        ' The default of 150000 ms keeps this worker thread, and so all serial
                        ' reading, paused for 150 s.
                        Thread.Sleep(Setting.RebootSleepTime)

                        '/// try to open rs port again ///
                        If Not oRS.IsConnected Then
                            If Not oRS.Connect() Then
                                Log.Write("FAILED TO CONNECT TO COM PORT")
                            Else
                                Log.Write("COM PORT CONNECTED")
                            End If
                        End If
                        Exit For
                    End If

                    'Header part of the message can now be checked with LRC
                    If bLongHeader Then
                        ' iStep sits on the fifth header byte, so iStep-3 is the id byte; a long
                        ' header has eight bytes from there, ending in the LRC. After iStep += 4,
                        ' iStep points at that LRC byte.
                        Dim arrS15 As Byte() = New Byte(7) {}
                        Array.Copy(arrPacket, iStep - 3, arrS15, 0, 8)
                        If Not CheckHeaderLRC(arrS15) Then
                            ' A failed check sets this flag, which stops the inner packet from
                            ' being read below.
                            bHeaderLRCReceived = True
                        End If
                        iStep += 4
                    Else
                        Dim arrS15 As Byte() = New Byte(3) {}
                        Array.Copy(arrPacket, iStep - 3, arrS15, 0, 4)
                        If Not CheckHeaderLRC(arrS15) Then
                            bHeaderLRCReceived = True
                        End If
                    End If

                    ' An ACK to one of our frames also drops any queued request under the same id.
                    If bxS12 And bAckReceived Then
                        '/// RESOLVE MESSAGES WAITING DATA FROM TERMINAL ///
                        RemoveAnsweredPackagesFromQueues(i1)
                    End If

                    'One way or other, response needs to go ack/nack after this
                    If bxS11 And bxS13 And Not bHeaderLRCReceived Then
                        'There is something to be read here
                        iStep += 1
                        Dim arrToResolve(arrPacket.Length - iStep) As Byte
                        Array.Copy(arrPacket, iStep, arrToResolve, 0, arrPacket.Length - iStep)
                        ' Nothing is returned when no complete inner packet follows; PacketSet
                        ' then fails and a NAK is sent.
                        Dim arrResolved() As Byte = FindPacketEnd(arrToResolve)

                        '/// READ VELVERO FRAMED PACKET ///
                        Dim oMan As New ManCommand()
                        oMan.ACUFrame = Setting.ACUFrame
                        ' A result of 0 means the inner packet could not be read; the NAK flags
                        ' 11000000 answer the request's own id.
                        If oMan.PacketSet(arrResolved, True) = 0 Then
                            Log.Write("Reading Velvero framed packet failed sending NAK")
                            SendFrameResponse(iMsg, "11000000")
                            oStats.SendNACK += 1
                            oStats.ReadingRequestMessageFailed += 1
                        Else
                            If oMan IsNot Nothing Then
                                Dim oPck As New TunnelPacketReceived()
                                oPck.MsgID = iMsg
                                oPck.AppType = oMan.ApplicationType
                                oPck.CmdSeq = oMan.CommandNumber
                                oPck.Connection = oMan.Connection
                                oPck.Command = oMan.Command
                                oPck.DataLen = oMan.DataLen
                                oPck.Data = oMan.Data

                                Select Case oMan.PacketType
                                    ' Keep-alive from the terminal: it restarts the timeout of a
                                    ' caller waiting in Command10_SendReceive.
                                    Case ManCommand.ePacketType.BigLinkControl
                                        oStats.BigLinkControl += 1
                                        oWaitResp.ResetTimer()
                                        Log.Debug("Timer reseted")

                                    Case ManCommand.ePacketType.Tunnel
                                        '/// Next thing is to reply with Ack and handle the packet ///
                                        SendFrameResponse(iMsg, "10000000")
                                        arrTunnelPacketsReceived.Add(oPck)

                                    Case ManCommand.ePacketType.TunnelReply
                                        ' A reply is matched to the sent packet by command number,
                                        ' then rebuilt as a NormalReplyBig without the ACU frame,
                                        ' which is the form Command10_SendReceive returns to the
                                        ' host.
                                        If arrTunnelPacketsSent Is Nothing Then Exit Select
                                        For Each TpckSent As TunnelPacketSend In arrTunnelPacketsSent
                                            If TpckSent.CmdSeq = oMan.CommandNumber Then
                                                oMan.PacketType = ManCommand.ePacketType.NormalReplyBig
                                                oMan.ACUFrame = False
                                                arrTunnelPacketsSent.Remove(TpckSent)
                                                oResp = oMan.PacketGet
                                                SendFrameResponse(iMsg, "10000000")
                                                If TpckSent.ReplyExpected Then
                                                    oWaitResp.SetEvent()
                                                End If
                                            End If
                                        Next

                                    Case Else
                                        Log.Write("Unsupported packet type send abort")
                                        ' Flags 11010000 set the answer, NACK and abort bits for a
                                        ' packet type this code does not handle.
                                        SendFrameResponse(iMsg, "11010000")
                                End Select
                            End If
                        End If
                        'Return ac set to original value 
                        oMan.ACUFrame = Setting.ACUFrame
                        ' This leaves iStep on the last byte of the inner packet, so Next moves on
                        ' to the next frame. An inner packet without an end leaves iStep where it
                        ' starts, and the scan goes on from the next byte.
                        If arrResolved IsNot Nothing Then iStep = arrResolved.Length + iStep - 1
                    End If
                End If
            Next
        Catch
            Log.AppError("HandleMessage")
        End Try
    End Sub
    ''' <summary>
    ''' Clears all three queues; used on reset, reboot and failed one-way sends so no stale packet
    ''' or ACK is matched later.
    ''' </summary>
    Private Function EmptyQueues() As Boolean
        Try
            If arrTunnelPacketsReceived IsNot Nothing Then
                For Each oPckRec As TunnelPacketReceived In arrTunnelPacketsReceived
                    arrTunnelPacketsReceived.Remove(oPckRec)
                Next
            End If

            If arrTunnelPacketsSent IsNot Nothing Then
                For Each oPckSend As TunnelPacketSend In arrTunnelPacketsSent
                    arrTunnelPacketsSent.Remove(oPckSend)
                Next
            End If

            If arrAcks IsNot Nothing Then
                For Each oAck As AcksAndNacks In arrAcks
                    arrAcks.Remove(oAck)
                Next
            End If

            Return True
        Catch
            Log.AppError("EmptyQueues")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Drops received requests with the given message id.
    ''' </summary>
    Private Function RemoveAnsweredPackagesFromQueues(ByVal iMsgIDResponse As Integer) As Boolean
        Try
            If arrTunnelPacketsReceived IsNot Nothing Then
                For Each oPck As TunnelPacketReceived In arrTunnelPacketsReceived
                    If oPck.MsgID = iMsgIDResponse Then
                        arrTunnelPacketsReceived.Remove(oPck)
                    End If
                Next
            End If

            Return True
        Catch
            Log.AppError("RemoveAnsweredPackagesFromQueues")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Drops sent packets with the given id, so a reused id cannot match an older packet.
    ''' </summary>
    Private Function RemoveSentPackagesFromQueues(ByVal iMsgIDResponse As Integer) As Boolean
        Try
            If arrTunnelPacketsSent IsNot Nothing Then
                For Each oPck As TunnelPacketSend In arrTunnelPacketsSent
                    If oPck.MsgID = iMsgIDResponse Then
                        arrTunnelPacketsSent.Remove(oPck)
                    End If
                Next
            End If

            Return True
        Catch
            Log.AppError("RemoveSentPackagesFromQueues")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Records an ACK or NACK only for an id still in the sent queue; answers to anything else are
    ''' ignored.
    ''' </summary>
    Private Function UpdateACK(ByVal iMsgIDResponse As Integer, ByVal ACK As Boolean) As Boolean
        Try
            If arrTunnelPacketsSent IsNot Nothing Then
                For Each oPck As TunnelPacketSend In arrTunnelPacketsSent
                    If oPck.MsgID = iMsgIDResponse Then
                        Dim oItem As New AcksAndNacks
                        oItem.MsgID = iMsgIDResponse
                        oItem.ACK = ACK
                        arrAcks.Add(oItem)
                    End If
                Next
            End If

            Return True
        Catch
            Log.AppError("UpdateACK")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns 1 for an ACK, 2 for a NACK and 0 when nothing is recorded yet, removing the record
    ''' it reports so each answer counts once.
    ''' </summary>
    Private Function CheckACKStatus(ByVal iMsgID As Integer) As Integer
        Try
            If arrAcks Is Nothing Then Return 0
            For Each oAck As AcksAndNacks In arrAcks
                If oAck.MsgID = iMsgID And oAck.ACK Then
                    arrAcks.Remove(oAck)
                    Return 1
                End If
                If oAck.MsgID = iMsgID And Not oAck.ACK Then
                    arrAcks.Remove(oAck)
                    Return 2
                End If
            Next
            Return 0
        Catch
            Log.AppError("CheckACKStatus")
            Return 0
        End Try
    End Function
#End Region

#Region " implemented via IApplication, IStatProvider "

    Private Sub oRS_Message(ByRef oSender As RSTools.RSClient, ByVal sMessage As String) Handles oRS.Message
        Log.Write(sMessage)
    End Sub

    Private Function SettingList() As String() Implements ISettings.List
        Return Setting.List()
    End Function
    ''' <summary>
    ''' Keys are matched in lowercase; the keys listed are answered from live state, and all others
    ''' go to the SettingBase store.
    ''' </summary>
    Private Function SettingRead(ByVal sSetting As String) As Object Implements ISettings.Read
        Try
            Select Case LCase(sSetting)
                Case "shortname"
                    Return Log.ShortName
                Case "running"
                    Return bApplicationRunning
                Case "applicationid"
                    Return ApplicationID
                Case "stats"
                    Return Log.Stats.StatString("Log.")
                Case "rsport"
                    Return oRS.Port
                Case "rsspeed"
                    Return oRS.Speed
                Case Else
                    Return Setting.Read(sSetting)
            End Select
        Catch
            Log.AppError("SettingRead")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' rsport and rsspeed take effect in oRS at its next Connect; an open port is not reopened
    ''' here. For "gui", "inst_gui" and "ecr" the value must be an IApplication; a failed cast lands
    ''' in the Catch and returns False.
    ''' </summary>
    Private Function SettingWrite(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
        Try
            Select Case LCase(sSetting)
                Case "debugmode"
                    Setting.DebugMode = CBool(oValue)
                    Log.DebugMode = CBool(oValue)
                Case "log"
                    Log.TargetLog = oValue
                Case "applicationid"
                    ApplicationID = CInt(oValue)
                Case "rsport"
                    Setting.RsPort = CInt(oValue)
                    oRS.Port = CInt(oValue)
                Case "rsspeed"
                    Setting.RsSpeed = CInt(oValue)
                    oRS.Speed = CInt(oValue)
                Case "gui", "inst_gui"
                    Setting.GuiAppId = CType(oValue, IApplication).ApplicationID
                Case "ecr"
                    Setting.EcrAppId = CType(oValue, IApplication).ApplicationID
                Case Else
                    Return Setting.Write(sSetting, oValue)
            End Select
            Return True
        Catch
            Log.AppError("SettingWrite")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Passes this object as the target, so XML settings go through the ISettings members above.
    ''' </summary>
    Private Function SettingReadXML(ByRef oNodeSettings As XmlNode) As Boolean Implements ISettings.ReadXML
        Return SettingBase.ReadXMLTo(oNodeSettings, Me)
    End Function

    ''' <summary>
    ''' Any id other than the default renames the log: 20897 gives "AppML30RS.20897".
    ''' </summary>
    Public Property ApplicationID() As Integer Implements DALRADEXInterface.IApplication.ApplicationID
        Get
            Return Setting.ApplicationID
        End Get
        Set(ByVal iValue As Integer)
            Setting.ApplicationID = iValue
            If Setting.ApplicationID = ML30RS.iDefaultApplicationID Then
                Log.ShortName = ML30RS.sDefaultShortName
            Else
                Log.ShortName = "AppML30RS." & Setting.ApplicationID
            End If
        End Set
    End Property
    Public ReadOnly Property Name() As String Implements IApplication.Name
        Get
            If Setting.DebugMode Then Return sLongName & " (DebugMode)" Else Return sLongName
        End Get
    End Property
    Public ReadOnly Property Settings() As ISettings Implements ISettingsProvider.Settings
        Get
            Return Me
        End Get
    End Property
    Public ReadOnly Property Stats() As IStatBag Implements DALRADEXInterface.IStatProvider.Stats
        Get
            Return oStats
        End Get
    End Property
#End Region

#Region " StartStop "
    Private Function StartThreads()
        Try
            ' After ServerStop the old threads end their pass, and new ones take their place.
            If bQuit Then
                ' Join waits until each old thread finishes its current pass, which can include a
                ' WaitData of up to iTimeOut ms.
                oWorker.Join() : oChecker.Join()
                oWorker = New Thread(AddressOf ThreadWorker) : oChecker = New Thread(AddressOf ThreadChecker)
                bQuit = False
            End If
            oWorker.Start()
            oChecker.Start()
        Catch
            Log.AppError("StartThreads")
        End Try
    End Function
    ''' <summary>
    ''' Reads the port only while it is open and WaitData reports at least iMinBytes bytes within
    ''' iTimeOut ms. Frame parsing and HandleMessage run on this thread. Exceptions are logged and
    ''' the loop keeps running.
    ''' </summary>
    Private Sub ThreadWorker()
        Log.Write("Thread Worker started")
        While Not bQuit
            Try
                '/// Read Serial ///
                If oRS IsNot Nothing AndAlso oRS.IsConnected AndAlso oRS.WaitData(iTimeOut, iMinBytes) Then
                    oPedRS_Received_Extented_Frame(oRS, oRS.ReceiveBufferLen)
                End If
                Thread.Sleep(iPollDelay)
            Catch
                Log.AppError("ThreadWorker")
            End Try
        End While
        Log.Write("Thread worker exiting")
    End Sub
    ''' <summary>
    ''' Runs queued terminal requests every iPollDelay ms until bQuit is set.
    ''' </summary>
    Private Sub ThreadChecker()
        Log.Write("Thread Checker started")
        While Not bQuit
            Try
                If arrTunnelPacketsReceived IsNot Nothing Then CheckTunnelMessages(arrTunnelPacketsReceived)
                Thread.Sleep(iPollDelay)
            Catch
                Log.AppError("ThreadChecker")
            End Try
        End While
        Log.Write("Thread Checker exiting")
    End Sub
#End Region

#Region " Structures, Classes and Enums "

    Private Class Message
        Public ID As Integer
        Public Value As String
    End Class
    ''' <summary>
    ''' Polled lock: WaitOne moves the state from Released to Reserved with CompareExchange,
    ''' retrying every PollDelay ms until the timeout. ReleaseMutex frees it only when called from
    ''' the owning thread.
    ''' </summary>
    Private Class Mux
        Private oOwner As Thread
        Private Enum eMuxState As Integer
            Unknown
            Released
            Reserved
        End Enum
        Private iReleased As Integer = eMuxState.Released
        Private iPollDelay As Integer = 50
        Public Function WaitOne(ByVal iTimeout As Integer) As Boolean
            Try
                Dim lStartTime As Long = Now.Ticks \ 10000
                Do While Now.Ticks \ 10000 - lStartTime < iTimeout
                    If Interlocked.CompareExchange(iReleased, eMuxState.Reserved, eMuxState.Released) = eMuxState.Released Then
                        Interlocked.CompareExchange(oOwner, Thread.CurrentThread, oOwner)
                        Return True
                    End If
                    Thread.Sleep(iPollDelay)
                Loop
                Return False
            Catch
                Return False
            End Try
        End Function
        Public Function ReleaseMutex() As Boolean
            If Interlocked.CompareExchange(oOwner, Nothing, Thread.CurrentThread) Is Thread.CurrentThread Then
                Interlocked.CompareExchange(iReleased, eMuxState.Released, iReleased)
                Return True
            Else
                Return False
            End If
        End Function
        Public Property PollDelay() As Integer
            Get
                Return iPollDelay
            End Get
            Set(ByVal iValue As Integer)
                iPollDelay = iValue
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Polled auto-reset event: WaitOne checks the flag every PollDelay ms (200 by default), so a
    ''' signal can be noticed up to 200 ms late. It clears the flag when it returns True. ResetTimer
    ''' moves the start time, so a 300000 ms wait that is reset at 250000 ms ends at 550000 ms. The
    ''' flag is a boxed Boolean so Interlocked.Exchange can swap it.
    ''' </summary>
    Private Class WaitHandle
        Private iPollDelay As Integer = 200
        Private lStartTime As Long
        Private bSet As Object = False

        Public Function WaitOne(ByVal iTimeout As Integer) As Boolean
            lStartTime = Now.Ticks \ 10000
            Do While Now.Ticks \ 10000 - lStartTime < iTimeout
                If CBool(bSet) Then
                    Interlocked.Exchange(bSet, False)
                    Return True
                End If
                Thread.Sleep(iPollDelay)
            Loop
            Return False
        End Function
        Public Sub ResetTimer()
            lStartTime = Now.Ticks \ 10000
        End Sub
        Public Sub SetEvent()
            Interlocked.Exchange(bSet, True)
        End Sub
        Public Sub Reset()
            Interlocked.Exchange(bSet, False)
        End Sub

        Public Property PollDelay() As Integer
            Get
                Return iPollDelay
            End Get
            Set(ByVal iValue As Integer)
                iPollDelay = iValue
            End Set
        End Property
    End Class


#End Region
#Region " ISetting pointers "

    ''' <summary>
    ''' All times are in milliseconds. ApplicationFolder ends in a backslash because callers append
    ''' file names directly, for example ApplicationData_20896\Install.dat under the base directory.
    ''' </summary>
    Private Class SettingPrivate
        Inherits SettingBase

        'Add more data types if needed
        Protected Friend DebugMode As Boolean = False
        Protected Friend ApplicationID As Integer = ML30RS.iDefaultApplicationID
        Protected Friend ACUFrame As Boolean = True
        Protected Friend BroadCast As String = "INST_TerminalConnection"
        Protected Friend AppType As String = "ML30"
        Protected Friend RsSpeed As Integer = 115200
        Protected Friend RsPort As Integer = 1
        Protected Friend RebootSleepTime As Integer = 150000
        Protected Friend WaitResolveTime As Integer = 2000
        Protected Friend WaitTerminalResponse As Integer = 300000
        Protected Friend WaitMutexTimeout As Integer = 3000
        Protected Friend WaitAckTimeout As Integer = 3000
        Protected Friend SendCommandTunnelTimeout As Integer = 100
        Protected Friend SendResponseToTerminalTimeout As Integer = 100
        Protected Friend MTMSID As Integer
        Protected Friend GuiAppId As Integer
        Protected Friend SendRetryCounter As Integer = 3
        Protected Friend ApplicationFolder As String = System.AppDomain.CurrentDomain.BaseDirectory & "ApplicationData_" & ML30RS.iDefaultApplicationID & "\"
        Protected Friend EcrAppId As Integer = 23555
        Protected Friend Language As String = "fi"
    End Class
    ''' <summary>
    ''' Counters updated throughout the class and exposed through the Stats property.
    ''' </summary>
    Private Class StatsPrivate
        Inherits StatBagBase
        'Add more counters if needed
        Protected Friend SendReceive As Long
        Protected Friend SendReceiveOK As Long
        Protected Friend SendCommandTunnelFailed As Long
        Protected Friend SendFrameResponseFailed As Long
        Protected Friend SendResponseToTerminalFailed As Long
        Protected Friend ReadingRequestMessageFailed As Long
        Protected Friend CheckHeaderLRCFailed As Long
        Protected Friend ReceiveACK As Long
        Protected Friend ReceiveUNK As Long
        Protected Friend SendNACK As Long
        Protected Friend UnknownCommand As Long
        Protected Friend ReceiveResolve As Long
        Protected Friend ReceiveNACK As Long
        Protected Friend ResetReceived As Long
        Protected Friend WaitTerminalResponseTimeout As Long
        Protected Friend BigLinkControl As Long
        Protected Friend LoadMessagesFailed As Long
        Protected Friend AbortReceived As Long
        Protected Friend EventFailed As Long
        Protected Friend RemoveByteBeforeFrame As Long
    End Class

#End Region

End Class
