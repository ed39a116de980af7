' Bridges commands between mobile terminals and a server reached over one TCP tunnel, and keeps
' the list of terminals that routed commands can go to. Command is the entry point. Command 10
' carries an inner packet. That packet either registers the tunnel (ConnectTunnel opens the link
' and sends the registration), goes to a chosen terminal through CommandRedirect
' (SendReceiveCommand), or is sent over the tunnel and awaited (SendReceive). Command 370004
' records a terminal's tunnel reference and rebuilds the sorted terminal list. TCP_Received
' matches tunnel replies by sequence number to pending entries in arrCommands and wakes the
' waiting SendReceive, or redirects commands the server starts and sends the answer back.
' ServerStart must run first: until then Command answers NotAvailable.
Option Explicit On

Imports System.Xml
Imports Velvero.DALRADEXTools
Imports Velvero.DALRADEXInterface

''' <summary>
''' Tunnel
''' </summary>
''' <remarks>
''' Used to tunnel traffic from mobile devices to MPED server.
''' </remarks>
Partial Public Class Tunnel
	Implements IApplication
	Implements IStatProvider
    Implements ISettingsProvider
    Implements ISettings

    ' Events
    Public Event CommandConnection As IApplication.CommandConnectionEventHandler Implements IApplication.CommandConnection
    ''' <summary>
    ''' Declared here but not raised anywhere in this class; tunnel traffic is handled directly in
    ''' TCP_Received.
    ''' </summary>
    Public Event Received(ByVal oPacket As ManCommand, ByRef oTCP As TCPTools.TCPClient)
    ''' <summary>
    ''' Raised synchronously to reach other applications. Every caller reads the ByRef response
    ''' right after RaiseEvent. With no handler attached, that response stays Nothing, and the
    ''' following property access lands in the caller's Catch.
    ''' </summary>
    Public Event CommandRedirect As IApplication.CommandRedirectEventHandler Implements IApplication.CommandRedirect
    ''' <summary>
    ''' Declared to satisfy IApplication; this class does not raise it.
    ''' </summary>
    Public Event CommandConnectionNoResponse As IApplication.CommandConnectionNoResponseEventHandler Implements IApplication.CommandConnectionNoResponse

    ' Constants
	Private Const iDefaultApplicationID As Integer = 20797		' Default application ID
	''' <summary>
	''' Base of the log short name. The ApplicationID setter appends the ID to it whenever the ID
	''' differs from the default.
	''' </summary>
	Private Shared ReadOnly sDefaultShortName As String = "AppTunnel"	' Application short name
    ''' <summary>
    ''' Takes the three characters that follow "Version=" in the executing assembly's full name and
    ''' appends them to the display name that the Name property returns.
    ''' </summary>
    Private Shared ReadOnly sLongName As String = "Application Tunnel v" + Mid(System.Reflection.Assembly.GetExecutingAssembly.FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly.FullName, "Version=") + 8, 3)

    ' References
    Private ReadOnly Log As New LogWriter("AppTunnel.Application", sDefaultShortName)
	''' <summary>
	''' The single tunnel connection, shared by every terminal. ConnectTunnel sets it, and sets it
	''' back to Nothing when connecting or registering fails. Send and SendReceive reconnect through
	''' the Connection property when it is Nothing.
	''' </summary>
	Private oTCPClient As TCPTools.TCPClient = Nothing

    ' Connected terminals
    Private ReadOnly arrConnections As New SafeCollection
    ''' <summary>
    ''' Pending TunnelCommand entries. SendReceive adds and removes them, and TCP_Received looks
    ''' them up from the receive side, so the collection is shared between the caller and the
    ''' receive callback.
    ''' </summary>
    Private ReadOnly arrCommands As New SafeCollection
    ' Sorted connected terminals (BoD reg order)
    Private ReadOnly arrSortedConnections As New SafeCollection
    ''' <summary>
    ''' Stays Nothing until ServerStart loads a language file with at least one usable entry.
    ''' GetMessageByID treats Nothing as "no texts", and GetTextByEnum then falls back to the enum
    ''' names.
    ''' </summary>
    Private arrMessages As SafeCollection

    ' Settings
    Private Setting As New SettingPrivate
    ''' <summary>
    ''' Counters exposed through the Stats property. Only Command and its helpers change them.
    ''' </summary>
    Private ReadOnly oStats As New StatsPrivate

    ' Private variables
    Private bApplicationRunning As Boolean = False
    ''' <summary>
    ''' The terminal connection ID passed to SendReceiveCommand. Command 251 sets it, either by
    ''' choice or to the only terminal. NotifyConnectionOpen moves it to a reconnecting terminal
    ''' while a transaction is open. Other commands reuse whatever value it last had.
    ''' </summary>
    Private lActiveConnection As Long   ' Special condition only one terminal may communicate with server at once
    ''' <summary>
    ''' Becomes True after a successful tunnel registration and False whenever a new terminal
    ''' connection is added. Together with the count of sorted terminals, it decides whether command
    ''' 10 may send at all.
    ''' </summary>
    Private bConnectToMPEDServer As Boolean
    ''' <summary>
    ''' Set by command 251 and cleared by command 252. While True, a terminal that reconnects with a
    ''' known IP becomes the active connection.
    ''' </summary>
    Private bTransactionGoing As Boolean    ' Transaction is going from BoD
    ''' <summary>
    ''' Shared counter for both registration and command sequence numbers, raised with
    ''' Interlocked.Increment. Each request on the tunnel therefore gets a distinct CommandNumber
    ''' that replies can be matched on.
    ''' </summary>
    Private iSequence As Integer    ' Tunnel command sequence
    ''' <summary>
    ''' Keeps the number used by the last registration, only for the log line written after
    ''' registration succeeds.
    ''' </summary>
    Private iTunnelReqSequence As Integer   ' Tunnel reg sequence

    ''' <summary>
    ''' One terminal connection: the host connection ID, the IP taken from the connection name, and
    ''' the tunnel reference from command 370004. TunnelReg stays 0 until that notification arrives.
    ''' </summary>
    Private Class ConnectionList
        Protected Friend ConnectionID As Long
        Protected Friend IP As String
        Protected Friend TunnelReg As Integer

    End Class

    ''' <summary>
    ''' A request waiting for its tunnel reply. TCP_Received fills Response and signals WaitResponse
    ''' when a reply's CommandNumber equals Sequence.
    ''' </summary>
    Private Class TunnelCommand
        Protected Friend Sequence As Integer
        Protected Friend WaitResponse As Threading.AutoResetEvent
        Protected Friend Response As ManCommand
    End Class

    ''' <summary>
    ''' Settings kept by the tunnel. Keys that Read and Write do not handle themselves are passed to
    ''' SettingBase.
    ''' </summary>
    Private Class SettingPrivate
        Inherits SettingBase

        Protected Friend MTMSID As Integer
        Protected Friend DebugMode As Boolean = False
        Protected Friend ApplicationID As Integer = iDefaultApplicationID
        Protected Friend MobileServerIP As String = "127.0.0.1"
        Protected Friend MobileServerPort As Integer = 7779
        Protected Friend PosID As Integer
        ''' <summary>
        ''' Command code that marks an inner packet as a tunnel registration. It is also the code
        ''' sent in the registration packet built by ConnectTunnel.
        ''' </summary>
        Protected Friend TunnelRegCommand As Integer = 370004
        Protected Friend ApplicationType As Integer = 370
        Protected Friend AutoReconnect As Boolean = False
        ''' <summary>
        ''' Prefix that a connection name must start with before NotifyConnectionOpen and
        ''' NotifyConnectionClose treat it as a terminal connection.
        ''' </summary>
        Protected Friend ServerTCPAppName As String = "ServerTCPTunnel"

        ' Custom
        Protected Friend GuiAppId As Integer = 20910
        ''' <summary>
        ''' Ends in a separator because ServerStart appends "Language.xml" to it directly.
        ''' </summary>
        Protected Friend ApplicationFolder As String = System.AppDomain.CurrentDomain.BaseDirectory & "ApplicationData_20797\"
        ''' <summary>
        ''' Compared exactly against each message's Language attribute in LoadMessages.
        ''' </summary>
        Protected Friend Language As String = "en"

    End Class

    ''' <summary>
    ''' Counters filled by Command, ConnectTunnel and SendReceiveCommand. Stats2String does not
    ''' include them.
    ''' </summary>
    Private Class StatsPrivate
        Inherits StatBagBase

        Protected Friend Command As Long
        Protected Friend UnknownCommand As Long
        Protected Friend Route As Long
        Protected Friend TunnelRegistered As Long
        Protected Friend SendReceiveCommandFailed As Long
        Protected Friend SendReceiveCommand As Long

    End Class


#Region " Terminal Interface IApplication "

    ' --------------------------------------------------------------
    ' Name: ISettings.List()
    ' In  : 
    ' Out : String()
    ' Does: List settings
    ' --------------------------------------------------------------
    Private Function List() As String() Implements ISettings.List
        ' The key list comes entirely from SettingBase. The keys Read and Write handle directly
        ' are not added to it.
        Return Setting.List()
    End Function

    ' --------------------------------------------------------------
    ' Name: ISettings.Read()
    ' In  : String sSetting
    ' Out : Null if failed
    ' Does: Read setting
    ' --------------------------------------------------------------
    Private Function Read(ByVal sSetting As String) As Object Implements ISettings.Read
        Try
            ' LCase makes key matching case-insensitive, so "ApplicationID" and "applicationid"
            ' reach the same branch.
            Select Case LCase(sSetting)
                Case "shortname"
                    Return Log.ShortName
                Case "running"
                    Return bApplicationRunning
                Case "applicationid"
                    ' Reads through the ApplicationID property, which returns the value stored in
                    ' Setting.
                    Return ApplicationID
                Case "stats"
                    ' Only the log statistics; the counters in oStats are available through the
                    ' Stats property instead.
                    Return Stats2String()
                Case Else
                    ' Any other key goes to SettingBase. A failure there is logged and turned into
                    ' Nothing by the Catch below.
                    Return Setting.Read(sSetting)
            End Select
        Catch
            Log.AppError("SettingRead")
            Return Nothing
        End Try
    End Function

    ' --------------------------------------------------------------
    ' Name: ISettings.ReadXML()
    ' In  : XmlNode oNodeSettings
    ' Out : 
    ' Does: 
    ' --------------------------------------------------------------
    Private Function ReadXML(ByRef oNodeSettings As XmlNode) As Boolean Implements ISettings.ReadXML
        ' Passes Me, so the helper works against this class's ISettings implementation rather than
        ' against SettingPrivate directly.
        Return SettingBase.ReadXMLTo(oNodeSettings, Me)
    End Function


    ''' <summary>
    ''' Write mirrors Read. It handles three keys itself and passes any other key to SettingBase,
    ''' returning that result unchanged. An exception, such as a failed conversion, is logged and
    ''' gives False.
    ''' </summary>
    Private Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
        Try
            Select Case LCase(sSetting)

                Case "debugmode"
                    ' Debug mode is kept in both places. Name reads the setting, and ConnectTunnel
                    ' copies it onto a new TCP client only when that client is created, so an
                    ' existing tunnel keeps its earlier mode.
                    Setting.DebugMode = CBool(oValue)
                    Log.DebugMode = CBool(oValue)

                Case "log"
                    Log.TargetLog = oValue

                Case "applicationid"
                    ' Goes through the property so that the log short name is updated together
                    ' with the stored ID.
                    Me.ApplicationID = CInt(oValue)

                Case Else
                    Return Setting.Write(sSetting, oValue)

            End Select

            ' Reached only by the three keys handled above.
            Return True

        Catch
            Log.AppError("SettingWrite")
            Return False

        End Try
    End Function

    ' --------------------------------------------------------------
    ' Name: Settings
    ' In  : 
    ' Out : ISettings
    ' Does: Get setting interface
    ' --------------------------------------------------------------
    ReadOnly Property Settings() As ISettings Implements ISettingsProvider.Settings
        Get
            ' The same object serves as ISettings, so callers of Settings end up in List, Read,
            ' Write and ReadXML of this class.
            Return Me
        End Get
    End Property

    ' --------------------------------------------------------------
    ' Name: Stats
    ' In  : 
    ' Out : IStatBag
    ' Does: 
    ' --------------------------------------------------------------
    ReadOnly Property Stats() As IStatBag Implements IStatProvider.Stats
        Get
            ' Returns the live counter object, not a snapshot.
            Return oStats
        End Get
    End Property

    ' --------------------------------------------------------------
    ' Name: Stats2String()
    ' In  : 
    ' Out : String
    ' Does: Get stats string from application
    ' --------------------------------------------------------------
    Private Function Stats2String() As String
        ' Computed before the Try, so the Catch can still return it.
        Dim sStats As String = Log.Stats.StatString("Log.")
        Try

            Return sStats

        Catch
            Log.AppError("Stats2String")
            Return sStats

        End Try
    End Function


    ' --------------------------------------------------------------
    ' Name: ApplicationID
    ' In  : 
    ' Out : Integer
    ' Does: Get application ID
    ' --------------------------------------------------------------
    Public Property ApplicationID() As Integer Implements IApplication.ApplicationID
        Get
            ' Always the value in Setting, which Write and ReadXML can change at run time.
            Return Setting.ApplicationID
        End Get
        Set(ByVal iValue As Integer)
            Setting.ApplicationID = iValue
            ' Example: 20797 gives "AppTunnel", while any other ID gives the short name with a dot
            ' and the number appended.
            If Setting.ApplicationID = iDefaultApplicationID Then
                ' Default value: AppTunnel
                Log.ShortName = sDefaultShortName 
            Else
                ' Default value and application ID: AppTunnel.26531
                Log.ShortName = sDefaultShortName & "." & CStr(Setting.ApplicationID)
            End If
        End Set
    End Property

    ' --------------------------------------------------------------
    ' Name: ApplicationName
    ' In  : 
    ' Out : String
    ' Does: Get application name
    ' --------------------------------------------------------------
    ReadOnly Property Name() As String Implements IApplication.Name
        Get
            ' Appends a marker while debug mode is on, so the name written at ServerStart shows
            ' the mode.
            If Setting.DebugMode = True Then
                Return sLongName & " (DebugMode)"
            Else
                Return sLongName
            End If
        End Get
    End Property


    ' --------------------------------------------------------------
    ' Name: Command
    ' In  : Long lConnectionID, ByRef [IMTMSCommand] oCommand
    ' Out : Status +data
    ' Does: Execute a command
    ' --------------------------------------------------------------
    Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
        ' Dispatch on the outer command code. Code 10 routes an inner packet, code 370004 stores a
        ' terminal's tunnel reference, and any other code is counted as unknown. Exceptions
        ' anywhere below are logged with the connection ID and answered with FAILED.
        Try
            ' bApplicationRunning is set by ServerStart, so commands that arrive earlier are
            ' refused without being counted.
            If bApplicationRunning = False Then
                ' Application is not running exit here
                Return DALRADEXResponse.Status_NotAvailable
            End If

            ' Counts every command once the application runs, including unknown ones.
            oStats.Command += 1

            ' On which command should I activate
            Select Case oCommand.Command

                Case 10
                    oStats.Route += 1
                    ' Logs the outer command code, not the inner packet's command.
                    Log.Write("Route " & CStr(oCommand.Command), lConnectionID)

                    ' The outer data carries a whole packet; its Command field decides which route
                    ' is taken.
                    Dim oMSG As New ManCommand(oCommand.Data)

                    ' Start tactivo?
                    If oMSG.Command = Setting.TunnelRegCommand Then
                        ' The stored PosID is reused later: Send and SendReceive pass it back as
                        ' registration data if they must reconnect.
                        Setting.PosID = GeneralConvert.Bytes2Int(oMSG.Data)

                        ' An existing tunnel is reused. In that case oMSG is not filled from a
                        ' server reply, and the terminal gets its own request back with only the
                        ' packet type changed.
                        If (oTCPClient Is Nothing) Then
                            ' On success ConnectTunnel has already copied the server's
                            ' registration reply into oMSG through the ByRef argument.
                            oTCPClient = ConnectTunnel(oMSG.Data, oMSG)
                        End If

                        ' ConnectTunnel returns Nothing on a refused connection, a failed send or
                        ' no reply within 5000 ms.
                        If (oTCPClient Is Nothing) Then
                            Return DALRADEXResponse.Status_FAILED
                        End If

                        ' Marks the packet as an answer to the terminal before it is returned as
                        ' response data.
                        oMSG.PacketType = ManCommand.ePacketType.CommandResponseToTerminal

                        bConnectToMPEDServer = True

                        ' Route response to terminal
                        Return New DALRADEXResponse(DALRADEXStatus.OK, oMSG.PacketGet())

                    Else
                        ' Send command 
                        If bConnectToMPEDServer = False AndAlso arrSortedConnections.Count = 0 Then
                            ' With no tunnel registered and no terminal in the sorted list, the
                            ' packet has nowhere to go.
                            Return DALRADEXResponse.Status_FAILED
                        End If

                        ' More than one terminals connected
                        If arrSortedConnections.Count > 0 Then
                            ' Terminals take priority over the tunnel: as soon as one is in the
                            ' sorted list, every routed packet goes to a terminal, even when a
                            ' tunnel is also registered.
                            If oMSG.Command = 251 Then
                                ' Start BoD Transaction
                                bTransactionGoing = True

                                ' Get IP list
                                Dim arrMenu(arrSortedConnections.Count - 1, 2) As String
                                ' Counts the rows actually filled. GetConfirmMultiple receives it
                                ' as the number of choices.
                                Dim iCount As Integer = 0
                                Dim sSelectedIP As String
                                Dim oConnection As ConnectionList
                                For Each oConnection In arrSortedConnections
                                    arrMenu(iCount, 0) = oConnection.IP
                                    arrMenu(iCount, 1) = CStr(oConnection.TunnelReg)
                                    arrMenu(iCount, 2) = GetTextByEnum(eMessages.Cancel)
                                    

                                    ' Should we use this row when sending command to terminal
                                    lActiveConnection = oConnection.ConnectionID

                                    ' After the loop, lActiveConnection holds the last terminal in
                                    ' TunnelReg order. With one terminal, that is the terminal
                                    ' used.
                                    iCount += 1
                                Next

                                ' Only two or more terminals cause the selection dialog; a single
                                ' terminal is used without asking.
                                If iCount > 1 Then
                                    ' More Then one terminal
                                    If GetConfirmMultiple(Setting.GuiAppId, GetTextByEnum(eMessages.SelectTerminal), iCount, arrMenu, sSelectedIP) = False Then
                                        Return DALRADEXResponse.Status_FAILED
                                    Else
                                        ' The selection string is looked up as an IP among the
                                        ' sorted terminals. If none matches, the ID becomes 0 and
                                        ' is passed on unchanged.
                                        lActiveConnection = GetConnectionByIP(sSelectedIP)
                                    End If
                                Else
                                    ' Send as it is
                                End If

                            ElseIf oMSG.Command = 252 Then
                                ' End BoD Transaction
                                bTransactionGoing = False

                                ' Send as it is
                            End If

                            ' Send to terminals with registered POSID
                            ' There may be a problem if connection was closed between this request and the IP address
                            Return SendReceiveCommand(oCommand, lActiveConnection)

                        Else					    ' Connected to MPED server
                            ' Send command
                            Return SendReceive(oMSG, 600000)
                        End If

                    End If


                ' Notify tactivos
                Case 370004
                    ' Set LogicalChannelConnected

                    Dim oByte As New ByteArray(oCommand.Data)
                    ' The notification data is fixed-size: bytes 0 to 3 are the terminal ID and
                    ' bytes 4 to 7 the tunnel reference, both as integers. Bytes 8 to 15 are the
                    ' connection ID as a long, so 16 bytes are read in all.
                    Dim TerminalID As Integer = GeneralConvert.Bytes2Int(oByte.ValueBytes(0, 4))
                    Dim TunnelRef As Integer = GeneralConvert.Bytes2Int(oByte.ValueBytes(4, 4))
                    Dim ConnectionID As Long = GeneralConvert.Bytes2Long(oByte.ValueBytes(8, 8))

                    ' The connection must already be known from NotifyConnectionOpen; otherwise
                    ' the reference is dropped and FAILED is returned.
                    Dim oConnectionItem As ConnectionList = GetConnectionByID(ConnectionID)

                    If oConnectionItem IsNot Nothing Then
                        ' Updates the shared object, so the new value is seen both in
                        ' arrConnections and in any sorted list that holds the item.
                        oConnectionItem.TunnelReg = TunnelRef

                        Log.Write("Setting reference: " & CStr(oConnectionItem.TunnelReg) & " to connection: " & CStr(oConnectionItem.ConnectionID))


                        ' The sorted list is rebuilt from every entry in arrConnections, keyed by
                        ' TunnelReg, so terminals are offered in registration order. Entries not
                        ' yet registered keep TunnelReg 0 and sort first. A reference that is
                        ' listed already (several unregistered entries share 0) keeps its first
                        ' connection.
                        Dim arrSortedList As New SortedList
                        ' The sorted list is emptied before it is rebuilt, so terminals that have
                        ' since closed do not remain in it.
                        For Each oConnection As ConnectionList In arrSortedConnections
                            arrSortedConnections.Remove(oConnection)
                        Next

                        For Each oConnection As ConnectionList In arrConnections
                            ' Example: connections with TunnelReg 5, 2 and 0 give keys 0, 2 and 5.
                            ' The rebuilt list is then ordered 0, 2, 5, and a terminal without a
                            ' reference is offered first.
                            If Not arrSortedList.ContainsKey(oConnection.TunnelReg) Then arrSortedList.Add(oConnection.TunnelReg, oConnection.ConnectionID)
                        Next

                        For Each iSortID As Integer In arrSortedList.Keys
                            ' Objects are fetched from arrConnections by ID, so the sorted list
                            ' again holds the same instances as arrConnections.
                            Dim oConnectionSorted As ConnectionList = GetConnectionByID(CType(arrSortedList(iSortID), Long))
                            arrSortedConnections.Add(oConnectionSorted)
                        Next

                        Return DALRADEXResponse.Status_OK

                    Else
                        ' Logs all three values read from the data, so a notification for an
                        ' unknown connection can be traced.
                        Log.Write("Tunnel reg failed " & CStr(TunnelRef) & " to connection: " & CStr(ConnectionID) & " with terminal: " & CStr(TerminalID))

                        Return DALRADEXResponse.Status_FAILED
                    End If


                Case Else
                    ' Unknown outer codes are counted separately from the total counted above.
                    oStats.UnknownCommand += 1
                    Log.Write("UnknownCommand", lConnectionID)
                    Return DALRADEXResponse.Status_UnknownCommand

            End Select

        Catch
            ' Covers failures in parsing the inner packet, in the 370004 byte reads, and in the
            ' routing helpers.
            Log.AppError("Command", lConnectionID)
            Return DALRADEXResponse.Status_FAILED
        End Try
    End Function

    ' --------------------------------------------------------------
    ' Name: NotifyConnectionClose
    ' In  : String sConnectionName, Long lConnectionID
    ' Out : 
    ' Does: Notify disconnected
    ' --------------------------------------------------------------
    Public Sub NotifyConnectionClose(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionClose
        ' Only connections whose name starts with ServerTCPAppName are handled; closes of any
        ' other connection are ignored.
        Try
            ' Prefix test by length. A name shorter than the prefix yields a shorter string from
            ' Left and does not match.
            If Setting.ServerTCPAppName = Left(sConnectionName, Len(Setting.ServerTCPAppName)) Then
                ' Connection from mobile terminals
                Dim oConnectionItem As ConnectionList = GetConnectionByID(lConnectionID)
                If oConnectionItem IsNot Nothing Then
                    Log.Write("Removing connection: " & oConnectionItem.IP)
                    Log.Write("Removing ConnectionID: " & CStr(oConnectionItem.ConnectionID))
                    ' Removes the entry from the main list. A close for an ID that was never added
                    ' only writes a "not found" log line.
                    arrConnections.Remove(oConnectionItem)
                End If

                ' Looked up separately because the sorted list is rebuilt only on 370004, so it
                ' may lack an entry that arrConnections has, or the reverse.
                oConnectionItem = GetSortedConnectionByID(lConnectionID)
                If oConnectionItem IsNot Nothing Then
                    Log.Write("Removing sorted connection: " & oConnectionItem.IP)
                    Log.Write("Removing sorted ConnectionID: " & CStr(oConnectionItem.ConnectionID))
                    arrSortedConnections.Remove(oConnectionItem)
                End If

            End If
        Catch
            Log.AppError("NotifyConnectionClose")
        End Try

    End Sub

    ' --------------------------------------------------------------
    ' Name: AddClient
    ' In  : XmlNode oNodeSettings
    ' Out : Boolean
    ' Does: Return false if not accepted
    ' --------------------------------------------------------------
    Public Function AddClient(ByRef oNodeSettings As XmlNode) As Boolean Implements IApplication.AddClient
        ' Refuses every client configuration by returning False.
        Return False
    End Function

    ' --------------------------------------------------------------
    ' Name: NotifyConnectionOpen
    ' In  : String sConnectionName, Long lConnectionID
    ' Out : 
    ' Does: Notify connected
    ' --------------------------------------------------------------
    Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionOpen
        ' Registers a terminal connection by ID and IP. A terminal that comes back with a known IP
        ' also takes the new ID in the sorted list.
        Try

            ' Same prefix test as NotifyConnectionClose. Other connection names are not recorded.
            If Setting.ServerTCPAppName = Left(sConnectionName, Len(Setting.ServerTCPAppName)) Then

                ' Drops the prefix. The remainder is cut at ":" to get the text stored as the
                ' terminal's IP.
                sConnectionName = Right(sConnectionName, Len(sConnectionName) - Len(Setting.ServerTCPAppName))
                Dim sIP As String = GeneralConvert.CutString(sConnectionName, ":")

                ' All sorted entries with this IP are updated, not only the first. A terminal that
                ' reconnects keeps its position in the selection order.
                For Each oConnection As ConnectionList In arrSortedConnections
                    If oConnection.IP = sIP Then
                        ' Sorted items
                        ' Update ConnectionID, it will be available now
                        oConnection.ConnectionID = lConnectionID

                        ' During a transaction, routed commands follow the terminal to its new
                        ' connection ID.
                        If bTransactionGoing = True Then
                            lActiveConnection = lConnectionID
                        End If
                    End If
                Next

                ' Only an ID not seen before creates an entry. A repeated open notification for
                ' the same ID adds nothing.
                Dim oConnectionItem As ConnectionList = GetConnectionByID(lConnectionID)
                If oConnectionItem Is Nothing Then
                    oConnectionItem = New ConnectionList
                    oConnectionItem.ConnectionID = lConnectionID
                    oConnectionItem.IP = sIP
                    arrConnections.Add(oConnectionItem)
                    ' A new terminal switches command 10 away from the tunnel-only path until the
                    ' next tunnel registration.
                    bConnectToMPEDServer = False

                    Log.Write("Adding connection: " & oConnectionItem.IP)
                    Log.Write("Adding ConnectionID: " & CStr(oConnectionItem.ConnectionID))
                End If
            End If

        Catch
            Log.AppError("NotifyConnectionOpen")
        End Try

    End Sub


    ' --------------------------------------------------------------
    ' Name: ServerStart
    ' In  : 
    ' Out : True = Success, False=Failed
    ' Does: 
    ' --------------------------------------------------------------
    Public Function ServerStart() As Boolean Implements IApplication.ServerStart
        ' Marks the application as running, then makes sure a language file exists in the
        ' application folder and loads its texts.
        Try

            ' Set before any file work, so Command already accepts requests even if loading the
            ' texts fails afterwards.
            bApplicationRunning = True
            Log.Write("Start " & Name)

            ' Custom, Load Language.xml if not exist
            If IO.Directory.Exists(Setting.ApplicationFolder) = False Then
                ' Creates the folder, including missing parent folders, before the copy below
                ' writes into it.
                IO.Directory.CreateDirectory(Setting.ApplicationFolder)
            End If

            ' The file is copied only when the folder has none yet, so an existing Language.xml is
            ' kept as it is.
            If IO.File.Exists(Setting.ApplicationFolder & "Language.xml") = False Then
                If IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "20797_Language.xml") = True Then
                    IO.File.Copy(System.AppDomain.CurrentDomain.BaseDirectory & "20797_Language.xml", Setting.ApplicationFolder & "Language.xml")
                End If
            End If

            If IO.File.Exists(Setting.ApplicationFolder & "Language.xml") = True Then
                ' LoadMessages returns Nothing when the file does not parse or has no usable
                ' entries. The texts then fall back to enum names.
                arrMessages = LoadMessages(FileMisc.FileRead(Setting.ApplicationFolder & "Language.xml"))
            End If

            ' A missing language file is not an error; the application still starts.
            Return True

        Catch
            Log.AppError("ServerStart")
            Return False
        End Try
    End Function


