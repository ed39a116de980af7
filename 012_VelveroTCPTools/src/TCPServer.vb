Imports System.Threading
Imports System.Net.Sockets
Imports System.Net
Imports System.Xml
Imports System.Convert

Imports Velvero.DALRADEXInterface
Imports Velvero.DALRADEXTools

Partial Public Class TCPServer
    Implements ISettingsProvider
    ''' <summary>
    ''' The Handles routines below fire only for the client currently held in this field, not for
    ''' every client in arrTCPClient.
    ''' </summary>
    Private WithEvents oClientEventSink As TCPClient


    ' Public Events
    ''' <summary>
    ''' A client timed out when the connection was idle for too long.
    ''' </summary>
    ''' <param name="oTCP">The timed out client object.</param>
    Public Event ClientTimeout(ByRef oTCP As TCPClient)
    ''' <summary>
    ''' A client connected to the server.
    ''' </summary>
    ''' <param name="oTCP">The connected client object.</param>
    Public Event ClientConnected(ByRef oTCP As TCPClient)
    ''' <summary>
    ''' A server log message.
    ''' </summary>
    ''' <param name="sMessage">The log message.</param>
    Public Event Message(ByVal sMessage As String)
    ''' <summary>
    ''' A client connection was closed.
    ''' </summary>
    ''' <param name="oTCP">The closed client object.</param>
    Public Event ClientClosed(ByRef oTCP As TCPClient)
    ''' <summary>
    ''' A client is trying to connect to the server. Set bAccept=false to decline the connection.
    ''' </summary>
    ''' <param name="oTCP">The connecting client object.</param>
    ''' <param name="bAccept">True on accept (default), false on decline.</param>
    Public Event ClientConnectionAccept(ByRef oTCP As TCPClient, ByRef bAccept As Boolean)
    ''' <summary>
    ''' Data was received from a client.
    ''' </summary>
    ''' <param name="oTCP">The client object.</param>
    ''' <param name="iBytes">Number of bytes received.</param>
    Public Event ClientReceived(ByRef oTCP As TCPClient, ByVal iBytes As Integer)
    ''' <summary>
    ''' A packet of data.
    ''' </summary>
    ''' <param name="sPacket">The binary array containing the data of the packet.</param>
    Public Event Packet(ByVal sPacket() As Byte)

    ' Private Vars
    Private oServerSocket As Socket                             ' Server socket
    ''' <summary>
    ''' This starts True, so the server counts as stopped until StartListen clears it.
    ''' </summary>
    Private bQuit As Boolean = True                             ' Quit flag
    Private arrTCPClient As New SafeCollection                  ' Client  sockets
    Private Setting As New SettingsPrivate                      ' Module settings
    Private oLog As ILog


#Region "Module Settings"

    Private Class SettingsPrivate
        Implements ISettings

        Protected Friend CheckTimeouts As Boolean = True            ' Should the client connections timeout if idle
        Protected Friend ClientReceiveEcho As Boolean = False       ' Should the client receive an echo when sending
        Protected Friend DebugMode As Boolean = False               ' Service debugging messages is boolean
        Protected Friend PollDelayConnection As Integer = 100       ' Wait a little longer to increase responses in polling
        Protected Friend PollDelayReceive As Integer = 100          ' Wait a little longer to increase responses in polling
        Protected Friend ServerPort As Integer = 7777               ' The port to listen on
        Protected Friend ServerIP As String                         ' The IP to listen on
        Protected Friend ConnectionTimeout As Integer = 1200        ' After how many seconds should a connection time out
        Protected Friend ListenBacklog As Integer = 100             ' Maximum length of the pending connections queue
        Protected Friend MaxClientCount As Integer = 100            ' Maximum number of clients to accept

        Public Function List() As String() Implements ISettings.List
            ' Nine entries, indices 0 through 8. DebugMode is not listed here and Read cannot
            ' return it, but Write and ReadXML can still set it.
            Dim s(8) As String
            s(0) = "CheckTimeouts"
            s(1) = "ConnectionTimeout"
            s(2) = "ClientReceiveEcho"
            s(3) = "MaxClientCount"
            s(4) = "PollDelayConnection"
            s(5) = "PollDelayReceive"
            s(6) = "ServerPort"
            s(7) = "ServerIP"
            s(8) = "ListenBacklog"
            Return s
        End Function
        Public Function Read(ByVal sSetting As String) As Object Implements ISettings.Read
            Try
                ' Names are matched case-insensitively, so "ServerPort" and "serverport" are the
                ' same setting. An unknown name returns Nothing.
                Select Case LCase(sSetting)
                    Case "checktimeouts"
                        Return CheckTimeouts
                    Case "connectiontimeout"
                        Return ConnectionTimeout
                    Case "clientreceiveecho"
                        Return ClientReceiveEcho
                    Case "maxclientcount"
                        Return MaxClientCount
                    Case "polldelayconnection"
                        Return PollDelayConnection
                    Case "polldelayreceive"
                        Return PollDelayReceive
                    Case "serverport"
                        Return ServerPort
                    Case "serverip"
                        Return ServerIP
                    Case "listenbacklog"
                        Return ListenBacklog
                    Case Else
                        Return Nothing
                End Select
            Catch
                Return Nothing
            End Try
        End Function
        Public Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
            Try
                Select Case LCase(sSetting)
                    Case "checktimeouts"
                        ' Each assignment converts the Object at run time. A value that cannot
                        ' convert, such as "abc" for an Integer, throws, and the Catch turns that
                        ' into False, so the field keeps its old value.
                        CheckTimeouts = oValue
                    Case "connectiontimeout"
                        ConnectionTimeout = oValue
                    Case "clientreceiveecho"
                        ClientReceiveEcho = oValue
                    Case "debugmode"
                        DebugMode = oValue
                    Case "maxclientcount"
                        MaxClientCount = oValue
                    Case "polldelayconnection"
                        PollDelayConnection = oValue
                    Case "polldelayreceive"
                        PollDelayReceive = oValue
                    Case "serverport"
                        ServerPort = oValue
                    Case "serverip"
                        ServerIP = oValue
                    Case "listenbacklog"
                        ListenBacklog = oValue
                    Case Else
                        Return False
                End Select
                Return True
            Catch
                Return False
            End Try
        End Function
        Public Function ReadXML(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements ISettings.ReadXML
            Try
                Dim oNode As XmlNode
                Dim oAttrib As XmlAttribute
                Dim sName As String
                Dim sValue As String
                ' Only child elements named "setting" count, in any letter case. For example,
                ' <setting setting="ServerPort" value="8080"/> writes 8080 to ServerPort. Other
                ' nodes and attributes are ignored.
                For Each oNode In oNodeSettings.ChildNodes
                    If LCase(oNode.Name) = "setting" Then
                        sName = ""
                        ' With no "value" attribute, the empty string is written. That fails for
                        ' Boolean and Integer settings, and for ServerIP it means every interface.
                        sValue = ""
                        For Each oAttrib In oNode.Attributes
                            Select Case LCase(oAttrib.Name)
                                Case "setting"
                                    sName = oAttrib.Value
                                Case "value"
                                    sValue = oAttrib.Value
                            End Select
                        Next
                        If sName <> "" Then
                            ' The result of Write is ignored, so one bad entry does not stop the
                            ' rest. The function returns True even if some entries were rejected.
                            Me.Write(sName, sValue)
                        End If
                    End If
                Next
                Return True
            Catch
                Return False
            End Try
        End Function
    End Class

#End Region


#Region "Private Functions"

    ''' <summary>
    ''' DebugMode defaults to False and can only be changed through Write or ReadXML.
    ''' </summary>
    Private Sub LogDebug(ByVal sMessage As String)
        If Setting.DebugMode = True Then LogWrite(sMessage)
    End Sub
    Private Sub LogWrite(ByVal sMessage As String)
        RaiseEvent Message(sMessage)
    End Sub
    Private Sub LogError(ByVal sMessage As String, Optional ByVal iConnectionID As Integer = 0)
        RaiseEvent Message(sMessage)
    End Sub
    ''' <summary>
    ''' Call this only from a Catch block, where Err describes the caught exception. Erl is 0 unless
    ''' the code has line numbers.
    ''' </summary>
    Private Sub LogAppError(ByVal sFunction As String, Optional ByVal sMessage As String = "", Optional ByVal iConnectionID As Integer = 0)
        Dim sBuffer As String
        sBuffer = "APPLICATION ERROR" & vbNewLine
        sBuffer = sBuffer & "Number       " & Err.Number & vbNewLine
        sBuffer = sBuffer & "Description  " & Err.Description & vbNewLine
        sBuffer = sBuffer & "Source       " & Err.Source & vbNewLine
        sBuffer = sBuffer & "Function     TCPTools.TCPServer." & sFunction & vbNewLine
        sBuffer = sBuffer & "Erl          " & Err.Erl & vbNewLine
        sBuffer = sBuffer & "LastDLLError " & Err.LastDllError & vbNewLine
        sBuffer = sBuffer & "Message      " & sMessage & vbNewLine
        RaiseEvent Message(sBuffer)
    End Sub

