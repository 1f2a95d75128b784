Imports System.Windows.Forms
Imports RenleTro
Imports RenleTro.RFID
Imports RenleTro.Logger
Imports System.IO

Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.Impinj

Imports LLRPControl
Imports System.Xml
Imports GardeNix
Imports System.Runtime.InteropServices
Imports RenleTro.Data

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Variables specific to the Main Form

    Private NumBlanksTotal As Integer
    Private NumPalletsTotal As Integer
    Private NumSamplesTotal As Integer
    Private NumSamplesNotPresent As Integer

    'True while a single read is being started
    Private ReadOnly_SingleReadInProgress As Boolean

    'These variables are used when reading a single tag. They tell which menu item was used to start it
    Dim SingleRead_Method1IsSelected As Boolean
    Dim SingleRead_Method2IsSelected As Boolean
    Dim SingleRead_Method3IsSelected As Boolean

    Dim _da As DataAccess


#Region " Windows Form Designer generated code "

#End Region

    Private Sub mnuSyncHandHeld_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSyncHandHeld.Click
        Dim NumberOfFilesProcessed As Integer

        Dim FilePathBase As String = My.Application.Info.DirectoryPath & "\"

        Dim DestinationTagCommissionDir As String

        Dim ErrorMessage As String = ""

        Try
            Cursor.Current = Cursors.WaitCursor
            Cursor.Show()

            'Make sure the copy directory exists
            If Not Directory.Exists(ActiveSyncManager.DesktopDirectory) Then
                Directory.CreateDirectory(ActiveSyncManager.DesktopDirectory)
            End If

            'Make sure the collection data directory exists
            DestinationTagCommissionDir = FilePathBase & COLLECTION_DATA
            If Not Directory.Exists(DestinationTagCommissionDir) Then
                Directory.CreateDirectory(DestinationTagCommissionDir)
            End If

            'Now instantiate the hand held communications manager
            mAsyncMgr = ActiveSyncManager.GetInstance()
            mAsyncMgr.Start()

            If Not mAsyncMgr.IsDevicePresent Then
                MsgBox(ActiveSyncManager.ERR_HAND_HELD_NOT_FOUND, MsgBoxStyle.Critical, ActiveSyncManager.ERR_HAND_HELD_TITLE)
                Exit Sub
            End If

            Try
                Dim TagCommissionFilesOnDevice As List(Of String) = mAsyncMgr.ListHHFiles(COLLECTION_DATA)
                'process the TagCommission files on the HH	
                Dim TagCommissionRecordsCopied As List(Of String) = New List(Of String)
                ' ErrorMessage gathers the full summary of listed files and associated tags, not
                ' only errors; it is shown in the Finally block.
                ErrorMessage = vbNewLine & vbNewLine & COLLECTION_DATA & ":" & vbNewLine

                'First, determine if there are any new files that need to be copied to the cart
                For Each TagCommissionRecord As String In TagCommissionFilesOnDevice
                    'Pull the file down
                    TagCommissionRecordsCopied.Add(mAsyncMgr.CopyFileToDesktop(COLLECTION_DATA & TagCommissionRecord, False))
                    ErrorMessage &= vbTab & vbTab & TagCommissionRecord & vbNewLine
                Next
                'tag commission records added and we are going to create a new set of data file on the cart
                NumberOfFilesProcessed += TagCommissionRecordsCopied.Count

                If TagCommissionRecordsCopied.Count = 0 Then
                    ErrorMessage &= vbTab & vbTab & "(No Files)"
                    ' With no commission files the commission processing is skipped, but
                    ' association files are still processed.
                    GoTo ProcessDataFiles
                End If

                Dim TagCommissionRecords As New List(Of GRAI96)
                For Each TagCommissionRecord As String In TagCommissionRecordsCopied
                    Dim RecordDocument As New XmlDocument
                    RecordDocument.Load(TagCommissionRecord)
                    ' CreateDataFiles either returns True or throws, so the move happens whenever
                    ' loading and processing did not fail.
                    If CreateDataFiles(RecordDocument) Then
                        Dim newDirectoryPath As String
                        'Copy the file into the collection directory
                        newDirectoryPath = DestinationTagCommissionDir & Path.GetFileName(TagCommissionRecord)
                        ' The pulled copy already lands there when the desktop directory is the
                        ' program's; otherwise an earlier copy with the same name is replaced.
                        If newDirectoryPath <> TagCommissionRecord Then
                            If File.Exists(newDirectoryPath) Then File.Delete(newDirectoryPath)
                            File.Move(TagCommissionRecord, newDirectoryPath)
                            File.Delete(TagCommissionRecord)
                        End If
                    End If
                Next
                ' Commission files are removed from the handheld only after every file has been
                ' loaded and moved; an exception earlier leaves them on the device, so the next
                ' sync pulls them again.
                For Each file As String In TagCommissionFilesOnDevice
                    mAsyncMgr.DeleteFileFromHandHeld(COLLECTION_DATA & file)
                Next
            Catch ex As Exception
                MsgBox("Problem occurred while synching with hand held : " & ex.Message)
            End Try

