' A modal dialog for one tool's picture: the user defines or deletes the current picture and
' toggles each zone's location on it. ShowPictureDialog must store the tool before ShowDialog,
' because Load reads it to create as many zone buttons as fit vertically. The scrollbar pages
' these buttons through the zone list, and DefineButtons rewrites their captions, tags and states
' whenever the scroll position or picture changes. HandleActions serves the define button and
' every zone button, telling them apart by control name.
Imports Sellator.SellatorBase
Public Class frmPictureDialog

#Region "Declarations and Initialization"


    Private m_Tool As Tool
    ''' <summary>
    ''' Count of created zone buttons; they are named BtnZone_1 up to this number, which
    ''' DefineButtons relies on when looking them up.
    ''' </summary>
    Private m_VisibleButtons As Integer

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub
#End Region

#Region "Public Methods"
    Public Function ShowPictureDialog(ByVal Tool As Tool) As DialogResult

        m_Tool = Tool
        Base.Language.TranslateForm(Me)
        ShowDialog()
        ' The result of ShowDialog is discarded; OK is returned however the form was closed.
        Return DialogResult.OK
    End Function

#End Region

#Region "Private Methods"
    Private Sub frmPictureDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        With PictureView
            .EditMode = SellatorPictureView.eEditMode.ViewEdit
            .SetTool(m_Tool)
        End With
        AddHandler BtnPictureDefine.Click, AddressOf HandleActions

        Dim Top As Integer = ScrollBarZoneButtons.Top
        ' One tenth of the button height, rounded to an Integer, e.g. 50 gives 5.
        Dim Space As Integer = BtnPictureDefine.Height / 10
        Dim Button As SellatorButton
        For Each ZoneItem As Zone In m_Tool.Zones
            m_VisibleButtons += 1
            Button = New SellatorButton
            Button.Name = "BtnZone_" & m_VisibleButtons.ToString
            Button.ButtonType = SellatorButton.eButtonType.btBigEmpty
            Button.Left = BtnPictureDefine.Left
            Button.Top = Top
            Button.Size = BtnPictureDefine.Size
            Button.Visible = True
            Top += BtnPictureDefine.Height + Space
            Me.Controls.Add(Button)
            AddHandler Button.Click, AddressOf HandleActions
            ' Checked after adding, so at least one button exists whenever the tool has a zone.
            ' With height 50, space 5, form height 400 and start 10, the seventh button ends at
            ' 390 and the loop then stops.
            If Top + BtnPictureDefine.Height > Me.Height - Space Then
                Exit For
            End If
        Next

        With ScrollBarZoneButtons
            If m_VisibleButtons >= m_Tool.Zones.Count Then
                .Minimum = 1
                .Maximum = 1
                .Value = 1
                .Enabled = False
            Else
                .Minimum = 1
                ' With LargeChange 1 the highest reachable Value equals Maximum; 10 zones and 7
                ' buttons give Maximum 4, and Value 4 shows zones 4 to 10.
                .Maximum = m_Tool.Zones.Count - m_VisibleButtons + 1
                .SmallChange = 1
                .LargeChange = 1
                .Value = 1
                .Enabled = True
            End If
        End With
        DefineButtons()
    End Sub

    Private Sub DefineButtons()
        With BtnPictureDefine
            If m_Tool.isPictureDefined(PictureView.PictureNumber) Then
                .Checked = True
            Else
                .Checked = False
            End If
        End With
        ' Maps scroll value to zone numbers: with Value 3 and 7 buttons, zones 3 to 9 go to
        ' BtnZone_1 to BtnZone_7.
        For ButtonNumber As Integer = ScrollBarZoneButtons.Value To ScrollBarZoneButtons.Value + m_VisibleButtons - 1
            Dim ControlCounter As Integer = (ButtonNumber - ScrollBarZoneButtons.Value) + 1
            If ControlCounter > m_VisibleButtons Then
                Exit For
            Else
                Dim ZoneItem As Zone = m_Tool.GetZoneByNo(ButtonNumber)
                With CType(Me.Controls("BtnZone_" & ControlCounter.ToString), SellatorButton)
                    .Text = "Zone " & ZoneItem.Caption
                    ' The Tag carries the zone so a click acts on the zone currently shown, not
                    ' the button's original one.
                    .Tag = ZoneItem
                    ' A zone can only be toggled when it is active and the current picture is
                    ' defined.
                    .Enabled = ZoneItem.isActiv And m_Tool.isPictureDefined(PictureView.PictureNumber)
                    If ZoneItem.GetPictureLocation(PictureView.PictureNumber).islocated Then
                        .Checked = True
                    Else
                        .Checked = False
                    End If
                End With
            End If
        Next
    End Sub

    Private Sub HandleActions(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim SenderButton As SellatorButton
        Dim ButtonNumber As Integer
        Dim PictureLocation As Zone.ZonePictureLocation
        SenderButton = CType(sender, SellatorButton)
        'Wenn Bestätigung und isSelected (Message)
        If SenderButton.Name.ToUpper = "BTNPICTUREDEFINE" Then
            ' A checked define button means the picture exists, so a click asks for deletion
            ' before calling DefinePicture.
            If BtnPictureDefine.Checked Then
                Dim msg As New frmMessageBox
                If msg.ShowMessageBox("Bild Definition", "Bild löschen?", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                    btnEnter.Text = "Enter"
                    m_Tool.DefinePicture("", PictureView.PictureNumber)
                    PictureView.Invalidate()
                    Me.DefineButtons()
                End If
            Else
                Dim bilddialog As New frmSelectImage
                Dim filename As String
                filename = bilddialog.ShowSelectImageDialog
                ' Only a non-empty file name reaches DefinePicture, and the Enter caption changes
                ' only when it reports success.
                If filename <> "" Then
                    If m_Tool.DefinePicture(filename, PictureView.PictureNumber) Then btnEnter.Text = "Enter"
                    PictureView.Invalidate()
                    Me.DefineButtons()
                End If
            End If
        Else
            ButtonNumber = SenderButton.Name.Split("_")(1)
            PictureLocation = CType(SenderButton.Tag, Zone).GetPictureLocation(PictureView.PictureNumber)
            btnEnter.Text = "Enter"
            'If Location Defined
            If PictureLocation.islocated Then
                PictureLocation.SetisLocated(False, 50)
                CType(sender, SellatorButton).Checked = False
            Else
                ' Starting from 50, new locations get 50, 48, 52, 46, 54 and so on, alternating
                ' around the value; after step 15 it wraps to 0, but the percent is not reset, so
                ' a full cycle of sixteen lowers it by 16.
                m_LocationOffSetStep += 1
                If m_LocationOffSetStep > 15 Then m_LocationOffSetStep = 0
                If m_LocationOffSetStep Mod 2 = 0 Then
                    m_NewLocationPercent += m_LocationOffSetStep * 2
                Else
                    m_NewLocationPercent -= m_LocationOffSetStep * 2
                End If
                PictureLocation.SetisLocated(True, m_NewLocationPercent)
                CType(sender, SellatorButton).Checked = True
            End If
            PictureView.Invalidate()
        End If
    End Sub

    Private Sub btnEnter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEnter.Click
        Me.Close()
    End Sub

    Private Sub PictureView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureView.Click

    End Sub
    Private Sub PictureView_PictureChanged() Handles PictureView.PictureChanged
        ' A new picture returns to the first page of zones and restarts the offset sequence, while
        ' the percent keeps its value.
        ScrollBarZoneButtons.Value = 1
        DefineButtons()
        'Bei neuem Bild
        m_LocationOffSetStep = -1
    End Sub

    Private Sub ScrollBarZoneButtons_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles ScrollBarZoneButtons.Scroll
        DefineButtons()
    End Sub
#End Region

    ''' <summary>
    ''' Starts at -1 so the first increment yields step 0, which leaves the percent unchanged.
    ''' </summary>
    Dim m_LocationOffSetStep As Integer = -1
    Dim m_NewLocationPercent As Integer = 50

End Class
