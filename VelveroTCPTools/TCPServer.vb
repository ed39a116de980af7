' Runs an IPv4 TCP listening server that accepts connections asynchronously, wraps each in a
' TCPClient, and tracks it only after it passes access, capacity and connection-ID checks.
' StartListen binds, listens and posts the first BeginAccept; Listen_Callback re-arms accept on
' every completion and vets the new connection; Quit shuts down clients, the optional thread pool
' and the listener, in that order. Client Closed, Message and Received events are forwarded as
' server events, and Closed also drops the client from arrTCPClient. Settings are exposed through
' ISettings on the server itself, and accept-path counters through IStatProvider.
Option Strict On
Imports System.Net.Sockets
Partial Public Class TCPServer
    Implements DALRADEXInterface.ISettingsProvider, DALRADEXInterface.ISettings _
    , DALRADEXInterface.IStatProvider

#Region "Settings"
    ''' <summary>
    ''' Values are read at two times: ServerIP, ListenBacklog, ThreadPool and CheckTimeouts once per
    ''' StartListen, and DebugMode, ConnectionTimeout and MaxClientCount for each accepted
    ''' connection, so changes to the latter apply to later clients without a restart.
    ''' </summary>
    Private Class SettingsPrivate
        Inherits DALRADEXTools.SettingBase

        Protected Friend CheckTimeouts As Boolean = True
        Protected Friend DebugMode As Boolean = False
        ''' <summary>
        ''' Overwritten by the argument of StartListen before binding.
        ''' </summary>
        Protected Friend ServerPort As Integer = 7777
        ''' <summary>
        ''' Nothing or an empty string binds to every local IPv4 address; otherwise it must parse as
        ''' an IP address, or StartListen fails.
        ''' </summary>
        Protected Friend ServerIP As String
        ''' <summary>
        ''' Copied onto each new TCPClient's ConnectionTimeout before its socket is attached.
        ''' </summary>
        Protected Friend ConnectionTimeout As Integer = 1200 'timeout joka tarkistetaan threadissa
        Protected Friend ListenBacklog As Integer = 100
        ''' <summary>
        ''' Zero or less disables the limit. With 100, a connection arriving while 100 clients are
        ''' tracked is refused because 100 &gt;= 100.
        ''' </summary>
        Protected Friend MaxClientCount As Integer = 100
        ''' <summary>
        ''' 0 means no thread pool. A positive value is passed to the DALRADEXTools.ThreadPool
        ''' constructor.
        ''' </summary>
        Protected Friend ThreadPool As Integer = 0 'Käytetäänkö thread pools
    End Class
#End Region
#Region "Statistics"
    ''' <summary>
    ''' The ThreadListen counters each mark one outcome of Listen_Callback; a connection that is
    ''' fully accepted adds one to ThreadListenSocket, ThreadListenSocketOK and
    ''' ThreadListenNewConnection.
    ''' </summary>
    Private Class StatsPrivate
        Inherits DALRADEXTools.StatBagBase

        Protected Friend CheckTimeouts As Long

        Protected Friend CheckTimeoutsClientTimeout As Long
        Protected Friend CheckTimeoutsCleanDeadConnection As Long

        Protected Friend ThreadListenNullSocket As Long 'Listen thread AcceptSocket() returned nothing
        Protected Friend ThreadListenDisconnected As Long 'Listen thread AcceptSocket() returned disconnected socket
        Protected Friend ThreadListenSocket As Long 'Kuinka monta kertaa Listen thread lähetett TCPClient.Socket kutsun
        Protected Friend ThreadListenSocketFailed As Long 'Kuinka monta kertaa Listen thread TCPClient.Socket epäonnistui
        Protected Friend ThreadListenSocketOK As Long 'Kuinka monta kertaa Listen thread onnistui
        Protected Friend ThreadListenNewConnection As Long
        Protected Friend ThreadListenNoConnectionID As Long
        Protected Friend ThreadListenPoolFull As Long
        Protected Friend ThreadListenAccessDenied As Long
    End Class
#End Region

