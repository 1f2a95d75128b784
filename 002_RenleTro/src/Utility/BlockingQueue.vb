' A fixed-capacity first-in first-out queue for passing items between threads, where producers
' block while it is full and consumers block while it is empty. All buffer and counter changes
' happen inside SyncLock mSyncRoot through PutObject and GetObject, which also switch two
' ManualResetEvents: mWaitDequeue is signaled while items are present and mWaitEnqueue once room
' opens up. Blocking callers test under the lock, release it, wait on the matching event, then
' retry, so a woken caller can lose the race to another thread and wait again. Subclasses can
' observe each stored or removed item through OnPutObject and OnGetObject.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic
Imports System.Threading

Namespace Utility

<CLSCompliant(True)>
Public Class BlockingQueue(Of T)

#Region " * Private Fields * "

  ''' <summary>
  ''' Circular storage: mHead is the next slot to read and mTail the next slot to write, and both
  ''' wrap modulo mSize.
  ''' </summary>
  Protected mBuffer As T()
  Protected mCount As Integer
  Protected mSize As Integer
  Protected mHead As Integer
  Protected mTail As Integer
  ''' <summary>
  ''' Guards every buffer, counter and event change; Monitor locks are reentrant, so PutObject and
  ''' GetObject can lock again inside a caller's lock.
  ''' </summary>
  Protected ReadOnly mSyncRoot As Object

  Protected mWaitEnqueue As ManualResetEvent
  Protected mWaitDequeue As ManualResetEvent

#End Region

#Region " * Public Properties * "

  Public ReadOnly Property Count() As Integer
    Get
      Return mCount
    End Get
  End Property

  Public ReadOnly Property Size() As Integer
    Get
      Return mSize
    End Get
  End Property

  Public ReadOnly Property IsEmpty() As Boolean
    Get
      Return (mCount = 0)
    End Get
  End Property

  Public ReadOnly Property IsFull() As Boolean
    Get
      Return (mCount = mSize)
    End Get
  End Property

  Public ReadOnly Property WaitDequeue() As WaitHandle
    Get
      Return mWaitDequeue
    End Get
  End Property

  Public ReadOnly Property WaitEnqueue() As WaitHandle
    Get
      Return mWaitEnqueue
    End Get
  End Property

#End Region

#Region " * Constructor * "

  Public Sub New(ByVal Size As Integer)
    If (Size < 1) Then Throw New ArgumentOutOfRangeException("Size of the queue must be 1 or greater.")
    mSyncRoot = New Object
    mSize = Size
    mBuffer = New T(mSize) {}
    mCount = 0
    mHead = 0
    mTail = 0
    ' Both events start unsignaled; an enqueue only waits when mCount has reached mSize, so the
    ' enqueue event matters only after the queue has filled once.
    mWaitEnqueue = New ManualResetEvent(False)
    mWaitDequeue = New ManualResetEvent(False)
  End Sub

#End Region

