' Bridges a serial device to the host application framework: outgoing commands are wrapped into
' DLE/STX frames and sent through RSTools.RSClient, and incoming frames are unwrapped and
' redirected as commands to another application. A background thread, started by ConnectPed, polls
' the port and runs oPedRS_Received, which walks the buffered bytes to handle ACK, NACK, EOT and
' data frames. Command and the receive side coordinate through two polled wait flags and a
' line-busy flag. oWaitLine tells Command the line is idle, and oWaitACK tells it the device
' acknowledged. Command refuses work until ServerStart has run, and ServerStop ends the worker
' thread.
Imports System.Threading
Imports Velvero.DALRADEXInterface
Imports Velvero.DALRADEXTools
Imports System.Xml
Imports System.Text

Public Class BaxiLink
Implements IApplication, IStatProvider, ISettingsProvider, ISettings
    Private WithEvents oPed As New RSTools.RSClient
    Public Event CommandConnection(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandConnection
    Public Event CommandConnectionNoResponse(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As IMTMSCommand) Implements IApplication.CommandConnectionNoResponse
    Public Event CommandRedirect(ByVal iTargetApplicationID As Integer, ByVal iSourceApplicationID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandRedirect

    Private Shared ReadOnly sDefaultShortName As String = "AppBaxiLink"
    Private Shared ReadOnly sLongName As String = "Application Baxi Link v" & Mid(System.Reflection.Assembly.GetExecutingAssembly.FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly.FullName, "Version=") + 8, 3)
    Private Const iDefaultApplicationID As Integer = 20795
    Private ReadOnly Log As New LogWriter("AppBaxiLink.Application", sDefaultShortName)
    ''' <summary>
    ''' Built up front so ConnectPed can start it on the first successful connect. ServerStop sets
    ''' it to Nothing, which ends ThreadWorker's loop and makes ConnectPed build a new thread next
    ''' time.
    ''' </summary>
    Private oWorker As New Threading.Thread(AddressOf ThreadWorker)

    ' SettingsStorage
    Private Setting As New SettingPrivate
    Private Class SettingPrivate
        Inherits SettingBase
        Protected Friend MTMSID As Integer
        Protected Friend DebugMode As Boolean = False
        Protected Friend ApplicationID As Integer = iDefaultApplicationID
        ''' <summary>
        ''' Target application for redirected incoming frames, filled from the "terminalconnection"
        ''' setting. While it is zero or less, frames are still acknowledged but counted as
        ''' EventFailed.
        ''' </summary>
        Protected Friend BaxiAppId As Int32
        Protected Friend BroadCast As String = "BaxiLink"
        Protected Friend RsPort As Integer = 1
        ''' <summary>
        ''' ConnectPed converts it with CByte to the client's parity enum, so it must fit in a byte.
        ''' </summary>
        Protected Friend Parity As Integer = 2
        Protected Friend RsSpeed As Integer = 9600
        ''' <summary>
        ''' Milliseconds the receive handler keeps collecting bytes of a started frame before giving
        ''' up and replying NACK.
        ''' </summary>
        Protected Friend WaitResolveTime As Integer = 2000
        ''' <summary>
        ''' Milliseconds to wait for EOT after this side has acknowledged a received frame.
        ''' </summary>
        Protected Friend WaitEOT As Integer = 2000
        ''' <summary>
        ''' Command number given to every frame redirected to BaxiAppId.
        ''' </summary>
        Protected Friend BaxiEventCommand As Integer = 6001
        ''' <summary>
        ''' Milliseconds Command waits for an ACK per attempt. It is also how long the line stays
        ''' busy after a redirected event if no ACK comes.
        ''' </summary>
        Protected Friend ACKTimeout As Integer = 1000
        ''' <summary>
        ''' Milliseconds Command waits, per attempt, for the worker to report an idle line.
        ''' </summary>
        Protected Friend WaitLineTime As Integer = 2000

        Protected Friend ApplicationFolder As String = System.AppDomain.CurrentDomain.BaseDirectory & "ApplicationData_20795\"
        Protected Friend LanguageXML As String = "Language.xml"
    End Class

    Private ReadOnly oStats As New StatsPrivate
    Private Class StatsPrivate
        Inherits StatBagBase
        Protected Friend Command As Long
        Protected Friend UnknownCommand As Long
        Protected Friend SendCommandFailed As Long
        Protected Friend ReceiveACK As Long
        Protected Friend ReceiveNACK As Long
        Protected Friend ReceiveEOT As Long
        Protected Friend ReceiveACKTimeout As Long
        Protected Friend ReceiveEOTTimeout As Long
        Protected Friend ReceiveUNK As Long
        Protected Friend ReceiveResolve As Long
        Protected Friend RemoveByteBeforeFrame As Long
        Protected Friend EventFailed As Long
    End Class

    ''' <summary>
    ''' Set by ServerStart and cleared by ServerStop. While False, Command answers
    ''' Status_NotAvailable.
    ''' </summary>
    Private bApplicationRunning As Boolean = False

    Private ReadOnly oWaitACK As New WaitHandle
    Private ReadOnly oWaitLine As New WaitHandle
    ''' <summary>
    ''' True from an accepted event redirect until an ACK arrives or ACKTimeout ms pass. While True,
    ''' the worker does not set oWaitLine, so Command's line wait cannot succeed.
    ''' </summary>
    Private bLineBusy As Boolean
    Private lLineBusyStartTime As Long
    ''' <summary>
    ''' Polled flag with auto-reset behaviour. Timing uses Ticks \ 10000, which is milliseconds.
    ''' </summary>
    Private Class WaitHandle
        Private iPollDelay As Integer = 100
        Private bSet As Boolean = False
        ''' <summary>
        ''' Checks the flag every PollDelay ms and clears it when found, so a later wait needs a
        ''' fresh SetEvent. On timeout the loop falls through, returning the Boolean default False.
        ''' With a 1000 ms timeout and the default 100 ms delay, it checks about ten times.
        ''' </summary>
        Public Function WaitOne(ByVal iTimeout As Integer) As Boolean
            Dim lStart As Long = Now.Ticks \ 10000
            While Now.Ticks \ 10000 - lStart < iTimeout
                If bSet Then
                    Interlocked.Exchange(bSet, False)
                    Return True
                End If
                Thread.Sleep(iPollDelay)
            End While
        End Function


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
            Set(ByVal Value As Integer)
                iPollDelay = Value
            End Set
        End Property
        
    End Class
    Private Function ISettings_List() As String() Implements DALRADEXInterface.ISettings.List
        Return Setting.List
    End Function

    ''' <summary>
    ''' Reserved keys are answered from live state, and every other key goes to the stored settings.
    ''' Any exception is logged and yields Nothing.
    ''' </summary>
    Private Function ISettings_Read(ByVal sSetting As String) As Object Implements DALRADEXInterface.ISettings.Read
        Try
            Select Case LCase(sSetting)
                Case "shortname" : Return Log.ShortName
                Case "running" : Return bApplicationRunning
                Case "applicationid" : Return ApplicationID
                Case "stats" : Return Log.Stats.StatString("Log.")

                Case Else
                    Return Setting.Read(sSetting)
            End Select
        Catch
            Log.AppError("SettingRead")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True for handled keys, passes others to the stored settings, and returns False when
    ''' a conversion throws.
    ''' </summary>
    Private Function ISettings_Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements DALRADEXInterface.ISettings.Write
        Try
            Select Case LCase(sSetting)
                Case "debugmode"
                    Setting.DebugMode = oValue
                    Log.DebugMode = oValue
                Case "log"
                    Log.TargetLog = oValue

                Case "applicationid"
                    ApplicationID = oValue

                Case "terminalconnection", "inst_terminalconnection"
                    ' The value must be the application object itself; only its ID is kept as the
                    ' redirect target. A value that is not an IApplication throws, and the Catch
                    ' returns False.
                    Setting.BaxiAppId = CType(oValue, IApplication).ApplicationID
                Case Else
                    Return Setting.Write(sSetting, oValue)
            End Select
            Return True
        Catch
            Log.AppError("SettingWrite")
            Return False
        End Try
    End Function
    Private Function ISettings_ReadXML(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements DALRADEXInterface.ISettings.ReadXML
        Return SettingBase.ReadXMLTo(oNodeSettings, Me)
    End Function

    Public ReadOnly Property Settings() As ISettings Implements IApplication.Settings
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Stats() As IStatBag Implements IApplication.Stats
        Get
            Return oStats
        End Get
    End Property
    Private Function Stats2String() As String
        Try
            Dim s As New StringBuilder
            s.Append(Log.Stats.StatString("Log."))
            Return s.ToString
        Catch
            Log.AppError("Stats2String")
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' The setter also renames the log: 20795 keeps "AppBaxiLink", while 7 gives "AppBaxiLink.7".
    ''' </summary>
    Public Property ApplicationID() As Integer Implements IApplication.ApplicationID
        Get
            Return Setting.ApplicationID
        End Get
        Set(ByVal iValue As Integer)
            Setting.ApplicationID = iValue
            If Setting.ApplicationID = iDefaultApplicationID Then
                Log.ShortName = sDefaultShortName
            Else
                Log.ShortName = sDefaultShortName & "." & Setting.ApplicationID
            End If
        End Set
    End Property

    Public ReadOnly Property Name() As String Implements IApplication.Name
        Get
            If Setting.DebugMode Then Return sLongName & " (DebugMode)"
            Return sLongName
        End Get
    End Property

    ''' <summary>
    ''' Handles only command 1. Its data is framed by WritePacket and sent, connecting first if the
    ''' port is closed. Up to four attempts are made. Each one waits up to WaitLineTime ms for an
    ''' idle line, sends, and then waits ACKTimeout ms. An ACK within that time returns OK. An
    ''' attempt whose line never frees sends nothing, and four misses return FAILED.
    ''' </summary>
    Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements DALRADEXInterface.IApplication.Command
        Try

            If bApplicationRunning = False Then Return DALRADEXResponse.Status_NotAvailable
            oStats.Command += 1
            Select Case oCommand.Command
                Case 1
                    If oPed.IsConnected = False AndAlso ConnectPed() = False Then Return DALRADEXResponse.Status_FAILED
                    For i As Integer = 1 To 4
                        If oWaitLine.WaitOne(Setting.WaitLineTime) Then
                            ' Cleared before sending so an ACK left over from an earlier exchange
                            ' is not taken as the reply to this frame.
                            oWaitACK.Reset()
                            If oPed.Send(WritePacket(oCommand.Data)) Then
                                If oWaitACK.WaitOne(Setting.ACKTimeout) Then Return DALRADEXResponse.Status_OK
                                Log.Write("ACK timeout")
                            End If
                            Log.Write("Send failed " & i)
                        End If
                    Next
                    Return DALRADEXResponse.Status_FAILED
                Case Else
                    oStats.UnknownCommand += 1
                    Log.Write("UnknownCommand", lConnectionID)
                    Return DALRADEXResponse.Status_UnknownCommand
            End Select

        Catch
            Log.AppError("Command", lConnectionID)
            Return DALRADEXResponse.Status_FAILED
        End Try
    End Function
    
    Public Sub NotifyConnectionClose(ByVal sConnectioName As String, ByVal lConnectionID As Long) Implements DALRADEXInterface.IApplication.NotifyConnectionClose
    End Sub


    Public Function AddClient(ByRef oNodeSettings As XmlNode) As Boolean Implements DALRADEXInterface.IApplication.AddClient
        Return False
    End Function
    
    Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements DALRADEXInterface.IApplication.NotifyConnectionOpen
    End Sub

    ''' <summary>
    ''' Marks the application running before connecting and returns True even if the port fails to
    ''' open. Command then retries ConnectPed on its next call.
    ''' </summary>
    Public Function ServerStart() As Boolean Implements DALRADEXInterface.IApplication.ServerStart
        Try
            bApplicationRunning = True
            Log.Write("Start " & Name)
            ConnectPed()
            Return True
        Catch
            Log.AppError("ServerStart")
            Return False
        End Try
    End Function

    Public Function ServerStop() As Boolean Implements DALRADEXInterface.IApplication.ServerStop
        Try
            ' Clearing oWorker below is what stops ThreadWorker, whose loop runs only while
            ' oWorker is the current thread.
            bApplicationRunning = False
            oPed.Quit()
            Log.Write("Stop " & Name)
            oWorker = Nothing
            Return True
        Catch
            Log.AppError("ServerStop")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reapplies all port settings on every call, then connects. An out-of-range Parity throws
    ''' here, and the callers' Catch blocks handle it. If the port does not open, it returns False
    ''' and leaves the worker untouched.
    ''' </summary>
    Private Function ConnectPed() As Boolean
        If oPed Is Nothing Then Return False
        oPed.WorkerEnabled = False
        oPed.DebugMode = Setting.DebugMode
        oPed.Speed = Setting.RsSpeed
        oPed.Port = Setting.RsPort
        oPed.Parity = CType(CByte(Setting.Parity), Velvero.RSTools.RSClient.eParity)

        oPed.Connect()

        If oPed.IsConnected Then
            Log.Write("Ped connected")
            ' One worker serves every connect; ServerStop ends it, so the next start makes another.
            If oWorker Is Nothing Then oWorker = New Threading.Thread(AddressOf ThreadWorker)
            ' Only an unstarted thread is started; a running worker keeps serving after a
            ' reconnect.
            If (oWorker.ThreadState And ThreadState.Unstarted) <> 0 Then oWorker.Start()
            Return True
        End If

        Log.Write("Failed to connect ped " & Setting.RsPort)
        Return False

    End Function
    ''' <summary>
    ''' Each pass waits up to 50 ms for data, then sleeps 100 ms. oWaitLine is reset before the
    ''' handler runs and set again only while the line is not busy. As a result, Command's line wait
    ''' succeeds between receive passes.
    ''' </summary>
    Private Sub ThreadWorker()
        Log.Write("Worker started")
        While oWorker Is Thread.CurrentThread
            Try
                ' A busy line is looked at on every pass, so that its ACK timeout frees it even
                ' when nothing arrives.
                If oPed IsNot Nothing AndAlso oPed.IsConnected AndAlso (oPed.WaitData(50, 1) OrElse bLineBusy) Then
                    oWaitLine.Reset()
                    oPedRS_Received(oPed, oPed.ReceiveBufferLen)
                End If
                If bLineBusy = False Then oWaitLine.SetEvent()
                Thread.Sleep(100)
            Catch
                Log.AppError("ThreadWorker")
            End Try
        End While
        Log.Write("Thread worker killed")
    End Sub
    ''' <summary>
    ''' Consumes the receive buffer one lead byte at a time. A data frame ends the loop after it is
    ''' handled, and any bytes still buffered wait for the next worker pass.
    ''' </summary>
    Private Sub oPedRS_Received(ByRef oSender As RSTools.RSClient, ByVal iReceived As Integer)
        Dim oResponse As IMTMSResponse
        Try
            ' Test Overflow
            If bLineBusy Then
                ' For example, busy set at 10 000 ms with ACKTimeout 1000 is freed on the first
                ' pass after 11 000 ms.
                If FastDate.Now.Ticks \ 10000 - lLineBusyStartTime > Setting.ACKTimeout Then
                    Log.Write("Freeing line because not ACK received")
                    bLineBusy = False
                End If
            End If


            While oSender.ReceiveBufferLen > 0
                Dim oPacket As New ByteArray
                oPacket.Append(oSender.Receive(1))

                ' An ACK wakes Command's wait, is answered with EOT, and frees the line.
                If oPacket.ValueByte(0) = 6 Then
                    ' Manage ACK
                    oStats.ReceiveACK += 1
                    oWaitACK.SetEvent()
                    oPacket.Array = Nothing
                    If Setting.DebugMode Then Log.Write("ACK received")
                    oSender.Send(CByte(4))
                    bLineBusy = False

                ElseIf oPacket.ValueByte(0) = 16 Then
                    ' DLE followed by STX starts a frame. DLE followed by any other byte is
                    ' dropped as a stray, and both bytes are logged.
                    oPacket.Append(oSender.Receive(1))
                    If oPacket.ValueByte(1) = 2 Then
                        ' Manage Packet
                        Dim oReturn As Byte()
                        Dim lStart As Long = Now.Ticks \ 10000
                        ' Each pass appends everything buffered and tries a full decode. An
                        ' incomplete frame decodes to Nothing, so the loop waits for more bytes
                        ' until WaitResolveTime ms from the frame start, and only then replies
                        ' NACK.
                        Do
                            oPacket.Append(oSender.Receive)
                            oReturn = ReadPacket(oPacket.Array)
                            If oReturn IsNot Nothing Then
                                oSender.Send(CByte(6))
                                ' The frame is acknowledged first, and EOT is expected afterwards.
                                ' A missing EOT is only counted, and the frame is still
                                ' redirected.
                                If oSender.WaitData(Setting.WaitEOT, 1) = False OrElse oSender.Receive(1)(0) <> 4 Then
                                    oStats.ReceiveEOTTimeout += 1
                                    Log.Write("EOT timeout")
                                End If

                                If Setting.BaxiAppId > 0 Then
                                    Dim oCommand As New DALRADEXCommand(Setting.BaxiEventCommand, oReturn)
                                    ' The redirect runs synchronously. Status 0 means the target
                                    ' accepted it: the line is marked busy and any reply data is
                                    ' framed and sent back to the device.
                                    RaiseEvent CommandRedirect(Setting.BaxiAppId, iDefaultApplicationID, 0, oCommand, oResponse)
                                    If oResponse.Status = 0 Then
                                        lLineBusyStartTime = FastDate.Now.Ticks \ 10000
                                        bLineBusy = True
                                        If oResponse.Data IsNot Nothing AndAlso oResponse.Data.Length > 0 Then
                                            oSender.Send(WritePacket(oResponse.Data))
                                        End If
                                        Exit While
                                    End If
                                End If
                                ' Reached when no target is set or the target's status is
                                ' non-zero. The frame has already been acknowledged to the device.
                                oStats.EventFailed += 1
                                Log.Write("Event failed")
                                Exit While
                                
                            End If
                            If Now.Ticks \ 10000 - lStart >= Setting.WaitResolveTime Then Exit Do
                            ' Waits only for the time left. With WaitResolveTime 2000 and 1500 ms
                            ' elapsed, it waits at most 500 ms for more bytes.
                            If oSender.WaitData(Setting.WaitResolveTime - (Now.Ticks \ 10000 - lStart), 1) = False Then Exit Do
                            oStats.ReceiveResolve += 1
                        Loop
                        Log.Write("UNK received " & GeneralConvert.Bytes2Hex(oPacket.Array))
                        oStats.ReceiveUNK += 1
                        oSender.Send(CByte(21))
                        oPacket.Array = Nothing
                    Else
                        GoTo RemoveByteBeforeFrame
                    End If
                ElseIf oPacket.ValueByte(0) = 21 Then
                    ' NACK and EOT are only counted. A NACK triggers no resend here; Command's ACK
                    ' wait times out and its loop makes the next attempt.
                    oStats.ReceiveNACK += 1
                    Log.Write("NACK received")
                    oPacket.Array = Nothing

                ElseIf oPacket.ValueByte(0) = 4 Then
                    oStats.ReceiveEOT += 1
                    If Setting.DebugMode Then Log.Write("EOT received")
                    oPacket.Array = Nothing

                Else
RemoveByteBeforeFrame:
                    oStats.RemoveByteBeforeFrame += 1
                    Log.Write("Byte removed before frame " & GeneralConvert.Bytes2Hex(oPacket.Array))
                    oPacket.Array = Nothing
                End If
            End While


        Catch
            Log.AppError("oPedRS_Received")
        End Try
    End Sub

#Region "Utils"

    ''' <summary>
    ''' Builds the frame as DLE STX, then the data with each DLE doubled, then DLE ETX, then an XOR
    ''' checksum. The checksum covers each data byte once, even when doubled, plus the trailing DLE
    ''' and ETX. For example, {0x41, 0x10} becomes 10 02 41 10 10 10 03 42, because 0x41 xor 0x10
    ''' xor 0x10 xor 0x03 = 0x42.
    ''' </summary>
    Private Shared Function WritePacket(ByVal arrData As Byte()) As Byte()
        Dim oBuffer As New ByteArray
        Dim bCRC As Byte = 0
        oBuffer.Append(New Byte() {&H10, &H2}) ' Header
        For i As Integer = 0 To arrData.Length - 1
            If arrData(i) = &H10 Then oBuffer.Append(CByte(&H10)) ' Raddoppio del DLE se esiste all'interno del pacchetto
            bCRC = bCRC Xor arrData(i)
            oBuffer.Append(arrData(i))
        Next
        oBuffer.Append(New Byte() {&H10, &H3}) ' Footer
        bCRC = bCRC Xor &H10 Xor &H3
        oBuffer.Append(bCRC) ' Check sum
        Return oBuffer.Array
    End Function
    ''' <summary>
    ''' Unescapes the frame, recomputes the XOR, and returns the payload only when the byte after
    ''' DLE ETX matches. A DLE followed by anything but DLE or ETX, a wrong checksum, or a missing
    ''' end returns Nothing. Reading past a short array is caught and also gives Nothing, which the
    ''' receive loop takes as "need more bytes". The example frame above decodes back to {0x41,
    ''' 0x10}.
    ''' </summary>
    Private Shared Function ReadPacket(ByVal arrPacket As Byte()) As Byte()
        Dim oBuffer As New ByteArray
        If arrPacket Is Nothing Then Return Nothing
        Try
            Dim i As Integer = 0
            ' Frames passed by the receive handler begin with DLE STX, so the scan stops at index
            ' 0 and the payload starts at index 2.
            While arrPacket(i) <> 16 AndAlso arrPacket(i + 1) <> 2
                i += 1
                If i >= arrPacket.Length Then Return Nothing
            End While
            Dim bCRC As Byte = 0
            i += 2
            While i < arrPacket.Length
                Dim b As Byte = arrPacket(i)
                If b = &H10 Then
                    b = arrPacket(i + 1)
                    If b = &H10 Then ' E' un semplice 0x10 inviato da doppiare
                        oBuffer.Append(CByte(&H10))
                        bCRC = bCRC Xor &H10
                    ElseIf b = &H3 Then
                        bCRC = bCRC Xor &H10 Xor &H3
                        If arrPacket(i + 2) <> bCRC Then Return Nothing
                        Return oBuffer.Array
                    Else
                        Return Nothing
                    End If
                    ' Skips the second byte of the DLE pair; the shared increment below then moves
                    ' past the first.
                    i += 1
                Else
                    bCRC = bCRC Xor arrPacket(i)
                    oBuffer.Append(arrPacket(i))
                End If
                i += 1
            End While
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Forwards the serial client's Message text to this application's log with a prefix.
    ''' </summary>
    Private Sub oRSClient_Message(ByRef oSender As RSTools.RSClient, ByVal sMessage As String) Handles oPed.Message
        Log.Write("RSClient: " & sMessage)
    End Sub

End Class
