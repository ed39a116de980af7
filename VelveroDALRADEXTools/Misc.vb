Imports System.IO
Imports System.Net
Imports Velvero.DALRADEXInterface

''' <summary>Reads and writes whole files; False or Nothing instead of an exception.</summary>
Public NotInheritable Class FileMisc

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Gives Nothing when the read fails, because sText starts as Nothing and the other overload
    ''' assigns it only on success.
    ''' </summary>
    Public Shared Function FileRead(ByVal sPath As String) As String
        Dim sText As String = Nothing
        FileRead(sPath, sText)
        Return sText
    End Function

    ''' <summary>
    ''' Any exception, such as a missing file or a denied access, becomes False, and sText then
    ''' keeps the value it was passed.
    ''' </summary>
    Public Shared Function FileRead(ByVal sPath As String, ByRef sText As String) As Boolean
        Try
            sText = File.ReadAllText(sPath)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' File.WriteAllText creates the file or replaces its contents; every failure gives False
    ''' instead of an exception.
    ''' </summary>
    Public Shared Function FileWrite(ByVal sPath As String, ByVal sText As String) As Boolean
        Try
            File.WriteAllText(sPath, sText)
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Shared Function FileWrite(ByVal sPath As String, ByVal arrBytes() As Byte) As Boolean
        Try
            File.WriteAllBytes(sPath, arrBytes)
            Return True
        Catch
            Return False
        End Try
    End Function

End Class

Public NotInheritable Class NetMisc

    Private Sub New()
    End Sub

    ''' <summary>The addresses of a host name or address; Nothing when it does not resolve.</summary>
    Public Shared Function ResolveAddressList(ByVal sHost As String) As IPAddress()
        Try
            Dim arrAddresses() As IPAddress = Dns.GetHostAddresses(sHost)
            ' An empty list becomes Nothing as well, so a caller tests only for Nothing whether
            ' the lookup failed or found no address.
            If arrAddresses.Length = 0 Then Return Nothing
            Return arrAddresses
        Catch
            Return Nothing
        End Try
    End Function

End Class

Public NotInheritable Class FastDate

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each read gives Date.Now afresh; nothing is cached here.
    ''' </summary>
    Public Shared ReadOnly Property Now() As Date
        Get
            Return Date.Now
        End Get
    End Property

End Class

''' <summary>A job that a scheduler client hands to the host, to be executed at ExecuteTime.</summary>
Public Class SchedulerJob
    Implements ISchedulerJob

    ''' <summary>
    ''' ReadOnly fixes which object Data refers to at construction; that object itself can still be
    ''' changed through it.
    ''' </summary>
    Public ReadOnly Data As Object
    Private ReadOnly oClient As ISchedulerClient
    Private ReadOnly iJobID As Integer
    Private ReadOnly oExecuteTime As Date

    ''' <summary>
    ''' The four values are stored as given, without checks, and cannot change afterwards.
    ''' </summary>
    Public Sub New(ByVal oClient As ISchedulerClient, ByVal iJobID As Integer, ByVal oExecuteTime As Date, ByVal oData As Object)
        Me.oClient = oClient
        Me.iJobID = iJobID
        Me.oExecuteTime = oExecuteTime
        Data = oData
    End Sub

    Public ReadOnly Property Client() As ISchedulerClient Implements ISchedulerJob.Client
        Get
            Return oClient
        End Get
    End Property

    Public ReadOnly Property JobID() As Integer Implements ISchedulerJob.JobID
        Get
            Return iJobID
        End Get
    End Property

    ''' <summary>
    ''' Returned exactly as the creator passed it, so whether it is local or UTC depends on that
    ''' caller.
    ''' </summary>
    Public ReadOnly Property ExecuteTime() As Date Implements ISchedulerJob.ExecuteTime
        Get
            Return oExecuteTime
        End Get
    End Property

End Class
