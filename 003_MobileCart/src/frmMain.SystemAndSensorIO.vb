' Connects the form to the cart's I/O board and to the system manager, and shows their state on
' screen. Startup builds the loggers and a SystemManager from settings, subscribes to its events
' and then starts it; shutdown unsubscribes and ends the process. Board and manager events can
' arrive on other threads, so each handler re-posts itself to the UI thread with BeginInvoke
' before touching controls or flags. Board inputs are decoded into per-input flags, and input 0
' starts and stops RFID reads when scanOnSensor is set. State changes drive the buttons, the
' status label and the board outputs through SetSensorIOState.
Imports RenleTro
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.Speedway
Imports RenleTro.RFID.Impinj
Imports RenleTro.RFID.Impinj.LLRP
Imports RenleTro.MicroIO
Imports RenleTro.Windows.Forms

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    '' I/O controller and status flags
    Private myG400IO As G400_IO
    Private isIOConnected As Boolean
    ''' <summary>
    ''' Each of these ten flags mirrors one board input, in declaration order for indexes 0 to 9,
    ''' and is True when that input reads 0; AppStateIOProcess is what writes them.
    ''' </summary>
    Private FeedDrillInState As Boolean
    Private DrillIsMovingState As Boolean
    Private DrillFwLimitState As Boolean
    Private DrillRevLimitState As Boolean
    Private DrillStopSwitchState As Boolean
    Private DrillManualDrillSwitchState As Boolean
    Private DrillOnPositionState As Boolean
    Private DrillAuto1PositionState As Boolean
    Private DrillAuto2PositionState As Boolean
    Private ManualFeedSwitchState As Boolean
    '' Single read thread
    Private mSingleReadThread As System.Threading.Thread
    Private mWaitAnimation As frmWait

    ''' <summary>
    ''' Reset to 0 each time input 0 or the trigger starts a new read.
    ''' </summary>
    Private mSensorTagCnt As Integer
    ''' <summary>
    ''' When either mNewOrder or mOrderStopped is True, entering Idle drives the outputs as Waiting
    ''' instead of Idle (see DisplaySystemState).
    ''' </summary>
    Private mNewOrder As Boolean
    Private mOrderStopped As Boolean
    ''' <summary>
    ''' Gates the read control on input 0 and the trigger; when False, input 0 only updates
    ''' FeedDrillInState.
    ''' </summary>
    Private scanOnSensor As Boolean
    ''' <summary>
    ''' Consumed once by UpdateAppState when Idle is entered with tags listed: Start is re-enabled
    ''' and the flag is cleared.
    ''' </summary>
    Private mStopOrder As Boolean

    ''' <summary>
    ''' Recreated every time a database check reports the server as reachable.
    ''' </summary>
    Private ErrorLog As GardeNix.DataAccess

    Private Sub ApplicationStartup()
        Try
            RenleTro.Logger.AppLogger.Clear()
            ' Loggers are installed first so that any later startup failure is recorded; the GUI
            ' logger writes into lvwAppLog.
            RenleTro.Logger.AppLogger.Add(New RenleTro.Logger.FileLogger(RenleTro.Logger.LogLevel.Alert))
            RenleTro.Logger.AppLogger.Add(New RenleTro.Logger.DebugLogger(RenleTro.Logger.LogLevel.Debug))
            RenleTro.Logger.AppLogger.Add(New RenleTro.Logger.GUILogger(RenleTro.Logger.LogLevel.Debug, Me.lvwAppLog))
            ' IIf adds "D" when running under the IDE and "R" otherwise, after the title and
            ' version.
            RenleTro.Logger.AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Info, "{0} {1} {2}", My.Application.Info.Title, My.Application.Info.Version, IIf(ControlApp.RunningInIDE(), "D", "R"))
            RenleTro.Logger.AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Info, "System Started")

            mSysMgr = New SystemManager()

            mSysMgr.StationId = My.Settings.StationId
            mSysMgr.SQLConnectionString = My.Settings.SQLConnectionString
            mSysMgr.ImpinjIPAddress = My.Settings.ImpinjIPAddress
            mSysMgr.ImpinjTxPower_dBm = My.Settings.ImpinjTxPower_dBm
            mSysMgr.RabbitIOIPAddress = My.Settings.SensorIOIPAddress

            ' Handlers are attached before Start so that events raised while the manager starts
            ' still reach the form.
            AddHandler mSysMgr.StateChanged, AddressOf OnStateChanged
            AddHandler mSysMgr.EventProcessed, AddressOf OnEventProcessed
            AddHandler mSysMgr.EventFailed, AddressOf OnEventFailed
            AddHandler mSysMgr.DBCheck, AddressOf OnDBCheck

            RenleTro.Logger.AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Info, "Starting system manager")
            mSysMgr.Start()
            ' Outputs are set for Idle, so the ready line is on if the board exists, while the
            ' label is set to STARTUP; DisplaySystemState has no output change for Startup, so the
            ' outputs stay as Idle.
            SetSensorIOState(SystemManager.SysState.Idle)
            DisplaySystemState(SystemManager.SysState.Startup)
            UpdateStationIdStatus(mSysMgr.StationId)
            UpdateServerStatus()

            UpdateDateTime()

            Me.tmrClockUpdate.Interval = 500
            Me.tmrClockUpdate.Enabled = True

            ' The setting is compared case-insensitively through ToUpper; any other value leaves
            ' the list's existing view unchanged.
            Select Case My.Settings.View.ToUpper()
                Case "SMALLICON"
                    lvTagLog.View = View.SmallIcon
                Case "DETAILS"
                    lvTagLog.View = View.Details
                Case "LIST"
                    lvTagLog.View = View.List
            End Select

        Catch ex As Exception
            ' Any failure ends startup at that step; the full error chain goes to the log and only
            ' the short message is shown to the user.
            RenleTro.Logger.AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Error, "ApplicationStartup Process Failed: {0}", GardeNix.Utilities.getFullErrorMessage(ex))
            BigMessageBox.Show("Application Failure: " & ex.Message)
        Finally
            If mSingleReadThread IsNot Nothing Then
                mSingleReadThread.Abort()
                mWaitAnimation = Nothing
            End If

            ' Runs whether startup succeeded or failed, so this message is logged in both cases.
            RenleTro.Logger.AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Info, "ApplicationStartup process finished")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the board connection at the configured address and default port; the handlers are
    ''' attached before Start so the first status and input events are not lost.
    ''' </summary>
    Private Sub SetupSensorIOBox()
        '' Creates I/O communication
        myG400IO = New G400_IO(My.Settings.SensorIOIPAddress, RENTAVIK.Session.DefaultPort)

        AddHandler myG400IO.ConnectionStatusChanged, AddressOf OnIOControlConnectionStatusChanged
        AddHandler myG400IO.InputChanged, AddressOf OnIOInputChanged

        myG400IO.Start()
    End Sub

    ''' <summary>
    ''' Sets the I/O board outputs for the state: the system-ready line is on while the cart can be
    ''' triggered (Idle, Waiting); the system manager's lamp outputs show the state itself.
    ''' </summary>
    Private Sub SetSensorIOState(ByVal newState As SystemManager.SysState)
        ' The guard lets this run before the board is set up or after teardown; in that case only
        ' the manager's outputs change.
        If myG400IO IsNot Nothing Then
            ' The ready line is on only for Idle or Waiting; for example, Scanning or Fault turn
            ' it off.
            myG400IO.SetSystemReadyState(newState = SystemManager.SysState.Idle OrElse newState = SystemManager.SysState.Waiting)
        End If
        If mSysMgr IsNot Nothing Then mSysMgr.SetStateOutputs(newState)
    End Sub

    ''' <summary>
    ''' Disposes of the IO connection
    ''' </summary>
    Private Sub TearDownSensorIOBox()
        ' The ready line is dropped while the connection still exists, and the handlers are
        ' removed before shutdown so no late event re-posts into the form.
        If Not myG400IO Is Nothing Then
            myG400IO.SetSystemReadyState(False)
            RemoveHandler myG400IO.ConnectionStatusChanged, AddressOf OnIOControlConnectionStatusChanged
            RemoveHandler myG400IO.InputChanged, AddressOf OnIOInputChanged

            ' Shutdown the thread and dispose of a reference to it
            myG400IO.ShutdownWithWait(500)
            myG400IO.Shutdown()
        End If
        ' Cleared in every case so that later SetSensorIOState calls skip the board.
        myG400IO = Nothing
    End Sub

    ''' <summary>
    ''' System interface flag status
    ''' </summary>
    Private Sub OnIOControlConnectionStatusChanged(ByVal sender As Object, ByVal isConnected As Boolean)
        ' Re-posts the same handler with the same arguments to the UI thread; on that second entry
        ' InvokeRequired is False and the flag is set.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New IOControl.ConnectionStatusChangedDelegate(AddressOf OnIOControlConnectionStatusChanged), sender, isConnected)
        Else
            '' Set the connection status of the I/O
            isIOConnected = isConnected
            RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Info, "IO Connection Status Change")
        End If
    End Sub

    ''' <summary>
    ''' System interface flag True/False state
    ''' </summary>
    Private Sub OnIOInputChanged(ByVal sender As Object, ByVal e As RenleTro.MicroIO.InputChange)
        ' Same marshalling as the connection handler; the decoding runs on the UI thread, where
        ' the timers and labels can be touched.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New IOControl.InputChangedDelegate(AddressOf OnIOInputChanged), sender, e)
        Else
            UpdateAppStateIOStatus(e)
        End If
    End Sub

    ''' <summary>
    ''' System interface flag setting True/False state
    ''' </summary>
    Private Sub AppStateIOProcess(ByVal InputIndex As Byte, State As Byte)

        ' An index outside 0 to 9 matches no case and is ignored. Any exception, such as a missing
        ' reader object, is logged as a warning and not raised.
        Try
            Select Case InputIndex
                Case 0
                    ' On input 0 the read starts when the level goes to 0. The pending disable
                    ' timer is stopped first, so that a delay armed by an earlier release cannot
                    ' end the new read.
                    If State = 0 Then
                        FeedDrillInState = True
                        If scanOnSensor Then
                            tmrDisableReadDelay.Enabled = False
                            mSensorTagCnt = 0
                            mSysMgr.mImpinj.EnableRead(LLRPControl.CtrlEventId.EnableRead)
                            SetSensorIOState(SystemManager.SysState.Scanning)
                            DisplaySystemState(SystemManager.SysState.Scanning)
                        End If
                    Else
                        FeedDrillInState = False
                        If scanOnSensor Then
                            ' The setting is in seconds; for example, 3 gives 3000 ms. A setting
                            ' of 0 makes the Timer reject the interval, and that exception is
                            ' logged as a warning.
                            tmrDisableReadDelay.Interval = (My.Settings.RFID_DisableReadDelay * 1000)
                            tmrDisableReadDelay.Enabled = True
                        End If
                    End If
                Case 1
                    ' Inputs 1 to 9 only record their level: 0 sets the flag True, and any other
                    ' value sets it False.
                    If State = 0 Then DrillIsMovingState = True Else DrillIsMovingState = False
                Case 2
                    If State = 0 Then DrillFwLimitState = True Else DrillFwLimitState = False
                Case 3
                    If State = 0 Then DrillRevLimitState = True Else DrillRevLimitState = False
                Case 4
                    If State = 0 Then DrillStopSwitchState = True Else DrillStopSwitchState = False
                Case 5
                    If State = 0 Then DrillManualDrillSwitchState = True Else DrillManualDrillSwitchState = False
                Case 6
                    If State = 0 Then DrillOnPositionState = True Else DrillOnPositionState = False
                Case 7
                    If State = 0 Then DrillAuto1PositionState = True Else DrillAuto1PositionState = False
                Case 8
                    If State = 0 Then DrillAuto2PositionState = True Else DrillAuto2PositionState = False
                Case 9
                    If State = 0 Then ManualFeedSwitchState = True Else ManualFeedSwitchState = False
            End Select

        Catch ex As Exception
            RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Warn, "Read Status Error, ProcessAppIO, msg={0} {1}", "IO Problem: ", ex.Message + ", " + ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' System interface read state
    ''' </summary>
    Private Sub UpdateAppStateIOStatus(ByVal args As RenleTro.MicroIO.InputChange)
        ' Under the IDE every input change is dropped, so no flag or read changes while debugging.
        If ControlApp.RunningInIDE() Then
            Exit Sub
        End If
        RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Debug, "InputChange({0}, {1})", args.Index, args.State)

        ''There are special conditions where both states of the inputs can change at the same time
        ''  therefore, both states have to be considered
        If (args.Index = &HFF) And (args.State = &HFF) Then
            Dim InputState As Byte = Nothing
            For i As Integer = 0 To &H9
                ' Example: for InputRegister &H5, inputs 0 and 2 get 1 (flag False) and the others
                ' get 0 (flag True). Input 0 at 1 also arms the disable delay when scanOnSensor is
                ' set. The &HF mask does not change shifts of 0 to 9.
                InputState = (args.InputRegister >> (i And &HF)) And &H1
                AppStateIOProcess(i, InputState)
            Next
        Else
            ' A single change is passed through unchanged.
            AppStateIOProcess(args.Index, args.State)
        End If
    End Sub


    ''' <summary>
    ''' Activate RFID tag read per handheld trigger
    ''' </summary>
    Private Sub UpdateAppStateTriggerStatus(ByVal InputIndex As Integer, ByVal State As Byte)
        ' Works like the input 0 path in AppStateIOProcess: index 0 with state 0 starts a read,
        ' and any other state arms the delayed stop. Errors are shown in a message box rather than
        ' logged.
        Try
            If scanOnSensor AndAlso InputIndex = 0 Then '0=Trigger
                If State = 0 Then  '0=Pressed
                    tmrDisableReadDelay.Enabled = False
                    mSensorTagCnt = 0
                    mSysMgr.mImpinj.EnableRead(LLRPControl.CtrlEventId.EnableRead)

                    SetSensorIOState(SystemManager.SysState.Scanning)
                    DisplaySystemState(SystemManager.SysState.Scanning)

                Else  '1=Released
                    tmrDisableReadDelay.Interval = (My.Settings.RFID_DisableReadDelay * 1000)
                    tmrDisableReadDelay.Enabled = True

                End If
            End If


        Catch ex As Exception
            MsgBox("confirmed Read Status Error: InputIndex: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The manager's handlers are removed before it shuts down, so that events raised during
    ''' shutdown do not re-enter the form.
    ''' </summary>
    Private Sub ApplicationShutdown()
        If Not mSysMgr Is Nothing Then
            RemoveHandler mSysMgr.StateChanged, AddressOf OnStateChanged
            RemoveHandler mSysMgr.EventProcessed, AddressOf OnEventProcessed
            RemoveHandler mSysMgr.EventFailed, AddressOf OnEventFailed
            RemoveHandler mSysMgr.DBCheck, AddressOf OnDBCheck
            mSysMgr.Shutdown()
        End If

        ' Logged before End, which stops the process at once; this is the last message written.
        Logger.AppLogger.LogMsgUncond(Logger.LogLevel.Info, "{0} Finished", My.Application.Info.Title)
        End
    End Sub

    ''' <summary>
    ''' An exception here, on either thread, is logged without its details and does not reach the
    ''' caller.
    ''' </summary>
    Private Sub OnStateChanged(ByVal manager As SystemManager, ByVal oldState As SystemManager.SysState, ByVal newState As SystemManager.SysState)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New SystemManager.StateChangedDelegate(AddressOf OnStateChanged), manager, oldState, newState)
            Else
                UpdateAppState(oldState, newState)
            End If
        Catch ex As Exception
            Logger.AppLogger.LogMsg(Logger.LogLevel.Error, "OnStateChanged Failure")
        End Try
    End Sub

    Private Sub OnEventProcessed(ByVal manager As SystemManager, ByVal state As SystemManager.SysState, ByVal evt As SystemManager.SysEvent)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New SystemManager.EventProcessedDelegate(AddressOf OnEventProcessed), manager, state, evt)
            Else
                ProcessEventProcessed(state, evt)
            End If

        Catch ex As Exception
            Logger.AppLogger.LogMsg(Logger.LogLevel.Error, "OnEvent Processed Failure")
        End Try
    End Sub

    Private Sub OnEventFailed(ByVal manager As SystemManager, ByVal state As SystemManager.SysState, ByVal evt As SystemManager.SysEvent, ByVal msg As String)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New SystemManager.EventFailedDelegate(AddressOf OnEventFailed), manager, state, evt, msg)
            Else
                ProcessEventFailed(state, evt, msg)
            End If
        Catch ex As Exception
            Logger.AppLogger.LogMsg(Logger.LogLevel.Error, "OnEventFailed Failure")
        End Try
    End Sub

    ''' <summary>
    ''' On success, a new ErrorLog is opened and recovery is attempted. The status bar is refreshed
    ''' for both results, so a lost connection shows as OFFLINE.
    ''' </summary>
    Private Sub OnDBCheck(ByVal manager As SystemManager, ByVal ServerConnect As Boolean)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New SystemManager.DBCheckDelegate(AddressOf OnDBCheck), manager, ServerConnect)
            Else
                ''If connection is good, then open error log database
                If ServerConnect = True Then
                    ErrorLog = New GardeNix.DataAccess(GardeNix.DataAccess.enumDBType.SQLServer, My.Settings.SQLConnectionString)
                    AutoReconnectSystem()
                End If
                UpdateServerStatus()
            End If

        Catch ex As Exception
            Logger.AppLogger.LogMsg(Logger.LogLevel.Error, "OnDBCheck Failure")
        End Try
    End Sub

    ''' <summary>
    ''' The database is reachable again: the product list is reloaded when it is empty and a fault
    ''' is reset as Reset Fault does.
    ''' </summary>
    Private Sub AutoReconnectSystem()
        ' The data access object is created only once; a product list that already has items is
        ' not reloaded.
        If mDataAccess Is Nothing Then
            mDataAccess = New GardeNix.DataAccess(GardeNix.DataAccess.enumDBType.SQLServer, My.Settings.SQLConnectionString)
        End If
        If cboProduct.Items.Count = 0 Then PopulateProducts()
        ' The label text is the state check here; DisplaySystemState sets it to "FAULT" only when
        ' the Fault state is shown.
        If lblStatusValue.Text = "FAULT" Then mSysMgr.ResetFault()
    End Sub

    ''' <summary>
    ''' Controls owned by the old state are turned off first, then those of the new state are turned
    ''' on, and finally the label and outputs are updated.
    ''' </summary>
    Private Sub UpdateAppState(ByVal oldState As SystemManager.SysState, ByVal newState As SystemManager.SysState)
        Select Case oldState
            Case SystemManager.SysState.Startup
                UpdateServerStatus()
            Case SystemManager.SysState.Idle
                Me.btnStartOrder.Enabled = False
            Case SystemManager.SysState.Scanning
                Me.btnStopOrder.Enabled = False
            Case SystemManager.SysState.Waiting
                Me.btnStopOrder.Enabled = False
            Case SystemManager.SysState.Fault
                UpdateServerStatus()
                Me.btnResetFault.Visible = False
        End Select

        Select Case newState
            Case SystemManager.SysState.Idle
                ' Tags in the log mean an order is in progress, so Stop is offered unless a stop
                ' was requested; in that case Start returns and the request is consumed. An empty
                ' log always offers Start.
                If (lvTagLog.Items.Count) > 0 Then
                    If mStopOrder Then
                        Me.btnStartOrder.Enabled = True
                        mStopOrder = False
                    Else
                        Me.btnStopOrder.Enabled = True
                    End If
                Else
                    Me.btnStartOrder.Enabled = True
                End If
            Case SystemManager.SysState.Scanning
                Me.btnStopOrder.Enabled = True
            Case SystemManager.SysState.Waiting
                Me.btnStopOrder.Enabled = True
                ' Set here because DisplaySystemState has no Waiting case.
                SetSensorIOState(SystemManager.SysState.Waiting)
            Case SystemManager.SysState.Fault
                Me.btnResetFault.Visible = True
                UpdateServerStatus()
            Case SystemManager.SysState.SingleRead
                Me.pnlSingleRead.Visible = True
            Case SystemManager.SysState.Startup
        End Select


        ' For Waiting and SingleRead this leaves the label unchanged, because DisplaySystemState
        ' exits for both.
        DisplaySystemState(newState)
    End Sub

    Private Sub ProcessEventProcessed(ByVal oldState As SystemManager.SysState, ByVal evt As SystemManager.SysEvent)

    End Sub

    Private Sub ProcessEventFailed(ByVal oldState As SystemManager.SysState, ByVal evt As SystemManager.SysEvent, ByVal msg As String)
        BigMessageBox.Show(msg, "System Alert", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

    ''' <summary>
    ''' Only Startup, Idle, Scanning and Fault change the label; other states exit without touching
    ''' the label or outputs.
    ''' </summary>
    Private Sub DisplaySystemState(ByVal newState As SystemManager.SysState)
        Select Case newState
            Case SystemManager.SysState.Startup
                Me.lblStatusValue.Text = "STARTUP"
                Me.lblStatusValue.ForeColor = Color.Black
                Me.lblStatusValue.BackColor = Color.Yellow
            Case SystemManager.SysState.Idle
                Me.lblStatusValue.Text = "IDLE"
                Me.lblStatusValue.ForeColor = Color.Black
                Me.lblStatusValue.BackColor = Color.Yellow
                ' Both choices keep the ready line on; they differ only in the outputs the manager
                ' sets for the state.
                If (mOrderStopped = True Or mNewOrder = True) Then
                    SetSensorIOState(SystemManager.SysState.Waiting)
                Else
                    SetSensorIOState(SystemManager.SysState.Idle)
                End If
            Case SystemManager.SysState.Scanning
                Me.lblStatusValue.Text = "SCANNING"
                Me.lblStatusValue.ForeColor = Color.Black
                Me.lblStatusValue.BackColor = Color.LimeGreen
                SetSensorIOState(SystemManager.SysState.Scanning)
            Case SystemManager.SysState.Fault
                Me.lblStatusValue.Text = "FAULT"
                Me.lblStatusValue.ForeColor = Color.White
                Me.lblStatusValue.BackColor = Color.Red
                SetSensorIOState(SystemManager.SysState.Fault)
            Case Else
                Exit Sub
        End Select

    End Sub

    ''' <summary>
    ''' A null or empty station id is shown as white on black; any other value as white on blue.
    ''' </summary>
    Private Sub UpdateStationIdStatus(ByVal newStationIdStr As String)
        Me.lblStationIdValue.Text = newStationIdStr
        If Not String.IsNullOrEmpty(newStationIdStr) Then
            Me.lblStationIdValue.ForeColor = Color.FromName("White")
            Me.lblStationIdValue.BackColor = Color.FromName("Blue")
        Else
            Me.lblStationIdValue.ForeColor = Color.White
            Me.lblStationIdValue.BackColor = Color.Black
        End If
    End Sub

    ''' <summary>
    ''' Reads mSysMgr without a null check, so it may only be called after startup has created the
    ''' manager.
    ''' </summary>
    Private Sub UpdateServerStatus()
        If mSysMgr.ReaderIsOnLine Then
            tsslSpeedwayStatusValue.Text = "ONLINE"
            tsslSpeedwayStatusValue.ForeColor = Color.Black
            tsslSpeedwayStatusValue.BackColor = Color.LimeGreen
        Else
            tsslSpeedwayStatusValue.Text = "OFFLINE"
            tsslSpeedwayStatusValue.ForeColor = Color.White
            tsslSpeedwayStatusValue.BackColor = Color.Red
        End If

        If mSysMgr.DatabaseIsConnected Then
            tsslDatabaseStatusValue.Text = "ONLINE"
            tsslDatabaseStatusValue.ForeColor = Color.Black
            tsslDatabaseStatusValue.BackColor = Color.LimeGreen
            Me.tsslDatabaseStatusValue.Invalidate()
        Else
            tsslDatabaseStatusValue.Text = "OFFLINE"
            tsslDatabaseStatusValue.ForeColor = Color.White
            tsslDatabaseStatusValue.BackColor = Color.Red
        End If
    End Sub

    Private Sub UpdateDateTime()
        Dim now As DateTime = DateTime.Now
        ' Formats as a two-digit day, the abbreviated month name and a four-digit year, then
        ' 24-hour hours and minutes with no separator.
        tsslDateTime.Text = now.ToString("ddMMMyyyy - HHmm")

        If Me.lblStatusValue.Text = "IDLE" Then
        End If

    End Sub

    Private Sub btnResetFault_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnResetFault.Click
        mSysMgr.ResetFault()

    End Sub

    ''' <summary>
    ''' Adds an unreadable EPC once, in bold on red. The list background turns blue on every call,
    ''' even when the tag is already listed.
    ''' </summary>
    Public Sub ProcessBadTagEvent(ByVal epcHexString As String)
        Try
            Dim myListViewItem As New ListViewItem(epcHexString)

            myListViewItem.Tag = epcHexString
            myListViewItem.Font = New Font("Utopia", 18.0, Drawing.FontStyle.Bold, GraphicsUnit.Point)
            myListViewItem.BackColor = Color.Red

            Me.lvTagLog.BackColor = Color.Blue

            '' If the tag is not in the list (yet), then add it.
            Dim shouldAdd As Boolean = True
            ' Duplicates are found by a case-sensitive match on the item text, scanning the whole
            ' list each time.
            For Each row As ListViewItem In Me.lvTagLog.Items
                If row.Text = epcHexString Then
                    shouldAdd = False
                    Exit For
                End If
            Next
            If shouldAdd Then
                Me.lvTagLog.Items.Add(myListViewItem)
            End If
        Catch ex As Exception
            BigMessageBox.Show("Error: " & ex.Message)
        End Try
    End Sub
End Class
