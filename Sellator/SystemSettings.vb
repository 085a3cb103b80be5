Option Strict Off

Imports System.IO
Imports System.Xml

Public Class SystemSettings

    ''' <summary>
    ''' Factory passwords for the three password-protected user levels. GetDefaultPassword returns
    ''' them, ResetPasswords restores them, and the constructor writes them into a newly created
    ''' settings file.
    ''' </summary>
    Private Const CONSTDefault_PW_Level_1 As String = "1111"
    Private Const CONSTDefault_PW_Level_2 As String = "2222"
    Private Const CONSTDefault_PW_Level_3 As String = "3333"
    ''' <summary>
    ''' VB array bounds are inclusive, so New String(DMS_Max_IPs) {} creates arrays with indices 0
    ''' to 10, which is 11 slots. The persistence code fills and reads back only indices 0 to 9.
    ''' DmsDisplayStrings produces DMS_Max_IPs labels.
    ''' </summary>
    Public Const DMS_Max_IPs As Integer = 10

    ''' <summary>
    ''' Full path of the main XML settings file. Save also puts its Temp.xml and Backup.xml files in
    ''' this file's directory.
    ''' </summary>
    Private m_Filename As String = ""

    ''' <summary>
    ''' Passwords for user levels 1 to 3. They are loaded from and saved as plain XML attributes,
    ''' and accessed through GetPassword and SetPassword.
    ''' </summary>
    Private m_PW_Level_1 As String = ""
    Private m_PW_Level_2 As String = ""
    Private m_PW_Level_3 As String = ""
    Private m_isUSBLogonPossible As Boolean = True
    Private m_PWChangesAllowed As Boolean = True

    Private m_SerialNumber As String = ""

    ''' <summary>
    ''' Zone count of this device alone. DeviceZoneCount adds m_SlaveZoneCount to it before
    ''' returning.
    ''' </summary>
    Private m_DeviceZoneCount As Integer
    Private m_Language As Integer

    Private m_AlarmContactInverse As Boolean
    Private m_Alarm2ContactInverse As Boolean
    Private m_ExternalReductionInverse As Boolean

    Private m_StartType As SellatorBase.eStartType
    Private m_MainsVoltage As Integer
    Private m_MainsFrequency As SellatorBase.eMainFrequency
    Private m_MainsConnector As SellatorBase.eMainsConnector = SellatorBase.eMainsConnector.CEE16
    Private m_AlarmContactOnLeak As Boolean = True
    Private m_Alarm2ContactUse As SellatorBase.eAlarmContactTwoUse = SellatorBase.eAlarmContactTwoUse.BoostAlarm
    Private m_TempUnit As SellatorBase.eTempUnit
    Private m_StartUserLevel As SellatorBase.eUserLevel

    Private m_SendDebugMessages As Boolean
    ''' <summary>
    ''' Serial protocol selector. MonitorInterfaceAktive treats 0 as no serial protocol.
    ''' </summary>
    Private m_ProtocolSerial As Integer
    Private m_ProtocolSettingsSerial As String
    ''' <summary>
    ''' Ethernet protocol selector. Like ProtocolSerial, 0 counts as unset in
    ''' MonitorInterfaceAktive.
    ''' </summary>
    Private m_ProtocolEthernet As Integer
    Private m_ProtocolSettingsEthernet As String = ""

    ''' <summary>
    ''' Keeps the value of the legacy PROTOCOL attribute while a file is read. A later
    ''' PROTOCOLSETTINGS attribute then uses it to decide whether its text belongs to the serial or
    ''' the Ethernet settings.
    ''' </summary>
    Private m_OldProtokoll As Integer
    ''' <summary>
    ''' Display number given to physical zone 1. Values of 0 or below are turned into 1 by the
    ''' property, but ReadXMLFile writes this field directly.
    ''' </summary>
    Private m_FirstDisplayZoneNo As Integer = 1
    Private m_DeviceID As Integer = 1
    ''' <summary>
    ''' Set only from the legacy ISMODBUSTCPIPACTIV attribute. When true, the Ethernet protocol is
    ''' switched to 2 with the FTP-Settings string.
    ''' </summary>
    Private m_isStandardProtocolActiv As Boolean = False
    Private m_LastToolFileName As String = ""

    Private m_IgnoreWatchDogError As Boolean = False
    ''' <summary>
    ''' One-shot start flag consumed by the isDeviceJustStarted getter. Load sets it back to True.
    ''' </summary>
    Private m_isDeviceJustStarted As Boolean = True
    Private m_SensorType As SellatorBase.eSensorType

    Private m_PowerCutOff As Boolean = False

    ' Modbus FTP Settings
    Private m_FTP_Server As String = ""
    Private m_FTP_Username As String = ""
    Private m_FTP_UserPassword As String = ""
    Private m_FTP_StartDirectrory As String = ""

    ' Moxa Nport Settings
    Private m_Moxa_IP As String = "172.25.254.30"
    Private m_Moxa_Port As String = "4001"


    ''' <summary>
    ''' Dirty flag. Most setters set it, Save clears it, and Load clears it after a clean read or
    ''' sets it after a backup had to be used.
    ''' </summary>
    Private m_ChangesMade As Boolean = False

    Private m_NetworkInterface As String
    Private m_ForceToolServer As SellatorBase.eForceToolServer = SellatorBase.eForceToolServer.OptionalToolServer
    ''' <summary>
    ''' These fields have no As clause, so under Option Strict Off they are typed Object. NVSPort
    ''' converts the stored text to Integer each time it is read.
    ''' </summary>
    Private m_SerialOPCUA_IP = "172.25.254.50"
    Private m_SerialOPCUA_Subnet = "255.255.255.0"
    Private m_NVS_Port = "7350"
    Private m_NVS_Address = "172.25.254.20"
    Private m_NVS_SubNetMask = "255.255.255.0"
    Private m_DMS_IPAdress As String = "172.25.254.40"
    Private m_DMS_SubNetMask As String = "255.255.255.0"
    Private m_DMS_AdditionalIPs As Integer = 0
    Private m_DMS_Port As Integer = 7360
    Private m_DMS_SelectedIPIndex As Integer = 0
    Private m_ToolServerIP As String = "0.0.0.0"
    Private m_StartTimerDateTime As Date
    ''' <summary>
    ''' Created with 11 slots by both constructors. The second constructor fills indices 0 to 9 with
    ''' defaults and leaves the last slot Nothing.
    ''' </summary>
    Private m_DMS_MultipleIPList As String()
    Private m_DMS_MultipleSubList As String()
    ''' <summary>
    ''' -1 is the initial value used when no scale has been configured, both here and for the
    ''' new-file defaults.
    ''' </summary>
    Private m_TempWriterScaleTimeSec As Integer = -1
    Private m_TempWriterScaleTemp As Integer = -1
    Private m_ExternalReductionLockIn As Boolean = True
    Private m_SlaveIP As String = ""
    Private m_SlaveZoneCount As Integer = 0
    Private m_DeviceMappingNumber As UInteger
    Private m_UserMachineName As String
    Private m_LocationName As String
    ''' <summary>
    ''' Records how the last Load ended: Ok after a clean read, Backup_Restored after falling back,
    ''' or AllFailed when no backup could be read.
    ''' </summary>
    Private m_LoadIniStatus As eLoadIniStatus = eLoadIniStatus.Unknown
    Private m_MonitorInterfaceSetting As Boolean
    Private m_DefaultGateway As String = "0.0.0.0"

#Region "Property"

    ''' <summary>
    ''' Setting the timer marks the settings as changed. An unset value is the Date default, which
    ''' isStartTimerDateTimeDefined tests for.
    ''' </summary>
    Property StartTimerDateTime As Date
        Get
            Return m_StartTimerDateTime
        End Get
        Set(value As Date)
            m_StartTimerDateTime = value
            m_ChangesMade = True
        End Set
    End Property
    ''' <summary>
    ''' Comparing with Nothing compares against the default Date value, so this is True once any
    ''' other date has been set or loaded. The setter has an empty body and ignores what is
    ''' assigned.
    ''' </summary>
    Property isStartTimerDateTimeDefined As Boolean
        Get
            Return m_StartTimerDateTime <> Nothing
        End Get
        Set(value As Boolean)

        End Set
    End Property
    ''' <summary>
    ''' True only for the ForceToolServer enum value. OptionalToolServer and any other value give
    ''' False.
    ''' </summary>
    Public ReadOnly Property UseOnlyServerTools As Boolean
        Get
            Return m_ForceToolServer = SellatorBase.eForceToolServer.ForceToolServer
        End Get
    End Property
    Property ForceToolServer As SellatorBase.eForceToolServer
        Get
            Return m_ForceToolServer
        End Get
        Set(value As SellatorBase.eForceToolServer)
            m_ForceToolServer = value
            m_ChangesMade = True
        End Set
    End Property

    Property ToolServerIP As String
        Get
            Return m_ToolServerIP
        End Get
        Set(value As String)
            m_ToolServerIP = value
            m_ChangesMade = True
        End Set
    End Property
    ''' <summary>
    ''' The getter returns a clone, so callers can change the returned array without touching the
    ''' stored list. The setter stores the caller's array reference itself.
    ''' </summary>
    Property DmsMultipleSubList As String()
        Get
            Return m_DMS_MultipleSubList.Clone
        End Get
        Set(value As String())
            m_DMS_MultipleSubList = value
            m_ChangesMade = True
        End Set
    End Property
    ''' <summary>
    ''' Same copy behaviour as DmsMultipleSubList: reads give a clone, writes keep the passed array.
    ''' </summary>
    Property DmsMultipleIpList As String()
        Get
            Return m_DMS_MultipleIPList.Clone
        End Get
        Set(value As String())
            m_DMS_MultipleIPList = value
            m_ChangesMade = True
        End Set
    End Property
    ''' <summary>
    ''' Index into the DMS IP and subnet lists. It is persisted as DMS_SelectedIPIndex and read back
    ''' through UInteger.Parse.
    ''' </summary>
    Property DmsSelectedIpIndex As Integer
        Get
            Return m_DMS_SelectedIPIndex
        End Get
        Set(value As Integer)
            m_DMS_SelectedIPIndex = value
            m_ChangesMade = True
        End Set
    End Property
    Property DefaultGateway As String
        Get
            Return m_DefaultGateway
        End Get
        Set(value As String)
            m_DefaultGateway = value
        End Set
    End Property

    Property AlarmContactTwoUse As SellatorBase.eAlarmContactTwoUse
        Get
            Return m_Alarm2ContactUse
        End Get
        Set(value As SellatorBase.eAlarmContactTwoUse)
            m_Alarm2ContactUse = value
            m_ChangesMade = True
        End Set
    End Property
    ''' <summary>
    ''' Zones contributed by a slave device. The value is not written to the settings file and is
    ''' added into DeviceZoneCount.
    ''' </summary>
    Property SlaveZoneCount As Integer
        Get
            Return m_SlaveZoneCount
        End Get
        Set(value As Integer)
            m_SlaveZoneCount = value
        End Set
    End Property
    Property SlaveIp As String
        Get
            Return m_SlaveIP
        End Get
        Set(value As String)
            m_SlaveIP = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the same field as MoxaIp.
    ''' </summary>
    ReadOnly Property MoxaIpProperty As String
        Get
            Return m_Moxa_IP
        End Get
    End Property

    Public Property NetworkInterface As String
        Get
            Return m_NetworkInterface
        End Get
        Set(value As String)
            m_NetworkInterface = value
        End Set
    End Property
    Public ReadOnly Property MoxaIp As String
        Get
            Return m_Moxa_IP
        End Get
    End Property
    Public ReadOnly Property MoxaPort As String
        Get
            Return m_Moxa_Port
        End Get
    End Property

    ''' <summary>
    ''' True once LoadModbusFTPSettings has read a SERVERNAME line whose value is non-empty after
    ''' trimming.
    ''' </summary>
    Public ReadOnly Property isModbusFTPSettingsAvailable As Boolean
        Get
            Return m_FTP_Server <> ""
        End Get
    End Property
    Public ReadOnly Property FTP_Server As String
        Get
            Return m_FTP_Server
        End Get
    End Property
    Public ReadOnly Property FTP_Username As String
        Get
            Return m_FTP_Username
        End Get
    End Property
    Public ReadOnly Property FTP_UserPassword As String
        Get
            Return m_FTP_UserPassword
        End Get
    End Property
    Public ReadOnly Property FTP_StartDirectrory As String
        Get
            Return m_FTP_StartDirectrory
        End Get
    End Property
    ''' <summary>
    ''' A file name only. Load and the import methods combine it with clsMain.SystemPath.
    ''' </summary>
    Public ReadOnly Property ModBusFTPDefinitionFilename As String
        Get
            Return "ModBusFTP.def"
        End Get
    End Property
    Public ReadOnly Property MoxaDefinitionFilename As String
        Get
            Return "Moxa.def"
        End Get
    End Property

    ''' <summary>
    ''' The getter has a side effect. The first read after construction or Load returns True and
    ''' clears the flag, and every later read returns False.
    ''' </summary>
    Public ReadOnly Property isDeviceJustStarted As Boolean
        Get
            If m_isDeviceJustStarted Then
                m_isDeviceJustStarted = False

                Return True
            Else
                Return m_isDeviceJustStarted
            End If

        End Get
    End Property
    Property SensorType As SellatorBase.eSensorType
        Get
            Return m_SensorType
        End Get
        Set(value As SellatorBase.eSensorType)
            m_SensorType = value
            m_ChangesMade = True
        End Set
    End Property

    Public Property AlarmContactOnLeak As Boolean
        Get
            Return m_AlarmContactOnLeak
        End Get
        Set(value As Boolean)
            m_AlarmContactOnLeak = value
            m_ChangesMade = True
        End Set
    End Property

    Public Property SendDebugMessages As Boolean
        Get
            Return m_SendDebugMessages
        End Get
        Set(value As Boolean)
            m_SendDebugMessages = value
            m_ChangesMade = True
        End Set
    End Property
    ''' <summary>
    ''' Read-only from outside. It is set only by the constructor defaults and by the
    ''' IGNOREWATCHDOGERROR attribute.
    ''' </summary>
    Public ReadOnly Property IgnoreWatchDogError As Boolean
        Get
            Return m_IgnoreWatchDogError
        End Get
    End Property
    Public Property isUSBLogonPossible As Boolean
        Get
            Return m_isUSBLogonPossible
        End Get
        Set(value As Boolean)
            m_isUSBLogonPossible = value
            m_ChangesMade = True
        End Set
    End Property
    ''' <summary>
    ''' Level zero and master key have no password and give an empty string. Any other enum value
    ''' not listed returns the literal text "Undefined".
    ''' </summary>
    Public Function GetDefaultPassword(UserLevel As SellatorBase.eUserLevel) As String

        Select Case UserLevel
            Case SellatorBase.eUserLevel.ulLevelZero, SellatorBase.eUserLevel.ulMasterKey
                Return ""
            Case SellatorBase.eUserLevel.ulUser
                Return CONSTDefault_PW_Level_1
            Case SellatorBase.eUserLevel.ulSetupMan
                Return CONSTDefault_PW_Level_2
            Case SellatorBase.eUserLevel.ulAdmin
                Return CONSTDefault_PW_Level_3
            Case Else
                Return "Undefined"
        End Select
    End Function
    ''' <summary>
    ''' The outer test excludes level zero and master key, so only the three password levels reach
    ''' the inner Select. Any other value also returns an empty string.
    ''' </summary>
    Public Function GetPassword(UserLevel As SellatorBase.eUserLevel) As String
        If UserLevel <> SellatorBase.eUserLevel.ulLevelZero And UserLevel <> SellatorBase.eUserLevel.ulMasterKey Then
            Select Case UserLevel
                Case SellatorBase.eUserLevel.ulUser
                    Return m_PW_Level_1

                Case SellatorBase.eUserLevel.ulSetupMan
                    Return m_PW_Level_2

                Case SellatorBase.eUserLevel.ulAdmin
                    Return m_PW_Level_3

                Case Else
                    Return ""
            End Select
        Else
            Return ""
        End If

    End Function
    ''' <summary>
    ''' Persists at once through Save instead of only marking the settings dirty. For an unlisted
    ''' level no field changes, but Save still runs.
    ''' </summary>
    Public Sub SetPassword(UserLevel As SellatorBase.eUserLevel, NewPassword As String)

        If UserLevel <> SellatorBase.eUserLevel.ulLevelZero And UserLevel <> SellatorBase.eUserLevel.ulMasterKey Then
            Select Case UserLevel
                Case SellatorBase.eUserLevel.ulUser
                    m_PW_Level_1 = NewPassword

                Case SellatorBase.eUserLevel.ulSetupMan
                    m_PW_Level_2 = NewPassword

                Case SellatorBase.eUserLevel.ulAdmin
                    m_PW_Level_3 = NewPassword

            End Select
            Save()
        End If
    End Sub
    ''' <summary>
    ''' Restores all three factory passwords and saves the whole settings file immediately.
    ''' </summary>
    Public Sub ResetPasswords()
        m_PW_Level_1 = CONSTDefault_PW_Level_1
        m_PW_Level_2 = CONSTDefault_PW_Level_2
        m_PW_Level_3 = CONSTDefault_PW_Level_3

        Save()
    End Sub
    Public Property PWChangesAllowed As Boolean
        Get
            Return m_PWChangesAllowed
        End Get
        Set(value As Boolean)
            m_PWChangesAllowed = value
            m_ChangesMade = True
        End Set
    End Property
    Public Property StartUserLevel As SellatorBase.eUserLevel
        Get
            Return m_StartUserLevel
        End Get
        Set(value As SellatorBase.eUserLevel)
            m_StartUserLevel = value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Total of local and slave zones. For example, 8 local zones plus 4 slave zones gives 12.
    ''' </summary>
    Public ReadOnly Property DeviceZoneCount() As Integer
        Get
            Return m_DeviceZoneCount + m_SlaveZoneCount
        End Get
    End Property
    ''' <summary>
    ''' Called when a device is set up. Once a serial number other than "none" (any case) is stored,
    ''' DeviceInitNessassary becomes False. The file is written immediately.
    ''' </summary>
    Public Sub InitDevice(ZoneCount As Integer, SerialNumber As String)
        m_DeviceZoneCount = ZoneCount
        m_SerialNumber = SerialNumber

        Save()
    End Sub

    Public Property ProtocolSerial As Integer
        Get
            Return m_ProtocolSerial
        End Get
        Set(value As Integer)
            m_ProtocolSerial = value
            m_ChangesMade = True
        End Set
    End Property

    Public Property ProtocolSettingsSerial As String
        Get
            Return m_ProtocolSettingsSerial
        End Get
        Set(value As String)
            m_ProtocolSettingsSerial = value
            m_ChangesMade = True
        End Set
    End Property

    Public Property ProtocolEthernet As Integer
        Get
            Return m_ProtocolEthernet
        End Get
        Set(value As Integer)
            m_ProtocolEthernet = value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' The getter returns upper-case display names for two stored legacy names and passes all other
    ''' values through unchanged. The field keeps the raw text, so WriteXMLToFile saves the original
    ''' string.
    ''' </summary>
    Public Property ProtocolSettingsEthernet As String
        Get
            If m_ProtocolSettingsEthernet = "Euromap 82.2" Then
                Return "ARBURG"
            ElseIf m_ProtocolSettingsEthernet = "Engel" Then
                Return "ENGEL"
            Else
                Return m_ProtocolSettingsEthernet
            End If
        End Get
        Set(value As String)
            m_ProtocolSettingsEthernet = value
            m_ChangesMade = True
        End Set
    End Property
    Public Property DeviceID As Integer
        Get
            Return m_DeviceID
        End Get
        Set(value As Integer)
            m_DeviceID = value
        End Set
    End Property
    ''' <summary>
    ''' Both getter and setter clamp to at least 1. For example, assigning 0 or -3 stores 1, and a
    ''' non-positive value loaded from file still reads as 1.
    ''' </summary>
    Public Property FirstDisplayZoneNo As Integer
        Get
            If m_FirstDisplayZoneNo <= 0 Then
                Return 1
            End If
            Return m_FirstDisplayZoneNo
        End Get
        Set(value As Integer)
            If value <= 0 Then
                m_FirstDisplayZoneNo = 1
            Else
                m_FirstDisplayZoneNo = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Display number of the last zone. With FirstDisplayZoneNo 9 and 8 zones the result is 9 + 8 -
    ''' 1 = 16.
    ''' </summary>
    Public Function LastDisplayZoneNo(ZoneCount As Integer) As Integer
        Return FirstDisplayZoneNo + ZoneCount - 1
    End Function
    ''' <summary>
    ''' Shifts a 1-based physical zone into display numbering. Physical zone 3 with
    ''' FirstDisplayZoneNo 9 gives 3 + 8 = 11.
    ''' </summary>
    Public Function GetDisplayZoneNo(PhysicalZoneNo As Integer) As Integer
        Return PhysicalZoneNo + (FirstDisplayZoneNo - 1)
    End Function
    ''' <summary>
    ''' Inverse of GetDisplayZoneNo. Display zone 11 with FirstDisplayZoneNo 9 gives 11 - 9 + 1 = 3.
    ''' </summary>
    Public Function GetPhysicalZoneNo(DisplayZoneNo As Integer) As Integer
        Return DisplayZoneNo - FirstDisplayZoneNo + 1
    End Function
    Public Property TempUnit As SellatorBase.eTempUnit
        Get
            Return m_TempUnit
        End Get
        Set(value As SellatorBase.eTempUnit)
            m_TempUnit = value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Unit suffix for temperature texts. It is an empty string for any unit other than Celsius or
    ''' Fahrenheit.
    ''' </summary>
    Public ReadOnly Property TempUnitString As String
        Get
            Select Case TempUnit
                Case SellatorBase.eTempUnit.tuCelsius
                    Return "°C"

                Case SellatorBase.eTempUnit.tuFahrenheit
                    Return "°F"

                Case Else
                    Return ""
            End Select
        End Get
    End Property

    Public ReadOnly Property SerialNumber() As String
        Get
            Return m_SerialNumber
        End Get
    End Property

    Public Property MainsVoltage() As Integer
        Get
            Return m_MainsVoltage
        End Get
        Set(value As Integer)
            m_MainsVoltage = value
            m_ChangesMade = True
        End Set
    End Property
    Public Property MainsFrequency As SellatorBase.eMainFrequency
        Get
            Return m_MainsFrequency
        End Get
        Set(value As SellatorBase.eMainFrequency)
            m_MainsFrequency = value
            m_ChangesMade = True
        End Set
    End Property

    Public Property MainsConnector As SellatorBase.eMainsConnector
        Get
            Return m_MainsConnector
        End Get
        Set(value As SellatorBase.eMainsConnector)
            m_MainsConnector = value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Per-phase current in amperes for the selected connector. For a connector value not listed,
    ''' the Select finds no case and the property returns the Double default of 0.
    ''' </summary>
    Public ReadOnly Property MaxCurrentPhase As Double
        Get
            Select Case m_MainsConnector

                Case SellatorBase.eMainsConnector.CEE16
                    Return 16
                Case SellatorBase.eMainsConnector.CEE32
                    Return 32
                Case SellatorBase.eMainsConnector.CEE63
                    Return 63
                Case SellatorBase.eMainsConnector.CEE125
                    Return 125
                Case SellatorBase.eMainsConnector.CEE189
                    Return 189
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Power limit looked up per connector. As with MaxCurrentPhase, an unlisted connector falls
    ''' through and returns 0.
    ''' </summary>
    Public ReadOnly Property MaxMainsConnectorPower As Double
        Get
            Select Case m_MainsConnector
                Case SellatorBase.eMainsConnector.CEE16
                    Return 11040
                Case SellatorBase.eMainsConnector.CEE32
                    Return 22080
                Case SellatorBase.eMainsConnector.CEE63
                    Return 43570
                Case SellatorBase.eMainsConnector.CEE125
                    Return 86250
                Case SellatorBase.eMainsConnector.CEE189
                    Return 130410
            End Select
        End Get
    End Property

    Public Property AlarmContactInverse() As Boolean
        Get
            Return m_AlarmContactInverse
        End Get
        Set(value As Boolean)
            m_AlarmContactInverse = value
            m_ChangesMade = True
        End Set
    End Property

    Public Property Alarm2ContactInverse() As Boolean
        Get
            Return m_Alarm2ContactInverse
        End Get
        Set(value As Boolean)
            m_Alarm2ContactInverse = value
            m_ChangesMade = True
        End Set
    End Property

    Public Property ExternalReductionInverse() As Boolean
        Get
            Return m_ExternalReductionInverse
        End Get
        Set(value As Boolean)
            m_ExternalReductionInverse = value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Compares the serial number case-insensitively with "NONE". New settings files store "None",
    ''' so this stays True until InitDevice or an import sets a real serial number.
    ''' </summary>
    Public ReadOnly Property DeviceInitNessassary() As Boolean
        Get
            Return SerialNumber.ToUpper = "NONE"
        End Get
    End Property

    Public Property StartType() As SellatorBase.eStartType
        Get
            Return m_StartType
        End Get
        Set(value As SellatorBase.eStartType)
            m_StartType = value
            m_ChangesMade = True
        End Set
    End Property

    Public Property LanguageNo() As Integer
        Get
            Return m_Language
        End Get
        Set(value As Integer)
            m_Language = value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Writes the whole settings file on every assignment instead of only setting the dirty flag.
    ''' </summary>
    Public Property LastToolFileName() As String
        Get
            Return m_LastToolFileName
        End Get
        Set(value As String)
            m_LastToolFileName = value
            Save()
        End Set
    End Property

    Public Property PowerCutOff() As Boolean
        Get
            Return m_PowerCutOff
        End Get
        Set(value As Boolean)
            m_PowerCutOff = value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' m_NVS_Port is an Object holding text, so each read converts it to Integer. The default text
    ''' gives 7350.
    ''' </summary>
    Public ReadOnly Property NVSPort As Integer
        Get
            Return m_NVS_Port
        End Get
    End Property

    Public Property NVSAddress As String
        Get
            Return m_NVS_Address
        End Get
        Set(value As String)
            m_NVS_Address = value
            m_ChangesMade = True
        End Set
    End Property

    Public Property NVSSubNetMask As String
        Get
            Return m_NVS_SubNetMask
        End Get
        Set(value As String)
            m_NVS_SubNetMask = value
        End Set
    End Property


    ''' <summary>
    ''' Reports whether any dirty-marking setter has run since the last Save or successful Load.
    ''' </summary>
    Public ReadOnly Property ChangesMade As Boolean
        Get
            Return m_ChangesMade
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Builds settings in memory only. No file is read or written. The file path is the assembly
    ''' directory plus "System", the zone count starts at 999, and the LanguageNo setter already
    ''' marks the object changed. The DMS arrays are allocated with every entry Nothing.
    ''' </summary>
    Sub New(language As Integer)
        MyBase.New()
        m_DeviceZoneCount = 999
        m_Filename = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "System")
        LanguageNo = language
        m_DMS_MultipleIPList = New String(DMS_Max_IPs) {}
        m_DMS_MultipleSubList = New String(DMS_Max_IPs) {}

    End Sub

    ''' <summary>
    ''' Main constructor for a settings file. If the file exists it is loaded, falling back to
    ''' backups. Otherwise factory defaults are filled in and written at once, so the file exists
    ''' afterwards. An exception from ReadBackup, when no backup is readable, passes out of this
    ''' constructor.
    ''' </summary>
    Friend Sub New(SettingFileName As String)
        MyBase.New()
        m_Filename = SettingFileName

        m_DMS_MultipleIPList = New String(DMS_Max_IPs) {}
        m_DMS_MultipleSubList = New String(DMS_Max_IPs) {}
        ' Fills indices 0 to 9 of the 11-slot arrays with default addresses. Saved files therefore
        ' contain ten default entries plus an empty last one.
        For i = 0 To 9
            m_DMS_MultipleIPList(i) = "172.25.254.40"
            m_DMS_MultipleSubList(i) = "255.255.255.0"
        Next

