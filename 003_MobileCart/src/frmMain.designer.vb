Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.StatusStrip = New System.Windows.Forms.StatusStrip()
        Me.tsslSpeedwayStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslSpeedwayStatusValue = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslDatabaseStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslDatabaseStatusValue = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsddbView = New System.Windows.Forms.ToolStripDropDownButton()
        Me.ListToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SmallIconToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DetailsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsslDateTime = New System.Windows.Forms.ToolStripStatusLabel()
        Me.cmsMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSyncHandHeld = New System.Windows.Forms.ToolStripMenuItem()
        Me.CancelShipmentToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ReadSingleTagEuropeanUniToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReadSingleTagAmazonToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.tmrClockUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblStatusValue = New System.Windows.Forms.Label()
        Me.lblStationIdValue = New System.Windows.Forms.Label()
        Me.lblStationId = New System.Windows.Forms.Label()
        Me.lvwAppLog = New System.Windows.Forms.ListView()
        Me.btnStartOrder = New System.Windows.Forms.Button()
        Me.btnStopOrder = New System.Windows.Forms.Button()
        Me.btnResetFault = New System.Windows.Forms.Button()
        Me.tmrInventory = New System.Windows.Forms.Timer(Me.components)
        Me.lvTagLog = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.lblTotalTags = New System.Windows.Forms.Label()
        Me.pnlStatusHolder = New System.Windows.Forms.Panel()
        Me.lblStatusMessage = New System.Windows.Forms.Label()
        Me.pnlDetails = New System.Windows.Forms.Panel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblRemaining = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cboProduct = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtQuantityExpected = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtContainer = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtOrderNumber = New System.Windows.Forms.TextBox()
        Me.chkSensor = New System.Windows.Forms.CheckBox()
        Me.tmrStatusFlasher = New System.Windows.Forms.Timer(Me.components)
        Me.btnMenu = New System.Windows.Forms.Button()
        Me.picLogo = New System.Windows.Forms.PictureBox()
        Me.pnlCounters = New System.Windows.Forms.Panel()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.lblTempTagCount = New System.Windows.Forms.Label()
        Me.lblTagCount = New System.Windows.Forms.Label()
        Me.bwWait = New System.ComponentModel.BackgroundWorker()
        Me.btnRemoveEntry = New System.Windows.Forms.Button()
        Me.pnlSingleRead = New System.Windows.Forms.Panel()
        Me.lvSingleRead = New System.Windows.Forms.ListView()
        Me.colTags = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.btnSingleReadOK = New System.Windows.Forms.Button()
        Me.pnlWaitMessage = New System.Windows.Forms.Panel()
        Me.lblWaitLabel = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnSingleRead = New System.Windows.Forms.Button()
        Me.btnAddRows = New System.Windows.Forms.Button()
        Me.btnChangeColor = New System.Windows.Forms.Button()
        Me.cmsTagType = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.EuropeanUniTagsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.AmazonTagsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tmrDisableReadDelay = New System.Windows.Forms.Timer(Me.components)
        Me.StatusStrip.SuspendLayout()
        Me.cmsMenu.SuspendLayout()
        Me.pnlStatusHolder.SuspendLayout()
        Me.pnlDetails.SuspendLayout()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlCounters.SuspendLayout()
        Me.pnlSingleRead.SuspendLayout()
        Me.pnlWaitMessage.SuspendLayout()
        Me.cmsTagType.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusStrip
        '
        Me.StatusStrip.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsslSpeedwayStatus, Me.tsslSpeedwayStatusValue, Me.tsslDatabaseStatus, Me.tsslDatabaseStatusValue, Me.tsddbView, Me.tsslDateTime})
        Me.StatusStrip.Location = New System.Drawing.Point(0, 724)
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.Size = New System.Drawing.Size(1024, 50)
        Me.StatusStrip.TabIndex = 18
        Me.StatusStrip.Text = "StatusStrip1"
        '
        'tsslSpeedwayStatus
        '
        Me.tsslSpeedwayStatus.AutoSize = False
        Me.tsslSpeedwayStatus.Name = "tsslSpeedwayStatus"
        Me.tsslSpeedwayStatus.Size = New System.Drawing.Size(90, 45)
        Me.tsslSpeedwayStatus.Text = "Reader:"
        Me.tsslSpeedwayStatus.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tsslSpeedwayStatusValue
        '
        Me.tsslSpeedwayStatusValue.AutoSize = False
        Me.tsslSpeedwayStatusValue.BackColor = System.Drawing.Color.Red
        Me.tsslSpeedwayStatusValue.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tsslSpeedwayStatusValue.BorderStyle = System.Windows.Forms.Border3DStyle.Adjust
        Me.tsslSpeedwayStatusValue.Name = "tsslSpeedwayStatusValue"
        Me.tsslSpeedwayStatusValue.Size = New System.Drawing.Size(200, 45)
        Me.tsslSpeedwayStatusValue.Text = "Not Connected"
        '
        'tsslDatabaseStatus
        '
        Me.tsslDatabaseStatus.AutoSize = False
        Me.tsslDatabaseStatus.Name = "tsslDatabaseStatus"
        Me.tsslDatabaseStatus.Size = New System.Drawing.Size(135, 45)
        Me.tsslDatabaseStatus.Text = "DataBase:"
        Me.tsslDatabaseStatus.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tsslDatabaseStatusValue
        '
        Me.tsslDatabaseStatusValue.AutoSize = False
        Me.tsslDatabaseStatusValue.BackColor = System.Drawing.Color.Red
        Me.tsslDatabaseStatusValue.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tsslDatabaseStatusValue.BorderStyle = System.Windows.Forms.Border3DStyle.Adjust
        Me.tsslDatabaseStatusValue.Name = "tsslDatabaseStatusValue"
        Me.tsslDatabaseStatusValue.Size = New System.Drawing.Size(200, 45)
        Me.tsslDatabaseStatusValue.Text = "Not Connected"
        '
        'tsddbView
        '
        Me.tsddbView.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsddbView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ListToolStripMenuItem, Me.SmallIconToolStripMenuItem, Me.DetailsToolStripMenuItem})
        Me.tsddbView.Image = CType(resources.GetObject("tsddbView.Image"), System.Drawing.Image)
        Me.tsddbView.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsddbView.Name = "tsddbView"
        Me.tsddbView.Size = New System.Drawing.Size(71, 48)
        Me.tsddbView.Text = "View"
        '
        'ListToolStripMenuItem
        '
        Me.ListToolStripMenuItem.Name = "ListToolStripMenuItem"
        Me.ListToolStripMenuItem.Size = New System.Drawing.Size(183, 30)
        Me.ListToolStripMenuItem.Text = "List"
        '
        'SmallIconToolStripMenuItem
        '
        Me.SmallIconToolStripMenuItem.Name = "SmallIconToolStripMenuItem"
        Me.SmallIconToolStripMenuItem.Size = New System.Drawing.Size(183, 30)
        Me.SmallIconToolStripMenuItem.Text = "Small Icon"
        '
        'DetailsToolStripMenuItem
        '
        Me.DetailsToolStripMenuItem.Name = "DetailsToolStripMenuItem"
        Me.DetailsToolStripMenuItem.Size = New System.Drawing.Size(183, 30)
        Me.DetailsToolStripMenuItem.Text = "Details"
        '
        'tsslDateTime
        '
        Me.tsslDateTime.Name = "tsslDateTime"
        Me.tsslDateTime.Size = New System.Drawing.Size(313, 45)
        Me.tsslDateTime.Spring = True
        Me.tsslDateTime.Text = "DateTime"
        Me.tsslDateTime.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cmsMenu
        '
        Me.cmsMenu.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmsMenu.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.cmsMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOptions, Me.mnuSyncHandHeld, Me.CancelShipmentToolStripMenuItem, Me.mnuSep2, Me.ReadSingleTagEuropeanUniToolStripMenuItem, Me.ReadSingleTagAmazonToolStripMenuItem, Me.ToolStripSeparator1, Me.mnuExit})
        Me.cmsMenu.Name = "cmsMenu"
        Me.cmsMenu.Size = New System.Drawing.Size(475, 220)
        '
        'mnuOptions
        '
        Me.mnuOptions.Name = "mnuOptions"
        Me.mnuOptions.Size = New System.Drawing.Size(474, 34)
        Me.mnuOptions.Text = "Options"
        '
        'mnuSyncHandHeld
        '
        Me.mnuSyncHandHeld.Name = "mnuSyncHandHeld"
        Me.mnuSyncHandHeld.Size = New System.Drawing.Size(474, 34)
        Me.mnuSyncHandHeld.Text = "Sync With Handheld"
        '
        'CancelShipmentToolStripMenuItem
        '
        Me.CancelShipmentToolStripMenuItem.Name = "CancelShipmentToolStripMenuItem"
        Me.CancelShipmentToolStripMenuItem.Size = New System.Drawing.Size(474, 34)
        Me.CancelShipmentToolStripMenuItem.Text = "Clear Staging By Order Number"
        '
        'mnuSep2
        '
        Me.mnuSep2.Name = "mnuSep2"
        Me.mnuSep2.Size = New System.Drawing.Size(471, 6)
        '
        'ReadSingleTagEuropeanUniToolStripMenuItem
        '
        Me.ReadSingleTagEuropeanUniToolStripMenuItem.Name = "ReadSingleTagEuropeanUniToolStripMenuItem"
        Me.ReadSingleTagEuropeanUniToolStripMenuItem.Size = New System.Drawing.Size(474, 34)
        Me.ReadSingleTagEuropeanUniToolStripMenuItem.Text = "Read Single Tag (PeltaLin)"
        '
        'ReadSingleTagAmazonToolStripMenuItem
        '
        Me.ReadSingleTagAmazonToolStripMenuItem.Name = "ReadSingleTagAmazonToolStripMenuItem"
        Me.ReadSingleTagAmazonToolStripMenuItem.Size = New System.Drawing.Size(474, 34)
        Me.ReadSingleTagAmazonToolStripMenuItem.Text = "Read Single Tag (Amazon)"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(471, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(474, 34)
        Me.mnuExit.Text = "Quit Mobile Cart"
        '
        'tmrClockUpdate
        '
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.Location = New System.Drawing.Point(41, 15)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(79, 25)
        Me.lblStatus.TabIndex = 22
        Me.lblStatus.Text = "Status:"
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblStatusValue
        '
        Me.lblStatusValue.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatusValue.Font = New System.Drawing.Font("Arial", 26.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatusValue.Location = New System.Drawing.Point(126, 15)
        Me.lblStatusValue.Name = "lblStatusValue"
        Me.lblStatusValue.Size = New System.Drawing.Size(316, 48)
        Me.lblStatusValue.TabIndex = 23
        Me.lblStatusValue.Text = "Not Connected"
        Me.lblStatusValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblStationIdValue
        '
        Me.lblStationIdValue.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStationIdValue.Font = New System.Drawing.Font("Arial", 26.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStationIdValue.Location = New System.Drawing.Point(126, 85)
        Me.lblStationIdValue.Name = "lblStationIdValue"
        Me.lblStationIdValue.Size = New System.Drawing.Size(316, 48)
        Me.lblStationIdValue.TabIndex = 24
        Me.lblStationIdValue.Text = "HH121"
        Me.lblStationIdValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblStationId
        '
        Me.lblStationId.AutoSize = True
        Me.lblStationId.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStationId.Location = New System.Drawing.Point(12, 85)
        Me.lblStationId.Name = "lblStationId"
        Me.lblStationId.Size = New System.Drawing.Size(108, 25)
        Me.lblStationId.TabIndex = 21
        Me.lblStationId.Text = "Station ID:"
        Me.lblStationId.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lvwAppLog
        '
        Me.lvwAppLog.HideSelection = False
        Me.lvwAppLog.Location = New System.Drawing.Point(294, 555)
        Me.lvwAppLog.Name = "lvwAppLog"
        Me.lvwAppLog.Size = New System.Drawing.Size(718, 63)
        Me.lvwAppLog.TabIndex = 25
        Me.lvwAppLog.UseCompatibleStateImageBehavior = False
        Me.lvwAppLog.Visible = False
        '
        'btnStartOrder
        '
        Me.btnStartOrder.BackColor = System.Drawing.Color.LightGreen
        Me.btnStartOrder.Font = New System.Drawing.Font("Arial", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStartOrder.Location = New System.Drawing.Point(12, 156)
        Me.btnStartOrder.Name = "btnStartOrder"
        Me.btnStartOrder.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.btnStartOrder.Size = New System.Drawing.Size(250, 77)
        Me.btnStartOrder.TabIndex = 26
        Me.btnStartOrder.Text = "Start New Shipment"
        Me.btnStartOrder.UseVisualStyleBackColor = False
        '
        'btnStopOrder
        '
        Me.btnStopOrder.BackColor = System.Drawing.Color.LightPink
        Me.btnStopOrder.Enabled = False
        Me.btnStopOrder.Font = New System.Drawing.Font("Arial", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStopOrder.Location = New System.Drawing.Point(12, 243)
        Me.btnStopOrder.Name = "btnStopOrder"
        Me.btnStopOrder.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.btnStopOrder.Size = New System.Drawing.Size(250, 64)
        Me.btnStopOrder.TabIndex = 28
        Me.btnStopOrder.Text = "Save Shipment"
        Me.btnStopOrder.UseVisualStyleBackColor = False
        '
        'btnResetFault
        '
        Me.btnResetFault.BackColor = System.Drawing.Color.Red
        Me.btnResetFault.Font = New System.Drawing.Font("Arial", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnResetFault.ForeColor = System.Drawing.Color.White
        Me.btnResetFault.Location = New System.Drawing.Point(324, 543)
        Me.btnResetFault.Name = "btnResetFault"
        Me.btnResetFault.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.btnResetFault.Size = New System.Drawing.Size(250, 75)
        Me.btnResetFault.TabIndex = 27
        Me.btnResetFault.Text = "Reset Fault"
        Me.btnResetFault.UseVisualStyleBackColor = False
        Me.btnResetFault.Visible = False
        '
        'tmrInventory
        '
        Me.tmrInventory.Interval = 200
        '
        'lvTagLog
        '
        Me.lvTagLog.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
        Me.lvTagLog.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvTagLog.HideSelection = False
        Me.lvTagLog.Location = New System.Drawing.Point(294, 324)
        Me.lvTagLog.Name = "lvTagLog"
        Me.lvTagLog.Size = New System.Drawing.Size(718, 387)
        Me.lvTagLog.TabIndex = 30
        Me.lvTagLog.UseCompatibleStateImageBehavior = False
        Me.lvTagLog.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Tag on Pallet"
        Me.ColumnHeader1.Width = 637
        '
        'lblTotalTags
        '
        Me.lblTotalTags.AutoSize = True
        Me.lblTotalTags.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTotalTags.Location = New System.Drawing.Point(932, 379)
        Me.lblTotalTags.Name = "lblTotalTags"
        Me.lblTotalTags.Size = New System.Drawing.Size(18, 20)
        Me.lblTotalTags.TabIndex = 32
        Me.lblTotalTags.Text = "0"
        '
        'pnlStatusHolder
        '
        Me.pnlStatusHolder.BackColor = System.Drawing.Color.PaleGreen
        Me.pnlStatusHolder.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.pnlStatusHolder.Controls.Add(Me.lblStatusMessage)
        Me.pnlStatusHolder.Location = New System.Drawing.Point(479, 15)
        Me.pnlStatusHolder.Name = "pnlStatusHolder"
        Me.pnlStatusHolder.Size = New System.Drawing.Size(295, 118)
        Me.pnlStatusHolder.TabIndex = 34
        '
        'lblStatusMessage
        '
        Me.lblStatusMessage.Font = New System.Drawing.Font("Arial", 27.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatusMessage.Location = New System.Drawing.Point(3, 13)
        Me.lblStatusMessage.Name = "lblStatusMessage"
        Me.lblStatusMessage.Size = New System.Drawing.Size(289, 92)
        Me.lblStatusMessage.TabIndex = 0
        Me.lblStatusMessage.Text = "Message"
        Me.lblStatusMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlDetails
        '
        Me.pnlDetails.BackColor = System.Drawing.Color.Linen
        Me.pnlDetails.Controls.Add(Me.Label5)
        Me.pnlDetails.Controls.Add(Me.lblRemaining)
        Me.pnlDetails.Controls.Add(Me.Label3)
        Me.pnlDetails.Controls.Add(Me.cboProduct)
        Me.pnlDetails.Controls.Add(Me.Label6)
        Me.pnlDetails.Controls.Add(Me.txtQuantityExpected)
        Me.pnlDetails.Controls.Add(Me.Label2)
        Me.pnlDetails.Controls.Add(Me.txtContainer)
        Me.pnlDetails.Controls.Add(Me.Label1)
        Me.pnlDetails.Controls.Add(Me.txtOrderNumber)
        Me.pnlDetails.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlDetails.Location = New System.Drawing.Point(294, 156)
        Me.pnlDetails.Name = "pnlDetails"
        Me.pnlDetails.Size = New System.Drawing.Size(566, 162)
        Me.pnlDetails.TabIndex = 36
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Arial", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(189, 78)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(158, 37)
        Me.Label5.TabIndex = 16
        Me.Label5.Text = "Remaining"
        '
        'lblRemaining
        '
        Me.lblRemaining.BackColor = System.Drawing.Color.PaleTurquoise
        Me.lblRemaining.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRemaining.Location = New System.Drawing.Point(195, 116)
        Me.lblRemaining.Name = "lblRemaining"
        Me.lblRemaining.Size = New System.Drawing.Size(144, 35)
        Me.lblRemaining.TabIndex = 15
        Me.lblRemaining.Text = "0"
        Me.lblRemaining.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Arial", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(232, 6)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(220, 26)
        Me.Label3.TabIndex = 14
        Me.Label3.Text = "Product"
        '
        'cboProduct
        '
        Me.cboProduct.BackColor = System.Drawing.Color.PaleTurquoise
        Me.cboProduct.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboProduct.FormattingEnabled = True
        Me.cboProduct.Location = New System.Drawing.Point(238, 35)
        Me.cboProduct.Name = "cboProduct"
        Me.cboProduct.Size = New System.Drawing.Size(311, 37)
        Me.cboProduct.TabIndex = 13
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Arial", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(21, 78)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(158, 37)
        Me.Label6.TabIndex = 12
        Me.Label6.Text = "Expected"
        '
        'txtQuantityExpected
        '
        Me.txtQuantityExpected.BackColor = System.Drawing.Color.PaleTurquoise
        Me.txtQuantityExpected.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtQuantityExpected.Location = New System.Drawing.Point(27, 116)
        Me.txtQuantityExpected.Name = "txtQuantityExpected"
        Me.txtQuantityExpected.Size = New System.Drawing.Size(127, 35)
        Me.txtQuantityExpected.TabIndex = 11
        Me.txtQuantityExpected.Text = "0"
        Me.txtQuantityExpected.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(18, 9)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(208, 26)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Container"
        '
        'txtContainer
        '
        Me.txtContainer.BackColor = System.Drawing.Color.PaleTurquoise
        Me.txtContainer.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtContainer.Location = New System.Drawing.Point(18, 35)
        Me.txtContainer.Name = "txtContainer"
        Me.txtContainer.Size = New System.Drawing.Size(194, 35)
        Me.txtContainer.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Arial", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(353, 80)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(208, 26)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Order Number"
        '
        'txtOrderNumber
        '
        Me.txtOrderNumber.BackColor = System.Drawing.Color.PaleTurquoise
        Me.txtOrderNumber.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtOrderNumber.Location = New System.Drawing.Point(353, 116)
        Me.txtOrderNumber.Name = "txtOrderNumber"
        Me.txtOrderNumber.Size = New System.Drawing.Size(194, 35)
        Me.txtOrderNumber.TabIndex = 0
        '
        'chkSensor
        '
        Me.chkSensor.AutoSize = True
        Me.chkSensor.Font = New System.Drawing.Font("Arial", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSensor.Location = New System.Drawing.Point(312, 373)
        Me.chkSensor.Name = "chkSensor"
        Me.chkSensor.Size = New System.Drawing.Size(126, 35)
        Me.chkSensor.TabIndex = 37
        Me.chkSensor.Text = "Sensor"
        Me.chkSensor.UseVisualStyleBackColor = True
        Me.chkSensor.Visible = False
        '
        'tmrStatusFlasher
        '
        Me.tmrStatusFlasher.Enabled = True
        Me.tmrStatusFlasher.Interval = 1500
        '
        'btnMenu
        '
        Me.btnMenu.BackColor = System.Drawing.Color.LightSteelBlue
        Me.btnMenu.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.btnMenu.FlatAppearance.BorderSize = 2
        Me.btnMenu.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMenu.Image = CType(resources.GetObject("btnMenu.Image"), System.Drawing.Image)
        Me.btnMenu.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnMenu.Location = New System.Drawing.Point(45, 324)
        Me.btnMenu.Name = "btnMenu"
        Me.btnMenu.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.btnMenu.Size = New System.Drawing.Size(189, 52)
        Me.btnMenu.TabIndex = 35
        Me.btnMenu.Text = "Menu"
        Me.btnMenu.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnMenu.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnMenu.UseVisualStyleBackColor = False
        '
        'picLogo
        '
        Me.picLogo.Image = CType(resources.GetObject("picLogo.Image"), System.Drawing.Image)
        Me.picLogo.Location = New System.Drawing.Point(799, 0)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(225, 133)
        Me.picLogo.TabIndex = 20
        Me.picLogo.TabStop = False
        '
        'pnlCounters
        '
        Me.pnlCounters.BackColor = System.Drawing.Color.SeaShell
        Me.pnlCounters.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlCounters.Controls.Add(Me.Label9)
        Me.pnlCounters.Controls.Add(Me.Label8)
        Me.pnlCounters.Controls.Add(Me.lblTempTagCount)
        Me.pnlCounters.Controls.Add(Me.lblTagCount)
        Me.pnlCounters.Location = New System.Drawing.Point(12, 395)
        Me.pnlCounters.Name = "pnlCounters"
        Me.pnlCounters.Size = New System.Drawing.Size(250, 316)
        Me.pnlCounters.TabIndex = 41
        '
        'Label9
        '
        Me.Label9.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(41, 9)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(147, 29)
        Me.Label9.TabIndex = 44
        Me.Label9.Text = "Pending Tags"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(41, 165)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(147, 29)
        Me.Label8.TabIndex = 43
        Me.Label8.Text = "Final Tag Count"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblTempTagCount
        '
        Me.lblTempTagCount.BackColor = System.Drawing.Color.MediumBlue
        Me.lblTempTagCount.Font = New System.Drawing.Font("Arial", 72.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTempTagCount.ForeColor = System.Drawing.Color.Yellow
        Me.lblTempTagCount.Location = New System.Drawing.Point(13, 38)
        Me.lblTempTagCount.Name = "lblTempTagCount"
        Me.lblTempTagCount.Size = New System.Drawing.Size(218, 110)
        Me.lblTempTagCount.TabIndex = 42
        Me.lblTempTagCount.Text = "0"
        Me.lblTempTagCount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblTagCount
        '
        Me.lblTagCount.BackColor = System.Drawing.Color.Yellow
        Me.lblTagCount.Font = New System.Drawing.Font("Arial", 48.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTagCount.ForeColor = System.Drawing.Color.MediumBlue
        Me.lblTagCount.Location = New System.Drawing.Point(13, 197)
        Me.lblTagCount.Name = "lblTagCount"
        Me.lblTagCount.Size = New System.Drawing.Size(217, 96)
        Me.lblTagCount.TabIndex = 41
        Me.lblTagCount.Text = "0"
        Me.lblTagCount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'bwWait
        '
        '
        'btnRemoveEntry
        '
        Me.btnRemoveEntry.BackColor = System.Drawing.Color.DarkSalmon
        Me.btnRemoveEntry.Enabled = False
        Me.btnRemoveEntry.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRemoveEntry.Location = New System.Drawing.Point(866, 156)
        Me.btnRemoveEntry.Name = "btnRemoveEntry"
        Me.btnRemoveEntry.Size = New System.Drawing.Size(146, 77)
        Me.btnRemoveEntry.TabIndex = 42
        Me.btnRemoveEntry.Text = "Delete Selected" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Tag"
        Me.btnRemoveEntry.UseVisualStyleBackColor = False
        '
        'pnlSingleRead
        '
        Me.pnlSingleRead.BackColor = System.Drawing.Color.AntiqueWhite
        Me.pnlSingleRead.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlSingleRead.Controls.Add(Me.lvSingleRead)
        Me.pnlSingleRead.Controls.Add(Me.btnSingleReadOK)
        Me.pnlSingleRead.Controls.Add(Me.pnlWaitMessage)
        Me.pnlSingleRead.Location = New System.Drawing.Point(340, 334)
        Me.pnlSingleRead.Name = "pnlSingleRead"
        Me.pnlSingleRead.Size = New System.Drawing.Size(792, 335)
        Me.pnlSingleRead.TabIndex = 43
        Me.pnlSingleRead.Visible = False
        '
        'lvSingleRead
        '
        Me.lvSingleRead.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colTags})
        Me.lvSingleRead.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvSingleRead.HideSelection = False
        Me.lvSingleRead.Location = New System.Drawing.Point(31, 29)
        Me.lvSingleRead.Name = "lvSingleRead"
        Me.lvSingleRead.Size = New System.Drawing.Size(688, 111)
        Me.lvSingleRead.TabIndex = 3
        Me.lvSingleRead.UseCompatibleStateImageBehavior = False
        Me.lvSingleRead.View = System.Windows.Forms.View.Details
        '
        'colTags
        '
        Me.colTags.Text = "Tag on Pallet"
        Me.colTags.Width = 503
        '
        'btnSingleReadOK
        '
        Me.btnSingleReadOK.Font = New System.Drawing.Font("Arial", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSingleReadOK.Location = New System.Drawing.Point(218, 166)
        Me.btnSingleReadOK.Name = "btnSingleReadOK"
        Me.btnSingleReadOK.Size = New System.Drawing.Size(112, 43)
        Me.btnSingleReadOK.TabIndex = 0
        Me.btnSingleReadOK.Text = "OK"
        Me.btnSingleReadOK.UseVisualStyleBackColor = True
        '
        'pnlWaitMessage
        '
        Me.pnlWaitMessage.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlWaitMessage.Controls.Add(Me.lblWaitLabel)
        Me.pnlWaitMessage.Location = New System.Drawing.Point(88, 267)
        Me.pnlWaitMessage.Name = "pnlWaitMessage"
        Me.pnlWaitMessage.Size = New System.Drawing.Size(444, 156)
        Me.pnlWaitMessage.TabIndex = 45
        Me.pnlWaitMessage.Visible = False
        '
        'lblWaitLabel
        '
        Me.lblWaitLabel.BackColor = System.Drawing.Color.White
        Me.lblWaitLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblWaitLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblWaitLabel.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWaitLabel.Location = New System.Drawing.Point(0, 0)
        Me.lblWaitLabel.Name = "lblWaitLabel"
        Me.lblWaitLabel.Size = New System.Drawing.Size(440, 152)
        Me.lblWaitLabel.TabIndex = 0
        Me.lblWaitLabel.Text = "Reading tags, please wait..."
        Me.lblWaitLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(320, 639)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(654, 95)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = resources.GetString("Label4.Text")
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Label4.Visible = False
        '
        'btnSingleRead
        '
        Me.btnSingleRead.BackColor = System.Drawing.Color.Azure
        Me.btnSingleRead.Enabled = False
        Me.btnSingleRead.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSingleRead.Location = New System.Drawing.Point(870, 243)
        Me.btnSingleRead.Name = "btnSingleRead"
        Me.btnSingleRead.Size = New System.Drawing.Size(142, 67)
        Me.btnSingleRead.TabIndex = 44
        Me.btnSingleRead.Text = "Manually Scan Tags"
        Me.btnSingleRead.UseVisualStyleBackColor = False
        Me.btnSingleRead.Visible = False
        '
        'btnAddRows
        '
        Me.btnAddRows.Location = New System.Drawing.Point(268, 602)
        Me.btnAddRows.Name = "btnAddRows"
        Me.btnAddRows.Size = New System.Drawing.Size(50, 27)
        Me.btnAddRows.TabIndex = 46
        Me.btnAddRows.Text = "Add"
        Me.btnAddRows.UseVisualStyleBackColor = True
        Me.btnAddRows.Visible = False
        '
        'btnChangeColor
        '
        Me.btnChangeColor.Location = New System.Drawing.Point(268, 642)
        Me.btnChangeColor.Name = "btnChangeColor"
        Me.btnChangeColor.Size = New System.Drawing.Size(50, 27)
        Me.btnChangeColor.TabIndex = 47
        Me.btnChangeColor.Text = "Add"
        Me.btnChangeColor.UseVisualStyleBackColor = True
        Me.btnChangeColor.Visible = False
        '
        'cmsTagType
        '
        Me.cmsTagType.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmsTagType.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.cmsTagType.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EuropeanUniTagsToolStripMenuItem, Me.ToolStripSeparator2, Me.AmazonTagsToolStripMenuItem})
        Me.cmsTagType.Name = "cmsMenu"
        Me.cmsTagType.Size = New System.Drawing.Size(354, 78)
        '
        'EuropeanUniTagsToolStripMenuItem
        '
        Me.EuropeanUniTagsToolStripMenuItem.Name = "EuropeanUniTagsToolStripMenuItem"
        Me.EuropeanUniTagsToolStripMenuItem.Size = New System.Drawing.Size(353, 34)
        Me.EuropeanUniTagsToolStripMenuItem.Text = "Euro CylaVan Tags"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(350, 6)
        '
        'AmazonTagsToolStripMenuItem
        '
        Me.AmazonTagsToolStripMenuItem.Name = "AmazonTagsToolStripMenuItem"
        Me.AmazonTagsToolStripMenuItem.Size = New System.Drawing.Size(353, 34)
        Me.AmazonTagsToolStripMenuItem.Text = "Amazon FC Tags"
        '
        'tmrDisableReadDelay
        '
        Me.tmrDisableReadDelay.Interval = 1500
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1024, 774)
        Me.Controls.Add(Me.btnChangeColor)
        Me.Controls.Add(Me.btnAddRows)
        Me.Controls.Add(Me.pnlSingleRead)
        Me.Controls.Add(Me.pnlCounters)
        Me.Controls.Add(Me.pnlDetails)
        Me.Controls.Add(Me.chkSensor)
        Me.Controls.Add(Me.pnlStatusHolder)
        Me.Controls.Add(Me.btnSingleRead)
        Me.Controls.Add(Me.btnStartOrder)
        Me.Controls.Add(Me.lvwAppLog)
        Me.Controls.Add(Me.btnStopOrder)
        Me.Controls.Add(Me.lvTagLog)
        Me.Controls.Add(Me.lblTotalTags)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnRemoveEntry)
        Me.Controls.Add(Me.btnMenu)
        Me.Controls.Add(Me.lblStatusValue)
        Me.Controls.Add(Me.btnResetFault)
        Me.Controls.Add(Me.lblStationIdValue)
        Me.Controls.Add(Me.lblStationId)
        Me.Controls.Add(Me.picLogo)
        Me.Controls.Add(Me.StatusStrip)
        Me.Controls.Add(Me.Label4)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "Mobile Cart 1.3.2"
        Me.StatusStrip.ResumeLayout(False)
        Me.StatusStrip.PerformLayout()
        Me.cmsMenu.ResumeLayout(False)
        Me.pnlStatusHolder.ResumeLayout(False)
        Me.pnlDetails.ResumeLayout(False)
        Me.pnlDetails.PerformLayout()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlCounters.ResumeLayout(False)
        Me.pnlSingleRead.ResumeLayout(False)
        Me.pnlWaitMessage.ResumeLayout(False)
        Me.cmsTagType.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
