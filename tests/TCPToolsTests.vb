Imports System.Threading
Imports Velvero.DALRADEXTools
Imports Velvero.TCPTools
Imports Xunit

''' <summary>
''' Each test gets its own TCPServer listening on a fresh loopback port. Its handlers number clients
''' from 42, answer four bytes in upper case followed by the ID, and record closes and timeouts.
''' </summary>
Public Class TCPToolsTests
    Implements IDisposable

    Private ReadOnly iPort As Integer = FreePort()
    Private WithEvents oServer As New TCPServer
    ''' <summary>
    ''' Interlocked.Increment returns the raised value, so the first client gets 42 and the second
    ''' 43. The tests look clients up by these IDs.
    ''' </summary>
    Private lNextID As Long = 41
    Private ReadOnly arrClosed As New List(Of Long)
    Private ReadOnly oTimedOut As New ManualResetEvent(False)
    Private ReadOnly arrClients As New List(Of TCPClient)

    Public Sub New()
        Assert.True(oServer.StartListen(iPort))
    End Sub

    ''' <summary>
    ''' Quits the server and every client that Connect made, so no socket outlives the test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        oServer.Quit()
        For Each oClient As TCPClient In arrClients
            oClient.Quit()
        Next
    End Sub

    Private Sub oServer_ClientConnected(ByVal oTCP As TCPClient) Handles oServer.ClientConnected
        oTCP.ConnectionID = Interlocked.Increment(lNextID)
    End Sub

    ''' <summary>
    ''' Waits up to 2 s for four bytes, so a request split over several reads is still answered
    ''' whole. For ping from client 42 it sends PING42.
    ''' </summary>
    Private Sub oServer_ClientReceived(ByVal oTCP As TCPClient, ByVal iBytes As Integer) Handles oServer.ClientReceived
        If oTCP.WaitData(2000, 4) Then oTCP.Send(GeneralConvert.String2Bytes(GeneralConvert.Bytes2String(oTCP.Receive(4)).ToUpper() & CStr(oTCP.ConnectionID)))
    End Sub

    Private Sub oServer_ClientClosed(ByVal oTCP As TCPClient) Handles oServer.ClientClosed
        SyncLock arrClosed
            arrClosed.Add(oTCP.ConnectionID)
        End SyncLock
    End Sub

    Private Sub oServer_ClientTimeout(ByVal oTCP As TCPClient) Handles oServer.ClientTimeout
        oTimedOut.Set()
    End Sub

    Private Function Connect() As TCPClient
        Dim oClient As New TCPClient
        ' The client is added before connecting, so Dispose quits it even when the connect
        ' assertion fails.
        arrClients.Add(oClient)
        Assert.True(oClient.Connect("127.0.0.1", iPort))
        Return oClient
    End Function

    <Fact>
    Public Sub ClientAndServerExchangeData()
        Dim oClient As TCPClient = Connect()
        Dim iReceived As Integer
        AddHandler oClient.Received, Sub(oSender, iBytes) iReceived = iBytes

        ' Sent in two parts: the server's handler waits for the rest.
        Assert.True(oClient.Send(GeneralConvert.String2Bytes("pi")))
        ' The pause lets the first two bytes arrive alone, which is the case the handler's wait
        ' covers.
        Thread.Sleep(100)
        Assert.True(oClient.Send(GeneralConvert.String2Bytes("ng")))

        Assert.True(oClient.WaitData(5000, 6))
        Assert.True(Until(Function() iReceived = 6))
        ' Peek leaves the bytes in place, so the Receive below still gets all six.
        Assert.Equal("PING", GeneralConvert.Bytes2String(oClient.Peek()).Substring(0, 4))
        Assert.Equal("PING42", GeneralConvert.Bytes2String(oClient.Receive()))
        Assert.Equal(0, oClient.ReceiveBufferLen)
        Assert.False(oClient.WaitData(200))
        Assert.NotNull(oServer.GetClientByConnectionID(42))
    End Sub

    <Fact>
    Public Sub ClientTimeoutFiresOnce()
        Connect()
        Assert.True(Until(Function() oServer.GetClientByConnectionID(42) IsNot Nothing))
        ' Sets a 200 ms timeout on the server's side of the connection. The event must fire within
        ' 3 s and, once reset, must not fire again within 500 ms.
        oServer.GetClientByConnectionID(42).TimeOut = 200
        Assert.True(oTimedOut.WaitOne(3000))
        oTimedOut.Reset()
        Assert.False(oTimedOut.WaitOne(500))
    End Sub

    <Fact>
    Public Sub ClosedClientLeavesTheList()
        Dim oClient As TCPClient = Connect()
        Assert.True(Until(Function() oServer.GetClientByConnectionID(42) IsNot Nothing))
        oClient.Quit()
        Assert.True(Until(Function() arrClosed.Contains(42)))
        Assert.Null(oServer.GetClientByConnectionID(42))
    End Sub

    <Fact>
    Public Sub ClientPastMaxClientCountIsRefused()
        ' With room for only two clients, the third is dropped while the first two stay connected.
        oServer.Settings.Write("MaxClientCount", 2)
        Dim oFirst As TCPClient = Connect(), oSecond As TCPClient = Connect()
        ' Waiting for ID 43 makes sure both earlier clients are counted before the third one
        ' connects.
        Assert.True(Until(Function() oServer.GetClientByConnectionID(43) IsNot Nothing))
        Dim oThird As TCPClient = Connect()
        Assert.True(Until(Function() Not oThird.IsConnected))
        Assert.True(oFirst.IsConnected AndAlso oSecond.IsConnected)
    End Sub

    <Fact>
    Public Sub QuitClosesListenerAndClients()
        Dim oClient As TCPClient = Connect()
        Dim bClosed As Boolean
        AddHandler oClient.Closed, Sub(oSender) bClosed = True
        Assert.True(Until(Function() oServer.GetClientByConnectionID(42) IsNot Nothing))

        ' Quit must close the accepted client, which fires Closed on the client side, and must
        ' stop listening, so a new Connect fails.
        Assert.True(oServer.Quit())

        Assert.True(Until(Function() bClosed))
        Assert.False(New TCPClient().Connect("127.0.0.1", iPort))
    End Sub

End Class
