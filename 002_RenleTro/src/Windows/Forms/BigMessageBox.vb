Namespace Windows.Forms

    ''' <summary>
    ''' Message box for touch screens: the same call as MessageBox.Show, drawn with a large font
    ''' and large buttons. Returns the DialogResult of the button pressed.
    ''' </summary>
    Public NotInheritable Class BigMessageBox
        Inherits System.Windows.Forms.Form

        Private Shared ReadOnly BigFont As New Font("Segoe UI", 16.0!)

        Private Sub New()
        End Sub

        Public Shared Function Show(ByVal Text As String, _
                                    Optional ByVal Caption As String = "", _
                                    Optional ByVal Buttons As MessageBoxButtons = MessageBoxButtons.OK, _
                                    Optional ByVal Icon As MessageBoxIcon = MessageBoxIcon.None, _
                                    Optional ByVal DefaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, _
                                    Optional ByVal Options As MessageBoxOptions = 0) As DialogResult
            Using box As New BigMessageBox()
                box.Build(Text, Caption, Buttons, Icon, DefaultButton, Options)
                Return box.ShowDialog()
            End Using
        End Function

        Private Sub Build(ByVal Text As String, ByVal Caption As String, ByVal Buttons As MessageBoxButtons, _
                          ByVal Icon As MessageBoxIcon, ByVal DefaultButton As MessageBoxDefaultButton, ByVal Options As MessageBoxOptions)
            Dim results As DialogResult()
            Select Case Buttons
                Case MessageBoxButtons.OKCancel : results = {DialogResult.OK, DialogResult.Cancel}
                Case MessageBoxButtons.AbortRetryIgnore : results = {DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore}
                Case MessageBoxButtons.YesNoCancel : results = {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
                Case MessageBoxButtons.YesNo : results = {DialogResult.Yes, DialogResult.No}
                Case MessageBoxButtons.RetryCancel : results = {DialogResult.Retry, DialogResult.Cancel}
                Case Else : results = {DialogResult.OK}
            End Select

            Me.Text = Caption
            Me.Font = BigFont
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            Me.MinimizeBox = False
            Me.MaximizeBox = False
            Me.ShowInTaskbar = False
            Me.TopMost = True
            Me.StartPosition = FormStartPosition.CenterScreen
            If (Options And MessageBoxOptions.RightAlign) <> 0 Then Me.RightToLeft = RightToLeft.Yes

            Dim iconWidth As Integer = 0
            Dim sysIcon As Icon = IconOf(Icon)
            If sysIcon IsNot Nothing Then
                Dim pic As New PictureBox()
                pic.Image = sysIcon.ToBitmap()
                pic.SizeMode = PictureBoxSizeMode.CenterImage
                pic.Bounds = New Rectangle(12, 12, 48, 48)
                Me.Controls.Add(pic)
                iconWidth = 60
            End If

            Dim lbl As New Label()
            lbl.AutoSize = True
            lbl.MaximumSize = New Size(700, 0)
            lbl.Text = Text
            lbl.Location = New Point(12 + iconWidth, 12)
            Me.Controls.Add(lbl)
            Dim textSize As Size = lbl.GetPreferredSize(New Size(700, 0))

            Dim btnWidth As Integer = 130, btnHeight As Integer = 56, gap As Integer = 12
            Dim rowWidth As Integer = results.Length * btnWidth + (results.Length - 1) * gap
            Dim width As Integer = Math.Max(Math.Max(textSize.Width + iconWidth + 24, rowWidth + 24), 300)
            Dim top As Integer = Math.Max(textSize.Height, iconWidth) + 30
            For i As Integer = 0 To results.Length - 1
                Dim btn As New Button()
                btn.Text = results(i).ToString()
                btn.DialogResult = results(i)
                btn.Bounds = New Rectangle((width - rowWidth) \ 2 + i * (btnWidth + gap), top, btnWidth, btnHeight)
                Me.Controls.Add(btn)
                If i = CInt(DefaultButton) \ &H100 Then Me.AcceptButton = btn
                If results(i) = DialogResult.Cancel OrElse results.Length = 1 Then Me.CancelButton = btn
            Next
            Me.ClientSize = New Size(width, top + btnHeight + gap)
        End Sub

        Private Shared Function IconOf(ByVal Icon As MessageBoxIcon) As Icon
            Select Case Icon
                Case MessageBoxIcon.Error : Return SystemIcons.Error
                Case MessageBoxIcon.Warning : Return SystemIcons.Warning
                Case MessageBoxIcon.Information : Return SystemIcons.Information
                Case MessageBoxIcon.Question : Return SystemIcons.Question
                Case Else : Return Nothing
            End Select
        End Function

    End Class

End Namespace
