''' <summary>
''' Carries commands and responses between modules and the host: a command is an integer code with
''' an optional byte payload, and a response is an integer status with an optional payload.
''' DALRADEXCommand and DALRADEXResponse are plain holders behind the IMTMSCommand and IMTMSResponse
''' interfaces, and the host's routing passes them on unchanged. DALRADEXStatus lists the status
''' values. The shared Status_* properties of DALRADEXResponse each build a response with one of
''' those values and no data. DebugMessage renders a command's payload as hex for logs.
''' </summary>
Public Interface IMTMSCommand
    Property Command() As Integer
    Property Data() As Byte()
    ReadOnly Property DebugMessage() As String
End Interface

Public Interface IMTMSResponse
    Property Status() As Integer
    Property Data() As Byte()
End Interface

''' <summary>
''' OK and Status_OK share the value 0, so a status of 0 does not reliably convert back to one name;
''' compare statuses by value, not by the name ToString gives.
''' </summary>
Public Enum DALRADEXStatus As Integer
    OK = 0
    Status_OK = 0
    Status_FAILED = 1
    NotAvailable = 2
    UnknownCommand = 3
    InvalidParameter = 4
    NotOK = 5
    CommandFault = 6
    ReceitpAlreadyOpen = 7
End Enum

''' <summary>The commands that a log application takes from LogWriter.</summary>
Public Enum DALRADEXCommandFunctionCodes As Integer
    WriteLog = 1
    WriteEvent = 2
End Enum

Public Enum DALRADEXCommandStatusCodes As Integer
    Success = 0
End Enum

Public Class DALRADEXCommand
    Implements IMTMSCommand

    Private iCommand As Integer
    Private arrData() As Byte

    Public Sub New()
    End Sub

    Public Sub New(ByVal iCommand As Integer)
        Me.iCommand = iCommand
    End Sub

    Public Sub New(ByVal iCommand As Integer, ByVal arrData() As Byte)
        Me.iCommand = iCommand
        ' The array reference is kept as given, not copied, so later changes to the caller's array
        ' show in Data.
        Me.arrData = arrData
    End Sub

    Public Property Command() As Integer Implements IMTMSCommand.Command
        Get
            Return iCommand
        End Get
        Set(ByVal Value As Integer)
            iCommand = Value
        End Set
    End Property

    Public Property Data() As Byte() Implements IMTMSCommand.Data
        Get
            Return arrData
        End Get
        Set(ByVal Value As Byte())
            arrData = Value
        End Set
    End Property

    Public ReadOnly Property DebugMessage() As String Implements IMTMSCommand.DebugMessage
        Get
            Dim sData As String = ""
            ' BitConverter joins the bytes with dashes, which are then removed: bytes 01 and AB
            ' with command 5 give "Command=5 Data=01AB", and Nothing gives "Data=" with nothing
            ' after it.
            If arrData IsNot Nothing Then sData = BitConverter.ToString(arrData).Replace("-", "")
            Return "Command=" & CStr(iCommand) & " Data=" & sData
        End Get
    End Property
End Class

Public Class DALRADEXResponse
    Implements IMTMSResponse

    Private iStatus As Integer
    Private arrData() As Byte

    Public Sub New()
    End Sub

    Public Sub New(ByVal iStatus As Integer)
        Me.iStatus = iStatus
    End Sub

    Public Sub New(ByVal iStatus As Integer, ByVal arrData() As Byte)
        Me.iStatus = iStatus
        Me.arrData = arrData
    End Sub

    Public Property Status() As Integer Implements IMTMSResponse.Status
        Get
            Return iStatus
        End Get
        Set(ByVal Value As Integer)
            iStatus = Value
        End Set
    End Property

    Public Property Data() As Byte() Implements IMTMSResponse.Data
        Get
            Return arrData
        End Get
        Set(ByVal Value As Byte())
            arrData = Value
        End Set
    End Property

    ' Each call gives a new response, so a caller may change the one it gets.
    Public Shared ReadOnly Property Status_OK() As IMTMSResponse
        Get
            Return New DALRADEXResponse(DALRADEXStatus.OK)
        End Get
    End Property

    ''' <summary>
    ''' Responses from these properties have Data left as Nothing; a caller that needs a payload
    ''' sets Data on the instance it got.
    ''' </summary>
    Public Shared ReadOnly Property Status_FAILED() As IMTMSResponse
        Get
            Return New DALRADEXResponse(DALRADEXStatus.Status_FAILED)
        End Get
    End Property

    Public Shared ReadOnly Property Status_NotAvailable() As IMTMSResponse
        Get
            Return New DALRADEXResponse(DALRADEXStatus.NotAvailable)
        End Get
    End Property

    Public Shared ReadOnly Property Status_UnknownCommand() As IMTMSResponse
        Get
            Return New DALRADEXResponse(DALRADEXStatus.UnknownCommand)
        End Get
    End Property

    Public Shared ReadOnly Property Status_InvalidParameter() As IMTMSResponse
        Get
            Return New DALRADEXResponse(DALRADEXStatus.InvalidParameter)
        End Get
    End Property

    Public Shared ReadOnly Property Status_NotOK() As IMTMSResponse
        Get
            Return New DALRADEXResponse(DALRADEXStatus.NotOK)
        End Get
    End Property
End Class
