Namespace My.Resources

    ''' <summary>
    ''' The keyboard bitmaps, embedded from Resources\*.png (see Sellator.vbproj). The files are
    ''' blank placeholders of the size of the keyboards' key grids. Every access returns a new
    ''' Bitmap, which the caller owns.
    ''' </summary>
    Friend Module Resources

        Private Function GetBitmap(ByVal Name As String) As Bitmap
            Using Stream As IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream(Name & ".png")
                ' GDI+ needs the stream of a Bitmap as long as it lives, so a copy is returned.
                Using Picture As New Bitmap(Stream)
                    Return New Bitmap(Picture)
                End Using
            End Using
        End Function

        Friend ReadOnly Property KeyBoard_Part1 As Bitmap
            Get
                Return GetBitmap("KeyBoard_Part1")
            End Get
        End Property

        Friend ReadOnly Property KeyBoard_Part2 As Bitmap
            Get
                Return GetBitmap("KeyBoard_Part2")
            End Get
        End Property

        Friend ReadOnly Property KeyBoard_Part3 As Bitmap
            Get
                Return GetBitmap("KeyBoard_Part3")
            End Get
        End Property

        Friend ReadOnly Property KeyBoard_Part4 As Bitmap
            Get
                Return GetBitmap("KeyBoard_Part4")
            End Get
        End Property

        Friend ReadOnly Property KeyBoard_Part1_FR As Bitmap
            Get
                Return GetBitmap("KeyBoard_Part1_FR")
            End Get
        End Property

        Friend ReadOnly Property KeyBoard_Part2_FR As Bitmap
            Get
                Return GetBitmap("KeyBoard_Part2_FR")
            End Get
        End Property

        Friend ReadOnly Property KeyBoard_Part3_FR As Bitmap
            Get
                Return GetBitmap("KeyBoard_Part3_FR")
            End Get
        End Property

        Friend ReadOnly Property KeyBoard_Part4_FR As Bitmap
            Get
                Return GetBitmap("KeyBoard_Part4_FR")
            End Get
        End Property

        Friend ReadOnly Property KeyBoardToolSearch As Bitmap
            Get
                Return GetBitmap("KeyBoardToolSearch")
            End Get
        End Property

        Friend ReadOnly Property KeyBoardToolSearch_FR As Bitmap
            Get
                Return GetBitmap("KeyBoardToolSearch_FR")
            End Get
        End Property

        Friend ReadOnly Property KeyBoardToolSearchHighRes As Bitmap
            Get
                Return GetBitmap("KeyBoardToolSearchHighRes")
            End Get
        End Property
    End Module
End Namespace
