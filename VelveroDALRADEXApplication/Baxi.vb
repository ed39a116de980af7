' Bridges ECR requests and a payment terminal that is reached through a link application.
' Protected ECR commands arrive in Command as BER_TLV tags and become fixed-layout request strings
' raised through CommandRedirect. The terminal's messages come back as command 6001 into
' Unpack_Baxi_Message, whose display, print and local-mode handlers fill oTagsToECR for the reply
' once WaitLocalmode sees bLocalMode. Host-bound data is parked in oHostData and relayed over TCP
' by a HostConnection thread, which drops replies that belong to an older SequenceNumber. Each
' transaction must start with ClearTransactionData, which empties both tag sets and rearms the
' flags and timeout shared by the wait loop and the handlers.
Imports System.Threading
Imports Velvero.DALRADEXInterface
Imports Velvero.DALRADEXTools
Imports Velvero.DALRADEXClientTools


''' <summary>
''' Implements the host's application, statistics, settings and scheduler interfaces. The host calls
''' Command, ExecuteJob, RequestJobs and the settings members. Every request this class makes to
''' another application is raised as CommandRedirect, and the callers read the ByRef response right
''' after RaiseEvent, so they rely on the handler filling it before returning.
''' </summary>
Public Class Baxi
    Implements IApplication, IStatProvider, ISettingsProvider, ISettings, ISchedulerClient

    'Core
    Private Const iDefaultApplicationID As Integer = 20895 '20895 = BAXI
    ''' <summary>
    ''' Log short name used while ApplicationID stays at the default; any other ID gets a ".ID"
    ''' suffix through the ApplicationID setter.
    ''' </summary>
    Private Shared ReadOnly sDefaultShortName As String = "AppBaxi"
    Private Shared ReadOnly sLongName As String = "Application Baxi v" & Mid(System.Reflection.Assembly.GetExecutingAssembly.FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly.FullName, "Version=") + 8, 3)

    'DALRADEX_Data_Objects
    Private ReadOnly oTagsFromECR As BER_TLV = New BER_TLV
    ''' <summary>
    ''' Reply tags for the ECR, filled from terminal print and local-mode messages and by
    ''' Transfer_Amount. Command serialises the whole set with MessageGet into the OK response.
    ''' oTagsFromECR above holds the request tags and is read by hex string keys.
    ''' ClearTransactionData empties both sets at the start of the next request.
    ''' </summary>
    Private ReadOnly oTagsToECR As BER_TLV = New BER_TLV
    'Objects
    Private ReadOnly Log As LogWriter = New LogWriter("AppBaxi.Application", sDefaultShortName)
    ''' <summary>
    ''' Holds the configurable values; Read and Write pass any name they do not handle themselves on
    ''' to it.
    ''' </summary>
    Private Setting As SettingPrivate = New SettingPrivate
    Private ReadOnly oStats As StatsPrivate = New StatsPrivate
    'Members
    Private bParamsScheduled As Boolean
    Private iJobAddMinutes As Integer = 1
    ''' <summary>
    ''' Starts one day back so the first RequestJobs day comparison differs and admin ready can be
    ''' scheduled on the first day. Afterwards it holds the time admin ready was last scheduled,
    ''' which Stats2String reports.
    ''' </summary>
    Private oAdmReady As DateTime = Now.AddDays(-1)
    ''' <summary>
    ''' Next due time for admin ready. It is set by the admreadytime setting and moved forward one
    ''' day each time RequestJobs schedules the job.
    ''' </summary>
    Private oCmpDate As DateTime
    ''' <summary>
    ''' Gates Command, RequestJobs and the HostConnection loop; ServerStart sets it and ServerStop
    ''' clears it.
    ''' </summary>
    Private bApplicationRunning As Boolean = False
    ''' <summary>
    ''' Becomes True only after the link application accepts the device attributes, so each
    ''' Wait_OK_Response retries Send_Device_Attribute until one attempt succeeds.
    ''' </summary>
    Private bDeviceAttributeSend As Boolean
    ''' <summary>
    ''' Completion flag for WaitLocalmode. It is cleared by ClearTransactionData and set in the
    ''' Finally of UnPackLocalMode and by the 6002 timeout command. HostConnection also checks it
    ''' and stops forwarding host replies once it is set.
    ''' </summary>
    Private bLocalMode As Boolean
    ''' <summary>
    ''' Set by the 6002 timeout command so that the transfer branch in Command answers FAILED after
    ''' WaitLocalmode returns, instead of returning tags; that branch clears it again.
    ''' </summary>
    Private bTransactionCancelled As Boolean
    ''' <summary>
    ''' Remaining wait in milliseconds for WaitLocalmode. It is loaded from WaitDialogTimeout by
    ''' ClearTransactionData and again at each timer reset.
    ''' </summary>
    Private iTimeout As Integer
    ''' <summary>
    ''' iLastReceipt, iLastAmount and iLastType describe the last transaction whose local-mode
    ''' result reached the card fields. Transfer_Amount uses them to turn a matching refund into a
    ''' reversal, and HotelFunctionalitiesReversal uses iLastType to pick pre-auth reversal codes.
    ''' </summary>
    Private iLastReceipt As Integer
    Private iLastAmount As Integer
    Private iLastType As Integer = -1 'Temporary fix. The reason why this variable is set to -1 is to keep stats of purchases etc
    ''' <summary>
    ''' Transaction type of the current protected command. It is kept after the request tags are
    ''' read so that DontOverWriteTransactionData can compare it against the configured list.
    ''' </summary>
    Private iGlobalTransactionCode As Integer = -1

    ''' <summary>
    ''' Changed only through Interlocked.Increment in GetSequenceNumber. SequenceNumber below is its
    ''' value wrapped into an Integer and is renewed after each transfer request, so HostConnection
    ''' can tell whether its reply still belongs to the current transaction.
    ''' </summary>
    Private SequenceNumberCounter As Long
    Private SequenceNumber As Integer

    ''' <summary>
    ''' Language texts loaded by ServerStart; while it is Nothing, GetTextByEnum falls back to enum
    ''' names.
    ''' </summary>
    Private arrMessages As SafeCollection
    ''' <summary>
    ''' Device attribute entries loaded by ServerStart. They are sent to the terminal in ID order.
    ''' </summary>
    Private arrDeviceAttribute As SafeCollection
    ''' <summary>
    ''' Pending host request: a 2-byte length from Short2Bytes followed by the payload.
    ''' Unpack_Baxi_Message replaces it on each host-bound message, and HostConnection sends it and
    ''' then clears it, so only one request is held at a time.
    ''' </summary>
    Private ReadOnly oHostData As UnsafeBufferAllocatedDynamic = New UnsafeBufferAllocatedDynamic
    ''' <summary>
    ''' Created lazily by SendReceive. It is closed on the "3134" message, in ServerStop, and after
    ''' every exchange when TransactionSocket is set.
    ''' </summary>
    Private oTCP As TCPTools.TCPClient

    ''' <summary>
    ''' Set after every terminal message by the Finally in Unpack_Baxi_Message. WaitLocalmode then
    ''' restores the full timeout, so the wait only expires after a quiet period.
    ''' </summary>
    Private bResetTimer As Boolean

    'Constant data in arrays
    Private ReadOnly ProcessedOK() As Byte = {91, 48, 48, 93} '[00]
    ''' <summary>
    ''' Prefix placed before a host response that SendReceive read in full, before HostConnection
    ''' forwards it to the terminal.
    ''' </summary>
    Private ReadOnly HostToITUFrameHeader() As Byte = {73, 49, 49, 50, 48, 48, 48, 48, 48, 48, 48} 'I1120000000
    ''' <summary>
    ''' Prefix of an error frame to the terminal, followed by one status byte: 0x30 when the connect
    ''' fails, 49 on either receive timeout, and 0x32 when SendReceive returns False.
    ''' </summary>
    Private ReadOnly ErrorCommandFromECRToITUFrameHeader() As Byte = {73, 49, 53, 50, 48, 48, 48, 48, 48, 48, 48} 'I1520000000
    ''' <summary>
    ''' Stored as the Pan tag when the PAN field of a local-mode result is empty. Like the other
    ''' strings UnPackLocalMode writes, it ends with a 0 byte.
    ''' </summary>
    Private ReadOnly ReplacedPAN() As Byte = {88, 88, 88, 88, 88, 88, 88, 88, 88, 88, 88, 88, 88, 88, 88, 88, 88, 88, 88, 0} 'XXXXXXXXXXXXXXXXXXX
    'Parameterized constant member variables
    Private customerRcpt As Boolean
    '1. Force offline values
    Private forceOfflineEnabled As Boolean
    ''' <summary>
    ''' forceOfflineEnabled is cleared by every long local-mode result and set only under the
    ''' issuer, status and display conditions in UnPackLocalMode. When it is set,
    ''' lastTransactionAmount, lastReceiptNumber and lastTransactionType snapshot that request.
    ''' AskForceOffline offers the offline choice only when the next request repeats the same
    ''' amount, receipt reference and Purchase type. Setting the first two to -1 withdraws the
    ''' offer.
    ''' </summary>
    Private lastTransactionAmount As Integer
    Private lastReceiptNumber As Integer
    Private lastTransactionType As Integer
    ''' <summary>
    ''' Auth code typed by the user for a force offline transaction; Transfer_Amount appends it to
    ''' the "@" request.
    ''' </summary>
    Private manualAuthCode As String
    'Host connection
    Private iPollDelay As Integer = 50
    ''' <summary>
    ''' Identity of the current host thread. HostConnection loops only while it is the thread held
    ''' here, so replacing or clearing this field ends the old loop at its next poll.
    ''' </summary>
    Private oHostConnectionThread As Thread
    ''' <summary>
    ''' Copy of SequenceNumber taken when HostConnection starts an exchange. Comparing it after the
    ''' reply arrives drops replies for a transaction that has since been replaced.
    ''' </summary>
    Private HostConnectionSequenceNumber As Integer

#Region "Events"
    Public Event CommandConnectionNoResponse(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As DALRADEXInterface.IMTMSCommand) Implements DALRADEXInterface.IApplication.CommandConnectionNoResponse
    Public Event ScheduleJob(ByRef oJob As Velvero.DALRADEXInterface.ISchedulerJob) Implements DALRADEXInterface.ISchedulerClient.ScheduleJob
    Public Event CommandConnection(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As DALRADEXInterface.IMTMSCommand, ByRef oResponse As DALRADEXInterface.IMTMSResponse) Implements DALRADEXInterface.IApplication.CommandConnection
    ''' <summary>
    ''' Outgoing channel for every request. Terminal traffic goes to BaxiLinkAppId as command 1 with
    ''' the default application ID as source, and user dialogs go to GuiAppId with the configured
    ''' ApplicationID as source.
    ''' </summary>
    Public Event CommandRedirect(ByVal iTargetApplicationID As Integer, ByVal iSourceApplicationID As Integer, ByVal lConnectionID As Long, ByRef oCommand As DALRADEXInterface.IMTMSCommand, ByRef oResponse As DALRADEXInterface.IMTMSResponse) Implements DALRADEXInterface.IApplication.CommandRedirect
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' IDs of texts in Language.xml; GetTextByEnum shows the enum name when a text is missing.
    ''' </summary>
    Private Enum eMessages
        unknown = 0
        OfflineTransaction = 1
        AuthorizationCode = 2
        Yes = 3
        No = 4
        [Continue] = 5
        Cancel = 6
        AuthorizationCodeMissing = 7
    End Enum
    ''' <summary>
    ''' IDs of entries in DeviceAttribute.xml. Send_Device_Attribute and the 0x60 reply concatenate
    ''' entries 1 to Count in this ID order, so the file's IDs decide the field order of the
    ''' attribute string.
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
    ''' Admin requests to the terminal. GetAdminCMSG turns each one into a fixed frame and turns
    ''' Unknown into Nothing.
    ''' </summary>
    Private Enum eAdminCMSG
        Unknown = 0
        Interrupt = 1
        Reconciliation = 2
        Ready = 3
        SendOffline = 4
        PrintLatestFinancialReceipt = 5
    End Enum
    ''' <summary>
    ''' The values are the tag numbers themselves. eTag2Tag splits them into big-endian bytes, so
    ''' TransactionType &amp;H9F9901 becomes 9F 99 01. Request tags are read with the hex string
    ''' form from eTag2Str, and reply tags are written with the byte form.
    ''' </summary>
    Private Enum eTag
        'EMV tags from ECR and tags from ITU
        AmountAuthorized = &H81 '129
        TransactionType = &H9F9901 '10459393
        'EMV tags received from ITU
        TransactionStatus = &H9F9907  '10459399
        TransactionDate = &H9A   '154
        TransactionTime = &H9F21   '40737
        IssuerId = &H9F990B  '10459403
        Pan = &H9F990E  '10459406
        IdMethod = &H9F991F  '10459423
        AuthCode = &H89   '137
        'Private tags
        CustomerReceipt = &H9F993A  '10459450
        ControlReceipt = &H9F9939  '10459449
        SystemTraceAudit = &H9F992D  '10459437
        TerminalCountryCode = &H9F1A   '40730
        ReceiptReference = &H9F9931  '10459441
        TransactionData = &H9F9950  '10459472
        TipAmount = &H9F9902  '10459394
        SurchargeAmount = &H9F9954  '10459476
    End Enum
    ''' <summary>
    ''' Transaction type values read from the TransactionType tag of the ECR request. Command routes
    ''' six of them to Transfer_Amount, and AskForceOffline can switch a Purchase to ForceOffline.
    ''' </summary>
    Private Enum eGenClientTransactionTypes
        Purchase = &H0
        ReversalPreAuth = &H2
        Refund = &H5
        PreAuthorization = &HF
        SaleCompletion = &H10
        IncrementalPreAuth = &H12
        ForceOffline = &H40
    End Enum
    Private Enum eSofieTransactionTypes
        Purchase = &H30
        Refund = &H31
        Reversal = &H32
        Cashback = &H33
        PreAuthorization = &H34
        Adjustment = &H35
        BalanceInquiry = &H36
        CompleteReceipt = &H37
        Deposit = &H38
        CashWithdrawal = &H39
        LoadEPurseCard = &H3A
        MerchandisePurchase = &H3B
        MerchandiseReversal = &H3C
        MerchandiseCorrection = &H3D
        ForceOffline = &H40
        IncrementalPreAuth = &H41
        ReversalPreAuth = &H42
        SaleCompletion = &H43
    End Enum
    ''' <summary>
    ''' Return codes of GetInputString. AskForceOffline treats InputError and InputCancelled alike
    ''' as abandoning the entry.
    ''' </summary>
    Private Enum inputString As Integer
        InputError = -1
        InputCancelled = 0
        InputEntered = 1
        InputMissing = 2
    End Enum
