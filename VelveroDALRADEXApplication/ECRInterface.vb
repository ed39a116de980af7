' Bridges a point-of-sale cash register and a payment terminal inside the DALRADEX server. XML
' requests arrive as command 1; for EFT_SHOW_GUI they are checked, turned into BER-TLV tags in
' oSentTags and sent to the terminal application as command 10 through the CommandRedirect event,
' and the terminal's tag reply in oReceivedTags is mapped back into an XML response. Dialogs on a
' separate GUI application collect confirmations for double transactions, loyalty cards and
' installation. The Mux lock keeps payments, end of day, offline sending and bank parameter
' fetches from overlapping. Per-transaction flags, the loyalty card table and both tag containers
' are reset by ClearTransactionData, while a scheduler client drives parameter requests and a
' daily end of day.
Imports Velvero.DALRADEX
Imports Velvero.DALRADEXTools
Imports Velvero.DALRADEXInterface
Imports System.Text
Imports Velvero.DALRADEXClientTools

''' <summary>
''' Plays five roles at once: application module, stat provider, settings provider, settings store
''' and scheduler client. Settings returns Me, so the host's ISettings calls land on the private
''' ISettings_* methods below, and Stats exposes oStats. All outbound traffic, to the terminal, the
''' GUI and the server core, goes through the CommandRedirect event, and every caller reads the
''' ByRef response right after raising it.
''' </summary>
Public Class ECRInterface
    Implements IApplication
    Implements IStatProvider
    Implements ISettingsProvider
    Implements ISettings
    Implements ISchedulerClient

#Region "Declarations"

    ''' <summary>
    ''' Raised with job ID 1 for a parameter request and job ID 2 for end of day; the scheduler
    ''' later hands the same job back to ExecuteJob, which selects the work by that ID.
    ''' </summary>
    Public Event ScheduleJob(ByRef oJob As ISchedulerJob) Implements ISchedulerClient.ScheduleJob
    Public Event CommandConnection(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand, ByRef oRsp As IMTMSResponse) Implements IApplication.CommandConnection
    ''' <summary>
    ''' The one outbound channel of this class. Callers read oRsp.Status on the next line after
    ''' RaiseEvent, so the code depends on a handler filling the ByRef response before the event
    ''' returns; the GUI close calls pass Nothing and read nothing back.
    ''' </summary>
    Public Event CommandRedirect(ByVal iTargetApplicationID As Integer, ByVal iSourceApplicationID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oRsp As IMTMSResponse) Implements IApplication.CommandRedirect
    Public Event CommandConnectionNoResponse(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As IMTMSCommand) Implements IApplication.CommandConnectionNoResponse

    ''' <summary>
    ''' Default module ID. It seeds Setting.ApplicationID, decides whether the log keeps the short
    ''' name "AppECR" and is the source ID passed with the parameter request.
    ''' </summary>
    Private Const iDefaultApplicationID As Integer = 20900
    Private Const sDefaultShortName As String = "AppECR"

    Private sLongName As String = "Application ECR Interface v" & Mid(System.Reflection.Assembly.GetExecutingAssembly.FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly.FullName, "Version=") + 8, 4)
    Private ReadOnly Log As New LogWriter("AppECR.Application", sDefaultShortName)
    ''' <summary>
    ''' Loaded language texts for Setting.Language. It stays Nothing until a language file loads;
    ''' while it is Nothing, GetTextByEnum falls back to enum names and CheckParamsNeeded asks
    ''' RequestJobs to schedule a parameter request.
    ''' </summary>
    Private arrMessages As SafeCollection

    ''' <summary>
    ''' Shared by Command1_ProcessMessage, DoEndOfDay, SendOffLineTransactions and
    ''' GetBankParameters, so none of these terminal exchanges can run while another holds the lock.
    ''' </summary>
    Private ReadOnly oMux As New Mux()

    'Container for tags sent to the POS terminal in EFT message during the latest sale/refund/authorization/completion/cashback/lateloyalty
    Private ReadOnly oSentTags As New BER_TLV()
    'Container for tags recieved from the POS terminal in EFT respond message during the latest transaction
    Private ReadOnly oReceivedTags As New BER_TLV()

    ''' <summary>
    ''' Filled by ISettings_Write for every setting name that starts with "INST_", in the order the
    ''' settings arrive; FirstUseInstallation copies it into InstalledApps and offers it as a
    ''' numbered list.
    ''' </summary>
    Private arrInstallApps As SafeCollection
    Private arrInstallAppsName As SafeCollection

    Private ReadOnly Setting As New SettingPrivate()
    Private ReadOnly oStats As New StatsPrivate()

    ''' <summary>
    ''' True from the moment RequestJobs raises job 1 until ExecuteJob has run it, so no second
    ''' parameter request is queued in the meantime.
    ''' </summary>
    Private bParamsScheduled As Boolean
    ''' <summary>
    ''' Minutes until the parameter job runs: 1 for the first attempt, then Setting.NoParamsRetry
    ''' (62 by default) after each run of job 1, whatever its result.
    ''' </summary>
    Private iJobAddMinutes As Integer = 1
    ''' <summary>
    ''' Starts one day back so that the first end-of-day check sees a different day from the planned
    ''' one and is allowed to fire.
    ''' </summary>
    Private oLastCloseBatch As Date = Now.AddDays(-1)
    ''' <summary>
    ''' Next planned end-of-day moment. ISettings_Write sets it from EndOfDayTime plus a random
    ''' offset, and RequestJobs moves it one day ahead each time it raises job 2.
    ''' </summary>
    Private oCmpDate As Date

    'application installation status
    Private bInstallationOK As Boolean

    ''' <summary>
    ''' Set by ServerStart and cleared by ServerStop; Command and RequestJobs turn work away while
    ''' it is false.
    ''' </summary>
    Private bApplicationRunning As Boolean = False

    'Transaction related values
    Private bBonusReceived As Boolean 'This variable will be set to True if Bonus response data handling detects successful bonus payment
    Private bCashBonusStarted As Boolean 'This variable will be set to True if user from posterminal decides to read LoyaltyCard after Cash payment request
    Private bCancelTransaction As Boolean 'This variable will be set to True if Cancel Transaction command is executed by user from posterminal to cancel Cash bonus reading
    Private bLoyaltyRefund As Boolean 'This variable will be set if there is need to use in next command PreventRemoveLoyaltyCard=1
    Private InstalledApps() As Integer 'Array to store Installed applications information
    Private iSettingCounter As Integer = 1 'Temporary variable to store installed application counter
    Private sInstalledAppsName As String 'Temporary variable to store installed application name
    ''' <summary>
    ''' True between a successful ReceiptOpen and the next successful ReceiptClose; it only changes
    ''' while UseExtensions is true.
    ''' </summary>
    Private bReceiptOpen As Boolean

    'Loyalty card information is stored here until transaction is made
    '0 Dimension      1 Dimension
    'Loyalty cards    CardInfo
    'Loyalty card 1   Bonus number
    'Loyalty card 2   Issuer type
    'Loyalty card 3   AdditionalInfo
    Private LoyaltyCards(,) As String = New String(3, 3) {}

    'Stores current loyal card counter
    Private LoyaltyCardCounter As Integer

    ''' <summary>
    ''' Receipt, amount and type of the last approved transaction, written in ReadReceivedTags and
    ''' compared by HandleDoubleCheck. iLastType starts at -1, which turns the double check off
    ''' until a first transaction has been approved. ClearTransactionData leaves these values alone,
    ''' so the next request can be compared against them.
    ''' </summary>
    Private iLastReceipt As Integer
    Private iLastAmount As Integer
    Private iLastType As Integer = -1

    'stores last remembered msg data receipts
    Private sCurrentCustomerReceipt As String
    ''' <summary>
    ''' The control and customer receipts of the main payment, kept unformatted so a later loyalty
    ''' step, a bonus failure or ReturnFromErrorLoyalty can still send them to the POS.
    ''' </summary>
    Private sCurrentControlReceipt As String
    ''' <summary>
    ''' The POS TransactionCode text saved by ReadSentTags; it becomes iLastType on approval and
    ''' decides whether receipts are returned after a bonus (only for code "1").
    ''' </summary>
    Private sTransactionType As String
    ''' <summary>
    ''' Numeric ReceiptId saved by ReadSentTags; with UseExtensions it becomes iLastReceipt when the
    ''' transaction is approved.
    ''' </summary>
    Private iReceiptID As Integer

    ''' <summary>
    ''' Name of the transaction type, used only in the log lines that dump sent and received tags.
    ''' </summary>
    Private sTransactionTypeName As String
    ''' <summary>
    ''' Copied from the request's xLiteRq PosSequenceNumber and echoed back as PosSeqNumber in the
    ''' response.
    ''' </summary>
    Private sPosSequenceNumber As String
    ''' <summary>
    ''' True when the request carried RetryFlag "1"; HandleDoubleCheck skips its check for such
    ''' retries.
    ''' </summary>
    Private bRetry As Boolean = False

#End Region

#Region "Enums"

    ''' <summary>
    ''' These values are also the message IDs looked up in Language.xml. Through CType(...,
    ''' String) they are also the numeric status codes returned to the POS. A member without an
    ''' explicit value takes the previous value plus one, so inserting or reordering a member
    ''' shifts every later code. Today CommandFailed is 28, NotApproved is 29 and DALRADEXRestart is
    ''' 30.
    ''' </summary>
    Private Enum eMessages
        ''' <summary>
        ''' Values under 100 are dialog and status texts, values from 102 up are receipt and dialog
        ''' labels. No member has the value 1, 6, 31 to 101 or 126.
        ''' </summary>
        Unknown = 0
        MutexNotReleased = 2
        XMLFailed
        UnsupportedMessage
        WaitEventTimeOut
        SendReceiveFailed = 7
        PosOpenFailed 'is not in use just for copatibility reasons
        PosCloseFailed 'is not in use just for copatibility reasons
        ReceitpOpenFailed 'is not in use just for copatibility reasons
        ReceiptCloseFailed 'is not in use just for copatibility reasons
        InstallWelcome
        Yes
        No
        Purchace
        Refund
        DoubleCheck
        Interrupted
        TerminalStatusFailed
        DoubleCheckText
        FailedToShowGui
        ReadLoyaltyCard
        ChooseCardUseMethod
        LoyaltyAndCard
        LoyaltyAndCash
        LoyaltyConfirm
        MultipleLoyalties
        CommandFailed
        NotApproved
        DALRADEXRestart
        Amount = 102
        CardNumber = 103
        LiteMsgPin = 104
        LiteMsgSign = 105
        TermInfo = 106
        AID = 107
        SignApprovalMsg = 108
        PinUsed = 109
        SignUsed = 110
        Reference = 111
        Auth = 112
        IdentityCheck = 113
        Session = 114
        Payments = 115
        PaymentReversals = 116
        Refunds = 117
        RefundCancellations = 118
        TotalTransactions = 119
        AmountPayments = 120
        AmountPaymentReversals = 121
        AmountRefunds = 122
        AmountRefundCancellations = 123
        TotalAmountTransactions = 124
        EndOfDayStatus = 125
        IdentityCheckMsg = 127
        SignatureCheckMsg = 128
        LoyaltyRegFailedMsg = 129
        SelectTerminalApp = 130
        LiteMsgNoCVM = 131
    End Enum

    '''Tags used in communication between POS terminal and POS EFT
    '''Use eTag2Tag to convert eTag to byte format
    '''Use eTag2Str to conver etag to Hex string format
    Private Enum eTag As Integer
        ''' <summary>
        ''' Each value is the tag number itself. eTag2Tag turns it into the fewest bytes that hold
        ''' it, so &amp;H4F becomes one byte and &amp;H9F9901 becomes three bytes 9F 99 01; eTag2Str
        ''' gives the hex text used to look tags up.
        ''' </summary>
        AID = &H4F
        AmountAuthorized = &H81
        AuthResponseCode = &H8A
        AuthCode = &H89
        TVR = &H95
        TSI = &H9B
        AmountOther = &H9F04
        TransactionType = &H9F9901
        TipAmount = &H9F9902
        CashierID = &H9F9903
        ArchiveID = &H9F9904
        ReceiptDataInResponse = &H9F9906
        TransactionStatus = &H9F9907
        CancellationId = &H9F990A
        IssuerId = &H9F990B
        SessionNumber = &H9F990C
        Pan = &H9F990E
        PaymentApplicationName = &H9F990F
        TerminalID = &H9F990D
        OnlineIndicator = &H9F9913
        CardReadingMethod = &H9F9915
        EndOfDayData = &H9F9918
        IdMethod = &H9F991F
        TransactionNumber = &H9F992D
        CardAcceptorCode = &H9F992C
        StatusText = &H9F992F
        ReceiptReference = &H9F9931
        CancelReceiptReference = &H9F9938
        ReceiptPrinting = &H9F9905
        IdentityCheck = &H9F9927
        UsageMethod = &H9F9929
        TransactionData = &H9F9950
        TransactionDataStorageOption = &H9F9949
        CardValid = &H9F9919
        FinancialStatus = &H9F993B
        RetryFlag = &H9F994D
        TransactionDate = &H9A
        TransactionTime = &H9F21
        SurchargeAmount = &H9F9954
        NoCredit = &H9F9956
    End Enum

#End Region

#Region "Custom types"

    ''' <summary>
    ''' Spin lock built on Interlocked. WaitOne polls every iPollDelay milliseconds until it swaps
    ''' the state from Released to Reserved or the timeout runs out, and ReleaseMutex reopens it
    ''' only for the thread recorded as owner. A second WaitOne on the owning thread is not let
    ''' through; it waits out its timeout like any other caller.
    ''' </summary>
    Private Class Mux

        '###########################################
        '### STATES:
        '### Reserved = Mutex is allocated by some thread
        '### Released = Mutex is ok to be allocated
        '###########################################
        Private Enum eMuxState
            Unknown = 0
            Released = 1
            Reserved = 2
        End Enum

        ''' <summary>
        ''' The thread that last took the lock; ReleaseMutex compares it by reference with the
        ''' calling thread.
        ''' </summary>
        Private oOwner As Object
        ''' <summary>
        ''' Kept as an Integer so Interlocked.CompareExchange can switch it atomically between the
        ''' enum values.
        ''' </summary>
        Private iReleased As Integer = eMuxState.Released

        ''' <summary>
        ''' Milliseconds slept between attempts; ISettings_Write updates it from the polldelay
        ''' setting.
        ''' </summary>
        Private iPollDelay As Integer = 50

        Public Function WaitOne(ByVal iTimeout As Integer) As Boolean
            Try
                ' Milliseconds derived from DateTime ticks (10,000 ticks per millisecond). With
                ' the default 3000 ms timeout and 50 ms polls a waiter gets about 60 attempts.
                Dim lStart As Long = Now.Ticks \ 10000
                While Now.Ticks \ 10000 - lStart < iTimeout
                    ' Takes the lock only if it is currently Released. CompareExchange returns the
                    ' old state, so getting Released back means this call won the race.
                    If Threading.Interlocked.CompareExchange(iReleased, eMuxState.Reserved, eMuxState.Released) = eMuxState.Released Then
                        'Now lock is done and nobody else can lock
                        Threading.Interlocked.CompareExchange(oOwner, System.Threading.Thread.CurrentThread, oOwner)
                        Return True
                    Else
                        Threading.Thread.Sleep(iPollDelay)
                    End If
                End While
                ' The timeout passed without getting the lock; callers answer MutexNotReleased to
                ' the POS or log a wait timeout.
                Return False
            Catch
                Return False
            End Try
        End Function

        Public Function ReleaseMutex() As Boolean
            Try
                ' Clears the owner only when it is the calling thread. A release from any other
                ' thread, or when nobody owns the lock, returns False and changes nothing.
                If Threading.Interlocked.CompareExchange(oOwner, Nothing, System.Threading.Thread.CurrentThread) Is System.Threading.Thread.CurrentThread Then
                    ' Puts the state back to Released so the next WaitOne can win.
                    Threading.Interlocked.CompareExchange(iReleased, eMuxState.Released, iReleased)
                    Return True
                Else
                    'Current thread is not equal to Owner
                    Return False
                End If
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Write-only; the delay can be changed but not read back.
        ''' </summary>
        Public WriteOnly Property PollDelay As Integer
            Set(value As Integer)
                iPollDelay = value

            End Set
        End Property
    End Class

    ''' <summary>
    ''' Configuration fields handled through the SettingBase members Read, Write and List; the
    ''' initial values here are in force until a setting changes them.
    ''' </summary>
    Private Class SettingPrivate
        Inherits SettingBase

        ''' <summary>
        ''' Passed to every dialog builder and returned to the POS as EFTId.
        ''' </summary>
        Protected Friend MTMSID As Integer
        Protected Friend DebugMode As Boolean
        Protected Friend ApplicationID As Integer = iDefaultApplicationID
        ''' <summary>
        ''' Minutes until the next parameter request once job 1 has run.
        ''' </summary>
        Protected Friend NoParamsRetry As Integer = 62
        ''' <summary>
        ''' Milliseconds a payment or maintenance job waits for oMux before giving up.
        ''' </summary>
        Protected Friend WaitMutexTimeout As Integer = 3000
        ''' <summary>
        ''' Milliseconds; GET_POS_STATUS reports it divided by 1000, so the default 10000 goes out
        ''' as "10".
        ''' </summary>
        Protected Friend WaitResultTimeout As Integer = 10000
        'Terminal app which was selected in first instance installation
        Protected Friend TerminalAppId As Integer
        'AppId where show gui message will be sent
        Protected Friend GuiAppId As Integer
        ''' <summary>
        ''' Copied onto every ManCommand, both when building a request and when parsing a reply, so
        ''' both sides use the same framing.
        ''' </summary>
        Protected Friend ACUFrame As Boolean = False

        '###########################################
        '### Receipt formating values for custom handling
        '###########################################
        Protected Friend CustomerReceiptWidth As Integer = 32
        Protected Friend ControlReceiptWidth As Integer = 40

        ''' <summary>
        ''' Working folder under the program directory; CheckFiles creates it and seeds its
        ''' Language.xml on first run.
        ''' </summary>
        Protected Friend ApplicationFolder As String = AppDomain.CurrentDomain.BaseDirectory & "ApplicationData_20900\"
        Protected Friend LanguageXML As String = "Language.xml"

        ''' <summary>
        ''' PaymentAppId becomes the ApplicationType of every ManCommand. PaymentCmd is the command
        ''' number for payments, end of day, offline sending and bank parameters; receipt, tunnel,
        ''' cancel and magstripe requests use fixed command numbers instead.
        ''' </summary>
        Protected Friend PaymentAppId As Integer = 450
        Protected Friend PaymentCmd As Integer = 222
        ''' <summary>
        ''' Sent as the four-byte CashierID tag in maintenance jobs and, without extensions, in
        ''' payments.
        ''' </summary>
        Protected Friend CashierNro As Integer = 1

        'Daily bacth closing time
        Protected Friend EndOfDayTime As String = ""
        'If true, tries to detect double transaction with same information and reports erroro to POS terminal
        Protected Friend DoubleChecker As Boolean = True
        ''' <summary>
        ''' Used together with DoubleChecker: true asks the user to confirm a repeated transaction,
        ''' false refuses it with a message.
        ''' </summary>
        Protected Friend AskDoubleCheckConfirm As Boolean = True
        'We do not have iTransactions without Extensions set to true. Thus this flag just makes sure that we will not send any ECR flags to POS terminal
        Protected Friend UseExtensions As Boolean = False
        'Packet type constant.
        Protected Friend PacketType As Integer = 8
        'Receipt printing setting
        '0 Terminal determines feature
        '1 Terminal prints receipt
        '2 Terminal does not print receipt
        '3 Terminal prints customer receipt
        '4 Terminal prints control receipt
        '5 DALRADEX server prints receipt
        '6 Copy last transaction receipt
        Protected Friend ReceiptPrinting As Byte = 0
        ''' <summary>
        ''' While true, ServerStart skips update registration and RequestJobs does not schedule
        ''' parameter requests.
        ''' </summary>
        Protected Friend FirstUseInstall As Boolean = True
        ''' <summary>
        ''' When false, command 1 asks the user to start installation and then answers through
        ''' DALRADEXRestart_ProcessMessage.
        ''' </summary>
        Protected Friend InstallationDone As Boolean = True

        'Delay between commands
        Protected Friend PollDelay As Integer = 50

        'Receipt data has two Customer and Control tags. Here we makes possible to choose which is shown
        Protected Friend CustomerReceipt As Integer = &H9F993A
        Protected Friend ControlReceipt As Integer = &H9F9939

        'Some applications needs CheckPerson and signature confirm message after the payment and this flag gives ability to disable is 
        'There is many different lengua in use so this msgs are in language.xml file too
        Protected Friend CheckSignAndIdMsg As Boolean = True

        '###########################################
        '### Loyalty and Cash Bonus Related Parameters
        '###########################################

        'Some aplications demand that choice about paying method is asked from user before transaction Processing
        Protected Friend BonusQuestion As Boolean = False

        'If false, loyalty is not asked from user after the payment
        Protected Friend HandleLoyalty As Boolean = True

        ''' <summary>
        ''' Milliseconds slept after a receipt has been opened on the terminal.
        ''' </summary>
        Protected Friend CommandDelay As Integer = 0
        '###########################################
        '### IF ReceiptConvertToDos = true, receipt texts is converted to dos characters
        '###########################################
        Protected Friend ReceiptConvertToDos As Boolean = False

        'How long interface shows EFT or POS failure messages
        Protected Friend WaitDialogTimeout As Integer = 60000

        ''' <summary>
        ''' When true, the after-payment loyalty step runs even if the user answers No or lets the
        ''' LoyaltyConfirm dialog time out.
        ''' </summary>
        Protected Friend AskLoyaltyConfirm As Boolean = False

        'Compact receipt
        'if false print text formating characters according to eft spec
        Protected Friend CompactReceipt As Boolean = True
        'Add carriage return of not
        Protected Friend AddCarriageReturn As Boolean = True
        'Send transaction data
        Protected Friend TransactionData As Boolean = True
        'Return code
        Protected Friend ForcedConversion As Integer = 0
        ''' <summary>
        ''' Only language entries whose Language attribute equals this are loaded; command 5008
        ''' changes it and reloads the file.
        ''' </summary>
        Protected Friend Language As String = "en"
        'Dialogue texts in w3c xml format
        Protected Friend w3cXML As Boolean = True

        'Broadcast name for GUI 
        Protected Friend BroadCast As String = "ecr"
        'If true, error codes which POS terminal can not handle are changed to CommandFailed
        Protected Friend UseSpecifiedReturnCodeToPos As Boolean = False

        'This specifies how long time dialogs will be shown if user does not press any button. 
        Protected Friend DialogShowTime As Integer = 3000

        ''' <summary>
        ''' Semicolon-terminated list read by HandleDoubleCheck. Each code, the last one included,
        ''' must be followed by ";" because ReadToSeparator returns Nothing for text without a
        ''' closing separator.
        ''' </summary>
        Protected Friend DoubleCheckerTransactionType As String = "0;1;4;300;301;400;401;403;" 'Transaction types which are checked after double transaction.
        ''' <summary>
        ''' When true, ReadSentTags requires a numeric PosId and each payment registers a tunnel for
        ''' that PosId before the receipt is opened.
        ''' </summary>
        Protected Friend MobileInfra As Boolean = False
    End Class

    ''' <summary>
    ''' Counters exposed through the Stats property; each field is raised by one at the point its
    ''' name describes.
    ''' </summary>
    Private Class StatsPrivate
        Inherits StatBagBase

        ''' <summary>
        ''' Counts every command accepted while running, unknown ones included.
        ''' </summary>
        Protected Friend Command As Long
        Protected Friend UnknownCommand As Long

        Protected Friend LoadMessagesFailed As Long
        Protected Friend GetParamsFailed As Long

        Protected Friend EndOfDayOK As Long
        Protected Friend EndOfDayFailed As Long

        ''' <summary>
        ''' Counted in ReadReceivedTags from the TransactionStatus of each payment reply.
        ''' </summary>
        Protected Friend TransactionOK As Long
        Protected Friend TransactionFailed As Long

        'Used when transaction failed
        Protected Friend ReturnFromError As Long
        'Used when transaction was loyalty/card payment and Bonus came OK but payment failed
        Protected Friend ReturnFromErrorLoyalty As Long

        ''' <summary>
        ''' LoyaltyOK counts bonuses accepted after a card payment, LoyaltyCash bonuses accepted in
        ''' the cash flow.
        ''' </summary>
        Protected Friend LoyaltyOK As Long
        Protected Friend LoyaltyCash As Long

        'Commands sent to the terminal
        Protected Friend SendReceiveCommand As Long
        'Commands sent to the terminal that failed
        Protected Friend SendReceiveCommandFailed As Long

    End Class

    ''' <summary>
    ''' One language entry: a numeric ID matching an eMessages value, and its text.
    ''' </summary>
    Private Class Message
        Public ID As Integer
        Public Value As String
    End Class

