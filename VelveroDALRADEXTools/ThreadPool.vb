Imports System.Threading

''' <summary>
''' Runs work on pooled threads: a thread that has finished waits for more work while no more
''' than MaxFree threads wait, and a new thread is made when none is free.
''' </summary>
Public Class ThreadPool

    Private ReadOnly iMaxFree As Integer
    Private ReadOnly arrWork As New Queue(Of ThreadStart)
    Private iFree, iUsed, iCreated As Integer
    Private bQuit As Boolean

    Public Sub New(ByVal iMaxFree As Integer)
        Me.iMaxFree = iMaxFree
    End Sub

    Public ReadOnly Property MaxFree() As Integer
        Get
            Return iMaxFree
        End Get
    End Property

    Public ReadOnly Property ThreadUsed() As Integer
        Get
            Return iUsed
        End Get
    End Property

    Public ReadOnly Property ThreadCreated() As Integer
        Get
            Return iCreated
        End Get
    End Property

    Public ReadOnly Property FreeLen() As Integer
        Get
            Return iFree
        End Get
    End Property

    ''' <summary>Runs oWork on a free thread, or on a new one. False after Quit.</summary>
    Public Function Start(ByVal oWork As ThreadStart) As Boolean
        SyncLock arrWork
            If bQuit Then Return False
            arrWork.Enqueue(oWork)
            If arrWork.Count <= iFree Then
                Monitor.Pulse(arrWork)
                Return True
            End If
            iCreated += 1
        End SyncLock
        Dim oThread As New Thread(AddressOf Worker)
        oThread.IsBackground = True
        oThread.Start()
        Return True
    End Function

    Private Sub Worker()
        Do
            Dim oWork As ThreadStart
            SyncLock arrWork
                Do While arrWork.Count = 0
                    If bQuit OrElse iFree >= iMaxFree Then Return
                    iFree += 1
                    Monitor.Wait(arrWork)
                    iFree -= 1
                Loop
                oWork = arrWork.Dequeue()
                iUsed += 1
            End SyncLock
            Try
                oWork()
            Catch
            End Try
            SyncLock arrWork
                iUsed -= 1
            End SyncLock
        Loop
    End Sub

    ''' <summary>Ends the waiting threads; work that runs goes on to its end.</summary>
    Public Sub Quit()
        SyncLock arrWork
            bQuit = True
            Monitor.PulseAll(arrWork)
        End SyncLock
    End Sub

End Class