#End Region


#Region "Settings"
    Private Function List() As String() Implements DALRADEXInterface.ISettings.List
        Return Setting.List()
    End Function

    ''' <summary>
    ''' Names are matched case-insensitively. shortname, running, applicationid and stats are
    ''' answered from live state, every other name goes to SettingPrivate, and an exception yields
    ''' Nothing.
    ''' </summary>
    Private Function Read(ByVal sSetting As String) As Object Implements DALRADEXInterface.ISettings.Read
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
            End Select
            Return Setting.Read(sSetting)
        Catch
            Log.AppError("SettingRead")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Names are matched case-insensitively. Names handled here return True once stored; any other
    ''' name returns what SettingPrivate.Write returns, and a failed conversion returns False.
    ''' </summary>
    Private Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements DALRADEXInterface.ISettings.Write
        Try
            Dim iHour, iMinute As Integer
            Dim sTime As String
            Select Case LCase(sSetting)
                Case "debugmode"
                    Setting.DebugMode = CBool(oValue)
                    Log.DebugMode = CBool(oValue)
                Case "log"
                    Log.TargetLog = oValue
                Case "applicationid"
                    ApplicationID = CInt(oValue)
                Case "baxilink"
                    ' The value must be an IApplication. Only its ApplicationID is kept, so later
                    ' redirects address the link application, and the GUI below, by ID.
                    Setting.BaxiLinkAppId = CType(oValue, IApplication).ApplicationID
                    Log.Write("Setting.BaxiLinkAppId: " & Setting.BaxiLinkAppId)
                Case "gui", "inst_gui"
                    Setting.GuiAppId = CType(oValue, IApplication).ApplicationID
                ' AdmReadyTime is "hour:minute": the text before the colon becomes the hour and
                ' the rest becomes the minute. The due time is today at that hour, with the
                ' current second, plus the minutes and a random offset; "02:15" with span 30 lands
                ' between 02:16 and 02:45. If parsing fails, the due time is set to two minutes
                ' from now.
                Case "admreadytime"
                    Setting.AdmReadyTime = CStr(oValue)
                    sTime = Setting.AdmReadyTime
                    Try
                        iHour = CInt(GeneralConvert.CutString(sTime, ":"))
                        iMinute = CInt(sTime)
                        Randomize()
                        ' Rnd returns a value in [0, 1), so Int(span * Rnd + 1) lies between 1 and
                        ' span; with the default of 30 that is 1 to 30 minutes.
                        iMinute = iMinute + CInt(Int(Setting.AdmReadySpan * Rnd() + 1))
                        oCmpDate = New DateTime(Now.Year, Now.Month, Now.Day, iHour, 0, Now.Second).AddMinutes(iMinute)
                    Catch
                        Log.AppError("SettingWrite", "Failed to parse Setting.CloseBatchTime " & sTime)
                        oCmpDate = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, Now.Second).AddMinutes(2)
                    End Try
                Case Else
                    Return Setting.Write(sSetting, oValue)
            End Select
            Return True
        Catch
            Log.AppError("SettingWrite")
            Return False
        End Try
    End Function

    Private Function ReadXML(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements DALRADEXInterface.ISettings.ReadXML
        Return SettingBase.ReadXMLTo(oNodeSettings, Me)
    End Function

    ''' <summary>
    ''' Returns the instance itself, so settings access goes through Read and Write above rather
    ''' than straight to SettingPrivate.
    ''' </summary>
    Public ReadOnly Property Settings() As ISettings Implements DALRADEXInterface.ISettingsProvider.Settings
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Stats() As IStatBag Implements DALRADEXInterface.IStatProvider.Stats
        Get
            Return oStats
        End Get
    End Property

    ''' <summary>
    ''' Produces CRLF-separated key=value lines followed by the log's own statistics with a "Log."
    ''' prefix; any failure returns an empty string.
    ''' </summary>
    Private Function Stats2String() As String
        Try
            Return "LastAdminReady=" & oAdmReady.ToString & vbCrLf & "CountryCode=" & Setting.TerminalCountryCode & vbCrLf & Log.Stats.StatString("Log.")
        Catch
            Log.AppError("Stats2String")
            Return ""
        End Try
    End Function
#End Region


#Region "Scheduler"
    ''' <summary>
    ''' Job ID 1 is the only one, and RequestJobs schedules it; it runs SendAdminReady and returns
    ''' that result. Any other ID and any exception return False.
    ''' </summary>
    Public Function ExecuteJob(ByRef oJob As ISchedulerJob) As Boolean Implements DALRADEXInterface.ISchedulerClient.ExecuteJob
        Try
            Select Case oJob.JobID
                Case 1 'Admin ready
                    Return SendAdminReady()
            End Select
            Log.Write("Unknown job ID: " & oJob.JobID)
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Schedules at most one admin ready per day. The job is raised once oCmpDate has passed and
    ''' its day number differs from the day of the last scheduling. Example: the job is due today at
    ''' 02:20, was last scheduled yesterday, and the call comes at 02:21. The job is then raised for
    ''' now, oCmpDate moves to tomorrow 02:20, and oAdmReady becomes today. A stopped application
    ''' returns False.
    ''' </summary>
    Public Function RequestJobs(ByVal oNextRequest As DateTime) As Boolean Implements DALRADEXInterface.ISchedulerClient.RequestJobs
        Try
            If Not bApplicationRunning Then Return False
            If Setting.AdmReadyTime <> "" Then
                ' Only the day of month is compared, so oAdmReady has to be updated here, at
                ' scheduling time, for the same-day check to hold.
                If oCmpDate.Ticks < Now.Ticks AndAlso oCmpDate.Day <> oAdmReady.Day Then
                    oCmpDate = oCmpDate.AddDays(1)
                    oAdmReady = Now
                    Log.Write("Scheduling Admin ready for " & oAdmReady.ToString)
                    RaiseEvent ScheduleJob(New SchedulerJob(Me, 1, oAdmReady, Nothing))
                End If
            End If
            Return True
        Catch
            Log.AppError("RequestJobs")
            Return False
        End Try
    End Function
#End Region


