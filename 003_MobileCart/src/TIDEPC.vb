' Holds one EPCValue string with a list of TID strings, filled either directly through the public
' fields or by the two-argument constructor.
Imports RenleTro
Imports RenleTro.Enumerations

#Region "Classes"
Public Class TIDEPC
    Public EPCValue As String
    Public TIDList As List(Of String)

    ''' <summary>
    ''' Leaves both fields Nothing until a caller assigns them.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal EPCValue As String, ByVal TIDList As List(Of String))
        Me.EPCValue = EPCValue
        ' Keeps the caller's list itself rather than a copy, so later changes to that list show
        ' through TIDList.
        Me.TIDList = TIDList
    End Sub
End Class
#End Region
