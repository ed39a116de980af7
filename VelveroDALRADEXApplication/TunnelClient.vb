Imports Velvero.DALRADEXInterface

Partial Public Class Tunnel

    ' --------------------------------------------------------------
    ' Name: ServerStop
    ' In  : 
    ' Out : True = Success, False=Failed
    ' Does: Stop the application and close the tunnel connection
    ' --------------------------------------------------------------
    Public Function ServerStop() As Boolean Implements IApplication.ServerStop
        Try
            bApplicationRunning = False
            Connection(Nothing) = Nothing
            Log.Write("Stop " & Name)
            Return True
        Catch
            Log.AppError("ServerStop")
            Return False
        End Try
    End Function

    ' --------------------------------------------------------------
    ' Name: TCP_Closed
    ' In  : TCPClient oSender
    ' Out : 
    ' Does: The tunnel connection closed; the next send connects anew
    ' --------------------------------------------------------------
    Private Sub TCP_Closed(ByVal oSender As TCPTools.TCPClient)
        Try
            Log.Write("Tunnel connection closed")
            If oSender Is oTCPClient Then Connection(Nothing) = Nothing
        Catch
            Log.AppError("TCP_Closed")
        End Try
    End Sub

End Class
