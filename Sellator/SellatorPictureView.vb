''' <summary>
''' Shows picture PictureNumber (1 to 10) of a mould with the markers of the zones placed on it
''' (Zone.ZonePictureLocation, in percent of the picture). The two corner fields at the bottom
''' page through the pictures. In ViewEdit a touch on a marker selects that zone and the next
''' touch elsewhere moves it there.
''' </summary>
Public Class SellatorPictureView
    Inherits Control

    ''' <summary>
    ''' ViewOnly allows only paging; ViewEdit also lets OnMouseUp select a marker and move it.
    ''' </summary>
    Public Enum eEditMode
        ViewOnly
        ViewEdit
    End Enum

    ''' <summary>
    ''' Raised by the PictureNumber setter only when the clamped value differs from the current one.
    ''' </summary>
    Public Event PictureChanged()

    ''' <summary>
    ''' Side in pixels of the square paging fields in the bottom corners; OnMouseUp hit-tests them
    ''' and OnPaint draws them with this same value.
    ''' </summary>
    Private Const CONSTPageFieldSize As Integer = 40
    Private Const CONSTMarkerWidth As Integer = 70
    Private Const CONSTMarkerHeight As Integer = 22

    Private m_Tool As Tool
    Private m_EditMode As eEditMode = eEditMode.ViewOnly
    Private m_PictureNumber As Integer = 1
    Private m_SelectedZone As Zone
    ''' <summary>
    ''' Cached bitmap for m_ImageFile; GetImage compares file names to decide whether to reload it,
    ''' and Dispose releases it.
    ''' </summary>
    Private m_Image As Image
    Private m_ImageFile As String = ""

    Public Sub New()
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        Me.BackColor = Color.White
        Me.Font = New Font("Arial", 9.0!, FontStyle.Bold)
        ' It fills the frame it is put in, so it follows that frame to the screen's size.
        Me.Dock = DockStyle.Fill
    End Sub

    Public Property EditMode As eEditMode
        Get
            Return m_EditMode
        End Get
        Set(ByVal value As eEditMode)
            m_EditMode = value
            ' A pending selection is dropped so a marker chosen under the old mode cannot be moved
            ' later.
            m_SelectedZone = Nothing
            Invalidate()
        End Set
    End Property

    Public Sub SetTool(ByVal t As Tool)
        m_Tool = t
        m_SelectedZone = Nothing
        Invalidate()
    End Sub

    Public Property PictureNumber As Integer
        Get
            Return m_PictureNumber
        End Get
        Set(ByVal value As Integer)
            ' Example: paging back from picture 1 asks for 0, which is clamped to 1, equals the
            ' current number, and so raises no event and keeps the selection.
            If value < 1 Then value = 1
            If value > 10 Then value = 10
            If value <> m_PictureNumber Then
                m_PictureNumber = value
                m_SelectedZone = Nothing
                Invalidate()
                RaiseEvent PictureChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The marker of a zone is centred on its location.
    ''' </summary>
    Private Function MarkerRect(ByVal ZoneItem As Zone) As Rectangle
        Dim Location As Zone.ZonePictureLocation = ZoneItem.GetPictureLocation(m_PictureNumber)
        ' Example: Width 400 and WidthPercent 25 give x 100, so the marker spans 65 to 135; Height
        ' 300 and HeightPercent 50 give y 150 and a top of 139.
        Dim x As Integer = CInt(Me.Width * Location.WidthPercent / 100)
        Dim y As Integer = CInt(Me.Height * Location.HeightPercent / 100)
        Return New Rectangle(x - CONSTMarkerWidth \ 2, y - CONSTMarkerHeight \ 2, CONSTMarkerWidth, CONSTMarkerHeight)
    End Function

    ''' <summary>
    ''' The picture is loaded again only when the tool names another file.
    ''' </summary>
    Private Function GetImage() As Image
        Dim FileName As String = ""
        If m_Tool IsNot Nothing Then FileName = m_Tool(m_PictureNumber)
        ' An unchanged name returns the cache as it is, so a missing or unreadable file stays
        ' Nothing and is not retried until the tool names another file.
        If FileName <> m_ImageFile Then
            If m_Image IsNot Nothing Then m_Image.Dispose()
            m_Image = Nothing
            m_ImageFile = FileName
            If FileName <> "" AndAlso IO.File.Exists(FileName) Then
                Try
                    ' Loaded through a copy so that the file is not kept open.
                    Using Source As New Bitmap(FileName)
                        m_Image = New Bitmap(Source)
                    End Using
                Catch ex As Exception
                    m_Image = Nothing
                End Try
            End If
        End If
        Return m_Image
    End Function

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' The paging corners are tested first and exit, so a touch there never selects or moves a
        ' zone, even in ViewEdit.
        If e.Y >= Me.Height - CONSTPageFieldSize Then
            If e.X <= CONSTPageFieldSize Then
                PictureNumber = m_PictureNumber - 1
                Exit Sub
            ElseIf e.X >= Me.Width - CONSTPageFieldSize Then
                PictureNumber = m_PictureNumber + 1
                Exit Sub
            End If
        End If
        If m_EditMode <> eEditMode.ViewEdit Or m_Tool Is Nothing Then Exit Sub
        If Not m_Tool.isPictureDefined(m_PictureNumber) Then Exit Sub

        ' The first zone in list order whose marker contains the touch is selected; touching a
        ' marker always selects rather than moves, even with another zone selected.
        For Each ZoneItem As Zone In m_Tool.Zones
            If ZoneItem.GetPictureLocation(m_PictureNumber).islocated AndAlso MarkerRect(ZoneItem).Contains(e.Location) Then
                m_SelectedZone = ZoneItem
                Invalidate()
                Exit Sub
            End If
        Next
        If m_SelectedZone IsNot Nothing Then
            ' 0/0 means "not placed", so a placed zone keeps at least 1 percent.
            Dim Location As Zone.ZonePictureLocation = m_SelectedZone.GetPictureLocation(m_PictureNumber)
            ' Example: Width 400 and a touch at X 200 give 50 percent; X 0 gives 0, raised to 1.
            ' Math.Max(Width, 1) keeps a zero-width control from dividing by zero.
            Location.WidthPercent = Math.Min(Math.Max(CInt(e.X * 100 / Math.Max(Me.Width, 1)), 1), 100)
            Location.HeightPercent = Math.Min(Math.Max(CInt(e.Y * 100 / Math.Max(Me.Height, 1)), 1), 100)
            m_SelectedZone = Nothing
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.Clear(Me.BackColor)
        Dim Picture As Image = GetImage()
        If Picture IsNot Nothing Then
            ' The picture is stretched over the whole control, matching the percent coordinates
            ' that MarkerRect and OnMouseUp use.
            g.DrawImage(Picture, 0, 0, Me.Width, Me.Height)
        Else
            TextRenderer.DrawText(g, SellatorForm.GetText("PictureNotDefined", "No picture defined"), Me.Font, Me.ClientRectangle, Color.Gray, _
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End If

        ' Markers are drawn under the same isPictureDefined condition that OnMouseUp needs before
        ' editing.
        If m_Tool IsNot Nothing AndAlso m_Tool.isPictureDefined(m_PictureNumber) Then
            For Each ZoneItem As Zone In m_Tool.Zones
                If ZoneItem.GetPictureLocation(m_PictureNumber).islocated Then
                    Dim r As Rectangle = MarkerRect(ZoneItem)
                    ' The selected zone is orange, all others yellow.
                    g.FillRectangle(If(ZoneItem Is m_SelectedZone, Brushes.Orange, Brushes.Yellow), r)
                    g.DrawRectangle(Pens.Black, r)
                    TextRenderer.DrawText(g, ZoneItem.Caption, Me.Font, r, Color.Black, _
                                          TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
                End If
            Next
        End If

        ' Picture number and the two paging fields.
        Dim Bottom As Integer = Me.Height - CONSTPageFieldSize
        ' The paging fields are painted after the markers, so they cover any marker lying in a
        ' bottom corner.
        g.FillRectangle(Brushes.SteelBlue, 0, Bottom, CONSTPageFieldSize, CONSTPageFieldSize)
        g.FillRectangle(Brushes.SteelBlue, Me.Width - CONSTPageFieldSize, Bottom, CONSTPageFieldSize, CONSTPageFieldSize)
        TextRenderer.DrawText(g, "<", Me.Font, New Rectangle(0, Bottom, CONSTPageFieldSize, CONSTPageFieldSize), Color.White, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        TextRenderer.DrawText(g, ">", Me.Font, New Rectangle(Me.Width - CONSTPageFieldSize, Bottom, CONSTPageFieldSize, CONSTPageFieldSize), Color.White, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        ' The middle text shows the current number out of the fixed maximum of 10 that the
        ' PictureNumber setter clamps to.
        TextRenderer.DrawText(g, m_PictureNumber.ToString & " / 10", Me.Font, New Rectangle(CONSTPageFieldSize, Bottom, Me.Width - 2 * CONSTPageFieldSize, CONSTPageFieldSize), Color.Black, _
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        MyBase.OnPaint(e)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso m_Image IsNot Nothing Then
            m_Image.Dispose()
            m_Image = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
