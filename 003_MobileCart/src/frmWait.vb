''' <summary>
''' Small modeless window with a spinning wait widget, shown while the main window works.
''' </summary>
Public Class frmWait
    Inherits System.Windows.Forms.Form

    Protected lblMessage As Label
    Protected spnWait As GardeNix.SpinWidget

    Public Sub New()
        Me.New("Please wait...")
    End Sub

    ''' <summary>
    ''' Subclasses pass their own message through this constructor, and the public parameterless one
    ''' gives the default text.
    ''' </summary>
    Protected Sub New(ByVal Message As String)
        lblMessage = New Label()
        spnWait = New GardeNix.SpinWidget()
        lblMessage.Text = Message
        lblMessage.Font = New Font("Segoe UI", 14.0!, FontStyle.Bold)
        lblMessage.TextAlign = ContentAlignment.MiddleCenter
        lblMessage.Dock = DockStyle.Fill
        spnWait.Dock = DockStyle.Left
        spnWait.Width = 48
        ' The label is added before the spinner because WinForms docks controls in reverse order
        ' of addition. The spinner first takes its 48 pixels on the left, and the label fills the
        ' rest.
        Me.Controls.Add(lblMessage)
        Me.Controls.Add(spnWait)
        Me.ClientSize = New Size(360, 80)
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow
        ' With no control box there is no close button, so only code closes the window.
        Me.ControlBox = False
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.StartPosition = FormStartPosition.CenterScreen
    End Sub

    Private Sub frmWait_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The spinner runs only while the window is shown, and FormClosing stops it.
        spnWait.Start()
    End Sub

    Private Sub frmWait_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        spnWait.Stop()
    End Sub

End Class

''' <summary>
''' The wait window shown while a list is loading.
''' </summary>
Public Class frmWaitListLoading
    Inherits frmWait

    Public Sub New()
        MyBase.New("Loading list, please wait...")
    End Sub

End Class