#End Region

    ' --------------------------------------------------------------
    ' Name: GetConnectionByIP
    ' In  : String sIP
    ' Out : Long
    ' Does: Connection ID or 0
    ' --------------------------------------------------------------
    Private Function GetConnectionByIP(ByVal sIP As String) As Long
        ' Looks only in the sorted list, so only terminals offered in the selection menu can be
        ' found. The first entry with the IP wins, and 0 means not found.
        Try

            For Each oConnectionItem As ConnectionList In arrSortedConnections
                If oConnectionItem.IP = sIP Then
                    Return oConnectionItem.ConnectionID
                End If
            Next
            Log.Write("Failed to find Terminal: " & sIP)
            Return 0

        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return 0

        End Try
    End Function

    ' --------------------------------------------------------------
    ' Name: GetConnectionByID
    ' In  : Long lConnection
    ' Out : ConnectionList
    ' Does: Return connection if found
    ' --------------------------------------------------------------
    Private Function GetConnectionByID(ByVal lConnection As Long) As ConnectionList
        Try

            ' Searches the main list, not the sorted one. The first entry with a matching ID is
            ' returned, and Nothing is returned otherwise.
            For Each oConnectionItem As ConnectionList In arrConnections
                If oConnectionItem.ConnectionID = lConnection Then
                    Return oConnectionItem
                End If
            Next
            Log.Write("Failed to find connection: " & CStr(lConnection))
            Return Nothing

        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return Nothing

        End Try
    End Function

    ' --------------------------------------------------------------
    ' Name: GetSortedConnectionByID
    ' In  : Long lConnection
    ' Out : ConnectionList
    ' Does: Return connection if found
    ' --------------------------------------------------------------
    Private Function GetSortedConnectionByID(ByVal lConnection As Long) As ConnectionList
        Try

            ' Same search as GetConnectionByID, but over the sorted list. NotifyConnectionClose
            ' uses it so the entry is removed there too.
            For Each oConnectionItem As ConnectionList In arrSortedConnections
                If oConnectionItem.ConnectionID = lConnection Then
                    Return oConnectionItem
                End If
            Next
            Log.Write("Failed to find connection: " & CStr(lConnection))
            Return Nothing

        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return Nothing

        End Try
    End Function

    ' --------------------------------------------------------------
    ' Name: Connection
    ' In  : Byte() oData
    ' Out : TCPClient
    ' Does: Get tunnel connection, connect if needed
    ' --------------------------------------------------------------
    Private Property Connection(ByVal oData() As Byte) As TCPTools.TCPClient
        Get
            ' The getter connects on demand. It passes no packet, so the registration reply is not
            ' copied anywhere.
            If oTCPClient Is Nothing Then
                oTCPClient = ConnectTunnel(oData)
            End If
            Return oTCPClient
        End Get
        Set(ByVal Value As TCPTools.TCPClient)
            ' Disassociate events
            If oTCPClient IsNot Nothing Then
                ' The handlers are detached before Quit, so no events from the old client reach
                ' this class after it is replaced.
                RemoveHandler oTCPClient.Message, AddressOf Me.oTCPEventSink_Message
                RemoveHandler oTCPClient.Received, AddressOf Me.TCP_Received
                RemoveHandler oTCPClient.Closed, AddressOf Me.TCP_Closed
                oTCPClient.Quit()
            End If

            ' Only the reference is replaced; the new client's handlers are not attached here.
            oTCPClient = Value

        End Set
    End Property

    ' --------------------------------------------------------------
    ' Name: ConnectTunnel
    ' In  : Byte() oData, ByRef ManCommand oPacket
    ' Out : TCPClient
    ' Does: Connect to ApplicationTactivation on MPED server
    ' --------------------------------------------------------------
    Private Function ConnectTunnel(ByVal oData() As Byte, Optional ByRef oPacket As ManCommand = Nothing) As TCPTools.TCPClient
        ' Opens the tunnel, sends a registration packet and waits for the reply. It returns the
        ' connected client, or Nothing with the field cleared, so callers can test the result
        ' directly.
        Try

            ' Assigned to the shared field at once, so the failure paths below can clear it and
            ' the Connection property sees the new client.
            oTCPClient = New TCPTools.TCPClient

            ' Message and Closed are hooked before connecting. Received is hooked only after the
            ' registration reply, as noted below.
            oTCPClient.WorkerEnabled = True
            AddHandler oTCPClient.Message, AddressOf Me.oTCPEventSink_Message
            AddHandler oTCPClient.Closed, AddressOf Me.TCP_Closed

            oTCPClient.DebugMode = Setting.DebugMode

            If CBool(oTCPClient.Connect(Setting.MobileServerIP, Setting.MobileServerPort)) = True Then

                ' Send login command
                Dim oTunnelRegCommand As New ManCommand()
                oTunnelRegCommand.ACUFrame = False
                oTunnelRegCommand.Command = Setting.TunnelRegCommand
                ' Takes its number from the shared counter, so it cannot repeat a number used by a
                ' SendReceive command.
                iTunnelReqSequence = Threading.Interlocked.Increment(iSequence)
                oTunnelRegCommand.CommandNumber = iTunnelReqSequence
                ' Sent as given. Command passes the terminal's registration data, and the
                ' Connection property passes the PosID as bytes.
                oTunnelRegCommand.Data = oData
                oTunnelRegCommand.ApplicationType = Setting.ApplicationType
                oTunnelRegCommand.PacketType = ManCommand.ePacketType.CommandFromMobileTerminal

                ' Send command
                If oTCPClient.Send(oTunnelRegCommand.PacketGet()) = False Then
                    ' RemoveHandler on a handler that was never added, such as Received here, does
                    ' nothing, so the same cleanup works at every stage.
                    RemoveHandler oTCPClient.Message, AddressOf Me.oTCPEventSink_Message
                    RemoveHandler oTCPClient.Received, AddressOf Me.TCP_Received
                    RemoveHandler oTCPClient.Closed, AddressOf Me.TCP_Closed
                    oTCPClient.Quit()
                    oTCPClient = Nothing
                    Return Nothing
                End If

                ' Wait data from remote server
                If oTCPClient.WaitData(5000) = True Then
                    Log.Write("Tunnel registered sequence: " & CStr(iTunnelReqSequence) & " PosID: " & CStr(Setting.PosID))
                    If oPacket IsNot Nothing Then
                        ' Get response data
                        oPacket.PacketSet(oTCPClient.Receive)
                        oPacket.PacketType = ManCommand.ePacketType.CommandResponseToTerminal
                    End If

                    ' Add channel
                    oStats.TunnelRegistered += 1

                    ' Received is handled only from here on, so that the registration reply is
                    ' read above and not taken by TCP_Received.
                    AddHandler oTCPClient.Received, AddressOf Me.TCP_Received
                    Return oTCPClient
                End If

            End If

            ' Failed
            ' Close connection
            RemoveHandler oTCPClient.Message, AddressOf Me.oTCPEventSink_Message
            ' Reached when Connect fails or no reply arrives in time. Both cases leave the field
            ' Nothing, so the next Send or SendReceive tries again.
            RemoveHandler oTCPClient.Received, AddressOf Me.TCP_Received
            RemoveHandler oTCPClient.Closed, AddressOf Me.TCP_Closed
            oTCPClient.Quit()
            oTCPClient = Nothing

            Return Nothing

        Catch
            ' Only Quit runs here, without the handler removal done on the other failure paths.
            If oTCPClient IsNot Nothing Then
                ' Close connection
                oTCPClient.Quit()
                oTCPClient = Nothing
            End If
            Log.AppError("ConnectTunnel")
            Return Nothing

        End Try
    End Function


    ' --------------------------------------------------------------
    ' Name: TCP_Received
    ' In  : TCPClient oSender, Integer iReceived
    ' Out : 
    ' Does: Data received
    ' --------------------------------------------------------------
    Private Sub TCP_Received(ByVal oSender As TCPTools.TCPClient, ByVal iReceived As Integer)
        ' Reassembles frames from the tunnel stream and dispatches each packet by type. Server
        ' replies wake a waiting SendReceive, and commands for the mobile side are redirected and
        ' answered.
        Try

            Dim eType As ManCommand.ePacketType
            Dim oPAcketData() As Byte
            ' The buffer is local to this call. A partial frame left over is not kept between
            ' events; the loop instead waits for the rest of it.
            Dim oBuffer As New BufferAllocatedDynamic

            ' Draining continues while the socket holds bytes, and while a frame begun in the
            ' local buffer waits for the rest of its bytes, as long as the connection stays. One
            ' event can therefore carry several frames.
            Do While oSender.ReceiveBufferLen <> 0 OrElse (oBuffer.Len <> 0 AndAlso oSender.WaitData(Integer.MaxValue))
                oBuffer.Write(oSender.Receive)
                ' Check if it is a ACU frame
                Do
                    ' A positive result with packet data means a whole frame of that many bytes is
                    ' at the front of the buffer. A positive result without data means the front
                    ' byte starts no frame. Zero or less means more bytes are needed.
                    Dim iReturn As Integer = ManCommand.ReadFrame(eType, oPAcketData, oBuffer.Peek)
                    If iReturn > 0 Then
                        If oPAcketData Is Nothing Then
                            ' No frame packet in buffer, discard first byte
                            oBuffer.Read(1)
                        Else
                            ' Takes exactly the frame's bytes; anything after them stays for the
                            ' next pass of the inner loop.
                            Dim buffer() As Byte = oBuffer.Read(iReturn)
                            Dim oPacket As New ManCommand()
                            If oPacket.PacketSet(buffer) > 0 Then
                                ' Check if response or request
                                Select Case oPacket.PacketType

                                    Case ManCommand.ePacketType.CommandToTerminal, ManCommand.ePacketType.CommandFromTerminal
                                        ' Ignore

                                    Case ManCommand.ePacketType.CommandResponseFromServer
                                        ' CommandResponseFromServer

                                        ' Look for old command and transmit response to terminal
                                        For Each oCommand As TunnelCommand In arrCommands

                                            ' The reply's CommandNumber is the sequence that
                                            ' SendReceive put on its request. The first pending
                                            ' entry with that number gets the reply.
                                            If oCommand.Sequence = oPacket.CommandNumber Then
                                                ' Respond command as you got it
                                                If oCommand.WaitResponse IsNot Nothing Then
                                                    oPacket.PacketType = ManCommand.ePacketType.CommandResponseToTerminal
                                                    ' A new packet is built from the bytes, so the
                                                    ' object handed to the waiter does not share state
                                                    ' with the parsing loop.
                                                    Dim oTmpPacket As New ManCommand(oPacket.PacketGet())

                                                    oCommand.Response = oTmpPacket
                                                    ' Wakes the SendReceive call blocked on WaitOne.
                                                    ' That call reads Response and removes the entry
                                                    ' itself.
                                                    oCommand.WaitResponse.Set()

                                                Else
                                                    ' Some times duplicate reply, or response indicate receiver treatment will be done.
                                                    arrCommands.Remove(oCommand)

                                                End If
                                                ' Stops the search after the first match, so a
                                                ' second entry with the same number is not touched.
                                                Exit For
                                            End If
                                        Next

                                    Case ManCommand.ePacketType.CommandToMobileTerminal
                                        ' Call direction or logical channel connected

                                        ' Activate route on TactivationExecute for this command to server
                                        Dim oCommand2 As New DALRADEXCommand()
                                        oCommand2.Command = oPacket.Command
                                        oCommand2.Data = oPacket.Data

                                        ' Get response data
                                        Dim oResponse As IMTMSResponse
                                        ' Redirected to the application named by the packet's
                                        ' ApplicationType, with connection 0. The handler's
                                        ' response is read back synchronously.
                                        RaiseEvent CommandRedirect(oPacket.ApplicationType, ApplicationID, 0, oCommand2, oResponse)
                                        Dim oMSG As New ManCommand(oResponse.Data)
                                        oMSG.Data = oResponse.Data
                                        ' Reuses the request's number, so the other side can match
                                        ' this answer to its command.
                                        oMSG.CommandNumber = oPacket.CommandNumber
                                        oMSG.PacketType = ManCommand.ePacketType.CommandResponseFromTerminal

                                        ' Sent without waiting, through the Connection property,
                                        ' which reconnects with the stored PosID if the tunnel is
                                        ' gone.
                                        Send(oMSG)

                                    Case Else
                                        ' Packet types not handled above are logged and skipped;
                                        ' parsing continues with the next frame.
                                        Log.Write("Received InvalidPacketType: " & CStr(oPacket.PacketType))
                                End Select
                            Else
                                Log.Write("Received UnknownPacket")
                            End If
                        End If
                    Else
                        Exit Do
                    End If
                Loop
            Loop

        Catch
            Log.AppError("TCP_Received")

        End Try
    End Sub

    ' --------------------------------------------------------------
    ' Name: GetTextByEnum
    ' In  : eMessages eMsg
    ' Out : String
    ' Does: 
    ' --------------------------------------------------------------
    Private Function GetTextByEnum(ByVal eMsg As eMessages) As String
        ' Returns the loaded text for a message ID, or the enum member's name when no text is
        ' found. Example: with no language file, SelectTerminal gives "SelectTerminal".
        Try
            ' The enum values serve as the message IDs in the language file.
            Dim oMSG As Message = GetMessageByID(CInt(eMsg))
            If oMSG Is Nothing Then
                Return eMsg.ToString
            Else
                Return oMSG.Value
            End If
        Catch
            Log.AppError("GetTextByEnum")
            Return ""
        End Try
    End Function

    ' --------------------------------------------------------------
    ' Name: GetMessageByID
    ' In  : Integer ID
    ' Out : 
    ' Does: 
    ' --------------------------------------------------------------
    Private Function GetMessageByID(ByVal ID As Integer) As Message
        Try
            ' Nothing here means no texts were loaded. GetTextByEnum then uses the enum name.
            If arrMessages Is Nothing Then
                Return Nothing
            End If

            ' Returns the first entry with the ID. Example: if the file has ID 4 without a
            ' Language attribute and then ID 4 for the configured language, the entry without the
            ' attribute comes first and wins.
            For Each oMessage As Message In arrMessages
                If ID = oMessage.ID Then
                    Return oMessage
                End If
            Next
            Log.Write("Message ID " & CStr(ID) & " not found.")
            Return Nothing

        Catch
            Log.AppError("GetMessageByID")
            Return Nothing
        End Try
    End Function

    ' --------------------------------------------------------------
    ' Name: GetConfirmMultiple
    ' In  : Integer iApp, String sDisplayText, Integer iChoices, String(,) sMessageArray, ByRef String sSelection
    ' Out : 
    ' Does: 
    ' --------------------------------------------------------------
    Private Function GetConfirmMultiple(ByVal iApp As Integer, ByVal sDisplayText As String, ByVal iChoices As Integer, ByVal sMessageArray(,) As String, ByRef sSelection As String) As Boolean
        ' Shows a multiple-choice list through the GUI application and returns the chosen
        ' selection in sSelection. The result is True only for a real choice.
        Try
            ' The array rows are the choices. Setting.MTMSID is passed to the dialog builder.
            Dim sXML As String = DALRADEXClientTools.DialogMessage.DialogSelectList_MultipleChoisesArray(sDisplayText, Setting.MTMSID, sMessageArray, iChoices)
            ' Command 1002 carries the dialog XML as bytes to the application given in iApp.
            ' Command passes the GUI application ID setting.
            Dim oMSG As New DALRADEXCommand(1002)
            oMSG.Data = GeneralConvert.String2Bytes(sXML)
            Dim oResponse As IMTMSResponse
            RaiseEvent CommandRedirect(iApp, Setting.ApplicationID, 0, oMSG, oResponse)

            ' A missing response raises on this line, and the Catch turns it into False like a
            ' failed status.
            If (oResponse.Status <> DALRADEXStatus.OK) Then
                Log.Write("GetConfirmMultiple: User request failed")
                Return False
            End If

            ' Read event 1002
            sSelection = DALRADEXClientTools.DialogMessage.ReadSelectionIdString(oResponse.Data)
            ' An empty selection and "-1" both give False, so Command treats cancel, an invalid
            ' reply and a failure the same way.
            If sSelection = "" Then
                Log.Write("GetConfirm: Not valid selection id")
                Return False
            ElseIf sSelection = "-1" Then
                Log.Write("GetConfirm: Cancel")
                Return False
            End If

            Return True
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return False
        End Try
    End Function


    ' --------------------------------------------------------------
    ' Name: SetDisplayText
    ' In  : String sDisplayText
    ' Out : 
    ' Does: 
    ' --------------------------------------------------------------
    Private Sub SetDisplayText(ByVal sDisplayText As String)
        ' Sends a text-only dialog to the GUI application as command 1004. A failed status is only
        ' logged.
        Try
            Dim sXML As String = DALRADEXClientTools.DialogMessage.DialogText(sDisplayText, Setting.MTMSID)
            Dim oMSG As New DALRADEXCommand(1004)
            oMSG.Data = GeneralConvert.String2Bytes(sXML)
            Dim oResponse As IMTMSResponse
            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oMSG, oResponse)

            If (oResponse.Status <> DALRADEXStatus.OK) Then
                Log.Write("SetDisplayText: User request failed")
                Return
            End If

        Catch
            Log.AppError("SetDisplayText")
            Return
        End Try
    End Sub


    ' --------------------------------------------------------------
    ' Name: LoadMessages
    ' In  : String sXML
    ' Out : 
    ' Does: 
    ' --------------------------------------------------------------
    Private Function LoadMessages(ByVal sXML As String) As SafeCollection
        ' Parses the language XML into Message objects for the configured language. It returns
        ' Nothing on a parse error, a missing root or when no entries remain.
        Try
            ' <Messages>
            ' 	<!-- This file is reserved for translation -->
            ' 	<Messages>
            ' 		<Message Id="10008437" Language="" Value="Spr%c3%a5k" />
            ' 	</Messages>
            ' </Messages>

            ' Load file
            Dim XmlFile As XmlDocument
            Try
                XmlFile = New XmlDocument()
                ' With no resolver, external resources referenced by the document are not fetched
                ' while loading.
                XmlFile.XmlResolver = Nothing
                XmlFile.LoadXml(sXML)
            Catch
                Log.Write("Failed to load messages")
                Return Nothing
            End Try

            Dim arrMsg As New SafeCollection

            ' Start
            Dim nodeTmp As XmlNode
            ' Indexing the document by name yields its "Messages" root element. Only the root's
            ' direct children are read below.
            nodeTmp = XmlFile("Messages")
            If nodeTmp Is Nothing Then
                Log.Write("LoadMessages: Messages not found")
                Return Nothing
            End If

            For Each nodeTmp In nodeTmp.ChildNodes
                Select Case LCase(nodeTmp.Name)
                    Case "#comment"
                        ' Ignore
                    Case "message"
                        ' Load connection
                        Dim oMessage As New Message

                        ' An entry without a Language attribute is taken for every language. An
                        ' entry with the attribute is taken only when it equals Setting.Language
                        ' exactly, including case.
                        If nodeTmp.Attributes("Language") Is Nothing Then
                            ' Overwrite
                            oMessage.ID = CInt(nodeTmp.Attributes("Id").Value)
                            oMessage.Value = nodeTmp.Attributes("Value").Value
                            arrMsg.Add(oMessage)

                        ElseIf nodeTmp.Attributes("Language").Value = Setting.Language Then
                            ' Specific language
                            oMessage.ID = CInt(nodeTmp.Attributes("Id").Value)
                            oMessage.Value = nodeTmp.Attributes("Value").Value
                            arrMsg.Add(oMessage)

                        End If

                    ' Unknown elements are logged and skipped, so one stray node does not stop the
                    ' loading.
                    Case Else
                        ' Unknown
                        Log.Write("LoadScript: Unknown node " & nodeTmp.Name)
                End Select
            Next

            ' Success
            If arrMsg.Count > 0 Then
                Log.Write("Language file loaded OK")
                Return arrMsg
            Else
                Log.Write("No messages in language xml")
                Return Nothing
            End If

        Catch
            Log.AppError("LoadMessages")
            Return Nothing

        End Try
    End Function


