' Runs the scanning side of an order on the main form. StartOrder checks the product, container
' and order number, resets the per-order lists and counters, and enables reading.
' btnStopOrder_Click disables reading and then calls ProcessBadTagsList, which reports rejected
' tags and saves the accepted ones. Reads arrive in batches through mSysMgr_TagRead, which moves
' to the UI thread and turns each read into either a GRAI-96 or, in ASCII mode, decoded text. It
' drops duplicates and passes new reads to ProcessTagEvent, which does the product check and
' updates the on-screen log. The per-order lists, the counters and the two mode flags are shared
' by all of these, while SetStatusPresentation and the sensor and timer handlers switch reading on
' and off and keep the status panel in step.
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.Windows.Forms
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.Impinj
Imports LLRPControl

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Locally Defined Types"

#End Region


#Region "Local DelegateDefs"

#End Region

#Region "Members"

    ''' <summary>Reads of this sensor session (Pending Tags), every raw read, and expected minus scanned.</summary>
    Private TempScanned As Integer
    Private TotalTags As Integer
    Private TagsRemaining As Integer
    ''' <summary>Reads of the order that fail the product or prefix check.</summary>
    Private mBadTagList As List(Of EPCAbstract)
    ''' <summary>
    ''' Text-form counterpart of mBadTagList, filled by the string branch of ProcessTagEvent and
    ''' reported in its own message by ProcessBadTagsList.
    ''' </summary>
    Private mBadStringList As List(Of String)
    ''' <summary>
    ''' True from a successful StartOrder until the order is stopped; while it is False, quantity
    ''' edits are recorded in bQuantityEdited.
    ''' </summary>
    Private bOrderStarted As Boolean
    ''' <summary>Set when the quantity was edited before the order started.</summary>
    Private bQuantityEdited As Boolean
    ''' <summary>
    ''' Set to True when an order is stopped.
    ''' </summary>
    Private bExpectedDefault As Boolean
    ''' <summary>The order reads Amazon (ASCII) tags; bAsciiTagMode decodes the reads as text.</summary>
    Private bAmazonOrder As Boolean
    Private bAsciiTagMode As Boolean

    ''' <summary>The sensor (input 0) is active, so an order started now reads at once.</summary>
    Private ReadOnly Property SensorActive As Boolean
        Get
            ' StartOrder reads this to choose between reading at once and showing the Waiting
            ' state.
            Return FeedDrillInState
        End Get
    End Property

#End Region

