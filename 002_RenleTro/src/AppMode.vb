''' <summary>
''' Application-wide switches. AllowDemoMode is the trial gate of the DalmeLix S00x control: it
''' stays False unless a caller sets it.
''' </summary>
Public NotInheritable Class AppMode
    Public Shared AllowDemoMode As Boolean = False

    Private Sub New()
    End Sub
End Class