#Region "Application"
    ''' <summary>
    ''' Stored in SettingPrivate. The setter also renames the log: the default ID keeps "AppBaxi",
    ''' while 20900, for example, gives "AppBaxi.20900".
    ''' </summary>
    Public Property ApplicationID() As Integer Implements DALRADEXInterface.IApplication.ApplicationID
        Get
            ApplicationID = Setting.ApplicationID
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
    ''' <summary>
    ''' Adds " (DebugMode)" while debug is on; ServerStart and ServerStop write this name to the
    ''' log.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements DALRADEXInterface.IApplication.Name
        Get
            If Setting.DebugMode Then
                Name = sLongName & " (DebugMode)"
            Else
                Name = sLongName
            End If
        End Get
    End Property
#End Region


#Region "Private functions"
    ''' <summary>
    ''' Shows a yes/no dialog through the GUI application and returns True only when selection 1,
    ''' the Yes option, comes back. A non-OK status, selection 0, any other selection and an
    ''' exception all return False, so callers cannot tell a refusal from a failure.
    ''' </summary>
    Private Function GetConfirm(ByVal sDisplayText As String) As Boolean
        Dim oResponse As IMTMSResponse
        Try
            Dim sResponse As String = DialogMessage.DialogSelectList_YesNo(sDisplayText, Setting.MTMSID, 1, GetTextByEnum(eMessages.Yes), 2, GetTextByEnum(eMessages.No))
            Dim command As DALRADEXCommand = New DALRADEXCommand(ManCommand.ePacketType.DialogSelectList)
            command.Data = GeneralConvert.String2Bytes(sResponse)
            'Send selection to dialog
            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, command, oResponse)
            If oResponse.Status <> DALRADEXInterface.DALRADEXStatus.Status_OK Then
                Log.Write("GetConfirm: User request failed")
                GetConfirm = False
                Exit Function
            End If
            'Evaluate the response from the end-user
            Dim iSelection As Integer = DialogMessage.ReadSelectionId(oResponse.Data)
            If iSelection = 0 Then
                Log.Write("GetConfirm: Not valid selection id")
                GetConfirm = False
            ElseIf iSelection = 1 Then
                GetConfirm = True
            Else
                Log.Write("GetConfirm: User declined")
                GetConfirm = False
            End If
        Catch
            Log.AppError("GetConfirm")
            GetConfirm = False
        End Try
    End Function
    ''' <summary>
    ''' Shows an input dialog limited to inputLen characters, with Continue as option 1 and Cancel
    ''' as option 2. Selection 2 gives InputCancelled, and selection 1 gives InputEntered or
    ''' InputMissing depending on the text. Selection 0, any other value, a non-OK status or an
    ''' exception give InputError (-1).
    ''' </summary>
    Private Function GetInputString(ByVal sDisplayText As String, ByRef sInput As String, ByVal inputLen As Integer) As Integer 'Returns 0 if cancelled, 1 if input entered, 2 if input missing
        Dim oResponse As IMTMSResponse
        Try
            Dim sResponse As String = DialogMessage.DialogInput_YesNo(sDisplayText, inputLen, Setting.MTMSID, 1, GetTextByEnum(eMessages.Continue), 2, GetTextByEnum(eMessages.Cancel))
            Dim command As DALRADEXCommand = New DALRADEXCommand(ManCommand.ePacketType.DialogInput)
            command.Data = GeneralConvert.String2Bytes(sResponse)
            'Send selection to dialog
            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, command, oResponse)
            If oResponse.Status <> DALRADEXInterface.DALRADEXStatus.Status_OK Then
                Log.Write("GetInputString: User request failed")
                GetInputString = inputString.InputError
                Exit Function
            End If
            'Evaluate the response from the end-user
            Dim iSelection As Integer = DialogMessage.ReadInput(oResponse.Data, sInput)
            If iSelection = 0 Then
                Log.Write("GetInputString: Not valid selection id")
                GetInputString = inputString.InputError
            ElseIf iSelection = 2 Then
                Log.Write("GetInputString: User cancelled")
                GetInputString = inputString.InputCancelled
            ElseIf iSelection = 1 Then
                ' In Visual Basic an empty string compares equal to Nothing, so both an empty
                ' entry and an absent one count as InputMissing.
                If sInput = Nothing Then 'Input null handling
                    Log.Write("GetInputString: No input")
                    GetInputString = inputString.InputMissing
                Else
                    Log.Write("GetInputString: Input OK")
                    GetInputString = inputString.InputEntered
                End If
            Else
                GetInputString = inputString.InputError
            End If
        Catch
            Log.AppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
            GetInputString = inputString.InputError
        End Try
    End Function
    ''' <summary>
    ''' Returns False only when the user abandons the auth code dialog; the caller then replies OK
    ''' with no tags and sends nothing to the terminal. Otherwise it returns True, and it changes
    ''' iTrType to ForceOffline only when the user accepted the offer.
    ''' </summary>
    Private Function AskForceOffline(ByRef iTrType As Integer) As Boolean
        Dim authCodeLen As Integer
        Dim authCode As String
        Dim result As Integer
        ' GetConfirm is the last operand, so the dialog appears only when the previous result
        ' enabled force offline, this request repeats its amount, receipt reference and type, and
        ' that type was Purchase.
        If forceOfflineEnabled AndAlso lastTransactionAmount = oTagsFromECR.ReadTAG_Integer(eTag2Str(eTag.AmountAuthorized)) _
        AndAlso lastReceiptNumber = oTagsFromECR.ReadTAG_Integer(eTag2Str(eTag.ReceiptReference)) _
        AndAlso lastTransactionType = oTagsFromECR.ReadTAG_Integer(eTag2Str(eTag.TransactionType)) _
        AndAlso lastTransactionType = eGenClientTransactionTypes.Purchase _
        AndAlso GetConfirm(GetTextByEnum(eMessages.OfflineTransaction)) Then 'Offer user choice to continue only if amounts match IF option indicated
            ' The new type goes back ByRef, so Command sends a ForceOffline request although the
            ' ECR asked for a purchase.
            iTrType = eGenClientTransactionTypes.ForceOffline
            authCodeLen = 15
            result = GetInputString(GetTextByEnum(eMessages.AuthorizationCode), authCode, authCodeLen)
            If result = inputString.InputError OrElse result = inputString.InputCancelled Then
                ' Setting these to -1 keeps the same request from being offered force offline
                ' again.
                lastTransactionAmount = -1
                lastReceiptNumber = -1
                Return False
            ElseIf result = inputString.InputEntered Then
                'General check if authcode is mandatory
                manualAuthCode = authCode
            ElseIf Not Setting.OfflineAuthCodeMandatory Then
                ' An empty code is accepted when OfflineAuthCodeMandatory is False, and
                ' Transfer_Amount then sends an empty code field.
                manualAuthCode = ""
            Else 'Missing authcode but mandatory 
                ' The code is mandatory but was left empty, so the prompt repeats with the
                ' missing-code text until the user enters a code, cancels, or the dialog fails.
                result = inputString.InputMissing
                While result = inputString.InputMissing
                    result = GetInputString(GetTextByEnum(eMessages.AuthorizationCodeMissing), authCode, authCodeLen)
                End While
                If result = inputString.InputError OrElse result = inputString.InputCancelled Then
                    lastTransactionAmount = -1
                    lastReceiptNumber = -1
                    Return False
                ElseIf result = inputString.InputEntered Then
                    manualAuthCode = authCode
                End If
            End If
        End If
        Return True
    End Function
#End Region


#Region "Functions"
    ''' <summary>
    ''' Entry point for every command, and nothing is processed while the application is stopped.
    ''' Code 10 carries a ManCommand from the ECR, 15 triggers admin ready, 6001 carries a terminal
    ''' message and 6002 reports a terminal timeout. A code, ManCommand or transaction type matched
    ''' by no case leaves the Select blocks and is counted and answered as UnknownCommand.
    ''' </summary>
    Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements DALRADEXInterface.IApplication.Command
        Try
            'Make sure the application is running
            If Not bApplicationRunning Then Return DALRADEXResponse.Status_NotAvailable
            'Incoming commands
            If Setting.DebugMode Then Log.Write(oCommand.DebugMessage)
            oStats.Command = oStats.Command + 1
            Select Case oCommand.Command
                Case ManCommand.ePacketType.DALRADEX_MAN_C ' 10
                    'Unpack ManCommand
                    Dim oManCommand As New ManCommand(oCommand.Data)
                    Select Case oManCommand.Command
                        Case ManCommand.ePacketType.DALRADEX_MAN_Cprotected ' 222
                            ' Must run before the tags are loaded. It empties both tag sets and
                            ' rearms the wait flags, so results of the previous transaction cannot
                            ' satisfy WaitLocalmode.
                            ClearTransactionData()
                            'Unpack TAGs
                            oTagsFromECR.MessagePut(oManCommand.Data)
                            Dim iTrType As Integer = oTagsFromECR.ReadTAG_Integer(eTag2Str(eTag.TransactionType))
                            ' Kept for DontOverWriteTransactionData, which UnPackLocalMode calls
                            ' while parsing this transaction's result.
                            iGlobalTransactionCode = iTrType
                            Select Case iTrType
                                Case 6 'Reconciliation
                                    ' Reconciliation, sending offline transactions and case 14
                                    ' share one pattern: send the admin frame, wait for the
                                    ' local-mode result, and return the reply tags collected. A
                                    ' failed send or a timeout answers FAILED.
                                    If Not SendAdminCMSG(eAdminCMSG.Reconciliation) Then Return DALRADEXResponse.Status_FAILED
                                    'Wait for LocalMode TLV
                                    If Not WaitLocalmode() Then Return DALRADEXResponse.Status_FAILED
                                    'Accept command
                                    Dim arrData() As Byte
                                    oTagsToECR.MessageGet(arrData)
                                    Return ReturnManCommandOK(arrData)
                                Case 9 'Send offline transactions
                                    If Not SendAdminCMSG(eAdminCMSG.SendOffline) Then Return DALRADEXResponse.Status_FAILED
                                    'Wait for LocalMode TLV
                                    If Not WaitLocalmode() Then Return DALRADEXResponse.Status_FAILED
                                    'Accept command
                                    Dim arrData() As Byte
                                    oTagsToECR.MessageGet(arrData)
                                    Return ReturnManCommandOK(arrData)
                                Case 14
                                    ' Requests the latest financial receipt. Unlike the other
                                    ' admin cases, it answers FAILED unless the print messages
                                    ' produced at least a customer or a control receipt tag.
                                    If Not SendAdminCMSG(eAdminCMSG.PrintLatestFinancialReceipt) Then Return DALRADEXResponse.Status_FAILED
                                    'Wait for LocalMode TLV
                                    If Not WaitLocalmode() Then Return DALRADEXResponse.Status_FAILED
                                    'Private tags
                                    Dim arrCustomerReceiptData() As Byte
                                    Dim arrControlReceiptData() As Byte
                                    oTagsToECR.ReadTAG(eTag2Tag(eTag.CustomerReceipt), arrCustomerReceiptData)
                                    oTagsToECR.ReadTAG(eTag2Tag(eTag.ControlReceipt), arrControlReceiptData)
                                    'Check if at least one TLV was found
                                    If arrCustomerReceiptData Is Nothing AndAlso arrControlReceiptData Is Nothing Then Return DALRADEXResponse.Status_FAILED
                                    'Get data from TLV field
                                    Dim arrData() As Byte
                                    oTagsToECR.MessageGet(arrData)
                                    'Return data from TLV field
                                    Return ReturnManCommandOK(arrData)
                                ' All of them pass through the force-offline check and
                                ' Transfer_Amount.
                                Case eGenClientTransactionTypes.Purchase, eGenClientTransactionTypes.ReversalPreAuth, eGenClientTransactionTypes.Refund, eGenClientTransactionTypes.PreAuthorization, eGenClientTransactionTypes.SaleCompletion, eGenClientTransactionTypes.IncrementalPreAuth 'Sale, pre-auth, Top-up auth
                                    ' Covers all six transfer types. A False result means the user
                                    ' abandoned the force-offline code entry, and the ECR then
                                    ' gets an OK reply with no tags.
                                    If Not AskForceOffline(iTrType) Then
                                        'Send back OK
                                        Return ReturnManCommandOK(Nothing)
                                    End If
                                    'Send transferTransaction request
                                    If Not Transfer_Amount(iTrType) Then Return DALRADEXResponse.Status_FAILED
                                    'Increment sequence number so late host data is not sent to the ITU
                                    SequenceNumber = GetSequenceNumber()
                                    'Wait for LocalMode TLV
                                    If Not WaitLocalmode() Then Return DALRADEXResponse.Status_FAILED
                                    'Accept command
                                    If bTransactionCancelled Then
                                        ' The 6002 timeout set bLocalMode to end the wait early.
                                        ' Clearing this flag here keeps it from failing the next
                                        ' transaction as well.
                                        bTransactionCancelled = False
                                        Return DALRADEXResponse.Status_FAILED
                                    End If
                                    Dim arrData() As Byte
                                    oTagsToECR.MessageGet(arrData)
                                    Return ReturnManCommandOK(arrData)
                            End Select
                        Case ManCommand.ePacketType.Wait_OK_Response ' 251
                            ' Device attributes go out at each Wait_OK_Response until one attempt
                            ' succeeds, and every attempt is followed by a one-second pause.
                            If Not bDeviceAttributeSend Then
                                'Send device attribute
                                bDeviceAttributeSend = Send_Device_Attribute()
                                Thread.Sleep(1000)
                            End If
                            ' Resets the receipt toggle so that the next print block of type 32 or
                            ' 34 is stored as the customer receipt.
                            customerRcpt = True
                            Return ReturnManCommandOK(Nothing)
                        Case 252
                            Return ReturnManCommandOK(Nothing)
                        Case 250 'GoOnline/Interrupt
                            ' Sends the Interrupt admin frame and does not wait for a local-mode
                            ' result.
                            If Not SendAdminCMSG(eAdminCMSG.Interrupt) Then Return DALRADEXResponse.Status_FAILED
                            Return ReturnManCommandOK(Nothing)
                    End Select
                Case ManCommand.ePacketType.AdminReady ' 15
                    If Not SendAdminReady() Then Return DALRADEXResponse.Status_FAILED
                    Return DALRADEXResponse.Status_OK
                Case 6001 'Host message to ITU, unpack data message
                    Return Unpack_Baxi_Message(oCommand.Data)
                Case 6002 'ITU timeout - linkcontrol to handle the situation of receiving command targeted for itu when itu is in local mode
                    Log.Write("LinkControl timeout")
                    ' The Interrupt result is not checked. Setting both flags makes a pending
                    ' WaitLocalmode return True, and the transfer branch then answers FAILED.
                    SendAdminCMSG(eAdminCMSG.Interrupt)
                    bLocalMode = True
                    bTransactionCancelled = True
                    Return DALRADEXResponse.Status_OK
            End Select
            'Unknown command
            oStats.UnknownCommand = oStats.UnknownCommand + 1
            Log.Write("UnknownCommand", lConnectionID)
            Return DALRADEXResponse.Status_UnknownCommand
        Catch
            Log.AppError("Command", lConnectionID)
            Return DALRADEXResponse.Status_FAILED
        End Try
    End Function

    Public Sub NotifyConnectionClose(ByVal sConnectioName As String, ByVal lConnectionID As Long) Implements DALRADEXInterface.IApplication.NotifyConnectionClose
        'Not used
    End Sub

    Public Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements DALRADEXInterface.IApplication.AddClient
        'Not used
        Return False
    End Function

    Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements DALRADEXInterface.IApplication.NotifyConnectionOpen
        'Not used
    End Sub

    ''' <summary>
    ''' Sets the running flag first, then prepares the ApplicationData folder. DeviceAttribute.xml
    ''' and the ID-prefixed language file are copied from the base directory only when the folder is
    ''' created, so later edits in the folder are kept. Missing or unreadable files leave the
    ''' collections Nothing and raise a stats counter, and the method still returns True.
    ''' </summary>
    Public Function ServerStart() As Boolean Implements DALRADEXInterface.IApplication.ServerStart
        Try
            'Set marker that the applciation is running
            bApplicationRunning = True
            'Setup application directory for the parameters file
            If Not IO.Directory.Exists(Setting.ApplicationFolder) Then
                'Folder not found - create it
                IO.Directory.CreateDirectory(Setting.ApplicationFolder)
                'Copy parameter files from the startup folder
                If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DeviceAttribute.xml") Then
                    System.IO.File.Copy(System.AppDomain.CurrentDomain.BaseDirectory & "DeviceAttribute.xml", Setting.ApplicationFolder & "DeviceAttribute.xml")
                End If
                If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & iDefaultApplicationID & "_Language.xml") Then
                    ' The language file is copied under the name Language.xml, which is the name
                    ' loaded below.
                    System.IO.File.Copy(System.AppDomain.CurrentDomain.BaseDirectory & iDefaultApplicationID & "_Language.xml", Setting.ApplicationFolder & "Language.xml")
                End If
            End If
            'Load parameters for the Terminal
            If IO.File.Exists(Setting.ApplicationFolder & "DeviceAttribute.xml") Then arrDeviceAttribute = LoadDeviceAttribute(FileMisc.FileRead(Setting.ApplicationFolder & "DeviceAttribute.xml"))
            If arrDeviceAttribute Is Nothing Then oStats.LoadDeviceAttributeFailed = oStats.LoadDeviceAttributeFailed + 1
            If IO.File.Exists(Setting.ApplicationFolder & "Language.xml") Then arrMessages = LoadMessages(FileMisc.FileRead(Setting.ApplicationFolder & "Language.xml"))
            If arrMessages Is Nothing Then oStats.LoadMessagesFailed = oStats.LoadMessagesFailed + 1
            Log.Write("Start " & Name)
            Return True
        Catch
            Log.AppError("ServerStart")
            Return False
        End Try
    End Function

    Public Function ServerStop() As Boolean Implements DALRADEXInterface.IApplication.ServerStop
        Try
            'Set marker that the applciation is stopped
            bApplicationRunning = False
            Log.Write("Stop " & Name)
            ' The host thread stops on its next poll once the running flag and its field are
            ' cleared; the next request for the bank starts another.
            oHostConnectionThread = Nothing
            ' The handler is removed and the client quit, so a later SendReceive creates a fresh
            ' client.
            If oTCP IsNot Nothing Then
                RemoveHandler oTCP.Message, AddressOf oTCPEventSink_Message
                oTCP.Quit()
                oTCP = Nothing
            End If
            Return True
        Catch
            Log.AppError("ServerStop")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends the Ready admin frame and waits for the terminal's local-mode result as a transaction
    ''' would. Its only output is the customer receipt, written to the log with LF turned into CRLF.
    ''' This runs from the scheduler job and from command 15.
    ''' </summary>
    Private Function SendAdminReady() As Boolean
        Try
            ClearTransactionData()
            Log.Write("AdminReady")
            If Not SendAdminCMSG(eAdminCMSG.Ready) Then Return False
            If Not WaitLocalmode() Then Return False
            'Extract customer receipt
            Dim arrCustomerReceiptData() As Byte
            oTagsToECR.ReadTAG(eTag2Tag(eTag.CustomerReceipt), arrCustomerReceiptData)
            If arrCustomerReceiptData IsNot Nothing AndAlso arrCustomerReceiptData.Length > 0 Then Log.Write(Replace(GeneralConvert.Bytes2String(GeneralConvert.GetBytes(arrCustomerReceiptData, arrCustomerReceiptData.Length)), vbLf, vbCrLf))
            Return True
        Catch
            Log.AppError("SendAdminReady")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Polls every 50 ms until bLocalMode is set, subtracting 50 from iTimeout per pass and
    ''' stopping once the value drops below 2000. With the default of 60000 that is 1161 passes,
    ''' about 58 seconds of silence, because every terminal message sets bResetTimer and restores
    ''' the full value. On expiry it counts the timeout, sends Interrupt and returns False.
    ''' </summary>
    Private Function WaitLocalmode() As Boolean

        Do
            ' ClearTransactionData cleared the flag before the request went to the ITU, so a
            ' local-mode result that came at any time since then ends the wait.
            iTimeout = iTimeout - 50
            System.Threading.Thread.Sleep(50)
            ' The reset is consumed here, so one message restores the timeout only once.
            If bResetTimer Then
                iTimeout = Setting.WaitDialogTimeout
                bResetTimer = False
            End If
            If bLocalMode = True Then Return True
        Loop While iTimeout >= 2000
        'Timeout
        oStats.LocalModeTimeout = oStats.LocalModeTimeout + 1
        Log.Write("Timeout in WaitLocalmode")
        SendAdminCMSG(eAdminCMSG.Interrupt)
        Return False
    End Function
    ''' <summary>
    ''' Returns a new 28-byte frame in which only bytes 25 and 26 vary, carrying the two-character
    ''' code per request. Any value without a case, Unknown included, returns Nothing.
    ''' </summary>
    Private Shared Function GetAdminCMSG(ByVal iCMSG As eAdminCMSG) As Byte()
        'S00000000000000000000000000  => 28 bytes
        Dim arr() As Byte = {&H53, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 0, 0, &H1C}
        Select Case iCMSG
            Case eAdminCMSG.Interrupt : arr(25) = &H31 : arr(26) = &H32 ' 12
            Case eAdminCMSG.Reconciliation : arr(25) = &H31 : arr(26) = &H30 ' 10
            Case eAdminCMSG.Ready : arr(25) = &H31 : arr(26) = &H31 ' 11
            Case eAdminCMSG.SendOffline : arr(25) = &H31 : arr(26) = &H38 ' 18
            Case eAdminCMSG.PrintLatestFinancialReceipt : arr(25) = &H31 : arr(26) = &H3C ' 1<
            Case Else : Return Nothing
        End Select
        Return arr
    End Function
    ''' <summary>
    ''' Sent as command 1 to the link application with the default ID as source; the result is True
    ''' only when the response status is OK.
    ''' </summary>
    Private Function SendAdminCMSG(ByVal iCMSG As eAdminCMSG) As Boolean
        'Send admin message
        Dim oCommand As DALRADEXCommand = New DALRADEXCommand(1, GetAdminCMSG(iCMSG))
        Dim oResponse As IMTMSResponse
        RaiseEvent CommandRedirect(Setting.BaxiLinkAppId, iDefaultApplicationID, 0, oCommand, oResponse)
        Return (oResponse.Status = DALRADEXStatus.Status_OK)
    End Function
    ''' <summary>
    ''' Forwards a prepared host reply or error frame to the terminal in the same way as an admin
    ''' frame.
    ''' </summary>
    Private Function SendHostDataToITU(ByVal oData As ByteArray) As Boolean
        Dim oCommand As DALRADEXCommand = New DALRADEXCommand(1, oData.ArrayGet)
        Dim oResponse As IMTMSResponse
        RaiseEvent CommandRedirect(Setting.BaxiLinkAppId, iDefaultApplicationID, 0, oCommand, oResponse)
        Return (oResponse.Status = DALRADEXStatus.Status_OK)
    End Function
    ''' <summary>
    ''' Wraps Data, which may be Nothing, in a ManCommand OK packet inside an OK response; callers
    ''' pass Nothing when there are no tags to return.
    ''' </summary>
    Private Shared Function ReturnManCommandOK(ByVal Data() As Byte) As IMTMSResponse
        Dim oTMP As ManCommand = New ManCommand
        oTMP.PacketType = ManCommand.ePacketType.DALRADEX_MAN_OK
        oTMP.Status = ManCommand.eStatus._OK
        oTMP.Data = Data
        Return New DALRADEXResponse(DALRADEXInterface.DALRADEXStatus.Status_OK, oTMP.PacketGet)
    End Function
    ''' <summary>
    ''' Picks transfer codes for refunds and pre-auth reversals. It returns True when it has decided
    ''' the case, and a True result with an empty sTransactionType means required token data is
    ''' missing, so Transfer_Amount fails without sending. A False result lets Transfer_Amount apply
    ''' its own rules.
    ''' </summary>
    Private Function HotelFunctionalitiesReversal(ByVal iTransactionType As Integer, ByRef sTransactionType As String, ByVal sTagDataString As String) As Boolean
        Dim handled As Boolean = False
        Try
            sTransactionType = ""
            If iTransactionType = eGenClientTransactionTypes.Refund Then
                ' A Refund is handled here only when the previous result was a PreAuthorization,
                ' IncrementalPreAuth or SaleCompletion. Example: with PreAuthorization last,
                ' non-empty TransactionData gives "B", and no data gives "2".
                If iLastType = eGenClientTransactionTypes.PreAuthorization OrElse iLastType = eGenClientTransactionTypes.IncrementalPreAuth OrElse iLastType = eGenClientTransactionTypes.SaleCompletion Then
                    If iLastType = eGenClientTransactionTypes.PreAuthorization Then
                        Log.Write("TransactionType: Reversal Initial Pre-Auth")
                        If sTagDataString > "" Then
                            sTransactionType = ("B") 'Reversal Last Pre-Auth
                        Else
                            sTransactionType = "2"
                        End If
                        handled = True
                    ElseIf iLastType = eGenClientTransactionTypes.IncrementalPreAuth Then
                        If sTagDataString > "" Then
                            Log.Write("TransactionType: Reversal Incremental Pre-Auth")
                            sTransactionType = ("B") 'Reversal Last Incremental Pre-Auth
                        Else
                            Log.Write("TransactionType: Reversal Incremental Pre-Auth Conflict - no token data received")
                        End If
                        handled = True
                    Else
                        ' After a SaleCompletion, a refund with token data becomes "1". Without
                        ' data the method returns False, and Transfer_Amount's own refund rules
                        ' apply.
                        If sTagDataString > "" Then 'For sales completion e.g.
                            Log.Write("TransactionType: Refund")
                            sTransactionType = "1"
                        Else
                            Return False
                        End If
                        handled = True
                    End If
                End If
            End If
            ' A ReversalPreAuth is always handled here, whatever the previous type: it gets "B"
            ' with token data and an empty code without it.
            If iTransactionType = eGenClientTransactionTypes.ReversalPreAuth Then
                'Token data received AND refund trtype - BUT last type != PreAuth/SaleCompletion
                If sTagDataString > "" Then
                    Log.Write("TransactionType: Reversal Initial or Incremental Pre-Auth")
                    sTransactionType = ("B") 'Reversal Last Pre-Auth/Sale completion
                Else
                    Log.Write("TransactionType: Reversal Initial or Incremental Pre-Auth Conflict - no token data received")
                End If
                handled = True
            End If
            Return handled
        Catch
            Log.AppError("HotelFunctionalitiesReversal")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the request string for the terminal and sends it to the link application as command
    ''' 1; the result is True only when the link answers OK. The one-character type code is "0" for
    ''' a purchase, "2" for a reversal, "1" for a return of goods, "4" for a pre-auth, "C" for a
    ''' sale completion, "A" for a top-up and "@" for force offline. HotelFunctionalitiesReversal
    ''' can also choose "B".
    ''' </summary>
    Private Function Transfer_Amount(ByVal iTransactionType As Integer) As Boolean
        Try
            Dim iAmount As Integer
            Dim sAmount As String
            Dim sTAG As String
            Dim oCommand As DALRADEXCommand = New DALRADEXCommand()
            Dim oResponse As IMTMSResponse
            Dim sTrType As String
            'Get amount received from cash register
            sAmount = oTagsFromECR.ReadTAG_Integer(eTag2Str(eTag.AmountAuthorized))
            ' The requested amount is echoed as the AmountAuthorized reply tag before any other
            ' reply tag is set.
            oTagsToECR.WriteTAG(eTag2Tag(eTag.AmountAuthorized), GeneralConvert.Int2Bytes(sAmount))
            sAmount = GeneralConvert.TeeAlkuNolla(sAmount, 11)
            ' Token data from the ECR. HotelFunctionalitiesReversal decides on its presence, and
            ' it is appended for the separator-terminated types.
            Dim sTagData As String = oTagsFromECR.ReadTAG_String(eTag2Str(eTag.TransactionData))
            If iTransactionType = eGenClientTransactionTypes.Purchase Then
                Log.Write("TransactionType: Purchase")
                sTrType = "0"
            Else
                'Handle preauth/reversal e.g. in hotel functionalities
                If HotelFunctionalitiesReversal(iTransactionType, sTrType, sTagData) Then
                    ' The case was handled but produced no code, meaning the required token data
                    ' was missing, so nothing is sent.
                    If sTrType = "" Then Return False
                ElseIf iTransactionType = eGenClientTransactionTypes.Refund AndAlso (iLastType = eGenClientTransactionTypes.Purchase OrElse iLastType = eGenClientTransactionTypes.SaleCompletion) _
                AndAlso oTagsFromECR.ReadTAG_Integer(eTag2Str(eTag.AmountAuthorized)) = iLastAmount AndAlso oTagsFromECR.ReadTAG_Integer(eTag2Str(eTag.ReceiptReference)) = iLastReceipt Then 'Reversal Purchase, extra check for the amount and receiptnumber
                    ' Reached only when the refund matches the last Purchase or SaleCompletion in
                    ' amount and receipt reference. Example: after a purchase of 12500 with
                    ' receipt 77, a refund of 12500 with receipt 77 becomes "2", while a refund of
                    ' 12000 becomes "1". iLastAmount includes any surcharge, so the refund must
                    ' repeat the surcharged amount.
                    Log.Write("TransactionType: Reversal")
                    sTrType = "2" 'Reversal
                ElseIf iTransactionType = eGenClientTransactionTypes.Refund Then
                    Log.Write("TransactionType: Return of goods")
                    sTrType = "1" 'Return of goods
                ElseIf iTransactionType = eGenClientTransactionTypes.PreAuthorization Then
                    Log.Write("TransactionType: Pre-Auth")
                    sTrType = "4" 'Pre-Auth
                ElseIf iTransactionType = eGenClientTransactionTypes.SaleCompletion Then
                    Log.Write("TransactionType: Sales Completion")
                    sTrType = "C" 'Sales Completion
                    If Setting.SaleCompletionDelay > 0 Then 'A delay for sales completion may be required since the customer has just left the hotel
                        Log.Write("SaleCompletionDelay started")
                        ' Blocks the calling Command thread for SaleCompletionDelay milliseconds.
                        Thread.Sleep(Setting.SaleCompletionDelay)
                        Log.Write("SaleCompletionDelay ended")
                    End If
                ElseIf iTransactionType = eGenClientTransactionTypes.IncrementalPreAuth Then
                    Log.Write("TransactionType: Top-Up authorization")
                    sTrType = "A"
                ElseIf iTransactionType = eGenClientTransactionTypes.ForceOffline Then
                    Log.Write("TransactionType: Force Offline Purchase")
                    sTrType = "@"
                Else
                    ' Unlisted types are logged with their character code and are not sent.
                    sTrType = Chr(iTransactionType)
                    Log.Write("TransactionType: Unlisted <" & Asc(sTrType) & ">")
                    Return False
                End If
            End If
            ' The request starts with "Q" and 25 zeros, then the one-character type, the
            ' 11-character amount text and a fixed trailer. With UseHostData, the ECR receipt
            ' reference is then appended as decimal text.
            sTAG = "Q0000000000000000000000000" & sTrType & sAmount
            Dim sITUData As String = sTAG & "0           0           "
            'Check if filled in with HOST data
            If Setting.UseHostData Then sITUData = sITUData & oTagsFromECR.ReadTAG_Integer(eTag2Str(eTag.ReceiptReference)) 'Host data
            'Write to ITU
            If sTrType = "A" OrElse sTrType = "B" OrElse sTrType = "C" OrElse sTrType = "1" OrElse sTrType = "@" Then
                '<X> <3x char data ending with <Y> and ended with Y on the last chunk if spanning over several packets> <0x1C>
                'FormField terminated with 0x1C
                Dim separator As Char = Chr(&H1C)
                ' Three 0x1C separators follow for these types. "@" then adds the manual auth code
                ' and a closing separator; the others add a fourth separator and the token data,
                ' which has no terminator. Example for "@" with code 123456:
                ' ...<1C><1C><1C>123456<1C>.
                sITUData = sITUData & separator & separator & separator
                If sTrType = "@" Then
                    sITUData = sITUData & manualAuthCode & separator ' End transmission with separator
                Else
                    sITUData = sITUData & separator
                    sITUData = sITUData & sTagData
                End If
            End If
            'Debug / Trace
            If Setting.DebugMode Then Log.Write("Transfer_Amount (Hex):" & GeneralConvert.String2Hex(sITUData))
            oCommand.Command = 1
            oCommand.Data = GeneralConvert.String2Bytes(sITUData)
            RaiseEvent CommandRedirect(Setting.BaxiLinkAppId, iDefaultApplicationID, 0, oCommand, oResponse)
            Return (oResponse.Status = DALRADEXInterface.DALRADEXStatus.Status_OK)
        Catch
            Log.AppError("Transfer_Amount")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Dispatches a terminal message on its first byte: 0x41 display, 0x42 print, 0x43 timer reset,
    ''' 0x44 local-mode result, 0x49 host and report traffic, 0x60 device attribute request, 0x62
    ''' status and 0x5B standard response. Unknown codes are logged and still answered OK. The
    ''' Finally sets bResetTimer on every exit, so any message, even one that fails to parse,
    ''' restarts the WaitLocalmode countdown.
    ''' </summary>
    Private Function Unpack_Baxi_Message(ByVal sData() As Byte) As IMTMSResponse
        Try
            Dim iPos As Integer
            Dim i As Integer
            Dim oData As ByteArray
            Select Case sData(0)
                Case &H41
                    If Setting.DebugMode Then Log.Write("Display text on ECR display:" & GeneralConvert.Bytes2String(sData))
                    Dim oTMP As DALRADEXInterface.DALRADEXCommand
                    Dim oResp As DALRADEXInterface.IMTMSResponse
                    oData = New ByteArray(sData)
                    ' ValueByte with True reads a byte and advances iPos; the two calls skip bytes
                    ' 0 and 1, leaving iPos at byte 2.
                    oData.ValueByte(iPos, True)
                    oData.ValueByte(iPos, True)
                    'Local handling of code 0
                    Select Case sData(iPos)
                        ' A byte 2 of 0x30 continues to the display handling, while 0x31 is
                        ' acknowledged without showing anything.
                        Case &H30

                        Case &H31
                            Return New DALRADEXResponse(DALRADEXInterface.DALRADEXStatus.Status_OK, ProcessedOK)
                    End Select
                    oData.ValueByte(iPos, True)
                    ' Byte 3 is the display flag. When it is the character "1", two ';'-terminated
                    ' fields follow, and the pair "1" and "1004" makes the GUI application deny
                    ' cancellation.
                    Dim bDisplayReceived As Integer = oData.ValueByte(iPos, True)
                    Dim sCode As String = ""
                    Dim sCode2 As String = ""
                    If bDisplayReceived = Asc("1") Then
                        sCode = ReadToSeparator(sData, iPos, ";")
                        sCode2 = ReadToSeparator(sData, iPos, ";")
                        If sCode = "1" AndAlso sCode2 = "1004" Then
                            oTMP = New DALRADEXInterface.DALRADEXCommand(ManCommand.ePacketType.DeandCancel)
                            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oTMP, oResp)
                            If oResp.Status <> DALRADEXInterface.DALRADEXStatus.Status_OK Then Log.Write("Deny cancellation failed")
                        End If
                    End If
                    ' The rest of the message is the text. EFT2StrCountryCode maps national
                    ' characters, CR becomes CRLF, and EFT2Str converts further before the GUI
                    ' application shows the result.
                    Dim strDisplayText As String = EFT2StrCountryCode(GeneralConvert.Bytes2String(oData.ValueBytes(iPos, oData.Len - iPos)))
                    strDisplayText = Replace(strDisplayText, vbCr, vbCrLf)
                    strDisplayText = GeneralConvert.EFT2Str(strDisplayText)
                    SetDisplayText(strDisplayText)
                    Return New DALRADEXResponse(DALRADEXInterface.DALRADEXStatus.Status_OK, ProcessedOK)
                Case &H42
                    oData = New ByteArray(sData)
                    oData.ValueByte(iPos, True)
                    oData.ValueByte(iPos, True)
                    ' Byte 2 is the print type; byte 3 is skipped, and everything from byte 4 on
                    ' is the print data.
                    Dim bType As Integer = oData.ValueByte(iPos, True)
                    oData.ValueByte(iPos, True)
                    Dim arrDataToProcess() As Byte = oData.ValueBytes(iPos, oData.Len - iPos)
                    Select Case bType
                        Case 32, 34 '' ' or '"' -> authorization mode customer receipt header + Customer reciept-text (") -> customer receipt printout
                            ' Types 32 and 34 alternate between the two receipt tags: the first
                            ' block after Wait_OK_Response goes to CustomerReceipt, the next to
                            ' ControlReceipt, and so on.
                            If customerRcpt = True Then
                                customerRcpt = False
                                oTagsToECR.WriteTAG(eTag2Tag(eTag.CustomerReceipt), arrDataToProcess)
                            Else
                                customerRcpt = True
                                oTagsToECR.WriteTAG(eTag2Tag(eTag.ControlReceipt), arrDataToProcess)
                            End If
                            If bType = 34 Then Log.Write("Print text on journal: " & GeneralConvert.Bytes2String(arrDataToProcess))
                        Case 33 '!'--> Print text on journal
                            Log.Write("Print text on journal: " & GeneralConvert.Bytes2String(arrDataToProcess))
                    End Select
                    Return New DALRADEXResponse(DALRADEXInterface.DALRADEXStatus.Status_OK, ProcessedOK)
                Case &H43 'Resset timer
                    Log.Write("Reset timer")
                    ' The Finally below sets this flag as well, so any message resets the timer;
                    ' this case only adds the log line.
                    bResetTimer = True
                    Return New DALRADEXResponse(DALRADEXInterface.DALRADEXStatus.Status_OK, ProcessedOK)
                Case &H44
                    Return UnPackLocalMode(sData)
                Case &H49
                    Dim iPos2 As Integer
                    oData = New ByteArray(sData)
                    oData.ValueByte(iPos2, True)
                    ' The message code is the next two bytes as hex text; after it, one byte, four
                    ' bytes and three bytes are skipped.
                    Dim arrMsgCode() As Byte = oData.ValueBytes(iPos2, 2, True)
                    Dim sMsgCode As String = GeneralConvert.Bytes2Hex(arrMsgCode)
                    oData.ValueByte(iPos2, True)
                    oData.ValueBytes(iPos2, 4, True)
                    oData.ValueBytes(iPos2, 3, True)
                    Select Case sMsgCode
                        Case "3130"
                            ' Host-bound data. After five more bytes are skipped, the rest is
                            ' stored in oHostData behind a 2-byte length, so a 300-byte payload
                            ' gives a 302-byte buffer. A newer message replaces any request not
                            ' yet sent.
                            Log.Debug("Data from ITU to HOST through ECR")
                            'Start HostConnection thread
                            If oHostConnectionThread Is Nothing Then
                                ' The host thread is started by the first request bound for
                                ' the bank after each start.
                                oHostConnectionThread = New Thread(AddressOf HostConnection)
                                oHostConnectionThread.Start()
                            End If
                            oData.ValueByte(iPos2, True)
                            oData.ValueBytes(iPos2, 3, True)
                            oData.ValueByte(iPos2, True)
                            Dim oData2 As ByteArray = New ByteArray(oData.ValueBytes(iPos2, oData.Len - iPos2))
                            Dim oBuffer As UnsafeBufferAllocatedDynamic = New UnsafeBufferAllocatedDynamic(oData2.Len + 2)
                            oBuffer.Write(GeneralConvert.Short2Bytes(CShort(oData2.Len)))
                            oBuffer.Write(oData2.Array)
                            If oHostData IsNot Nothing Then oHostData.Clear()
                            oHostData.Write(oBuffer.Read)
                        Case "3134"
                            ' Closes the host TCP connection; the next host-bound message opens a
                            ' new one.
                            If oTCP IsNot Nothing Then
                                RemoveHandler oTCP.Message, AddressOf oTCPEventSink_Message
                                oTCP.Quit()
                                oTCP = Nothing
                            End If
                        Case "3031"
                            ' Report header fields are a 6-byte site, a 3-byte session and a
                            ' 14-byte date and time, logged only when WriteReportDataToTrace is
                            ' on.
                            If Setting.WriteReportDataToTrace Then
                                Dim sSite As String
                                Dim sSession As String
                                Dim sDateTime As String
                                sSite = GeneralConvert.Bytes2String(oData.ValueBytes(iPos2, 6, True))
                                Log.Write("Site: " & sSite)
                                sSession = GeneralConvert.Bytes2String(oData.ValueBytes(iPos2, 3, True))
                                Log.Write("Session: " & sSession)
                                sDateTime = GeneralConvert.Bytes2String(oData.ValueBytes(iPos2, 14, True))
                                Log.Write("Date & Time: " & sDateTime)
                            End If
                        Case "3032", "3033"
                            ' Report bodies are decoded by Handle_Report_Data, also only when
                            ' WriteReportDataToTrace is on.
                            If Setting.WriteReportDataToTrace Then Handle_Report_Data(oData.ValueBytes(iPos2, oData.Len - iPos2))
                        Case Else
                            Log.Write("Unknown iCode:" & sMsgCode)
                    End Select
                    Return New DALRADEXResponse(DALRADEXInterface.DALRADEXStatus.Status_OK, ProcessedOK)
                Case &H60
                    Dim strDeviceAttribute As String
                    If arrDeviceAttribute IsNot Nothing Then
                        ' Answers with the attribute string that Send_Device_Attribute sends,
                        ' built from entries 1 to Count by ID.
                        For i = 1 To arrDeviceAttribute.Count
                            strDeviceAttribute += GetDeviceAttrByEnum(i)
                        Next
                    End If
                    If Setting.DebugMode Then Log.Write("DeviceAttribute: " & strDeviceAttribute)
                    Return New DALRADEXResponse(DALRADEXInterface.DALRADEXStatus.Status_OK, GeneralConvert.String2Bytes(strDeviceAttribute))
                Case &H62 'Status_Request
                    ' The status is only logged, and the reply is a bare OK without the processed
                    ' body.
                    Unpack_Status_Request_Response(sData)
                    Return DALRADEXInterface.DALRADEXResponse.Status_OK
                Case &H5B 'Standard response
                    Log.Write("H5B Standard response from ITU")
                    ' For a request of transaction type 14, this records transaction status 0 in
                    ' the reply tags; every 0x5B message then gets a bare OK.
                    If oTagsFromECR.ReadTAG_Integer(eTag2Str(eTag.TransactionType)) = 14 Then
                        oTagsToECR.WriteTAG(eTag2Tag(eTag.TransactionStatus), GeneralConvert.Int2Bytes(0))
                    End If
                Case Else
                    Log.Write("Unknown Cmsg:" & sData(0))
            End Select
            Return DALRADEXInterface.DALRADEXResponse.Status_OK
        Catch
            Log.AppError("Unpack_Baxi_Message")
            Return DALRADEXInterface.DALRADEXResponse.Status_FAILED
        Finally
            bResetTimer = True
        End Try
    End Function
    ''' <summary>
    ''' Turns the terminal's transaction result into reply tags. Messages over 100 bytes first
    ''' supply the issuer, status, display text, tip and surcharge fields used for force offline.
    ''' Then byte 1 gives OK or NOK and byte 2 the kind of result, followed by fixed-width and
    ''' ';'-separated fields. The Finally sets bLocalMode on every exit, early returns and
    ''' exceptions included, and that is what ends WaitLocalmode.
    ''' </summary>
    Private Function UnPackLocalMode(ByVal sData() As Byte) As IMTMSResponse
        Try
            Dim i As Integer
            Dim iPos As Integer
            Dim oData As ByteArray = New ByteArray(sData)
            If Setting.DebugMode Then Log.Write("Local Mode:" & GeneralConvert.Bytes2String(sData))
            ' The terminal country code tag is written on every result and taken from the setting,
            ' not from the message.
            oTagsToECR.WriteTAG(eTag2Tag(eTag.TerminalCountryCode), GeneralConvert.Hex2Bytes(GeneralConvert.TeeAlkuNolla(Setting.TerminalCountryCode, 4)))
            ' Force offline stays off unless this result enables it again below.
            forceOfflineEnabled = False
            If oData.Len > 100 Then
                ' In the long form the issuer ID is the two characters at position 3. After seven
                ' ';' fields are skipped, the account status, display text, tip total and
                ' surcharge total follow.
                iPos = 3
                Dim issuerId As String = oData.ValueString(iPos, 2, True)
                For i = 1 To 7 : ReadToSeparator(sData, iPos, ";") : Next
                Dim accStatus As String = ReadToSeparator(sData, iPos, ";")
                Dim displayText As String = ReadToSeparator(sData, iPos, ";")
                Dim tipTotal As String = ReadToSeparator(sData, iPos, ";")
                If tipTotal > "" Then oTagsToECR.WriteTAG(eTag2Tag(eTag.TipAmount), GeneralConvert.Int2Bytes(tipTotal))
                Dim surchargeTotal As String = ReadToSeparator(sData, iPos, ";")
                If surchargeTotal > "" Then oTagsToECR.WriteTAG(eTag2Tag(eTag.SurchargeAmount), GeneralConvert.Int2Bytes(surchargeTotal))
                ' iLastAmount is the requested amount plus the surcharge, e.g. 10000 + 150 =
                ' 10150, and a later refund must match this sum to become a reversal.
                iLastAmount = oTagsFromECR.ReadTAG_Integer(eTag2Str(eTag.AmountAuthorized))
                If surchargeTotal > "" Then iLastAmount = iLastAmount + CInt(surchargeTotal)
                'Determine whether force offline is enabled
                iPos = 0
                Dim bIssuerMatch As Boolean = False
                ' ForceOfflineIssuerID is a ';'-terminated list in which an entry of 0 matches
                ' every issuer. With the default "50;" and issuer "50", CDbl gives 50 and the
                ' issuer matches.
                While iPos < Setting.ForceOfflineIssuerID.Length
                    Dim issuerParamValue As Integer = CInt(ReadToSeparator(Setting.ForceOfflineIssuerID, iPos, ";"))
                    If CDbl(issuerId) = issuerParamValue OrElse issuerParamValue = 0 Then bIssuerMatch = True
                End While
                'If issuer ID corresponds AND Terminal status is ONLINE AND Display text contains Z3 -> Offer option to force offline transaction
                If bIssuerMatch AndAlso accStatus = "03" AndAlso displayText.IndexOf("Z3") > -1 Then
                    ' Enabling force offline also snapshots this request's amount, receipt
                    ' reference and type, which AskForceOffline compares with the next request.
                    forceOfflineEnabled = True
                    lastTransactionAmount = oTagsFromECR.ReadTAG_Integer(eTag2Str(eTag.AmountAuthorized))
                    lastReceiptNumber = oTagsFromECR.ReadTAG_Integer(eTag2Str(eTag.ReceiptReference))
                    lastTransactionType = oTagsFromECR.ReadTAG_Integer(eTag2Str(eTag.TransactionType))
                End If
            End If
            iPos = 0
            ' Parsing starts again at the beginning for the fixed layout, and byte 0 is skipped.
            oData.ValueByte(iPos, True) 'Code 0
            'Get customer receipt if any and set to nothing
            Dim arrTMP() As Byte
            ' Receipt tags collected from print messages are cleaned by RemoveReceiptLineChanges
            ' and given a trailing 0 byte before they go back to the ECR.
            If oTagsToECR.ReadTAG(eTag2Tag(eTag.CustomerReceipt), arrTMP) Then
                arrTMP = RemoveReceiptLineChanges(arrTMP)
                ' Grows the array by one byte and stores a 0 terminator after the receipt text.
                If arrTMP IsNot Nothing Then ReDim Preserve arrTMP(UBound(arrTMP) + 1) : arrTMP(UBound(arrTMP)) = 0
                oTagsToECR.WriteTAG(eTag2Tag(eTag.CustomerReceipt), arrTMP)
            End If
            If oTagsToECR.ReadTAG(eTag2Tag(eTag.ControlReceipt), arrTMP) Then
                arrTMP = RemoveReceiptLineChanges(arrTMP)
                If arrTMP IsNot Nothing Then ReDim Preserve arrTMP(UBound(arrTMP) + 1) : arrTMP(UBound(arrTMP)) = 0
                oTagsToECR.WriteTAG(eTag2Tag(eTag.ControlReceipt), arrTMP)
            End If
            ' For byte 1, 0x20 records status 0 and continues, and 0x21 records status 1 and
            ' returns with no card data. Any other value writes no status and continues.
            Select Case oData.ValueByte(iPos, True)
                Case &H20 ' ' ->OK
                    oStats.LocalModeOK = oStats.LocalModeOK + 1
                    'Result
                    oTagsToECR.WriteTAG(eTag2Tag(eTag.TransactionStatus), GeneralConvert.Int2Bytes(0))
                Case &H21 '!' -> NOK
                    oStats.LocalModeNOK = oStats.LocalModeNOK + 1
                    'Result
                    oTagsToECR.WriteTAG(eTag2Tag(eTag.TransactionStatus), GeneralConvert.Int2Bytes(1))
                    'Send Affirmative completion
                    Return New DALRADEXResponse(DALRADEXInterface.DALRADEXStatus.Status_OK, ProcessedOK)
            End Select
            ' Byte 2 is only peeked. 0x20 and 0x22 continue to the card fields, 0x30 returns at
            ' once because more data follows, and any other value is counted and continues.
            Select Case sData(iPos)
                Case &H20 ' ' ->Standard (Purchase)
                    oStats.StandardACC = oStats.StandardACC + 1
                Case &H22 '"' -> Offline trans (with PAN masking)
                    oStats.OfflineACC = oStats.OfflineACC + 1
                Case &H30 ' '0' -> Continue in local mode (more data available)
                    oStats.OkACC = oStats.OkACC + 1
                    Return New DALRADEXResponse(DALRADEXInterface.DALRADEXStatus.Status_OK, ProcessedOK)
                Case Else
                    oStats.UnknownACC = oStats.UnknownACC + 1
            End Select
            ' Skips the peeked byte; the next two characters are the issuer ID, stored as a short.
            oData.ValueByte(iPos, True)
            'IssuerID
            oTagsToECR.WriteTAG(eTag2Tag(eTag.IssuerId), GeneralConvert.Short2Bytes(CShort(oData.ValueString(iPos, 2, True))))
            'PAN extraction
            Dim iControlPos As Integer = iPos
            Dim arrTMPPAN() As Byte
            arrTMPPAN = ReadToSeparator(sData, iPos, 59) ';
            ' ReadToSeparator moves past the ';', so a position exactly one beyond the start means
            ' the field was empty. Example: a start of 5 with ';' at 5 leaves iPos at 6, and the
            ' masked PAN is stored. Otherwise the PAN text is stored with a trailing 0.
            If iControlPos + 1 = iPos Then
                'Replace PAN data with XXXX
                oTagsToECR.WriteTAG(eTag2Tag(eTag.Pan), ReplacedPAN)
            Else
                If arrTMPPAN IsNot Nothing Then ReDim Preserve arrTMPPAN(UBound(arrTMPPAN) + 1) : arrTMPPAN(UBound(arrTMPPAN)) = 0
                oTagsToECR.WriteTAG(eTag2Tag(eTag.Pan), arrTMPPAN)
            End If
            ' Two bytes are skipped, then the date and the time take six bytes each.
            oData.ValueBytes(iPos, 2, True)
            'Transaction date
            oTagsToECR.WriteTAG(eTag2Tag(eTag.TransactionDate), oData.ValueBytes(iPos, 6, True))
            oTagsToECR.WriteTAG(eTag2Tag(eTag.TransactionTime), oData.ValueBytes(iPos, 6, True))
            'Id method
            oData.ValueByte(iPos, True)
            ' After one byte is skipped, the next byte is peeked and mapped to a one-byte
            ' identification method tag; other values write no tag.
            Select Case sData(iPos)
                Case &H30 ' '0' -> Signature
                    oTagsToECR.WriteTAG(eTag2Tag(eTag.IdMethod), {&H40}) 'Signature required on receipt
                Case &H31 ' '1' -> PIN
                    oTagsToECR.WriteTAG(eTag2Tag(eTag.IdMethod), {&H41}) 'Personal identification number, enciphered
                Case &H32 ' '2' -> None
                    oTagsToECR.WriteTAG(eTag2Tag(eTag.IdMethod), {&H2F}) 'No identification at POS
            End Select
            ' Skips 1, 1, 3 and 1 bytes; the next six bytes are the system trace audit tag.
            oData.ValueByte(iPos, True)
            oData.ValueByte(iPos, True)
            oData.ValueBytes(iPos, 3, True)
            oData.ValueByte(iPos, True)
            oTagsToECR.WriteTAG(eTag2Tag(eTag.SystemTraceAudit), oData.ValueBytes(iPos, 6, True))
            ' Recorded only for results that reach these fields, so NOK and "more data" results
            ' keep the previous values. The type is the first byte of the TransactionType tag.
            iLastReceipt = oTagsFromECR.ReadTAG_Integer(eTag2Str(eTag.ReceiptReference))
            iLastType = oTagsFromECR.ReadTAG_Bytes(eTag2Str(eTag.TransactionType))(0)
            'Auth code
            oTagsToECR.WriteTAG(eTag2Tag(eTag.AuthCode), oData.ValueBytes(iPos, 6, True))
            ' Unless the current type is listed in DontOverWriteTokenTrTypes, 22 ';' fields are
            ' skipped and the remainder becomes TransactionData. The default "2;16;18;" lists
            ' ReversalPreAuth, SaleCompletion and IncrementalPreAuth by their enum values, so no
            ' TransactionData tag is written for those.
            If DontOverWriteTransactionData() = False Then
                For i = 1 To 22
                    ReadToSeparator(sData, iPos, 59) ';
                Next i
                Dim oTMPData() As Byte = oData.ValueBytes(iPos, oData.Len - iPos, False)
                If oTMPData IsNot Nothing Then
                    oTagsToECR.WriteTAG(eTag2Tag(eTag.TransactionData), oTMPData)
                    If Setting.DebugMode Then Log.Write("Transaction data:" & GeneralConvert.Bytes2Hex(oTMPData))
                End If
            End If
            Return New DALRADEXResponse(DALRADEXInterface.DALRADEXStatus.Status_OK, ProcessedOK)
        Catch
            Log.AppError("UnPackLocalMode")
            Return DALRADEXInterface.DALRADEXResponse.Status_FAILED
        Finally
            bLocalMode = True
        End Try
    End Function
    ''' <summary>
    ''' Walks the ';'-terminated list in the setting and returns True when iGlobalTransactionCode
    ''' equals an entry; for example, list "2;16;18;" with code 16 returns True. A parse failure is
    ''' logged and returns False, so the data is then written.
    ''' </summary>
    Private Function DontOverWriteTransactionData() As Boolean
        Try
            Dim second_trType As Integer
            Dim pos As Integer = 0
            While pos < Setting.DontOverWriteTokenTrTypes.Length
                second_trType = CInt(ReadToSeparator(Setting.DontOverWriteTokenTrTypes, pos, ";"))
                If iGlobalTransactionCode = second_trType Then Return True
            End While
            Return False
        Catch
            Log.AppError("DontOverWriteTransactionData")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Joins entries 1 to Count by ID, using the values formatted by LoadDeviceAttribute, and sends
    ''' them to the link application as command 1; the result is True only on an OK status. When no
    ''' attribute file was loaded, Count throws, the catch returns False, and the next
    ''' Wait_OK_Response tries again.
    ''' </summary>
    Private Function Send_Device_Attribute() As Boolean
        Try
            'CMSG 10 bytes   (0)
            'Type    6 bytes (10)
            'Model   5 bytes (16)
            'IDNo    11 bytes(21)
            'Vers    3 bytes  (32)
            'Stat    1 byte  (35)
            'Print   1 byte  (36)
            'Display 1 byte  (37)
            'OP1     1 byte  (38)
            'OP2     1 byte  (39)
            'OP3     1 byte  (40)
            'OP4     1 byte  (41)
            Dim iPos As Integer
            Dim oCmd As New DALRADEXCommand
            Dim oResp As IMTMSResponse
            Dim strDevAttr As String
            For iPos = 1 To arrDeviceAttribute.Count
                strDevAttr += GetDeviceAttrByEnum(iPos)
            Next
            If Setting.DebugMode Then
                Log.Write("DeviceAttribute (Asc):" & strDevAttr)
                Log.Write("DeviceAttribute (Hex):" & GeneralConvert.String2Hex(strDevAttr))
            End If
            oCmd.Command = 1
            oCmd.Data = GeneralConvert.String2Bytes(strDevAttr)
            RaiseEvent CommandRedirect(Setting.BaxiLinkAppId, iDefaultApplicationID, 0, oCmd, oResp)
            If oResp.Status <> DALRADEXInterface.DALRADEXStatus.Status_OK Then Log.Write("Send_Device_Attribute failed")
            Return (oResp.Status = DALRADEXInterface.DALRADEXStatus.Status_OK)
        Catch
            Log.AppError("Send_Device_Attribute")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Logs a status reply. Byte 1 is the self-test result and byte 2 the bank status. From byte 3
    ''' come an 8-byte terminal ID, a 6-byte site and a 4-byte version. Each read without True is
    ''' followed by a read of the same length with True to move past the field.
    ''' </summary>
    Private Function Unpack_Status_Request_Response(ByVal sData() As Byte) As Boolean
        Try
            Dim iPos As Integer
            Dim oData As ByteArray = New ByteArray(sData)
            Dim strResult As String
            oData.ValueByte(iPos, True)
            Select Case sData(iPos)
                Case &H20
                    strResult = "Internal test in the ITU went OK"
                Case &H21
                    strResult = "Internal test in the ITU went wrong"
            End Select
            oData.ValueByte(iPos, True)
            Select Case sData(iPos)
                Case &H20
                    strResult += " Status: bank ONLINE"
                Case &H21
                    strResult += " Status: bank OFFLINE"
            End Select
            oData.ValueByte(iPos, True) 'Response code
            strResult += " Terminal ID:" & GeneralConvert.Bytes2String(oData.ValueBytes(iPos, 8))
            oData.ValueBytes(iPos, 8, True)
            strResult += " Site:" & GeneralConvert.Bytes2String(oData.ValueBytes(iPos, 6))
            oData.ValueBytes(iPos, 6, True)
            strResult += " Terminal version:" & GeneralConvert.Bytes2String(oData.ValueBytes(iPos, 4, True))
            Log.Write(strResult)
            Return True
        Catch
            Log.AppError("Unpack_Status_Request_Response")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Logs fixed 41-byte records (2 + 4 + 1 + 11 + 11 + 11 bytes and one skipped byte) until the
    ''' data is used up, so 82 bytes give two records.
    ''' </summary>
    Private Sub Handle_Report_Data(ByVal oData() As Byte)
        Dim iPos As Integer
        Try
            Dim arrInput As ByteArray = New ByteArray(oData)
            While arrInput.Len > iPos
                Log.Write("Issuer ID: " & GeneralConvert.Bytes2String(arrInput.ValueBytes(iPos, 2, True)))
                Log.Write("Nbr of transactions: " & GeneralConvert.Bytes2String(arrInput.ValueBytes(iPos, 4, True)))
                Log.Write("Sign: " & GeneralConvert.Bytes2String(arrInput.ValueBytes(iPos, 1, True)))
                Log.Write("Total amount: " & GeneralConvert.Bytes2String(arrInput.ValueBytes(iPos, 11, True)))
                Log.Write("Cash amount: " & GeneralConvert.Bytes2String(arrInput.ValueBytes(iPos, 11, True)))
                Log.Write("Deposit amount: " & GeneralConvert.Bytes2String(arrInput.ValueBytes(iPos, 11, True)))
                arrInput.ValueBytes(iPos, 1, True)
            End While
        Catch
            Log.AppError("Handle_Report_Data")
        End Try
    End Sub
    ''' <summary>
    ''' Sends the text to the GUI application as a prompt; a failure is only logged.
    ''' </summary>
    Private Sub SetDisplayText(ByVal sDisplayText As String)
        Try
            Dim sResponse As String = DialogMessage.DialogText(sDisplayText, Setting.MTMSID)
            Dim oResponse As IMTMSResponse
            Dim command As DALRADEXCommand = New DALRADEXCommand(ManCommand.ePacketType.DALRADEX_MAN_PROMPTSETDATA)
            command.Data = GeneralConvert.String2Bytes(sResponse)
            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, command, oResponse)
            'Evaluate the response from the enduser
            If oResponse.Status <> DALRADEXInterface.DALRADEXStatus.Status_OK Then Log.Write("SetDisplayText: User request failed")
        Catch
            Log.AppError("SetDisplayText")
        End Try
    End Sub
    ''' <summary>
    ''' Called at the start of every request so tags from the previous transaction cannot leak
    ''' into its reply. It also rearms the WaitLocalmode timeout and clears its result flag.
    ''' </summary>
    Private Sub ClearTransactionData()
        Try
            bLocalMode = False
            bResetTimer = False
            iTimeout = Setting.WaitDialogTimeout
            ' Deletes index 0 until the count reaches zero, which removes every tag.
            While oTagsFromECR.Count > 0 : oTagsFromECR.DeleteTag(0) : End While 'Transaction data
            While oTagsToECR.Count > 0 : oTagsToECR.DeleteTag(0) : End While 'Transaction data
        Catch
            Log.AppError("ClearTransactionData")
        End Try
    End Sub
    ''' <summary>
    ''' Copies the receipt without bytes 14 and 12. With RemoveBlankReceiptLines, a LF is kept only
    ''' when it is last or not followed by another LF, so a run of LFs shrinks to one: A LF LF LF B
    ''' becomes A LF B. The result is trimmed to the bytes kept. A Nothing input throws inside and
    ''' returns Nothing, which the callers check.
    ''' </summary>
    Private Function RemoveReceiptLineChanges(ByRef sReceiptData() As Byte) As Byte()
        Try
            Dim i As Integer
            Dim p As Integer = 0
            Dim result() As Byte
            ReDim result(UBound(sReceiptData))
            For i = 0 To UBound(sReceiptData)
                Select Case sReceiptData(i)
                    Case 10
                        If Setting.RemoveBlankReceiptLines Then 'Remove LF from text being displayed on ECR
                            If i = UBound(sReceiptData) OrElse sReceiptData(i + 1) <> 10 Then result(p) = sReceiptData(i) : p = p + 1
                        Else
                            result(p) = sReceiptData(i) : p = p + 1
                        End If
                    Case 14 ' bold on
                    Case 12 ' bold off
                    Case Else
                        result(p) = sReceiptData(i) : p = p + 1
                End Select
            Next
            ReDim Preserve result(p - 1)
            Return result
        Catch
            Log.AppError("RemoveReceiptLineChanges")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Replaces ASCII punctuation with national letters for the display. Country code 578 maps ] [
    ''' \ } { | to Å Æ Ø å æ ø, every other code maps them to Å Ä Ö å ä ö, and character 127 becomes
    ''' € in both. On an exception the text mapped so far is returned.
    ''' </summary>
    Private Function EFT2StrCountryCode(ByVal sStr As String) As String
        Dim sRetMsg As String
        Try
            sRetMsg = sStr
            Select Case Setting.TerminalCountryCode
                Case 578
                    sRetMsg = Replace(sRetMsg, "]", "Å")
                    sRetMsg = Replace(sRetMsg, "[", "Æ")
                    sRetMsg = Replace(sRetMsg, "\", "Ø")
                    sRetMsg = Replace(sRetMsg, "}", "å")
                    sRetMsg = Replace(sRetMsg, "{", "æ")
                    sRetMsg = Replace(sRetMsg, "|", "ø")
                    sRetMsg = Replace(sRetMsg, Chr(127), "€")
                Case Else
                    sRetMsg = Replace(sRetMsg, "]", "Å")
                    sRetMsg = Replace(sRetMsg, "[", "Ä")
                    sRetMsg = Replace(sRetMsg, "\", "Ö")
                    sRetMsg = Replace(sRetMsg, "}", "å")
                    sRetMsg = Replace(sRetMsg, "{", "ä")
                    sRetMsg = Replace(sRetMsg, "|", "ö")
                    sRetMsg = Replace(sRetMsg, Chr(127), "€")
            End Select
        Catch
            Log.AppError("EFT2Str")
        End Try
        Return sRetMsg
    End Function
    ''' <summary>
    ''' Returns the bytes from iPos up to the separator and leaves iPos just past it. Example:
    ''' "12;34" read from 0 gives "12" and iPos 3, and a separator at the start gives an empty
    ''' array. Without a separator it returns Nothing with iPos one past the end, which ends the
    ''' While loops of the list readers.
    ''' </summary>
    Private Function ReadToSeparator(ByVal sData() As Byte, ByRef iPos As Integer, ByVal iSeparator As Integer) As Byte()
        Try
            Dim iPos1, i As Integer
            Dim arrTMP1() As Byte
            'Store startposition
            iPos1 = iPos
            'Scan for separator
            For i = iPos To UBound(sData)
                If sData(iPos) = iSeparator Then
                    'Read bytes found
                    ReDim arrTMP1(iPos - iPos1 - 1)
                    Array.Copy(sData, iPos1, arrTMP1, 0, iPos - iPos1)
                    iPos = iPos + 1
                    Return arrTMP1
                End If
                iPos = iPos + 1
            Next
            Return Nothing
        Catch
            Log.AppError("ReadToSeparator")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The other overloads convert a string to bytes and the result back to a string; the separator
    ''' is given as a byte value or as the first character of a string.
    ''' </summary>
    Private Function ReadToSeparator(ByVal sData As String, ByRef iPos As Integer, ByVal iSeparator As Integer) As String
        Try
            Return GeneralConvert.Bytes2String((ReadToSeparator(GeneralConvert.String2Bytes(sData), iPos, iSeparator)))
        Catch
            Log.AppError("ReadToSeparator")
            Return Nothing
        End Try
    End Function
    Private Function ReadToSeparator(ByVal sData() As Byte, ByRef iPos As Integer, ByVal sSeparator As String) As String
        Try
            Return GeneralConvert.Bytes2String((ReadToSeparator(sData, iPos, Asc(sSeparator))))
        Catch
            Log.AppError("ReadToSeparator")
        End Try
    End Function
    Private Function ReadToSeparator(ByVal sData As String, ByRef iPos As Integer, ByVal sSeparator As String) As String
        Try
            Return GeneralConvert.Bytes2String(ReadToSeparator(GeneralConvert.String2Bytes(sData), iPos, Asc(sSeparator)))
        Catch
            Log.AppError("ReadToSeparator")
            Return Nothing
        End Try
    End Function
    Private Function GetSequenceNumber() As Integer
        ' Mod Integer.MaxValue keeps the Long counter within 0 to Integer.MaxValue - 1, so CInt
        ' never fails and the number wraps to 0.
        Return CInt(System.Threading.Interlocked.Increment(SequenceNumberCounter) Mod Integer.MaxValue)
    End Function
    ''' <summary>
    ''' Sends one host request and fills oResponse with a frame for the terminal. A connect failure
    ''' and both wait timeouts still return True with an error frame, so the terminal is told. False
    ''' comes only from a failed send or an exception, and HostConnection then builds its own error
    ''' frame.
    ''' </summary>
    Private Function SendReceive(ByVal oDatain() As Byte, ByRef oResponse As ByteArray) As Boolean
        Try
            Dim i As Int16
            Dim arrTMP() As Byte

            If oTCP Is Nothing Then
                oTCP = New TCPTools.TCPClient
                AddHandler oTCP.Message, AddressOf oTCPEventSink_Message
            End If
            If oTCP Is Nothing Then Return False
            ' Connects on demand, so after "3134", ServerStop or a per-exchange close, the next
            ' request reconnects.
            If oTCP.IsConnected = False Then
                Log.Debug("Connect " & Setting.ServerIP & ":" & CStr(Setting.ServerPort))
                oStats.Connect = oStats.Connect + 1
                If oTCP.Connect(Setting.ServerIP, Setting.ServerPort) = False Then
                    oStats.ConnectFailed = oStats.ConnectFailed + 1
                    Log.Write("Unable to connect " & Setting.ServerIP & ":" & CStr(Setting.ServerPort))
                    oResponse.Append(ErrorCommandFromECRToITUFrameHeader) 'I1520000000
                    oResponse.Append(GeneralConvert.Hex2Bytes("30"))
                    Return True
                End If
            End If
            oStats.SendRequest = oStats.SendRequest + 1
            ' Drops unread bytes left from an earlier exchange, so the length read below belongs
            ' to this reply.
            If oTCP.ReceiveBufferLen > 0 Then oTCP.Receive() 'Clear input buffer of left over data
            If oTCP.Send(oDatain) <> True Then
                oStats.SendRequestFailed = oStats.SendRequestFailed + 1
                Log.Write("Failed to send message.")
                Return False
            End If
            oStats.ReceiveResponse = oStats.ReceiveResponse + 1
            Log.Debug("Wait Response")
            ' Waits up to WaitResponseTimeout for the 2-byte length, then up to
            ' WaitResponseTimeout2 for that many body bytes.
            If oTCP.WaitData(Setting.WaitResponseTimeout, 2) = False Then
                oStats.ReceiveResponseTimeout = oStats.ReceiveResponseTimeout + 1
                Log.Write("Wait Response Timeout.")
                oResponse.Append(ErrorCommandFromECRToITUFrameHeader) 'I1520000000
                oResponse.Append(CByte(49)) '"1"
                Return True
            End If
            arrTMP = oTCP.Receive(2) 'Get the size of the package
            i = GeneralConvert.Bytes2Short(arrTMP)
            If oTCP.WaitData(Setting.WaitResponseTimeout2, i) = False Then
                oStats.ReceiveResponseTimeout2 = oStats.ReceiveResponseTimeout2 + 1
                Log.Write("Wait Response Timeout2")
                oResponse.Append(ErrorCommandFromECRToITUFrameHeader) 'I1520000000
                oResponse.Append(CByte(49)) '"1"
                Return True
            End If
            ' A complete reply is the success prefix followed by exactly the announced number of
            ' body bytes.
            oResponse.Append(HostToITUFrameHeader) 'I1120000000
            oResponse.Append(oTCP.Receive(i))
            ' With TransactionSocket, a connection lasts one exchange; the Finally quits it on the
            ' error paths as well.
            If Setting.TransactionSocket Then
                RemoveHandler oTCP.Message, AddressOf oTCPEventSink_Message
                oTCP.Quit()
                oTCP = Nothing
            End If
            Return True
        Catch
            Log.AppError("SendReceive")
            Return False
        Finally
            If oTCP IsNot Nothing Then
                If Setting.TransactionSocket Then oTCP.Quit()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Parses DeviceAttribute.xml into DevAttr entries. Invalid XML, a missing DeviceAttributes
    ''' root or a file without entries returns Nothing.
    ''' </summary>
    Private Function LoadDeviceAttribute(ByRef sXML As String) As SafeCollection
        Try
            Dim arrAttributes As New SafeCollection
            Dim oDoc As Xml.XmlDocument
            Try
                ' Drops leading characters until the first "<", so text in front of the XML does
                ' not break LoadXml.
                Do While Not Left(sXML, 1) = "<"
                    sXML = Right(sXML, Len(sXML) - 1)
                Loop

                oDoc = New Xml.XmlDocument
                oDoc.LoadXml(sXML)
            Catch
                Log.Write("Failed to load DeviceAttribute.xml")
                Return Nothing
            End Try
            Dim oNode As Xml.XmlNode = oDoc.Item("DeviceAttributes")

            If oNode Is Nothing Then Log.Write("LoadMessages: DeviceAttributes not found") : Return Nothing
            Dim lineCount As Byte = 0
            Dim cumulateNumberOfSpaces As Byte = 0
            ' Entries with a type attribute are formatted. A binary value is parsed as base 2 and
            ' replaced by that character, so "01000001" gives "A". With a length of 3, "AB" owes
            ' one space and becomes "AB;", while "ABCD" is cut to "ABC;". Every fifth entry with a
            ' length is padded with the owed spaces after its ";".
            For Each oNode In oNode.ChildNodes
                Select Case LCase(oNode.Name) '< device attribute ID = "121" name = "Device Print width" value = "30" type = "decimal" length = "2 " />
                    Case "#comment"
                        'Skipping comments
                    Case "deviceattribute"
                        Dim dev As New DevAttr
                        dev.ID = oNode.Attributes.ItemOf("ID").Value
                        dev.Name = oNode.Attributes.ItemOf("name").Value
                        dev.Value = oNode.Attributes.ItemOf("value").Value
                        If Not oNode.Attributes.ItemOf("type") Is Nothing Then
                            ' When four entries with a length have been counted since the last
                            ' group, the next typed entry takes MTMSID in place of its file value.
                            If lineCount = 4 Then dev.Value = Setting.MTMSID
                            Dim value As String = oNode.Attributes.ItemOf("type").Value
                            If value.ToLower() = "binary" Then
                                dev.Value = Convert.ToChar(Convert.ToByte(dev.Value, 2))
                            End If
                            If Not oNode.Attributes.ItemOf("length") Is Nothing Then
                                value = oNode.Attributes.ItemOf("length").Value
                                Dim bytes As Byte = Convert.ToByte(value, 10)
                                If dev.Value.Length < bytes Then
                                    cumulateNumberOfSpaces += (bytes - dev.Value.Length)
                                ElseIf dev.Value.Length > bytes Then
                                    dev.Value = dev.Value.Substring(0, bytes)
                                End If
                                lineCount += 1
                                dev.Value = dev.Value & ";"
                                If lineCount = 5 Then
                                    lineCount = 0
                                    If cumulateNumberOfSpaces > 0 Then dev.Value = dev.Value.PadRight(dev.Value.Length + cumulateNumberOfSpaces)
                                End If
                            End If
                        End If
                        arrAttributes.Add(dev)
                    Case Else
                        Log.Write("LoadScript: Unknown node " & oNode.Name)
                End Select
            Next

            If arrAttributes.Count > 0 Then
                Log.Write("DeviceAttributes file loaded OK")
                Return arrAttributes
            End If
            Log.Write("No messages in DeviceAttributes xml")
            Return Nothing
        Catch
            Log.AppError("LoadDeviceAttribute")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Keeps only messages whose Language attribute matches the setting. A version that differs
    ''' from GetAssemplyVersion is only logged. A missing attribute throws, and the catch returns
    ''' Nothing, as does a file with no matching messages.
    ''' </summary>
    Private Function LoadMessages(ByVal sXML As String) As SafeCollection
        Try
            Dim arrMessages As New SafeCollection
            Dim oDoc As Xml.XmlDocument
            Try
                oDoc = New Xml.XmlDocument
                oDoc.LoadXml(sXML)
            Catch
                Log.Write("Failed to load messages")
                Return Nothing
            End Try
            Dim oNode As Xml.XmlNode = oDoc.Item("Messages")
            If oNode Is Nothing Then Log.Write("LoadMessages: Messages not found") : Return Nothing
            If oNode.Attributes.ItemOf("ApplicationVersion").Value <> GetAssemplyVersion() Then Log.Write("Differerence in parameter and assembly version.")
            For Each oNode In oNode.ChildNodes
                Select Case LCase(oNode.Name)
                    Case "#comment"
                        'Skipping comments
                    Case "message"
                        Dim msg As New Message
                        If oNode.Attributes.ItemOf("Language").Value = Setting.Language Then
                            msg.ID = CInt(oNode.Attributes.ItemOf("Id").Value)
                            msg.Value = oNode.Attributes.ItemOf("Value").Value
                            arrMessages.Add(msg)
                        End If
                    Case Else
                        Log.Write("LoadScript: Unknown node " & oNode.Name)
                End Select
            Next
            If arrMessages.Count > 0 Then
                Log.Write("Language file loaded OK")
                Return arrMessages
            End If
            Log.Write("No messages in language xml")
            Return Nothing
        Catch
            Log.AppError("LoadMessages")
            Return Nothing
        End Try
    End Function
    Private Function GetAssemplyVersion() As String
        Try
            Dim sTMP As String = Mid(System.Reflection.Assembly.GetExecutingAssembly.FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly.FullName, "Version=") + 8, 3) & "0"
            GetAssemplyVersion = Replace(sTMP, ".", "")
        Catch
            Log.AppError("GetAssemplyVersion")
            Return ""
        End Try
    End Function
    Private Function GetDeviceAttrByEnum(ByVal eMsg As eDeviceAttributes) As String
        Try
            Dim devAttr As DevAttr = GetDevAttrByID(eMsg)
            ' A missing entry yields the enum name, or the bare number for IDs above 12, and that
            ' text is sent to the terminal in place of a value.
            If devAttr Is Nothing Then Return eMsg.ToString
            Return devAttr.Value
        Catch
            Log.AppError("GetDeviceAttrByEnum")
            Return ""
        End Try
    End Function
    Private Function GetTextByEnum(ByVal eMsg As eMessages) As String
        Try
            Dim msg As Message = GetMessageByID(eMsg)
            ' A missing text is shown as the enum name, e.g. "AuthorizationCode".
            If msg Is Nothing Then Return eMsg.ToString
            Return msg.Value
        Catch
            Log.AppError("GetTextByEnum")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Linear search; each lookup of a missing ID writes a log line. GetDevAttrByID below works the
    ''' same way.
    ''' </summary>
    Private Function GetMessageByID(ByVal ID As Integer) As Message
        Try
            If arrMessages Is Nothing Then Return Nothing
            For Each msg As Message In arrMessages
                If ID = msg.ID Then Return msg
            Next
            Log.Write("Message ID " & ID & " not found.")
            Return Nothing
        Catch
            Log.AppError("GetMessageByID")
            Return Nothing
        End Try
    End Function
    Private Function GetDevAttrByID(ByVal ID As Integer) As DevAttr
        Try
            If arrDeviceAttribute Is Nothing Then Return Nothing
            For Each deVatt As DevAttr In arrDeviceAttribute
                If ID = deVatt.ID Then Return deVatt
            Next
            Log.Write("Device Attribute ID " & ID & " not found.")
            Return Nothing
        Catch
            Log.AppError("GetDevAttrByID")
            Return Nothing
        End Try
    End Function
    Private Function GetReceivedTag(ByVal sTAG As String, ByRef sBytes() As Byte, Optional ByVal bNullTerminated As Boolean = False) As Boolean
        Try
            If sTAG Is Nothing Then Return False
            If sTAG.Length < 2 Then Return False
            If oTagsFromECR.ReadTAG(sTAG, sBytes) Then
                If bNullTerminated Then
                    Dim bytearr() As Byte = {0}
                    sBytes = GeneralConvert.BytesCut(sBytes, GeneralConvert.BytesFind(sBytes, bytearr))
                    If sBytes Is Nothing OrElse sBytes.Length < 1 Then Return False
                    Return True
                Else
                    Return True
                End If
            End If
            Return False
        Catch
            Log.AppError("GetReceivedTag")
            Return False
        End Try
    End Function

    Private Function GetReceivedTag_Integer(ByVal sTAG As String) As Integer
        Dim sBytes() As Byte
        Try
            If sTAG Is Nothing Then Return 0
            If sTAG.Length < 2 Then Return 0
            If GetReceivedTag(sTAG, sBytes) Then
                If sBytes Is Nothing Then
                    Return -1
                ElseIf sBytes.Length = 4 Then
                    GetReceivedTag_Integer = GeneralConvert.Bytes2Int(sBytes)
                    Exit Function
                Else
                    Return -1
                End If
            End If
            Return -1
        Catch
            Log.AppError("GetReceivedTag_Integer")
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Hex text of the tag bytes, the key form used for reads from oTagsFromECR; AmountAuthorized
    ''' gives the hex of the single byte 81.
    ''' </summary>
    Public Shared Function eTag2Str(ByVal iTag As Integer) As String
        'Return original tag nomanclature available in caller documents
        'Convert special Tagcode to String
        Return GeneralConvert.Bytes2Hex(eTag2Tag(iTag))
    End Function
    ''' <summary>
    ''' Uses the fewest big-endian bytes that hold the value: &amp;H81 gives one byte, &amp;H9F21
    ''' gives 9F 21, and &amp;H9F9901 gives three bytes.
    ''' </summary>
    Public Shared Function eTag2Tag(ByVal iTag As Integer) As Byte()
        'Return original tag nomanclature available in caller documents
        'Convert special Tagcode to Tag
        Try
            Dim i As Integer
            Dim iLast As Integer = 0
            If iTag > &HFFFFFF Then
                iLast = 3
            ElseIf iTag > &HFFFF Then
                iLast = 2
            ElseIf iTag > &HFF Then
                iLast = 1
            End If
            Dim arrTMP(iLast) As Byte
            ' Fills the array from the last byte backwards, taking iTag Mod 256 and then dividing
            ' by 256 on each pass.
            For i = arrTMP.GetUpperBound(0) To 0 Step -1
                arrTMP(i) = CByte(iTag Mod 256)
                iTag = iTag \ 256
            Next
            Return arrTMP
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Background loop that runs while the application is running and this thread is the current
    ''' one. It sends any pending host request, forwards the reply, clears the request and sleeps
    ''' iPollDelay milliseconds.
    ''' </summary>
    Private Sub HostConnection()
        Log.Write("Thread HostConnection started")
        While bApplicationRunning AndAlso Thread.CurrentThread Is oHostConnectionThread
            Try
                If oHostData IsNot Nothing AndAlso oHostData.Len > 0 Then
                    ' Captured before the exchange. If Command has started a new transfer in the
                    ' meantime, or the wait has already ended in local mode, the reply is dropped
                    ' instead of reaching the terminal.
                    HostConnectionSequenceNumber = SequenceNumber
                    Dim Response As New ByteArray
                    If SendReceive(oHostData.Peek(), Response) Then
                        If Not bLocalMode AndAlso HostConnectionSequenceNumber = SequenceNumber Then SendHostDataToITU(Response)
                    Else
                        ' SendReceive failed outright, so the terminal gets an error frame with
                        ' status byte 0x32, subject to the same forwarding checks.
                        Response.Append(ErrorCommandFromECRToITUFrameHeader) 'I1520000000
                        Response.Append(GeneralConvert.Hex2Bytes("32"))
                        If Not bLocalMode AndAlso HostConnectionSequenceNumber = SequenceNumber Then SendHostDataToITU(Response)
                    End If
                    ' The request is cleared whether or not it was sent, so a failed exchange is
                    ' not retried.
                    oHostData.Clear()
                End If
                Thread.Sleep(iPollDelay)
            Catch
                Log.AppError("ThreadHostConnection")
            End Try
        End While
        Log.Write("Thread HostConnection exiting")
    End Sub
    ''' <summary>
    ''' Connection messages from the TCP client are only logged.
    ''' </summary>
    Private Sub oTCPEventSink_Message(ByVal oSender As TCPTools.TCPClient, ByVal sMessage As String)
        Log.Write(sMessage)
    End Sub
