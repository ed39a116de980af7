Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' One TCP connection, accepted by a TCPServer (Socket) or made out (Connect). A background reader
''' buffers what arrives; Received is raised on another thread while data stays buffered, so a
''' handler may wait for more with WaitData. Receive, Peek and WaitData work on the buffer.
''' </summary>
Public Class TCPClient

    Public Delegate Sub ReceivedEventHandler(ByVal oSender As TCPClient, ByVal iBytes As Integer)

    Public Event Closed(ByVal oSender As TCPClient)
    Public Event Connected(ByVal oSender As TCPClient)
    Public Event Message(ByVal oSender As TCPClient, ByVal sMessage As String)

    Private oReceivedHandlers As ReceivedEventHandler

    ''' <summary>
    ''' Raised after bytes are buffered; they stay buffered until Receive. A handler attached
    ''' after the bytes came gets them too.
    ''' </summary>
    Public Custom Event Received As ReceivedEventHandler
        AddHandler(ByVal oHandler As ReceivedEventHandler)
            oReceivedHandlers = CType([Delegate].Combine(oReceivedHandlers, oHandler), ReceivedEventHandler)
            oDataArrived.Set()
        End AddHandler
        RemoveHandler(ByVal oHandler As ReceivedEventHandler)
            oReceivedHandlers = CType([Delegate].Remove(oReceivedHandlers, oHandler), ReceivedEventHandler)
        End RemoveHandler
        RaiseEvent(ByVal oSender As TCPClient, ByVal iBytes As Integer)
            Dim oHandlers As ReceivedEventHandler = oReceivedHandlers
            If oHandlers IsNot Nothing Then oHandlers(oSender, iBytes)
        End RaiseEvent
    End Event

    Public ConnectionID As Long
    Public Name As String = ""
    Public DebugMode As Boolean
    Public WorkerEnabled As Boolean
    ''' <summary>Seconds without traffic after which the server drops the connection; 0 never.</summary>
    Public ConnectionTimeout As Integer
    ''' <summary>Where set, the reader and the event threads run on it.</summary>
    Public ThreadPool As DALRADEXTools.ThreadPool

    Private oSocket As Socket
    Private sRemoteIP As String = ""
    Private iRemotePort As Integer
    Private ReadOnly arrBuffer As New List(Of Byte)
    ''' <summary>Set when bytes arrive, a Received handler is attached or the connection closes; one per connection.</summary>
    Private oDataArrived As New AutoResetEvent(False)
    Private ReadOnly oReady As New AutoResetEvent(True)
    Private iClosed As Integer = 1
    Private iTimeOut As Integer
    Private lTimeOutAt As Long

    Private lTotalSend, lTotalReceived As Long
    Private oLastConnect, oLastSend, oLastReceive As Date

#Region "Properties"
    Public ReadOnly Property RemoteIP() As String
        Get
            Return sRemoteIP
        End Get
    End Property

    Public ReadOnly Property RemotePort() As Integer
        Get
            Return iRemotePort
        End Get
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return iClosed = 0
        End Get
    End Property

    Public ReadOnly Property ReceiveBufferLen() As Integer
        Get
            SyncLock arrBuffer
                Return arrBuffer.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Milliseconds, one-shot: a value above 0 arms it, 0 disarms it. When it runs out the
    ''' server raises ClientTimeout once.
    ''' </summary>
    Public Property TimeOut() As Integer
        Get
            Return iTimeOut
        End Get
        Set(ByVal iValue As Integer)
            iTimeOut = iValue
            If iValue > 0 Then lTimeOutAt = Now.Ticks \ 10000 + iValue Else lTimeOutAt = 0
        End Set
    End Property

    ''' <summary>True once an armed TimeOut has run out; it disarms the TimeOut.</summary>
    Friend Function TimeOutExpired() As Boolean
        Dim lAt As Long = lTimeOutAt
        If lAt = 0 OrElse Now.Ticks \ 10000 < lAt Then Return False
        lTimeOutAt = 0
        Return True
    End Function

    ''' <summary>True when ConnectionTimeout seconds have passed without traffic.</summary>
    Friend Function Idle() As Boolean
        If ConnectionTimeout <= 0 Then Return False
        Dim oLast As Date = oLastConnect
        If oLastSend > oLast Then oLast = oLastSend
        If oLastReceive > oLast Then oLast = oLastReceive
        Return Now.Subtract(oLast).TotalSeconds > ConnectionTimeout
    End Function

    Public ReadOnly Property TotalSend() As Long
        Get
            Return lTotalSend
        End Get
    End Property

    Public ReadOnly Property TotalReceived() As Long
        Get
            Return lTotalReceived
        End Get
    End Property

    Public ReadOnly Property LastConnect() As Date
        Get
            Return oLastConnect
        End Get
    End Property

    Public ReadOnly Property LastSend() As Date
        Get
            Return oLastSend
        End Get
    End Property

    Public ReadOnly Property LastReceive() As Date
        Get
            Return oLastReceive
        End Get
    End Property
