' Bridges a payment-terminal client link with the application identified by Setting.BaxiAppId and
' with a GUI application, keeping a table of TCP connections and a table of known terminals.
' Connection open and close notices keep those tables in step, and each open wakes a background
' thread. That thread asks every connection for its terminal ID and pairs connections with
' terminals, names new terminals through the GUI, and forwards a stored admin-ready command.
' Command routes incoming traffic: code 1 goes out to a terminal connection and code 2 goes to the
' Setting.BaxiAppId application. The shared flags bTransferAmount, bConnectionListExec and
' bAdmReady order the two so that a pass never runs during a transfer and a transfer never starts
' during a pass. ServerStart must run before Command does anything, and ServerStop saves the
' terminal list and lets the thread exit.
Imports Velvero.DALRADEXInterface
Imports Velvero.DALRADEXTools
Imports Velvero.DALRADEXClientTools
Imports Velvero.DALRADEXClientTools.DialogMessage
Imports Velvero.DALRADEXInterface.DALRADEXResponse
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Threading

Public Class BaxiTCP
    Implements IApplication
    Implements IStatProvider
    Implements ISettingsProvider
    Implements ISettings

#Region " Property Name "
    Private Shared ReadOnly sDefaultShortName As String = "AppBaxiTCP"
    ''' <summary>
    ''' Takes the three characters that follow "Version=" in the assembly's full name, so only the
    ''' start of the version number shows in Name.
    ''' </summary>
    Private Shared ReadOnly sLongName As String = "Application Baxi TCP v" & Mid(System.Reflection.Assembly.GetExecutingAssembly.FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly.FullName, "Version=") + 8, 3)
#End Region

#Region " Constant "
    ''' <summary>
    ''' Used as the source application ID when forwarding code 2 commands. An ApplicationID equal to
    ''' it keeps the log short name without a suffix.
    ''' </summary>
    Private Const iDefaultApplicationID As Int32 = 20796
#End Region

#Region " Events "
    Public Event CommandConnection(ByVal ConnectionID As Int64, ByVal ApplicationID As Int32, ByRef CmdData As IMTMSCommand, ByRef CmdResponse As IMTMSResponse) Implements IApplication.CommandConnection
    Public Event CommandConnectionNoResponse(ByVal ConnectionID As Long, ByVal ApplicationID As Int32, ByVal CmdData As IMTMSCommand) Implements IApplication.CommandConnectionNoResponse
    Public Event CommandRedirect(ByVal ApplicationID As Int32, ByVal AppIDSource As Int32, ByVal ConnectionID As Int64, ByRef CmdData As IMTMSCommand, ByRef CmdResponse As IMTMSResponse) Implements IApplication.CommandRedirect
#End Region

