''' <summary>
''' A byte buffer written at its end and read from its start; Read takes the bytes out, Peek
''' leaves them. It grows past the size it is made with.
''' </summary>
Public Class BufferAllocated

    Private ReadOnly arrData As List(Of Byte)

    Public Sub New(ByVal iSize As Integer)
        arrData = New List(Of Byte)(iSize)
    End Sub

    Public ReadOnly Property Len() As Integer
        Get
            SyncLock arrData
                Return arrData.Count
            End SyncLock
        End Get
    End Property

    Public Sub Write(ByVal bValue As Byte)
        SyncLock arrData
            arrData.Add(bValue)
        End SyncLock
    End Sub

    Public Sub Write(ByVal arrBytes() As Byte)
        If arrBytes Is Nothing Then Return
        SyncLock arrData
            arrData.AddRange(arrBytes)
        End SyncLock
    End Sub

    ''' <summary>Takes out all the bytes.</summary>
    Public Function Read() As Byte()
        SyncLock arrData
            Return Read(arrData.Count)
        End SyncLock
    End Function

    ''' <summary>Takes out the first iCount bytes.</summary>
    Public Function Read(ByVal iCount As Integer) As Byte()
        SyncLock arrData
            Dim arrBytes() As Byte = arrData.GetRange(0, iCount).ToArray()
            arrData.RemoveRange(0, iCount)
            Return arrBytes
        End SyncLock
    End Function

    ''' <summary>A copy of all the bytes, Nothing when there are none.</summary>
    Public Function Peek() As Byte()
        SyncLock arrData
            If arrData.Count = 0 Then Return Nothing
            Return arrData.ToArray()
        End SyncLock
    End Function

    Public Sub Clear()
        SyncLock arrData
            arrData.Clear()
        End SyncLock
    End Sub

End Class

''' <summary>A BufferAllocated made without a size.</summary>
Public Class BufferAllocatedDynamic
    Inherits BufferAllocated

    Public Sub New()
        MyBase.New(0)
    End Sub

    Public Sub New(ByVal iSize As Integer)
        MyBase.New(iSize)
    End Sub
End Class

''' <summary>The buffer that one thread at a time uses.</summary>
Public Class UnsafeBufferAllocatedDynamic
    Inherits BufferAllocatedDynamic

    Public Sub New()
    End Sub

    Public Sub New(ByVal iSize As Integer)
        MyBase.New(iSize)
    End Sub
End Class
