' Loads the program's translated texts from a tab-separated table in the System folder and returns
' them by key for the current language. When a text is empty, a reference language is used
' instead. Language numbers from SystemSettings are 1-based and index m_Languages as No - 1, so
' LanguageNo must lie between 1 and LanguageCount. Forms are translated by walking their controls
' and using each control's Tag as the key. A per-language word list is kept in a Dictionary file
' named after the language's short name, and DiagInformations reads one help file per zone
' diagnostic status into title, reason and solution texts.
Option Explicit On
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Public Class Language

    ''' <summary>
    ''' Number of the language used when a text is empty; language 8 tries language 7 before this
    ''' one.
    ''' </summary>
    Private Const CONSTReferenzLanguageNo As Integer = 2
    Private Const CONSTReferenzLanguageESNo As Integer = 7
    Private Const CONSTLanguageMxNo As Integer = 8

    Private m_LanguageFilename As String
    Private m_Languages As List(Of LanguageItem)
    Private m_LanguageCount As Integer = 0
    Private m_LanguageNames() As String
    Private m_LanguageShortCuts() As String

    Private m_DictionaryLastLanguageNo As Integer = -1
    Private m_Dictionary As Collection

    Private m_DiagInformations As DiagInformations

    Private m_ConstPOL As String
    Private m_ConstFB As String
    Private m_ConstSTL As String

    ''' <summary>
    ''' Without the text file nothing is loaded and m_Languages stays Nothing, so every member that
    ''' indexes it depends on the file having been read here.
    ''' </summary>
    Sub New()
        m_LanguageFilename = Path.Combine(Path.Combine(clsMain.Base.ApplicationPath, "System"), "LanguageTexts.txt")
        If File.Exists(m_LanguageFilename) Then
            Init()
        End If
    End Sub

    ''' <summary>
    ''' Row 1 holds the language names and row 2 the short names, both from column 2 on; each later
    ''' row holds a key in column 1 and one text per language from column 2 on.
    ''' </summary>
    Private Sub Init()
        Dim LineString As String = ""
        Dim Zeile() As String = Nothing
        Dim Stream As StreamReader = New FileInfo(m_LanguageFilename).OpenText
        LineString = Stream.ReadLine
        Zeile = LineString.Split(vbTab)
        For i As Integer = 2 To (Zeile.Count - 1)
            ' Empty cells are skipped, and the array grows by one element for each name.
            If Zeile(i) <> "" Then
                If m_LanguageNames Is Nothing Then
                    ReDim Preserve m_LanguageNames(0)
                Else
                    ReDim Preserve m_LanguageNames(m_LanguageNames.Count)
                End If
                m_LanguageNames(m_LanguageNames.Count - 1) = Zeile(i)
            End If
        Next i
        m_LanguageCount = m_LanguageNames.Count

        LineString = Stream.ReadLine
        Zeile = LineString.Split(vbTab)
        For i As Integer = 2 To (Zeile.Count - 1)
            If Zeile(i) <> "" Then
                If m_LanguageShortCuts Is Nothing Then
                    ReDim Preserve m_LanguageShortCuts(0)
                Else
                    ReDim Preserve m_LanguageShortCuts(m_LanguageShortCuts.Count)
                End If
                m_LanguageShortCuts(m_LanguageShortCuts.Count - 1) = Zeile(i)
            End If
        Next i
        m_Languages = New List(Of LanguageItem)
        ' Language numbers start at 1, matching LanguageNo in the settings.
        For LanguageNo As Integer = 0 To m_LanguageCount - 1
            m_Languages.Add(New LanguageItem((LanguageNo + 1), m_LanguageNames(LanguageNo), m_LanguageShortCuts(LanguageNo)))
        Next LanguageNo

        ' Reading stops at the end of the file or after the first empty line.
        Do While LineString <> ""
            LineString = Stream.ReadLine
            If LineString Is Nothing Then Exit Do
            Zeile = LineString.Split(vbTab)
            For i As Integer = 2 To (Zeile.Count - 1)
                ' Column i goes to language i - 2; a row with key Dict_Zone and texts in columns 2
                ' and 3 fills languages 1 and 2. SortedList.Add throws when that language already
                ' has the key.
                m_Languages(i - 2).Texts.Add(Zeile(1), Zeile(i))
            Next i
        Loop
        Stream.Close()
        Stream = Nothing
    End Sub

    Public ReadOnly Property DiagInformations() As Sellator.DiagInformations
        Get
            If m_DiagInformations Is Nothing Then
                m_DiagInformations = New DiagInformations
            End If
            Return m_DiagInformations
        End Get
    End Property

    Public ReadOnly Property LanguageCount() As Integer
        Get
            Return m_LanguageCount
        End Get
    End Property
    Public Function GetLanguages() As List(Of LanguageItem)
        Return m_Languages
    End Function
    ''' <summary>
    ''' Writes every key of the first language to a semicolon-separated file below a fixed two-row
    ''' header; a key present only in other languages is not written.
    ''' </summary>
    Public Sub SaveLanguageTexts()
        Dim Dateiname = Path.Combine(Path.Combine(clsMain.Base.ApplicationPath, "System"), "Texts_New.csv")

        Dim DateiInfo As FileInfo = New FileInfo(Dateiname)
        ' The old file is deleted first because AppendText would otherwise add to its contents.
        If DateiInfo.Exists Then DateiInfo.Delete()

        Dim Swo As StreamWriter = File.AppendText(Dateiname)

        Swo.WriteLine("Lfd.Nr.;Key;Deutsch;English-UK;English-US;Cesky;Dansk;Nederlands;Español-ES;Mexicano;Polski;Russisch;Türkisch;Französisch")
        Swo.WriteLine("XX;XX;DE;EN-UK;EN-US;CZ;DK;NL;ES-ES;ES-MEX;PL;RUS;TR;FR")
        Dim Line As String = ""
        Dim Key As String = ""
        Dim LanguageText As String

        For i As Integer = 0 To m_Languages(0).Texts.Count - 1
            Key = m_Languages(0).Texts.Keys(i)
            ' Rows are numbered from 1, so the first key with texts Zone and Zone gives
            ' "1;Dict_Zone;Zone;Zone;" with a trailing separator.
            Line = (i + 1).ToString & ";" & Key & ";"

            For LanguageNo As Integer = 0 To m_LanguageCount - 1
                LanguageText = ""
                If m_Languages(LanguageNo).Texts.ContainsKey(Key) Then
                    LanguageText = m_Languages(LanguageNo).Texts.Item(Key) & ";"
                Else
                    ' A language without the key still gets an empty column, so the texts of later
                    ' languages stay in their own columns.
                    LanguageText = ";"
                End If
                Line += LanguageText
            Next
            Swo.WriteLine(Line)
        Next i

        Swo.Close()
        Swo = Nothing
        DateiInfo = Nothing
    End Sub

    Public ReadOnly Property ShortCut() As String
        Get
            ' Short name of the current language; it also names the dictionary file.
            Return m_Languages(clsMain.Base.SystemSettings.LanguageNo - 1).ShortCut
        End Get
    End Property

    Public ReadOnly Property GetSensor_POL() As String
        Get
            ' Looked up once and then cached, so a later language change keeps the text read
            ' first; the same holds for FB and STL below.
            If m_ConstPOL = "" Then m_ConstPOL = Me.GetText("SensorERR_POL", "POL")
            Return m_ConstPOL
        End Get
    End Property
    Public ReadOnly Property GetSensor_FB() As String
        Get
            If m_ConstFB = "" Then m_ConstFB = Me.GetText("SensorERR_FB", "FB")
            Return m_ConstFB
        End Get
    End Property

    Public ReadOnly Property GetSensor_STL() As String
        Get
            If m_ConstSTL = "" Then m_ConstSTL = Me.GetText("SensorERR_STL", "STL")
            Return m_ConstSTL
        End Get
    End Property

    Public ReadOnly Property GetSensor_FB_STL() As String
        Get
            Return Me.GetSensor_FB & "/" & Me.GetSensor_STL
        End Get
    End Property



    ''' <summary>
    ''' Returns the current language's text. An empty text falls back to language 2, language 8 goes
    ''' to 7 and then to 2, and language 2 itself goes to the first language at index 0. A missing
    ''' key is added to the current language with DefaultText, so later calls find it there.
    ''' </summary>
    Public Function GetText(ByVal Key As String, ByVal DefaultText As String) As String
        If m_Languages(clsMain.Base.SystemSettings.LanguageNo - 1).Texts.ContainsKey(Key) Then
            Dim Languagetext As String = m_Languages(clsMain.Base.SystemSettings.LanguageNo - 1).Texts.Item(Key)
            If Languagetext = "" Then
                If clsMain.Base.SystemSettings.LanguageNo <> CONSTReferenzLanguageNo Then
                    If clsMain.Base.SystemSettings.LanguageNo = CONSTLanguageMxNo Then
                        ' The non-generic SortedList returns Nothing for a key the fallback
                        ' language lacks.
                        Languagetext = m_Languages(CONSTReferenzLanguageESNo - 1).Texts.Item(Key)
                        If Languagetext = "" Then Languagetext = m_Languages(CONSTReferenzLanguageNo - 1).Texts.Item(Key)
                    Else
                        Languagetext = m_Languages(CONSTReferenzLanguageNo - 1).Texts.Item(Key)
                    End If

                Else
                    Languagetext = m_Languages.Item(CONSTReferenzLanguageNo - 2).Texts.Item(Key)
                End If
            End If
            Return Languagetext
        Else
            m_Languages(clsMain.Base.SystemSettings.LanguageNo - 1).Texts.Add(Key, DefaultText)
            Return DefaultText
        End If
    End Function

    ''' <summary>
    ''' Only the form's direct controls are listed here; TranslateCtrl descends into nested ones.
    ''' </summary>
    Public Sub TranslateForm(ByVal Frm As Form)
        For Each Ctrl As Control In Frm.Controls
            TranslateCtrl(Ctrl)
        Next
    End Sub
    Private Sub TranslateCtrl(ByVal Ctrl As Control)
        Dim Key As String = ""
        ' The Tag holds the text key; controls without one keep their text.
        If CType(Ctrl.Tag, String) <> "" Then
            Key = CType(Ctrl.Tag, String)
            ' Is compares exact types, so subclasses of Button, Label, CheckBox or RadioButton
            ' are not translated unless they are one of the program's own controls listed.
            If Ctrl.GetType Is GetType(System.Windows.Forms.Button) Or
               Ctrl.GetType Is GetType(System.Windows.Forms.Label) Or
               Ctrl.GetType Is GetType(System.Windows.Forms.CheckBox) Or
               Ctrl.GetType.Name.ToUpper = "SELLATORBUTTON" Or
               Ctrl.GetType.Name.ToUpper = "SELLATORHEADER" Or
               Ctrl.GetType.Name.ToUpper = "SELLATORCHECKBOX" Or
               Ctrl.GetType Is GetType(System.Windows.Forms.RadioButton) Or
               Ctrl.GetType.Name.ToUpper = "SELLATORLABEL" Then
                ' The control's current text serves as the default, so a key missing from the
                ' table is stored with the designer text.
                Ctrl.Text = GetText(Key, Ctrl.Text)
                ' A fallback that has no text yields Nothing, which is shown as empty.
                If Ctrl.Text Is Nothing Then Ctrl.Text = ""
            End If
        End If

        ' Children are visited whether or not the parent itself was translated, so containers pass
        ' the translation on to their contents.
        For Each UCtrl As Control In Ctrl.Controls
            TranslateCtrl(UCtrl)
        Next
    End Sub


    Private Function GetDictionaryFileName() As String
        ' One file per language, named after the current short name, so switching the language
        ' switches the file.
        Return Path.Combine(Path.Combine(clsMain.Base.ApplicationPath, "System"), "Dictionary_" & Me.ShortCut & ".txt")
    End Function
    ''' <summary>
    ''' Rewrites the whole file from m_Dictionary, one entry per line, in collection order.
    ''' </summary>
    Private Sub DictionarySave()
        If File.Exists(GetDictionaryFileName) Then File.Delete(GetDictionaryFileName)
        Dim Stream As StreamWriter = New FileInfo(GetDictionaryFileName).AppendText

        For Each BK As String In m_Dictionary
            Stream.WriteLine(BK)
        Next BK
        Stream.Close()
        Stream = Nothing
    End Sub

    Private Sub DictionaryLoad()
        ' Reloads when nothing is loaded yet or when the language differs from the one loaded
        ' last.
        If m_Dictionary Is Nothing Or clsMain.Base.SystemSettings.LanguageNo <> m_DictionaryLastLanguageNo Then
            If Not File.Exists(GetDictionaryFileName) Then
                'Vorgabewerte schreiben
                Dim Stream As StreamWriter = New FileInfo(GetDictionaryFileName).AppendText()
                ' A missing file is first filled with six default words in the current language
                ' and then read back below like any other file.
                Stream.WriteLine(Me.GetText("Dict_ Sprue", "Anguss"))
                Stream.WriteLine(Me.GetText("Dict_ Sprue_bush", "Angussbuchse"))
                Stream.WriteLine(Me.GetText("Dict_Zone", "Zone"))
                Stream.WriteLine(Me.GetText("Dict_Nozzle", "Düse"))
                Stream.WriteLine(Me.GetText("Dict_Cavity", "Nest"))
                Stream.WriteLine(Me.GetText("Dict_Manyfold", "Verteiler"))
                Stream.Close()
            End If
            m_Dictionary = New Collection
            If File.Exists(GetDictionaryFileName) Then
                Dim Stream As StreamReader = New StreamReader(GetDictionaryFileName)
                While Not Stream.EndOfStream
                    Dim Line As String = Stream.ReadLine
                    ' Each line is both item and key, so a repeated line is kept only once.
                    If Not m_Dictionary.Contains(Line) Then m_Dictionary.Add(Line, Line)
                End While
                Stream.Close()
                Stream = Nothing
            End If
            m_DictionaryLastLanguageNo = clsMain.Base.SystemSettings.LanguageNo
        End If
    End Sub
    ''' <summary>
    ''' DictionaryEntries must have been read first so that m_Dictionary exists; each change is
    ''' saved to the file at once.
    ''' </summary>
    Public Sub DictionaryDeleteEntry(ByVal Entry As String)
        m_Dictionary.Remove(Entry)
        Me.DictionarySave()
    End Sub
    Public Sub DictionaryAddEntry(ByVal Entry As String)
        ' Collection.Add throws when the entry already exists as a key.
        m_Dictionary.Add(Entry, Entry)
        Me.DictionarySave()
    End Sub
    Public ReadOnly Property DictionaryEntries() As Collection
        Get
            ' Checked on every read, so callers get the list of the current language.
            DictionaryLoad()
            Return m_Dictionary
        End Get
    End Property

End Class

Public Class LanguageItem
    Private m_No As Integer
    Private m_Name As String
    Private m_ShortCut As String
    ''' <summary>
    ''' Texts by key, filled by Language.Init and by GetText for keys it did not find.
    ''' </summary>
    Private m_languageTexts As SortedList

    Friend Sub New(ByVal No As Integer, ByVal Name As String, ByVal ShortCut As String)
        m_No = No
        m_Name = Name
        m_ShortCut = ShortCut
        m_languageTexts = New SortedList
    End Sub

    Public ReadOnly Property Texts As SortedList
        Get
            Return m_languageTexts
        End Get
    End Property

    Public ReadOnly Property No() As Integer
        Get
            Return m_No
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property
    Public ReadOnly Property ShortCut() As String
        Get
            Return m_ShortCut
        End Get
    End Property
    Public ReadOnly Property FlagFileName() As String
        Get
            ' E.g. No 3 gives Flag03.gif in the flag folder.
            Return Path.Combine(clsMain.FlagPath.FullName, "Flag" & m_No.ToString("00") & ".gif")
        End Get
    End Property
    Public ReadOnly Property hasImage() As Boolean
        Get
            Return File.Exists(Me.FlagFileName)
        End Get
    End Property
    Public ReadOnly Property isDefinedInLanguageFile() As Boolean
        Get
            ' A language counts as present in the file when its AccessLevelAdmin text is not
            ' empty.
            If m_languageTexts.ContainsKey("AccessLevelAdmin") Then
                Return (m_languageTexts.Item("AccessLevelAdmin") <> "")
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property Image() As Bitmap
        Get
            If hasImage Then
                ' A new image is loaded from disk on every read.
                Return System.Drawing.Image.FromFile(FlagFileName)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' List controls display the language name through this.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return m_Name
    End Function

