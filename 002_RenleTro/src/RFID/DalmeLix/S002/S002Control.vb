Imports System.Threading
Imports RenleTro.RFID.ISO15693
Imports RenleTro.RFID.ISO15693.DataBlockMemorySize
Imports RenleTro.Logger
Imports RenleTro.Utility
Imports RenleTro.Threading

Namespace RFID.DalmeLix.S002

    ''' <summary>
    ''' Class to control the action of the S0xx reader.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class S002Control
        Inherits ThreadManager

#Region "Constants"
        Private Const CONTROL_THREAD_LOOP_DELAY As Integer = 250

        Private Const CONTROL_NAME As String = "S00x Control"

        ' Timeout on a read command to the reader.
        Private Const READ_TIMEOUT_DEFAULT As Integer = 10000

        ' Timeout on a write command to the reader.
        Private Const WRITE_TIMEOUT_DEFAULT As Integer = 60000

        ' Default timeout of the reader to sleep due to inactivity.
        Private Const AUTO_MODE_OFF_TIMEOUT As Integer = 10000

#End Region

        ''' <summary>
        ''' Requests from other threads are queued as these commands and only acted on by the
        ''' control thread.
        ''' </summary>
        Public Enum ControlCommands As Integer
            AutoScanStart = 0
            AutoScanStop = 1
            ReadTagData = 2
            WriteTagData = 3
            GetReaderStatus = 4
        End Enum

        ''' <summary>
        ''' Stopped and Errored sit at the top of the byte range, apart from the working tasks.
        ''' StatusChange reports them when the thread ends or a reader call fails.
        ''' </summary>
        Public Enum ReaderTask As Byte
            Idle = 0
            Initializing = 1
            C270Inventory = 2
            ISOInventory = 3
            C270AutoInventory = 4
            AutoInventory = 5
            SetOutput = 6
            GetIO = 7
            GetReaderStatus = 8
            AutoScanning = 9
            Stopped = 254
            Errored = 255
        End Enum

        Public Class ThreadTask
            Public StartBlock As Byte
            Public NumBlocks As Byte

            Public DataToWrite As Byte()
            Public WriteOptionFlag As Boolean

            Public BlockSize As Byte
            Public UID() As Byte

            Public Task As ReaderTask

            Public Sub New()
                MyBase.New()
                UID = Nothing
                Task = ReaderTask.Idle
            End Sub

            Public Sub New(ByVal Task As ReaderTask)
                MyBase.New()
                UID = Nothing
                Me.Task = Task
            End Sub

        End Class

