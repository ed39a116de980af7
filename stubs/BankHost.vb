' STAND-IN for the bank host that Baxi's host connection reaches.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The bank host: it takes requests of a 2-byte length (most significant first) and the request,
''' and approves each with an authorisation code that it computes from the request:
''' "APPROVED &lt;6 digits&gt; &lt;request&gt;", framed the same way.
''' </summary>
Public Class BankHost

    Private ReadOnly oListener As TcpListener
    Private ReadOnly oOut As TextWriter

    Public Sub New(ByVal iPort As Integer, ByVal oOut As TextWriter)
        oListener = New TcpListener(IPAddress.Loopback, iPort)
        oListener.Start()
        Me.oOut = oOut
    End Sub

    Public Sub Run()
        Do
            Dim oClient As TcpClient = oListener.AcceptTcpClient()
            Start(Sub() Serve(oClient.GetStream()))
        Loop
    End Sub

    Private Sub Serve(ByVal oStream As NetworkStream)
        Try
            Dim oReader As New BinaryReader(oStream)
            Do
                Dim arrLength() As Byte = oReader.ReadBytes(2)
                If arrLength.Length < 2 Then Return
                Dim sRequest As String = DALRADEXTools.GeneralConvert.Bytes2String(oReader.ReadBytes(arrLength(0) * 256 + arrLength(1)))
                Dim iCode As Integer = 0
                For Each c As Char In sRequest
                    iCode = (iCode * 31 + AscW(c)) Mod 1000000
                Next
                Dim arrAnswer() As Byte = DALRADEXTools.GeneralConvert.String2Bytes("APPROVED " & iCode.ToString("000000") & " " & sRequest)
                SyncLock oOut
                    oOut.WriteLine("Bank " & sRequest & " -> " & iCode.ToString("000000"))
                    oOut.Flush()
                End SyncLock
                oStream.Write({CByte(arrAnswer.Length \ 256), CByte(arrAnswer.Length Mod 256)}, 0, 2)
                oStream.Write(arrAnswer, 0, arrAnswer.Length)
            Loop
        Catch
        End Try
    End Sub

End Class
