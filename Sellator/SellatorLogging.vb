' Records process events of a tool as fixed 22-byte binary records in a .RAW file on the USB
' stick, and reads them back as localized text lines. LogProcessStart opens a new file named from
' the tool name and start time. The Log* methods append records through AddLogBookEntry while
' logging is possible, and LogProcessEnd writes the end record and closes the file. Error-type
' methods keep per-zone flags so that only changes between fault and no fault become records.
' LogFile parses the mould name and start time back out of a file name, OpenLogBookView and
' GetNextLine page through a file from the newest record backwards, and ExportLogBook writes a
' whole file as text.
Imports System.IO
Imports System.Text
Imports System.Linq

Public Class LogFile
    Private m_LogFile As FileInfo
    Private m_LogCreationTimeInfoString As String
    Private m_MouldName As String
    Private m_isActualLOGFile As Boolean

    ''' <summary>
    ''' Expects a name of the form Name#dd_MM_yyyy_HH_mm_ss.RAW, which is how LogProcessStart builds
    ''' it. The part before '#' becomes the mould name. The underscore parts are read as day, month,
    ''' year, hour, minute and second. A name without '#' or with fewer than six numeric parts
    ''' throws here.
    ''' </summary>
    Friend Sub New(LogFile As IO.FileInfo, isActualLofFile As Boolean)
        m_LogFile = LogFile
        m_isActualLOGFile = isActualLofFile

        Dim FileNameTemp As String
        Dim FileNameList() As String
        Dim FileNameParts() As String

        FileNameTemp = m_LogFile.Name.Replace(".RAW", "") 'Filename: Vario_RM1#2_3_17_9_15_30_27.RAW
        FileNameList = FileNameTemp.Split("#"c)

        m_MouldName = FileNameList(0) 'Vario_RM1
        FileNameParts = FileNameList(1).Split("_"c) '2_3_17_9_15_30_27

        ' Datum und Uhrzeit
        Dim dt As DateTime = New DateTime(CInt(FileNameParts(2)), CInt(FileNameParts(1)), CInt(FileNameParts(0)), CInt(FileNameParts(3)), CInt(FileNameParts(4)), CInt(FileNameParts(5)))

        m_LogCreationTimeInfoString = dt.ToString("dd.MM.yyyy HH:mm:ss") 'Für Die Anzeige
    End Sub
    Public ReadOnly Property Mouldname As String
        Get
            Mouldname = m_MouldName
        End Get
    End Property
    Public ReadOnly Property isActualLOGFile As Boolean
        Get
            isActualLOGFile = m_isActualLOGFile
        End Get
    End Property
    Public ReadOnly Property LogCreationTimeInfo As String
        Get
            LogCreationTimeInfo = m_LogCreationTimeInfoString
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' The suffix marks the file that LogBook is currently writing.
        Return m_LogCreationTimeInfoString + IIf(m_isActualLOGFile, " (aktuell)", "")
    End Function

    Public ReadOnly Property FileInfo As FileInfo
        Get
            Return m_LogFile
        End Get
    End Property


End Class

Public Class LogFiles

    Inherits List(Of LogFile)

End Class

