' Platform-specific helpers: a Windows CE version flag, text drawing at right angles through
' Graphics transforms, and setup of the DRV_TR16 driver. InitHardware stores the driver here and
' in Base.Hardware, then initializes each zone connector from the phases the driver reports.
Imports Sellator.SellatorBase
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports Sellator.DRV_TR16
Imports System.Drawing
#Region "Plattformdependent"
Partial Public Class clsPlattformDependent
    ''' <summary>
    ''' True only on WinCE with an OS major version below 7; And evaluates both operands.
    ''' </summary>
    Public Shared IsPicomod7A As Boolean = (Environment.OSVersion.Version.Major < 7) And (Environment.OSVersion.Platform = PlatformID.WinCE)
    Public Shared Function CreateRotatedFont(ByVal fontname As String, ByVal height As Integer, ByVal g As System.Drawing.Graphics) As System.Drawing.Font
        Return New System.Drawing.Font(fontname, height)
    End Function
    Public Shared Sub PrintRotate(ByVal s As String, ByVal Angle As Single, ByVal Gr As System.Drawing.Graphics, ByVal Ft As System.Drawing.Font, ByVal Br As System.Drawing.Brush, ByVal X As Single, ByVal Y As Single)
        Dim LocX As Single = X
        Dim LocY As Single = Y
        ' An input of 90 becomes 270, which turns the text upward, so the origin moves down by the
        ' text width to keep the text's box starting at X,Y; angles other than 90, 180 and 270
        ' after conversion get no shift.
        Angle = 360 - Angle

        Select Case Angle
            Case Is = 90
                LocX += Gr.MeasureString(s, Ft).Height
            Case Is = 180
                LocX += Gr.MeasureString(s, Ft).Width
                LocY += Gr.MeasureString(s, Ft).Height
            Case Is = 270
                LocY += Gr.MeasureString(s, Ft).Width
        End Select
        Gr.TranslateTransform(LocX, LocY)
        Gr.RotateTransform(Angle)
        Gr.DrawString(s, Ft, Br, 0, 0)

        ' Turning by the remaining angle completes a full circle, and the reverse translation then
        ' restores the transform for later drawing.
        Gr.RotateTransform(360 - Angle)
        Gr.TranslateTransform(LocX * -1, LocY * -1)
    End Sub

    Public Shared Hardware As DRV_TR16
    Public Shared Function InitHardware(ByVal ZoneCount As Integer) As Boolean
        Dim PhaseConnector As Integer()
        Hardware = New DRV_TR16(Base.SystemSettings.SlaveIp, Base.SystemSettings.SlaveZoneCount)
        Base.Hardware = Hardware
        ' Indexed by zero-based zone, holding a zero-based connector: zone 3 on connector 2 sets
        ' element 2 to 1; zones without an entry keep 0.
        ReDim PhaseConnector(ZoneCount - 1)
        For Each ConnectorItem As ZoneConnector In Base.ZoneConnectors
            PhaseConnector(ConnectorItem.ZoneNo - 1) = ConnectorItem.Connector - 1
        Next
        ' A failed Init returns before any connector is initialized.
        If Hardware.Init(ZoneCount, PhaseConnector) = False Then Return False

        For Each ConnectorItem As ZoneConnector In Base.ZoneConnectors
            ConnectorItem.InitConnectorByDefinitionFile(Hardware.CombinedPhases(ConnectorItem.ZoneNo - 1) + 1)

        Next
        Return True


    End Function
    Public Shared Sub ShutdownWindows()
    End Sub

    Public Shared Function IsEmbedded() As Boolean
        Return False
    End Function


End Class
#End Region