#End Region

#Region "Connection"
    ''' <summary>Takes a socket that a listener accepted and starts receiving.</summary>
    Public Function Socket(ByVal oAccepted As Socket) As Boolean
        Try
            Dim oEndPoint As IPEndPoint = CType(oAccepted.RemoteEndPoint, IPEndPoint)
            sRemoteIP = oEndPoint.Address.ToString()
            iRemotePort = oEndPoint.Port
            Start(oAccepted)
            Return True
        Catch ex As Exception
            RaiseEvent Message(Me, Name & " Socket: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Connects to sIP:iPort; bWorkerEnabled sets WorkerEnabled. After Quit it connects anew.</summary>
    Public Function Connect(ByVal sIP As String, ByVal iPort As Integer, Optional ByVal bWorkerEnabled As Boolean = False) As Boolean
        Try
            If bWorkerEnabled Then WorkerEnabled = True
            Dim oNew As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            oNew.Connect(IPAddress.Parse(sIP), iPort)
            sRemoteIP = sIP
            iRemotePort = iPort
            Start(oNew)
            RaiseEvent Connected(Me)
            Return True
        Catch ex As Exception
            RaiseEvent Message(Me, Name & " Connect " & sIP & ":" & CStr(iPort) & ": " & ex.Message)
            Return False
        End Try
    End Function

    Private Sub Start(ByVal oNew As Socket)
        oNew.NoDelay = True
        SyncLock arrBuffer
            arrBuffer.Clear()
        End SyncLock
        Dim oArrived As New AutoResetEvent(False)
        oDataArrived = oArrived
        oSocket = oNew
        oLastConnect = Now
        iClosed = 0
        RunThread(Sub() ThreadReceive(oNew, oArrived))
        RunThread(Sub() ThreadEvents(oNew, oArrived))
    End Sub

    Private Sub RunThread(ByVal oWork As ThreadStart)
        If ThreadPool IsNot Nothing AndAlso ThreadPool.Start(oWork) Then Return
        Dim oThread As New Thread(oWork)
        oThread.IsBackground = True
        oThread.Name = "TCPClient " & Name
        oThread.Start()
    End Sub

    ''' <summary>Closes the connection and raises Closed, once however often it is called.</summary>
    Public Sub Quit()
        If Interlocked.Exchange(iClosed, 1) <> 0 Then Return
        Try
            oSocket.Shutdown(SocketShutdown.Both)
        Catch
        End Try
        oSocket.Close()
        oDataArrived.Set()
        SyncLock arrBuffer
            Monitor.PulseAll(arrBuffer)
        End SyncLock
        RaiseEvent Closed(Me)
    End Sub
#End Region

