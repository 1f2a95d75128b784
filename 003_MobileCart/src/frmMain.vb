' Drives the main window. On load it shows a wait panel, starts the application and sensor I/O
' box, opens SQL Server data access, fills the products and starts a half-second clock timer. The
' SystemManager in mSysMgr is the shared state. Its IsScanning flag governs closing and is passed
' to the options dialog, and changed settings are copied into it before it is shut down and
' started again. Closing asks for confirmation and then releases the I/O box before
' ApplicationShutdown.
Imports RenleTro.Logger
Imports RenleTro.RFID
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.Windows.Forms
Imports GardeNix

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Member Variables.."

    Private mStateFlag1 As Boolean
    Private mStateFlag2 As Boolean
    Private mStateFlag3 As Boolean
    Private mStateFlag4 As Boolean
    Private mStateFlag5 As Boolean
    Private mStateFlag6 As Boolean
    Private mStateFlag7 As Boolean
    Private mStateFlag8 As Boolean
    Private mStateFlag9 As Boolean
    Private mStateFlag10 As Boolean
    Private mAppStarted As Boolean
    Private mWorkingText As String
    Private mLogger As RenleTro.Logger.Logger
    ''' <summary>
    ''' Declared WithEvents so Handles clauses can bind to its events. It supplies StationId and
    ''' IsScanning and receives settings edited in the options dialog.
    ''' </summary>
    Private WithEvents mSysMgr As SystemManager
    Private mWorkerThread As System.Threading.Thread
    Private mWaitForm As frmWait
    Private mSensorIOValue As Integer
    Private mCount1 As Integer
    Private mCount2 As Integer
    Private mCount3 As Integer
    Protected mTagLogListViewGroup As System.Windows.Forms.ListViewGroup
    Protected mEPCHexList As List(Of String)
    Private mProductEPCList As List(Of EPCAbstract)
    Private mProductEPCTextList As List(Of String)
    Private mContainerEPCList As List(Of EPCAbstract)
    Private mContainerEPCTextList As List(Of String)

    Private mRemoveTag As Boolean
    Private mBatchCountChanged As Boolean
    Private mContainerCountChanged As Boolean
    Private mWaitListLoadingForm As frmWaitListLoading  ' frmWaitListLoading form
    Private mProcessingProductTags As Boolean
    Private mProcessingContainerTags As Boolean
    Private mOnScreenKeyboard As OSKWindows 'On screen keyboard
    Private mOnScreenKeyboardShown As Boolean
    Private mDataAccess As DataAccess
    Private WithEvents mAsyncMgr As GardeNix.ActiveSyncManager
    Private mProductionStatus As Globals.ProductionStatusRecord

    Private components As System.ComponentModel.IContainer
