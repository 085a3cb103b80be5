''' <summary>
''' Holds the application-wide state of the controller. It lays out the folders, loads settings,
''' language and tool data, and registers itself in clsMain.Base so other code can reach it through
''' that shared field. The second constructor runs start-up in a fixed order: paths and folders,
''' then settings, then UDP discovery, which on a non-slave device may pick a slave on the same
''' subnet and change the announced features, and last the zone connectors sized from the settings.
''' Logon and LogonByUSBKey set the user level and start an auto-logoff deadline, which
''' isDOAutoLOGOFF checks and Logoff leaves. The temperature helpers convert between stored Celsius
''' values and the unit chosen in the settings, and the enums give the states and options shared
''' across the program.
''' </summary>
Public Class SellatorBase
    Public Enum eOperationMode
        RegulationZonesOff
        RegulationZonesOn
        DiagnoseStopped
        DiagnoseStarted
    End Enum
    Public Enum eSystemRegulationMode
        ZonesOff
        ZonesSwitchedOn
        WaitingForStartupProcess
        StartUpInProcess
        StartupFinishedOrDisabled
        AdaptionInProcess
        AdaptionFinishedOrNotNecessaryOrInitHeatUp
        HeatupInProcess
        HeatupFinishedOrDisabled
        HeatThroughStart
        HeatThroughInProcess
        Regulating
        SGMReadyTimeCountDown
        SGMReadyTimeOverstepped
        InitStartupProcess
    End Enum

    Public Enum eSystemDiagMode
        DiagnoseStopped
        DiagnoseStarted
        DiagnoseInProccess
        DiagnoseFinished
    End Enum

    Public Enum eSystemHardwareDiagMode
        DiagnoseStopped
        DiagnoseStarted
        DiagnoseInProccess
        DiagnoseFinished
    End Enum

    Public Enum eZoneRunMode
        zrmStopped
        zrmAdaptionStarting
        zrmAdaptionStarted
        zrmAdaptionReadPID
        zrmAdaptionFinished
        zrmRunningAutoStarting
        zrmRunningAutoStarted
        zrmRunningManuellStarting
        zrmRunningManuellStarted
    End Enum

    Public Enum eUserLevel
        ulLevelZero
        ulUser
        ulSetupMan
        ulAdmin
        ulMasterKey
    End Enum

    Public Enum eTempUnit
        tuCelsius
        tuFahrenheit
        tuKelvin
    End Enum

    Public Enum eSensorType
        Typ_J
        Typ_K
        Typ_L
    End Enum

    Public Enum eMainFrequency
        Hz50
        Hz60
    End Enum

    Public Enum eStartType
        Normal
        DirectStartNormal
        DirectStartWithReduction
        StartWithTimer
        NoDiag
    End Enum

    Public Enum eMainsConnector
        CEE16
        CEE32
        CEE63
        CEE125
        CEE189
    End Enum

    ''' <summary>
    ''' Starts at 1, so L1 to L3 match the phase numbers 1 to 3 directly.
    ''' </summary>
    Public Enum ePhaseConnector
        L1 = 1
        L2 = 2
        L3 = 3
    End Enum

    Public Enum eStartupMode
        smNoSpezialStartup
        smDryingTime
        smStartupReduction
    End Enum

    Public Enum eZoneTyp
        ztRegulation
        ztMonitoring
    End Enum

    Public Enum eReductionState
        asDisabled
        asTimerStarted
        asEnabledExternal
        asExternalConfirmed
        asEnabledIntern
    End Enum

    Public Enum eBoostState
        asDisabled = 0
        asWaitForBoostSetPoint
        asEnabledIntern
        asEnabledExtern
    End Enum

    Public Enum eHeatUpMode
        hmNormalSetPoint
        hmReduction
        hmStartup
    End Enum

    Public Enum eSensorState
        seNoError
        seSensorBreak
        seReverseConnect
    End Enum

    Public Enum eTempTendecy
        Equal
        Up
        Down
    End Enum

    Public Enum eLongTermEntryTyp
        TempActual
        TempSetPoint
        RateLevelActual
    End Enum

    Public Enum eAlarmContactTwoUse
        BoostAlarm
        AlarmSignal
        Leckage
        MonitorZones
        Absenkung
    End Enum

    Public Enum eMonitoringZoneAlarmAction
        Alarm1
        Alarm2
        ZonesOFF
    End Enum

    Public Enum eToolLocation
        tlLocal
        tlServer
        tlUSB
        tlNone
    End Enum

    Public Enum eForceToolServer
        OptionalToolServer
        NoToolServer
        ForceToolServer
    End Enum

    Public Enum eToolDiagStatus
        Undefined
        DiagNotDone
        Part1Failed
        Part1OK
        Part2Failed
        Part2OK
    End Enum

    ''' <summary>
    ''' Values are numbered implicitly. zde1 to zde12 are 1 to 12, zdePart1NoError is 20, zde21 to
    ''' zde23 follow as 21 to 23, and zdePart2NoError is 30. DiagInfoFilename puts this number into
    ''' the file name.
    ''' </summary>
    Public Enum eZoneDiagStatus
        zdeDiagNotDone
        zde1
        zde2
        zde3
        zde4
        zde5
        zde6
        zde7
        zde8
        zde9
        zde10
        zde11
        zde12
        zdePart1NoError = 20
        zde21
        zde22
        zde23
        zdePart2NoError = 30
    End Enum

    Public Enum eLogTyp
        ltProcessData
        ltInformation
        ltError
    End Enum

    Public Enum eFitronTPEdition
        FitronTPLight
        FitronTP
    End Enum

    Public Enum ePlattformType
        WindowsCE
        WindowsDesktop
        LinuxEmbedded
    End Enum

    Public Enum eHelpTyp
        htGrid
        htBox
        htDiag
        htTempWriter
        htSystemSetting
        htToolSetting
        htToolManagement
    End Enum

    ''' <summary>
    ''' ctUndefined is -1, which keeps it apart from the run of real columns that starts at ctNo =
    ''' 0.
    ''' </summary>
    Public Enum eColumnType
        ctUndefined = -1
        ctNo = 0
        cdGroup
        ctDescription
        ctTempActualValue
        ctTempSetPoint
        ctRateLevel
        ctWorkAmpereActualValue
        ctWorkAmpereSetPoint
        ctReduction
        ctBoost
        ctP
        ctI
        ctD
        ctParallelZone
        ctAdjusterOnOff
        ctTempLowerLevel
        ctTempUpperLevel
        ctTempOffset
    End Enum

    Public Enum eOPCUAAction
        ZonesOn
        ZonesOff
        BoostOn
        BoostOff
        ReducionOn
        ReductionOff
        Identify
        SetTime
        Shutdown
    End Enum

    Public Delegate Sub OPCActionEventHandler(ByVal opcuaAction As eOPCUAAction, ByVal value As Object)

    Public Event OPCUAAction As OPCActionEventHandler

    ''' <summary>
    ''' Raises OPCUAAction at once on the caller's thread. If no handler is attached, nothing
    ''' happens.
    ''' </summary>
    Public Sub RaiseOPCUAEvent(ByVal opcuaAction As eOPCUAAction, ByVal value As Object)
        RaiseEvent OPCUAAction(opcuaAction, value)
    End Sub

    Public Enum eHeaderColumnFootPosition
        Left0Right1
        LeftRight0
    End Enum
    Public Enum eLogOnType
        Normal
        KeyOnly
        PasswordOnly
        PasswordAndKey
    End Enum

    Public Property Hardware As Device
        Get
            Return m_Hardware
        End Get
        Set(ByVal value As Device)
            m_Hardware = value
        End Set
    End Property

    ''' <summary>
    ''' Shared, so a single version string is kept for all instances.
    ''' </summary>
    Public Shared Property SoftwareVersion As String
        Get
            Return m_SoftwareVersion
        End Get
        Set(ByVal value As String)
            m_SoftwareVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Declared WithEvents so Handles clauses in this class can bind to its events. It is created
    ''' only in the full constructor.
    ''' </summary>
    Private WithEvents m_ToolClient As ToolClient

    Private m_VersionString As String

    Public Property VersionString As String
        Get
            Return m_VersionString
        End Get
        Set(ByVal value As String)
            m_VersionString = value
        End Set
    End Property
    Public ReadOnly Property UdpDiscovery As UDPDiscovery
        Get
            Return m_UDPDiscovery
        End Get
    End Property
    Public Property NetTools As NetTools
        Get
            Return m_NetTools
        End Get
        Set(ByVal value As NetTools)
            m_NetTools = value
        End Set
    End Property
    Public Property IgnoreAdjusterModeOnSensorError As Boolean
        Get
            Return m_IgnoreAdjusterModeOnSensorError
        End Get
        Set(ByVal value As Boolean)
            m_IgnoreAdjusterModeOnSensorError = value
        End Set
    End Property

    Private m_SystemSettings As SystemSettings
    Private m_MasterClearSystemSettings As SystemSettings
    Private m_Language As Language
    Private m_SystemState As SystemState
    Private m_NetTools As NetTools
    Private m_Tools As Tools
    Private m_ProtokollLog As ProtokollLog
    Private m_ZoneConnectors As ZoneConnectors
    Public ReadOnly Property ToolClientProperty As ToolClient
        Get
            Return m_ToolClient
        End Get
    End Property
    Public ReadOnly Property NetworkTools As NetTools
        Get
            Return m_NetTools
        End Get
    End Property
    Public ReadOnly Property ZoneConnectors As ZoneConnectors
        Get
            Return m_ZoneConnectors
        End Get
    End Property
    Public ReadOnly Property SystemSettings As SystemSettings
        Get
            Return m_SystemSettings
        End Get
    End Property
    ''' <summary>
    ''' Loads a second settings set from the given INI file. Until this runs,
    ''' MasterClearSystemSettings is Nothing and isMasterClearSystemSettingsExists returns False.
    ''' </summary>
    Public Sub CreateMasterClearSystemSettings(ByVal INIFilename As String)
        m_MasterClearSystemSettings = New SystemSettings(INIFilename)
    End Sub
    Public ReadOnly Property MasterClearSystemSettings As SystemSettings
        Get
            Return m_MasterClearSystemSettings
        End Get
    End Property
    Public ReadOnly Property isMasterClearSystemSettingsExists As Boolean
        Get
            Return m_MasterClearSystemSettings IsNot Nothing
        End Get
    End Property
    Public ReadOnly Property SystemState As SystemState
        Get
            Return m_SystemState
        End Get
    End Property
    Public ReadOnly Property Language As Language
        Get
            Return m_Language
        End Get
    End Property
    Public ReadOnly Property ApplicationPath As String
        Get
            Return clsMain.AppPath.FullName
        End Get
    End Property

    ''' <summary>
    ''' Lighter constructor. It builds settings from a language number, sets the application and
    ''' diagnostic paths and registers the instance in clsMain.Base. It creates no folders, tools,
    ''' discovery server, zone connectors or user state.
    ''' </summary>
    Public Sub New(ByVal language As Integer, ByVal AppPath As String)
        m_SystemSettings = New SystemSettings(language)

        Dim CurPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase)
        If CurPath.Substring(0, 5).ToUpper = "FILE:" Then
            CurPath = CurPath.Substring(8)
        End If


        clsMain.AppPath = New System.IO.DirectoryInfo(AppPath)

        clsMain.Base = Me

        clsMain.DiagnosticPath = New System.IO.DirectoryInfo(System.IO.Path.Combine(AppPath, "System\Diagnostic"))
        m_Language = New Language
    End Sub

    ''' <summary>
    ''' Replaces the language object with the caller's instance, so later changes to that object are
    ''' seen through Language.
    ''' </summary>
    Public Sub SpecialSetLanguage(ByRef lang As Language)

        m_Language = lang
    End Sub

    ''' <summary>
    ''' Length of the auto-logoff window in minutes, used by CalculateAutoLogOffTime.
    ''' </summary>
    Private CONSTAutoLogOffMinutes As Integer = 10
    Private m_AutoLogOffTime As DateTime
    Private m_ActualUserLevel As eUserLevel
    Private m_IsUserLoggedOn As Boolean
    Private m_IgnoreAdjusterModeOnSensorError As Boolean
    Private m_AdvancedSettings As AdvancedSettings


    Private m_Hardware As Device
    Private m_LastOPCUARequest As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Full start-up constructor. clsMain.Base is set first because later steps read this instance
    ''' through that shared field before the constructor returns, such as CheckForSameSubnet and the
    ''' default-tool check at the end.
    ''' </summary>
    Public Sub New(ByVal AppPath As System.IO.DirectoryInfo, ByVal Plattform As ePlattformType, Optional ByVal isSlave As Boolean = False)
        clsMain.Base = Me

        clsMain.PlattformType = Plattform

        m_isSlave = isSlave


        clsMain.ClassCreationTime = Now
        m_IgnoreAdjusterModeOnSensorError = False

        clsMain.AppPath = AppPath

        ' Each folder below is created when it is missing. Later reads and writes in Tools, System
        ' and the Backup, Flags, Help and Diagnostic subfolders of System then find their
        ' directory.
        clsMain.ToolsPath = New System.IO.DirectoryInfo(System.IO.Path.Combine(AppPath.FullName, "Tools"))

        If Not clsMain.ToolsPath.Exists Then
            clsMain.ToolsPath.Create()
        End If

        clsMain.SystemPath = New System.IO.DirectoryInfo(System.IO.Path.Combine(AppPath.FullName, "System"))
        If Not clsMain.SystemPath.Exists Then
            clsMain.SystemPath.Create()
        End If

        clsMain.SystemBackupPath = New System.IO.DirectoryInfo(System.IO.Path.Combine(clsMain.SystemPath.FullName, "Backup"))
        If Not clsMain.SystemBackupPath.Exists Then
            clsMain.SystemBackupPath.Create()
        End If

        clsMain.FlagPath = New System.IO.DirectoryInfo(System.IO.Path.Combine(clsMain.SystemPath.FullName, "Flags"))
        If Not clsMain.FlagPath.Exists Then
            clsMain.FlagPath.Create()
        End If

        clsMain.HelpPath = New System.IO.DirectoryInfo(System.IO.Path.Combine(clsMain.SystemPath.FullName, "Help"))
        If Not clsMain.HelpPath.Exists Then
            clsMain.HelpPath.Create()
        End If

        clsMain.DiagnosticPath = New System.IO.DirectoryInfo(System.IO.Path.Combine(clsMain.SystemPath.FullName, "Diagnostic"))
        If Not clsMain.DiagnosticPath.Exists Then
            clsMain.DiagnosticPath.Create()
        End If

        m_AdvancedSettings = New AdvancedSettings(System.IO.Path.Combine(clsMain.SystemPath.FullName, "AdvancedSettings.ini"))
        ' NetTools must exist before the discovery step, because CheckForSameSubnet reads it
        ' through clsMain.Base.NetworkTools.
        m_NetTools = New NetTools
        m_ProtokollLog = New ProtokollLog

        m_SystemSettings = New SystemSettings(System.IO.Path.Combine(clsMain.SystemPath.FullName, "FitronTP.ini"))

        ' An old-format parameter file is imported into the new settings. It is deleted only when
        ' the import reports success, so a failed import leaves the file in place for the next
        ' start.
        Dim oldFormatFI As New System.IO.FileInfo(System.IO.Path.Combine(clsMain.SystemPath.FullName, "Parameter.XML"))
        If oldFormatFI.Exists Then
            If m_SystemSettings.ImportJETmasterV1SystemFile(oldFormatFI) Then
                oldFormatFI.Delete()
            End If
        End If

        m_SystemState = New SystemState
        m_Language = New Language
        m_Tools = New Sellator.Tools

        ' The start level comes from the settings and no one is logged on. Logoff returns to this
        ' same level.
        m_ActualUserLevel = Me.SystemSettings.StartUserLevel
        m_IsUserLoggedOn = False

        ' Shared array of 3600 entries, each set to NaN.
        clsMain.NANDoubleArray = New Double(3599) {}
        For i As Integer = 0 To 3599
            clsMain.NANDoubleArray(i) = Double.NaN
        Next


        m_UDPDiscovery = New UDPDiscovery(2600)
        m_UDPDiscovery.MyFeatures = DiscoveryData.Features.SellatorGerät
        ' Non-slave devices announce themselves as master-searching and OPC UA capable, and slaves
        ' as slave-searching. The server starts before the slave search below so the discovered
        ' list can fill.
        If Not m_isSlave Then
            m_UDPDiscovery.MyFeatures = m_UDPDiscovery.MyFeatures Or DiscoveryData.Features.VarioMasterSearching Or DiscoveryData.Features.OPCUA_Capable
        Else
            m_UDPDiscovery.MyFeatures = m_UDPDiscovery.MyFeatures Or DiscoveryData.Features.VarioSlaveSearching
        End If
        m_UDPDiscovery.StartServer()


        m_ToolClient = New ToolClient
        If Not m_isSlave Then
            ' Discoverd is read only after a two-second wait. Devices that answer later are not
            ' considered in this search.
            Threading.Thread.Sleep(2000)
            For Each di In m_UDPDiscovery.Discoverd
                ' A device becomes the slave only if it searches for a master, the combined zone
                ' count stays within 32, and it lies in this device's subnet. For example, 24 own
                ' zones plus 8 pass, while plus 9 gives 33 and fails. Each match overwrites
                ' SlaveIp and SlaveZoneCount, so the last match in the list wins.
                If (di.SelectedFeatures And DiscoveryData.Features.VarioSlaveSearching) Then
                    If di.ZoneCount + m_SystemSettings.DeviceZoneCount <= 32 Then
                        If CheckForSameSubnet(di.IpAddress) Then
                            m_SystemSettings.SlaveIp = di.IpAddress
                            m_SystemSettings.SlaveZoneCount = di.ZoneCount
                            ' Once a slave is chosen, the announced features drop the
                            ' master-searching and OPC UA flags and keep only the device flag plus
                            ' Master.
                            m_UDPDiscovery.MyFeatures = DiscoveryData.Features.SellatorGerät Or DiscoveryData.Features.Master
                        End If
                    End If
                End If
            Next

        End If

        ' Sized from DeviceZoneCount alone. The slave zone count found above is not added.
        m_ZoneConnectors = New ZoneConnectors(m_SystemSettings.DeviceZoneCount)

        ' If the last tool name begins with the default tool name, compared without case, it is
        ' replaced by the device's own default tool file name.
        If Me.SystemSettings.LastToolFileName.ToUpper.StartsWith(clsMain.Base.Tools.DefaultToolName.ToUpper) Then
            Me.SystemSettings.LastToolFileName = m_Tools.DeviceDefaultToolFileName
        End If
    End Sub

    ''' <summary>
    ''' Builds the zone connectors for the device's zone count again, after a device init changed it.
    ''' </summary>
    Public Sub InitZoneConnectors()
        m_ZoneConnectors = New ZoneConnectors(m_SystemSettings.DeviceZoneCount)
    End Sub

    Private Function CheckForSameSubnet(ipAdd As String) As Boolean
        Try

            Dim ip As String = "000.000.000.000"
            Dim mask As String = "000.000.000.000"
            Dim isDHCP As Boolean
            Dim nwIf() As System.Net.NetworkInformation.NetworkInterface = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces


            Dim nwIf0 As System.Net.NetworkInformation.NetworkInterface = (From x In nwIf Where x.Name = "eth0").FirstOrDefault


            If nwIf0 Is Nothing Then nwIf0 = nwIf.First

            clsMain.Base.NetworkTools.GetLocalIPAddress(ip, mask, isDHCP, nwIf0)

            Dim remoteIPB As Byte() = System.Net.IPAddress.Parse(ipAdd).GetAddressBytes()
            Dim ownIPB As Byte() = System.Net.IPAddress.Parse(ip).GetAddressBytes()
            Dim mybyteMask As Byte() = System.Net.IPAddress.Parse(mask).GetAddressBytes()

            For i As Integer = 0 To 3
                If ((remoteIPB(i) Xor ownIPB(i)) And mybyteMask(i)) <> 0 Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Set once from the constructor argument. It decides the announced discovery features and
    ''' whether a slave is searched for.
    ''' </summary>
    Private m_isSlave As Boolean

    Public ReadOnly Property isSlave As Boolean

        Get
            Return m_isSlave
        End Get
    End Property

    Public ReadOnly Property AdvancedSettings As AdvancedSettings
        Get
            Return m_AdvancedSettings
        End Get
    End Property

    Public ReadOnly Property ToolClient As ToolClient
        Get
            Return m_ToolClient
        End Get
    End Property

    Public ReadOnly Property isZENNOTROInstallation As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property isEVNEVEXInstallation As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property isBZTInstallation As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property isDELTRONInstallation As Boolean
        Get
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Default property, so the instance can be indexed directly by a diagnosis status. The name is
    ''' built from the status number and the language shortcut, or EN when ForceEn is set. For
    ''' zdePart1NoError with shortcut DE, the result is DIAG_ERR_20_DE.txt in the diagnostic folder.
    ''' With no shortcut, the underscore suffix is left out.
    ''' </summary>
    Default Public ReadOnly Property DiagInfoFilename(ByVal Typ As eZoneDiagStatus, Optional ByVal ForceEn As Boolean = False) As String
        Get
            Dim FN As String = "DIAG_ERR_" & CInt(Typ).ToString
            Dim shortCut As String
            If ForceEn Then
                shortCut = "EN"
            Else
                shortCut = clsMain.Base.Language.ShortCut
            End If

            If shortCut <> "" Then
                FN &= "_" & shortCut
            End If
            FN &= ".txt"
            FN = System.IO.Path.Combine(clsMain.DiagnosticPath.FullName, FN)
            Return FN
        End Get
    End Property


    ''' <summary>
    ''' Returns a bare file name, not a path, and HelpImage joins it with the help folder. The
    ''' language shortcut is appended unless ignoreLanguage is set. For example, htGrid with
    ''' shortcut EN gives GridView_EN.jpg, and with ignoreLanguage it gives GridView.jpg.
    ''' </summary>
    Public ReadOnly Property HelpFilename(ByVal Typ As eHelpTyp, ByVal ignoreLanguage As Boolean) As String
        Get
            Dim ret As String = ""
            Select Case Typ
                Case eHelpTyp.htGrid : ret = "GridView"
                Case eHelpTyp.htBox : ret = "BoxView"
                Case eHelpTyp.htDiag : ret = "DiagView"
                Case eHelpTyp.htSystemSetting : ret = "SystemSettings"
                Case eHelpTyp.htToolSetting : ret = "ToolSettings"
                Case eHelpTyp.htToolManagement : ret = "ToolManagement"

            End Select

            If Not ignoreLanguage Then
                Dim shortCut As String = clsMain.Base.Language.ShortCut
                If shortCut <> "" Then
                    ret &= "_" & shortCut
                End If
            End If
            ret &= ".jpg"
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Tries the language-specific image first, then the language-neutral one. It returns Nothing
    ''' when neither file exists.
    ''' </summary>
    Public Function HelpImage(ByVal Typ As eHelpTyp) As System.Drawing.Image
        Dim FN As String = System.IO.Path.Combine(clsMain.HelpPath.FullName, HelpFilename(Typ, False))

        If System.IO.File.Exists(FN) Then
            Return New System.Drawing.Bitmap(FN)
        End If

        FN = System.IO.Path.Combine(clsMain.HelpPath.FullName, HelpFilename(Typ, True))

        If System.IO.File.Exists(FN) Then
            Return New System.Drawing.Bitmap(FN)
        End If
        Return Nothing
    End Function

    Public ReadOnly Property isUSBStickAvailable As Boolean
        Get
            Return clsMain.isUSBStickAvailable()
        End Get
    End Property
    Public ReadOnly Property GetUSBDirName As String
        Get
            Return clsMain.GetUSBDirName
        End Get
    End Property
    Public ReadOnly Property USBStickDirName As String
        Get
            Return clsMain.GetUSBDirName
        End Get
    End Property


    ''' <summary>
    ''' Looks for a key file in the Key folder of the USB stick. The master key file is checked
    ''' whatever the settings say, and the second file name is tried only when USB logon is enabled
    ''' and the first file is absent. A match sets the master-key or admin level and starts the
    ''' auto-logoff deadline. Unlike Logon, it does not refuse when someone is already logged on.
    ''' </summary>
    Public Function LogonByUSBKey() As Boolean
        If Not clsMain.isUSBStickAvailable = True Then
            Return False
        End If

        Dim keyFN As String = ""
        Dim pathToKey As String = ""
        pathToKey = System.IO.Path.Combine(clsMain.GetUSBDirName, System.IO.Path.Combine("Key", "Master.Key"))

        If System.IO.File.Exists(pathToKey) Then
            keyFN = pathToKey
        End If

        If Me.SystemSettings.isUSBLogonPossible Then
            If keyFN = "" Then
                pathToKey = System.IO.Path.Combine(clsMain.GetUSBDirName, System.IO.Path.Combine("Key", "JetMaster.Key"))
                If System.IO.File.Exists(pathToKey) Then
                    keyFN = pathToKey
                End If
            End If
        End If


        If keyFN <> "" Then
            Dim data As String = ""
            Dim sr As System.IO.StreamReader = System.IO.File.OpenText(keyFN)
            data = sr.ReadToEnd
            sr.Close()

            ' IndexOf = 0 requires the marker at the very start of the file. Content holding no
            ' marker, or holding it later, falls through to False.
            If data.IndexOf("<MASTER_KEY_SECRET>") = 0 Then
                m_ActualUserLevel = eUserLevel.ulMasterKey
                m_IsUserLoggedOn = True
                CalculateAutoLogOffTime()
                Return True
            End If
            If data.IndexOf("<ADMIN_KEY_SECRET>") = 0 Then
                m_ActualUserLevel = eUserLevel.ulAdmin
                m_IsUserLoggedOn = True
                CalculateAutoLogOffTime()
                Return True
            End If

        Else
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Writes the default password from the settings for the three levels that have one. Level zero
    ''' and master key are left out, and ChangePasswort would refuse them anyway.
    ''' </summary>
    Public Sub ResetPasswords()
        ChangePasswort(eUserLevel.ulUser, Me.SystemSettings.GetDefaultPassword(eUserLevel.ulUser))
        ChangePasswort(eUserLevel.ulSetupMan, Me.SystemSettings.GetDefaultPassword(eUserLevel.ulSetupMan))
        ChangePasswort(eUserLevel.ulAdmin, Me.SystemSettings.GetDefaultPassword(eUserLevel.ulAdmin))
    End Sub


    Public ReadOnly Property UserLevel As eUserLevel
        Get
            Return m_ActualUserLevel
        End Get
    End Property
    Public ReadOnly Property UserLevelText As String
        Get
            Dim ret As String

            Select Case m_ActualUserLevel
                Case eUserLevel.ulAdmin
                    ret = clsMain.Base.Language.GetText("AccessLevelAdmin", "Admin")
                Case eUserLevel.ulLevelZero
                    ret = clsMain.Base.Language.GetText("AccessLevelLevel0", "Level 0")
                Case eUserLevel.ulMasterKey
                    ret = clsMain.Base.Language.GetText("AccessLevelMasterKey", "Masterkey")
                Case eUserLevel.ulSetupMan
                    ret = clsMain.Base.Language.GetText("AccessLevelSetupMan", "Setup man")
                Case eUserLevel.ulUser
                    ret = clsMain.Base.Language.GetText("AccessLevelUser", "User")
                Case Else
                    ret = "Undefined"
            End Select
            Return ret
        End Get
    End Property

    Public ReadOnly Property IsUserLoggedOn As Boolean
        Get
            Return m_IsUserLoggedOn
        End Get
    End Property

    ''' <summary>
    ''' Returns False without change for level zero and the master key level. Every other level is
    ''' stored through SystemSettings.SetPassword and returns True.
    ''' </summary>
    Public Function ChangePasswort(ByVal UserLevel As eUserLevel, ByVal Password As String) As Boolean
        Select Case UserLevel
            Case eUserLevel.ulLevelZero
                Return False
            Case eUserLevel.ulMasterKey
                Return False
            Case Else
                Me.SystemSettings.SetPassword(UserLevel, Password)
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Refused while someone is logged on, so Logoff must come first. Level zero and the master key
    ''' level (no password, USB key only) are always refused. On success the 10-minute logoff timer starts.
    ''' </summary>
    Public Function Logon(ByVal UserLevel As eUserLevel, ByVal Password As String) As Boolean
        If Not m_IsUserLoggedOn Then
            Select Case UserLevel
                Case eUserLevel.ulLevelZero, eUserLevel.ulMasterKey
                    Return False
                Case Else
                    Dim isPWEqual As Boolean = Password = Me.SystemSettings.GetPassword(UserLevel)

                    If isPWEqual Then
                        m_ActualUserLevel = UserLevel
                        m_IsUserLoggedOn = True
                        CalculateAutoLogOffTime()
                        Return True
                    Else
                        Return False
                    End If
            End Select
        Else
            Return False
        End If
    End Function

    Public Sub ResetAutoLogOffProcess()
        CalculateAutoLogOffTime()
    End Sub

    Private m_UDPDiscovery As UDPDiscovery

    ''' <summary>
    ''' Sets the deadline to now plus CONSTAutoLogOffMinutes. Each call through
    ''' ResetAutoLogOffProcess moves the deadline forward again.
    ''' </summary>
    Private Sub CalculateAutoLogOffTime()
        m_AutoLogOffTime = Now.AddMinutes(CONSTAutoLogOffMinutes)
    End Sub
    ''' <summary>
    ''' True only while logged on and once the whole-minute difference from now to the deadline is
    ''' zero or below. It only reports, so the caller must call Logoff itself.
    ''' </summary>
    Public Function isDOAutoLOGOFF() As Boolean
        If m_IsUserLoggedOn Then
            Return DateDiff(DateInterval.Minute, Now, m_AutoLogOffTime) <= 0
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns to the start level from the settings rather than to level zero. The deadline is left
    ''' unchanged, but isDOAutoLOGOFF ignores it once no one is logged on.
    ''' </summary>
    Public Sub Logoff()
        m_ActualUserLevel = Me.SystemSettings.StartUserLevel
        m_IsUserLoggedOn = False
    End Sub
    Public ReadOnly Property Tools As Tools
        Get
            Return m_Tools
        End Get
    End Property

    ''' <summary>
    ''' Kept in clsMain, not in this instance, so every reader of clsMain.ControllerType sees the
    ''' same value.
    ''' </summary>
    Public Property ControllerType As Device.eControllerType
        Get
            Return clsMain.ControllerType
        End Get
        Set(ByVal value As Device.eControllerType)
            clsMain.ControllerType = value
        End Set
    End Property

    Public ReadOnly Property ProtokollLog As ProtokollLog
        Get
            ' Recreated on demand if the field is Nothing, so this getter always hands back an
            ' instance.
            If m_ProtokollLog Is Nothing Then
                m_ProtokollLog = New ProtokollLog
            End If
            Return m_ProtokollLog
        End Get
    End Property

    Public Property LastOpcuaRequest As DateTime
        Get
            Return m_LastOPCUARequest
        End Get
        Set(value As DateTime)
            m_LastOPCUARequest = value
        End Set
    End Property

    ''' <summary>
    ''' Converts a Celsius value for display. Fahrenheit is rounded to one decimal, so 100 gives
    ''' 212. Kelvin adds 273.15 without rounding.
    ''' </summary>
    Public Function GetDisplayTemp(ByVal SystemTemp As Double) As Double
        Select Case clsMain.Base.SystemSettings.TempUnit
            Case eTempUnit.tuCelsius
                Return SystemTemp
            Case eTempUnit.tuFahrenheit
                Return Math.Round(SystemTemp * 1.8 + 32, 1)
            Case eTempUnit.tuKelvin
                Return SystemTemp + 273.15
        End Select
    End Function

    ''' <summary>
    ''' For temperature differences the offset is left out. A 10-degree Celsius difference shows as
    ''' 18 in Fahrenheit and as 10 in Kelvin, since a Kelvin step equals a Celsius step.
    ''' </summary>
    Public Function GetDisplayTempDiffOnly(ByVal SystemTemp As Double) As Double
        Select Case clsMain.Base.SystemSettings.TempUnit
            Case eTempUnit.tuCelsius
                Return SystemTemp
            Case eTempUnit.tuFahrenheit
                Return Math.Round(SystemTemp * 1.8, 1)
            Case eTempUnit.tuKelvin
                Return SystemTemp
        End Select
    End Function

    ''' <summary>
    ''' Inverse of GetDisplayTemp: 212 Fahrenheit gives 100. Fahrenheit values are rounded to one
    ''' decimal in both directions, so a round trip can differ slightly from the start value.
    ''' </summary>
    Public Function GetSystemTemp(ByVal DisplayTemp As Double) As Double
        Select Case clsMain.Base.SystemSettings.TempUnit
            Case eTempUnit.tuCelsius
                Return DisplayTemp
            Case eTempUnit.tuFahrenheit
                Return Math.Round((DisplayTemp - 32) / 1.8, 1)
            Case eTempUnit.tuKelvin
                Return DisplayTemp - 273.15
        End Select
    End Function

    ''' <summary>
    ''' Inverse of GetDisplayTempDiffOnly: an 18-degree Fahrenheit difference gives 10, rounded to
    ''' one decimal.
    ''' </summary>
    Public Function GetSystemTempDiffOnly(ByVal DisplayTemp As Double) As Double
        Select Case clsMain.Base.SystemSettings.TempUnit
            Case eTempUnit.tuCelsius
                Return DisplayTemp
            Case eTempUnit.tuFahrenheit
                Return Math.Round(DisplayTemp / 1.8, 1)
            Case eTempUnit.tuKelvin
                Return DisplayTemp
        End Select
    End Function

    ''' <summary>
    ''' Backing field of the shared SoftwareVersion property. Being Friend, code elsewhere in the
    ''' assembly can also write it directly.
    ''' </summary>
    Friend Shared m_SoftwareVersion As String = String.Empty

    Public Const FuseCurrent As Integer = 17
    Public Const QuestionableCurrent As Integer = 14
End Class