Public Class LogBook
    Private m_Tool As Tool
    ''' <summary>
    ''' Indexes 0 to 256 are valid, so every ZoneNo passed to the error methods must stay in that
    ''' range.
    ''' </summary>
    Private m_ZoneTempError(256) As Boolean
    Private m_ZoneLeakError(256) As Boolean
    Private m_ZoneCurrentError(256) As Boolean
    Private m_BoostError As Boolean
    Private m_ReductionError As Boolean


    Private Structure StructLogDataEntry
        Public Time As Date
        Public Type As Integer
        Public Direction As Integer
        Public ZoneNo As Integer
        Public TempSetPoint As Integer
        Public CurrentSetPoint As Double
        Public TempActual As Integer
        Public CurrentActual As Double
    End Structure

    Private Enum eLogEntryDirection
        Comes
        Goes
    End Enum

    Private Enum eLogBookEntryType
        ProcessStart
        TempUpper
        TempLower
        CurrentFailed
        SetPointChanged
        BoostActivated
        ReductionActivated
        ProcessEnd
        Leak
        LeakGroupValueChanged
    End Enum

    ''' <summary>
    ''' 8 bytes of file time plus seven Int16 fields; AddLogBookEntry writes this layout and
    ''' GetDataStruct reads it back.
    ''' </summary>
    Private Const RAW_DATA_RECORD_LENGHT As Integer = 22


    Public Sub New(Parent As Tool)
        m_Tool = Parent
    End Sub

    ''' <summary>
    ''' Lists at most 50 log files of this tool, newest first by creation time, and deletes every
    ''' older one on the USB stick. Returns an empty list when no stick is present. Any exception
    ''' stops the scan and returns the files collected so far.
    ''' </summary>
    Public Function GetLogFiles() As LogFiles
        Dim LogFiles As New LogFiles
        Dim usb As Boolean = True

        usb = clsMain.isUSBStickAvailable()


        Try
            If usb Then 'Falls vorhanden
                Dim DirInfo As New DirectoryInfo(GetLogPath)

                Dim LogFilesInfos = From v In DirInfo.GetFiles(m_Tool.Name + "#*.RAW") Order By v.CreationTime Descending

                For Each Logfile In LogFilesInfos
                    If LogFiles.Count < 50 Then 'max Logbücher
                        ' The case-insensitive comparison with the open log's path marks the one
                        ' being written.
                        LogFiles.Add(New LogFile(Logfile, m_ActualLogFilename.ToUpper = Logfile.FullName.ToUpper))
                    Else
                        Logfile.Delete() 'Falls zuvieles, dann löschen
                    End If
                Next


            End If
        Catch ex As Exception

        End Try


        Return LogFiles

    End Function

    Private m_ActualLogFilename As String = ""

    Public ReadOnly Property isActualLogAvailable As String
        Get
            Return m_ActualLogFilename <> ""
        End Get
    End Property

    Private m_FSWrite As FileStream
    Private m_LoggingPossible As Boolean


    Private m_FSRead As FileStream
    Private m_ReadPosition As Int64

    ''' <summary>
    ''' With no argument the currently written log is opened, and False is returned if there is
    ''' none. The read uses FileShare.ReadWrite, because the writer already holds write access to
    ''' the current file.
    ''' </summary>
    Public Function OpenLogBookView(Optional LogFile As LogFile = Nothing) As Boolean
        Dim Filename As String = ""


        If LogFile Is Nothing Then 'Akt. LogBook Anzeigen
            If m_ActualLogFilename = "" Then
                Return False
            Else
                Filename = m_ActualLogFilename
            End If
        Else
            Filename = LogFile.FileInfo.FullName
        End If

        Try
            m_FSRead = New FileInfo(Filename).Open(FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Catch ex As Exception
            Return False
        End Try


        'Ausgangsoisition Dateipointer setzen
        m_ReadPosition = m_FSRead.Length - RAW_DATA_RECORD_LENGHT

        Return True
    End Function


    ''' <summary>
    ''' Each call returns one record and steps 22 bytes back. With a 66-byte file it reads offsets
    ''' 44, 22 and 0, then returns "" once the position is negative. An empty file returns "" at
    ''' once, and so does a call made before OpenLogBookView.
    ''' </summary>
    Public Function GetNextLine() As String
        Dim Data(RAW_DATA_RECORD_LENGHT - 1) As Byte

        If m_FSRead IsNot Nothing Then
            If m_ReadPosition < 0 Then Return ""

            m_FSRead.Position = m_ReadPosition
            m_FSRead.Read(Data, 0, RAW_DATA_RECORD_LENGHT)

            m_ReadPosition -= RAW_DATA_RECORD_LENGHT

            Return GetLogEntryLine(Data)
        End If

        Return ""

    End Function

    Public Sub CloseLogBookView()
        Try
            If m_FSRead IsNot Nothing Then
                m_FSRead.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes to a .LOG file of the same base name in the USB directory, appending if one already
    ''' exists. Records go out oldest first, unlike GetNextLine. File errors are not caught here and
    ''' reach the caller.
    ''' </summary>
    Public Function ExportLogBook(LogFile As LogFile) As Boolean
        'Prüfen, ob USB Stick vorhanden
        If Not clsMain.isUSBStickAvailable() Then Return False

        Dim LogBookFileName As String = New FileInfo(Path.Combine(clsMain.GetUSBDirName(), LogFile.FileInfo.Name)).FullName '/UDisk/Vario_RR1#1_1_2017_11_10_14_43.RAW


        Dim fs As FileStream = LogFile.FileInfo.Open(FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim sw As StreamWriter = New FileInfo(LogBookFileName.Replace(".RAW", ".LOG")).AppendText()


        'Kopfdaten schreiben
        sw.WriteLine("Device       : Vario (SN" + Base.SystemSettings.SerialNumber + ")")
        sw.WriteLine("Mould        : " + LogFile.Mouldname)
        sw.WriteLine("Process start: " + LogFile.LogCreationTimeInfo)
        sw.WriteLine("------------------------------------------------------------------------------")

        'Daten schreiben
        For I As Long = 0 To fs.Length - 1 Step RAW_DATA_RECORD_LENGHT
            Dim Data(RAW_DATA_RECORD_LENGHT - 1) As Byte
            fs.Position = I
            fs.Read(Data, 0, RAW_DATA_RECORD_LENGHT)

            Dim Line As String = GetLogEntryLine(Data)
            sw.WriteLine(Line)

        Next

        fs.Close()

        sw.Close()
        sw = Nothing

        Return True 'Exportieren funktioniert
    End Function

    ''' <summary>
    ''' Logging is switched off first and only re-enabled when a stick is present and the file
    ''' opens. FileShare.Read lets OpenLogBookView read the file while it is written. All per-zone
    ''' and boost/reduction flags are cleared, so faults still active at start are logged again as
    ''' new "Comes" entries.
    ''' </summary>
    Public Sub LogProcessStart()
        m_LoggingPossible = False

        Try
            Dim NowTimeString As String

            NowTimeString = Now().ToString("dd_MM_yyyy_HH_mm_ss")

            If Base.isUSBStickAvailable Then
                m_LoggingPossible = True

                m_ActualLogFilename = System.IO.Path.Combine(GetLogPath(), m_Tool.Name + "#" + NowTimeString + ".RAW")
            End If

            'Open File & lock non shared
            Try
                If m_LoggingPossible Then m_FSWrite = New FileInfo(m_ActualLogFilename).Open(FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
            Catch ex As Exception
                m_LoggingPossible = False
            End Try

            'Fehler Status löschen
            For i As Integer = 0 To 256
                m_ZoneTempError(i) = False
                m_ZoneLeakError(i) = False
                m_ZoneCurrentError(i) = False
            Next
            m_BoostError = False
            m_ReductionError = False

            'Start Logbook Entry loggen
            AddLogBookEntry(eLogBookEntryType.ProcessStart, eLogEntryDirection.Comes, 0, 0, 0, 0, 0)
        Catch ex As Exception
            m_LoggingPossible = False
        End Try
    End Sub

    ''' <summary>
    ''' Edge-triggered: a record is written only when the activation state differs from the stored
    ''' flag. Repeated calls with the same value add nothing.
    ''' </summary>
    Public Sub LogBoostActivation(Activated As Boolean)
        If m_LoggingPossible = False Then Return

        If m_BoostError = False And Activated Then
            'fehler
            AddLogBookEntry(eLogBookEntryType.BoostActivated, eLogEntryDirection.Comes, 0, 0, 0, 0, 0)
            m_BoostError = True
        ElseIf m_BoostError = True And Activated = False Then
            AddLogBookEntry(eLogBookEntryType.BoostActivated, eLogEntryDirection.Goes, 0, 0, 0, 0, 0)
            m_BoostError = False
        End If


    End Sub

    Public Sub LogReductionActivation(Activated As Boolean)
        If m_LoggingPossible = False Then Return

        If m_ReductionError = False And Activated Then
            'fehler
            AddLogBookEntry(eLogBookEntryType.ReductionActivated, eLogEntryDirection.Comes, 0, 0, 0, 0, 0)
            m_ReductionError = True
        ElseIf m_ReductionError = True And Activated = False Then
            AddLogBookEntry(eLogBookEntryType.ReductionActivated, eLogEntryDirection.Goes, 0, 0, 0, 0, 0)
            m_ReductionError = False
        End If

    End Sub

    ''' <summary>
    ''' Clearing the file name makes isActualLogAvailable false and makes OpenLogBookView() without
    ''' an argument return False.
    ''' </summary>
    Public Sub LogProcessEnd()
        'Prozess Ende wird in DOO Datei protokolliert
        Try
            If m_LoggingPossible Then
                AddLogBookEntry(eLogBookEntryType.ProcessEnd, eLogEntryDirection.Comes, 0, 0, 0, 0, 0)
                If m_FSWrite IsNot Nothing Then m_FSWrite.Close()
            End If

            m_ActualLogFilename = ""

        Catch ex As Exception
            m_LoggingPossible = False
        End Try
    End Sub

    ''' <summary>
    ''' The entry type is chosen from the values at this call: TempActual above TempSetpoint gives
    ''' TempUpper, otherwise TempLower. Equal values count as lower. The "Goes" record of a fault
    ''' can therefore have a different type than its "Comes" record.
    ''' </summary>
    Public Sub LogTempError(ZoneNo As Integer, TempSetpoint As Integer, TempActual As Integer, isError As Boolean)
        If m_LoggingPossible = False Then Return

        If m_ZoneTempError(ZoneNo) = False And isError = True Then
            'Fehler aktivieren und loggen
            If TempActual > TempSetpoint Then
                AddLogBookEntry(eLogBookEntryType.TempUpper, eLogEntryDirection.Comes, ZoneNo, TempSetpoint, 0, TempActual, 0)
            Else
                AddLogBookEntry(eLogBookEntryType.TempLower, eLogEntryDirection.Comes, ZoneNo, TempSetpoint, 0, TempActual, 0)
            End If

            m_ZoneTempError(ZoneNo) = True
        ElseIf m_ZoneTempError(ZoneNo) = True And isError = False Then
            'Fehler wird beendet und Endzeit Loggen
            If TempActual > TempSetpoint Then
                AddLogBookEntry(eLogBookEntryType.TempUpper, eLogEntryDirection.Goes, ZoneNo, TempSetpoint, 0, TempActual, 0)
            Else
                AddLogBookEntry(eLogBookEntryType.TempLower, eLogEntryDirection.Goes, ZoneNo, TempSetpoint, 0, TempActual, 0)
            End If

            m_ZoneTempError(ZoneNo) = False
        Else
            'Nix tun
        End If
    End Sub

    ''' <summary>
    ''' The leak levels travel in the current fields of the record, so they are stored times ten and
    ''' shown with one decimal as percent.
    ''' </summary>
    Public Sub LogLeakError(ZoneNo As Integer, GroupRateLevel As Integer, ZoneAVGRateLevel As Integer, isError As Boolean)
        If m_LoggingPossible = False Then Return

        If m_ZoneLeakError(ZoneNo) = False And isError = True Then
            'Fehler aktivieren und loggen
            AddLogBookEntry(eLogBookEntryType.Leak, eLogEntryDirection.Comes, ZoneNo, 0, GroupRateLevel, 0, ZoneAVGRateLevel)
            m_ZoneLeakError(ZoneNo) = True
        ElseIf m_ZoneLeakError(ZoneNo) = True And isError = False Then
            'Fehler wird beendet und Endzeit Loggen
            AddLogBookEntry(eLogBookEntryType.Leak, eLogEntryDirection.Goes, ZoneNo, 0, GroupRateLevel, 0, ZoneAVGRateLevel)
            m_ZoneLeakError(ZoneNo) = False
        Else
            'Nix tun
        End If
    End Sub

    ''' <summary>
    ''' Currents are stored as tenths in an Int16. A setpoint of 2.35 becomes 23.5 and rounds to 24
    ''' in the conversion, so it reads back as 2.4.
    ''' </summary>
    Public Sub LogCurrentError(ZoneNo As Integer, CurrentSetpoint As Double, CurrentActual As Double, isError As Boolean)
        If m_LoggingPossible = False Then Return

        If m_ZoneCurrentError(ZoneNo) = False And isError = True Then
            'Fehler aktivieren und loggen
            AddLogBookEntry(eLogBookEntryType.CurrentFailed, eLogEntryDirection.Comes, ZoneNo, 0, CurrentSetpoint, 0, CurrentActual)
            m_ZoneCurrentError(ZoneNo) = True
        ElseIf m_ZoneCurrentError(ZoneNo) = True And isError = False Then
            'Fehler wird beendet und Endzeit Loggen
            AddLogBookEntry(eLogBookEntryType.CurrentFailed, eLogEntryDirection.Goes, ZoneNo, 0, CurrentSetpoint, 0, CurrentActual)
            m_ZoneCurrentError(ZoneNo) = False
        Else
            'Nix tun
        End If

    End Sub

    Public Sub LogTempChanged(ZoneNo As Integer, NewSetPoint As Integer)
        If m_LoggingPossible = False Then Return

        AddLogBookEntry(eLogBookEntryType.SetPointChanged, eLogEntryDirection.Comes, ZoneNo, NewSetPoint, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' The group number goes into the zone field and the new value into the temperature setpoint
    ''' field. GetLogEntryLine interprets them that way for this type.
    ''' </summary>
    Public Sub LogLeakGroupValueChanged(Grp As Group, NewGroupValue As Integer)
        If m_LoggingPossible = False Then Return

        AddLogBookEntry(eLogBookEntryType.LeakGroupValueChanged, eLogEntryDirection.Comes, Grp.No, NewGroupValue, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Prefixes the time and the localized comes/goes word. A group number is turned into a letter
    ''' by adding 64, so group 1 shows as "A" and group 2 as "B". Types outside the enum get only
    ''' the prefix.
    ''' </summary>
    Private Function GetLogEntryLine(Data As Byte()) As String
        Dim Infos As StructLogDataEntry = GetDataStruct(Data)


        Dim result As String = Infos.Time.ToString("dd.MM.yyyy HH:mm:ss") & ": " & IIf(Infos.Direction = eLogEntryDirection.Comes, Base.Language.GetText("msgLOGEntryComes", "Kommt"), Base.Language.GetText("msgLOGEntryGoes", "Geht")) & ": "

        Select Case CType(Infos.Type, eLogBookEntryType)
            Case eLogBookEntryType.ProcessStart
                result = result + Base.Language.GetText("LOGEntryType0", "Process Start")
            Case eLogBookEntryType.ProcessEnd
                result = result + Base.Language.GetText("LOGEntryType7", "Process End")
            Case eLogBookEntryType.CurrentFailed
                result = result + Base.Language.GetText("LOGEntryType3", "current error") + " - " + Base.Language.GetText("LOGEntryZone", "Zone") + " " + Infos.ZoneNo.ToString + " (" + Infos.CurrentActual.ToString("0.00") + "A " + Base.Language.GetText("LOGEntryOf", "of") + " " + Infos.CurrentSetPoint.ToString("0.00") + "A)"
            Case eLogBookEntryType.SetPointChanged
                result = result + Base.Language.GetText("LOGEntryType4", "Setpoint changed") + " - " + Base.Language.GetText("LOGEntryZone", "Zone") + " " + Infos.ZoneNo.ToString + " (" + Base.Language.GetText("LOGEntryTo", "to") + " " + Infos.TempSetPoint.ToString + ")"
            Case eLogBookEntryType.TempUpper
                result = result + Base.Language.GetText("LOGEntryType2", "Upper temp") + " - " + Base.Language.GetText("LOGEntryZone", "Zone") + " " + Infos.ZoneNo.ToString + " (" + Infos.TempActual.ToString + " " + Base.Language.GetText("LOGEntryOf", "of") + " " + Infos.TempSetPoint.ToString + ")"
            Case eLogBookEntryType.TempLower
                result = result + Base.Language.GetText("LOGEntryType1", "Lower temp") + " - " + Base.Language.GetText("LOGEntryZone", "Zone") + " " + Infos.ZoneNo.ToString + " (" + Infos.TempActual.ToString + " " + Base.Language.GetText("LOGEntryOf", "of") + " " + Infos.TempSetPoint.ToString + ")"
            Case eLogBookEntryType.ReductionActivated
                result = result + Base.Language.GetText("LOGEntryType6", "Reduction activated") 'Reduktion eingeschaltet
            Case eLogBookEntryType.BoostActivated
                result = result + Base.Language.GetText("LOGEntryType5", "Boost activated") 'Verstärkung eingeschaltet
            Case eLogBookEntryType.Leak
                result = result + Base.Language.GetText("LOGEntryType8", "Leak warning") + " - " + Base.Language.GetText("LOGEntryZone", "Zone") + " " + Infos.ZoneNo.ToString + " (" + Infos.CurrentActual.ToString("0.0") + "% " + Base.Language.GetText("LOGEntryOf", "of") + " " + Infos.CurrentSetPoint.ToString("0.0") + " Grp.%)"
            Case eLogBookEntryType.LeakGroupValueChanged
                result = result + Base.Language.GetText("LOGEntryType9", "Leakage limit value changed") + " - " + Base.Language.GetText("LOGEntryGroup", "Group") + " " + Chr(Infos.ZoneNo + 64) + "  (" + Base.Language.GetText("LOGEntryTo", "to") + " " + Infos.TempSetPoint.ToString + " %)"
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Any exception, including an Int16 overflow when a value times ten or an integer exceeds the
    ''' Int16 range, turns logging off for the rest of the process. The Flush after each 22-byte
    ''' record keeps the file readable while it is being written.
    ''' </summary>
    Private Sub AddLogBookEntry(Type As eLogBookEntryType, Direction As eLogEntryDirection, ZoneNo As Integer, TempSetPoint As Integer, CurrentSetPoint As Double, TempActual As Integer, CurrentActual As Double)
        Dim ByteA As Byte()
        Dim tmp As Int16

        Try

            If m_LoggingPossible = False Then Return

            'Daten Aufbereiten
            ByteA = Nothing
            AddByteArray(ByteA, BitConverter.GetBytes(Now.ToFileTime)) '8
            tmp = Type
            AddByteArray(ByteA, BitConverter.GetBytes(tmp)) '2 + 8
            tmp = Direction
            AddByteArray(ByteA, BitConverter.GetBytes(tmp)) '2+2+8
            tmp = ZoneNo
            AddByteArray(ByteA, BitConverter.GetBytes(tmp)) '2 + 2 + 2 + 8
            tmp = TempSetPoint
            AddByteArray(ByteA, BitConverter.GetBytes(tmp)) '2 + 2 + 2 + 2 + 8
            tmp = CurrentSetPoint * 10
            AddByteArray(ByteA, BitConverter.GetBytes(tmp)) '2 + 2 + 2 + 2 + 2 + 8
            tmp = TempActual
            AddByteArray(ByteA, BitConverter.GetBytes(tmp)) '2 + 2 + 2 + 2 + 2 + 2 + 8
            tmp = CurrentActual * 10
            AddByteArray(ByteA, BitConverter.GetBytes(tmp)) '2 + 2 + 2 + 2 + 2 + 2 + 2 + 8 = 22 Bytes

            'Schreiben (An 22Byte Grenze ausgerichtet da hier Ende Process Startet)
            m_FSWrite.Write(ByteA, 0, ByteA.Length)
            m_FSWrite.Flush()
        Catch ex As Exception
            m_LoggingPossible = False
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors the byte offsets used by AddLogBookEntry: time at 0, then Int16 fields at 8 to 20.
    ''' The two current fields are divided by 10 to undo the scaling. Data must hold at least 22
    ''' bytes.
    ''' </summary>
    Private Function GetDataStruct(Data As Byte()) As StructLogDataEntry
        Dim ByteA(7) As Byte

        Dim result As StructLogDataEntry

        Array.Copy(Data, 0, ByteA, 0, 8)
        result.Time = DateTime.FromFileTime(BitConverter.ToInt64(ByteA, 0))
        ByteA = New Byte(1) {}
        Array.Copy(Data, 8, ByteA, 0, 2)
        result.Type = BitConverter.ToInt16(ByteA, 0)
        ByteA = New Byte(1) {}
        Array.Copy(Data, 10, ByteA, 0, 2)
        result.Direction = BitConverter.ToInt16(ByteA, 0)
        ByteA = New Byte(1) {}
        Array.Copy(Data, 12, ByteA, 0, 2)
        result.ZoneNo = BitConverter.ToInt16(ByteA, 0)
        ByteA = New Byte(1) {}
        Array.Copy(Data, 14, ByteA, 0, 2)
        result.TempSetPoint = BitConverter.ToInt16(ByteA, 0)
        ByteA = New Byte(1) {}
        Array.Copy(Data, 16, ByteA, 0, 2)
        result.CurrentSetPoint = BitConverter.ToInt16(ByteA, 0) / 10
        ByteA = New Byte(1) {}
        Array.Copy(Data, 18, ByteA, 0, 2)
        result.TempActual = BitConverter.ToInt16(ByteA, 0)
        ByteA = New Byte(1) {}
        Array.Copy(Data, 20, ByteA, 0, 2)
        result.CurrentActual = BitConverter.ToInt16(ByteA, 0) / 10


        Return result
    End Function

    ''' <summary>
    ''' Grows the array by ReDim Preserve and copies the new bytes to its end. A Nothing destination
    ''' is created at the size of the added array, which is how AddLogBookEntry starts each record.
    ''' </summary>
    Private Sub AddByteArray(ByRef DestArray As Byte(), ArrayToAdd As Byte())
        Dim StartPos As Integer = 0

        'DestArray erweitern
        If DestArray Is Nothing Then
            StartPos = 0
            ReDim DestArray(0 To ArrayToAdd.Length - 1)
        Else
            StartPos = DestArray.Length
            ReDim Preserve DestArray(0 To DestArray.Length + ArrayToAdd.Length - 1)
        End If

        For I As Integer = 0 To ArrayToAdd.Length - 1
            DestArray(StartPos) = ArrayToAdd(I)
            StartPos += 1
        Next
    End Sub
End Class
