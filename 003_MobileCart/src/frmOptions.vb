' Options dialog that loads application settings into a set of panels, lets the user edit them and
' writes them back when OK is pressed. A tree on the left picks which panel is visible: each node
' name and panel name share a suffix, and ShowOptionPanel keeps exactly one panel shown through
' ShownPanel. Load must create mValidator before LoadData, because LoadData registers the input
' boxes with it and ValidateFields later queries it. OK runs ValidateFields and then SaveSettings,
' while Cancel discards edits. mSQLConnectionString holds the connection string as loaded so that
' a change can be flagged before saving.
Imports RenleTro.Windows.Forms
Imports GardeNix
Imports System.Data.SqlClient
Imports System.Net.NetworkInformation

Partial Public Class frmOptions
    ' ============================================================================
    ' The panel now shown
    ' ============================================================================
    Private ShownPanel As Panel = Nothing

    ' ============================================================================
    ' If true, then users are not allow to change the settings on the options 
    ' screen.  Users might only view thier options
    ' ============================================================================
    Private ViewOnly As Boolean = False

    ' ============================================================================
    ' Used to validate data on the form
    ' ============================================================================
    Private mValidator As FormValidator

    ' ============================================================================
    ' The SQL connection string when the form is loaded. Used to determin if 
    ' the user changed the option if the user clicks the OK button.
    ' ============================================================================
    Private mSQLConnectionString As String = ""

    ' ============================================================================
    ' Database access
    ' ============================================================================
    Private DA As DataAccess

    ''' <summary>
    ''' Passing True opens the dialog for viewing; the flag is applied to the option panels during
    ''' Load, not here.
    ''' </summary>
    Public Sub New(ViewOnly As Boolean)
        InitializeComponent()
        Me.ViewOnly = ViewOnly
    End Sub
    ''' <summary>
    ''' Builds the panel state, selects the first node and then fills the controls, so every panel
    ''' starts hidden before one is shown.
    ''' </summary>
    Private Sub frmOptions_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        Dim ctrl As Control

        ' ============================================================================
        ' Don't show the email notication options.
        ' ============================================================================
        tvwOptions.Nodes.RemoveByKey(KeyFromPanel(pnlEmailNotification))

        ' ============================================================================
        ' Initialize all the option screens.
        ' ============================================================================
        For Each ctrl In pnlOptions.Controls
            ' Each child of pnlOptions is an option panel, so disabling a panel disables
            ' everything inside it in view-only mode.
            ctrl.Enabled = Not ViewOnly
            ' Every panel starts hidden so ShowOptionPanel can rely on showing just one and hiding
            ' the one recorded in ShownPanel.
            ctrl.Hide()
        Next

        ' ============================================================================
        ' Set default value to show. There is no start panel.
        ' ============================================================================
        ShownPanel = Nothing
        ' Setting SelectedNode raises AfterSelect, which already shows the panel; the call below
        ' then matches ShownPanel and does nothing.
        tvwOptions.SelectedNode = tvwOptions.Nodes(0)
        ShowOptionPanel(tvwOptions.Nodes(0))
        ' Gives the tree keyboard focus so arrow keys move between option pages straight away.
        Me.tvwOptions.Select()

        DA = New DataAccess(DataAccess.enumDBType.SQLServer, My.Settings.SQLConnectionString)

        mValidator = New FormValidator()
        ' When the validator moves focus to a failing control, this handler brings that control's
        ' panel into view first.
        AddHandler mValidator.MovingFocusToControl, AddressOf mValidator_MovingFocusToControl

        ' ============================================================================
        ' Populate form.
        ' ============================================================================
        Me.LoadData()
    End Sub
    Private Sub frmOptions_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    End Sub
    ''' <summary>
    ''' Node names must follow the "Node" plus suffix pattern; ShowOptionPanel turns the name into
    ''' the matching panel name.
    ''' </summary>
    Private Sub tvwOptions_AfterSelect(sender As Object, e As System.Windows.Forms.TreeViewEventArgs) _
        Handles tvwOptions.AfterSelect

        Me.ShowOptionPanel(e.Node)

    End Sub

    Private Sub btnSQLTest_Click(sender As System.Object, e As System.EventArgs) Handles btnSQLTest.Click
        ' The test runs synchronously on the UI thread, so the button stays greyed until the
        ' connection opens or fails; the test catches its own errors, so it is always re-enabled.
        btnSQLTest.Enabled = False
        TestSQLConnectionString()
        btnSQLTest.Enabled = True
    End Sub
    Private Sub btnImpinjPing_Click(sender As System.Object, e As System.EventArgs) Handles btnImpinjPing.Click
        ' Greyed while the ping waits, which can take up to the ten-second timeout set in
        ' PingImpinj.
        btnImpinjPing.Enabled = False
        PingImpinj()
        btnImpinjPing.Enabled = True
    End Sub
    Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click
        ' Settings are written only when every check passes; on failure the dialog stays open with
        ' the offending panel shown.
        If ValidateFields() Then
            SaveSettings()
            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub
    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        ' Nothing is written to the settings on this path, so edits made in the dialog are
        ' dropped.
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Only a control placed directly on a panel is handled: if its parent is not a Panel, TryCast
    ''' yields Nothing and no panel change happens. Passing no node makes ShowOptionPanel look the
    ''' node up from the panel name.
    ''' </summary>
    Public Sub mValidator_MovingFocusToControl(Ctrl As Control)
        ShowOptionPanel(TryCast(Ctrl.Parent, Panel), Nothing)
    End Sub

    ' ============================================================================
    '   Load the settings into the form.
    ' ============================================================================
    Private Sub LoadData()
        ' ============================================================================
        ' General 
        '   Validators
        ' ============================================================================
        mValidator.AddNotBlank(txtStationId, My.Settings().StationId.Trim())
        ' Each AddX call ties a box to its stored setting so IsControlValid can check the box
        ' later in ValidateFields.
        mValidator.AddIPAddress(txtImpinjIPAddress, My.Settings().ImpinjIPAddress)
        mValidator.AddDouble(txtRFIDPower, My.Settings().ImpinjTxPower_dBm, 15, 30, 21, False, False)
        mValidator.AddDouble(txtDisableReadDelay, My.Settings().RFID_DisableReadDelay, 0, 60, 21, False, False)

        ' ============================================================================
        '   Load Data
        '   SQl Database
        ' ============================================================================
        mValidator.AddNotBlank(txtSQLConnectionString, My.Settings().SQLConnectionString.Trim())
        ' Taken from the box and trimmed, the same way ValidateFields reads it, so the two match
        ' unless the user edits the string.
        mSQLConnectionString = txtSQLConnectionString.Text.Trim()

        nbrShipmentDetailTagsToPull.Value = My.Settings().TotalShipmentDetailTagsToPull
        nbrTagCommissionedlTagsToPull.Value = My.Settings().TotalTagCommissionedTagsToPull

        txtRabbitIP.Text = My.Settings.SensorIOIPAddress
        ' The version comes from the running assembly and is for display only; it is never saved.
        lblVersion.Text = String.Format("Version {0}", My.Application.Info.Version.ToString)

        mValidator.AddCustomRegEx(txtPrefix, "", "The prefix must be four digits.", False)

        ' Skipped when nothing is stored, because splitting an empty string would add one blank
        ' entry to the list.
        If My.Settings.Amazon_Prefixes <> "" Then

            Dim lstPrefix As List(Of String)

            ' Inverse of the join in SaveSettings: "1234/5678" becomes the two items "1234" and
            ' "5678".
            lstPrefix = My.Settings.Amazon_Prefixes.Split("/"c).ToList()

            For Each Pre As String In lstPrefix
                ListPrefixes.Items.Add(Pre)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure. The two numeric boxes are hard
    ''' errors, and the blank or changed values only ask for confirmation. On a failure, setting
    ''' SelectedNode raises AfterSelect, which shows the right panel before the box gets focus.
    ''' </summary>
    Private Function ValidateFields() As Boolean


        If Not mValidator.IsControlValid(txtRFIDPower) Then
            BigMessageBox.Show("The RFID Power must be a valid number between 21.0 and 35.0.", "Options Error...", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0)
            ' The Nodes string indexer matches only top-level node names, so these keys must name
            ' nodes at the tree root.
            tvwOptions.SelectedNode = tvwOptions.Nodes("NodeImpinjReader")
            Me.txtRFIDPower.Select()
            Return False
        End If

        If Not mValidator.IsControlValid(txtDisableReadDelay) Then
            BigMessageBox.Show("The Disable Read Delay must be a valid number between 0 and 60.", "Options Error...", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0)
            tvwOptions.SelectedNode = tvwOptions.Nodes("NodeImpinjReader")
            Me.txtDisableReadDelay.Select()
            Return False
        End If

        ' A blank station ID is allowed if the user answers Yes; any other answer sends them back
        ' to the box.
        If String.IsNullOrEmpty(txtStationId.Text.Trim()) Then
            If BigMessageBox.Show("The station ID is not specified. Are you sure that you want to continue?", "Undefined value entered...", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, 0) <> Windows.Forms.DialogResult.Yes Then
                tvwOptions.SelectedNode = tvwOptions.Nodes("NodeGeneral")
                Me.txtStationId.Select()
                Return False
            End If
        End If

        If txtSQLConnectionString.Text.Trim() = "" Then
            If BigMessageBox.Show("The SQL connection string is blank. Are you sure that you want to continue?", "Undefined value entered...", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, 0) <> Windows.Forms.DialogResult.Yes Then
                tvwOptions.SelectedNode = tvwOptions.Nodes("NodeSQLDatabase")
                Me.txtSQLConnectionString.Select()
                Return False
            End If
        End If

        ' If the string was cleared, the user can be asked twice, once for blank and once for
        ' changed. A successful connection test moves the baseline to the tested string, so no
        ' warning appears for it.
        If txtSQLConnectionString.Text.Trim() <> mSQLConnectionString Then
            If BigMessageBox.Show("The SQL connection string has been changed. The application will need to be restarted for the changes made to the SQL connection string take effect. Are you sure that you want to continue?", "Undefined value entered...", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, 0) <> Windows.Forms.DialogResult.Yes Then
                tvwOptions.SelectedNode = tvwOptions.Nodes("NodeSQLDatabase")
                Me.txtSQLConnectionString.Select()
                Return False
            End If
        End If

        ' At least one prefix is required, and unlike the questions above there is no way to
        ' continue past this check.
        If ListPrefixes.Items.Count = 0 Then
            BigMessageBox.Show("The Amazon Prefixes list has blank values. Please ensure that there is a 4 digit prefix stated.", "Options Error...", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0)
            tvwOptions.SelectedNode = tvwOptions.Nodes("NodeGeneral")
            Me.txtPrefix.Select()
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Only called after ValidateFields returns True, which is what makes the CDbl conversions of
    ''' the two numeric boxes below succeed.
    ''' </summary>
    Private Sub SaveSettings()
        ' ============================================================================
        ' Save the options.
        ' ============================================================================

        Dim pre As String

        My.Settings().StationId = txtStationId.Text.Trim()

        '   SQL Connection String
        '   Shipment Detail Total Tags
        '   Tag Commissiond Total Tags
        My.Settings().SQLConnectionString = txtSQLConnectionString.Text.Trim()
        ' The numeric up-down values are Decimal, so they are converted to the Integer settings.
        My.Settings().TotalShipmentDetailTagsToPull = Convert.ToInt32(nbrShipmentDetailTagsToPull.Value)
        My.Settings().TotalTagCommissionedTagsToPull = Convert.ToInt32(nbrTagCommissionedlTagsToPull.Value)

        '   Impinj IpAddress
        '   RFID_DisableReadDelay
        '   ImpinjTxPower_dBm
        My.Settings().ImpinjIPAddress = txtImpinjIPAddress.Text.Trim()
        My.Settings().RFID_DisableReadDelay = CDbl(txtDisableReadDelay.Text)

        My.Settings().ImpinjTxPower_dBm = CDbl(txtRFIDPower.Text)
        My.Settings().SensorIOIPAddress = txtRabbitIP.Text.Trim

        ' The debug flag is written from the checkbox but is not read back in LoadData, so the box
        ' keeps its designer state when the dialog opens.
        My.Settings().DebugMode = chkDebugMode.Checked

        ' The list is joined with "/" in display order. For example, "1234" and "5678" build
        ' "1234/5678/", and the trim leaves "1234/5678", the form LoadData splits.
        My.Settings().Amazon_Prefixes = ""
        For Each item In ListPrefixes.Items
            pre = CType(item, String)
            My.Settings().Amazon_Prefixes += pre + "/"
        Next
        My.Settings().Amazon_Prefixes = My.Settings().Amazon_Prefixes.Trim("/"c)

        ' Without Save the values would last only for the current session; the connection string
        ' change still needs a restart, as ValidateFields warns.
        My.Settings().Save()

    End Sub

    ''' <summary>
    ''' Node names shorter than four characters would make Substring throw, so every node must use
    ''' the "Node" prefix.
    ''' </summary>
    Private Sub ShowOptionPanel(Node As TreeNode)
        If Node IsNot Nothing Then
            ' ============================================================================
            ' Get the options panel that will match the node: tvwOptions.Selected Node
            ' ============================================================================
            Dim pnlOption As Panel
            ' The panel name is "pnl" plus the node name without its "Node" prefix, the reverse of
            ' KeyFromPanel: "NodeGeneral" gives "pnlGeneral".
            pnlOption = TryCast(FindControl(pnlOptions, "pnl" & Node.Name.Substring(4)), Panel)
            ' The node is passed along so the label can use its text without searching the tree
            ' again.
            ShowOptionPanel(pnlOption, Node)
        End If
    End Sub
    ''' <summary>
    ''' Called from the tree (with a node) or from the validator (without one). A Nothing panel,
    ''' such as a node with no matching panel, leaves the current panel in place.
    ''' </summary>
    Private Sub ShowOptionPanel(pnlOption As Panel, Optional Node As TreeNode = Nothing)
        ' ============================================================================
        ' Show the options panel.
        ' ============================================================================
        If pnlOption IsNot Nothing Then
            ' With ShownPanel Nothing the test is always true; selecting the panel already shown
            ' does nothing.
            If Not pnlOption.Equals(ShownPanel) Then
                ' Hiding the previous panel keeps only one visible, since all panels share the
                ' same space in pnlOptions.
                If ShownPanel IsNot Nothing Then ShownPanel.Hide()
                pnlOption.Show()
                ShownPanel = pnlOption

                If Node Is Nothing Then
                    ' On the validator path the node is recovered from the panel name, for example
                    ' "pnlGeneral" to "NodeGeneral", searching child nodes as well.
                    Node = FindNode(tvwOptions, KeyFromPanel(pnlOption))
                End If

                If Node Is Nothing Then
                    ' Shown when a panel has no node in the tree, such as the email panel whose
                    ' node Load removes.
                    Me.lblOptionName.Text = "Chose an option..."
                Else
                    Me.lblOptionName.Text = Node.Text & " Options"
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Direct children are checked before any deeper level, so a match at this level wins. The
    ''' search then goes depth-first through each child in order and returns Nothing if no name
    ''' matches.
    ''' </summary>
    Private Function FindControl(ctrl As Control, Name As String) As Control
        ' ============================================================================
        ' Find a control on the form by looking at a controls "Name" Property
        ' Search all sub/parent controls recursivly
        ' ============================================================================
        Dim ctrlChild As Control

        For Each ctrlChild In ctrl.Controls
            If ctrlChild.Name = Name Then Return ctrlChild
        Next
        For Each ctrlChild In ctrl.Controls
            Dim Found As Control = FindControl(ctrlChild, Name)
            If Found IsNot Nothing Then Return Found
        Next

        Return Nothing

    End Function
    ''' <summary>
    ''' Wraps the collection search so callers can pass the tree itself, and returns Nothing for a
    ''' missing tree.
    ''' </summary>
    Private Function FindNode(treeView As TreeView, Key As String) As TreeNode
        ' ============================================================================
        '   Tree View
        '       Nodes
        '           Child Nodes
        ' ============================================================================
        If treeView Is Nothing Then
            Return Nothing
        Else
            Return FindNode(treeView.Nodes, Key)
        End If
    End Function
    ''' <summary>
    ''' Same search order as FindControl: exact, case-sensitive name match at this level first, then
    ''' each child subtree in turn, returning the first hit or Nothing.
    ''' </summary>
    Private Function FindNode(Nodes As TreeNodeCollection, Key As String) As TreeNode
        ' ============================================================================
        '   Tree View
        '       Nodes
        '           Child Nodes
        ' ============================================================================
        Dim node As TreeNode

        If Nodes Is Nothing Then
            Return Nothing
        End If

        ' ============================================================================
        ' Search Top Level Nodes
        ' ============================================================================
        For Each node In Nodes
            If node.Name = Key Then Return node
        Next

        ' ============================================================================
        ' Search Child Nodes
        ' ============================================================================
        For Each node In Nodes
            If (node.Nodes IsNot Nothing) Then
                Dim Found As TreeNode = FindNode(node.Nodes, Key)
                If Found IsNot Nothing Then Return Found
            End If
        Next

        Return Nothing
    End Function
    ''' <summary>
    ''' Drops the three-letter "pnl" prefix and adds "Node", so "pnlGeneral" gives "NodeGeneral";
    ''' the panel name must be at least three characters long.
    ''' </summary>
    Private Function KeyFromPanel(pnl As Panel) As String
        Return "Node" & pnl.Name.Substring(3)
    End Function

    ' ============================================================================
    '   Test database connection
    ' ============================================================================
    Private Sub TestSQLConnectionString()
        ' Tests the text in the box, not the saved setting, so an edited string can be tried
        ' before pressing OK.
        Dim ConnectionString As String = txtSQLConnectionString.Text.Trim()
        Try
            ' Using disposes the connection even when Open throws, so a failed test leaves no
            ' connection open.
            Using sqlCon As New SqlConnection()
                sqlCon.ConnectionString = ConnectionString
                sqlCon.Open()
                sqlCon.Close()
            End Using
            ' A successful test makes the tested string the new baseline, so ValidateFields will
            ' not ask about it again.
            mSQLConnectionString = ConnectionString
            BigMessageBox.Show("Connection Successful.", "Test connection string.", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, 0)

        Catch ex As SqlClient.SqlException
            BigMessageBox.Show(ex.Message, "Error...", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0)
        Catch ex As Exception
            ' Catches errors thrown before the server is contacted, such as a malformed connection
            ' string rejected by the ConnectionString setter.
            BigMessageBox.Show(ex.Message, "Error...", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0)
        End Try
    End Sub

    Private Sub PingImpinj()
        Try
            Dim objPing As New Ping()
            ' Waits up to 10000 ms, which is ten seconds, for a reply. An empty or unresolvable
            ' address throws and is reported by the catch below.
            Dim objPingReply As PingReply = objPing.Send(txtImpinjIPAddress.Text.Trim, 10000)
            If objPingReply.Status = IPStatus.Success Then
                BigMessageBox.Show("Ping Successful.", "Ping Test", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, 0)
            Else
                BigMessageBox.Show("Ping failed:" & objPingReply.ToString, "Ping Test", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0)
            End If
        Catch ex As Exception
            BigMessageBox.Show(ex.Message, "Error...", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0)
        End Try
    End Sub

    ' ============================================================================
    '   Prefixes
    ' ============================================================================
    Private Sub btnAddAmazonPrefix_Click(sender As System.Object, e As System.EventArgs) Handles btnAddAmazonPrefix.Click
        Dim pre As Boolean = False

        ' Only an exact duplicate is rejected here; the text is otherwise added as typed.
        Dim item As Object = txtPrefix.Text

        For Each items As String In ListPrefixes.Items
            If items = item Then
                pre = True
                Exit For
            End If
        Next

        If pre Then
            BigMessageBox.Show("The item already exists in the list.", "Error adding Prefix", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, 0)
            Exit Sub
        Else
            ListPrefixes.Items.Add(item)
        End If

    End Sub
    Private Sub btnRemovePrefix_Click(sender As System.Object, e As System.EventArgs) Handles btnRemovePrefix.Click
        If ListPrefixes.SelectedItem IsNot Nothing Then
            ' Removal goes by index, so only the selected entry is removed even if equal text
            ' appears elsewhere.
            ListPrefixes.Items.RemoveAt(ListPrefixes.SelectedIndex)
        Else
            BigMessageBox.Show("Please select an item to remove.", "Error...", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, 0)
        End If

    End Sub
    ''' <summary>
    ''' Replaces the selected entry with the typed text, and does nothing when no entry is selected.
    ''' </summary>
    Private Sub btnSavePrefix_Click(sender As System.Object, e As System.EventArgs) Handles btnSavePrefix.Click
        Dim pre As Boolean = False

        Dim item As Object = txtPrefix.Text
        If ListPrefixes.SelectedItem IsNot Nothing Then
            ' The scan includes the selected entry, so saving it with unchanged text reports a
            ' duplicate instead of doing nothing.
            For Each items As String In ListPrefixes.Items
                If items = item Then
                    pre = True
                    Exit For
                End If
            Next

            If pre Then
                BigMessageBox.Show("The item already exists in the list.", "Error adding Prefix", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, 0)
                Exit Sub
            Else
                Me.ListPrefixes.Items(Me.ListPrefixes.SelectedIndex) = item
            End If
        End If

    End Sub

End Class
