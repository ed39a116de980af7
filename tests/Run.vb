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

    ''' <summary>Waits up to 5 s for a condition.</summary>
    Public Function Until(ByVal oCondition As Func(Of Boolean)) As Boolean
        Dim oEnd As Date = Now.AddSeconds(5)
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
