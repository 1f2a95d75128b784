''' <summary>
''' About box opened from the logo on the main window (default instance AboutBox.Show()): shows the
''' title, version, copyright and description of this program from My.Application.Info.
''' </summary>
Public Class AboutBox
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblText As Label
    Friend WithEvents btnOK As Button

    ''' <summary>
    ''' The controls are built in code. The OK button's x of 155 centres its 90-pixel width in the
    ''' 400-pixel client area.
    ''' </summary>
    Public Sub New()
        lblText = New Label()
        btnOK = New Button()
        lblText.Dock = DockStyle.Top
        lblText.Height = 130
        lblText.Font = New Font("Segoe UI", 12.0!)
        lblText.TextAlign = ContentAlignment.MiddleCenter
        btnOK.Text = "OK"
        btnOK.Size = New Size(90, 32)
        btnOK.Location = New Point(155, 140)
        btnOK.DialogResult = DialogResult.OK
        Me.Controls.Add(lblText)
        Me.Controls.Add(btnOK)
        ' Enter presses OK. Because btnOK has a DialogResult, a modal showing already closes when
        ' it is clicked.
        Me.AcceptButton = btnOK
        Me.ClientSize = New Size(400, 185)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    Private Sub AboutBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = String.Format("About {0}", My.Application.Info.Title)
        lblText.Text = String.Format("{0}{4}Version {1}{4}{2}{4}{3}", My.Application.Info.Title, My.Application.Info.Version, _
                                     My.Application.Info.Copyright, My.Application.Info.Description, vbCrLf)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Needed when the box is shown modeless with Show, where a button's DialogResult does not
        ' close the form.
        Me.Close()
    End Sub

End Class
