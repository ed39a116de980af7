''' <summary>
''' A thread-guarded singly linked list whose node type also serves as its enumerator.
''' SafeCollection keeps head and tail nodes and a count, and it locks on itself to append at the
''' tail or unlink a node. Enumeration starts from a fresh empty node whose Next is the head. Each
''' MoveNext copies the following node's item and link into that enumerator, so the list's own nodes
''' are never changed while walking. Remove uses reference identity for objects and value equality
''' for value types.
''' </summary>
Public Class SafeCollectionEnum
    Implements IEnumerator
    ''' <summary>
    ''' In a list node this is the stored item; in an enumerator it is the item that Current
    ''' returns.
    ''' </summary>
    Friend oObject As Object
    ''' <summary>
    ''' In a list node this links to the following node; in an enumerator it is the node the next
    ''' MoveNext reads from.
    ''' </summary>
    Friend oNext As SafeCollectionEnum

    Public Property [Object]() As Object
        Get
            [Object] = oObject
        End Get
        Set(ByVal Value As Object)
            oObject = Value
        End Set
    End Property

    Public Property [Next]() As SafeCollectionEnum
        Get
            [Next] = oNext
        End Get
        Set(ByVal Value As SafeCollectionEnum)
            oNext = Value
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByRef oNew As Object)
        oObject = oNew
    End Sub

    Private ReadOnly Property IEnumerator_Current() As Object Implements IEnumerator.Current
        Get
            IEnumerator_Current = oObject
        End Get
    End Property

    ''' <summary>
    ''' Moves by copying rather than by following a pointer. For A→B the enumerator starts with
    ''' Next=A; the first call gives Current=A and Next=B, the second gives Current=B and
    ''' Next=Nothing, and the third returns False with Current still B.
    ''' </summary>
    Private Function IEnumerator_MoveNext() As Boolean Implements IEnumerator.MoveNext
        Dim oNew As SafeCollectionEnum

        oNew = oNext
        If (oNew Is Nothing) Then
            IEnumerator_MoveNext = False
        Else
            oObject = oNew.Object
            oNext = oNew.Next
            IEnumerator_MoveNext = True
        End If
    End Function

    ''' <summary>
    ''' Leaves the position unchanged, so starting over needs a new enumerator from GetEnumerator.
    ''' </summary>
    Public Sub Reset() Implements IEnumerator.Reset

    End Sub
End Class

Public Class SafeCollection
    Implements ICollection
    ''' <summary>
    ''' Head and tail are both Nothing exactly when the list is empty, and removals keep them that
    ''' way.
    ''' </summary>
    Private oFirst As SafeCollectionEnum
    Private oLast As SafeCollectionEnum
    Private iCount As Integer = 0

    ''' <summary>
    ''' Appends under the lock. On an empty list the new node becomes both head and tail, otherwise
    ''' the old tail is linked to it.
    ''' </summary>
    Public Function Add(ByVal oNew As Object) As Boolean
        Dim oInternal As New SafeCollectionEnum(oNew)
        Dim oLastItem As SafeCollectionEnum

        SyncLock (Me)
            oLastItem = oLast
            oLast = oInternal
            If (oLastItem Is Nothing) Then
                oFirst = oInternal
            Else
                oLastItem.Next = oInternal
            End If
            iCount += 1
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Reached from Remove only for value-type arguments.
    ''' </summary>
    Private Function RemoveValue(ByRef oRemove As Object) As Boolean
        Dim oCheck As SafeCollectionEnum

        If (oFirst Is Nothing) Then
            Return False
        End If

        SyncLock (Me)
            oCheck = oFirst
            If (oCheck Is Nothing) Then
                Return False
            End If
            ' Equals compares by value, so a boxed 5 matches another boxed 5; Is would compare the
            ' boxes. Strings, objects and Nothing never match a number. Only the first match is
            ' removed.
            If (Object.Equals(oCheck.Object, oRemove)) Then
                ' Unlinks the head, and if it was the only node the tail is cleared as well.
                oFirst = oCheck.Next
                If (oFirst Is Nothing) Then
                    oLast = Nothing
                End If
                iCount -= 1
                Return True
            End If
            ' oCheck trails one node behind the candidate so its link can skip the match. If the
            ' removed node was the tail, oCheck becomes the new tail.
            While Not (oCheck.Next Is Nothing)
                If (Object.Equals(oCheck.Next.Object, oRemove)) Then
                    oCheck.Next = oCheck.Next.Next
                    If (oCheck.Next Is Nothing) Then
                        oLast = oCheck
                    End If
                    iCount -= 1
                    Return True
                End If
                oCheck = oCheck.Next
            End While
            Return False
        End SyncLock
    End Function

    Public Function Remove(ByVal oRemove As Object) As Boolean
        Dim oCheck As SafeCollectionEnum

        If (oFirst Is Nothing) Then
            Return False
        End If

        ' A boxed value would never match by identity, so value types are sent to equality
        ' matching instead.
        If (TypeOf (oRemove) Is ValueType) Then
            Return RemoveValue(oRemove)
        End If

        SyncLock (Me)
            oCheck = oFirst
            If (oCheck Is Nothing) Then
                Return False
            End If
            ' Identity match, so an equal but distinct string or object is not removed.
            If (oCheck.Object Is oRemove) Then
                oFirst = oCheck.Next
                If (oFirst Is Nothing) Then
                    oLast = Nothing
                End If
                iCount -= 1
                Return True
            End If
            While Not (oCheck.Next Is Nothing)
                If (oCheck.Next.Object Is oRemove) Then
                    oCheck.Next = oCheck.Next.Next
                    If (oCheck.Next Is Nothing) Then
                        oLast = oCheck
                    End If
                    iCount -= 1
                    Return True
                End If
                oCheck = oCheck.Next
            End While
            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns an empty starting node that points at the current head, so the first MoveNext yields
    ''' the first item. No lock is taken here.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Dim oReturn As New SafeCollectionEnum

        oReturn.Next = oFirst
        Return oReturn
    End Function

    ''' <summary>
    ''' Writes items in list order starting at index, so the array needs room for Count slots from
    ''' there.
    ''' </summary>
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        Dim oEnumerator As IEnumerator

        Try
            oEnumerator = GetEnumerator()
            While oEnumerator.MoveNext
                array(index) = oEnumerator.Current
                index += 1
            End While
        Finally
            If TypeOf oEnumerator Is IDisposable Then
                DirectCast(oEnumerator, IDisposable).Dispose()
            End If
        End Try
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return iCount
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns the same object that Add and Remove lock on, so callers locking SyncRoot are
    ''' serialized with those changes.
    ''' </summary>
    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Me
        End Get
    End Property
End Class
