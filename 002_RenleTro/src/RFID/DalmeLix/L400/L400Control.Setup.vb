Imports System.Threading
Imports RenleTro.Utility

Namespace RFID.DalmeLix.L400

Partial Public Class L400Control

    ''' <summary>
    ''' Room for control commands queued by AutoScanning before the control thread takes them
    ''' </summary>
    ''' <remarks></remarks>
    Private Const CMDQUEUESIZE As Integer = 32

    ''' <summary>
    ''' Base constructor the public ones chain to: creates the reader link, the command queue,
    ''' the wait handles and the task holders the control thread works with
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub New()
        MyBase.New()
        mRFID = New L400Comm
        mtqCmdQueue = New BlockingQueue(Of ControlCommands)(CMDQUEUESIZE)
        mrstEvtBlock = New ManualResetEvent(False)
        mrstIdle = New ManualResetEvent(False)
        mqueueTaskList = New Queue(Of ThreadTask)
        mCfgTask = New ThreadTask(ReaderTask.Idle)
        mnSleepInterval = STATUSPOLLINTERVAL
    End Sub

End Class

End Namespace
