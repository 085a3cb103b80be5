Imports System.IO
Imports System.Text
Imports System.Timers

''' <summary>
''' Device driver whose fields are shared by both Init paths and by SystemBeat. An Init overload
''' must succeed (m_InitDone) before SystemBeat does anything, and m_FWUpdateStatus decides whether
''' a beat runs the normal control path or the firmware path. Controllers are kept in
''' MyBase.Controller in creation order. The diagnostic state machine treats list entries 0, 4, 8
''' and so on as physical controllers. After the normal Init, list position and controller number
''' differ because of the gap at numbers 5 and 6.
''' </summary>
Public Class DRV_TR16
    Inherits Device

    ''' <summary>
    ''' Reads the shared clsMain flag that the StatusChange handler sets when the pairing link
    ''' reports Disconnected; nothing in this class clears it again.
    ''' </summary>
    Public Overrides ReadOnly Property PairingDisconnect As Boolean
        Get
            Return clsMain.ParingDisconnect
        End Get
    End Property

    ''' <summary>
    ''' Exposes the pairing driver that carries all frames and GPIO access; it is Nothing until one
    ''' of the Init overloads has created it.
    ''' </summary>
    Public ReadOnly Property LinuxIo() As NetworkPairing
        Get
            Return m_LinuxHardwareDriver
        End Get
    End Property
    ''' <summary>
    ''' Declared WithEvents so that m_NetworkPairing_StatusChange receives its StatusChange events;
    ''' assigning a new instance in Init moves the event binding to that instance.
    ''' </summary>
    Private WithEvents m_LinuxHardwareDriver As NetworkPairing
    ''' <summary>
    ''' Set only when an Init overload finishes without an exception; SystemBeat returns immediately
    ''' while it is False.
    ''' </summary>
    Private m_InitDone As Boolean = False
    ''' <summary>
    ''' Sensor type last set through the SensorType property; HandleCANRecieve uses MaxSensorTemp of
    ''' this type as the short-circuit limit.
    ''' </summary>
    Private m_SensorTyp As eSensorType = eSensorType.Standard
    ''' <summary>
    ''' Last frequency written through the Frequency property; it is kept locally and not read back
    ''' from the controllers.
    ''' </summary>
    Private m_Frequency As eFrequency = eFrequency.NotDefined


    ''' <summary>
    ''' Time of the last watchdog frame. Its default value, Nothing (Date.MinValue), marks the first
    ''' beat, on which SystemBeat runs SetPhasesLeakandWatchdog instead of the normal cycle.
    ''' </summary>
    Private m_WatchDogSendTime As Date
    ''' <summary>
    ''' Caches the SupportsHardwareDiagnostic result once it has been decided, so the slave check
    ''' and the GPIO read run only once; NotDefined means not decided yet.
    ''' </summary>
    Private m_BufferedDiagAvailible As eHardwareDiagnosticAvailible = eHardwareDiagnosticAvailible.NotDefined

    ''' <summary>
    ''' Phase index per zone, indexed by zone number minus one. A value of 0, 1 or 2 selects one of
    ''' the three phase masks, and -1 leaves the zone out. Set by the phase-list Init, with any
    ''' slave phases already merged in.
    ''' </summary>
    Private m_Phases() As Integer
    Private m_SinglePhaseOnly As Boolean

    ''' <summary>
    ''' Progress of HandleVersionStateMachine; DeviceReady and SupportsHardwareDiagnostic both wait
    ''' for ReadVersionFinished.
    ''' </summary>
    Private m_VersionReadStatus As eVersionReadStatus = eVersionReadStatus.ReadVersionStatusNotDefined

    ''' <summary>
    ''' Declared without a type, so it is an Object holding 2; HandleVersionStateMachine counts it
    ''' down to delay the first bootloader-version requests by two beats.
    ''' </summary>
    Private m_SkipVersionCounter = 2

    ''' <summary>
    ''' Net count of OverflowExceptions caught in SystemBeat. Each one adds 1, each completed
    ''' HandleCANSend subtracts 1 (never below 0), and a value above 10 makes SystemBeat rethrow.
    ''' With an overflow on every beat, the eleventh in a row throws.
    ''' </summary>
    Private m_ErrorCount As Long
#Region " FW Update und Flash "
    ''' <summary>
    ''' Any value other than No_Update_Running sends every SystemBeat through
    ''' SystemBeatFirmwareUpdate. The firmware Init sets FWUpgradeStarted; the phase-list Init
    ''' leaves the default.
    ''' </summary>
    Private m_FWUpdateStatus As eFWUpdateStatus = eFWUpdateStatus.No_Update_Running
    ''' <summary>
    ''' Step of FirmwareDownload: 0 row header, 1 wait for row acknowledgements, 2 data telegrams
    ''' and block address, 3 wait for block acknowledgements, 4 finished.
    ''' </summary>
    Private m_FWDownLoadStep As Integer = 0
    ''' <summary>
    ''' Hex file path given to the firmware Init; it is read when the status reaches StartedUpdate.
    ''' </summary>
    Private m_TR16HexFile As String = ""
    ''' <summary>
    ''' Seven characters taken from the loaded image after parsing; they are only reported through
    ''' an info event.
    ''' </summary>
    Private m_FirmwareInfo As String


    ''' <summary>
    ''' Data records from the hex file are stored only when their last byte lies below this offset;
    ''' records reaching it or beyond are skipped without an error.
    ''' </summary>
    Const FIRMWARE_BYTE_COUNT As Integer = 350208

    ''' <summary>
    ''' The array reaches to the end of the last 4096-byte block FirmwareDownload sends: the
    ''' FIRMWARE_BYTE_COUNT bytes end halfway through block 85 (offset 348160).
    ''' </summary>
    Private m_FirmwareBytes(FIRMWARE_BYTE_COUNT + 2047) As Byte


    ''' <summary>
    ''' Pending firmware telegram, sent at the end of SystemBeatFirmwareUpdate. A value of 0 means
    ''' nothing is pending; otherwise the frame goes out with CAN ID &amp;H30 + value - 1 and the
    ''' flag is cleared. Values 1 to 16 are data telegrams (IDs &amp;H30 to &amp;H3F), &amp;H11 is
    ''' the row header (&amp;H40) and &amp;H12 the block address (&amp;H41). Step 2 builds the next
    ''' data telegram only after this has been cleared, so at most one telegram leaves per beat.
    ''' </summary>
    Dim m_FirmLoadTxDflag As UShort
    ''' <summary>
    ''' Payload of the pending firmware telegram; FirmwareDownload fills bytes 0 to 7 before it sets
    ''' m_FirmLoadTxDflag.
    ''' </summary>
    Dim m_FimLoadString() As Byte = New Byte(8) {}
    ''' <summary>
    ''' Acknowledgement flag per controller, indexed by controller number minus one. It is 1 while
    ''' an acknowledgement is awaited and is cleared when a function-code 9 frame from that
    ''' controller arrives during ProgmFlash. FirmwareDownload sets every entry to 1 before each row
    ''' header and each block address.
    ''' </summary>
    Dim m_FirmloadRxdFlag() As Byte = New Byte(64) {}
    ''' <summary>
    ''' Set to 1 for controllers whose software version text contains TR16, when the version table
    ''' is printed. Steps 1 and 3 count only these entries while waiting for acknowledgements, so
    ''' with no match nothing is awaited.
    ''' </summary>
    Dim m_FirmloadRxdMask() As Byte = New Byte(64) {}
    ''' <summary>
    ''' Segment, offset and check value from each controller's acknowledgement frame, decoded from
    ''' data bytes 0-1, 2-3 and 4-5 as little-endian 16-bit values.
    ''' </summary>
    Dim m_SegmentRxD() As UShort = New UShort(64) {}
    Dim m_OffsetRxD() As UShort = New UShort(64) {}
    Dim m_BccRxD() As UShort = New UShort(64) {}
    ''' <summary>
    ''' XOR of every 16-bit little-endian word in the data telegrams of the current block; cleared
    ''' after the block has been acknowledged.
    ''' </summary>
    Dim m_BccTxD As UInteger
    ''' <summary>
    ''' Low 16 bits of the word address in the last block address telegram; m_SegmentTxD holds the
    ''' part above them.
    ''' </summary>
    Dim m_SegOffsetTxD As Integer

    ''' <summary>
    ''' Row within the current block, 0 to 31. A row is 16 telegrams of 8 bytes, so 32 rows make
    ''' 4096 bytes.
    ''' </summary>
    Dim m_CounterRows As Integer = 0
    ''' <summary>
    ''' Data telegrams already sent in the current row, 0 to 16.
    ''' </summary>
    Dim m_CounterDataTelegram As Integer = 0
    ''' <summary>
    ''' Largest start address of any stored data record. Blocks are sent while their start offset is
    ''' not above it, so the block holding that record is the last one sent.
    ''' </summary>
    Dim m_SchreibAdresseMax As Integer = 0

    ''' <summary>
    ''' Byte offset in m_FirmwareBytes of the block being sent; it advances by 4096 when the block
    ''' address telegram is built.
    ''' </summary>
    Dim m_BlockFirmLoad As Integer = 0

    ''' <summary>
    ''' Beats spent waiting in step 1 or step 3; more than 100 ends the wait with an error report.
    ''' </summary>
    Dim m_ReceivedTimeout As Integer = 0
#End Region


    ''' <summary>
    ''' Set when _delayedCurrentMeasurement sends its requests; isCurrentMeasured reports False
    ''' until more than five seconds from this time have passed.
    ''' </summary>
    Dim m_CurrentMeasureStartTime As Date
    Dim m_SegmentTxD As Short

    ''' <summary>
    ''' Leak-current border in mA last passed to SetLeakCurrentBorder, or -1 before the first call;
    ''' the raw value 34 written by SetPhasesLeakandWatchdog does not change it.
    ''' </summary>
    Private m_CurrentLeakBorder_mA As Integer = -1


#Region " Diagnostic "
    ''' <summary>
    ''' Controller list index (a multiple of 4) of the physical controller last told to start
    ''' diagnostics, or -1. It keeps one-at-a-time starting from sending to the same controller
    ''' twice, and is cleared after ten quiet seconds.
    ''' </summary>
    Private m_CurrentPhysicalDiagnosticController As Integer = -1

    ''' <summary>
    ''' Requested diagnostic mode for the whole device. StartHardwareDiagnostic,
    ''' StopHardwareDiagnostic and the DiagnosticStateMachine property set it, and
    ''' HandleDiagnosticStateMachine advances it once all physical controllers have reached the
    ''' start state.
    ''' </summary>
    Private m_DiagnosticStateMachine As Device.eDiagnosticStateMachine = Device.eDiagnosticStateMachine.diagStartLeakDedection

    ''' <summary>
    ''' Smallest eDiagnosticControllerState seen in the last pass over the physical controllers;
    ''' each pass starts from controller 0's value.
    ''' </summary>
    Private m_LowestPhysicalControllerDiagnosticState As eDiagnosticControllerState = eDiagnosticControllerState.StartDiagnosticLeakDetection
    ''' <summary>
    ''' Largest state seen so far. It is combined with Math.Max and not reset in this class, so once
    ''' any physical controller has reported NormalOperationMode (6, the top value) it stays there.
    ''' When hardware diagnostics are supported, _delayedCurrentMeasurement waits for this value.
    ''' </summary>
    Private m_HighestPhysicalControllerDiagnosticState As eDiagnosticControllerState = eDiagnosticControllerState.StartDiagnosticLeakDetection
    Private m_HardwareDiagnosticDoneOnce As Boolean


    ''' <summary>
    ''' Time of the last DiagnosticStart write. The state machine acts only when at least three
    ''' seconds have passed since then, and after ten seconds it also forgets
    ''' m_CurrentPhysicalDiagnosticController.
    ''' </summary>
    Private m_LastDiagnosticAction As Date


    'speichert für alle physikalischen Controller deren Zustand
    Private m_DiagnosticPhysicalControlerState() As eDiagnosticControllerState

    ''' <summary>
    ''' True when every entry of the physical state array is NormalOperationMode, which includes an
    ''' empty array; it is recomputed only in a quiet diagnostic window.
    ''' </summary>
    Private m_DiagnosticZonesReadyForNormalOperation As Boolean = False
#End Region


#Region " Events "


    Private m_LastSet As Date = New Date(0)

    ''' <summary>
    ''' Created by StartCurrentMeasurement; because it is WithEvents, its Elapsed event runs
    ''' _delayedCurrentMeasurement. System.Timers.Timer raises Elapsed on a thread-pool thread, not
    ''' on the thread that calls SystemBeat.
    ''' </summary>
    Private WithEvents _delayTimer As Timers.Timer
