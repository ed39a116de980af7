Imports System.IO
Imports System.Threading
Imports System.Xml
Imports Velvero.DALRADEXInterface

''' <summary>
''' The server program. It loads the modules that its settings file names, hands each its settings,
''' a log and the other modules, routes their events, schedules their jobs, and runs them until its
''' input ends or it is told to stop.
''' </summary>
Module Start

    Private ReadOnly arrApplications As New List(Of IApplication)
    Private ReadOnly arrServers As New List(Of IServer)
    Private ReadOnly arrSchedulerClients As New List(Of ISchedulerClient)
    ''' <summary>
    ''' Jobs that clients have scheduled and that have not yet run; ScheduleJob handlers and the
    ''' scheduler thread both use it, so every access locks the list itself.
    ''' </summary>
    Private ReadOnly arrJobs As New List(Of ISchedulerJob)
    ''' <summary>
    ''' Set by the input thread or the signal thread; Main blocks on it, and the scheduler loop
    ''' polls it to know when to end.
    ''' </summary>
    Private ReadOnly oStop As New ManualResetEvent(False)
    Private oLog As ILog
    ''' <summary>
    ''' Only changed through Interlocked.Increment, so the first connection gets 1 and no connection
    ''' gets 0, the value HostLog treats as "no connection".
    ''' </summary>
    Private lLastConnectionID As Long

    ''' <summary>The settings file is the first argument, else the .xml beside the exe.</summary>
    Function Main(ByVal args() As String) As Integer
        ' Default settings path: the running assembly's path with its extension replaced, so
        ' Server.exe gives Server.xml in the same folder.
        Dim sSettings As String = Path.ChangeExtension(Reflection.Assembly.GetExecutingAssembly().Location, "xml")
        If args.Length > 0 Then sSettings = Path.GetFullPath(args(0))
        Dim oRoot As XmlElement
        Try
            Dim oDocument As New XmlDocument
            oDocument.Load(sSettings)
            oRoot = oDocument.DocumentElement
        Catch ex As Exception
            Console.Error.WriteLine("Cannot read the settings " & sSettings & ": " & ex.Message)
            Return 1
        End Try
        Dim sFolder As String = Path.GetDirectoryName(sSettings)
        ' The log attribute is taken relative to the settings file's folder, not the working
        ' directory.
        oLog = New HostLog(Path.Combine(sFolder, If(oRoot.GetAttribute("log"), "")))

        ' A module that fails to load is logged and skipped, and the rest still load.
        For Each oNode As XmlElement In oRoot.SelectNodes("module")
            Try
                Load(oNode, sFolder)
            Catch ex As Exception
                oLog.Write("Cannot load " & oNode.GetAttribute("class") & ": " & ex.Message, "Server")
            End Try
        Next
        ' Runs only after every module has loaded, so each BroadCast application is handed to all
        ' modules, including those listed after it.
        HandOn()

        ' Applications start before servers and stop after them.
        For Each oApplication As IApplication In arrApplications
            oApplication.ServerStart()
        Next
        For Each oServer As IServer In arrServers
            oServer.ServerStart()
        Next
        oLog.Write("Start", "Server")

        Dim iRequestJobs As Integer = 60
        ' Seconds between rounds of RequestJobs calls; 60 when the attribute is missing.
        If oRoot.HasAttribute("requestjobs") Then iRequestJobs = CInt(oRoot.GetAttribute("requestjobs"))
        Background(Sub() ThreadScheduler(iRequestJobs))
        Background(AddressOf ThreadInput)
        Background(AddressOf ThreadSignal)
        ' The main thread stays here until one of the stop threads sets oStop.
        oStop.WaitOne()

        oLog.Write("Stop", "Server")
        For Each oServer As IServer In arrServers
            oServer.ServerStop()
        Next
        For Each oApplication As IApplication In arrApplications
            oApplication.ServerStop()
        Next
        ' Ends the process even if a module still runs foreground threads; the Return after it is
        ' not reached.
        Environment.Exit(0)
        Return 0
    End Function

    Private Sub Background(ByVal oWork As ThreadStart)
        Dim oThread As New Thread(oWork)
        ' Background threads do not keep the process alive, so the scheduler, input and signal
        ' threads end with it.
        oThread.IsBackground = True
        oThread.Start()
    End Sub

