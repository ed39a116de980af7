Imports System.IO

''' <summary>Runs a program of the build under Mono, as its user starts it.</summary>
Public Module Run

    ''' <summary>A loopback port that nothing listens on.</summary>
    Public Function FreePort() As Integer
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oListener.Start()
        Dim iPort As Integer = CType(oListener.LocalEndpoint, Net.IPEndPoint).Port
        oListener.Stop()
        Return iPort
    End Function

    ''' <summary>Waits up to iSeconds (15 s) for a condition.</summary>
    Public Function Until(ByVal oCondition As Func(Of Boolean), Optional ByVal iSeconds As Integer = 15) As Boolean
        Dim oEnd As Date = Now.AddSeconds(iSeconds)
        Do Until oCondition()
            If Now > oEnd Then Return False
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    Public Function TempFolder() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "velvero-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    ''' <summary>Starts the exe with mono in sWorkFolder, without a display, and waits for its end.</summary>
    Public Function Program(ByVal sExe As String, ByVal sArguments As String, ByVal sWorkFolder As String) As Integer
        Dim oInfo As New ProcessStartInfo("mono", """" & sExe & """ " & sArguments)
        oInfo.WorkingDirectory = sWorkFolder
        oInfo.UseShellExecute = False
        oInfo.EnvironmentVariables.Remove("DISPLAY")
        Using oProcess As Process = Process.Start(oInfo)
            If Not oProcess.WaitForExit(60000) Then oProcess.Kill()
            Return oProcess.ExitCode
        End Using
    End Function

End Module

''' <summary>
''' The server program started under Mono with a settings file that a test writes; its output
''' lines are kept. Disposing it ends its input, which stops it.
''' </summary>
Public Class ServerProcess
    Implements IDisposable

    Public ReadOnly Folder As String = TempFolder()
    Private ReadOnly oProcess As Process
    Private ReadOnly arrLines As New List(Of String)

    ''' <summary>sModules: the module elements of the settings file.</summary>
    Public Sub New(ByVal sModules As String, Optional ByVal sRootAttributes As String = "", Optional ByVal sPreload As String = Nothing)
        Dim sSettings As String = Path.Combine(Folder, "server.xml")
        File.WriteAllText(sSettings, "<DALRADEXServer log=""server.log"" " & sRootAttributes & ">" & sModules & "</DALRADEXServer>")
        Dim oInfo As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VelveroDALRADEXServer.exe") & """ """ & sSettings & """")
        oInfo.WorkingDirectory = Folder
        oInfo.UseShellExecute = False
        oInfo.RedirectStandardInput = True
        oInfo.RedirectStandardOutput = True
        If sPreload IsNot Nothing Then oInfo.EnvironmentVariables("LD_PRELOAD") = sPreload
        oProcess = Process.Start(oInfo)
        AddHandler oProcess.OutputDataReceived, Sub(oSender, e)
                                                    If e.Data IsNot Nothing Then SyncLock arrLines : arrLines.Add(e.Data) : End SyncLock
                                                End Sub
        oProcess.BeginOutputReadLine()
        WaitFor("Server Start")
    End Sub

    Public Function Lines() As List(Of String)
        SyncLock arrLines
            Return New List(Of String)(arrLines)
        End SyncLock
    End Function

    ''' <summary>Waits up to 20 s for an output line that contains sText.</summary>
    Public Function WaitFor(ByVal sText As String) As Boolean
        Dim oEnd As Date = Now.AddSeconds(20)
        Do Until Lines().Exists(Function(sLine) sLine.Contains(sText))
            If Now > oEnd Then Return False
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        oProcess.StandardInput.Close()
        If Not oProcess.WaitForExit(10000) Then oProcess.Kill()
    End Sub

End Class

''' <summary>The serial line's stand-in: a pty pair, COM port iPort at one end and Peer at the other.</summary>
Public Class SerialLine
    Implements IDisposable

    Public Shared ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs"))
    ''' <summary>The LD_PRELOAD for a server whose serial port is on the line.</summary>
    Public Shared ReadOnly Shim As String = Path.Combine(Stubs, "ptyshim.so")
    Public ReadOnly Peer As String = Path.Combine(Path.GetTempPath(), "velvero-peer-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly oProcess As Process

    Public Sub New(ByVal iPort As Integer)
        oProcess = Process.Start(New ProcessStartInfo("bash", Path.Combine(Stubs, "serial-line.sh") & " " & CStr(iPort) & " " & Peer) With {.UseShellExecute = False})
        Dim oEnd As Date = Now.AddSeconds(20)
        Do Until File.Exists(Peer) OrElse Now > oEnd
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>Stops socat with SIGTERM, so that it removes its links.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", CStr(oProcess.Id)).WaitForExit()
        oProcess.WaitForExit()
    End Sub

End Class