#End Region

    ''' <summary>
    ''' Counts step-2 calls of FirmwareDownload so that the telegram/row progress text is raised
    ''' only on every 100th call.
    ''' </summary>
    Private dlCounter As Integer = 0

    ''' <summary>
    ''' Stores the slave IP and slave zone count in clsMain. A non-empty slave IP later makes the
    ''' phase-list Init wait for slave phases and turns hardware diagnostics off.
    ''' ShouldIgnoreController uses the slave zone count.
    ''' </summary>
    Public Sub New(ByVal slaveIp As String, Optional ByVal slaveZoneCount As Integer = 0)
        MyBase.New(4, eControllerType.TRM8, "")
        m_SensorTyp = eSensorType.Standard
        clsMain.SlaveIP = slaveIp
        clsMain.SlaveZoneCount = slaveZoneCount
        ' The GPIO lines SetOutputContact and CheckInputContact use, for the service screen.
        DebugPinInfo.Add(New IODebugInfo(IODebugInfo.eDirection.OUTPUT, 3, 11, "Phase 1"))
        DebugPinInfo.Add(New IODebugInfo(IODebugInfo.eDirection.OUTPUT, 1, 18, "Phase 2"))
        DebugPinInfo.Add(New IODebugInfo(IODebugInfo.eDirection.OUTPUT, 1, 13, "Phase 3"))
        DebugPinInfo.Add(New IODebugInfo(IODebugInfo.eDirection.OUTPUT, 1, 20, "Phase 4"))
        DebugPinInfo.Add(New IODebugInfo(IODebugInfo.eDirection.OUTPUT, 0, 11, "Single phase"))
        DebugPinInfo.Add(New IODebugInfo(IODebugInfo.eDirection.INPUT, 3, 2, "Input 1 / Diag 1"))
        DebugPinInfo.Add(New IODebugInfo(IODebugInfo.eDirection.INPUT, 1, 12, "Input 3"))
        DebugPinInfo.Add(New IODebugInfo(IODebugInfo.eDirection.INPUT, 1, 14, "Input 4"))
        DebugPinInfo.Add(New IODebugInfo(IODebugInfo.eDirection.INPUT, 0, 10, "Single phase"))
    End Sub

    ''' <summary>
    ''' True once HandleVersionStateMachine has confirmed bootloader, software and hardware versions
    ''' for every controller; the Dips reads queued at that point are not awaited.
    ''' </summary>
    Public Overrides ReadOnly Property DeviceReady As Boolean
        Get
            Return m_VersionReadStatus = eVersionReadStatus.ReadVersionFinished
        End Get
    End Property

    ''' <summary>
    ''' Returns the m_Phases array itself, with slave phases already merged in by Init; it is
    ''' Nothing before a successful phase-list Init.
    ''' </summary>
    Public ReadOnly Property CombinedPhases() As Integer()
        Get
            Return m_Phases
        End Get
    End Property

    Public Overrides ReadOnly Property Supports60Hz As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Reports no current measurement, yet StartCurrentMeasurement and isCurrentMeasured below
    ''' still run a measurement cycle when they are called.
    ''' </summary>
    Public Overrides ReadOnly Property SupportsCurrentMeasurement As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Only arms a 2-second timer and returns True at once; the requests are sent later from
    ''' _delayedCurrentMeasurement. Each call creates a new timer, and because the field is
    ''' WithEvents the Elapsed handler moves to the new one.
    ''' </summary>
    Public Overrides Function StartCurrentMeasurement() As Boolean

        _delayTimer = New Timers.Timer

        _delayTimer.Interval = 2000

        _delayTimer.Enabled = True

        Return True
    End Function

    ''' <summary>
    ''' Only the Disconnected status is acted on, and only by raising the shared flag;
    ''' RemoteZoneCount is not used here.
    ''' </summary>
    Private Sub m_NetworkPairing_StatusChange(status As NetworkPairing.NetworkPairingStatus, RemoteZoneCount As Integer) Handles m_LinuxHardwareDriver.StatusChange
        If status = NetworkPairing.NetworkPairingStatus.Disconnected Then
            clsMain.ParingDisconnect = True
        End If
    End Sub

    ''' <summary>
    ''' Timer handler that starts the measurement. The timer is stopped first so that the handler
    ''' runs once per arming. While hardware diagnostics are supported and no physical controller
    ''' has yet reached NormalOperationMode, it restarts the timer and tries again two seconds
    ''' later.
    ''' </summary>
    Private Sub _delayedCurrentMeasurement() Handles _delayTimer.Elapsed
        _delayTimer.Enabled = False

        If SupportsHardwareDiagnostic = eHardwareDiagnosticAvailible.Supported AndAlso m_HighestPhysicalControllerDiagnosticState <> eDiagnosticControllerState.NormalOperationMode Then
            _delayTimer.Enabled = True
            Exit Sub
        End If


        ' Queues a write of 1 to each physical controller's start-measurement value. The loop
        ' below sends those writes at once, without waiting for HandleCANSend, and marks them
        ' WriteRequest_Send as HandleCANSend would.
        For Each ctrl As DeviceController In MyBase.Controller
            If ctrl.isPhysController Then
                ctrl.StartCurrentMeasurementValue.SendWriteRequest(1)
            End If
        Next

        For Each ctrl As DeviceController In MyBase.Controller
            With ctrl
                For Each Value As CANBusValue In .Values
                    Select Case Value.ValueTyp
                        Case CANBusValue.eValueType.StartCurrentMeasure
                            If Value.ValueRequestState = CANBusValue.eValueRequestState.Write_DataAvailible Then
                                Dim writeCmd() As Byte = Value.GetWriteCmd
                                ' Uses the same addressing as HandleCANSend: request ID &H600 plus
                                ' controller number plus 6, so controller 1 uses &H607 and
                                ' controller 7 uses &H60D. HandleCANRecieve subtracts the 6 again
                                ' from replies.
                                Dim CanID As Integer = &H600 + ctrl.No + 6
                                m_LinuxHardwareDriver.WriteTransmitData(CanID, writeCmd)
                                Value.ValueRequestState = CANBusValue.eValueRequestState.WriteRequest_Send
                            End If
                    End Select
                Next
            End With
        Next

        ' Start of the five-second window that isCurrentMeasured checks.
        m_CurrentMeasureStartTime = Now()
    End Sub


    Public Overrides ReadOnly Property CurrentLeakBorder As Integer
        Get
            Return m_CurrentLeakBorder_mA
        End Get
    End Property

    ''' <summary>
    ''' Decides once whether hardware diagnostics exist, then caches the answer. Before the version
    ''' reads finish it returns NotDefined without caching, which also keeps SystemBeat from running
    ''' HandleDiagnosticStateMachine. With a slave IP the answer is NotAvailible. Otherwise the
    ''' diagnostic input decides, and CheckInputContact returns False for InputDiagnostic, so the
    ''' cached result is NotAvailible there as well.
    ''' </summary>
    Public Overrides ReadOnly Property SupportsHardwareDiagnostic As eHardwareDiagnosticAvailible
        Get
            If m_BufferedDiagAvailible <> eHardwareDiagnosticAvailible.NotDefined Then
                Return m_BufferedDiagAvailible

            ElseIf m_VersionReadStatus <> eVersionReadStatus.ReadVersionFinished Then
                Return eHardwareDiagnosticAvailible.NotDefined
            End If

            If clsMain.SlaveIP <> "" Then
                m_BufferedDiagAvailible = eHardwareDiagnosticAvailible.NotAvailible
                Return eHardwareDiagnosticAvailible.NotAvailible
            End If

            If CheckInputContact(eInputContact.InputDiagnostic) = False Then
                m_BufferedDiagAvailible = eHardwareDiagnosticAvailible.NotAvailible
                Return eHardwareDiagnosticAvailible.NotAvailible
            Else
                m_BufferedDiagAvailible = eHardwareDiagnosticAvailible.Supported
                Return eHardwareDiagnosticAvailible.Supported
            End If
        End Get
    End Property


    ''' <summary>
    ''' Requests a diagnostic run, but only from the normal or leak-detection modes; in any
    ''' diagnostic mode the call is ignored. HandleDiagnosticStateMachine then drives the
    ''' controllers to their start state and moves on to diagRunDiagnostic.
    ''' </summary>
    Public Overrides Sub StartHardwareDiagnostic()
        Select Case m_DiagnosticStateMachine
            Case eDiagnosticStateMachine.diagNormalOperation, eDiagnosticStateMachine.diagStartLeakDedection, eDiagnosticStateMachine.diagLeakDedectionRunning
                m_DiagnosticStateMachine = eDiagnosticStateMachine.diagStartDiagnostic
        End Select
    End Sub

    ''' <summary>
    ''' Returns a running or requested diagnostic to diagStartLeakDedection; other modes are left
    ''' unchanged.
    ''' </summary>
    Public Overrides Sub StopHardwareDiagnostic()
        Select Case m_DiagnosticStateMachine
            Case eDiagnosticStateMachine.diagDiagnosticRunning, eDiagnosticStateMachine.diagStartDiagnostic, eDiagnosticStateMachine.diagRunDiagnostic
                m_DiagnosticStateMachine = eDiagnosticStateMachine.diagStartLeakDedection
        End Select
    End Sub

    Public Overrides ReadOnly Property HardwareDiagnosticDoneOnce As Boolean
        Get
            Return m_HardwareDiagnosticDoneOnce
        End Get
    End Property
    Public Overrides ReadOnly Property DiagnosticZonesReadyForNormalOperation As Boolean
        Get
            Return m_DiagnosticZonesReadyForNormalOperation
        End Get
    End Property


    ''' <summary>
    ''' Stores the border in mA and converts it for the controllers by dividing by 11.39. The Double
    ''' result is rounded to the nearest Long on assignment: 387 mA gives 33.98, sent as 34, and 587
    ''' mA gives 51.54, sent as 52. The write is queued for every controller in the list, physical
    ''' or not, and goes out with the next HandleCANSend. It always returns True.
    ''' </summary>
    Public Overrides Function SetLeakCurrentBorder(mA_Value As Integer) As Boolean
        Console.WriteLine("New leakcurrent: " & mA_Value)
        m_CurrentLeakBorder_mA = mA_Value
        For Each ctrl As DeviceController In MyBase.Controller
            Dim mAtoVal As Long = mA_Value / 11.39
            ctrl.LeakageCurrentValue.SendWriteRequest(mAtoVal)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Property read with side effects: after the waiting window, every read sends a new leak
    ''' border. It returns False for about five seconds after the measurement start. If no start was
    ''' recorded, the first read sets the start five seconds ahead, so the wait is about ten
    ''' seconds. An override in m_OverwriteLeakCurrent is then used directly. Otherwise every
    ''' physical controller must report its measurement value as Read_HasValue before the border is
    ''' derived from the smallest zone line current.
    ''' </summary>
    Public Overrides ReadOnly Property isCurrentMeasured As Boolean
        Get
            Dim allMeasured As Boolean = True

            For Each ctrl As DeviceController In MyBase.Controller
                If ctrl.isPhysController Then
                    If ctrl.StartCurrentMeasurementValue.ValueRequestState <> CANBusValue.eValueRequestState.Read_HasValue Then
                        allMeasured = False
                        Exit For
                    End If
                End If
            Next

            ' Ticks is 0 only while no measurement start has been stored.
            If m_CurrentMeasureStartTime.Ticks = 0 Then
                m_CurrentMeasureStartTime = Date.Now.AddSeconds(5)
            End If

            ' Math.Abs makes a start time in the future count as well, so a start set five seconds
            ' ahead keeps this False until it is more than five seconds in the past.
            If CInt(Math.Abs(DateDiff(DateInterval.Second, m_CurrentMeasureStartTime, Now))) <= 5 Then
                Return False
            Else
                ' With an override, the border is the override plus the phase offset, and the
                ' result only tells whether the readings have arrived.
                If m_OverwriteLeakCurrent <> -1 Then
                    SetLeakCurrentBorder(m_OverwriteLeakCurrent + GetLeakOffsetValue())
                    Return allMeasured
                End If

                If allMeasured = False Then
                    Return False
                End If

                ' Searches for the smallest line current of at least 50, starting from 1200, after
                ' each zone reading is scaled by 1000; zones below 50 are ignored.
                Dim lowestCurrent As Double = 1200
                Dim currentValue As Double = 0

                For Each Zone As DeviceZone In MyBase.Zones
                    currentValue = Zone.Values.GetPublicValue(CANBusValue.eValueType.LineCurrent).Value(True) * 1000
                    If currentValue >= 50 AndAlso currentValue < lowestCurrent Then
                        lowestCurrent = currentValue
                    End If
                Next

                ' The border defaults to 387 and becomes five sixths of the smallest current once
                ' that exceeds 480: 600 gives 500, while 400 keeps 387. When no zone reached 50,
                ' the search value stays at 1200 and the border becomes 1000.
                Dim leakStart As Integer = 387
                If lowestCurrent > 480 Then
                    leakStart = CInt(lowestCurrent / 120 * 100)
                End If

                SetLeakCurrentBorder(leakStart + GetLeakOffsetValue())
                Return True

            End If

        End Get
    End Property

    ''' <summary>
    ''' Returns 200 when a group of 24 consecutive zones (zones 1-24, 25-48, and so on) all share
    ''' one phase and another group follows it; otherwise it returns 0. phaseChanged is True while
    ''' every zone of the current group has matched the group's first zone. It is checked only when
    ''' the next group starts, so the last group, and any list of 24 zones or fewer, never yields
    ''' 200. For 48 zones with zones 1-24 all on phase 0, the check at zone 25 returns 200. m_Phases
    ''' must already be set.
    ''' </summary>
    Private Function GetLeakOffsetValue() As Integer
        Dim ret As Integer = 0
        Dim refPh As Integer = 0
        Dim phaseChanged As Boolean = False

        For i As Integer = 0 To m_Phases.Count - 1
            If i Mod 24 = 0 Then
                refPh = m_Phases(i)
                If phaseChanged Then
                    ret = 200
                    Exit For
                Else
                    phaseChanged = True
                End If
            Else
                If m_Phases(i) <> refPh Then
                    phaseChanged = False
                End If
            End If
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Queues the enum's numeric value as a write on every controller and keeps it locally.
    ''' HandleCANSend sends it, and HandleCANRecieve confirms it from the reply for object
    ''' &amp;H1504.
    ''' </summary>
    Public Overrides Property Frequency As eFrequency
        Set(Value As eFrequency)
            For Each ctrl As DeviceController In MyBase.Controller
                ctrl.FrequencyValue.SendWriteRequest(CDbl(Value))
            Next
            m_Frequency = Value
        End Set
        Get
            Return m_Frequency
        End Get
    End Property

    ''' <summary>
    ''' Queues 1 or 0 on every controller; the reply for object &amp;H1503 confirms it.
    ''' </summary>
    Public Overrides Property SinglePhaseOnly As Boolean
        Set(Value As Boolean)
            For Each ctrl As DeviceController In MyBase.Controller

                ctrl.SinglePhaseOnly.SendWriteRequest(If(Value, 1, 0))
            Next
            m_SinglePhaseOnly = Value
        End Set
        Get
            Return m_SinglePhaseOnly
        End Get
    End Property


    Public Overrides ReadOnly Property FirmwareUpdateStatus As eFWUpdateStatus
        Get
            Return m_FWUpdateStatus
        End Get
    End Property
    ''' <summary>
    ''' True only while the firmware path waits in ReadyStartUpdate, which it reaches after every
    ''' version read has been answered.
    ''' </summary>
    Public Overrides ReadOnly Property isReadyForFirmwareUpdate As Boolean
        Get
            Return m_FWUpdateStatus = eFWUpdateStatus.ReadyStartUpdate
        End Get
    End Property

    ''' <summary>
    ''' Moves the firmware path from ReadyStartUpdate to StartedUpdate, and the next beat loads the
    ''' hex file. In any other state it returns False and changes nothing.
    ''' </summary>
    Public Overrides Function StartFirmwareUpdate() As Boolean
        If m_FWUpdateStatus = eFWUpdateStatus.ReadyStartUpdate Then
            m_FWUpdateStatus = eFWUpdateStatus.StartedUpdate
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Only the standard sensor type is accepted.
    ''' </summary>
    Public Overrides ReadOnly Property SupportsSensorType(ByVal SensorType As eSensorType) As Boolean
        Get
            Select Case SensorType
                Case eSensorType.Standard
                    Return True
                Case eSensorType.Refrigerator
                    Return False
                Case eSensorType.Floor
                    Return False
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Current net overflow count, as described at m_ErrorCount.
    ''' </summary>
    Public Overrides ReadOnly Property ErrorCount As Long
        Get
            Return m_ErrorCount
        End Get
    End Property

    ''' <summary>
    ''' A per-type value in m_OverwriteSensorDic takes precedence; otherwise fixed limits apply.
    ''' HandleCANRecieve flags a zone as short-circuited once its temperature reaches this limit. An
    ''' unknown sensor type throws.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property MaxSensorTemp(ByVal SensorType As eSensorType) As Integer
        Get
            If m_OverwriteSensorDic.ContainsKey(SensorType) Then
                Return m_OverwriteSensorDic.Item(SensorType)
            Else
                Select Case SensorType
                    Case eSensorType.Standard
                        Return 650
                    Case eSensorType.Refrigerator
                        Return 950
                    Case eSensorType.Floor
                        Return 500
                    Case Else
                        Throw New NotImplementedException("Invalid Sensor Type")
                End Select
            End If

        End Get
    End Property

    Public Overrides ReadOnly Property SupportSensorTypeSwitch As Boolean
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Maps Standard to 6 and Refrigerator to 7, then queues that value on the SensorType value of
    ''' zones 1 to Zones.Count. Any other type sends the numeric value of the type set before. The
    ''' new type is stored after queueing, and MaxSensorTemp uses it from then on.
    ''' </summary>
    Public Overrides Property SensorType As eSensorType
        Get
            Return m_SensorTyp
        End Get
        Set(ByVal SensorType As eSensorType)
            Dim SendValue As Integer =
                CInt(m_SensorTyp)
            Select Case SensorType
                Case eSensorType.Standard
                    SendValue = 6
                Case eSensorType.Refrigerator
                    SendValue = 7
            End Select
            For i As Integer = 1 To Zones.Count
                Zones.GetZoneByNo(i).Values.GetPublicValue(CANBusValue.eValueType.SensorType).SendWriteRequest(SendValue)
            Next
            m_SensorTyp = SensorType
        End Set
    End Property

    ''' <summary>
    ''' True when every bit of BitValue is set in ByteValue; a BitValue of 0 always yields True.
    ''' </summary>
    Private Function isBitSet(ByVal ByteValue As Integer, BitValue As Integer) As Boolean
        Return (ByteValue And BitValue) = BitValue
    End Function