#End Region

#Region "ISettings"

    Private Function ISettings_List() As String() Implements ISettings.List
        Return Setting.List
    End Function

    ''' <summary>
    ''' Four utility names are answered here, compared case-insensitively; every other name goes to
    ''' Setting.Read. Any exception is logged and gives Nothing.
    ''' </summary>
    Private Function ISettings_Read(sSetting As String) As Object Implements ISettings.Read
        Try
            Select Case LCase(sSetting)
                Case "shortname"
                    'Special utility settings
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
    ''' Returns True for names handled here, Setting.Write's result for the rest, and False on any
    ''' exception such as a value that doesn't convert.
    ''' </summary>
    Private Function ISettings_Write(sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
        Try
            ' The prefix test is case-sensitive while the Select below lower-cases the name, so
            ' "INST_GUI" matches both: the GUI is listed as an installable application and also
            ' becomes GuiAppId. oValue must be an IApplication for any "INST_" name.
            If Mid(sSetting, 1, 5) = "INST_" Then
                If arrInstallApps Is Nothing Then arrInstallApps = New SafeCollection
                arrInstallApps.Add(CType(oValue, IApplication).ApplicationID)
                ' Builds the numbered list shown in the terminal selection dialog, for example "1
                ' = NameA" on one line and "2 = NameB" on the next.
                sInstalledAppsName = sInstalledAppsName & iSettingCounter & " = " & CType(oValue, IApplication).Name & vbNewLine
                iSettingCounter = iSettingCounter + 1
            End If

            Select Case LCase(sSetting)
                Case "debugmode"
                    ' Late-bound assignment from Object; a value that doesn't convert throws, and
                    ' the write returns False.
                    Setting.DebugMode = oValue
                    Log.DebugMode = oValue
                Case "log"
                    Log.TargetLog = oValue
                Case "applicationid"
                    ApplicationID = oValue
                ' The GUI is given as the registered application object, and only its
                ' ApplicationID is kept.
                Case "gui", "inst_gui"

                    Setting.GuiAppId = CType(oValue, IApplication).ApplicationID

                Case "endofdaytime"
                    'Format of oValue should be: "hh:mm". If input format is something else throw exception
                    Setting.EndOfDayTime = oValue
                    'EndOfDayTime is randomized with 1..5 min. This is done because there should be different time for every POS EFT terminal
                    'which is installed in POS system. If all of them have exact same time settings, All terminal starts at same time which may cause load jams
                    'If randimized reading is not possible, leave to original
                    Dim sTmp As String = Setting.EndOfDayTime
                    ' A time that doesn't parse lands in the Catch below, which plans the end of
                    ' day two minutes from now.
                    Try
                        ' sTmp is read as the minutes on the next line, so this call is expected
                        ' to leave only the part after ":" in it.
                        Dim iHour As Integer = GeneralConvert.CutString(sTmp, ":")
                        Dim iMin As Integer = CType(sTmp, Integer)
                        Randomize()
                        ' Adds 1 to 5 minutes, since Int(5 * Rnd()) is 0 to 4. "22:30" becomes
                        ' a time from 22:31 to 22:35. A minute total above 59 rolls into the next
                        ' hour: "22:58" plus 3 gives 23:01.
                        iMin = iMin + CInt(Int((5 * Rnd()) + 1))
                        ' Builds today at iHour:00 with the current seconds and adds the minutes,
                        ' so "22:30" plus 3 becomes 22:33 today. If that moment has already
                        ' passed, RequestJobs raises the job at its next call.
                        oCmpDate = New DateTime(Now.Year, Now.Month, Now.Day, iHour, 0, Now.Second).AddMinutes(iMin)
                    Catch
                        Log.AppError("SettingWrite", "Failed to parse Setting.CloseBatchTime " & sTmp)
                        oCmpDate = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, Now.Second).AddMinutes(2)
                    End Try

                Case "polldelay"
                    Setting.PollDelay = CType(oValue, Integer)
                    ' Keeps the lock's poll delay in step with the setting.
                    oMux.PollDelay = Setting.PollDelay

                Case Else
                    ' Unknown names are passed to SettingBase and its result is returned as is.
                    Return Setting.Write(sSetting, oValue)
            End Select
            Return True
        Catch
            Log.AppError("SettingWrite")
            Return False
        End Try
    End Function

    Private Function ISettings_ReadXML(ByRef oNodeSettings As Xml.XmlNode) As Boolean Implements ISettings.ReadXML
        Return SettingBase.ReadXMLTo(oNodeSettings, Me)
    End Function

#End Region

#Region "ISettingsProvider"
    ''' <summary>
    ''' Returns this object so the host reaches the ISettings members of this class.
    ''' </summary>
    Public ReadOnly Property Settings As ISettings Implements ISettingsProvider.Settings
        Get
            Return Me
        End Get
    End Property
#End Region

#Region "IStatProvider"
    Public ReadOnly Property Stats As IStatBag Implements IStatProvider.Stats
        Get
            Return oStats
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Answer to the "stats" setting name: selected flags as "Name=value" lines joined by CRLF,
    ''' followed by the log statistics prefixed "Log.". Returns an empty string on error.
    ''' </summary>
    Private Function Stats2String() As String
        Try
            Return "AskDoubleCheckConfirm=" & CType(Setting.AskDoubleCheckConfirm, String) & _
            "" & vbCrLf & "DoubleChecker=" & CType(Setting.DoubleChecker, String) & _
            "" & vbCrLf & "BonusQuestion=" & CType(Setting.BonusQuestion, String) & _
            "" & vbCrLf & "ReceiptConvertToDos=" & CType(Setting.ReceiptConvertToDos, String) & _
            "" & vbCrLf & "CompactReceipt=" & CType(Setting.CompactReceipt, String) & _
            "" & vbCrLf & "AddCarriageReturn=" & CType(Setting.AddCarriageReturn, String) & _
            "" & vbCrLf & "TransactionData=" & CType(Setting.TransactionData, String) & _
            "" & vbCrLf & "w3CXML=" & CType(Setting.w3cXML, String) & _
            "" & vbCrLf & Log.Stats.StatString("Log.")
        Catch
            Log.AppError("Stats2String")
            Return ""
        End Try
    End Function