#End Region


    ''' <summary>
    ''' Default values of the settings; Read and Write pass names they do not handle themselves to
    ''' the SettingBase methods.
    ''' </summary>
    Private Class SettingPrivate
        Inherits SettingBase
        Protected Friend MTMSID As Integer
        Protected Friend DebugMode As Boolean = False
        Protected Friend ApplicationID As Integer = iDefaultApplicationID
        Protected Friend BroadCast As String = "TerminalConnection"
        Protected Friend BaxiLinkAppId As Integer
        ''' <summary>
        ''' Milliseconds; WaitLocalmode gives up when about 2000 ms of this remain after the last
        ''' terminal message.
        ''' </summary>
        Protected Friend WaitDialogTimeout As Integer = 60000
        Protected Friend GuiAppId As Integer = 20910
        Protected Friend Language As String = "en"
        Protected Friend RemoveBlankReceiptLines As Boolean = True
        Protected Friend TerminalCountryCode As Integer = 578

        Protected Friend AdmReadyTime As String = "" '00:00
        ''' <summary>
        ''' Upper bound, in minutes, of the random offset added to AdmReadyTime.
        ''' </summary>
        Protected Friend AdmReadySpan As Integer = 30
        Protected Friend ApplicationFolder As String = System.AppDomain.CurrentDomain.BaseDirectory & "ApplicationData_" & iDefaultApplicationID & "\"
        Protected Friend LanguageXML As String = "Language.xml"
        Protected Friend ServerIP As String = "203.0.113.10"
        Protected Friend ServerPort As Integer = 9670
        ''' <summary>
        ''' Milliseconds SendReceive waits for the 2-byte length of a host reply.
        ''' </summary>
        Protected Friend WaitResponseTimeout As Integer = 15000
        ''' <summary>
        ''' Milliseconds SendReceive waits for the reply body once the length has arrived.
        ''' </summary>
        Protected Friend WaitResponseTimeout2 As Integer = 2000
        ''' <summary>
        ''' When True, SendReceive closes the TCP connection after each exchange.
        ''' </summary>
        Protected Friend TransactionSocket As Boolean = False
        Protected Friend WriteReportDataToTrace As Boolean = False
        'Force offline values
        Protected Friend ForceOfflineIssuerID As String = "50;"
        ''' <summary>
        ''' When True, AskForceOffline repeats the prompt until a code is entered or the user
        ''' cancels.
        ''' </summary>
        Protected Friend OfflineAuthCodeMandatory As Boolean = False
        ''' <summary>
        ''' Milliseconds Transfer_Amount sleeps before sending a sale completion; 0 skips the sleep.
        ''' </summary>
        Protected Friend SaleCompletionDelay As Integer = 0
        'Avoid overwriting transaction data for the types mentioned
        Protected Friend DontOverWriteTokenTrTypes As String = "2;16;18;"

        ''' <summary>
        ''' When True, Transfer_Amount appends the ECR receipt reference to the request.
        ''' </summary>
        Protected Friend UseHostData As Boolean = True
    End Class

    ''' <summary>
    ''' Counters updated by Command, WaitLocalmode, UnPackLocalMode, SendReceive and ServerStart,
    ''' and exposed through Stats.
    ''' </summary>
    Private Class StatsPrivate
        Inherits StatBagBase
        Protected Friend SendRequest As Long
        Protected Friend ReceiveResponseFailed As Long
        Protected Friend Command As Long
        Protected Friend UnknownCommand As Long
        Protected Friend LocalModeTimeout As Long
        Protected Friend LocalModeOK As Long
        Protected Friend LocalModeNOK As Long
        Protected Friend StandardACC As Long
        Protected Friend OfflineACC As Long
        Protected Friend OkACC As Long
        Protected Friend UnknownACC As Long
        Protected Friend Connect As Long
        Protected Friend ConnectFailed As Long
        Protected Friend SendRequestFailed As Long
        Protected Friend ReceiveResponse As Long
        Protected Friend ReceiveResponseTimeout As Long
        Protected Friend ReceiveResponseTimeout2 As Long
        Protected Friend LoadMessagesFailed As Long
        Protected Friend LoadDeviceAttributeFailed As Long
        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' After LoadDeviceAttribute, Value holds the formatted text, including its ";" and any
    ''' padding.
    ''' </summary>
    Private Class DevAttr
        Public ID As Integer
        Public Name As String
        Public Value As String
    End Class

    ''' <summary>
    ''' One language text; only entries in the configured language are kept.
    ''' </summary>
    Private Class Message
        Public ID As Integer
        Public Value As String
    End Class

    Private Class HostData
        Protected Friend Data() As Byte
    End Class
End Class