End Class

''' <summary>
''' One entry per eZoneDiagStatus except value 0. The loop casts 1 to Length - 1 to the enum, so
''' this relies on the values being consecutive from 0. The file from DiagInfoFilename(status,
''' False) is preferred; the one from True is used only when the first does not exist.
''' </summary>
Public Class DiagInformations
    Inherits System.Collections.Generic.List(Of Sellator.DiagInfomation)
    Friend Sub New()
        For i As Integer = 1 To [Enum].GetNames(GetType(SellatorBase.eZoneDiagStatus)).Length - 1 'Nicht Err_NoErr
            Dim eStatus As SellatorBase.eZoneDiagStatus = CType(i, SellatorBase.eZoneDiagStatus)
            Dim InfoFile As String = clsMain.Base.DiagInfoFilename(eStatus, False)
            If Not System.IO.File.Exists(InfoFile) Then InfoFile = clsMain.Base.DiagInfoFilename(eStatus, True)
            If System.IO.File.Exists(InfoFile) Then
                Dim NoSection As Integer = 0
                Dim Titel As String = ""
                Dim Reason As String = ""
                Dim Solution As String = ""
                Dim Sreader As System.IO.StreamReader = New System.IO.FileInfo(InfoFile).OpenText
                While Not Sreader.EndOfStream
                    Dim Line As String = Sreader.ReadLine
                    If Line <> "" Then
                        ' A line starting with "[" opens the next section; lines before the first
                        ' "[" and after the third section are ignored.
                        Select Case Line.ToUpper.Substring(0, 1)
                            Case "[" : NoSection += 1
                            Case Else
                                Select Case NoSection
                                    ' Section 1 keeps only its last line as title; sections 2 and
                                    ' 3 join their lines with "|", which DiagInfomation turns into
                                    ' line breaks, so lines a and b give "a|b|" and then two
                                    ' lines.
                                    Case 1 : Titel = Line
                                    Case 2 : Reason &= Line & "|"
                                    Case 3 : Solution &= Line & "|"
                                End Select
                        End Select
                    End If
                End While
                MyBase.Add(New DiagInfomation(eStatus, Titel, Reason, Solution))
                Sreader.Close()
                Sreader = Nothing
            Else
                ' A status without a file still gets an entry, so lookups find placeholder texts.
                MyBase.Add(New DiagInfomation(eStatus, "Err: " & eStatus.ToString(), "Information file not found!", "Information file not found!"))
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Linear search; returns Nothing for a status without an entry, such as enum value 0, which
    ''' the constructor skips.
    ''' </summary>
    Public Function GetDiagInfoByDiagErr(ByVal DiagErr As SellatorBase.eZoneDiagStatus)
        For Each DI As DiagInfomation In Me
            If DI.DiagError = DiagErr Then Return DI
        Next
        Return Nothing
    End Function
End Class

Public Class DiagInfomation

    Private m_Titel As String
    Private m_Reason As String
    Private m_Solution As String
    Private m_DiagError As SellatorBase.eZoneDiagStatus

    Friend Sub New(ByVal Typ As SellatorBase.eZoneDiagStatus, ByVal Titel As String, ByVal Reason As String, ByVal Solution As String)
        m_DiagError = Typ
        ' Every "|" becomes a line break.
        m_Titel = Titel.Replace("|", vbCrLf)
        m_Reason = Reason.Replace("|", vbCrLf)
        m_Solution = Solution.Replace("|", vbCrLf)
    End Sub

    Public ReadOnly Property Titel() As String
        Get
            Return m_Titel
        End Get
    End Property
    Public ReadOnly Property Reason() As String
        Get
            Return m_Reason
        End Get
    End Property
    Public ReadOnly Property Solution() As String
        Get
            Return m_Solution
        End Get
    End Property

    Public ReadOnly Property DiagError() As SellatorBase.eZoneDiagStatus
        Get
            Return m_DiagError
        End Get
    End Property

End Class