#Region "ISchedulerClient"

    ''' <summary>
    ''' Function that is called from Scheduler client if Scheduler client Job item is reached it's schedule time
    ''' </summary>
    ''' <param name="oJob"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteJob(ByRef oJob As ISchedulerJob) As Boolean Implements ISchedulerClient.ExecuteJob
        Try
            ' Job 1 is the parameter request raised by RequestJobs. Whatever the result, the
            ' scheduled flag is cleared and the next attempt waits NoParamsRetry minutes, so a
            ' failing request is retried at that pace while messages are still missing.
            Select Case oJob.JobID
                Case 1
                    Dim bOK As Boolean = GetParamsFromTMS()
                    bParamsScheduled = False
                    iJobAddMinutes = Setting.NoParamsRetry
                    Return bOK

                ' Job 2 is the daily end of day, which takes the terminal lock itself.
                Case 2
                    Return DoEndOfDay()

                Case Else
                    ' Falls out of the Select, so the function returns its default False.
                    Log.Write("Unknown job ID: " & oJob.JobID)
            End Select
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Function is called from Scheduler client periodically. Whether the call rate is once a minute or once a day is pendent on the Scheduler 
    ''' client configuration
    ''' </summary>
    ''' <param name="oNextRequest">Next call time</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RequestJobs(ByVal oNextRequest As Date) As Boolean Implements ISchedulerClient.RequestJobs
        Try

            ' Nothing is scheduled while the application is stopped.
            If Not bApplicationRunning Then Return False

            'Check if Parametes are not OK but parameter request job is not scheduled and schedule it
            If Not Setting.FirstUseInstall AndAlso CheckParamsNeeded() Then
                ' Parameters count as missing while no language messages are loaded; the flag set
                ' below stops a second job being queued before the first one runs.
                Log.Write("Params not ok - scheduling parameter request from DALRADEX to " & Now.AddMinutes(iJobAddMinutes))
                RaiseEvent ScheduleJob(New SchedulerJob(Me, 1, Now.AddMinutes(iJobAddMinutes), Nothing))
                bParamsScheduled = True
            End If

            ' End of day fires when the planned time has passed and its day differs from the day
            ' of the last run. Example: planned 22:33 on the 5th, last run on the 4th; at a call
            ' after 22:33 job 2 is raised for now, the plan moves to 22:33 on the 6th and the last
            ' run becomes the 5th.
            If Setting.EndOfDayTime <> "" Then
                If oCmpDate.Ticks < Now.Ticks AndAlso oCmpDate.Day <> oLastCloseBatch.Day Then
                    'oCmpDate contains planned end of day time & Now > oCmpDate and end of day is not done today. -> Schedule End of day job
                    oCmpDate = oCmpDate.AddDays(1)
                    oLastCloseBatch = Now()
                    RaiseEvent ScheduleJob(New SchedulerJob(Me, 2, oLastCloseBatch, Nothing))
                End If
            End If

            Return True
        Catch
            ' Errors end in the function's default False.
            Log.AppError("RequestJobs")
        End Try
    End Function

    'Function that decides whether parameter request massage is scheduled
    Private Function CheckParamsNeeded() As Boolean
        Return arrMessages Is Nothing AndAlso Not bParamsScheduled
    End Function

#End Region

#Region "IApplication"

    'Function that gets information specified in Scheduler client job item 1
    'This function just calls TMS Server and requests Parameters
    Private Function GetParamsFromTMS() As Boolean
        Try
            ' Command 7 carries Setting.ApplicationID as four bytes and is redirected to
            ' application 2.
            Dim oC As New DALRADEXCommand(7, GeneralConvert.Int2Bytes(Setting.ApplicationID))
            Dim oRsp As IMTMSResponse
            RaiseEvent CommandRedirect(2, iDefaultApplicationID, 0, oC, oRsp)
            ' Only status 0 counts as success; each failure, thrown or reported, raises
            ' GetParamsFailed.
            If oRsp.Status = 0 Then Return True
            Log.Write("Failed to get params from TMS")
            oStats.GetParamsFailed = oStats.GetParamsFailed + 1
            Return False
        Catch
            oStats.GetParamsFailed = oStats.GetParamsFailed + 1
            Log.AppError("GetParamsFromTMS")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stored in Setting. A non-default ID also renames the log, for example 20901 logs as
    ''' "AppECR.20901", so several instances can be told apart.
    ''' </summary>
    Public Property ApplicationID As Integer Implements IApplication.ApplicationID
        Get
            Return Setting.ApplicationID
        End Get
        Set(iValue As Integer)
            Setting.ApplicationID = iValue
            'Change name according to appli id. Useful if application instances are used
            If Setting.ApplicationID = iDefaultApplicationID Then
                Log.ShortName = sDefaultShortName
            Else
                Log.ShortName = "AppECR." & CType(Setting.ApplicationID, String)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Appends " (DebugMode)" while DebugMode is on.
    ''' </summary>
    Public ReadOnly Property Name As String Implements IApplication.Name
        Get
            If Setting.DebugMode Then Return sLongName & " (DebugMode)"
            Return sLongName
        End Get
    End Property

    ''' <summary>
    ''' Entry point for server commands. Command 1 carries the POS XML; 100 to 103 run the parameter
    ''' request, end of day, offline sending and bank parameters; 261 stores a loyalty card; 5000 to
    ''' 5005 answer the parameter update protocol; 5006 to 5009 cancel, open the magstripe reader,
    ''' change language and stop a cash-bonus read. Any exception answers Status_FAILED.
    ''' </summary>
    Public Function Command(lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
        Try
            If Not bApplicationRunning Then Return DALRADEXResponse.Status_NotAvailable

            oStats.Command += 1

            Select Case oCommand.Command
                Case 1
                    ' Before installation is done, command 1 asks the user to confirm, sends
                    ' command 20002 to application 0, and if that succeeds answers the request
                    ' with a restart error instead of running it.
                    If Not Setting.InstallationDone Then
                        If Not GetConfirm(GetTextByEnum(eMessages.InstallWelcome)) Then Return DALRADEXResponse.Status_NotAvailable
                        'This component demands that GUI start command is routed to ECRInterface!!
                        Dim oRsp As IMTMSResponse
                        ' oRsp is read right after the event, so the handler must fill it before
                        ' RaiseEvent returns.
                        RaiseEvent CommandRedirect(0, ApplicationID, 0, New DALRADEXCommand(20002), oRsp)

                        If oRsp.Status <> 0 Then
                            Log.Write("Installation aborted or failed. DALRADEX Server not restarted")
                            Return DALRADEXResponse.Status_NotAvailable
                        End If

                        Return DALRADEXRestart_ProcessMessage(oCommand.Data)
                    Else
                        Return Command1_ProcessMessage(oCommand.Data)
                    End If

                Case 100
                    'Request parameters from TMS
                    Return Command_RequestParamsFromTMS()

                Case 101
                    If DoEndOfDay() Then
                        Return DALRADEXResponse.Status_OK
                    Else
                        Return DALRADEXResponse.Status_FAILED
                    End If

                Case 102
                    If SendOffLineTransactions() Then
                        Return DALRADEXResponse.Status_OK
                    Else
                        Return DALRADEXResponse.Status_FAILED
                    End If

                Case 103
                    If GetBankParameters() Then
                        Return DALRADEXResponse.Status_OK
                    Else
                        Return DALRADEXResponse.Status_FAILED
                    End If

                ' Arrives from outside while a payment may be waiting for a loyalty card. It adds
                ' or updates a card and sets bBonusReceived, which ends the wait loop in
                ' Command1_ProcessMessage and later enables the after-payment loyalty step.
                Case 261
                    If Not InsertLoyaltyCards(oCommand.Data) Then Return DALRADEXResponse.Status_FAILED

                    bBonusReceived = True
                    Return DALRADEXResponse.Status_OK

                Case 5000
                    Return Command_QueryParameterFileList(oCommand.Data)

                Case 5001
                    Return Command_WriteParameterFile(oCommand.Data)

                Case 5002
                    Return Command_AllowParameterUpdate()

                Case 5003
                    Return Command_AllowProgramUpdate()

                Case 5004
                    Return Command_BeginProgramUpdate()

                Case 5005
                    Return Command_QueryClients()

                ' Runs without taking oMux, so it can reach the terminal while a payment holds the
                ' lock. Clearing bCashBonusStarted first makes a waiting cash-bonus loop stop and
                ' answer Interrupted; bCancelTransaction is set only when the cancel succeeds.
                Case 5006 'CancelTransaction
                    If bCashBonusStarted Then bCashBonusStarted = False

                    If CancelTransaction() Then
                        bCancelTransaction = True
                        Return DALRADEXResponse.Status_OK
                    Else
                        Return DALRADEXResponse.Status_FAILED
                    End If

                Case 5007
                    If OpenMagstripe() Then
                        Return DALRADEXResponse.Status_OK
                    Else
                        Return DALRADEXResponse.Status_FAILED
                    End If

                ' Sets the language from the command data and reloads Language.xml through
                ' CheckFiles, which reports success even when no message of the new language is
                ' found.
                Case 5008
                    Setting.Language = GeneralConvert.Bytes2String(oCommand.Data)
                    If CheckFiles() Then
                        Return DALRADEXResponse.Status_OK
                    Else
                        Return DALRADEXResponse.Status_FAILED
                    End If

                ' Only stops a waiting cash-bonus read; the wait loop then answers Interrupted to
                ' the POS.
                Case 5009
                    If bCashBonusStarted Then bCashBonusStarted = False
                    Return DALRADEXResponse.Status_OK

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
        'Do nothing
    End Sub

    Public Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements IApplication.AddClient
        'Do nothing
        Return False
    End Function

    Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionOpen
        'Do nothing
    End Sub

    'Function that is called after application is initalised
    Public Function ServerStart() As Boolean Implements IApplication.ServerStart
        ' Marks the application running so Command and RequestJobs accept work. Update
        ' registration runs only once first-use installation is off, and CheckFiles then loads the
        ' language texts; their results are not checked, so start-up reports True even when either
        ' fails.
        Try
            bApplicationRunning = True
            Log.Write("Start " & Name)
            If Not Setting.FirstUseInstall Then RegisterDALRADEXUpdate()
            CheckFiles()
            Return True
        Catch
            Log.AppError("ServerStart")
            Return False
        End Try
    End Function

    Public Function ServerStop() As Boolean Implements IApplication.ServerStop
        Try
            ' Only clears the running flag; a transaction already in progress runs to its end.
            bApplicationRunning = False
            Log.Write("Stop " & Name)
            Return True
        Catch
            Log.AppError("ServerStop")
            Return False
        End Try
    End Function

#End Region

#Region "EFT Commands"

    ''' <summary>
    ''' Handles one POS XML request. EFT_SHOW_GUI runs a whole transaction: open the GUI, reset
    ''' transaction data, build the sent tags, check for doubles, optionally register a tunnel, open
    ''' the receipt, optionally run the cash-bonus branch, send the payment, map the reply, show
    ''' signature or identity notices and optionally run the after-payment loyalty step.
    ''' GET_POS_STATUS only reports the timeout. The Finally block sends command 3 to the GUI and
    ''' releases the lock on every exit, early returns included.
    ''' </summary>
    Private Function Command1_ProcessMessage(ByVal sData As Byte()) As IMTMSResponse

        Try
            'Create XMLmessage from data
            Dim oEftCmd As IXmlMessage = New XmlLite
            Dim oXmlRsp As IXmlMessage

            Dim sRsp As String
            Dim oRsp As IMTMSResponse

            ' Unreadable XML fails before the lock is taken; the Finally still sends command 3,
            ' and its ReleaseMutex returns False because this thread does not own the lock.
            If Not oEftCmd.MessagePut(GeneralConvert.Bytes2String(sData)) Then
                Log.Write("Can not open XML: " & GeneralConvert.Bytes2String(sData))
                Return DALRADEXResponse.Status_FAILED
            Else
                Log.Write(oEftCmd.DebugMessage)
            End If

            'Create Response message. We Should make it here because we somtimes use it before we handle command
            oXmlRsp = New XmlLite()
            ' Built before the lock so ReturnFromError has a response to fill even when locking
            ' fails.
            oXmlRsp.MessagePut(XmlMessage.eDirection.Response, oEftCmd.Cmd)

            'As only one application module can be used in POS digital system at time we must use mutex in this kind of data exchange
            If Not oMux.WaitOne(Setting.WaitMutexTimeout) Then Return ReturnFromError(eMessages.MutexNotReleased, oXmlRsp)

            'Select operation according to messag content
            Select Case oEftCmd.Cmd
                Case XmlMessage.eCommand.EFT_SHOW_GUI

                    'Show user interface from POS terminal
                    RaiseEvent CommandRedirect(Setting.GuiAppId, Me.ApplicationID, 0, New DALRADEXCommand(1), oRsp)
                    'If we can not send user menu to user we can not proceed
                    If oRsp.Status <> 0 Then
                        Log.Write("Failed to show GUI. Terminal response status:" & oRsp.Status.ToString())
                        Return ReturnFromError(eMessages.FailedToShowGui, oXmlRsp)
                    End If

                    ' Must run before ReadSentTags fills oSentTags, so no flag, loyalty card or
                    ' tag from the previous transaction leaks into this one.
                    ClearTransactionData()
                    'Read tags from xml message to sent tag container
                    If Not ReadSentTags(oEftCmd) Then Return ReturnFromError(eMessages.XMLFailed, oXmlRsp)

                    ' TrType decides the double check, the missing-ReceiptId allowance for code
                    ' "14" and how ReadReceivedTags fills the reply.
                    Dim TrType As String = oEftCmd.GetAttributeValue("PosData", "TransactionCode")

                    'Handle double transaction check
                    If Not HandleDoubleCheck(TrType, oEftCmd) Then Return ReturnFromError(eMessages.DoubleCheck, oXmlRsp)

                    If Setting.MobileInfra Then
                        ' ReadSentTags has already checked PosId is numeric when MobileInfra is
                        ' on.
                        Dim posId As Integer = CInt(oEftCmd.GetAttributeValue("PosData", "PosId"))
                        Dim retVal As DALRADEXStatus = RegisterTunnel(posId)
                        If retVal <> DALRADEXStatus.OK Then Return ReturnFromError(eMessages.SendReceiveFailed, oXmlRsp)
                    End If

                    Dim receiptId As Integer

                    ' Resend-last (code "14") may come without a ReceiptId; receipt 0 is opened
                    ' for it.
                    If TrType = "14" AndAlso oEftCmd.GetAttributeValue("PosData", "ReceiptId") = "" Then
                        receiptId = 0
                    Else
                        receiptId = CInt(oEftCmd.GetAttributeValue("PosData", "ReceiptId"))
                    End If

                    ' Returns OK without contacting the terminal when UseExtensions is false.
                    Dim retValReceiptOpen As DALRADEXStatus = ReceiptOpen(receiptId)
                    ' A receipt still open on the terminal is force-closed and the open retried
                    ' once; any other non-OK result ends the request with SendReceiveFailed.
                    If retValReceiptOpen = DALRADEXStatus.ReceitpAlreadyOpen Then
                        ReceiptClose(True)
                        retValReceiptOpen = ReceiptOpen(receiptId)
                    End If

                    If retValReceiptOpen <> DALRADEXStatus.OK Then
                        Return ReturnFromError(eMessages.SendReceiveFailed, oXmlRsp)

                    End If

                    Dim sMsgData As Byte() = Nothing
                    Dim oResponse As ManCommand = Nothing

                    ' Budget in milliseconds for the cash-bonus wait, counted down 100 ms per
                    ' poll.
                    Dim iDelayCounter As Integer = Setting.WaitDialogTimeout

                    If Setting.BonusQuestion Then
                        ' GetConfirmInt returns 1 for card, 2 for cash, 3 when the dialog request
                        ' failed and 0 for no valid selection. Choice 1 falls through to the
                        ' normal card payment below.
                        Dim LoyalChoose As Integer = GetConfirmInt(GetTextByEnum(eMessages.ChooseCardUseMethod))
                        If LoyalChoose = 2 Then
                            bCashBonusStarted = True
                            SetDisplayText(GetTextByEnum(eMessages.ReadLoyaltyCard))
                            ' Polls every 100 ms until a loyalty card arrives (command 261), the
                            ' user cancels (5006 or 5009 clear bCashBonusStarted) or the budget
                            ' drops below 2000. With the default 60000 the loop ends on time-out
                            ' after 581 polls, about 58 seconds, at 1900.
                            Do
                                iDelayCounter = iDelayCounter - 100
                                System.Threading.Thread.Sleep(100)
                                If bBonusReceived = True Or iDelayCounter < 2000 Or bCashBonusStarted = False Then Exit Do
                            Loop

                            ' Cancellation is checked before the card, so a cancel that coincides
                            ' with a card arrival still answers Interrupted.
                            If bCashBonusStarted = False Then
                                Log.Write("User Cancelled in read loyal customer.")
                                'it means that Cancel transaction function is run which sends fault message to posterminal
                                Return ReturnFromError(eMessages.Interrupted, oXmlRsp)
                            End If

                            If iDelayCounter <= 2000 Then
                                Log.Write("Timeout in read loyal customer.")
                                Return ReturnFromError(eMessages.WaitEventTimeOut, oXmlRsp)
                            End If

                            If bBonusReceived Then
                                ' Purchase (code 0) is sent as terminal type 10, anything else as
                                ' type 12; ReceiptDataInResponse follows CompactReceipt as in
                                ' ReadSentTags.
                                If oEftCmd.GetAttributeValue("PosData", "TransactionCode") = 0 Then
                                    oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(10))
                                    If Setting.CompactReceipt Then
                                        oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(3))
                                    Else
                                        oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(5))
                                    End If
                                Else
                                    oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(12))
                                    If Setting.CompactReceipt Then
                                        oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(3))
                                    Else
                                        oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(5))
                                    End If
                                End If

                                ' The message bytes are built once, so each retry below resends
                                ' the same request.
                                oSentTags.MessageGet(sMsgData)

                                'If beggining of this do loop fails then we do not need to again send same transaction layer message
                                Do
                                    If oEftCmd.GetAttributeValue("PosData", "TransactionCode") = 0 Then
                                        Log.Write("SENT TAGS LOYALTY AND CASH" & vbCrLf & oSentTags.DebugMessage)
                                    Else
                                        Log.Write("SENT TAGS REFUND LOYALTY AND CASH" & vbCrLf & oSentTags.DebugMessage)
                                    End If
                                    If Not SendReceiveCommand(MakeCommand(sMsgData, Setting.PaymentCmd), oResponse) Then Return ReturnFromError(eMessages.CommandFailed, oXmlRsp)
                                    If oResponse.Status <> 0 Then
                                        'Transaction is failed ->
                                        Log.Write("Terminal response status= " & oResponse.Status.ToString() & ": " & CType(oResponse.Status, DALRADEXStatus).ToString)
                                        Return ReturnFromError(eMessages.TerminalStatusFailed, oXmlRsp)
                                    End If

                                    'Store data from message to object variable (write object variable content to log file)
                                    oReceivedTags.MessagePut(oResponse.Data)

                                    Log.Write("RECEIVED TAGS LOYALTY" & vbCrLf & oReceivedTags.DebugMessage)

                                    'Fill XmlMsg with data from BER_TLV
                                    If ReadReceivedTagsBonus(oXmlRsp, False, True) Then
                                        oStats.LoyaltyCash = oStats.LoyaltyCash + 1
                                        Log.Write("ACCEPTED LOYALTYCARD: " & LoyaltyCards(2, 0))
                                        Exit Do
                                    Else
                                        Log.Write("FAILED TO ACCEPT LOYALTYCARD: " & LoyaltyCards(2, 0))
                                    End If

                                Loop While GetConfirm(GetTextByEnum(eMessages.LoyaltyRegFailedMsg))

                                ' Exit Select skips the card payment entirely; here the cash bonus
                                ' is the whole transaction.
                                ReceiptClose(False)
                                Exit Select
                            End If

                        ElseIf LoyalChoose = 3 Then
                            ' Choice 3 (the dialog request failed) answers from the received tags
                            ' as they are, without sending a payment, and closes the receipt.
                            Log.Write("Timeout in Loyalty/Card payment Select")
                            ReadReceivedTags(oXmlRsp, False, False, True, TrType)
                            ReceiptClose(False)
                            Exit Select
                        ElseIf LoyalChoose = 0 Then
                            ' Choice 0 closes the receipt and returns the response without any
                            ' status added.
                            Log.Write("Error in Loyalty/Card payment Select")
                            ReceiptClose(False)
                            Exit Select
                        End If
                    End If

                    'LOG tags
                    oSentTags.MessageGet(sMsgData)
                    Log.Write("SENT TAGS " & sTransactionTypeName & vbCrLf & oSentTags.DebugMessage)

                    'Send eft message
                    If Not SendReceiveCommand(MakeCommand(sMsgData, Setting.PaymentCmd), oResponse) Then Return ReturnFromError(eMessages.CommandFailed, oXmlRsp)
                    Log.Write("Payment command sent to terminal.")
                    If oResponse.Status <> 0 Then
                        'Transaction is failed ->
                        Log.Write("Terminal response status= " & oResponse.Status.ToString() & ": " & CType(oResponse.Status, DALRADEXStatus).ToString)
                        Return ReturnFromError(eMessages.TerminalStatusFailed, oXmlRsp)
                    End If

                    'Store data from message to object variable (write object variable content to log file)
                    oReceivedTags.MessagePut(oResponse.Data)

                    ' The reply now sits in oReceivedTags, which ReadReceivedTags, CreateReceipt
                    ' and the Get helpers all read.
                    Log.Write("RECEIVED TAGS " & sTransactionTypeName & vbCrLf & oReceivedTags.DebugMessage)

                    'Even if we do not support signature we must know is it needen or not to provide correct return code
                    'Fill XmlMsg with data from BER_TLV
                    Dim bSignature As Boolean = False
                    Dim bCheckPerson As Boolean = False

                    ' Maps the reply into oXmlRsp, including the OK or NotApproved status, and
                    ' records an approved transaction for the next double check.
                    ReadReceivedTags(oXmlRsp, bSignature, bCheckPerson, False, TrType)

                    If Setting.CheckSignAndIdMsg Then
                        'Signature and check person information found
                        If bSignature And bCheckPerson Then
                            ' Both notices share one dialog that closes after DialogShowTime.
                            SetDisplayTextAndWaitTimeout(GetTextByEnum(eMessages.SignatureCheckMsg) & vbCrLf & GetTextByEnum(eMessages.IdentityCheckMsg), CType(Setting.DialogShowTime, String))
                            'Signature information found
                        ElseIf bSignature Then
                            SetDisplayTextAndWaitTimeout(GetTextByEnum(eMessages.SignatureCheckMsg), CType(Setting.DialogShowTime, String))
                            'Check person information found
                        ElseIf bCheckPerson Then
                            SetDisplayTextAndWaitTimeout(GetTextByEnum(eMessages.IdentityCheckMsg), CType(Setting.DialogShowTime, String))
                        End If
                    End If

                    'normal sale
                    'bonustransaction occured
                    'Not user cancelled transaction by pressing cancel button in mobile terminal
                    If bBonusReceived = True And bCancelTransaction = False And oEftCmd.GetAttributeValue("PosData", "TransactionCode") = 0 _
                    Or bLoyaltyRefund = True And bBonusReceived = True And bCancelTransaction = False And oEftCmd.GetAttributeValue("PosData", "TransactionCode") = 1 Then

                        ' Reached only when a loyalty card arrived in this transaction, the user
                        ' did not cancel, and either the request is a purchase (code 0) or a
                        ' refund (code 1) whose reply set bLoyaltyRefund through FinancialStatus
                        ' 01 or 81.
                        If Not Setting.HandleLoyalty Then
                            ' Without loyalty handling the stored payment receipts are returned
                            ' and no bonus message is sent.
                            ReadReceivedTagsBonus(oXmlRsp, True, False)
                        Else
                            ' VB's Or evaluates both sides, so the dialog is shown every time;
                            ' AskLoyaltyConfirm only decides whether a No or a time-out still
                            ' proceeds.
                            If GetConfirmWithTimeout(GetTextByEnum(eMessages.LoyaltyConfirm), CType(Setting.WaitDialogTimeout, String)) Or Setting.AskLoyaltyConfirm Then
                                ' One-based card number; LoyaltyCards is read at choosedNo - 1.
                                Dim choosedNo As Integer = 1 'Default value is set so First card will be sent if somethig is wrong
                                If LoyaltyCardCounter > 1 Then
                                    ' Up to four card names are offered; LoyaltyCardCounter limits
                                    ' how many choices appear.
                                    choosedNo = GetConfirmMultiple(GetTextByEnum(eMessages.MultipleLoyalties), LoyaltyCardCounter, LoyaltyCards(2, 0), LoyaltyCards(2, 1), LoyaltyCards(2, 2), LoyaltyCards(2, 3))
                                    'Timeout happened-> Loyalty refund is not possible
                                    If choosedNo = -1 Then
                                        ' -1 means the dialog request failed; only the payment
                                        ' receipts go back and the receipt is closed.
                                        Log.Write("Timeout in MultipleLoyalties Select")
                                        'Occurs if dialog is not answered!!
                                        ReadReceivedTagsBonus(oXmlRsp, True, False)
                                        ReceiptClose(False)
                                        Exit Select
                                    End If

                                    ' Each card not chosen is sent as type 11 with its issuer ID,
                                    ' one terminal exchange per card, so only the chosen card is
                                    ' left for the bonus. The issuer ID text must fit CByte, 0 to
                                    ' 255.
                                    For iCard As Integer = 1 To LoyaltyCardCounter
                                        If iCard <> choosedNo Then
                                            oSentTags.WriteTAG(eTag2Tag(eTag.IssuerId), GeneralConvert.Byte2Bytes(CByte(LoyaltyCards(0, iCard - 1))))
                                            oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(11))
                                            oSentTags.MessageGet(sMsgData)
                                            Log.Write("SENT TAGS REMOVE LOYALTYPRESWIPE AFTER PAYMENT" & vbCrLf & oSentTags.DebugMessage)
                                            ' The payment has already succeeded, so a failure here
                                            ' uses ReturnFromErrorLoyalty, which still reports OK
                                            ' with the stored payment receipts.
                                            If Not SendReceiveCommand(MakeCommand(sMsgData, Setting.PaymentCmd), oResponse) Then Return ReturnFromErrorLoyalty(eMessages.CommandFailed, oXmlRsp)
                                            If oResponse.Status <> 0 Then
                                                'Transaction is failed ->
                                                Log.Write("Terminal response status= " & oResponse.Status.ToString() & ": " & CType(oResponse.Status, DALRADEXStatus).ToString)
                                                Return ReturnFromErrorLoyalty(eMessages.TerminalStatusFailed, oXmlRsp)
                                            End If
                                            'Store data from message to object variable (write object variable content to log file)
                                            oReceivedTags.MessagePut(oResponse.Data)
                                            Log.Write("RECEIVED TAGS REMOVE LOYALTYPRESWIPE BONUS AFTER PAYMENT" & vbCrLf & oReceivedTags.DebugMessage)
                                            Log.Write("REMOVED LOYALTYCARD: " & LoyaltyCards(1, iCard - 1))
                                        End If
                                    Next
                                End If

                                ' Same retry pattern as the cash flow, but a fresh message is
                                ' built for each attempt and ReceiptDataInResponse is fixed at 3.
                                Do
                                    'Make bonus command
                                    If oEftCmd.GetAttributeValue("PosData", "TransactionCode") = 0 Then
                                        oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(10))
                                    Else
                                        oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(12))
                                    End If
                                    oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(3))

                                    'Send command
                                    oSentTags.MessageGet(sMsgData)
                                    Log.Write("SENT TAGS LOYALTY AFTER PAYMENT" & vbCrLf & oSentTags.DebugMessage)
                                    If Not SendReceiveCommand(MakeCommand(sMsgData, Setting.PaymentCmd), oResponse) Then Return ReturnFromErrorLoyalty(eMessages.CommandFailed, oXmlRsp)
                                    If oResponse.Status <> 0 Then
                                        'Transaction is failed ->
                                        Log.Write("Terminal response status= " & oResponse.Status.ToString() & ": " & CType(oResponse.Status, DALRADEXStatus).ToString)
                                        Return ReturnFromErrorLoyalty(eMessages.TerminalStatusFailed, oXmlRsp)
                                    End If

                                    'Store data from message to object variable (write object variable content to log file)
                                    oReceivedTags.MessagePut(oResponse.Data)
                                    Log.Write("RECEIVED TAGS LOYALTY AFTER PAYMENT" & vbCrLf & oReceivedTags.DebugMessage)

                                    'Fill XmlMsg with data from BER_TLV
                                    If ReadReceivedTagsBonus(oXmlRsp, False, False) Then
                                        ' The receipts returned join the stored payment receipt
                                        ' with the bonus receipt.
                                        oStats.LoyaltyOK = oStats.LoyaltyOK + 1
                                        ' choosedNo stays 1 when only one card is held, so the
                                        ' first card is named.
                                        Log.Write("ACCEPTED LOYALTYCARD: " & LoyaltyCards(2, choosedNo - 1))
                                        Exit Do
                                    Else
                                        Log.Write("FAILED TO ACCEPTED LOYALTYCARD: " & LoyaltyCards(2, choosedNo - 1))
                                    End If

                                Loop While GetConfirm(GetTextByEnum(eMessages.LoyaltyRegFailedMsg))
                            Else
                                'If user does not answer or presses no, receipts of the payment are used
                                ReadReceivedTagsBonus(oXmlRsp, True, False)
                            End If

                        End If
                    End If

                    'Close receipt means that in store receipt control and customer reading was successfull and those are sent as transaction data (bank data). 
                    ReceiptClose(False)

                ' Answers without contacting the terminal; the lock taken above is still released
                ' in the Finally block.
                Case XmlMessage.eCommand.GET_POS_STATUS
                    'Get pos terminal status. Interface is always OK. Only time out will be feed back from POS EFT
                    oXmlRsp.SetAttributeValue("EftData", "Timeout", CType(Setting.WaitResultTimeout / 1000, String))
                    oXmlRsp.AddResponseStatus("0", "OK")

                ' Other commands get status "0" with the UnsupportedMessage text.
                Case Else
                    'Make fault response
                    oXmlRsp.AddResponseStatus("0", GetTextByEnum(eMessages.UnsupportedMessage))

            End Select

            Log.Write(oXmlRsp.DebugMessage)
            oXmlRsp.MessageGet(sRsp)
            ' A completed request answers status 0 at DALRADEX level; success or failure for the
            ' POS is carried inside the XML.
            Return New DALRADEXResponse(0, GeneralConvert.String2Bytes(sRsp))

        Catch
            Log.AppError("Command1_ProcessMessage")
            Return DALRADEXResponse.Status_FAILED

        Finally
            'Command 3 is not defined in interface. But its meanings is just close application to application socket connection
            RaiseEvent CommandRedirect(Setting.GuiAppId, Me.ApplicationID, 0, New DALRADEXCommand(3), Nothing)

            ' Runs after the GUI close, so the next request can take the terminal only once this
            ' transaction's GUI connection has been closed.
            oMux.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Used when InstallationDone is False after installation command 20002 was accepted. Every
    ''' EFT_SHOW_GUI is refused with DALRADEXRestart, a code that ReturnFromError never remaps. No
    ''' terminal lock is taken here.
    ''' </summary>
    Private Function DALRADEXRestart_ProcessMessage(ByVal sData As Byte()) As IMTMSResponse

        Try
            'Create XMLmessage from data
            Dim oEftCmd As IXmlMessage = New XmlLite
            Dim oXmlRsp As IXmlMessage
            Dim sRsp As String

            ' Parses the request the same way as Command1_ProcessMessage; no lock is taken because
            ' nothing is sent to the terminal.
            If Not oEftCmd.MessagePut(GeneralConvert.Bytes2String(sData)) Then
                Log.Write("Can not open XML: " & GeneralConvert.Bytes2String(sData))
                Return DALRADEXResponse.Status_FAILED
            Else
                Log.Write(oEftCmd.DebugMessage)
            End If

            'Create Response message. We Should make it here because we somtimes use it before we handle command
            oXmlRsp = New XmlLite()
            oXmlRsp.MessagePut(XmlMessage.eDirection.Response, oEftCmd.Cmd)

            'Select operation according to messag content
            Select Case oEftCmd.Cmd
                Case XmlMessage.eCommand.EFT_SHOW_GUI

                    'Make fault response
                    'This error returns when first use installation is ok and finished and DALRADEX server is restarted
                    Return ReturnFromError(eMessages.DALRADEXRestart, oXmlRsp)

                Case XmlMessage.eCommand.GET_POS_STATUS
                    'Get pos terminal status. Interface is always OK. Only time out will be feed back from POS EFT
                    oXmlRsp.SetAttributeValue("EftData", "Timeout", CType(Setting.WaitResultTimeout / 1000, String))
                    oXmlRsp.AddResponseStatus("0", "OK")

                Case Else
                    'Make fault response
                    oXmlRsp.AddResponseStatus("0", GetTextByEnum(eMessages.UnsupportedMessage))

            End Select

            Log.Write(oXmlRsp.DebugMessage)
            oXmlRsp.MessageGet(sRsp)
            Return New DALRADEXResponse(0, GeneralConvert.String2Bytes(sRsp))

        Catch
            Log.AppError("DALRADEXRestart_ProcessMessage")
            Return DALRADEXResponse.Status_FAILED

        Finally

        End Try

    End Function

#End Region

#Region "App Params"

    ''' <summary>
    ''' Funtion that is used to do First use intallation for the application
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FirstUseInstallation() As Boolean
        Try
            Dim i As Integer
            Dim iAppCounter As Integer
            Dim aCounter As Integer
            Dim bError As Boolean = True
            Dim sInstallID As String
            Dim bWelcome As Boolean = True
            Dim oRsp As IMTMSResponse

            ' Install.dat holds the terminal application ID chosen in an earlier run. That
            ' terminal is asked with command 6000 first, and only a non-zero answer leads to the
            ' welcome dialog and a new installation with 6001; status 0 goes straight to the GUI
            ' registration below.
            If System.IO.File.Exists(Setting.ApplicationFolder & "Install.dat") Then
                'Read allready done installation info
                If FileMisc.FileRead(Setting.ApplicationFolder & "Install.dat", sInstallID) Then
                    Setting.TerminalAppId = CInt(sInstallID)

                    RaiseEvent CommandRedirect(CInt(sInstallID), Me.ApplicationID, 0, New DALRADEXCommand(6000), oRsp)

                    If oRsp.Status <> 0 Then
                        'If this accurs we have transaction numbers on POS terminal which is no longer active
                        'We could try to do end of day job for these cases but its no so much work so we just fail first use installation now
                        If Setting.GuiAppId = 0 Then
                            Log.Write("FirstUseInstallation: No user interface registrered")
                            Return False
                        End If

                        If bWelcome Then
                            'Adding notification to indicate operator that installation started
                            RaiseEvent CommandRedirect(Setting.GuiAppId, Me.ApplicationID, 0, New DALRADEXCommand(1), oRsp)
                            If oRsp.Status <> 0 Then
                                Log.Write("Failed to show user interface")
                                Return False
                            End If

                            If Not GetConfirm(GetTextByEnum(eMessages.InstallWelcome)) Then
                                Return False
                            End If

                            bWelcome = False
                        End If

                        RaiseEvent CommandRedirect(Setting.TerminalAppId, Me.ApplicationID, 0, New DALRADEXCommand(6001), oRsp)
                        If oRsp.Status <> 0 Then
                            Log.Write("FirstUseInstallation: Installation for application " & CType(InstalledApps(aCounter), String) & "failed")
                            Return False
                        End If
                    End If

                End If

            Else
                ' A fresh install needs a registered GUI because the welcome and terminal
                ' selection dialogs run there.
                If Setting.GuiAppId = 0 Then
                    'This error indicates that there is no graphical user interface registrered so we can not install application first time 
                    Log.Write("FirstUseInstallation: No user interface registrered")
                    Return False
                End If

                If bWelcome Then
                    'Adding notification to indicate operator that installation started

                    RaiseEvent CommandRedirect(Setting.GuiAppId, Me.ApplicationID, 0, New DALRADEXCommand(1), oRsp)
                    If oRsp.Status <> 0 Then
                        Log.Write("Failed to show user interface")
                        Return False
                    End If

                    If Not GetConfirm(GetTextByEnum(eMessages.InstallWelcome)) Then
                        Return False
                    End If

                    bWelcome = False

                End If

                ' ReDim to Count gives Count + 1 slots; the first Count are filled from
                ' arrInstallApps in the order the settings arrived.
                ReDim InstalledApps(arrInstallApps.Count)
                For Each i In arrInstallApps
                    InstalledApps(iAppCounter) = i
                    iAppCounter = iAppCounter + 1
                Next

                ' With several candidates the user picks by number. The buttons are just "1" to
                ' "4" next to the named list built in ISettings_Write, and the one-based answer
                ' becomes an index by subtracting one.
                If arrInstallApps.Count > 1 Then
                    'Allready installed applications are
                    aCounter = GetConfirmMultiple(GetTextByEnum(eMessages.SelectTerminalApp) & vbCrLf & sInstalledAppsName & vbCrLf, arrInstallApps.Count, "1", "2", "3", "4")
                    'aCounter is used as index to installed apps array later. As index starts from 0 we do -1 calculative here
                    aCounter = aCounter - 1
                    'Set terminal install app id
                    Setting.TerminalAppId = InstalledApps(aCounter)
                Else
                    'Set terminal install app id
                    aCounter = 0
                    Setting.TerminalAppId = InstalledApps(aCounter)
                End If

                ' Saves the chosen terminal ID so the next run takes the Install.dat branch above.
                FileMisc.FileWrite(Setting.ApplicationFolder & "Install.dat", CStr(Setting.TerminalAppId))

                RaiseEvent CommandRedirect(InstalledApps(aCounter), Me.ApplicationID, 0, New DALRADEXCommand(6001), oRsp)
                If oRsp.Status <> 0 Then
                    Log.Write("FirstUseInstallation: Installation for application " & CType(InstalledApps(aCounter), String) & "failed")
                    Return False
                End If

            End If

            ' Command 6003 tells the GUI which terminal application it serves, as the ID in text
            ' form.
            Dim oCm2 As New DALRADEXCommand(6003)
            oCm2.Data = GeneralConvert.String2Bytes(CType(Setting.TerminalAppId, String))
            RaiseEvent CommandRedirect(Setting.GuiAppId, Me.ApplicationID, 0, oCm2, oRsp)

            If oRsp.Status <> 0 Then
                'This error indicates that registering of GUI:s terminal application failed
                Log.Write("FirstUseInstallation: GUI:s terminal registration failed")
                Return False
            End If

            Log.Write("FirstUseInstallation: Installation OK")
            Return True
        Catch
            Log.AppError("FirstUseInstallation")
            Return False

        Finally
            ' Closes the GUI connection on every exit path, early returns included.
            RaiseEvent CommandRedirect(Setting.GuiAppId, Me.ApplicationID, 0, New DALRADEXCommand(3), Nothing)

        End Try

    End Function

    ''' <summary>
    ''' Function that handles parameter request command
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Command_RequestParamsFromTMS() As IMTMSResponse
        Try
            If GetParamsFromTMS() Then
                Return DALRADEXResponse.Status_OK
            Else
                Return DALRADEXResponse.Status_FAILED
            End If

        Catch
            Log.AppError("Command_RequestParamsFromTMS")
            Return DALRADEXResponse.Status_FAILED
        End Try

    End Function

    ''' <summary>
    ''' Expects exactly four bytes holding an application ID. For this module it answers one
    ''' variable-length entry naming the language file; any other ID gets NotAvailable.
    ''' </summary>
    Private Function Command_QueryParameterFileList(ByVal sData As Byte()) As IMTMSResponse
        Try
            'Check message data length
            If sData Is Nothing OrElse sData.Length <> 4 Then Return DALRADEXResponse.Status_InvalidParameter

            Dim iID As Integer = GeneralConvert.Bytes2Int(sData)
            Dim oBA As New ByteArray

            Log.Debug("QueryParameterFileList")
            If iID = Setting.ApplicationID Then
                oBA.AppendVar(Setting.LanguageXML)
            Else
                Return DALRADEXResponse.Status_NotAvailable
            End If
            Return New DALRADEXResponse(0, oBA.ArrayGet)

        Catch
            Log.AppError("Command_QueryParameterFilelist")
            Return DALRADEXResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Reads the data in order: an integer application ID, a variable-length file name and
    ''' variable-length content, with pos advanced past each field. Only the language file name is
    ''' accepted, and its content must yield at least one message of the current language before it
    ''' replaces arrMessages and is written to disk.
    ''' </summary>
    Private Function Command_WriteParameterFile(ByVal sData As Byte()) As IMTMSResponse
        Try
            Dim pos As Integer
            Dim oMsg As New ByteArray(sData)

            Dim iAppID As Integer = oMsg.ValueInt(pos, True)
            Dim sFileName As String = oMsg.ValueVarString(pos, True)
            Dim sContent As Byte() = oMsg.ValueVarBytes(pos, True)

            Log.Debug("WriteParameterFile: " & sFileName)
            If iAppID = ApplicationID Then
                Select Case sFileName
                    Case Setting.LanguageXML
                        Dim arrMsg As SafeCollection = LoadMessages(GeneralConvert.Bytes2String(sContent))
                        If arrMsg Is Nothing Then
                            oStats.LoadMessagesFailed += 1
                            Return DALRADEXResponse.Status_FAILED
                        Else
                            ' The new texts take effect before the file write, so they stay in use
                            ' for this run even if the write fails.
                            arrMessages = arrMsg
                            If Not FileMisc.FileWrite(Setting.ApplicationFolder & Setting.LanguageXML, sContent) Then
                                Return DALRADEXResponse.Status_FAILED
                            Else
                                Return DALRADEXResponse.Status_OK
                            End If
                        End If
                    Case Else
                        Return DALRADEXResponse.Status_InvalidParameter
                End Select
            Else
                Return DALRADEXResponse.Status_NotAvailable
            End If
        Catch
            Log.AppError("Command_WriteParameterFile")
            Return DALRADEXResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Answers OK without changing any state.
    ''' </summary>
    Private Function Command_AllowParameterUpdate() As IMTMSResponse
        Try
            Log.Debug("AllowParameterUpdate")
            Return DALRADEXResponse.Status_OK
        Catch
            Log.AppError("Command_AllowParameterUpdate")
            Return DALRADEXResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Answers OK without changing any state.
    ''' </summary>
    Private Function Command_AllowProgramUpdate() As IMTMSResponse
        Try
            Log.Debug("AllowProgramUpdate")
            Return DALRADEXResponse.Status_OK
        Catch
            Log.AppError("Command_AllowProgramUpdate")
            Return DALRADEXResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Answers OK without changing any state.
    ''' </summary>
    Private Function Command_BeginProgramUpdate() As IMTMSResponse
        Try
            Log.Debug("BeginProgramUpdate")
            Return DALRADEXResponse.Status_OK
        Catch
            Log.AppError("Command_BeginProgramUpdate")
            Return DALRADEXResponse.Status_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Answers NotAvailable without further work.
    ''' </summary>
    Private Function Command_QueryClients() As IMTMSResponse
        Try
            Log.Debug("QueryClients")
            Return DALRADEXResponse.Status_NotAvailable
        Catch
            Log.AppError("Command_QueryClients")
            Return DALRADEXResponse.Status_FAILED
        End Try
    End Function

#End Region

#Region "Handle DoubleCheck"

    ''' <summary>
    ''' Returns False to refuse a request as a double. The check runs only when DoubleChecker is on,
    ''' a transaction has been approved before and the request is not a retry, and only for codes in
    ''' DoubleCheckerTransactionType. Example: last approved receipt 55, amount 1000, code 0; a new
    ''' request with those same three values either asks DoubleCheckText, where No refuses, or
    ''' without AskDoubleCheckConfirm shows DoubleCheck and refuses.
    ''' </summary>
    Private Function HandleDoubleCheck(ByVal sTransactionCode As String, ByVal oMsg As IXmlMessage) As Boolean
        Try
            'Check for double transaction.
            ' - if same receipt, amount and type as last time... ask from user is this real transaction and reply Fault or continue 
            'If GetConfirm is false reply error (trnsaction is double)
            If Setting.DoubleChecker AndAlso iLastType >= 0 AndAlso Not bRetry Then
                Dim findTransactionCode As Boolean = False
                Dim iDblList As Integer
                Dim iDblCount As Integer = 0
                ' Walks the ";" list item by item; ReadToSeparator moves iDblCount past each
                ' separator, so the loop ends after the last one.
                While iDblCount < Setting.DoubleCheckerTransactionType.Length
                    iDblList = ReadToSeparator(Setting.DoubleCheckerTransactionType, iDblCount, ";")
                    ' The text code is compared with each list item, so "4" matches the "4" entry
                    ' of the default list.
                    If sTransactionCode = iDblList Then
                        findTransactionCode = True
                        Exit While
                    End If
                End While

                If findTransactionCode Then 'Transaction Code is one of the checked types
                    If Setting.AskDoubleCheckConfirm AndAlso Setting.DoubleChecker Then
                        ' The attribute texts are compared with the stored integers, so an Amount
                        ' of "1000" equals an iLastAmount of 1000.
                        If oMsg.GetAttributeValue("PosData", "ReceiptId") = iLastReceipt AndAlso _
                        oMsg.GetAttributeValue("PosData", "Amount") = iLastAmount AndAlso _
                        oMsg.GetAttributeValue("PosData", "TransactionCode") = iLastType Then
                            If Not GetConfirm(GetTextByEnum(eMessages.DoubleCheckText)) Then
                                Return False
                            End If
                        End If 'Request a comfirm to continue
                    ElseIf Setting.DoubleChecker AndAlso oMsg.GetAttributeValue("PosData", "ReceiptId") = iLastReceipt AndAlso _
                                 oMsg.GetAttributeValue("PosData", "Amount") = iLastAmount AndAlso _
                                 oMsg.GetAttributeValue("PosData", "TransactionCode") = iLastType Then
                        'Send error - double transaction information
                        SetDisplayTextAndWait(GetTextByEnum(eMessages.DoubleCheck))
                        Return False
                    End If
                End If
            End If

            'No double transactions of these type. Lets continue - Return true
            Return True
        Catch
            Log.AppError("HandleDoubleCheck")
            Return False
        End Try
    End Function

