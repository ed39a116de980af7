' Routes log messages to an optional target and to subscribers of the Message event, and counts
' them by kind. LogWriter is the entry point. Each Debug (only in DebugMode), Write, Info,
' Warning, Error and AppError call does three things in order: it bumps a counter in its private
' StatsPrivate bag, raises Message, and then forwards the message to the target ILog if one is
' set. Any exception is swallowed and counted as an internal error. The target comes from
' TargetLog or a constructor; when TargetLog receives an IApplication instead of an ILog, it wraps
' it in Application2Log, which turns each write into a command buffer sent through
' IApplication.Command. LogWriter also implements ILog itself, so it can sit in front of another
' ILog as a counting, event-raising layer.
Option Strict On

Imports Velvero.DALRADEXInterface

Public Class LogWriter
    Implements Velvero.DALRADEXInterface.IStatProvider
    Implements Velvero.DALRADEXInterface.ILog

    ''' <summary>
    ''' Raised for every counted message before the target is checked, so subscribers see messages
    ''' even when no target is set; the type tells which method or mapped event type produced it.
    ''' </summary>
    Public Event Message(ByVal sMessage As String, ByVal eMessageType As MessageType)
    ''' <summary>
    ''' Current target; Nothing means messages are only counted and raised. It holds either a
    ''' caller's ILog or an Application2Log built by TargetLog.
    ''' </summary>
    Private Log As Velvero.DALRADEXInterface.ILog
    ''' <summary>
    ''' Passed as the source argument by the public Debug, Write, Info, Warning, Error and AppError
    ''' methods; the ILog implementations pass the caller's source instead.
    ''' </summary>
    Private sShortName As String = "LogWriter"
    ''' <summary>
    ''' Qualifies the function name in AppError messages, and is copied into a wrapping
    ''' Application2Log.
    ''' </summary>
    Private sClassName As String = "DALRADEXTools.LogWriter"
    ''' <summary>
    ''' When False, both Debug overloads return at once without counting, raising or writing.
    ''' </summary>
    Public DebugMode As Boolean = False
    ''' <summary>
    ''' Returns the same StatsPrivate instance for the object's lifetime, so counts accumulate
    ''' across target changes.
    ''' </summary>
    Public ReadOnly Property Stats() As IStatBag Implements IStatProvider.Stats
        Get
            Return oStats
        End Get
    End Property
    Private oStats As New StatsPrivate

    ' set property ShortName
    Public Property ShortName() As String
        Get
            Return sShortName
        End Get
        Set(ByVal value As String)
            sShortName = value
            ' if this is a Application2Log, set the ShortName for that object as well
            If TypeOf Log Is Application2Log Then
                CType(Log, Application2Log).ShortName = value
            End If
        End Set
    End Property

    ' set property ClassName
    Public Property ClassName() As String
        Get
            Return sClassName
        End Get
        Set(ByVal value As String)
            sClassName = value
            ' if this is a Application2Log, set the ClassName for that object as well
            If TypeOf Log Is Application2Log Then
                CType(Log, Application2Log).ClassName = value
            End If
        End Set
    End Property

    ' set property TargetLog
    ' log can be an ILog or an IApplication
    Public Property TargetLog() As Object
        Get
            ' Returns the stored target, which for an assigned IApplication is the Application2Log
            ' wrapper rather than the object that was assigned.
            Return Log
        End Get
        Set(ByVal value As Object)
            ' ILog is tested first, so an object implementing both interfaces, or an existing
            ' Application2Log, is used directly without a new wrapper.
            If TypeOf value Is ILog Then
                Log = CType(value, ILog)
            ElseIf TypeOf value Is IApplication Then
                ' The bridge copies the current names at creation, and later ShortName or
                ' ClassName changes are forwarded by their setters, so names and target can be set
                ' in either order.
                Dim oBridge As New Application2Log(CType(value, IApplication))
                oBridge.ShortName = sShortName
                oBridge.ClassName = sClassName
                Log = oBridge
            Else
                ' Any other value, including Nothing, clears the target, so later messages are
                ' only counted and raised.
                Log = Nothing
            End If
        End Set
    End Property

    ' default constructor
    Public Sub New()
    End Sub

    ' constructor with option arguments
    Public Sub New(ByVal sClassName As String)
        ' The parameter shadows the field, so this assigns through the ClassName property; with no
        ' target yet, nothing is forwarded.
        ClassName = sClassName
    End Sub

    ' constructor with option arguments
    Public Sub New(ByVal sClassName As String, ByVal sShortName As String)
        ClassName = sClassName
        Me.ShortName = sShortName
    End Sub

    ' constructor with option arguments
    Public Sub New(ByVal sClassName As String, ByVal sShortName As String, ByVal bDebugMode As Boolean)
        ClassName = sClassName
        Me.ShortName = sShortName
        Me.DebugMode = bDebugMode
    End Sub

    ' constructor with log argument
    Public Sub New(ByRef oLog As ILog)
        ' Only an ILog is accepted here; to wrap an IApplication, assign it through TargetLog
        ' instead.
        Log = oLog
    End Sub

    ' constructor with log and option arguments
    Public Sub New(ByRef oLog As ILog, ByVal sClassName As String)
        Log = oLog
        ' The target is stored before the names are set, so if it is an Application2Log the
        ' property setters forward the names to it.
        ClassName = sClassName
    End Sub

    ' constructor with log and option arguments
    Public Sub New(ByRef oLog As ILog, ByVal sClassName As String, ByVal sShortName As String)
        Log = oLog
        ClassName = sClassName
        Me.ShortName = sShortName
    End Sub

    ' constructor with log and option arguments
    Public Sub New(ByRef oLog As ILog, ByVal sClassName As String, ByVal sShortName As String, ByVal bDebugMode As Boolean)
        Log = oLog
        ClassName = sClassName
        Me.ShortName = sShortName
        Me.DebugMode = bDebugMode
    End Sub

    ' write debug message. These will only be displayed if DebugMode is turned on
    Public Sub Debug(ByVal sMessage As String)
        Try
            ' Checked inside the Try before counting, so disabled debug messages leave the Debug
            ' counter unchanged.
            If Not DebugMode Then Exit Sub
            oStats.Debug += 1
            ' The event is raised before the target check, so handlers run even without a target;
            ' an exception thrown by a handler skips the write and is counted as InternalError.
            RaiseEvent Message(sMessage, MessageType.Debug)
            If Log Is Nothing Then Exit Sub
            Log.Write(sMessage, sShortName)
        Catch
            oStats.InternalError += 1

        End Try
    End Sub

    ' write debug message. These will only be displayed if DebugMode is turned on
    Public Sub Debug(ByVal sMessage As String, ByVal lConnectionID As Long)
        Try
            If Not DebugMode Then Exit Sub
            oStats.Debug += 1
            RaiseEvent Message(sMessage, MessageType.Debug)
            If Log Is Nothing Then Exit Sub
            ' The connection ID goes unchanged to the target's three-argument Write.
            Log.Write(sMessage, sShortName, lConnectionID)
        Catch
            oStats.InternalError += 1
        End Try
    End Sub

    ' write normal messages
    Public Sub Write(ByVal sMessage As String)
        Try
            oStats.Write += 1
            RaiseEvent Message(sMessage, MessageType.Write)
            If Log Is Nothing Then Exit Sub
            ' The source here is the short name; the ILog.Write overloads let a caller supply a
            ' different source.
            Log.Write(sMessage, sShortName)
        Catch
            oStats.InternalError += 1
        End Try
    End Sub

    ' write normal messages
    Public Sub Write(ByVal sMessage As String, ByVal lConnectionID As Long)
        Try
            oStats.Write += 1
            RaiseEvent Message(sMessage, MessageType.Write)
            If Log Is Nothing Then Exit Sub
            Log.Write(sMessage, sShortName, lConnectionID)
        Catch
            oStats.InternalError += 1
        End Try
    End Sub

    ' write eventlog info messages
    Public Sub Info(ByVal sMessage As String)
        Try
            oStats.Info += 1
            RaiseEvent Message(sMessage, MessageType.Info)
            If Log Is Nothing Then Exit Sub
            ' Info, Warning and Error go to the target's WriteEvent with a matching
            ' EventLogEntryType, whereas Debug and Write use its plain Write.
            Log.WriteEvent(EventLogEntryType.Information, sMessage, sShortName)
        Catch
            oStats.InternalError += 1
        End Try
    End Sub

    ' write eventlog info messages
    Public Sub Info(ByVal sMessage As String, ByVal lConnectionID As Long)
        Try
            oStats.Info += 1
            RaiseEvent Message(sMessage, MessageType.Info)
            If Log Is Nothing Then Exit Sub
            Log.WriteEvent(EventLogEntryType.Information, sMessage, sShortName, lConnectionID)
        Catch
            oStats.InternalError += 1
        End Try
    End Sub

    ' write eventlog warning message
    Public Sub Warning(ByVal sMessage As String)
        Try
            oStats.Warning += 1
            RaiseEvent Message(sMessage, MessageType.Warning)
            If Log Is Nothing Then Exit Sub
            Log.WriteEvent(EventLogEntryType.Warning, sMessage, sShortName)
        Catch
            oStats.InternalError += 1
        End Try
    End Sub

    ' write eventlog warning message
    Public Sub Warning(ByVal sMessage As String, ByVal lConnectionID As Long)
        Try
            oStats.Warning += 1
            RaiseEvent Message(sMessage, MessageType.Warning)
            If Log Is Nothing Then Exit Sub
            Log.WriteEvent(EventLogEntryType.Warning, sMessage, sShortName, lConnectionID)
        Catch
            oStats.InternalError += 1
        End Try
    End Sub

    ' write eventlog error message
    Public Sub [Error](ByVal sMessage As String)
        Try
            oStats.Error += 1
            RaiseEvent Message(sMessage, MessageType.Error)
            If Log Is Nothing Then Exit Sub
            Log.WriteEvent(EventLogEntryType.Error, sMessage, sShortName)
        Catch
            oStats.InternalError += 1
        End Try
    End Sub

    ' write eventlog error message
    Public Sub [Error](ByVal sMessage As String, ByVal lConnectionID As Long)
        Try
            oStats.Error += 1
            RaiseEvent Message(sMessage, MessageType.Error)
            If Log Is Nothing Then Exit Sub
            Log.WriteEvent(EventLogEntryType.Error, sMessage, sShortName, lConnectionID)
        Catch
            oStats.InternalError += 1
        End Try
    End Sub

    ' application error
    Public Sub AppError(ByVal sFunction As String)
        Try
            oStats.AppError += 1
            ' create message
            Dim sMessage As String = "APPLICATION ERROR" & vbNewLine
            sMessage &= "Number       " & Err.Number & vbNewLine
            sMessage &= "Description  " & Err.Description & vbNewLine
            sMessage &= "Source       " & Err.Source & vbNewLine
            ' The function is qualified with the class name, not the short name, e.g.
            ' "DALRADEXTools.LogWriter.Start".
            sMessage &= "Function     " & Me.sClassName & "." & sFunction & vbNewLine
            ' Err.Erl gives the last line label number reached, which is 0 unless the failing code
            ' uses numbered lines.
            sMessage &= "Erl          " & Err.Erl & vbNewLine
            sMessage &= "LastDLLError " & Err.LastDllError & vbNewLine
            ' raise event
            RaiseEvent Message(sMessage, MessageType.AppError)
            ' write message
            If Log Is Nothing Then Exit Sub
            ' Application errors are written as Error entries, but they are counted under
            ' AppError, not Error.
            Log.WriteEvent(EventLogEntryType.Error, sMessage, sShortName)
        Catch
            oStats.InternalError += 1
        End Try
    End Sub

    ' application error
    Public Sub AppError(ByVal sFunction As String, ByVal lConnectionID As Long)
        Try
            oStats.AppError += 1
            ' create message
            Dim sMessage As String = "APPLICATION ERROR" & vbNewLine
            sMessage &= "Number       " & Err.Number & vbNewLine
            sMessage &= "Description  " & Err.Description & vbNewLine
            sMessage &= "Source       " & Err.Source & vbNewLine
            sMessage &= "Function     " & Me.sClassName & "." & sFunction & vbNewLine
            sMessage &= "Erl          " & Err.Erl & vbNewLine
            sMessage &= "LastDLLError " & Err.LastDllError & vbNewLine
            ' raise event
            RaiseEvent Message(sMessage, MessageType.AppError)
            ' write message
            If Log Is Nothing Then Exit Sub
            Log.WriteEvent(EventLogEntryType.Error, sMessage, sShortName, lConnectionID)
        Catch
            oStats.InternalError += 1
        End Try
    End Sub

    ' application error
    Public Sub AppError(ByVal sFunction As String, ByVal sMessage As String)
        ' This overload appends the caller's text as a final Message line; for example
        ' AppError("Load", "file missing") gives a Function line of ClassName.Load and a last line
        ' of Message followed by file missing.
        Try
            oStats.AppError += 1
            ' create message
            Dim sFullMessage As String = "APPLICATION ERROR" & vbNewLine
            sFullMessage &= "Number       " & Err.Number & vbNewLine
            sFullMessage &= "Description  " & Err.Description & vbNewLine
            sFullMessage &= "Source       " & Err.Source & vbNewLine
            sFullMessage &= "Function     " & Me.sClassName & "." & sFunction & vbNewLine
            sFullMessage &= "Erl          " & Err.Erl & vbNewLine
            sFullMessage &= "LastDLLError " & Err.LastDllError & vbNewLine
            sFullMessage &= "Message      " & sMessage & vbNewLine
            ' raise event
            RaiseEvent Message(sFullMessage, MessageType.AppError)
            ' write message
            If Log Is Nothing Then Exit Sub
            Log.WriteEvent(EventLogEntryType.Error, sFullMessage, sShortName)
        Catch
            oStats.InternalError += 1
        End Try
    End Sub

    ' application error
    Public Sub AppError(ByVal sFunction As String, ByVal sMessage As String, ByVal lConnectionID As Long)
        Try
            oStats.AppError += 1
            ' create message
            Dim sFullMessage As String = "APPLICATION ERROR" & vbNewLine
            sFullMessage &= "Number       " & Err.Number & vbNewLine
            sFullMessage &= "Description  " & Err.Description & vbNewLine
            sFullMessage &= "Source       " & Err.Source & vbNewLine
            sFullMessage &= "Function     " & Me.sClassName & "." & sFunction & vbNewLine
            sFullMessage &= "Erl          " & Err.Erl & vbNewLine
            sFullMessage &= "LastDLLError " & Err.LastDllError & vbNewLine
            sFullMessage &= "Message      " & sMessage & vbNewLine
            ' raise event
            RaiseEvent Message(sFullMessage, MessageType.AppError)
            ' write message
            If Log Is Nothing Then Exit Sub
            Log.WriteEvent(EventLogEntryType.Error, sFullMessage, sShortName, lConnectionID)
        Catch
            oStats.InternalError += 1
        End Try
    End Sub

    ' ILog.Write
    Private Function ILog_Write(ByVal sMessage As String) As Boolean Implements ILog.Write
        Try
            oStats.Write += 1
            RaiseEvent Message(sMessage, MessageType.Write)
            ' Without a target the write counts as successful; an exception returns False after
            ' counting an internal error.
            If Log Is Nothing Then Return True
            ' The one-argument target Write lets the target pick the source; for an
            ' Application2Log that is its ShortName.
            ILog_Write = Log.Write(sMessage)
        Catch
            oStats.InternalError += 1
            ILog_Write = False
        End Try
    End Function

    ' ILog.Write
    Private Function ILog_Write(ByVal sMessage As String, ByVal sSource As String) As Boolean Implements ILog.Write
        Try
            oStats.Write += 1
            RaiseEvent Message(sMessage, MessageType.Write)
            If Log Is Nothing Then Return True
            ' The caller's source is passed through rather than this writer's ShortName.
            ILog_Write = Log.Write(sMessage, sSource)
        Catch
            oStats.InternalError += 1
            ILog_Write = False
        End Try
    End Function

    ' ILog.Write
    Private Function ILog_Write(ByVal sMessage As String, ByVal sSource As String, ByVal lConnectionID As Long) As Boolean Implements Velvero.DALRADEXInterface.ILog.Write
        Try
            oStats.Write += 1
            RaiseEvent Message(sMessage, MessageType.Write)
            If Log Is Nothing Then Return True
            ILog_Write = Log.Write(sMessage, sSource, lConnectionID)
        Catch
            ' On an exception the function result keeps its default, False.
            oStats.InternalError += 1
        End Try
    End Function

    ' convert EventLogEntryType to MessageType
    Private Function EventLog2MessageType(ByVal eType As EventLogEntryType) As MessageType
        ' Event types other than Error, Information and Warning, such as the audit types, fall
        ' back to MessageType.Write.
        Select Case eType
            Case EventLogEntryType.Error
                Return MessageType.Error
            Case EventLogEntryType.Information
                Return MessageType.Info
            Case EventLogEntryType.Warning
                Return MessageType.Warning
            Case Else
                Return MessageType.Write
        End Select
    End Function

    ' count an event under its own type
    Private Sub CountEvent(ByVal eType As EventLogEntryType)
        ' Uses the same mapping as the raised event, so counters and event types agree; for
        ' example FailureAudit raises MessageType.Write and increments the Write counter.
        Select Case EventLog2MessageType(eType)
            Case MessageType.Error : oStats.Error += 1
            Case MessageType.Info : oStats.Info += 1
            Case MessageType.Warning : oStats.Warning += 1
            Case Else : oStats.Write += 1
        End Select
    End Sub

    ' ILog.WriteEvent
    Private Function WriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String) As Boolean Implements Velvero.DALRADEXInterface.ILog.WriteEvent
        Try
            ' Unlike the public Info, Warning and Error methods, the event type comes from the
            ' caller, and both the count and the raised type follow it.
            CountEvent(eType)
            RaiseEvent Message(sMessage, EventLog2MessageType(eType))
            ' With no target the function exits with its default result, False.
            If Log Is Nothing Then Exit Function
            WriteEvent = Log.WriteEvent(eType, sMessage)
        Catch
            oStats.InternalError += 1
        End Try
    End Function

    ' ILog.WriteEvent
    Private Function WriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String, ByVal sSource As String) As Boolean Implements Velvero.DALRADEXInterface.ILog.WriteEvent
        Try
            CountEvent(eType)
            RaiseEvent Message(sMessage, EventLog2MessageType(eType))
            If Log Is Nothing Then Exit Function
            WriteEvent = Log.WriteEvent(eType, sMessage, sSource)
        Catch
            oStats.InternalError += 1
        End Try
    End Function

    ' ILog.WriteEvent
    Private Function WriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String, ByVal sSource As String, ByVal lConnectionID As Long) As Boolean Implements Velvero.DALRADEXInterface.ILog.WriteEvent
        Try
            CountEvent(eType)
            RaiseEvent Message(sMessage, EventLog2MessageType(eType))
            If Log Is Nothing Then Exit Function
            WriteEvent = Log.WriteEvent(eType, sMessage, sSource, lConnectionID)
        Catch
            oStats.InternalError += 1
        End Try
    End Function

    ''' <summary>
    ''' Tells Message handlers which method or mapped event type produced a message; AppError marks
    ''' the multi-line report built from the Err object.
    ''' </summary>
    Public Enum MessageType As Integer
        NotDefined = 0
        Debug = 1
        Write = 2
        Info = 3
        Warning = 4
        [Error] = 5
        AppError = 6
    End Enum

    ''' <summary>
    ''' The counters are Protected Friend fields so LogWriter increments them directly.
    ''' InternalError counts exceptions caught inside the logging methods, not messages.
    ''' </summary>
    Private Class StatsPrivate : Inherits StatBagBase
        Protected Friend Debug As Long
        Protected Friend Write As Long
        Protected Friend Info As Long
        Protected Friend Warning As Long
        Protected Friend [Error] As Long
        Protected Friend AppError As Long
        Protected Friend InternalError As Long
    End Class

End Class

''' <summary>
''' Adapts an IApplication to ILog by packing each message into a parameter buffer and sending it as
''' a DALRADEX command through the application.
''' </summary>
Friend Class Application2Log
    Implements Velvero.DALRADEXInterface.ILog

    Friend Application As Velvero.DALRADEXInterface.IApplication
    ''' <summary>
    ''' Read from the application's settings under the key MTMSID whenever the target is set, and
    ''' sent as the second field of every command buffer.
    ''' </summary>
    Private MTMSID As Integer
    Friend ShortName As String = "LogWriter"
    Friend ClassName As String = "DALRADEXTools.LogWriter"

    Friend Sub New(ByRef LogTarget As IApplication)
        ' An exception from the setter, such as a failing settings read or conversion, is
        ' swallowed; Application is assigned before the read, and MTMSID stays 0.
        Try
            TargetApplication = LogTarget
        Catch
        End Try
    End Sub

    Friend Property TargetApplication() As IApplication
        Get
            Return Application
        End Get
        Set(ByVal value As IApplication)
            Application = value
            MTMSID = CType(Application.Settings.Read("MTMSID"), Integer)
        End Set
    End Property

    Public Function Write(ByVal sMessage As String) As Boolean Implements Velvero.DALRADEXInterface.ILog.Write
        ' Overloads without a source or connection fall back to ShortName and connection ID 0, so
        ' every write goes through the three-argument form.
        Return Write(sMessage, ShortName)
    End Function

    Public Function Write(ByVal sMessage As String, ByVal sSource As String) As Boolean Implements Velvero.DALRADEXInterface.ILog.Write
        Return Write(sMessage, sSource, 0)
    End Function

    Public Function Write(ByVal sMessage As String, ByVal sSource As String, ByVal lConnectionID As Long) As Boolean Implements Velvero.DALRADEXInterface.ILog.Write
        Try
            Dim oParameterBuffer As New ByteArray
            ' Buffer order is a Short version of 1, the Integer MTMSID, the message and source
            ' through AppendVar, then the Long connection ID.
            oParameterBuffer.Append(1S) ' array version
            oParameterBuffer.Append(MTMSID)
            oParameterBuffer.AppendVar(sMessage)
            oParameterBuffer.AppendVar(sSource)
            oParameterBuffer.Append(lConnectionID)
            Dim oCommand As Velvero.DALRADEXInterface.IMTMSCommand = New Velvero.DALRADEXInterface.DALRADEXCommand(DALRADEXCommandFunctionCodes.WriteLog, oParameterBuffer.ArrayGet)
            Dim oResponse As Velvero.DALRADEXInterface.IMTMSResponse = Application.Command(0, oCommand)
            ' A missing response or any status other than Success yields False, as does any
            ' exception caught below.
            If oResponse Is Nothing OrElse oResponse.Status <> DALRADEXCommandStatusCodes.Success Then Return False
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function WriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String) As Boolean Implements Velvero.DALRADEXInterface.ILog.WriteEvent
        ' Same fallback chain as Write: ShortName as source, then connection ID 0.
        Return WriteEvent(eType, sMessage, ShortName)
    End Function

    Public Function WriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String, ByVal sSource As String) As Boolean Implements Velvero.DALRADEXInterface.ILog.WriteEvent
        Return WriteEvent(eType, sMessage, sSource, 0)
    End Function

    Public Function WriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String, ByVal sSource As String, ByVal lConnectionID As Long) As Boolean Implements Velvero.DALRADEXInterface.ILog.WriteEvent
        Try
            Dim oParameterBuffer As New ByteArray
            oParameterBuffer.Append(1S) ' array version
            oParameterBuffer.Append(MTMSID)
            ' The event buffer inserts the event type as an Integer between MTMSID and the
            ' message, so its layout differs from Write's.
            oParameterBuffer.Append(CType(eType, Integer))
            oParameterBuffer.AppendVar(sMessage)
            oParameterBuffer.AppendVar(sSource)
            oParameterBuffer.Append(lConnectionID)
            ' Sent with the WriteEvent function code rather than WriteLog; the response is checked
            ' the same way as in Write.
            Dim oCommand As Velvero.DALRADEXInterface.IMTMSCommand = New Velvero.DALRADEXInterface.DALRADEXCommand(DALRADEXCommandFunctionCodes.WriteEvent, oParameterBuffer.ArrayGet)
            Dim oResponse As Velvero.DALRADEXInterface.IMTMSResponse = Application.Command(0, oCommand)
            If oResponse Is Nothing OrElse oResponse.Status <> DALRADEXCommandStatusCodes.Success Then Return False
            Return True
        Catch
            Return False
        End Try
    End Function

End Class