#Region "Events/Delegates"


        ''' <summary>
        ''' Delegate used to pass and store the list of RFID tags that have been detected within the react area.
        ''' </summary>
        ''' <param name="sender">Object that created/throws this event.</param>
        ''' <param name="TagList">List of tags that have been read.</param>
        ''' <remarks></remarks>
        Public Delegate Sub RFIDTagsReadDelegate(ByVal sender As S002Control, ByVal TagList As List(Of ULong))

        ''' <summary>
        ''' Event used to send a new set of RFID tags that have been detected within the reader react area.
        ''' </summary>
        ''' <remarks>This will create a RFIDTagsReadDelegate event.</remarks>
        Public Event RFIDTagsRead As RFIDTagsReadDelegate

        ''' <summary>
        ''' Delegate used to pass and store the status change of the reader.
        ''' </summary>
        ''' <param name="sender">Object that created/throws this event.</param>
        ''' <param name="Status">Status of the reader.</param>
        ''' <remarks></remarks>
        Public Delegate Sub StatusChangeDelegate(ByVal sender As S002Control, ByVal Status As ReaderTask)

        ''' <summary>
        ''' Event used to send a new status of the reader.
        ''' </summary>
        ''' <remarks>This will create a StatusChangeDelegate event.</remarks>
        Public Event StatusChange As StatusChangeDelegate

        ''' <summary>
        ''' Delegate used to pass and store the input level change of the reader.
        ''' </summary>
        ''' <param name="sender">Object that created/throws this event.</param>
        ''' <param name="InputLevel">Input Level of the reader.</param>
        ''' <remarks></remarks>
        Public Delegate Sub InputLevelChangeDelegate(ByVal sender As S002Control, ByVal InputLevel As Byte)

        ''' <summary>
        ''' Event used to send a new input level that is different than the previous input level.
        ''' </summary>
        ''' <remarks>This will create a InputLevelChangeDelegate event.</remarks>
        Public Event InputLevelChange As InputLevelChangeDelegate

        ''' <summary>
        ''' Delegate used to pass and store the current IO Level of the reader.
        ''' </summary>
        ''' <param name="sender">Object that created/throws this event.</param>
        ''' <param name="IOStatus">IO Level of the reader.</param>
        ''' <remarks></remarks>
        Public Delegate Sub GetIOLevelDelegate(ByVal sender As S002Control, ByVal IOStatus As S00xIO)

        ''' <summary>
        ''' Event used to send the current IO Level of the reader.
        ''' </summary>
        ''' <remarks>This will create a GetIOLevelDelegate event.</remarks>
        Public Event GetIOLevel As GetIOLevelDelegate

        ''' <summary>
        ''' Delegate used to pass and store the current RFID Reader information.
        ''' </summary>
        ''' <param name="sender">Object that created/throws this event.</param>
        ''' <param name="ReaderInfo">Reader information.</param>
        ''' <remarks></remarks>
        Public Delegate Sub ReaderInformationChangeDelegate(ByVal sender As S002Control, ByVal ReaderInfo As String)

        ''' <summary>
        ''' Event used to send the current reader information.
        ''' </summary>
        ''' <remarks>This will create a ReaderInformationChangeDelegate event.</remarks>
        Public Event ReaderInformationChange As ReaderInformationChangeDelegate

        ''' <summary>
        ''' Delegate used to pass and store the data for a read ISO tag.
        ''' </summary>
        ''' <param name="ISOTagInfo">Data for the new tag read.</param>
        ''' <remarks></remarks>
        Public Delegate Sub ISOTagIdReadDelegate(ByVal ISOTagInfo As TagInfo)

        ''' <summary>
        ''' Event used to send the data and UID for a read ISO tag.
        ''' </summary>
        ''' <remarks>This will create a ISOTagIdReadDelegate event.</remarks>
        Public Event ISOTagIdRead As ISOTagIdReadDelegate

#End Region

        ''' <summary>
        ''' This is also the idle wait in ThreadMain. If no command or scan signal arrives within 10
        ''' s, the thread polls the reader information as a link check.
        ''' </summary>
        Private TimeoutValue As Integer = READ_TIMEOUT_DEFAULT
        Private ReaderCom As New S002Comm

        Private mCOMPort As String = "COM1"

        Private ReaderError As Integer
        Private ReaderErrorMsg As String

        Private ReaderTaskControl As New ThreadTask

        ''' <summary>
        ''' Because commands pass through this queue, the reader is only driven from the control
        ''' thread. Its WaitDequeue handle wakes ThreadMain.
        ''' </summary>
        Private Control As New BlockingQueue(Of ControlCommands)(5)

        ''' <summary>
        ''' These flags are written only on the control thread. Other threads only read them through
        ''' IsConnected and AutoScanning.
        ''' </summary>
        Private Connected As Boolean = False
        Private AutoScan As Boolean = False

        Private ControlThread As Thread
        ''' <summary>
        ''' While this event stays set, WaitAny returns at once, so the loop runs one inventory
        ''' after another. Only the 100 ms shutdown wait separates them.
        ''' </summary>
        Private AutoScanEvent As New ManualResetEvent(False)

        Public Sub New()

            MyBase.New()

        End Sub

        Public Sub New(ByVal ComPort As String)

            ' Chaining to the parameterless constructor keeps the base initialisation in one
            ' place.
            MyClass.New()
            mCOMPort = ComPort

        End Sub

        ''' <summary>
        ''' Calls the proper function when an event comes into the control thread.
        ''' </summary>
        ''' <param name="Cmd">Command that needs to be processed by this thread.</param>
        ''' <remarks></remarks>
        Private Sub HandleControlCmd(ByVal Cmd As ControlCommands)

            ' Starting while already scanning, or stopping while not scanning, changes nothing and
            ' raises no event.
            Select Case Cmd

                Case ControlCommands.AutoScanStart

                    ' If not in AutoScan mode
                    If Not AutoScan Then
                        AutoScan = True
                        ' The status reported for scanning is AutoInventory, not AutoScanning.
                        RaiseEvent StatusChange(Me, ReaderTask.AutoInventory)


                        ' Enable the auto scan.
                        AutoScanEvent.Set()
                    End If

                Case ControlCommands.AutoScanStop

                    ' Disable auto scanning.
                    AutoScanEvent.Reset()

                    If AutoScan Then
                        AutoScan = False
                        RaiseEvent StatusChange(Me, ReaderTask.Idle)
                    End If

                Case ControlCommands.GetReaderStatus
                    RefreshReaderInfo()

                Case ControlCommands.ReadTagData
                Case ControlCommands.WriteTagData
            End Select

        End Sub

        ''' <summary>
        ''' This is the main thread function that controls the reader task.  This processes commands from the outside
        ''' world and sends the proper commands to the reader and responds to the reader after a command has been sent.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub ThreadMain()

            ' Exit the control thread if not in debug mode and the PC Reader is a demo version.
            If AppMode.AllowDemoMode = False Then
                ' Returning here skips the whole loop, so no connection is made and no
                ' StatusChange, not even Stopped, is raised.
                Exit Sub
            End If

            ' WaitAny returns the lowest signalled index. The order therefore puts shutdown ahead
            ' of queued commands, and commands ahead of scanning.
            Dim WaitList() As WaitHandle = {ShutdownEvent, Control.WaitDequeue, AutoScanEvent}

            Dim ExitCtlThread As Boolean = False

            Do

                ' Any exception is logged and reported as Errored, but the loop keeps running with
                ' Connected unchanged.
                Try
                    ' Make sure we are connected to the reader before processing commands.
                    If Not Connected Then

                        ' Not connected to the reader so connect to it and see if we are connected.
                        ConnectToReader()

                    Else

                        ' Prcess all control commands that are in the work queue.
                        Do While (Control.IsEmpty = False)

                            ' Clear event and prepare to do work.
                            HandleControlCmd(Control.Dequeue)

                        Loop

                        ' If we are in auto scan mode, read tags.
                        If AutoScan Then
                            ISO_AutoInventory()
                        End If

                    End If

                    ' Wait for event and make sure the control thread is not being shutdown.
                    If ShutdownEvent.WaitOne(100, False) Then

                        ' If in AutoScan mode, interrupt the auto scann so we can shutdown cleanly.
                        If AutoScan Then
                            AutoScanEvent.Reset()
                        End If

                        ' Only shutdown ends the loop. Exceptions and reader errors never do.
                        ExitCtlThread = True
                    Else

                        ' Wait for work (command or data) to come in.
                        Select Case WaitHandle.WaitAny(WaitList, TimeoutValue, False)

                            ' No work came in before the timeout.
                            Case WaitHandle.WaitTimeout

                                ' Update reader information
                                If Not ReaderCom.UpdateReaderInfo() Then
                                    ReaderError = ReaderCom.LastStatusCode
                                    ReaderErrorMsg = ReaderCom.LastStatusMessage
                                    RaiseEvent StatusChange(Me, ReaderTask.Errored)
                                    Connected = False
                                End If
                        End Select

                    End If

                Catch ex As Exception
                    ' Set the status to errored then pass the new status to the calling.
                    RaiseEvent StatusChange(Me, ReaderTask.Errored)
                    AppLogger.LogMsg(LogLevel.Critical, "S00x Thread Exception: {0}", ex.Message)
                End Try


            Loop While Not ExitCtlThread

            ' Connected is cleared before the port is closed, so IsConnected never reports True
            ' for a closed port.
            Connected = False
            ReaderCom.Disconnect()

            ' Set the status to stopped then pass the new status to the calling.
            RaiseEvent StatusChange(Me, ReaderTask.Stopped)

        End Sub

        ''' <summary>
        ''' Control name of this object.
        ''' </summary>
        ''' <value>Control name of this object.c</value>
        ''' <returns>Control name of this object.</returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Name() As String
            Get
                Return CONTROL_NAME
            End Get
        End Property

        ''' <summary>
        ''' Property used to set/get the COM port of the S0xx reader.
        ''' </summary>
        ''' <value>COM Port</value>
        ''' <returns>COM Port</returns>
        ''' <remarks></remarks>
        Public Property COMPort() As String
            Get
                Return mCOMPort
            End Get
            Set(ByVal value As String)
                mCOMPort = value
            End Set
        End Property

        ''' <summary>
        ''' Indicates if the control thread has connected to the S0xx reader.
        ''' </summary>
        ''' <value>True if the s0xx reader is connected, False otherwise.</value>
        ''' <returns>Returns True if the control thread is connected to the S0xx reader, False otherwise.</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return Connected
            End Get
        End Property

        ''' <summary>
        ''' Property used to read the current task of the S0xx reader.
        ''' </summary>
        ''' <value>Current Reader Task.</value>
        ''' <returns>Current Reader Task.</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property CurrentTask() As ReaderTask
            Get
                Return ReaderTaskControl.Task
            End Get
        End Property

        ''' <summary>
        ''' Property used to set/get the AutoScanning state of the reader.
        ''' </summary>
        ''' <value>Indicates if the reader should start/stop AutoScanning.</value>
        ''' <returns>True if the reader is AutoScanning, False if the reader is in Idle mode.</returns>
        ''' <remarks></remarks>
        Public Property AutoScanning() As Boolean

            Get
                ' The setter only queues a command. Until the control thread handles it, this
                ' still returns the previous state.
                Return AutoScan
            End Get

            Set(ByVal value As Boolean)

                If value Then
                    Control.Enqueue(ControlCommands.AutoScanStart)
                Else
                    Control.Enqueue(ControlCommands.AutoScanStop)
                End If

            End Set

        End Property

        ''' <summary>
        ''' Connects to the reader and turns the RF on if the connection is successful.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ConnectToReader()

            ' Exit the control thread if not in debug mode and the PC Reader is a demo version.
            If AppMode.AllowDemoMode = False Then
                Exit Sub
            End If

            Dim Ret As Boolean = False
            Dim TmpAntStatus(7) As Boolean
            Dim TmpAntStatusConnected(7) As Boolean

            ' Connect to the RFID Reader.
            ReaderCom.Connect(mCOMPort, 38400)

            ' Get the Firmware version and model number of the reader.
            Ret = ReaderCom.UpdateReaderInfo()

            ' Each step runs only if the previous one succeeded. On the first failure Connected
            ' stays False and the thread repeats the whole sequence on its next pass.
            If Ret Then

                RaiseEvent ReaderInformationChange(Me, ReaderCom.FirmWareVersion)

                ' Initially turn RF power off, needs to be off to detect the tags in the field for the objects.
                Ret = ReaderCom.TurnRFOn(False)

            End If
            If Ret Then

                ' set the tag types to ALL.
                Ret = ReaderCom.SetTagType(TagType.ALLTags)

            End If

            If Ret = True Then
                ' Indicate we are connected to the Reader.
                Connected = True
            Else

                ' Save error data if a error occured.
                ReaderError = ReaderCom.LastStatusCode

            End If

        End Sub

        ''' <summary>
        ''' Used to send the fact that the reader was unable to see any tags to the outside world.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub SendEmptyTagList()

            Dim TagList As New List(Of ULong)(1)

            RaiseEvent RFIDTagsRead(Me, TagList)

        End Sub

        ''' <summary>
        ''' Does a continuous inventory of the ISO 15693 tags in the reader field.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ISO_AutoInventory()

            ' Exit the control thread if not in debug mode and the PC Reader is a demo version.
            If AppMode.AllowDemoMode = False Then
                Exit Sub
            End If

            Dim Ret As Boolean
            ' RFIDTagsRead is raised after every attempt, including failed ones, carrying whatever
            ' this list holds. When nothing was added, listeners get an empty list.
            Dim TagList As New List(Of ULong)

            Try
                ' Run an inventory routine to check for SO and C270 tags.
                Ret = ReaderCom.ISOInventory(TagList)

                ' A False result with status code 0 is treated as no tags found. Only a nonzero
                ' code drops the connection.
                If Ret = False AndAlso ReaderCom.LastStatusCode <> 0 Then
                    RaiseEvent StatusChange(Me, ReaderTask.Errored)
                    Connected = False
                End If

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, ex.Message)
                RaiseEvent StatusChange(Me, ReaderTask.Errored)
                ' Marking the reader disconnected makes the next pass of ThreadMain reconnect.
                Connected = False
            End Try

            ' Raise event that the list of tags were read.
            RaiseEvent RFIDTagsRead(Me, TagList)

        End Sub

        ''' <summary>
        ''' Updates the reader information to track the version and serial number of the S0xx reader.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub RefreshReaderInfo()

            ' S0xx staus and relay status
            If Not ReaderCom.UpdateReaderInfo() Then
                RaiseEvent StatusChange(Me, ReaderTask.Errored)
                Connected = False
            Else
                RaiseEvent ReaderInformationChange(Me, ReaderCom.ReaderIdentification)
            End If

        End Sub