#End Region

#Region "String conv"

    ''' <summary>
    ''' Returns the bytes from iPos up to, not including, the next separator and leaves iPos just
    ''' past it. Example: "ab;c" from 0 returns "ab" and leaves iPos at 3. Without a further
    ''' separator it returns Nothing with iPos moved to the end of the data.
    ''' </summary>
    Private Function ReadToSeparator(ByVal sData As Byte(), ByRef iPos As Integer, ByVal iSeparator As Integer) As Byte()
        Try
            'Read bytes until separator is found. When separator is found return bytes before it
            'Set ipos to point byte after seperator position
            'If seperator is not found return Nothing 

            Dim i As Integer
            Dim a As Integer
            Dim b As Byte

            i = iPos
            For a = iPos To UBound(sData)
                b = sData(iPos)
                If b = iSeparator Then
                    ' Upper bound iPos - i - 1 gives exactly iPos - i bytes; a separator right at
                    ' the start gives an empty array.
                    Dim sTmp(iPos - i - 1) As Byte
                    Array.Copy(sData, i, sTmp, 0, iPos - i)
                    iPos = iPos + 1
                    Return sTmp
                Else
                    iPos = iPos + 1
                End If
            Next

            'There is not seperator character between ipos and end of string 
            'Return nothing
            Return Nothing

        Catch
            Log.AppError("ReadToSeparator")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' String form; iPos counts bytes of the converted string, not its characters.
    ''' </summary>
    Private Function ReadToSeparator(ByVal sData As String, ByRef iPos As Integer, ByVal iSeparator As Integer) As String

        Try
            'Convert to byte form, call right function and convert response to string
            Return GeneralConvert.Bytes2String(ReadToSeparator(GeneralConvert.String2Bytes(sData), iPos, iSeparator))
        Catch
            Log.AppError("ReadToSeparator")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The separator is passed as the first character of a string and turned into its code with
    ''' Asc.
    ''' </summary>
    Private Function ReadToSeparator(ByVal sData As Byte(), ByRef iPos As Integer, ByVal sSeparator As String) As String

        Try
            Return GeneralConvert.Bytes2String(ReadToSeparator(sData, iPos, Asc(sSeparator)))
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

#End Region

#Region "User dialogs"

    ''' <summary>
    ''' Sends command 1004 to the GUI with a text dialog built by DialogMessage. Failures are only
    ''' logged, so callers go on as if the text had been shown.
    ''' </summary>
    Private Sub SetDisplayText(ByVal sDisplayText As String)
        Try
            Dim s As String = DialogMessage.DialogText(sDisplayText, Setting.MTMSID)
            Dim oCommand As New DALRADEXCommand(1004)
            oCommand.Data = GeneralConvert.String2Bytes(s)
            Dim oRsp As IMTMSResponse
            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCommand, oRsp)
            If oRsp.Status <> 0 Then
                Log.Write("SetDisplayText: User request failed")
            End If
        Catch
            Log.AppError("SetDisplayText")
        End Try
    End Sub

    ''' <summary>
    ''' Same as SetDisplayText but built with DialogTextAndNoTimeout; used for double-check refusals
    ''' and terminal status texts.
    ''' </summary>
    Private Sub SetDisplayTextAndWait(ByVal sDisplayText As String)
        Try
            Dim sRsp As String = DialogMessage.DialogTextAndNoTimeout(sDisplayText, Setting.MTMSID)
            Dim oCommand As New DALRADEXCommand(1004)
            oCommand.Data = GeneralConvert.String2Bytes(sRsp)
            Dim oRsp As IMTMSResponse
            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCommand, oRsp)
            If oRsp.Status <> 0 Then
                Log.Write("SetDisplayTextAndWait: User request failed")
            End If
        Catch
            Log.AppError("SetDisplayTextAndWait")
        End Try
    End Sub

    ''' <summary>
    ''' Timeout passed as text; callers give DialogShowTime.
    ''' </summary>
    Private Sub SetDisplayTextAndWaitTimeout(ByVal sDisplayText As String, ByVal sTimeOut As String)
        Try
            Dim sRsp As String = DialogMessage.DialogTextAndTimeout(sDisplayText, sTimeOut, Setting.MTMSID)
            Dim oCommand As New DALRADEXCommand(1004)
            oCommand.Data = GeneralConvert.String2Bytes(sRsp)
            Dim oRsp As IMTMSResponse
            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCommand, oRsp)
            If oRsp.Status <> 0 Then
                Log.Write("SetDisplayTextAndWaitTimeout: User request failed")
            End If

        Catch
            Log.AppError("SetDisplayTextAndWaitTimeout")
        End Try
    End Sub

    ''' <summary>
    ''' Yes/No dialog sent as command 1002, with button IDs 1 and 2 carrying the localized Yes and
    ''' No texts. Only selection 1 returns True; a failed request, selection 0 or any other button
    ''' returns False.
    ''' </summary>
    Private Function GetConfirm(ByVal sDisplayText As String) As Boolean
        Try
            'Shows dialog with yes and no possibility and returns true or false to calling method
            Dim sResp As String = DialogMessage.DialogSelectList_YesNo(sDisplayText, Setting.MTMSID, 1, GetTextByEnum(eMessages.Yes), 2, GetTextByEnum(eMessages.No))
            Dim iSel As Integer
            Dim oCommand As New DALRADEXCommand(1002)
            oCommand.Data = GeneralConvert.String2Bytes(sResp)
            Dim oRsp As IMTMSResponse
            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCommand, oRsp)
            If oRsp.Status <> 0 Then
                Log.Write("GetConfirm: User request failed")
                Return False
            End If

            iSel = DialogMessage.ReadSelectionId(oRsp.Data)
            If iSel = 0 Then
                Log.Write("GetConfirm: Not valid selection id")
                Return False
            ElseIf iSel <> 1 Then
                Log.Write("GetConfirm: User declined")
                Return False
            End If

            Return True
        Catch
            Log.AppError("GetConfirm")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as GetConfirm with a timeout; a time-out gives selection 0 and therefore counts as No.
    ''' </summary>
    Private Function GetConfirmWithTimeout(ByVal sDisplayText As String, ByVal sTimeOut As String) As Boolean
        Try
            'Shows dialog with yes and no possibility and returns true or false to calling method
            Dim sResp As String = DialogMessage.DialogSelectList_YesNoTimeout(sDisplayText, sTimeOut, Setting.MTMSID, 1, GetTextByEnum(eMessages.Yes), 2, GetTextByEnum(eMessages.No))
            Dim iSel As Integer
            Dim oCommand As New DALRADEXCommand(1002)
            oCommand.Data = GeneralConvert.String2Bytes(sResp)
            Dim oRsp As IMTMSResponse
            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCommand, oRsp)
            If oRsp.Status <> 0 Then
                Log.Write("GetConfirm: User request failed")
                Return False
            End If

            iSel = DialogMessage.ReadSelectionId(oRsp.Data)
            If iSel = 0 Then 'Timeout or button cancelled
                Log.Write("GetConfirmWithTimeout: Not valid selection id")
                Return False
            ElseIf iSel <> 1 Then 'Confirm not pressed or Cancel button pressed
                Log.Write("GetConfirmWithTimeout: User declined")
                Return False
            End If

            Return True
        Catch
            Log.AppError("GetConfirmWithTimeout")
            Return False
        End Try
    End Function

    'Function to user multipple choises wth dialogs
    'Return = 0 if dialog is not responded
    'Return = 1 if user selects loyalty and card
    'Return = 2 if user selects loyalty and cash
    'Return = 3 if the dialog request failed
    Private Function GetConfirmInt(ByVal sDisplayText As String) As Integer
        Try
            'Shows dialog with two choices and returns the selection to calling method
            Dim sResp As String = DialogMessage.DialogSelectList_YesNo(sDisplayText, Setting.MTMSID, 1, GetTextByEnum(eMessages.LoyaltyAndCard), 2, GetTextByEnum(eMessages.LoyaltyAndCash))
            Dim iSel As Integer
            Dim oCommand As New DALRADEXCommand(1002)
            oCommand.Data = GeneralConvert.String2Bytes(sResp)
            Dim oRsp As IMTMSResponse
            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCommand, oRsp)
            If oRsp.Status <> 0 Then
                Log.Write("GetConfirmInt: User request failed")
                Return 3 'This means user cancelled dialog. Therefore Cash register must be handled.
            End If
            iSel = DialogMessage.ReadSelectionId(oRsp.Data)
            If iSel = 0 Then
                Log.Write("GetConfirmInt: Not valid selection id")
                Return 0
            ElseIf iSel = 1 Then
                Log.Write("GetConfirmInt: LoyaltyAndCard")
                Return 1
            End If
            ' Any selection other than 0 and 1 is reported as cash.
            Return 2
        Catch
            Log.AppError("GetConfirmInt")
            Return 0
        End Try
    End Function

    'Function to user multipple choises wth dialogs
    'Return =0 if dialog is not responded
    'Return = 1 if user presses first button
    'Return = 2 if user presses Second button
    'Return = 3 if user presses Third button
    'Return = 4 if user presses Fourth button
    'Return = -1 if dialog timeout
    Private Function GetConfirmMultiple(ByVal sDisplayText As String, ByVal iChoices As Integer, Optional ByVal s1 As String = "", Optional ByVal s2 As String = "", Optional ByVal s3 As String = "", Optional ByVal s4 As String = "") As Integer
        Try
            'Shows dialog with multiple choices and returns the selection to calling method
            Dim sResp As String = DialogMessage.DialogSelectList_MultipleChoises(sDisplayText, Setting.MTMSID, 1, s1, 2, s2, 3, s3, 4, s4, iChoices)
            Dim iSel As Integer
            Dim oCommand As New DALRADEXCommand(1002)
            oCommand.Data = GeneralConvert.String2Bytes(sResp)
            Dim oRsp As IMTMSResponse
            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCommand, oRsp)
            If oRsp.Status <> 0 Then
                Log.Write("GetConfirmMultiple: User request failed")
                ' -1 comes from a failed GUI request; a valid answer is returned as the button ID
                ' the GUI reports.
                Return -1
            End If

            iSel = DialogMessage.ReadSelectionId(oRsp.Data)
            If iSel = 0 Then
                Log.Write("GetConfirmMultiple: Not valid selection id")
                Return 0
            Else
                Return iSel
            End If
        Catch
            Log.AppError("GetConfirmMultiple")
            Return 0
        End Try
    End Function
#End Region

#Region "Registrations"

    'General registration function
    Private Function RegisterDALRADEXUpdate() As Boolean
        ' Sends command 5 to application 2 with three appended values: this module's ID, 5000 and
        ' 1. The 5000 is the first number of the update command range that Command answers.
        Try
            Dim oByteArray As New ByteArray
            Dim oResp As IMTMSResponse

            oByteArray.Append(Setting.ApplicationID)
            oByteArray.Append(5000)
            oByteArray.Append(1)

            RaiseEvent CommandRedirect(2, ApplicationID, 0, New DALRADEXCommand(5, oByteArray.ArrayGet), oResp)

            If oResp.Status <> 0 Then
                Log.Write("DALRADEX update registration failed")
                Return False
            End If

            Return True
        Catch
            Log.AppError("RegisterDALRADEXUpdate")
            Return False
        End Try
    End Function

#End Region

#Region "Application configuration"

    ''' <summary>
    ''' Creates the application folder on first run and, if 20900_Language.xml exists in the program
    ''' folder, copies it in as Language.xml; the copy happens only when the folder is created. Then
    ''' loads the messages if the file is there, and returns True unless an exception occurs.
    ''' </summary>
    Private Function CheckFiles() As Boolean
        Try
            'Make sure that application has it's own folder on AppData
            If Not IO.Directory.Exists(Setting.ApplicationFolder) Then
                IO.Directory.CreateDirectory(Setting.ApplicationFolder)

                If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "20900_Language.xml") Then
                    IO.File.Copy(AppDomain.CurrentDomain.BaseDirectory & "20900_Language.xml", Setting.ApplicationFolder & "Language.xml")
                End If
            End If

            ' If the file is missing, arrMessages keeps whatever it held before.
            If IO.File.Exists(Setting.ApplicationFolder & "Language.xml") Then arrMessages = LoadMessages(FileMisc.FileRead(Setting.ApplicationFolder & "Language.xml"))
            ' Counts a failure whenever no messages are loaded, a missing file included.
            If arrMessages Is Nothing Then oStats.LoadMessagesFailed = oStats.LoadMessagesFailed + 1

            Return True
        Catch
            Log.AppError("CheckFiles")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parses language XML: a root "Messages" with an ApplicationVersion attribute and "message"
    ''' children carrying Language, Id and Value. Only messages of Setting.Language are kept.
    ''' Returns Nothing on a parse error, a missing root or no matching messages, so callers keep
    ''' their previous texts.
    ''' </summary>
    Private Function LoadMessages(ByVal sXML As String) As SafeCollection
        Try
            Dim oXml As Xml.XmlDocument
            Dim oNode As Xml.XmlNode
            Dim oMsg As Message
            Dim oColl As SafeCollection

            Try
                oXml = New Xml.XmlDocument()
                ' With no resolver, external resources referenced by the XML are not fetched.
                oXml.XmlResolver = Nothing
                oXml.LoadXml(sXML)
            Catch
                Log.Write("Failed to load messages")
                Return Nothing
            End Try

            oColl = New SafeCollection
            oNode = oXml("Messages")
            If oNode Is Nothing Then
                Log.Write("LoadMessages: Messages not found")
                Return Nothing
            End If

            ' A version mismatch is only logged and the file is still used; GetAssemplyVersion
            ' gives "120" for version 1.2.x.x.
            If oNode.Attributes("ApplicationVersion").Value <> GetAssemplyVersion() Then Log.Write("Differerence in parameter and assembly version.")

            For Each oNode In oNode.ChildNodes
                Select Case LCase(oNode.Name)
                    Case "#comment"
                    Case "message"
                        oMsg = New Message
                        ' A message without Language, Id or Value throws here, and the outer Catch
                        ' then discards the whole file.
                        If oNode.Attributes("Language").Value = Setting.Language Then
                            oMsg.ID = CInt(oNode.Attributes("Id").Value)
                            oMsg.Value = oNode.Attributes("Value").Value
                            oColl.Add(oMsg)
                        End If

                    Case Else
                        Log.Write("LoadScript: Unknown node " & oNode.Name)
                End Select
            Next

            If oColl.Count > 0 Then
                Log.Write("Language file loaded OK")
                Return oColl
            Else
                Log.Write("No messages in language xml")
                Return Nothing
            End If

        Catch
            Log.AppError("LoadMessages")
            Return Nothing
        End Try
    End Function

