Imports System.IO.Ports
Imports System.Threading

''' <summary>
''' A serial line: COM port Port (on Unix the device /dev/ttyS&lt;Port-1&gt;) at Speed baud, 8 data
''' bits, one stop bit. A background reader buffers what arrives; Receive and WaitData work on
''' the buffer. Connect works again after Quit.
''' </summary>
Public Class RSClient
    Implements DALRADEXInterface.ISerialClient

    ''' <summary>The values of System.IO.Ports.Parity.</summary>
    Public Enum eParity
        None = 0
        Odd = 1
        Even = 2
        Mark = 3
        Space = 4
    End Enum

    Public Event Message(ByRef oSender As RSClient, ByVal sMessage As String)

    ''' <summary>
    ''' Port counts from 1: 1 gives COM1, or /dev/ttyS0 on Unix. Port, Speed and Parity take effect
    ''' only at the next Connect.
    ''' </summary>
    Public Port As Integer = 1
    Public Speed As Integer = 9600
    Public Parity As eParity = eParity.None
    Public DebugMode As Boolean
    Public WorkerEnabled As Boolean

    ''' <summary>
    ''' The current port, Nothing when not connected; a reader thread stops once this no longer
    ''' refers to its own port.
    ''' </summary>
    Private oPort As SerialPort
    Private ReadOnly arrBuffer As New List(Of Byte)

    Private ReadOnly Property PortName() As String
        Get
            If Environment.OSVersion.Platform = PlatformID.Unix Then Return "/dev/ttyS" & CStr(Port - 1)
            Return "COM" & CStr(Port)
        End Get
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' A local copy, so a Quit that sets oPort to Nothing between the two tests cannot
            ' cause a null reference.
            Dim oMine As SerialPort = oPort
            Return oMine IsNot Nothing AndAlso oMine.IsOpen
        End Get
    End Property

    Private Sub Write(ByVal sMessage As String)
        RaiseEvent Message(Me, PortName & " " & sMessage)
    End Sub

    Public Function Connect() As Boolean
        Try
            If IsConnected Then Return True
            Dim oNew As New SerialPort(PortName, Speed, CType(Parity, IO.Ports.Parity), 8, StopBits.One)
            ' While no data comes, Read throws TimeoutException every 500 ms, which lets the
            ' reader loop check whether its port is still current.
            oNew.ReadTimeout = 500
            oNew.Open()
            ' Cleared before the new port becomes current, so bytes left from an earlier
            ' connection are not taken as new.
            SyncLock arrBuffer
                arrBuffer.Clear()
            End SyncLock
            oPort = oNew
            ' The reader gets oNew, not the field, so after Quit and a new Connect the old reader
            ' sees another port and ends.
            Dim oThread As New Thread(Sub() ThreadReceive(oNew))
            oThread.IsBackground = True
            oThread.Start()
            Return True
        Catch ex As Exception
            Write("Connect: " & ex.Message)
            Return False
        End Try
    End Function

    Public Sub Quit()
        ' The exchange lets only one of several concurrent Quit calls close the port; the others
        ' find Nothing and return.
        Dim oMine As SerialPort = Interlocked.Exchange(oPort, Nothing)
        If oMine Is Nothing Then Return
        Try
            oMine.Close()
        Catch
        End Try
        SyncLock arrBuffer
            ' Wakes waiting WaitData calls so they see IsConnected False and return False at once
            ' rather than at their timeout.
            Monitor.PulseAll(arrBuffer)
        End SyncLock
    End Sub

    Private Sub ThreadReceive(ByVal oMine As SerialPort)
        Dim arrRead(4095) As Byte
        Do While oMine Is oPort
            Try
                Dim iRead As Integer = oMine.Read(arrRead, 0, arrRead.Length)
                SyncLock arrBuffer
                    For i As Integer = 0 To iRead - 1
                        arrBuffer.Add(arrRead(i))
                    Next
                    Monitor.PulseAll(arrBuffer)
                End SyncLock
                If DebugMode Then Write("Receive " & DALRADEXTools.GeneralConvert.Bytes2Hex(arrRead.Take(iRead).ToArray()))
            Catch ex As TimeoutException
            Catch ex As Exception
                If oMine Is oPort Then Write("Receive: " & ex.Message)
                Exit Do
            End Try
        Loop
    End Sub

    Public Function Send(ByVal arrData() As Byte) As Boolean
        Try
            ' Before Connect or after Quit oPort is Nothing, so this throws and Send returns False
            ' after a Message.
            oPort.Write(arrData, 0, arrData.Length)
            If DebugMode Then Write("Send " & DALRADEXTools.GeneralConvert.Bytes2Hex(arrData))
            Return True
        Catch ex As Exception
            Write("Send: " & ex.Message)
            Return False
        End Try
    End Function

    Public Function Send(ByVal bData As Byte) As Boolean
        Return Send(New Byte() {bData})
    End Function

    Public ReadOnly Property ReceiveBufferLen() As Integer
        Get
            SyncLock arrBuffer
                Return arrBuffer.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>Takes all the buffered bytes.</summary>
    Public Function Receive() As Byte()
        Return Receive(Integer.MaxValue)
    End Function

    ''' <summary>Takes the first iCount buffered bytes, or all of them where fewer are buffered.</summary>
    Public Function Receive(ByVal iCount As Integer) As Byte()
        SyncLock arrBuffer
            ' Receive(10) with 3 bytes buffered returns those 3 and leaves the buffer empty.
            iCount = Math.Min(iCount, arrBuffer.Count)
            Dim arrData() As Byte = arrBuffer.GetRange(0, iCount).ToArray()
            arrBuffer.RemoveRange(0, iCount)
            Return arrData
        End SyncLock
    End Function

    ''' <summary>True once iBytes bytes are buffered; False when iTimeOut ms pass first.</summary>
    Public Function WaitData(ByVal iTimeOut As Integer, Optional ByVal iBytes As Integer = 1) As Boolean
        ' Ticks are 100 ns, so dividing by 10000 gives milliseconds; iTimeOut 2000 sets the
        ' deadline 2000 ms from now.
        Dim lEnd As Long = Now.Ticks \ 10000 + iTimeOut
        SyncLock arrBuffer
            Do While arrBuffer.Count < iBytes
                Dim lLeft As Long = lEnd - Now.Ticks \ 10000
                If lLeft <= 0 OrElse Not IsConnected Then Return False
                ' Each wait lasts at most 500 ms, so the deadline and the connection are rechecked
                ' even without a pulse; with no data, 1200 ms left gives waits of 500, 500 and
                ' 200.
                Monitor.Wait(arrBuffer, CInt(Math.Min(lLeft, 500)))
            Loop
            Return True
        End SyncLock
    End Function

End Class
