Imports System.Xml

''' <summary>
''' A module's settings, read and written by name. ReadXML takes the module's settings element.
''' </summary>
Public Interface ISettings
    Function List() As String()
    Function Read(ByVal sSetting As String) As Object
    Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean
    Function ReadXML(ByRef oNodeSettings As XmlNode) As Boolean
End Interface

Public Interface ISettingsProvider
    ReadOnly Property Settings() As ISettings
End Interface

Public Interface IStatBag
    ''' <summary>One "prefix + name=value" line per counter.</summary>
    Function StatString(ByVal sPrefix As String) As String
End Interface

Public Interface IStatProvider
    ReadOnly Property Stats() As IStatBag
End Interface

Public Interface ILog
    Function Write(ByVal sMessage As String) As Boolean
    Function Write(ByVal sMessage As String, ByVal sSource As String) As Boolean
    Function Write(ByVal sMessage As String, ByVal sSource As String, ByVal lConnectionID As Long) As Boolean
    Function WriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String) As Boolean
    Function WriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String, ByVal sSource As String) As Boolean
    Function WriteEvent(ByVal eType As System.Diagnostics.EventLogEntryType, ByVal sMessage As String, ByVal sSource As String, ByVal lConnectionID As Long) As Boolean
End Interface

''' <summary>
''' An application module. The host routes its events: CommandRedirect to the application or
''' server with ID iTargetApplicationID, CommandConnection to the server that holds the connection.
''' </summary>
Public Interface IApplication
    Inherits ISettingsProvider, IStatProvider

    Event CommandRedirect(ByVal iTargetApplicationID As Integer, ByVal iSourceApplicationID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
    Event CommandConnection(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
    Event CommandConnectionNoResponse(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As IMTMSCommand)

    Property ApplicationID() As Integer
    ReadOnly Property Name() As String
    Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse
    Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long)
    Sub NotifyConnectionClose(ByVal sConnectionName As String, ByVal lConnectionID As Long)
    Function AddClient(ByRef oNodeSettings As XmlNode) As Boolean
    Function ServerStart() As Boolean
    Function ServerStop() As Boolean
End Interface

''' <summary>
''' A server module: it owns connections, and the host gives each a new ID on ConnectionOpen.
''' </summary>
Public Interface IServer
    Inherits ISettingsProvider, IStatProvider

    Event ConnectionOpen(ByRef sConnection As String, ByRef lConnectionID As Long)
    Event ConnectionClose(ByVal sConnection As String, ByVal lConnectionID As Long)
    Event CommandApplication(ByVal iApplicationID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
    Event CommandConnection(ByVal lTargetConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
    Event CommandConnectionNoResponse(ByVal lTargetConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As IMTMSCommand)

    Property ApplicationID() As Integer
    ReadOnly Property Name() As String
    Function Command(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand, Optional ByVal bReceiveReply As Boolean = True) As IMTMSResponse
    Function ServerStart() As Boolean
    Function ServerStop() As Boolean
    Function IsConnection(ByVal lConnectionID As Long) As Boolean
End Interface

''' <summary>A job that a scheduler client hands to the host, to be executed at ExecuteTime.</summary>
Public Interface ISchedulerJob
    ReadOnly Property Client() As ISchedulerClient
    ReadOnly Property JobID() As Integer
    ReadOnly Property ExecuteTime() As Date
End Interface

''' <summary>
''' The host calls RequestJobs periodically; the client answers with ScheduleJob events, and the
''' host calls ExecuteJob when a job's time has come.
''' </summary>
Public Interface ISchedulerClient
    Event ScheduleJob(ByRef oJob As ISchedulerJob)
    Function ExecuteJob(ByRef oJob As ISchedulerJob) As Boolean
    Function RequestJobs(ByVal oNextRequest As Date) As Boolean
End Interface

''' <summary>A serial line client.</summary>
Public Interface ISerialClient
End Interface
