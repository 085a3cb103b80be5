''' <summary>
''' Empty test window; clsMain only keeps a reference to it.
''' </summary>
Public Class frmTest
    Inherits SellatorForm

    Public Sub New()
        Me.ClientSize = clsMain.GlobalSize
        Me.Text = "Test"
    End Sub
End Class
