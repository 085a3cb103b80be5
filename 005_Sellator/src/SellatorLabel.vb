''' <summary>
''' Label of the touch screen dialogs: white bold text on the dialog background.
''' </summary>
Public Class SellatorLabel
    Inherits Label

    Public Sub New()
        Me.ForeColor = Color.White
        Me.BackColor = Color.Transparent
        Me.Font = New Font("Arial", 12.0!, FontStyle.Bold)
    End Sub
End Class