#If True Then
        ' The #If True block is always compiled, so this file-exists branch is always active.
        If File.Exists(m_Filename) Then
            ' Presets applied before Load, so a file without PROTOCOLFIRSTZONENO or SENSORTYPE
            ' attributes keeps these values.
            m_FirstDisplayZoneNo = 1
            m_SensorType = SellatorBase.eSensorType.Typ_J
            Load()
        Else
            m_PW_Level_1 = CONSTDefault_PW_Level_1
            m_PW_Level_2 = CONSTDefault_PW_Level_2
            m_PW_Level_3 = CONSTDefault_PW_Level_3
            m_PWChangesAllowed = True
            m_SerialNumber = "None"
            m_DeviceZoneCount = 8
            m_Language = 1
            m_AlarmContactInverse = False
            m_Alarm2ContactInverse = False
            m_ExternalReductionInverse = False
            m_AlarmContactOnLeak = True
            m_MainsVoltage = 230
            m_MainsFrequency = SellatorBase.eMainFrequency.Hz50
            m_StartType = SellatorBase.eStartType.NoDiag
            m_LastToolFileName = ""
            m_TempUnit = SellatorBase.eTempUnit.tuCelsius
            m_StartUserLevel = SellatorBase.eUserLevel.ulUser
            m_isDeviceJustStarted = True
            m_IgnoreWatchDogError = False
            m_ProtocolSerial = 0
            m_ProtocolSettingsSerial = ""
            m_FirstDisplayZoneNo = 1
            m_SensorType = SellatorBase.eSensorType.Typ_J
            m_DeviceID = 1
            m_isUSBLogonPossible = True
            m_PowerCutOff = False
            m_TempWriterScaleTimeSec = -1
            m_TempWriterScaleTemp = -1
            m_Alarm2ContactUse = SellatorBase.eAlarmContactTwoUse.BoostAlarm
            m_StartTimerDateTime = Nothing

            ' Writes the defaults to disk. Through CreateBackupIni this also starts the numbered
            ' backup ring.
            Save()

        End If
