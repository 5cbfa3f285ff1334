Imports System.Threading

Friend NotInheritable Class BoundedQueue(Of T)
    Protected Items() As T
    Protected ItemCount As Integer
    Protected MaxSize As Integer
    Protected ReadIndex As Integer
    Protected WriteIndex As Integer
    Protected ReadOnly SyncRoot As Object
    Protected NotFullEvent As ManualResetEvent
    Protected NotEmptyEvent As ManualResetEvent

    ''' <summary>
    ''' Initialize a new instance of the BoundedQueue class with the specified capacity.
    ''' </summary>
    ''' <param name="queueCapacity">The size of the queue.</param>
    Public Sub New(ByVal queueCapacity As Integer)
        ' validate the capacity
        If queueCapacity < 1 Then
            ' Rejecting capacities below 1 keeps MaxSize at least 1, so the Mod MaxSize index
            ' wrapping never divides by zero.
            Throw New ArgumentOutOfRangeException(StringResources.ReadString(37993))
        End If
        ' SyncRoot is ReadOnly, so it can only be assigned here and every SyncLock in the class
        ' always locks the same object.
        SyncRoot = New Object
        ' initialize members
        MaxSize = queueCapacity
        ' ReDim takes an upper bound, so this gives MaxSize + 4 slots, but indices reduced Mod
        ' MaxSize only reach 0 to MaxSize - 1; for a capacity of 10 there are 14 slots and 0 to 9
        ' are used.
        ReDim Items(MaxSize + 3)
        ' The not-empty event below starts unsignalled and the not-full event starts signalled,
        ' since a new queue has room but no data.
        ItemCount = 0
        ReadIndex = 0
        WriteIndex = 0

        'Item Removed from queue.
        NotFullEvent = New ManualResetEvent(True)

        'Item Added to queue.
        NotEmptyEvent = New ManualResetEvent(False)
    End Sub

    ''' <summary>
    ''' Get the current number of items in the queue.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            ' Read without SyncRoot, so the count can change before the caller acts on it.
            Return ItemCount
        End Get
    End Property

    ''' <summary>
    ''' Gets the current capacity of the queue.
    ''' </summary>
    Public ReadOnly Property Capacity() As Integer
        Get
            Return MaxSize
        End Get
    End Property

    ''' <summary>
    ''' Determine whether or not the queue is completely empty.
    ''' </summary>
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return (ItemCount = EmbeddedData.ReadInt32(18264))
        End Get
    End Property

    ''' <summary>
    ''' Determine whether or not the queue is full.
    ''' </summary>
    Public ReadOnly Property IsFull() As Boolean
        Get
            Return (ItemCount = MaxSize)
        End Get
    End Property

    ''' <summary>
    ''' Gets the wait object used to signal that the queue has data to be read.
    ''' </summary>
    Public ReadOnly Property NotEmptyHandle() As WaitHandle
        Get
            ' The event is handed out as a WaitHandle, so callers can wait on it but cannot Set or
            ' Reset it without a cast.
            Return NotEmptyEvent
        End Get
    End Property

    ''' <summary>
    ''' Gets the wait object used to signal that the queue can accept additional data.
    ''' </summary>
    Public ReadOnly Property NotFullHandle() As WaitHandle
        Get
            Return NotFullEvent
        End Get
    End Property

    ''' <summary>
    ''' Attempt to add an item to the queue.
    ''' </summary>
    ''' <param name="item">The item to add.</param>
    Public Sub Enqueue(ByVal item As T)
        Enqueue(item, EmbeddedData.ReadInt32(18268))
    End Sub

    ''' <summary>
    ''' Attempt to add an item to the queue.
    ''' </summary>
    ''' <param name="item">The item to add.</param>
    ''' <param name="millisecondsTimeout">How long to block until we can add to the queue.
    ''' You can specify 0 (zero) to check the status of the queue and return immediately, 
    ''' -1 (Infinite) to wait forever, or a positive time that specifies the number of milliseconds to
    ''' wait to add to the queue.</param>
    Public Sub Enqueue(ByVal item As T, ByVal millisecondsTimeout As Integer)
        ' WaitForSignal takes the timeout ByRef and subtracts the time already waited, so every
        ' pass of this loop shares one budget; a 1000 ms timeout with a wake after 300 ms leaves
        ' 700 ms. The loop re-checks after each wake because the event stays set and another
        ' producer may fill the slot first.
        Do
            While (ItemCount = MaxSize)
                ' wait until the queue can accespt data
                If (Not WaitForSignal(NotFullEvent, millisecondsTimeout)) Then
                    Throw New TimeoutException
                End If
            End While
            ' add an item to the queue
        Loop Until TryEnqueue(item)
    End Sub

    ''' <summary>
    ''' Attempt to add an item to the queue.
    ''' </summary>
    ''' <param name="item">The item to add.</param>
    ''' <returns>True if the item was added, false if it was not.</returns>
    Public Function TryEnqueue(ByVal item As T) As Boolean
        ' Never waits: a full queue returns False at once.
        SyncLock SyncRoot
            If (ItemCount < MaxSize) Then
                ' add an item to the queue
                StoreItem(item)
                Return True
            End If
        End SyncLock
        Return False
    End Function

    ''' <summary>
    ''' Attempt to add an item to the queue.
    ''' </summary>
    ''' <param name="item">The item to add.</param>
    ''' <param name="millisecondsTimeout">How long to block until we can add to the queue.
    ''' You can specify 0 (zero) to check the status of the queue and return immediately,
    ''' -1 (Infinite) to wait forever, or a positive time that specifies the number of milliseconds to
    ''' wait to add to the queue.</param>
    ''' <returns>True if the item was added to the queue, false if it was not.</returns>
    Public Function TryEnqueue(ByVal item As T, ByVal millisecondsTimeout As Integer) As Boolean
        ' Same shared timeout budget as Enqueue, but running out returns False instead of
        ' throwing.
        Do
            While (ItemCount >= MaxSize)
                ' wait until the queue can accept more data
                If Not WaitForSignal(NotFullEvent, millisecondsTimeout) Then Return False
            End While
            ' add an item to the queue
        Loop Until TryEnqueue(item)
        Return True
    End Function

    ''' <summary>
    ''' Attempt to remove an item from the queue.
    ''' </summary>
    ''' <returns>The item removed from the queue.</returns>
    Public Function Dequeue() As T
        Return Dequeue(EmbeddedData.ReadInt32(18288))
    End Function

    ''' <summary>
    ''' Attempt to remove an item from the queue.
    ''' </summary>
    ''' <returns>The item removed from the queue.</returns>
    Public Function Dequeue(ByVal millisecondsTimeout As Integer) As T
        Dim item As T
        Do
            While (ItemCount = EmbeddedData.ReadInt32(18292))
                ' wait until the queue is not empty
                If (Not WaitForSignal(NotEmptyEvent, millisecondsTimeout)) Then
                    Throw New TimeoutException
                End If
            End While
            ' remove an item from the queue
        Loop Until TryDequeue(item)
        Return item
    End Function

    ''' <summary>
    ''' Attempt to remove an item from the queue.
    ''' </summary>
    ''' <param name="item">The removed item if any.</param>
    ''' <returns>True if an item is removed form the queue, false if no item was removed.</returns>
    Public Function TryDequeue(ByRef item As T) As Boolean
        SyncLock SyncRoot
            If (ItemCount > 0) Then
                item = RemoveItem()
                Return True
            End If
        End SyncLock
        ' For a value type T, Nothing becomes the default value, so callers must use the return
        ' value, not item, to tell whether anything was removed.
        item = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Attempt to remove an item from the queue.
    ''' </summary>
    ''' <param name="item">The removed item if any.</param>
    ''' <param name="millisecondsTimeout">How long to block until we can remove from the queue.
    ''' You can specify 0 (zero) to check the status of the queue and return immediately,
    ''' -1 (Infinite) to wait forever, or a positive time that specifies the number of milliseconds to
    ''' wait to remove from the queue.</param>
    ''' <returns>True if an item is removed form the queue, false if no item was removed.</returns>
    Public Function TryDequeue(ByRef item As T, ByVal millisecondsTimeout As Integer) As Boolean
        ' Every wake re-checks the count, since another consumer may take the item first.
        Do
            While (ItemCount = 0)
                ' wait until the queue is not empty
                If (Not WaitForSignal(NotEmptyEvent, millisecondsTimeout)) Then
                    item = Nothing
                    Return False
                End If
            End While
            ' remove an item from the queue
        Loop Until TryDequeue(item)
        Return True
    End Function

    ''' <summary>
    ''' Peeks at the next available item but leaves it in the queue.
    ''' </summary>
    ''' <returns>The item, or an exception if there is none.</returns>
    Public Function Peek() As T
        ' The lock keeps ItemCount and ReadIndex consistent with each other while the oldest item
        ' is read.
        SyncLock SyncRoot
            If ItemCount = EmbeddedData.ReadInt32(18320) Then Throw New InvalidOperationException(StringResources.ReadString(37956))
            'Return the item
            Return Items(ReadIndex)
        End SyncLock
    End Function

    '''<summary>
    ''' Peeks at the next available item but leaves it in the queue.
    '''</summary>
    '''<param name="item">The next item if any.</param>
    '''<returns>True if an item is available, false if the queue is empty.</returns>
    Public Function TryPeek(ByRef item As T) As Boolean
        SyncLock SyncRoot
            If (ItemCount > 0) Then
                ' ReadIndex is not advanced, so the item stays at the head of the queue.
                item = Items(ReadIndex)
                Return True
            End If
            item = Nothing
            Return False
        End SyncLock
    End Function


    ''' <summary>
    ''' Empty the queue.
    ''' </summary>
    Public Sub Clear()
        SyncLock SyncRoot
            ' initialize members
            ItemCount = EmbeddedData.ReadInt32(18336)
            ReadIndex = EmbeddedData.ReadInt32(18340)
            WriteIndex = EmbeddedData.ReadInt32(18344)

            ' de-reference any objects
            Dim i As Integer = EmbeddedData.ReadInt32(18348)
            While (i <= Items.Length - EmbeddedData.ReadInt32(18352))
                Items(i) = Nothing
                i += EmbeddedData.ReadInt32(18356)
            End While

            NotEmptyEvent.Reset()
            NotFullEvent.Set()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Attempt to add an item to the queue.
    ''' </summary>
    ''' <param name="item">The item to add to the queue.</param>
    Protected Sub StoreItem(ByVal item As T)
        ' Index, count and event updates all happen under SyncRoot so they change together;
        ' OnItemStored also runs while the lock is held.
        SyncLock SyncRoot
            ' add the item to the queue
            Items(WriteIndex) = item
            ' Mod MaxSize wraps WriteIndex back to the start of the ring once it passes the last
            ' used slot.
            WriteIndex = (WriteIndex + EmbeddedData.ReadInt32(18360)) Mod MaxSize

            ' update the count
            ItemCount += EmbeddedData.ReadInt32(18364)

            ' NotFullEvent is reset only when the count reaches MaxSize, so waiting producers
            ' block until RemoveItem sets it again.
            If ItemCount = EmbeddedData.ReadInt32(18368) Then
                ' signal the data available event
                NotEmptyEvent.Set()
            End If
            If ItemCount = MaxSize Then
                ' reset the space available event since the queue is full
                NotFullEvent.Reset()
            End If

            'NotifyOfAddAttemptedAt
            OnItemStored(item)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Attempt ot remove an item from the queue.
    ''' </summary>
    ''' <returns>The removed item.</returns>
    Protected Function RemoveItem() As T
        ' Clearing the slot after reading it means the array keeps no reference to an item once it
        ' has been removed.
        SyncLock SyncRoot
            ' get the item from the queue
            Dim item As T = Items(ReadIndex)

            ' de-reference the object at the tail
            Items(ReadIndex) = Nothing
            ' ReadIndex wraps the same way as WriteIndex, so both stay in the range 0 to MaxSize -
            ' 1.
            ReadIndex = (ReadIndex + EmbeddedData.ReadInt32(18372)) Mod MaxSize

            ' update the count
            ItemCount -= EmbeddedData.ReadInt32(18376)

            If ItemCount = MaxSize - EmbeddedData.ReadInt32(18380) Then
                ' signal the data removed event
                NotFullEvent.Set()
            End If
            If ItemCount = EmbeddedData.ReadInt32(18384) Then
                ' reset the data available event since the queue is empty
                NotEmptyEvent.Reset()
            End If

            'NotifyOfRemoveAttemptedAt
            OnItemRemoved(item)

            ' return the item
            Return item
        End SyncLock
    End Function

    ''' <summary>
    ''' Notification that an item was attempted to be added to the queue.
    ''' </summary>
    ''' <param name="item">The item added.</param>
    Protected Sub OnItemStored(ByVal item As T)
        ' Nothing.  The base queue object has all it needs to handle this case.
    End Sub

    ''' <summary>
    ''' Notification that an item was attempted to be removed from the queue.
    ''' </summary>
    ''' <param name="item">The item removed.</param>
    Protected Sub OnItemRemoved(ByVal item As T)
        ' Nothing.  The base queue object has all it needs to handle this case.
    End Sub

    ''' <summary>
    ''' Wait for data to become available, or a specified timeout has occured.
    ''' </summary>
    ''' <param name="signal">The ManualResetEvent that can flag when data is available.</param>
    ''' <param name="millisecondsTimeout">How long to block waiting for data.  You can specify 0 (zero) to check the
    ''' status of the queue and return immediately, -1 (Infinite) to wait forever,
    ''' or a positive time that specifies the number of milliseconds to wait.</param>
    ''' <returns>True if the event was signaled, false if the wait timed out.</returns>
    Protected Function WaitForSignal(ByVal signal As ManualResetEvent, ByRef millisecondsTimeout As Integer) As Boolean
        ' handle a zero timeout 
        If millisecondsTimeout <> EmbeddedData.ReadInt32(18388) AndAlso millisecondsTimeout <= EmbeddedData.ReadInt32(18392) Then Return EmbeddedData.ReadInt32(18396) <> 0

        ' get the current time incase we don't wait long enough
        Dim startTime As DateTime = DateTime.Now

        ' wait the event
        If Not signal.WaitOne(millisecondsTimeout, False) Then
            ' On timeout millisecondsTimeout is left unchanged and the caller decides whether to
            ' throw or return False.
            Return False
        End If

        ' adjust the timeout in case we didn't wait long enough
        If millisecondsTimeout <> Threading.Timeout.Infinite Then millisecondsTimeout -= CInt(CLng(DateTime.Now.Ticks - startTime.Ticks) / TimeSpan.TicksPerMillisecond)

        ' Threading.Timeout.Infinite is never reduced, so an unlimited wait stays unlimited on
        ' every pass of the caller's loop.
        Return True
    End Function

End Class