#Region "Send and receive"
    Public Function Send(ByVal arrData() As Byte) As Boolean
        Try
            If arrData Is Nothing OrElse arrData.Length = 0 Then Return True
            oSocket.Send(arrData)
            Interlocked.Add(lTotalSend, arrData.Length)
            oLastSend = Now
            If DebugMode Then RaiseEvent Message(Me, Name & " Send " & DALRADEXTools.GeneralConvert.Bytes2Hex(arrData))
            Return True
        Catch ex As Exception
            RaiseEvent Message(Me, Name & " Send: " & ex.Message)
            Quit()
            Return False
        End Try
    End Function

    Private Sub ThreadReceive(ByVal oMySocket As Socket, ByVal oArrived As AutoResetEvent)
        Dim arrRead(8191) As Byte
        Try
            Do
                Dim iRead As Integer = oMySocket.Receive(arrRead)
                If iRead <= 0 Then Exit Do
                SyncLock arrBuffer
                    For i As Integer = 0 To iRead - 1
                        arrBuffer.Add(arrRead(i))
                    Next
                    Monitor.PulseAll(arrBuffer)
                End SyncLock
                Interlocked.Add(lTotalReceived, iRead)
                oLastReceive = Now
                oArrived.Set()
            Loop
        Catch
        End Try
        If oMySocket Is oSocket Then Quit()
    End Sub

    ''' <summary>Raises Received while data stays buffered and the handlers take some of it.</summary>
    Private Sub ThreadEvents(ByVal oMySocket As Socket, ByVal oArrived As AutoResetEvent)
        Do
            oArrived.WaitOne()
            If Not IsConnected OrElse oMySocket IsNot oSocket Then Exit Do
            Dim iBefore As Integer = ReceiveBufferLen
            Do While iBefore > 0 AndAlso oReceivedHandlers IsNot Nothing
                Try
                    RaiseEvent Received(Me, iBefore)
                Catch ex As Exception
                    RaiseEvent Message(Me, Name & " Received: " & ex.Message)
                End Try
                Dim iAfter As Integer = ReceiveBufferLen
                If iAfter >= iBefore Then Exit Do
                iBefore = iAfter
            Loop
        Loop
    End Sub

    ''' <summary>Takes all the buffered bytes.</summary>
    Public Function Receive() As Byte()
        Return Receive(Integer.MaxValue)
    End Function

    ''' <summary>Takes the first iCount buffered bytes, or all of them where fewer are buffered.</summary>
    Public Function Receive(ByVal iCount As Integer) As Byte()
        SyncLock arrBuffer
            iCount = Math.Min(iCount, arrBuffer.Count)
            Dim arrData() As Byte = arrBuffer.GetRange(0, iCount).ToArray()
            arrBuffer.RemoveRange(0, iCount)
            If DebugMode AndAlso iCount > 0 Then RaiseEvent Message(Me, Name & " Receive " & DALRADEXTools.GeneralConvert.Bytes2Hex(arrData))
            Return arrData
        End SyncLock
    End Function

    ''' <summary>A copy of the buffered bytes, left in the buffer; Nothing when it is empty.</summary>
    Public Function Peek() As Byte()
        SyncLock arrBuffer
            If arrBuffer.Count = 0 Then Return Nothing
            Return arrBuffer.ToArray()
        End SyncLock
    End Function

    ''' <summary>True once iBytes bytes are buffered; False when iTimeOut ms pass or the connection closes first.</summary>
    Public Function WaitData(ByVal iTimeOut As Integer, Optional ByVal iBytes As Integer = 1) As Boolean
        Dim lEnd As Long = Now.Ticks \ 10000 + iTimeOut
        SyncLock arrBuffer
            Do While arrBuffer.Count < iBytes
                Dim lLeft As Long = lEnd - Now.Ticks \ 10000
                If lLeft <= 0 OrElse Not IsConnected Then Return False
                Monitor.Wait(arrBuffer, CInt(Math.Min(lLeft, 1000)))
            Loop
            Return True
        End SyncLock
    End Function

    ''' <summary>Takes the connection for exclusive use; False when iTimeOut ms pass first (0: only a try).</summary>
    Public Function ReadyGet(Optional ByVal iTimeOut As Integer = 0) As Boolean
        Return oReady.WaitOne(iTimeOut)
    End Function

    ''' <summary>Gives the connection back, and raises Received for bytes that came while it was taken; harmless when it was not taken.</summary>
    Public Sub ReadySet()
        oReady.Set()
        If ReceiveBufferLen > 0 Then oDataArrived.Set()
    End Sub
#End Region

End Class
