''' <summary>
''' Label of the touch screen dialogs. The designer files set colours and fonts themselves, so
''' it keeps the Label defaults.
''' </summary>
Public Class SellatorLabel
    Inherits Label
End Class