#End If

    End Sub
    Public Property DMSIpAdress As String
        Get
            Return m_DMS_IPAdress
        End Get
        Set(value As String)
            m_DMS_IPAdress = value
            m_ChangesMade = True
        End Set
    End Property
    Public Property DMSSubNetMask As String
        Get
            Return m_DMS_SubNetMask
        End Get
        Set(value As String)
            m_DMS_SubNetMask = value
            m_ChangesMade = True
        End Set
    End Property
    Public Property DMSAdditionalIPs As Integer
        Get
            Return m_DMS_AdditionalIPs
        End Get
        Set(value As Integer)
            m_DMS_AdditionalIPs = value
            m_ChangesMade = True
        End Set
    End Property
    Public Property DMSPort As Integer
        Get
            Return m_DMS_Port
        End Get
        Set(value As Integer)
            m_DMS_Port = value
            m_ChangesMade = True
        End Set
    End Property
    Public Property TempWriterScaleTimeSec As Integer
        Get

            Return m_TempWriterScaleTimeSec
        End Get
        Set(value As Integer)
            m_TempWriterScaleTimeSec = value
            m_ChangesMade = True
        End Set
    End Property
    Public Property TempWriterScaleTemp As Integer
        Get
            Return m_TempWriterScaleTemp
        End Get
        Set(value As Integer)
            m_TempWriterScaleTemp = value
            m_ChangesMade = True
        End Set
    End Property
    Public Property ExternalReductionLockIn As Boolean
        Get
            Return m_ExternalReductionLockIn
        End Get
        Set(value As Boolean)
            m_ExternalReductionLockIn = value
            m_ChangesMade = True
        End Set

    End Property
    Public Property DeviceMappingNumber As UInteger
        Get
            Return m_DeviceMappingNumber
        End Get
        Set(value As UInteger)
            m_DeviceMappingNumber = value
            m_ChangesMade = True
        End Set
    End Property

    Public Property UserMachineName As String
        Get
            Return m_UserMachineName
        End Get
        Set(value As String)
            m_UserMachineName = value
            m_ChangesMade = True
        End Set
    End Property
    Public Property LocationName As String
        Get
            Return m_LocationName
        End Get
        Set(value As String)
            m_LocationName = value
            m_ChangesMade = True
        End Set
    End Property

    Public ReadOnly Property LoadIniStatus As eLoadIniStatus
        Get
            Return m_LoadIniStatus
        End Get
    End Property

    Property MonitorInterfaceSetting As Boolean
        Get
            Return m_MonitorInterfaceSetting
        End Get
        Set(value As Boolean)
            m_MonitorInterfaceSetting = value
        End Set
    End Property


    ''' <summary>
    ''' True only when the monitor interface is enabled and at least one of the serial or Ethernet
    ''' protocols is non-zero. For example, setting on with ProtocolSerial 0 and ProtocolEthernet 1
    ''' gives True, while setting on with both 0 gives False.
    ''' </summary>
    ReadOnly Property MonitorInterfaceAktive As Boolean
        Get
            If m_MonitorInterfaceSetting AndAlso
                    (Me.ProtocolEthernet <> 0 Or ProtocolSerial <> 0) Then
                Return True
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Builds a new list of labels "DMS 1" to "DMS 10" on each call, one label per DMS_Max_IPs.
    ''' </summary>
    ReadOnly Property DmsDisplayStrings As String()
        Get
            Dim l As New List(Of String)
            For i = 1 To SystemSettings.DMS_Max_IPs
                l.Add("DMS " & i.ToString)
            Next

            Return l.ToArray
        End Get
    End Property

    Property SerialOPCUA_IP As String
        Get
            Return m_SerialOPCUA_IP
        End Get
        Set(value As String)
            m_SerialOPCUA_IP = value
            m_ChangesMade = True
        End Set
    End Property

    Property SerialOPCUA_Subnet As String
        Get
            Return m_SerialOPCUA_Subnet
        End Get
        Set(value As String)
            m_SerialOPCUA_Subnet = value
            m_ChangesMade = True
        End Set
    End Property