#End Region

#Region "Terminal related Functions"

    ''' <summary>
    ''' With extensions, sends command 251 carrying the receipt number and closes a receipt still
    ''' marked open first. Without extensions it returns OK and sends nothing.
    ''' </summary>
    Private Function ReceiptOpen(ByVal iReceipt As Integer) As DALRADEXStatus
        If Setting.UseExtensions Then
            If bReceiptOpen Then
                ReceiptClose(False)
            End If

            Log.Debug("Receipt Open function started. Trying to open receipt: " & CType(iReceipt, String))
            'Last four bytes are for the receipt number
            Dim TerminalCommand() As Byte = {&H9F, &H99, &H31, 4, 0, 0, 0, 0}

            ' Int2Bytes output overwrites the four zero bytes at offset 4.
            System.Array.Copy(GeneralConvert.Int2Bytes(iReceipt), 0, TerminalCommand, 4, 4)

            Dim oResponse As ManCommand = Nothing
            If Not SendReceiveCommand(MakeCommand(TerminalCommand, 251), oResponse) Then
                Return DALRADEXStatus.CommandFault
            End If

            If oResponse.Status <> 0 Then
                Log.Write("Receipt open status: " & oResponse.Status.ToString())
                ' A non-zero terminal status is returned as a DALRADEXStatus, so the caller can
                ' detect ReceitpAlreadyOpen and retry.
                Return CType(oResponse.Status, DALRADEXStatus)
            End If

            Threading.Thread.Sleep(Setting.CommandDelay)

            Log.Write("Receipt Opened " & CType(iReceipt, String))

            bReceiptOpen = True
        End If
        Return DALRADEXStatus.OK
    End Function

    ''' <summary>
    ''' With bForced, command 252 is sent even when this object holds no open receipt, which clears
    ''' one left open on the terminal. Without extensions, or with nothing open and no force, it
    ''' returns True and sends nothing.
    ''' </summary>
    Private Function ReceiptClose(bForced As Boolean) As Boolean
        If Setting.UseExtensions Then
            If Not bReceiptOpen AndAlso Not bForced Then
                Return True
            End If

            Log.Debug("Receipt Close function started")
            Dim oResponse As ManCommand = Nothing

            If Not SendReceiveCommand(MakeCommand(Nothing, 252), oResponse) Then Return False

            If oResponse.Status <> 0 Then
                Log.Write("Receipt close status: " & oResponse.Status.ToString())
                Return False
            End If

            Log.Write("Receipt Closed")

            bReceiptOpen = False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sends command 370004 with the PosId as four bytes. Unless MobileInfra is on it returns OK
    ''' and sends nothing.
    ''' </summary>
    Private Function RegisterTunnel(ByVal iPosId As Integer) As DALRADEXStatus
        If Setting.MobileInfra Then
            'Here we add POS-ID
            Dim TerminalCommand() As Byte = {0, 0, 0, 0}

            System.Array.Copy(GeneralConvert.Int2Bytes(iPosId), 0, TerminalCommand, 0, 4)

            Dim oResponse As ManCommand = Nothing
            If Not SendReceiveCommand(MakeCommand(TerminalCommand, 370004), oResponse) Then
                Return DALRADEXStatus.CommandFault
            End If

            If oResponse.Status <> 0 Then
                Log.Write("RegisterTunnel status: " & oResponse.Status.ToString())
                Return CType(oResponse.Status, DALRADEXStatus)
            End If

            Log.Write("Tunnel Registered " & CType(iPosId, String))
        End If

        Return DALRADEXStatus.OK
    End Function

    ''' <summary>
    ''' Sends command 250 only with extensions; without them it logs success and returns True, so
    ''' command 5006 still sets bCancelTransaction.
    ''' </summary>
    Private Function CancelTransaction() As Boolean
        Try
            If Setting.UseExtensions Then
                Log.Debug("Cancel Transaction function started")
                Dim oResponse As ManCommand = Nothing

                If Not SendReceiveCommand(MakeCommand(Nothing, 250), oResponse) Then Return False
                If oResponse.Status <> 0 Then
                    Log.Write("Cancel Transaction status: " & oResponse.Status.ToString())
                    Return False
                End If
            End If

            Log.Write("Abort command status OK")
            Return True
        Catch
            Log.AppError("CancelTransaction")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends command 255 with extensions; without them it returns True and sends nothing.
    ''' </summary>
    Private Function OpenMagstripe() As Boolean
        Try
            If Setting.UseExtensions Then
                Log.Debug("OpenMagstripe")
                Dim oResponse As ManCommand = Nothing

                If Not SendReceiveCommand(MakeCommand(Nothing, 255), oResponse) Then Return False
                If oResponse.Status <> 0 Then
                    Log.Write("OpenMagstripe status: " & oResponse.Status.ToString())
                    Return False
                End If
            End If

            Return True
        Catch
            Log.AppError("OpenMagstripe")
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Reads a "BonusRq" root with a "Data" child carrying IssuerId, BAN, UsageName and an optional
    ''' AdditionalInfo. A card whose issuer is already held is updated in place, otherwise it goes
    ''' into the next free column. LoyaltyCards is indexed as field then card: 0 issuer, 1 BAN, 2
    ''' usage name, 3 additional info.
    ''' </summary>
    Private Function InsertLoyaltyCards(ByVal sData As Byte()) As Boolean
        Try
            Dim i As Integer
            Dim bFound As Boolean = False
            Dim oXml As Xml.XmlDocument
            Dim oNode As Xml.XmlNode

            Try
                oXml = New Xml.XmlDocument()
                oXml.XmlResolver = Nothing
                oXml.LoadXml(GeneralConvert.Bytes2String(sData))
            Catch
                ' A parse failure leaves an empty document, so the BonusRq lookup below finds
                ' nothing and False is returned.
                Log.Write("Failed to load InsertLoyalty Cards message")
            End Try

            oNode = oXml("BonusRq")
            If Not oNode Is Nothing Then oNode = oNode("Data")
            If oNode Is Nothing Then
                Log.Write("InsertLoyaltyCards BonusRq/Data node not found")
                Return False
            End If

            'Fill LoyaltyCardsArray from data
            'If same issuer is added again, the earlier entry is updated
            '1 DIMENSION
            '0 Issuer id
            '1 BAN
            '2 Usage name
            '3 Additional info
            'Find if type is allready added
            For i = 0 To LoyaltyCardCounter
                ' Issuer IDs are compared as text.
                If LoyaltyCards(0, i) = oNode.Attributes("IssuerId").Value Then
                    LoyaltyCards(0, i) = oNode.Attributes("IssuerId").Value
                    LoyaltyCards(1, i) = oNode.Attributes("BAN").Value
                    LoyaltyCards(2, i) = oNode.Attributes("UsageName").Value
                    If Not oNode.Attributes("AdditionalInfo") Is Nothing Then LoyaltyCards(3, i) = oNode.Attributes("AdditionalInfo").Value
                    Log.Debug("Find Loalty Card:  " & LoyaltyCards(1, i) & " " & LoyaltyCards(2, i))
                    bFound = True
                    Exit For
                End If
            Next

            'If not allready added make new 
            If Not bFound Then
                LoyaltyCards(0, LoyaltyCardCounter) = oNode.Attributes("IssuerId").Value
                LoyaltyCards(1, LoyaltyCardCounter) = oNode.Attributes("BAN").Value
                LoyaltyCards(2, LoyaltyCardCounter) = oNode.Attributes("UsageName").Value
                If Not oNode.Attributes("AdditionalInfo") Is Nothing Then LoyaltyCards(3, LoyaltyCardCounter) = oNode.Attributes("AdditionalInfo").Value
                Log.Debug("LoyaltyCardCounter: " & LoyaltyCardCounter)
                Log.Debug(LoyaltyCards(0, LoyaltyCardCounter) & " " & LoyaltyCards(1, LoyaltyCardCounter) & " " & LoyaltyCards(2, LoyaltyCardCounter))
                LoyaltyCardCounter = LoyaltyCardCounter + 1
            End If

            ' Caps the counter at 3 so a further new card goes into column 3 instead of past the
            ' four-column table; a fifth distinct card therefore replaces the fourth.
            If LoyaltyCardCounter = 4 Then LoyaltyCardCounter = 3

            Return True
        Catch
            Log.AppError("InsertLoyaltyCards")
            Return False
        End Try
    End Function

#Region "Pos Terminal Functions - SendReceiveCommands"

    ''' <summary>
    ''' Takes the terminal lock, sends type 6 with ReceiptDataInResponse 1 and the cashier ID, and
    ''' logs a readable summary when TransactionStatus is 0. The request uses a local tag set but
    ''' the reply goes into oReceivedTags, and transaction data is cleared before and after, which
    ''' is only sound because the lock keeps a payment out meanwhile.
    ''' </summary>
    Private Function DoEndOfDay() As Boolean
        Try
            If Not oMux.WaitOne(Setting.WaitMutexTimeout) Then
                Log.Write("DoEndOfDay:WaitMutexTimeout")
                Return False
            End If

            ClearTransactionData()
            Dim oSendTagMsg As New BER_TLV

            oSendTagMsg.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(6))

            oSendTagMsg.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(1))
            oSendTagMsg.WriteTAG(eTag2Tag(eTag.CashierID), GeneralConvert.Int2Bytes(Setting.CashierNro))

            Dim sMsgData As Byte() = Nothing
            Dim oResponse As ManCommand = Nothing
            oSendTagMsg.MessageGet(sMsgData)
            If Setting.DebugMode Then Log.Write("EndOfDay Tags" & vbCrLf & oSendTagMsg.DebugMessage)

            Dim iStatus As Integer

            ' Success is judged only by the TransactionStatus tag of the reply.
            If Not SendReceiveCommand(MakeCommand(sMsgData, Setting.PaymentCmd), oResponse) Then
                Log.Write("DoEndOfDay:SendReceiveFailed")
                Return False
            End If

            oReceivedTags.MessagePut(oResponse.Data)

            iStatus = GetReceivedTag_Integer(eTag2Str(eTag.TransactionStatus))
            If iStatus = 0 Then
                oStats.EndOfDayOK = oStats.EndOfDayOK + 1

                Dim oStr As New System.Text.StringBuilder()
                Dim arrTxt As ByteArray
                Dim i As Integer

                oStr.Append(AddReceiptText(GetTextByEnum(eMessages.TermInfo), GetReceivedTag_String(eTag2Str(eTag.TerminalID), True) & "-" & GeneralConvert.PoistaEtuMerkki(GetReceivedTag_String(eTag2Str(eTag.CardAcceptorCode)), "0"), False) & vbNewLine)

                ' EndOfDayData is read as repeated records, each read in this order: 32 bytes of
                ' text, a session byte, five shorts for counts, one skipped byte, five integers
                ' for amounts, a status byte and three skipped bytes, 68 bytes in all. The readers
                ' move i forward past each field they read.
                arrTxt = New ByteArray(oReceivedTags.ReadTAG_Bytes(eTag2Str(eTag.EndOfDayData)))
                Do While i < arrTxt.Len
                    oStr.Append(arrTxt.ValueString(i, 32, True) & vbNewLine)

                    oStr.Append(AddReceiptText(GetTextByEnum(eMessages.Session), CType(arrTxt.ValueByte(i, True), String), False) & vbNewLine)

                    oStr.Append(AddReceiptText(GetTextByEnum(eMessages.Payments), CType(arrTxt.ValueShort(i, True), String), False) & vbNewLine)
                    oStr.Append(AddReceiptText(GetTextByEnum(eMessages.PaymentReversals), CType(arrTxt.ValueShort(i, True), String), False) & vbNewLine)
                    oStr.Append(AddReceiptText(GetTextByEnum(eMessages.Refunds), CType(arrTxt.ValueShort(i, True), String), False) & vbNewLine)
                    oStr.Append(AddReceiptText(GetTextByEnum(eMessages.RefundCancellations), CType(arrTxt.ValueShort(i, True), String), False) & vbNewLine)
                    oStr.Append(AddReceiptText(GetTextByEnum(eMessages.TotalTransactions), CType(arrTxt.ValueShort(i, True), String), False) & vbNewLine)
                    i = i + 1
                    oStr.Append(AddReceiptText(GetTextByEnum(eMessages.AmountPayments), CType(arrTxt.ValueInt(i, True, False), String), False) & vbNewLine)
                    oStr.Append(AddReceiptText(GetTextByEnum(eMessages.AmountPaymentReversals), CType(arrTxt.ValueInt(i, True, False), String), False) & vbNewLine)
                    oStr.Append(AddReceiptText(GetTextByEnum(eMessages.AmountRefunds), CType(arrTxt.ValueInt(i, True, False), String), False) & vbNewLine)
                    oStr.Append(AddReceiptText(GetTextByEnum(eMessages.AmountRefundCancellations), CType(arrTxt.ValueInt(i, True, False), String), False) & vbNewLine)
                    oStr.Append(AddReceiptText(GetTextByEnum(eMessages.TotalAmountTransactions), CType(arrTxt.ValueInt(i, True, False), String), False) & vbNewLine)
                    oStr.Append(AddReceiptText(GetTextByEnum(eMessages.EndOfDayStatus), CType(arrTxt.ValueByte(i, True), String), False) & vbNewLine)
                    i = i + 3
                Loop

                Log.Write(oStr.ToString)
            Else
                oStats.EndOfDayFailed = oStats.EndOfDayFailed + 1
                Log.Write("DoEndOfDay:CloseBatchFailed")
                If Not Setting.DebugMode Then Log.Write(oReceivedTags.DebugMessage)
                Return False
            End If

            Return True
        Catch
            Log.AppError("DoEndOfDay")
            Return False
        Finally
            ' Cleared again so the next payment starts without end-of-day tags.
            ClearTransactionData()
            oMux.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as DoEndOfDay with transaction type 9; only success or failure is logged.
    ''' Transaction data is cleared afterwards, not before.
    ''' </summary>
    Private Function SendOffLineTransactions() As Boolean
        Try
            If Not oMux.WaitOne(Setting.WaitMutexTimeout) Then
                Log.Write("SendOffLineTransactions:WaitMutexTimeout")
                Return False
            End If

            Dim iStatus As Integer
            Dim oResponse As ManCommand = Nothing

            'This message can be sent to multiple issuer ids
            Dim oSendTagMsg As New BER_TLV
            oSendTagMsg.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(9))
            oSendTagMsg.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(1))
            oSendTagMsg.WriteTAG(eTag2Tag(eTag.CashierID), GeneralConvert.Int2Bytes(Setting.CashierNro))

            Dim sMsgData As Byte() = Nothing
            oSendTagMsg.MessageGet(sMsgData)
            If Setting.DebugMode Then Log.Write("EndOfDay Tags" & vbCrLf & oSendTagMsg.DebugMessage)

            If Not SendReceiveCommand(MakeCommand(sMsgData, Setting.PaymentCmd), oResponse) Then
                Log.Write("SendOffLineTransactions:SendReceiveFailed")
                Return False
            End If

            oReceivedTags.MessagePut(oResponse.Data)

            iStatus = GetReceivedTag_Integer(eTag2Str(eTag.TransactionStatus))
            If iStatus = 0 Then
                Log.Write("Offline transactions send OK")
                If Setting.DebugMode Then Log.Write(oReceivedTags.DebugMessage)
            Else
                Log.Write("SendOffLineTransaction Failed")
                Log.Write(oReceivedTags.DebugMessage)
                Return False
            End If

            Return True
        Catch
            Log.AppError("SendOffLineTransactions")
            Return False
        Finally
            ClearTransactionData()
            oMux.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as SendOffLineTransactions with transaction type 8.
    ''' </summary>
    Private Function GetBankParameters() As Boolean
        Try
            If Not oMux.WaitOne(Setting.WaitMutexTimeout) Then
                Log.Write("GetBankParameters:WaitMutexTimeout")
                Return False
            End If

            Dim iStatus As Integer
            Dim oResponse As ManCommand = Nothing

            Dim oSendTagMsg As New BER_TLV

            oSendTagMsg.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(8))
            oSendTagMsg.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(1))
            oSendTagMsg.WriteTAG(eTag2Tag(eTag.CashierID), GeneralConvert.Int2Bytes(Setting.CashierNro))

            Dim sMsgData As Byte() = Nothing
            oSendTagMsg.MessageGet(sMsgData)
            If Setting.DebugMode Then Log.Write("GetBankParameters Tags" & vbCrLf & oSendTagMsg.DebugMessage)

            If Not SendReceiveCommand(MakeCommand(sMsgData, Setting.PaymentCmd), oResponse) Then
                Log.Write("GetBankParameters:SendReceiveFailed")
                Return False
            End If

            oReceivedTags.MessagePut(oResponse.Data)

            iStatus = GetReceivedTag_Integer(eTag2Str(eTag.TransactionStatus))
            If iStatus = 0 Then
                Log.Write("GetBankParameters OK")
                If Setting.DebugMode Then Log.Write(oReceivedTags.DebugMessage)
            Else
                Log.Write("GetBankParameters Failed")
                Log.Write(oReceivedTags.DebugMessage)
                Return False
            End If

            Return True
        Catch
            Log.AppError("GetBankParameters")
            Return False
        Finally
            ClearTransactionData()
            oMux.ReleaseMutex()
        End Try
    End Function

#End Region

    Private Function OpenResponse(sData As Byte()) As ManCommand
        Try
            ' Parses the reply with the same ACUFrame setting used to build requests.
            Dim oMan As New ManCommand
            oMan.ACUFrame = Setting.ACUFrame
            oMan.PacketSet(sData)
            ' Only NormalNew, Normal and NormalReplyBig replies are accepted. Any other type makes
            ' SendReceiveCommand return False.
            If (oMan.PacketType = ManCommand.ePacketType.NormalNew) Or (oMan.PacketType = ManCommand.ePacketType.Normal) Or (oMan.PacketType = ManCommand.ePacketType.NormalReplyBig) Then
                Return oMan
            Else
                Log.Write("Packet type not supported")
                Return Nothing
            End If
        Catch
            Log.AppError("OpenResponse")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The single path to the terminal: wraps the ManCommand packet in command 10 and redirects it
    ''' to TerminalAppId. Returns True only when the redirect status is 0 and the reply parses as a
    ''' supported packet; callers must still check the parsed reply's own Status.
    ''' </summary>
    Private Function SendReceiveCommand(ByVal oMan As ManCommand, ByRef oResponse As ManCommand) As Boolean
        Try
            ' Zero means no terminal has been chosen; nothing is sent.
            If Setting.TerminalAppId = 0 Then
                Log.Write("Terminal connection not registered")
                Return False
            End If

            Dim oRsp As IMTMSResponse

            RaiseEvent CommandRedirect(Setting.TerminalAppId, Me.ApplicationID, 0, New DALRADEXCommand(10, oMan.PacketGet), oRsp)

            If Setting.DebugMode Then Log.Debug("SendCommand status: " & oRsp.Status.ToString)
            If oRsp.Status = 0 Then
                ' Counted as sent even if the reply then fails to parse, in which case the failure
                ' counter rises as well.
                oStats.SendReceiveCommand = oStats.SendReceiveCommand + 1
                oResponse = OpenResponse(oRsp.Data)

                If oResponse Is Nothing Then
                    oStats.SendReceiveCommandFailed = oStats.SendReceiveCommandFailed + 1
                End If

                Return Not oResponse Is Nothing
            End If

            oStats.SendReceiveCommandFailed = oStats.SendReceiveCommandFailed + 1
            Return False
        Catch
            Log.AppError("SendCommand")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a request packet with application type PaymentAppId, the given command number, the
    ''' data (Nothing for commands without payload) and the packet type from settings.
    ''' </summary>
    Private Function MakeCommand(sData() As Byte, iCmd As Integer) As ManCommand
        Try
            Dim oCmd As New ManCommand
            oCmd.ACUFrame = Setting.ACUFrame
            oCmd.ApplicationType = Setting.PaymentAppId
            oCmd.Command = iCmd
            oCmd.Data = sData
            oCmd.PacketType = CType(Setting.PacketType, ManCommand.ePacketType)
            Return oCmd
        Catch
            Log.AppError("MakeCommand")
            Return Nothing
        End Try
    End Function

