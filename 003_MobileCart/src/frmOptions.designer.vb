<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOptions
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim TreeNode1 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("General")
        Dim TreeNode2 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("SQL Database")
        Dim TreeNode3 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Impinj Ethernet")
        Dim TreeNode4 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Email Notification")
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOptions))
        Me.tvwOptions = New System.Windows.Forms.TreeView
        Me.lblOptionName = New System.Windows.Forms.Label
        Me.lblSeparator = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.pnlSQLDatabase = New System.Windows.Forms.Panel
        Me.nbrShipmentDetailTagsToPull = New System.Windows.Forms.NumericUpDown
        Me.nbrTagCommissionedlTagsToPull = New System.Windows.Forms.NumericUpDown
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.lblSQLConnectionString = New System.Windows.Forms.Label
        Me.txtSQLConnectionString = New System.Windows.Forms.TextBox
        Me.btnSQLTest = New System.Windows.Forms.Button
        Me.pnlOptions = New System.Windows.Forms.Panel
        Me.pnlGeneral = New System.Windows.Forms.Panel
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.btnAddAmazonPrefix = New System.Windows.Forms.Button
        Me.ListPrefixes = New System.Windows.Forms.ListBox
        Me.btnRemovePrefix = New System.Windows.Forms.Button
        Me.txtPrefix = New System.Windows.Forms.TextBox
        Me.lblPrefix = New System.Windows.Forms.Label
        Me.btnSavePrefix = New System.Windows.Forms.Button
        Me.lblVersion = New System.Windows.Forms.Label
        Me.chkDebugMode = New System.Windows.Forms.CheckBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.txtAddAssetType = New System.Windows.Forms.TextBox
        Me.btnAddAssetType = New System.Windows.Forms.Button
        Me.lstAssetType = New System.Windows.Forms.ListBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.txtAddPrefix = New System.Windows.Forms.TextBox
        Me.btnAddPrefix = New System.Windows.Forms.Button
        Me.lstPrefixes = New System.Windows.Forms.ListBox
        Me.txtRabbitIP = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblStationId = New System.Windows.Forms.Label
        Me.txtStationId = New System.Windows.Forms.TextBox
        Me.pnlEmailNotification = New System.Windows.Forms.Panel
        Me.chkEnableEmailNotifications = New System.Windows.Forms.CheckBox
        Me.lblSMTPServerName = New System.Windows.Forms.Label
        Me.txtSMTPServerName = New System.Windows.Forms.TextBox
        Me.lblFromAdrs = New System.Windows.Forms.Label
        Me.txtFromAddress = New System.Windows.Forms.TextBox
        Me.lblToAddress = New System.Windows.Forms.Label
        Me.txtToAddress = New System.Windows.Forms.TextBox
        Me.lblSubject = New System.Windows.Forms.Label
        Me.txtSubject = New System.Windows.Forms.TextBox
        Me.btnSendTestEmail = New System.Windows.Forms.Button
        Me.pnlImpinjReader = New System.Windows.Forms.Panel
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtDisableReadDelay = New System.Windows.Forms.TextBox
        Me.lblRG900Power = New System.Windows.Forms.Label
        Me.txtRFIDPower = New System.Windows.Forms.TextBox
        Me.lblRG900PowerUoM = New System.Windows.Forms.Label
        Me.lblImpinjIPAddress = New System.Windows.Forms.Label
        Me.txtImpinjIPAddress = New System.Windows.Forms.TextBox
        Me.btnImpinjPing = New System.Windows.Forms.Button
        Me.pnlSQLDatabase.SuspendLayout()
        CType(Me.nbrShipmentDetailTagsToPull, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nbrTagCommissionedlTagsToPull, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlOptions.SuspendLayout()
        Me.pnlGeneral.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.pnlEmailNotification.SuspendLayout()
        Me.pnlImpinjReader.SuspendLayout()
        Me.SuspendLayout()
        '
        'tvwOptions
        '
        Me.tvwOptions.Location = New System.Drawing.Point(12, 12)
        Me.tvwOptions.Name = "tvwOptions"
        TreeNode1.Name = "NodeGeneral"
        TreeNode1.Text = "General"
        TreeNode2.Name = "NodeSQLDatabase"
        TreeNode2.Text = "SQL Database"
        TreeNode3.Name = "NodeImpinjReader"
        TreeNode3.Text = "Impinj Ethernet"
        TreeNode4.Name = "NodeEmailNotification"
        TreeNode4.Text = "Email Notification"
        Me.tvwOptions.Nodes.AddRange(New System.Windows.Forms.TreeNode() {TreeNode1, TreeNode2, TreeNode3, TreeNode4})
        Me.tvwOptions.Size = New System.Drawing.Size(167, 347)
        Me.tvwOptions.TabIndex = 0
        '
        'lblOptionName
        '
        Me.lblOptionName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblOptionName.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.lblOptionName.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOptionName.Location = New System.Drawing.Point(186, 12)
        Me.lblOptionName.Margin = New System.Windows.Forms.Padding(3)
        Me.lblOptionName.Name = "lblOptionName"
        Me.lblOptionName.Size = New System.Drawing.Size(455, 24)
        Me.lblOptionName.TabIndex = 1
        Me.lblOptionName.Text = "Chose an option..."
        '
        'lblSeparator
        '
        Me.lblSeparator.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSeparator.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblSeparator.Location = New System.Drawing.Point(185, 357)
        Me.lblSeparator.Name = "lblSeparator"
        Me.lblSeparator.Size = New System.Drawing.Size(456, 2)
        Me.lblSeparator.TabIndex = 3
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(485, 374)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(566, 374)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'pnlSQLDatabase
        '
        Me.pnlSQLDatabase.Controls.Add(Me.nbrShipmentDetailTagsToPull)
        Me.pnlSQLDatabase.Controls.Add(Me.nbrTagCommissionedlTagsToPull)
        Me.pnlSQLDatabase.Controls.Add(Me.Label3)
        Me.pnlSQLDatabase.Controls.Add(Me.Label2)
        Me.pnlSQLDatabase.Controls.Add(Me.lblSQLConnectionString)
        Me.pnlSQLDatabase.Controls.Add(Me.txtSQLConnectionString)
        Me.pnlSQLDatabase.Controls.Add(Me.btnSQLTest)
        Me.pnlSQLDatabase.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSQLDatabase.Location = New System.Drawing.Point(0, 0)
        Me.pnlSQLDatabase.Name = "pnlSQLDatabase"
        Me.pnlSQLDatabase.Size = New System.Drawing.Size(455, 309)
        Me.pnlSQLDatabase.TabIndex = 1
        '
        'nbrShipmentDetailTagsToPull
        '
        Me.nbrShipmentDetailTagsToPull.Location = New System.Drawing.Point(336, 127)
        Me.nbrShipmentDetailTagsToPull.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.nbrShipmentDetailTagsToPull.Minimum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nbrShipmentDetailTagsToPull.Name = "nbrShipmentDetailTagsToPull"
        Me.nbrShipmentDetailTagsToPull.Size = New System.Drawing.Size(66, 20)
        Me.nbrShipmentDetailTagsToPull.TabIndex = 6
        Me.nbrShipmentDetailTagsToPull.Value = New Decimal(New Integer() {20000, 0, 0, 0})
        Me.nbrShipmentDetailTagsToPull.Visible = False
        '
        'nbrTagCommissionedlTagsToPull
        '
        Me.nbrTagCommissionedlTagsToPull.Location = New System.Drawing.Point(336, 160)
        Me.nbrTagCommissionedlTagsToPull.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.nbrTagCommissionedlTagsToPull.Minimum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nbrTagCommissionedlTagsToPull.Name = "nbrTagCommissionedlTagsToPull"
        Me.nbrTagCommissionedlTagsToPull.Size = New System.Drawing.Size(66, 20)
        Me.nbrTagCommissionedlTagsToPull.TabIndex = 5
        Me.nbrTagCommissionedlTagsToPull.Value = New Decimal(New Integer() {20000, 0, 0, 0})
        Me.nbrTagCommissionedlTagsToPull.Visible = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 129)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(276, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Total Number Of Shipment Detail Tags To Pull Per Query:"
        Me.Label3.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 162)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(291, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Total Number Of Tag Commissioned Tags To Pull Per Query:"
        Me.Label2.Visible = False
        '
        'lblSQLConnectionString
        '
        Me.lblSQLConnectionString.AutoSize = True
        Me.lblSQLConnectionString.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSQLConnectionString.Location = New System.Drawing.Point(12, 18)
        Me.lblSQLConnectionString.Name = "lblSQLConnectionString"
        Me.lblSQLConnectionString.Size = New System.Drawing.Size(214, 20)
        Me.lblSQLConnectionString.TabIndex = 0
        Me.lblSQLConnectionString.Text = "SQL Connection String: "
        '
        'txtSQLConnectionString
        '
        Me.txtSQLConnectionString.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSQLConnectionString.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSQLConnectionString.Location = New System.Drawing.Point(12, 45)
        Me.txtSQLConnectionString.Name = "txtSQLConnectionString"
        Me.txtSQLConnectionString.Size = New System.Drawing.Size(422, 26)
        Me.txtSQLConnectionString.TabIndex = 1
        '
        'btnSQLTest
        '
        Me.btnSQLTest.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSQLTest.Location = New System.Drawing.Point(16, 80)
        Me.btnSQLTest.Name = "btnSQLTest"
        Me.btnSQLTest.Size = New System.Drawing.Size(187, 31)
        Me.btnSQLTest.TabIndex = 2
        Me.btnSQLTest.Text = "Test Connection"
        Me.btnSQLTest.UseVisualStyleBackColor = True
        '
        'pnlOptions
        '
        Me.pnlOptions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlOptions.Controls.Add(Me.pnlSQLDatabase)
        Me.pnlOptions.Controls.Add(Me.pnlEmailNotification)
        Me.pnlOptions.Controls.Add(Me.pnlImpinjReader)
        Me.pnlOptions.Controls.Add(Me.pnlGeneral)
        Me.pnlOptions.Location = New System.Drawing.Point(186, 45)
        Me.pnlOptions.Name = "pnlOptions"
        Me.pnlOptions.Size = New System.Drawing.Size(455, 309)
        Me.pnlOptions.TabIndex = 2
        '
        'pnlGeneral
        '
        Me.pnlGeneral.Controls.Add(Me.GroupBox3)
        Me.pnlGeneral.Controls.Add(Me.chkDebugMode)
        Me.pnlGeneral.Controls.Add(Me.GroupBox2)
        Me.pnlGeneral.Controls.Add(Me.GroupBox1)
        Me.pnlGeneral.Controls.Add(Me.txtRabbitIP)
        Me.pnlGeneral.Controls.Add(Me.Label1)
        Me.pnlGeneral.Controls.Add(Me.lblStationId)
        Me.pnlGeneral.Controls.Add(Me.txtStationId)
        Me.pnlGeneral.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlGeneral.Location = New System.Drawing.Point(0, 0)
        Me.pnlGeneral.Name = "pnlGeneral"
        Me.pnlGeneral.Size = New System.Drawing.Size(455, 309)
        Me.pnlGeneral.TabIndex = 0
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.btnAddAmazonPrefix)
        Me.GroupBox3.Controls.Add(Me.ListPrefixes)
        Me.GroupBox3.Controls.Add(Me.btnRemovePrefix)
        Me.GroupBox3.Controls.Add(Me.txtPrefix)
        Me.GroupBox3.Controls.Add(Me.lblPrefix)
        Me.GroupBox3.Controls.Add(Me.btnSavePrefix)
        Me.GroupBox3.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox3.Location = New System.Drawing.Point(60, 83)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(332, 195)
        Me.GroupBox3.TabIndex = 16
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Amazon Prefix"
        '
        'btnAddAmazonPrefix
        '
        Me.btnAddAmazonPrefix.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAddAmazonPrefix.Location = New System.Drawing.Point(165, 65)
        Me.btnAddAmazonPrefix.Name = "btnAddAmazonPrefix"
        Me.btnAddAmazonPrefix.Size = New System.Drawing.Size(146, 37)
        Me.btnAddAmazonPrefix.TabIndex = 112
        Me.btnAddAmazonPrefix.Text = "Add/Save Prefix"
        Me.btnAddAmazonPrefix.UseVisualStyleBackColor = True
        '
        'ListPrefixes
        '
        Me.ListPrefixes.FormattingEnabled = True
        Me.ListPrefixes.HorizontalScrollbar = True
        Me.ListPrefixes.ItemHeight = 24
        Me.ListPrefixes.Location = New System.Drawing.Point(16, 31)
        Me.ListPrefixes.Margin = New System.Windows.Forms.Padding(2)
        Me.ListPrefixes.Name = "ListPrefixes"
        Me.ListPrefixes.Size = New System.Drawing.Size(132, 148)
        Me.ListPrefixes.TabIndex = 111
        '
        'btnRemovePrefix
        '
        Me.btnRemovePrefix.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRemovePrefix.Location = New System.Drawing.Point(165, 150)
        Me.btnRemovePrefix.Name = "btnRemovePrefix"
        Me.btnRemovePrefix.Size = New System.Drawing.Size(146, 37)
        Me.btnRemovePrefix.TabIndex = 110
        Me.btnRemovePrefix.Text = "Remove Prefix"
        Me.btnRemovePrefix.UseVisualStyleBackColor = True
        '
        'txtPrefix
        '
        Me.txtPrefix.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPrefix.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPrefix.Location = New System.Drawing.Point(221, 28)
        Me.txtPrefix.Name = "txtPrefix"
        Me.txtPrefix.Size = New System.Drawing.Size(90, 29)
        Me.txtPrefix.TabIndex = 0
        '
        'lblPrefix
        '
        Me.lblPrefix.AutoSize = True
        Me.lblPrefix.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPrefix.Location = New System.Drawing.Point(163, 33)
        Me.lblPrefix.Name = "lblPrefix"
        Me.lblPrefix.Size = New System.Drawing.Size(52, 20)
        Me.lblPrefix.TabIndex = 7
        Me.lblPrefix.Text = "Prefix"
        '
        'btnSavePrefix
        '
        Me.btnSavePrefix.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSavePrefix.Location = New System.Drawing.Point(165, 107)
        Me.btnSavePrefix.Name = "btnSavePrefix"
        Me.btnSavePrefix.Size = New System.Drawing.Size(146, 37)
        Me.btnSavePrefix.TabIndex = 4
        Me.btnSavePrefix.Text = "Save Prefix"
        Me.btnSavePrefix.UseVisualStyleBackColor = True
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.Location = New System.Drawing.Point(13, 30)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(80, 20)
        Me.lblVersion.TabIndex = 7
        Me.lblVersion.Text = "Version {0}"
        Me.lblVersion.Visible = False
        '
        'chkDebugMode
        '
        Me.chkDebugMode.AutoSize = True
        Me.chkDebugMode.Location = New System.Drawing.Point(130, 264)
        Me.chkDebugMode.Name = "chkDebugMode"
        Me.chkDebugMode.Size = New System.Drawing.Size(187, 17)
        Me.chkDebugMode.TabIndex = 6
        Me.chkDebugMode.Text = "Enable Debug Mode - Do Not Use"
        Me.chkDebugMode.UseVisualStyleBackColor = True
        Me.chkDebugMode.Visible = False
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtAddAssetType)
        Me.GroupBox2.Controls.Add(Me.btnAddAssetType)
        Me.GroupBox2.Controls.Add(Me.lstAssetType)
        Me.GroupBox2.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.Location = New System.Drawing.Point(247, 254)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(190, 52)
        Me.GroupBox2.TabIndex = 5
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Asset Type"
        Me.GroupBox2.Visible = False
        '
        'txtAddAssetType
        '
        Me.txtAddAssetType.Location = New System.Drawing.Point(15, 30)
        Me.txtAddAssetType.Name = "txtAddAssetType"
        Me.txtAddAssetType.Size = New System.Drawing.Size(159, 26)
        Me.txtAddAssetType.TabIndex = 5
        '
        'btnAddAssetType
        '
        Me.btnAddAssetType.Location = New System.Drawing.Point(15, 69)
        Me.btnAddAssetType.Name = "btnAddAssetType"
        Me.btnAddAssetType.Size = New System.Drawing.Size(159, 31)
        Me.btnAddAssetType.TabIndex = 4
        Me.btnAddAssetType.Text = "Add/Save"
        Me.btnAddAssetType.UseVisualStyleBackColor = True
        '
        'lstAssetType
        '
        Me.lstAssetType.FormattingEnabled = True
        Me.lstAssetType.ItemHeight = 20
        Me.lstAssetType.Location = New System.Drawing.Point(15, 115)
        Me.lstAssetType.Name = "lstAssetType"
        Me.lstAssetType.Size = New System.Drawing.Size(159, 104)
        Me.lstAssetType.TabIndex = 2
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtAddPrefix)
        Me.GroupBox1.Controls.Add(Me.lblVersion)
        Me.GroupBox1.Controls.Add(Me.btnAddPrefix)
        Me.GroupBox1.Controls.Add(Me.lstPrefixes)
        Me.GroupBox1.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(15, 254)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(188, 52)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Prefixes"
        Me.GroupBox1.Visible = False
        '
        'txtAddPrefix
        '
        Me.txtAddPrefix.Location = New System.Drawing.Point(12, 33)
        Me.txtAddPrefix.Name = "txtAddPrefix"
        Me.txtAddPrefix.Size = New System.Drawing.Size(159, 26)
        Me.txtAddPrefix.TabIndex = 3
        '
        'btnAddPrefix
        '
        Me.btnAddPrefix.Location = New System.Drawing.Point(12, 72)
        Me.btnAddPrefix.Name = "btnAddPrefix"
        Me.btnAddPrefix.Size = New System.Drawing.Size(159, 31)
        Me.btnAddPrefix.TabIndex = 2
        Me.btnAddPrefix.Text = "Add/Save"
        Me.btnAddPrefix.UseVisualStyleBackColor = True
        '
        'lstPrefixes
        '
        Me.lstPrefixes.FormattingEnabled = True
        Me.lstPrefixes.ItemHeight = 20
        Me.lstPrefixes.Location = New System.Drawing.Point(12, 115)
        Me.lstPrefixes.Name = "lstPrefixes"
        Me.lstPrefixes.Size = New System.Drawing.Size(159, 104)
        Me.lstPrefixes.TabIndex = 1
        '
        'txtRabbitIP
        '
        Me.txtRabbitIP.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRabbitIP.Location = New System.Drawing.Point(262, 43)
        Me.txtRabbitIP.Name = "txtRabbitIP"
        Me.txtRabbitIP.Size = New System.Drawing.Size(157, 26)
        Me.txtRabbitIP.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(259, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 20)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Sensors IP:"
        '
        'lblStationId
        '
        Me.lblStationId.AutoSize = True
        Me.lblStationId.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStationId.Location = New System.Drawing.Point(27, 18)
        Me.lblStationId.Name = "lblStationId"
        Me.lblStationId.Size = New System.Drawing.Size(82, 20)
        Me.lblStationId.TabIndex = 0
        Me.lblStationId.Text = "Station ID:"
        '
        'txtStationId
        '
        Me.txtStationId.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtStationId.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtStationId.Location = New System.Drawing.Point(30, 44)
        Me.txtStationId.Name = "txtStationId"
        Me.txtStationId.Size = New System.Drawing.Size(157, 26)
        Me.txtStationId.TabIndex = 1
        '
        'pnlEmailNotification
        '
        Me.pnlEmailNotification.Controls.Add(Me.chkEnableEmailNotifications)
        Me.pnlEmailNotification.Controls.Add(Me.lblSMTPServerName)
        Me.pnlEmailNotification.Controls.Add(Me.txtSMTPServerName)
        Me.pnlEmailNotification.Controls.Add(Me.lblFromAdrs)
        Me.pnlEmailNotification.Controls.Add(Me.txtFromAddress)
        Me.pnlEmailNotification.Controls.Add(Me.lblToAddress)
        Me.pnlEmailNotification.Controls.Add(Me.txtToAddress)
        Me.pnlEmailNotification.Controls.Add(Me.lblSubject)
        Me.pnlEmailNotification.Controls.Add(Me.txtSubject)
        Me.pnlEmailNotification.Controls.Add(Me.btnSendTestEmail)
        Me.pnlEmailNotification.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlEmailNotification.Location = New System.Drawing.Point(0, 0)
        Me.pnlEmailNotification.Name = "pnlEmailNotification"
        Me.pnlEmailNotification.Size = New System.Drawing.Size(455, 309)
        Me.pnlEmailNotification.TabIndex = 3
        '
        'chkEnableEmailNotifications
        '
        Me.chkEnableEmailNotifications.AutoSize = True
        Me.chkEnableEmailNotifications.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkEnableEmailNotifications.Location = New System.Drawing.Point(12, 12)
        Me.chkEnableEmailNotifications.Name = "chkEnableEmailNotifications"
        Me.chkEnableEmailNotifications.Size = New System.Drawing.Size(217, 24)
        Me.chkEnableEmailNotifications.TabIndex = 0
        Me.chkEnableEmailNotifications.Text = "Enable Email Notifications"
        Me.chkEnableEmailNotifications.UseVisualStyleBackColor = True
        '
        'lblSMTPServerName
        '
        Me.lblSMTPServerName.AutoSize = True
        Me.lblSMTPServerName.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSMTPServerName.Location = New System.Drawing.Point(28, 45)
        Me.lblSMTPServerName.Name = "lblSMTPServerName"
        Me.lblSMTPServerName.Size = New System.Drawing.Size(148, 20)
        Me.lblSMTPServerName.TabIndex = 1
        Me.lblSMTPServerName.Text = "SMTP Server Name:"
        '
        'txtSMTPServerName
        '
        Me.txtSMTPServerName.Location = New System.Drawing.Point(31, 69)
        Me.txtSMTPServerName.Name = "txtSMTPServerName"
        Me.txtSMTPServerName.Size = New System.Drawing.Size(316, 20)
        Me.txtSMTPServerName.TabIndex = 2
        '
        'lblFromAdrs
        '
        Me.lblFromAdrs.AutoSize = True
        Me.lblFromAdrs.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFromAdrs.Location = New System.Drawing.Point(27, 96)
        Me.lblFromAdrs.Name = "lblFromAdrs"
        Me.lblFromAdrs.Size = New System.Drawing.Size(113, 20)
        Me.lblFromAdrs.TabIndex = 3
        Me.lblFromAdrs.Text = "From Address:"
        '
        'txtFromAddress
        '
        Me.txtFromAddress.Location = New System.Drawing.Point(30, 120)
        Me.txtFromAddress.Name = "txtFromAddress"
        Me.txtFromAddress.Size = New System.Drawing.Size(316, 20)
        Me.txtFromAddress.TabIndex = 4
        '
        'lblToAddress
        '
        Me.lblToAddress.AutoSize = True
        Me.lblToAddress.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblToAddress.Location = New System.Drawing.Point(28, 145)
        Me.lblToAddress.Name = "lblToAddress"
        Me.lblToAddress.Size = New System.Drawing.Size(94, 20)
        Me.lblToAddress.TabIndex = 5
        Me.lblToAddress.Text = "To Address:"
        '
        'txtToAddress
        '
        Me.txtToAddress.Location = New System.Drawing.Point(31, 169)
        Me.txtToAddress.Name = "txtToAddress"
        Me.txtToAddress.Size = New System.Drawing.Size(316, 20)
        Me.txtToAddress.TabIndex = 6
        '
        'lblSubject
        '
        Me.lblSubject.AutoSize = True
        Me.lblSubject.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSubject.Location = New System.Drawing.Point(27, 195)
        Me.lblSubject.Name = "lblSubject"
        Me.lblSubject.Size = New System.Drawing.Size(67, 20)
        Me.lblSubject.TabIndex = 7
        Me.lblSubject.Text = "Subject:"
        '
        'txtSubject
        '
        Me.txtSubject.Location = New System.Drawing.Point(30, 219)
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.Size = New System.Drawing.Size(316, 20)
        Me.txtSubject.TabIndex = 8
        '
        'btnSendTestEmail
        '
        Me.btnSendTestEmail.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSendTestEmail.Location = New System.Drawing.Point(31, 252)
        Me.btnSendTestEmail.Name = "btnSendTestEmail"
        Me.btnSendTestEmail.Size = New System.Drawing.Size(93, 29)
        Me.btnSendTestEmail.TabIndex = 9
        Me.btnSendTestEmail.Text = "Send Test"
        Me.btnSendTestEmail.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSendTestEmail.UseVisualStyleBackColor = True
        '
        'pnlImpinjReader
        '
        Me.pnlImpinjReader.Controls.Add(Me.Label5)
        Me.pnlImpinjReader.Controls.Add(Me.Label4)
        Me.pnlImpinjReader.Controls.Add(Me.txtDisableReadDelay)
        Me.pnlImpinjReader.Controls.Add(Me.lblRG900Power)
        Me.pnlImpinjReader.Controls.Add(Me.txtRFIDPower)
        Me.pnlImpinjReader.Controls.Add(Me.lblRG900PowerUoM)
        Me.pnlImpinjReader.Controls.Add(Me.lblImpinjIPAddress)
        Me.pnlImpinjReader.Controls.Add(Me.txtImpinjIPAddress)
        Me.pnlImpinjReader.Controls.Add(Me.btnImpinjPing)
        Me.pnlImpinjReader.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlImpinjReader.Location = New System.Drawing.Point(0, 0)
        Me.pnlImpinjReader.Name = "pnlImpinjReader"
        Me.pnlImpinjReader.Size = New System.Drawing.Size(455, 309)
        Me.pnlImpinjReader.TabIndex = 2
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(162, 153)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(72, 20)
        Me.Label5.TabIndex = 13
        Me.Label5.Text = "Seconds"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(8, 124)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(351, 20)
        Me.Label4.TabIndex = 11
        Me.Label4.Text = "After Read, Disable Read On Reader For (0 = No Delay):"
        '
        'txtDisableReadDelay
        '
        Me.txtDisableReadDelay.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDisableReadDelay.Location = New System.Drawing.Point(16, 150)
        Me.txtDisableReadDelay.Name = "txtDisableReadDelay"
        Me.txtDisableReadDelay.Size = New System.Drawing.Size(140, 26)
        Me.txtDisableReadDelay.TabIndex = 12
        '
        'lblRG900Power
        '
        Me.lblRG900Power.AutoSize = True
        Me.lblRG900Power.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRG900Power.Location = New System.Drawing.Point(194, 31)
        Me.lblRG900Power.Name = "lblRG900Power"
        Me.lblRG900Power.Size = New System.Drawing.Size(69, 24)
        Me.lblRG900Power.TabIndex = 8
        Me.lblRG900Power.Text = "Power:"
        '
        'txtRFIDPower
        '
        Me.txtRFIDPower.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRFIDPower.Location = New System.Drawing.Point(269, 28)
        Me.txtRFIDPower.Name = "txtRFIDPower"
        Me.txtRFIDPower.Size = New System.Drawing.Size(57, 29)
        Me.txtRFIDPower.TabIndex = 9
        '
        'lblRG900PowerUoM
        '
        Me.lblRG900PowerUoM.AutoSize = True
        Me.lblRG900PowerUoM.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRG900PowerUoM.Location = New System.Drawing.Point(332, 31)
        Me.lblRG900PowerUoM.Name = "lblRG900PowerUoM"
        Me.lblRG900PowerUoM.Size = New System.Drawing.Size(49, 24)
        Me.lblRG900PowerUoM.TabIndex = 10
        Me.lblRG900PowerUoM.Text = "dBm"
        '
        'lblImpinjIPAddress
        '
        Me.lblImpinjIPAddress.AutoSize = True
        Me.lblImpinjIPAddress.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblImpinjIPAddress.Location = New System.Drawing.Point(12, 18)
        Me.lblImpinjIPAddress.Name = "lblImpinjIPAddress"
        Me.lblImpinjIPAddress.Size = New System.Drawing.Size(137, 20)
        Me.lblImpinjIPAddress.TabIndex = 0
        Me.lblImpinjIPAddress.Text = "Impinj IP Address:"
        '
        'txtImpinjIPAddress
        '
        Me.txtImpinjIPAddress.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtImpinjIPAddress.Location = New System.Drawing.Point(15, 42)
        Me.txtImpinjIPAddress.Name = "txtImpinjIPAddress"
        Me.txtImpinjIPAddress.Size = New System.Drawing.Size(140, 26)
        Me.txtImpinjIPAddress.TabIndex = 1
        '
        'btnImpinjPing
        '
        Me.btnImpinjPing.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnImpinjPing.Location = New System.Drawing.Point(15, 77)
        Me.btnImpinjPing.Name = "btnImpinjPing"
        Me.btnImpinjPing.Size = New System.Drawing.Size(109, 34)
        Me.btnImpinjPing.TabIndex = 2
        Me.btnImpinjPing.Text = "Ping"
        Me.btnImpinjPing.UseVisualStyleBackColor = True
        '
        'frmOptions
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(652, 409)
        Me.Controls.Add(Me.tvwOptions)
        Me.Controls.Add(Me.lblOptionName)
        Me.Controls.Add(Me.pnlOptions)
        Me.Controls.Add(Me.lblSeparator)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOptions"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Options"
        Me.pnlSQLDatabase.ResumeLayout(False)
        Me.pnlSQLDatabase.PerformLayout()
        CType(Me.nbrShipmentDetailTagsToPull, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nbrTagCommissionedlTagsToPull, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlOptions.ResumeLayout(False)
        Me.pnlGeneral.ResumeLayout(False)
        Me.pnlGeneral.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.pnlEmailNotification.ResumeLayout(False)
        Me.pnlEmailNotification.PerformLayout()
        Me.pnlImpinjReader.ResumeLayout(False)
        Me.pnlImpinjReader.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tvwOptions As System.Windows.Forms.TreeView
    Friend WithEvents lblOptionName As System.Windows.Forms.Label
    Friend WithEvents lblSeparator As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents pnlSQLDatabase As System.Windows.Forms.Panel
    Friend WithEvents pnlOptions As System.Windows.Forms.Panel
    Friend WithEvents pnlEmailNotification As System.Windows.Forms.Panel
    Friend WithEvents chkEnableEmailNotifications As System.Windows.Forms.CheckBox
    Friend WithEvents lblSMTPServerName As System.Windows.Forms.Label
    Friend WithEvents txtSMTPServerName As System.Windows.Forms.TextBox
    Friend WithEvents lblFromAdrs As System.Windows.Forms.Label
    Friend WithEvents txtFromAddress As System.Windows.Forms.TextBox
    Friend WithEvents lblToAddress As System.Windows.Forms.Label
    Friend WithEvents txtToAddress As System.Windows.Forms.TextBox
    Friend WithEvents lblSubject As System.Windows.Forms.Label
    Friend WithEvents txtSubject As System.Windows.Forms.TextBox
    Friend WithEvents btnSendTestEmail As System.Windows.Forms.Button
    Friend WithEvents lblSQLConnectionString As System.Windows.Forms.Label
    Friend WithEvents txtSQLConnectionString As System.Windows.Forms.TextBox
    Friend WithEvents btnSQLTest As System.Windows.Forms.Button
    Friend WithEvents pnlGeneral As System.Windows.Forms.Panel
    Friend WithEvents lblStationId As System.Windows.Forms.Label
    Friend WithEvents txtStationId As System.Windows.Forms.TextBox
    Friend WithEvents pnlImpinjReader As System.Windows.Forms.Panel
    Friend WithEvents btnImpinjPing As System.Windows.Forms.Button
    Friend WithEvents lblImpinjIPAddress As System.Windows.Forms.Label
    Friend WithEvents txtImpinjIPAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtRabbitIP As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents lstAssetType As System.Windows.Forms.ListBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtAddPrefix As System.Windows.Forms.TextBox
    Friend WithEvents btnAddPrefix As System.Windows.Forms.Button
    Friend WithEvents lstPrefixes As System.Windows.Forms.ListBox
    Friend WithEvents txtAddAssetType As System.Windows.Forms.TextBox
    Friend WithEvents btnAddAssetType As System.Windows.Forms.Button
    Friend WithEvents chkDebugMode As System.Windows.Forms.CheckBox
    Friend WithEvents lblRG900Power As System.Windows.Forms.Label
    Friend WithEvents txtRFIDPower As System.Windows.Forms.TextBox
    Friend WithEvents lblRG900PowerUoM As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents nbrShipmentDetailTagsToPull As System.Windows.Forms.NumericUpDown
    Friend WithEvents nbrTagCommissionedlTagsToPull As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtDisableReadDelay As System.Windows.Forms.TextBox
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents btnAddAmazonPrefix As System.Windows.Forms.Button
    Friend WithEvents ListPrefixes As System.Windows.Forms.ListBox
    Friend WithEvents btnRemovePrefix As System.Windows.Forms.Button
    Friend WithEvents txtPrefix As System.Windows.Forms.TextBox
    Friend WithEvents lblPrefix As System.Windows.Forms.Label
    Friend WithEvents btnSavePrefix As System.Windows.Forms.Button
End Class