#Region " Property Variables "
    ''' <summary>
    ''' One Connection per open client TCP connection. Entries are added in NotifyConnectionOpen,
    ''' removed in NotifyConnectionClose, and walked by the ConnectionList thread.
    ''' </summary>
    Private ReadOnly arrConnections As New SafeCollection
    ''' <summary>
    ''' Terminals persist across connections. They are loaded from Terminals.xml, added by the
    ''' ConnectionList thread when an unknown ID answers, and saved by WriteTerminals with ID and
    ''' Name only.
    ''' </summary>
    Private ReadOnly arrTerminals As New SafeCollection
    ''' <summary>
    ''' Holds Nothing when Language.xml is missing or holds no usable message, and GetTextByEnum
    ''' then falls back to the enum names.
    ''' </summary>
    Private arrMessages As SafeCollection
    ''' <summary>
    ''' Holds Nothing when DeviceAttribute.xml is missing or empty. ServerStart counts that case in
    ''' LoadDeviceAttributeFailed.
    ''' </summary>
    Private arrDeviceAttribute As SafeCollection

#End Region

#Region " Variables "
    Private ReadOnly Log As New LogWriter("AppBaxiTCP.Application", sDefaultShortName)
    Private Setting As New SettingPrivate
    Private ReadOnly oStats As New StatsPrivate
    ''' <summary>
    ''' Command answers Status_NotAvailable while this is False. The ConnectionList thread leaves
    ''' its loop once it turns False.
    ''' </summary>
    Private bApplicationRunning As Boolean = False
    ''' <summary>
    ''' True for code 1 commands whose first byte is S or I. Such commands skip the terminal choice
    ''' and reuse lCurrentlyConnected.
    ''' </summary>
    Private bAdminCmd As Boolean = False
    ''' <summary>
    ''' Set when an S command carries one of the two ready byte pairs. The ConnectionList thread
    ''' then sends AdmCmd to every connection and clears the flag.
    ''' </summary>
    Private bAdmReady As Boolean = False
    ''' <summary>
    ''' True while a Q command is in flight. The ConnectionList thread sleeps in 100 ms steps until
    ''' it drops, so a pass never runs during a transfer.
    ''' </summary>
    Private bTransferAmount As Boolean = False
    Private bConnected As Boolean = False
    ''' <summary>
    ''' -1 means no connection has been picked yet. Each non-admin code 1 command overwrites it, and
    ''' admin commands only fill it when it is still negative.
    ''' </summary>
    Private lCurrentlyConnected As Int64 = -1
    ''' <summary>
    ''' Milliseconds (Ticks \ 10000) when the last pass started. It is compared with
    ''' Setting.WaitResolveTime to limit how often Command triggers a new pass.
    ''' </summary>
    Private lLastConnectionListTime As Int64
    ''' <summary>
    ''' True during a ConnectionList pass. Command code 1 refuses to run while it is set, so
    ''' terminal pairing cannot change under a transaction.
    ''' </summary>
    Private bConnectionListExec As Boolean

    ''' <summary>
    ''' A fixed reply that Command code 2 returns without forwarding, also in the same message as
    ''' its failure status 10.
    ''' </summary>
    Private ReadOnly StdResponse() As Byte = New Byte() {0, 4, 91, 48, 48, 93}
    Private ReadOnly LocalMode() As Byte = New Byte() {68, 33, 48}

    ''' <summary>
    ''' Copy of the last ready S command. Send_Adm_Ready sends it, so it must be set before
    ''' bAdmReady is.
    ''' </summary>
    Private AdmCmd As ByteArray 'For SDI ADM ready command
    Private dLastConnectionListDateTime As Date
    Private oThreadConnectionList As System.Threading.Thread
    ''' <summary>
    ''' Signalled by Command, NotifyConnectionOpen and ServerStop to wake the ConnectionList thread
    ''' for one pass.
    ''' </summary>
    Private ReadOnly oConnectionList As New AutoResetEvent(False)
#End Region

#Region " Handles Events "
    ''' <summary>
    ''' Adds a suffix in debug mode so the running mode shows wherever the name is logged, for
    ''' example in ServerStart and ServerStop.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IApplication.Name
        Get
            If Setting.DebugMode Then
                Return sLongName & " (DebugMode)"
            Else
                Return sLongName
            End If
        End Get
    End Property

    ''' <summary>
    ''' Dispatches on oCommand.Command. Code 1 sends the payload to a chosen terminal connection,
    ''' code 2 redirects it to the Setting.BaxiAppId application, code 10 is a no-op OK, and code
    ''' 6002 shows the terminal table on the GUI. Other codes, and code 2 when BaxiAppId is not
    ''' positive, fall through to the unknown-command count. Any exception is logged and returned as
    ''' Status_FAILED.
    ''' </summary>
    Public Function Command(ByVal lConnectionID As Int64, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
        Try
            If Not bApplicationRunning Then Return Status_NotAvailable
            oStats.Command += 1
            ' Ticks \ 10000 turns 100 ns ticks into milliseconds. With WaitResolveTime at 10000, a
            ' pass that started 12000 ms ago allows a new one, while one started 3000 ms ago does
            ' not, so repeated commands cannot flood the thread.
            If (arrTerminals.Count = 0 Or arrConnections.Count = 0) AndAlso (Now.Ticks \ 10000 - lLastConnectionListTime) > Setting.WaitResolveTime Then oConnectionList.Set()          'If no terminals close are available to this connection 
            Select Case oCommand.Command
                Case 1 'ddd cccc cccc cccc
                    ' A terminal that was never seen cannot be addressed, so code 1 needs at least
                    ' one terminal loaded or discovered.
                    If arrTerminals.Count = 0 Then Log.Write("No terminals available") : Return Status_NotAvailable
                    If bConnectionListExec Then Log.Write("Cannot proceed because connectionlist is executed") : Return Status_NotAvailable
                    ' Cleared on every code 1 command, so only a Q command currently being sent
                    ' holds back the ConnectionList thread.
                    bTransferAmount = False
                    Dim aCmd As New ByteArray(oCommand.Data)

                    Select Case aCmd.ValueByte(0)
                        Case 97 'a
                            'This means Check if terminal online oa no transaction going
                            Return Status_OK
                        Case 81 'Q
                            bTransferAmount = True
                            bAdminCmd = False
                        Case 83 'S
                            ' Byte 25 with either of the two byte-26 values marks the ready form.
                            ' That form is not sent now: it is stored, and the next ConnectionList
                            ' pass delivers it to every connection.
                            If (aCmd.ValueByte(25) = 49 AndAlso aCmd.ValueByte(26) = 49) _
                                Or (aCmd.ValueByte(25) = 49 AndAlso aCmd.ValueByte(26) = 48) Then
                                bAdmReady = True
                                AdmCmd = aCmd
                                oConnectionList.Set()
                                Return Status_OK
                            End If
                            bAdminCmd = True
                        Case 73 'I
                            bAdminCmd = True
                        Case Else 'Any unknown flag ("?" for now)
                            bAdminCmd = False
                    End Select

                    ' Builds the rows for the GUI selection list. Column 0 holds the terminal ID
                    ' returned as the choice, column 1 its name, and column 2 the cancel text.
                    ' With exactly one connected terminal, sMatchConnection ends as that
                    ' terminal's ID.
                    Dim iCount As Integer = 0
                    Dim sMatchConnection As String = ""
                    ' Sized for all terminals, but only the first iCount rows are filled and only
                    ' iCount rows are passed on.
                    Dim arrString(arrTerminals.Count - 1, 2) As String
                    Dim oTerminal As Terminal
                    For Each oTerminal In arrTerminals
                        ' Every terminal loses its TransactionGoing mark before a new command.
                        ' Only the target of a Q command gets it back further down.
                        oTerminal.TransactionGoing = False
                        If oTerminal.Connected Then
                            arrString(iCount, 0) = oTerminal.ID
                            arrString(iCount, 1) = oTerminal.Name
                            arrString(iCount, 2) = GetTextByEnum(eMessages.Cancel) 'Player cancelled
                            sMatchConnection = oTerminal.ID
                            iCount += 1
                        End If
                    Next
                    ' No terminal is connected even though terminals exist. A pass is requested
                    ' again under the WaitResolveTime limit so that a connection whose terminal is
                    ' not yet paired can be resolved.
                    If iCount = 0 Then
                        'Here we must have connection list to solve issues if terminal becomes connected and not yet in list
                        If (Now.Ticks \ 10000 - lLastConnectionListTime) > Setting.WaitResolveTime Then oConnectionList.Set()
                        Log.Write("No connected terminals available")
                        Return Status_NotAvailable
                    ElseIf iCount > 1 AndAlso Not bAdminCmd Then
                        ' On success the GUI writes the chosen terminal ID into sMatchConnection.
                        ' A failed call, an invalid choice or a cancel ends the command with
                        ' Status_FAILED.
                        If Not GetConfirmMultiple(Setting.GuiAppId, GetTextByEnum(eMessages.SelectTerminal), iCount, arrString, sMatchConnection) Then Return Status_FAILED
                    End If

                    Dim oTerminalCommand As New DALRADEXCommand
                    ' Frames the payload as a 2-byte length from Short2Bytes followed by the
                    ' bytes, so a 20-byte command becomes a 22-byte buffer. Send_Device_Attribute
                    ' and Send_Adm_Ready use the same framing.
                    Dim buffRequest As New UnsafeBufferAllocatedDynamic(aCmd.Len + 2)
                    buffRequest.Write(GeneralConvert.Short2Bytes(aCmd.Len))
                    buffRequest.Write(aCmd.Array)
                    oTerminalCommand.Data = buffRequest.Peek

                    Dim oCmdResponse As IMTMSResponse = Nothing
                    Dim lSecConnectionID As Int64 = 0
                    ' GetConnectionByTerminal returns 0 when the ID is unknown, and that 0 is then
                    ' used as the target connection.
                    If Not bAdminCmd Then
                        lSecConnectionID = GetConnectionByTerminal(sMatchConnection)
                        lCurrentlyConnected = lSecConnectionID
                    Else
                        ' The first admin command after start pins the connection. Later admin
                        ' commands go to whatever the last normal command chose.
                        If lCurrentlyConnected < 0 Then lCurrentlyConnected = GetConnectionByTerminal(sMatchConnection)
                        lSecConnectionID = lCurrentlyConnected  'We should only have one connection for admin commands
                    End If

                    ' Marks the target terminal so the transfer shows on its record.
                    ' bTransferAmount meanwhile keeps the ConnectionList thread waiting.
                    If bTransferAmount Then
                        Dim oTerminalConnection As Terminal = GetTerminalByConnection(lSecConnectionID)
                        If Not oTerminalConnection Is Nothing Then oTerminalConnection.TransactionGoing = True
                    End If
                    ' The connection layer fills oCmdResponse by reference. Its Data is returned
                    ' unchanged inside a status-0 response.
                    RaiseEvent CommandConnection(lSecConnectionID, 10002, oTerminalCommand, oCmdResponse)
                    If oCmdResponse.Status <> 0 Then
                        Return Status_FAILED
                    End If
                    Return New DALRADEXResponse(0, oCmdResponse.Data)
                Case 2 '*abc
                    ' Without a target application code 2 is not handled and counts as an unknown
                    ' command below.
                    If Setting.BaxiAppId <= 0 Then Exit Select

                    Dim aCmd As New ByteArray(oCommand.Data)
                    Dim bCmd As Byte = aCmd.ValueByte(0)
                    Dim bKeepAlive As Boolean = False
                    ' D messages count as keep-alives. Bytes 1 and 2 with these values, on a
                    ' terminal whose DeviceAttribute flag is set, are answered locally once: the
                    ' flag is cleared, so the next such message is forwarded.
                    If bCmd = 68 Then 'D 
                        If aCmd.ValueByte(1) = 32 AndAlso aCmd.ValueByte(2) = 48 Then
                            Dim oTerminal As Terminal = GetTerminalByConnection(lConnectionID)
                            If Not oTerminal Is Nothing Then
                                If oTerminal.DeviceAttribute Then
                                    oTerminal.DeviceAttribute = False
                                    Return New DALRADEXResponse(0, StdResponse)
                                End If
                            End If
                        End If
                        ' A keep-alive also ends any transfer mark, letting a waiting
                        ' ConnectionList pass go ahead.
                        bKeepAlive = True
                        bTransferAmount = False
                    ElseIf bCmd = 98 Then 'b
                        Return New DALRADEXResponse(0, StdResponse)
                    End If

                    ' Sends the raw payload unchanged under Setting.BaxiEventCommand, 6001 by
                    ' default.
                    Dim CmdSend As New DALRADEXCommand(Setting.BaxiEventCommand, oCommand.Data)
                    Dim ResponseBaxi As IMTMSResponse = Nothing

                    ' Connection ID 0 is passed because the target is an application, not a TCP
                    ' connection. The reply comes back through ResponseBaxi by reference.
                    RaiseEvent CommandRedirect(Setting.BaxiAppId, iDefaultApplicationID, 0, CmdSend, ResponseBaxi)

                    ' A failed redirect still answers with the fixed reply bytes, but carries
                    ' status 10 so the caller can tell.
                    If ResponseBaxi.Status <> 0 Then
                        Return New DALRADEXResponse(10, StdResponse)
                    End If

                    ' The reply is length-prefixed the same way as outgoing terminal data before
                    ' it goes back to the caller.
                    Dim buffReceive As New UnsafeBufferAllocatedDynamic(ResponseBaxi.Data.Length + 2)
                    buffReceive.Write(GeneralConvert.Short2Bytes(ResponseBaxi.Data.Length))
                    buffReceive.Write(ResponseBaxi.Data)

                    ' Counts connected terminals. When there are more open connections than
                    ' connected terminals, at least one connection is unpaired, so a pass is
                    ' requested to identify it.
                    If bKeepAlive Then
                        Dim iFreeTerminals As Integer = 0
                        For Each oTerminal As Terminal In arrTerminals
                            If oTerminal.Connected Then iFreeTerminals += 1
                        Next
                        If arrConnections.Count > iFreeTerminals Then oConnectionList.Set()
                    End If


                    Return New DALRADEXResponse(0, buffReceive.Peek)
                Case 10
                    Return Status_OK
                ' Shows the terminal table on the GUI application in Setting.GuiAppId.
                Case 6002
                    ShowTerminalInfo()
                    Return Status_OK
                Case Else
            End Select
            ' Reached by codes without a case and by code 2 when BaxiAppId is not positive.
            oStats.UnknownCommand += 1
            Log.Write("UnknownCommand", lConnectionID)
            Return Status_UnknownCommand
        Catch
            Log.AppError("Command", lConnectionID)
            Return Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Only connections whose name starts with Setting.ServerTCPAppName belong here. Every terminal
    ''' bound to the closing ID is marked disconnected but stays in arrTerminals with its name, so
    ''' it can be paired again later.
    ''' </summary>
    Public Sub NotifyConnectionClose(ByVal sConnectioName As String, ByVal lConnectionID As Int64) Implements IApplication.NotifyConnectionClose
        Try
            If Setting.ServerTCPAppName = Left(sConnectioName, Len(Setting.ServerTCPAppName)) Then  'This is client instance
                Dim oConnection As Connection = GetConnectionByID(lConnectionID)
                If Not oConnection Is Nothing Then
                    Log.Write("Removing connection: " & oConnection.IP)
                    Log.Write("Removing ConnectionID: " & oConnection.ConnectionID)
                    Dim oTerminal As Terminal
                    For Each oTerminal In arrTerminals
                        If oTerminal.ConnectionID = oConnection.ConnectionID Then
                            Log.Write("Setting terminal connected to false: " & oTerminal.ID)
                            oTerminal.Connected = False
                        End If
                    Next
                End If
                arrConnections.Remove(oConnection)
            End If
        Catch
            Log.AppError("NotifyConnectionClose")
        End Try
    End Sub

    ''' <summary>
    ''' Client instances are not created from XML settings here, so the request always reports
    ''' False.
    ''' </summary>
    Public Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements IApplication.AddClient
        Return False
    End Function

    ''' <summary>
    ''' For client connections, strips the ServerTCPAppName prefix and uses what CutString returns
    ''' at ':' as the IP. It records the connection once per ID and marks any terminal with that IP
    ''' connected, then wakes the ConnectionList thread to confirm the terminal ID.
    ''' </summary>
    Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Int64) _
        Implements IApplication.NotifyConnectionOpen
        Try
            ' A name such as ServerTCPAppName followed by an address passes this test. Names from
            ' other servers are ignored.
            If Setting.ServerTCPAppName = Left(sConnectionName, Len(Setting.ServerTCPAppName)) Then  'This is client instance
                sConnectionName = Right(sConnectionName, Len(sConnectionName) - Len(Setting.ServerTCPAppName))
                Dim IP As String = GeneralConvert.CutString(sConnectionName, ":")

                ' A repeated open notice for the same ID does not add a second Connection.
                Dim oConnection As Connection = GetConnectionByID(lConnectionID)
                If oConnection Is Nothing Then
                    oConnection = New Connection
                    oConnection.ConnectionID = lConnectionID
                    oConnection.IP = IP
                    arrConnections.Add(oConnection)
                    Log.Write("Adding connection: " & oConnection.IP)
                    Log.Write("Adding connectionID: " & oConnection.ConnectionID)
                End If

                ' Matching by IP only works for terminals seen in an earlier pass, because IP is
                ' not saved to Terminals.xml. Clearing DeviceAttribute means the first D reply
                ' after reconnecting is forwarded until a pass sets the flag again.
                Dim oTerminal As Terminal = GetTerminalByIP(IP)
                If Not oTerminal Is Nothing Then
                    oTerminal.DeviceAttribute = False
                    oTerminal.ConnectionID = lConnectionID
                    oTerminal.Connected = True
                End If

                ' Waits Setting.NotifyConncetionOpenSleepTime ms, 100 by default, before the pass
                ' is requested.
                System.Threading.Thread.Sleep(Setting.NotifyConncetionOpenSleepTime)
                oConnectionList.Set()
            End If
        Catch
            Log.AppError("NotifyConnectionOpen")
        End Try
    End Sub

    ''' <summary>
    ''' Sets bApplicationRunning first, because the ConnectionList thread's loop condition reads it
    ''' and would exit at once otherwise. It prepares the data folder and loads messages, device
    ''' attributes and terminals. The thread is started only when none exists, so a second start
    ''' does not create two.
    ''' </summary>
    Public Function ServerStart() As Boolean Implements IApplication.ServerStart
        Try
            bApplicationRunning = True
            Log.Write("Start " & Name)

            ' ApplicationFolder ends with a backslash, so file names are appended directly to it.
            If Not Directory.Exists(Setting.ApplicationFolder) Then Directory.CreateDirectory(Setting.ApplicationFolder)
            ' Default copies from the program folder are used only when the data folder has no
            ' file yet, so edited files in the data folder are never overwritten.
            If Not File.Exists(Setting.ApplicationFolder & "DeviceAttribute.xml") AndAlso File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DeviceAttribute.xml") Then File.Copy(AppDomain.CurrentDomain.BaseDirectory & "DeviceAttribute.xml", Setting.ApplicationFolder & "DeviceAttribute.xml")
            ' The language file is stored under a prefixed name in the program folder and copied
            ' as plain Language.xml.
            If Not File.Exists(Setting.ApplicationFolder & "Language.xml") AndAlso File.Exists(AppDomain.CurrentDomain.BaseDirectory & "20796_Language.xml") Then File.Copy(AppDomain.CurrentDomain.BaseDirectory & "20796_Language.xml", Setting.ApplicationFolder & "Language.xml")
            If File.Exists(Setting.ApplicationFolder & "Language.xml") Then arrMessages = LoadMessages(FileMisc.FileRead(Setting.ApplicationFolder & "Language.xml"))
            If File.Exists(Setting.ApplicationFolder & "DeviceAttribute.xml") Then arrDeviceAttribute = LoadDeviceAttribute(FileMisc.FileRead(Setting.ApplicationFolder & "DeviceAttribute.xml"))
            ' A missing or empty device attribute file is counted, and start still goes ahead.
            If arrDeviceAttribute Is Nothing Then oStats.LoadDeviceAttributeFailed += 1
            ' LoadTerminals adds the terminals that arrTerminals does not hold yet, so a restart
            ' keeps the ones it knows.
            If File.Exists(Setting.ApplicationFolder & "Terminals.xml") Then LoadTerminals(FileMisc.FileRead(Setting.ApplicationFolder & "Terminals.xml"))

            If oThreadConnectionList Is Nothing Then
                oThreadConnectionList = New System.Threading.Thread(AddressOf ConnectionList)
                oThreadConnectionList.Start()
            End If
            Return True
        Catch
            Log.AppError("ServerStart")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves the terminal names and clears the running flag. Clearing bTransferAmount releases the
    ''' thread from its transfer wait, and the Set wakes it so it can finish a pass, see the cleared
    ''' flag and exit.
    ''' </summary>
    Public Function ServerStop() As Boolean Implements IApplication.ServerStop
        Try
            WriteTerminals()
            bApplicationRunning = False
            bTransferAmount = False
            oConnectionList.Set()
            Log.Write("Stop " & Name)
            Return True
        Catch
            Log.AppError("ServerStop")
            Return False
        End Try
    End Function
