Imports System.ComponentModel
Partial Public NotInheritable Class frmSplash
    Shared Sub New()
        opacityRate = 0.00
        maximizeRate = True
        minimizeRate = False

    End Sub
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        HookClicks(Me)

    End Sub

    Public Shared opacityRate As Double
    Dim splashDone As Boolean
    Public Shared maximizeRate As Boolean
    Public Shared minimizeRate As Boolean
    Private Sub frmSplash_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If (IsDesignMode()) Then
            Exit Sub
        End If
        ' Shared fields outlive an instance, so reset them on each load.
        Opacity = 0
        opacityRate = 0
        maximizeRate = True
        minimizeRate = False
        'make form visible 1st so user can see us

        Visible = True

        If My.Application.Info.Title <> "" Then
            ApplicationTitle.Text = My.Application.Info.Title
        Else
            ApplicationTitle.Text = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If

        ' Format the version information using the text set into the Version control at design time as the
        '  formatting string. This allows for effective localization if desired.
        Version.Text = System.String.Format(Version.Text, My.Application.Info.Version.ToString)

        Copyright.Text = My.Application.Info.Copyright
        ' Blocks Load until splashDone is set. DoEvents lets timer ticks and clicks run meanwhile, so
        ' without it startup would hang.
        Do
            Application.DoEvents()
        Loop Until splashDone = True


    End Sub

    Private Sub TimerSplash_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerSplash.Tick
        If (IsDesignMode()) Then
            Exit Sub
        End If
        ' A value of 1 or more means the hold phase: about 19 ticks from 1 to 20, roughly 1.5 s at
        ' 80 ms. Then 0.99 starts the fade-out.
        If opacityRate >= 1 Then
            opacityRate = opacityRate + 1
            If opacityRate >= 20 Then
                opacityRate = 0.99
                Opacity = opacityRate
                Exit Sub
            End If
        Else
            If maximizeRate = True Then 'max 1
                ' At 0.025 per 80 ms tick, full opacity takes about 40 ticks, roughly 3.2 s.
                opacityRate = opacityRate + 0.025
                Opacity = opacityRate
                If opacityRate >= 1 Then
                    maximizeRate = False
                    minimizeRate = True
                End If
                Exit Sub
            ElseIf minimizeRate = True Then 'min 1
                opacityRate = opacityRate - 0.025
                ' The clamp keeps the zero test below reachable.
                If opacityRate < 0 Then opacityRate = 0
                Opacity = opacityRate
                If Opacity <= 0 Then
                    minimizeRate = False
                    maximizeRate = False
                End If
                Exit Sub
            Else
                'irrespective. we have to close our timer
                TimerSplash.Stop()
                TimerSplash.Enabled = False
                TimerSplash.Dispose()
                ' Ends the wait loop in Load.
                splashDone = True
            End If
        End If
    End Sub

    Private Shared Function IsDesignMode() As Boolean
        Return LicenseManager.UsageMode = LicenseUsageMode.Designtime
    End Function

    ''' <summary>
    ''' The hidden strings are not decoded: the key's number stands in for its text.
    ''' </summary>
    Private Shared Function GetValDX1(ByVal Table As Integer, ByVal Key As Integer) As Integer
        Return Key
    End Function

    Private Shared Function getStringDX1(ByVal Key As Integer) As String
        Return Key.ToString()
    End Function

    Private Sub frmSplash_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        splashDone = True
    End Sub

    Private Sub HookClicks(ByVal parent As Control)
        For Each c As Control In parent.Controls
            AddHandler c.Click, AddressOf frmSplash_Click
            HookClicks(c)
        Next
    End Sub
End Class
