Imports System.IO
Imports System.IO.Path


''' <summary>
''' Plain list of tool items; the Friend constructor limits creation to this assembly.
''' </summary>
Public Class ToolFileItems
    Inherits List(Of ToolFileItem)

    Friend Sub New()
    End Sub

End Class
''' <summary>
''' A tool file at a given location; m_Filename is the bare name, resolved against the location's
''' folder when needed.
''' </summary>
Public Class ToolFileItem
    Private m_Filename As String
    Private m_Location As SellatorBase.eToolLocation
    ''' <summary>
    ''' The extension decides the type, ignoring case: .FTF and .XML are tool files, and .XML is
    ''' also marked old format; any other extension is a container. With tlNone nothing is
    ''' classified, so the type stays SellatorToolFile and the flag stays False.
    ''' </summary>
    Friend Sub New(Filename As String, Location As SellatorBase.eToolLocation)
        m_Filename = Filename
        m_Location = Location
        If Not Location = SellatorBase.eToolLocation.tlNone Then
            Dim fi As New System.IO.FileInfo(Filename)
            If fi.Extension.ToUpper = ".FTF" Or fi.Extension.ToUpper = ".XML" Then
                m_ToolFileTyp = eToolFileType.SellatorToolFile
                If fi.Extension.ToUpper = ".XML" Then m_isOLD_JETmasterTP_Format = True
            Else
                m_ToolFileTyp = eToolFileType.SellatorContainerFile
            End If
            fi = Nothing
        End If
    End Sub
    Enum eToolFileType
        SellatorToolFile = 0
        SellatorContainerFile = 1
    End Enum
    Private m_ToolFileTyp As eToolFileType
    Public ReadOnly Property ToolFileTyp As eToolFileType
        Get
            Return m_ToolFileTyp
        End Get
    End Property

    ''' <summary>
    ''' Set for .XML files; cleared by CopyTo after a successful import from USB.
    ''' </summary>
    Private m_isOLD_JETmasterTP_Format As Boolean = False

    ''' <summary>
    ''' Example: "Drill.XML" shows as "Drill (V1)".
    ''' </summary>
    Overrides Function ToString() As String
        Return Me.Toolname + IIf(m_isOLD_JETmasterTP_Format, " (V1)", "")
    End Function

    ''' <summary>
    ''' Only local tools are checked; for any other location Nothing is returned, which as a Boolean
    ''' is False.
    ''' </summary>
    Public ReadOnly Property isPictureDirectoryExists As Boolean
        Get
            If m_Location = SellatorBase.eToolLocation.tlLocal Then Return Directory.Exists(Me.PictureDirectoryName)
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property PictureDirectoryName As String
        Get
            If m_Location = SellatorBase.eToolLocation.tlLocal Then Return Path.Combine(clsMain.ToolsPath.FullName, Me.Toolname)
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Drops the last four characters, assuming a dot and a three-letter extension: "Drill.FTF"
    ''' gives "Drill". Names shorter than four characters throw.
    ''' </summary>
    Public ReadOnly Property Toolname As String
        Get
            Return m_Filename.Substring(0, m_Filename.Length - 4)
        End Get
    End Property
    Public ReadOnly Property Filename As String
        Get
            Return m_Filename
        End Get
    End Property
    Public ReadOnly Property Location As SellatorBase.eToolLocation
        Get
            Return m_Location
        End Get
    End Property
    ''' <summary>
    ''' Resolves name against folder and throws unless the result lies inside it. For example,
    ''' folder "C:\Tools" with "..\x.FTF" resolves to "C:\x.FTF", which lacks the prefix
    ''' "C:\Tools\", so it throws. The trailing separator keeps "C:\ToolsOld" from matching. An
    ''' empty folder is checked against the current directory. The unresolved combination is
    ''' returned.
    ''' </summary>
    Private Shared Function CombineInFolder(folder As String, name As String) As String
        Dim baseFull = Path.GetFullPath(If(String.IsNullOrEmpty(folder), ".", folder))
        Dim full = Path.GetFullPath(Path.Combine(baseFull, name))
        Dim prefix = baseFull.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        If Not full.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("File name is outside of the tool folder: " & name)
        End If
        Return Path.Combine(folder, name)
    End Function

    ''' <summary>
    ''' Server and tlNone items delete nothing and return True; any exception, including a failed
    ''' folder check, returns False.
    ''' </summary>
    Function Delete() As Boolean
        Dim dirname = ""
        Try
            Select Case m_Location
                Case SellatorBase.eToolLocation.tlLocal : dirname = clsMain.ToolsPath.FullName
                Case SellatorBase.eToolLocation.tlUSB : dirname = clsMain.GetUSBDirName()
            End Select
            Select Case m_Location
                Case SellatorBase.eToolLocation.tlLocal, SellatorBase.eToolLocation.tlUSB : IO.File.Delete(CombineInFolder(dirname, m_Filename))
            End Select
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' CopyTo sets this after an upload: empty on success, "(Server)" or "(RFID)" on failure.
    ''' </summary>
    Dim m_LastServerErrorText As String = ""
    Public ReadOnly Property LastServerErrorText As String
        Get
            Return m_LastServerErrorText.Trim()
        End Get
    End Property
    ''' <summary>
    ''' With CheckOnlyIfPossible (the default) it only reports whether the copy can proceed; with
    ''' False it copies, downloads or uploads. Copying to the same location returns False. A
    ''' swallowed exception reaches the end of the function, which returns the default False.
    ''' </summary>
    Function CopyTo(newLocation As SellatorBase.eToolLocation, Optional CheckOnlyIfPossible As Boolean = True) As Boolean
        Try
            If newLocation = m_Location Then Return False
            Dim OldFilename = ""
            Dim newFilename = ""
            'Pfad der ALTEN Datei ermitteln 
            Select Case m_Location
                Case SellatorBase.eToolLocation.tlLocal : OldFilename = CombineInFolder(clsMain.ToolsPath.FullName, m_Filename)
                Case SellatorBase.eToolLocation.tlUSB : OldFilename = CombineInFolder(clsMain.GetUSBDirName(), m_Filename)
            End Select

            Select Case newLocation
                Case SellatorBase.eToolLocation.tlLocal : newFilename = CombineInFolder(clsMain.ToolsPath.FullName, m_Filename)
                Case SellatorBase.eToolLocation.tlUSB : newFilename = CombineInFolder(clsMain.GetUSBDirName(), m_Filename)
                ' Path.GetTempFileName, through the imported Path, creates an empty temporary file
                ' and returns its name.
                Case SellatorBase.eToolLocation.tlServer : newFilename = GetTempFileName()
            End Select

            'Vorraussetzungen prüfen
            Dim FileExists = False
            Dim FileExistsFilename = ""
            ' Both extension variants are checked, so a tool and a container with the same base
            ' name conflict: "D:\Drill.FCF" checks "D:\Drill.FTF", then "D:\Drill.FCF". Replace is
            ' case-sensitive, so only upper-case extensions are swapped.
            FileExistsFilename = newFilename.Replace(".FCF", ".FTF")
            FileExists = IO.File.Exists(FileExistsFilename)
            If Not FileExists Then
                FileExistsFilename = newFilename.Replace(".FTF", ".FCF")
                FileExists = IO.File.Exists(FileExistsFilename)
            End If

            'Vorraussetzungen prüfen (Wenn Check=True)
            If CheckOnlyIfPossible Then
                ' Possible when no conflicting file exists; a server target always counts as
                ' possible.
                Return Not FileExists Or newLocation = SellatorBase.eToolLocation.tlServer
            End If
            'Ab hier die Datei kopieren
            If FileExists And Location <> SellatorBase.eToolLocation.tlServer Then IO.File.Delete(FileExistsFilename)

            'Wegen neuem Format für ToolVerson
            If Location = SellatorBase.eToolLocation.tlUSB And m_isOLD_JETmasterTP_Format Then
                newFilename.Replace(".XML", ".FTF")
                If clsMain.Base.Tools.ImportJETmasterV1ToolFile(New IO.FileInfo(OldFilename)) Then
                    m_Filename = Toolname() + ".FTF"
                    m_isOLD_JETmasterTP_Format = False
                    Return True
                Else
                    Return False
                End If
            End If
            'end wegen

            If Location = SellatorBase.eToolLocation.tlLocal And isPictureDirectoryExists And False Then
            ElseIf Not Location = SellatorBase.eToolLocation.tlLocal And ToolFileTyp = eToolFileType.SellatorContainerFile And False Then
                If Location = SellatorBase.eToolLocation.tlServer Then
                    clsMain.Base.ToolClient.GetToolFromServer(Me.Filename, newFilename)
                End If
            Else
                ' The download result from GetToolFromServer is returned directly.
                If Location = SellatorBase.eToolLocation.tlServer Then
                    Return clsMain.Base.ToolClient.GetToolFromServer(Me.Filename, newFilename)
                ElseIf newLocation = SellatorBase.eToolLocation.tlServer Then
                    ' Maps the upload result to LastServerErrorText; Undefined, meaning no
                    ' confirmation after both attempts, is reported as "(Server)".
                    Select Case clsMain.Base.ToolClient.SendToolToServer(Me.Filename, OldFilename)
                        Case ToolClient.eSendToServerResult.Success
                            m_LastServerErrorText = ""
                            Return True
                        Case ToolClient.eSendToServerResult.Undefined, ToolClient.eSendToServerResult.FailedCommonError
                            m_LastServerErrorText = "(Server)"
                            Return False
                        Case ToolClient.eSendToServerResult.FailedRFID
                            m_LastServerErrorText = "(RFID)"
                            Return False
                        Case Else
                            Return False
                    End Select
                End If
                ' A local-to-USB or USB-to-local copy reads the whole file into memory and
                ' overwrites the target.
                IO.File.WriteAllBytes(newFilename, IO.File.ReadAllBytes(OldFilename))
                Return True
            End If
        Catch ex As Exception
        End Try
    End Function
End Class