#End Region


#Region "Module Functions"

    ''' <summary>
    ''' Returns the first client with a matching ID. It returns Nothing when there is no match or
    ''' when the search throws.
    ''' </summary>
    Public Function GetClientByConnectionID(ByVal lConnectionID As Long) As TCPClient
        Try
            If arrTCPClient Is Nothing Then Return Nothing
            Dim x As TCPClient
            For Each X In arrTCPClient
                If X.ConnectionID = lConnectionID Then Return X
            Next
            Return Nothing
        Catch
            Call LogAppError("GetClientByConnectionID")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each client is told to quit before bQuit is set.
    ''' </summary>
    Public Function Quit() As Boolean
        Try
            With arrTCPClient
                Dim oTCP As TCPClient
                For Each oTCP In arrTCPClient
                    oTCP.Quit()
                Next
            End With
            bQuit = True
            Return True
        Catch
            Call LogAppError("Quit")
            Return False
        End Try
    End Function


    Public Function StartListen(ByVal iPort As Integer) As Boolean
        Try
            ' Set variables
            Setting.ServerPort = iPort
            bQuit = False
            ' Create socket in INET mode
            oServerSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            ' Should we bind to a specific IP?
            If Setting.ServerIP Is Nothing OrElse Setting.ServerIP = "" Then
                ' Address 0 is IPAddress.Any, so an empty or missing ServerIP listens on all
                ' interfaces.
                oServerSocket.Bind(New IPEndPoint(0, Setting.ServerPort))
            Else
                ' IPAddress.Parse throws on a malformed address. The Catch then logs it and
                ' StartListen returns False.
                oServerSocket.Bind(New IPEndPoint(IPAddress.Parse(Setting.ServerIP), Setting.ServerPort))
            End If
            ' Start listening on the socket
            oServerSocket.Listen(Setting.ListenBacklog)
            ' Create thread for the server
            Dim oThread As New Thread(AddressOf ThreadListen)
            oThread.Name = "Listen"
            ' A foreground thread keeps the process alive while the server listens.
            oThread.IsBackground = False
            oThread.Start()
            ' Create a thread for the client timeouts
            If Setting.CheckTimeouts Then
                Dim oTimeoutThread As New Thread(AddressOf ThreadCheckTimeouts)
                oTimeoutThread.Name = "Check Timeouts"
                ' This thread is not marked as background, so it is also a foreground thread.
                oTimeoutThread.Start()
            End If
            ' Done
            Return True
        Catch
            Call LogAppError("StartListen")
            Return False
        End Try
    End Function

#End Region


#Region "TCP Client Management"

    Private Sub oClientEventSink_Closed(ByRef oSender As TCPClient) Handles oClientEventSink.Closed
        Try
            ' ClientClosed is raised before removal, so handlers can still find the client through
            ' GetClientByConnectionID.
            RaiseEvent ClientClosed(oSender)
            arrTCPClient.Remove(oSender)
        Catch
            Call LogAppError("oClientEventSink_Closed")
        End Try
    End Sub
    Private Sub oClientEventSink_Connected(ByRef oSender As TCPClient) Handles oClientEventSink.Connected
    End Sub
    Private Sub oClientEventSink_Received(ByRef oSender As TCPClient, ByVal iBytes As Integer) Handles oClientEventSink.Received
        Try
            RaiseEvent ClientReceived(oSender, iBytes)
        Catch
            Call LogAppError("oClientEventSink_Received")
        End Try
    End Sub
    Private Sub oClientEventSink_Message(ByRef oSender As TCPClient, ByVal sMessage As String) Handles oClientEventSink.Message
        Try
            RaiseEvent Message(sMessage)
        Catch
            Call LogAppError("oClientEventSink_Message")
        End Try
    End Sub

#End Region

#Region "ISettingsProvider"

    Public ReadOnly Property Settings As ISettings Implements ISettingsProvider.Settings
        Get
            ' This returns the live settings object, so writes through it change this server.
            ' ServerIP and ListenBacklog only take effect on the next StartListen.
            Return Setting
        End Get
    End Property

#End Region


End Class
