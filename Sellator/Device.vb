' The tests reach DeviceZone's Friend constructor and update methods.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Sellator.Tests")>

''' <summary>
''' Base of a heating hardware driver (DRV_TR16): its controllers and zones, the CAN bus
''' dictionary of the module, and what the rest of the program asks of the hardware.
''' </summary>
Public MustInherit Class Device

    Public Enum eControllerType
        TRM8 = 0
        PLUG = 1
        PCC = 2
        TMC = 3
        PCCV1 = 4
    End Enum

    ''' <summary>
    ''' Same numbers as SellatorBase.eSensorType (Typ_J, Typ_K, Typ_L).
    ''' </summary>
    Public Enum eSensorType
        Standard = 0
        Refrigerator = 1
        Floor = 2
    End Enum

    Public Enum eFrequency
        NotDefined = 0
    End Enum

    ''' <summary>
    ''' NotDefined (-1) lets a driver report that support is not yet known, as distinct from
    ''' NotAvailible.
    ''' </summary>
    Public Enum eHardwareDiagnosticAvailible
        NotDefined = -1
        NotAvailible = 0
        Supported = 1
    End Enum

    Public Enum eFWUpdateStatus
        No_Update_Running = 0
        FWUpgradeStarted = 1
        CheckBootloaderVersion = 2
        CheckSoftwareVersion = 3
        CheckHardwareVersion = 4
        ReadyStartUpdate = 5
        StartedUpdate = 6
        ProgmFlash = 7
        ProgmFlashError = 8
        DownloadDone = 9
    End Enum

    Public Enum eDiagnosticStateMachine
        diagStartLeakDedection = 0
        diagLeakDedectionRunning = 1
        diagStartDiagnostic = 2
        diagRunDiagnostic = 3
        diagDiagnosticRunning = 4
        diagNormalOperation = 5
    End Enum

    Public Enum eOutputContact
        OutputPhase1 = 0
        OutputPhase2 = 1
        OutputPhase3 = 2
        OutputPhase4 = 3
        OutputSinglePhase = 4
        zne1SensorFault = 5
        Zne2Sensorfault = 6
        alarm = 7
    End Enum

    Public Enum eInputContact
        Input1Diag1 = 0
        Input2Diag2 = 1
        Input3 = 2
        Input4 = 3
        InputDiagnostic = 4
        InputSinglePhase = 5
        ICPWe2SGM = 6
    End Enum

    ''' <summary>
    ''' One GPIO line for the service screen. Bank is the GPIO chip + 1, Bank_Offset the line.
    ''' </summary>
    Public Class IODebugInfo
        Public Enum eDirection
            INPUT = 0
            OUTPUT = 1
        End Enum

        Public Enum OutputState
            LOW_Setted = 0
            HIGH_Setted = 1
            FAILURE = 2
        End Enum

        Public Property direction As eDirection
        Public Property Pin As String
        Public Property Description As String
        Public Property ActualOutput As OutputState = OutputState.LOW_Setted
        Public Property Bank As Integer
        Public Property Bank_Offset As Integer

        Public Sub New(Direction As eDirection, Chip As Integer, Line As Integer, Description As String)
            Me.direction = Direction
            Me.Bank = Chip + 1
            Me.Bank_Offset = Line
            Me.Pin = Chip & "." & Line
            Me.Description = Description
        End Sub
    End Class

    ''' <summary>
    ''' One value of the module's measurement frames, shown on the service screen.
    ''' </summary>
    Public Class DebugPDO
        Public Property Name As String
        ''' <summary>
        ''' Starts empty until a measurement frame fills it in.
        ''' </summary>
        Public Property Value As String = ""

        Public Sub New(Name As String)
            Me.Name = Name
        End Sub
    End Class

    ''' <summary>
    ''' SDO index, command bytes and factor of one dictionary object.
    ''' </summary>
    Friend Class CANBusIdentifier
        ''' <summary>
        ''' CANBusValue splits the index into a low and a high byte (bytes 1 and 2 of the frame) and
        ''' puts its SubIndex in byte 3.
        ''' </summary>
        Public Index As Integer
        Public WriteCmd As Integer
        Public ReadCmd As Integer
        ''' <summary>
        ''' On a write the value is multiplied by Factor and truncated by CInt; on a read the raw
        ''' number is divided by it. With Factor 10, writing 12.3 sends 123, and a raw reply of 123
        ''' is stored as 12.3.
        ''' </summary>
        Public Factor As Double
    End Class

    ''' <summary>
    ''' The module's dictionary is the same for every value of a type (or driver key), so it is
    ''' kept once and every CANBusValue looks its identifier up here.
    ''' </summary>
    Friend Shared ReadOnly TypeIdentifiers As New Dictionary(Of CANBusValue.eValueType, CANBusIdentifier)
    ''' <summary>
    ''' Compared without case, like the keys DeviceZone.CreateDriverValue upper-cases. Both
    ''' dictionaries are Shared, so every Device instance uses the same definitions.
    ''' </summary>
    Friend Shared ReadOnly DriverIdentifiers As New Dictionary(Of String, CANBusIdentifier)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Zones per controller (CAN node); a zone's SDO sub-index is its position in its controller.
    ''' </summary>
    Friend Shared ZonesPerController As Integer = 4

    ''' <summary>
    ''' A VB event can only be raised by the class that declares it. Derived drivers therefore raise
    ''' these through RaiseFirmwareUpdateInfoEvent and RaiseFirmwareUpdateProcessEvent.
    ''' </summary>
    Public Event FirmwareUpdateInfo(Info As String)
    Public Event FirmwareUpdateProcess(Info As String, Percent As Integer)

    ''' <summary>
    ''' CreateController and CreateZone are what fill these lists. A zone is also held by its parent
    ''' controller, and CreateZone adds it to both so the two stay in step.
    ''' </summary>
    Private m_Controller As New DeviceControllers
    Private m_Zones As New DeviceZones

    ''' <summary>
    ''' -1: the measured leak current is used.
    ''' </summary>
    Protected m_OverwriteLeakCurrent As Integer = -1
    ''' <summary>
    ''' Maximum sensor temperatures that replace the driver's own per sensor type.
    ''' </summary>
    Protected m_OverwriteSensorDic As New Dictionary(Of eSensorType, Integer)

    ''' <summary>
    ''' Eight entries, four per measurement frame, with the frame ID at the start of each name.
    ''' </summary>
    Public DebugPDOs As New List(Of DebugPDO) From {
        New DebugPDO("0x38B Voltage 1"), New DebugPDO("0x38B Voltage 2"), New DebugPDO("0x38B Voltage 3"), New DebugPDO("0x38B Temperature"),
        New DebugPDO("0x391 Voltage 1"), New DebugPDO("0x391 Voltage 2"), New DebugPDO("0x391 Voltage 3"), New DebugPDO("0x391 Raw")}

    ''' <summary>
    ''' Starts empty; nothing in Device adds entries to it.
    ''' </summary>
    Public DebugPinInfo As New List(Of IODebugInfo)

    Public Property NVSController As NVSController
    Public Property DMSCtrl As DMSCtrl

    ''' <summary>
    ''' The name is not used. The controller type is what Zone's PID parameters are chosen by.
    ''' </summary>
    Public Sub New(ZonesPerController As Integer, ControllerType As eControllerType, Name As String)
        ' The field is Shared, so constructing a second Device changes the sub-index of every
        ' value of every device. SubIndex is computed each time a frame is built, so the change
        ' also reaches values already created. With 4, zone 6 gets sub-index ((6 - 1) Mod 4) + 1 =
        ' 2.
        Device.ZonesPerController = ZonesPerController
        ' A shared setting of clsMain, so the last Device constructed decides it for the whole
        ' program.
        clsMain.ControllerType = ControllerType
    End Sub

    Public ReadOnly Property Controller As DeviceControllers
        Get
            Return m_Controller
        End Get
    End Property

    Public ReadOnly Property Zones As DeviceZones
        Get
            Return m_Zones
        End Get
    End Property

    Public MustOverride ReadOnly Property PairingDisconnect As Boolean
    Public MustOverride ReadOnly Property DeviceReady As Boolean
    Public MustOverride ReadOnly Property Supports60Hz As Boolean
    Public MustOverride ReadOnly Property SupportsCurrentMeasurement As Boolean
    Public MustOverride Function StartCurrentMeasurement() As Boolean
    Public MustOverride ReadOnly Property CurrentLeakBorder As Integer
    Public MustOverride ReadOnly Property SupportsHardwareDiagnostic As eHardwareDiagnosticAvailible
    Public MustOverride Sub StartHardwareDiagnostic()
    Public MustOverride Sub StopHardwareDiagnostic()
    Public MustOverride ReadOnly Property HardwareDiagnosticDoneOnce As Boolean
    Public MustOverride ReadOnly Property DiagnosticZonesReadyForNormalOperation As Boolean
    Public MustOverride Function SetLeakCurrentBorder(mA_Value As Integer) As Boolean
    Public MustOverride ReadOnly Property isCurrentMeasured As Boolean
    Public MustOverride Property Frequency As eFrequency
    Public MustOverride Property SinglePhaseOnly As Boolean
    Public MustOverride ReadOnly Property FirmwareUpdateStatus As eFWUpdateStatus
    Public MustOverride ReadOnly Property isReadyForFirmwareUpdate As Boolean
    Public MustOverride Function StartFirmwareUpdate() As Boolean
    Public MustOverride ReadOnly Property SupportsSensorType(SensorType As eSensorType) As Boolean
    Public MustOverride ReadOnly Property ErrorCount As Long
    Public MustOverride ReadOnly Property MaxSensorTemp(SensorType As eSensorType) As Integer
    Public MustOverride ReadOnly Property SupportSensorTypeSwitch As Boolean
    Public MustOverride Property SensorType As eSensorType
    ''' <summary>
    ''' There are three Init overloads: one takes a hex file path, and two take a zone count, with
    ''' phase zones given either as three Longs (defaulting to 0) or as an array.
    ''' </summary>
    Public MustOverride Function Init(unused As String, TR16HexFile As String) As Boolean
    Public MustOverride Function Init(ZoneCount As Integer, Optional Phase1Zones As Long = 0, Optional Phase2Zones As Long = 0, Optional Phase3Zones As Long = 0) As Boolean
    Public MustOverride Property DiagnosticStateMachine As eDiagnosticStateMachine
    Public MustOverride Function Init(ZoneCount As Integer, Phases() As Integer) As Boolean
    Public MustOverride Function isOperationModeSwitchConfirmed(Zone As DeviceZone, Optional ResetetFlagIfTrue As Boolean = False) As Boolean
    Public MustOverride Sub SetOutputContact(Contact As eOutputContact, Status As Boolean)
    Public MustOverride Function CheckInputContact(Contact As eInputContact, Optional CheckOnlyChanges As Boolean = False) As Boolean
    Public MustOverride Function SupportsOutputContact(Contact As eOutputContact) As Boolean
    Public MustOverride Function SupportsPublicValueTyp(ValueType As CANBusValue.eValueType) As Boolean
    Public MustOverride Sub SystemBeat(ZonesOn As Boolean)

    ''' <summary>
    ''' Defines the dictionary object of a value type for every controller and zone. The flag is
    ''' not used.
    ''' </summary>
    Public Shared Sub DefineCANBusIdentifier(ValueType As CANBusValue.eValueType, Index As Integer, WriteCmd As Integer, ReadCmd As Integer, flag As Boolean, Factor As Double)
        ' A later call for the same type replaces the earlier definition. Existing values pick up
        ' the replacement, because CANBusValue looks the identifier up each time it builds a
        ' frame. Until a type is defined, building a frame for one of its values throws
        ' InvalidOperationException.
        TypeIdentifiers(ValueType) = New CANBusIdentifier With {.Index = Index, .WriteCmd = WriteCmd, .ReadCmd = ReadCmd, .Factor = Factor}
    End Sub

    Public Shared Sub DefineCANBusIdentifier(DriverKey As String, Index As Integer, WriteCmd As Integer, ReadCmd As Integer, flag As Boolean, Factor As Double)
        ' Keys that differ only in case share one definition.
        DriverIdentifiers(DriverKey) = New CANBusIdentifier With {.Index = Index, .WriteCmd = WriteCmd, .ReadCmd = ReadCmd, .Factor = Factor}
    End Sub

    ''' <summary>
    ''' The flag is not used.
    ''' </summary>
    Protected Function CreateController(No As Integer, flag As Boolean) As DeviceController
        ' The number is not checked, so two controllers with the same number can be added.
        Dim NewController As New DeviceController(No, Me)
        m_Controller.Add(NewController)
        Return NewController
    End Function

    ''' <summary>
    ''' The flag is not used.
    ''' </summary>
    Protected Function CreateZone(No As Integer, Parent As DeviceController, flag As Boolean) As DeviceZone
        ' The DeviceZone constructor already creates one public value for each value type. The
        ' parent controller must exist first, because the zone is added to it as well as to this
        ' device's list.
        Dim NewZone As New DeviceZone(No, Parent)
        Parent.AddZone(NewZone)
        m_Zones.Add(NewZone)
        Return NewZone
    End Function

    Protected Sub CreateZonesDriverValue(DriverKey As String)
        For Each Zone As DeviceZone In m_Zones
            ' Only zones that exist at the time of the call get the value, so call this after all
            ' zones are created. Calling it twice with the same key adds a second value, which
            ' GetDriverValue never returns because Find yields the first match. Controllers get no
            ' driver value here.
            Zone.CreateDriverValue(DriverKey)
        Next
    End Sub

    ''' <summary>
    ''' DeviceZone's update methods are Friend. These Protected wrappers let a derived driver reach
    ''' them, including one built in another assembly.
    ''' </summary>
    Protected Sub UpdateZoneRuntimeValueRateLevel(Zone As DeviceZone, RateLevel As Integer)
        Zone.UpdateRuntimeValueRateLevel(RateLevel)
    End Sub

    Protected Sub UpdateZoneRuntimeValueStatusWort2(Zone As DeviceZone, Status As Integer)
        Zone.UpdateZoneRuntimeValueStatusWort2(Status)
    End Sub

    ''' <summary>
    ''' The error code is passed on unchanged; DeviceZone turns it into a bit of its error mask.
    ''' </summary>
    Protected Sub UpdateSetZoneError(Zone As DeviceZone, ZoneError As DeviceZone.eZoneError, isError As Boolean)
        Zone.UpdateSetZoneError(ZoneError, isError)
    End Sub

    Protected Sub UpdateZoneRuntimeValueTemperatur(Zone As DeviceZone, Temp As Double)
        Zone.UpdateRuntimeValueTemeratur(Temp)
    End Sub

    Protected Sub UpdateZoneRuntimeValueSensorState(Zone As DeviceZone, SensorState As DeviceZone.eSensorState)
        Zone.UpdateRuntimeValueSensorState(SensorState)
    End Sub

    Protected Sub UpdateZoneRuntimeValueCurrent(Zone As DeviceZone, Current As Double)
        Zone.UpdateRuntimeValueCurrent(Current)
    End Sub

    ''' <summary>
    ''' Replaces the sub-mode directly; the resets made by setting OperationMode are not applied
    ''' here.
    ''' </summary>
    Protected Sub SetSubOperationMode(Zone As DeviceZone, SubOperationMode As DeviceZone.eSubOperationMode)
        Zone.SetSubOperationMode(SubOperationMode)
    End Sub

    Protected Sub UpdateRuntimeValueLastAdaptionResult(Zone As DeviceZone, Result As DeviceZone.eAdaptionResult)
        Zone.UpdateRuntimeValueLastAdaptionResult(Result)
    End Sub

    ''' <summary>
    ''' Raised synchronously on the caller's thread, so handlers run before this returns.
    ''' </summary>
    Protected Sub RaiseFirmwareUpdateInfoEvent(Info As String)
        RaiseEvent FirmwareUpdateInfo(Info)
    End Sub

    Protected Sub RaiseFirmwareUpdateProcessEvent(Info As String, Percent As Integer)
        RaiseEvent FirmwareUpdateProcess(Info, Percent)
    End Sub

End Class
