' Finds, loads and repairs the tool files that hold the heating setup, and tracks which tool is
' active. Tool files (.FTF) and configuration files (.FCF) are listed from three places: the local
' tools folder, the tool server or the USB stick. Any tool that is missing or fails to load falls
' back to DeviceDefaultTool, which is rebuilt from the factory template in the system folder.
' ActiveTool caches the current tool and saves its file name in the settings, and
' UpdateActiveToolFromServer refreshes it from the server. V1 XML tool files are imported by
' creating a new tool from the template and then filling in its fields while the XML is read.
Imports System.IO
Imports System.Xml

Public Class Tools
    ''' <summary>
    ''' Returns the tool name for an RFID, or "" when the RFID is empty or no match is found. The
    ''' server is asked first, and only its first hit is used and copied locally. Local files are
    ''' searched only when server-only mode is off and the server gave no name.
    ''' </summary>
    Public Function GetToolnameByRFID(ByVal RFID As String) As String
        Dim ToolName As String = ""

        If RFID <> "" Then

            ' The server filters its list by RFID, so any returned item already belongs to this
            ' RFID.
            If clsMain.Base.Tools.isToolServerAvailable Then
                For Each item As ToolFileItem In GetToolFileItems(SellatorBase.eToolLocation.tlServer, RFID)
                    item.CopyTo(SellatorBase.eToolLocation.tlLocal, False)
                    ToolName = item.Toolname
                    Exit For
                Next
            End If

            ' In server-only mode the server result is final, even when it is "", so a local tool
            ' with the same RFID is never used.
            If clsMain.Base.SystemSettings.UseOnlyServerTools Then
                Return ToolName
            End If

            If ToolName = "" Then
                ' Each local .FTF file is fully loaded to read its RFID, so this search costs one
                ' file parse per tool. The local match returns the tool's Filename, while the
                ' server match returns its Toolname.
                For Each item As ToolFileItem In GetToolFileItems(SellatorBase.eToolLocation.tlLocal)
                    If item.ToolFileTyp = ToolFileItem.eToolFileType.SellatorToolFile Then
                        Dim Tool As Tool = clsMain.Base.Tools.GetLocalToolByFilename(item.Filename)
                        If Tool.RFID = RFID Then
                            ToolName = Tool.Filename
                            Exit For
                        End If
                    End If
                Next
            End If

        End If
        Return ToolName
    End Function

    ''' <summary>
    ''' Name of the template in the system folder that every new or rebuilt tool is copied from.
    ''' </summary>
    Public ReadOnly Property SystemDefaultToolFileName As String
        Get
            Return "FactoryDefaultTool.FTF"
        End Get
    End Property

    Public ReadOnly Property DefaultToolName As String
        Get
            Return "VARIO"
        End Get
    End Property

    ''' <summary>
    ''' With slave zones the zone count is built into the name. For example, SlaveZoneCount 2 and
    ''' DeviceZoneCount 24 give "VARIO.FTF_24.FTF", and no slaves give "VARIO.FTF".
    ''' DeviceDefaultTool takes the text before the first dot, so both end up with the tool name
    ''' "VARIO".
    ''' </summary>
    Public ReadOnly Property DeviceDefaultToolFileName As String
        Get
            If clsMain.Base.SystemSettings.SlaveZoneCount > 0 Then
                Return Me.DefaultToolName & ".FTF_" & clsMain.Base.SystemSettings.DeviceZoneCount & ".FTF"
            Else
                Return Me.DefaultToolName & ".FTF"
            End If
        End Get
    End Property

    Friend Sub New()

    End Sub

    ''' <summary>
    ''' Loads a tool from the local tools folder. Any name is turned into an .FTF name: "Mold.FCF"
    ''' and "Mold.fcf" become "Mold.FTF", and "Mold" becomes "Mold.FTF". A missing file gives
    ''' DeviceDefaultTool, so callers get a tool back rather than Nothing.
    ''' </summary>
    Public Function GetLocalToolByFilename(ByVal Filename As String) As Tool

        Dim retVal As Tool = Nothing

        Dim locFilename As String = Filename.Replace(".FCF", ".FTF")
        locFilename = locFilename.Replace(".fcf", ".FTF")

        If locFilename.ToUpper.IndexOf(".FTF") = -1 Then
            locFilename &= ".FTF"
        End If

        Dim FileInfo As New FileInfo(System.IO.Path.Combine(clsMain.ToolsPath.FullName, locFilename))
        If FileInfo.Exists Then
            Try
                retVal = New Tool(FileInfo)
            Catch ex As Exception
                ' When the device default file itself is damaged, it is deleted so that
                ' DeviceDefaultTool finds no file and copies a fresh one from the factory
                ' template.
                If FileInfo.Name.ToUpper = Me.DeviceDefaultToolFileName.ToUpper Then
                    Try
                        FileInfo.Delete()
                        Return Me.DeviceDefaultTool
                    Catch ex2 As Exception
                        Throw New Exception("Error getting local tools. Actual tool is '" & FileInfo.Name & "'.", ex2)
                    End Try
                Else
                    ' The damaged file is kept as "<name>-err". Any earlier -err copy is removed
                    ' first, because File.Move fails when the target exists.
                    If System.IO.File.Exists(FileInfo.FullName & "-err") Then
                        System.IO.File.Delete(FileInfo.FullName & "-err")
                    End If
                    Try
                        System.IO.File.Move(FileInfo.FullName, FileInfo.FullName & "-err")
                    Catch ex2 As Exception
                    End Try
                    ' When a backup exists, it replaces the damaged file and loading starts again.
                    ' If the backup is also damaged, it becomes the new -err file, no backup is
                    ' left, and the second pass returns DeviceDefaultTool.
                    If System.IO.File.Exists(FileInfo.FullName.Replace("FTF", "bak")) Then
                        System.IO.File.Move(FileInfo.FullName.Replace("FTF", "bak"), FileInfo.FullName)
                        Return Me.GetLocalToolByFilename(Filename)
                    Else
                        Return Me.DeviceDefaultTool
                    End If
                End If
            End Try
            Return retVal
        Else
            Return Me.DeviceDefaultTool
        End If

    End Function

    Public ReadOnly Property isUSBStickAvailable As Boolean
        Get
            Return clsMain.isUSBStickAvailable
        End Get
    End Property

    ''' <summary>
    ''' The tool server counts as reachable whenever UDP discovery has found an IP for it. No
    ''' connection is tried here.
    ''' </summary>
    Public ReadOnly Property isToolServerAvailable As Boolean
        Get
            Return clsMain.Base.UdpDiscovery.GetToolServerIP <> ""
        End Get
    End Property

    ''' <summary>
    ''' Builds a name-sorted list of tool file items for one location. The RFID is used only for the
    ''' server query, where "" is passed on as it is. .FCF and .FTF names are collected into one
    ''' list, and that list is sorted as a whole.
    ''' </summary>
    Public Function GetToolFileItems(ByVal Location As SellatorBase.eToolLocation, Optional ByVal RFID As String = "") As ToolFileItems
        Dim retVal As New ToolFileItems
        Dim tmp As New ArrayList
        Select Case Location
            Case SellatorBase.eToolLocation.tlLocal
                'local configuration files
                For Each NextFileInfo As FileInfo In clsMain.ToolsPath.GetFiles("*.FCF")
                    tmp.Add(NextFileInfo.Name)
                Next
                'local Tools
                For Each NextFileInfo As FileInfo In clsMain.ToolsPath.GetFiles("*.FTF")
                    tmp.Add(NextFileInfo.Name)
                Next
            Case SellatorBase.eToolLocation.tlServer
                ' A Nothing reply from the server gives an empty list, and empty names in the
                ' reply are left out.
                Dim Names As String() = clsMain.Base.ToolClient.GetListFromServer(RFID)
                If Names IsNot Nothing Then
                    For Each Name As String In Names
                        If Name <> "" Then tmp.Add(Name)
                    Next
                End If
            Case SellatorBase.eToolLocation.tlUSB
                ' Toolnamen auf Werkzeugstick-Files (FCF-Files)
                For Each NextFileName As String In Directory.GetFiles(clsMain.GetUSBDirName(), "*.FCF")
                    Dim nextFileInfo As New FileInfo(NextFileName)
                    tmp.Add(nextFileInfo.Name)
                Next

                ' Toolnamen auf Werkzeugstick-Tools (FTF-Files)
                For Each NextFileName As String In Directory.GetFiles(clsMain.GetUSBDirName(), "*.FTF")
                    Dim nextFileInfo As New FileInfo(NextFileName)
                    tmp.Add(nextFileInfo.Name)
                Next

        End Select


        '' Sortieren und Hinzufügen
        tmp.Sort()
        For Each Item As String In tmp
            retVal.Add(New ToolFileItem(Item, Location))
        Next

        Return retVal
    End Function

    ''' <summary>
    ''' True after UpdateActiveToolFromServer could not refresh the active tool. It stays set until
    ''' the reset method below is called or an update succeeds.
    ''' </summary>
    Public ReadOnly Property ActiveToolMayBeNotUpTodate() As Boolean
        Get
            Return m_ActiveToolMayBeNotUpTodate
        End Get
    End Property

    Public Sub ResetActiveToolMayBeNotUpTodateFlag()
        m_ActiveToolMayBeNotUpTodate = False
    End Sub

    ''' <summary>
    ''' Returns the "may be not up to date" flag, not a success value. It is False after a
    ''' successful refresh or when server-only mode is off, and True when the server is unreachable
    ''' or does not have the active tool's name.
    ''' </summary>
    Public Function UpdateActiveToolFromServer() As Boolean
        Dim retVal As Boolean = False
        ' Cleared first, so when server-only mode is off the call always ends with the flag False.
        m_ActiveToolMayBeNotUpTodate = False
        'RFID-Unabhängig: Nur bei Edit von Vario übernehmen

        If clsMain.Base.SystemSettings.UseOnlyServerTools Then
            'Edit VARIO wurde beendet -> Pause zum Sperren des Servers (toolserver löscht nur alle 2 sek)
            System.Threading.Thread.Sleep(2000)
            If clsMain.Base.Tools.isToolServerAvailable Then
                For Each item As ToolFileItem In clsMain.Base.Tools.GetToolFileItems(SellatorBase.eToolLocation.tlServer)
                    ' Names are compared ignoring case. Assigning ActiveTool below saves the file
                    ' name and raises ActivToolChanged.
                    If item.Toolname.ToUpper = Me.ActiveTool.Name.ToUpper Then
                        item.CopyTo(SellatorBase.eToolLocation.tlLocal, False)
                        Me.ActiveTool = Me.GetLocalToolByFilename(item.Toolname)
                        m_ActiveToolMayBeNotUpTodate = False
                        retVal = True
                        Exit For
                    End If
                Next
                If Not retVal Then
                    'Toolname nicht im Server gefunden-> offen setzen
                    m_ActiveToolMayBeNotUpTodate = True
                End If
            Else
                'Server ist nicht verfügbar -> offen setzen
                m_ActiveToolMayBeNotUpTodate = True
            End If
        End If

        Return m_ActiveToolMayBeNotUpTodate
    End Function

    ''' <summary>
    ''' Receives the tool that was just assigned to ActiveTool.
    ''' </summary>
    Public Delegate Sub ActivToolChangedEventHandler(ByVal NewTool As Tool)

    Public Event ActivToolChanged As ActivToolChangedEventHandler

    ''' <summary>
    ''' Cached active tool. It is loaded on the first read of ActiveTool and replaced by assignment.
    ''' </summary>
    Private m_ActivTool As Tool

    Private m_ActiveToolMayBeNotUpTodate As Boolean = False

    ''' <summary>
    ''' On a slave device this is always Nothing. Otherwise the getter loads the tool named by
    ''' LastToolFileName on first use, falls back to the device default, and resets SystemState
    ''' after that first load.
    ''' </summary>
    Public Property ActiveTool() As Tool
        Get
            If clsMain.Base.isSlave Then
                Return Nothing
            End If

            If m_ActivTool Is Nothing Then
                If clsMain.Base.SystemSettings.LastToolFileName <> "" Then
                    m_ActivTool = Me.GetLocalToolByFilename(clsMain.Base.SystemSettings.LastToolFileName)
                End If
                ' GetLocalToolByFilename already falls back to the default tool. This check covers
                ' the case where no file name has been saved yet.
                If m_ActivTool Is Nothing Then
                    m_ActivTool = Me.DeviceDefaultTool
                    clsMain.Base.SystemSettings.LastToolFileName = m_ActivTool.Filename
                End If
                clsMain.Base.SystemState.Reset()
            End If

            ' For example, a tool made for 32 zones on a device now set to 24 is swapped for the
            ' default. This swap does not change LastToolFileName and raises no event.
            If m_ActivTool.OriginalZoneCount > clsMain.Base.SystemSettings.DeviceZoneCount Then
                'einlesen Vario Master V2 Tool and Zonenanzahl gesunken
                m_ActivTool = Me.DeviceDefaultTool
            End If

            Return m_ActivTool
        End Get
        Set(ByVal value As Tool)
            m_ActivTool = value
            clsMain.Base.SystemSettings.LastToolFileName = m_ActivTool.Filename
            clsMain.Base.SystemState.Reset()
            RaiseEvent ActivToolChanged(m_ActivTool)
        End Set
    End Property

    ''' <summary>
    ''' Every read copies the template if the file is missing, then renames the tool, resizes it and
    ''' saves it, and finally returns a new Tool read from disk. Callers therefore get a fresh
    ''' object with the current zone count each time.
    ''' </summary>
    Public ReadOnly Property DeviceDefaultTool As Tool
        Get
            Dim filename As String = System.IO.Path.Combine(clsMain.ToolsPath.FullName, Me.DeviceDefaultToolFileName)
            If Not System.IO.File.Exists(filename) Then
                Dim copyFile As New FileInfo(System.IO.Path.Combine(clsMain.SystemPath.FullName, Me.SystemDefaultToolFileName))
                copyFile.CopyTo(filename)
            End If
            Try
                Dim Tool As New Tool(New FileInfo(filename))
                ' The name is the file name up to the first dot, which gives "VARIO" for both
                ' default file names.
                Tool.SetNewName(Me.DeviceDefaultToolFileName.Substring(0, Me.DeviceDefaultToolFileName.IndexOf(".")))
                ' BZT installations use one zone fewer than the device has. For example,
                ' DeviceZoneCount 24 gives a 23-zone default tool.
                If clsMain.Base.isBZTInstallation Then
                    Tool.SetNewZoneCount(clsMain.Base.SystemSettings.DeviceZoneCount - 1)
                Else
                    Tool.SetNewZoneCount(clsMain.Base.SystemSettings.DeviceZoneCount)
                End If
                Tool.Save()
                Tool = Nothing
            Catch ex As Exception
                ' An unreadable file is rebuilt from the factory template.
                System.IO.File.Copy(System.IO.Path.Combine(clsMain.SystemPath.FullName, Me.SystemDefaultToolFileName), filename, True)
                ' Here the copy overwrites the file, unlike the CopyTo above, because the damaged
                ' file is still there.
                Dim Tool As New Tool(New FileInfo(filename))
                Tool.SetNewName(Me.DeviceDefaultToolFileName.Substring(0, Me.DeviceDefaultToolFileName.IndexOf(".")))
                If clsMain.Base.isBZTInstallation Then
                    Tool.SetNewZoneCount(clsMain.Base.SystemSettings.DeviceZoneCount - 1)
                Else
                    Tool.SetNewZoneCount(clsMain.Base.SystemSettings.DeviceZoneCount)
                End If
                Tool.Save()
                Tool = Nothing
            End Try

            Return New Tool(New FileInfo(filename))
        End Get
    End Property

    ''' <summary>
    ''' Imports every *.XML file in the V1_Tools folder under the app path and returns how many were
    ''' imported. A file whose tool name already exists locally is skipped and stays as .XML.
    ''' </summary>
    Public Function ImportV1Tools() As Integer
        Dim retVal As Integer = 0
        Dim Path As New IO.DirectoryInfo(IO.Path.Combine(clsMain.AppPath.FullName, "V1_Tools"))
        If Path.Exists Then
            ' Each imported file is marked by copying it to ".DONE" and deleting the XML, so a
            ' rerun skips it.
            For Each V1File As FileInfo In Path.GetFiles("*.XML")
                If Me.ImportJETmasterV1ToolFile(V1File) Then
                    retVal += 1
                    ' An older .DONE file is removed first, because FileInfo.CopyTo without
                    ' overwrite throws when the target exists.
                    If System.IO.File.Exists(IO.Path.ChangeExtension(V1File.FullName, ".DONE")) Then
                        System.IO.File.Delete(IO.Path.ChangeExtension(V1File.FullName, ".DONE"))
                    End If
                    V1File.CopyTo(IO.Path.ChangeExtension(V1File.FullName, ".DONE"))
                    V1File.Delete()

                End If
            Next
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Reads a V1 XML tool file element by element and writes each value into a new tool. It
    ''' returns False only when a tool with that name already exists. The "Werkzeug" element must
    ''' come before all the others, because Tool is set only there.
    ''' </summary>
    Public Function ImportJETmasterV1ToolFile(ByVal V1ToolFile As FileInfo) As Boolean
        Dim Tool As Tool = Nothing
        Dim CurrentZone As Zone = Nothing
        Using XMLReader As New XmlTextReader(V1ToolFile.FullName)
        Do While (XMLReader.Read())
            Select Case XMLReader.NodeType
                Case XmlNodeType.Element
                    Select Case XMLReader.Name.ToUpper
                        '----Toolname
                        Case "Werkzeug".ToUpper
                            ' Each Read after an element moves to its text node, and Value then
                            ' holds that element's content.
                            XMLReader.Read()

                            ' The first call only checks whether the name is free. The second call
                            ' creates the tool from the template, and the new file is then loaded
                            ' for editing.
                            If CreateNewTool(XMLReader.Value, True) Then
                                CreateNewTool(XMLReader.Value, False)
                                Tool = GetLocalToolByFilename(XMLReader.Value)
                            Else
                                XMLReader.Close()
                                Return False
                            End If

                            '----Hauptdaten
                        Case "AktiveZonenAnzahl".ToUpper
                            ' The zone count is set here, before any ZONE element, so the later
                            ' zone-number check uses this count.
                            XMLReader.Read()
                            Tool.SetNewZoneCount(CInt(XMLReader.Value))
                        Case "UeberwachungGruppeA".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("A").isLeakControlled = CBool(XMLReader.Value)

                        Case "UeberwachungGruppeB".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("B").isLeakControlled = CBool(XMLReader.Value)

                        Case "UeberwachungGruppeC".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("C").isLeakControlled = CBool(XMLReader.Value)

                        Case "UeberwachungGruppeD".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("D").isLeakControlled = CBool(XMLReader.Value)

                        Case "UeberwachungGruppeE".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("E").isLeakControlled = CBool(XMLReader.Value)

                        Case "UeberwachungGruppeF".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("F").isLeakControlled = CBool(XMLReader.Value)

                        Case "UeberwachungGruppeG".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("G").isLeakControlled = CBool(XMLReader.Value)

                        Case "UeberwachungGruppeH".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("H").isLeakControlled = CBool(XMLReader.Value)

                        Case "UeberwachungGruppeI".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("J").isLeakControlled = CBool(XMLReader.Value)

                        Case "UeberwachungGruppeJ".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("K").isLeakControlled = CBool(XMLReader.Value)


                        Case "PUeberwachungLimitA".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("A").RateLevel = CInt(XMLReader.Value)

                        Case "PUeberwachungLimitB".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("B").RateLevel = CInt(XMLReader.Value)

                        Case "PUeberwachungLimitC".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("C").RateLevel = CInt(XMLReader.Value)

                        Case "PUeberwachungLimitD".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("D").RateLevel = CInt(XMLReader.Value)

                        Case "PUeberwachungLimitE".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("E").RateLevel = CInt(XMLReader.Value)

                        Case "PUeberwachungLimitF".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("F").RateLevel = CInt(XMLReader.Value)

                        Case "PUeberwachungLimitG".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("G").RateLevel = CInt(XMLReader.Value)

                        Case "PUeberwachungLimitH".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("H").RateLevel = CInt(XMLReader.Value)

                        Case "PUeberwachungLimitI".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("J").RateLevel = CInt(XMLReader.Value)

                        Case "PUeberwachungLimitJ".ToUpper
                            XMLReader.Read()
                            Tool.GetGroupByKey("K").RateLevel = CInt(XMLReader.Value)

                        Case "grSPL".ToUpper
                            XMLReader.Read()
                            Tool.MinTemp = CDbl(XMLReader.Value)

                        Case "grSPH".ToUpper
                            XMLReader.Read()
                            Tool.MaxTemp = CDbl(XMLReader.Value)

                        Case "grTGrenzPlus".ToUpper
                            XMLReader.Read()
                            Tool.TempUpperLevel = CDbl(XMLReader.Value)

                        Case "grTGrenzMinus".ToUpper
                            XMLReader.Read()
                            Tool.TempLowerLevel = CDbl(XMLReader.Value)

                        Case "grAnfahrzeit".ToUpper
                            XMLReader.Read()
                            Tool.StartupTimeMinutes = CInt(XMLReader.Value)

                        Case "grIAlarmband".ToUpper
                            XMLReader.Read()
                            Tool.HeatCurrentAlarmBand = CInt(XMLReader.Value)

                        Case "grAutoAdaption".ToUpper
                            XMLReader.Read()
                            Tool.AutoAdaption = CBool(XMLReader.Value)

                        ' 0 means standard heat-up, and any other number means zone
                        ' synchronisation.
                        Case "grSynchronisation".ToUpper
                            XMLReader.Read()
                            If CInt(XMLReader.Value) = 0 Then
                                Tool.HeatupType = Tool.eHeatupType.Standard
                            Else
                                Tool.HeatupType = Tool.eHeatupType.ZoneSynchronisation
                            End If
                        Case "grStellgradbegrenzung".ToUpper
                            XMLReader.Read()
                            Tool.RateLevelBorder = CInt(XMLReader.Value)
                        Case "grBoostTime".ToUpper
                            XMLReader.Read()
                            Tool.BoostTime = CInt(XMLReader.Value)
                        Case "grAbsenkTimer".ToUpper
                            XMLReader.Read()
                            Tool.ReductionTime = CInt(XMLReader.Value)


                            '----Zonenparameter
                        Case "ZONE"
                            ' The zone number comes from the element's first attribute. A number
                            ' of 0 or less leaves CurrentZone on the previous zone.
                            XMLReader.MoveToNextAttribute()

                            ' A zone number above the tool's zone count ends reading entirely.
                            ' Everything read up to that point is still saved below.
                            If CInt(XMLReader.Value) > 0 Then
                                'zonennummer
                                If CInt(XMLReader.Value) > Tool.Zones.Count Then
                                    Exit Do
                                Else
                                    CurrentZone = Tool.GetZoneByNo(CInt(XMLReader.Value))
                                    ' The adaption request flag is cleared on each zone that is
                                    ' imported.
                                    CurrentZone.hasAdaptionRequestFlag = False
                                End If
                            End If
                        Case "GRUPPE"
                            '2006-04-21 nächste zone
                            XMLReader.Read()
                            ' Code 32 is a space, meaning no group, so the zone keeps its
                            ' current group key. Other codes become the key character, e.g. 65
                            ' -> "A"; the tool has no group I, so V1 groups I and J (73, 74)
                            ' are its J and K.
                            If CInt(XMLReader.Value) = 32 Then
                                'gruppencode =2,3,..35=blank
                            ElseIf CInt(XMLReader.Value) = 73 OrElse CInt(XMLReader.Value) = 74 Then
                                ' Code 73 becomes "J" and code 74 becomes "K".
                                CurrentZone.GroupKey = Chr(CInt(XMLReader.Value) + 1)
                            Else
                                CurrentZone.GroupKey = Chr(CInt(XMLReader.Value))
                            End If
                        Case "ZName".ToUpper
                            XMLReader.Read()
                            Dim newZoneName As String = XMLReader.Value
                            ' Zone names are cut to 11 characters. For example, "MainRunner12"
                            ' becomes "MainRunner1".
                            If newZoneName.Length > 11 Then
                                newZoneName = newZoneName.Substring(0, 11)
                            End If
                            CurrentZone.Name = newZoneName
                        Case "Activ".ToUpper
                            XMLReader.Read()
                            CurrentZone.isActiv = CBool(XMLReader.Value)
                        Case "SollTemperatur".ToUpper
                            XMLReader.Read()
                            CurrentZone.TempSetPoint = CInt(XMLReader.Value)
                        Case "SollStellgrad".ToUpper
                            XMLReader.Read()
                            CurrentZone.RateLevelManual = CInt(XMLReader.Value)
                        Case "SollStrom".ToUpper
                            XMLReader.Read()
                            ' The V1 current is given in tenths. For example, 25 becomes 2.5.
                            CurrentZone.CurrentSetPoint = CDbl(XMLReader.Value) / 10.0
                        Case "Absenkung".ToUpper
                            XMLReader.Read()
                            CurrentZone.TempReduction = CInt(XMLReader.Value)
                        Case "Boost".ToUpper
                            XMLReader.Read()
                            CurrentZone.TempBoost = CInt(XMLReader.Value)
                        Case "Steller".ToUpper
                            XMLReader.Read()
                            CurrentZone.isAdjusterModeManual = CBool(XMLReader.Value)
                        Case "ZoneParallel".ToUpper
                            XMLReader.Read()
                            ' The parallel zone number is copied as it is and not checked against
                            ' the zone count.
                            CurrentZone.ParallelZoneNo = CInt(XMLReader.Value)
                        Case "MesswertKorr".ToUpper
                            XMLReader.Read()
                            CurrentZone.TempOffset = CInt(XMLReader.Value)
                        Case "PSoll".ToUpper
                            XMLReader.Read()
                            CurrentZone.Parameter_P = CInt(XMLReader.Value) / 10.0
                        Case "ISoll".ToUpper
                            XMLReader.Read()
                            CurrentZone.Parameter_I = CInt(XMLReader.Value)
                        Case "DSoll".ToUpper
                            XMLReader.Read()
                            CurrentZone.Parameter_D = CInt(XMLReader.Value)
                    End Select
                Case Else
                    ' Do nothing 
            End Select
        Loop

        XMLReader.Close()
        End Using
        ' Changes are saved only when at least one ZONE element selected a zone. A file with
        ' tool-level data only leaves the template values on disk.
        If CurrentZone IsNot Nothing Then
            Tool.Save()
        End If
        Return True
    End Function

    ''' <summary>
    ''' With CheckOnly, this only reports whether Name.FTF is still free, returning True when no
    ''' such file exists. Without CheckOnly, it copies the factory template to Name.FTF, names the
    ''' tool, sets the device zone count and saves it. The copy does not overwrite, so it throws
    ''' when the file already exists.
    ''' </summary>
    Public Function CreateNewTool(ByVal Name As String, ByVal CheckOnly As Boolean) As Boolean
        Dim filename As String = System.IO.Path.Combine(clsMain.ToolsPath.FullName, Name & ".FTF")
        If System.IO.File.Exists(filename) And CheckOnly Then
            Return False
        Else
            If CheckOnly Then
                Return True
            End If
            Dim copyFile As New FileInfo(System.IO.Path.Combine(clsMain.SystemPath.FullName, Me.SystemDefaultToolFileName))
            copyFile.CopyTo(filename)


            Dim Tool As New Tool(New FileInfo(filename))
            Tool.SetNewName(Name)

            ' The zone count follows the same rule as DeviceDefaultTool, so BZT installations get
            ' one zone fewer.
            If clsMain.Base.isBZTInstallation Then
                Tool.SetNewZoneCount(clsMain.Base.SystemSettings.DeviceZoneCount - 1)
            Else
                Tool.SetNewZoneCount(clsMain.Base.SystemSettings.DeviceZoneCount)
            End If
            Tool.Save()
            Tool = Nothing
        End If
        Return True
    End Function


End Class
