''' <summary>
''' Plain list of Zone objects, filled through the internal AddZone method.
''' </summary>
Public Class Zones
    Inherits List(Of Zone)

        Friend Sub New()
        MyBase.New()
    End Sub


    Friend Sub AddZone(Z As Zone)
        MyBase.Add(Z)
    End Sub

End Class
