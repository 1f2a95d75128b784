''' <summary>
''' Declares the front-end form class, which has no members here.
''' </summary>
Public Class frmFrontEnd


End Class