#End Region

#Region "Methods"

    ''' <summary>
    ''' Copies the given file over the definition file in clsMain.SystemPath. It does not reload it,
    ''' so the FTP fields change only when LoadModbusFTPSettings runs next. Returns False without
    ''' copying when the source is missing.
    ''' </summary>
    Public Function ImportModbusFTPSettings(ModbusFTPSettingsINIFile As FileInfo) As Boolean
        If ModbusFTPSettingsINIFile.Exists = True Then
            ModbusFTPSettingsINIFile.CopyTo(
                Path.Combine(clsMain.SystemPath.FullName, ModBusFTPDefinitionFilename), True)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads an older element-based XML format in which each value is the text of a named element.
    ''' Some values go through property setters, which mark the settings dirty, and others are
    ''' written straight to fields. Save runs at the end, so the result is written in the current
    ''' attribute format. Any exception, such as non-numeric text passed to CInt, makes the method
    ''' return False before Save.
    ''' </summary>
    Friend Function ImportJETmasterV1SystemFile(OldSysINIFile As FileInfo) As Boolean
        Try
            Dim ReadNext As XmlTextReader = New XmlTextReader(OldSysINIFile.FullName) With {.DtdProcessing = DtdProcessing.Ignore}
            While ReadNext.Read

                Select Case ReadNext.NodeType
                    Case XmlNodeType.Element

                        Select Case ReadNext.Name.ToUpper

                            Case "ZonenAnzahl".ToUpper
                                ' Moves from the start tag to its child text node so that Value
                                ' holds the element's text. An empty element leaves no usable
                                ' text, and CInt then throws into the catch.
                                ReadNext.Read()
                                m_DeviceZoneCount = CInt(ReadNext.Value)

                            Case "Sprache".ToUpper
                                ReadNext.Read()
                                ' Any language number above 8 is replaced with 2. Values of 8 or
                                ' below, including 0 or negatives, are taken as they are.
                                If CInt(ReadNext.Value) > 8 Then
                                    LanguageNo = 2
                                Else
                                    LanguageNo = CInt(ReadNext.Value)
                                End If

                            Case "Netzspannung".ToUpper
                                ReadNext.Read()
                                MainsVoltage = CInt(ReadNext.Value)
                            Case "Netzfrequenz".ToUpper
                                ReadNext.Read()
                                ' Only 50 and 60 are mapped. Any other frequency leaves the
                                ' current MainsFrequency unchanged.
                                Select Case CInt(ReadNext.Value)
                                    Case 50
                                        Me.MainsFrequency = SellatorBase.eMainFrequency.Hz50
                                    Case 60
                                        Me.MainsFrequency = SellatorBase.eMainFrequency.Hz60

                                End Select

                            ' A legacy value of 1 selects level zero as the start level. Every
                            ' other value selects the normal user level.
                            Case "StartLevel0".ToUpper
                                ReadNext.Read()
                                If CInt(ReadNext.Value) = 1 Then
                                    StartUserLevel = SellatorBase.eUserLevel.ulLevelZero
                                Else
                                    StartUserLevel = SellatorBase.eUserLevel.ulUser
                                End If

                            Case "Einheit".ToUpper
                                ReadNext.Read()
                                Dim Einheit As Integer = CInt(ReadNext.Value)
                                If Einheit = 0 Then
                                    TempUnit = SellatorBase.eTempUnit.tuCelsius
                                Else
                                    TempUnit = SellatorBase.eTempUnit.tuFahrenheit
                                End If

                            ' The element name is compared in upper case against the literal "SN",
                            ' so the element matches in any letter case.
                            Case "SN"
                                ReadNext.Read()
                                m_SerialNumber = ReadNext.Value

                            Case "Alarmkontakt".ToUpper
                                ReadNext.Read()
                                ' The contact is inverse only when the stored number is exactly 1.
                                m_AlarmContactInverse = CInt(ReadNext.Value) = 1

                        End Select
                End Select
            End While

            ReadNext.Close()

            Save()

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Resets the fields that older files may lack before reading, so missing attributes keep these
    ''' values. The main file is read first, then the backup ring. The FTP and Moxa definition files
    ''' are loaded afterwards in either case.
    ''' </summary>
    Private Sub Load()

        'eigentlich optional parameter, standardwerte muss es auch nochmals geben.
        m_isDeviceJustStarted = True
        m_AlarmContactOnLeak = True
        m_MainsConnector = SellatorBase.eMainsConnector.CEE16
        m_StartUserLevel = SellatorBase.eUserLevel.ulUser

        ' niemals herausnehmen sonst geht das System immer auf USB!!!!!
        If ReadXMLFile(m_Filename) Then
            ' A clean read means memory matches the file, so the dirty flag is cleared.
            m_ChangesMade = False
            m_LoadIniStatus = eLoadIniStatus.Ok
        Else
            'Try Backups
            m_LoadIniStatus = eLoadIniStatus.Backup_Restored
            ' ReadBackup either loads one of the numbered backups or throws. Setting the dirty
            ' flag marks that the main file does not match memory yet.
            ReadBackup()
            m_ChangesMade = True
        End If

        LoadModbusFTPSettings()
        LoadMoxaSettings()
    End Sub

    ''' <summary>
    ''' Parses the current format, where all values are attributes of one SystemSettings element and
    ''' names are matched case-insensitively. Any exception makes it return False. Attributes parsed
    ''' before the failure keep their new values, and Load then reads a backup over them.
    ''' </summary>
    Private Function ReadXMLFile(filename As String) As Boolean
        Dim ReadNext As XmlReader = Nothing
        Try
            ReadNext = New XmlTextReader(filename) With {.DtdProcessing = DtdProcessing.Ignore}
            While ReadNext.Read

                Select Case ReadNext.NodeType

                    Case XmlNodeType.Element

                        Select Case ReadNext.Name.ToUpper

                            Case "SYSTEMSETTINGS"

                                ' Walks through the element's attributes one MoveToNextAttribute
                                ' call at a time. Name and Value then refer to the current
                                ' attribute.
                                For i As Integer = 0 To ReadNext.AttributeCount

                                    ReadNext.MoveToNextAttribute()

                                    Select Case ReadNext.Name.ToUpper

                                        Case "PW_LEVEL_1"
                                            m_PW_Level_1 = ReadNext.Value

                                        Case "PW_LEVEL_2"
                                            m_PW_Level_2 = ReadNext.Value

                                        Case "PW_LEVEL_3"
                                            m_PW_Level_3 = ReadNext.Value

                                        Case "USBLOGON"
                                            ' Booleans are stored as text. Only a case-insensitive
                                            ' match with "True" gives True, and any other text,
                                            ' including an empty string, gives False.
                                            m_isUSBLogonPossible = ReadNext.Value.ToUpper = Boolean.TrueString.ToUpper

                                        Case "SERIALNUMBER"
                                            m_SerialNumber = ReadNext.Value
                                        Case "DEVICEZONECOUNT"
                                            m_DeviceZoneCount = CInt(ReadNext.Value)
                                        Case "LANGUAGE"
                                            m_Language = CInt(ReadNext.Value)
                                        Case "ALARMCONTACTINVERSE"
                                            m_AlarmContactInverse = ReadNext.Value.ToUpper = Boolean.TrueString.ToUpper
                                        Case "ALARM2CONTACTINVERSE"
                                            m_Alarm2ContactInverse = ReadNext.Value.ToUpper = Boolean.TrueString.ToUpper
                                        Case "ALARM2CONTACTUSE"
                                            ' Under Option Strict Off the integer is converted
                                            ' implicitly to the enum, with no check that it is a
                                            ' defined member.
                                            m_Alarm2ContactUse = CInt(ReadNext.Value)
                                        Case "EXTERNALREDUCTIONINVERSE"
                                            m_ExternalReductionInverse = ReadNext.Value.ToUpper = Boolean.TrueString.ToUpper
                                        Case "ALARMCONTACTONLEAK"
                                            m_AlarmContactOnLeak = ReadNext.Value.ToUpper = Boolean.TrueString.ToUpper
                                        Case "MAINSVOLTAGE"
                                            m_MainsVoltage = CInt(ReadNext.Value)
                                        Case "MAINSFREQUENCY"
                                            ' 50 and 60 map to their enum values. Any other number
                                            ' falls back to 50 Hz.
                                            Select Case CInt(ReadNext.Value)
                                                Case 50
                                                    m_MainsFrequency = SellatorBase.eMainFrequency.Hz50
                                                Case 60
                                                    m_MainsFrequency = SellatorBase.eMainFrequency.Hz60
                                                Case Else
                                                    m_MainsFrequency = SellatorBase.eMainFrequency.Hz50
                                            End Select
                                        Case "MAINSCONNECTOR"
                                            ' Accepts both the enum index form 0 to 4 and the
                                            ' ampere form 16, 32 or 63. Any other number keeps the
                                            ' CEE16 preset from Load.
                                            Select Case CInt(ReadNext.Value)
                                                Case 0, 16
                                                    m_MainsConnector = SellatorBase.eMainsConnector.CEE16
                                                Case 1, 32
                                                    m_MainsConnector = SellatorBase.eMainsConnector.CEE32
                                                Case 2, 63
                                                    m_MainsConnector = SellatorBase.eMainsConnector.CEE63
                                                Case 3
                                                    m_MainsConnector = SellatorBase.eMainsConnector.CEE125
                                                Case 4
                                                    m_MainsConnector = SellatorBase.eMainsConnector.CEE189
                                            End Select
                                        Case "STARTTYPE"
                                            m_StartType = CInt(ReadNext.Value)
                                        Case "SENSORTYPE"
                                            m_SensorType = CInt(ReadNext.Value)
                                        Case "TEMPUNIT"
                                            m_TempUnit = CInt(ReadNext.Value)
                                        Case "STARTWITHLEVELZERO"
                                            ' Legacy flag. Only True changes anything, and a
                                            ' STARTUSERLEVEL attribute processed later overwrites
                                            ' it.
                                            If ReadNext.Value.ToUpper = Boolean.TrueString.ToUpper Then m_StartUserLevel = SellatorBase.eUserLevel.ulLevelZero
                                        Case "STARTUSERLEVEL"
                                            m_StartUserLevel = CInt(ReadNext.Value)
                                        Case "LASTTOOLFILENAME"
                                            m_LastToolFileName = ReadNext.Value
                                        Case "IGNOREWATCHDOGERROR"
                                            m_IgnoreWatchDogError = ReadNext.Value.ToUpper = Boolean.TrueString.ToUpper
                                        Case "SENDDEBUGMESSAGES"
                                            m_SendDebugMessages = ReadNext.Value.ToUpper = Boolean.TrueString.ToUpper
                                        ' Legacy combined protocol number. Values up to 4 are
                                        ' serial protocols. 5 means no serial protocol and
                                        ' Ethernet protocol 1. Values above 5 leave both selectors
                                        ' as they are.
                                        Case "PROTOCOL"
                                            m_OldProtokoll = CInt(ReadNext.Value)
                                            If CInt(ReadNext.Value) <= 4 Then
                                                m_ProtocolSerial = CInt(ReadNext.Value)
                                            ElseIf CInt(ReadNext.Value) = 5 Then
                                                m_ProtocolSerial = 0
                                                m_ProtocolEthernet = 1
                                            End If
                                        ' Depends on PROTOCOL having been read earlier in the
                                        ' attribute order. If it is absent, m_OldProtokoll is 0
                                        ' and the text goes to the serial settings.
                                        Case "PROTOCOLSETTINGS"
                                            If m_OldProtokoll <= 4 Then
                                                m_ProtocolSettingsSerial = ReadNext.Value
                                            ElseIf m_OldProtokoll = 5 Then
                                                m_ProtocolSettingsEthernet = ReadNext.Value
                                            End If

                                        ' The newer separate protocol attributes write the same
                                        ' fields as the legacy pair, so whichever comes later in
                                        ' the element wins.
                                        Case "PROTOCOLSERIAL"
                                            m_ProtocolSerial = CInt(ReadNext.Value)
                                        Case "PROTOCOLSETTINGSSERIAL"
                                            m_ProtocolSettingsSerial = ReadNext.Value
                                        Case "PROTOCOLETHERNET"
                                            m_ProtocolEthernet = CInt(ReadNext.Value)
                                        Case "PROTOCOLSETTINGSETHERNET"
                                            m_ProtocolSettingsEthernet = ReadNext.Value
                                        Case "PROTOCOLFIRSTZONENO"
                                            m_FirstDisplayZoneNo = CInt(ReadNext.Value)
                                        Case "PROTOCOLDEVICEID"
                                            m_DeviceID = CInt(ReadNext.Value)
                                        ' When the legacy flag is True, the Ethernet protocol is
                                        ' forced to 2 with the FTP-Settings string, overwriting
                                        ' any value read earlier.
                                        Case "ISMODBUSTCPIPACTIV"
                                            m_isStandardProtocolActiv = (ReadNext.Value.ToUpper = Boolean.TrueString.ToUpper)

                                            If m_isStandardProtocolActiv Then
                                                m_ProtocolEthernet = 2
                                                m_ProtocolSettingsEthernet = "FTP-Settings"
                                            End If

                                        Case "POWERCUTOFF"
                                            m_PowerCutOff = ReadNext.Value.ToUpper = Boolean.TrueString.ToUpper

                                        Case "NVSIPADDRESS"
                                            m_NVS_Address = ReadNext.Value
                                        Case "NETWORKINTERFACE"
                                            m_NetworkInterface = ReadNext.Value
                                        Case "NVSSUBNETMASK"
                                            m_NVS_SubNetMask = ReadNext.Value

                                        Case "PWCHANGESALLOWED"
                                            m_PWChangesAllowed = ReadNext.Value.ToUpper = Boolean.TrueString.ToUpper
                                        Case "TEMPWRITERSCALETIME"
                                            m_TempWriterScaleTimeSec = CInt(ReadNext.Value)
                                        Case "TEMPWRITERSCALETEMP"
                                            m_TempWriterScaleTemp = CInt(ReadNext.Value)
                                        Case "EXTERNALREDUCTIONLOCKIN"
                                            ' CBool accepts "True" or "False" in any case and
                                            ' numeric text, where zero is False. Any other text
                                            ' throws and makes the whole read fail.
                                            m_ExternalReductionLockIn = CBool(ReadNext.Value)

                                        Case "DMSIPADDRESS"
                                            m_DMS_IPAdress = ReadNext.Value
                                        Case "DMSSUBNETMASK"
                                            m_DMS_SubNetMask = ReadNext.Value
                                        Case "DMSADDITIONALADDRESSES"
                                            m_DMS_AdditionalIPs = CInt(ReadNext.Value)
                                        Case "LocationName".ToUpper
                                            m_LocationName = ReadNext.Value
                                        Case "UserMachineName".ToUpper
                                            m_UserMachineName = ReadNext.Value
                                        Case "DeviceMappingNumber".ToUpper
                                            ' UInteger.Parse throws on empty, negative or
                                            ' non-numeric text, which fails the whole read and
                                            ' leads to the backup fallback.
                                            m_DeviceMappingNumber = UInteger.Parse(ReadNext.Value)
                                        Case "MonitorInterface".ToUpper
                                            m_MonitorInterfaceSetting = Boolean.Parse(ReadNext.Value)
                                        Case "StartTimerDateTime".ToUpper
                                            ' CDate parses using the current culture, matching the
                                            ' culture-dependent Date.ToString that WriteXMLToFile
                                            ' uses.
                                            m_StartTimerDateTime = CDate(ReadNext.Value)
                                        Case "ToolServerIP".ToUpper
                                            m_ToolServerIP = ReadNext.Value
                                        ' Legacy boolean. True switches to forced tool server, and
                                        ' False leaves the current value as it is.
                                        Case "UseOnlyServerTools".ToUpper
                                            If Boolean.Parse(ReadNext.Value) = True Then
                                                m_ForceToolServer = SellatorBase.eForceToolServer.ForceToolServer
                                            End If
                                        Case "ForceToolServer".ToUpper
                                            ' The exception is swallowed, so an unparsable value
                                            ' keeps the previous ForceToolServer setting instead
                                            ' of failing the read.
                                            Try
                                                m_ForceToolServer = CUInt(ReadNext.Value)
                                            Catch ex As Exception

                                            End Try
                                        Case "DefaultGateway".ToUpper
                                            m_DefaultGateway = ReadNext.Value
                                        Case "DMS_SelectedIPIndex".ToUpper
                                            ' Parsed as unsigned and then converted to Integer, so
                                            ' negative text throws here.
                                            m_DMS_SelectedIPIndex = UInteger.Parse(ReadNext.Value)

                                        Case "DMS_MultipleIPList".ToUpper
                                            Try
                                                ' Split never returns Nothing. An entry is copied
                                                ' only when l.Length - 1 > i2, so the last part is
                                                ' never used. For example, "a;b;c" has length 3 and
                                                ' copies only indices 0 and 1. A saved 11-part list
                                                ' copies indices 0 to 9.
                                                Dim l As String() = ReadNext.Value.Split(";")
                                                If l Is Nothing Then Continue For
                                                For i2 = 0 To 9
                                                    If l.Length - 1 > i2 Then
                                                        m_DMS_MultipleIPList(i2) = l(i2)
                                                    End If
                                                Next

                                            Catch ex As Exception

                                            End Try
                                        Case "DMS_MultipleSubList".ToUpper
                                            Try
                                                ' Uses the same copy rule as the IP list: the final
                                                ' part of the split is never copied, and slots
                                                ' beyond the parts supplied keep their defaults.
                                                Dim l As String() = ReadNext.Value.Split(";")
                                                If l Is Nothing Then Continue For

                                                For i2 = 0 To 9
                                                    If l.Length - 1 > i2 Then
                                                        m_DMS_MultipleSubList(i2) = l(i2)
                                                    End If
                                                Next
                                            Catch ex As Exception

                                            End Try
                                        Case "SerialOPCUA_IP".ToUpper
                                            m_SerialOPCUA_IP = ReadNext.Value
                                        Case "SerialOPCUA_Subnet".ToUpper
                                            m_SerialOPCUA_Subnet = ReadNext.Value
                                    End Select
                                Next
                        End Select
                End Select
            End While
            ' Reached after the whole document has been read without an exception. The method then
            ' falls through to return True.
            ReadNext.Close()
            ReadNext = Nothing
        Catch ex As Exception
            ' The inner Try covers the case where the reader was never created, because the
            ' XmlTextReader constructor threw and ReadNext is still Nothing.
            Try
                ReadNext.Close()
            Catch
            End Try
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Parses key=value lines and ignores empty lines. Keys are matched trimmed and
    ''' case-insensitively, and values are trimmed. A line with more than one "=" splits into more
    ''' than two parts and is skipped. For example, "ServerName = host" sets the server to "host".
    ''' Returns True whenever the file exists, even if no key matched.
    ''' </summary>
    Public Function LoadModbusFTPSettings() As Boolean

        Dim FTPFileInfo As New System.IO.FileInfo(Path.Combine(clsMain.SystemPath.FullName, ModBusFTPDefinitionFilename))
        If FTPFileInfo.Exists Then
            Dim str As StreamReader = FTPFileInfo.OpenText

            Do While Not str.EndOfStream
                Dim NextLine As String = str.ReadLine

                If NextLine = "" Then Continue Do

                Dim strPara As String() = NextLine.Split("=")
                ' The empty checks run before trimming. A value of only spaces passes, is stored
                ' as an empty string, and leaves isModbusFTPSettingsAvailable False.
                If strPara.Count = 2 AndAlso strPara(0) <> "" AndAlso strPara(1) <> "" Then

                    Select Case strPara(0).ToUpper.Trim
                        Case "SERVERNAME"
                            m_FTP_Server = strPara(1).Trim
                        Case "USERNAME"
                            m_FTP_Username = strPara(1).Trim
                        Case "USERPASSWORD"
                            m_FTP_UserPassword = strPara(1).Trim
                        Case "STARTDIRECTORY"
                            m_FTP_StartDirectrory = strPara(1).Trim
                    End Select

                End If

            Loop

            str.Close()
            str = Nothing
            Return True
        End If

        Return False

    End Function
    ''' <summary>
    ''' Same line format and rules as LoadModbusFTPSettings, but only the IPADDRESS and PORT keys
    ''' are recognised. Keys not found keep the built-in defaults.
    ''' </summary>
    Public Function LoadMoxaSettings() As Boolean

        Dim MoxaFileInfo As New System.IO.FileInfo(Path.Combine(clsMain.SystemPath.FullName, MoxaDefinitionFilename))
        If MoxaFileInfo.Exists Then
            Dim str As StreamReader = MoxaFileInfo.OpenText

            Do While Not str.EndOfStream
                Dim NextLine As String = str.ReadLine

                If NextLine = "" Then Continue Do

                Dim strPara As String() = NextLine.Split("=")
                If strPara.Count = 2 AndAlso strPara(0) <> "" AndAlso strPara(1) <> "" Then

                    Select Case strPara(0).ToUpper.Trim
                        Case "IPADDRESS"
                            m_Moxa_IP = strPara(1).Trim
                        Case "PORT"
                            m_Moxa_Port = strPara(1).Trim

                    End Select

                End If

            Loop

            str.Close()
            str = Nothing
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Keeps a ring of five numbered backup files under ApplicationPath\System\Backup, with one
    ''' slot always empty to mark the next write position. The first missing slot is written, and
    ''' the slot after it, wrapping from 5 to 1, is deleted. For example, with slots 1, 2, 4 and 5
    ''' present, slot 3 is written and slot 4 removed. If all five exist, nothing is written.
    ''' </summary>
    Public Sub CreateBackupIni()
        Dim BackupDir As String = Path.Combine(clsMain.Base.ApplicationPath, "System")
        BackupDir = Path.Combine(BackupDir, "Backup")

        Dim dirInfo As DirectoryInfo = New DirectoryInfo(BackupDir)
        If dirInfo.Exists = False Then
            dirInfo.Create()
        End If

        For i As Integer = 1 To 5
            If Not File.Exists(Path.Combine(BackupDir, "Fitron-" & i)) Then
                WriteXMLToFile(New FileInfo(Path.Combine(BackupDir, "Fitron-" & i)))


                Dim NextFileInfo As FileInfo
                If i = 5 Then
                    NextFileInfo = New FileInfo(Path.Combine(BackupDir, "Fitron-1"))
                Else
                    NextFileInfo = New FileInfo(Path.Combine(BackupDir, "Fitron-" & i + 1))
                End If

                If NextFileInfo.Exists Then
                    NextFileInfo.Delete()
                End If

                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Finds the newest backup, which is the slot just before the ring's gap. For example, with
    ''' slots 1 and 2 present and 3 missing, slot 2 is read. With slot 1 missing, the search wraps
    ''' to slot 5. A backup that fails to parse is deleted and the search restarts, so each
    ''' recursion removes one file. If there is no gap, or no files, it sets AllFailed and throws.
    ''' </summary>
    Private Sub ReadBackup()


        Dim BackupDir As String = Path.Combine(clsMain.Base.ApplicationPath, "System")
        BackupDir = Path.Combine(BackupDir, "Backup")
        Dim sFilename As String = Path.Combine(BackupDir, "Fitron-5")

        For i As Integer = 1 To 5
            If File.Exists(Path.Combine(BackupDir, "Fitron-" & i)) Then
                sFilename = Path.Combine(BackupDir, "Fitron-" & i)
            ElseIf File.Exists(sFilename) Then
                If ReadXMLFile(sFilename) Then
                    Return
                Else
                    File.Delete(sFilename)
                    ReadBackup()
                    Return
                End If
            End If
        Next

        ' Reached when the loop found no existing slot before a gap. The exception passes out
        ' through Load to the caller.
        m_LoadIniStatus = eLoadIniStatus.AllFailed
        Throw New Exception("No fitron.ini found.")

    End Sub

    ''' <summary>
    ''' Writes to Temp.xml first. Only after a complete write is the current file copied to
    ''' Backup.xml and replaced. An exception while writing therefore leaves the main file as it
    ''' was. The numbered ring backup is added afterwards, and the dirty flag is cleared last.
    ''' </summary>
    Public Sub Save()
        Dim SystemFile As FileInfo = New FileInfo(m_Filename)
        Dim TempFile As FileInfo = New FileInfo(Path.Combine(SystemFile.Directory.FullName, "Temp.xml"))
        ' A leftover Temp.xml from an earlier interrupted save is removed so the writer starts
        ' with a new file.
        If TempFile.Exists Then
            TempFile.Delete()
        End If
        WriteXMLToFile(TempFile)

        TempFile.Refresh()
        TempFile = New FileInfo(Path.Combine(SystemFile.Directory.FullName, "Temp.xml"))

        Dim Backup As FileInfo = New FileInfo(Path.Combine(SystemFile.Directory.FullName, "Backup.xml"))

        ' CopyTo without an overwrite flag throws if the target exists, so the old Backup.xml is
        ' removed first.
        If Backup.Exists Then Backup.Delete()

        If SystemFile.Exists Then
            SystemFile.CopyTo(Backup.FullName)
            SystemFile.Delete()
        End If

        ' Moves the freshly written file into the main path. The old main file was deleted above,
        ' so MoveTo does not find an existing target.
        TempFile.MoveTo(SystemFile.FullName)
        ' The ring backup is written from the in-memory values after the main file has been
        ' replaced.
        CreateBackupIni()

        m_ChangesMade = False
    End Sub

    ''' <summary>
    ''' Serialises the settings as UTF-16 XML: a root element with a Version attribute containing
    ''' one SystemSettings element whose attributes ReadXMLFile reads back. Slave, FTP and Moxa
    ''' values are not included. A frequency other than 50 or 60 writes no MainsFrequency attribute
    ''' at all.
    ''' </summary>
    Private Sub WriteXMLToFile(ByVal NewFile As FileInfo)

        Dim Writer As New XmlTextWriter(NewFile.FullName, System.Text.Encoding.Unicode)

        Writer.WriteStartDocument()
        Writer.WriteStartElement("fitronTP")
        Writer.WriteAttributeString("Version", "1")

        Writer.WriteStartElement("SystemSettings")
        Writer.WriteAttributeString("PW_Level_1", m_PW_Level_1)
        Writer.WriteAttributeString("PW_Level_2", m_PW_Level_2)
        Writer.WriteAttributeString("PW_Level_3", m_PW_Level_3)
        Writer.WriteAttributeString("USBLogon", m_isUSBLogonPossible.ToString)

        Writer.WriteAttributeString("SerialNumber", m_SerialNumber)
        Writer.WriteAttributeString("DeviceZoneCount", m_DeviceZoneCount.ToString)
        Writer.WriteAttributeString("Language", m_Language.ToString)

        Writer.WriteAttributeString("AlarmContactInverse", m_AlarmContactInverse.ToString)
        Writer.WriteAttributeString("Alarm2ContactInverse", m_Alarm2ContactInverse.ToString)
        ' Enums are written as their integer values, which ReadXMLFile converts back into the enum
        ' types.
        Writer.WriteAttributeString("Alarm2ContactUse", CInt(m_Alarm2ContactUse).ToString)
        Writer.WriteAttributeString("ExternalReductionInverse ", m_ExternalReductionInverse.ToString)
        Writer.WriteAttributeString("ExternalReductionLockIn", m_ExternalReductionLockIn)

        Writer.WriteAttributeString("AlarmContactOnLeak", m_AlarmContactOnLeak.ToString)
        Writer.WriteAttributeString("MainsVoltage", m_MainsVoltage.ToString)

        Select Case m_MainsFrequency
            Case SellatorBase.eMainFrequency.Hz50
                Writer.WriteAttributeString("MainsFrequency", "50")
            Case SellatorBase.eMainFrequency.Hz60
                Writer.WriteAttributeString("MainsFrequency", "60")
        End Select

        ' The connector is written as its enum integer. ReadXMLFile accepts 0 to 4 as well as the
        ' ampere values 16, 32 and 63.
        Writer.WriteAttributeString("MainsConnector", CInt(m_MainsConnector))
        Writer.WriteAttributeString("StartType", CInt(m_StartType))
        Writer.WriteAttributeString("SensorType", CInt(m_SensorType).ToString)
        Writer.WriteAttributeString("TempUnit", CInt(m_TempUnit).ToString)

        Writer.WriteAttributeString("StartUserLevel", CInt(m_StartUserLevel).ToString)
        Writer.WriteAttributeString("LastToolFileName", m_LastToolFileName)

        Writer.WriteAttributeString("IgnoreWatchDogError", m_IgnoreWatchDogError.ToString)

        Writer.WriteAttributeString("SendDebugMessages", m_SendDebugMessages.ToString)
        Writer.WriteAttributeString("ProtocolSerial", m_ProtocolSerial.ToString)
        Writer.WriteAttributeString("ProtocolsettingsSerial", m_ProtocolSettingsSerial)
        Writer.WriteAttributeString("ProtocolEthernet", m_ProtocolEthernet.ToString)
        Writer.WriteAttributeString("ProtocolsettingsEthernet", m_ProtocolSettingsEthernet)
        Writer.WriteAttributeString("ProtocolFirstZoneNo", m_FirstDisplayZoneNo.ToString)
        Writer.WriteAttributeString("ProtocolDeviceID", m_DeviceID.ToString)

        Writer.WriteAttributeString("PWChangesAllowed", m_PWChangesAllowed.ToString)

        Writer.WriteAttributeString("PowerCutOff", m_PowerCutOff.ToString)

        Writer.WriteAttributeString("NVSIPAddress", m_NVS_Address)
        Writer.WriteAttributeString("NVSSubNetMask", m_NVS_SubNetMask)
        Writer.WriteAttributeString("NetworkInterface", m_NetworkInterface)

        Writer.WriteAttributeString("DMSIPAddress", m_DMS_IPAdress)
        Writer.WriteAttributeString("DMSSubNetMask", m_DMS_SubNetMask)
        Writer.WriteAttributeString("DMSAdditionalAddresses", m_DMS_AdditionalIPs)
        ' String.Join writes Nothing entries as empty text. The 11-slot array becomes 11 fields
        ' separated by ten semicolons, and the reader copies back the first ten.
        Writer.WriteAttributeString("DMS_MultipleIPList", String.Join(";", m_DMS_MultipleIPList))
        Writer.WriteAttributeString("DMS_MultipleSubList", String.Join(";", m_DMS_MultipleSubList))
        Writer.WriteAttributeString("DMS_SelectedIPIndex", m_DMS_SelectedIPIndex)

        Writer.WriteAttributeString("TempWriterScaleTime", m_TempWriterScaleTimeSec.ToString)
        Writer.WriteAttributeString("TempWriterScaleTemp", m_TempWriterScaleTemp.ToString)

        Writer.WriteAttributeString("LocationName", m_LocationName)
        Writer.WriteAttributeString("DeviceMappingNumber", m_DeviceMappingNumber.ToString)
        Writer.WriteAttributeString("UserMachineName", m_UserMachineName)

        Writer.WriteAttributeString("SerialOPCUA_IP", m_SerialOPCUA_IP)
        Writer.WriteAttributeString("SerialOPCUA_Subnet", m_SerialOPCUA_Subnet)
        Writer.WriteAttributeString("ForceToolServer", CInt(m_ForceToolServer).ToString)
        Writer.WriteAttributeString("DefaultGateway", m_DefaultGateway.ToString)
        Writer.WriteAttributeString("MonitorInterface", m_MonitorInterfaceSetting.ToString)
        ' Date.ToString depends on the current culture, and an unset timer is written as the
        ' default Date text. CDate in ReadXMLFile reads it back under the same culture.
        Writer.WriteAttributeString("StartTimerDateTime", m_StartTimerDateTime.ToString)
        Writer.WriteAttributeString("ToolServerIP", m_ToolServerIP)


        Writer.WriteEndElement()
        Writer.WriteEndElement()

        ' Flushing and closing releases the file, so Save can then move Temp.xml and
        ' CreateBackupIni can leave the written slot in place.
        Writer.Flush()
        Writer.Close()
        Writer = Nothing
    End Sub
    ''' <summary>
    ''' Copies the file over the definition file in clsMain.SystemPath, overwriting it. The IP and
    ''' port used change only when LoadMoxaSettings runs next. Returns False when the source does
    ''' not exist.
    ''' </summary>
    Public Function ImportMoxaSettings(MoxaSettingsINIFile As FileInfo) As Boolean
        If MoxaSettingsINIFile.Exists = True Then
            MoxaSettingsINIFile.CopyTo(
                Path.Combine(clsMain.SystemPath.FullName, MoxaDefinitionFilename), True)
            Return True
        Else
            Return False
        End If
    End Function
#End Region

End Class
