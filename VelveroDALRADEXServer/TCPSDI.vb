' Exposes a TCP listener as a DALRADEX server whose frames carry a 1-, 2- or 4-byte length prefix
' before the payload. Frames a client sends on its own are read by ReceivePacket and turned by
' oServer_ClientReceived into CommandApplication events, and the response data is written back.
' Command works the other way: it sends host data to a client and waits for the client's reply
' frame. Both paths take the client's ReadyGet flag before reading and call ReadySet on every exit
' once they hold it. ServerStart copies the transport settings into the TCPServer before
' listening, and the ISettings members read and write settings by name.
Imports System.Text

Imports Velvero.DALRADEXTools
Imports Velvero.DALRADEXInterface
Imports Velvero.TcpTools

Public Class TCPSDI
Implements IServer, IStatProvider, ISettingsProvider, ISettings

 Private Shared ReadOnly sDefaultShortName As String = "ServerTCPSDI"
  ''' <summary>
  ''' Takes the three characters right after "Version=" in the assembly's full name, so Name carries
  ''' a short version tag.
  ''' </summary>
  Private Shared ReadOnly sLongName As String = "Server TCP SDI v" & Mid(System.Reflection.Assembly.GetExecutingAssembly.FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly.FullName, "Version=") + 8, 3)

 ''' <summary>
 ''' With this ID the log short name stays plain; any other ID is appended to it by the
 ''' ApplicationID setter.
 ''' </summary>
 Private Const iDefaultApplicationID As Integer = 10002

 Public Event ConnectionClose(ByVal sConnection As String, ByVal lConnectionID As Long) Implements IServer.ConnectionClose
 Public Event ConnectionOpen(ByRef sConnection As String, ByRef lConnectionID As Long) Implements IServer.ConnectionOpen
 Public Event CommandConnection(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IServer.CommandConnection
 Public Event CommandConnectionNoResponse(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As IMTMSCommand) Implements IServer.CommandConnectionNoResponse
 Public Event CommandApplication(ByVal iApplicationID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IServer.CommandApplication

 Private ReadOnly Log As New LogWriter("ServerTCPSDI.Server", sDefaultShortName)
 Private Setting As New SettingPrivate

 Private Class StatsPrivate
  Inherits StatBagBase

  ''' <summary>
  ''' Connections counts every accepted client and only grows, while ConnectionsActive rises on
  ''' connect and falls on close.
  ''' </summary>
  Protected Friend Connections As Long ' number of connections
  Protected Friend ConnectionsActive As Long ' number of active connections
  Protected Friend CommandSend As Long
  Protected Friend CommandSendFailed As Long
  Protected Friend CommandReceive As Long
  Protected Friend ResponseSend As Long
  Protected Friend ResponseReceive As Long
  Protected Friend ResponseReceiveTimeout As Long
  Protected Friend LinkControlReceive As Long
  Protected Friend LinkControlSend As Long
  Protected Friend RemoveReceivedBytes As Long
  Protected Friend UnknownPacket As Long
  Protected Friend ReceiveResponse As Long
  Protected Friend ReceiveResponseTimeout As Long
  Protected Friend ReceiveResponseTimeout2 As Long

  Public Sub New()
  End Sub

 End Class
 Private ReadOnly oStats As New StatsPrivate

 ''' <summary>
 ''' The transport values here are copied into oServer once, in ServerStart, so later writes to them
 ''' do not reach a listener that is already running.
 ''' </summary>
 Private Class SettingPrivate
  Inherits SettingBase

  Protected Friend ApplicationID As Integer = iDefaultApplicationID
  Protected Friend DebugMode As Boolean = False
  Protected Friend MaxClientCount As Integer = 100
  Protected Friend PollDelayConnection As Integer = 10
  Protected Friend PollDelayReceive As Integer = 10
  Protected Friend ServerPort As Integer = 6001
  Protected Friend ServerIP As String
  ''' <summary>
  ''' Milliseconds, because Command compares it with elapsed DateTime ticks divided by 10000.
  ''' </summary>
  Protected Friend ResponseTimeout As Integer = 10000
  Protected Friend ClientTimeout As Integer = 5000
  Protected Friend CheckTimeouts As Boolean
  Protected Friend ConnectionTimeout As Integer = 1200
  Protected Friend ListenBacklog As Integer = 100
  Protected Friend MTMSID As Integer
  Protected Friend NotifyConnectionId As String = "ServerTCPSDI"
  ''' <summary>
  ''' Command/application pairs used when raising CommandApplication: data frames use
  ''' CommandApplication*, and keep-alive frames use LinkControlApplication*.
  ''' </summary>
  Protected Friend CommandApplicationCMD As Integer = 2
  Protected Friend CommandApplicationID As Integer = 20796
  Protected Friend LinkControlApplicationCMD As Integer = 10
  Protected Friend LinkControlApplicationID As Integer = 20796
  Protected Friend UseLinkControlReplyData As Boolean = True
  ''' <summary>
  ''' ReceivePacket accepts only 1, 2 or 4; any other value makes every receive return Nothing.
  ''' </summary>
  Protected Friend FrameLenBytes As Integer = 2
  Protected Friend WaitResponseTimeout As Integer = 15000
  Protected Friend WaitResponseTimeout2 As Integer = 2000
  Protected Friend GetLinkControl As Boolean = True
  ''' <summary>
  ''' Compared with the whole payload decoded as a string to tell a link-control frame from data.
  ''' </summary>
  Protected Friend LinkControlData As String = ""
  ''' <summary>
  ''' Hex text that is converted to bytes and sent as the link-control reply when
  ''' UseLinkControlReplyData is set.
  ''' </summary>
  Protected Friend LinkControlReplyData As String = "0000"

  Public Sub New()
  End Sub

 End Class
 ''' <summary>
 ''' WithEvents lets the Handles clauses below bind to the listener's events.
 ''' </summary>
 Private WithEvents oServer As New TCPServer

 ''' <summary>
 ''' Set by ServerStart and ServerStop and reported through the "running" setting.
 ''' </summary>
 Private bApplicationRunning As Boolean = False

#Region "Interface IServer and IStatProvider and ISettingsProvider"

#Region "Interface ISettings"
 Private Function ListSetting() As String() Implements ISettings.List
  Return Setting.List
 End Function

 Private Function ReadSetting(ByVal sSetting As String) As Object Implements ISettings.Read
  Try
   ' Keys are lowered first, so the match ignores case; any key not listed falls through to
   ' Setting.Read.
   Select Case LCase(sSetting)
    Case "shortname"
     Return Log.ShortName
    Case "running"
     Return bApplicationRunning
    Case "applicationid"
     Return ApplicationID
    Case "stats"
     Return Log.Stats.StatString("Log.")
    Case Else
     Return Setting.Read(sSetting)
   End Select
  Catch
   Log.AppError("SettingRead")
   Return Nothing
  End Try
 End Function

 Private Function WriteSetting(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
  Try
   Select Case LCase(sSetting)
    Case "debugmode"
     Setting.DebugMode = oValue
     ' Debug mode goes to both the setting and the log writer, so Name and the log stay in step.
     Log.DebugMode = oValue
    Case "log"
     Log.TargetLog = oValue
    Case "applicationid"
     ' Goes through the ApplicationID property so the log short name follows the new ID.
     ApplicationID = CInt(oValue)
    Case Else
     ' Only the three keys above return True directly; every other key returns what Setting.Write
     ' reports.
     Return Setting.Write(sSetting, oValue)
   End Select
   Return True
  Catch
   Log.AppError("SettingWrite")
   Return False
  End Try
 End Function

 Private Function ReadSettingXml(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements ISettings.ReadXML
  Return Velvero.DALRADEXTools.SettingBase.ReadXMLTo(oNodeSettings, Me)
 End Function

 Public ReadOnly Property Settings() As ISettings Implements ISettingsProvider.Settings
  Get
   Return Me
  End Get
 End Property
#End Region

 Public ReadOnly Property Stats() As IStatBag Implements IStatProvider.Stats
  Get
   ' Returns the live counter object itself, so readers see later increments.
   Return oStats
  End Get
 End Property

 Private Function Stats2String() As String
  Try
   Dim sb As New StringBuilder
   sb.Append(Log.Stats.StatString("Log."))
   Return sb.ToString
  Catch
   Log.AppError("Stats2String")
   Return ""
  End Try
 End Function
#End Region

 Public Property ApplicationID() As Integer Implements IServer.ApplicationID
  Get
   Return Setting.ApplicationID
  End Get
  Set(ByVal iValue As Integer)
   Setting.ApplicationID = iValue
   ' For example, the default 10002 keeps "ServerTCPSDI", and 10005 gives "ServerTCPSDI.10005".
   If Setting.ApplicationID = iDefaultApplicationID Then
    Log.ShortName = sDefaultShortName
   Else
    Log.ShortName = sDefaultShortName & "." & CStr(Setting.ApplicationID)
   End If
  End Set
 End Property
 Public ReadOnly Property Name() As String Implements IServer.Name
  Get
   If Setting.DebugMode Then
    Return sLongName & " (DebugMode)"
   Else
    Return sLongName
   End If
  End Get
 End Property

#Region "Interface IServer"
 ''' <summary>
 ''' Sends oCommand.Data to one client and, if bReceiveReply is set, returns the next
 ''' non-link-control frame as an OK response. It returns Nothing for an unknown connection and
 ''' Status_FAILED on busy, send failure, timeout or error.
 ''' </summary>
 Public Function Command(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand, Optional ByVal bReceiveReply As Boolean = True) As IMTMSResponse Implements IServer.Command
  Dim oTCP As TCPClient
  Try
   oTCP = oServer.GetClientByConnectionID(lConnectionID)
   If oTCP Is Nothing Then Return Nothing

   Dim oBA As ByteArray
   ' DateTime ticks are 100 ns, so dividing by 10000 gives milliseconds.
   Dim lConnectionStartTime As Long = Now.Ticks \ 10000

   ' Waits up to 5000 for the client's ready flag; while oServer_ClientReceived holds it, Command
   ' fails without sending.
   If Not oTCP.ReadyGet(5000) Then
    Log.Write("Command: ReceiveMode Timeout", lConnectionID)
    Return DALRADEXResponse.Status_FAILED
   End If
   oTCP.Receive()

   If Not oTCP.Send(oCommand.Data) Then
    oStats.CommandSendFailed += 1
    oTCP.ReadySet()
    Return Velvero.DALRADEXInterface.DALRADEXResponse.Status_FAILED
   End If
   ' Without bReceiveReply the frame is only sent, and the next frame is left to the host.
   If Not bReceiveReply Then
    oTCP.ReadySet()
    Return DALRADEXResponse.Status_OK
   End If

   ' The clock restarts after the send, so only the wait for the reply counts against
   ' ResponseTimeout.
   lConnectionStartTime = Now.Ticks \ 10000
   While Now.Ticks \ 10000 - lConnectionStartTime < Setting.ResponseTimeout
    oBA = ReceivePacket(oTCP)
    If oBA Is Nothing Then
     System.Threading.Thread.Sleep(50)
    Else
     ' A link-control frame is treated as a keep-alive: it restarts the clock. With
     ' ResponseTimeout 10000, a client that sends one every 8000 ms keeps Command waiting.
     If Setting.GetLinkControl AndAlso GeneralConvert.Bytes2String(oBA.Array) = Setting.LinkControlData Then
      lConnectionStartTime = Now.Ticks \ 10000
      oStats.LinkControlReceive += 1
     Else
      oStats.ResponseReceive += 1
      oTCP.ReadySet()
      Return New DALRADEXResponse(DALRADEXStatus.OK, oBA.ArrayGet)
     End If
    End If
   End While
   ' Reached only when ResponseTimeout elapses without a data frame; the flag is released before
   ' the failure is returned.
   oTCP.ReadySet()
   oStats.ResponseReceiveTimeout += 1
   Log.Write("Command: Receive Response Timeout", lConnectionID)
   Return Velvero.DALRADEXInterface.DALRADEXResponse.Status_FAILED
  Catch
   ' oTCP is still Nothing if the lookup itself threw, so it is tested before release.
   If Not oTCP Is Nothing Then oTCP.ReadySet()
   Log.AppError("Command")
   Return Velvero.DALRADEXInterface.DALRADEXResponse.Status_FAILED
  End Try
 End Function

 Public Function ServerStart() As Boolean Implements IServer.ServerStart
  Try
   bApplicationRunning = True

   Log.Write("Start " & Name)

   ' Settings are pushed before StartListen so the listener starts with them.
   oServer.Settings.Write("MaxClientCount", Setting.MaxClientCount)
   oServer.Settings.Write("PollDelayConnection", Setting.PollDelayConnection)
   oServer.Settings.Write("PollDelayReceive", Setting.PollDelayReceive)

   oServer.Settings.Write("CheckTimeouts", Setting.CheckTimeouts)

   oServer.Settings.Write("DebugMode", Setting.DebugMode)

   oServer.Settings.Write("ServerPort", Setting.ServerPort)
   oServer.Settings.Write("ServerIP", Setting.ServerIP)
   oServer.Settings.Write("ListenBacklog", Setting.ListenBacklog)

   oServer.Settings.Write("ConnectionTimeout", Setting.ConnectionTimeout)

   oServer.StartListen(Setting.ServerPort)

   Log.Write("Start " & Name)
   Return True
  Catch
   Log.AppError("ServerStart")
   Return False
  End Try
 End Function

 Public Function ServerStop() As Boolean Implements IServer.ServerStop
  Try
   bApplicationRunning = False
   Log.Write("Stop " & Name)
   ' Clears the running flag first, so "running" reads False even if Quit throws.
   oServer.Quit()
   Return True
  Catch
   Log.AppError("ServerStop")
   Return False
  End Try
 End Function

 Private Sub oServer_ClientReceived(ByVal oTCP As TcpTools.TCPClient, ByVal iBytes As Integer) Handles oServer.ClientReceived
  Try
   Dim oBA As ByteArray
   ' Leaves at once if nothing is buffered or Command holds the client; the bytes then stay for
   ' Command's own ReceivePacket loop.
   If oTCP.ReceiveBufferLen = 0 OrElse Not oTCP.ReadyGet() Then Exit Sub
   ' Command may have taken the bytes and freed the client between the two tests above.
   If oTCP.ReceiveBufferLen = 0 Then oTCP.ReadySet() : Exit Sub

   oBA = ReceivePacket(oTCP)
   If oBA Is Nothing Then
    oTCP.ReadySet()
    Exit Sub
   End If

   ' The client timeout is armed while the host handles the frame and cleared to 0 once the reply
   ' is sent.
   oTCP.TimeOut = Setting.ClientTimeout

   ' A keep-alive frame raises the link-control command, then answers with either the fixed hex
   ' reply or the host's response data.
   If Setting.GetLinkControl AndAlso GeneralConvert.Bytes2String(oBA.Array) = Setting.LinkControlData Then
    Dim oCmd As DALRADEXCommand, oRes As IMTMSResponse
    oCmd = New DALRADEXCommand(Setting.LinkControlApplicationCMD)
    RaiseEvent CommandApplication(Setting.LinkControlApplicationID, oTCP.ConnectionID, oCmd, oRes)
    If Setting.UseLinkControlReplyData Then
     oTCP.Send(GeneralConvert.Hex2Bytes(Setting.LinkControlReplyData))
    Else
     oTCP.Send(oRes.Data)
    End If
    oStats.LinkControlSend += 1
   ElseIf oBA.Len > 0 Then
    Dim oCommand As DALRADEXCommand, oResponse As IMTMSResponse
    oCommand = New DALRADEXCommand(Setting.CommandApplicationCMD)
    oCommand.Data = oBA.Array
    RaiseEvent CommandApplication(Setting.CommandApplicationID, oTCP.ConnectionID, oCommand, oResponse)
    ' The reply is whatever the CommandApplication handler left in oResponse.
    oTCP.Send(oResponse.Data)
    oStats.ResponseSend += 1
   End If
   oTCP.TimeOut = 0

   oTCP.ReadySet()
  Catch
   ' Any error releases the flag and then drops the connection.
   oTCP.ReadySet()
   oTCP.Quit()
   Log.AppError("oServer_ClientReceived")
  End Try
 End Sub

 ''' <summary>
 ''' Reads one frame: a FrameLenBytes header giving the payload length, then that many payload
 ''' bytes. For example, with FrameLenBytes 2 and a header decoding to 5, it waits up to
 ''' WaitResponseTimeout2 for 5 bytes and returns them. It returns Nothing on a header timeout, a
 ''' bad FrameLenBytes, a negative length, a payload timeout or an error, and callers treat Nothing
 ''' as no frame.
 ''' </summary>
 Private Function ReceivePacket(ByRef oTCP As TCPClient) As ByteArray
  Try
   Dim oBA As ByteArray, iLength As Integer
   oBA = New ByteArray

   Do
    If Not oTCP.WaitData(Setting.WaitResponseTimeout, Setting.FrameLenBytes) Then
     oStats.ReceiveResponseTimeout = oStats.ReceiveResponseTimeout + 1
     Log.Write("Wait Response Timeout.")
     Return Nothing
    End If
    Select Case Setting.FrameLenBytes
     Case 1
      ' A one-byte header allows lengths 0 to 255.
      iLength = oTCP.Receive(1)(0)
     Case 2
      iLength = GeneralConvert.Bytes2Short(oTCP.Receive(2))
     Case 4
      iLength = GeneralConvert.Bytes2Int(oTCP.Receive(4))
     Case Else
      Log.Write("Invalid frame length: " & CStr(Setting.FrameLenBytes))
      Return Nothing
    End Select
    ' A header that decodes to a negative length is counted as UnknownPacket and the frame is
    ' abandoned.
    If iLength < 0 Then
     oStats.UnknownPacket += 1
     Log.Write("Invalid packet length: " & CStr(iLength))
     Return Nothing
    End If
    If Not oTCP.WaitData(Setting.WaitResponseTimeout2, iLength) Then
     oStats.ReceiveResponseTimeout2 += 1
     Log.Write("Wait Response Timeout2")
     Return Nothing
    End If
    oBA.Append(oTCP.Receive(iLength))

    ' The Do loop always returns on its first pass, so exactly one frame is read per call.
    Return oBA
   Loop
  Catch
   Log.AppError("ReceivePacket")
   Return Nothing
  End Try
 End Function

 Public Function IsConnection(ByVal lConnectionID As Long) As Boolean Implements IServer.IsConnection
  ' True while the listener still knows the ID, which is the same lookup Command uses.
  Return Not oServer.GetClientByConnectionID(lConnectionID) Is Nothing
 End Function

#End Region

 Private Sub oServer_Message(ByVal sMessage As String) Handles oServer.Message
  Log.Write(sMessage)
 End Sub

 Private Sub oServer_ClientConnected(ByVal oTCP As TcpTools.TCPClient) Handles oServer.ClientConnected
  ' The connection name is NotifyConnectionId followed by the remote ip:port, built the same way
  ' as in ConnectionClose so the host can pair the two.
  RaiseEvent ConnectionOpen(Setting.NotifyConnectionId & oTCP.RemoteIP & ":" & oTCP.RemotePort, oTCP.ConnectionID)
  oStats.Connections += 1
  oStats.ConnectionsActive += 1
  Log.Write("ConnectionOpen " & oTCP.RemoteIP & ":" & oTCP.RemotePort, oTCP.ConnectionID)
 End Sub

 Private Sub oServer_ClientClosed(ByVal oTCP As TcpTools.TCPClient) Handles oServer.ClientClosed
  RaiseEvent ConnectionClose(Setting.NotifyConnectionId & oTCP.RemoteIP & ":" & oTCP.RemotePort, oTCP.ConnectionID)
  oStats.ConnectionsActive -= 1
  Log.Write("ConnectionClose " & oTCP.RemoteIP & ":" & oTCP.RemotePort, oTCP.ConnectionID)
 End Sub

 Private Sub oServer_ClientConnectionAccept(ByVal oTCP As TcpTools.TCPClient, ByRef bAccept As Boolean) Handles oServer.ClientConnectionAccept
 End Sub

 Private Sub oServer_ClientTimeout(ByVal oTCP As TcpTools.TCPClient) Handles oServer.ClientTimeout
  Try
   ' Re-arms the client timeout and logs it; the connection is not closed here.
   oTCP.TimeOut = Setting.ClientTimeout
   Log.Write("ClientTimeout", oTCP.ConnectionID)
  Catch
   Log.AppError("oServer_ClientTimeout")
  End Try
 End Sub

 Public Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean

 End Function


End Class
