Imports Velvero.TCPTools
Imports Velvero.DALRADEXTools
Imports Velvero.DALRADEXInterface
Imports Velvero.DALRADEXInterface.DALRADEXStatus

''' <summary>
''' Connection Client TCP
''' </summary>
Public Class ECRTCP
	Implements IApplication
	Implements IStatProvider
	Implements ISettingsProvider
	Implements ISettings

	''' <summary>
	''' ECRTCP Command list
	''' </summary>
	Enum eCmd As Integer
		''' <summary>
		''' Command codes carried in IMTMSCommand.Command; Command dispatches only TCP_CONNECT,
		''' TCP_DISCONNECT, TCP_SEND, TCP_RECEIVE, TCP_WAIT and GET_HOST_BY_NAME, and the other
		''' values here are answered with Status_UnknownCommand.
		''' </summary>
		Unknown = &H00

		'                 Class |   CMD
		TRANSACTION = &HDE '0xDE
		START_PPP_SERVER = &HDF '0xDF
		TCP_CONNECT = &HE0 '0XE0
		TCP_DISCONNECT = &HE1 '0XE1
		TCP_SEND = &HE2
		TCP_RECEIVE = &HE3
		TCP_LISTEN = &HE5
		GET_HOST_BY_NAME = &HE6
		TCP_WAIT = &HE7
		GET_SOCK_NAME = &HEA
		TCP_ACCEPT = &HEB
		'                 Class |   CMD
		START_TMS_CONNECTION = &H49 '0X49
	End Enum
#Region "Private Setup"
	''' <summary>
	''' Per-instance configuration filled through ISettings and ReadSettingXML; TCPTimeOut and
	''' TCPMinBytes feed the WaitData calls, CommDebug is copied onto each new client, and DebugMode
	''' drives address logging and the Name suffix.
	''' </summary>
	Private Class SettingPrivate
		Inherits SettingBase

		Protected Friend MTMSID As Integer
		Protected Friend DebugMode As Boolean = False
		Protected Friend ApplicationID As Integer = iDefaultApplicationID
		Protected Friend CommDebug As Boolean = False
		Protected Friend TCPTimeOut As Integer = 60000
		Protected Friend TCPMinBytes As Integer = 1
		Protected Friend BroadCast As String = "ECRTCP"

	End Class
	''' <summary>
	''' Counters exposed through Stats; each failure counter is bumped only on the fall-through
	''' failure path of its handler, not when an exception is caught.
	''' </summary>
	Private Class StatsPrivate
		Inherits StatBagBase
		Protected Friend Command As Long
		Protected Friend UnknownCommand As Long
		Protected Friend TCPConnectFailed As Long
		Protected Friend TCPDisconnectFailed As Long
		Protected Friend TCPWaitFailed As Long
		Protected Friend TCPSendFailed As Long
		Protected Friend TCPReceiveFailed As Long
		Protected Friend GetHostNameFailed As Long
	End Class
	'Class to store individual connection per tcp client
	Private Class TCPConnection
		Friend ConnectionID As Integer
		Friend Client As TCPClient
	End Class

	Private Const iDefaultApplicationID As Integer = 20901
	Private Const sDefaultShortName As String = "AppECRTCP"
	Private sLongName As String = "Application ECR TCP v" & Mid(System.Reflection.Assembly.GetExecutingAssembly.FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly.FullName, "Version=") + 8, 3)
	Private ReadOnly Log As New LogWriter("AppECRTCP.Application", sDefaultShortName)
	Private ReadOnly Setting As New SettingPrivate
	Private ReadOnly oStats As New StatsPrivate
	Private bApplicationRunning As Boolean = False
	''' <summary>
	''' Holds every open TCPConnection; entries are added only by TCP_CONNECT and removed by
	''' RemoveConnectionByID or ServerStop.
	''' </summary>
	Private ReadOnly arrConnections As New SafeCollection
	''' <summary>
	''' Starts at -1 so the first TCPConnectionID read yields 1.
	''' </summary>
	Private iLastConnectionID As Integer = -1
#End Region

#Region "IApplication"
	Public Event CommandConnectionNoResponse(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As IMTMSCommand) Implements IApplication.CommandConnectionNoResponse
	Public Event CommandConnection(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandConnection


	''' <summary>
	''' The Handles clause on oTCP_Message binds to this field; clients created in TCP_CONNECT are
	''' attached with AddHandler instead.
	''' </summary>
	Private WithEvents oTCPEvent As TCPClient

	Public Event CommandRedirect(ByVal iTargetAppID As Integer, ByVal iSourceAppID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandRedirect

	''' <summary>
	''' Process a command
	''' </summary>
	''' <param name="lConnectionID">Connection ID</param>
	''' <param name="oCommand">IMTMSCommand to process</param>
	''' <returns>IMTMSResponse</returns>
	Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
		Try
			' While stopped, every command is refused before any counter or handler runs.
			If Not bApplicationRunning Then
				Return DALRADEXResponse.Status_NotAvailable
			End If
			oStats.Command += 1

			' Each handled case passes only the command's data bytes; the connection ID argument
			' is used only for logging.
			Select Case CType(oCommand.Command, ECRTCP.eCmd)
				Case eCmd.TCP_CONNECT
					Return TCP_CONNECT(oCommand.Data)

				Case eCmd.GET_HOST_BY_NAME
					Return GET_HOST_BY_NAME(oCommand.Data)

				Case eCmd.TCP_SEND
					Return TCP_SEND(oCommand.Data)

				Case eCmd.TCP_RECEIVE
					Return TCP_RECEIVE(oCommand.Data)

				Case eCmd.TCP_WAIT
					Return TCP_WAIT(oCommand.Data)

				Case eCmd.TCP_DISCONNECT
					Return TCP_DISCONNECT(oCommand.Data)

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

	Public Sub NotifyConnectionClose(ByVal sConnectioName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionClose
	End Sub

	Public Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements IApplication.AddClient
		Return False
	End Function

	Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionOpen
	End Sub


	''' <summary>
	''' Start the server
	''' </summary>
	''' <returns>True on success</returns>
	''' <remarks>Logs the request in log file</remarks>
	Public Function ServerStart() As Boolean Implements IApplication.ServerStart
		Try
			' Only the running flag is set; connections are created later on demand by
			' TCP_CONNECT.
			bApplicationRunning = True
			Log.Write("Start " & Name)
			Return True
		Catch
			Log.AppError("ServerStart")
			Return False
		End Try

	End Function

	''' <summary>
	''' Stop the server
	''' </summary>
	''' <returns>True on success</returns>
	''' <remarks>Logs the request in log file</remarks>
	Public Function ServerStop() As Boolean Implements IApplication.ServerStop
		Try
			' Cleared first so Command refuses new requests while the existing connections are
			' being shut down.
			bApplicationRunning = False

			For Each oTCP As TCPConnection In arrConnections
				If oTCP IsNot Nothing Then
					oTCP.Client.Quit()
					' The handler is detached after Quit so messages raised while closing are
					' still logged.
					RemoveHandler oTCP.Client.Message, AddressOf oTCP_Message
					oTCP.Client = Nothing
					arrConnections.Remove(oTCP)
					oTCP = Nothing
				End If
			Next
			Log.Write("Stop " & Name)
			Return True
		Catch
			Log.AppError("ServerStop")
			Return False
		End Try

	End Function

	''' <summary>
	''' Expects a big-endian short port followed by the host name; on success replies with a zero
	''' byte and the new connection ID, on failure with Status_FAILED in both status and data.
	''' </summary>
	Private Function TCP_CONNECT(ByRef sData As Byte()) As IMTMSResponse
		Dim oNewClient As TCPClient
		Dim iPos As Integer
		Try
			' Shorter or missing data skips straight to the failure path.
			If Not sData Is Nothing AndAlso sData.Length >= 7 Then
				Dim oByte As New ByteArray(sData)
				Dim iPort As Integer = oByte.ValueShort(iPos, True)
				' The host string length is computed from iPos after the port read and leaves out
				' the final byte of the data.
				Dim sHost As String = oByte.ValueString(iPos, sData.Length - (iPos + 1))
				Dim arrIP As System.Net.IPAddress() = NetMisc.ResolveAddressList(sHost)

				If arrIP Is Nothing Then
					Log.Write("Failed to resolve IP adrsesses: " & sHost)
				Else
					oNewClient = New TCPClient
					' Each resolved address is tried in turn with the same client, and the first
					' successful connect wins.
					For Each newIP As Net.IPAddress In arrIP
						If oNewClient.Connect(newIP.ToString(), iPort, True) Then
							Log.Debug("Connect OK: " & newIP.ToString() & " " & iPort)

							Dim oTCP As New ECRTCP.TCPConnection
							' The ID is taken only after a successful connect, so failed attempts
							' consume no ID.
							oTCP.ConnectionID = TCPConnectionID
							oNewClient.ConnectionID = oTCP.ConnectionID
							oNewClient.DebugMode = Setting.CommDebug
							AddHandler oNewClient.Message, AddressOf oTCP_Message
							oTCP.Client = oNewClient
							arrConnections.Add(oTCP)

							Dim oRet As New ByteArray
							oRet.Append(CByte(0))
							oRet.Append(oTCP.ConnectionID)
							Return New DALRADEXResponse(Status_OK, oRet.ArrayGet)
						End If
						' A failed attempt closes the client before the next address is tried with
						' the same object.
						oNewClient.Quit()
						Log.Write("Connect Failed: " & newIP.ToString() & " " & iPort)
					Next
				End If
			End If
			oStats.TCPConnectFailed += 1
			Log.Write("TCP_CONNECT failed")
			Return New DALRADEXResponse(Status_FAILED, GeneralConvert.Int2Bytes(Status_FAILED))

		Catch
			' Releases a half-opened client if an exception interrupts the connect loop.
			If oNewClient IsNot Nothing Then oNewClient.Quit()
			Log.AppError("TCP_CONNECT")
			Return New DALRADEXResponse(Status_FAILED, GeneralConvert.Int2Bytes(Status_FAILED))
		End Try

	End Function

	''' <summary>
	''' Resolves a host name and returns one address in reversed byte order; the payload layout and
	''' the minimum length of 7 mirror TCP_CONNECT without the port.
	''' </summary>
	Private Function GET_HOST_BY_NAME(ByRef sData As Byte()) As IMTMSResponse
		Dim iPos As Integer
		Try
			If Not sData Is Nothing AndAlso sData.Length >= 7 Then
				Dim oByte As New ByteArray(sData)
				Dim sHost As String = oByte.ValueString(iPos, sData.Length - (iPos + 1))
				Dim arrIP As System.Net.IPAddress() = NetMisc.ResolveAddressList(sHost)

				If arrIP Is Nothing Then
					Log.Write("Failed to resolve IP adrsesses: " & sHost)
				Else
					' The loop returns inside its first pass, so only the first resolved address
					' is ever sent back.
					For Each IP As Net.IPAddress In arrIP
						Dim oAddress As New ByteArray
						Dim arrIPBytes() As Byte = IP.GetAddressBytes
						Dim i As Integer
						Dim arrMirror(arrIPBytes.Length - 1) As Byte

						' Reverses the address bytes: an IPv4 address with bytes a, b, c, d is
						' returned as d, c, b, a.
						For i = 0 To arrIPBytes.Length - 1
							arrMirror(i) = arrIPBytes(arrIPBytes.Length - 1 - i)
						Next

						If Setting.DebugMode Then Log.Write(IP.ToString() & " : " & GeneralConvert.Bytes2Hex(arrMirror))

						oAddress.Append(arrMirror)
						Return New DALRADEXResponse(Status_OK, oAddress.ArrayGet)
					Next
				End If
			End If
			oStats.GetHostNameFailed += 1
			Log.Write("GET_HOST_BY_NAME failed")
			Return New DALRADEXResponse(Status_FAILED, GeneralConvert.Int2Bytes(Status_FAILED))

		Catch
			Log.AppError("GET_HOST_BY_NAME")
			Return New DALRADEXResponse(Status_FAILED, GeneralConvert.Int2Bytes(Status_FAILED))
		End Try

	End Function


	''' <summary>
	''' Data is a connection ID followed by the bytes to send; success replies with a zero byte and
	''' the number of bytes handed to Send.
	''' </summary>
	Private Function TCP_SEND(ByVal sData As Byte()) As IMTMSResponse
		Dim iPos As Integer
		Try
			If Not sData Is Nothing AndAlso sData.Length >= 4 Then
				Dim iConnectionID As Integer
				Dim oByte As New ByteArray(sData)
				iConnectionID = oByte.ValueInt(iPos, True)

				Dim oTCP As ECRTCP.TCPConnection = GetConnectionByID(iConnectionID)

				If Not oTCP Is Nothing Then
					' Everything after the connection ID is sent, so 14 bytes of data with a
					' 4-byte ID send 10 bytes and report 10.
					Dim Data As Byte() = oByte.ValueBytes(iPos, sData.Length - iPos)
					If oTCP.Client.Send(Data) Then
						Dim oRet As New ByteArray
						oRet.Append(CByte(0))
						oRet.Append(Data.Length)
						Return New DALRADEXResponse(Status_OK, oRet.ArrayGet)
					End If
				End If
			End If
			oStats.TCPSendFailed += 1
			Log.Write("TCP_SEND failed")
			Return New DALRADEXResponse(Status_FAILED, GeneralConvert.Int2Bytes(Status_FAILED))

		Catch
			Log.AppError("TCP_SEND")
			Return New DALRADEXResponse(Status_FAILED, GeneralConvert.Int2Bytes(Status_FAILED))
		End Try

	End Function

	''' <summary>
	''' Data is a connection ID and a maximum byte count; it blocks for up to TCPTimeOut until at
	''' least TCPMinBytes are buffered.
	''' </summary>
	Private Function TCP_RECEIVE(ByVal sData As Byte()) As IMTMSResponse
		Dim iPos As Integer
		Try
			If Not sData Is Nothing AndAlso sData.Length >= 4 Then
				Dim iConnectionID As Integer
				Dim iNumber As Integer
				Dim oByte As New ByteArray(sData)

				iConnectionID = oByte.ValueInt(iPos, True)
				iNumber = oByte.ValueInt(iPos, True)

				Dim oTCP As ECRTCP.TCPConnection = GetConnectionByID(iConnectionID)

				If Not oTCP Is Nothing AndAlso _
					oTCP.Client.WaitData(Setting.TCPTimeOut, Setting.TCPMinBytes) Then

					Dim oRet As New ByteArray
					oRet.Append(CByte(0))
					' Returns at most the requested count: with 100 bytes buffered and 40
					' requested it returns 40, and with 30 buffered it returns all 30.
					If oTCP.Client.ReceiveBufferLen > iNumber Then
						oRet.Append(oTCP.Client.Receive(iNumber))
					Else
						oRet.Append(oTCP.Client.Receive())
					End If
					Return New DALRADEXResponse(Status_OK, oRet.ArrayGet)

				End If
			End If
			oStats.TCPReceiveFailed += 1
			Log.Write("TCP_RECEIVE failed")
			Return New DALRADEXResponse(Status_FAILED, GeneralConvert.Int2Bytes(Status_FAILED))

		Catch
			Log.AppError("TCP_RECEIVE")
			Return New DALRADEXResponse(Status_FAILED, GeneralConvert.Int2Bytes(Status_FAILED))
		End Try

	End Function

	''' <summary>
	''' Waits for incoming data without consuming it; success is a lone zero byte, and a timeout or
	''' unknown ID fails.
	''' </summary>
	Private Function TCP_WAIT(ByVal sData As Byte()) As IMTMSResponse
		Dim iPos As Integer
		Try
			If Not sData Is Nothing AndAlso sData.Length >= 4 Then
				Dim iConnectionID As Integer
				Dim iWaitTime As Integer
				Dim oByte As New ByteArray(sData)

				iConnectionID = oByte.ValueInt(iPos, True)
				' The caller's wait value is scaled by ten, so 50 becomes 500 in the same units as
				' TCPTimeOut.
				iWaitTime = oByte.ValueInt(iPos, True) * 10
				Dim oTCP As ECRTCP.TCPConnection = GetConnectionByID(iConnectionID)

				If Not oTCP Is Nothing AndAlso _
				   oTCP.Client.WaitData(iWaitTime, Setting.TCPMinBytes) Then
					Dim oRet As New ByteArray
					oRet.Append(CByte(0))
					Return New DALRADEXResponse(Status_OK, oRet.ArrayGet)
				End If
			End If
			oStats.TCPWaitFailed += 1
			Log.Write("TCP_WAIT failed")
			Return New DALRADEXResponse(Status_FAILED, GeneralConvert.Int2Bytes(Status_FAILED))

		Catch
			Log.AppError("TCP_WAIT")
			Return New DALRADEXResponse(Status_FAILED, GeneralConvert.Int2Bytes(Status_FAILED))
		End Try

	End Function


	''' <summary>
	''' Closes and forgets the connection; unlike the other handlers, success data is Status_OK as
	''' bytes rather than a zero byte.
	''' </summary>
	Private Function TCP_DISCONNECT(ByVal sData As Byte()) As IMTMSResponse
		Dim iPos As Integer
		Try
			If Not sData Is Nothing AndAlso sData.Length >= 4 Then
				Dim oByte As New ByteArray(sData)
				Dim iID As Integer = oByte.ValueInt(iPos, True)

				If RemoveConnectionByID(iID) Then
					Return New DALRADEXResponse(Status_OK, GeneralConvert.Int2Bytes(Status_OK))
				End If
			End If
			oStats.TCPDisconnectFailed += 1
			Log.Write("TCP_DISCONNECT failed")
			Return New DALRADEXResponse(Status_FAILED, GeneralConvert.Int2Bytes(Status_FAILED))

		Catch
			Log.AppError("TCP_DISCONNECT")
			Return New DALRADEXResponse(Status_FAILED, GeneralConvert.Int2Bytes(Status_FAILED))
		End Try

	End Function

	'shows all debug info from RS
	Private Sub oPedRS_Message(ByRef oSender As ISerialClient, ByVal sMessage As String)
		Log.Write(sMessage)
	End Sub

	''' <summary>
	''' Same three version characters as sLongName with the dots removed, so "1.2" becomes "12".
	''' </summary>
	Private Function GetAssemplyVersion() As String
		Try
			GetAssemplyVersion = _
			Replace(Mid(System.Reflection.Assembly.GetExecutingAssembly.FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly.FullName, "Version=") + 8, 3), ".", "")
		Catch
			Log.AppError("GetAssemplyVersion")
			Return ""
		End Try
	End Function

