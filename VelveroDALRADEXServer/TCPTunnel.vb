' Accepts TCP clients, wraps each one in a Tunnel held in a shared collection, and passes the
' tunnels' command events and each connection's open and close notices on to whoever holds the
' IServer. Settings arrive through Write, Read and ReadXML into SettingPrivate, and ServerStart
' copies them into the TCPServer before listening, so values written after that call do not reach
' the listener. Command finds the tunnel by connection ID and hands the call to it. A background
' thread, started with the first accepted client, checks the tunnels once a second and stops when
' ServerStop clears ThreadTimeout.
Imports System.Threading

Public Class TCPTunnel
    Implements Velvero.DALRADEXInterface.IServer, Velvero.DALRADEXInterface.IStatProvider, Velvero.DALRADEXInterface.ISettingsProvider, Velvero.DALRADEXInterface.ISettings

    Private Const iDefaultApplicationID As Integer = 10008
    Private Const sDefaultShortName As String = "ServerTCPTunnel"
    ''' <summary>
    ''' Built once, when the object is created, from the major and minor file version of the
    ''' executing assembly. For example, major 3 and minor 2 give "Server TCP Tunnel v3.2".
    ''' </summary>
    Private sLongName As String = "Server TCP Tunnel v" & CStr(System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart) & "." & CStr(System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart)

    ''' <summary>
    ''' Also serves as the stop signal: the sweep loop runs only while its own thread is the one
    ''' stored here, so setting this to Nothing ends the loop.
    ''' </summary>
    Private ThreadTimeout As Thread
    Private Log As New Velvero.DALRADEXTools.LogWriter("ServerTCPTunnel.Server", sDefaultShortName)
    Private LogTunnel As New Velvero.DALRADEXTools.LogWriter("ServerTCPTunnel.Tunnel", sDefaultShortName)
    ''' <summary>
    ''' Shared, so every instance of this class sees one value; Command stores the last target
    ''' connection ID here before delegating.
    ''' </summary>
    Friend Shared lActiveConnectionID As Long

    ''' <summary>
    ''' Default values for each setting; fields not special-cased in Read and Write are reached by
    ''' name through Setting.Read and Setting.Write.
    ''' </summary>
    Private Class SettingPrivate
        Inherits Velvero.DALRADEXTools.SettingBase

        Protected Friend DebugMode As Boolean = False
        '10008 - (default)
        Protected Friend ApplicationID As Integer = iDefaultApplicationID

        'System Running Register
        Protected Friend MaxClientCount As Integer = 100

        'TCPServer Class
        Protected Friend PollDelayConnection As Integer = 10
        Protected Friend PollDelayReceive As Integer = 10

        'TCPClient Class
        Protected Friend ServerPort As Integer = 7779
        ''' <summary>
        ''' Has no default, so Nothing is passed to the TCPServer unless it has been written.
        ''' </summary>
        Protected Friend ServerIP As String
        ''' <summary>
        ''' Milliseconds; it is not copied into the TCPServer, and is applied to a client only when
        ''' that client raises ClientTimeout.
        ''' </summary>
        Protected Friend ClientTimeout As Integer = 5000
        Protected Friend CheckTimeouts As Boolean = False
        Protected Friend ConnectionTimeout As Integer = 1200


        'Listen Connection Register
        Protected Friend ListenBacklog As Integer = 100 'Listen Backlog

        ''' <summary>
        ''' Prefix for the connection names raised in ConnectionOpen and ConnectionClose, followed
        ''' directly by the remote IP, a colon and the port, with no separator after the prefix.
        ''' </summary>
        Protected Friend NotifyConnectionId As String = sDefaultShortName
    End Class
    Private Setting As New SettingPrivate

    Private Class StatsPrivate
        Inherits Velvero.DALRADEXTools.StatBagBase
        Protected Friend Connections As Long
        Protected Friend ConnectionsDead As Long
        Protected Friend ConnectionsActive As Long

        Protected Friend CommandSend As Long
        Protected Friend CommandReceive As Long

        Protected Friend ResponseSend As Long
        Protected Friend ResponseReceive As Long
        Protected Friend ResponseReceiveTimeout As Long

        Protected Friend LinkControlSend As Long
        Protected Friend LinkControlReceive As Long

        Protected Friend UnknownPacket As Long

        Protected Friend CheckTimeouts As Long
    End Class
    Private oStats As New StatsPrivate


#Region "IServer"

    ''' <summary>
    ''' Reported by Read("running"); ServerStart sets it to True first, then overwrites it with the
    ''' result of StartListen.
    ''' </summary>
    Private bApplicationRunning As Boolean = False

	Event ConnectionClose(ByVal sConnectionID As String, ByVal lConnectionID As Long) Implements Velvero.DALRADEXInterface.IServer.ConnectionClose
	Event ConnectionOpen(ByRef sConnectionID As String, ByRef lConnectionID As Long) Implements Velvero.DALRADEXInterface.IServer.ConnectionOpen
	Event CommandConnection(ByVal lTargetConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As Velvero.DALRADEXInterface.IMTMSCommand, ByRef oResponse As Velvero.DALRADEXInterface.IMTMSResponse) Implements Velvero.DALRADEXInterface.IServer.CommandConnection
	Event CommandConnectionNoResponse(ByVal lTargetConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As Velvero.DALRADEXInterface.IMTMSCommand) Implements Velvero.DALRADEXInterface.IServer.CommandConnectionNoResponse
	Event CommandApplication(ByVal iApplicationID As Integer, ByVal lSenderConnectionID As Long, ByRef oCommand As Velvero.DALRADEXInterface.IMTMSCommand, ByRef oResponse As Velvero.DALRADEXInterface.IMTMSResponse) Implements Velvero.DALRADEXInterface.IServer.CommandApplication

    Private Function List() As String() Implements Velvero.DALRADEXInterface.ISettings.List
        Return Setting.List()
    End Function

    ''' <summary>
    ''' The four names in the Select are matched without regard to case and answered by this class;
    ''' any other name goes to Setting.Read. On an exception the error is logged and Nothing is
    ''' returned.
    ''' </summary>
    Private Function Read(ByVal sSetting As String) As Object Implements Velvero.DALRADEXInterface.ISettings.Read
        Try
            Select Case LCase(sSetting)
                Case "shortname"
                    Return Log.ShortName
                Case "running"
                    Return bApplicationRunning
                Case "applicationid"
                    Return ApplicationID
                Case "stats"
                    ' Returns the server log's statistics string, with each entry prefixed by
                    ' "Log.".
                    Return Log.Stats.StatString("Log.")
            End Select
            Return Setting.Read(sSetting)
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Names are matched without regard to case. On an exception, such as a failed CBool or CInt
    ''' cast, the error is logged and False is returned.
    ''' </summary>
    Private Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements Velvero.DALRADEXInterface.ISettings.Write
        Try
            Select Case LCase(sSetting)
                Case "debugmode"
                    Setting.DebugMode = CBool(oValue)
                    ' Only the server log gets the debug flag; LogTunnel is left unchanged.
                    Log.DebugMode = CBool(oValue)
                Case "log"
                    Log.TargetLog = oValue
                    LogTunnel.TargetLog = oValue
                Case "applicationid"
                    ' Goes through the ApplicationID property rather than the field, so the log
                    ' short name changes with it.
                    ApplicationID = CInt(oValue)
                Case Else
                    ' Any other name returns whatever Setting.Write reports, instead of the True
                    ' below.
                    Return Setting.Write(sSetting, oValue)
            End Select
            Return True
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Return False
        End Try
    End Function

    Private Function ReadXML(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements Velvero.DALRADEXInterface.ISettings.ReadXML
        Return Velvero.DALRADEXTools.SettingBase.ReadXMLTo(oNodeSettings, Me)
    End Function

	''' <summary>
	''' Returns this object, so calls on the settings interface land on the private List, Read,
	''' Write and ReadXML above.
	''' </summary>
	Public ReadOnly Property Settings() As Velvero.DALRADEXInterface.ISettings Implements Velvero.DALRADEXInterface.IServer.Settings
		Get
			Return Me
		End Get
	End Property

	Public ReadOnly Property Stats() As Velvero.DALRADEXInterface.IStatBag Implements Velvero.DALRADEXInterface.IServer.Stats
		Get
			Return oStats
		End Get
	End Property

#End Region

    Private bStarted As Boolean

    Private WithEvents oServer As New Velvero.TCPTools.TCPServer
    Private WithEvents oTunnelEventSink As Tunnel

    Private arrTunnel As New Velvero.DALRADEXTools.SafeCollection

    Private lLastConnectionListTime As Long

    Public ReadOnly Property Name() As String Implements Velvero.DALRADEXInterface.IServer.Name
        Get
            If Setting.DebugMode Then
                Return sLongName & " (DebugMode)"
            Else
                Return sLongName
            End If
        End Get
    End Property

    ''' <summary>
    ''' The setter renames only the server log. 10008 gives "ServerTCPTunnel", and any other ID, for
    ''' example 10012, gives "ServerTCPTunnel.10012".
    ''' </summary>
    Public Property ApplicationID() As Integer Implements Velvero.DALRADEXInterface.IServer.ApplicationID
        Get
            Return Setting.ApplicationID
        End Get
        Set(ByVal iValue As Integer)
            Setting.ApplicationID = iValue
            If Setting.ApplicationID = iDefaultApplicationID Then
                Log.ShortName = sDefaultShortName
            Else
                Log.ShortName = "ServerTCPTunnel." & Setting.ApplicationID
            End If
        End Set
    End Property

    ''' <summary>
    ''' Pushes the listener settings into the TCPServer by name, then listens on ServerPort and
    ''' returns the result of StartListen. "Start" is logged even when listening fails.
    ''' </summary>
    Public Function ServerStart() As Boolean Implements Velvero.DALRADEXInterface.IServer.ServerStart
        Try
            bApplicationRunning = True

            oServer.Settings.Write("MaxClientCount", Setting.MaxClientCount)
			oServer.Settings.Write("PollDelayConnection", Setting.PollDelayConnection)
			oServer.Settings.Write("PollDelayReceive", Setting.PollDelayReceive)
			oServer.Settings.Write("CheckTimeouts", Setting.CheckTimeouts)
			oServer.Settings.Write("DebugMode", Setting.DebugMode)
			oServer.Settings.Write("ServerPort", Setting.ServerPort)
			oServer.Settings.Write("ServerIP", Setting.ServerIP)
			oServer.Settings.Write("ListenBacklog", Setting.ListenBacklog)
			oServer.Settings.Write("ConnectionTimeout", Setting.ConnectionTimeout)

            bApplicationRunning = oServer.StartListen(Setting.ServerPort)
            Log.Write("Start " & Name)
            Return bApplicationRunning
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clearing ThreadTimeout lets the sweep thread leave its loop after its current one-second
    ''' sleep; oServer.Quit then stops the listener.
    ''' </summary>
    Public Function ServerStop() As Boolean Implements Velvero.DALRADEXInterface.IServer.ServerStop
        Try
            bApplicationRunning = False
            ThreadTimeout = Nothing

            oServer.Quit()
            Log.Write("Stop " & Name)
            Return True
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Searches the tunnels one by one, comparing each client's ConnectionID. Returns Nothing when
    ''' no tunnel matches or when the search throws.
    ''' </summary>
    Private Function FindTunnel(ByVal lConnectionID As Long) As Tunnel
        Try
            For Each oTunnel As Tunnel In arrTunnel
                If oTunnel.Client.ConnectionID = lConnectionID Then
                    Return oTunnel
                End If
            Next
            Return Nothing
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Return Nothing
        End Try
    End Function

    Public Function IsConnection(ByVal lConnectionID As Long) As Boolean Implements Velvero.DALRADEXInterface.IServer.IsConnection
        Return Not FindTunnel(lConnectionID) Is Nothing
    End Function

    ''' <summary>
    ''' Callers must handle two failure values: Nothing when the connection ID has no tunnel, and
    ''' Status_FAILED when an exception is caught.
    ''' </summary>
    Public Function Command(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As Velvero.DALRADEXInterface.IMTMSCommand, Optional ByVal bReceiveReply As Boolean = True) As Velvero.DALRADEXInterface.IMTMSResponse Implements Velvero.DALRADEXInterface.IServer.Command
        Try
            Dim oTunnel As Tunnel = FindTunnel(lConnectionID)

            If oTunnel Is Nothing Then
                Return Nothing
            End If

            lActiveConnectionID = lConnectionID

            Return oTunnel.Command(lConnectionID, iApplicationID, oCommand, bReceiveReply)
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Return Velvero.DALRADEXInterface.DALRADEXResponse.Status_FAILED
        End Try
    End Function


#Region " Server Private Event "

    Private Sub oServer_Message(ByVal sMessage As String) Handles oServer.Message
        Log.Write(sMessage)
    End Sub
    ''' <summary>
    ''' A client with no remote IP is counted as dead and gets no tunnel and no ConnectionOpen.
    ''' Otherwise ConnectionOpen is raised first, then the counters are updated and the tunnel is
    ''' built and stored.
    ''' </summary>
    Private Sub oServer_ClientConnected(ByVal oTCP As Velvero.TCPTools.TCPClient) Handles oServer.ClientConnected
        Try

            If oTCP.RemoteIP Is Nothing OrElse oTCP.RemoteIP.Length <= 0 Then
                oStats.ConnectionsDead += 1
                Log.Write("ConnectionDead")
                Exit Sub
            End If


            RaiseEvent ConnectionOpen(Setting.NotifyConnectionId & oTCP.RemoteIP & ":" & CStr(oTCP.RemotePort), oTCP.ConnectionID)

            oStats.Connections += 1
            oStats.ConnectionsActive += 1
            Log.Write("ConnectionOpen " & oTCP.RemoteIP & ":" & CStr(oTCP.RemotePort), oTCP.ConnectionID)


            Dim oTunnel As New Tunnel(Nothing)
            ' Every tunnel shares the one LogTunnel writer, so the "log" setting reaches all
            ' tunnels at once.
            oTunnel.Log = LogTunnel

            ' Handlers are attached to each tunnel individually, so events from every tunnel pass
            ' through the two relay methods at the end of the class.
            AddHandler oTunnel.CommandApplication, AddressOf oTunnelEventSink_CommandApplication
            AddHandler oTunnel.CommandConnection, AddressOf oTunnelEventSink_CommandConnection
            ' The client is given once the events are wired, so that its first packet finds them.
            oTunnel.Client = oTCP

            arrTunnel.Add(oTunnel)

            ' The sweep thread starts only once, on the first accepted client, not in ServerStart.
            If Not bStarted Then
                ThreadTimeout = New Thread(AddressOf ThreadCheckTimeouts)
                ThreadTimeout.Start()
                bStarted = True
            End If
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' ConnectionClose is raised and ConnectionsActive is decremented before the lookup, so both
    ''' happen even when no tunnel is found, for example after the sweep thread has already removed
    ''' it.
    ''' </summary>
    Private Sub oServer_ClientClosed(ByVal oTCP As Velvero.TCPTools.TCPClient) Handles oServer.ClientClosed
        Try

            RaiseEvent ConnectionClose(Setting.NotifyConnectionId & oTCP.RemoteIP & ":" & CStr(oTCP.RemotePort), oTCP.ConnectionID)

            oStats.ConnectionsActive -= 1

            Dim oTunnel As Tunnel = FindTunnel(oTCP.ConnectionID)
            If oTunnel Is Nothing Then
                Log.Write("ConnectionClose " & oTCP.RemoteIP & ":" & CStr(oTCP.RemotePort) & " failed", oTCP.ConnectionID)
                Exit Sub
            End If

            arrTunnel.Remove(oTunnel)
            Log.Write("ConnectionClose " & oTCP.RemoteIP & ":" & CStr(oTCP.RemotePort), oTCP.ConnectionID)

        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub
    Private Sub oServer_ClientConnectionAccept(ByVal oTCP As Velvero.TCPTools.TCPClient, ByRef bAccept As Boolean) Handles oServer.ClientConnectionAccept

    End Sub 'Accept Connection
    ''' <summary>
    ''' Resets the client's timeout to ClientTimeout (5000 ms by default), then sends it a
    ''' LinkControl packet with ACUFrame off and counts it in LinkControlSend.
    ''' </summary>
    Private Sub oServer_ClientTimeout(ByVal oTCP As Velvero.TCPTools.TCPClient) Handles oServer.ClientTimeout
        Try
            oTCP.TimeOut = Setting.ClientTimeout
            Dim oLinkControl As New ManCommand
            oLinkControl.PacketType = ManCommand.ePacketType.LinkControl
            oLinkControl.ACUFrame = False
            oTCP.Send(oLinkControl.PacketGet)
            oStats.LinkControlSend += 1
            Log.Debug("ClientTimeout", oTCP.ConnectionID)
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Runs until ServerStop clears ThreadTimeout: counts each check and drops the tunnels whose
    ''' connection has closed.
    ''' </summary>
    Private Sub ThreadCheckTimeouts()
        ' The identity test against ThreadTimeout also ends any sweep thread that has been
        ' replaced, not only one whose reference was cleared.
        Do While Thread.CurrentThread Is ThreadTimeout
            Try
                oStats.CheckTimeouts += 1
                ' A tunnel is dropped here as soon as its client reports that it is not connected,
                ' which covers clients that ClientClosed did not remove.
                For Each oTunnel As Tunnel In arrTunnel
                    If Not oTunnel.Client.IsConnected Then
                        arrTunnel.Remove(oTunnel)
                        Log.Write("Tunnel removed", oTunnel.Client.ConnectionID)
                    End If
                Next
            Catch
                Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
            End Try
            ' Because of this pause, a closed tunnel can stay in the collection for up to about a
            ' second before the next pass.
            Thread.Sleep(1000)
        Loop
    End Sub

#End Region

    Public Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean

    End Function

    ''' <summary>
    ''' Passes tunnel events on unchanged; oResponse is ByRef at each step, so a response set by the
    ''' outer handler reaches the tunnel that raised the event.
    ''' </summary>
    Private Sub oTunnelEventSink_CommandApplication(ByVal iApplicationID As Integer, ByVal lSenderConnectionID As Long, ByVal oCommand As Velvero.DALRADEXInterface.IMTMSCommand, ByRef oResponse As Velvero.DALRADEXInterface.IMTMSResponse) Handles oTunnelEventSink.CommandApplication
        RaiseEvent CommandApplication(iApplicationID, lSenderConnectionID, oCommand, oResponse)
    End Sub
    Private Sub oTunnelEventSink_CommandConnection(ByVal lTargetConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As Velvero.DALRADEXInterface.IMTMSCommand, ByRef oResponse As Velvero.DALRADEXInterface.IMTMSResponse) Handles oTunnelEventSink.CommandConnection
        RaiseEvent CommandConnection(lTargetConnectionID, iApplicationID, oCommand, oResponse)
    End Sub
End Class
