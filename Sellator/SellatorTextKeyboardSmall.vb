''' <summary>
''' Draws a single scaled search keyboard picture and turns mouse releases into edits of a text
''' value, raising ValueChanged on each change. OnMouseUp first divides the touch point by
''' GlobalScale. GetKeyIndex then maps it to a row and to a 43-pixel column using the offset of that
''' row. The column selects an entry from the comma-separated rows that DefinePossibleCharacters
''' builds for the language. There is no shift state: letters are upper case only, and the bottom
''' row types spaces.
''' </summary>
Public Class SellatorTextKeyboardSmall

    Public Event ValueChanged(ByVal NewValue As String)
    Public Event ExtendedKeyPressed(ByVal Key As eExtendedKey)
    Private m_PicPart1 As Image = My.Resources.KeyBoardToolSearch
    ''' <summary>
    ''' Top offset of row 0 in unscaled picture pixels.
    ''' </summary>
    Private m_YPosOffset As Integer = 3
    ''' <summary>
    ''' Per-row left offsets in unscaled picture pixels, as the touch point is converted to.
    ''' </summary>
    Private m_XPosOffset() As Integer = New Integer() {35, 13, 35, 55, 13}

    ''' <summary>
    ''' Five rows; BLANK is the command word for a space, and every other entry is typed as written.
    ''' </summary>
    Private m_Keys() As String
    Private m_Value As String

    Public Enum eExtendedKey
        skExit = 0
        skEnter = 1
    End Enum

    Public Property Value() As String
        Get
            Return m_Value
        End Get
        Set(ByVal Value As String)
            m_Value = Value
            ' Only clearing the value repaints, and setting it raises no ValueChanged.
            If m_Value = "" Then
                Invalidate()
            End If
        End Set
    End Property

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' is not called
    End Sub

    Private Function GetKeyIndex(ByVal XorY As Integer, ByVal TOPorLEFTOffset As Integer) As Integer
        Dim Index As Integer = 0
        ' Cells are 43 pixels wide with both bounds inclusive. For example, X 300 at scale 1 on
        ' row 1 (offset 13) gives 287, which is column 6, 'U' in the default layout.
        For Counter As Integer = 0 To 15
            Dim x As Integer = Counter * 43
            If XorY - TOPorLEFTOffset >= x And XorY - TOPorLEFTOffset <= x + 43 Then
                Index = Counter
                Exit For
            End If
        Next
        Return Index
    End Function

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim NewValue As String = m_Value
        ' The point is unscaled here, before GetKeyIndex, so GetKeyIndex takes no scale of its
        ' own.
        e = New MouseEventArgs(e.Button, e.Clicks, CInt(e.X / clsMain.GlobalScale.Width), CInt(e.Y / clsMain.GlobalScale.Height), e.Delta)

        Try
            Dim RowIndex As Integer = GetKeyIndex(e.Y, m_YPosOffset)
            ' A row above 4 has no offset entry; the exception is caught and the touch is ignored.
            Dim ColumnIndex As Integer = GetKeyIndex(e.X, m_XPosOffset(RowIndex))

            ' Column 10 is BACK in row 0, and column 11 just past it deletes too.
            If RowIndex = 0 And (ColumnIndex = 10 Or ColumnIndex = 11) Then     'Backspace
                'Last character
                If NewValue <> "" Then
                    NewValue = NewValue.Substring(0, NewValue.Length - 1)
                End If
            Else
                Dim KeyValues() As String = m_Keys(RowIndex).Split(","c)
                Dim UBoundKeys As Integer = KeyValues.Length - 1
                ' Row 3 has only ten keys, so a touch past '#' falls outside and does nothing.
                If ColumnIndex <= UBoundKeys Then
                    'Character, that should be appended
                    Dim ColumnCharacter As String = KeyValues(ColumnIndex)

                    Select Case ColumnCharacter
                        Case "BLANK"
                            NewValue &= " "
                        Case Else
                            If ColumnCharacter <> "" Then
                                NewValue &= ColumnCharacter
                            End If
                    End Select
                End If
            End If

            ' A touch that leaves the text the same, such as backspace on an empty value, raises
            ' nothing.
            If m_Value <> NewValue Then
                m_Value = NewValue
                RaiseEvent ValueChanged(m_Value)
                Invalidate()
            End If
        Catch ex As Exception
            'Just catch any Exception..
        End Try
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        If Size.Height <> m_PicPart1.Height Or Size.Width <> m_PicPart1.Width Then
            Size = m_PicPart1.Size
        End If

        ' One picture serves every state, drawn at the origin of a control sized to it above.
        e.Graphics.DrawImage(m_PicPart1, 0, 0)
        MyBase.OnPaint(e)
    End Sub
    Private Sub DefinePossibleCharacters()
        ReDim m_Keys(4)
        Dim Picture As Image = My.Resources.KeyBoardToolSearchHighRes

        ' French selects the AZERTY picture and key rows; every other shortcut uses the default
        ' layout.
        Select Case clsMain.Base.Language.ShortCut
            Case "FR"
                m_PicPart1 = My.Resources.KeyBoardToolSearch_FR
                Picture = m_PicPart1
            Case Else
                m_PicPart1 = My.Resources.KeyBoardToolSearch
        End Select
        ' The picture drawn is scaled from the size of the language picture: the high-resolution
        ' search picture for the standard layout, the French picture itself for AZERTY.
        m_PicPart1 = New Bitmap(Picture, New Size(CInt(m_PicPart1.Width * clsMain.GlobalScale.Width), CInt(m_PicPart1.Height * clsMain.GlobalScale.Height)))

        Select Case clsMain.Base.Language.ShortCut
            Case "FR"
                m_Keys(0) = "1,2,3,4,5,6,7,8,9,0,BACK"
                m_Keys(1) = "A,Z,E,R,T,Y,U,I,O,P,/"
                m_Keys(2) = "Q,S,D,F,G,H,J,K,L,M,!"
                m_Keys(3) = "W,X,C,V,B,N,%,(,),#"
                ' Thirteen BLANK columns span the space bar, and each one adds a single space.
                m_Keys(4) = "BLANK,BLANK,BLANK,BLANK,BLANK,BLANK,BLANK,BLANK,BLANK,BLANK,BLANK,BLANK,BLANK"
            Case Else
                m_Keys(0) = "1,2,3,4,5,6,7,8,9,0,BACK"
                m_Keys(1) = "Q,W,E,R,T,Z,U,I,O,P,/"
                m_Keys(2) = "A,S,D,F,G,H,J,K,L,%,!"
                m_Keys(3) = "Y,X,C,V,B,N,M,(,),#"
                m_Keys(4) = "BLANK,BLANK,BLANK,BLANK,BLANK,BLANK,BLANK,BLANK,BLANK,BLANK,BLANK,BLANK,BLANK"
        End Select
    End Sub

    Public Sub New()
        ' Pictures and keys follow the language and scale in effect at construction, and nothing
        ' in this class rebuilds them later.
        DefinePossibleCharacters()
    End Sub
End Class