#End Region

#Region "Connection handling"
	''' <summary>
	''' Each read hands out a new ID: the counter goes -1 to 0, mod leaves 0, plus one gives 1; the
	''' next read gives 2. When the counter reaches Integer.MaxValue, mod yields 0 and the ID
	''' returns to 1.
	''' </summary>
	Private ReadOnly Property TCPConnectionID() As Integer
		Get
			' Interlocked keeps two concurrent connects from receiving the same ID.
			Dim lID As Long = System.Threading.Interlocked.Increment(iLastConnectionID)

			lID = lID Mod Integer.MaxValue
			lID += 1
			Return CInt(lID)
		End Get
	End Property


	''' <summary>
	''' Linear search over arrConnections; an unknown ID is logged and yields Nothing, which each
	''' caller treats as failure.
	''' </summary>
	Private Function GetConnectionByID(ByVal ID As Integer) As TCPConnection

		Try
			For Each oTCP As TCPConnection In arrConnections
				If ID = oTCP.ConnectionID Then
					Return oTCP
				End If
			Next

			Log.Write("Connection ID " & ID & " not found.")
			Return Nothing
		Catch
			Log.AppError("GetConnectionByID")
			Return Nothing
		End Try
	End Function

	Private Function RemoveConnectionByID(ByVal ID As Integer) As Boolean
		Dim oTcpConnection As TCPConnection
		Try
			' After the loop the variable holds either the match or the last element visited,
			' which is why the check below compares the ID again.
			For Each oTcpConnection In arrConnections
				If ID = oTcpConnection.ConnectionID Then Exit For
			Next

			' Nothing covers an empty collection; a mismatched ID means the loop ran to the end
			' without a hit.
			If oTcpConnection Is Nothing OrElse ID <> oTcpConnection.ConnectionID Then
				Log.Write("Connection ID " & ID & " not found.")
				Return False
			End If
			' The client is quit, detached and dropped before the entry leaves the collection, the
			' same order ServerStop uses.
			oTcpConnection.Client.Quit()
			RemoveHandler oTcpConnection.Client.Message, AddressOf oTCP_Message
			oTcpConnection.Client = Nothing
			arrConnections.Remove(oTcpConnection)
			oTcpConnection = Nothing
			Return True
		Catch
			Log.AppError("RemoveConnectionByID")
			Return False
		End Try
	End Function
#End Region

	''' <summary>
	''' Shared sink for diagnostic messages from every client; the sender's ConnectionID tags each
	''' log line.
	''' </summary>
	Private Sub oTCP_Message(ByVal oSender As TCPClient, ByVal sMessage As String) Handles oTCPEvent.Message
		Log.Write(sMessage, oSender.ConnectionID)
	End Sub

#Region "ISettings"
	Private Function List() As String() Implements ISettings.List
		Return Setting.List()
	End Function
	Private Function ReadSetting(ByVal sSetting As String) As Object Implements ISettings.Read
		Try
			' A few keys are answered from live state; any other key falls through to the stored
			' settings.
			Select Case LCase(sSetting)
				Case "shortname"
					Return Log.ShortName

				Case "running"
					Return bApplicationRunning

				Case "applicationid"
					Return ApplicationID

				Case "stats"
					Return Stats2String()

			End Select
			Return Setting.Read(sSetting)
		Catch
			Log.AppError("SettingRead")
			Return Nothing
		End Try
	End Function

	Private Function WriteSetting(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
		Try
			Select Case LCase(sSetting)
				Case "debugmode"
					' Debug mode is applied both to the stored setting and to the log writer.
					Setting.DebugMode = oValue
					Log.DebugMode = oValue
				Case "log"
					Log.TargetLog = oValue
				Case "applicationid"
					' Goes through the ApplicationID property so the log short name is updated
					' too.
					ApplicationID = oValue
				Case Else
					' Unrecognised keys are left to SettingBase, whose result is returned as is.
					Return Setting.Write(sSetting, oValue)
			End Select
			Return True
		Catch
			Log.AppError("SettingWrite")
			Return False
		End Try
	End Function

	Private Function ReadSettingXML(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements ISettings.ReadXML
		' XML settings are applied to this object, so they pass through WriteSetting and its
		' special cases.
		Return SettingBase.ReadXMLTo(oNodeSettings, Me)
	End Function

	Public ReadOnly Property Settings() As ISettings Implements ISettingsProvider.Settings
		Get
			Return Me
		End Get
	End Property

#End Region

#Region "IStatProvider"
	Public ReadOnly Property Stats() As IStatBag Implements IStatProvider.Stats
		Get
			Return oStats
		End Get
	End Property

#Region "Stats"
	''' <summary>
	''' Return string with all public stats (separate by intro)
	''' </summary>
	''' <returns>string</returns>
	Private Function Stats2String() As String
		Try
			Dim oStringBuilder As New System.Text.StringBuilder

			' Only the log writer's statistics are included; the counters in oStats are reached
			' through Stats instead.
			oStringBuilder.Append(Log.Stats.StatString("Log."))

			Return oStringBuilder.ToString
		Catch
			Log.AppError("Stats2String")
			Return ""
		End Try
	End Function

#End Region


#End Region

#Region "Application Properties"


	Public Property ApplicationID() As Integer Implements IApplication.ApplicationID
		Get
			Return Setting.ApplicationID
		End Get
		Set(ByVal iValue As Integer)
			Setting.ApplicationID = iValue
			' The default ID 20901 keeps the short name "AppECRTCP"; any other ID is appended, for
			' example 20902 gives "AppECRTCP.20902".
			If Setting.ApplicationID = iDefaultApplicationID Then
				Log.ShortName = sDefaultShortName
			Else
				Log.ShortName = "AppECRTCP." & CStr(Setting.ApplicationID)
			End If
		End Set
	End Property

	Public ReadOnly Property Name() As String Implements IApplication.Name
		Get
			' The suffix is added on each read, so it follows DebugMode changes made through
			' WriteSetting.
			If Setting.DebugMode Then
				Return sLongName & " (DebugMode)"
			Else
				Return sLongName
			End If
		End Get
	End Property
#End Region


End Class