#Region " TCP "

    ' --------------------------------------------------------------
    ' Name: Send
    ' In  : ManCommand oPacket
    ' Out : 
    ' Does: 
    ' --------------------------------------------------------------
    Private Function Send(ByRef oPacket As ManCommand) As IMTMSResponse
        ' Sends one packet over the tunnel without waiting for a reply. The result only says
        ' whether the send worked.
        Try
            ' The Connection property connects first if needed, using the stored PosID as
            ' registration data.
            Dim oConnection As TCPTools.TCPClient = Connection(GeneralConvert.Int2Bytes(Setting.PosID))

            ' A missing connection and a failed send both give FAILED.
            If oConnection Is Nothing = False AndAlso oConnection.Send(oPacket.PacketGet) = True Then
                Return DALRADEXResponse.Status_OK
            Else
                Return DALRADEXResponse.Status_FAILED
            End If
        Catch
            Return DALRADEXResponse.Status_FAILED
        End Try
    End Function


    ' --------------------------------------------------------------
    ' Name: SendReceive
    ' In  : ManCommand oPacket, Integer iTimeOut
    ' Out : 
    ' Does: 
    ' --------------------------------------------------------------
    Private Function SendReceive(ByRef oPacket As ManCommand, ByVal iTimeOut As Integer) As IMTMSResponse
        ' Sends a packet over the tunnel and blocks until TCP_Received delivers the reply with the
        ' same sequence or the timeout ends. Command uses 600000 ms, which is ten minutes.
        Try
            Dim oConnection As TCPTools.TCPClient = Connection(GeneralConvert.Int2Bytes(Setting.PosID))

            If (oConnection Is Nothing) Then
                Return DALRADEXResponse.Status_FAILED
            End If


            Dim oCommand As New TunnelCommand

            ' The sequence from the shared counter becomes the packet's CommandNumber.
            ' TCP_Received matches on it.
            oCommand.Sequence = Threading.Interlocked.Increment(iSequence)
            oCommand.WaitResponse = New Threading.AutoResetEvent(False)
            oPacket.CommandNumber = oCommand.Sequence
            oPacket.PacketType = ManCommand.ePacketType.CommandFromMobileTerminal

            ' The command is registered for matching before the send, so that a quick reply finds
            ' it. It leaves the list when the send fails, the reply comes or the wait ends.
            arrCommands.Add(oCommand)

            If oConnection.Send(oPacket.PacketGet) = False Then
                ' Failed
                arrCommands.Remove(oCommand)
                Return DALRADEXResponse.Status_FAILED
            End If

            ' Wait for response
            If oCommand.WaitResponse.WaitOne(iTimeOut, False) = True Then
                ' The reply overwrites the caller's packet, which is passed ByRef, before it is
                ' returned as response data.
                oPacket.PacketSet(oCommand.Response.PacketGet())
                Log.Write(GeneralConvert.Bytes2Hex(oPacket.PacketGet))
                ' Removed after the wait, so a late duplicate reply finds no entry.
                arrCommands.Remove(oCommand)
                Return New DALRADEXResponse(DALRADEXStatus.OK, oPacket.PacketGet())
            Else
                ' Failed
                arrCommands.Remove(oCommand)
                Return DALRADEXResponse.Status_FAILED
            End If

        Catch
            Return DALRADEXResponse.Status_FAILED
        Finally
        End Try
    End Function


    ' --------------------------------------------------------------
    ' Name: SendReceiveCommand
    ' In  : IMTMSCommand oCommand, Long lConnID
    ' Out : 
    ' Does: 
    ' --------------------------------------------------------------
    Private Function SendReceiveCommand(ByRef oCommand As IMTMSCommand, ByVal lConnID As Long) As IMTMSResponse
        ' Routes a command to a terminal connection through CommandRedirect and turns the
        ' terminal's reply into a response for the caller. Successes and failures are counted in
        ' oStats.
        Try
            ' Route
            Dim oResponse As IMTMSResponse
            ' The fixed target 10008 receives the command with the chosen terminal's connection
            ' ID.
            RaiseEvent CommandRedirect(10008, ApplicationID, lConnID, oCommand, oResponse)

            Log.Write("SendCommand status: " & oResponse.Status.ToString)


            ' Only an OK status leads to parsing the data; any other status is counted and
            ' answered with FAILED.
            If oResponse.Status = DALRADEXStatus.OK Then
                oStats.SendReceiveCommand += 1

                ' Open response
                Dim oMSG As ManCommand = OpenResponse(oResponse.Data)
                If oMSG Is Nothing Then
                    ' Invalid packet
                    oStats.SendReceiveCommandFailed += 1
                End If

                ' Send reply to TCP device
                Return New DALRADEXResponse(DALRADEXStatus.OK, oMSG.PacketGet())
            Else
                ' Failed status
                oStats.SendReceiveCommandFailed += 1
            End If

            ' Returned an error, exit
            Return DALRADEXResponse.Status_FAILED
        Catch
            Log.AppError("SendReceiveCommand")
            Return DALRADEXResponse.Status_FAILED
        End Try
    End Function

    ' --------------------------------------------------------------
    ' Name: OpenResponse
    ' In  : Byte() sData
    ' Out : 
    ' Does: 
    ' --------------------------------------------------------------
    Private Function OpenResponse(ByVal sData() As Byte) As ManCommand
        ' Parses a terminal's reply and relabels it as a response to the terminal. Types other
        ' than the two below give Nothing.
        Try
            ' The message shall be in the response class
            Dim oMSG As New ManCommand
            ' ACUFrame is cleared before PacketSet, so the bytes are parsed with that setting off.
            oMSG.ACUFrame = False
            oMSG.PacketSet(sData)

            If oMSG.PacketType = ManCommand.ePacketType.CommandToMobileTerminal OrElse _
                oMSG.PacketType = ManCommand.ePacketType.CommandResponseFromServer Then
            Else
                Log.Write("Packet type not supported")
                Return Nothing
            End If

            ' Change packet type
            oMSG.PacketType = ManCommand.ePacketType.CommandResponseToTerminal

            Return oMSG

        Catch
            Log.AppError("OpenResponse")
            Return Nothing
        End Try
    End Function


#End Region

#Region " OPC2 Class "

    ''' <summary>
    ''' One translated text: the numeric ID matched against eMessages and the display text.
    ''' </summary>
    Private Class Message
        Public ID As Integer
        Public Value As String
    End Class

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Values are the message IDs looked up in the language file. Only Cancel and SelectTerminal
    ''' are used in this class.
    ''' </summary>
    Private Enum eMessages
        Cancel = 1
        [Continue] = 2
        GiveTerminalName = 3
        SelectTerminal = 4
    End Enum

#End Region

#Region " Star / End "

    ''' <summary>
    ''' Nothing is set up here. Fields get their values from their initializers, and the work starts
    ''' in ServerStart.
    ''' </summary>
    Public Sub New()
        MyBase.New()

    End Sub

#End Region

#Region " Events "

    ''' <summary>
    ''' Forwards text messages from the TCP client to this application's log. It is attached in
    ''' ConnectTunnel and detached whenever the client is closed.
    ''' </summary>
    Private Sub oTCPEventSink_Message(ByVal oSender As TCPTools.TCPClient, ByVal sMessage As String)
        Log.Write(sMessage)
    End Sub

#End Region

End Class