#Region "Form Events"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Process the inventory event. This will be different based on the
    ''' reader and the implementation of our custom event info fwding.
    ''' </summary>
    ''' <param name="InitValue"></param>
    ''' <remarks></remarks>
    Public Sub ProcessTagEvent(ByVal InitValue As String)
        ' Logs one accepted read: it updates the order counters, checks the tag against the
        ' selected product, and adds a coloured entry to lvTagLog.
        Dim tagItem As ListViewItem
        Dim bProdOK As Boolean = True
        Dim bManuallyApproved As Boolean = False
        Dim bAutoApproved As Boolean = False
        ' A value that parses as a GRAI-96 takes the first branch and is checked against the
        ' product; any other value is logged as text in the second branch.
        Dim theGrai96 As GRAI96 = TryCast(EPCAbstract.TryParseHexString(InitValue), GRAI96)
        Try
            If theGrai96 IsNot Nothing Then
                'verify matches
                mTagCount += 1
                ' Remaining is the expected quantity minus the reads so far. Val takes the leading
                ' number of the text, so a quantity of 12 after the third read shows 9. Text with
                ' no leading digits counts as 0 and makes the value negative.
                TagsRemaining = CInt(Val(txtQuantityExpected.Text)) - mTagCount
                lblRemaining.Text = TagsRemaining.ToString
                TempScanned += 1
                ' The product check compares the tag's company prefix and asset type, as strings,
                ' with the product picked in cboProduct; either mismatch marks the read bad.
                Dim theProd As Globals.ProductRecordStub = CType(cboProduct.SelectedItem, Globals.ProductRecordStub)
                If theGrai96.CompanyPrefix.ToString <> theProd.CompanyPrefix Then
                    bProdOK = False
                End If
                If theGrai96.AssetType.ToString <> theProd.AssetType Then
                    bProdOK = False
                End If
                ' The entry shows the encoding name and the encoding string separated by a tab;
                ' the approval branches below append an asterisk or an M to mark how the read was
                ' approved.
                tagItem = New ListViewItem(theGrai96.UriEpcTagEncName & vbTab & theGrai96.GetEncodingString)
                If bManuallyApproved Then
                    tagItem = New ListViewItem(theGrai96.UriEpcTagEncName & vbTab & theGrai96.GetEncodingString & "*")
                ElseIf bAutoApproved Then
                    tagItem = New ListViewItem(theGrai96.UriEpcTagEncName & vbTab & theGrai96.GetEncodingString & "M")
                Else
                    tagItem = New ListViewItem(theGrai96.UriEpcTagEncName & vbTab & theGrai96.GetEncodingString)
                End If
                ' The parsed tag is kept in Tag so the log entry can be traced back to its GRAI96.
                tagItem.Tag = theGrai96
                tagItem.Font = New Font("Segoe UI", 18, FontStyle.Bold, GraphicsUnit.Point)
                ' A mismatch paints this entry red, records the tag for the end-of-order report,
                ' and turns the whole log blue; StartOrder sets the log back to white for the next
                ' order.
                If Not bProdOK Then
                    tagItem.BackColor = Color.Red
                    If mBadTagList Is Nothing Then mBadTagList = New List(Of EPCAbstract)
                    mBadTagList.Add(theGrai96)
                    'bad tag
                    lvTagLog.BackColor = Color.Blue
                Else
                    tagItem.ForeColor = Color.DarkBlue
                End If
                lvTagLog.Items.Add(tagItem)

                ' TempScanned is shown next to the order total so the operator sees both the
                ' current sensor session and the whole order.
                If lblTagCount IsNot Nothing Then
                    lblTagCount.Text = mTagCount.ToString
                    lblTempTagCount.Text = TempScanned.ToString
                End If
                ' Every selection is cleared, then the newest entry is briefly selected and
                ' EnsureVisible is called. This scrolls the log to the last read without leaving
                ' anything highlighted. With five entries or fewer, no scrolling is done.
                For Each _tagItem As ListViewItem In lvTagLog.Items
                    _tagItem.Selected = False
                Next
                If lvTagLog.Items.Count > 5 Then
                    lvTagLog.Items(lvTagLog.Items.Count - 1).Selected = True
                    lvTagLog.SelectedItems(0).EnsureVisible()
                    lvTagLog.Items(lvTagLog.Items.Count - 1).Selected = False
                End If
                Exit Sub
            Else
                ' Text reads follow the same counting and display steps, but keep the raw value in
                ' Tag and use mBadStringList instead of mBadTagList.
                mTagCount += 1
                TagsRemaining = CInt(Val(txtQuantityExpected.Text)) - mTagCount
                lblRemaining.Text = TagsRemaining.ToString
                TempScanned += 1
                tagItem = New ListViewItem(InitValue)
                If bManuallyApproved Then
                    tagItem = New ListViewItem(InitValue & "*")
                ElseIf bAutoApproved Then
                    tagItem = New ListViewItem(InitValue & "M")
                Else
                    tagItem = New ListViewItem(InitValue)
                End If
                tagItem.Tag = InitValue
                tagItem.Font = New Font("Segoe UI", 18, FontStyle.Bold, GraphicsUnit.Point)
                If Not bProdOK Then
                    tagItem.BackColor = Color.Red
                    If mBadStringList Is Nothing Then mBadStringList = New List(Of String)
                    mBadStringList.Add(InitValue)
                    'bad tag
                    lvTagLog.BackColor = Color.Blue
                Else
                    tagItem.ForeColor = Color.DarkBlue
                End If
                lvTagLog.Items.Add(tagItem)

                If lblTagCount IsNot Nothing Then
                    lblTagCount.Text = mTagCount.ToString
                    lblTempTagCount.Text = TempScanned.ToString
                End If
                For Each _tagItem As ListViewItem In lvTagLog.Items
                    _tagItem.Selected = False
                Next
                If lvTagLog.Items.Count > 5 Then
                    lvTagLog.Items(lvTagLog.Items.Count - 1).Selected = True
                    lvTagLog.SelectedItems(0).EnsureVisible()
                    lvTagLog.Items(lvTagLog.Items.Count - 1).Selected = False
                End If
                Exit Sub
            End If
        Catch ex As Exception
            ' A failure is shown to the operator and the read goes no further, though the counters
            ' above may already have been incremented.
            BigMessageBox.Show("Process Tag Event threw exception:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Process the queued inventory notifications
    ''' </summary>
    Protected Sub ProcessAllInventoryNtf()
        ' Called from tmrInventory_Tick, which StartOrder enables; failures are logged as warnings
        ' rather than shown to the operator.
        Dim theNtf As InventoryNtf = Nothing
        Try
            Do
            Loop While theNtf IsNot Nothing
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.WRN, "Failed to process inventory notifications: {0}", ex.Message)
        End Try
    End Sub

    Private Sub txtQuantityExpected_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtQuantityExpected.TextChanged
        ' A change counts as an operator edit only once mSysMgr exists and while no order is
        ' running. Text set before mSysMgr exists, or by StartOrder after bOrderStarted is set, is
        ' not counted.
        If bOrderStarted = False And mSysMgr IsNot Nothing Then
            bQuantityEdited = True
        End If
    End Sub

    ''' <summary>
    ''' Starts an order in the tag mode of the menu item clicked (mbReadAmazonTags: ASCII tags).
    ''' </summary>
    Private Sub ReadTags()
        ' Both mode flags come from the same menu choice; StartOrder clears them again on any path
        ' where the order fails to start.
        bAmazonOrder = mbReadAmazonTags
        bAsciiTagMode = mbReadAmazonTags
        StartOrder()
    End Sub

    ''' <summary> 
    ''' Start an order
    ''' </summary>
    Private Sub StartOrder()
        ' Each missing field adds its reason to sErr, so all problems are reported together; with
        ' product, container and order number all empty, the message lists three reasons.
        Dim bReady As Boolean = True
        Dim sErr As String = ""
        Try
            If cboProduct.Text = "" Then
                bReady = False
                sErr = "no product selected"
            End If

            If txtContainer.Text = "" Then
                bReady = False
                sErr &= vbCrLf & " no container selected"
            End If
            If txtOrderNumber.Text = "" Then
                bReady = False
                sErr &= vbCrLf & " no order number entered"
            End If
            If bReady Then
                ' Clears the blue bad-tag colour left by a previous order.
                lvTagLog.BackColor = Color.White
                Globals.OrderStartTime = Now
                btnSingleRead.Enabled = True 'enable single read button
                pnlDetails.Enabled = False
                mSysMgr.StartOrder(New Globals.OrderRecord)
                scanOnSensor = True
                ' Fresh lists per order. mTagList and mTagStringList are the duplicate filters
                ' used by mSysMgr_TagRead and the save set used by ProcessBadTagsList, so reads
                ' from a previous order cannot block or leak into this one.
                mTagList = New List(Of EPCAbstract)
                mTagStringList = New List(Of String)
                mBadTagList = New List(Of EPCAbstract)
                mBadStringList = New List(Of String)
                ' Starts the timer whose every tick calls ProcessAllInventoryNtf.
                tmrInventory.Enabled = True
                mTagCount = 0
                TempScanned = 0
                lvTagLog.Items.Clear()
                lblTagCount.Text = mTagCount.ToString
                lblTempTagCount.Text = TempScanned.ToString
                ' bOrderStarted is set before the quantity text is replaced below, so those
                ' replacements do not set bQuantityEdited in txtQuantityExpected_TextChanged.
                bOrderStarted = True
                ' Each mode disables its own single-read menu item and enables the other's. It
                ' swaps in the default quantity text for its mode only when the operator has not
                ' edited the quantity.
                If bAmazonOrder Then
                    ReadSingleTagAmazonToolStripMenuItem.Enabled = False
                    ReadSingleTagEuropeanUniToolStripMenuItem.Enabled = True
                    If txtQuantityExpected.Text = "Trying Evvinex..." And bQuantityEdited = False Then
                        txtQuantityExpected.Text = "DEVINEUK"
                    End If
                    ' Recomputed after the swap because the quantity text may have changed;
                    ' mTagCount is 0 here, so this shows the expected quantity itself, or 0 for
                    ' text without a leading number.
                    TagsRemaining = CInt(Val(txtQuantityExpected.Text)) - mTagCount
                    lblRemaining.Text = TagsRemaining.ToString
                Else
                    ReadSingleTagAmazonToolStripMenuItem.Enabled = True
                    ReadSingleTagEuropeanUniToolStripMenuItem.Enabled = False
                    If txtQuantityExpected.Text = "DEVINEUK" And bQuantityEdited = False Then
                        txtQuantityExpected.Text = "Trying Evvinex..."
                    End If
                    TagsRemaining = CInt(Val(txtQuantityExpected.Text)) - mTagCount
                    lblRemaining.Text = TagsRemaining.ToString
                End If
                ' Reading starts at once only when SensorActive is set. Otherwise the order waits in the
                ' Waiting state.
                If SensorActive Then
                    TempScanned = 0
                    mSysMgr.mImpinj.EnableRead(CtrlEventId.EnableRead)
                    SetStatusPresentation(SystemManager.SysState.Scanning)
                    DisplaySystemState(SystemManager.SysState.Scanning)
                Else
                    SetStatusPresentation(SystemManager.SysState.Waiting)
                End If
            Else
                BigMessageBox.Show("Cannot start order for the following reason(s) " + sErr, "Cannot start order", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                ' Clearing the mode flags leaves the status text and the read handler in the
                ' non-ASCII mode after a failed start.
                bAmazonOrder = False
                bAsciiTagMode = False
            End If
        Catch ex As Exception
            BigMessageBox.Show("Failure trying to start order" + vbCrLf + ex.Message)
            bAmazonOrder = False
            bAsciiTagMode = False
        End Try
    End Sub

    ''' <summary>
    ''' stop an order
    ''' </summary>
    Private Sub btnStopOrder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnStopOrder.Click
        Try
            ' Only Yes stops the order; No, Cancel or closing the dialog leave it running
            ' unchanged.
            Dim DlgResult = BigMessageBox.Show("Are you sure you want to stop the order?", "Stop Order", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If DlgResult = DialogResult.Yes Then
                SetStatusPresentation(SystemManager.SysState.Scanning)
                bAmazonOrder = False
                bAsciiTagMode = False
                mSysMgr.StopOrder()
                scanOnSensor = False
                ' Reading is disabled and the Idle status shown before ProcessBadTagsList reports
                ' and saves the order's tags.
                mSysMgr.mImpinj.DisableRead()
                SetStatusPresentation(SystemManager.SysState.Idle)
                pnlDetails.Enabled = True
                btnSingleRead.Enabled = False
                ProcessBadTagsList()
                ' Clearing bQuantityEdited lets the next StartOrder swap in the default quantity
                ' text again.
                bQuantityEdited = False
                bOrderStarted = False
                bExpectedDefault = True
                btnStopOrder.Enabled = False
                btnStartOrder.Enabled = True
            End If
        Catch ex As Exception
            BigMessageBox.Show("Failure trying to stop order" + vbCrLf + ex.Message, "Failure", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

    ''' <summary>
    ''' helper method to process bad tags list
    ''' </summary>
    Private Sub ProcessBadTagsList()
        Try
            ' StartOrder creates both lists, so after any started order both counts can be read
            ' here.
            If mBadTagList IsNot Nothing Or mBadStringList IsNot Nothing Then
                ' The message gives the full count but lists at most four tag URIs. For example,
                ' with six bad tags it names the first four while the count says 6. A line break
                ' follows each listed URI unless it is the last bad tag overall.
                If mBadTagList.Count > 0 Then
                    Dim ii As Integer = 0
                    Dim msgbody As String = String.Format("{0} bad tag(s) found in order:", mBadTagList.Count)
                    For Each badtag As GRAI96 In mBadTagList
                        If ii < 4 Then
                            msgbody &= badtag.GetEPCTagURIString
                            ii += 1
                            If ii <> mBadTagList.Count Then
                                msgbody &= vbCrLf
                            End If
                        End If
                    Next
                    BigMessageBox.Show(msgbody, "Bad Tags Found!!!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                End If
                ' Text rejects are listed the same way in a separate message, up to eight values.
                If mBadStringList.Count > 0 Then
                    Dim ii As Integer = 0
                    Dim msgbody As String = String.Format("{0} bad tag(s) found in order:", mBadStringList.Count)
                    For Each badtag As String In mBadStringList
                        If ii < 8 Then
                            msgbody &= badtag
                            ii += 1
                            If ii <> mBadStringList.Count Then
                                msgbody &= vbCrLf
                            End If
                        End If
                    Next
                    BigMessageBox.Show(msgbody, "Bad Tags Found!!!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                End If

                ' Lists are saved only when at least one good tag exists. Tags of another
                ' product (mBadTagList) are not saved with the order.
                Dim goodTags As List(Of EPCAbstract) = mTagList.Where(Function(t) Not mBadTagList.Contains(t)).ToList()
                ' goodTags is mTagList with every entry also found in mBadTagList removed, using
                ' Contains; for example, 10 distinct reads of which 2 mismatched save 8 tags. Text
                ' reads are passed in full.
                If goodTags.Count >= 1 Or mTagStringList.Count >= 1 Then
                    WriteTagsToDatabase(goodTags, mTagStringList)
                End If
                ' Both single-read menu items are enabled again once the order is closed.
                ReadSingleTagAmazonToolStripMenuItem.Enabled = True
                ReadSingleTagEuropeanUniToolStripMenuItem.Enabled = True
            End If
        Catch ex As Exception
            ' A failure in the report or the save is shown with the full error text; by then the
            ' order has already been stopped.
            BigMessageBox.Show(GardeNix.Utilities.getFullErrorMessage(ex), "Cannot dump bad tags to server", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Read event from the impinj reader reporter class
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mSysMgr_TagRead(ByVal e As System.Collections.ArrayList) Handles mSysMgr.TagRead
        'Remember. This is the EVENT situation. What you probably want to be calling is the ProcessAllInventoryNtf()
        Try
            ' Reader events can arrive off the UI thread. BeginInvoke re-posts the same batch to
            ' the UI thread and returns at once, so every control update below runs there.
            If Me.InvokeRequired Then
                Me.BeginInvoke(New SystemManager.TagReadDelegate(AddressOf mSysMgr_TagRead), e)
            Else
                For Each mEvent As TagActivity In e
                    ' TotalTags counts every raw read, including duplicates and rejects, while
                    ' mTagCount counts only reads that reach ProcessTagEvent.
                    TotalTags += 1
                    lblTotalTags.Text = TotalTags.ToString

                    ' The EPC is taken as a hex string, and the two modes then interpret it
                    ' differently.
                    Dim InitValue As String = mEvent.EPCTag.GetHexString
                    Dim InitValue2 As String = ""
                    If bAsciiTagMode Then
                        Dim ii As Integer = 0
                        ' Each pair of hex digits becomes one character, so a 24-digit hex EPC
                        ' gives 12 characters; NUL characters, such as zero padding, are then
                        ' removed.
                        For ii = 0 To InitValue.Length - 1 Step 2
                            InitValue2 &= ChrW(CInt("&H" & InitValue.Substring(ii, 2)))
                        Next ii
                        InitValue2 = InitValue2.Replace(Convert.ToChar(0), "")
                        ' The prefixes setting is split on '/'. A read passes if any prefix
                        ' appears anywhere in the decoded text, so a setting of AB/CD accepts text
                        ' containing either AB or CD.
                        Dim AmazonPrefixes As List(Of String) = My.Settings.Amazon_Prefixes.Split(CType("/", Char())).ToList
                        Dim validprefix As Boolean = False
                        For Each prefix As String In AmazonPrefixes
                            If InitValue2.Contains(prefix) Then
                                validprefix = True
                            End If
                        Next
                        If validprefix = False Then
                            ' The batch goes on with its next read.
                            ProcessBadTagEvent(InitValue)
                            Continue For
                        End If
                        Dim TidString As String = mEvent.SerializedTIDString
                        ' In single-read mode, each new distinct value is added to lvSingleRead
                        ' and the first entry is selected. The handler then returns, so later
                        ' reads in the same batch are not processed and nothing is added to the
                        ' order.
                        If mbSingleReadActive Then
                            If InitValue2 IsNot Nothing Then
                                Dim tExists As Boolean
                                Dim tagitem3 As ListViewItem
                                Dim vstrTag As String
                                For Each tagitem3 In lvSingleRead.Items
                                    vstrTag = DirectCast(tagitem3.Tag, String)
                                    If InitValue2 = vstrTag Then
                                        tExists = True
                                        Exit For
                                    End If
                                Next
                                If tExists = False Then
                                    tagitem3 = New ListViewItem(InitValue2)
                                    tagitem3.Tag = InitValue2
                                    lvSingleRead.Items.Add(tagitem3)
                                    lvSingleRead.Items(0).Selected = True
                                    lvSingleRead.Select()
                                End If
                            End If
                            Exit Sub
                        End If
                        ' Only the first sighting of a text value in the order is counted and
                        ' logged, with mTagStringList acting as the duplicate filter.
                        If InitValue2 Is Nothing Then Continue For
                        If mTagStringList.Contains(InitValue2) = False Then
                            mTagStringList.Add(InitValue2)
                            ProcessTagEvent(InitValue2)
                        End If
                    Else
                        ' In GRAI-96 mode, a read that does not parse as a GRAI96 is handed to
                        ' ProcessBadTagEvent and skipped.
                        Dim theGrai96 As GRAI96 = TryCast(EPCAbstract.TryParseHexString(InitValue), GRAI96)
                        If theGrai96 Is Nothing Then
                            ' The batch goes on with its next read.
                            ProcessBadTagEvent(InitValue)
                            Continue For
                        End If
                        ' Same single-read rules as the ASCII branch, but duplicates in
                        ' lvSingleRead are found by comparing EPC tag URIs.
                        If mbSingleReadActive Then
                            If theGrai96 IsNot Nothing Then
                                Dim tExists As Boolean
                                Dim tagitem3 As ListViewItem
                                Dim vstrTag As GRAI96
                                For Each tagitem3 In lvSingleRead.Items
                                    vstrTag = CType(tagitem3.Tag, GRAI96)
                                    If theGrai96.GetEPCTagURIString = vstrTag.GetEPCTagURIString Then
                                        tExists = True
                                        Exit For
                                    End If
                                Next
                                If tExists = False Then
                                    tagitem3 = New ListViewItem(theGrai96.UriEpcTagEncName & vbTab & theGrai96.GetEncodingString)
                                    tagitem3.Tag = theGrai96
                                    lvSingleRead.Items.Add(tagitem3)
                                    lvSingleRead.Items(0).Selected = True
                                    lvSingleRead.Select()
                                End If
                            End If
                            Exit Sub
                        End If
                        If theGrai96 IsNot Nothing Then
                            If Me.mTagList.Contains(theGrai96) = False Then
                                ' The tag joins mTagList before ProcessTagEvent checks its
                                ' product, so a mismatched tag is in both mTagList and
                                ' mBadTagList; it is counted once and left out at save.
                                Me.mTagList.Add(theGrai96)
                                ' ProcessTagEvent receives the hex string and parses it again
                                ' itself.
                                ProcessTagEvent(InitValue)
                            End If
                        End If
                    End If
                Next mEvent
            End If
        Catch ex As Exception
            ' An error in a batch is logged with the full exception, and the rest of that batch is
            ' dropped.
            AppLogger.LogMsgUncond(LogLevel.WRN, "Failed to process tagEvent" + ex.ToString)
        End Try

    End Sub

    Private Sub tmrInventory_Tick(ByVal e As Object, ByVal q As System.EventArgs) Handles tmrInventory.Tick
        ProcessAllInventoryNtf()
    End Sub

    ''' <summary>
    ''' One-shot: the timer turns itself off first, so it fires once per enable. It then shows the
    ''' Waiting state and stops the reader only if one exists and is running.
    ''' </summary>
    Private Sub tmrDisableReadDelay_Tick(ByVal e As Object, ByVal q As System.EventArgs) Handles tmrDisableReadDelay.Tick
        tmrDisableReadDelay.Enabled = False
        SetStatusPresentation(SystemManager.SysState.Waiting)
        SetSensorIOState(SystemManager.SysState.Waiting)
        lblStatusValue.Text = "WAITING"
        lblStatusValue.ForeColor = Color.Black
        lblStatusValue.BackColor = Color.Yellow
        If mSysMgr.mImpinj IsNot Nothing Then
            If mSysMgr.mImpinj.IsRunning Then
                mSysMgr.mImpinj.DisableRead()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Follows the sensor checkbox. Checked starts a new sensor session and enables reading;
    ''' unchecked returns to Waiting and disables reading. The order itself stays open in both
    ''' cases.
    ''' </summary>
    Private Sub chkSensor_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSensor.CheckedChanged
        If chkSensor.Checked Then
            ' TempScanned counts reads per sensor session, while mTagCount runs for the whole
            ' order.
            TempScanned = 0
            mSysMgr.mImpinj.EnableRead(CtrlEventId.EnableRead)
            SetStatusPresentation(SystemManager.SysState.Scanning)
        Else
            SetStatusPresentation(SystemManager.SysState.Waiting)
            mSysMgr.mImpinj.DisableRead()
        End If
    End Sub

    ''' <summary>
    ''' handle enter/leave commands
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetStatusPresentation(ByVal NewState As SystemManager.SysState)
        ' Maps a state to the status text, panel colour and flashing timer. The two active states
        ' add a mode word chosen by bAmazonOrder, Idle stops flashing, and any other state leaves
        ' the display unchanged.
        Select Case NewState
            Case SystemManager.SysState.Scanning
                lblStatusMessage.Text = "SCANNING" + If(bAmazonOrder, " Amazon", " Devinewell")
                pnlStatusHolder.BackColor = Color.LimeGreen
                tmrStatusFlasher.Enabled = True
            Case SystemManager.SysState.Waiting
                lblStatusMessage.Text = "WAITING" + If(bAmazonOrder, " Amazon", " Devinewell")
                tmrStatusFlasher.Enabled = True
                pnlStatusHolder.BackColor = Color.Yellow
            Case SystemManager.SysState.Idle
                lblStatusMessage.Text = "Ready"
                tmrStatusFlasher.Enabled = False
                pnlStatusHolder.BackColor = Color.Honeydew
            Case SystemManager.SysState.Fault
                lblStatusMessage.Text = "Machine Fault!"
                tmrStatusFlasher.Enabled = True
                pnlStatusHolder.BackColor = Color.Red
            Case Else
                Exit Select
        End Select
    End Sub

    Private Sub DoNothing()

    End Sub

    Private Sub btnMenu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnMenu.Click
        ' The menu opens above and to the right of the button's top-left corner.
        cmsMenu.Show(btnMenu.PointToScreen(New Point(0, 0)), ToolStripDropDownDirection.AboveRight)
    End Sub

    Private Sub btnStartOrder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStartOrder.Click
        ' Clicking start only opens the tag-type menu at the button; the order is started from
        ' that menu.
        cmsTagType.Show(btnStartOrder.PointToScreen(New Point(0, 0)), ToolStripDropDownDirection.AboveRight)
    End Sub

End Class
