' Test helper, not part of the program: starts the program as the device does, through clsMain.Main with this
' process's command line, from the folder it is copied into beside Sellator.exe. It answers each message box with
' its first button and prints "MSG <message>"; once the main window shows, it prints "ZONES <zones of the active
' mould>" and "PHASES <phase of each zone as the heating hardware got it>" and closes that window.
Module StartDriver

    Sub Main(ByVal Args() As String)
        Dim Answer As New Timer With {.Interval = 300}
        AddHandler Answer.Tick, AddressOf AnswerForms
        Answer.Start()
        clsMain.Main(Args)
    End Sub

    Private Sub AnswerForms(ByVal sender As Object, ByVal e As EventArgs)
        For Each Frm As Form In Application.OpenForms.Cast(Of Form).ToArray
            If Not Frm.Visible Then Continue For
            If TypeOf Frm Is frmMessageBox Then
                Console.WriteLine("MSG " & Frm.Controls.Find("labMessage", True)(0).Text.Replace(vbCrLf, " "))
                Frm.Controls.OfType(Of Button).First.PerformClick()
            ElseIf TypeOf Frm Is frmMain Then
                Console.WriteLine("ZONES " & clsMain.Base.Tools.ActiveTool.Zones.Count)
                Console.WriteLine("PHASES " & String.Join(",", clsPlattformDependent.Hardware.CombinedPhases))
                Frm.Close()
            End If
        Next
    End Sub

End Module
