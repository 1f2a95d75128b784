''' <summary>
''' The logging mask: each set bit turns one kind of output off (StatusSnoop.SendData skips its send
''' while bit 28 is set).
''' </summary>
Public Class Logging
    Public Shared Mask As Integer

    ''' <summary>True when the given bit of Mask is set.</summary>
    Public Shared Function Log_bit(ByVal Bit As Integer) As Boolean
        Return (Mask And (1 << Bit)) <> 0
    End Function
End Class
