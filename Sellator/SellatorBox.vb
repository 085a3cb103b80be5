''' <summary>
''' Draws a Tool's zones as a grid of tiles in a Windows Forms control and reports which tile the
''' user clicks. SetTool stores the tool and box type. Every paint then runs InitValues to derive
''' rows, columns and cell size from the box type and the current control size. It draws each zone
''' with PaintZoneDynamic into an offscreen bitmap and copies that bitmap to the screen. OnMouseUp
''' uses the cell size from the last paint to map a click back to a zone and raise ZoneClick, while
''' SystemBeat flips a shared toggle and repaints, so zones in adaption alternate between a marker
''' and their temperature.
''' </summary>
Public Class SellatorBox
    Inherits Control

    ''' <summary>
    ''' Each value is the number of zones the box holds, and InitValues maps it to a grid. For every
    ''' listed value that grid is exactly rows times columns, except bt4, which shares the 2 x 4
    ''' grid of bt8. Comparisons such as &lt;= bt48 and &lt;= bt96 use these numbers, so the order
    ''' of the declarations plays no part.
    ''' </summary>
    Public Enum eBoxType
        bt4 = 4
        bt8 = 8
        bt12 = 12
        bt16 = 16
        bt20 = 20
        bt24 = 24
        bt28 = 28
        bt32 = 32
        bt40 = 40
        bt48 = 48
        bt56 = 56
        bt64 = 64
        bt72 = 72
        bt80 = 80
        bt88 = 88
        bt96 = 96
        bt120 = 120
        bt144 = 144
        bt160 = 160
        bt196 = 196
        bt104 = 104
    End Enum

    ''' <summary>
    ''' Set only by SetTool; while it is Nothing, paints leave the surface plain dark gray and
    ''' clicks raise no event.
    ''' </summary>
    Private m_Tool As Tool
    Private m_BoxType As eBoxType
    Private m_Rows As Integer = 0
    Private m_Columns As Integer = 0
    ''' <summary>
    ''' Cell size in pixels, recomputed from Width, Height and the grid on every paint; OnMouseUp
    ''' reads whatever the last paint left here.
    ''' </summary>
    Private m_ColWidth As Integer = 0
    Private m_RowHeight As Integer = 0
    ''' <summary>
    ''' Height of the caption band at the top of each cell, one third of the row height; the value
    ''' area below is two of these bands tall.
    ''' </summary>
    Private m_TopPartHeight As Integer
    ''' <summary>
    ''' Inset in pixels between a cell's edge and its coloured bands.
    ''' </summary>
    Private Const CONSTBorderWidth As Integer = 4
    ''' <summary>
    ''' Flipped by each SystemBeat call; zones in adaption show the marker text while it is True and
    ''' their actual temperature while it is False.
    ''' </summary>
    Private m_SystemBeatToggle As Boolean

    ''' <summary>
    ''' Carries the element of Tool.Zones at the clicked grid position.
    ''' </summary>
    Public Event ZoneClick(ByVal CurrentZone As Zone)


    Public Sub New()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Runs at the start of every paint, so a new box type from SetTool or a new control size takes
    ''' effect on the next repaint.
    ''' </summary>
    Private Sub InitValues()
        Select Case m_BoxType
            Case eBoxType.bt4, eBoxType.bt8
                m_Rows = 2
                m_Columns = 4

            Case eBoxType.bt12
                m_Rows = 3
                m_Columns = 4

            Case eBoxType.bt16
                m_Rows = 4
                m_Columns = 4

            Case eBoxType.bt20
                m_Rows = 4
                m_Columns = 5

            Case eBoxType.bt24
                m_Rows = 4
                m_Columns = 6

            Case eBoxType.bt28
                m_Rows = 4
                m_Columns = 7

            Case eBoxType.bt32
                m_Rows = 4
                m_Columns = 8

            Case eBoxType.bt40
                m_Rows = 5
                m_Columns = 8

            Case eBoxType.bt48
                m_Rows = 6
                m_Columns = 8

            Case eBoxType.bt56
                m_Rows = 7
                m_Columns = 8

            Case eBoxType.bt64
                m_Rows = 8
                m_Columns = 8

            Case eBoxType.bt72
                m_Rows = 9
                m_Columns = 8

            Case eBoxType.bt80
                m_Rows = 10
                m_Columns = 8

            Case eBoxType.bt88
                m_Rows = 11
                m_Columns = 8

            Case eBoxType.bt96
                m_Rows = 8
                m_Columns = 12

            Case eBoxType.bt120
                m_Rows = 12
                m_Columns = 10

            Case eBoxType.bt144
                m_Rows = 12
                m_Columns = 12

            Case eBoxType.bt196
                m_Rows = 14
                m_Columns = 14

            Case eBoxType.bt160
                m_Rows = 8
                m_Columns = 20

            Case eBoxType.bt104
                m_Rows = 8
                m_Columns = 13

            Case Else
                ' Reached only by a value outside the enum. This includes painting before SetTool,
                ' when the field still holds 0 and Sqrt(0) + 1 gives a single cell. A cast number
                ' such as 50 gives 7.07 + 1, which rounds to an 8 x 8 grid.
                m_Rows = Math.Sqrt(m_BoxType) + 1
                m_Columns = Math.Sqrt(m_BoxType) + 1

        End Select
        ' The template font is made once and kept for the life of the control; every fitted font
        ' is built from its name and style.
        If m_FontTemplate Is Nothing Then m_FontTemplate = New Font("Arial", 16, FontStyle.Bold)
        ' The rate bar is drawn only up to 96 zones; larger boxes, including bt104, get no bar and
        ' their value text is not shifted for it.
        m_ShowRateLevelBar = (m_BoxType <= eBoxType.bt96)
        ' The Double result is rounded back to Integer, and subtracting 0.5 keeps the grid within
        ' the control in most cases. For example, Width 410 over 8 columns gives 51.25 - 0.5 =
        ' 50.75, which rounds to 51, and 8 x 51 = 408 pixels.
        m_ColWidth = (Width) / m_Columns - 0.5
        m_RowHeight = (Height) / m_Rows - 0.5
        ' For a 90 pixel row this is 30: a 30 pixel caption band above a 60 pixel value area.
        m_TopPartHeight = m_RowHeight / 3
    End Sub

    ''' <summary>
    ''' The buffer covers the whole surface on each paint, so erasing first would only add a flash
    ''' of background.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        'Do nothing, no background is needed
    End Sub

    ''' <summary>
    ''' Cell sizes depend on the control size, so a resize forces a full repaint that recomputes
    ''' them and rebuilds the buffer.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        Invalidate()
        MyBase.OnResize(e)
    End Sub

    ''' <summary>
    ''' Lets outside code run the normal paint into a PaintEventArgs it supplies; InitValues still
    ''' takes the grid size from this control's Width and Height.
    ''' </summary>
    Public Sub MyPaint(e As PaintEventArgs)
        Me.OnPaint(e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        InitValues()

        ' The buffer is made at the control's size on the first paint and again after a resize.
        If m_Buffer Is Nothing OrElse m_Buffer.Size <> Size Then
            If m_Buffer IsNot Nothing Then m_Buffer.Dispose()
            m_Buffer = New Bitmap(Width, Height)
        End If
        Dim G As Graphics = Graphics.FromImage(m_Buffer)
        ' Dark gray matches the cell background, so grid cells without a zone look empty.
        G.Clear(Color.DarkGray)

        'Existiert das Tool? 
        If m_Tool IsNot Nothing Then

            ' Zones are drawn in list order, each placed by its own No. Painting stops after the
            ' first zone whose No reaches the box size, so with bt4 only zones up to No 4 appear
            ' even though the grid has 8 cells.
            For Each Z As Zone In m_Tool.Zones
                PaintZoneDynamic(Z, G)
                If Z.No >= m_BoxType Then Exit For
            Next
        End If
        ' The frame is completed in the bitmap before this single copy, so the screen is updated
        ' with the whole grid at once.
        e.Graphics.DrawImage(m_Buffer, 0, 0)
        G.Dispose()

    End Sub

    Private m_FontTemplate As Font
    Private m_ShowRateLevelBar As Boolean
    Private m_Buffer As Bitmap

    ''' <summary>
    ''' Each candidate size is measured with Gx, so the fit is judged on the surface the text will
    ''' be drawn on.
    ''' </summary>
    Private Function MinimizeFontSize(ByVal Gx As Graphics, ByVal SourceFont As Font, ByVal MaxSize As Size, ByVal Text As String) As Font

        ' Returns the largest size from 14 down to 4 that fits. If even 4 does not fit, the
        ' 16-point template comes back, larger than every size tried. A new font returned is the
        ' caller's to dispose.
        For FontSize As Integer = 14 To 4 Step -1
            Dim NewFont As New Font(SourceFont.Name, FontSize, SourceFont.Style)
            Dim szf As SizeF = Gx.MeasureString(Text, NewFont)
            If szf.Width <= MaxSize.Width And szf.Height <= MaxSize.Height Then
                Return NewFont
            End If
            NewFont.Dispose()
        Next
        Return SourceFont
    End Function

    ''' <summary>
    ''' Draws one zone's tile into the buffer: a caption band, a coloured value area with
    ''' temperatures or a status text, and for regulation zones a rate bar. It relies on m_Columns,
    ''' m_ColWidth, m_RowHeight and m_TopPartHeight from the InitValues call made in the same paint.
    ''' It disposes every pen, brush and fitted font it creates before returning.
    ''' </summary>
    Private Sub PaintZoneDynamic(ByVal CurrentZone As Zone, ByVal [Graphics] As Graphics)
        Dim SizeF As SizeF
        Dim CurrentFont As Font
        Dim R As Rectangle
        Dim X As Integer = 0, Y As Integer = 0
        Dim TempY As Integer = 0, TempX As Integer = 0

        Dim M_Pen As New Pen(Color.Gray, 2)
        Dim StringFormat As New StringFormat
        StringFormat.Alignment = StringAlignment.Center

        Dim BackGroundBrush As New SolidBrush([Color].DarkGray)
        Dim TopPartBrush As New SolidBrush(System.Drawing.Color.FromArgb(31, 70, 125))
        Dim TopPartBrush2 As New SolidBrush(System.Drawing.Color.Yellow)
        Dim TopPartBrush2w As New SolidBrush([Color].Red)
        Dim TopPartBrushT As New SolidBrush([Color].White)
        Dim ValueBrush As New SolidBrush([Color].LightCyan)
        Dim ValueTextBrush As New SolidBrush([Color].Black)

        Dim LevelBarBrush As New SolidBrush(System.Drawing.Color.DarkGray)
        Dim RateLevelBrush As New SolidBrush(System.Drawing.Color.DarkBlue)
        Dim PrimBrush As New SolidBrush(System.Drawing.Color.LightBlue)

        ' No is 1-based and counted row by row. With 8 columns, No 8 gives remainder 0, so it goes
        ' to column 8 of row 8 / 8 = 1. No 9 gives remainder 1 and row (9 - 1) / 8 + 1 = 2, and
        ' both divisions come out exact.
        TempX = CurrentZone.No Mod m_Columns
        TempY = 0
        If TempX = 0 Then
            TempX = m_Columns
            TempY = CurrentZone.No / m_Columns
        Else
            TempY = ((CurrentZone.No - TempX) / m_Columns) + 1
        End If
        ' Both are made 0-based here, giving column 7, row 0 for No 8 and column 0, row 1 for No
        ' 9.
        TempY -= 1
        TempX -= 1
        R = New Rectangle(TempX * m_ColWidth, TempY * m_RowHeight, m_ColWidth, m_RowHeight)
        [Graphics].FillRectangle(BackGroundBrush, R)
        ' The caption band is inset by the border on left, right and top, leaving a one-border gap
        ' above the value area.
        R = New Rectangle(TempX * m_ColWidth + CONSTBorderWidth, TempY * m_RowHeight + CONSTBorderWidth, m_ColWidth - CONSTBorderWidth * 2, m_TopPartHeight - CONSTBorderWidth)
        [Graphics].FillRectangle(TopPartBrush, R)

        ' The value area is inset by the border on all sides within the lower two thirds of the
        ' cell.
        R = New Rectangle(TempX * m_ColWidth + CONSTBorderWidth, TempY * m_RowHeight + m_TopPartHeight + CONSTBorderWidth, m_ColWidth - CONSTBorderWidth * 2, 2 * m_TopPartHeight - CONSTBorderWidth * 2)
        ' Red takes priority over the type colours for an active zone with a temperature warning,
        ' a current warning or an adaption in progress. Otherwise regulation zones are yellow and
        ' all other zone types light blue.
        If (CurrentZone.isTempWarning Or CurrentZone.isCurrentWarning Or CurrentZone.isAdaptionInProcess(False)) And CurrentZone.isActiv Then
            Graphics.FillRectangle(TopPartBrush2w, R)
        ElseIf CurrentZone.ZoneTyp = SellatorBase.eZoneTyp.ztRegulation Then
            Graphics.FillRectangle(TopPartBrush2, R)
        Else
            Graphics.FillRectangle(PrimBrush, R)
        End If

        ' In boxes of up to 48 zones, a zone with a non-empty Name shows its Caption, with the
        ' group key below it when it has a group. In larger boxes, or when Name is empty, the zone
        ' shows only its display number and either its group key or M.
        If m_BoxType <= eBoxType.bt48 And CurrentZone.Name <> "" Then
            CurrentFont = MinimizeFontSize(Graphics, m_FontTemplate, New Size(m_ColWidth, m_TopPartHeight - CONSTBorderWidth), CurrentZone.Caption)
            SizeF = [Graphics].MeasureString(CurrentZone.Caption, CurrentFont)
            X = TempX * m_ColWidth + m_ColWidth / 2
            Dim CustomHeight As Integer = (m_TopPartHeight - (CONSTBorderWidth * 2))
            ' CustomHeight is the caption band less two borders; the caption is centred on its
            ' upper quarter and the group key on its three-quarter line.
            Y = TempY * m_RowHeight + CONSTBorderWidth + CustomHeight / 4 - SizeF.Height / 2
            [Graphics].DrawString(CurrentZone.Caption, CurrentFont, TopPartBrushT, X, Y, StringFormat)
            If CurrentZone.hasGroup Then
                X = TempX * m_ColWidth + m_ColWidth / 2
                Y = TempY * m_RowHeight + CONSTBorderWidth + 3 * CustomHeight / 4 - SizeF.Height / 2
                [Graphics].DrawString(CurrentZone.GroupKey.ToString(), CurrentFont, TopPartBrushT, X, Y, StringFormat)
            End If
        Else
            CurrentFont = MinimizeFontSize(Graphics, m_FontTemplate, New Size(m_ColWidth, m_TopPartHeight - CONSTBorderWidth * 2), CurrentZone.DisplayNo)
            SizeF = [Graphics].MeasureString(CurrentZone.DisplayNo, CurrentFont)
            ' With no group key, a regulation zone gets its number centred. Otherwise the number
            ' sits at one third of the width, and the group key, or M for other zone types, at two
            ' thirds.
            If CurrentZone.GroupKey = "" And CurrentZone.ZoneTyp = SellatorBase.eZoneTyp.ztRegulation Then
                X = TempX * m_ColWidth + m_ColWidth / 2
                ' The font's point size stands in for its pixel height when centring the text in
                ' the band.
                Y = TempY * m_RowHeight + m_TopPartHeight / 2 - CurrentFont.Size / 2
                [Graphics].DrawString(CurrentZone.DisplayNo.ToString(), CurrentFont, TopPartBrushT, X, Y, StringFormat)
            Else
                X = TempX * m_ColWidth + m_ColWidth / 3
                Y = TempY * m_RowHeight + m_TopPartHeight / 2 - CurrentFont.Size / 2
                [Graphics].DrawString(CurrentZone.DisplayNo.ToString(), CurrentFont, TopPartBrushT, X, Y, StringFormat)
                X = TempX * m_ColWidth + m_ColWidth / 3 * 2
                Y = TempY * m_RowHeight + m_TopPartHeight / 2 - CurrentFont.Size / 2
                [Graphics].DrawString(IIf(CurrentZone.ZoneTyp = SellatorBase.eZoneTyp.ztRegulation, CurrentZone.GroupKey.ToString(), "M"), CurrentFont, TopPartBrushT, X, Y, StringFormat)
            End If
        End If

        ' The caption font is released before the value font is fitted; the template is never
        ' disposed here.
        If CurrentFont IsNot m_FontTemplate Then CurrentFont.Dispose()
        ' All value texts share the size that fits the three-character string AAA, so temperatures
        ' across the grid keep one size.
        CurrentFont = MinimizeFontSize(Graphics, m_FontTemplate, New Size(m_ColWidth, m_TopPartHeight - CONSTBorderWidth * 2), "AAA")
        SizeF = [Graphics].MeasureString("AAA", CurrentFont)
        If (CurrentZone.isActiv) Then
            ' When the rate bar is shown, the text moves 10 pixels right, the width of the bar at
            ' the left of the value area.
            X = (TempX * m_ColWidth + m_ColWidth / 2 + IIf(m_ShowRateLevelBar, 10, 0))
            Y = TempY * m_RowHeight + m_TopPartHeight + m_TopPartHeight / 2 - CurrentFont.Size / 2 + CONSTBorderWidth
            If Not CurrentZone.hasSensorError Then
                If CurrentZone.isAdaptionInProcess(False) Then
                    ' The toggle makes the adaption marker alternate with the actual value on
                    ' successive SystemBeat calls.
                    If m_SystemBeatToggle Then
                        [Graphics].DrawString("ADA", CurrentFont, ValueTextBrush, X, Y, StringFormat)
                    Else
                        ' The ##0 format shows at least one digit and no decimals, rounding the
                        ' value, so 231.6 shows as 232.
                        [Graphics].DrawString(CurrentZone.TempActualValueDisplay.ToString("##0"), CurrentFont, ValueTextBrush, X, Y, StringFormat)
                    End If
                Else
                    [Graphics].DrawString(CurrentZone.TempActualValueDisplay.ToString("##0"), CurrentFont, ValueTextBrush, X, Y, StringFormat)
                End If
            Else
                ' With a sensor error, the actual value is replaced by a language text: one for a
                ' sensor break and another for every other sensor state.
                If CurrentZone.SensorState = SellatorBase.eSensorState.seSensorBreak Then
                    [Graphics].DrawString(clsMain.Base.Language.GetSensor_FB, CurrentFont, ValueTextBrush, X, Y, StringFormat)
                Else
                    [Graphics].DrawString(clsMain.Base.Language.GetSensor_POL, CurrentFont, ValueTextBrush, X, Y, StringFormat)
                End If

            End If
            X = (TempX * m_ColWidth + m_ColWidth / 2 + IIf(m_ShowRateLevelBar, 10, 0))
            Dim CustomHeight As Integer = (2 * m_TopPartHeight - CONSTBorderWidth * 2)
            ' The second line is centred, by font size, three quarters of the way down a band of 2
            ' x m_TopPartHeight less two borders, counted from the bottom of the caption band.
            Y = TempY * m_RowHeight + m_TopPartHeight + 3 * CustomHeight / 4 - CurrentFont.Size / 2
            If CurrentZone.hasParallelZone Then
                If CurrentZone.ParallelZoneRateLevelDelta = 0 Then
                    [Graphics].DrawString("P" & CurrentZone.ParallelZoneNo.ToString(), CurrentFont, ValueTextBrush, X, Y, StringFormat)
                Else
                    ' The delta format forces a sign, so ParallelZoneNo 3 reads P3 +5% with delta
                    ' 5 and P3 -12% with delta -12. This longer text is nudged 10 pixels further
                    ' right.
                    X += 10
                    Dim ParallelZoneAnzeige As String = "P" & CurrentZone.ParallelZoneNo.ToString() & " " & CurrentZone.ParallelZoneRateLevelDelta.ToString("+#0;-#0") & "%"
                    [Graphics].DrawString(ParallelZoneAnzeige, CurrentFont, ValueTextBrush, X, Y, StringFormat)
                End If
            Else
                ' Without a parallel zone, manual adjuster mode replaces the set point with a
                ' language text.
                If CurrentZone.isAdjusterModeManual Then
                    [Graphics].DrawString(clsMain.Base.Language.GetSensor_STL, CurrentFont, ValueTextBrush, X, Y, StringFormat)
                Else
                    [Graphics].DrawString(CurrentZone.TempSetPointDisplay.ToString("##0"), CurrentFont, ValueTextBrush, X, Y, StringFormat)
                End If
            End If
            If m_ShowRateLevelBar And CurrentZone.ZoneTyp = SellatorBase.eZoneTyp.ztRegulation Then
                Dim TempX1 As Integer = (TempX * m_ColWidth + CONSTBorderWidth) + 2
                Dim TempY1 As Integer = (TempY * m_RowHeight + m_TopPartHeight + CONSTBorderWidth) + 2
                Dim TempHeight As Integer = (2 * m_TopPartHeight - CONSTBorderWidth * 2) - 2
                R = New Rectangle(TempX1, TempY1, 10, TempHeight)
                [Graphics].FillRectangle(LevelBarBrush, R)
                ' The / makes TempHeight / 100 a fraction, so RateLevelActual acts as a
                ' percentage: a 50 pixel bar at 40 gives 0.5 x 40 = 20 filled pixels.
                Dim tempValue As Integer = TempHeight / 100 * CurrentZone.RateLevelActual
                ' The fill is anchored at the bottom, so in that example it starts 30 pixels below
                ' the top of the bar.
                Dim tempY2 As Integer = TempY1 + (TempHeight - tempValue)
                R = New Rectangle(TempX1, tempY2, 10, tempValue)
                [Graphics].FillRectangle(RateLevelBrush, R)
            End If
        Else
            If CurrentFont IsNot m_FontTemplate Then CurrentFont.Dispose()
            ' An inactive zone shows only OFF in its value area, in a font fitted to that word.
            CurrentFont = MinimizeFontSize(Graphics, m_FontTemplate, New Size(m_ColWidth, m_TopPartHeight - CONSTBorderWidth * 2), "OFF")
            X = TempX * m_ColWidth + m_ColWidth / 2
            Y = TempY * m_RowHeight + m_TopPartHeight + m_TopPartHeight - CurrentFont.Size
            [Graphics].DrawString("OFF", CurrentFont, ValueTextBrush, X, Y, StringFormat)
        End If
        ' The fitted font and the drawing tools of this zone are released; the template stays.
        If CurrentFont IsNot m_FontTemplate Then CurrentFont.Dispose()
        For Each Item As IDisposable In New IDisposable() {M_Pen, StringFormat, BackGroundBrush, TopPartBrush, TopPartBrush2, TopPartBrush2w, TopPartBrushT, ValueBrush, ValueTextBrush, LevelBarBrush, RateLevelBrush, PrimBrush}
            Item.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Draws a tile with the same grid placement and colour bands as PaintZoneDynamic, but always
    ''' in the template font with no fitting. It also adds fixed pixel offsets for boxes above bt96.
    ''' The red value area here ignores current warnings, the caption band never shows Caption, and
    ''' the rate bar depends only on the box size, not on zone type.
    ''' </summary>
    Private Sub PaintZone(ByVal CurrentZone As Zone, ByVal [Graphics] As Graphics)
        Dim R As Rectangle
        Dim X As Integer = 0, Y As Integer = 0
        Dim TempY As Integer = 0, TempX As Integer = 0

        Dim M_Pen As New Pen(Color.Gray, 2)
        Dim StringFormat As New StringFormat
        StringFormat.Alignment = StringAlignment.Center

        Dim BackGroundBrush As New SolidBrush([Color].DarkGray)
        Dim TopPartBrush As New SolidBrush(System.Drawing.Color.FromArgb(31, 70, 125))
        Dim TopPartBrush2 As New SolidBrush(System.Drawing.Color.Yellow)
        Dim TopPartBrush2w As New SolidBrush([Color].Red)
        Dim TopPartBrushT As New SolidBrush([Color].White)
        Dim ValueBrush As New SolidBrush([Color].LightCyan)
        Dim ValueTextBrush As New SolidBrush([Color].Black)

        Dim LevelBarBrush As New SolidBrush(System.Drawing.Color.DarkGray)
        Dim RateLevelBrush As New SolidBrush(System.Drawing.Color.DarkBlue)
        Dim PrimBrush As New SolidBrush(System.Drawing.Color.LightBlue)

        TempX = CurrentZone.No Mod m_Columns
        TempY = 0
        If TempX = 0 Then
            TempX = m_Columns
            TempY = CurrentZone.No / m_Columns
        Else
            TempY = ((CurrentZone.No - TempX) / m_Columns) + 1
        End If
        TempY -= 1
        TempX -= 1

        R = New Rectangle(TempX * m_ColWidth, TempY * m_RowHeight, m_ColWidth, m_RowHeight)
        [Graphics].FillRectangle(BackGroundBrush, R)
        R = New Rectangle(TempX * m_ColWidth + CONSTBorderWidth, TempY * m_RowHeight + CONSTBorderWidth, m_ColWidth - CONSTBorderWidth * 2, m_TopPartHeight - CONSTBorderWidth)
        [Graphics].FillRectangle(TopPartBrush, R)

        R = New Rectangle(TempX * m_ColWidth + CONSTBorderWidth, TempY * m_RowHeight + m_TopPartHeight + CONSTBorderWidth, m_ColWidth - CONSTBorderWidth * 2, 2 * m_TopPartHeight - CONSTBorderWidth * 2)
        If (CurrentZone.isTempWarning Or CurrentZone.isAdaptionInProcess(False)) And CurrentZone.isActiv Then
            Graphics.FillRectangle(TopPartBrush2w, R)
        ElseIf CurrentZone.ZoneTyp = SellatorBase.eZoneTyp.ztRegulation Then
            Graphics.FillRectangle(TopPartBrush2, R)
        Else
            Graphics.FillRectangle(PrimBrush, R)
        End If

        If CurrentZone.GroupKey = "" And CurrentZone.ZoneTyp = SellatorBase.eZoneTyp.ztRegulation Then
            X = TempX * m_ColWidth + m_ColWidth / 2
            Y = TempY * m_RowHeight + m_TopPartHeight / 2 - m_FontTemplate.Size / 2
            ' For boxes above bt96, each caption text moves up one pixel; further down, the actual
            ' value moves down 5 and the second line up 2.
            If m_BoxType > eBoxType.bt96 Then Y -= 1
            [Graphics].DrawString(CurrentZone.DisplayNo.ToString(), m_FontTemplate, TopPartBrushT, X, Y, StringFormat)
        Else
            X = TempX * m_ColWidth + m_ColWidth / 3
            Y = TempY * m_RowHeight + m_TopPartHeight / 2 - m_FontTemplate.Size / 2
            If m_BoxType > eBoxType.bt96 Then Y -= 1
            [Graphics].DrawString(CurrentZone.DisplayNo.ToString(), m_FontTemplate, TopPartBrushT, X, Y, StringFormat)
            X = TempX * m_ColWidth + m_ColWidth / 3 * 2
            Y = TempY * m_RowHeight + m_TopPartHeight / 2 - m_FontTemplate.Size / 2
            If m_BoxType > eBoxType.bt96 Then Y -= 1
            [Graphics].DrawString(IIf(CurrentZone.ZoneTyp = SellatorBase.eZoneTyp.ztRegulation, CurrentZone.GroupKey.ToString(), "M"), m_FontTemplate, TopPartBrushT, X, Y, StringFormat)
        End If

        If (CurrentZone.isActiv) Then
            X = TempX * m_ColWidth + m_ColWidth / 2
            ' The actual value sits two font sizes above the bottom of the value area's first
            ' band.
            Y = TempY * m_RowHeight + m_TopPartHeight + m_TopPartHeight - m_FontTemplate.Size * 2
            If m_BoxType > eBoxType.bt96 Then Y += 5

            If Not CurrentZone.hasSensorError Then
                If CurrentZone.isAdaptionInProcess(False) Then
                    If m_SystemBeatToggle Then
                        [Graphics].DrawString("ADA", m_FontTemplate, ValueTextBrush, X, Y, StringFormat)
                    Else
                        [Graphics].DrawString(CurrentZone.TempActualValueDisplay.ToString("##0"), m_FontTemplate, ValueTextBrush, X, Y, StringFormat)
                    End If
                Else
                    [Graphics].DrawString(CurrentZone.TempActualValueDisplay.ToString("##0"), m_FontTemplate, ValueTextBrush, X, Y, StringFormat)
                End If
            Else
                If CurrentZone.SensorState = SellatorBase.eSensorState.seSensorBreak Then
                    [Graphics].DrawString(clsMain.Base.Language.GetSensor_FB, m_FontTemplate, ValueTextBrush, X, Y, StringFormat)
                Else
                    [Graphics].DrawString(clsMain.Base.Language.GetSensor_POL, m_FontTemplate, ValueTextBrush, X, Y, StringFormat)
                End If
            End If

            X = TempX * m_ColWidth + m_ColWidth / 2
            Y = TempY * m_RowHeight + m_TopPartHeight + m_TopPartHeight
            If m_BoxType > eBoxType.bt96 Then Y -= 2
            If CurrentZone.hasParallelZone Then
                If CurrentZone.ParallelZoneRateLevelDelta = 0 Then
                    [Graphics].DrawString("P" & CurrentZone.ParallelZoneNo.ToString(), m_FontTemplate, ValueTextBrush, X, Y, StringFormat)
                Else
                    X += 10
                    Dim ParallelZoneAnzeige As String = "P" & CurrentZone.ParallelZoneNo.ToString() & " " & CurrentZone.ParallelZoneRateLevelDelta.ToString("+#0;-#0") & "%"
                    [Graphics].DrawString(ParallelZoneAnzeige, m_FontTemplate, ValueTextBrush, X, Y, StringFormat)
                End If
            Else
                If CurrentZone.isAdjusterModeManual Then
                    [Graphics].DrawString(clsMain.Base.Language.GetSensor_STL, m_FontTemplate, ValueTextBrush, X, Y, StringFormat)
                Else
                    [Graphics].DrawString(CurrentZone.TempSetPointDisplay.ToString("##0"), m_FontTemplate, ValueTextBrush, X, Y, StringFormat)
                End If
            End If

            'BOX: Abbildung der ratebars
            If m_BoxType <= eBoxType.bt96 Then
                Dim TempX1 As Integer = (TempX * m_ColWidth + CONSTBorderWidth) + 2
                Dim TempY1 As Integer = (TempY * m_RowHeight + m_TopPartHeight + CONSTBorderWidth) + 2
                Dim TempHeight As Integer = (2 * m_TopPartHeight - CONSTBorderWidth * 2) - 2
                R = New Rectangle(TempX1, TempY1, 10, TempHeight)
                [Graphics].FillRectangle(LevelBarBrush, R)
                Dim tempValue As Integer = TempHeight / 100 * CurrentZone.RateLevelActual
                Dim tempY2 As Integer = TempY1 + (TempHeight - tempValue)
                R = New Rectangle(TempX1, tempY2, 10, tempValue)
                [Graphics].FillRectangle(RateLevelBrush, R)
            End If
        Else
            X = TempX * m_ColWidth + m_ColWidth / 2
            Y = TempY * m_RowHeight + m_TopPartHeight + m_TopPartHeight - m_FontTemplate.Size
            [Graphics].DrawString("OFF", m_FontTemplate, ValueTextBrush, X, Y, StringFormat)
        End If
    End Sub

    ''' <summary>
    ''' Finds the 1-based column and row under the pointer from the cell size of the last paint. The
    ''' bounds are inclusive, so a pixel on a shared edge goes to the lower-numbered cell. Pixels to
    ''' the right of or below the grid match no cell and raise nothing.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)

        Dim TempCol As Integer = -1
        Dim TempRow As Integer = -1

        For i As Integer = 0 To m_Columns - 1
            If e.X >= i * m_ColWidth And e.X <= i * m_ColWidth + m_ColWidth Then
                TempCol = i + 1
                Exit For
            End If
        Next

        For i As Integer = 0 To m_Rows - 1
            If e.Y >= i * m_RowHeight And e.Y <= i * m_RowHeight + m_RowHeight Then
                TempRow = i + 1
                Exit For
            End If
        Next

        If TempCol <> -1 And TempRow <> -1 Then
            ' The position counts row by row like Zone.No: with 8 columns, row 2 column 3 gives
            ' 11. The event then receives Zones(10), the list element at that position, and the
            ' only limit checked is the zone count.
            Dim PosX As Integer = (TempRow - 1) * m_Columns + TempCol
            If m_Tool IsNot Nothing AndAlso PosX <= m_Tool.Zones.Count Then
                RaiseEvent ZoneClick(m_Tool.Zones(PosX - 1))
            End If
        End If

        MyBase.OnMouseUp(e)
    End Sub

    ''' <summary>
    ''' Each call flips the toggle and queues a repaint, so calling it at a steady rate makes the
    ''' adaption markers blink.
    ''' </summary>
    Public Sub SystemBeat()
        m_SystemBeatToggle = Not m_SystemBeatToggle
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' The grid is not recomputed here; InitValues picks up the new box type on the repaint that
    ''' Invalidate queues.
    ''' </summary>
    Public Sub SetTool(ByVal T As Tool, ByVal BoxType As eBoxType)
        m_Tool = T
        m_BoxType = BoxType
        Invalidate()
    End Sub

    Public ReadOnly Property Tool() As Tool
        Get
            Return m_Tool
        End Get
    End Property

    ''' <summary>
    ''' Invalidating first and then calling the base Refresh repaints the whole control immediately
    ''' instead of waiting for the next paint message.
    ''' </summary>
    Public Overrides Sub Refresh()
        Me.Invalidate()
        MyBase.Refresh()
    End Sub

End Class