#Region "Modules"
    ''' <summary>
    ''' Creates the module whose class the element names (from the dll of its assembly attribute,
    ''' else from the server's own assemblies) and hands it its log and its settings.
    ''' </summary>
    Private Sub Load(ByVal oNode As XmlElement, ByVal sFolder As String)
        Dim sClass As String = oNode.GetAttribute("class")
        Dim oType As Type
        If oNode.HasAttribute("assembly") Then
            ' The assembly path is relative to the settings folder; GetType with True throws when
            ' the class is missing, and Main logs that and skips the module.
            oType = Reflection.Assembly.LoadFrom(Path.Combine(sFolder, oNode.GetAttribute("assembly"))).GetType(sClass, True)
        Else
            ' The class is looked up first in the assembly that holds ManCommand; only when that
            ' gives Nothing is the server's own assembly tried, which throws if the class is
            ' missing there too.
            oType = If(GetType(ManCommand).Assembly.GetType(sClass), GetType(Start).Assembly.GetType(sClass, True))
        End If
        Dim oModule As Object = Activator.CreateInstance(oType)
        ' Every module must provide settings; a module that does not fails this cast and is not
        ' loaded.
        Dim oSettings As ISettings = CType(oModule, ISettingsProvider).Settings
        Dim oTarget As Object = oLog
        ' Settings.Write takes its value ByRef as Object, hence the Object variable; the log is
        ' handed over before the module's settings element is read.
        oSettings.Write("log", oTarget)
        oSettings.ReadXML(oNode)

        If TypeOf oModule Is IServer Then
            Dim oServer As IServer = CType(oModule, IServer)
            AddHandler oServer.ConnectionOpen, AddressOf OnConnectionOpen
            AddHandler oServer.ConnectionClose, AddressOf OnConnectionClose
            AddHandler oServer.CommandApplication, AddressOf OnCommandApplication
            AddHandler oServer.CommandConnection, AddressOf OnCommandConnection
            AddHandler oServer.CommandConnectionNoResponse, AddressOf OnCommandConnectionNoResponse
            arrServers.Add(oServer)
            oLog.Write("Loaded " & oServer.Name & " as server " & CStr(oServer.ApplicationID), "Server")
        Else
            Dim oApplication As IApplication = CType(oModule, IApplication)
            AddHandler oApplication.CommandRedirect, AddressOf OnCommandRedirect
            AddHandler oApplication.CommandConnection, AddressOf OnCommandConnection
            AddHandler oApplication.CommandConnectionNoResponse, AddressOf OnCommandConnectionNoResponse
            arrApplications.Add(oApplication)
            oLog.Write("Loaded " & oApplication.Name & " as application " & CStr(oApplication.ApplicationID), "Server")
        End If
        ' A server or an application may also be a scheduler client; its jobs go through
        ' OnScheduleJob.
        If TypeOf oModule Is ISchedulerClient Then
            AddHandler CType(oModule, ISchedulerClient).ScheduleJob, AddressOf OnScheduleJob
            arrSchedulerClients.Add(CType(oModule, ISchedulerClient))
        End If
    End Sub

    ''' <summary>Each application with a BroadCast name is written under that name to every other module.</summary>
    Private Sub HandOn()
        ' Both kinds of module are gathered as settings providers, since only their Settings is
        ' needed here.
        Dim arrModules As New List(Of ISettingsProvider)(arrApplications)
        arrModules.AddRange(arrServers)
        For Each oApplication As IApplication In arrApplications
            Dim sName As String = CStr(oApplication.Settings.Read("BroadCast"))
            If String.IsNullOrEmpty(sName) Then Continue For
            For Each oModule As ISettingsProvider In arrModules
                ' A fresh Object variable per call, because Write takes it ByRef.
                Dim oValue As Object = oApplication
                ' An application is never written into its own settings.
                If oModule IsNot oApplication Then oModule.Settings.Write(sName, oValue)
            Next
        Next
    End Sub

    Private Function FindApplication(ByVal iApplicationID As Integer) As IApplication
        Return arrApplications.Find(Function(oApplication) oApplication.ApplicationID = iApplicationID)
    End Function

    Private Function FindServer(ByVal iApplicationID As Integer) As IServer
        Return arrServers.Find(Function(oServer) oServer.ApplicationID = iApplicationID)
    End Function
#End Region

#Region "Routing"
    ''' <summary>The connection gets a new ID, and every application hears of it.</summary>
    Private Sub OnConnectionOpen(ByRef sConnection As String, ByRef lConnectionID As Long)
        ' The ID goes back to the raising server through the ByRef argument before any application
        ' is notified; Interlocked keeps IDs distinct when servers raise this from several
        ' threads.
        lConnectionID = Interlocked.Increment(lLastConnectionID)
        For Each oApplication As IApplication In arrApplications
            oApplication.NotifyConnectionOpen(sConnection, lConnectionID)
        Next
    End Sub

    Private Sub OnConnectionClose(ByVal sConnection As String, ByVal lConnectionID As Long)
        For Each oApplication As IApplication In arrApplications
            oApplication.NotifyConnectionClose(sConnection, lConnectionID)
        Next
    End Sub

    Private Sub OnCommandApplication(ByVal iApplicationID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
        Dim oApplication As IApplication = FindApplication(iApplicationID)
        If oApplication Is Nothing Then
            ' No application has that ID, so the caller gets a new NotAvailable response and
            ' nothing runs.
            oResponse = DALRADEXResponse.Status_NotAvailable
        Else
            oResponse = oApplication.Command(lConnectionID, oCommand)
        End If
    End Sub

    ''' <summary>To the application with the target ID, else to the server with it.</summary>
    Private Sub OnCommandRedirect(ByVal iTargetApplicationID As Integer, ByVal iSourceApplicationID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
        Dim oServer As IServer = FindServer(iTargetApplicationID)
        ' An application wins when an application and a server share the ID. If target 7 is only a
        ' server, it gets the command; if neither has 7, OnCommandApplication answers
        ' NotAvailable.
        If FindApplication(iTargetApplicationID) Is Nothing AndAlso oServer IsNot Nothing Then
            ' The server is told the source application's ID, not the target's.
            oResponse = oServer.Command(lConnectionID, iSourceApplicationID, oCommand)
        Else
            OnCommandApplication(iTargetApplicationID, lConnectionID, oCommand, oResponse)
        End If
    End Sub

    ''' <summary>To the server that holds the connection.</summary>
    Private Sub OnCommandConnection(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
        ' The first server whose IsConnection accepts the ID takes the command; the order is the
        ' load order.
        Dim oServer As IServer = arrServers.Find(Function(oCandidate) oCandidate.IsConnection(lConnectionID))
        If oServer Is Nothing Then
            oResponse = DALRADEXResponse.Status_NotAvailable
        Else
            oResponse = oServer.Command(lConnectionID, iApplicationID, oCommand)
        End If
    End Sub

    Private Sub OnCommandConnectionNoResponse(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As IMTMSCommand)
        Dim oServer As IServer = arrServers.Find(Function(oCandidate) oCandidate.IsConnection(lConnectionID))
        ' bReceiveReply False asks for no reply; when no server holds the connection, the command
        ' is dropped without a log line.
        If oServer IsNot Nothing Then oServer.Command(lConnectionID, iApplicationID, oCommand, False)
    End Sub
#End Region

#Region "Scheduler"
    Private Sub OnScheduleJob(ByRef oJob As ISchedulerJob)
        SyncLock arrJobs
            arrJobs.Add(oJob)
        End SyncLock
    End Sub

    ''' <summary>Asks the clients for jobs every iRequestSeconds, and executes each job when its time has come.</summary>
    Private Sub ThreadScheduler(ByVal iRequestSeconds As Integer)
        ' Starting at Now makes the first round of RequestJobs run on the first pass.
        Dim oNextRequest As Date = Now
        ' WaitOne returns True once oStop is set, which ends the loop; otherwise each pass waits
        ' about a second, so a due job can run up to about a second late.
        Do Until oStop.WaitOne(1000)
            If Now >= oNextRequest Then
                ' The next request time is worked out before the clients are called and passed to
                ' them: with 60, RequestJobs gets Now plus 60 seconds.
                oNextRequest = Now.AddSeconds(iRequestSeconds)
                For Each oClient As ISchedulerClient In arrSchedulerClients
                    oClient.RequestJobs(oNextRequest)
                Next
            End If
            Dim arrDue As List(Of ISchedulerJob)
            SyncLock arrJobs
                ' Due jobs are taken out under the lock and run after it is released, so a long
                ' ExecuteJob does not hold up ScheduleJob on other threads.
                arrDue = arrJobs.FindAll(Function(oJob) oJob.ExecuteTime <= Now)
                arrJobs.RemoveAll(Function(oJob) arrDue.Contains(oJob))
            End SyncLock
            For Each oJob As ISchedulerJob In arrDue
                oJob.Client.ExecuteJob(oJob)
            Next
        Loop
    End Sub
#End Region

#Region "Stop"
    Private Sub ThreadInput()
        ' Lines read are ignored; only the end of input matters, for example when standard input
        ' is closed.
        Do While Console.In.ReadLine() IsNot Nothing
        Loop
        oStop.Set()
    End Sub

    Private Sub ThreadSignal()
        ' Blocks until the process gets SIGTERM or SIGINT.
        Mono.Unix.UnixSignal.WaitAny({New Mono.Unix.UnixSignal(Mono.Unix.Native.Signum.SIGTERM), New Mono.Unix.UnixSignal(Mono.Unix.Native.Signum.SIGINT)})
        oStop.Set()
    End Sub
#End Region

End Module

''' <summary>The log that the server hands its modules: timestamped lines to the console and to its file.</summary>
Friend Class HostLog
    Implements ILog

    ''' <summary>
    ''' Lines are appended to this file; an empty name means console output only.
    ''' </summary>
    Private ReadOnly sFile As String

    Public Sub New(ByVal sFile As String)
        Me.sFile = sFile
    End Sub

    Public Function Write(ByVal sMessage As String) As Boolean Implements ILog.Write
        Return Write(sMessage, "", 0)
    End Function

    Public Function Write(ByVal sMessage As String, ByVal sSource As String) As Boolean Implements ILog.Write
        Return Write(sMessage, sSource, 0)
    End Function

    Public Function Write(ByVal sMessage As String, ByVal sSource As String, ByVal lConnectionID As Long) As Boolean Implements ILog.Write
        ' Each line is a millisecond timestamp, the source, a bracketed connection ID when it is
        ' not 0, and the message, for example "... Server [3] Loaded".
        Dim sLine As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & sSource
        If lConnectionID <> 0 Then sLine &= " [" & CStr(lConnectionID) & "]"
        sLine &= " " & sMessage
        Try
            ' The lock keeps lines from different threads whole, and in the same order on the
            ' console and in the file.
            SyncLock Me
                Console.WriteLine(sLine)
                If sFile <> "" Then File.AppendAllText(sFile, sLine & Environment.NewLine)
            End SyncLock
            Return True
        Catch
            ' A failed write returns False instead of throwing; the console line may already have
            ' been written.
            Return False
        End Try
    End Function

    Public Function WriteEvent(ByVal eType As EventLogEntryType, ByVal sMessage As String) As Boolean Implements ILog.WriteEvent
        Return WriteEvent(eType, sMessage, "", 0)
    End Function

    Public Function WriteEvent(ByVal eType As EventLogEntryType, ByVal sMessage As String, ByVal sSource As String) As Boolean Implements ILog.WriteEvent
        Return WriteEvent(eType, sMessage, sSource, 0)
    End Function

    Public Function WriteEvent(ByVal eType As EventLogEntryType, ByVal sMessage As String, ByVal sSource As String, ByVal lConnectionID As Long) As Boolean Implements ILog.WriteEvent
        ' Events are ordinary lines with the entry type's name in front, for example "Error: " and
        ' then the message.
        Return Write(eType.ToString() & ": " & sMessage, sSource, lConnectionID)
    End Function

End Class
