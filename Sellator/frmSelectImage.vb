''' <summary>
''' Lets the user pick a picture file: those in the top folder of the USB stick and those already
''' in the moulds' picture folders. ShowSelectImageDialog returns the full path, or "" on Exit.
''' </summary>
Public Class frmSelectImage
    Inherits SellatorForm

    ''' <summary>
    ''' The extensions are stored in upper case because AddImageFiles upper-cases each file's
    ''' extension before the lookup, so ".jpg" and ".Jpg" both match, while a file with no extension
    ''' gives "" and matches none.
    ''' </summary>
    Private Shared ReadOnly CONSTImageExtensions() As String = New String() {".JPG", ".JPEG", ".PNG", ".BMP", ".GIF"}

    Private Header As SellatorHeader
    Private WithEvents lstFiles As ListBox
    Private picPreview As PictureBox
    Private WithEvents btnEnter As SellatorButton
    Private WithEvents btnExit As SellatorButton
    ''' <summary>
    ''' Full paths are kept in the same order as the items in lstFiles, so one SelectedIndex
    ''' addresses both; the list shows only file names, and two files with the same name both
    ''' appear.
    ''' </summary>
    Private m_Files As New List(Of String)
    Private m_SelectedFile As String = ""

    Public Sub New()
        Me.ClientSize = clsMain.GlobalSize

        Header = NewHeader(5, 35)

        lstFiles = New ListBox
        lstFiles.Font = New Font("Arial", 14.0!, FontStyle.Bold)
        lstFiles.Location = New Point(5, 45)
        lstFiles.Size = New Size(380, Me.ClientSize.Height - 55)
        lstFiles.IntegralHeight = False

        picPreview = New PictureBox
        picPreview.Location = New Point(395, 45)
        picPreview.Size = New Size(Me.ClientSize.Width - 400, Me.ClientSize.Height - 125)
        picPreview.SizeMode = PictureBoxSizeMode.Zoom
        picPreview.BackColor = Color.White
        Me.Controls.AddRange(New Control() {lstFiles, picPreview})

        btnEnter = NewButton("btnEnter", Me.ClientSize.Width - 155, Me.ClientSize.Height - 75, 70, 70)
        ' Enter stays disabled until lstFiles_SelectedIndexChanged sees a selection.
        btnEnter.Enabled = False
        btnExit = NewButton("btnExit", Me.ClientSize.Width - 75, Me.ClientSize.Height - 75, 70, 70)
    End Sub

    Public Function ShowSelectImageDialog() As String
        Header.Text = GetText("HeaderSelectImage", "Select picture")
        btnEnter.Text = GetText("btnEnter", "Enter")
        btnExit.Text = GetText("btnExit", "Exit")
        ' The reset keeps a reused dialog from returning the previous choice when it closes
        ' without a button.
        m_SelectedFile = ""
        FillFileList()
        Me.ShowDialog()
        ' Runs after the modal loop ends, so the preview bitmap is disposed.
        ClearPreview()
        Return m_SelectedFile
    End Function

    Private Sub FillFileList()
        m_Files.Clear()
        lstFiles.Items.Clear()
        ' Each source has its own Try, so a failing USB stick still leaves the mould folders
        ' listed. USB files come first.
        Try
            If clsMain.isUSBStickAvailable Then AddImageFiles(New IO.DirectoryInfo(clsMain.GetUSBDirName))
        Catch ex As Exception
        End Try
        Try
            If clsMain.ToolsPath IsNot Nothing AndAlso clsMain.ToolsPath.Exists Then
                ' Only the subfolders of ToolsPath are read, and each only at its top level, so
                ' files lying directly in ToolsPath are skipped.
                For Each PictureDir As IO.DirectoryInfo In clsMain.ToolsPath.GetDirectories
                    AddImageFiles(PictureDir)
                Next
            End If
        Catch ex As Exception
        End Try
        For Each FileName As String In m_Files
            lstFiles.Items.Add(IO.Path.GetFileName(FileName))
        Next
    End Sub

    Private Sub AddImageFiles(ByVal Dir As IO.DirectoryInfo)
        If Not Dir.Exists Then Exit Sub
        For Each ImageFile As IO.FileInfo In Dir.GetFiles
            If Array.IndexOf(CONSTImageExtensions, ImageFile.Extension.ToUpper) >= 0 Then
                m_Files.Add(ImageFile.FullName)
            End If
        Next
    End Sub

    Private Sub ClearPreview()
        If picPreview.Image IsNot Nothing Then
            Dim OldImage As Image = picPreview.Image
            picPreview.Image = Nothing
            OldImage.Dispose()
        End If
    End Sub

    Private Sub lstFiles_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstFiles.SelectedIndexChanged
        ClearPreview()
        btnEnter.Enabled = lstFiles.SelectedIndex >= 0
        If lstFiles.SelectedIndex < 0 Then Exit Sub
        Try
            ' The copy lets the Using release the file at once, because a Bitmap loaded from a
            ' file keeps that file open while it lives.
            Using Source As New Bitmap(m_Files(lstFiles.SelectedIndex))
                picPreview.Image = New Bitmap(Source)
            End Using
        Catch ex As Exception
            ' A file that is no picture stays without preview; it can still be chosen.
        End Try
    End Sub

    Private Sub HandleButtons(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEnter.Click, btnExit.Click
        ' Exit, or Enter without a selection, leaves "" to be returned.
        If sender Is btnEnter AndAlso lstFiles.SelectedIndex >= 0 Then
            m_SelectedFile = m_Files(lstFiles.SelectedIndex)
        Else
            m_SelectedFile = ""
        End If
        Me.Close()
    End Sub
End Class