#End Region

#Region " Implements ISettings "
    ''' <summary>
    ''' A few keys are answered from live state, such as "running" and "stats". Every other key is
    ''' looked up in SettingPrivate. Keys are matched case-insensitively.
    ''' </summary>
    Private Function ReadSetting(ByVal sSetting As String) As Object Implements ISettings.Read
        Try
            Select Case LCase(sSetting)
                Case "shortname"
                    Return Log.ShortName
                Case "running"
                    Return bApplicationRunning
                Case "applicationid"
                    Return ApplicationID
                Case "stats"
                    Return Stats2String()
                Case Else
                    Return Setting.Read(sSetting)
            End Select
        Catch
            Log.AppError("SettingRead")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' debugmode updates both the settings and the log. gui and inst_gui expect an IApplication and
    ''' keep only its ApplicationID. Any exception, for example a value of the wrong type, makes the
    ''' call return False.
    ''' </summary>
    Private Function WriteSetting(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
        Try
            Select Case LCase(sSetting)
                Case "debugmode"
                    Setting.DebugMode = oValue
                    Log.DebugMode = oValue
                Case "log"
                    Log.TargetLog = oValue
                Case "applicationid"
                    Me.ApplicationID = oValue
                Case "gui", "inst_gui"
                    Setting.GuiAppId = CType(oValue, IApplication).ApplicationID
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
    ''' Reads the XML settings through SettingBase.ReadXMLTo, which receives this object as the
    ''' ISettings target.
    ''' </summary>
    Private Function ReadXML(ByRef oNodeSettings As XmlNode) As Boolean Implements ISettings.ReadXML
        Return SettingBase.ReadXMLTo(oNodeSettings, Me)
    End Function

    Private Function List() As String() Implements ISettings.List
        Return Setting.List()
    End Function