#Region " * Enqueue Methods * "

  Public Sub Enqueue(ByVal Item As T)
    Enqueue(Item, (-1))
  End Sub

  ''' <summary>
  ''' millisecondsTimeout is a total budget: each wait subtracts its elapsed time from it, so
  ''' retries after a lost race cannot stretch the overall wait past the limit, while -1 waits
  ''' indefinitely.
  ''' </summary>
  Public Sub Enqueue(ByVal Item As T, ByVal millisecondsTimeout As Integer)
    Do
      SyncLock mSyncRoot
        If (mCount < mSize) Then
          PutObject(Item)
          Return
        End If
      End SyncLock
      'Queue full -- block until dequeue
      If (WaitOnManualResetEvent(mWaitEnqueue, millisecondsTimeout) = False) Then
        Throw New TimeoutException
      End If
    Loop
  End Sub

  Public Overridable Function TryEnqueue(ByVal Item As T) As Boolean
    SyncLock mSyncRoot
      If (mCount < mSize) Then
        PutObject(Item)
        Return True
      End If
    End SyncLock
    Return False
  End Function

  ''' <summary>
  ''' A timeout of 0 tries once and returns False without waiting, because WaitOnManualResetEvent
  ''' rejects non-positive values other than -1.
  ''' </summary>
  Public Overridable Function TryEnqueue(ByVal Item As T, ByVal millisecondsTimeout As Integer) As Boolean
    Do
      SyncLock mSyncRoot
        If (mCount < mSize) Then
          PutObject(Item)
          Return True
        End If
      End SyncLock
      'Queue full -- block until dequeue
      If (WaitOnManualResetEvent(mWaitEnqueue, millisecondsTimeout) = False) Then
        Return False
      End If
    Loop
  End Function

#End Region

#Region " * Dequeue Methods * "

  Public Function Dequeue() As T
    Return Dequeue((-1))
  End Function

  Public Function Dequeue(ByVal millisecondsTimeout As Integer) As T
    Dim Item As T = Nothing
    If Not TryDequeue(Item, millisecondsTimeout) Then Throw New TimeoutException
    Return Item
  End Function

  Public Function TryDequeue(ByRef Item As T) As Boolean
    SyncLock mSyncRoot
      If (mCount > 0) Then
        Item = GetObject()
        Return True
      End If
    End SyncLock

    Item = Nothing
    Return False
  End Function

  Public Function TryDequeue(ByRef Item As T, ByVal millisecondsTimeout As Integer) As Boolean
    Do
      SyncLock mSyncRoot
        If (mCount > 0) Then
          Item = GetObject()
          Return True
        End If
      End SyncLock
      'Queue empty -- block until enqueue
      If (WaitOnManualResetEvent(mWaitDequeue, millisecondsTimeout) = False) Then
        Item = Nothing
        Return False
      End If
    Loop
  End Function

#End Region

#Region " * Peek Methods * "

  Public Function Peek() As T
    SyncLock mSyncRoot
      If (mCount = 0) Then Throw New InvalidOperationException("Peek operation on an empty queue.")

      Return mBuffer(mHead)
    End SyncLock
  End Function

  Public Function TryPeek(ByRef Item As T) As Boolean
    SyncLock mSyncRoot
      If (mCount > 0) Then
        Item = mBuffer(mHead)
        Return True
      End If

      Item = Nothing
      Return False
    End SyncLock
  End Function

#End Region

#Region " * Clear Method * "

  Public Sub Clear()
    SyncLock mSyncRoot
      Me.mCount = 0
      Me.mHead = 0
      Me.mTail = 0
      For i As Integer = 0 To mBuffer.Length - 1
        mBuffer(i) = Nothing
      Next i
      mWaitDequeue.Reset()
      ' The whole capacity is free again, so waiting producers are released; consumers stay
      ' blocked until the next PutObject.
      mWaitEnqueue.Set()
    End SyncLock
  End Sub

#End Region

#Region " * Helper Methods * "

  Protected Sub PutObject(ByVal Item As T)
    SyncLock mSyncRoot
      mBuffer(mTail) = Item
      ' Example: with mSize 3 and mTail 2, the next write goes to slot 0.
      mTail = (mTail + 1) Mod mSize
      mCount += 1
      ' Only the change from empty to one item needs to wake consumers; the event then stays set
      ' until GetObject empties the queue.
      If ((mCount = 1)) Then
        'Queue was empty -- release all blocked dequeue callers
        mWaitDequeue.Set()
      End If
      If ((mCount = mSize)) Then
        'Queue now full -- block incoming enqueue callers
        mWaitEnqueue.Reset()
      End If

      ' The hook runs while the lock is still held, so an override that blocks stalls every other
      ' caller.
      Call OnPutObject(Item)
    End SyncLock
  End Sub

  Protected Function GetObject() As T
    SyncLock mSyncRoot
      Dim result As T = mBuffer(mHead)
      ' Clearing the slot drops the queue's reference to the removed item.
      mBuffer(mHead) = Nothing
      mHead = (mHead + 1) Mod mSize
      mCount -= 1
      ' Count has just dropped from full, so blocked producers may proceed.
      If ((mCount = (mSize - 1))) Then
        'Queue was full -- release all blocked enqueue
        mWaitEnqueue.Set()
      End If
      If ((mCount = 0)) Then
        'Queue empty -- block all dequeue
        mWaitDequeue.Reset()
      End If

      Call OnGetObject(result)
      Return result
    End SyncLock
  End Function

  Protected Overridable Sub OnPutObject(ByVal Item As T)
    'Stub
  End Sub

  Protected Overridable Sub OnGetObject(ByVal Item As T)
    'Stub
  End Sub

  Protected Function WaitOnManualResetEvent(ByVal mre As ManualResetEvent, ByRef millisecondsTimeout As Integer) As Boolean
    ' A zero or negative budget, apart from the infinite -1, fails at once without waiting; this
    ' is how an exhausted budget ends the retry loops.
    If (millisecondsTimeout <> (-1)) AndAlso (millisecondsTimeout <= 0) Then Return False

    Dim StartTime As DateTime = Date.Now
    If (mre.WaitOne(millisecondsTimeout, True) = False) Then
      'We have timed out
      Return False
    End If

    'Get the time that passed prior to the timeout
    If (millisecondsTimeout <> (-1)) Then
      ' Ticks are 100 ns, so dividing by 10000 gives milliseconds; for example, a 500 ms budget
      ' that waited 200 ms leaves 300 ms for the next retry.
      millisecondsTimeout -= CInt((((Date.Now.Ticks - StartTime.Ticks) / 10000)))
    End If

    Return True
  End Function

#End Region

End Class

End Namespace
