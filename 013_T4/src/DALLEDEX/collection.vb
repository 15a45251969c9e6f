' Provides three collections. HashArrayList keeps values in a Hashtable keyed by string and keeps
' the same keys in an ArrayList in insertion order, so every change must update both stores under
' the shared SyncRoot lock. LockFreeQueue and its generic twin are singly linked FIFO queues that
' start from an empty sentinel node and move head and tail only through
' Interlocked.CompareExchange, so producers and consumers take no lock. RandomArrayList files each
' value under a random Single key in a SortedList, so indexes and enumeration follow a shuffled
' order rather than the order of adding.
Imports T4
Imports System.Threading

Namespace Global.DALLEDEX
  '''
  '''	Array of unique objects. This class can be used instead of a normal Hashtable when you want to add/remove by key.
  '''	The hashtable sorts your data. This array always preserves the order of insertion.
  '''	The hashtable uses the HashCode property of your object. The HashArray uses a
  '''	string key to identify each object.
  '''
  Public Class HashArrayList
    Implements ICollection

    ''' <summary>
    ''' Maps key to value and is the source for Count, Contains and lookups by key.
    ''' </summary>
    Private moValues As New Hashtable
    ''' <summary>
    ''' Holds the same keys as moValues, in insertion order; members that take an index go through
    ''' this list to find the key.
    ''' </summary>
    Private moKeys As New ArrayList

#Region "Constructors"
    Public Sub New()
      Exit Sub
    End Sub

    ''' <summary>
    ''' Used only by Clone to wrap stores that are already cloned; the instance takes the passed
    ''' objects as its own and does not copy them.
    ''' </summary>
    Private Sub New(ByVal poKeys As ArrayList, ByVal poValues As Hashtable)
      MyBase.New()
      moKeys = poKeys
      moValues = poValues
      Exit Sub
    End Sub
#End Region

#Region "Add/insert/retrieve/remove/contains/indexof"
    ''' <summary>
    ''' moValues is updated first, so a duplicate or Nothing key throws before moKeys is touched and
    ''' both stores keep the same keys.
    ''' </summary>
    Public Sub Add(ByVal poValue As Object, ByVal key As String)
      SyncLock SyncRoot
        moValues.Add(key, poValue)
        moKeys.Add(key)
      End SyncLock

      Exit Sub
    End Sub

    ''' <summary>
    ''' index may run from 0 to Count; a larger value throws from ArrayList.Insert before anything
    ''' changes.
    ''' </summary>
    Public Sub Insert(ByVal poValue As Object, ByVal key As String, ByVal index As Integer)
      SyncLock SyncRoot
        moKeys.Insert(index, key)
        Try
          moValues.Add(key, poValue)
        Catch
          ' Undo the key insert when the Hashtable rejects the key, for example a duplicate, so
          ' moKeys and moValues stay in step, then rethrow the original error.
          moKeys.RemoveAt(index)
          Throw
        End Try
      End SyncLock

      Exit Sub
    End Sub

    ''' <summary>
    ''' Maps the position to a key through moKeys and then looks up the value; an index outside 0 to
    ''' Count-1 throws from the ArrayList.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Object
      Get
        Return moValues.Item(moKeys(index))
      End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for an absent key, as Hashtable does, so a stored Nothing and a missing key
    ''' look the same here.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal key As String) As Object
      Get
        Return moValues(key)
      End Get
    End Property

    Public Function Contains(ByVal key As String) As Boolean
      Return moValues.Contains(key)
    End Function

    ''' <summary>
    ''' Linear search of the ordered keys; returns -1 when the key is absent.
    ''' </summary>
    Public Function IndexOf(ByVal key As String) As Integer
      Return moKeys.IndexOf(key)
    End Function

    Public Sub Remove(ByVal index As Integer)
      Dim lsKey As String

      SyncLock SyncRoot
        ' The key is read before RemoveAt because its position is gone afterwards; both removals
        ' happen under one lock.
        lsKey = CType(moKeys.Item(index), String)
        moKeys.RemoveAt(index)
        moValues.Remove(lsKey)
      End SyncLock

      Exit Sub
    End Sub

    Public Sub Remove(ByVal key As String)
      SyncLock SyncRoot
        ' ArrayList.Remove scans linearly and removes the first match; both calls do nothing for
        ' an unknown key.
        moKeys.Remove(key)
        moValues.Remove(key)
      End SyncLock

      Exit Sub
    End Sub

    Public Sub Clear()
      SyncLock SyncRoot
        moKeys.Clear()
        moValues.Clear()
      End SyncLock

      Exit Sub
    End Sub

