' Shows an animated 16x16 spinner by cycling through eight frames from an image list, drawn
' centered with white made transparent. Start launches a background thread running RunMe, which
' paints the current frame, advances the index and sleeps Interval milliseconds. Stop sets the
' shared halt flag and aborts the thread. OnPaint redraws the current frame, and the transparency
' key is built on Load or Enter.
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports System.Drawing.Imaging

Public Class SpinWidget
    Private g As System.Drawing.Graphics
    Private imgAttr As ImageAttributes
    Private t As Thread
    Private index As Integer
    Private Msec As Integer
    Private halt As Boolean

    Public Sub Start()
        ' Only one spinner thread runs at a time, so a second Start while one is running does
        ' nothing.
        If t Is Nothing Then
            Try
                halt = False
                t = New Thread(AddressOf RunMe)
                t.IsBackground = True
                t.Name = "Spinner: " & Me.Name
                t.Start()
                PaintNextImage(index)
            Catch ex As Exception

            End Try
        End If
    End Sub
    Public Sub StartAndShow()
        Try
            Me.Visible = True
            Start()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Setting halt first means the loop still exits after its current frame if the abort fails.
    ''' Clearing t lets a later Start create a new thread.
    ''' </summary>
    Public Sub [Stop]()
        Try
            halt = True
            Try
                t.Abort()
            Catch ex As Exception

            End Try
            t = Nothing
        Catch ex As Exception

        End Try
    End Sub
    Public Sub StopAndHide()
        Me.Visible = False
        [Stop]()
    End Sub

    Private Sub RunMe()
        Try
            Do While True
                Try
                    PaintNextImage(index)
                    index += 1
                    ' Wraps after eight frames, so the image list must hold frames 0 through 7.
                    If index = 8 Then index = 0
                    Application.DoEvents()
                    ' Interval is split into two sleeps with message pumping between them; CInt
                    ' rounds half to even, so an Interval of 101 gives 50 + 50 ms.
                    Thread.Sleep(CInt(Interval / 2))
                    Application.DoEvents()
                    Thread.Sleep(CInt(Interval / 2))
                Catch ex As Exception

                End Try
                If halt = True Then
                    halt = False
                    Exit Sub
                End If
            Loop

        Catch ex As Exception

        Finally
            ' Only the thread still registered in t clears the shared state, so a thread replaced
            ' by a later Start leaves the new one alone.
            If t Is Thread.CurrentThread Then
                Try
                    t.Abort()
                Catch ex As Exception

                End Try
                t = Nothing
                halt = False
            End If
        End Try
    End Sub

    Public Sub Reset()
        Try
            index = 0
            PaintNextImage(index)
        Catch ex As Exception

        End Try
    End Sub
    Public Property Interval() As Integer
        Get
            Return Msec
        End Get
        Set(ByVal value As Integer)
            Msec = value
        End Set
    End Property

    Private Sub SpinWidget_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

    End Sub

    Private Sub SpinWidget_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged

    End Sub
    Private Sub PaintNextImage(ByVal index As Integer)
        Try
            Using gr As Graphics = Me.CreateGraphics
                PaintImage(gr, index)
            End Using
        Catch ex As Exception

        End Try
    End Sub
    Private Sub PaintImage(ByVal g As Graphics, ByVal index As Integer)
        Try
            ' Centers the frame: a 40x30 control draws it at (12, 7).
            g.DrawImage(Me.ImageList1.Images.Item(Me.index), New Rectangle(CType((Me.Width - 16) / 2, Integer), CType((Me.Height - 16) / 2, Integer), 16, 16), 0, 0, 16, 16, GraphicsUnit.Pixel, imgAttr)
        Catch ex As Exception

        End Try
    End Sub


    Private Sub SpinWidget_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.EnabledChanged

    End Sub

    Private Sub SpinWidget_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

    End Sub

    Private Sub SpinWidget_LoadOrEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load, MyBase.Enter
        Try
            ' White is keyed to transparent so frame backgrounds show the control behind them.
            imgAttr = New ImageAttributes()
            imgAttr.SetColorKey(Color.White, Color.White)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Redraws the current frame whenever the control repaints, even while the spinner is stopped.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Try
            PaintImage(e.Graphics, index)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub SpinWidget_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        ' Ends any spinner thread still running when the control is disposed.
        If Not t Is Nothing Then
            Try
                Try
                    t.Abort()
                Catch ex As Exception

                End Try
                t = Nothing
            Catch ex As Exception

            End Try
        End If
    End Sub
End Class
