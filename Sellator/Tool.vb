' Holds the settings and runtime state of one tool, meaning its zones, groups, NVS channels and
' DMS data plus its temperature, power, heat-up and picture settings, and persists all of it as an
' XML .FTF file in the tools folder. A tool is built either fresh from a name, with default zones
' and ten lettered groups, or by streaming an existing file through an XmlReader, where zone,
' group and channel elements are handed to their own constructors. Property setters raise the
' tool's own change flag, and ChangesMade also consults the zones, groups, NVS channels and DMS
' data. Save writes a temp file first, keeps the previous file as .bak and then replaces it. The
' exports and SaveAs build on that saved file, while InitHeatUp and RunHeatUp drive a heat-up
' across the zones.
Imports System.IO
Imports System.Xml
Imports System.Text

Public Class Tool
    ''' <summary>
    ''' Tool-level dirty flag. Most setters set it, and only Save and the end of the loading
    ''' constructor clear it. ChangesMade combines it with the child objects' own flags.
    ''' </summary>
    Private m_ChangesMade As Boolean = False
    ''' <summary>
    ''' Starts True, so the first read of isNVSChangesMade reports a change. That read clears it,
    ''' and the NVS setters, SetNewNVSChannelCount and SetNVSChangesMade set it again.
    ''' </summary>
    Private m_NVSChangesMade As Boolean = True
    ''' <summary>
    ''' Full path of the .FTF file this tool was loaded from or will be saved to. Save replaces this
    ''' file, and SaveAs and the diagnostic export read it.
    ''' </summary>
    Private m_File As FileInfo 'Die Sicherung des PC-Tool wird gesichert
    Private m_Name As String
    Private m_Material As String
    Private m_Username As String
    Private m_Comment As String
    Private m_PowerInstalled As Double
    Private m_HeatCurrentAlarmBand As Integer
    Private m_MaxTemp As Double
    Private m_MinTemp As Double
    Private m_IndoorTemp As Double
    Private m_ReductionTemp As Double
    Private m_ReductionTime As Integer
    Private m_SwitchOffDelay As Integer 'Nachbetriebszeit
    Private m_BoostTime As Integer
    Private m_TempUpperLevel As Double
    Private m_TempLowerLevel As Double
    Private m_AutoAdaption As Boolean
    ''' <summary>
    ''' The numeric values are written to and read from the file's HeatupType attribute, so the
    ''' numbers must stay as they are for saved files to keep their meaning.
    ''' </summary>
    Public Enum eHeatupType As Integer
        Standard = 0
        ZoneSynchronisation = 1
        GroupHeatupForward = 2
        ManTempNOHeatup = 3
    End Enum
    Private m_HeatupType As eHeatupType
    Private m_ActualHeatupForwarLevel As Integer
    Private m_HeatThroughStartTime As DateTime
    Private m_RateLevelBorder As Integer
    Private m_StartupTime As Integer
    ''' <summary>
    ''' -1 marks that no seconds value has been set yet. StartupTimeSeconds then derives it from the
    ''' minutes field on its first read.
    ''' </summary>
    Private m_StartupTimeSeconds_OPCUA As Integer = -1
    Private m_StartupPowerReduction As Integer
    Private m_Parameter_P As Double
    Private m_Parameter_I As Double
    Private m_Parameter_D As Double
    ''' <summary>
    ''' Ten picture slots, indexes 0 to 9, addressed from outside as picture numbers 1 to 10. Each
    ''' entry is a bare file name resolved against PicturePath.
    ''' </summary>
    Private m_PictureNames(9) As String
    Private m_Zones As Zones
    Private m_Groups As Groups
    ''' <summary>
    ''' Counts every ZONE element in the loaded file, including those beyond the device's zone count
    ''' that are not loaded, so it can exceed Zones.Count.
    ''' </summary>
    Private m_OriginalZoneCount As Integer 'Die Anzahl Zonen welche im PC-Tool abgelegt ist.
    Private m_HeatThroughingTime As Integer
    ''' <summary>
    ''' Same -1 marker as the startup seconds value. A file load fills only the minutes field, so
    ''' HeatThroughingTimeSeconds derives its value from minutes on the first read.
    ''' </summary>
    Private m_HeatThroughingTimeSeconds_OPCUA As Integer = -1
    Private m_hasReachedAlarmBandOneTime As Boolean = False 'Die Gruppe muss ev. zuerst ein mal eine HeatThrought Temp erreichen.
    '                                                        Bsp bei Pre-Entwärmer Zone ist in Bereitschaft immer die Raumtemp erreicht.
    Private m_DiagnosticDateTime As DateTime = Date.MinValue
    Private m_LogBook As LogBook
    '---V6.1
    Private m_NVSChannels As NVSChannels
    ''' <summary>
    ''' Raw field. NVSMaxInputValue and NVSMaximumWayTimeEntryToDisplay read it directly, without
    ''' the default that the NVSWaySensorLenght property applies.
    ''' </summary>
    Private m_NVSWaySensorLenght As Integer 'Mechanisch definierte Weglänge
    ''' <summary>
    ''' Zero until it is set, loaded or first read through NVSCycleTime.
    ''' </summary>
    Private m_NVSCycleTime As Integer
    '---V8.4----
    Public Enum eNVSType As Integer
        Time_WithoutEndContacts
        Way_WithoutEndContacts
        Time_WithEndContacts
        Way_WithEndContacts
    End Enum
    Private m_NVSType As eNVSType = eNVSType.Time_WithoutEndContacts
    Private m_NVSIsActive As Boolean = False
    '---V9.2--
    Private m_DMSData As DMSData
    '---Voltage in PC Tool nicht mehr sichtbar--
    Private m_Voltage As Integer = 0
    ''' <summary>
    ''' The documentation-diagnosis fields are filled from the file only when the tool is loaded
    ''' with isDocuTool set. Otherwise they keep their default values.
    ''' </summary>
    Private m_DocuDiagnosticDeviceType As String
    Private m_DocuDiagnosticDeviceSerialNumber As String
    Private m_DocuDiagnosticStatus As Integer
    Private m_DocuDiagnosticDateTime As String
    Private m_SGMReadyTime As Integer
    ''' <summary>
    ''' An empty string means no RFID. Loading also turns a numeric value of zero into an empty
    ''' string.
    ''' </summary>
    Private m_RFID As String = ""

    ''' <summary>
    ''' Latches. Once every active zone is inside its alarm band, later calls return True without
    ''' scanning the zones, even if zones drift out again, until ResetFlaghasReachedAlarmBandOneTime
    ''' clears the flag.
    ''' </summary>
    Public Function hasReachedAlarmBandOneTime() As Boolean
        If Not m_hasReachedAlarmBandOneTime AndAlso hasAllZonesReachedTempAlarmBand() Then
            m_hasReachedAlarmBandOneTime = True
        End If
        Return m_hasReachedAlarmBandOneTime
    End Function

    Public Sub ResetFlaghasReachedAlarmBandOneTime()
        m_hasReachedAlarmBandOneTime = False
    End Sub
    Public Property RFID As String
        Get
            Return m_RFID
        End Get
        Set(value As String)
            m_RFID = value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Setting minutes also overwrites the seconds value, so both views agree. For example, 3
    ''' minutes gives 180 seconds.
    ''' </summary>
    Public Property HeatThroughingTimeMinutes As Integer
        Get
            Return m_HeatThroughingTime
        End Get
        Set(value As Integer)
            m_HeatThroughingTime = value
            m_HeatThroughingTimeSeconds_OPCUA = value * 60
            Me.m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' The seconds view keeps its own value so sub-minute settings survive. Setting 90 stores 90
    ''' seconds and rounds the minutes up to 2 with Math.Ceiling, yet reading returns 90, not 120.
    ''' With the -1 marker the value comes from minutes, so a loaded heat-through time of 4 reads as
    ''' 240.
    ''' </summary>
    Public Property HeatThroughingTimeSeconds() As Integer
        Get
            If m_HeatThroughingTimeSeconds_OPCUA = -1 Then m_HeatThroughingTimeSeconds_OPCUA = Me.m_HeatThroughingTime * 60
            Return m_HeatThroughingTimeSeconds_OPCUA
        End Get
        Set(value As Integer)
            m_HeatThroughingTimeSeconds_OPCUA = value
            Me.m_HeatThroughingTime = CInt(Math.Ceiling(value / 60))
        End Set
    End Property

    ''' <summary>
    ''' Works like HeatThroughingTimeSeconds: 45 seconds stores 1 minute but reads back as 45.
    ''' InitHeatUp tests this seconds value, so any nonzero value here enables a standard startup.
    ''' </summary>
    Public Property StartupTimeSeconds() As Integer
        Get
            If m_StartupTimeSeconds_OPCUA = -1 Then m_StartupTimeSeconds_OPCUA = Me.m_StartupTime * 60
            Return m_StartupTimeSeconds_OPCUA
        End Get
        Set(value As Integer)
            m_StartupTimeSeconds_OPCUA = value
            Me.m_StartupTime = CInt(Math.Ceiling(value / 60))
        End Set
    End Property

    ''' <summary>
    ''' The setter rebuilds the seconds value from the minutes and marks the tool changed. For
    ''' example, 2 minutes gives 120 seconds.
    ''' </summary>
    Public Property StartupTimeMinutes() As Integer
        Get
            Return Me.m_StartupTime
        End Get
        Set(value As Integer)
            Me.m_StartupTime = value
            Me.m_StartupTimeSeconds_OPCUA = Me.m_StartupTime * 60
            Me.m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' True when no active zone reports a temperature warning. Inactive zones are ignored, and an
    ''' empty zone list gives True.
    ''' </summary>
    Public Function hasAllZonesReachedTempAlarmBand() As Boolean
        Dim retvalue As Boolean = True
        For Each zn As Zone In Me.Zones
            If zn.isActiv AndAlso zn.isTempWarning Then
                retvalue = False
                Exit For
            End If
        Next
        Return retvalue
    End Function

    Public ReadOnly Property OriginalZoneCount As Integer
        Get
            Return m_OriginalZoneCount
        End Get
    End Property

    Public ReadOnly Property DmsData() As DMSData
        Get
            Return m_DMSData
        End Get
    End Property

    Public ReadOnly Property DocuDiagnosticDateTime() As String
        Get
            Return m_DocuDiagnosticDateTime
        End Get
    End Property

    Public ReadOnly Property DocuDiagnosticStatus() As Integer
        Get
            Return m_DocuDiagnosticStatus
        End Get
    End Property

    Public ReadOnly Property DocuDiagnosticDeviceSerialNumber() As String
        Get
            Return m_DocuDiagnosticDeviceSerialNumber
        End Get
    End Property

    Public ReadOnly Property DocuDiagnosticDeviceType() As String
        Get
            Return m_DocuDiagnosticDeviceType
        End Get
    End Property

    ''' <summary>
    ''' Value read from the file's Voltage attribute. Save writes the system's mains voltage setting
    ''' instead of this field.
    ''' </summary>
    Public ReadOnly Property Voltage As Integer
        Get
            Return m_Voltage
        End Get
    End Property

    ''' <summary>
    ''' Version text as read from the file. Save writes the running software's version in its place,
    ''' so this shows the version recorded at the last save.
    ''' </summary>
    Private m_SoftwareVersion As String = ""
    Public ReadOnly Property SoftwareVersion() As String
        Get
            Return m_SoftwareVersion
        End Get
    End Property

    ''' <summary>
    ''' Scale for drawing NVS curves. Time-based types divide the pixel length by the cycle time, so
    ''' 600 pixels over 30 seconds gives 20 pixels per second. Way-based types divide by
    ''' NVSMaximumWayTimeEntryToDisplay through Decimal, so 600 pixels over 130 mm gives about 4.6.
    ''' </summary>
    Public Function NVSGetPixelPerWayOrTimeUnit(ByVal PixelMaxLenght As Integer) As Double
        Select Case m_NVSType
            Case eNVSType.Time_WithoutEndContacts, eNVSType.Time_WithEndContacts
                Return PixelMaxLenght / m_NVSCycleTime
            Case eNVSType.Way_WithEndContacts, eNVSType.Way_WithoutEndContacts
                Return Convert.ToDouble(New Decimal(PixelMaxLenght) / NVSMaximumWayTimeEntryToDisplay())
        End Select
    End Function

    ''' <summary>
    ''' Scans the five close values and five open values of every NVS channel for the largest entry,
    ''' adds 10 percent headroom and, above 100, rounds to a multiple of ten. A maximum of 120
    ''' becomes 132 and then 130, while 50 becomes 55 and stays. Decimal Math.Round rounds halves to
    ''' even, so 125 becomes 12.5 and then 120. With no channels or only zeros, the result falls
    ''' back to the way sensor length field.
    ''' </summary>
    Public Function NVSMaximumWayTimeEntryToDisplay() As Decimal
        NVSMaximumWayTimeEntryToDisplay = System.Decimal.Zero
        For Each ch As NVSChannel In m_NVSChannels
            For oIndex As Integer = 1 To 5
                NVSMaximumWayTimeEntryToDisplay = Math.Max(NVSMaximumWayTimeEntryToDisplay, Math.Max(ch.GetCloseValue(oIndex), ch.GetOpenValue(oIndex)))
            Next
        Next
        'To add space make 10% more
        NVSMaximumWayTimeEntryToDisplay = New Decimal(Convert.ToDouble(NVSMaximumWayTimeEntryToDisplay) * 1.1)
        If NVSMaximumWayTimeEntryToDisplay > 100 Then
            NVSMaximumWayTimeEntryToDisplay = (Math.Round(NVSMaximumWayTimeEntryToDisplay / 10D) * 10)
        End If
        If NVSMaximumWayTimeEntryToDisplay = System.Decimal.Zero Then
            NVSMaximumWayTimeEntryToDisplay = m_NVSWaySensorLenght
        End If
    End Function

    ''' <summary>
    ''' True once at least one NVS channel exists, whether it was loaded from the file or added
    ''' through SetNewNVSChannelCount.
    ''' </summary>
    Public ReadOnly Property isNVSChannelCountRecieved() As Boolean
        Get
            Return m_NVSChannels.Count <> 0
        End Get
    End Property

    ''' <summary>
    ''' Reading replaces a zero cycle time with 30 in the field itself, without marking the tool
    ''' changed. Setting marks both the tool and the NVS data as changed.
    ''' </summary>
    Public Property NVSCycleTime() As Integer
        Get
            If m_NVSCycleTime = 0 Then m_NVSCycleTime = 30
            Return m_NVSCycleTime
        End Get
        Set(ByVal value As Integer)
            m_NVSCycleTime = value
            m_ChangesMade = True
            m_NVSChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Reading replaces a length of zero or less with 400 in the field itself, without raising any
    ''' change flag. Setting raises both flags.
    ''' </summary>
    Public Property NVSWaySensorLenght() As Integer
        Get
            If m_NVSWaySensorLenght <= 0 Then m_NVSWaySensorLenght = 400
            Return m_NVSWaySensorLenght
        End Get
        Set(ByVal value As Integer)
            m_NVSWaySensorLenght = value
            m_ChangesMade = True
            m_NVSChangesMade = True
        End Set
    End Property

    Public ReadOnly Property isNVSTypeTimeBased() As Boolean
        Get
            Return (m_NVSType = eNVSType.Time_WithEndContacts Or m_NVSType = eNVSType.Time_WithoutEndContacts)
        End Get
    End Property

    ''' <summary>
    ''' Read-and-clear. Each read returns the pending flag and resets it, so only the first caller
    ''' after a change sees True, and an immediate second read gives False.
    ''' </summary>
    Public ReadOnly Property isNVSChangesMade() As Boolean
        Get
            Dim retvalue As Boolean = m_NVSChangesMade
            Me.m_NVSChangesMade = False
            Return retvalue
        End Get
    End Property

    Public ReadOnly Property isNVSTypeWayBased() As Boolean
        Get
            Return (m_NVSType = eNVSType.Way_WithEndContacts Or m_NVSType = eNVSType.Way_WithoutEndContacts)
        End Get
    End Property

    Public Property NVSType() As eNVSType
        Get
            Return m_NVSType
        End Get
        Set(ByVal value As eNVSType)
            m_NVSType = value
            Me.m_ChangesMade = True
            Me.m_NVSChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Every non-time type, which covers both way types, is shown in millimetres.
    ''' </summary>
    Public ReadOnly Property NVSUnitText() As String
        Get
            Select Case m_NVSType
                Case eNVSType.Time_WithoutEndContacts, eNVSType.Time_WithEndContacts
                    Return "Sec."
                Case Else
                    Return "mm"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Upper input limit for NVS entries, taken from the raw fields. Time types give the cycle time
    ''' field as stored, and way types give the sensor length field.
    ''' </summary>
    Public ReadOnly Property NVSMaxInputValue() As Double
        Get
            Select Case m_NVSType
                Case eNVSType.Time_WithoutEndContacts, eNVSType.Time_WithEndContacts
                    Return m_NVSCycleTime
                Case Else
                    Return m_NVSWaySensorLenght
            End Select
        End Get
    End Property

    Public ReadOnly Property NVSChannels() As NVSChannels
        Get
            Return m_NVSChannels
        End Get
    End Property

    ''' <summary>
    ''' Accepts 0 to 32 channels and returns False when the count is unchanged or out of range.
    ''' Shrinking keeps the first channels in a new collection. Growing appends new channels
    ''' numbered after the existing ones, so going from 3 to 5 adds channels 4 and 5. On success
    ''' both the tool and NVS change flags are raised.
    ''' </summary>
    Public Function SetNewNVSChannelCount(ByVal NewChannelCount As Integer) As Boolean
        If NewChannelCount = Me.NVSChannels.Count Then
            Return False
        ElseIf NewChannelCount > 32 Or NewChannelCount < 0 Then
            Return False
        End If
        If NewChannelCount < m_NVSChannels.Count Then
            Dim newChannels As New NVSChannels()
            For n As Integer = 0 To NewChannelCount - 1
                newChannels.Add(m_NVSChannels(n))
            Next
            m_NVSChannels = newChannels
        Else
            Dim OldCount As Integer = m_NVSChannels.Count
            Dim DeltaChannel As Integer = NewChannelCount - OldCount
            For n As Integer = 1 To DeltaChannel
                Dim ch As New NVSChannel(Me, OldCount + n)
                m_NVSChannels.Add(ch)
            Next
        End If
        m_ChangesMade = True
        m_NVSChangesMade = True
        Return True
    End Function

    ''' <summary>
    ''' Derives one tool status from the zones' diagnostic states, tested in a fixed order. All
    ''' zones not done gives DiagNotDone, and so does an empty zone list, since 0 equals 0. Any zone
    ''' between not done and part 1 OK gives Part1Failed, and all at part 1 OK gives Part1OK. Any
    ''' zone between part 1 OK and part 2 OK gives Part2Failed, and all at part 2 OK or inactive
    ''' gives Part2OK. A remaining mix where every zone is at least part 1 OK falls back to Part1OK.
    ''' Later tests rely on the earlier ones having ruled out lower states.
    ''' </summary>
    Public ReadOnly Property DiagnosticStatus() As eToolDiagStatus
        Get
            '--------Es wurde noch keine Diagnose durchgeführt------
            Dim counter As Integer = 0
            counter = 0
            For Each zn As Zone In Me.Zones
                If zn.Diagnostic.Status = eZoneDiagStatus.zdeDiagNotDone Then counter += 1
            Next
            If counter = Me.Zones.Count Then Return eToolDiagStatus.DiagNotDone
            '-------Teil 1--------
            counter = 0
            'Die Diagnose wurde noch nicht abgeschlossen
            For Each zn As Zone In Me.Zones
                ' One zone in this range is enough, so the loop stops at the first.
                If zn.Diagnostic.Status > eZoneDiagStatus.zdeDiagNotDone And zn.Diagnostic.Status < eZoneDiagStatus.zdePart1NoError Then
                    counter += 1
                    Exit For
                End If
            Next
            If counter > 0 Then Return eToolDiagStatus.Part1Failed

            counter = 0
            'Die Prüfung TImeOut, Sicherung, Isolation, Fühler und mechaniker Sensor wurde abgeschlossen
            For Each zn As Zone In Me.Zones
                If zn.Diagnostic.Status = eZoneDiagStatus.zdePart1NoError Then counter += 1
            Next
            If counter = Me.Zones.Count Then Return eToolDiagStatus.Part1OK

            '-------Teil 2--------
            counter = 0
            'Die Teil 2 Diagnose wurde noch nicht abgeschlossen
            For Each zn As Zone In Me.Zones
                If zn.Diagnostic.Status > eZoneDiagStatus.zdePart1NoError And zn.Diagnostic.Status < eZoneDiagStatus.zdePart2NoError Then
                    counter += 1
                    Exit For
                End If
            Next
            If counter > 0 Then Return eToolDiagStatus.Part2Failed

            counter = 0
            'Die Prüfung NTC NVS wurde abgeschlossen
            For Each zn As Zone In Me.Zones
                ' Inactive zones count as finished here, unlike in the part 1 tests, so a tool
                ' with some zones switched off can still reach Part2OK.
                If zn.Diagnostic.Status = eZoneDiagStatus.zdePart2NoError Or zn.isActiv = False Then counter += 1
            Next
            If counter = Me.Zones.Count Then Return eToolDiagStatus.Part2OK

            counter = 0
            For Each zn As Zone In Me.Zones
                If zn.Diagnostic.Status >= eZoneDiagStatus.zdePart1NoError Then counter += 1
            Next
            If counter = Me.Zones.Count Then Return eToolDiagStatus.Part1OK
            Return eToolDiagStatus.Undefined
        End Get
    End Property

    ''' <summary>
    ''' With CheckOnly, which is the default, it only reports whether the report file is still
    ''' absent, so a caller can ask before overwriting. Otherwise it stamps the diagnostic time and
    ''' saves, so the tool file carries the diagnostic attributes. It then copies that file to the
    ''' USB directory as Name.FDF or, without a stick, sends its text to the tool server. Any
    ''' exception gives False.
    ''' </summary>
    Public Function ExportDiagnosticReport(Optional ByVal CheckOnly As Boolean = True) As Boolean
        Try
            If clsMain.isUSBStickAvailable() Or Base.Tools.isToolServerAvailable Then
                ' The report path is always built from the USB directory name, also when only the
                ' tool server is reachable, and the CheckOnly answer refers to that path. With
                ' neither a stick nor the server, the method returns False untouched.
                Dim reportFile As New FileInfo(Path.Combine(clsMain.GetUSBDirName, Me.Name & ".FDF"))
                '-------Es soll nur geprüft werden ob das File schon existiert--------
                If CheckOnly Then
                    Return Not reportFile.Exists
                End If
                ' An existing report is deleted first, so the new copy starts from a fresh file.
                If reportFile.Exists Then reportFile.Delete()
                '---Vor dem Export muss noch die Diagnosezeit aktualisiert werden----
                m_DiagnosticDateTime = Now
                'Alle Informationen müssen nochmals gespeichert werden
                Me.Save()
                If clsMain.isUSBStickAvailable() Then
                    ' Copies the just-saved tool file byte for byte, so the report is identical to
                    ' the .FTF that Save wrote.
                    File.WriteAllBytes(reportFile.FullName, File.ReadAllBytes(m_File.FullName))
                Else
                    Base.ToolClient.SendGraphToServer(Me.Name & ".FDF", File.ReadAllText(m_File.FullName))
                End If
                Return True
            End If
        Catch ex As Exception
            'kein Einstick angeschlossen
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes the zones' long-term curve data as semicolon-separated text named Name_CURVE_DATA.CSV
    ''' to the USB stick. Without a stick, it sends the same text to the tool server and returns the
    ''' server call's result. CheckOnly works as in ExportDiagnosticReport but only on the USB
    ''' route, and any exception gives False.
    ''' </summary>
    Public Function ExportCurveData(Optional ByVal CheckOnly As Boolean = True) As Boolean
        Try
            If clsMain.isUSBStickAvailable() Then
                'Der Export wird auf den USB-Stick durchgeführt
                Dim file As New FileInfo(Path.Combine(clsMain.GetUSBDirName, Me.Name & "_CURVE_DATA.CSV"))
                '-------Es soll nur geprüft werden ob das File schon existiert--------
                If CheckOnly Then
                    Return Not file.Exists
                End If
                If file.Exists Then file.Delete()
                ' AppendText on the just-deleted file creates it anew, so writing starts from an
                ' empty file.
                Dim writer As StreamWriter = file.AppendText
                writer.Write(BuildLines)
                writer.Flush()
                writer.Close()
                '---------------------------------------------------------------------------
                Return True
            ElseIf Base.Tools.isToolServerAvailable Then
                Return Base.ToolClient.SendGraphToServer(Me.Name & "_CURVE_DATA.CSV", BuildLines())
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the CSV text in this order: a line of active zone captions, an empty line, a header
    ''' line, then 3600 rows for seconds 0 to 3599. Each active zone adds three columns per row: set
    ''' temperature, actual temperature and rate level from its long-term storage. Inactive zones
    ''' are left out of every line, so the header and data columns stay aligned.
    ''' </summary>
    Private Function BuildLines() As String
        ' The capacity is an estimate of 12 characters per value slot per second per zone plus
        ' 1000 for headers. For example, 4 zones reserve 173,800 characters.
        Dim retvalue As New StringBuilder(Me.Zones.Count * 3600 * 12 + 1000)
        Dim tmpStr As String = "Zones;"
        With retvalue
            For Each zn As Zone In Me.Zones
                If zn.isActiv = True Then
                    ' Each caption is followed by three separators so it sits over the first of
                    ' that zone's three data columns, giving a line such as Zones;Z1;;;Z2;;; above
                    ' Second;T-SET 1;T-CUR 1;Y-RAT 1;.
                    tmpStr &= zn.Caption & ";;;"
                End If
            Next
            .AppendLine(tmpStr)
            .AppendLine("")
            tmpStr = "Second;"
            For Each zn As Zone In Me.Zones
                If zn.isActiv = True Then
                    tmpStr &= "T-SET " & zn.No.ToString & ";"
                    tmpStr &= "T-CUR " & zn.No.ToString & ";"
                    tmpStr &= "Y-RAT " & zn.No.ToString & ";"
                End If
            Next
            .AppendLine(tmpStr)
            ' A clone of the current number format is changed, leaving the culture itself as it
            ' was. Values always use a comma as decimal separator and spell NaN out, whatever the
            ' machine's culture says.
            Dim oFormatInfo As Globalization.NumberFormatInfo = CType(Globalization.NumberFormatInfo.CurrentInfo.Clone(), Globalization.NumberFormatInfo)
            oFormatInfo.NaNSymbol = "NaN"
            oFormatInfo.NumberDecimalSeparator = ","
            For indexTime As Integer = 0 To 3599
                ' Every 100 rows the Windows Forms message queue is pumped, so the user interface
                ' keeps responding during the 3600-row build. Other UI handlers can also run at
                ' these points.
                If indexTime Mod 100 = 0 Then System.Windows.Forms.Application.DoEvents()
                .Append(indexTime.ToString)
                .Append(";")
                For Each zn As Zone In Me.Zones
                    If zn.isActiv = True Then
                        .Append(zn.GetLongTermStorageValue(eLongTermEntryTyp.TempSetPoint, indexTime).ToString(oFormatInfo))
                        .Append(";")
                        .Append(zn.GetLongTermStorageValue(eLongTermEntryTyp.TempActual, indexTime).ToString(oFormatInfo))
                        .Append(";")
                        .Append(zn.GetLongTermStorageValue(eLongTermEntryTyp.RateLevelActual, indexTime).ToString(oFormatInfo))
                        .Append(";")
                    End If
                Next
                .AppendLine("")
            Next
        End With
        Return retvalue.ToString()
    End Function

    ''' <summary>
    ''' Creates a fresh tool named Name whose file is Name.FTF in the tools folder, with nothing
    ''' read from or written to disk. It gets one zone per device zone numbered from 1, ten lettered
    ''' groups and empty NVS and DMS data. It is flagged as changed, so ChangesMade reports it as
    ''' unsaved.
    ''' </summary>
    Public Sub New(ByVal Name As String, Optional ByVal isDocuTool As Boolean = False)
        m_File = New FileInfo(Path.Combine(ToolsPath.FullName, Name & ".FTF"))
        'Setvalue
        m_Name = Name
        m_Zones = New Zones()
        m_Groups = New Groups()
        m_Username = ""
        m_Comment = ""
        m_PowerInstalled = 0
        m_HeatThroughingTime = 0
        m_StartupPowerReduction = 100
        m_RFID = ""

        m_LogBook = New LogBook(Me)
        m_NVSChannels = New NVSChannels()
        m_DMSData = New DMSData()
        For p As Integer = 1 To Base.SystemSettings.DeviceZoneCount
            m_Zones.Add(New Zone(Me, p))
        Next p
        Dim GName As String
        ' The group letters skip I, so the tenth group is K.
        For Each GName In New String() {"A", "B", "C", "D", "E", "F", "G", "H", "J", "K"}
            m_Groups.Add(New Group(Me, GName))
        Next
        ' ReDim gives ten slots holding Nothing. isPictureDefined treats Nothing like an empty
        ' name, because VB string comparison equates the two.
        ReDim m_PictureNames(9)
        m_KilowattHours = 0
        Me.m_ChangesMade = True
    End Sub

    ''' <summary>
    ''' Lets other code in the assembly flag the NVS data as changed without going through a
    ''' property setter.
    ''' </summary>
    Friend Sub SetNVSChangesMade()
        m_NVSChangesMade = True
    End Sub

    ''' <summary>
    ''' Loads a tool from an XML file. Defaults are set first, and then a forward-only XmlTextReader
    ''' walks every element. Attributes of the Tool element overwrite the defaults. The reader is
    ''' passed, positioned on the element, to the Zone, Group and NVSChannel constructors and to
    ''' DMSData.AddChannel. Zones start empty here, unlike in the name constructor, so the zone
    ''' count comes from the file, and with isDocuTool zones are loaded in that mode too.
    ''' </summary>
    Public Sub New(ByVal ToolFile As FileInfo, Optional ByVal isDocuTool As Boolean = False)
        m_File = ToolFile
        m_Zones = New Zones()
        m_Groups = New Groups()
        '-------Setvalues------------
        m_Name = Me.Name
        m_Username = ""
        m_Comment = ""
        m_PowerInstalled = 0
        m_HeatCurrentAlarmBand = 25
        m_BoostTime = 0
        m_TempUpperLevel = 10.0
        m_TempLowerLevel = 10.0
        m_MaxTemp = 500
        m_ReductionTemp = 100.0
        m_ReductionTime = 2
        m_OriginalZoneCount = 0
        m_HeatThroughingTime = 0
        m_StartupPowerReduction = 100
        m_RFID = ""
        '------------------
        m_LogBook = New LogBook(Me)
        m_NVSChannels = New NVSChannels()
        m_DMSData = New DMSData()
        ' Declared outside the Try, so the Catch block can close a reader that was opened before
        ' the failure.
        Dim xmlreader As XmlReader = Nothing

        Try
            ' XmlResolver is set to Nothing, so the reader resolves no external references while
            ' parsing.
            xmlreader = New XmlTextReader(m_File.FullName) With {.XmlResolver = Nothing}
            With xmlreader
                Do While .Read()
                    Select Case .NodeType
                        Case XmlNodeType.Element
                            ' Element names are compared in upper case, so tag case in the file
                            ' does not matter. Any other element, such as the root or the Zones
                            ' and Groups wrappers, is passed over.
                            Select Case .Name.ToUpper
                                Case "TOOL"
                                    Dim zp As Integer
                                    ' Steps through the Tool element's attributes with
                                    ' MoveToNextAttribute, matching each upper-cased name, and the
                                    ' same pass also catches PictureN attributes further down.
                                    ' Numbers are converted with CType or StringToDouble, so a
                                    ' malformed value raises an exception that ends the whole
                                    ' load.
                                    For zp = 0 To .AttributeCount
                                        .MoveToNextAttribute()
                                        Select Case .Name.ToUpper
                                            Case "NAME" : m_Name = .Value
                                            Case "MATERIAL" : m_Material = .Value
                                            Case "USERNAME" : m_Username = .Value
                                            Case "COMMENT" : m_Comment = .Value
                                            Case "INSTALLEDPOWER" : m_PowerInstalled = StringToDouble(.Value)
                                            Case "MAXTEMP" : m_MaxTemp = StringToDouble(.Value)
                                            Case "MINTEMP" : m_MinTemp = StringToDouble(.Value)
                                            Case "INDOORTEMP" : m_IndoorTemp = StringToDouble(.Value)
                                            Case "REDUCTION" : m_ReductionTemp = StringToDouble(.Value)
                                            Case "REDUCTIONTIME" : m_ReductionTime = CType(.Value, Integer)
                                            Case "SWITCHOFFTIME" : m_SwitchOffDelay = CType(.Value, Integer)
                                            Case "BOOSTTIME" : m_BoostTime = StringToDouble(.Value)
                                            Case "TEMPUPPERLEVEL" : m_TempUpperLevel = StringToDouble(.Value)
                                            Case "TEMPLOWERLEVEL" : m_TempLowerLevel = StringToDouble(.Value)
                                            ' Booleans are compared with Boolean.TrueString in
                                            ' upper case. Any other text, including an empty
                                            ' value, counts as False.
                                            Case "AUTOADAPTION" : m_AutoAdaption = (.Value.ToUpper = Boolean.TrueString.ToUpper)
                                            Case "HEATTHROUGHTIME" : m_HeatThroughingTime = CType(.Value, Integer)
                                            ' Some files store a boolean synchronisation flag
                                            ' instead of a HeatupType number: True maps to
                                            ' ZoneSynchronisation, anything else to Standard. If
                                            ' both attributes are present, the later one in the
                                            ' element wins, and Save writes only HeatupType.
                                            Case "HEATUPSYNCHRONIZATION"
                                                If .Value.ToUpper = Boolean.TrueString.ToUpper Then
                                                    m_HeatupType = eHeatupType.ZoneSynchronisation
                                                Else
                                                    m_HeatupType = eHeatupType.Standard
                                                End If
                                            Case "HEATUPTYPE" : m_HeatupType = CType(.Value, eHeatupType)
                                            Case "RFID"
                                                ' A numeric RFID equal to zero is stored as empty,
                                                ' so "0" or "000" gives no RFID, while "0042" keeps
                                                ' its text. Non-numeric values are taken unchanged.
                                                If IsNumeric(.Value) Then
                                                    If CType(.Value, Long) = 0 Then
                                                        m_RFID = ""
                                                    Else
                                                        m_RFID = .Value
                                                    End If
                                                Else
                                                    m_RFID = .Value
                                                End If
                                            Case "HEATCURRENTALARMBAND" : m_HeatCurrentAlarmBand = CType(.Value, Integer)
                                            Case "RATELEVELBORDER" : m_RateLevelBorder = CType(.Value, Integer)
                                            Case "STARTUPTIME" : m_StartupTime = CType(.Value, Integer)
                                            ' Labels like this one are upper-cased at run time, so
                                            ' they match the upper-cased attribute name just as
                                            ' the literal labels do.
                                            Case "StartupPowerReduction".ToUpper : m_StartupPowerReduction = CType(.Value, Integer)
                                            Case "PARAMETERP" : m_Parameter_P = CType(.Value, Double)
                                            Case "PARAMETERI" : m_Parameter_I = CType(.Value, Double)
                                            Case "PARAMETERD" : m_Parameter_D = CType(.Value, Double)
                                            Case "NVSTYPE" : m_NVSType = CType(.Value, eNVSType)
                                            Case "NVSWAYSENSORLENGHT" : m_NVSWaySensorLenght = CType(.Value, Integer)
                                            Case "NVSCYCLETIME" : m_NVSCycleTime = CType(.Value, Integer)
                                            Case "NVSACTIVE" : m_NVSIsActive = CType(.Value, Boolean)
                                            ' Diagnosis attributes are kept only for documentation
                                            ' tools and are dropped for normal ones. Save writes
                                            ' new diagnosis attributes only after a diagnostic
                                            ' export.
                                            Case "DiagnosticDeviceType".ToUpper
                                                If isDocuTool Then m_DocuDiagnosticDeviceType = .Value
                                            Case "DiagnosticDeviceSerialNumber".ToUpper
                                                If isDocuTool Then m_DocuDiagnosticDeviceSerialNumber = .Value
                                            Case "DiagnosticStatus".ToUpper
                                                If isDocuTool Then m_DocuDiagnosticStatus = CType(.Value, Integer)
                                            Case "DiagnosticDateTime".ToUpper
                                                If isDocuTool Then m_DocuDiagnosticDateTime = .Value
                                            Case "SoftwareVersion".ToUpper
                                                Me.m_SoftwareVersion = .Value
                                                '---V9.2---
                                            Case "DMSChannelCount".ToUpper : m_DMSData.ChannelCount = CType(.Value, Integer)
                                            Case "DMSCycleTime".ToUpper : m_DMSData.CycleTime = CType(.Value, Integer)
                                            Case "DMSMaxPressure".ToUpper : m_DMSData.MaxPressure = CType(.Value, Integer)
                                            Case "InvertDMSAlarm".ToUpper : m_DMSData.InvertAlarm = CType(.Value, Boolean)
                                                '-----Seit V9.2.06-----
                                            Case "MaximumBadCount".ToUpper : m_DMSData.MaximumBadCountPercentage = CType(.Value, Integer)
                                            Case "MaximumBadCountReferenceCount".ToUpper : m_DMSData.MaximumBadCountReferenceCount = CType(.Value, Integer)
                                            Case "Voltage".ToUpper : m_Voltage = CType(.Value, Integer)
                                            Case "SGMReadyTime".ToUpper : m_SGMReadyTime = CType(.Value, Integer)
                                        End Select
                                        ' Attribute names longer than seven characters that start
                                        ' with PICTURE carry a slot number after the prefix:
                                        ' Picture1 fills slot 0 and Picture10 fills slot 9.
                                        ' Numbers outside 1 to 10 are ignored. The test runs for
                                        ' every attribute, after the Select Case.
                                        If .Name.Length > 7 Then
                                            If .Name.ToUpper.Substring(0, 7) = "PICTURE" Then
                                                Dim PicNo As Integer = (CType(.Name.Substring(7), Integer))
                                                If PicNo >= 1 And PicNo <= 10 Then
                                                    m_PictureNames(PicNo - 1) = .Value
                                                End If
                                            End If
                                        End If
                                    Next
                                Case "ZONE"
                                    ' Every Zone element is counted, but only as many are loaded
                                    ' as the device supports. A file with 24 zones on a 16-zone
                                    ' device loads 16 and reports an OriginalZoneCount of 24.
                                    m_OriginalZoneCount += 1
                                    'Nur Zonen laden welche auch im System definiert sind
                                    If m_Zones.Count < Base.SystemSettings.DeviceZoneCount Then
                                        ' The Zone reads its own settings from the reader
                                        ' positioned on this element.
                                        m_Zones.Add(New Zone(Me, xmlreader, isDocuTool))
                                    End If
                                Case "GROUP"
                                    m_Groups.Add(New Group(Me, xmlreader))
                                Case "NVSCHANNEL"
                                    m_NVSChannels.Add(New NVSChannel(Me, xmlreader))
                                Case "DMSCHANNEL"
                                    m_DMSData.AddChannel(xmlreader)
                            End Select
                    End Select
                Loop
                .Close()
            End With
            '-----Das TDermostart wurde noch ohne Leistungsschätzung abgespeichert--- 
            '-----Also dann automatisch berechnen
            If m_PowerInstalled = 0 Then CalculateToolPowerInstalled()

            'Setvalues
            m_KilowattHours = 0
            'Einlesen der Zonen ist abgeschlossen
            m_ChangesMade = False
        Catch ex As Exception
            ' The reader is closed before the error is rethrown, and the tool file name is added
            ' to the message. The file stays, so the caller can keep it aside.
            If xmlreader IsNot Nothing Then xmlreader.Close()
            ' The original exception is kept as InnerException, so the cause, such as a bad number
            ' in an attribute, stays available to the caller.
            Throw New Exception("Error loading tool '" & ToolFile.Name & "'.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the whole tool as XML in three stages. The new content goes to Name.tmp, the current
    ''' file is copied to Name.bak and deleted, and the temp file is copied into place and removed.
    ''' The old file is only touched after the temp file is complete, so a failure while writing
    ''' leaves it intact. Child objects write their own elements into the shared writer, and only
    ''' the tool's own change flag is cleared here.
    ''' </summary>
    Public Sub Save() 'Entspricht v2.1 von Xml-Save
        'Zuerst das neu abzuspeichernde File als tmp-File erstellen
        Dim TmpFile As New FileInfo(Path.Combine(ToolsPath.FullName, m_Name & ".tmp"))
        If TmpFile.Exists Then TmpFile.Delete()
        Dim writer As New XmlTextWriter(TmpFile.FullName, Encoding.UTF8)
        With writer
            .Indentation = 8
            .IndentChar = " "c
            .WriteStartDocument()
            ' The root element carries a format version of 1 and holds one Tool element followed
            ' by the Zones, Groups, NVSChannels and DMSChannels sections, each filled by its
            ' members' own Save.
            .WriteStartElement("fitronTP")
            .WriteAttributeString("Version", "1")
            .WriteStartElement("Tool")
            .WriteAttributeString("Name", m_Name)
            .WriteAttributeString("Material", m_Material)
            .WriteAttributeString("UserName", m_Username)
            .WriteAttributeString("Comment", m_Comment)
            ' A stored power below 0.1 is treated as unset and replaced by the sum over active
            ' regulation zones. For example, two zones of 4 A at 230 V give 1840.
            If m_PowerInstalled < 0.1 Then
                .WriteAttributeString("InstalledPower", DoubleToString(PowerActualInstalled()))
            Else
                .WriteAttributeString("InstalledPower", DoubleToString(m_PowerInstalled))
            End If
            .WriteAttributeString("Voltage", CType(Base.SystemSettings.MainsVoltage, String))

            .WriteAttributeString("MaxTemp", m_MaxTemp.ToString)
            .WriteAttributeString("MinTemp", m_MinTemp.ToString)
            .WriteAttributeString("IndoorTemp", m_IndoorTemp.ToString)
            .WriteAttributeString("Reduction", DoubleToString(m_ReductionTemp))
            .WriteAttributeString("ReductionTime", m_ReductionTime.ToString)
            .WriteAttributeString("SwitchOffTime", m_SwitchOffDelay.ToString)
            .WriteAttributeString("BoostTemp", DoubleToString(m_BoostTime))
            .WriteAttributeString("BoostTime", m_BoostTime.ToString)
            .WriteAttributeString("TempUpperLevel", DoubleToString(m_TempUpperLevel))
            .WriteAttributeString("TempLowerLevel", DoubleToString(m_TempLowerLevel))
            .WriteAttributeString("AutoAdaption", m_AutoAdaption.ToString)
            '-------V6.4---------
            .WriteAttributeString("RFID", m_RFID)
            '--------V1.2-------
            .WriteAttributeString("HeatupType", CType(m_HeatupType, Integer).ToString)
            .WriteAttributeString("HeatCurrentAlarmband", m_HeatCurrentAlarmBand.ToString)
            .WriteAttributeString("HeatThroughTime", m_HeatThroughingTime.ToString)
            .WriteAttributeString("RateLevelBorder", m_RateLevelBorder.ToString)
            .WriteAttributeString("StartupTime", m_StartupTime.ToString)
            .WriteAttributeString("StartupPowerReduction", m_StartupPowerReduction.ToString)
            .WriteAttributeString("ParameterP", DoubleToString(m_Parameter_P))
            .WriteAttributeString("ParameterI", m_Parameter_I.ToString)
            .WriteAttributeString("ParameterD", m_Parameter_D.ToString)
            ' The diagnostic attributes are written only after ExportDiagnosticReport has stamped
            ' a time. The status is recomputed from the zones at save time, and the time is stored
            ' as a Windows file time number.
            If (m_DiagnosticDateTime <> Date.MinValue) Then
                .WriteAttributeString("DiagnosticDeviceType", "FitronTP")
                .WriteAttributeString("DiagnosticDeviceSerialNumber", Base.SystemSettings.SerialNumber)
                .WriteAttributeString("DiagnosticStatus", CType(Me.DiagnosticStatus(), Integer).ToString)
                .WriteAttributeString("DiagnosticDateTime", m_DiagnosticDateTime.ToFileTime.ToString)
            End If
            ' All ten picture attributes are written, with empty slots as empty values, so loading
            ' restores every slot by its number.
            For n As Integer = 1 To 10
                .WriteAttributeString("Picture" & n.ToString, m_PictureNames(n - 1))
            Next
            .WriteAttributeString("NVSActive", m_NVSIsActive.ToString)
            .WriteAttributeString("NVSType", CType(m_NVSType, Integer).ToString)
            .WriteAttributeString("NVSWaySensorLenght", m_NVSWaySensorLenght.ToString)
            .WriteAttributeString("NVSCycleTime", m_NVSCycleTime.ToString)
            .WriteAttributeString("SoftwareVersion", SellatorBase.SoftwareVersion)
            .WriteAttributeString("DMSChannelCount", m_DMSData.ChannelCount.ToString)
            .WriteAttributeString("DMSCycleTime", m_DMSData.CycleTime.ToString)
            .WriteAttributeString("DMSMaxPressure", m_DMSData.MaxPressure.ToString)
            .WriteAttributeString("InvertDMSAlarm", CType(m_DMSData.InvertAlarm, String))
            .WriteAttributeString("MaximumBadCount", CType(m_DMSData.MaximumBadCountPercentage, String))
            .WriteAttributeString("MaximumBadCountReferenceCount", CType(m_DMSData.MaximumBadCountReferenceCount, String))
            .WriteAttributeString("SGMReadyTime", CType(m_SGMReadyTime, String))
            .WriteEndElement()
            .WriteStartElement("Zones")
            ' Zones are saved in list order. After a shrink through SetNewZoneCount, only the kept
            ' zones are written.
            For p As Integer = 1 To m_Zones.Count
                m_Zones(p - 1).Save(writer)
            Next
            .WriteEndElement()
            .WriteStartElement("Groups")
            For n As Integer = 1 To m_Groups.Count
                m_Groups(n - 1).Save(writer)
            Next
            .WriteEndElement()
            '-----NVS------
            .WriteStartElement("NVSChannels")
            For n As Integer = 1 To m_NVSChannels.Count
                m_NVSChannels(n - 1).Save(writer)
            Next
            .WriteEndElement()
            '-----DMS------
            .WriteStartElement("DMSChannels")
            For n As Integer = 1 To m_DMSData.Channels.Count
                m_DMSData.Channels(n - 1).Save(writer)
            Next
            .WriteEndElement()
            .WriteEndElement() 'fitronTP
            .WriteEndDocument()
            .Close()
        End With
        'Dann die bestehenden Files umbenennen
        Dim bakFile As New FileInfo(Path.Combine(ToolsPath.FullName, m_Name & ".bak"))
        ' Only one backup generation is kept: the previous .bak is removed before the current file
        ' becomes the new backup.
        If bakFile.Exists Then bakFile.Delete()
        If m_File.Exists Then
            m_File.CopyTo(bakFile.FullName)
            m_File.Delete()
        End If
        'Jetzt die neue Datei kopieren
        TmpFile.CopyTo(m_File.FullName)
        TmpFile.Delete()
        m_ChangesMade = False
    End Sub

    ''' <summary>
    ''' With CheckOnly it only answers whether NewName is free: False if NewName.FTF exists,
    ''' otherwise True. Without CheckOnly, it saves this tool, copies the file to the new name,
    ''' reloads the copy as a separate Tool, renames it and saves it again. This instance keeps its
    ''' own name and file, and FileInfo.CopyTo raises an exception if the target already exists.
    ''' </summary>
    Public Function SaveAs(ByVal NewName As String, ByVal CheckOnly As Boolean) As Boolean
        Dim file As String = Path.Combine(ToolsPath.FullName, NewName & ".FTF")
        If (System.IO.File.Exists(file) And CheckOnly = True) Then Return False
        If CheckOnly Then Return True


        Me.Save()
        Me.m_File.CopyTo(file)
        '-----Den neuen Toolnamen in der Kopie anpassen----
        Dim tl As New Tool(New FileInfo(file))
        tl.SetNewName(NewName)
        tl.Save()
        Return True
    End Function

    ''' <summary>
    ''' Estimates installed power as the sum, over active zones, of each zone's CurrentSetPoint
    ''' times the mains voltage. For example, values of 5 and 3 at 230 V give 1840. The tool is then
    ''' marked changed, although the loading constructor, which calls this when the file stored no
    ''' power, clears the flag afterwards.
    ''' </summary>
    Friend Sub CalculateToolPowerInstalled()
        'Die max verfügbare Leistung wird berechnet. Dabei wird ein laufender Temperaturregler
        'mit mehreren Zonen immer als 100%iger Verbraucher angenommen.
        Dim tmpPowerInstalled As Double = 0
        For Each zn As Zone In m_Zones
            If zn.isActiv Then
                tmpPowerInstalled += zn.CurrentSetPoint * Base.SystemSettings.MainsVoltage
            End If
        Next

        m_PowerInstalled = tmpPowerInstalled
        m_ChangesMade = True
    End Sub

    Public ReadOnly Property Logbook() As LogBook
        Get
            Return m_LogBook
        End Get
    End Property

    ''' <summary>
    ''' Default indexer: tool(3) gives the full path of picture 3 inside PicturePath. An unset slot
    ''' or a number outside 1 to 10 gives an empty string. For a set slot, reading it also creates
    ''' the picture folder if it is missing.
    ''' </summary>
    Default Public ReadOnly Property GetPictureFileName(ByVal PicNo As Integer) As String
        Get
            If PicNo >= 1 And PicNo <= 10 Then
                If m_PictureNames(PicNo - 1) <> "" Then
                    Return Path.Combine(PicturePath.FullName, m_PictureNames(PicNo - 1))
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Folder named after the tool inside the tools folder. Every read creates it when it is
    ''' missing, so callers can copy into it at once.
    ''' </summary>
    Public ReadOnly Property PicturePath() As DirectoryInfo
        Get
            Dim retvalue As New DirectoryInfo(Path.Combine(ToolsPath.FullName, Me.Name))
            If retvalue.Exists = False Then retvalue.Create()
            Return retvalue
        End Get
    End Property

    ''' <summary>
    ''' An empty source name clears the slot. Otherwise the image is copied into the picture folder
    ''' unless a file with that name is already there, in which case the existing file is kept, and
    ''' the slot stores only the file name. Numbers outside 1 to 10 return False.
    ''' </summary>
    Public Function DefinePicture(ByVal SourceImageFileName As String, ByVal PicNo As Integer) As Boolean
        If PicNo >= 1 And PicNo <= 10 Then
            '------Picture löschen-----
            If SourceImageFileName = "" Then
                m_PictureNames(PicNo - 1) = ""
                m_ChangesMade = True
            Else
                Dim pic As New FileInfo(SourceImageFileName)
                If File.Exists(Path.Combine(Me.PicturePath.FullName, pic.Name)) = False Then
                    pic.CopyTo(Path.Combine(Me.PicturePath.FullName, pic.Name), True)
                End If

                m_PictureNames(PicNo - 1) = pic.Name
                m_ChangesMade = True
                pic = Nothing
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A slot holding Nothing or an empty string counts as undefined, since VB string comparison
    ''' treats the two alike.
    ''' </summary>
    Public Function isPictureDefined(ByVal PicNo As Integer) As Boolean
        If PicNo >= 1 And PicNo <= 10 Then
            If m_PictureNames(PicNo - 1) <> "" Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True as soon as any of the ten slots holds a name.
    ''' </summary>
    Public ReadOnly Property isLeastOnePictureViewDefined() As Boolean
        Get
            isLeastOnePictureViewDefined = False
            For n As Integer = 1 To 10
                If isPictureDefined(n) Then
                    isLeastOnePictureViewDefined = True
                    Exit For
                End If
            Next
        End Get
    End Property

    Public Sub ResetZoneValues()
        'Die an mehreren Orten aufgerufene Routine
        If isDefaultTool() = True Then
            '-------Die Zonen auf Toolwerte zurücksetzen------
            For Each zn As Zone In Me.Zones
                zn.Parameter_P = Parameter_P
                zn.Parameter_I = Parameter_I
                zn.Parameter_D = Parameter_D
                zn.CurrentSetPoint = 0.0
                zn.TempReduction = 100.0
                zn.TempBoost = 0.0
                zn.TempSetPoint = 0.0
                zn.ParallelZoneNo = zn.No
                zn.Name = ""
                zn.RateLevelError = 0
            Next
        End If
    End Sub

    ''' <summary>
    ''' Resets the diagnosis of every zone, so DiagnosticStatus afterwards reflects the zones' reset
    ''' states.
    ''' </summary>
    Public Sub ResetDiagStatus()
        'Die Diagnose bei allen Zonen zurücksetzen
        For Each zn As Zone In Me.Zones
            zn.Diagnostic.ResetStatus()
        Next
    End Sub

    ''' <summary>
    ''' Ends a round of temporary zone edits. If any zone has temporary changes, every zone's
    ''' temporary flag is cleared. Unless SaveUserUserValues is true, each zone also gets its set
    ''' point back from TemporaryTempSetPoint. Passing True keeps the edited values and marks the
    ''' tool changed, and since the parameter is converted with CBool, values such as 1 or "True"
    ''' also work.
    ''' </summary>
    Public Sub ResetTemporaryChangesMadeFlag(Optional ByVal SaveUserUserValues As Object = False)
        If Me.TemporaryChangesMade Then
            For Each zn As Zone In Me.Zones
                zn.TemporaryChangesMade = False
                If Not CBool(SaveUserUserValues) Then zn.TempSetPoint = zn.TemporaryTempSetPoint
            Next
        End If
        If CBool(SaveUserUserValues) Then
            m_ChangesMade = True
        End If
    End Sub

    ''' <summary>
    ''' True when at least one zone, active or not, carries temporary changes.
    ''' </summary>
    Public ReadOnly Property TemporaryChangesMade() As Boolean
        Get
            Dim retvalue As Boolean = False
            For Each zn As Zone In Me.Zones
                If zn.TemporaryChangesMade = True Then
                    retvalue = True
                    Exit For
                End If
            Next
            Return retvalue
        End Get
    End Property

    ''' <summary>
    ''' Returns at once when the tool's own flag is set. Otherwise it checks the zones, then the
    ''' groups, then the NVS channels, each loop stopping at the first change, and checks the DMS
    ''' data in every case.
    ''' </summary>
    Public ReadOnly Property ChangesMade() As Boolean 'Statt Changes
        Get
            If m_ChangesMade Then Return m_ChangesMade
            Dim retvalue As Boolean = False
            For Each zn As Zone In m_Zones
                If zn.ChangesMade = True Then
                    retvalue = True
                    Exit For
                End If
            Next
            If Not retvalue Then
                For Each gp As Group In m_Groups
                    If gp.ChangesMade = True Then
                        retvalue = True
                        Exit For
                    End If
                Next
            End If
            If Not retvalue Then
                For Each ch As NVSChannel In m_NVSChannels
                    If ch.ChangesMade Then
                        retvalue = True
                        Exit For
                    End If
                Next
            End If
            If m_DMSData.ChangesMade Then
                retvalue = True
            End If
            Return retvalue
        End Get
    End Property

    ''' <summary>
    ''' Setting the band marks the tool changed. The loading constructor starts it at 25 when the
    ''' file gives no value.
    ''' </summary>
    Public Property HeatCurrentAlarmBand() As Integer
        Get
            Return m_HeatCurrentAlarmBand
        End Get
        Set(ByVal value As Integer)
            m_HeatCurrentAlarmBand = value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Sums the current of the active zones wired to the given phase connector. When the hardware
    ''' supports diagnostics and no diagnosis is running, the measured diagnostic current is used
    ''' and readings of 100 or more are left out. Otherwise the installed current is used. An
    ''' exception stops the loop, and the sum so far is returned.
    ''' </summary>
    Public Function GetConnectorCurrent(ByVal Connector As ePhaseConnector) As Double
        Dim retvalue As Double = 0
        Try
            For Each zn As Zone In Me.Zones
                If zn.isActiv = True And zn.Connector(Connector) = True Then
                    If Base.Hardware.SupportsHardwareDiagnostic = Device.eHardwareDiagnosticAvailible.Supported And Base.SystemState.SystemDiagMode <> eSystemDiagMode.DiagnoseInProccess Then
                        If zn.DiagnosticCurrent < 100 Then
                            retvalue += zn.DiagnosticCurrent
                        End If
                    Else
                        retvalue += zn.CurrentInstalledValue
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        Return retvalue
    End Function

    Public ReadOnly Property MaxTempDisplay() As Double
        Get
            Return Base.GetDisplayTemp(Me.MaxTemp)
        End Get
    End Property

    Public ReadOnly Property MinTempDisplay() As Double
        Get
            Return Base.GetDisplayTemp(Me.MinTemp)
        End Get
    End Property

    Public ReadOnly Property IndoorTempDisplay() As Double
        Get
            Return Base.GetDisplayTemp(Me.IndoorTemp)
        End Get
    End Property

    ''' <summary>
    ''' Reading caps the value at the sensor maximum, while the field keeps the stored value and
    ''' Save writes it unchanged. Setting a different value also pushes it into every group.
    ''' Assigning the same value does nothing, not even mark the tool changed.
    ''' </summary>
    Public Property MaxTemp() As Double
        Get
            If m_MaxTemp > clsMain.MaxSensortTemp Then
                Return clsMain.MaxSensortTemp
            Else
                Return m_MaxTemp
            End If
        End Get
        Set(ByVal value As Double)
            If value <> m_MaxTemp Then
                m_MaxTemp = value
                For Each gp As Group In m_Groups
                    gp.MaxTemp = value
                Next
                m_ChangesMade = True
            End If
        End Set
    End Property

    Public Property IndoorTemp() As Double
        Get
            Return m_IndoorTemp
        End Get
        Set(ByVal value As Double)
            m_IndoorTemp = value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Works like MaxTemp: a changed value is copied to every group, but reading applies no cap.
    ''' </summary>
    Public Property MinTemp() As Double
        Get
            Return m_MinTemp
        End Get
        Set(ByVal value As Double)
            If value <> m_MinTemp Then
                m_MinTemp = value
                For Each gp As Group In m_Groups
                    gp.MinTemp = value
                Next
                m_ChangesMade = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' A reduction time of 0 switches the reduction timer off, and any other value counts as
    ''' enabled. BoostTimerEnabled treats the boost time the same way.
    ''' </summary>
    Public ReadOnly Property ReductionTimerEnabled() As Boolean
        Get
            Return m_ReductionTime <> 0
        End Get
    End Property

    Public ReadOnly Property ReductionTempDisplay() As Double
        Get
            Return Base.GetDisplayTemp(m_ReductionTemp)
        End Get
    End Property

    Public Property ReductionTemp() As Double
        Get
            Return m_ReductionTemp
        End Get
        Set(ByVal value As Double)
            m_ReductionTemp = value
            m_ChangesMade = True
        End Set
    End Property
    Public Property ReductionTime() As Integer
        Get
            Return m_ReductionTime
        End Get
        Set(ByVal value As Integer)
            m_ReductionTime = value
            m_ChangesMade = True
        End Set
    End Property

    Public ReadOnly Property BoostTimerEnabled() As Boolean
        Get
            Return m_BoostTime <> 0
        End Get
    End Property

    Public Property BoostTime() As Integer
        Get
            Return m_BoostTime
        End Get
        Set(ByVal value As Integer)
            m_BoostTime = value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' The upper and lower levels are converted with GetDisplayTempDiffOnly, while the absolute
    ''' temperatures above use GetDisplayTemp.
    ''' </summary>
    Public ReadOnly Property TempUpperLevelDisplay() As Double
        Get
            Return Base.GetDisplayTempDiffOnly(m_TempUpperLevel)
        End Get
    End Property

    ''' <summary>
    ''' A changed level makes every zone call ResetUpperTempLevel. Assigning the current value again
    ''' triggers nothing and does not mark the tool changed.
    ''' </summary>
    Public Property TempUpperLevel() As Double
        Get
            Return m_TempUpperLevel
        End Get
        Set(ByVal value As Double)
            If value <> m_TempUpperLevel Then
                m_TempUpperLevel = value
                For Each zn As Zone In Me.Zones
                    zn.ResetUpperTempLevel()
                Next
                m_ChangesMade = True
            End If
        End Set
    End Property

    Public ReadOnly Property TempLowerLevelDisplay() As Double
        Get
            Return Base.GetDisplayTempDiffOnly(m_TempLowerLevel)
        End Get
    End Property

    Public Property TempLowerLevel() As Double
        Get
            Return m_TempLowerLevel
        End Get
        Set(ByVal value As Double)
            ' Same rule as TempUpperLevel: only a real change resets every zone's lower level and
            ' marks the tool changed.
            If value <> m_TempLowerLevel Then
                m_TempLowerLevel = value
                For Each zn As Zone In Me.Zones
                    zn.ResetLowerTempLevel()
                Next
                m_ChangesMade = True
            End If
        End Set
    End Property

    Public Property AutoAdaption() As Boolean
        Get
            Return m_AutoAdaption
        End Get
        Set(ByVal value As Boolean)
            m_AutoAdaption = value
            m_ChangesMade = True
        End Set
    End Property

    Public Property HeatupType() As eHeatupType
        Get
            Return m_HeatupType
        End Get
        Set(ByVal value As eHeatupType)
            m_HeatupType = value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Runtime state of the group heat-up. It is not saved, and setting it does not mark the tool
    ''' changed. InitHeatUp sets it to 1, and RunHeatUp raises it step by step.
    ''' </summary>
    Public Property ActualHeatupForwardLevel() As Integer
        Get
            Return m_ActualHeatupForwarLevel
        End Get
        Set(ByVal value As Integer)
            m_ActualHeatupForwarLevel = value
        End Set
    End Property

    ''' <summary>
    ''' Runtime start of the heat-through timing, read by HeatThroughRemainingPeriodString. It is
    ''' not saved.
    ''' </summary>
    Public Property HeatThroughStartTime() As DateTime
        Get
            Return m_HeatThroughStartTime
        End Get
        Set(ByVal value As DateTime)
            m_HeatThroughStartTime = value
        End Set
    End Property

    ''' <summary>
    ''' Remaining heat-through time as mm:ss, built by adding the remaining seconds to an empty
    ''' Date. With 300 seconds set and 70 elapsed, 230 remain and the text is 03:50. A negative
    ''' remainder makes AddSeconds throw, which is caught and gives an empty string, as does a
    ''' heat-through time of zero minutes. The elapsed seconds are taken as an absolute value, so a
    ''' start time in the future also counts as elapsed.
    ''' </summary>
    Public ReadOnly Property HeatThroughRemainingPeriodString() As String
        Get
            If Me.m_HeatThroughingTime = 0 Then Return ""
            Try
                Dim RemainingSeconds As Integer = Me.HeatThroughingTimeSeconds - Math.Abs(CType(DateDiff(DateInterval.Second, m_HeatThroughStartTime, Now), Integer))
                Dim retvalue As New Date
                retvalue = retvalue.AddSeconds(RemainingSeconds)
                Return retvalue.ToString("mm:ss")
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Setting the border clamps every zone's manual rate level to it, so with a border of 60 a
    ''' zone at 80 drops to 60. A changed border is also passed on to all groups. Unlike MaxTemp,
    ''' the tool is marked changed even when the value is the same.
    ''' </summary>
    Public Property RateLevelBorder() As Integer
        Get
            Return m_RateLevelBorder
        End Get
        Set(ByVal value As Integer)
            Dim groupChange As Boolean = value <> m_RateLevelBorder
            m_RateLevelBorder = value
            For Each zn As Zone In Me.Zones
                If zn.RateLevelManual > m_RateLevelBorder Then zn.RateLevelManual = m_RateLevelBorder
            Next
            If groupChange Then
                For Each gp As Group In Me.Groups
                    gp.RateLevelBorder = m_RateLevelBorder
                Next
            End If
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Writes the same minutes field as StartupTimeMinutes.
    ''' </summary>
    Public Property StartupDuration() As Integer
        Get
            Return m_StartupTime
        End Get
        Set(ByVal value As Integer)
            m_StartupTime = value
            m_ChangesMade = True
        End Set
    End Property

    Public Property StartupPowerReduction() As Integer
        Get
            Return m_StartupPowerReduction
        End Get
        Set(ByVal value As Integer)
            m_StartupPowerReduction = value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' A startup time of 0 means no special startup. Otherwise a power reduction other than 100
    ''' selects startup reduction, and exactly 100 selects drying time. For example, 10 minutes with
    ''' a reduction of 70 gives smStartupReduction.
    ''' </summary>
    Public ReadOnly Property StartupMode() As eStartupMode
        Get
            If m_StartupTime = 0 Then Return eStartupMode.smNoSpezialStartup
            If Me.m_StartupPowerReduction <> 100 Then
                Return eStartupMode.smStartupReduction
            Else
                Return eStartupMode.smDryingTime
            End If
        End Get
    End Property

    Public Property Parameter_P() As Double
        Get
            Return m_Parameter_P
        End Get
        Set(ByVal value As Double)
            m_Parameter_P = value
            m_ChangesMade = True
        End Set
    End Property
    Public Property Parameter_I() As Double
        Get
            Return m_Parameter_I
        End Get
        Set(ByVal value As Double)
            m_Parameter_I = value
            m_ChangesMade = True
        End Set
    End Property
    Public Property Parameter_D() As Double
        Get
            Return m_Parameter_D
        End Get
        Set(ByVal value As Double)
            m_Parameter_D = value
            m_ChangesMade = True
        End Set
    End Property

    Public ReadOnly Property PowerInstalled() As Double
        Get
            Return m_PowerInstalled
        End Get
    End Property

    ''' <summary>
    ''' Sums installed current times mains voltage over active regulation zones. Monitoring and
    ''' other zone types add nothing.
    ''' </summary>
    Public ReadOnly Property PowerActualInstalled() As Double
        Get
            Dim retvalue As Double
            For Each zn As Zone In Me.Zones
                If zn.isActiv AndAlso zn.ZoneTyp = eZoneTyp.ztRegulation Then
                    retvalue += zn.CurrentInstalledValue * Base.SystemSettings.MainsVoltage
                End If
            Next
            Return retvalue
        End Get
    End Property

    ''' <summary>
    ''' Each active regulation zone adds its actual current, scaled by its soft rate level in
    ''' percent and by the mains voltage. For example, 4 A at 50 percent and 230 V gives 460.
    ''' </summary>
    Public ReadOnly Property PowerActual() As Double
        Get
            Dim retvalue As Double
            For Each zn As Zone In Me.Zones
                If zn.isActiv AndAlso zn.ZoneTyp = eZoneTyp.ztRegulation Then
                    retvalue += zn.CurrentActualValue * (zn.RateLevelActualSoft / 100.0) * Base.SystemSettings.MainsVoltage
                End If
            Next
            Return retvalue
        End Get
    End Property

    Private m_KilowattHours As Double = 0
    ''' <summary>
    ''' Recomputed from the active regulation zones only while the system is in RegulationZonesOn
    ''' mode. In any other mode the last computed total is returned, and both constructors start it
    ''' at 0.
    ''' </summary>
    Public ReadOnly Property KilowattHours() As Double
        Get
            If Base.SystemState.OperationMode = eOperationMode.RegulationZonesOn Then
                m_KilowattHours = 0
                For Each zn As Zone In Me.Zones
                    If zn.isActiv AndAlso zn.ZoneTyp = eZoneTyp.ztRegulation Then m_KilowattHours += zn.KilowattHours
                Next
            End If
            Return m_KilowattHours
        End Get
    End Property

    Public ReadOnly Property isStartupEnabled() As Boolean
        Get
            Return Me.m_StartupTime <> 0
        End Get
    End Property

    Public ReadOnly Property isSwitchOffDelayEnabled() As Boolean
        Get
            ' Needs a nonzero switch-off delay on this tool and an enabled reduction timer on the
            ' currently active tool, which need not be this instance.
            Return (Me.m_SwitchOffDelay <> 0 And Base.Tools.ActiveTool.ReductionTimerEnabled)
        End Get
    End Property

    Public Property SwitchOffDelay() As Integer
        Get
            Return m_SwitchOffDelay
        End Get
        Set(ByVal Value As Integer)
            m_SwitchOffDelay = Value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Accepts 1 up to the device zone count and returns False when the count is unchanged or out
    ''' of range. Shrinking keeps the first zones and drops the rest with their settings. Growing
    ''' appends default zones numbered after the last, so going from 8 to 10 adds zones 9 and 10.
    ''' </summary>
    Public Function SetNewZoneCount(ByVal NewZoneCount As Integer) As Boolean
        'Setzt die Anzahl Zonen auf vom User definierte Anzahl.
        If NewZoneCount = Me.Zones.Count Then
            Return False
        ElseIf NewZoneCount > Base.SystemSettings.DeviceZoneCount Or NewZoneCount < 1 Then
            Return False
        End If
        If NewZoneCount < m_Zones.Count Then
            Dim newZones As New Zones()
            For n As Integer = 0 To NewZoneCount - 1
                newZones.Add(m_Zones(n))
            Next
            m_Zones = newZones
        Else
            Dim OldCount As Integer = m_Zones.Count
            Dim DeltaZone As Integer = NewZoneCount - OldCount
            For n As Integer = 1 To DeltaZone
                Dim zn As New Zone(Me, OldCount + n)
                m_Zones.Add(zn)
            Next
        End If
        m_ChangesMade = True
        Return True
    End Function

    ''' <summary>
    ''' Linear search that returns Nothing when no group has that number. GetGroupByKey works the
    ''' same way but ignores case.
    ''' </summary>
    Public Function GetGroupByNo(ByVal No As Integer) As Group
        'Die Gruppe anhand seiner Nummer suchen
        For Each gp As Group In Groups
            If gp.No = No Then Return gp
        Next
        Return Nothing
    End Function

    Public Function GetGroupByKey(ByVal Key As String) As Group
        For Each gp As Group In Groups
            If gp.Key.ToUpper = Key.ToUpper Then Return gp
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Linear search by zone number that returns Nothing when none matches, also for zones removed
    ''' by SetNewZoneCount.
    ''' </summary>
    Public Function GetZoneByNo(ByVal No As Integer) As Zone
        'Die Zone anhand seiner Nummer suchen
        For Each zn As Zone In Zones
            If zn.No = No Then Return zn
        Next
        Return Nothing
    End Function

    Public ReadOnly Property Zones() As Zones
        Get
            Return m_Zones
        End Get
    End Property

    ''' <summary>
    ''' True when an active zone in a leak-controlled group reports a leak. A zone without a group
    ''' is skipped by AndAlso before its Group is touched.
    ''' </summary>
    Public ReadOnly Property isLeakDetected() As Boolean
        Get
            Dim retvalue As Boolean = False
            For Each zn As Zone In Me.Zones
                If zn.isActiv And (zn.hasGroup AndAlso zn.Group.isLeakControlled) AndAlso zn.isLeakDetected Then
                    retvalue = True
                    Exit For
                End If
            Next
            Return retvalue
        End Get
    End Property

    ''' <summary>
    ''' Same test as isLeakDetected, using each zone's extended-tolerance leak reading.
    ''' </summary>
    Public ReadOnly Property isLeakDetectedAndAcknowledged() As Boolean
        Get
            Dim retvalue As Boolean = False
            For Each zn As Zone In Me.Zones
                If zn.isActiv And (zn.hasGroup AndAlso zn.Group.isLeakControlled) AndAlso zn.isLeakDetectedInExtendenTolerance Then
                    retvalue = True
                    Exit For
                End If
            Next
            Return retvalue
        End Get
    End Property

    ''' <summary>
    ''' When the advanced settings define and set IgnoreAtError, False is returned without checking
    ''' the zones. Otherwise any active zone's watchdog error gives True.
    ''' </summary>
    Public ReadOnly Property isWatchDogError() As Boolean
        Get
            If Base.AdvancedSettings.IsDefiniedIgnoreAtError = True AndAlso Base.AdvancedSettings.IgnoreAtError Then Return False
            Dim retvalue As Boolean = False
            For Each zn As Zone In Me.Zones
                If zn.isActiv And zn.isWatchDogError Then
                    retvalue = True
                    Exit For
                End If
            Next
            Return retvalue
        End Get
    End Property

    Public ReadOnly Property isTRIACError() As Boolean
        Get
            ' Unlike the other error checks, inactive zones count here too: any zone with a TRIAC
            ' error gives True.
            isTRIACError = False
            For Each zn As Zone In Me.Zones
                If zn.isTRIACError Then
                    Return True
                End If
            Next
        End Get
    End Property

    ''' <summary>
    ''' Highest heat-up forward level among the groups of active zones that define one. It is 0 when
    ''' no such group exists, which lets RunHeatUp finish on its first group-level check.
    ''' </summary>
    Public ReadOnly Property MaxHeatupForwardLevel() As Integer
        Get
            Dim retvalue As Integer = 0
            For Each zn As Zone In Me.Zones
                If zn.isActiv And (zn.hasGroup AndAlso zn.Group.isHeatupForwardLevelDefined) AndAlso zn.Group.HeatupForwardLevel > retvalue Then
                    retvalue = zn.Group.HeatupForwardLevel
                End If
            Next
            Return retvalue
        End Get
    End Property

    ''' <summary>
    ''' True unless some active zone in a leak-controlled group is not yet ready. With no such zone
    ''' the result is True.
    ''' </summary>
    Public ReadOnly Property isLeckargeControlReady() As Boolean
        Get
            Dim retvalue As Boolean = False
            For Each zn As Zone In Me.Zones
                If zn.isActiv And (zn.hasGroup AndAlso zn.Group.isLeakControlled) AndAlso zn.LeckargeControlReady = False Then
                    retvalue = True
                    Exit For
                End If
            Next
            Return Not retvalue
        End Get
    End Property

    Public ReadOnly Property Groups() As Groups
        Get
            Return m_Groups
        End Get
    End Property

    ''' <summary>
    ''' Only the file name with its extension, not the full path.
    ''' </summary>
    Public ReadOnly Property Filename() As String
        Get
            Return m_File.Name
        End Get
    End Property

    ''' <summary>
    ''' Changes only the name. m_File keeps its path, while later saves use the new name for the
    ''' temp and backup files and PicturePath uses it for the picture folder.
    ''' </summary>
    Friend Sub SetNewName(ByVal newName As String)
        m_Name = newName
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

    ''' <summary>
    ''' A numeric tool name gives its integer value, so "0042" gives 42. Any other name gives 0.
    ''' </summary>
    Public ReadOnly Property Number As Integer
        Get
            If IsNumeric(m_Name) Then
                Return CType(m_Name, Integer)
            Else
                Return 0
            End If
        End Get
    End Property
    Public Property Material() As String
        Get
            Return m_Material
        End Get
        Set(ByVal value As String)
            m_Material = value
            m_ChangesMade = True
        End Set
    End Property

    Public Property Username() As String
        Get
            Return m_Username
        End Get
        Set(ByVal Value As String)
            m_Username = Value
            m_ChangesMade = True
        End Set
    End Property

    Public Property Comment() As String
        Get
            Return m_Comment
        End Get
        Set(ByVal Value As String)
            m_Comment = Value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Compares the name with the configured default tool name, ignoring case.
    ''' </summary>
    Public ReadOnly Property isDefaultTool() As Boolean
        Get
            Return (m_Name.ToUpper = Base.Tools.DefaultToolName.ToUpper)
        End Get
    End Property

    Public ReadOnly Property isAdaptionInProcess() As Boolean
        Get
            ' Inactive zones are ignored, and the loop returns at the first active zone still
            ' adapting.
            For Each zn As Zone In Me.Zones
                If zn.isActiv AndAlso zn.isAdaptionInProcess Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Updates the adaption requests of active zones that have no remote adaption flag. For a
    ''' normal tool with AutoAdaption on, zones not yet adapted get a request. For the default tool
    ''' with AutoAdaption off, requests are cleared. Other combinations leave the flags alone. The
    ''' result is whether any active zone now holds a request.
    ''' </summary>
    Public Function isAutomaticAdaptionNesassary() As Boolean
        For Each zn As Zone In Me.Zones
            If zn.isActiv AndAlso Not zn.isAdaFlagRemoteDefinied Then
                If Not isDefaultTool() And Not zn.isAdaptionDone And AutoAdaption Then
                    zn.hasAdaptionRequestFlag = True
                ElseIf isDefaultTool() And Not AutoAdaption Then
                    zn.hasAdaptionRequestFlag = False
                End If
            End If
        Next
        Return isAdaptionRequestFlagSet()
    End Function

    ''' <summary>
    ''' Counts only an active, requested, sensor-error-free, non-monitoring zone with a set point of
    ''' at least 100. A requested zone at 80 does not count.
    ''' </summary>
    Public ReadOnly Property isAdaptionNesassary() As Boolean
        Get
            For Each zn As Zone In Me.Zones
                If zn.isActiv AndAlso zn.hasAdaptionRequestFlag AndAlso Not zn.hasSensorError AndAlso Not (zn.ZoneTyp = eZoneTyp.ztMonitoring) AndAlso zn.TempSetPoint >= 100 Then Return True
            Next
            Return False
        End Get
    End Property

    Public ReadOnly Property isAdaptionRequestFlagSet() As Boolean
        Get
            For Each zn As Zone In Me.Zones
                If zn.isActiv AndAlso zn.hasAdaptionRequestFlag Then Return True
            Next
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Display name. For the default tool, a known eight-character name prefix is replaced by a
    ''' spaced form followed by the rest of the name, and one exact name gets a fixed spaced form.
    ''' When only server tools are used and the active tool may be out of date, an offline marker is
    ''' appended.
    ''' </summary>
    Public ReadOnly Property StatusName() As String
        Get
            Dim retvalue As String = Me.Name
            If isDefaultTool() Then
                If Me.Name.ToUpper.StartsWith("FitronTP".ToUpper()) Then
                    retvalue = "fitron TP" & Me.Name.Remove(0, 8)
                ElseIf Me.Name.ToUpper = "JETmasterTP".ToUpper Then
                    retvalue = "JETmaster TP"
                End If
            End If
            If Base.SystemSettings.UseOnlyServerTools AndAlso Base.Tools.ActiveToolMayBeNotUpTodate Then retvalue &= " (OFFLINE!)"
            Return retvalue
        End Get
    End Property

    ''' <summary>
    ''' Like PowerActualInstalled, but uses measured diagnostic currents, takes active zones of
    ''' every type and skips readings of 100 or more.
    ''' </summary>
    Public ReadOnly Property PowerActualInstalledDiagnostic() As Double
        Get
            Dim retvalue As Double
            For Each zn As Zone In Me.Zones
                If zn.isActiv AndAlso zn.DiagnosticCurrent < 100 Then
                    retvalue += zn.DiagnosticCurrent * Base.SystemSettings.MainsVoltage
                End If
            Next
            Return retvalue
        End Get
    End Property

    Public ReadOnly Property SGMReadyWaitTimeDefined() As Boolean
        Get
            ' Any positive ready time enables the wait.
            Return SGMReadyTime > 0
        End Get
    End Property

    Public Property SGMReadyTime() As Integer
        Get
            Return m_SGMReadyTime
        End Get
        Set(ByVal value As Integer)
            m_SGMReadyTime = value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Time left until the last SGM ready moment plus the configured minutes, shown as mm:ss. Ready
    ''' at 10:00 with 5 minutes and now at 10:02:30 gives 02:30. Once that moment has passed, adding
    ''' the negative span to an empty Date throws, and an empty string is returned.
    ''' </summary>
    Public ReadOnly Property SGMReadyTimeRemainingPeriodString() As String
        Get
            If m_SGMReadyTime = 0 Then Return ""
            Try
                Dim RemainingTimespan As TimeSpan = Base.SystemState.LastSGMReadyTime.AddMinutes(m_SGMReadyTime) - DateTime.Now()
                Dim retvalue As New Date
                retvalue = retvalue.Add(RemainingTimespan)
                Return retvalue.ToString("mm:ss")
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

#Region "HeatUp-Funktion"

    ''' <summary>
    ''' Runtime heat-up state set by InitHeatUp. RunHeatUp compares zone steps against the target
    ''' that matches this mode.
    ''' </summary>
    Private m_HeatUpMode As eHeatUpMode = eHeatUpMode.hmNormalSetPoint
    Private m_HeatUpFinished As Boolean = False

    ''' <summary>
    ''' Prepares a heat-up for the given mode, following the active tool's heat-up type, and returns
    ''' whether RunHeatUp needs to be driven. Standard returns True only with a nonzero startup time
    ''' in seconds. ZoneSynchronisation sets the first common step. GroupHeatupForward starts at
    ''' level 1 with each zone's step at its temperature rounded down to 5. ManTempNOHeatup has no
    ''' case and returns False.
    ''' </summary>
    Public Function InitHeatUp(ByVal HeatUpMode As eHeatUpMode) As Boolean
        m_HeatUpMode = HeatUpMode
        m_HeatUpFinished = False

        Select Case Base.Tools.ActiveTool.HeatupType
            Case eHeatupType.Standard
                If StartupTimeSeconds = 0 Then
                    Return False
                Else
                    Return True
                End If
            Case eHeatupType.ZoneSynchronisation
                Base.SystemState.ActualSynchronisationStepTemp = 0
                'Die minimale Temperatur suchen
                Base.SystemState.ActualSynchronisationStepTemp = Base.Tools.ActiveTool.MaxTemp
                For Each zn As Zone In Me.Zones
                    If zn.ZoneTyp <> eZoneTyp.ztMonitoring AndAlso (zn.isActiv And Not zn.hasSensorError And zn.TempActualValue < Base.SystemState.ActualSynchronisationStepTemp) Then _
                            Base.SystemState.ActualSynchronisationStepTemp = zn.TempActualValue
                Next
                'Die Synchronisations-Temp auf eine 5er Grenze hochsetzen und erste Stufe anfahren
                Base.SystemState.ActualSynchronisationStepTemp -= Base.SystemState.ActualSynchronisationStepTemp Mod 5
                ' The minimum is rounded down to a multiple of 5, and the first step is set 10
                ' above that. A coldest zone at 43 gives 40 and a first step of 50.
                Base.SystemState.ActualSynchronisationStepTemp += 10
                For Each zn As Zone In Me.Zones
                    If zn.ZoneTyp <> eZoneTyp.ztMonitoring Then
                        ' An active zone whose reference temperature is at or below the step gets
                        ' that reference temperature, so it is not asked to go above it. Every
                        ' other non-monitoring zone, inactive ones included, gets the common step.
                        If zn.isActiv And Base.SystemState.ActualSynchronisationStepTemp >= zn.HeatupReferenceTemp Then
                            zn.TempSynchronisationStep = zn.HeatupReferenceTemp
                        Else
                            zn.TempSynchronisationStep = Base.SystemState.ActualSynchronisationStepTemp
                        End If
                    End If
                Next
                Return True
            Case eHeatupType.GroupHeatupForward
                ActualHeatupForwardLevel = 1
                For Each zn As Zone In Me.Zones
                    If zn.ZoneTyp <> eZoneTyp.ztMonitoring Then
                        If zn.isActiv Then
                            ' A zone at 87 degrees starts with step 85, and inactive zones get 0.
                            zn.TempSynchronisationStep = zn.TempActualValue - (zn.TempActualValue Mod 5)
                        Else
                            zn.TempSynchronisationStep = 0
                        End If
                    End If
                Next
                Return True
        End Select
    End Function

    Public ReadOnly Property HeatUpMode() As eHeatUpMode
        Get
            Return m_HeatUpMode
        End Get
    End Property

    Public ReadOnly Property HeatUpFinished() As Boolean
        Get
            Return m_HeatUpFinished
        End Get
    End Property

    ''' <summary>
    ''' Called repeatedly during a heat-up, and returns True while it is still in progress. The
    ''' active tool's heat-up type decides: Standard finishes at once. ZoneSynchronisation raises
    ''' the common step by 10 each time all zones reach it, until every zone's step covers its
    ''' target. GroupHeatupForward opens the next group level each time all zones of the open levels
    ''' reach their reference temperature.
    ''' </summary>
    Public Function RunHeatUp() As Boolean
        'Mit dieser Funktion werden die Zonen in vordefinierten Stufen auf die SollBetriebstemperatur hochgefahren
        'Varianten:
        'False = Synchronisation nicht durchführen
        'Synchronisation ist durchzuführen, dabei werden entweder die aktuellen Sollwerte oder
        'die gespeicherten UserUser-Values verwendet
        If StartupMode = eStartupMode.smStartupReduction Then
            ' In this mode the heat-up type is not consulted: the result is True while the startup
            ' wait time has not yet elapsed.
            Return Not Base.SystemState.isStartupWaitingTimeElapse
        End If
        Dim InProcess As Boolean = True
        Select Case Base.Tools.ActiveTool.HeatupType
            Case eHeatupType.Standard
                InProcess = False
            Case eHeatupType.ZoneSynchronisation
                With Base.Tools.ActiveTool
                    '------Haben alle zonen den letzten Step erreicht---------
                    'Im Standby sind folgende Zonen heruntergefahren
                    'Fühlerfehler
                    'Sensormodes im PC-Tool
                    Dim SetPointReached As Boolean = True
                    For Each zn As Zone In .Zones
                        ' Monitoring, inactive, adjuster-mode, sensor-error and parallel-zone
                        ' zones do not hold back completion. The target compared against depends
                        ' on the mode set by InitHeatUp.
                        If zn.ZoneTyp <> eZoneTyp.ztMonitoring AndAlso zn.isActiv And Not zn.isAdjusterModeSummary And Not zn.hasSensorError And Not zn.hasParallelZone Then
                            Select Case m_HeatUpMode
                                Case eHeatUpMode.hmNormalSetPoint
                                    If zn.TempSynchronisationStep < zn.TempSetPoint(False) Then
                                        SetPointReached = False
                                        Exit For
                                    End If
                                Case eHeatUpMode.hmReduction
                                    If zn.TempSynchronisationStep < zn.TempReduction Then
                                        SetPointReached = False
                                        Exit For
                                    End If
                                Case eHeatUpMode.hmStartup
                                    If zn.TempSynchronisationStep < zn.TempStartup Then
                                        SetPointReached = False
                                        Exit For
                                    End If
                            End Select
                        End If
                    Next
                    If SetPointReached Then
                        InProcess = False
                    Else
                        '-------Wurde der letzte Schritt allen Zonen angezeigt?-------
                        Dim ShowAllStepValue As Boolean = True
                        For Each zn As Zone In .Zones
                            ' The next step is raised only once every participating zone reports
                            ' reaching the current one, so the fastest zone waits for the slowest.
                            If zn.ZoneTyp <> eZoneTyp.ztMonitoring AndAlso zn.isActiv And Not zn.isAdjusterModeSummary And Not zn.hasSensorError AndAlso Not zn.isSynchronisationStepReached Then
                                ShowAllStepValue = False
                                Exit For
                            End If
                        Next
                        '------Nächste Stufe wählen-----
                        If ShowAllStepValue Then
                            ' With all zones at a step of 50, every non-monitoring zone gets 60 on
                            ' this call.
                            Base.SystemState.ActualSynchronisationStepTemp += 10
                            For Each zn As Zone In .Zones
                                If zn.ZoneTyp <> eZoneTyp.ztMonitoring Then
                                    zn.TempSynchronisationStep = Base.SystemState.ActualSynchronisationStepTemp
                                End If
                            Next
                        End If
                    End If
                End With
            Case eHeatupType.GroupHeatupForward
                '-----Die Gruppen mit ihrer Stufe der Reihe nach Hochheizen---
                'Prüfen ob alle Reference-Temps der zu aktivierten Gruppen erreicht sind.
                Dim hasReachedReference As Boolean = True
                For Each zn As Zone In Base.Tools.ActiveTool.Zones
                    ' A zone holds back the next level when its group's level is already open,
                    ' meaning at or below the current level, and it has not reached its reference
                    ' temperature. Zones without a group or without a defined level never hold it
                    ' back.
                    If zn.ZoneTyp <> eZoneTyp.ztMonitoring AndAlso zn.isActiv AndAlso (zn.hasGroup AndAlso zn.Group.isHeatupForwardLevelDefined) AndAlso _
                        zn.Group.HeatupForwardLevel <= Base.Tools.ActiveTool.ActualHeatupForwardLevel AndAlso Not zn.hasHeatupReferenceTempReached Then
                        hasReachedReference = False
                        Exit For
                    End If
                Next
                If hasReachedReference Then
                    Base.Tools.ActiveTool.ActualHeatupForwardLevel += 1
                    ' Finishes when the counter passes the highest defined group level. With
                    ' levels 1 to 3, the heat-up ends when the counter reaches 4.
                    If Base.Tools.ActiveTool.ActualHeatupForwardLevel > Base.Tools.ActiveTool.MaxHeatupForwardLevel Then
                        InProcess = False
                    End If
                End If
        End Select
        '------Meldung absenden wenn fertig----
        If Not InProcess Then m_HeatUpFinished = True
        '-----Immer überprüfen ob alle Zonen die definierte Step-Temp erreicht haben-----
        If Not InProcess Then
            ' After a type reports completion and HeatUpFinished is set, True is still returned
            ' until every participating zone has reached its heat-up reference temperature, so the
            ' caller keeps calling until then.
            Dim hasReachedReference As Boolean = True
            For Each zn As Zone In Me.Zones
                If zn.ZoneTyp <> eZoneTyp.ztMonitoring AndAlso zn.isActiv And Not zn.isAdjusterModeSummary And Not zn.hasSensorError AndAlso Not zn.hasHeatupReferenceTempReached Then
                    hasReachedReference = False
                End If
            Next
            InProcess = Not hasReachedReference
        End If
        Return InProcess
    End Function
#End Region

End Class