#Region "Shared Methods"

        ''' <summary>
        ''' Used to detect that a S001R or S002R reader is connected to a given COM Port.
        ''' </summary>
        ''' <param name="ComPort">COM Port to check.</param>
        ''' <param name="BaudRate">Baud rate at which to try to connect to the reader, default is 38400.</param>
        ''' <returns>True if the detct funcion found a S001R or S002R reader, False otherwise.</returns>
        ''' <remarks>This function will open the COM Port, set the baud rate and timeout value to the desired state before calling.  It will then ask for reader information to be sent.  If the detected reader is a S001R, S002R or X3 reader, then the information will be returned, if the type is not a valid type, or no response is sent back, then the reader is not connected on the selected com port.  The function will close the com port and return.  True will be returned if a valid type was returned, False otherwise.</remarks>
        Public Shared Function DetectReader(ByVal ComPort As String, Optional ByVal BaudRate As Integer = 38400) As Boolean

            ' Uses its own S002Comm instance, so it never touches the connection held by a running
            ' control thread.
            Dim ReaderFound As Boolean = False
            Dim tmpCom As S002Comm

            tmpCom = New S002Comm

            Try
                ' Open the communication to the reader.
                tmpCom.Connect(ComPort, BaudRate)

                If tmpCom.IsConnected Then

                    ' Get the Firmware version and model number of the reader.
                    If tmpCom.UpdateReaderInfo() = True Then

                        ReaderFound = True

                    Else

                        ReaderFound = False

                    End If

                Else

                    ReaderFound = False

                End If

                ' Close the com port and make sure the port is useable.
                tmpCom.Disconnect()
                tmpCom = Nothing

            Catch ex As Exception
                ' Any exception during detection counts as no reader found.
                ReaderFound = False

                ' Close the com port so it stays useable for later attempts.
                If tmpCom IsNot Nothing Then
                    Try
                        tmpCom.Disconnect()
                    Catch
                    End Try
                End If
            End Try

            Return ReaderFound

        End Function


#End Region

    End Class

End Namespace
