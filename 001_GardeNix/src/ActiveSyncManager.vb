Imports System.IO
Imports System.Threading
Imports OpenNETCF.Desktop
Imports OpenNETCF.Desktop.Communication

''' <summary>
''' Wraps one RAPI connection and its ActiveSync monitor, and re-raises their callbacks as this
''' class's own state enums.
''' </summary>
Public Class ActiveSyncManager

    Shared Sub New()
        ' Chr(92) is a backslash, so DesktopDirectory always ends with a separator and file
        ' names are appended to it directly, e.g. "C:\Scanner" becomes "C:\Scanner\".
        DesktopDirectory = My.Application.Info.DirectoryPath & Chr(92)
    End Sub

    ''' <summary>
    ''' Gets the directory for the desktop.
    ''' </summary>
    Public Shared DesktopDirectory As String

    Private Const DefaultFileTransferWaitTime = 3000

    Private Const DefaultMoveItemRetries As Integer = 16
    Private Const HandHeldMoveItemDirectory As String = Chr(92) & "Application\Write GRAI-96\"

    Public Const ERR_HAND_HELD_NOT_FOUND As String = "The hand held was not found. Dock it and make sure ActiveSync is connected, then try again."
    Public Const ERR_HAND_HELD_TITLE As String = "Hand Held Not Found"

    ''' <summary>
    ''' The device path of a file under "\HD", with the separator put in when FileName has none.
    ''' </summary>
    Private Shared Function DevicePath(ByVal FileName As String) As String
        If FileName.StartsWith(Chr(92)) Then Return Chr(92) & "HD" & FileName
        Return Chr(92) & "HD" & Chr(92) & FileName
    End Function

    ''' <summary>
    ''' Copies the specified file from the handheld to the desktop.
    ''' </summary>
    ''' <param name="FileName">The file name.</param>
    ''' <param name="ConfirmReplacement">If the destination file exists, ask the user if they want to replace it.</param>
    ''' <returns>A string containing the path to the file if successfull, nothing if it failed.</returns>
    Public Function CopyFileToDesktop(ByVal FileName As String, ByVal ConfirmReplacement As Boolean) As String
        ' Device paths are FileName under "\HD": "Moves.txt" and "\Moves.txt" both map to "\HD\Moves.txt".
        Dim CopyToDesktop As Boolean = True
        Try
            'Connect to the handheld
            mRAPI.Connect(True)
            'Check whether the file exists 
            If mRAPI.DeviceFileExists(DevicePath(FileName)) Then
                If File.Exists(DesktopDirectory & FileName) Then
                    If ConfirmReplacement Then
                        ' Answering No leaves the flag False, and the function then falls off
                        ' its end and returns Nothing.
                        If MsgBox("Overwrite the file '" & FileName, vbYesNo, "Consortium") = vbNo Then
                            CopyToDesktop = False
                        End If
                    End If
                End If
            Else
                ' A missing device file also returns Nothing rather than throwing.
                CopyToDesktop = False
            End If
            If CopyToDesktop Then
                ' Overwrite is passed as True because any confirmation has already happened
                ' above.
                mRAPI.CopyFileFromDevice(DesktopDirectory & FileName, DevicePath(FileName), True)
                Return DesktopDirectory & FileName
            End If
        Catch ex As Exception
            Throw New Exception("Failed to copy file to desktop.", ex.InnerException)
        End Try
    End Function

    ''' <summary>
    ''' Creates the directory specified in the HH.
    ''' </summary>
    ''' <param name="Dir">The directory to create</param>
    Public Sub CreateHHDirectory(ByVal Dir As String)
        ' Every failure, including a failed connect, is swallowed, so callers cannot tell
        ' whether the directory was created.
        Try
            mRAPI.Connect(True)
            mRAPI.CreateDeviceDirectory(Dir)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copies the specified file to the handheld.
    ''' </summary>
    ''' <param name="DesktopFile">The desktop file to copy.</param>
    ''' <param name="FileName">The name of the file to copy to.</param>
    ''' <param name="ConfirmReplacement">If the destination file exists, ask the user if they want to replace it.</param>
    ''' <returns>A string containing the path to the file if successfull, nothing if it failed.</returns>
    Public Function CopyFileTohandHeld(ByVal DesktopFile As String, ByVal FileName As String, ByVal ConfirmReplacement As Boolean) As String
        Dim CopyOk As Boolean = True
        Try
            'Connect to the handheld
            mRAPI.Connect(True)
            'Check whether the file exists 
            If File.Exists(DesktopFile) Then
                ' The overwrite check looks at the destination on the device, not on the
                ' desktop.
                If mRAPI.DeviceFileExists(DevicePath(FileName)) Then
                    If ConfirmReplacement Then
                        If MsgBox("Overwrite the file '" & FileName, vbYesNo, "Overwrite File") = vbNo Then
                            CopyOk = False
                        End If
                    Else
                        CopyOk = True
                    End If
                Else
                    ' With no existing device file the copy goes ahead without prompting.
                    CopyOk = True
                End If
            Else
                CopyOk = False
            End If
            If CopyOk Then
                mRAPI.CopyFileToDevice(DesktopFile, DevicePath(FileName), True)
                Return DevicePath(FileName)
            End If
        Catch ex As Exception
            Throw New Exception("Failed to copy file to handheld. " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Copies the specified file to the handheld.
    ''' </summary>
    ''' <param name="FileName">The name of the file to copy.</param>
    ''' <param name="ConfirmReplacement">If the destination file exists, ask the user if they want to replace it.</param>
    ''' <returns>A string containing the path to the file if successfull, nothing if it failed.</returns>
    Public Function CopyFileTohandHeld(ByVal FileName As String, ByVal ConfirmReplacement As Boolean) As String
        Dim CopyOk As Boolean = True
        Try
            'Connect to the handheld
            mRAPI.Connect(True)
            'Check whether the file exists 
            If File.Exists(DesktopDirectory & FileName) Then
                ' If the device file is absent, CopyOk keeps its initial True and the copy
                ' proceeds.
                If mRAPI.DeviceFileExists(DevicePath(FileName)) Then
                    If ConfirmReplacement Then
                        If MsgBox("Overwrite the file '" & FileName, vbYesNo, "Overwrite File") = vbNo Then
                            CopyOk = False
                        End If
                    Else
                        CopyOk = True
                    End If
                End If
            Else
                CopyOk = False
            End If
            If CopyOk Then
                mRAPI.CopyFileToDevice(DesktopDirectory & FileName, DevicePath(FileName), True)
                Return DevicePath(FileName)
            End If
        Catch ex As Exception
            Throw New Exception("Failed to copy file to desktop.", ex.InnerException)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the specified file from the handheld.
    ''' </summary>
    ''' <param name="FileName">The file name.</param>
    ''' <returns>True if it was a success, false otherwise.</returns>
    Public Function DeleteFileFromHandHeld(ByVal FileName As String) As Boolean
        Try
            'Connect to the handheld
            mRAPI.Connect(True)
            ' An absent file reaches the end without a Return, so the result is the Boolean
            ' default False, the same as on an exception.
            If mRAPI.DeviceFileExists(DevicePath(FileName)) Then
                mRAPI.DeleteDeviceFile(DevicePath(FileName))
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the files on the hand held containing the given file pattern.
    ''' </summary>
    ''' <param name="FilePattern">The file pattern to match.</param>
    ''' <returns>A list of strings containing the files matching the file pattern.</returns>
    Public Function ListHHFiles(ByVal FilePattern As String) As List(Of String)
        Try
            ' Assigning the function name makes this list the implicit return value, so after
            ' the Catch the caller still gets whatever names were added before the failure.
            ListHHFiles = New List(Of String)
            'Connect to the handheld
            mRAPI.Connect(True)
            'Pass the file pattern
            Dim Files As FileList
            ' The pattern goes under "\HD" and carries any wildcards.
            Files = mRAPI.EnumFiles(DevicePath(FilePattern))
            ' A Nothing result is treated as no matching files, and an empty list is returned.
            If Not IsNothing(Files) Then
                For Each FileInfo As FileInformation In Files
                    ' Only the file names are collected, not full device paths.
                    ListHHFiles.Add(FileInfo.FileName)
                Next
            End If
            Return ListHHFiles

        Catch ex As Exception
            MsgBox("Error List Files: " & ex.Message)
        Finally
            ' Only this method disconnects when it finishes; the other file operations leave
            ' the connection open.
            mRAPI.Disconnect()
        End Try
    End Function

    Public Delegate Sub ActiveSyncStateChangeDelegate(ByVal sender As ActiveSyncManager, ByVal State As ActiveSyncStates)
    Public Delegate Sub RAPIStateChangeDelegate(ByVal sender As ActiveSyncManager, ByVal State As RAPIStates)
    Public Delegate Sub FileTransferedDelegate(ByVal sender As ActiveSyncManager, ByVal FileStatus As FileTransferStatus)
    Public Delegate Sub FileRecordCompleteDelegate(ByVal sender As ActiveSyncManager, ByVal RecordType As FileRecordType, ByVal Record As String, ByVal Status As FileRecordStatus)

    ''' <summary>
    ''' Occurs when ActiveSync has changed state.
    ''' </summary>
    Public Event ActiveSyncStateChange As ActiveSyncStateChangeDelegate

    Public Event RAPIStateChange As RAPIStateChangeDelegate

    Public Enum ActiveSyncStates
        Active
        Answer
        Disconnect
        [Error]
        Inactive
        IPChange
        Listening
        Terminated
    End Enum

    Public Enum RAPIStates
        Connected
        Disconnected
    End Enum

    Public Event FileTransfered As FileTransferedDelegate
    Public Event FileRecordComplete As FileRecordCompleteDelegate

    Public Enum FileTransferStatus
        MoveItemsRetrieved
        MoveItemsNotPresent

        LocationUpdatesRetrieved
        LocationUpdatesNotPresent

        LocationFileSent
        LocationFileNotPresent

        LocationItemsFileSent
        LocationItemsFileNotPresent

        FileTransferError
    End Enum

    Public Enum FileRecordType
        MoveItem
        LocationUpdate
    End Enum

    Public Enum FileRecordStatus
        NoTagXRefRecord
        UnknownDatabaseError
        Success
        FailedDatabase
        TagXRefDoesNotMatch
        MultipleRecordsTagXRef
        InvalidRecordFormat
    End Enum


    Private WithEvents mRAPI As RAPI
    Private WithEvents mASync As ActiveSync
    ''' <summary>
    ''' The constructor is Protected, so outside code reaches the class through this shared
    ''' instance, and every caller shares one RAPI connection.
    ''' </summary>
    Private Shared Instance As New ActiveSyncManager

    Public Shared Function GetInstance() As ActiveSyncManager
        Return Instance
    End Function

    Public ReadOnly Property IsDevicePresent() As Boolean
        Get
            ' This guard makes the property return False instead of throwing when no RAPI
            ' object exists.
            If mRAPI Is Nothing Then
                Return False
            Else
                Return mRAPI.DevicePresent()
            End If
        End Get
    End Property

    Public ReadOnly Property ActiveSyncState() As ActiveSyncStates
        Get
            ' Holds Inactive until the first ActiveSync event arrives.
            Return mActiveSyncState
        End Get
    End Property

    ''' <summary>
    ''' Explicitly connect to the device.
    ''' </summary>
    Public Sub RAPIConnect()
        ' Connects only when not already connected, so repeated calls do not open a new
        ' connection.
        If mRAPI.Connected() = False Then
            mRAPI.Connect()
        End If
    End Sub

    ''' <summary>
    ''' Disconnect from the device
    ''' </summary>
    Public Sub RAPIDisconnect()
        If mRAPI.Connected Then
            mRAPI.Disconnect()
        End If
    End Sub


    ''' <summary>
    ''' Starts the transfer list. Once started, the device will attempt to transfer any files to the desktop.
    ''' </summary>
    Public Sub Start()
        ' Start only sets the flags; calling it while already running leaves mStop unchanged.
        If mTasksRunning = False Then
            mStop = False
            mTasksRunning = True
        End If
    End Sub

    ''' <summary>
    ''' Stops the transfer list. 
    ''' </summary>
    Public Sub [Stop]()
        mStop = True
        mTasksRunning = False
    End Sub

    ''' <summary>
    ''' Stops the transfer list. 
    ''' </summary>
    Public Sub StopWithWait()
        ' The device is disconnected first, and the flags are cleared afterwards by Stop.
        RAPIDisconnect()

        Me.Stop()
    End Sub

    Private Sub mASync_Active() Handles mASync.Active
        'This means a device is being searched for. 
        mActiveSyncState = ActiveSyncStates.Active
        ' Every ActiveSync handler stores the new state before raising the event, so a
        ' listener that reads ActiveSyncState sees the value it was sent.
        RaiseEvent ActiveSyncStateChange(Me, mActiveSyncState)
    End Sub

    Private Sub mASync_Answer() Handles mASync.Answer
        mActiveSyncState = ActiveSyncStates.Answer
        RaiseEvent ActiveSyncStateChange(Me, mActiveSyncState)
    End Sub

    Private Sub mASync_Disconnect() Handles mASync.Disconnect
        mActiveSyncState = ActiveSyncStates.Disconnect
        RaiseEvent ActiveSyncStateChange(Me, mActiveSyncState)
    End Sub

    Private Sub mASync_Error() Handles mASync.[Error]
        mActiveSyncState = ActiveSyncStates.Error
        RaiseEvent ActiveSyncStateChange(Me, mActiveSyncState)
    End Sub

    Private Sub mASync_Inactive() Handles mASync.Inactive
        mActiveSyncState = ActiveSyncStates.Inactive
        RaiseEvent ActiveSyncStateChange(Me, mActiveSyncState)
    End Sub

    Private Sub mASync_IPChange(ByVal IP As Integer) Handles mASync.IPChange
        mActiveSyncState = ActiveSyncStates.IPChange
        ActiveSync.IntToDottedIP(IP)
        RaiseEvent ActiveSyncStateChange(Me, mActiveSyncState)
    End Sub

    Private Sub mASync_Listen() Handles mASync.Listen
        mActiveSyncState = ActiveSyncStates.Listening
        RaiseEvent ActiveSyncStateChange(Me, mActiveSyncState)
    End Sub

    Private Sub mASync_Terminated() Handles mASync.Terminated
        mActiveSyncState = ActiveSyncStates.Terminated
        RaiseEvent ActiveSyncStateChange(Me, mActiveSyncState)
    End Sub

    Private Sub mRAPI_RAPIConnected() Handles mRAPI.RAPIConnected
        RaiseEvent RAPIStateChange(Me, RAPIStates.Connected)
    End Sub

    Private Sub mRAPI_RAPIDisconnected() Handles mRAPI.RAPIDisconnected
        RaiseEvent RAPIStateChange(Me, RAPIStates.Disconnected)
    End Sub

    Private mActiveSyncState As ActiveSyncStates = ActiveSyncStates.Inactive
    Private SyncObject As Object = New Object

    Protected Sub New()
        mTasksRunning = False
        mStop = False
        mRAPI = New RAPI
        ' The ActiveSync object comes from the same RAPI instance, so both event sources
        ' describe one connection; assigning the WithEvents fields attaches the handlers
        ' below.
        mASync = mRAPI.ActiveSync
    End Sub

    ''' <summary>
    ''' A boolean to check if the transfer thread is running. 
    ''' </summary>
    Private mTasksRunning As Boolean
    Private mStop As Boolean

    'Manual reset events. Use these to cause the thread to block 
    'Reset to cause the thread to block. Set to cause the thread to unblock. 
    Private mStartTransfer As ManualResetEvent  'Start the transfer-getting file names from the HH..
    Private mTagScanTimedOut As ManualResetEvent 'The Transfer timed out. 
    Private mHHFileComplete As ManualResetEvent 'The HH file has been sent. 
    Private mDeskFileComplete As ManualResetEvent 'The Desktop file has been received. 
    Private mHDFileName As String
    Private mDeskFileName As String
End Class