#End Region

#Region "Inhertis from ICollection"
    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
      Get
        Return moValues.Count
      End Get
    End Property

    ''' <summary>
    ''' Values come out in Hashtable bucket order, not insertion order; CloneArrayPreserve gives the
    ''' ordered list.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
      Return moValues.Values.GetEnumerator
    End Function

    ''' <summary>
    ''' Every mutating member locks this object; reads such as Item, Contains, IndexOf, Count,
    ''' CopyTo and the enumerator do not take it.
    ''' </summary>
    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
      Get
        Return moValues.SyncRoot
      End Get
    End Property
#End Region

#Region "Clone methods"
    ''' <summary>
    ''' The new instance gets its own key list and Hashtable, but both refer to the same value
    ''' objects.
    ''' </summary>
    Public Function Clone() As HashArrayList
      SyncLock SyncRoot
        Return (New HashArrayList(CType(moKeys.Clone, ArrayList), CType(moValues.Clone, Hashtable)))
      End SyncLock
    End Function

    Public Function CloneHash() As Hashtable
      SyncLock SyncRoot
        Return CType(moValues.Clone, Hashtable)
      End SyncLock
    End Function

    Public Function CloneArray() As ArrayList
      SyncLock SyncRoot
        ' Values appear in Hashtable order, unlike CloneArrayPreserve.
        Return New ArrayList(moValues.Values)
      End SyncLock
    End Function

    ''' <summary>
    ''' Walks moKeys in order and looks up each value, so the result matches insertion order; keys
    ''' added as "b" then "a" give the value of b first, then the value of a.
    ''' </summary>
    Public Function CloneArrayPreserve() As ArrayList
      Dim loBack As ArrayList
      Dim loReturn As ArrayList
      Dim lsKey As String
      Dim loEnumerator As System.Collections.IEnumerator = Nothing

      SyncLock SyncRoot
        'Clone generates a shallow clone of the array.
        '  All objects in the array get returned.
        '  Make a deep copy based on the array of keys
        loReturn = New ArrayList
        lsKey = ""
        Try
          '  Need to use enumerator here or else vb.net doesn't know the type
          loEnumerator = moKeys.GetEnumerator
          While (loEnumerator.MoveNext)
            lsKey = CStr(loEnumerator.Current)
            loReturn.Add(moValues(lsKey))
          End While
        Finally
          ' loEnumerator stays Nothing if GetEnumerator was never reached, and TypeOf on Nothing
          ' is False, so the Finally block cannot fail there.
          If TypeOf (loEnumerator) Is IDisposable Then
            CType(loEnumerator, System.IDisposable).Dispose()
          End If
        End Try
        loBack = loReturn
        Return loBack
      End SyncLock
    End Function

#End Region

#Region "CopyTo"

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
      ' Copies values in Hashtable order and without taking the lock.
      moValues.Values.CopyTo(array, index)
    End Sub
#End Region

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
      Get
        Return False
      End Get
    End Property

  End Class


  ''' <summary>
  ''' mHead always points at a sentinel node whose item is already consumed, and the first waiting
  ''' item sits in mHead.Next. The fields are typed Object so they can be passed ByRef to
  ''' Interlocked.CompareExchange(Object).
  ''' </summary>
  Public NotInheritable Class LockFreeQueue
    ''' <summary>
    ''' mTail may lag one node behind the real last node; each operation that sees this moves it
    ''' forward before going on.
    ''' </summary>
    Private mHead, mTail As Object

    Sub New()
      mHead = New LockFreeQueueNode()
      mTail = mHead
    End Sub

    Public Sub Enqueue(ByVal item As Object)
      Dim newNode As LockFreeQueueNode
      Dim curTail As Object = Nothing, next1 As Object
      Dim updated As Boolean

      newNode = New LockFreeQueueNode()
      newNode.Item = item
      updated = False

      While (updated = False)
        curTail = mTail
        next1 = CType(curTail, LockFreeQueueNode).Next

        ' Re-checks that no other thread moved the tail between the two reads; otherwise curTail
        ' and next1 may not belong together and the pass is retried.
        If (mTail Is curTail) Then
          If (next1 Is Nothing) Then
            ' Links the new node only if the last node's Next is still Nothing; a competing
            ' enqueue makes this fail and the loop tries again.
            updated = CAS(CType(mTail, LockFreeQueueNode).Next, newNode, Nothing)
          Else
            ' The tail lags behind a node another thread linked; this thread moves it forward
            ' instead of waiting for the other thread to do so.
            CAS(mTail, next1, curTail)
          End If
        End If
      End While

      ' Tries to move the tail to the new node; if this fails, another thread has already advanced
      ' it, so the result is ignored.
      CAS(mTail, newNode, curTail)
    End Sub

    Public Sub EnqueueRange(ByVal c As ICollection)
      Dim item As Object

      For Each item In c
        Enqueue(item)
      Next item
    End Sub

    ''' <summary>
    ''' Returns Nothing both for an empty queue and for a queued Nothing item; the ByRef overload
    ''' tells the two apart.
    ''' </summary>
    Public Function Dequeue() As Object
      Dim item As Object = Nothing

      Dequeue(item)

      Return item
    End Function

    Public Function Dequeue(ByRef item As Object) As Boolean
      Dim curHead As Object, curTail As Object, next1 As Object
      Dim updated As Boolean

      item = Nothing
      updated = False

      While (updated = False)
        curHead = mHead
        curTail = mTail
        next1 = CType(curHead, LockFreeQueueNode).Next

        ' Retries if the head moved during the reads, so curHead, curTail and next1 form a
        ' consistent snapshot.
        If (curHead Is mHead) Then
          ' Head equal to tail means either an empty queue (no Next) or a tail lagging behind a
          ' newly linked node, which is moved forward before the next try.
          If (curHead Is curTail) Then
            If (next1 Is Nothing) Then
              Return False
            End If

            CAS(mTail, next1, curTail)
          Else
            ' The item is read before the CAS so the value belongs to the node this thread claims;
            ' next1 then becomes the new sentinel and keeps referencing its Item until the next
            ' dequeue.
            item = CType(next1, LockFreeQueueNode).Item
            updated = CAS(mHead, next1, curHead)
          End If
        End If
      End While

      Return True
    End Function

    ''' <summary>
    ''' Detaches every node up to the tail seen at that moment with one CAS on mHead, then walks
    ''' that chain outside the loop; nodes linked after that tail stay queued. Returns Nothing when
    ''' nothing was taken.
    ''' </summary>
    Public Function DequeueAll() As ICollection
      Dim head, limit As LockFreeQueueNode
      Dim curHead, curTail, next1 As Object
      Dim updated As Boolean
      Dim values As ArrayList

      updated = False
      head = Nothing
      limit = Nothing
      While (updated = False)
        curHead = mHead
        curTail = mTail
        next1 = CType(curHead, LockFreeQueueNode).Next

        If (curHead Is mHead) Then
          If (curHead Is curTail) Then
            If (next1 Is Nothing) Then
              Return Nothing
            End If

            CAS(mTail, next1, curTail)
          Else
            ' Moving mHead straight to curTail makes the old tail the new sentinel; head and limit
            ' are set on every pass, but only the values from the successful pass are used after
            ' the loop.
            updated = CAS(mHead, curTail, curHead)

            head = CType(curHead, LockFreeQueueNode)
            limit = CType(curTail, LockFreeQueueNode)
          End If
        End If
      End While

      values = New ArrayList

      ' Each item sits in head.Next because the sentinel carries none; sentinel S to A to B with
      ' tail B yields A's item, then B's item.
      While (head IsNot limit)
        values.Add(CType(head.Next, LockFreeQueueNode).Item)
        head = CType(head.Next, LockFreeQueueNode)
      End While

      If values.Count > 0 Then Return values

      Return Nothing
    End Function

    ''' <summary>
    ''' Empties the queue by detaching and discarding the nodes; items enqueued after the snapshot
    ''' remain.
    ''' </summary>
    Public Sub Clear()

      DequeueAll()

    End Sub

    Private Shared Function CAS(ByRef location As Object, ByVal newvalue As Object, ByVal comparand As Object) As Boolean
      ' CompareExchange returns the value it found, so the swap happened exactly when that value
      ' is the comparand by reference.
      Return (comparand Is Interlocked.CompareExchange(location, newvalue, comparand))
    End Function

    Friend NotInheritable Class LockFreeQueueNode
      ''' <summary>
      ''' Next is Nothing only on the last node; the brackets let the keyword Next serve as a field
      ''' name.
      ''' </summary>
      Public [Next], Item As Object

      Sub New()
      End Sub
    End Class

  End Class


  ''' <summary>
  ''' Uses the same algorithm with typed nodes; T is limited to reference types so Nothing can mean
  ''' no item.
  ''' </summary>
  Public NotInheritable Class LockFreeQueue(Of T As Class)
    Private mHead, mTail As LockFreeQueueNode(Of T)

    Sub New()
      mHead = New LockFreeQueueNode(Of T)
      mTail = mHead
    End Sub

    Public Sub Enqueue(ByVal item As T)
      Dim newNode As LockFreeQueueNode(Of T)
      Dim curTail, next1 As LockFreeQueueNode(Of T)
      Dim updated As Boolean

      curTail = Nothing
      newNode = New LockFreeQueueNode(Of T)()
      newNode.Item = item
      updated = False

      While (updated = False)
        curTail = mTail
        next1 = curTail.Next

        If (mTail Is curTail) Then
          If (next1 Is Nothing) Then
            updated = CAS(mTail.Next, newNode, Nothing)
          Else
            CAS(mTail, next1, curTail)
          End If
        End If
      End While

      CAS(mTail, newNode, curTail)
    End Sub

    Public Sub EnqueueRange(ByVal c As IEnumerable(Of T))
      Dim item As T

      For Each item In c
        Enqueue(item)
      Next item
    End Sub

    Public Function Dequeue() As T
      Dim item As T = Nothing

      Dequeue(item)

      Return item
    End Function

    Public Function Dequeue(ByRef item As T) As Boolean
      Dim curHead, curTail, next1 As LockFreeQueueNode(Of T)
      Dim updated As Boolean

      item = Nothing
      updated = False

      While (updated = False)
        curHead = mHead
        curTail = mTail
        next1 = curHead.Next

        If (curHead Is mHead) Then
          If (curHead Is curTail) Then
            If (next1 Is Nothing) Then
              Return False
            End If

            CAS(mTail, next1, curTail)
          Else
            item = next1.Item
            updated = CAS(mHead, next1, curHead)
          End If
        End If
      End While

      Return True
    End Function

    Public Function DequeueAll() As IEnumerable(Of T)
      Dim head, limit As LockFreeQueueNode(Of T)
      Dim curHead, curTail, next1 As LockFreeQueueNode(Of T)
      Dim updated As Boolean

      updated = False
      head = Nothing
      limit = Nothing
      While (updated = False)
        curHead = mHead
        curTail = mTail
        next1 = curHead.Next

        If (curHead Is mHead) Then
          If (curHead Is curTail) Then
            If (next1 Is Nothing) Then
              ' Unlike the non-generic queue, an empty queue yields an empty list, not Nothing.
              Return New List(Of T)()
            End If

            CAS(mTail, next1, curTail)
          Else
            updated = CAS(mHead, curTail, curHead)

            head = curHead
            limit = curTail
          End If
        End If
      End While

      Dim values As List(Of T)
      values = New List(Of T)()

      While (head IsNot limit)
        values.Add(head.Next.Item)
        head = head.Next
      End While

      Return values
    End Function

    Public Sub Clear()

      DequeueAll()

    End Sub

    Private Function CAS(ByRef location As LockFreeQueueNode(Of T), ByVal newvalue As LockFreeQueueNode(Of T), ByVal comparand As LockFreeQueueNode(Of T)) As Boolean
      ' The generic CompareExchange(Of T) gives a typed ByRef swap and is read the same way as in
      ' the non-generic queue.
      Return (comparand Is Interlocked.CompareExchange(Of LockFreeQueueNode(Of T))(location, newvalue, comparand))
    End Function

    Friend NotInheritable Class LockFreeQueueNode(Of Q As Class)
      Public [Next] As LockFreeQueueNode(Of Q)
      Public Item As Q

      Sub New()
      End Sub
    End Class
  End Class


  ''' <summary>
  ''' Each value gets a random Single key, and the SortedList keeps the values sorted by that key,
  ''' so positions and enumeration follow a random order fixed when each value is added.
  ''' </summary>
  Public Class RandomArrayList
    Implements IList

    Private moSorted As New SortedList

    Sub New()

    End Sub

    Shared Sub New()
      ' Seeds Rnd once from the system timer before the type is first used.
      Randomize()
    End Sub
#Region "IList"
    Public Function Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
      Dim key As Single = Rnd()

      ' Rnd returns a value from 0 up to, but not including, 1.
      If moSorted.Contains(key) = False Then
        moSorted.Add(key, value)
      Else
        ' On a collision the key is shifted by the current count, which is at least 1 here, so it
        ' moves outside the range Rnd produces; 0.25 colliding while 3 items are stored becomes
        ' 3.25.
        key = key + moSorted.Count
        moSorted.Add(key, value)
      End If

      ' Reports where the value landed after sorting, which is generally not Count-1.
      Return moSorted.IndexOfKey(key)

    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
      ' The requested index is ignored; the value goes to a random position, as with Add.
      Add(value)
    End Sub
#End Region

#Region "ICollection"
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
      moSorted.Values.CopyTo(array, index)
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
      Get
        Return moSorted.Count
      End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
      Get
        Return moSorted.IsSynchronized
      End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
      Get
        Return moSorted.SyncRoot
      End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
      Return moSorted.Values.GetEnumerator()
    End Function
#End Region

#Region "Unique"
    Public Sub Clear() Implements System.Collections.IList.Clear
      moSorted.Clear()
    End Sub

    Public Function Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
      ' ContainsValue and IndexOfValue scan the values linearly using Equals.
      Return moSorted.ContainsValue(value)
    End Function

    Public Function IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
      Return moSorted.IndexOfValue(value)
    End Function

    Public ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
      Get
        Return moSorted.IsFixedSize
      End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
      Get
        Return moSorted.IsReadOnly
      End Get
    End Property

    Default Public Property Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
      Get
        Return moSorted.GetByIndex(index)
      End Get
      Set(ByVal Value As Object)
        ' Replaces the value at that position but keeps its key, so the order does not change.
        moSorted.SetByIndex(index, Value)
      End Set
    End Property

    Public Sub Remove(ByVal value As Object) Implements System.Collections.IList.Remove
      Dim liIndex As Integer

      ' Only the first match is removed; an absent value is ignored.
      liIndex = moSorted.IndexOfValue(value)
      If liIndex >= 0 Then
        RemoveAt(liIndex)
      End If
    End Sub

    Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
      moSorted.RemoveAt(index)
    End Sub
#End Region
  End Class
End Namespace
