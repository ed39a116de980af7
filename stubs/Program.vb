' STAND-INS for the payment terminals and the bank host, which can't be had here.
Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' Runs a stand-in until its input ends:
'''   terminal-tcp &lt;host&gt; &lt;port&gt; [options]  the payment terminal on TCPSDI (BaxiTCP's frames)
'''   terminal-serial &lt;device&gt; [options]      the payment terminal on a serial line (BaxiLink's frames)
'''   bank &lt;port&gt;                             the bank host that Baxi's host connection reaches
'   ml30 &lt;device&gt;                          the ML30 terminal that ML30RS reaches (see ML30Terminal)
''' Terminal options: decline (refuses every card), wait (answers no purchase until interrupted),
''' bank (asks the bank host through the cash register before it answers), id=&lt;8 characters&gt;.
''' </summary>
Public Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Stubs.exe terminal-tcp <host> <port> [decline] [wait] [bank] [id=<terminal id>] | terminal-serial <device> [options] | bank <port> | ml30 <device> [nack] [silent] [request=<application>:<command>:<text>]")
            Return 1
        End If
        Select Case args(0)
            Case "terminal-tcp"
                Dim oClient As New TcpClient(args(1), CInt(args(2)))
                Dim oTerminal As New Terminal(New TcpLink(oClient.GetStream()), args.Skip(3).ToArray(), Console.Out)
                Start(AddressOf oTerminal.Run)
            Case "terminal-serial"
                Dim oTerminal As New Terminal(New SerialLink(args(1)), args.Skip(2).ToArray(), Console.Out)
                Start(AddressOf oTerminal.Run)
            Case "ml30"
                Dim oTerminal As New ML30Terminal(args(1), args.Skip(2).ToArray(), Console.Out)
                Start(AddressOf oTerminal.Run)
            Case "bank"
                Dim oBank As New BankHost(CInt(args(1)), Console.Out)
                Start(AddressOf oBank.Run)
            Case Else
                Return 1
        End Select
        Do While Console.In.ReadLine() IsNot Nothing
        Loop
        Return 0
    End Function

    ''' <summary>Runs the work on a background thread, which ends with the program.</summary>
    Public Sub Start(ByVal oWork As Threading.ThreadStart)
        Dim oThread As New Threading.Thread(oWork)
        oThread.IsBackground = True
        oThread.Start()
    End Sub

End Module
