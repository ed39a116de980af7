Imports System.IO

''' <summary>Runs a program of the build under Mono, as its user starts it.</summary>
Public Module Run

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