#End Region

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The outer Try logs any load failure as an error instead of letting it escape the Load
        ' event.
        Try
            ' Any existing sensor I/O connection is released and its reference cleared before
            ' ApplicationStartup and SetupSensorIOBox run.
            TearDownSensorIOBox()
            myG400IO = Nothing
            pnlWaitMessage.Visible = True
            ' DoEvents lets the wait panel paint before the nine-second Sleep, which blocks the UI
            ' thread.
            Application.DoEvents()
            System.Threading.Thread.Sleep(9000)
            UpdateDateTime()
            ' The status display shows Startup during initialisation and is switched to Idle once
            ' loading has finished.
            DisplaySystemState(SystemManager.SysState.Startup)
            ApplicationStartup()
            SetupSensorIOBox()
            pnlWaitMessage.Visible = False
            Application.DoEvents()
            AppLogger.LogMsgUncond(LogLevel.Info, "")
            Try
                ' This has its own Try, so a bad connection string is logged as fatal while
                ' loading continues with mDataAccess left Nothing.
                mDataAccess = New DataAccess(DataAccess.enumDBType.SQLServer, My.Settings.SQLConnectionString)
            Catch ex As Exception
                AppLogger.LogMsgUncond(LogLevel.Fatal, "", Utilities.getFullErrorMessage(ex))
            End Try
            AppLogger.LogMsgUncond(LogLevel.Info, "")
            PopulateProducts()
            If My.Settings.Amazon_Prefixes = "" Then
                My.Settings.Amazon_Prefixes = ""
                My.Settings.Save()
            End If
            UpdateStationIdStatus(mSysMgr.StationId)
            SetStatusPresentation(SystemManager.SysState.Idle)
            UpdateDateTime()
            UpdateServerStatus()
            ' At 500 ms the clock and server status refresh twice per second.
            tmrClockUpdate.Interval = 500
            tmrClockUpdate.Enabled = True
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "", Utilities.getFullErrorMessage(ex))
        End Try
    End Sub

    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Closing goes ahead only when no scan is running and the user answers Yes. In every other
        ' case e.Cancel keeps the form open.
        If Not mSysMgr.IsScanning Then
            If BigMessageBox.Show("", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions)) = DialogResult.Yes Then
                ' The I/O board is released first: ApplicationShutdown ends the program.
                TearDownSensorIOBox()
                ApplicationShutdown()
            Else
                e.Cancel = True
            End If
        Else
            ' While scanning, the close is refused without a prompt.
            e.Cancel = True
        End If
    End Sub

    Private Sub picLogo_Click(sender As Object, e As EventArgs) Handles picLogo.Click
        AboutBox.Show()
    End Sub

    Private Sub mnuOptions_Click(sender As Object, e As EventArgs) Handles mnuOptions.Click
        Dim settingsChanged As Boolean
        ' The scanning flag is handed to the dialog, and five settings are snapshotted before it
        ' opens so changes can be detected afterwards.
        Using frm As New frmOptions(mSysMgr.IsScanning)
            Dim oldStationId As String = My.Settings.StationId
            Dim oldConnectionString As String = My.Settings.SQLConnectionString
            Dim oldImpinjIPAddress As String = My.Settings.ImpinjIPAddress
            Dim oldImpinjTxPower As Double = My.Settings.ImpinjTxPower_dBm
            Dim oldSensorIOIPAddress As String = My.Settings.SensorIOIPAddress
            frm.ShowDialog()
            ' Each changed setting is pushed into mSysMgr. For example, if only ImpinjTxPower_dBm
            ' goes from 30 to 25, settingsChanged becomes True and the manager is restarted.
            If My.Settings.StationId <> oldStationId Then
                mSysMgr.StationId = My.Settings.StationId
                UpdateStationIdStatus(mSysMgr.StationId)
                settingsChanged = True
            End If
            If My.Settings.SQLConnectionString <> oldConnectionString Then
                mSysMgr.SQLConnectionString = My.Settings.SQLConnectionString
                settingsChanged = True
            End If
            If My.Settings.ImpinjIPAddress <> oldImpinjIPAddress Then
                mSysMgr.ImpinjIPAddress = My.Settings.ImpinjIPAddress
                settingsChanged = True
            End If
            If My.Settings.ImpinjTxPower_dBm <> oldImpinjTxPower Then
                mSysMgr.ImpinjTxPower_dBm = My.Settings.ImpinjTxPower_dBm
                settingsChanged = True
            End If
            If My.Settings.SensorIOIPAddress <> oldSensorIOIPAddress Then
                ' SensorIOIPAddress feeds the manager's RabbitIOIPAddress property.
                mSysMgr.RabbitIOIPAddress = My.Settings.SensorIOIPAddress
                settingsChanged = True
            End If
            ' The restart happens once, however many settings changed. If nothing changed, the
            ' running manager is left untouched.
            If settingsChanged Then
                mSysMgr.Shutdown()
                ApplicationStartup()
            End If
        End Using
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        ' Close raises FormClosing, so the scanning check and confirmation still apply.
        Close()
    End Sub

    Private Sub tmrClockUpdate_Tick(sender As Object, e As EventArgs) Handles tmrClockUpdate.Tick
        UpdateDateTime()
        UpdateServerStatus()
    End Sub

    Private Sub ShowWaitForm()
        ' Each call creates a new wait form and overwrites mWaitForm. Show is modeless, so the
        ' caller keeps running.
        mWaitForm = New frmWait()
        mWaitForm.Show()
    End Sub

End Class