#Region " Eingeben "

    ''' <summary>
    ''' Firmware-mode setup. Setting FWUpgradeStarted first routes every later SystemBeat to
    ''' SystemBeatFirmwareUpdate. Controllers 2 to 18 are created without gaps, and only the three
    ''' version values are defined; controllers that do not answer the bootloader read are removed
    ''' later. Returns False when the pairing driver fails to start or when anything throws.
    ''' </summary>
    Public Overrides Function Init(unused As String, TR16HexFile As String) As Boolean
        m_FWUpdateStatus = eFWUpdateStatus.FWUpgradeStarted
        m_TR16HexFile = TR16HexFile

        Try

            For i As Integer = 2 To 18
                CreateController(i, False)
            Next
            DefineCANBusIdentifier(CANBusValue.eValueType.FirmwareVersion, &H100A, &H0, &H60, True, 1)
            DefineCANBusIdentifier(CANBusValue.eValueType.HardwareVersion, &H100A, &H0, &H60, True, 1)
            DefineCANBusIdentifier(CANBusValue.eValueType.BootLoaderVersion, &H100A, &H0, &H60, True, 1)

            ' 255 is passed here where the phase-list Init passes the zone count.
            m_LinuxHardwareDriver = New NetworkPairing(255)

            If m_LinuxHardwareDriver.Init() = False Then
                Return False
            End If


            m_InitDone = True

        Catch ex As Exception
            m_InitDone = False
        End Try
        Return m_InitDone
    End Function

    ''' <summary>
    ''' Always throws; only the phase-list Init below is supported.
    ''' </summary>
    Public Overrides Function Init(ZoneCount As Integer, Optional Phase1Zones As Long = 0, Optional Phase2Zones As Long = 0, Optional Phase3Zones As Long = 0) As Boolean
        Throw New Exception("INIT mit Phasenaufteilung für nur einen TRM nicht mehr zulässig!")
    End Function


    ''' <summary>
    ''' Direct access that skips the transition checks of StartHardwareDiagnostic and
    ''' StopHardwareDiagnostic; in this class it is the only way to reach diagDiagnosticRunning.
    ''' </summary>
    Public Overrides Property DiagnosticStateMachine As eDiagnosticStateMachine
        Get
            Return m_DiagnosticStateMachine
        End Get
        Set(value As eDiagnosticStateMachine)
            m_DiagnosticStateMachine = value
        End Set
    End Property

    ''' <summary>
    ''' Normal setup. It records the zone count in clsMain and creates one controller per four
    ''' zones, with four zones each. It then defines every CAN value, starts the pairing driver and
    ''' stores the phase list, merging in slave phases when a slave IP is set. Zones beyond the last
    ''' full group of four are not created. An exception leaves m_InitDone False but still sizes the
    ''' diagnostic state array. Only a failed driver start returns before that.
    ''' </summary>
    Public Overrides Function Init(ZoneCount As Integer, Phases() As Integer) As Boolean
        clsMain.DeviceZoneCount = ZoneCount

        Try

            ' Integer division: 18 zones give 4 controllers and 16 zones.
            Dim ctrCount As Integer = ZoneCount \ 4

            Dim zonenr As Integer =
                1
            For i As Integer = 1 To ctrCount
                Dim nNewCtrerNo = i
                ' Controller numbers skip 5 and 6, so for 32 zones the numbers are 1-4 and 7-10.
                ' HandleCANRecieve undoes this gap with its zone offset and its -2 step.
                If nNewCtrerNo > 4 Then nNewCtrerNo += 2
                Dim ctrNew As DeviceController = CreateController(nNewCtrerNo, False)
                Console.WriteLine("New Controler: " & nNewCtrerNo)
                For j As Integer = 0 To 3
                    ' Zone numbers run on across controllers, so controller 7, the fifth one
                    ' created, gets zones 17 to 20.
                    CreateZone(zonenr, ctrNew, False)
                    zonenr += 1
                Next
            Next


            '---------------------------------------------
            '"Elektrische Heizelemente, harte digitale Ausgange"

            'HeatingModulOutput
            DefineCANBusIdentifier(CANBusValue.eValueType.HeatingOutput, &H7402, &H2B, 0, True, 10)

            '"Eingaenge elektrischer Teil"

            'HeatingCurrentSignal
            DefineCANBusIdentifier(CANBusValue.eValueType.CurrentSignal, &H6412, &H2B, &H40, True, 10)

            'LineVoltage
            DefineCANBusIdentifier(CANBusValue.eValueType.VoltageSignal1, &H6414, &H2B, &H40, True, 10)

            'LineCurrent
            DefineCANBusIdentifier(CANBusValue.eValueType.LineCurrent, &H2400, &H2B, &H40, True, 100)

            'LeakageCurrent
            DefineCANBusIdentifier(CANBusValue.eValueType.LeakageCurrent, &H2401, &H2B, &H40, True, 1)

            '---------------------------
            '"Einstellwerte  d/ Temperaturregelung"

            'HeatingTempSetpoint
            DefineCANBusIdentifier(CANBusValue.eValueType.HeatingTempSetpoint, &H7450, &H2B, &H40, True, 10)

            'ZeroCurrentReference
            DefineCANBusIdentifier(CANBusValue.eValueType.ZeroCurrentReference, &H7452, &H2B, &H40, True, 1)

            'MaxCurrentReference
            DefineCANBusIdentifier(CANBusValue.eValueType.MaxCurrentReference, &H7454, &H2B, &H40, True, 1)

            'SensorType
            DefineCANBusIdentifier(CANBusValue.eValueType.SensorType, &H2110, &H2B, &H40, True, 1)


            '---------------------------------------------
            'Communication Parameter
            'Frequency
            DefineCANBusIdentifier(CANBusValue.eValueType.Frequency, &H1504, &H2B, &H40, True, 1)

            'Leakage current border
            DefineCANBusIdentifier(CANBusValue.eValueType.LeakageCurrentBorder, &H1505, &H2B, &H40, True, 1)

            DefineCANBusIdentifier(CANBusValue.eValueType.ControlMode, &H2120, &H2B, &H40, True, 1)

            DefineCANBusIdentifier(CANBusValue.eValueType.StoreParameters, &H1010, &H23, &H40, True, 1)

            DefineCANBusIdentifier(CANBusValue.eValueType.HeatingMode, &H2130, &H2B, &H40, True, 1)

            'Phase1Zones
            DefineCANBusIdentifier(CANBusValue.eValueType.Phase1Zones, &H1500, &H22, &H40, True, 1)

            'Phase2Zones
            DefineCANBusIdentifier(CANBusValue.eValueType.Phase2Zones, &H1501, &H22, &H40, True, 1)

            'Phase3Zones
            DefineCANBusIdentifier(CANBusValue.eValueType.Phase3Zones, &H1502, &H22, &H40, True, 1)

            '(Start Der Stromnessung)
            DefineCANBusIdentifier(CANBusValue.eValueType.StartCurrentMeasure, &H1507, &H2B, &H40, True, 1)

            '------------------------------
            DefineCANBusIdentifier(CANBusValue.eValueType.FirmwareVersion, &H100A, &H0, &H60, True, 1)
            DefineCANBusIdentifier(CANBusValue.eValueType.HardwareVersion, &H100A, &H0, &H60, True, 1)
            DefineCANBusIdentifier(CANBusValue.eValueType.BootLoaderVersion, &H100A, &H0, &H60, True, 1)
            'Diagnostic State Machine
            DefineCANBusIdentifier(CANBusValue.eValueType.DiagnosticStateMachine, &H1103, &H0, &H40, True, 10)

            ' Dips/Zustand des Schiebers
            DefineCANBusIdentifier(CANBusValue.eValueType.Dips, &H150C, &H0, &H40, True, 1)

            DefineCANBusIdentifier(CANBusValue.eValueType.DiagnosticStart, &H1508, &H2B, &H0, True, 1)

            'SinglePhaseOnly
            DefineCANBusIdentifier(CANBusValue.eValueType.SinglePhaseOnly, &H1503, &H2B, &H40, True, 1)

            ' Input/Output
            CreateZonesDriverValue("ErrorReset")
            ' Named driver values are created on every zone first and then given their identifier;
            ' HandleZoneStates and SetPhasesLeakandWatchdog look them up by these names.
            DefineCANBusIdentifier("ErrorReset", &H6610, &H2B, &H0, True, 1)


            CreateZonesDriverValue("ZoneMode")
            DefineCANBusIdentifier("ZoneMode", &H2421, &H2F, &H0, False, 1)

            CreateZonesDriverValue("Inputs")
            DefineCANBusIdentifier("Inputs", &H6000, &H2B, &H40, False, 1)

            CreateZonesDriverValue("Outputs")
            DefineCANBusIdentifier("Outputs", &H6200, &H2B, &H40, False, 1)

            '---------------------------------------------
            m_LinuxHardwareDriver = New NetworkPairing(ZoneCount)
            ' A failing driver start returns before m_InitDone is set and before the diagnostic
            ' array is sized.
            If m_LinuxHardwareDriver.Init() = False Then
                Return False
            End If

            ' With a slave configured, waits up to 201 polls of 100 ms (about 20 seconds) for the
            ' slave phase list in clsMain. If it never arrives, the exception thrown is caught
            ' below and Init returns False.
            If Not clsMain.SlaveIP = "" Then

                For nCount As Integer = 0 To 200
                    If clsMain.SlavePhases IsNot Nothing Then
                        Exit For
                    End If
                    System.Threading.Thread.Sleep(100)
                Next
                If clsMain.SlavePhases Is Nothing Then
                    Throw New Exception("No Phases")
                End If
                ' The merged list has ZoneCount entries and the local list is copied in first, so
                ' the local list must not be longer than ZoneCount.
                Dim MyPhases(0 To ZoneCount - 1) As Integer
                Phases.CopyTo(MyPhases, 0)

                For i As Integer = LBound(clsMain.SlavePhases) To UBound(clsMain.SlavePhases)
                    ' Slave phases replace the last entries of the local list, counted back from
                    ' its length, and are converted from 1-based to 0-based. With 32 local entries
                    ' and 16 slave entries, indices 16 to 31 become the slave phase minus 1.
                    MyPhases(Phases.Length() - clsMain.SlavePhases.Length + i) = clsMain.SlavePhases(i) - 1
                Next
                m_Phases = MyPhases
            Else
                m_Phases = Phases
            End If

            m_InitDone = True

        Catch ex As Exception
            m_InitDone = False
        End Try
        ' One entry per physical controller, each covering 16 zones: 32 zones give Ceiling(31/16)
        ' = 2 entries, 16 zones give 1, and fewer than 2 zones give an empty array.
        ' HandleDiagnosticStateMachine indexes it by controller list index divided by 4.
        ReDim m_DiagnosticPhysicalControlerState(0 To CInt(Math.Ceiling((ZoneCount - 1) / 16) - 1))

        Return m_InitDone

    End Function

    ''' <summary>
    ''' Always confirms, whatever the zone and flag.
    ''' </summary>
    Public Overrides Function isOperationModeSwitchConfirmed(ByVal Zone As DeviceZone, Optional ByVal ResetetFlagIfTrue As Boolean = False) As Boolean
        Return True
    End Function


#End Region


#Region " Inputs and Outputs "

    ''' <summary>
    ''' Maps each phase output to its GPIO bank and pin; contacts not listed are ignored.
    ''' SupportsOutputContact reports only phases 1 to 3, although phase 4 and single phase are
    ''' wired here too.
    ''' </summary>
    Public Overrides Sub SetOutputContact(Contact As eOutputContact, Status As Boolean)
        Select Case Contact

            Case eOutputContact.OutputPhase1
                '3.11
                m_LinuxHardwareDriver.SetIOValue(3, 11, Status)
            Case eOutputContact.OutputPhase3
                '1.13
                m_LinuxHardwareDriver.SetIOValue(1, 13, Status)
            Case eOutputContact.OutputPhase4
                '1.20
                m_LinuxHardwareDriver.SetIOValue(1, 20, Status)
            Case eOutputContact.OutputPhase2
                '1.18
                m_LinuxHardwareDriver.SetIOValue(1, 18, Status)
            Case eOutputContact.OutputSinglePhase
                '0.11
                m_LinuxHardwareDriver.SetIOValue(0, 11, Status)
        End Select
    End Sub

    ''' <summary>
    ''' Inputs 1, 3 and 4 are read inverted, so a low pin reads as True; the single-phase input is
    ''' returned as read. Input2Diag2 and InputDiagnostic always return False, and CheckOnlyChanges
    ''' is not used.
    ''' </summary>
    Public Overrides Function CheckInputContact(Contact As eInputContact, Optional CheckOnlyChanges As Boolean = False) As Boolean
        Dim ReturnValue As Boolean

        Select Case Contact
            Case eInputContact.Input1Diag1
                '3.2
                m_LinuxHardwareDriver.GetIOValue(3, 2, ReturnValue)
                Return Not ReturnValue
            Case eInputContact.Input2Diag2
                Return False
            Case eInputContact.Input4
                '1.14
                m_LinuxHardwareDriver.GetIOValue(1, 14, ReturnValue)
                Return Not ReturnValue
            Case eInputContact.Input3
                '1.12
                m_LinuxHardwareDriver.GetIOValue(1, 12, ReturnValue)
                Return Not ReturnValue
            Case eInputContact.InputDiagnostic
                Return False
            Case eInputContact.InputSinglePhase
                '0.10
                m_LinuxHardwareDriver.GetIOValue(0, 10, ReturnValue)
                Return ReturnValue
            Case Else
                Return False
        End Select
    End Function

    Public Overrides Function SupportsOutputContact(Contact As eOutputContact) As Boolean
        Select Case Contact
            Case eOutputContact.OutputPhase1, eOutputContact.OutputPhase2, eOutputContact.OutputPhase3
                Return True
            Case Else
                Return False
        End Select
    End Function

#End Region


    ''' <summary>
    ''' Every public value type except LeakageCurrent is supported.
    ''' </summary>
    Public Overrides Function SupportsPublicValueTyp(ValueType As CANBusValue.eValueType) As Boolean
        Select Case ValueType
            Case CANBusValue.eValueType.LineCurrent
                Return True
            Case CANBusValue.eValueType.LeakageCurrent
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Sends the 8-byte frame 01 00 00 00 00 00 00 00 with CAN ID 0 and stamps the time; SystemBeat
    ''' repeats it once more than three seconds have passed.
    ''' </summary>
    Private Sub SendWatchDogCmd()
        Dim WatchDogCmd As Byte() = {&H1, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
        Dim CanID As Integer = 0
        m_LinuxHardwareDriver.WriteTransmitData(CanID, WatchDogCmd)
        m_WatchDogSendTime = Now()
    End Sub


    ''' <summary>
    ''' One firmware-mode beat: it advances the update stage, drains every received frame, sends
    ''' queued version reads, and then sends at most one pending firmware telegram. Each version
    ''' stage waits until every controller in the list reports Read_HasValue. The bootloader stage
    ''' also drops controllers that did not answer, so the update continues with those that replied.
    ''' </summary>
    Private Sub SystemBeatFirmwareUpdate()
        Select Case m_FWUpdateStatus
            Case eFWUpdateStatus.FWUpgradeStarted
                For Each ctrl As DeviceController In MyBase.Controller
                    ctrl.BootloaderVersionValue.SendReadRequest()
                Next
                RaiseFirmwareUpdateProcessEvent("Reading Bootloader versions...", 0)
                m_FWUpdateStatus = eFWUpdateStatus.CheckBootloaderVersion
            Case eFWUpdateStatus.CheckBootloaderVersion
                Dim FoundOnlyReadyValues As Boolean = True
                For Each ctrl As DeviceController In MyBase.Controller
                    If ctrl.BootloaderVersionValue.ValueRequestState <> CANBusValue.eValueRequestState.Read_HasValue Then
                        FoundOnlyReadyValues = False
                    End If
                Next
                If Not FoundOnlyReadyValues Then
                    Dim controllerNosToRemove As New List(Of Integer)
                    For Each ctrl As DeviceController In MyBase.Controller
                        ' A bootloader read still outstanding with LastCANBusTranmitBefore above 8
                        ' removes that controller from MyBase.Controller. Removal is by controller
                        ' number after the scan, so the list is not changed while it is being
                        ' enumerated.
                        If ctrl.BootloaderVersionValue.LastCANBusTranmitBefore > 8 Then
                            controllerNosToRemove.Add(ctrl.No)
                        End If
                    Next
                    If controllerNosToRemove.Count > 0 Then
                        For Each remove As Integer In controllerNosToRemove
                            For i As Integer = 0 To MyBase.Controller.Count - 1
                                If MyBase.Controller.Item(i).No = remove Then
                                    MyBase.Controller.RemoveAt(i)
                                    Exit For
                                End If
                            Next
                        Next
                    End If
                Else
                    For Each ctrl As DeviceController In MyBase.Controller
                        ctrl.SoftwareVersionValue.SendReadRequest()
                    Next
                    RaiseFirmwareUpdateProcessEvent("Reading Software versions...", 0)
                    m_FWUpdateStatus = eFWUpdateStatus.CheckSoftwareVersion
                End If
            Case eFWUpdateStatus.CheckSoftwareVersion
                Dim FoundOnlyReadyValues As Boolean = True
                For Each ctrl As DeviceController In MyBase.Controller
                    If ctrl.SoftwareVersionValue.ValueRequestState <> CANBusValue.eValueRequestState.Read_HasValue Then
                        FoundOnlyReadyValues = False
                    End If
                Next
                If FoundOnlyReadyValues Then
                    For Each ctrl As DeviceController In MyBase.Controller
                        ctrl.HardwareVersionValue.SendReadRequest()
                    Next
                    RaiseFirmwareUpdateProcessEvent("Reading Hardware versions...", 0)
                    m_FWUpdateStatus = eFWUpdateStatus.CheckHardwareVersion
                End If
            Case eFWUpdateStatus.CheckHardwareVersion
                Dim FoundOnlyReadyValues As Boolean = True
                For Each ctrl As DeviceController In MyBase.Controller
                    If ctrl.HardwareVersionValue.ValueRequestState <> CANBusValue.eValueRequestState.Read_HasValue Then
                        FoundOnlyReadyValues = False
                    End If
                Next
                If FoundOnlyReadyValues Then
                    RaiseFirmwareUpdateInfoEvent("Controller amount: " & MyBase.Controller.Count.ToString)
                    RaiseFirmwareUpdateInfoEvent("Version Info")
                    RaiseFirmwareUpdateInfoEvent("Ctrl-No".PadRight(25, " "c) & "Firmware".PadRight(25, " "c) & "Hardware".PadRight(25, " "c) & "Bootloader".PadRight(25, " "c))
                    For Each ctrl As DeviceController In MyBase.Controller
                        RaiseFirmwareUpdateInfoEvent(ctrl.No.ToString.PadRight(25, " "c) & ctrl.BootloaderVersionValue.VersionsString(True).PadRight(25, " "c) & ctrl.HardwareVersionValue.VersionsString(True).PadRight(25, " "c) & ctrl.SoftwareVersionValue.VersionsString(True).PadRight(20, " "c))
                    Next
                    For Each ctrl As DeviceController In MyBase.Controller
                        ' The upper-cased software version text decides which controllers are
                        ' flashed and awaited; the mask index is controller number minus one, as
                        ' in the acknowledgement arrays.
                        If InStr(1, ctrl.SoftwareVersionValue.VersionsString(True).ToUpper, "TR16") <> 0 Then
                            m_FirmloadRxdMask(ctrl.No - 1) = 1
                        End If
                    Next

                    RaiseFirmwareUpdateProcessEvent("Press START Update...", 0)
                    m_FWUpdateStatus = eFWUpdateStatus.ReadyStartUpdate
                End If


            Case eFWUpdateStatus.ReadyStartUpdate
                'wartet


            Case eFWUpdateStatus.StartedUpdate
                ' A missing file, a bad checksum or an unknown record type ends in
                ' ProgmFlashError, which has no further action here.
                If ReadFirmwareBytesHexFile(m_TR16HexFile) Then
                    m_FWDownLoadStep = 0
                    m_CounterDataTelegram = 0
                    m_CounterRows = 0
                    m_BlockFirmLoad = 0
                    RaiseFirmwareUpdateInfoEvent("Download firmware to TR16...")
                    m_FWUpdateStatus = eFWUpdateStatus.ProgmFlash
                Else
                    m_FWUpdateStatus = eFWUpdateStatus.ProgmFlashError
                End If
            Case eFWUpdateStatus.ProgmFlash
                ' FirmwareDownload runs once per beat; after the last block it reaches step 4, and
                ' the status then stays at DownloadDone.
                FirmwareDownload()
                If m_FWDownLoadStep = 4 Then
                    m_FWUpdateStatus = eFWUpdateStatus.DownloadDone
                End If

            Case eFWUpdateStatus.ProgmFlashError

            Case eFWUpdateStatus.DownloadDone

        End Select

        Dim CE As New CanEvent

        ' Each frame ID is split into a function code from bits 7-10 and a node number from bits
        ' 0-6: ID &H58B gives &H580 / &H80 = 11 and node 11.
        Do While m_LinuxHardwareDriver.ReadEventData(CE)
            Dim ValueType As Short = (CE.id And &H780) / &H80
            Dim ControllerNumber As Short = CE.id And &H7F
            If m_FWUpdateStatus = eFWUpdateStatus.ProgmFlash Then
                ' During flashing, function code 9 carries a controller's acknowledgement with
                ' segment, offset and check value, each little-endian, and the controller's wait
                ' flag is cleared.
                If ValueType = 9 Then
                    m_SegmentRxD(ControllerNumber - 1) =
                        CUShort(CInt(CE.data(1)) << 8)
                    m_SegmentRxD(ControllerNumber - 1) += CE.data(0)
                    m_OffsetRxD(ControllerNumber - 1) =
                        CUShort(CInt(CE.data(3)) << 8)
                    m_OffsetRxD(ControllerNumber - 1) += CE.data(2)
                    m_BccRxD(ControllerNumber - 1) = CUShort(CInt(CE.data(5)) << 8)
                    m_BccRxD(ControllerNumber - 1) += CE.data(4)
                    m_FirmloadRxdFlag(ControllerNumber - 1) = 0
                End If
            End If
            ' Function code 11 with first byte 0 is routed as a version reply according to the
            ' current stage. In firmware mode the node number is used as the controller number
            ' directly, without the offset of 6 used on the normal path.
            If ValueType = 11 Then
                If CE.data(0) = 0 Then
                    For Each ctrl As DeviceController In MyBase.Controller
                        If ControllerNumber = ctrl.No Then
                            Select Case m_FWUpdateStatus
                                Case eFWUpdateStatus.CheckBootloaderVersion
                                    ctrl.BootloaderVersionValue.ConfirmRead(CE.data)
                                Case eFWUpdateStatus.CheckSoftwareVersion
                                    ctrl.SoftwareVersionValue.ConfirmRead(CE.data)
                                Case eFWUpdateStatus.CheckHardwareVersion
                                    ctrl.HardwareVersionValue.ConfirmRead(CE.data)
                            End Select
                        End If
                    Next
                End If
            End If
        Loop

        ' Version reads are addressed to &H600 plus the controller number, without the +6 that
        ' HandleCANSend adds.
        For Each ctrl As DeviceController In MyBase.Controller
            With ctrl.SoftwareVersionValue
                If .ValueRequestState = CANBusValue.eValueRequestState.Read_DataAvailible Then
                    Dim readCmd() As Byte = .GetReadCmd
                    Dim CanID As Integer = &H600 + ctrl.No
                    m_LinuxHardwareDriver.WriteTransmitData(CanID, readCmd)
                    .ValueRequestState = CANBusValue.eValueRequestState.WriteRequest_Send
                End If
            End With
            With ctrl.HardwareVersionValue
                If .ValueRequestState = CANBusValue.eValueRequestState.Read_DataAvailible Then
                    Dim readCmd() As Byte = .GetReadCmd
                    Dim CanID As Integer = &H600 + ctrl.No
                    m_LinuxHardwareDriver.WriteTransmitData(CanID, readCmd)
                    .ValueRequestState = CANBusValue.eValueRequestState.WriteRequest_Send
                End If
            End With
            With ctrl.BootloaderVersionValue
                If .ValueRequestState = CANBusValue.eValueRequestState.Read_DataAvailible Then
                    Dim readCmd() As Byte = .GetReadCmd
                    Dim CanID As Integer = &H600 + ctrl.No
                    m_LinuxHardwareDriver.WriteTransmitData(CanID, readCmd)
                    .ValueRequestState = CANBusValue.eValueRequestState.WriteRequest_Send
                End If
            End With
        Next

        ' The ID comes from the flag: 1 gives &H30, &H11 gives &H40 and &H12 gives &H41. The flag
        ' is cleared even when the status has left ProgmFlash, so a telegram still pending then is
        ' dropped.
        If m_FirmLoadTxDflag <> 0 Then
            If m_FWUpdateStatus = eFWUpdateStatus.ProgmFlash Then
                Dim CanID As Integer = &H30 + m_FirmLoadTxDflag - 1
                m_LinuxHardwareDriver.WriteTransmitData(CanID, m_FimLoadString)
            End If
            m_FirmLoadTxDflag = 0
        End If
    End Sub
    ''' <summary>
    ''' Periodic entry point. Before Init nothing happens, and in firmware mode only
    ''' SystemBeatFirmwareUpdate runs. The first normal beat queues error resets, phase masks and
    ''' the leak border through SetPhasesLeakandWatchdog and stops there. Later beats refresh the
    ''' watchdog and then run versions, diagnostics, zone modes, receive and send in that order, so
    ''' writes queued by the earlier steps leave in the same beat.
    ''' </summary>
    Public Overrides Sub SystemBeat(ByVal ZonesOn As Boolean)
        If m_InitDone = False Then Exit Sub
        If m_FWUpdateStatus <> eFWUpdateStatus.No_Update_Running Then
            SystemBeatFirmwareUpdate()
            Exit Sub
        End If

        Try
            ' Nothing compares equal to Date.MinValue, the field's default, so this holds only
            ' until the first watchdog has been sent.
            If m_WatchDogSendTime = Nothing Then
                SetPhasesLeakandWatchdog()
                Exit Sub
            ElseIf Math.Abs(DateDiff(DateInterval.Second, Now, m_WatchDogSendTime)) > 3 Then
                SendWatchDogCmd()
            End If

            HandleVersionStateMachine()

            ' Runs once SupportsHardwareDiagnostic has been decided, which needs the version reads
            ' finished; NotAvailible still enters it, and it then forces normal operation.
            If SupportsHardwareDiagnostic <> eHardwareDiagnosticAvailible.NotDefined Then HandleDiagnosticStateMachine()

            HandleZoneStates()
            HandleCANRecieve()

            HandleCANSend()

        Catch oEx As OverflowException

            ' An overflow skips the rest of the beat, including HandleCANSend, so overflows on
            ' consecutive beats accumulate.
            m_ErrorCount += 1
            If m_ErrorCount > 10 Then
                Throw New OverflowException("Overflow 10 times: " & oEx.StackTrace)
            End If

        Catch ex As Exception
            ' Other exceptions are rethrown as a plain Exception whose message carries the
            ' original text and stack trace.
            Throw New Exception(ex.ToString() & " (" & ex.StackTrace & ")")
        End Try
    End Sub


    ''' <summary>
    ''' Polls the diagnostic state of each physical controller (list entries 0, 4, 8, ...) and
    ''' records it per physical controller, together with the lowest and highest state. It acts on
    ''' m_DiagnosticStateMachine only when no controller is in a transitional state (1, 2, 3 or 5)
    ''' and three seconds have passed since the last DiagnosticStart write. It then writes
    ''' DiagnosticStart to the controllers that have to move. The Step 4 loops assume one state
    ''' entry per group of four controllers, as sized in Init.
    ''' </summary>
    Private Sub HandleDiagnosticStateMachine()

        ' Without hardware diagnostics, the requested mode is forced to normal operation on every
        ' call, whatever was requested.
        If SupportsHardwareDiagnostic = eHardwareDiagnosticAvailible.NotAvailible Then
            m_DiagnosticStateMachine = eDiagnosticStateMachine.diagNormalOperation
        End If

        Dim Debug As Boolean = False

        ' One physical controller per four list entries, rounded up: 10 controllers give 3.
        Dim iPhyscount As Integer =
         Math.Ceiling(Controller.Count / 4)

        m_LowestPhysicalControllerDiagnosticState = CInt(Controller.Item(0).DiagnosticStateMachine.Value(False))
        Dim HaveToStateChange As Boolean = False

        For i As Integer = 0 To iPhyscount - 1
            If Debug Then Console.Write(Environment.TickCount & " PhyCtrl: " & i & ":")
            With Controller.Item(i * 4)
                If .DiagnosticStateMachine.ValueRequestState = CANBusValue.eValueRequestState.Read_HasValue Then
                    .DiagnosticStateMachine.Value(True)
                End If

                ' A value with no request pending (Void) gets a new read, so every pass keeps the
                ' controller's state being refreshed.
                If .DiagnosticStateMachine.ValueRequestState = CANBusValue.eValueRequestState.Void Then
                    .DiagnosticStateMachine.SendReadRequest()
                End If

                Dim ActualValue As Double =
                    .DiagnosticStateMachine.Value(False)

                ' These states mean a controller is still moving between steps; any one of them
                ' blocks all actions in this pass.
                If ActualValue = eDiagnosticControllerState.DiagnosticLeakDetectionRunning OrElse ActualValue = eDiagnosticControllerState.ReadyForDiagnostic OrElse ActualValue = eDiagnosticControllerState.DiagnosticRunning OrElse ActualValue = eDiagnosticControllerState.NormalLeakDetectionRunning Then
                    HaveToStateChange = True
                End If


                If Debug Then Console.Write(" " & .DiagnosticStateMachine.Value(False))

                m_DiagnosticPhysicalControlerState(i) = CType(.DiagnosticStateMachine.Value(False), eDiagnosticControllerState)
                m_LowestPhysicalControllerDiagnosticState = CType(Math.Min(CInt(m_LowestPhysicalControllerDiagnosticState), CInt(m_DiagnosticPhysicalControlerState(i))),
                                                                  eDiagnosticControllerState)
                m_HighestPhysicalControllerDiagnosticState = CType(Math.Max(CInt(m_HighestPhysicalControllerDiagnosticState), CInt(m_DiagnosticPhysicalControlerState(i))),
                                                                  eDiagnosticControllerState)
            End With
            If Debug Then Console.Write(vbTab)
        Next
        If Debug Then Console.WriteLine("")

        'Wenn sich das System in "ruhigem" status befindet können die änderungen durchgeführt werden

        If HaveToStateChange = False AndAlso m_LastDiagnosticAction.AddSeconds(3) <= Date.Now Then

            ' Ten seconds without an action also forgets which controller was started last, so
            ' step-by-step starting may send to it again.
            If m_LastDiagnosticAction.AddSeconds(10) < Date.Now Then
                m_CurrentPhysicalDiagnosticController = -1
            End If

            m_DiagnosticZonesReadyForNormalOperation = Array.TrueForAll(m_DiagnosticPhysicalControlerState, Function(x) x = eDiagnosticControllerState.NormalOperationMode)
            Select Case m_DiagnosticStateMachine
                ' These modes are waiting states, so nothing is written.
                Case eDiagnosticStateMachine.diagLeakDedectionRunning, eDiagnosticStateMachine.diagRunDiagnostic

                Case eDiagnosticStateMachine.diagDiagnosticRunning

                    ' Reached only through the DiagnosticStateMachine property. First priority:
                    ' every physical controller still in NormalOperationMode gets DiagnosticStart
                    ' 1.
                    If Array.IndexOf(m_DiagnosticPhysicalControlerState, eDiagnosticControllerState.NormalOperationMode) >= 0 Then
                        'Es gibt noch Physs im Normalen Betrieb
                        'also auf Normal Umstellen
                        For iCtrl As Integer = 0 To Controller.Count - 1 Step 4
                            With Controller.Item(iCtrl)
                                Select Case m_DiagnosticPhysicalControlerState(iCtrl \ 4)
                                    Case eDiagnosticControllerState.NormalOperationMode
                                        .DiagnosticStart.SendWriteRequest(1)
                                        m_LastDiagnosticAction = Now
                                    Case Else
                                        'ctrl wird uebersprungen
                                End Select
                            End With
                        Next
                        m_CurrentPhysicalDiagnosticController = -1

                    ElseIf Array.TrueForAll(m_DiagnosticPhysicalControlerState, Function(x) x = eDiagnosticControllerState.DiagnosticDone) Then
                        'Es gibt keine Physs im Normalen Betrieb mehr aber es gibt welche die auf DiagnosticDone sind --> reaktivieren
                        For iCtrl As Integer = 0 To Controller.Count - 1 Step 4
                            With Controller.Item(iCtrl)
                                Select Case m_DiagnosticPhysicalControlerState(iCtrl \ 4)
                                    Case eDiagnosticControllerState.ReadyForDiagnostic, eDiagnosticControllerState.DiagnosticDone
                                        .DiagnosticStart.SendWriteRequest(1)
                                        m_LastDiagnosticAction = Now
                                    Case Else
                                        'ctrl wird uebersprungen
                                End Select
                            End With
                        Next
                        m_CurrentPhysicalDiagnosticController = -1
                    ElseIf Array.TrueForAll(m_DiagnosticPhysicalControlerState, Function(x) x = eDiagnosticControllerState.StartDiagnosticLeakDetection Or x = eDiagnosticControllerState.DiagnosticDone) Then
                        'Führt die Diagnostik komplett aus und mach sie zurück auf start
                        For iCtrl As Integer = 0 To Controller.Count - 1 Step 4
                            With Controller.Item(iCtrl)
                                Select Case m_DiagnosticPhysicalControlerState(iCtrl \ 4)
                                    Case eDiagnosticControllerState.StartDiagnosticLeakDetection
                                        ' Physical controllers are started one at a time: the
                                        ' first one still in the start state gets DiagnosticStart
                                        ' 1 and the pass ends. If that controller is the one
                                        ' started last, the pass ends without resending until it
                                        ' moves or ten quiet seconds clear
                                        ' m_CurrentPhysicalDiagnosticController.
                                        If m_CurrentPhysicalDiagnosticController = iCtrl Then
                                            'es gibt schon einen aktiven aktion in diesem ctrl
                                            Exit Sub
                                        End If
                                        'switch to run
                                        .DiagnosticStart.SendWriteRequest(1)
                                        m_CurrentPhysicalDiagnosticController = iCtrl
                                        m_LastDiagnosticAction = Now
                                        Exit Sub
                                    Case Else
                                        'ctrl wird uebersprungen
                                End Select
                            End With
                        Next
                    End If
                ' A requested start of leak detection or diagnostics. Once every physical
                ' controller reports StartDiagnosticLeakDetection, the mode moves to its running
                ' counterpart. Until then, each controller in another state gets DiagnosticStart
                ' 1, at most every three seconds.
                Case eDiagnosticStateMachine.diagStartLeakDedection, eDiagnosticStateMachine.diagStartDiagnostic

                    If Array.TrueForAll(m_DiagnosticPhysicalControlerState, Function(x) x = eDiagnosticControllerState.StartDiagnosticLeakDetection) Then
                        If m_DiagnosticStateMachine = eDiagnosticStateMachine.diagStartDiagnostic Then
                            m_DiagnosticStateMachine = eDiagnosticStateMachine.diagRunDiagnostic
                        End If
                        If m_DiagnosticStateMachine = eDiagnosticStateMachine.diagStartLeakDedection Then
                            m_DiagnosticStateMachine = eDiagnosticStateMachine.diagLeakDedectionRunning
                        End If
                    Else
                        'Switches the Normal Operated TRM to Startzustand && reset-able TRM to Startzustand
                        For iCtrl As Integer = 0 To Controller.Count - 1 Step 4
                            With Controller.Item(iCtrl)
                                Select Case m_DiagnosticPhysicalControlerState(iCtrl \ 4)
                                    Case eDiagnosticControllerState.StartDiagnosticLeakDetection
                                        'nichts machen
                                    Case Else
                                        'switch to zero
                                        .DiagnosticStart.SendWriteRequest(1)
                                        m_LastDiagnosticAction = Now
                                End Select
                            End With
                        Next
                    End If
                ' Normal operation: controllers in the start state or in DiagnosticDone get
                ' DiagnosticStart 2, and the others are left alone.
                Case eDiagnosticStateMachine.diagNormalOperation
                    For iCtrl As Integer = 0 To Controller.Count - 1 Step 4
                        With Controller.Item(iCtrl)
                            Select Case m_DiagnosticPhysicalControlerState(iCtrl \ 4)
                                Case eDiagnosticControllerState.StartDiagnosticLeakDetection, eDiagnosticControllerState.DiagnosticDone
                                    .DiagnosticStart.SendWriteRequest(2)
                                    m_LastDiagnosticAction = Now
                                Case Else
                                    'ctrl wird uebersprungen
                            End Select
                        End With
                    Next

            End Select

        End If
    End Sub

    ''' <summary>
    ''' Flushes queued requests in four passes: zone writes, controller writes of the listed types,
    ''' zone reads, then controller reads of the listed types. Within one beat, writes therefore
    ''' leave before reads. Each request is sent once and marked WriteRequest_Send, and zones above
    ''' clsMain.DeviceZoneCount are skipped. Request IDs are &amp;H600 plus controller number plus
    ''' 6, with a zone addressed through its parent controller. A completed pass lowers the overflow
    ''' count by one.
    ''' </summary>
    Private Sub HandleCANSend()

        For Each Zone As DeviceZone In MyBase.Zones
            If Zone.No <= clsMain.DeviceZoneCount Then
                For Each Value As CANBusValue In Zone.Values
                    ' Zone values marked IgnoreWriteTOCANBus keep their write queued here, because
                    ' their state is not changed.
                    If Value.ValueRequestState = CANBusValue.eValueRequestState.Write_DataAvailible And False = Value.IgnoreWriteTOCANBus Then
                        Dim writeCmd() As Byte = Value.GetWriteCmd
                        Dim CanID As Integer = &H600 + Zone.Parent.No + 6
                        m_LinuxHardwareDriver.WriteTransmitData(CanID, writeCmd)
                        Value.ValueRequestState = CANBusValue.eValueRequestState.WriteRequest_Send
                    End If

                Next
            End If
        Next

        For Each ctrl As DeviceController In MyBase.Controller
            With ctrl
                For Each Value As CANBusValue In .Values

                    Select Case Value.ValueTyp
                        ' Only these controller value types are written; a queued write on any
                        ' other controller value is left as it is.
                        Case CANBusValue.eValueType.Frequency, CANBusValue.eValueType.Phase1Zones, CANBusValue.eValueType.Phase2Zones, CANBusValue.eValueType.Phase3Zones,
                             CANBusValue.eValueType.LeakageCurrentBorder, CANBusValue.eValueType.StartCurrentMeasure, CANBusValue.eValueType.DiagnosticStart, CANBusValue.eValueType.SinglePhaseOnly
                            If Value.ValueRequestState = CANBusValue.eValueRequestState.Write_DataAvailible Then
                                Dim writeCmd() As Byte = Value.GetWriteCmd
                                Dim CanID As Integer = &H600 + ctrl.No + 6
                                m_LinuxHardwareDriver.WriteTransmitData(CanID, writeCmd)
                                Value.ValueRequestState = CANBusValue.eValueRequestState.WriteRequest_Send
                            End If
                    End Select

                Next
            End With
        Next

        For Each Zone As DeviceZone In MyBase.Zones
            If Zone.No <= clsMain.DeviceZoneCount Then
                For Each Value As CANBusValue In Zone.Values
                    If Value.ValueRequestState = CANBusValue.eValueRequestState.Read_DataAvailible Then
                        Dim readCmd() As Byte = Value.GetReadCmd
                        Dim CanID As Integer = &H600 + Zone.Parent.No + 6
                        m_LinuxHardwareDriver.WriteTransmitData(CanID, readCmd)
                        Value.ValueRequestState = CANBusValue.eValueRequestState.WriteRequest_Send
                    End If

                Next
            End If
        Next

        For Each ctrl As DeviceController In MyBase.Controller
            With ctrl
                For Each Value As CANBusValue In .Values

                    Select Case Value.ValueTyp
                        ' Only these controller value types are read here; other controller reads
                        ' stay queued.
                        Case CANBusValue.eValueType.HardwareVersion, CANBusValue.eValueType.FirmwareVersion, CANBusValue.eValueType.BootLoaderVersion,
                             CANBusValue.eValueType.DiagnosticStateMachine, CANBusValue.eValueType.Dips
                            If Value.ValueRequestState = CANBusValue.eValueRequestState.Read_DataAvailible Then
                                Dim readCmd() As Byte = Value.GetReadCmd
                                Dim CanID As Integer = &H600 + ctrl.No + 6
                                m_LinuxHardwareDriver.WriteTransmitData(CanID, readCmd)
                                Value.ValueRequestState = CANBusValue.eValueRequestState.WriteRequest_Send
                            End If
                    End Select

                Next
            End With
        Next

        m_ErrorCount -= 1
        If m_ErrorCount < 0 Then m_ErrorCount = 0

    End Sub

#Region " HandleCANRecieve "
    ''' <summary>
    ''' Drains every received frame. Node numbers below 7 are ignored; larger ones lose 6 to give
    ''' the controller number used at creation, and 5, 6, 11 and 12 after that step go to
    ''' SpecialDebugValues. Function codes 3, 5, 7 and 9 carry four 16-bit little-endian values, one
    ''' per zone of the controller. Code 11 replies confirm version reads, writes (first byte
    ''' &amp;H60) and reads (first byte &amp;H4B). Any exception is printed and ends the drain for
    ''' this beat.
    ''' </summary>
    Private Sub HandleCANRecieve()
        Try

            Dim ce = New CanEvent

            Do While m_LinuxHardwareDriver.ReadEventData(ce)
                ' Object number of a reply, from data bytes 1 and 2 with the low byte first: 04 15
                ' gives &H1504, the frequency object.
                Dim DataValue = ce.data(1) + ce.data(2) * 256
                Dim ValueType As Short = (ce.id And &H780) / &H80
                Dim ControllerNumber As Short = ce.id And &H7F


                'Themperatur und Status Zustand
                Dim isSendKart As Boolean = ControllerNumber < 7
                Dim singelvaluDouble As Double =
                    0
                Dim zoneOffset As Integer =
                    0
                ' Replies come from node numbers offset by 6, so node 7 is controller 1 and node
                ' 13 is controller 7.
                zoneOffset = -6

                Dim isParticipation As Boolean = False
                ' Everything below runs only for nodes 7 and up.
                If Not isSendKart = True Then
                    ControllerNumber += zoneOffset
                    If ControllerNumber > 12 Then
                        Console.WriteLine("CtrlNo to big! " & ControllerNumber)
                    End If

                    ' After the offset, these numbers are not zone controllers; their frames only
                    ' feed the debug display.
                    If ControllerNumber = 5 Or ControllerNumber = 6 Or ControllerNumber = 11 Or ControllerNumber = 12 Then
                        SpecialDebugValues(ce, ControllerNumber)
                        Continue Do
                    End If
                    If ShouldIgnoreController(ControllerNumber, ce.dataSource) Then
                        Continue Do
                    End If

                    ' First zone index of the controller, skipping the number gap: controller 1
                    ' starts at 0, controller 4 at 12, and controller 7 at 24 - 8 = 16, matching
                    ' the zones 17 to 20 that Init gave it. Frames for controllers beyond the
                    ' configured zones are dropped.
                    Dim zoneStart As Integer = (ControllerNumber - 1) * 4
                    If zoneStart >= 16 Then
                        zoneStart -= 8
                    End If
                    If zoneStart >= clsMain.DeviceZoneCount Then Continue Do

                    ' From here ControllerNumber is the 1-based list position, so 7 becomes 5, the
                    ' fifth controller created.
                    If ControllerNumber > 4 Then ControllerNumber -= 2
                    If (ce.id >= &H181 And ce.id <= &H1FF) Then
                        isParticipation = True
                    ElseIf (ce.id >= &H281 And ce.id <= &H2FF) Then
                        isParticipation = True
                    ElseIf (ce.id >= &H381 And ce.id <= &H3FF) Then
                        isParticipation = True
                    ElseIf (ce.id >= &H481 And ce.id <= &H4FF) Then
                        isParticipation = True
                    ElseIf (ce.id >= &H581 And ce.id <= &H5FF) Then
                        isParticipation = False
                    ElseIf (ce.id >= &H681 And ce.id <= &H6FF) Then
                        isParticipation = False
                    End If

                    ' isSendKart is always False at this point, so this selects every function
                    ' code other than 11; codes not handled below are dropped by the Continue Do.
                    If Not ValueType = 11 And Not isSendKart Then
                        Select Case ValueType
                            ' Rate level: the unsigned value divided by 10, passed on as an
                            ' Integer.
                            Case 3 'Frequency
                                For i As Integer = 0 To 3
                                    Dim zoneNo As Integer = zoneStart + i
                                    Dim actZone As DeviceZone =
                                        Zones.GetZoneByNo(zoneNo + 1)
                                    Select Case i
                                        Case 0
                                            singelvaluDouble =
                                                (ce.data(1) * 256 + ce.data(0)) / 10
                                        Case 1
                                            singelvaluDouble =
                                                (ce.data(3) * 256 + ce.data(2)) / 10
                                        Case 2
                                            singelvaluDouble =
                                                (ce.data(5) * 256 + ce.data(4)) / 10
                                        Case 3
                                            singelvaluDouble =
                                                (ce.data(7) * 256 + ce.data(6)) / 10
                                    End Select

                                    UpdateZoneRuntimeValueRateLevel(actZone, CInt(singelvaluDouble))

                                Next
                            ' Stores the status word per zone, unsigned, then maps each error flag
                            ' bit to a zone error; note that the zeSensorSwitch bit sets
                            ' zeTooHighLeakCurrent.
                            Case 5 'Status
                                For i As Integer = 0 To 3
                                    Dim zoneNo As Integer = zoneStart + i
                                    Dim actZone As DeviceZone =
                                        Zones.GetZoneByNo(zoneNo + 1)
                                    Select Case i
                                        Case 0
                                            singelvaluDouble =
                                                ce.data(1) * 256 + ce.data(0)
                                        Case 1
                                            singelvaluDouble =
                                                ce.data(3) * 256 + ce.data(2)
                                        Case 2
                                            singelvaluDouble =
                                                ce.data(5) * 256 + ce.data(4)
                                        Case 3
                                            singelvaluDouble =
                                                ce.data(7) * 256 + ce.data(6)
                                    End Select


                                    UpdateZoneRuntimeValueStatusWort2(actZone, CInt(singelvaluDouble))
                                    UpdateSetZoneError(actZone, DeviceZone.eZoneError.zeHeatingElementError, CheckZoneError(actZone, eTRMZoneErrorFlag.zeTRIAC))
                                    UpdateSetZoneError(actZone, DeviceZone.eZoneError.zeSensorError, CheckZoneError(actZone, eTRMZoneErrorFlag.zeSensorBreak))
                                    UpdateSetZoneError(actZone, DeviceZone.eZoneError.zeDeviceError, CheckZoneError(actZone, eTRMZoneErrorFlag.zeWatchDogFailed))
                                    UpdateSetZoneError(actZone, DeviceZone.eZoneError.zeTooHighLeakCurrent, CheckZoneError(actZone, eTRMZoneErrorFlag.zeSensorSwitch))
                                    UpdateSetZoneError(actZone, DeviceZone.eZoneError.zeCableBreak, CheckZoneError(actZone, eTRMZoneErrorFlag.zeCableBreak))
                                    UpdateSetZoneError(actZone, DeviceZone.eZoneError.zePhaseError, CheckZoneError(actZone, eTRMZoneErrorFlag.zePhaseError))
                                    UpdateSetZoneError(actZone, DeviceZone.eZoneError.zeKTYError, CheckZoneError(actZone, eTRMZoneErrorFlag.zeKTY))

                                Next
                            Case 7
                                'Temperatur1
                                For i As Integer = 0 To 3
                                    Dim zoneNo As Integer = zoneStart + i
                                    Dim actZone As DeviceZone =
                                        Zones.GetZoneByNo(zoneNo + 1)
                                    Select Case i
                                        Case 0
                                            ' Signed 16-bit temperature in tenths. The high byte
                                            ' is shifted as a Short, so bytes F6 FF give -256 +
                                            ' 246 = -10, which is -1.0.
                                            singelvaluDouble =
                                                (CShort(ce.data(1)) << 8) + ce.data(0)
                                            singelvaluDouble /= 10
                                        Case 1
                                            singelvaluDouble =
                                                (CShort(ce.data(3)) << 8) + ce.data(2)
                                            singelvaluDouble /= 10
                                        Case 2
                                            singelvaluDouble =
                                                (CShort(ce.data(5)) << 8) + ce.data(4)
                                            singelvaluDouble /= 10
                                        Case 3
                                            singelvaluDouble =
                                                (CShort(ce.data(7)) << 8) + ce.data(6)
                                            singelvaluDouble /= 10
                                    End Select


                                    UpdateZoneRuntimeValueTemperatur(actZone, singelvaluDouble)

                                    ' A temperature at or above the sensor limit counts as a short
                                    ' circuit, and one below -1 as an open circuit.
                                    If actZone.TempActual >= MaxSensorTemp(SensorType) Then
                                        UpdateZoneRuntimeValueSensorState(actZone, DeviceZone.eSensorState.ShortCircuit)
                                    ElseIf actZone.TempActual < -1 Then
                                        UpdateZoneRuntimeValueSensorState(actZone, DeviceZone.eSensorState.OpenCircuit)
                                    Else
                                        UpdateZoneRuntimeValueSensorState(actZone, DeviceZone.eSensorState.Normal)
                                    End If

                                Next
                            ' Current per zone in hundredths, unsigned: bytes 2C 01 give 300,
                            ' stored as 3.00.
                            Case 9
                                For i As Integer = 0 To 3

                                    Dim zoneNo As Integer = zoneStart + i
                                    Dim actZone As DeviceZone =
                                        Zones.GetZoneByNo(zoneNo + 1)
                                    Select Case i
                                        Case 0
                                            singelvaluDouble =
                                                (ce.data(1) * 256 + ce.data(0)) / 100
                                        Case 1
                                            singelvaluDouble =
                                                (ce.data(3) * 256 + ce.data(2)) / 100
                                        Case 2
                                            singelvaluDouble =
                                                (ce.data(5) * 256 + ce.data(4)) / 100
                                        Case 3
                                            singelvaluDouble =
                                                (ce.data(7) * 256 + ce.data(6)) / 100
                                    End Select

                                    UpdateZoneRuntimeValueCurrent(actZone, singelvaluDouble)

                                Next
                        End Select
                        Continue Do
                    End If


                    ' Version reply: the controller is found by comparing with its number mapped
                    ' the same way (numbers above 4 minus 2), and the reply is routed by
                    ' m_VersionReadStatus. The decoded text is only logged.
                    If ce.data(0) = 0 Then
                        For Each ctrl As DeviceController In MyBase.Controller
                            If ControllerNumber = IIf(ctrl.No > 4, ctrl.No - 2, ctrl.No) Then
                                Dim textToConfirm As String = "EMPTY"
                                Try
                                    textToConfirm = Encoding.UTF8.GetString(ce.data).Trim(ControlChars.NullChar)
                                Catch ex As Exception
                                End Try
                                Console.WriteLine("Confirm Read Version con:" & ctrl.No & "  " & m_VersionReadStatus.ToString() & "  " & textToConfirm)
                                Select Case m_VersionReadStatus
                                    Case eVersionReadStatus.ReadBootLoaderVersion
                                        ctrl.BootloaderVersionValue.ConfirmRead(ce.data)
                                    Case eVersionReadStatus.ReadSoftwareVersion
                                        ctrl.SoftwareVersionValue.ConfirmRead(ce.data)
                                    Case eVersionReadStatus.ReadHardwareVersion
                                        ctrl.HardwareVersionValue.ConfirmRead(ce.data)
                                End Select
                            End If
                        Next
                        Continue Do
                    End If
                    ' Write acknowledgements for controller-level objects, addressed by list
                    ' position.
                    If ce.data(0) = &H60 And DataValue = &H1504 Then
                        'write Frequency
                        MyBase.Controller.Item(ControllerNumber - 1).FrequencyValue.ConfirmWrite()
                    End If
                    If ce.data(0) = &H60 And DataValue = &H1500 Then
                        'write Phase1Zones
                        MyBase.Controller.Item(ControllerNumber - 1).Phase1ZonesValue.ConfirmWrite()
                    End If
                    If ce.data(0) = &H60 And DataValue = &H1501 Then
                        'write Phase2Zones
                        MyBase.Controller.Item(ControllerNumber - 1).Phase2ZonesValue.ConfirmWrite()
                    End If
                    If ce.data(0) = &H60 And DataValue = &H1502 Then
                        'write Phase3Zones
                        MyBase.Controller.Item(ControllerNumber - 1).Phase3ZonesValue.ConfirmWrite()
                    End If
                    If ce.data(0) = &H60 And DataValue = &H1505 Then
                        'write LeakageCurrent
                        MyBase.Controller.Item(ControllerNumber - 1).LeakageCurrentValue.ConfirmWrite()
                    End If
                    If ce.data(0) = &H60 And DataValue = &H1507 Then
                        'write StartCurrentmeasurement
                        MyBase.Controller.Item(ControllerNumber - 1).StartCurrentMeasurementValue.ConfirmWrite()
                    End If
                    If ce.data(0) = &H60 And DataValue = &H1503 Then
                        'write Single Phase Only
                        MyBase.Controller.Item(ControllerNumber - 1).SinglePhaseOnly.ConfirmWrite()
                    End If
                    If ce.data(0) = &H60 And DataValue = &H1508 Then
                        'write Start Diagnostic
                        MyBase.Controller.Item(ControllerNumber - 1).DiagnosticStart.ConfirmWrite()
                    End If

                    ' ControllerNumber is turned back into the controller number, so Dips and
                    ' diagnostic-state replies are accepted only when the list entry at that
                    ' position really has that number.
                    Dim curCtrl As DeviceController =
                        Controller.Item(ControllerNumber - 1)
                    If ControllerNumber > 4 Then
                        ControllerNumber += 2
                    End If
                    If curCtrl.No = ControllerNumber Then

                        For Each cv As CANBusValue In New CANBusValue() {curCtrl.Dips, curCtrl.DiagnosticStateMachine}
                            If cv.CobID = DataValue Then
                                If ce.data(0) = &H4B Then
                                    cv.ConfirmRead(ce.data)
                                End If
                            End If
                        Next
                    End If

                    ' Byte 3 selects the zone within the controller, counting from 1; for the
                    ' controller starting at index 16, a value of 2 picks Zones.Item(17). The zone
                    ' value with the matching object number is then confirmed as written or read.
                    Dim iStartCounter As Integer =
                        zoneStart + ce.data(3) - 1
                    If iStartCounter >= 0 Then
                        Dim curZone As DeviceZone =
                            Zones.Item(iStartCounter)

                        For Each loopValue As CANBusValue In Zones.Item(iStartCounter).Values
                            If loopValue.CobID = DataValue Then
                                If ce.data(0) = &H60 Then
                                    loopValue.ConfirmWrite()
                                ElseIf ce.data(0) = &H4B Then
                                    loopValue.ConfirmRead(ce.data)
                                End If
                            End If

                        Next
                    End If
                End If
            Loop
        Catch ex As Exception
            Console.WriteLine(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Decides from the zone count on the frame's side whether a controller number is beyond the
    ''' configured ones. Local frames count DeviceZoneCount minus SlaveZoneCount, and other sources
    ''' count DeviceZoneCount plus it. The controller count is that total divided by 4, plus 2 when
    ''' it is above 4, for the number gap. With 32 and 16, local frames are accepted up to 4 and
    ''' others up to 14. Numbers 5, 6, 11 and 12 are always rejected.
    ''' </summary>
    Private Function ShouldIgnoreController(ctrlNo As Integer, dataSource As CanEvent.Source) As Boolean
        Dim zoneCount
        Dim ctrlCount
        If dataSource = CanEvent.Source.Lokal Then
            zoneCount = clsMain.DeviceZoneCount - clsMain.SlaveZoneCount
        Else
            zoneCount = clsMain.DeviceZoneCount + clsMain.SlaveZoneCount
        End If

        If ctrlNo = 5 Or ctrlNo = 6 Or ctrlNo = 11 Or ctrlNo = 12 Then
            Return True
        End If

        ctrlCount = zoneCount \ 4

        If ctrlCount > 4 Then
            ctrlCount += 2
        End If

        Return ctrlNo > ctrlCount
    End Function

    ''' <summary>
    ''' Two frame IDs fill the eight debug slots: &amp;H38B fills slots 0 to 3 and &amp;H391 fills
    ''' slots 4 to 7. Each slot takes a signed 16-bit little-endian pair divided by 10 with a unit
    ''' appended, except the last, which shows the raw number. Other IDs are ignored.
    ''' </summary>
    Private Sub SpecialDebugValues(msg As CanEvent, ctrlNo As Integer)
        If msg.id = &H38B Then 'voltage/voltage/voltage/temperature
            DebugPDOs(0).Value = (((CShort(msg.data(1)) << 8) + msg.data(0)) / 10) & "V"
            DebugPDOs(1).Value = (((CShort(msg.data(3)) << 8) + msg.data(2)) / 10) & "V"
            DebugPDOs(2).Value = (((CShort(msg.data(5)) << 8) + msg.data(4)) / 10) & "V"
            DebugPDOs(3).Value = (((CShort(msg.data(7)) << 8) + msg.data(6)) / 10) & "°C"
        ElseIf msg.id = &H391 Then
            DebugPDOs(4).Value = (((CShort(msg.data(1)) << 8) + msg.data(0)) / 10) & "V"
            DebugPDOs(5).Value = (((CShort(msg.data(3)) << 8) + msg.data(2)) / 10) & "V"
            DebugPDOs(6).Value = (((CShort(msg.data(5)) << 8) + msg.data(4)) / 10) & "V"
            DebugPDOs(7).Value = CStr((CShort(msg.data(7)) << 8) + msg.data(6))
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Turns each zone's requested OperationMode into ZoneMode writes, comparing it with the mode
    ''' the zone reports in the low four bits of its status word. For Off and Diagnostic, the
    ''' request is repeated on each beat until the reported mode matches; HandleCANSend sends it.
    ''' </summary>
    Private Sub HandleZoneStates()

        For Each Zone As DeviceZone In MyBase.Zones

            Select Case Zone.OperationMode
                Case DeviceZone.eOperationMode.Off
                    'letzten Checken
                    If GetActualOperationMode(Zone) <> DeviceZone.eOperationMode.Off Then
                        Zone.Values.GetDriverValue("ZoneMode").SendWriteRequest(DeviceZone.eOperationMode.Off)
                    End If

                Case DeviceZone.eOperationMode.Normal

                    Select Case Zone.SubOperationMode
                        Case DeviceZone.eSubOperationMode.NormalOK
                            'Kein error
                        Case DeviceZone.eSubOperationMode.NormalError
                            ' In NormalError, while the heating-element error is still set, the
                            ' zone goes back to Normal at once, with VoltageSignal1 rewritten
                            ' using its current value. Once the error has cleared, the zone is
                            ' first switched Off with an ErrorReset. Normal is requested again
                            ' only after the ErrorReset value reports Read_HasValue.
                            If Not Zone.CheckZoneError(DeviceZone.eZoneError.zeHeatingElementError) Then
                                'wenn imposition vom error gegangen
                                If Zone.Values.GetDriverValue("ZoneMode").Value(True) <> DeviceZone.eOperationMode.Off Then
                                    'senden Impossition
                                    Zone.Values.GetDriverValue("ZoneMode").SendWriteRequest(DeviceZone.eOperationMode.Off)
                                    Zone.Values.GetDriverValue("ErrorReset").SendWriteRequest(1)
                                Else
                                    If Zone.Values.GetDriverValue("ErrorReset").ValueRequestState = CANBusValue.eValueRequestState.Read_HasValue Then
                                        'dann erst wieder zurück in Aktiv
                                        Zone.Values.GetPublicValue(CANBusValue.eValueType.VoltageSignal1).SendWriteRequest(Zone.Values.GetPublicValue(CANBusValue.eValueType.VoltageSignal1).Value(True))
                                        Zone.Values.GetDriverValue("ZoneMode").SendWriteRequest(DeviceZone.eOperationMode.Normal)
                                        SetSubOperationMode(Zone, DeviceZone.eSubOperationMode.NormalOK)
                                    End If
                                End If
                            Else 'wenn error vorhanden
                                Zone.Values.GetPublicValue(CANBusValue.eValueType.VoltageSignal1).SendWriteRequest(Zone.Values.GetPublicValue(CANBusValue.eValueType.VoltageSignal1).Value(True))
                                Zone.Values.GetDriverValue("ZoneMode").SendWriteRequest(DeviceZone.eOperationMode.Normal)
                                SetSubOperationMode(Zone, DeviceZone.eSubOperationMode.NormalOK)
                            End If
                    End Select
                Case DeviceZone.eOperationMode.AdaptionAfterCommissioning
                    Select Case Zone.SubOperationMode
                        Case DeviceZone.eSubOperationMode.AdaptionCurrent
                            'nix machen
                        Case DeviceZone.eSubOperationMode.AdaptionStartCurrent
                            'TRM wird mit dem Heizregister betrieben
                            Zone.Values.GetPublicValue(CANBusValue.eValueType.VoltageSignal1).SendWriteRequest(Zone.Values.GetPublicValue(CANBusValue.eValueType.VoltageSignal1).Value(True))
                            ' AdaptionStartCurrent acts once: the values are sent and the sub-mode
                            ' moves to AdaptionCurrent, where nothing more happens.
                            Zone.Values.GetDriverValue("ZoneMode").SendWriteRequest(DeviceZone.eOperationMode.AdaptionAfterCommissioning)
                            SetSubOperationMode(Zone, DeviceZone.eSubOperationMode.AdaptionCurrent)
                    End Select
                Case DeviceZone.eOperationMode.Diagnostic
                    Select Case Zone.SubOperationMode
                        Case DeviceZone.eSubOperationMode.NotDefined
                            ' Requests Diagnostic until the zone reports it, marking the last
                            ' adaption result NotPossible meanwhile. It then waits until the zone
                            ' reports Off, records success or failure from the adaption error bit
                            ' (128), and sets the zone Off.
                            If GetActualOperationMode(Zone) <> DeviceZone.eOperationMode.Diagnostic Then
                                Zone.Values.GetDriverValue("ZoneMode").SendWriteRequest(DeviceZone.eOperationMode.Diagnostic)
                                UpdateRuntimeValueLastAdaptionResult(Zone, DeviceZone.eAdaptionResult.NotPossible)
                            Else
                                SetSubOperationMode(Zone, DeviceZone.eSubOperationMode.WaitForDiagnosticFinished)
                            End If
                        Case DeviceZone.eSubOperationMode.WaitForDiagnosticFinished
                            If GetActualOperationMode(Zone) = DeviceZone.eOperationMode.Off Then
                                'Es hat Geklappt

                                If CheckZoneError(Zone, eTRMZoneErrorFlag.zeAdaptionError) Then
                                    UpdateRuntimeValueLastAdaptionResult(Zone, DeviceZone.eAdaptionResult.Unsuccessful)
                                Else
                                    UpdateRuntimeValueLastAdaptionResult(Zone, DeviceZone.eAdaptionResult.Successful)
                                End If

                                Zone.OperationMode = DeviceZone.eOperationMode.Off
                            End If

                    End Select
                Case Else

            End Select
        Next
    End Sub

    ''' <summary>
    ''' Reads the bootloader, software and hardware versions of every controller in turn, starting
    ''' two beats after the first call. Each stage waits until all controllers report Read_HasValue
    ''' and has no timeout of its own. After the hardware stage the Dips reads are queued and the
    ''' status goes straight to ReadVersionFinished, so the ReadDips stage is not entered from here.
    ''' </summary>
    Private Sub HandleVersionStateMachine()
        Select Case m_VersionReadStatus

            Case eVersionReadStatus.ReadBootLoaderVersion
                Dim FoundOnlyReadyValues As Boolean = True
                For Each ctrl As DeviceController In MyBase.Controller
                    If ctrl.BootloaderVersionValue.ValueRequestState <> CANBusValue.eValueRequestState.Read_HasValue Then
                        FoundOnlyReadyValues = False
                    End If
                Next
                If FoundOnlyReadyValues Then
                    For Each ctrl As DeviceController In MyBase.Controller
                        ctrl.SoftwareVersionValue.SendReadRequest()
                    Next
                    m_VersionReadStatus = eVersionReadStatus.ReadSoftwareVersion
                End If

            Case eVersionReadStatus.ReadSoftwareVersion
                Dim FoundOnlyReadyValues As Boolean = True
                For Each ctrl As DeviceController In MyBase.Controller
                    If ctrl.SoftwareVersionValue.ValueRequestState <> CANBusValue.eValueRequestState.Read_HasValue Then
                        FoundOnlyReadyValues = False
                    End If
                Next
                If FoundOnlyReadyValues Then
                    For Each ctrl As DeviceController In MyBase.Controller
                        ctrl.HardwareVersionValue.SendReadRequest()
                    Next
                    m_VersionReadStatus = eVersionReadStatus.ReadHardwareVersion
                End If
            Case eVersionReadStatus.ReadHardwareVersion
                Dim FoundOnlyReadyValues As Boolean = True
                For Each ctrl As DeviceController In MyBase.Controller
                    If ctrl.HardwareVersionValue.ValueRequestState <> CANBusValue.eValueRequestState.Read_HasValue Then
                        FoundOnlyReadyValues = False
                    End If
                Next
                If FoundOnlyReadyValues Then
                    For Each ctrl As DeviceController In MyBase.Controller
                        ctrl.Dips.SendReadRequest()
                    Next
                    m_VersionReadStatus = eVersionReadStatus.ReadVersionFinished
                End If

            Case eVersionReadStatus.ReadDips
                'Dips Lesen
                Dim FoundOnlyReadyValues As Boolean = True
                For Each ctrl As DeviceController In MyBase.Controller
                    If ctrl.Dips.ValueRequestState <> CANBusValue.eValueRequestState.Read_HasValue Then
                        FoundOnlyReadyValues = False
                    End If
                Next
                If FoundOnlyReadyValues Then
                    m_VersionReadStatus = eVersionReadStatus.ReadVersionFinished
                End If

            Case eVersionReadStatus.ReadVersionStatusNotDefined
                If m_SkipVersionCounter > 0 Then
                    m_SkipVersionCounter -= 1
                Else
                    For Each ctrl As DeviceController In MyBase.Controller
                        ctrl.BootloaderVersionValue.SendReadRequest()
                    Next
                    m_VersionReadStatus = eVersionReadStatus.ReadBootLoaderVersion
                End If
        End Select
    End Sub

    ''' <summary>
    ''' First-beat setup. It sends the watchdog and queues an ErrorReset for every zone without a
    ''' heating-element error. For each physical controller it queues three phase bitmasks, the
    ''' single-phase flag when every zone is on phase 0, and a leak border of 34. The masks cover
    ''' the zones of the physical controller and of the non-physical ones that follow it, up to four
    ''' controllers. m_Phases must hold an entry for each zone number, with values -1, 0, 1 or 2.
    ''' </summary>
    Private Sub SetPhasesLeakandWatchdog()

        SendWatchDogCmd()

        For Each Zone As DeviceZone In MyBase.Zones
            'in while damit erst gelöscht wird, und dann sicher das in Rtc_giu true ist
            If Not Zone.CheckZoneError(DeviceZone.eZoneError.zeHeatingElementError) Then
                Zone.Values.GetDriverValue("ErrorReset").SendWriteRequest(1)
            End If
        Next


        For i As Integer = 0 To Controller.Count - 1
            Dim curCtrl As DeviceController =
                Controller.Item(i)
            If curCtrl.isPhysController Then
                Dim iPhases(0 To 2) As Long

                Dim actCtrlCounter As Integer =
                    -1
                ' Bit positions run on across the group's zones: with four controllers of four
                ' zones, the group's first zone is bit 0 and its sixteenth is bit 15. A zone on
                ' phase index 1 at position 5 adds 2^5 = 32 to the mask sent as Phase2ZonesValue.
                For j As Integer = 0 To 3

                    ' The group ends at the end of the list or at the next physical controller.
                    If i + j >= Controller.Count Then
                        Exit For
                    End If
                    Dim addOnMyBaseController As DeviceController =
                        Controller.Item(i + j)
                    If j <> 0 Then
                        If addOnMyBaseController.isPhysController Then
                            Exit For
                        End If
                    End If

                    For Each addOnZone As DeviceZone In addOnMyBaseController.Zones
                        actCtrlCounter += 1
                        ' -1 marks a zone without a phase, which is left out of every mask. The
                        ' position counter has already advanced past it.
                        If m_Phases(addOnZone.No - 1) = -1 Then
                            Continue For
                        End If

                        Dim myPhaseIndex As Integer = m_Phases(addOnZone.No - 1)
                        iPhases(myPhaseIndex) += Math.Pow(2, actCtrlCounter)

                        Console.WriteLine("Zone no: " & addOnZone.No & vbTab & "Phaseomdex: " & myPhaseIndex)
                    Next
                Next
                With curCtrl
                    .Phase1ZonesValue.SendWriteRequest(iPhases(0))
                    .Phase2ZonesValue.SendWriteRequest(iPhases(1))
                    .Phase3ZonesValue.SendWriteRequest(iPhases(2))

                    ' Single-phase mode is set when every entry, slave zones included, is phase 0;
                    ' a single -1 entry prevents it.
                    If m_Phases.All(Function(x) x = 0) Then
                        .SinglePhaseOnly.SendWriteRequest(1)
                    End If

                    ' 34 is the value SetLeakCurrentBorder would send for 387 mA (387 / 11.39
                    ' rounds to 34); m_CurrentLeakBorder_mA is not updated here.
                    .LeakageCurrentValue.SendWriteRequest(34)

                End With
            End If
        Next


    End Sub

    ''' <summary>
    ''' The reported operation mode is the low four bits of the zone's second status word.
    ''' </summary>
    Private Function GetActualOperationMode(ByVal Zone As DeviceZone) As DeviceZone.eOperationMode
        Return CType(Zone.RuntimeStatusWord2 And &HF, DeviceZone.eOperationMode)
    End Function

    ''' <summary>
    ''' True when every bit of the flag is set in the second status word.
    ''' </summary>
    Private Function CheckZoneError(ByVal Zone As DeviceZone, ByVal TR4Err As eTRMZoneErrorFlag) As Boolean
        Return (Zone.RuntimeStatusWord2 And TR4Err) = CType(TR4Err, Integer)
    End Function

#Region " ModbusFunction "
    ''' <summary>
    ''' Converts the first count hex characters, most significant first: 1F gives 1 × 16 + 15 = 31.
    ''' </summary>
    Function String2Zahl(ByVal count As Integer, ByVal Zeichen() As Char) As Integer
        String2Zahl = 0
        For i As Integer = 0 To count - 1
            String2Zahl += Math.Pow(16, count - 1 - i) * Hex2Zahl(Zeichen(i))
        Next
    End Function

    ''' <summary>
    ''' Value of one hex digit, in upper or lower case.
    ''' </summary>
    Function Hex2Zahl(ByVal zeichen As Object) As Object
        Select Case zeichen
            Case "0"
                Hex2Zahl = 0
            Case "1"
                Hex2Zahl = 1
            Case "2"
                Hex2Zahl = 2
            Case "3"
                Hex2Zahl = 3
            Case "4"
                Hex2Zahl = 4
            Case "5"
                Hex2Zahl = 5
            Case "6"
                Hex2Zahl = 6
            Case "7"
                Hex2Zahl = 7
            Case "8"
                Hex2Zahl = 8
            Case "9"
                Hex2Zahl = 9
            Case "a"
                Hex2Zahl = 10
            Case "A"
                Hex2Zahl = 10
            Case "b"
                Hex2Zahl = 11
            Case "B"
                Hex2Zahl = 11
            Case "c"
                Hex2Zahl = 12
            Case "C"
                Hex2Zahl = 12
            Case "d"
                Hex2Zahl = 13
            Case "D"
                Hex2Zahl = 13
            Case "e"
                Hex2Zahl = 14
            Case "E"
                Hex2Zahl = 14
            Case "f"
                Hex2Zahl = 15
            Case "F"
                Hex2Zahl = 15
        End Select
    End Function

#End Region


    ''' <summary>
    ''' Streams the loaded image, one action per beat. A block is 32 rows. Each row begins with a
    ''' header telegram carrying the row number, waits until every masked controller has
    ''' acknowledged, and then sends 16 data telegrams of 8 bytes. After the 32nd row a block
    ''' address telegram follows, and the block acknowledgements are awaited before the next row
    ''' header. A wait gives up after 100 beats with an info report, and the download then carries
    ''' on.
    ''' </summary>
    Private Sub FirmwareDownload()
        Dim WriteAddress As UInteger =
            0

        Select Case m_FWDownLoadStep
            Case 0
                ' Row header: byte 0 is the row number 0-31 and the rest are 0; flag &H11 sends it
                ' as ID &H40.
                m_FimLoadString(0) = CType(m_CounterRows, Byte)
                m_FimLoadString(1) = 0
                m_FimLoadString(2) = 0
                m_FimLoadString(3) = 0
                m_FimLoadString(4) = 0
                m_FimLoadString(5) = 0
                m_FimLoadString(6) = 0
                m_FimLoadString(7) = 0
                m_FirmLoadTxDflag = &H11
                For i As Integer = 0 To m_FirmloadRxdMask.Length - 1
                    m_FirmloadRxdFlag(i) = &H1
                Next
                m_ReceivedTimeout = 0
                m_FWDownLoadStep = 1
            Case 1
                'Aktiv Controller
                'Prüfung ob alles fertig und benötigt steht in RXD_flag
                Dim iTmp As Integer =
                    0

                For i As Integer = 0 To m_FirmloadRxdMask.Length - 1
                    Dim iMask As Integer = &H1
                    If (m_FirmloadRxdMask(i) = iMask) Then
                        iTmp += m_FirmloadRxdFlag(i)
                    End If
                Next

                ' Nonzero while any masked controller has not yet acknowledged.
                If (iTmp) Then
                    m_ReceivedTimeout += 1
                    If (m_ReceivedTimeout > 100) Then
                        'error flash
                        For i As Integer = 0 To m_FirmloadRxdMask.Length - 1
                            If m_FirmloadRxdFlag(i) * (m_FirmloadRxdMask(i) And 1) = 1 Then
                                RaiseFirmwareUpdateInfoEvent("Receive Err: Ctrl " & i + 1 & " Address " & WriteAddress & " " & vbCrLf)
                            End If
                        Next

                        m_ReceivedTimeout = 0
                        m_CounterDataTelegram = 0
                        m_FWDownLoadStep = 2
                    End If
                Else
                    m_ReceivedTimeout = 0
                    m_CounterDataTelegram = 0
                    m_FWDownLoadStep = 2
                End If
            Case 2
                If dlCounter Mod 100 = 0 Then
                    RaiseFirmwareUpdateProcessEvent("Telegram / Row :" + m_CounterDataTelegram.ToString() + " / " + m_CounterRows.ToString(), 0)
                End If
                dlCounter += 1
                ' Blocks are sent while their start is not above the highest record start: with a
                ' maximum of 5000, the blocks at 0 and 4096 are sent, and 8192 ends the download.
                If (m_BlockFirmLoad <= m_SchreibAdresseMax) Then
                    Dim procent As Integer =
                        ((m_BlockFirmLoad) / ((m_SchreibAdresseMax + 4096) / 100))
                    RaiseFirmwareUpdateProcessEvent("", procent)
                    If (m_CounterDataTelegram < 16) Then
                        If (m_FirmLoadTxDflag = 0) Then
                            ' The byte index is block + (telegram + 16 × row) × 8 + k, so row 1,
                            ' telegram 2 of block 4096 reads from 4096 + 18 × 8 = 4240.
                            For k As Integer = 0 To 8 - 1
                                'Bytecounter + 16 Telegram pro Adress Schritt
                                m_FimLoadString(k) = m_FirmwareBytes(m_BlockFirmLoad + (m_CounterDataTelegram + 16 * m_CounterRows) * 8 + k)
                            Next
                            ' Each telegram's four little-endian 16-bit words are XORed into the
                            ' block check value.
                            For k As Integer = 0 To 4 - 1
                                m_BccTxD =
                                    CUInt(m_BccTxD Xor (m_FimLoadString(2 * k) + 256 * m_FimLoadString(2 * k + 1)))
                            Next
                            ' Data telegram n (1-16) goes out as ID &H30 + n - 1 in this beat's
                            ' flush.
                            m_FirmLoadTxDflag = m_CounterDataTelegram + 1
                            m_CounterDataTelegram += 1
                        End If
                    Else
                        m_CounterRows += 1
                        If (m_CounterRows < 32) Then
                            m_FWDownLoadStep = 0
                        ElseIf (m_CounterRows = 32) Then
                            ' The block just sent is announced by its word address, half the byte
                            ' offset. Block 8192 gives &H1000, laid out as bytes 00 00 00 10: bits
                            ' 16-23 and 24-31 first, then bits 0-7 and 8-15.
                            WriteAddress = CUInt(m_BlockFirmLoad \ 2)
                            m_SegmentTxD = CShort(WriteAddress \ &H10000)
                            m_SegOffsetTxD = CInt(WriteAddress And &HFFFF)
                            m_FimLoadString(0) = CByte(((WriteAddress \ &H10000) And &HFF))
                            m_FimLoadString(1) = CByte(((WriteAddress \ &H1000000) And &HFF))
                            m_FimLoadString(2) = CByte(((WriteAddress \ &H1) And &HFF))
                            m_FimLoadString(3) = CByte(((WriteAddress \ &H100) And &HFF))
                            m_FimLoadString(4) = 0
                            m_FimLoadString(5) = 0
                            m_FimLoadString(6) = 0
                            m_FimLoadString(7) = 0
                            m_FirmLoadTxDflag = &H12
                            m_BlockFirmLoad += 4096
                            For i As Integer = 0 To m_FirmloadRxdMask.Length - 1
                                m_FirmloadRxdFlag(i) = 1
                            Next
                            m_CounterRows = 0
                            m_ReceivedTimeout = 0
                            m_FWDownLoadStep = 3
                        End If
                    End If
                Else
                    RaiseFirmwareUpdateInfoEvent("Download finished")
                    m_FWDownLoadStep = 4
                End If
            Case 3
                'Aktiv Controller
                'Prüfung ob alles fertig und benötigt steht in RXD_flag
                Dim iTmp As Integer =
                    0
                For i As Integer = 0 To m_FirmloadRxdMask.Length - 1
                    Dim iMask As Integer = &H1
                    If (m_FirmloadRxdMask(i) = iMask) Then
                        iTmp += m_FirmloadRxdFlag(i)
                    End If
                Next

                ' On timeout the waiting controllers are reported and the download restarts at
                ' step 0 with m_BlockFirmLoad already advanced, so it continues with the following
                ' block.
                If (iTmp) Then
                    m_ReceivedTimeout += 1
                    If (m_ReceivedTimeout > 100) Then
                        RaiseFirmwareUpdateInfoEvent("ERR: No answer from ProgFlash")
                        For i As Integer = 0 To m_FirmloadRxdMask.Length - 1
                            If m_FirmloadRxdFlag(i) * (m_FirmloadRxdMask(i) And 1) = 1 Then
                                RaiseFirmwareUpdateInfoEvent("Receive Err: Ctrl " & i + 1 & " Address " & WriteAddress)
                            End If
                        Next
                        m_ReceivedTimeout = 0
                        m_CounterDataTelegram = 0
                        m_CounterRows = 0
                        m_FWDownLoadStep = 0
                    End If

                Else
                    check_bcc()
                    ' Acknowledged: the check value, counters and timeout start again for the next
                    ' block.
                    m_BccTxD = 0
                    m_ReceivedTimeout = 0
                    m_CounterDataTelegram = 0
                    m_CounterRows = 0
                    m_FWDownLoadStep = 0
                End If
            Case 4

        End Select
    End Sub

    Private Sub check_bcc()

        For i As Integer = 0 To Controller.Count - 1
            Dim iMask As Integer = &H1
            If m_FirmloadRxdMask(i) = iMask Then
                Dim segmentrxd As UShort =
                    m_SegmentRxD(i)
                Dim segmenttxd As UShort =
                    m_SegmentTxD
                Dim offsetrxd As UShort =
                    m_OffsetRxD(i)
                Dim segOffsettxd As UShort =
                    CType(m_SegOffsetTxD, UShort)
                Dim BCCrxd As UShort =
                    m_BccRxD(i)
                Dim BCCtxd As UInteger =
                    m_BccTxD
            End If
        Next
    End Sub


    ''' <summary>
    ''' Loads an Intel HEX file into m_FirmwareBytes. The file is read as one string with its line
    ''' breaks dropped, so the records follow each other directly and each one starts with ':'.
    ''' Types 4 (upper address), 0 (data) and 1 (end) are accepted. Any other type, a checksum error
    ''' or a missing file returns False.
    ''' </summary>
    Private Function ReadFirmwareBytesHexFile(Filename As String) As Boolean
        Dim Adresse As Integer

        m_SchreibAdresseMax = 0

        ' Unwritten areas read FF FF FF 00 in every 4-byte group, so gaps between records are sent
        ' with that pattern. The fill covers the whole array, offsets 0 to FIRMWARE_BYTE_COUNT + 2047,
        ' which is 88064 groups.
        For Adresse = 0 To m_FirmwareBytes.Length \ 4 - 1
            For i As Integer = 0 To 3 - 1
                m_FirmwareBytes(4 * Adresse + i) = &HFF
            Next
            m_FirmwareBytes(4 * Adresse + 3) = 0
        Next


        Dim allesAufEinmal As String =
            ""
        If File.Exists(Filename) Then
            Dim fs As New FileStream(Filename, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim sr As New StreamReader(fs)

            With sr
                Do Until .EndOfStream = True
                    allesAufEinmal += .ReadLine
                Loop
            End With
            sr.Close()
            fs.Close()
        Else
            Return False
        End If

        Dim rowCounter As Integer =
            0
        Dim zeichenKette(24) As Char
        Dim BlockLen As Integer =
            0

        Dim RecordTyp As Integer =
            0
        Dim Startadresse As Integer =
            0

        Dim data(64) As Byte '64 Byte find small memory but should be enought for Record  "00". Normaly Length is only 32bytes.
        Dim AdressHead As Integer = 0
        Dim RecordChecksum As Integer = 0
        Dim ZeilenZaehler As Integer = 0
        Dim Chksum As Integer = 0
        Dim AbsoluteAddress As Integer = 0

        Using sr As New StringReader(allesAufEinmal)
            ' The end of the string, or any character other than ':' where a record should start,
            ' ends the loop.
            While ChrW(sr.Read()) = ":"
                sr.Read(zeichenKette, 0, 2)
                BlockLen = String2Zahl(2, zeichenKette)
                sr.Read(zeichenKette, 0, 4)
                AdressHead = String2Zahl(4, zeichenKette)
                sr.Read(zeichenKette, 0, 2)
                RecordTyp = String2Zahl(2, zeichenKette)
                Select Case RecordTyp
                    Case 4
                        'Base Adress for next lines
                        sr.Read(zeichenKette, 0, 4)
                        Startadresse = String2Zahl(4, zeichenKette)
                        sr.Read(zeichenKette, 0, 2)
                        RecordChecksum = CByte(String2Zahl(2, zeichenKette))
                        ' Checksum rule: all record bytes plus the checksum byte must sum to 0
                        ' modulo 256; for example, 02 00 00 04 00 00 FA sums to &H100.
                        Chksum = BlockLen
                        Chksum += (AdressHead Mod &H100)
                        Chksum += ((AdressHead \ &H100) Mod &H100)
                        Chksum += RecordTyp
                        Chksum += (Startadresse Mod &H100)
                        Chksum += ((Startadresse \ &H100) Mod &H100)
                        Chksum += RecordChecksum
                        Chksum = Chksum And &HFF
                        If (Chksum <> 0) Then
                            RaiseFirmwareUpdateInfoEvent("ERR: Wrong Checksum!")
                            Return False
                        Else
                            ZeilenZaehler += 1
                        End If
                        Exit Select
                    'Data
                    Case 0
                        ' The data bytes are summed while they are decoded; a bad sum returns
                        ' False without an info message.
                        Chksum = BlockLen + RecordTyp
                        Chksum += AdressHead Mod &H100
                        Chksum += (AdressHead \ &H100) Mod &H100

                        For i As Integer = 0 To BlockLen - 1
                            sr.Read(zeichenKette, 0, 2)
                            data(i) = CByte(String2Zahl(2, zeichenKette))
                            Chksum += data(i)
                        Next
                        sr.Read(zeichenKette, 0, 2)
                        RecordChecksum = String2Zahl(2, zeichenKette)
                        Chksum = (Chksum + RecordChecksum) And &HFF
                        If (Chksum <> 0) Then
                            Return False
                        End If

                        ' The type-4 value supplies the upper 16 bits: base 1 with record address
                        ' &H0010 gives 65552.
                        AbsoluteAddress = Startadresse * 65536 + AdressHead
                        ' A record whose end is not below FIRMWARE_BYTE_COUNT is skipped, and it
                        ' is neither stored nor counted.
                        If (AbsoluteAddress + BlockLen < FIRMWARE_BYTE_COUNT) Then
                            For i As Integer = 0 To BlockLen - 1
                                m_FirmwareBytes(AbsoluteAddress + i) = data(i)
                            Next
                            If (m_SchreibAdresseMax < AbsoluteAddress) Then
                                m_SchreibAdresseMax = AbsoluteAddress
                            End If
                            ZeilenZaehler += 1

                            If rowCounter Mod 100 = 0 Then
                                RaiseFirmwareUpdateProcessEvent("Process line Hex-file " & ZeilenZaehler & " Address " & AbsoluteAddress & " max Address " & m_SchreibAdresseMax & " ", 0)
                            End If
                            rowCounter += 1
                        End If
                        Exit Select
                    'Last line in File
                    Case 1
                        RaiseFirmwareUpdateProcessEvent("last line " & RecordTyp & " " & ZeilenZaehler, 0)
                        Exit Select
                    Case Else
                        RaiseFirmwareUpdateInfoEvent("ERR: Wrong Recordtype: " & RecordTyp.ToString & " in line " & ZeilenZaehler)
                        Return False
                End Select
            End While
        End Using
        ' Bytes 0, 1, 4, 5, 8, 9 and 12, counted from offset &H400, are turned into characters for
        ' the info event.
        m_FirmwareInfo = ChrW(m_FirmwareBytes(&H400)) & ChrW(m_FirmwareBytes(&H400 + 1))
        m_FirmwareInfo &= ChrW(m_FirmwareBytes(&H400 + 4)) & ChrW(m_FirmwareBytes(&H400 + 5))
        m_FirmwareInfo &= ChrW(m_FirmwareBytes(&H400 + 8)) & ChrW(m_FirmwareBytes(&H400 + 9))
        m_FirmwareInfo &= ChrW(m_FirmwareBytes(&H400 + 12))
        RaiseFirmwareUpdateInfoEvent("Firmware info: " & m_FirmwareInfo)

        Return True
    End Function

    ''' <summary>
    ''' States reported by each physical controller's diagnostic value. HandleDiagnosticStateMachine
    ''' compares them numerically for the lowest and highest state and treats 1, 2, 3 and 5 as
    ''' transitional.
    ''' </summary>
    Private Enum eDiagnosticControllerState As Integer
        StartDiagnosticLeakDetection = 0
        DiagnosticLeakDetectionRunning = 1
        ReadyForDiagnostic = 2
        DiagnosticRunning = 3
        DiagnosticDone = 4
        NormalLeakDetectionRunning = 5
        NormalOperationMode = 6
    End Enum

    ''' <summary>
    ''' Error bits of the zone's second status word, above the four mode bits that
    ''' GetActualOperationMode reads.
    ''' </summary>
    Private Enum eTRMZoneErrorFlag As Integer
        zeTRIAC = 16
        zeSensorBreak = 32
        zeSensorSwitch = 64
        zeAdaptionError = 128
        zeCableBreak = 256
        zeWatchDogFailed = 512
        zePhaseError = 1024
        zeKTY = 2048
    End Enum

    ''' <summary>
    ''' Stages of HandleVersionStateMachine; the negative start value covers the two-beat delay
    ''' before the first reads.
    ''' </summary>
    Private Enum eVersionReadStatus As Integer
        ReadVersionStatusNotDefined = -1
        ReadBootLoaderVersion = 0
        ReadSoftwareVersion = 1
        ReadHardwareVersion = 2
        ReadVersionFinished = 3
        ReadDips = 4
    End Enum

End Class
