' Fixes this partial class's platform type constant to LinuxEmbedded.
Partial Public Class clsPlattformDependent
        Public Const CONSTPlattFormTyp As SellatorBase.ePlattformType = SellatorBase.ePlattformType.LinuxEmbedded

        Public Sub New()

        End Sub

    End Class
