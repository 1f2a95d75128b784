Imports System.Threading

Partial Public Class PxControl

    ''' <summary>
    ''' Creates the reader link and the request queue; the public constructors chain here. The current
    ''' request starts as Idle so the control thread has one before Start's task is dequeued.
    ''' </summary>
    Public Sub New()
        mP101 = New RFID.DalmeLix.Px.PxComm
        mRequests = New Queue(Of ThreadTask)
        mIdleRequest = New ThreadTask(ReaderTask.Idle)
        mCurrentRequest = New ThreadTask(ReaderTask.Idle)
        mTagWriteEvent = New ManualResetEvent(False)
    End Sub

End Class