#End Region


    Public ReadOnly Property Settings() As ISettings Implements ISettingsProvider.Settings
        Get
            Return Me
        End Get
    End Property

#Region " Stats Handling "
    ''' <summary>
    ''' Log statistics are taken before the Try, so when the terminal part fails the log part is
    ''' still returned.
    ''' </summary>
    Private Function Stats2String() As String
        'Writing Application local stats
        Dim sStats As String = Log.Stats.StatString("Log.")
        Try
            sStats &= "LastConnectionListExecuteTime: " & dLastConnectionListDateTime & vbNewLine
            sStats &= GetTerminalInfo()
            Return sStats
        Catch
            Log.AppError("Stats2String")
            Return sStats
        End Try
    End Function

    Public ReadOnly Property Stats() As IStatBag Implements IStatProvider.Stats
        Get
            Return oStats
        End Get
    End Property
#End Region

#Region " ApplicationID "
    ''' <summary>
    ''' Setting a non-default ID renames the log: an ID of 20800 gives the short name
    ''' "AppBaxiTCP.20800".
    ''' </summary>
    Public Property ApplicationID() As Int32 Implements IApplication.ApplicationID
        Get
            Return Setting.ApplicationID
        End Get
        Set(ByVal iValue As Int32)
            Setting.ApplicationID = iValue
            If Setting.ApplicationID = iDefaultApplicationID Then
                Log.ShortName = sDefaultShortName
            Else
                Log.ShortName = sDefaultShortName & "." & Setting.ApplicationID
            End If
        End Set
    End Property
#End Region

#Region " Private Classes "
    ''' <summary>
    ''' Defaults for every setting. Times are in milliseconds, and fields are read and written by
    ''' name through SettingBase.
    ''' </summary>
    Private Class SettingPrivate : Inherits SettingBase
        Protected Friend MTMSID As Int32
        Protected Friend DebugMode As Boolean = False
        Protected Friend ApplicationID As Int32 = iDefaultApplicationID
        Protected Friend BaxiEventCommand As Int32 = 6001
        Protected Friend BaxiAppId As Int32 = 20895
        ''' <summary>
        ''' Files live in a folder under the program directory, which ServerStart creates when it is
        ''' missing.
        ''' </summary>
        Protected Friend ApplicationFolder As String = AppDomain.CurrentDomain.BaseDirectory & "ApplicationData_20796\"
        Protected Friend LanguageXML As String = "Language.xml"
        Protected Friend BroadCast As String = "BaxiLink"
        Protected Friend ServerTCPAppName As String = "ServerTCPSDI"
        Protected Friend TerminalID As String
        Protected Friend GuiAppId As Int32
        Protected Friend LinkControlTimeout As Int32 = 12000
        ''' <summary>
        ''' Minimum gap in ms between passes triggered from Command.
        ''' </summary>
        Protected Friend WaitResolveTime As Integer = 10 * 1000
        Protected Friend ThreadConnectionListSleepTime As Int32 = 500
        Protected Friend NotifyConncetionOpenSleepTime As Int32 = 100
        Protected Friend Language As String = "en"
    End Class

    ''' <summary>
    ''' Counters exposed through IStatProvider.Stats, and incremented directly by Command,
    ''' ServerStart and LoadTerminals.
    ''' </summary>
    Private Class StatsPrivate : Inherits StatBagBase
        Protected Friend Command As Int64
        Protected Friend UnknownCommand As Int64
        Protected Friend SendCommandFailed As Int64
        Protected Friend LoadTerminalsFailed As Int64
        Protected Friend LoadDeviceAttributeFailed As Int64
    End Class

    Private Class DevAttr
        Public ID As Int32
        Public Name As String
        Public Value As String
    End Class

    Private Class Message
        Public ID As Int32
        Public Value As String
    End Class

    ''' <summary>
    ''' An open TCP connection from the client server, identified by the ID the host assigns and by
    ''' the IP taken from its name.
    ''' </summary>
    Private Class Connection
        Protected Friend ConnectionID As Int64
        Protected Friend IP As String
        Protected Friend ReRoute As Boolean
        Protected Friend TerminalID As String
    End Class

    ''' <summary>
    ''' A known payment terminal. ID and Name are saved to Terminals.xml; the other fields are
    ''' runtime state reset on each start.
    ''' </summary>
    Private Class Terminal
        Protected Friend ID As String
        Protected Friend Name As String
        Protected Friend IP As String
        Protected Friend ConnectionID As Int64
        Protected Friend Connected As Boolean
        Protected Friend TransactionGoing As Boolean
        Protected Friend LastConnectionTime As DateTime
        ''' <summary>
        ''' Set after a successful device-attribute exchange and cleared after one matching D
        ''' message in Command code 2, or when the connection reopens.
        ''' </summary>
        Protected Friend DeviceAttribute As Boolean
    End Class
#End Region

#Region " Terminal "
    ''' <summary>
    ''' Linear search of arrConnections. It returns the first match or Nothing, and Nothing also on
    ''' error.
    ''' </summary>
    Private Function GetConnectionByID(ByVal lConnection As Int64) As Connection
        Try
            Dim oConnection As Connection
            For Each oConnection In arrConnections
                If oConnection.ConnectionID = lConnection Then Return oConnection
            Next
            Log.Debug("Failed to find connection: " & lConnection)
            Return Nothing
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The first terminal whose ConnectionID matches wins. A stale terminal still holding an old ID
    ''' could match too, because ConnectionID is not cleared on close.
    ''' </summary>
    Private Function GetTerminalByConnection(ByVal lConnection As Int64) As Terminal
        Try
            Dim oTerminal As Terminal
            For Each oTerminal In arrTerminals
                If oTerminal.ConnectionID = lConnection Then Return oTerminal
            Next
            Log.Debug("Failed to find terminal for connection: " & lConnection)
            Return Nothing
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return Nothing
        End Try
    End Function

    Private Function GetTerminalByID(ByVal sTerminal As String) As Terminal
        Try
            Dim oTerminal As Terminal
            For Each oTerminal In arrTerminals
                If oTerminal.ID = sTerminal Then Return oTerminal
            Next
            Log.Debug("Failed to find terminal: " & sTerminal)
            Return Nothing
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return Nothing
        End Try
    End Function

    Private Function GetTerminalByIP(ByVal sIP As String) As Terminal
        Try
            Dim oTerminal As Terminal
            For Each oTerminal In arrTerminals
                If oTerminal.IP = sIP Then Return oTerminal
            Next
            Log.Debug("Failed to find terminal with IP: " & sIP)
            Return Nothing
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the connection ID stored on the terminal, or 0 when no terminal has that ID.
    ''' </summary>
    Private Function GetConnectionByTerminal(ByVal sTerminal As String) As Int64
        Try

            Dim oTerminal As Terminal
            For Each oTerminal In arrTerminals
                If oTerminal.ID = sTerminal Then Return oTerminal.ConnectionID
            Next
            Log.Debug("Failed to find connection for terminal: " & sTerminal)
            Return 0
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return 0
        End Try
    End Function

