Partial Public Class TCPServer

    Private Const iCheckTimeoutsDelay As Integer = 100

    ''' <summary>
    ''' Until Quit: raises ClientTimeout for each client whose TimeOut has run out, and drops the
    ''' clients that are closed or idle past their ConnectionTimeout.
    ''' </summary>
    Private Sub ThreadCheckTimeouts()
        Do Until bQuit
            Try
                oStats.CheckTimeouts += 1
                For Each oTCP As TCPClient In arrTCPClient
                    If Not oTCP.IsConnected OrElse oTCP.Idle() Then
                        oStats.CheckTimeoutsCleanDeadConnection += 1
                        LogWrite("Drop connection " & CStr(oTCP.ConnectionID) & " " & oTCP.RemoteIP & ":" & CStr(oTCP.RemotePort))
                        oTCP.Quit()
                        arrTCPClient.Remove(oTCP)
                    ElseIf oTCP.TimeOutExpired() Then
                        oStats.CheckTimeoutsClientTimeout += 1
                        RaiseEvent ClientTimeout(oTCP)
                    End If
                Next
            Catch
                LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
            End Try
            Threading.Thread.Sleep(iCheckTimeoutsDelay)
        Loop
    End Sub

End Class