#Region "Return error"

    ''' <summary>
    ''' Builds the POS error reply: a status code from eMessage with its localized text, a customer
    ''' receipt built from the tags, and RetryStatus "1" for lock timeouts. It closes any open
    ''' receipt except after a lock timeout and answers status 0 at DALRADEX level, the error being
    ''' inside the XML.
    ''' </summary>
    Private Function ReturnFromError(ByVal eMessage As eMessages, ByVal oResp As IXmlMessage) As IMTMSResponse
        Try
            'Add statistics
            oStats.ReturnFromError = oStats.ReturnFromError + 1

            Log.Write("ReturnFromError: " & eMessage.ToString())
            ' With UseSpecifiedReturnCodeToPos, every code except these four is sent as
            ' CommandFailed ("28") while keeping the original text; SendReceiveFailed, for
            ' example, goes out as "28" with the SendReceiveFailed text.
            If Setting.UseSpecifiedReturnCodeToPos AndAlso Not (eMessage = eMessages.DoubleCheck OrElse eMessage = eMessages.Interrupted _
                                                                OrElse eMessage = eMessages.WaitEventTimeOut OrElse eMessage = eMessages.DALRADEXRestart) Then
                oResp.AddResponseStatus(CType(eMessages.CommandFailed, String), GetTextByEnum(eMessage))
                Log.Write("ErrorCode returned to POS changed to: " & CType(eMessages.CommandFailed, String) & " : " & eMessages.CommandFailed.ToString())
            Else
                ' CType of the enum to String gives its number, so DoubleCheck is sent as "17".
                oResp.AddResponseStatus((CType(eMessage, String)), GetTextByEnum(eMessage))
            End If

            ' The Interrupted text plus the reason is stored as StatusText in the received tags,
            ' so CreateReceipt prints it as the fault line when the transaction status is not 0.
            Dim sTmp As String = GetTextByEnum(eMessages.Interrupted) & vbNewLine & GetTextByEnum(eMessage)
            oReceivedTags.WriteTAG(eTag2Str(eTag.StatusText), GeneralConvert.String2Bytes(sTmp))

            'Add customer receipt from CreateReceipt
            oResp.SetAttributeValue("EftData", "CustomerReceipt", CreateReceipt(True))
            If eMessage = eMessages.MutexNotReleased Then oResp.SetAttributeValue("EftData", "RetryStatus", "1")
            Dim strCustMsg As String
            oResp.MessageGet(strCustMsg)
            Log.Write(oResp.DebugMessage)
            ' After a lock timeout the receipt is left alone because this request never held the
            ' terminal.
            If eMessage <> eMessages.MutexNotReleased Then ReceiptClose(False)

            Return New DALRADEXResponse(0, GeneralConvert.String2Bytes(strCustMsg))

        Catch
            Log.AppError("ReturnFromError")
            Return DALRADEXResponse.Status_FAILED
        End Try
    End Function

    'This must be used when BonusPayment is used separately and after that main transaction fails
    'there must be or there can be also difference in transaction result information
    'between bonus transaction information and this main transaction information
    Private Function ReturnFromErrorLoyalty(ByVal eMessage As eMessages, ByVal oResp As IXmlMessage) As IMTMSResponse
        ' Used once the payment itself was approved but a loyalty step failed: the POS gets status
        ' OK with the stored payment receipts, so the completed payment is not reported as failed.
        Try
            'Add statistics
            oStats.ReturnFromErrorLoyalty = oStats.ReturnFromErrorLoyalty + 1

            Log.Write("ReturnFromErrorLoyalty: " & eMessage.ToString())

            oReceivedTags.WriteTAG(eTag2Str(eTag.StatusText), GeneralConvert.String2Bytes("OK"))
            oResp.SetAttributeValue("EftData", "ControlReceipt", sCurrentControlReceipt)
            oResp.SetAttributeValue("EftData", "CustomerReceipt", sCurrentCustomerReceipt)
            oResp.AddResponseStatus("0", "OK")

            Dim strCustMsg As String
            oResp.MessageGet(strCustMsg)
            Log.Write(oResp.DebugMessage)

            If eMessage <> eMessages.MutexNotReleased Then ReceiptClose(False)

            Return New DALRADEXResponse(0, GeneralConvert.String2Bytes(strCustMsg))

        Catch
            Log.AppError("ReturnFromErrorLoyalty")
            Return DALRADEXResponse.Status_FAILED
        End Try
    End Function

#End Region

#Region "General support functions"
    ''' <summary>
    ''' Makes assembly version into short string form. This format is compared to the version in language file
    ''' </summary>
    ''' <returns>Assemply version string</returns>
    ''' <remarks></remarks>
    Private Function GetAssemplyVersion() As String
        Try
            Dim s As String = Mid(System.Reflection.Assembly.GetExecutingAssembly.FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly.FullName, "Version=") + 8, 3) & "0"
            Return Replace(s, ".", "")
        Catch
            Log.AppError("GetAssemplyVersion")
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Falls back to the enum name, such as "Yes", when no texts are loaded or the ID is missing,
    ''' so dialogs always get some text; "" on error.
    ''' </summary>
    Private Function GetTextByEnum(ByVal eMsg As eMessages) As String
        Try
            Dim oMsg As Message

            oMsg = GetMessageByID(eMsg)
            If oMsg Is Nothing Then Return eMsg.ToString()

            Return oMsg.Value
        Catch
            Log.AppError("GetTextByEnum")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Linear search of the loaded messages; the first message with a matching ID wins, and a miss
    ''' is logged.
    ''' </summary>
    Private Function GetMessageByID(ByVal ID As Integer) As Message
        Try
            If arrMessages Is Nothing Then Return Nothing

            For Each oTmp As Message In arrMessages
                If ID = oTmp.ID Then Return oTmp
            Next

            Log.Write("Message ID " & CType(ID, String) & " not found.")
            Return Nothing
        Catch
            Log.AppError("GetMessageByID")
        End Try
    End Function

#End Region

#Region "EFT tag convet"

    ''' <summary>
    ''' Convert int value what represets tag header to bytes
    ''' </summary>
    ''' <param name="iTag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function eTag2Tag(iTag As Integer) As Byte()
        ' Emits the fewest big-endian bytes that hold the value: up to &HFF one byte, up to &HFFFF
        ' two, up to &HFFFFFF three, above that four. Example: &H9F04 gives 9F 04.
        Try
            Dim i As Integer
            Dim iLen As Integer = 0
            If iTag > &HFFFFFF Then
                iLen = 3
            ElseIf iTag > &HFFFF Then
                iLen = 2
            ElseIf iTag > &HFF Then
                iLen = 1
            End If
            Dim arrTmp(iLen) As Byte

            ' Fills from the last byte backwards, taking the low byte and shifting right by 8 each
            ' round.
            For i = arrTmp.GetUpperBound(0) To 0 Step -1
                arrTmp(i) = CType(iTag Mod 256, Byte)
                iTag = iTag \ 256
            Next
            Return arrTmp
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Conver tag from int value to hex string form
    ''' </summary>
    ''' <param name="iTag">Tag being converted</param>
    ''' <returns>Tag in hex string form</returns>
    Public Shared Function eTag2Str(iTag As Integer) As String

        ' Hex text of the tag bytes, the form ReadTAG and the GetReceivedTag helpers look tags up
        ' by; &H9F9907 becomes the hex of 9F 99 07.
        Return GeneralConvert.Bytes2Hex(eTag2Tag(iTag))
    End Function

#End Region