#Region "Properties Private"
        Private WithEvents oClientEventSink As TCPClient

        Private oServerSocket As System.Net.Sockets.Socket
        ''' <summary>
        ''' StartListen sets this False; Quit and a failed StartListen set it True.
        ''' </summary>
        Private bQuit As Boolean = True

        ''' <summary>
        ''' Holds only clients that passed every check in Listen_Callback; the Closed handler
        ''' removes them.
        ''' </summary>
        Private arrTCPClient As New DALRADEXTools.SafeCollection

        Private oThreadPool As DALRADEXTools.ThreadPool

        Private Setting As New SettingsPrivate
        Private oStats As New StatsPrivate

        ''' <summary>
        ''' One delegate is reused for every BeginAccept rather than a new one being built per
        ''' connection.
        ''' </summary>
        Private ReadOnly CallBackListen As New AsyncCallback(AddressOf Listen_Callback)
#End Region

#Region "Events"
        Public Event ClientTimeout(ByVal oTCP As TCPClient)
        Public Event ClientClosed(ByVal oTCP As TCPClient)
        Public Event Message(ByVal sMessage As String)
        Public Event Packet(ByVal sPacket As Byte())
        Public Event ClientReceived(ByVal oTCP As TCPClient, ByVal iBytes As Integer)
        ''' <summary>
        ''' bAccept starts True; any handler that sets it False refuses the connection, which is
        ''' then quit without being tracked.
        ''' </summary>
        Public Event ClientConnectionAccept(ByVal oTCP As TCPClient, ByRef bAccept As Boolean)
        Public Event ClientConnected(ByVal oTCP As TCPClient)
#End Region

#Region "Settings"
        Protected Function SettingList() As String() Implements DALRADEXInterface.ISettings.List
            Return Setting.List
        End Function

        Protected Function SettingRead(ByVal sSetting As String) As Object Implements DALRADEXInterface.ISettings.Read
            Try
                ' The key match ignores case, so "Stats" and "STATS" both return the live report
                ' instead of a stored setting. Any exception yields Nothing.
                Select Case LCase(sSetting)
                    Case "stats"
                        Return Stats2String()
                    Case Else
                        Return Setting.Read(sSetting)
                End Select
            Catch
                Return Nothing
            End Try
        End Function

        Private Function SettingWrite(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements DALRADEXInterface.ISettings.Write
            Try
                ' Every key, "stats" included, goes to the settings object; an exception yields
                ' False.
                Select Case LCase(sSetting)
                    Case Else
                        Return Setting.Write(sSetting, oValue)
                End Select
            Catch
                Return False
            End Try
        End Function

        Private Function SettingReadXML(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements DALRADEXInterface.ISettings.ReadXML
            ' Passes this object rather than Setting, so the reader works through this class's
            ' ISettings members.
            Return DALRADEXTools.SettingBase.ReadXMLTo(oNodeSettings, Me)
        End Function

        Public ReadOnly Property Settings() As DALRADEXInterface.ISettings Implements DALRADEXInterface.ISettingsProvider.Settings
            Get
                ' The server is its own ISettings, so callers always reach the "stats" key
                ' handling in SettingRead.
                Return Me
            End Get
        End Property
#End Region

#Region "Stats"
        Public ReadOnly Property Stats() As DALRADEXInterface.IStatBag Implements DALRADEXInterface.IStatProvider.Stats
            Get
                ' Returns the live counter object, so readers see values as Listen_Callback
                ' updates them.
                Return oStats
            End Get
        End Property

        ''' <summary>
        ''' Builds a text report, with a pool section only while a pool exists, followed by one line
        ''' per tracked client. If an error occurs, the report built so far is still returned.
        ''' </summary>
        Private Function Stats2String() As String
            Dim s As String = ""
            Try
                If Not oThreadPool Is Nothing Then
                    s &= "ThreadPool(" & CStr(oThreadPool.MaxFree) & "):" & vbCrLf
                    s &= "Used=" & CStr(oThreadPool.ThreadUsed) & vbCrLf
                    s &= "Created=" & CStr(oThreadPool.ThreadCreated) & vbCrLf
                    s &= "Free=" & CStr(oThreadPool.FreeLen) & vbCrLf
                    s &= vbCrLf
                End If

                ' The header shows tracked clients against the limit, e.g. "TCPClients(3/100):".
                s &= "TCPClients(" & CStr(arrTCPClient.Count) & "/" & CStr(Setting.MaxClientCount) & "):" & vbCrLf
                Dim oTCP As TCPClient
                Dim ss As String
                For Each oTCP In arrTCPClient
                    ' Each row gives connection ID, remote IP and port, bytes sent and received,
                    ' the three timestamps and the receive-buffer length, formatted through the
                    ' GeneralConvert helpers.
                    ss = DALRADEXTools.GeneralConvert.TeeLoppuSpace(CStr(oTCP.ConnectionID), 8) & " " _
                     & DALRADEXTools.GeneralConvert.TeeEtuMerkki(oTCP.RemoteIP, " ", 15) & ":" _
                     & DALRADEXTools.GeneralConvert.TeeLoppuSpace(CStr(oTCP.RemotePort), 5)

                    ss &= " " & DALRADEXTools.GeneralConvert.TeeEtuMerkki(CStr(oTCP.TotalSend), " ", 7)
                    ss &= " " & DALRADEXTools.GeneralConvert.TeeEtuMerkki(CStr(oTCP.TotalReceived), " ", 7)

                    ss &= " " & CStr(oTCP.LastConnect) & " " & CStr(oTCP.LastSend) & " " & CStr(oTCP.LastReceive) _
                     & " " & CStr(oTCP.ReceiveBufferLen)
                    s &= ss & vbCrLf
                Next oTCP

                Return s
            Catch
                LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return s
            End Try
        End Function
#End Region

#Region "LogWrite"
        Private Sub LogWrite(ByVal sMessage As String)
            ' Messages leave the server only through the Message event; with no handler attached,
            ' they are dropped.
            RaiseEvent Message(sMessage)
        End Sub
#End Region
#Region "LogError"
        Private Sub LogError(ByVal sMessage As String)
            RaiseEvent Message(sMessage)
        End Sub
#End Region

#Region "LogAppError"
        Private Sub LogAppError(ByVal sFunction As String)
            ' Reads the Err object, which Visual Basic fills from the exception caught by the
            ' enclosing Catch, so it is called only from Catch blocks.
            Dim s As String = "APPLICATION ERROR" & vbCrLf
            s &= "Number       " & CStr(Err.Number) & vbCrLf
            s &= "Description  " & Err.Description & vbCrLf
            s &= "Source       " & Err.Source & vbCrLf
            s &= "Function     TCPTools.TCPServer." & sFunction & vbCrLf
            s &= "Erl          " & CStr(Err.Erl) & vbCrLf
            s &= "LastDLLError " & CStr(Err.LastDllError) & vbCrLf
            RaiseEvent Message(s)
        End Sub
#End Region

#Region "GetClientByConnectionID"
        ''' <summary>
        ''' Linear scan that returns the first tracked client with the given ID. It returns Nothing
        ''' when none matches or on error.
        ''' </summary>
        Public Function GetClientByConnectionID(ByVal lConnectionID As Long) As TCPClient
            Try
                If arrTCPClient Is Nothing Then Return Nothing
                Dim oTCP As TCPClient
                For Each oTCP In arrTCPClient
                    If oTCP.ConnectionID = lConnectionID Then Return oTCP
                Next oTCP

                Return Nothing
            Catch
                LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return Nothing
            End Try
        End Function
#End Region

#Region "Quit()"
        Public Function Quit() As Boolean
            Try
                Dim oTCP As TCPClient
                ' Clients are quit before the listener closes; arrTCPClient itself is emptied only
                ' as their Closed events arrive.
                For Each oTCP In arrTCPClient
                    oTCP.Quit()
                Next oTCP

                If Not oThreadPool Is Nothing Then
                    oThreadPool.Quit()
                    oThreadPool = Nothing
                End If

                ' If StartListen never ran, oServerSocket is Nothing, Close throws, and Quit
                ' returns False after logging, with clients and pool already shut down.
                oServerSocket.Close()

                bQuit = True
                Return True
            Catch
                LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return False
            End Try
        End Function
#End Region

#Region "Listen_Callback()"
        Private Sub Listen_Callback(ByVal oResult As IAsyncResult)
            Try
                Dim oSocket As Net.Sockets.Socket = CType(oResult.AsyncState, Net.Sockets.Socket)
                ' A non-positive handle is taken to mean the listener was closed. The callback
                ' then clears oServerSocket and returns without re-arming accept, which ends
                ' listening.
                If oSocket.Handle.ToInt32 <= 0 Then
                    oServerSocket = Nothing
                    LogError("Listen socket closed")
                    Return
                End If

                ' The next BeginAccept is posted right after EndAccept and before this connection
                ' is vetted, so one slow ClientConnectionAccept handler does not hold up later
                ' clients. Because of that, this callback can run on several threads at once. A
                ' client that resets before it is accepted leaves oNew Nothing.
                Dim oNew As Net.Sockets.Socket = Nothing
                Try
                    oNew = oSocket.EndAccept(oResult)
                Catch ex As SocketException
                End Try
                'Start listening for new async connection
                oSocket.BeginAccept(CallBackListen, oSocket)

                ' A reset before accept gives Nothing, and a peer that is already gone gives a
                ' socket that is not connected. Both are only counted, with no TCPClient built.
                If oNew Is Nothing Then
                    oStats.ThreadListenNullSocket += 1
                    Return
                ElseIf Not oNew.Connected Then
                    oStats.ThreadListenDisconnected += 1
                    Return
                End If

                ' Pool, name and timeout are set before the socket is attached so the client
                ' starts with them.
                Dim oTCP As New TCPClient
                'Add client to pool
                oTCP.ThreadPool = oThreadPool
                oTCP.Name = "Server"
                oTCP.ConnectionTimeout = Setting.ConnectionTimeout

                oStats.ThreadListenSocket += 1
                ' A failed attach is quit at once and never raises any server event.
                If oTCP.Socket(oNew) = False Then
                    oStats.ThreadListenSocketFailed += 1
                    oTCP.Quit()
                    Return
                End If
                oStats.ThreadListenSocketOK += 1

                'Debug mode
                oTCP.DebugMode = Setting.DebugMode

                'Oikeus yhdistää asiakkaan
                Dim bAccess As Boolean = True
                RaiseEvent ClientConnectionAccept(oTCP, bAccess)
                'Tarkista yhteyden ottovaatimukset
                If Not bAccess Then
                    oStats.ThreadListenAccessDenied += 1
                    LogWrite("Client access denied " & oTCP.RemoteIP & ":" & CStr(oTCP.RemotePort))
                    oTCP.Quit()
                    Return
                ElseIf Setting.MaxClientCount > 0 AndAlso arrTCPClient.Count >= Setting.MaxClientCount Then
                    oStats.ThreadListenPoolFull += 1
                    LogWrite("Client pool full(" & CStr(Setting.MaxClientCount) & ")")
                    oTCP.Quit()
                    Return
                End If
                oStats.ThreadListenNewConnection += 1

                ' Closed and Message are wired before ClientConnected is raised, so a close or
                ' message during those handlers is already forwarded.
                AddHandler oTCP.Closed, AddressOf oClientEventSink_Closed
                AddHandler oTCP.Message, AddressOf oClientEventSink_Message

                'Client connection established
                RaiseEvent ClientConnected(oTCP)

                ' Received is wired only after ClientConnected handlers return, so ClientReceived
                ' never reaches the host before ClientConnected.
                AddHandler oTCP.Received, AddressOf oClientEventSink_Received

                ' Only clients whose ConnectionID is positive after the ClientConnected handlers
                ' run are tracked; GetClientByConnectionID depends on these IDs.
                If oTCP.ConnectionID <= 0 Then
                    oStats.ThreadListenNoConnectionID += 1
                    LogWrite("Client ConnectionID not assigned")
                    oTCP.Quit()
                    Return
                End If

                ' Tracking happens last, so a client rejected at any earlier step never appears in
                ' arrTCPClient or in the stats report.
                arrTCPClient.Add(oTCP)
            Catch
                LogAppError("Listen_Callback")
            End Try
        End Sub
#End Region

#Region "StartListen()"
        Public Function StartListen(ByVal iPort As Integer) As Boolean
            Try
                Setting.ServerPort = iPort 'bind port
                bQuit = False

                'This application is using AddressFamily.InterNetwork addresses.
                'We are only interested in communicating with TCP Ports, so there is no need to support other Socket Types. The SocketType.Stream is used for this purpose.
                'The ProtocolType.Tcp (encapsulated within the SocketType.Stream), is the protocol used to communicate across the network. We are only using one ProtocolType to demonstrate some of the basics of Sockets.
                oServerSocket = New Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

                If Setting.ServerIP Is Nothing OrElse Setting.ServerIP = "" Then
                    ' An address of 0 is IPAddress.Any, which listens on every local IPv4
                    ' interface.
                    oServerSocket.Bind(New System.Net.IPEndPoint(0, Setting.ServerPort))
                Else
                    oServerSocket.Bind(New System.Net.IPEndPoint(System.Net.IPAddress.Parse(Setting.ServerIP), Setting.ServerPort))
                End If
                ' ListenBacklog, 100 by default, caps connections queued by the operating system
                ' before BeginAccept takes them.
                oServerSocket.Listen(Setting.ListenBacklog)

                ' The pool is built only once, before the first client is accepted. Quit sets it
                ' to Nothing, so a later StartListen builds a fresh one.
                If oThreadPool Is Nothing AndAlso Setting.ThreadPool > 0 Then
                    ' Setting.ThreadPool = 8 builds a pool with 8 passed to its constructor; 0
                    ' leaves oThreadPool Nothing, and clients get Nothing as their pool.
                    oThreadPool = New DALRADEXTools.ThreadPool(Setting.ThreadPool)
                End If

                'The Socket is no longer the active connection. Instead, the WorkSocket. The AcceptedCallback must be supplied as well as the Server Socket
                oServerSocket.BeginAccept(CallBackListen, oServerSocket)
                ' Logs MaxClientCount as configured, even when it is zero or less and so sets no
                ' limit.
                LogWrite("SERVER WAIT for " & CStr(Setting.MaxClientCount) & " clients")

                'Käynnistä thread timeoutien checkausta varten (aikaisemmin onclientconnection eventissä)
                If Setting.CheckTimeouts Then
                    'VT yhteyden avaa thread
                    Dim oThread As New Threading.Thread(AddressOf ThreadCheckTimeouts)
                    oThread.Name = "Check Timeouts"
                    ' Each successful call with CheckTimeouts set starts another such thread.
                    oThread.Start()
                End If

                Return True
            Catch
                LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
                ' Any failure, such as a port in use or an unparsable ServerIP, closes the
                ' half-built socket and restores bQuit before returning False.
                If oServerSocket IsNot Nothing Then oServerSocket.Close()
                bQuit = True
                Return False
            End Try
        End Function
#End Region

#Region "oClient_Event Subs"
        ''' <summary>
        ''' ClientClosed is raised before removal, so handlers can still find the client with
        ''' GetClientByConnectionID.
        ''' </summary>
        Private Sub oClientEventSink_Closed(ByVal oSender As TCPClient) Handles oClientEventSink.Closed
            Try
                If oSender Is Nothing Then Return
                RaiseEvent ClientClosed(oSender)
                arrTCPClient.Remove(oSender)
            Catch
                LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
            End Try
        End Sub

        Private Sub oClientEventSink_Connected(ByVal oSender As TCPClient) Handles oClientEventSink.Connected
            ' Left empty, because the server raises its own ClientConnected from Listen_Callback
            ' once a connection is vetted.
            Return
        End Sub

        Private Sub oClientEventSink_Received(ByVal oSender As TCPClient, ByVal iBytes As Integer) Handles oClientEventSink.Received
            Try
                If oSender Is Nothing Then Return
                ' Forwards the byte count reported by the client; a Nothing sender is ignored.
                RaiseEvent ClientReceived(oSender, iBytes)
            Catch
                LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
            End Try
        End Sub

        Private Sub oClientEventSink_Message(ByVal oSender As TCPClient, ByVal sMessage As String) Handles oClientEventSink.Message
            Try
                ' Client messages reach the host through the server's own Message event, with no
                ' prefix identifying which client sent them.
                RaiseEvent Message(sMessage)
            Catch
                LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
            End Try
        End Sub
#End Region

End Class