#End Region

#Region " Terminal Create "

    ''' <summary>
    ''' Skips leading characters before the first '&lt;'. A string with no '&lt;' fails in that loop
    ''' and returns Nothing. Each deviceattribute node becomes a DevAttr. Nodes with a type
    ''' attribute get binary conversion and fixed-length handling, which works in groups of five.
    ''' </summary>
    Private Function LoadDeviceAttribute(ByRef sXML As String) As SafeCollection
        Try
            Dim oXmlDoc As XmlDocument
            Try
                Do While Left(sXML, 1) <> "<"
                    sXML = Right(sXML, Len(sXML) - 1)
                Loop

                oXmlDoc = New XmlDocument()
                ' Setting XmlResolver to Nothing stops the parser from fetching external resources
                ' named in the file.
                oXmlDoc.XmlResolver = Nothing
                oXmlDoc.LoadXml(sXML)
            Catch
                Log.Write("Failed to load LoadDeviceAttribute")
                Return Nothing
            End Try
            ' ReSharper disable TooWideLocalVariableScope
            Dim arrFound As New SafeCollection
            ' ReSharper restore TooWideLocalVariableScope
            Dim xmlNode As XmlNode = oXmlDoc("DeviceAttributes")
            If xmlNode Is Nothing Then
                Log.Write("LoadMessages: DeviceAttributes not found")
                Return Nothing
            End If

            ' iTotalCount counts typed, sized attributes within the current group of five.
            ' iTotalLen adds up how many characters those values fell short of their lengths.
            Dim iTotalCount As Byte = 0
            Dim iTotalLen As Byte = 0
            Dim dev As XmlNode
            For Each dev In xmlNode.ChildNodes
                ' ReSharper disable once SwitchStatementMissingSomeCases
                Select Case LCase(dev.Name)
                    Case "#comment"
                        'Skip comment
                    Case "deviceattribute"
                        Dim newDevAtr As New DevAttr
                        newDevAtr.ID = CInt(dev.Attributes("ID").Value)
                        newDevAtr.Name = dev.Attributes("name").Value
                        newDevAtr.Value = dev.Attributes("value").Value
                        If Not dev.Attributes("type") Is Nothing Then
                            ' The attribute found while four earlier sized ones are counted, which
                            ' is the fifth in its group, has its value replaced by Setting.MTMSID.
                            If iTotalCount = 4 Then newDevAtr.Value = CStr(Setting.MTMSID)
                            Dim sType As String = dev.Attributes("type").Value
                            ' A binary value is read in base 2 as one byte and stored as that
                            ' single character: "101" becomes the character with code 5.
                            If sType.ToLower = "binary" Then
                                newDevAtr.Value = Convert.ToChar(Convert.ToByte(newDevAtr.Value, 2))
                            End If
                            If Not dev.Attributes("length") Is Nothing Then
                                Dim sLength As String = dev.Attributes("length").Value
                                Dim iLength As Byte = Convert.ToByte(sLength, 10)
                                ' With length 4, "12" adds 2 to iTotalLen, and "123456" is cut to
                                ' "1234". A value already of that length is kept.
                                If newDevAtr.Value.Length < iLength Then
                                    iTotalLen += (iLength - newDevAtr.Value.Length)
                                ElseIf newDevAtr.Value.Length > iLength Then
                                    newDevAtr.Value = newDevAtr.Value.Substring(0, iLength)
                                End If
                                iTotalCount += 1
                                newDevAtr.Value &= ";"
                                ' On the fifth sized attribute the group closes. The accumulated
                                ' shortfall is added as trailing spaces after its ';'.
                                If iTotalCount = 5 Then
                                    iTotalCount = 0
                                    If iTotalLen > 0 Then newDevAtr.Value = newDevAtr.Value.PadRight(newDevAtr.Value.Length + (iTotalLen))
                                End If
                            End If
                        End If
                        arrFound.Add(newDevAtr)
                    Case Else
                        Log.Write("LoadScript: Unknown node " & dev.Name)
                End Select
            Next

            ' An empty result returns Nothing rather than an empty collection, so callers only
            ' test for Nothing.
            If arrFound.Count > 0 Then
                Log.Write("DeviceAttributes file loaded OK")
                Return arrFound
            Else
                Log.Write("No messages in DeviceAttributes xml")
                Return Nothing
            End If
        Catch
            Log.AppError("LoadDeviceAttribute")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Keeps messages with no Language attribute and those whose Language equals Setting.Language,
    ''' so shared entries always load. When an ID repeats, GetMessageByID finds the first one in
    ''' file order.
    ''' </summary>
    Private Function LoadMessages(ByVal sXML As String) As SafeCollection
        Try
            Dim oXmlDoc As XmlDocument
            Try
                oXmlDoc = New XmlDocument()
                oXmlDoc.XmlResolver = Nothing
                oXmlDoc.LoadXml(sXML)
            Catch
                Log.Write("Failed to load messages")
                Return Nothing
            End Try
            ' ReSharper disable TooWideLocalVariableScope
            Dim arrFound As New SafeCollection
            ' ReSharper restore TooWideLocalVariableScope

            Dim xmlNode As XmlNode = oXmlDoc("Messages")
            If xmlNode Is Nothing Then
                Log.Write("LoadMessages: Messages not found")
                Return Nothing
            End If

            Dim msg As XmlNode
            For Each msg In xmlNode.ChildNodes
                ' ReSharper disable once SwitchStatementMissingSomeCases
                Select Case LCase(msg.Name)
                    Case "#comment"
                        'Skip comment
                    Case "message"
                        Dim oMessage As New Message
                        If msg.Attributes("Language") Is Nothing Then
                            oMessage.ID = CInt(msg.Attributes("Id").Value)
                            oMessage.Value = msg.Attributes("Value").Value
                            arrFound.Add(oMessage)
                        ElseIf msg.Attributes("Language").Value = Setting.Language Then
                            oMessage.ID = CInt(msg.Attributes("Id").Value)
                            oMessage.Value = msg.Attributes("Value").Value
                            arrFound.Add(oMessage)
                        End If
                    Case Else
                        Log.Write("LoadScript: Unknown node " & msg.Name)
                End Select
            Next
            If arrFound.Count > 0 Then
                Log.Write("Language file loaded OK")
                Return arrFound
            Else
                Log.Write("No messages in language xml")
                Return Nothing
            End If
        Catch
            Log.AppError("LoadMessages")
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Builds one line per terminal and shows it through SetDisplayText. Used by Command code 6002.
    ''' </summary>
    Private Sub ShowTerminalInfo()
        Try
            Dim oTerminal As Terminal
            Dim sResult As String = ""
            For Each oTerminal In arrTerminals
                sResult &= "Terminal ID: " & oTerminal.ID & " Name:" & oTerminal.Name & " Connected:" & oTerminal.Connected & " IP:" & oTerminal.IP & vbNewLine
            Next
            SetDisplayText(sResult)
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Longer per-terminal report that also lists LastConnectionTime. It feeds the "stats" setting.
    ''' </summary>
    Private Function GetTerminalInfo() As String
        Try
            Dim oTerminal As Terminal
            Dim sResult As String = ""
            For Each oTerminal In arrTerminals
                sResult &= vbNewLine & "------------------------------" & vbNewLine & "Terminal ID: " & oTerminal.ID & vbNewLine & "Name:" & oTerminal.Name & vbNewLine & _
                 "Connected:" & oTerminal.Connected & vbNewLine & "IP:" & oTerminal.IP & vbNewLine & "LastConnectionTime:" & oTerminal.LastConnectionTime & vbNewLine
            Next
            Return sResult
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the text with DialogText and sends it as command 1004 to the GUI application. A
    ''' non-zero status is only logged.
    ''' </summary>
    Private Sub SetDisplayText(ByVal sDisplayText As String)
        Try
            Dim sDialog As String = DialogText(sDisplayText, Setting.MTMSID)
            Dim oCommand As New DALRADEXCommand(1004) 'WriteScreen()
            oCommand.Data = GeneralConvert.String2Bytes(sDialog)
            Dim cmdReponse As IMTMSResponse = Nothing
            'Send Reponse to GUI App ID
            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCommand, cmdReponse)
            If cmdReponse.Status <> 0 Then
                Log.Write("SetDisplayText: User request failed")
                Return
            End If
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the message by concatenating the values for attribute IDs 1 through
    ''' arrDeviceAttribute.Count, so it relies on the file having been loaded. It frames the message
    ''' like a code 1 command and sends it to the connection. The reply must unpack into a terminal
    ''' ID: status 0 means TerminalID was filled, 10 means the reply did not parse, and FAILED means
    ''' the send failed.
    ''' </summary>
    Private Function Send_Device_Attribute(ByVal ConnectionID As Int64, ByRef TerminalID As String) As IMTMSResponse
        Try
            Dim CmdResponse As IMTMSResponse = Nothing
            '{^ENQ^}ID;MODEL;SOFTWARE_VERSION_NUMBER;BAXI_APPLICATION_ID;MINIKIOSK_VERSION_NUMBER;{^ETB^}  20000100 12345678 0123456 31881 0120 ;\<4>\<8>\<8>\<7>\<7>
            Dim Command As New DALRADEXCommand
            Dim sMessage As String = ""
            ' An ID not in the file contributes the enum name, such as "Model", instead of a
            ' value.
            For iIndex As Int32 = 1 To arrDeviceAttribute.Count
                sMessage &= GetDeviceAttrByEnum(iIndex)
            Next
            If Setting.DebugMode Then Log.Write("DeviceAttribute: " & sMessage)
            Dim aCmd As New ByteArray(GeneralConvert.String2Bytes(sMessage))
            Dim buffRequest As New UnsafeBufferAllocatedDynamic(aCmd.Len + 2)
            buffRequest.Write(GeneralConvert.Short2Bytes(aCmd.Len))
            buffRequest.Write(aCmd.Array)
            Command.Data = buffRequest.Peek

            RaiseEvent CommandConnection(ConnectionID, 10002, Command, CmdResponse)
            If CmdResponse.Status <> 0 Then Return Status_FAILED
            ' The connection answered, but with an unusable reply. Status 10 sends the caller into
            ' its retry.
            If Not Unpack_Status_Request_Response(CmdResponse.Data, TerminalID) Then Return New DALRADEXResponse(10)
            Return New DALRADEXResponse(0)
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends the stored S command framed like other terminal data. It returns whether the
    ''' connection accepted it and does not look at the reply content.
    ''' </summary>
    Private Function Send_Adm_Ready(ByVal ConnectionID As Int64) As Boolean
        Try

            Dim CmdResponse As IMTMSResponse = Nothing
            '{^ACK^}0
            Dim Command As New DALRADEXCommand
            Dim buffRequest As New UnsafeBufferAllocatedDynamic(AdmCmd.Len + 2)
            buffRequest.Write(GeneralConvert.Short2Bytes(AdmCmd.Len))
            buffRequest.Write(AdmCmd.Array)
            Command.Data = buffRequest.Peek
            RaiseEvent CommandConnection(ConnectionID, 10002, Command, CmdResponse)
            If CmdResponse.Status <> 0 Then
                Log.Write("Send_Adm_Ready FAILED for connection: " & ConnectionID)
                Return False
            Else
                Log.Write("Send_Adm_Ready OK for connection: " & ConnectionID)
                Return True
            End If
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Walking the calls, and assuming the reads flagged True advance iPos by the bytes read, the
    ''' 21 bytes lay out as: byte 0 skipped, byte 1 test result, byte 2 bank status, bytes 3 to 10
    ''' terminal ID, 11 to 16 site, 17 to 20 version. Positions 1 and 2 must each hold one of two
    ''' values, or the reply is rejected.
    ''' </summary>
    Private Function Unpack_Status_Request_Response(ByVal sData() As Byte, ByRef sTerminalID As String) As Boolean
        Try
            ' Any other length is rejected before indexing, which keeps the fixed offsets in
            ' range.
            If sData.Length <> 21 Then Return False
            Dim sTempResponse As String = ""
            Dim aCmd As New ByteArray(sData)
            Dim iPos As Int32
            aCmd.ValueByte(iPos, True) 'Increase length
            Select Case sData(iPos)
                Case 32 '" "
                    sTempResponse = "Internal test in the ITU went OK"
                Case 33 '!
                    sTempResponse = "Internal test in the ITU went wrong"
                Case Else
                    Return False
            End Select
            aCmd.ValueByte(iPos, True) 'Increase length
            Select Case sData(iPos)
                Case 32 '" "
                    sTempResponse &= " Status: bank ONLINE"
                Case 33 '!
                    sTempResponse &= " Status: bank OFFLINE"
                Case Else
                    Return False
            End Select
            aCmd.ValueByte(iPos, True) 'Increase length
            sTempResponse &= " Terminal ID:" & GeneralConvert.Bytes2String(aCmd.ValueBytes(iPos, 8))
            sTerminalID = GeneralConvert.Bytes2String(aCmd.ValueBytes(iPos, 8, True))
            ' The ID must come out as exactly 8 characters, or the terminal is not treated as
            ' identified.
            If sTerminalID.Length <> 8 Then Return False
            sTempResponse &= " Site:" & GeneralConvert.Bytes2String(aCmd.ValueBytes(iPos, 6))
            aCmd.ValueBytes(iPos, 6, True) 'Increase length
            sTempResponse &= " Terminal version:" & GeneralConvert.Bytes2String(aCmd.ValueBytes(iPos, 4, True))
            Log.Write(sTempResponse)
            Return True
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return False
        End Try
    End Function

#End Region

#Region " Validate Data "
    ''' <summary>
    ''' Attribute IDs expected in DeviceAttribute.xml. Their names serve as fallback text when an ID
    ''' is missing.
    ''' </summary>
    Private Enum eDeviceAttributes
        CMSG = 1
        Type = 2
        Model = 3
        IDNo = 4
        Vers = 5
        Stat = 6
        Print = 7
        Display = 8
        OP1 = 9
        OP2 = 10
        OP3 = 11
        OP4 = 12
    End Enum

    ''' <summary>
    ''' Returns the configured value, the enum name when the ID is not loaded, or "" on error.
    ''' </summary>
    Private Function GetDeviceAttrByEnum(ByVal eMsg As eDeviceAttributes) As String
        Try
            Dim DevAtr As DevAttr = GetDevAttrByID(eMsg)
            If DevAtr Is Nothing Then Return eMsg.ToString 'Default to enum as text
            Return DevAtr.Value
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing without logging when no file was loaded, and logs when a loaded file lacks
    ''' the ID.
    ''' </summary>
    Private Function GetDevAttrByID(ByVal ID As Int32) As DevAttr
        Try
            If arrDeviceAttribute Is Nothing Then Return Nothing
            Dim DevAtr As DevAttr
            For Each DevAtr In arrDeviceAttribute
                If ID = DevAtr.ID Then Return DevAtr
            Next
            Log.Write("Device Attribute ID " & ID & " not found.")
            Return Nothing
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Message IDs looked up in Language.xml. Their names are shown when the file has no text for
    ''' them.
    ''' </summary>
    Private Enum eMessages
        Cancel = 1
        [Continue] = 2
        GiveTerminalName = 3
        SelectTerminal = 4
    End Enum

    ''' <summary>
    ''' Falls back to the enum name, so the prompts still read, for example as "SelectTerminal",
    ''' without a language file.
    ''' </summary>
    Private Function GetTextByEnum(ByVal eMsg As eMessages) As String
        Try
            Dim Msg As Message = GetMessageByID(eMsg)
            If Msg Is Nothing Then Return eMsg.ToString 'Default to enum as text
            Return Msg.Value
        Catch
            Log.AppError("GetTextByEnum")
            Return ""
        End Try
    End Function

    Private Function GetMessageByID(ByVal ID As Int32) As Message
        Try
            If arrMessages Is Nothing Then Return Nothing
            Dim Msg As Message
            For Each Msg In arrMessages
                If ID = Msg.ID Then Return Msg
            Next
            Log.Write("Message ID " & ID & " not found.")
            Return Nothing
        Catch
            Log.AppError("GetMessageByID")
            Return Nothing
        End Try
    End Function

    Private Function GetConfirmWithTimeout(ByVal sDisplayText As String, ByVal sTimeOut As String) As Boolean
        Try
            Dim sDialog As String = DialogSelectList_YesNoTimeout(sDisplayText, sTimeOut, Setting.MTMSID, 1, "YES", 2, "NO")
            Dim oCommand As New DALRADEXCommand(1002) 'GetResponse()
            oCommand.Data = GeneralConvert.String2Bytes(sDialog)
            Dim cmdReponse As IMTMSResponse = Nothing
            'Send Reponse to GUI App ID
            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCommand, cmdReponse)
            If cmdReponse.Status <> 0 Then
                Log.Write("GetConfirm: User request failed")
                Return False
            End If
            Dim iResp As Int32 = ReadSelectionId(cmdReponse.Data)
            If iResp = 0 Then
                Log.Write("GetConfirmWithTimeout: Not valid selection id")
                Return False
            End If
            If iResp <> 1 Then
                Log.Write("GetConfirmWithTimeout: User declined")
                Return False
            End If
            Return True
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends an input dialog as command 1001 to application iApp. Button 1 shows the Continue text
    ''' and button 2 shows sTerminalName. It returns ReadInput's button result and fills sInput, and
    ''' returns 0 on any failure.
    ''' </summary>
    Private Function GetInputString(ByVal sDisplayText As String, ByRef sInput As String, ByVal iApp As Int32, ByVal inputLen As Int32, ByVal sTerminalName As String) As Int32
        Try
            Dim sDialog As String = DialogInput_YesNo(sDisplayText, inputLen, Setting.MTMSID, 1, GetTextByEnum(eMessages.Continue), 2, sTerminalName)
            Dim oCommand As New DALRADEXCommand(1001)
            oCommand.Data = GeneralConvert.String2Bytes(sDialog)
            Dim cmdReponse As IMTMSResponse = Nothing
            'Send Reponse to GUI App ID
            RaiseEvent CommandRedirect(iApp, Setting.ApplicationID, 0, oCommand, cmdReponse)
            If cmdReponse.Status <> 0 Then
                Log.Write("GetInputString: User request failed")
                Return 0
            End If
            Log.Write(GeneralConvert.Bytes2String(cmdReponse.Data))
            Dim iResp As Int32 = ReadInput(cmdReponse.Data, sInput)
            If iResp = 0 Then
                Log.Write("GetInputString: Not valid selection id")
                Return 0
            End If
            Return iResp
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Sends a select list built from the first iChoices rows as command 1002 to iApp. sSelection
    ''' receives the chosen value. "" counts as invalid and "-1" as cancel, and both return False.
    ''' </summary>
    Private Function GetConfirmMultiple(ByVal iApp As Int32, ByVal sDisplayText As String, ByVal iChoices As Int32, ByVal sMessageArray(,) As String, ByRef sSelection As String) As Boolean
        Try
            Dim sDialog As String = DialogSelectList_MultipleChoisesArray(sDisplayText, Setting.MTMSID, sMessageArray, iChoices)
            Dim oCommand As New DALRADEXCommand(1002) 'GetResponse()
            oCommand.Data = GeneralConvert.String2Bytes(sDialog)
            Dim cmdReponse As IMTMSResponse = Nothing
            'Send Reponse to GUI App ID
            RaiseEvent CommandRedirect(iApp, Setting.ApplicationID, 0, oCommand, cmdReponse)
            If cmdReponse.Status <> 0 Then
                Log.Write("GetConfirmMultiple: User request failed")
                Return False
            End If

            sSelection = ReadSelectionIdString(cmdReponse.Data)
            If sSelection = "" Then
                Log.Write("GetConfirm: Not valid selection id")
                Return False
            End If
            If sSelection = "-1" Then
                Log.Write("GetConfirm: Cancel")
                Return False
            End If
            Return True
        Catch
            Log.AppError(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return False
        End Try
    End Function
#End Region

#Region " Terminals "
    ''' <summary>
    ''' Adds each Terminal node's ID and Name, skipping IDs already present. A node lacking ID or
    ''' Name raises into the outer Catch, so nodes read before it stay added and the load is counted
    ''' as failed.
    ''' </summary>
    Private Function LoadTerminals(ByVal sXML As String) As Boolean
        Try
            'Return True if terminals are sucessfully loaded from file
            Dim xmlNode As XmlNode
            Dim oXmlDoc As XmlDocument
            Try
                oXmlDoc = New XmlDocument()
                oXmlDoc.XmlResolver = Nothing
                oXmlDoc.LoadXml(sXML)
            Catch
                Log.Write("Failed to load terminals.")
                oStats.LoadTerminalsFailed += 1
                Return False
            End Try
            xmlNode = oXmlDoc.SelectSingleNode("Terminals")
            If xmlNode Is Nothing Then
                Log.Write("LoadTerminals: Terminals node not found")
                oStats.LoadTerminalsFailed += 1
                Return False
            End If
            Dim term As XmlNode
            For Each term In xmlNode.ChildNodes
                ' ReSharper disable once SwitchStatementMissingSomeCases
                Select Case LCase(term.Name)
                    Case "#comment"
                        'Skip comment
                    Case "terminal"
                        Dim oTerminal As New Terminal
                        oTerminal.ID = term.Attributes("ID").Value
                        oTerminal.Name = term.Attributes("Name").Value
                        If GetTerminalByID(oTerminal.ID) Is Nothing Then arrTerminals.Add(oTerminal)
                    Case Else
                        Log.Write("LoadTerminals: Unknown node " & term.Name)
                End Select
            Next
            Log.Write("TerminalsOK " & arrTerminals.Count)
            Return True
        Catch
            oStats.LoadTerminalsFailed += 1
            Log.AppError("LoadTerminals")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites Terminals.xml with each terminal's ID and Name. An empty list writes nothing and
    ''' keeps the old file.
    ''' </summary>
    Private Function WriteTerminals() As Boolean
        Try
            If arrTerminals.Count = 0 Then Return True
            Dim oTerminal As Terminal
            Dim sb As New StringBuilder
            sb.Append("<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbNewLine)
            sb.Append("<Terminals>" & vbNewLine)
            For Each oTerminal In arrTerminals
                ' Escaping keeps quotes and angle brackets in names from breaking the XML that
                ' LoadTerminals reads back.
                sb.Append("<Terminal ID=""" & System.Security.SecurityElement.Escape(oTerminal.ID) & """" & "  Name=""" & System.Security.SecurityElement.Escape(oTerminal.Name) & """>" & vbNewLine)
                sb.Append("</Terminal>" & vbNewLine)
            Next
            sb.Append("</Terminals>" & vbNewLine)
            Log.Write("Writing: " & Setting.ApplicationFolder & "Terminals.xml")
            FileMisc.FileWrite(Setting.ApplicationFolder & "Terminals.xml", sb.ToString)
            Return True
        Catch
            Log.AppError("WriteTerminals")
            Return False
        End Try
    End Function
#End Region

#Region " Request Terminal ID "
    ''' <summary>
    ''' Body of the background thread. Each signal runs one pass: wait out any transfer, identify
    ''' every connection's terminal, name unnamed terminals through the GUI, forward a pending ready
    ''' command, and then clear the busy flag.
    ''' </summary>
    Private Sub ConnectionList()
        Dim i As Int32

        Log.Write("Thread ConnectionList started")
        ' ReSharper disable once LoopVariableIsNeverChangedInsideLoop
        While bApplicationRunning AndAlso System.Threading.Thread.CurrentThread Is oThreadConnectionList
            Try
                ' Blocks with no timeout until some caller sets the event.
                If oConnectionList.WaitOne(-1, True) Then
                    While bTransferAmount
                        System.Threading.Thread.Sleep(100)
                    End While
                    ' From here until the flag is cleared, Command code 1 answers
                    ' Status_NotAvailable.
                    bConnectionListExec = True
                    lLastConnectionListTime = FastDate.Now.Ticks \ 10000
                    dLastConnectionListDateTime = Now

                    Dim oTerminal As Terminal = Nothing
                    ' Short delay, 500 ms by default, before the connections are polled.
                    System.Threading.Thread.Sleep(Setting.ThreadConnectionListSleepTime)
                    Dim oConnection As Connection
                    ' Each connection gets up to three attempts 100 ms apart. i is shared across
                    ' connections, so it is reset to 0 after each one. A connection that never
                    ' answers keeps whatever terminal pairing it had.
                    For Each oConnection In arrConnections
                        'Loop for retries
                        Do
                            ' On success the returned ID either updates the stored terminal with
                            ' this connection or adds a new unnamed one. Both paths set
                            ' DeviceAttribute, which lets Command answer one D message locally.
                            Dim sTerminalIDResponse As String = ""
                            Dim response As IMTMSResponse = Send_Device_Attribute(oConnection.ConnectionID, sTerminalIDResponse)
                            If response.Status = 0 Then
                                Dim oMatchingTerminal As Terminal = GetTerminalByID(sTerminalIDResponse)
                                If oMatchingTerminal Is Nothing Then
                                    'New terminal, store its ID
                                    oTerminal = New Terminal
                                    oTerminal.ID = sTerminalIDResponse
                                    oTerminal.Name = ""
                                    oTerminal.ConnectionID = oConnection.ConnectionID
                                    oTerminal.Connected = True
                                    oTerminal.LastConnectionTime = Now
                                    oTerminal.IP = oConnection.IP
                                    oTerminal.DeviceAttribute = True
                                    Log.Write("Adding New terminal: " & oTerminal.ID)
                                    arrTerminals.Add(oTerminal)
                                Else
                                    'Update with the right values
                                    oMatchingTerminal.ConnectionID = oConnection.ConnectionID
                                    oMatchingTerminal.LastConnectionTime = Now
                                    oMatchingTerminal.Connected = True
                                    oMatchingTerminal.DeviceAttribute = True
                                    Log.Write("Updating existing terminal: " & oMatchingTerminal.ID)
                                End If
                                Exit Do
                            Else
                                Log.Write("Send_Device_Attribute failed for connection: " & oConnection.ConnectionID & " IP: " & oConnection.IP & " Status: " & response.Status)
                                System.Threading.Thread.Sleep(100)
                                i += 1
                            End If
                        Loop While i < 3
                        i = 0

                        ' Spaces the requests to consecutive connections 100 ms apart.
                        System.Threading.Thread.Sleep(100)

                    Next

                    ' Names are asked only when there is more than one terminal, because the
                    ' selection list in Command is only shown in that case.
                    If arrTerminals.Count > 1 Then
                        'Only check for username
                        Dim oMatchingTerminal As Terminal
                        For Each oMatchingTerminal In arrTerminals
                            If oMatchingTerminal.Name = "" Then
                                Dim sNewName As String = ""
                                ' Result 1 with empty input shows the prompt again. Any other
                                ' result, including a failed GUI call returning 0, leaves this
                                ' loop, and an unnamed terminal is asked for on the next pass.
                                While True
                                    Select Case GetInputString(GetTextByEnum(eMessages.GiveTerminalName) & oMatchingTerminal.ID, sNewName, Setting.GuiAppId, 15, oMatchingTerminal.ID)
                                        Case 2 'input aborted
                                            oMatchingTerminal.Name = oMatchingTerminal.ID
                                            Exit While
                                        Case 1 'ok
                                            If sNewName <> "" Then oMatchingTerminal.Name = sNewName : Exit While
                                        Case Else
                                            Exit While
                                    End Select
                                End While
                                ' Saved after each prompt, so every answered name reaches
                                ' Terminals.xml even if later prompts fail.
                                WriteTerminals()
                            End If
                        Next
                    End If

                    ' Sends the stored ready command to every open connection 250 ms apart,
                    ' whatever each answers, then clears the request.
                    If bAdmReady Then
                        For Each oConnection In arrConnections
                            Send_Adm_Ready(oConnection.ConnectionID)
                            System.Threading.Thread.Sleep(250)
                        Next
                        bAdmReady = False
                    End If

                    bConnectionListExec = False
                    ' The wait already consumed the signal that started this pass. Reset also
                    ' drops any Set that arrived during it, so those requests do not start a
                    ' second pass.
                    oConnectionList.Reset()
                End If
            Catch
                Log.AppError("ThreadConnectionList")
                ' A pass that fails frees command 1 as a finished one does.
                bConnectionListExec = False
            End Try
        End While
        ' Clearing the reference lets a later ServerStart create and start a fresh thread.
        oThreadConnectionList = Nothing
        Log.Write("Thread ConnectionList exiting")
    End Sub
#End Region

End Class
