''' <summary>
''' Draws an on-screen keyboard as one of two scaled pictures and turns mouse releases into edits of
''' a text value. OnMouseUp maps the release point to a row and a column of 60-pixel cells, using a
''' left offset for each row. It then looks the column up in comma-separated key rows that
''' DefinePossibleCharacters builds for the current language and character mode. Edits raise
''' ValueChanged, SHIFT swaps the key set and the picture, and EXIT or ENTER raise
''' ExtendedKeyPressed. Shift turns on by itself when the value is empty and turns off once the
''' value has one character.
''' </summary>
Public Class SellatorTextKeyboard
    Inherits Control

    Public Event ValueChanged(ByVal NewValue As String)
    Public Event ExtendedKeyPressed(ByVal Key As eExtendedKey)
    ''' <summary>
    ''' Starting pictures; the constructor replaces both with language-specific, scaled copies
    ''' through DefinePossibleCharacters.
    ''' </summary>
    Private m_PicPart1 As Image = My.Resources.KeyBoard_Part1
    Private m_PicPart2 As Image = My.Resources.KeyBoard_Part2

    Private m_YPosOffset As Integer = 3
    ''' <summary>
    ''' Left offset for each key row (rows 0 to 4) in unscaled picture pixels, subtracted before the
    ''' column is computed; OnMouseUp indexes it by row, so it needs one entry per key row.
    ''' </summary>
    Private m_XPosOffset() As Integer = New Integer() {40, 10, 40, 10, 10}
    ''' <summary>
    ''' Five comma-separated rows each, indexed by row and then split into columns; SHIFT, ENTER,
    ''' EXIT and COMMA are command words, and every other entry is typed as written.
    ''' </summary>
    Private m_KeysShift() As String
    Private m_KeysNoShift() As String

    Private m_Value As String
    ''' <summary>
    ''' True selects m_KeysShift and m_PicPart1.
    ''' </summary>
    Private m_IsShiftActiv As Boolean = False
    Private m_IsOnlyFileSystemCharacters As Boolean = False

    Public Enum eExtendedKey
        skExit = 0
        skEnter = 1
    End Enum

    Public Property IsOnlyFileSystemCharacters() As Boolean
        Get
            Return m_IsOnlyFileSystemCharacters
        End Get
        Set(ByVal Value As Boolean)
            ' Rebuilding swaps the pictures and key rows: in file-system mode the last key of rows
            ' 1 and 2 is an empty entry, so / ! : ? cannot be typed.
            m_IsOnlyFileSystemCharacters = Value
            DefinePossibleCharacters()
            Invalidate()
        End Set
    End Property

    Public Property Value() As String
        Get
            Return m_Value
        End Get
        Set(ByVal Value As String)
            m_Value = Value
            ' Clearing the value arms shift so the next letter is upper case; a non-empty value
            ' keeps the current shift state, and this setter raises no ValueChanged.
            If m_Value = "" Then
                m_IsShiftActiv = True
                Invalidate()
            End If
        End Set
    End Property

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' is not called
    End Sub

    Private Function GetKeyIndex(ByVal XorY As Integer, ByVal TOPorLEFTOffset As Integer, ByVal Scale As Single) As Integer
        ' Converts the scaled control coordinate back to picture pixels; for example, 100 at scale
        ' 1.5 becomes 67.
        XorY = CInt(XorY / Scale)
        Dim Index As Integer = 0
        ' Cells are 60 pixels wide and both bounds are inclusive, so an edge such as 60 goes to
        ' the lower cell; a position left of the offset or past cell 15 returns 0.
        For Counter As Integer = 0 To 15
            Dim x As Integer = Counter * 60
            If XorY - TOPorLEFTOffset >= x And XorY - TOPorLEFTOffset <= x + 60 Then
                Index = Counter
                Exit For
            End If
        Next
        Return Index
    End Function

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim NewValue As String = m_Value

        Try
            ' The row comes first because its offset sets where columns begin. Example at scale
            ' 1.5: Y 100 becomes 67, then 64 after the offset, which is row 1; X 700 becomes 467,
            ' then 457 after the row 1 offset of 10, which is column 7, 'i' without shift.
            Dim RowIndex As Integer = GetKeyIndex(e.Y, m_YPosOffset, clsMain.GlobalScale.Height)
            ' A row index above 4 has no offset entry; the exception is caught below and the touch
            ' changes nothing.
            Dim ColumnIndex As Integer = GetKeyIndex(e.X, m_XPosOffset(RowIndex), clsMain.GlobalScale.Width)

            ' Column 10 is BACK in row 0, and column 11 lies just past it; both delete here before
            ' any lookup.
            If RowIndex = 0 And (ColumnIndex = 10 Or ColumnIndex = 11) Then     'Backspace
                'Last character
                If NewValue <> "" Then
                    NewValue = NewValue.Substring(0, NewValue.Length - 1)
                End If
            Else
                Dim KeyValues() As String
                If m_IsShiftActiv Then
                    KeyValues = m_KeysShift(RowIndex).Split(","c)
                Else
                    KeyValues = m_KeysNoShift(RowIndex).Split(","c)
                End If

                Dim UBoundKeys As Integer = KeyValues.Length - 1
                ' A touch past the last key of a row does nothing, for example column 11 of row 1.
                If ColumnIndex <= UBoundKeys Then
                    'Character, that should be appended
                    Dim ColumnCharacter As String = KeyValues(ColumnIndex)

                    Select Case ColumnCharacter
                        Case "SHIFT"
                            ' Toggling leaves the value unchanged and raises nothing; the state
                            ' lasts until the value next becomes empty or one character long.
                            m_IsShiftActiv = Not m_IsShiftActiv
                            Invalidate()
                        Case "ENTER"
                            RaiseEvent ExtendedKeyPressed(eExtendedKey.skEnter)
                        Case "EXIT"
                            RaiseEvent ExtendedKeyPressed(eExtendedKey.skExit)
                        ' The comma key is spelled COMMA because a literal comma would split the
                        ' row string.
                        Case "COMMA"
                            NewValue &= ","
                        Case Else
                            ' Empty entries next to EXIT and ENTER add nothing; the single-space
                            ' entries of row 4 add a space.
                            If ColumnCharacter <> "" Then
                                NewValue &= ColumnCharacter
                            End If
                    End Select
                End If
            End If

            ' ValueChanged fires only on a real change; ENTER, EXIT and SHIFT leave NewValue as it
            ' was.
            If m_Value <> NewValue Then
                m_Value = NewValue
                RaiseEvent ValueChanged(m_Value)
                ' Typing 'H' then 'i' on an empty value gives "Hi": shift is on for the first key
                ' and turns off at length 1. A backspace down to one character also turns it off.
                If m_Value = "" Then
                    m_IsShiftActiv = True
                    Invalidate()
                ElseIf m_Value.Length = 1 Then
                    m_IsShiftActiv = False
                    Invalidate()
                End If
            End If


        Catch ex As Exception

        End Try
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' The control size follows the scaled picture and overrides any size set from outside.
        If Size.Height <> m_PicPart1.Height Or Size.Width <> m_PicPart1.Width Then
            Size = m_PicPart1.Size
        End If
        If m_IsShiftActiv Then
            e.Graphics.DrawImage(m_PicPart1, 0, 0)
        Else
            e.Graphics.DrawImage(m_PicPart2, 0, 0)
        End If
        MyBase.OnPaint(e)
    End Sub

    Private Sub DefinePossibleCharacters()

        ReDim m_KeysShift(4)
        ReDim m_KeysNoShift(4)
        ' French uses AZERTY pictures; every other language shortcut falls back to the default
        ' set, and Part3/Part4 are the file-system pictures.
        Select Case clsMain.Base.Language.ShortCut
            Case "FR"
                If m_IsOnlyFileSystemCharacters Then
                    m_PicPart1 = My.Resources.KeyBoard_Part3_FR
                    m_PicPart2 = My.Resources.KeyBoard_Part4_FR
                Else
                    m_PicPart1 = My.Resources.KeyBoard_Part1_FR
                    m_PicPart2 = My.Resources.KeyBoard_Part2_FR
                End If
            Case Else
                If m_IsOnlyFileSystemCharacters Then
                    m_PicPart1 = My.Resources.KeyBoard_Part3
                    m_PicPart2 = My.Resources.KeyBoard_Part4
                Else
                    m_PicPart1 = My.Resources.KeyBoard_Part1
                    m_PicPart2 = My.Resources.KeyBoard_Part2
                End If
        End Select


        ' Pictures are resized by GlobalScale, which GetKeyIndex divides out again when it maps a
        ' touch.
        m_PicPart1 = New Bitmap(m_PicPart1, New Size(CInt(m_PicPart1.Width * clsMain.GlobalScale.Width), CInt(m_PicPart1.Height * clsMain.GlobalScale.Height)))
        m_PicPart2 = New Bitmap(m_PicPart2, New Size(CInt(m_PicPart2.Width * clsMain.GlobalScale.Width), CInt(m_PicPart2.Height * clsMain.GlobalScale.Height)))

        ' Rows 0 and 4 are shared by both shift states; only rows 1 to 3 differ.
        Select Case clsMain.Base.Language.ShortCut
            Case "FR"
                m_KeysShift(0) = "1,2,3,4,5,6,7,8,9,0,BACK"
                If m_IsOnlyFileSystemCharacters Then
                    m_KeysShift(1) = "A,Z,E,R,T,Y,U,I,O,P,"
                    m_KeysShift(2) = "Q,S,D,F,G,H,J,K,L,M,"
                Else
                    m_KeysShift(1) = "A,Z,E,R,T,Y,U,I,O,P,/"
                    m_KeysShift(2) = "Q,S,D,F,G,H,J,K,L,M,!"
                End If
                m_KeysShift(3) = "SHIFT,W,X,C,V,B,N,%,(,),#,SHIFT"
                ' EXIT is column 0 and ENTER is column 11; the entries between them are empty or
                ' space keys.
                m_KeysShift(4) = "EXIT,, , , , , , , , ,,ENTER"

                m_KeysNoShift(0) = m_KeysShift(0)
                If m_IsOnlyFileSystemCharacters Then
                    m_KeysNoShift(1) = "a,z,e,r,t,y,u,i,o,p,"
                    m_KeysNoShift(2) = "q,s,d,f,g,h,j,k,l,m,"
                Else
                    m_KeysNoShift(1) = "a,z,e,r,t,y,u,i,o,p,:"
                    m_KeysNoShift(2) = "q,s,d,f,g,h,j,k,l,m,?"
                End If
                m_KeysNoShift(3) = "SHIFT,w,x,c,v,b,n,%,COMMA,.,-,SHIFT"
                m_KeysNoShift(4) = m_KeysShift(4)

            Case Else
                m_KeysShift(0) = "1,2,3,4,5,6,7,8,9,0,BACK"
                If m_IsOnlyFileSystemCharacters Then
                    m_KeysShift(1) = "Q,W,E,R,T,Z,U,I,O,P,"
                    m_KeysShift(2) = "A,S,D,F,G,H,J,K,L,%,"
                Else
                    m_KeysShift(1) = "Q,W,E,R,T,Z,U,I,O,P,/"
                    m_KeysShift(2) = "A,S,D,F,G,H,J,K,L,%,!"
                End If
                m_KeysShift(3) = "SHIFT,Y,X,C,V,B,N,M,(,),#,SHIFT"
                m_KeysShift(4) = "EXIT,, , , , , , , , ,,ENTER"

                m_KeysNoShift(0) = m_KeysShift(0)
                If m_IsOnlyFileSystemCharacters Then
                    m_KeysNoShift(1) = "q,w,e,r,t,z,u,i,o,p,"
                    m_KeysNoShift(2) = "a,s,d,f,g,h,j,k,l,+,"
                Else
                    m_KeysNoShift(1) = "q,w,e,r,t,z,u,i,o,p,:"
                    m_KeysNoShift(2) = "a,s,d,f,g,h,j,k,l,+,?"
                End If
                m_KeysNoShift(3) = "SHIFT,y,x,c,v,b,n,m,COMMA,.,-,SHIFT"
                m_KeysNoShift(4) = m_KeysShift(4)
        End Select

    End Sub

    Public Sub New()
        ' Keys and pictures reflect the language and scale at construction; after that, only the
        ' IsOnlyFileSystemCharacters setter rebuilds them.
        DefinePossibleCharacters()
    End Sub
End Class