#Region "Receipt special handling"

    ''' <summary>
    ''' Checks the EFT_SHOW_GUI PosData attributes and writes the matching request tags into
    ''' oSentTags. It also saves sTransactionType, iReceiptID, sPosSequenceNumber and bRetry for
    ''' later steps. Other commands return True without tags; any invalid field returns False, which
    ''' the caller answers as XMLFailed.
    ''' </summary>
    Private Function ReadSentTags(ByVal oMsg As IXmlMessage) As Boolean
        Try
            If oMsg Is Nothing Then Return False

            Dim sAmount As String
            Dim sAuthCode As String
            Dim sCashBack As String
            Dim sNoCredit As String
            Dim sPosId As String
            Dim sReceiptId As String
            Dim sRetryFlag As String
            Dim sTrCode As String
            Dim sTrData As String

            '-------- Read sent Tags from XML ------------
            Select Case (oMsg.Cmd)
                Case XmlMessage.eCommand.EFT_SHOW_GUI
                    sPosId = oMsg.GetAttributeValue("PosData", "PosId")
                    sReceiptId = oMsg.GetAttributeValue("PosData", "ReceiptId")
                    sAmount = oMsg.GetAttributeValue("PosData", "Amount")
                    sCashBack = oMsg.GetAttributeValue("PosData", "CashBack")
                    sRetryFlag = oMsg.GetAttributeValue("PosData", "RetryFlag")
                    sTrCode = oMsg.GetAttributeValue("PosData", "TransactionCode")
                    sTrData = oMsg.GetAttributeValue("PosData", "TransactionData")
                    sAuthCode = oMsg.GetAttributeValue("PosData", "AuthCode")

                    sTransactionType = sTrCode
                    sPosSequenceNumber = oMsg.GetAttributeValue("xLiteRq", "PosSequenceNumber")

                    sNoCredit = oMsg.GetAttributeValue("PosData", "NoCredit")
                Case Else
                    'There could be functions that does not have anything to do with card operation, eg show a dialog
                    Return True
            End Select

            ' TransactionCode must be numeric; numeric codes without a case below are refused
            ' there.
            If Not IsNumeric(sTrCode) Then
                Log.Write("Failed to read transaction type: " & sTrCode)
                Return False
            End If

            If Setting.MobileInfra AndAlso Not IsNumeric(sPosId) Then
                Log.Write("Failed to read posid(Not Numeric) : " & sPosId)
                Return False
            End If

            'if transaction type is Resend last transaction, receiptId is not required
            If Not sTrCode = "14" Then
                ' Needed for every code except resend-last.
                If Not IsNumeric(sReceiptId) Then
                    Log.Write("Receipt Id not numeric: " & sReceiptId)
                    Return False
                Else
                    iReceiptID = CInt(sReceiptId) 'Store
                End If
            End If

            'Amount is needed in all other transactions but loyalty info and resend last transaction
            If Not sTrCode = "10" AndAlso Not sTrCode = "14" Then
                ' Amount must be numeric and not "0" for every code except 10 and 14.
                If sAmount = "0" OrElse Not IsNumeric(sAmount) Then
                    Log.Write("Failed to read amount: " & sAmount)
                    Return False
                End If
            End If

            If sTrCode = "4" AndAlso Not IsNumeric(sCashBack) Then
                Log.Write("Failed to read CashBack amount: " & sCashBack)
                Return False
            End If

            'If receipt ID is bigger than 6 digit it is not sent
            'Implecit format is Hex
            If Not Setting.UseExtensions Then
                ' IDs longer than six characters send no ArchiveID at all, and the request goes
                ' on.
                If sReceiptId.Length > 6 Then
                    Log.Write("ReceiptId too long")
                Else
                    oSentTags.WriteTAG(eTag2Tag(eTag.ArchiveID), GeneralConvert.Hex2Bytes(GeneralConvert.TeeAlkuNolla(sReceiptId, 6)))
                End If
            Else
                'Implecit format is Integer
                If sTrCode = "0" Or sTrCode = "1" Or sTrCode = "4" Or sTrCode = "300" Or sTrCode = "301" Or sTrCode = "10" Then
                    oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptReference), GeneralConvert.Int2Bytes(CType(sReceiptId, Integer)))
                End If

                oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptPrinting), GeneralConvert.Byte2Bytes(Setting.ReceiptPrinting))
            End If

            'Send amount
            If Not sTrCode = "10" AndAlso Not sTrCode = "14" Then
                ' The amount goes as a four-byte integer in AmountAuthorized.
                oSentTags.WriteTAG(eTag2Tag(eTag.AmountAuthorized), GeneralConvert.Int2Bytes(CType(sAmount, Integer)))
            End If

            ' Maps the POS code to the terminal transaction type, for example refund 1 becomes 5
            ' and pre-authorization 400 becomes 15.
            Select Case sTrCode
                Case "0"    'Normal Purchase
                    sTransactionTypeName = "PURCHASE"
                    oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(0))

                Case "1"    'Refund
                    sTransactionTypeName = "REFUND"
                    oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(5))

                    ' A refund refers to the receipt being refunded: as CancellationId without
                    ' extensions, as CancelReceiptReference with them.
                    If Not Setting.UseExtensions Then
                        If sReceiptId.Length <= 6 Then oSentTags.WriteTAG(eTag2Tag(eTag.CancellationId), GeneralConvert.Hex2Bytes(GeneralConvert.TeeAlkuNolla(sReceiptId, 6)))
                    Else
                        oSentTags.WriteTAG(eTag2Tag(eTag.CancelReceiptReference), GeneralConvert.Int2Bytes(CType(sReceiptId, Integer)))
                    End If

                    'transaction data for Refund does not exist if all is not readed from posterminal
                    If sTrData <> "" Then oSentTags.WriteTAG(eTag2Tag(eTag.TransactionData), GeneralConvert.Hex2Bytes(sTrData))

                Case "4"    'CashBack
                    sTransactionTypeName = "CASHBACK"
                    oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(3))
                    oSentTags.WriteTAG(eTag2Tag(eTag.AmountOther), GeneralConvert.Int2Bytes(CType(sCashBack, Integer)))

                Case "10"   'Loyalty info
                    sTransactionTypeName = "LOYALTY INFO"
                    oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(21))

                Case "14"   'Resend last transaction response
                    sTransactionTypeName = "RESEND LAST TRANSACTION RESPONSE"

                    oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(14))

                Case "300"  'Quasi cash 
                    sTransactionTypeName = "QUASI-CASH"
                    oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(19))

                Case "301"  'Game winning credit
                    sTransactionTypeName = "GAME WINNING CREDIT"
                    oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(20))

                Case "400"  'Normal Auth/PreAuth/Reservation
                    sTransactionTypeName = "PRE-AUTH"
                    oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(15))
                    ' The authorization family (400 to 403) asks the terminal to store transaction
                    ' data.
                    oSentTags.WriteTAG(eTag2Tag(eTag.TransactionDataStorageOption), GeneralConvert.Byte2Bytes(1))
                Case "401"  'Auth/PreAuth/Reservation Reversal
                    sTransactionTypeName = "AUTHORIZATION REVERSAL"
                    oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(2))
                    If Not sAuthCode = "" Then oSentTags.WriteTAG(eTag2Tag(eTag.AuthCode), GeneralConvert.String2Bytes(sAuthCode))
                    oSentTags.WriteTAG(eTag2Tag(eTag.TransactionDataStorageOption), GeneralConvert.Byte2Bytes(1))
                    oSentTags.WriteTAG(eTag2Tag(eTag.TransactionData), GeneralConvert.Hex2Bytes(sTrData))

                Case "402" 'Top-up Authorization
                    sTransactionTypeName = "TOP-UP AUTHORIZATION"
                    oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(18))
                    oSentTags.WriteTAG(eTag2Tag(eTag.TransactionDataStorageOption), GeneralConvert.Byte2Bytes(1))
                    oSentTags.WriteTAG(eTag2Tag(eTag.TransactionData), GeneralConvert.Hex2Bytes(sTrData))

                Case "403" 'Sale Completion
                    sTransactionTypeName = "SALE COMPLETION"
                    ' Sale completion needs the transaction data from the earlier authorization
                    ' and is refused without it.
                    If sTrData = "" Then
                        Log.Write("Transaction data missing. Sale completion not possible.")
                        Return False
                    Else
                        oSentTags.WriteTAG(eTag2Tag(eTag.TransactionType), GeneralConvert.Byte2Bytes(16))
                        oSentTags.WriteTAG(eTag2Tag(eTag.TransactionDataStorageOption), GeneralConvert.Byte2Bytes(1))
                        oSentTags.WriteTAG(eTag2Tag(eTag.TransactionData), GeneralConvert.Hex2Bytes(sTrData))
                    End If

                Case Else
                    Log.Write("Unsupported transaction type")
                    Return False
            End Select

            'SEND COMPACT RECEIPT (TEXT FORMATING IS REMOVED FROM RECEIPT)
            If Setting.CompactReceipt Then
                oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(3))
            Else
                oSentTags.WriteTAG(eTag2Tag(eTag.ReceiptDataInResponse), GeneralConvert.Byte2Bytes(5))
            End If

            If Not Setting.UseExtensions Then
                'Cashier number is for accounting
                oSentTags.WriteTAG(eTag2Tag(eTag.CashierID), GeneralConvert.Int2Bytes(Setting.CashierNro))
            End If

            ' Set here, before HandleDoubleCheck reads it, so a retried request skips the double
            ' check.
            If sRetryFlag = "1" Then
                bRetry = True
                oSentTags.WriteTAG(eTag2Tag(eTag.RetryFlag), GeneralConvert.Byte2Bytes(1))
            Else
                bRetry = False
                oSentTags.WriteTAG(eTag2Tag(eTag.RetryFlag), GeneralConvert.Byte2Bytes(0))
            End If

            ' NoCredit is sent in every request, as 1 only for the exact text "1".
            If sNoCredit = "1" Then
                oSentTags.WriteTAG(eTag2Tag(eTag.NoCredit), GeneralConvert.Byte2Bytes(1))
            Else
                oSentTags.WriteTAG(eTag2Tag(eTag.NoCredit), GeneralConvert.Byte2Bytes(0))
            End If

            Return True
        Catch
            Log.AppError("ReadSentTags")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills an EFT_ACK_EFT_TRX response from oReceivedTags: amounts, card data, archive reference,
    ''' retry status, CVM, notice flags, transaction data, receipts and the final status. Loyalty
    ''' info (10) and resend-last (14) get special values. On approval it records the transaction
    ''' for HandleDoubleCheck; otherwise it sets bCancelTransaction, shows the terminal's status
    ''' text and answers NotApproved (29).
    ''' </summary>
    Private Function ReadReceivedTags(ByVal oMsg As IXmlMessage, ByRef bSignature As Boolean, ByRef bCheckPerson As Boolean, IsBonus As Boolean, ByVal sTrCode As String) As Boolean
        Try
            Dim bRawData() As Byte
            If oMsg Is Nothing Then Return False

            '-------- Read received Tags from POS terminal and write to XML if needed ------------
            bSignature = False
            bCheckPerson = False
            Select Case oMsg.Cmd
                Case XmlMessage.eCommand.EFT_ACK_EFT_TRX
                    oMsg.SetAttributeValue("xLiteRs", "PosSeqNumber", sPosSequenceNumber)
                    '-------- Optional tags (tips, surcharge) ------------

                    Dim TipAmount As Integer = GetReceivedTag_Integer(eTag2Str(eTag.TipAmount))
                    Dim Surcharge As Integer = GetReceivedTag_Integer(eTag2Str(eTag.SurchargeAmount))
                    Dim Amount As Integer = GetReceivedTag_Integer(eTag2Str(eTag.AmountAuthorized))

                    If TipAmount > 0 Then
                        Amount = Amount + TipAmount
                    End If
                    If Surcharge > 0 Then
                        Amount = Amount + Surcharge
                    End If

                    oMsg.SetAttributeValue("EftData", "Amount", Amount.ToString)

                    If TipAmount > 0 Then
                        oMsg.SetAttributeValue("EftData", "Tip", TipAmount.ToString)
                    End If

                    If Surcharge > 0 Then
                        oMsg.SetAttributeValue("EftData", "Surcharge", Surcharge.ToString)
                    End If

                    oMsg.SetAttributeValue("EftData", "CashBack", GetReceivedTag_Integer(eTag2Str(eTag.AmountOther)).ToString)
                    oMsg.SetAttributeValue("EftData", "EFTId", Setting.MTMSID.ToString)

                    '-------- If Received loyalty then get loyalty card number else card number ------------

                    If sTrCode = "10" Then
                        ' For loyalty info the card number is the BAN of the first stored loyalty
                        ' card.
                        oMsg.SetAttributeValue("EftData", "CardNumber", LoyaltyCards(1, 0))
                    ElseIf GetReceivedTag(eTag2Str(eTag.Pan), bRawData, True) Then
                        oMsg.SetAttributeValue("EftData", "CardNumber", GeneralConvert.Bytes2String(bRawData))
                    End If

                    'Set Card expirating time
                    oMsg.SetAttributeValue("EftData", "CardValid", "")
                    Dim sTmpHex As String = GetReceivedTag_Hex(eTag2Str(eTag.CardValid))
                    If sTmpHex <> "" Then
                        ' Only the first four hex digits of CardValid are kept.
                        oMsg.SetAttributeValue("EftData", "CardValid", Left(sTmpHex, 4))
                    End If

                    oMsg.SetAttributeValue("EftData", "AID_Version", "-")

                    '-------- Set Transaction payment method (payment card or loyalty card) ------------
                    If sTrCode = "10" Then
                        'CardName
                        oMsg.SetAttributeValue("EftData", "CardName", LoyaltyCards(2, 0))

                        oMsg.SetAttributeValue("EftData", "UsageIsPayment", "0")
                    ElseIf sTrCode = "14" Then
                        oMsg.SetAttributeValue("EftData", "UsageIsPayment", "2")

                    Else
                        If GetReceivedTag(eTag2Str(eTag.PaymentApplicationName), bRawData, True) Then
                            'CardName
                            oMsg.SetAttributeValue("EftData", "CardName", GeneralConvert.EFT2Str(GeneralConvert.Bytes2String(bRawData)))
                        End If
                        oMsg.SetAttributeValue("EftData", "UsageIsPayment", "1")
                    End If

                    oMsg.SetAttributeValue("EftData", "UsageMethodName", "") 'Tx type string
                    oMsg.SetAttributeValue("EftData", "BranchCode", "")
                    oMsg.SetAttributeValue("EftData", "AppCrypt", "")

                    If GetReceivedTag(eTag2Str(eTag.AuthCode), bRawData) Then
                        oMsg.SetAttributeValue("EftData", "AuthCode", GeneralConvert.Bytes2String(bRawData))
                    End If

                    'Set Issuer Online/Offline indicator
                    Dim sOnlineIndicator As String = GetReceivedTag_Hex(eTag2Str(eTag.UsageMethod))

                    'Set Cardholder identification method
                    Dim sCardReadingMethod As String = GetReceivedTag_String(eTag2Str(eTag.IdMethod), False)

                    'Set transaction result (approved or not)
                    Dim iReceiptStatus As Integer = GetReceivedTag_Integer(eTag2Str(eTag.TransactionStatus))

                    'Set Transaction Data
                    Dim sTrData As String = GetReceivedTag_Hex(eTag2Str(eTag.TransactionData))

                    'Set Flag indicating can this session be retried
                    Dim sFinancialStatus As String = GetReceivedTag_Hex(eTag2Str(eTag.FinancialStatus))

                    ' ArchiveRef joins the date hex, time hex, archive ID hex and terminal ID, in
                    ' that order.
                    If Not sTrCode = "10" Then
                        'Archive id
                        Dim sReceiptId As String = GetReceivedTag_Hex(eTag2Str(eTag.ArchiveID))

                        'Transaction date
                        Dim sTrDate As String = GetReceivedTag_Hex(eTag2Str(eTag.TransactionDate))

                        'Transaction time
                        Dim sTrTime As String = GetReceivedTag_Hex(eTag2Str(eTag.TransactionTime))

                        'Terminal id padded to 8 characters
                        Dim sTransactionNumber As String = GetReceivedTag_String(eTag2Str(eTag.TerminalID), True)
                        sTransactionNumber = GeneralConvert.TeeAlkuNolla(sTransactionNumber, 8)

                        oMsg.SetAttributeValue("EftData", "ArchiveRef", sTrDate & sTrTime & sReceiptId & sTransactionNumber)

                    End If

                    ' FinancialStatus also decides bLoyaltyRefund, which lets a refund run the
                    ' after-payment loyalty step: 01 and 81 allow it, 82, 83 and any other value
                    ' don't; 81, 82 and 83 tell the POS the session may be retried.
                    Select Case sFinancialStatus
                        Case "01"
                            oMsg.SetAttributeValue("EftData", "RetryStatus", "0")
                            bLoyaltyRefund = True
                        Case "81"
                            oMsg.SetAttributeValue("EftData", "RetryStatus", "1")
                            bLoyaltyRefund = True
                        Case "82", "83"
                            oMsg.SetAttributeValue("EftData", "RetryStatus", "1")
                            bLoyaltyRefund = False
                        Case Else
                            oMsg.SetAttributeValue("EftData", "RetryStatus", "0")
                            bLoyaltyRefund = False
                    End Select

                    ' UsageMethod "5" only for hex 02; everything else, a missing tag included,
                    ' gives "3".
                    Select Case sOnlineIndicator
                        Case "01"
                            oMsg.SetAttributeValue("EftData", "UsageMethod", "3")
                        Case "02"
                            oMsg.SetAttributeValue("EftData", "UsageMethod", "5")
                        Case Else
                            oMsg.SetAttributeValue("EftData", "UsageMethod", "3")
                    End Select

                    'Get Transaction type information from sent tag. This information is needed to decide if signature is needed
                    Dim iSentTrType As Integer = -1
                    ' First byte of the TransactionType actually sent, such as 16 for sale
                    ' completion.
                    If oSentTags.ReadTAG(eTag2Str(eTag.TransactionType), bRawData) Then iSentTrType = bRawData(0)

                    'Select Cardholder Validation method
                    'A = PIN verification performed
                    '/ = No verification
                    'Other values = signature
                    Select Case sCardReadingMethod
                        Case "A", "a"
                            oMsg.SetAttributeValue("EftData", "CVM", GetTextByEnum(eMessages.LiteMsgPin))
                        Case "/"
                            oMsg.SetAttributeValue("EftData", "CVM", GetTextByEnum(eMessages.LiteMsgNoCVM))
                        Case Else
                            oMsg.SetAttributeValue("EftData", "CVM", GetTextByEnum(eMessages.LiteMsgSign))
                    End Select

                    'Signature and check person are needed only for approved transactions without PIN or no verification
                    If UCase(sCardReadingMethod) <> "A" AndAlso sCardReadingMethod <> "/" AndAlso iReceiptStatus = 0 AndAlso sTrCode <> "10" AndAlso sTrCode <> "14" Then
                        ' Types 16 (sale completion) and 18 (top-up) still enable both attributes
                        ' but raise no signature notice.
                        oMsg.SetAttributeValue("EftData", "EnableCheckPerson", "Yes")
                        oMsg.SetAttributeValue("EftData", "EnableSignature", "Yes")

                        'This is cardholder validation method info 
                        If iSentTrType = 16 Or iSentTrType = 18 Then bSignature = False Else bSignature = True
                    Else
                        oMsg.SetAttributeValue("EftData", "EnableCheckPerson", "No")
                        oMsg.SetAttributeValue("EftData", "EnableSignature", "No")
                    End If

                    'Set tag 'Identity check information
                    Select Case GetReceivedTag_Hex(eTag2Str(eTag.IdentityCheck))
                        ' Only hex 01 asks for an identity check; it can be set even when no
                        ' signature is needed.
                        Case "01"
                            bCheckPerson = True
                    End Select

                    'SET Transaction Data
                    If Setting.TransactionData Then
                        ' With TransactionData on, the attribute is present in every reply, empty
                        ' when the terminal sent none.
                        If sTrData <> "" Then
                            oMsg.SetAttributeValue("EftData", "TransactionData", sTrData)
                            Log.Debug("TransactionData Added")
                        Else
                            oMsg.SetAttributeValue("EftData", "TransactionData", "")
                        End If
                    End If

                    ' Loyalty info and resend-last clear both notice flags, overriding what was
                    ' set above.
                    If sTrCode = "10" Then 'Loyalty info
                        bSignature = False
                        bCheckPerson = False

                        oMsg.SetAttributeValue("EftData", "UsageMethod", "10") 'Transaction Method Name
                        oMsg.SetAttributeValue("EftData", "CVM", GetTextByEnum(eMessages.LiteMsgNoCVM))
                        oMsg.SetAttributeValue("EftData", "AdditionalInfo", LoyaltyCards(3, 0))
                        oMsg.SetAttributeValue("EftData", "VelveroFileID", LoyaltyCards(0, 0))
                    ElseIf sTrCode = "14" Then ' resend last
                        bSignature = False
                        bCheckPerson = False
                        oMsg.SetAttributeValue("EftData", "UsageMethod", "")
                        oMsg.SetAttributeValue("EftData", "CVM", GetTextByEnum(eMessages.LiteMsgNoCVM))

                    Else

                        ' IssuerId is read as a two-byte short; a missing or wrong-size tag gives
                        ' "-1".
                        oMsg.SetAttributeValue("EftData", "VelveroFileID", CStr(CInt(GetReceivedTag_Short(eTag2Str(eTag.IssuerId)))))

                    End If

                    '-------- Handle control and customer receipts if exists ------------
                    If Setting.CustomerReceipt = 0 Then
                        ' CustomerReceipt 0 means build the receipt locally from the tags.
                        oMsg.SetAttributeValue("EftData", "CustomerReceipt", CreateReceipt(True))
                    ElseIf GetReceivedTag(eTag2Str(Setting.CustomerReceipt), bRawData, True, True) Then
                        Dim sCustomerReceipt As String = GeneralConvert.Bytes2String(bRawData)

                        'convert string and remove disabled characters
                        sCustomerReceipt = EFT2StrCountryCode(sCustomerReceipt)

                        ' Stored before HandleReceipt formats the local copy, so later bonus and
                        ' error replies reuse the unformatted text and format it themselves.
                        sCurrentCustomerReceipt = sCustomerReceipt
                        HandleReceipt(sCustomerReceipt)

                        ' After a bonus, receipts go to the POS here only for refunds (code "1");
                        ' otherwise the loyalty step supplies them.
                        If Not bBonusReceived Or sTransactionType = "1" Then
                            oMsg.SetAttributeValue("EftData", "CustomerReceipt", sCustomerReceipt)
                        End If
                    End If

                    '-------- Set returned errors and OK value ------------
                    Select Case iReceiptStatus
                        Case 0
                            ' The last approved amount is taken from what was sent, not from the
                            ' reply.
                            iLastAmount = oSentTags.ReadTAG_Integer(eTag2Str(eTag.AmountAuthorized))
                            ' Bonus replies do not change the last type.
                            If Not IsBonus Then iLastType = CType(sTransactionType, Integer)

                            If Setting.UseExtensions Then
                                iLastReceipt = iReceiptID
                            Else
                                Try
                                    ' The three ArchiveID bytes go after a zero byte and their hex
                                    ' text is read as a number: ReceiptId "1234" was sent as 00 12
                                    ' 34, giving "00001234" and 1234, which matches the next
                                    ' request's ReceiptId in HandleDoubleCheck.
                                    Dim aTmpSent() As Byte = {0, 0, 0, 0}
                                    'Merge two receipt number parts together ReceiptNumber and CashierId
                                    Array.Copy(oSentTags.ReadTAG_Bytes(eTag2Str(eTag.ArchiveID)), 0, aTmpSent, 1, 3)
                                    iLastReceipt = CInt(GeneralConvert.Bytes2Hex(aTmpSent))
                                Catch
                                    'Receipt nbr is not integer value
                                    Log.Error("Failed to store last receipt")
                                End Try
                            End If

                            oStats.TransactionOK = oStats.TransactionOK + 1

                            If Setting.ControlReceipt = 0 Then
                                oMsg.SetAttributeValue("EftData", "ControlReceipt", CreateReceipt(False))
                            ElseIf GetReceivedTag(eTag2Str(Setting.ControlReceipt), bRawData, True, True) Then
                                Dim sControllReceipt As String = GeneralConvert.Bytes2String(bRawData)

                                'convert string
                                sControllReceipt = EFT2StrCountryCode(sControllReceipt)

                                sCurrentControlReceipt = sControllReceipt

                                'Remove disabled 
                                HandleReceipt(sControllReceipt)

                                'Print receipt in normal transaction condition only

                                If Not bBonusReceived Or sTransactionType = "1" Then
                                    oMsg.SetAttributeValue("EftData", "ControlReceipt", sControllReceipt)
                                End If
                            End If

                            oMsg.AddResponseStatus("0", "OK")

                        Case Else ' Transaction errors
                            ' Marks the transaction cancelled, which keeps the after-payment
                            ' loyalty step from running for a declined payment.
                            bCancelTransaction = True 'Use this if Command5006 is not used during Payment.

                            oStats.TransactionFailed = oStats.TransactionFailed + 1

                            Dim sStatus As String
                            sStatus = EFT2StrCountryCode(GetReceivedTag_String(eTag2Str(eTag.StatusText), False))
                            ' The terminal's status text is shown to the user and sent to the POS;
                            ' an empty or "OK" text is replaced by Interrupted without a dialog.
                            If sStatus = "" OrElse sStatus = "OK" Then
                                sStatus = GetTextByEnum(eMessages.Interrupted)
                            Else
                                SetDisplayTextAndWait(sStatus)
                            End If
                            oMsg.AddResponseStatus((CType(eMessages.NotApproved, String)), sStatus)
                    End Select
                Case Else
                    'Nothing to handle
            End Select
            Return True
        Catch
            Log.AppError("ReadReceivedTags")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Three modes. With GetCurrentReceiptTexts the stored payment receipts are returned. With
    ''' IsCashBonus the loyalty reply alone fills amount, card data and receipts and the status is
    ''' OK. Otherwise an approved bonus reply is appended to the stored payment receipts, and a
    ''' declined one returns False with just the payment receipts.
    ''' </summary>
    Private Function ReadReceivedTagsBonus(ByVal oMsg As IXmlMessage, ByVal GetCurrentReceiptTexts As Boolean, ByVal IsCashBonus As Boolean) As Boolean
        'If GetCurrentReceiptTexts true then CurrentReceipt texts are set to original message that normal transaction is going on 
        Try
            Dim bRawData() As Byte
            If oMsg Is Nothing Then Return False

            '-------- Read received Tags from POS terminsl and write to XML if needed ------------

            Select Case oMsg.Cmd
                Case XmlMessage.eCommand.EFT_ACK_EFT_TRX

                    If GetCurrentReceiptTexts Then
                        ' Formats the stored receipts in place before returning them.
                        HandleReceipt(sCurrentControlReceipt)
                        HandleReceipt(sCurrentCustomerReceipt)
                        oMsg.SetAttributeValue("EftData", "ControlReceipt", sCurrentControlReceipt)
                        oMsg.SetAttributeValue("EftData", "CustomerReceipt", sCurrentCustomerReceipt)

                        Return True
                    End If

                    If IsCashBonus Then
                        ' The cash-bonus amount is the amount the POS sent.
                        oMsg.SetAttributeValue("EftData", "Amount", CType(oSentTags.ReadTAG_Integer(eTag2Str(eTag.AmountAuthorized)), String))
                        oMsg.SetAttributeValue("EftData", "VelveroFileID", LoyaltyCards(0, 0))
                        oMsg.SetAttributeValue("EftData", "UsageMethod", "10")
                        oMsg.SetAttributeValue("EftData", "UsageIsPayment", "0")
                        oMsg.SetAttributeValue("EftData", "EFTId", CType(Setting.MTMSID, String))
                        oMsg.SetAttributeValue("EftData", "CardNumber", LoyaltyCards(1, 0))
                        oMsg.SetAttributeValue("EftData", "CardName", LoyaltyCards(2, 0))
                        oMsg.SetAttributeValue("EftData", "UsageMethodName", LoyaltyCards(2, 0))

                        Dim sControlReceipt As String
                        ' Here the control receipt is read as null-terminated outright, without
                        ' checking its last byte.
                        If GetReceivedTag(eTag2Str(Setting.ControlReceipt), bRawData, True) Then
                            sControlReceipt = GeneralConvert.Bytes2String(bRawData)

                            'convert string and remove disabled characters
                            sControlReceipt = EFT2StrCountryCode(sControlReceipt)

                            HandleReceipt(sControlReceipt)
                            oMsg.SetAttributeValue("EftData", "ControlReceipt", sControlReceipt)
                        End If

                        Dim sCustomerReceipt As String
                        If GetReceivedTag(eTag2Str(Setting.CustomerReceipt), bRawData, True, True) Then
                            sCustomerReceipt = GeneralConvert.Bytes2String(bRawData)

                            'convert string and remove disabled characters
                            sCustomerReceipt = EFT2StrCountryCode(sCustomerReceipt)

                            HandleReceipt(sCustomerReceipt)
                            oMsg.SetAttributeValue("EftData", "CustomerReceipt", sCustomerReceipt)
                        End If

                        oMsg.AddResponseStatus("0", "OK")
                        Return True
                    Else
                        Dim iReceiptStatus As Integer
                        iReceiptStatus = GetReceivedTag_Integer((eTag2Str(eTag.TransactionStatus)))

                        If iReceiptStatus <> 0 Then
                            HandleReceipt(sCurrentControlReceipt)
                            HandleReceipt(sCurrentCustomerReceipt)
                            oMsg.SetAttributeValue("EftData", "ControlReceipt", sCurrentControlReceipt)
                            oMsg.SetAttributeValue("EftData", "CustomerReceipt", sCurrentCustomerReceipt)

                            ' If Receiptstatus is NOT approved
                            Return False
                        Else ' If receipStatus is Approved
                            Dim sReceiptData As String

                            If GetReceivedTag(eTag2Str(Setting.ControlReceipt), bRawData, True, True) Then
                                sReceiptData = GeneralConvert.Bytes2String(bRawData)

                                'convert string and remove disabled characters
                                sReceiptData = EFT2StrCountryCode(sReceiptData)
                                ' Payment receipt first, then CRLF, then the bonus receipt.
                                sReceiptData = sCurrentControlReceipt & vbCrLf & sReceiptData
                                HandleReceipt(sReceiptData)
                                oMsg.SetAttributeValue("EftData", "ControlReceipt", sReceiptData)
                            Else
                                oMsg.SetAttributeValue("EftData", "ControlReceipt", sCurrentControlReceipt)
                            End If

                            If GetReceivedTag(eTag2Str(Setting.CustomerReceipt), bRawData, True, True) Then
                                sReceiptData = GeneralConvert.Bytes2String(bRawData)

                                'convert string and remove disabled characters
                                sReceiptData = EFT2StrCountryCode(sReceiptData)

                                sReceiptData = sCurrentCustomerReceipt & vbCrLf & sReceiptData
                                HandleReceipt(sReceiptData)
                                oMsg.SetAttributeValue("EftData", "CustomerReceipt", sReceiptData)
                            Else
                                oMsg.SetAttributeValue("EftData", "CustomerReceipt", sCurrentCustomerReceipt)
                            End If

                        End If
                    End If

                Case Else
                    'Nothing to handle
            End Select
            Return True
        Catch
            Log.AppError("ReadReceivedTagsBonus")
            Return False
        End Try
    End Function

    'Function used to read received tag bytes
    Private Function GetReceivedTag(ByVal sTAG As String, ByRef sBytes As Byte(), Optional ByVal bNullTerminated As Boolean = False, Optional ByVal bCheckIfNullTerminated As Boolean = False) As Boolean
        ' Looks up a hex tag name in oReceivedTags. bCheckIfNullTerminated decides null handling
        ' from the last byte and overrides bNullTerminated; with null handling the data is cut
        ' where BytesFind locates the zero byte, and an empty result returns False.
        Try
            'Lets not try to send is sTag null or too short
            If sTAG Is Nothing Then Return False
            ' Tag names shorter than two hex digits are refused.
            If sTAG.Length < 2 Then Return False

            If oReceivedTags.ReadTAG(sTAG, sBytes) Then
                'If bCheckIfNullTerminated is true, null termination is checked from the last byte
                If bCheckIfNullTerminated Then
                    If sBytes(sBytes.Length - 1) = 0 Then
                        bNullTerminated = True
                    Else
                        bNullTerminated = False
                    End If
                End If

                If bNullTerminated Then
                    'Cut the data at the terminating null
                    Dim arrEnd() As Byte = {0}
                    sBytes = GeneralConvert.BytesCut(sBytes, GeneralConvert.BytesFind(sBytes, arrEnd))
                    If sBytes Is Nothing OrElse sBytes.Length < 1 Then Return False
                    Return True
                End If
                Return True
            End If

            Return False
        Catch
            Log.AppError("GetReceivedTag")
            Return False

        End Try
    End Function

    'Function used to read strind from received tags 
    Private Function GetReceivedTag_String(ByVal sTAG As String, Optional ByVal bNullTerminated As Boolean = False) As String
        ' Returns "" when the tag is missing.
        Try
            Dim buff() As Byte
            'Lets not try to send is sTag null or too short
            If sTAG Is Nothing Then Return False
            If sTAG.Length < 2 Then Return False

            If GetReceivedTag(sTAG, buff, bNullTerminated) Then
                Return GeneralConvert.Bytes2String(buff)

            End If

            Return ""
        Catch
            Log.AppError("GetReceivedTag_String")
            Return ""

        End Try
    End Function

    'Function used to read integer from received tags
    Private Function GetReceivedTag_Integer(ByVal sTAG As String) As Integer
        ' Returns 0 for a bad tag name and -1 when the tag is missing or not exactly four bytes;
        ' callers treat -1 as absent, so a missing TransactionStatus reads as not approved.
        Try
            Dim buff() As Byte

            'Lets not try to send is sTag null or too short
            If sTAG Is Nothing Then Return 0
            If sTAG.Length < 2 Then Return 0

            If GetReceivedTag(sTAG, buff) Then
                If buff Is Nothing OrElse buff.Length <> 4 Then Return -1
                Return GeneralConvert.Bytes2Int(buff)
            End If

            Return -1
        Catch
            Log.AppError("GetReceivedTag_Integer")
            Return -1

        End Try
    End Function

    'Function used to read short from received tags 
    Private Function GetReceivedTag_Short(ByVal sTAG As String) As Short
        ' Returns -1 unless the tag is exactly two bytes.
        Try
            Dim buff() As Byte

            'Lets not try to send is sTag null or too short
            If sTAG Is Nothing Then Return 0
            If sTAG.Length < 2 Then Return 0

            If GetReceivedTag(sTAG, buff) Then
                If buff Is Nothing OrElse buff.Length <> 2 Then Return -1
                Return GeneralConvert.Bytes2Short(buff)
            End If

            Return -1
        Catch
            Log.AppError("GetReceivedTag_Short")
            Return -1

        End Try
    End Function

    'Function used to read strins from received tags in hex
    Private Function GetReceivedTag_Hex(ByVal sTAG As String) As String
        ' Returns "" when the tag is missing.
        Try
            Dim buff() As Byte

            'Lets not try to send is sTag null or too short
            If sTAG Is Nothing Then Return False
            If sTAG.Length < 2 Then Return False

            If GetReceivedTag(sTAG, buff) Then
                Return GeneralConvert.Bytes2Hex(buff)

            End If

            Return ""
        Catch
            Log.AppError("GetReceivedTag_Hex")
            Return ""

        End Try
    End Function

    'This function clears all variables that are in use only in one transaction (from card insertion to card removing)
    Private Sub ClearTransactionData()
        ' Resets everything a transaction builds up; called at the start of each EFT_SHOW_GUI,
        ' before and after end of day, and after offline sending and bank parameters. The iLast
        ' values survive so the next request can be compared against them.
        Try
            bBonusReceived = False
            bCashBonusStarted = False
            bCancelTransaction = False
            bLoyaltyRefund = False

            sCurrentCustomerReceipt = ""
            sCurrentControlReceipt = ""
            LoyaltyCardCounter = 0
            sPosSequenceNumber = ""
            ' A fresh table replaces the old one, so cards from an earlier transaction are gone.
            LoyaltyCards = Nothing
            LoyaltyCards = New String(3, 3) {}

            ' Deletes index 0 until the container is empty.
            While oSentTags.Count > 0
                oSentTags.DeleteTag(0)
            End While

            While oReceivedTags.Count > 0
                oReceivedTags.DeleteTag(0)
            End While
        Catch
            Log.AppError("ClearTransactionData")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a receipt from the tags when the terminal sends none or on error: terminal line, for
    ''' control copies the type and amount, card number, application name, chip data, the
    ''' verification or fault line, reference and authorization.
    ''' </summary>
    Private Function CreateReceipt(ByVal bCustomer As Boolean) As String
        Try
            Dim sData As String
            Dim sLine As String
            Dim sSignMethod As String
            Dim sauthName As String
            Dim sPan As String

            Dim oStr As New System.Text.StringBuilder()
            ' Terminal line is TerminalID, "-", then CardAcceptorCode passed through
            ' PoistaEtuMerkki with "0".
            oStr.Append(AddReceiptText(GetTextByEnum(eMessages.TermInfo), GetReceivedTag_String(eTag2Str(eTag.TerminalID), True) & "-" & GeneralConvert.PoistaEtuMerkki(GetReceivedTag_String(eTag2Str(eTag.CardAcceptorCode)), "0"), bCustomer) & vbCrLf)

            sPan = GetReceivedTag_String(eTag2Str(eTag.Pan), True)

            If Not bCustomer Then
                oStr.Append(vbCrLf)

                ' Only purchase (0) and refund (5) print a type line.
                Select Case oSentTags.ReadTAG_Integer(eTag2Str(eTag.TransactionType))
                    Case 0 'Purchace
                        oStr.Append(GetTextByEnum(eMessages.Purchace) & vbCrLf)
                    Case 5 'Refund
                        oStr.Append(GetTextByEnum(eMessages.Refund) & vbCrLf)
                End Select

                Dim iTips As Integer = GetReceivedTag_Integer(eTag2Str(eTag.TipAmount))
                ' A positive tip is added to the printed amount, so 1000 plus 200 prints "12,00".
                If iTips > 0 Then
                    oStr.Append(AddReceiptText(GetTextByEnum(eMessages.Amount), CreateDisplayAmount(CType(oSentTags.ReadTAG_Integer(eTag2Str(eTag.AmountAuthorized)) + iTips, String)), bCustomer) & vbCrLf)
                Else
                    oStr.Append(AddReceiptText(GetTextByEnum(eMessages.Amount), CreateDisplayAmount(CType(oSentTags.ReadTAG_Integer(eTag2Str(eTag.AmountAuthorized)), String)), bCustomer) & vbCrLf)
                End If

                oStr.Append(vbCrLf)
                If Not sPan = "" Then
                    oStr.Append(AddReceiptText(GetTextByEnum(eMessages.CardNumber), sPan, bCustomer) & vbCrLf)
                End If
            Else
                ' The customer copy shows only the last four characters of the card number.
                If Not sPan = "" Then oStr.Append(AddReceiptText(GetTextByEnum(eMessages.CardNumber), Right(sPan, 4), bCustomer) & vbCrLf)

            End If
            oStr.Append(AddReceiptText(GetReceivedTag_String(eTag2Str(eTag.PaymentApplicationName), True), bCustomer) & vbCrLf)

            sauthName = GetReceivedTag_String(eTag2Str(eTag.CardReadingMethod), False)
            sSignMethod = GetReceivedTag_String(eTag2Str(eTag.OnlineIndicator), False)

            ' Card reading method "C" adds the AID and the TVR and TSI hex.
            Select Case sauthName
                Case "C"
                    oStr.Append(AddReceiptText(GetTextByEnum(eMessages.AID), GetReceivedTag_Hex(eTag2Str(eTag.AID)), bCustomer) & vbCrLf)
                    oStr.Append(AddReceiptText("TVR:" & GetReceivedTag_Hex(eTag2Str(eTag.TVR)) & " TSI:" & GetReceivedTag_Hex(eTag2Str(eTag.TSI)), bCustomer) & vbCrLf)
            End Select

            'If payment is ok put result
            If GetReceivedTag_Integer(eTag2Str(eTag.TransactionStatus)) = 0 Then
                Dim sIdMethod As String = GetReceivedTag_String(eTag2Str(eTag.IdMethod), False)
                Select Case sIdMethod
                    Case "A", "a"
                        oStr.Append(AddReceiptText(GetTextByEnum(eMessages.PinUsed), bCustomer) & vbCrLf)
                    Case Else
                        If bCustomer Then
                            oStr.Append(AddReceiptText(GetTextByEnum(eMessages.SignUsed), bCustomer) & vbCrLf)
                        Else
                            oStr.Append(AddReceiptText(GetTextByEnum(eMessages.SignApprovalMsg), bCustomer) & vbCrLf)
                            '   Identity check requirement
                            If Not sSignMethod = "D" AndAlso Not oSentTags.ReadTAG_Integer(eTag2Str(eTag.TransactionType)) = 5 Then
                                oStr.Append(AddReceiptText(GetTextByEnum(eMessages.IdentityCheck), bCustomer) & vbCrLf)
                            End If
                        End If
                End Select

            Else 'Fault information
                sLine = GeneralConvert.EFT2Str(GetReceivedTag_String(eTag2Str(eTag.StatusText), False))
                If Not sLine = "" Then
                    oStr.Append(AddReceiptText(sLine, bCustomer) & vbCrLf)
                Else
                    oStr.Append(AddReceiptText(GetTextByEnum(eMessages.Interrupted), bCustomer) & vbCrLf)
                End If
            End If

            sData = GetReceivedTag_Hex(eTag2Str(eTag.ArchiveID))

            If Not sData = "" Then oStr.Append(AddReceiptText(GetTextByEnum(eMessages.Reference), sData, bCustomer) & vbCrLf)

            ' The authorization line appears only when OnlineIndicator is "D".
            If sSignMethod = "D" Then
                oStr.Append(AddReceiptText(GetTextByEnum(eMessages.Auth), GetReceivedTag_String(eTag2Str(eTag.AuthCode), False) & "-" & GetReceivedTag_String(eTag2Str(eTag.AuthResponseCode), False), bCustomer) & vbCrLf)
            End If

            If Setting.ReceiptConvertToDos Then ConvertToDos(oStr.ToString)
            If Setting.w3cXML Then GeneralConvert.Str2Xml(oStr.ToString)
            If Not Setting.CompactReceipt Then RemovePrinterControlChars(oStr.ToString)
            If Setting.AddCarriageReturn Then AddCarriageReturn(oStr.ToString)

            Return oStr.ToString
        Catch
            Log.AppError("CreateReceipt")
            Return ""
        End Try
    End Function

    'this Function makes displayble String from amount in cents
    Private Function CreateDisplayAmount(ByVal sData As String) As String
        ' Puts a comma before the last two digits: "12345" gives "123,45", "45" gives "0,45", "5"
        ' gives "0,05" and "" gives "0,00".
        Try
            If sData Is Nothing Then Return ""
            If sData.Length > 2 Then
                Return Mid(sData, 1, sData.Length - 2) & "," & Mid(sData, sData.Length - 1, 2)
            ElseIf sData.Length = 2 Then
                Return "0" & "," & sData
            ElseIf sData.Length = 1 Then
                Return "0" & ",0" & sData
            Else
                Return "0" & ",00"
            End If
        Catch
            Log.AppError("CreateDisplayAmount")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Right-aligns the data after the title within the receipt width. With width 32, title
    ''' "Amount" (6) and data "12,00", the data is passed to TeeEtuMerkki with 26; empty data
    ''' returns the bare title.
    ''' </summary>
    Private Function AddReceiptText(ByVal sTitle As String, ByVal sData As String, ByVal bCustomer As Boolean) As String
        Try
            'Adds spaces between end of title and beginning of data so that receipt data is not longer than line of ptinter
            Dim ileveys As Integer
            If bCustomer Then
                ileveys = Setting.CustomerReceiptWidth
            Else
                ileveys = Setting.ControlReceiptWidth
            End If

            If sData Is Nothing OrElse sData = "" Then
                'It seems that data is not any kind of valid alternative. Lets ignore it and return only title
                Return sTitle
            End If

            ' When title and data don't fit together, the data moves to its own line without
            ' padding.
            If sTitle.Length + sData.Length > ileveys Then
                Log.Write("Receipt data too long: data moved to next row")
                Return sTitle & vbCrLf & sData
            End If

            Dim iOpen As Integer = ileveys - sTitle.Length
            Return sTitle & GeneralConvert.TeeEtuMerkki(sData, " ", iOpen)
        Catch
            Log.AppError("AddSingleRowReceiptText")

        End Try
        Return ""
    End Function

    'This is multirow version
    Private Function AddReceiptText(ByVal sData As String, ByVal bCustomer As Boolean) As String
        ' Wraps text to the receipt width, one piece per pass until the rest fits.
        Try
            'adds Changeline after maxLen character
            'MaxLen depends of Recept type: 

            Dim ileveys As Integer
            If bCustomer Then
                ileveys = Setting.CustomerReceiptWidth
            Else
                ileveys = Setting.ControlReceiptWidth
            End If

            Dim oStr As New System.Text.StringBuilder()
            'Take appropriate data string lenght form data and add it to first variable. If there was end of line in data inside data string lenght add string until end of line
            Do Until sData.Length <= ileveys
                ' Hard-cuts at the width only when the next CRLF lies beyond it; when a CRLF falls
                ' within the width, or none is found (InStr gives 0), CutString takes the text up
                ' to the separator instead.
                If InStr(sData, vbCrLf) > ileveys Then
                    oStr.Append(Left(sData, ileveys) & vbCrLf)
                    sData = Mid(sData, ileveys + 1)
                Else
                    oStr.Append(GeneralConvert.CutString(sData, vbCrLf) & vbCrLf)
                End If

            Loop

            If sData.Length > 0 Then oStr.Append(sData)

            Return oStr.ToString
        Catch
            Log.AppError("AddReceiptText")
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Order matters: make sure the text ends in a line feed, convert characters if asked, run
    ''' Str2Xml, strip control bytes, and add carriage returns last so the appended line feed gets
    ''' one too.
    ''' </summary>
    Private Function HandleReceipt(ByRef sReceiptData As String) As Boolean
        Try
            'function looks is there <LF> as last sign of receipt and add it if needen
            AddLastLineChange(sReceiptData)

            If Setting.ReceiptConvertToDos Then ConvertToDos(sReceiptData) 'This is needed only to make receipt compatible with old printers
            If Setting.w3cXML Then sReceiptData = GeneralConvert.Str2Xml(sReceiptData)
            'If not compact receipt - Remove Printer Control Chars
            If Not Setting.CompactReceipt Then RemovePrinterControlChars(sReceiptData)
            'Add additional carrige return because some terminals have problems in printer if there is not enoght carriage return feed 
            If Setting.AddCarriageReturn Then AddCarriageReturn(sReceiptData)

            Return True
        Catch
            Log.AppError("HandleReceipt")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces six accented letters with single characters from Chr codes.
    ''' </summary>
    Private Function ConvertToDos(ByRef sReceiptData As String) As Boolean
        Try
            sReceiptData = Replace(sReceiptData, "Å", Chr(143))
            sReceiptData = Replace(sReceiptData, "Ä", Chr(142))
            sReceiptData = Replace(sReceiptData, "Ö", Chr(153))
            sReceiptData = Replace(sReceiptData, "å", Chr(134))
            sReceiptData = Replace(sReceiptData, "ä", Chr(132))
            sReceiptData = Replace(sReceiptData, "ö", Chr(148))
            Return True
        Catch
            Log.AppError("ConvertToDos")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works on the hex text two digits per byte, dropping bytes 01, 0C, 0E, 0F, 12, 14 and 1B and
    ''' rebuilding the rest; hex 41 0E 42 becomes "AB".
    ''' </summary>
    Private Function RemovePrinterControlChars(ByRef sReceiptData As String) As Boolean
        Try
            Dim hexdata As String = GeneralConvert.String2Hex(sReceiptData)
            Dim hexstring As String = ""
            Do While Len(hexdata) > 0
                Select Case Left(hexdata, 2)
                    Case "01"
                        hexdata = Right(hexdata, Len(hexdata) - 2)
                    Case "0C"
                        hexdata = Right(hexdata, Len(hexdata) - 2)
                    Case "0E" 'Text larger
                        hexdata = Right(hexdata, Len(hexdata) - 2)
                    Case "0F" 'Text smaller
                        hexdata = Right(hexdata, Len(hexdata) - 2)
                    Case "12"
                        hexdata = Right(hexdata, Len(hexdata) - 2)
                    Case "14"
                        hexdata = Right(hexdata, Len(hexdata) - 2)
                    Case "1B" '27 Esc
                        hexdata = Right(hexdata, Len(hexdata) - 2)
                    Case Else
                        hexstring = hexstring & GeneralConvert.Hex2String(Left(hexdata, 2))
                        hexdata = Right(hexdata, Len(hexdata) - 2)
                End Select
            Loop
            sReceiptData = hexstring
            Return True
        Catch
            Log.AppError("RemovePrinterControlChars")
            Return False
        End Try
    End Function

    'Some older printer needs carriage return before new line feed. In that case this function adds carriage return to receipt data lines
    Private Function AddCarriageReturn(ByRef sReceiptData As String) As Boolean
        ' Puts 0D in front of every 0A; an existing CR LF becomes CR CR LF.
        Try
            Dim hexdata As String = GeneralConvert.String2Hex(sReceiptData)
            Dim hexstring As String = ""
            Do While Len(hexdata) > 0
                Select Case Left(hexdata, 2)
                    Case "0A"
                        hexstring = hexstring & GeneralConvert.Hex2String("0D")
                        hexstring = hexstring & GeneralConvert.Hex2String("0A")
                        hexdata = Right(hexdata, Len(hexdata) - 2)
                    Case Else
                        hexstring = hexstring & GeneralConvert.Hex2String(Left(hexdata, 2))
                        hexdata = Right(hexdata, Len(hexdata) - 2)
                End Select
            Loop
            sReceiptData = hexstring
            Return True
        Catch
            Log.AppError("AddCarriageReturn")
            Return False
        End Try
    End Function

    Private Function AddLastLineChange(ByRef sReceiptData As String) As Boolean
        ' check if last sign in receipt is Line feed. Some printers hang 
        ' if receipt does not end with a line feed.
        Try
            ' Appends a line feed through TeeLoppuMerkki with length + 1 when the text does not
            ' already end in one.
            If Not Right(sReceiptData, 1) = Chr(10) Then sReceiptData = GeneralConvert.TeeLoppuMerkki(sReceiptData, Chr(10), sReceiptData.Length + 1)
            Return True
        Catch
            Log.AppError("AddLastLineChange")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Picks a character table from terminal tag 9F1A, whose hex digits are read as a decimal
    ''' number (bytes 07 52 give "0752" and 752), or from ForcedConversion when that is non-zero.
    ''' 578 and 208 share one table; any other code, and 0 when the tag is missing, uses the other.
    ''' </summary>
    Private Function EFT2StrCountryCode(sStr As String) As String
        'this function changes text characters according to the terminal country code
        'If you use some other coutry code you must add it to this case select function 
        Try
            Dim sCntry As String = GetReceivedTag_Hex("9F1A")

            Dim iCntryCode As Integer
            iCntryCode = 0 'Default value if terminal does not send country code

            If Not sCntry = "" Then
                iCntryCode = CInt(sCntry)
            End If

            'Forced conversion overrides country code sent by terminal
            If Setting.ForcedConversion <> 0 Then iCntryCode = Setting.ForcedConversion

            ' Assigning to the function name sets the return value, and the Replace calls below
            ' work on it.
            EFT2StrCountryCode = sStr

            Select Case iCntryCode
                Case 578, 208 'Norway, Denmark
                    EFT2StrCountryCode = Replace(EFT2StrCountryCode, "]", "Å")
                    EFT2StrCountryCode = Replace(EFT2StrCountryCode, "[", "Æ")
                    EFT2StrCountryCode = Replace(EFT2StrCountryCode, "\", "Ø")
                    EFT2StrCountryCode = Replace(EFT2StrCountryCode, "}", "å")
                    EFT2StrCountryCode = Replace(EFT2StrCountryCode, "{", "æ")
                    EFT2StrCountryCode = Replace(EFT2StrCountryCode, "|", "ø")
                    EFT2StrCountryCode = Replace(EFT2StrCountryCode, Chr(127), "€")
                Case Else ' 752 and other are swedish
                    EFT2StrCountryCode = Replace(EFT2StrCountryCode, "]", "Å")
                    EFT2StrCountryCode = Replace(EFT2StrCountryCode, "[", "Ä")
                    EFT2StrCountryCode = Replace(EFT2StrCountryCode, "\", "Ö")
                    EFT2StrCountryCode = Replace(EFT2StrCountryCode, "}", "å")
                    EFT2StrCountryCode = Replace(EFT2StrCountryCode, "{", "ä")
                    EFT2StrCountryCode = Replace(EFT2StrCountryCode, "|", "ö")
                    EFT2StrCountryCode = Replace(EFT2StrCountryCode, Chr(127), "€")

            End Select

        Catch
            Log.AppError("EFT2Str")
        End Try
    End Function

#End Region

End Class