ProcessDataFiles:

            Try
                Dim TagAssociationFilesOnDevice As List(Of String) = mAsyncMgr.ListHHFiles(TAG_ASSOCIATION_DATA)
                'process the files on the HH		
                Dim TagAssociationRecordsCopied As List(Of String) = New List(Of String)

                ErrorMessage &= vbNewLine & vbNewLine & TAG_ASSOCIATION_DATA & ":" & vbNewLine

                'First, determine if there are any new files that need to be copied to the cart
                For Each TagAssociationRecord As String In TagAssociationFilesOnDevice

                    'Pull the file down
                    TagAssociationRecordsCopied.Add(mAsyncMgr.CopyFileToDesktop(TagAssociationRecord, False))

                    ' The handheld copy is deleted only after its cart copy has been processed,
                    ' so a file not yet handled is pulled again on the next sync.
                    ErrorMessage &= vbTab & vbTab & TagAssociationRecord & vbNewLine
                Next
                'Tag Association Records were added, and we are going to create a new set of data file on the cart
                NumberOfFilesProcessed += TagAssociationRecordsCopied.Count

                If TagAssociationRecordsCopied.Count = 0 Then
                    ErrorMessage &= vbTab & vbTab & "(No Files)"
                    ' Exit Sub still runs the Finally block, so the summary is shown even when
                    ' nothing was copied.
                    Exit Sub 'No new data from the hand held to process
                End If

                For Each TagAssociationRecord As String In TagAssociationRecordsCopied
                    Dim RecordDocument As New XmlDocument
                    RecordDocument.Load(TagAssociationRecord)
                    ' The record elements are read as the children of the document's first node.
                    Dim TagRecord As XmlNode = RecordDocument.ChildNodes(0)

                    Dim tagCommissionRecords As New List(Of TagCommissionRecord)

                    For Each rcd As XmlNode In TagRecord.ChildNodes
                        Dim tagRecord2 As New TagCommissionRecord
                        tagRecord2.GRAI96 = rcd.SelectSingleNode("GRAI96").InnerText
                        tagRecord2.StationId = rcd.SelectSingleNode("StationId").InnerText
                        ' CDate parses with the current culture; a value it cannot convert throws
                        ' and the outer Catch ends the whole association phase, including files
                        ' not yet handled.
                        tagRecord2.Timestamp = CDate(rcd.SelectSingleNode("TimeScanned").InnerText)

                        'consolidate entries if possible
                        Dim foundEntry = False
                        ' Repeated scans of the same GRAI96 in one file collapse into a single
                        ' record whose TagQty counts them, keeping the StationId and Timestamp of
                        ' the first scan. Three scans of one tag and one of another give two
                        ' records with TagQty 3 and 1.
                        For Each tagrecord3 As TagCommissionRecord In tagCommissionRecords
                            If tagrecord3.GRAI96 = tagRecord2.GRAI96 Then
                                tagrecord3.TagQty += 1
                                foundEntry = True
                                Exit For
                            End If
                        Next
                        If Not foundEntry Then
                            tagRecord2.TagQty = 1
                            tagCommissionRecords.Add(tagRecord2)
                        End If
                    Next
                    For Each tagRecord2 As TagCommissionRecord In tagCommissionRecords
                        ' A failed insert is only logged and skipped; the file is still renamed as
                        ' processed below, so that record is not retried on a later sync.
                        If Not mSysMgr.InsertTagAssociationRecord(tagRecord2) Then
                            AppLogger.LogMsgUncond(LogLevel.ERR, "Problem inserting tag association record into database for tag {0} from station {1} at timestamp {2}", tagRecord2.GRAI96, tagRecord2.StationId, tagRecord2.Timestamp)
                            Continue For
                        End If
                        'commissioning succeeded 
                        ErrorMessage &= (vbTab + vbTab + "Associated tag " + tagRecord2.GRAI96.ToString + vbNewLine)
                    Next
                    ' The original name is kept and a 14-digit yyyyMMddHHmmss stamp plus
                    ' ".processed" is appended, so "a.xml" becomes "a.xml" followed by the digits
                    ' and ".processed". The name no longer ends in the original extension.
                    File.Move(TagAssociationRecord, TagAssociationRecord & Format(Now, "yyyyMMddHHmmss") & ".processed")
                    mAsyncMgr.DeleteFileFromHandHeld(TagAssociationFilesOnDevice(TagAssociationRecordsCopied.IndexOf(TagAssociationRecord)))
                Next

                AppLogger.LogMsgUncond(LogLevel.INFO, "Done associating tags with gloves")

            Catch ex As Exception
                RenleTro.Windows.Forms.BigMessageBox.Show("Problem occurred while synching with hand held : " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1, Nothing)
            End Try
        Catch ex As Exception
            ' The Finally summary is shown before this wrapped exception reaches the caller.
            Throw New Exception(ERR + New StackFrame().GetMethod().Name + UNEXPECTED_ERR, ex)
        Finally
            'Always show a summary so we get feedback when doing handheld stuff
            MessageBox.Show(SUMMARY + ErrorMessage, RESULTS, MessageBoxButtons.OK)
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Collects every HH_XML_RECORD child of the document's first node and processes them in one
    ''' batch. With none, nothing is processed and True is still returned. A timestamp element that
    ''' cannot be converted throws.
    ''' </summary>
    Private Function CreateDataFiles(ByVal RecordDocument As XmlDocument) As Boolean
        Dim HandHeldFileElements As New List(Of XmlNode)
        Try
            'What type of xml document is it?
            For Each rcd As XmlNode In RecordDocument.ChildNodes(0)
                Select Case rcd.Name
                    'build file list
                    Case UTC_TIMESTAMP
                        Dim StartTimeStamp As DateTime = CDate(rcd.InnerText)
                    Case HH_XML_RECORD
                        HandHeldFileElements.Add(rcd)
                End Select
            Next
            If HandHeldFileElements.Count > 0 Then
                ProcessTagCommissionRecords(HandHeldFileElements)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ERR + New StackFrame().GetMethod().Name + UNEXPECTED_ERR, ex)
        End Try

    End Function

    ''' <summary>
    ''' Writes the tag records of a commission file to TAG_COMMISSION_LOG, one row per tag: repeated
    ''' scans of a GRAI96 count in its TagQty, as in the association files. A failed insert is logged.
    ''' </summary>
    Private Sub ProcessTagCommissionRecords(ByVal Records As List(Of XmlNode))
        Dim tagCommissionRecords As New List(Of TagCommissionRecord)
        For Each rcd As XmlNode In Records
            Dim grai As String = rcd.SelectSingleNode("GRAI96").InnerText
            Dim existing As TagCommissionRecord = tagCommissionRecords.Find(Function(r) r.GRAI96 = grai)
            If existing IsNot Nothing Then
                existing.TagQty += 1
            Else
                Dim rec As New TagCommissionRecord
                rec.GRAI96 = grai
                rec.StationId = rcd.SelectSingleNode("StationId").InnerText
                rec.Timestamp = CDate(rcd.SelectSingleNode("TimeScanned").InnerText)
                rec.TagQty = 1
                tagCommissionRecords.Add(rec)
            End If
        Next
        For Each rec As TagCommissionRecord In tagCommissionRecords
            If Not mSysMgr.InsertTagAssociationRecord(rec) Then
                AppLogger.LogMsgUncond(LogLevel.ERR, "Problem inserting tag commission record into database for tag {0} from station {1} at timestamp {2}", rec.GRAI96, rec.StationId, rec.Timestamp)
            End If
        Next
    End Sub

    Private Sub CancelShipmentToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelShipmentToolStripMenuItem.Click

        Try
            ' Only Yes cancels; both No and Cancel leave the order untouched.
            If RenleTro.Windows.Forms.BigMessageBox.Show("Canceling the shipment is irreversible, you will not be able to continue" + vbNewLine + "If you want to continue say yes when asked to confirm, otherwise press No", "Confirm Cancel/Ship", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, Nothing) = DialogResult.Yes Then
                ReadSingleTagAmazonToolStripMenuItem.Enabled = True
                ReadSingleTagEuropeanUniToolStripMenuItem.Enabled = True

                'Set all the variables to their default values
                mTagList = Nothing
                mTagStringList = Nothing
                mSingleTagList.Clear()
                mSingleTagStringList.Clear()


                'Initialize the tags counts to zero
                NumBlanksTotal = 0
                NumPalletsTotal = 0
                NumSamplesTotal = 0
                NumSamplesNotPresent = 0
                lblTagCount.Text = "0"
                lblTempTagCount.Text = "0"
                lblTotalTags.Text = "0"

                'Erase everything from the tags log
                lvTagLog.Items.Clear()

                ReadOnly_SingleReadInProgress = False

                'Enable or disable buttons
                btnStartOrder.Enabled = True
                btnStopOrder.Enabled = False
                ' The order is stopped in the system manager before the form state goes back to
                ' Idle.
                mSysMgr.StopOrder()
                scanOnSensor = False
                SetStatusPresentation(SystemManager.SysState.Idle)

                pnlDetails.Enabled = True
                btnSingleRead.Enabled = False
                SingleRead_Method1IsSelected = False
                SingleRead_Method2IsSelected = False
                SingleRead_Method3IsSelected = False
            Else
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox("Problem occurred while canceling the shipment : " & GardeNix.Utilities.getFullErrorMessage(ex))
        End Try

    End Sub

    Private Sub ReadSingleTagEuropeanUniToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReadSingleTagEuropeanUniToolStripMenuItem.Click
        Try
            'Set this bool variable to true. It is used in the eventhandler
            ReadOnly_SingleReadInProgress = True
            mbSingleReadActive = True

            'Clear the Single Read List
            lvSingleRead.Items.Clear()
            ' The list is kept 40 pixels narrower than the details panel and its only column 20
            ' narrower than the list. The panel covers the details panel and is 80 pixels taller.
            lvSingleRead.Width = pnlDetails.Width - 40
            colTags.Width = lvSingleRead.Width - 20
            pnlSingleRead.Size = pnlDetails.Size
            pnlSingleRead.Location = pnlDetails.Location
            pnlSingleRead.Height += 80
            'Make the SingleRead Panel visible
            pnlSingleRead.Visible = True
            pnlSingleRead.BringToFront()

            'Issue a start read command to the reader. This will be handled by the EventHandler separately
            mSysMgr.mImpinj.EnableRead(CtrlEventId.EnableRead)

            ReadOnly_SingleReadInProgress = False
            ' The method flag is set only after EnableRead returns, so a failed start leaves it
            ' unset.
            SingleRead_Method2IsSelected = True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub ReadSingleTagAmazonToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReadSingleTagAmazonToolStripMenuItem.Click
        Try
            'Set this bool variable to true. It is used in the eventhandler
            ReadOnly_SingleReadInProgress = True
            mbSingleReadActive = True

            'Clear the Single Read List
            lvSingleRead.Items.Clear()
            lvSingleRead.Width = pnlDetails.Width - 40
            colTags.Width = lvSingleRead.Width - 20
            pnlSingleRead.Size = pnlDetails.Size
            pnlSingleRead.Location = pnlDetails.Location
            pnlSingleRead.Height += 80
            'Make the SingleRead Panel visible
            pnlSingleRead.Visible = True
            pnlSingleRead.BringToFront()

            'Issue a start read command to the reader. This will be handled by the EventHandler separately
            mSysMgr.mImpinj.EnableRead(CtrlEventId.EnableRead)

            ReadOnly_SingleReadInProgress = False
            ' This menu item selects method 1, the other single-read item selects method 2.
            SingleRead_Method1IsSelected = True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnAddRows_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddRows.Click

        Dim newTag As ListViewItem
        Dim baseTag As ListViewItem

        ' Adds 25 numbered rows followed by a red marker row, then selects the marker and scrolls
        ' to it.
        For I As Integer = 1 To 25
            newTag = New ListViewItem("Tag " & I.ToString & " ")
            lvTagLog.Items.Add(newTag)
        Next

        baseTag = New ListViewItem("Delete All but 3 Tags")
        baseTag.BackColor = Color.Red
        lvTagLog.Items.Add(baseTag)

        lvTagLog.Items(lvTagLog.Items.Count - 1).Selected = True
        ' The marker has the highest index, so it is the last of the selected items even if other
        ' rows were already selected.
        lvTagLog.SelectedItems(lvTagLog.SelectedItems.Count - 1).EnsureVisible()
    End Sub

    Private Sub ListToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListToolStripMenuItem.Click
        lvTagLog.View = View.List
        ' The saved string is the View enum name, so the saved setting matches the view applied
        ' here.
        My.Settings.View = "List"
        My.Settings.Save()
    End Sub
    Private Sub SmallIconToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SmallIconToolStripMenuItem.Click
        lvTagLog.View = View.SmallIcon
        My.Settings.View = "SmallIcon"
        My.Settings.Save()
    End Sub

    Private Sub DetailsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DetailsToolStripMenuItem.Click
        lvTagLog.View = View.Details
        My.Settings.View = "Details"
        My.Settings.Save()

    End Sub

    Private Sub btnChangeColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChangeColor.Click
        lvTagLog.BackColor = Color.Blue

    End Sub

    ''' <summary>
    ''' Returns False when any Assignments row holds exactly this GRAI96, meaning the tag is already
    ''' assigned. A query error is reported and the result is True, so commissioning goes ahead.
    ''' </summary>
    Private Function AllowCommissioningOf(ByVal grai96 As String) As Boolean
        Try
            Dim SqlString As String = String.Format("SELECT * from Assignments where GRAI96 = {0}", SqlConnectionManager.AsValueString(grai96, 50, False))
            Dim DataSet As DataSet = _da.ExecuteQuery(SqlString)
            If Not DataSet Is Nothing Then
                For Each row As DataRow In DataSet.Tables(0).Rows
                    Dim decommRecord As New ShipmentDetailRecordStub()
                    ' The exact, case-sensitive string comparison decides the match, even if the
                    ' query matched more loosely.
                    If row("GRAI96").ToString = grai96 Then
                        Return False
                    End If
                Next
            End If
            Return True

        Catch ex As Exception
            RenleTro.Windows.Forms.BigMessageBox.Show("could not determine requirements on order status.  Error was" + ex.Message, Nothing, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, Nothing)
            Return True
        End Try


    End Function
    ''' <summary>
    ''' The reverse of AllowCommissioningOf: True when an Assignments row holds exactly this GRAI96.
    ''' A query error returns False, so decommissioning is not blocked.
    ''' </summary>
    Private Function DecommissioningIsDisabledFor(ByVal grai96 As String) As Boolean
        Try

            Dim SqlString As String = String.Format("SELECT * from Assignments where GRAI96 = {0}", SqlConnectionManager.AsValueString(grai96, 50, False))
            Dim DataSet As DataSet = _da.ExecuteQuery(SqlString)
            If Not DataSet Is Nothing Then
                For Each row As DataRow In DataSet.Tables(0).Rows
                    Dim decommRecord As New ShipmentDetailRecordStub()
                    If row("GRAI96").ToString = grai96 Then
                        Return True
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            RenleTro.Windows.Forms.BigMessageBox.Show("could not determine requirements on order status.  Error was" + ex.Message, Nothing, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, Nothing)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True and sets SKU to the last GRAI96 serial number on record for this production
    ''' status. If the database does not open, SKU is left unchanged. If no status is found, SKU
    ''' becomes 0.
    ''' </summary>
    Private Function ProdIdMatchesSKUofOnRecordProductId(ByVal ProdId As UInt64, ByVal ScannedId As UInt32, ByRef SKU As UInt64) As Boolean
        Dim DB As DBManager
        DB = New DBManager

        'Initialize the database with the connection string from the application settings
        DB.OpenDatabase(My.Settings.SQLConnectionString, 15)

        If DB.IsOpen = False Then
            Return False
        End If

        Dim ProdRec As Globals.ProductionStatusRecord = Nothing

        'See if the database already has an entry
        If Not DB.LookupProductionStatus(ProdId, ScannedId, ProdRec) Then
            ' Nothing assigned to a UInt64 gives 0.
            SKU = Nothing
            ' The connection is closed before the message box, so it is not held open while the
            ' user reads it.
            DB.CloseDatabase()
            RenleTro.Windows.Forms.BigMessageBox.Show("Matches are not allowed for the most recent production ID, but it is " + ProdId.ToString + " and you scanned " + ScannedId.ToString, Nothing, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, Nothing)
            Return False
        End If

        'This is the uniquely identifying serial number for the product
        SKU = ProdRec.LastGRAI96SerialNumber
        DB.CloseDatabase()
        Return True
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso Not (components Is Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
