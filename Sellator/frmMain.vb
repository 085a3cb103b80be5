Imports System.Threading

''' <summary>
''' The main window: creates the hardware, shows the active mould's zones and runs the controller
''' beat once a second (3600 history slots are one hour). The beat's work that needs no window is in
''' the Shared members Beat, JoinZones and SetAlarmOutputs.
''' </summary>
Public Class frmMain
    Inherits SellatorForm

    ''' <summary>
    ''' The zone view of the active mould. It is WithEvents so its ZoneClick opens the zone dialog.
    ''' </summary>
    Private WithEvents m_Box As New SellatorBox
    ''' <summary>
    ''' A Windows Forms timer, so each Tick and therefore each beat runs on the UI thread, one per
    ''' 1000 ms.
    ''' </summary>
    Private WithEvents m_BeatTimer As New System.Windows.Forms.Timer With {.Interval = 1000}
    Private m_labStatus As New SellatorLabel
    Private m_pnlMoulds As New Panel
    Private m_lstMoulds As New ListBox
    ''' <summary>
    ''' The location of the list currently shown. Delete and Copy refill this same list afterwards.
    ''' </summary>
    Private m_MouldLocation As SellatorBase.eToolLocation = SellatorBase.eToolLocation.tlLocal
    ' Where Copy puts a local mould: the stick or the server, whichever list was shown last.
    Private m_CopyTarget As SellatorBase.eToolLocation = SellatorBase.eToolLocation.tlUSB

    ''' <summary>
    ''' Only buttons whose Checked, Enabled or Visible state changes later are kept in fields; the
    ''' rest are added and left alone.
    ''' </summary>
    Private btnZones, btnDiag, btnBoost, btnReduction, btnConfirm, btnLogon, btnService As SellatorButton
    Private btnLocal, btnUSB, btnServer As SellatorButton

    ''' <summary>
    ''' True while a process start is written to the logbook and its end is not.
    ''' </summary>
    Private Shared s_ProcessLogged As Boolean

    Public Sub New()
        Me.Size = clsMain.GlobalSize
        ' The zone box takes the top left 560 x 430 pixels. The status label lies below it at y
        ' 432, two pixels lower, and is 48 pixels high.
        m_Box.SetBounds(0, 0, 560, 430)
        m_labStatus.AutoSize = False
        m_labStatus.SetBounds(0, 432, 560, 48)
        Controls.Add(m_Box)
        Controls.Add(m_labStatus)

        ' Two columns of operator buttons on the right.
        btnZones = AddButton(Me, "btnZonesOnOff", "Zones on/off", 0, 0, AddressOf btnZones_Click)
        btnDiag = AddButton(Me, "btnDiagnosis", "Diagnosis", 1, 0, AddressOf btnDiag_Click)
        btnBoost = AddButton(Me, "btnBoost", "Boost", 0, 1, AddressOf btnBoost_Click)
        btnReduction = AddButton(Me, "btnReduction", "Reduction", 1, 1, AddressOf btnReduction_Click)
        btnConfirm = AddButton(Me, "btnReductionConfirm", "Confirm reduction", 0, 2, AddressOf btnConfirm_Click)
        AddButton(Me, "btnMoulds", "Moulds", 1, 2, AddressOf btnMoulds_Click)
        btnLogon = AddButton(Me, "btnLogon", "Logon/Logoff", 0, 3, AddressOf btnLogon_Click)
        AddButton(Me, "btnDateTime", "Date/Time", 1, 3, AddressOf btnDateTime_Click)
        AddButton(Me, "btnPictures", "Pictures", 0, 4, AddressOf btnPictures_Click)
        AddButton(Me, "btnHelp", "Help", 1, 4, AddressOf btnHelp_Click)
        btnService = AddButton(Me, "btnService", "Service", 0, 5, AddressOf btnService_Click)

        ' The mould panel lies over the zone box while it is open.
        m_pnlMoulds.SetBounds(0, 0, 560, 430)
        m_pnlMoulds.Visible = False
        m_lstMoulds.SetBounds(5, 5, 300, 420)
        m_lstMoulds.Font = New Font(Me.Font.FontFamily, 14)
        m_pnlMoulds.Controls.Add(m_lstMoulds)
        ' Passing 310 as Left places the mould buttons just right of the list, which spans x 5 to
        ' 305.
        btnLocal = AddButton(m_pnlMoulds, "btnMouldsLocal", "Local", 0, 0, AddressOf btnLocal_Click, 310)
        btnUSB = AddButton(m_pnlMoulds, "btnMouldsUSB", "USB", 1, 0, AddressOf btnUSB_Click, 310)
        btnServer = AddButton(m_pnlMoulds, "btnMouldsServer", "Server", 0, 1, AddressOf btnServer_Click, 310)
        AddButton(m_pnlMoulds, "btnMouldLoad", "Load", 1, 1, AddressOf btnLoad_Click, 310)
        AddButton(m_pnlMoulds, "btnMouldNew", "New", 0, 2, AddressOf btnNew_Click, 310)
        AddButton(m_pnlMoulds, "btnMouldSave", "Save", 1, 2, AddressOf btnSave_Click, 310)
        AddButton(m_pnlMoulds, "btnMouldSaveAs", "Save as", 0, 3, AddressOf btnSaveAs_Click, 310)
        AddButton(m_pnlMoulds, "btnMouldCopy", "Copy", 1, 3, AddressOf btnCopy_Click, 310)
        AddButton(m_pnlMoulds, "btnMouldDelete", "Delete", 0, 4, AddressOf btnDelete_Click, 310)
        AddButton(m_pnlMoulds, "btnMouldClose", "Close", 1, 5, AddressOf btnMouldClose_Click, 310)
        Controls.Add(m_pnlMoulds)
        ' Brought to the front so that, once visible, the panel covers the zone box. It stays
        ' hidden until Moulds is pressed.
        m_pnlMoulds.BringToFront()
    End Sub

    ''' <summary>
    ''' Lays buttons on a grid of 118 pixel columns and 69 pixel rows, each button 113 x 64. For
    ''' example, Col 1, Row 3 with the default Left 565 gives x = 565 + 118 = 683 and y = 3 * 69 + 2
    ''' = 209. The text comes from the language table, with DefaultText as fallback.
    ''' </summary>
    Private Function AddButton(ByVal Parent As Control, ByVal Key As String, ByVal DefaultText As String, ByVal Col As Integer, ByVal Row As Integer, ByVal Handler As EventHandler, Optional ByVal Left As Integer = 565) As SellatorButton
        Dim btn As New SellatorButton
        btn.ButtonType = SellatorButton.eButtonType.btSmallEmpty
        btn.SetBounds(Left + Col * 118, Row * 69 + 2, 113, 64)
        btn.Text = Base.Language.GetText(Key, DefaultText)
        AddHandler btn.Click, Handler
        Parent.Controls.Add(btn)
        Return btn
    End Function

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The hardware must exist before StartInterfaces, which puts the NVS and DMS controllers
        ' on it.
        StartHardware()
        StartInterfaces()

        AddHandler Base.OPCUAAction, AddressOf OnOPCUAAction
        AddHandler Base.Tools.ActivToolChanged, AddressOf OnActivToolChanged
        AddHandler Base.SystemState.OperationModeChanged, AddressOf OnOperationModeChanged
        ' Called once by hand so the box, DMS data and NVS configuration match the mould that is
        ' already active.
        OnActivToolChanged(Base.Tools.ActiveTool)
        btnService.Visible = Base.AdvancedSettings.ExtraDebugButtons
        ' The timer starts last, so the first beat finds the hardware, interfaces and handlers in
        ' place.
        m_BeatTimer.Start()
    End Sub

    ''' <summary>
    ''' Makes the heating hardware once: at a device init before the moulds are imported, else when
    ''' the main window loads.
    ''' </summary>
    Friend Shared Sub StartHardware()
        ' A second call does nothing once the hardware exists. A failed init only warns, and the
        ' hardware may then stay Nothing.
        If clsPlattformDependent.Hardware IsNot Nothing Then Return
        If Not clsPlattformDependent.InitHardware(Base.SystemSettings.DeviceZoneCount) Then
            clsMain.ShowMessagebox(Base.Language.GetText("msgHardwareInitFailed", "The heating modules could not be started."), Base.Language.GetText("msgWarning", "Warning"))
        End If
    End Sub

    ''' <summary>
    ''' Starts the selected machine protocol and the NVS and DMS controllers at the addresses of
    ''' the settings. It runs after the hardware exists, on the UI thread (the NVS timers need the
    ''' message loop).
    ''' </summary>
    Private Sub StartInterfaces()
        With clsPlattformDependent.Hardware
            .NVSController = New NVSController(Base.SystemSettings.NVSAddress, Base.SystemSettings.NVSPort, clsMain.CONSTMaxNVSChannels, clsMain.AppPath.FullName, False)
            .NVSController.StartServer()
            .DMSCtrl = New DMSCtrl
            ' The DMS controller starts with the active mould's data; OnActivToolChanged replaces
            ' it when the mould changes.
            .DMSCtrl.m_DmsData = Base.Tools.ActiveTool.DmsData
            .DMSCtrl.StartServer(Base.SystemSettings.DMSIpAdress, Base.SystemSettings.DMSPort)
            ' Each cycle start the NVS controller reports is passed on to the DMS controller.
            AddHandler .NVSController.NVSCycleStarted, AddressOf .DMSCtrl.ExternCylce
        End With
        AddHandler Base.ToolClient.ToolClientEvent, AddressOf OnToolClientEvent
        MachineInterface.Start(Base)
    End Sub

    Private Sub StopInterfaces()
        ' Stops in the opposite order to StartInterfaces: the machine protocol first, then NVS,
        ' then DMS.
        MachineInterface.Close()
        With clsPlattformDependent.Hardware
            .NVSController.ShutDown()
            .NVSController.StopServer()
            .DMSCtrl.StopServer()
        End With
    End Sub

    ''' <summary>
    ''' Shared between the two ToolClient events; each Set releases one pending wait.
    ''' </summary>
    Private Shared m_ToolClientDone As New AutoResetEvent(False)

    ''' <summary>
    ''' ToolClient raises its wait time when a request starts and 0 when it ends; the caller reads
    ''' the result right after the first event, so the first waits for the second.
    ''' </summary>
    Private Shared Sub OnToolClientEvent(ByVal WaitTimeInMS As Integer)
        ' The start event blocks its own thread until the end event sets the signal, or until the
        ' given time has passed. For example, 5000 waits at most 5 s even if the 0 event never
        ' comes.
        If WaitTimeInMS = 0 Then m_ToolClientDone.Set() Else m_ToolClientDone.WaitOne(WaitTimeInMS)
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' The beat stops first, so no beat runs during the saving and shutdown below.
        m_BeatTimer.Stop()
        RemoveHandler Base.OPCUAAction, AddressOf OnOPCUAAction
        RemoveHandler Base.Tools.ActivToolChanged, AddressOf OnActivToolChanged
        RemoveHandler Base.SystemState.OperationModeChanged, AddressOf OnOperationModeChanged
        ' A process start still open in the logbook gets its end here, and the shared flag goes
        ' back to False.
        If s_ProcessLogged Then
            Base.Tools.ActiveTool.Logbook.LogProcessEnd()
            s_ProcessLogged = False
        End If
        ' Pending settings and mould changes are saved before the interfaces close.
        If Base.SystemSettings.ChangesMade Then Base.SystemSettings.Save()
        If Base.Tools.ActiveTool.ChangesMade Then Base.Tools.ActiveTool.Save()
        StopInterfaces()
    End Sub

    ''' <summary>
    ''' Restarts the beat; called after the system time was set.
    ''' </summary>
    Public Sub ResetTimer()
        ' May be called off the UI thread. The call is then posted to the UI thread, which owns
        ' the timer, and this call returns.
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf ResetTimer))
            Return
        End If
        ' Stop followed by Start makes the next tick come a full interval from now.
        m_BeatTimer.Stop()
        m_BeatTimer.Start()
        ' The auto logoff countdown is restarted too, but only while someone is logged on.
        If Base.IsUserLoggedOn Then Base.ResetAutoLogOffProcess()
    End Sub

#Region "Beat"
    Private Sub m_BeatTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_BeatTimer.Tick
        ' A lost pairing is reported as the "Disconnect" error the general error handler expects.
        If Base.Hardware.PairingDisconnect Then
            ' The beat stops before the throw, so the error is not raised again each second.
            m_BeatTimer.Stop()
            Throw New Exception("Disconnect")
        End If
        ' Sampled before the beat, so the report is exported only on the one beat where the mode
        ' changes to DiagnoseFinished.
        Dim Finished As Boolean = Base.SystemState.SystemDiagMode = SellatorBase.eSystemDiagMode.DiagnoseFinished
        Beat(Base.Hardware)
        If Not Finished AndAlso Base.SystemState.SystemDiagMode = SellatorBase.eSystemDiagMode.DiagnoseFinished Then ExportDiagnosticReport()
        ' Checked on every beat; when SellatorBase reports an auto logoff is due, the user is
        ' logged off.
        If Base.isDOAutoLOGOFF Then Base.Logoff()
        m_Box.SystemBeat()
        UpdateView()
    End Sub

    ''' <summary>
    ''' One controller beat without the window: the zone join (out before the hardware beat, so
    ''' modes and set points go out in the same beat), the run sequences, the state beat, the alarm
    ''' output, the logbook and saving what reports changes.
    ''' </summary>
    Public Shared Sub Beat(ByVal hw As Device)
        Dim tool As Tool = Base.Tools.ActiveTool
        JoinZones(tool, hw)
        With Base.SystemState
            ' The hardware beat is told whether zones are on.
            hw.SystemBeat(.OperationMode = SellatorBase.eOperationMode.RegulationZonesOn)
            Select Case .OperationMode
                Case SellatorBase.eOperationMode.RegulationZonesOn
                    RunRegulation(tool)
                Case SellatorBase.eOperationMode.DiagnoseStarted
                    RunDiagnosis(tool)
            End Select
            ' In every other operation mode, each zone that is not already stopped is set to
            ' stopped. Zones already stopped are not set again.
            If .OperationMode <> SellatorBase.eOperationMode.RegulationZonesOn Then
                For Each zn As Zone In tool.Zones
                    If zn.RunMode <> SellatorBase.eZoneRunMode.zrmStopped Then zn.SetRunMode(SellatorBase.eZoneRunMode.zrmStopped)
                Next
            End If
            .GUISystemBeat()
        End With
        SetAlarmOutputs(hw)
        ' Saved on every beat that reports changes, so an edit is written within about one second.
        If clsMain.isLOGBOOKFeatureEnabled Then WriteLogbook(tool)
        If Base.SystemSettings.ChangesMade Then Base.SystemSettings.Save()
        If tool.ChangesMade Then tool.Save()
    End Sub

    ''' <summary>
    ''' Joins each mould zone with the heating module zone at its hardware position. In: temperature
    ''' (a value above clsMain.MaxSensortTemp is a sensor break), rate level, current, status word and
    ''' error bits. Out: the module mode from the operation mode, the effective set point to
    ''' HeatingTempSetpoint (ZoneMode 2) and the effective rate level to HeatingOutput (ZoneMode 1),
    ''' each when the zone reports it changed.
    ''' </summary>
    Public Shared Sub JoinZones(ByVal tool As Tool, ByVal hw As Device)
        For Each zn As Zone In tool.Zones
            ' ZoneIndex counts from 0 and module zones from 1, so ZoneIndex 0 joins module zone 1.
            ' A mould zone with no module zone gets neither inputs nor outputs.
            Dim dz As DeviceZone = hw.Zones.GetZoneByNo(zn.ZoneIndex + 1)
            If dz Is Nothing Then Continue For

            zn.CANUpdateTempActualValue(dz.TempActual, clsMain.MaxSensortTemp)
            zn.CANUpdateRateLevel(dz.RatelevelActual)
            zn.CANUpdateCurrentActualValue(dz.CurrentActual)
            zn.CANUpdateCANSummaryZoneState(dz.RuntimeStatusWord2)
            zn.CANUpdateIsTRIACError(dz.CheckZoneError(DeviceZone.eZoneError.zeHeatingElementError))
            zn.CANUpdateIsSensorBreakError(dz.CheckZoneError(DeviceZone.eZoneError.zeSensorError))
            zn.CANUpdateIsWatchDogError(dz.CheckZoneError(DeviceZone.eZoneError.zeDeviceError))
            zn.CANUpdateIsPolError(dz.CheckZoneError(DeviceZone.eZoneError.zeTooHighLeakCurrent))
            zn.CANUpdateIsCableBreak(dz.CheckZoneError(DeviceZone.eZoneError.zeCableBreak))
            zn.CANUpdateIsPhaseError(dz.CheckZoneError(DeviceZone.eZoneError.zePhaseError))
            zn.CANUpdateIsKTYError(dz.CheckZoneError(DeviceZone.eZoneError.zeKTYError))

            ' An adaption ends when the module has dropped back to off with its result. The first
            ' seconds are skipped, so a result left from an earlier adaption does not count.
            If zn.isAdaptionInProcess AndAlso zn.RunModeDuration > 2 AndAlso dz.OperationMode = DeviceZone.eOperationMode.Off AndAlso
                (dz.LastAdaptionResult = DeviceZone.eAdaptionResult.Successful OrElse dz.LastAdaptionResult = DeviceZone.eAdaptionResult.Unsuccessful) Then
                ' Both results end the adaption and return the zone to automatic running; only
                ' Successful marks the adaption done.
                zn.isAdaptionDone = dz.LastAdaptionResult = DeviceZone.eAdaptionResult.Successful
                zn.SetRunMode(SellatorBase.eZoneRunMode.zrmRunningAutoStarted)
            End If

            Dim mode As DeviceZone.eOperationMode = DeviceModeFor(zn)
            ' The mode is written only when it differs, so an unchanged mode is not sent again
            ' each beat.
            If dz.OperationMode <> mode Then dz.OperationMode = mode
            ' Set point and rate level are written only on beats where the zone reports a change.
            If zn.CANBusTempSetPointEffectivChanged Then
                dz.Values.GetPublicValue(CANBusValue.eValueType.HeatingTempSetpoint).SendWriteRequest(zn.CANTempSetPointEffectiv)
            End If
            If zn.CANBusRateLevelEffectivChanged Then
                dz.Values.GetPublicValue(CANBusValue.eValueType.HeatingOutput).SendWriteRequest(zn.CANRateLevelEffectiv)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Off for inactive and monitoring zones and with zones off; with zones on Diagnostic (module
    ''' ZoneMode 3) while the zone adapts, AdaptionAfterCommissioning (ZoneMode 1, fixed rate level)
    ''' for manual, parallel or sensor-fault zones, else Normal (ZoneMode 2, closed loop); during a
    ''' diagnosis the zone under test runs its step rate levels in ZoneMode 1.
    ''' </summary>
    Private Shared Function DeviceModeFor(ByVal zn As Zone) As DeviceZone.eOperationMode
        ' Inactive and monitoring zones are Off in every operation mode.
        If Not zn.isActiv OrElse zn.ZoneTyp = SellatorBase.eZoneTyp.ztMonitoring Then Return DeviceZone.eOperationMode.Off
        Select Case Base.SystemState.OperationMode
            Case SellatorBase.eOperationMode.RegulationZonesOn
                If zn.isAdaptionInProcess Then Return DeviceZone.eOperationMode.Diagnostic
                If zn.isAdjusterModeSummary Then Return DeviceZone.eOperationMode.AdaptionAfterCommissioning
                Return DeviceZone.eOperationMode.Normal
            Case SellatorBase.eOperationMode.DiagnoseStarted
                ' A zone with ActualStep 0 is not under test and falls through to Off.
                If zn.Diagnostic.ActualStep > 0 Then Return DeviceZone.eOperationMode.AdaptionAfterCommissioning
        End Select
        Return DeviceZone.eOperationMode.Off
    End Function

    ''' <summary>
    ''' Zones switched on: start-up, adaption, heat-up, heat-through, then regulating.
    ''' </summary>
    Private Shared Sub RunRegulation(ByVal tool As Tool)
        With Base.SystemState
            ' Each beat runs at most one step of the sequence. A step may set the next mode, and
            ' that mode's case runs on the next beat. For example, with start-up disabled,
            ' ZonesSwitchedOn moves to StartupFinishedOrDisabled on the first beat, and the
            ' adaption decision follows on the second.
            Select Case .SystemRegulationMode
                Case SellatorBase.eSystemRegulationMode.ZonesSwitchedOn
                    ' The flag that the alarm band was reached once is cleared each time the zones
                    ' are switched on.
                    tool.ResetFlaghasReachedAlarmBandOneTime()
                    .SystemRegulationMode = If(tool.isStartupEnabled, SellatorBase.eSystemRegulationMode.StartUpInProcess, SellatorBase.eSystemRegulationMode.StartupFinishedOrDisabled)
                Case SellatorBase.eSystemRegulationMode.StartUpInProcess
                    If .isStartupWaitingTimeElapse Then .SystemRegulationMode = SellatorBase.eSystemRegulationMode.StartupFinishedOrDisabled
                Case SellatorBase.eSystemRegulationMode.StartupFinishedOrDisabled
                    ' Both tool conditions must hold; otherwise adaption is skipped and heat-up
                    ' comes next.
                    If tool.isAutomaticAdaptionNesassary() AndAlso tool.isAdaptionNesassary Then
                        For Each zn As Zone In tool.Zones
                            ' Only active zones that need adaption and can adapt are started.
                            If zn.isActiv AndAlso zn.isAdaptionNecessaryANDPossible Then zn.SetRunMode(SellatorBase.eZoneRunMode.zrmAdaptionStarting)
                        Next
                        .SystemRegulationMode = SellatorBase.eSystemRegulationMode.AdaptionInProcess
                    Else
                        .SystemRegulationMode = SellatorBase.eSystemRegulationMode.AdaptionFinishedOrNotNecessaryOrInitHeatUp
                    End If
                Case SellatorBase.eSystemRegulationMode.AdaptionInProcess
                    ' Waits until no zone of the mould is still adapting.
                    If Not tool.isAdaptionInProcess Then .SystemRegulationMode = SellatorBase.eSystemRegulationMode.AdaptionFinishedOrNotNecessaryOrInitHeatUp
                Case SellatorBase.eSystemRegulationMode.AdaptionFinishedOrNotNecessaryOrInitHeatUp
                    ' The heat-up uses the reduction set point only if a reduction is running at
                    ' this moment.
                    Dim mode As SellatorBase.eHeatUpMode = If(.ReductionInProcess, SellatorBase.eHeatUpMode.hmReduction, SellatorBase.eHeatUpMode.hmNormalSetPoint)
                    ' When InitHeatUp returns False, heat-up is skipped and the next beat goes on
                    ' to heat-through.
                    .SystemRegulationMode = If(tool.InitHeatUp(mode), SellatorBase.eSystemRegulationMode.HeatupInProcess, SellatorBase.eSystemRegulationMode.HeatupFinishedOrDisabled)
                Case SellatorBase.eSystemRegulationMode.HeatupInProcess
                    ' RunHeatUp is called once per beat and returns False when the heat-up is
                    ' over.
                    If Not tool.RunHeatUp() Then .SystemRegulationMode = SellatorBase.eSystemRegulationMode.HeatupFinishedOrDisabled
                Case SellatorBase.eSystemRegulationMode.HeatupFinishedOrDisabled
                    ' A heat-through time of 0 skips heat-through and goes straight to regulating.
                    If tool.HeatThroughingTimeSeconds <> 0 Then
                        ' The heat-through start is stamped with the current time.
                        tool.HeatThroughStartTime = Now
                        .SystemRegulationMode = SellatorBase.eSystemRegulationMode.HeatThroughInProcess
                    Else
                        .SystemRegulationMode = SellatorBase.eSystemRegulationMode.Regulating
                    End If
                Case SellatorBase.eSystemRegulationMode.HeatThroughInProcess
                    If .isHeatThroughWaitingTimeElapse Then .SystemRegulationMode = SellatorBase.eSystemRegulationMode.Regulating
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Diagnosis: the active heating zones, sorted by current, run the zone diagnostic's steps one
    ''' zone after the other; the current at the 100 % step is the zone's installed current.
    ''' </summary>
    Private Shared Sub RunDiagnosis(ByVal tool As Tool)
        With Base.SystemState
            Select Case .SystemDiagMode
                Case SellatorBase.eSystemDiagMode.DiagnoseStarted
                    Dim zones As New List(Of Zone)
                    For Each zn As Zone In tool.Zones
                        ' The diagnostic state of every zone is reset, including zones that are
                        ' not tested.
                        zn.Diagnostic.ResetZoneState()
                        If zn.isActiv AndAlso zn.ZoneTyp <> SellatorBase.eZoneTyp.ztMonitoring Then zones.Add(zn)
                    Next
                    ' List.Sort uses Zone's own comparison, so Zone must provide one.
                    zones.Sort()
                    .DiagZonesSortedByCurrent = zones
                    .DiagZoneIdx = 0
                    ' With no zones to test, the diagnosis finishes at once, and the tick then
                    ' exports the report.
                    If zones.Count = 0 Then
                        .SystemDiagMode = SellatorBase.eSystemDiagMode.DiagnoseFinished
                    Else
                        ' Step 1 on the first zone is what makes DeviceModeFor drive that zone.
                        zones(0).Diagnostic.ActualStep = 1
                        .SystemDiagMode = SellatorBase.eSystemDiagMode.DiagnoseInProccess
                    End If
                Case SellatorBase.eSystemDiagMode.DiagnoseInProccess
                    Dim zn As Zone = .DiagZonesSortedByCurrent(.DiagZoneIdx)
                    With zn.Diagnostic
                        ' On every beat while the step is at 100 %, the installed current is set
                        ' again from the actual current, so the last reading of that step stays.
                        If .StepRateLevel = 100 Then zn.CANUpdateCurrentInstalledValue(zn.CurrentActualValue)
                        ' A step holds until StepDuration seconds have passed since it started.
                        If (Now - .ActualStepStartTime).TotalSeconds < .StepDuration Then Return
                        ' Advances within the zone and returns. For example, with DiagStepsCount 3
                        ' the zone runs steps 1, 2 and 3, and only after step 3 has run its full
                        ' time does it return to 0.
                        If .ActualStep < .DiagStepsCount Then
                            .ActualStep += 1
                            Return
                        End If
                        ' Step 0 puts the finished zone back to Off through DeviceModeFor.
                        .ActualStep = 0
                    End With
                    ' The next zone in current order starts at step 1; after the last zone the
                    ' diagnosis is finished.
                    If .DiagZoneIdx + 1 < .DiagZonesSortedByCurrent.Count Then
                        .DiagZoneIdx += 1
                        .DiagZonesSortedByCurrent(.DiagZoneIdx).Diagnostic.ActualStep = 1
                    Else
                        .SystemDiagMode = SellatorBase.eSystemDiagMode.DiagnoseFinished
                    End If
            End Select
        End With
    End Sub

    ''' <summary>
    ''' The report of a finished diagnosis goes to the stick or the server as mould.FDF; one that
    ''' exists already is replaced only when the operator agrees.
    ''' </summary>
    Private Sub ExportDiagnosticReport()
        Dim tool As Tool = Base.Tools.ActiveTool
        ' Without a stick or a reachable server there is nowhere to write, so nothing is exported.
        If Not clsMain.isUSBStickAvailable() AndAlso Not Base.Tools.isToolServerAvailable Then Return
        ' The call with True decides whether to ask. When it returns False, the operator is asked,
        ' and any answer but Yes ends here; otherwise the call with False writes the report.
        If Not tool.ExportDiagnosticReport(True) AndAlso clsMain.ShowMessagebox(Base.Language.GetText("msgOverwriteReport", "The diagnosis report exists already. Overwrite it?") & " " & tool.Name,
                                                                                 Base.Language.GetText("btnDiagnosis", "Diagnosis"), MessageBoxButtons.YesNo) <> DialogResult.Yes Then Return
        tool.ExportDiagnosticReport(False)
    End Sub

    ''' <summary>
    ''' The alarm contact follows SystemState's alarm 1 condition and clsMain's NVS, DMS and interface
    ''' monitoring conditions, inverted by the setting. Returns the alarm state.
    ''' </summary>
    Public Shared Function SetAlarmOutputs(ByVal hw As Device) As Boolean
        Dim alarm As Boolean = Base.SystemState.isAlarm1ContactCondition OrElse clsMain.isNVSAlarmCondition() OrElse
            clsMain.isDMSAlarmCondition() OrElse clsMain.isInterfaceMonitoringAlarmCondition()
        ' Xor applies the inversion. For example, an alarm with AlarmContactInverse True gives
        ' True Xor True = False on the contact.
        hw.SetOutputContact(Device.eOutputContact.alarm, alarm Xor Base.SystemSettings.AlarmContactInverse)
        Return alarm
    End Function

    Private Shared Sub WriteLogbook(ByVal tool As Tool)
        With Base.SystemState
            Dim running As Boolean = .OperationMode = SellatorBase.eOperationMode.RegulationZonesOn
            ' Start and end are logged only when the zone state changes. The flag is Shared, so
            ' FormClosing can log the matching end.
            If running <> s_ProcessLogged Then
                If running Then tool.Logbook.LogProcessStart() Else tool.Logbook.LogProcessEnd()
                s_ProcessLogged = running
            End If
            If Not running Then Return
            ' Boost and reduction states are passed to the logbook on every beat while the zones
            ' are on.
            tool.Logbook.LogBoostActivation(.BoostInProcess)
            tool.Logbook.LogReductionActivation(.ReductionInProcess)
            ' Zone errors are logged only once the system reports it is ready to log, and only for
            ' active zones.
            If Not .isSystemReadyToLOG Then Return
            For Each zn As Zone In tool.Zones
                If zn.isActiv Then
                    ' The temperatures are rounded to whole numbers by CInt before they are
                    ' logged.
                    tool.Logbook.LogTempError(zn.No, CInt(zn.TempSetPoint), CInt(zn.TempActualValue), zn.isTempWarning)
                    tool.Logbook.LogCurrentError(zn.No, zn.CurrentSetPoint, zn.CurrentActualValue, zn.isCurrentWarning)
                End If
            Next
        End With
    End Sub
#End Region

#Region "Events"
    Private Sub OnActivToolChanged(ByVal NewTool As Tool)
        ' Mould changes may be raised off the UI thread. The call is then posted to the UI thread
        ' with the same tool, and this call returns.
        If InvokeRequired Then
            BeginInvoke(New Tools.ActivToolChangedEventHandler(AddressOf OnActivToolChanged), NewTool)
            Return
        End If
        ' The box layout is chosen from the new mould's zone count.
        m_Box.SetTool(NewTool, BoxTypeFor(NewTool.Zones.Count))
        With clsPlattformDependent.Hardware
            ' The Nothing checks let this run even when the DMS or NVS controller does not exist.
            If .DMSCtrl IsNot Nothing Then .DMSCtrl.m_DmsData = NewTool.DmsData
            NewTool.DmsData.HandleToolChange()
            ' The NVS controller gets the new mould's control type, cast to its own enum, and its
            ' way sensor length.
            If .NVSController IsNot Nothing Then .NVSController.SendConfig(CType(NewTool.NVSType, NVSController.eControlType), NewTool.NVSWaySensorLenght)
        End With
        UpdateView()
    End Sub

    Private Sub OnOperationModeChanged()
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf OnOperationModeChanged))
            Return
        End If
        If clsPlattformDependent.Hardware.DMSCtrl IsNot Nothing Then
            ' The DMS controller is told whether the zones are on and whether the mould has any
            ' NVS channels.
            clsPlattformDependent.Hardware.DMSCtrl.ChangedRunMode(Base.SystemState.OperationMode = SellatorBase.eOperationMode.RegulationZonesOn, Base.Tools.ActiveTool.NVSChannels.Count > 0)
        End If
        UpdateView()
    End Sub

    Private Sub OnOPCUAAction(ByVal Action As SellatorBase.eOPCUAAction, ByVal Value As Object)
        If InvokeRequired Then
            ' OPC UA actions may arrive off the UI thread, so they are posted to it with the same
            ' arguments.
            BeginInvoke(New SellatorBase.OPCActionEventHandler(AddressOf OnOPCUAAction), Action, Value)
            Return
        End If
        ApplyOPCUAAction(Action, Value)
        Select Case Action
            Case SellatorBase.eOPCUAAction.Identify
                ' The window is brought forward so the identify message is seen.
                Activate()
                clsMain.ShowMessagebox(Base.Language.GetText("msgIdentify", "This device was identified by OPC UA."), "OPC UA")
            Case SellatorBase.eOPCUAAction.Shutdown
                ' Close runs FormClosing, which saves and stops the interfaces.
                Close()
        End Select
        UpdateView()
    End Sub

    ''' <summary>
    ''' The OPC UA actions that need no window: zones, boost, reduction and the time.
    ''' </summary>
    Public Shared Sub ApplyOPCUAAction(ByVal Action As SellatorBase.eOPCUAAction, ByVal Value As Object)
        ' The time of the last request is stamped for every action, including those no case
        ' handles.
        Base.LastOpcuaRequest = Now
        With Base.SystemState
            Dim zonesOn As Boolean = .OperationMode = SellatorBase.eOperationMode.RegulationZonesOn
            Select Case Action
                Case SellatorBase.eOPCUAAction.ZonesOn
                    ' A repeated ZonesOn leaves the operation mode untouched.
                    If Not zonesOn Then .OperationMode = SellatorBase.eOperationMode.RegulationZonesOn
                Case SellatorBase.eOPCUAAction.ZonesOff
                    .OperationMode = SellatorBase.eOperationMode.RegulationZonesOff
                Case SellatorBase.eOPCUAAction.BoostOn
                    ' Boost and reduction can be switched on only while the zones are on;
                    ' switching them off always works.
                    If zonesOn Then .EnableBoost(True)
                Case SellatorBase.eOPCUAAction.BoostOff
                    .DisableBoost()
                Case SellatorBase.eOPCUAAction.ReducionOn
                    If zonesOn Then .EnableReduction(True)
                Case SellatorBase.eOPCUAAction.ReductionOff
                    .DisableReduction()
                Case SellatorBase.eOPCUAAction.SetTime
                    ' The time is sent as UTC; setting it waits 2 s, so it runs off the UI thread.
                    Dim newTime As DateTime = CDate(Value)
                    ' The lambda captures newTime. A background thread does not keep the process
                    ' alive if the window closes first.
                    Dim t As New Thread(Sub() frmSystemDateTime.DelayedSetSystemDateTime(newTime, True))
                    t.IsBackground = True
                    t.Start()
            End Select
        End With
    End Sub

    Private Sub m_Box_ZoneClick(ByVal CurrentZone As Zone) Handles m_Box.ZoneClick
        ' The zone dialog is made on first use and then reused through clsMain.
        If clsMain.frmZoneDialog Is Nothing Then clsMain.frmZoneDialog = New frmZoneDialog
        clsMain.frmZoneDialog.ShowZoneDialog(CurrentZone)
        ' The box is redrawn after the dialog, so changes made in it show at once.
        m_Box.Refresh()
    End Sub
#End Region

#Region "View"
    Private Shared Function BoxTypeFor(ByVal ZoneCount As Integer) As SellatorBox.eBoxType
        ' Enum.GetValues returns the values sorted by value. The first type whose value is at
        ' least the zone count wins; bt104 is never chosen, and bt196 is the fallback when none
        ' fits.
        For Each bt As SellatorBox.eBoxType In [Enum].GetValues(GetType(SellatorBox.eBoxType))
            If bt >= ZoneCount AndAlso bt <> SellatorBox.eBoxType.bt104 Then Return bt
        Next
        Return SellatorBox.eBoxType.bt196
    End Function

    Private Sub UpdateView()
        With Base.SystemState
            Dim zonesOn As Boolean = .OperationMode = SellatorBase.eOperationMode.RegulationZonesOn
            btnZones.Checked = zonesOn
            btnDiag.Checked = .OperationMode = SellatorBase.eOperationMode.DiagnoseStarted
            ' Diagnosis cannot be toggled while the zones are on, and boost and reduction only
            ' work while they are on.
            btnDiag.Enabled = Not zonesOn
            btnBoost.Checked = .BoostState <> SellatorBase.eBoostState.asDisabled
            btnBoost.Enabled = zonesOn
            btnReduction.Checked = .ReductionState <> SellatorBase.eReductionState.asDisabled
            btnReduction.Enabled = zonesOn
            ' Confirm is offered only while a reduction timer runs or a reduction was started
            ' externally.
            btnConfirm.Enabled = .ReductionState = SellatorBase.eReductionState.asTimerStarted OrElse .ReductionState = SellatorBase.eReductionState.asEnabledExternal
            btnLogon.Checked = Base.IsUserLoggedOn
            ' Shows the diagnosis step in diagnostic mode, otherwise the regulation step, by the
            ' enum names.
            Dim state As String = If(.isDiagnosticMode, .SystemDiagMode.ToString, .SystemRegulationMode.ToString)
            m_labStatus.Text = Base.Tools.ActiveTool.Name & "   " & state & " " & .RemainingBoostTimeText & .RemainingReductionTimeText & vbCrLf & Base.UserLevelText
        End With
    End Sub
#End Region

#Region "Operator buttons"
    Private Sub btnZones_Click(ByVal sender As Object, ByVal e As EventArgs)
        With Base.SystemState
            ' A press while the zones are on always switches them off directly; only switching on
            ' depends on the start type.
            If .OperationMode = SellatorBase.eOperationMode.RegulationZonesOn Then
                .OperationMode = SellatorBase.eOperationMode.RegulationZonesOff
                Return
            End If
            Select Case Base.SystemSettings.StartType
                Case SellatorBase.eStartType.StartWithTimer
                    ' Any other result of the start timer dialog leaves the zones off.
                    Select Case New frmStartTimer().ShowStartTimerDialog()
                        Case frmStartTimer.eStartTimerResult.StartNormal
                            .OperationMode = SellatorBase.eOperationMode.RegulationZonesOn
                        Case frmStartTimer.eStartTimerResult.StartWithReduction
                            .OperationMode = SellatorBase.eOperationMode.RegulationZonesOn
                            ' The zones are switched on first, then the reduction is enabled.
                            .EnableReduction(False)
                    End Select
                Case SellatorBase.eStartType.DirectStartWithReduction
                    .OperationMode = SellatorBase.eOperationMode.RegulationZonesOn
                    .EnableReduction(False)
                Case Else
                    .OperationMode = SellatorBase.eOperationMode.RegulationZonesOn
            End Select
        End With
    End Sub

    Private Sub btnDiag_Click(ByVal sender As Object, ByVal e As EventArgs)
        With Base.SystemState
            ' Toggles between started and stopped, so a second press ends a running diagnosis.
            .OperationMode = If(.OperationMode = SellatorBase.eOperationMode.DiagnoseStarted, SellatorBase.eOperationMode.DiagnoseStopped, SellatorBase.eOperationMode.DiagnoseStarted)
        End With
    End Sub

    Private Sub btnBoost_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Base.SystemState.BoostState = SellatorBase.eBoostState.asDisabled Then Base.SystemState.EnableBoost(False) Else Base.SystemState.DisableBoost()
    End Sub

    Private Sub btnReduction_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Base.SystemState.ReductionState = SellatorBase.eReductionState.asDisabled Then Base.SystemState.EnableReduction(False) Else Base.SystemState.DisableReduction()
    End Sub

    Private Sub btnConfirm_Click(ByVal sender As Object, ByVal e As EventArgs)
        Base.SystemState.ConfirmReduction()
    End Sub

    Private Sub btnLogon_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Base.IsUserLoggedOn Then
            Base.Logoff()
        Else
            ' The login dialog is made once and reused through clsMain.
            If clsMain.frmLogin Is Nothing Then clsMain.frmLogin = New frmLogin
            clsMain.frmLogin.ShowLoginDialog()
        End If
        UpdateView()
    End Sub

    Private Sub btnDateTime_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim dlg As New frmSystemDateTime
        dlg.ShowSystemDateTimeDialog()
    End Sub

    Private Sub btnPictures_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim dlg As New frmPictureDialog
        dlg.ShowPictureDialog(Base.Tools.ActiveTool)
        m_Box.Refresh()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' With the mould panel open, the mould management help is shown; otherwise the zone box
        ' help is shown.
        clsMain.ShowHelpBox(If(m_pnlMoulds.Visible, SellatorBase.eHelpTyp.htToolManagement, SellatorBase.eHelpTyp.htBox))
    End Sub

    Private Sub btnService_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim dlg As New frmVarioDebug
        dlg.ShowDialog()
        ' The setting is read again after the dialog closes, so a change made there takes effect
        ' at once.
        btnService.Visible = Base.AdvancedSettings.ExtraDebugButtons
    End Sub
#End Region

#Region "Moulds"
    Private Sub btnMoulds_Click(ByVal sender As Object, ByVal e As EventArgs)
        m_pnlMoulds.Visible = True
        FillMouldList(SellatorBase.eToolLocation.tlLocal)
    End Sub

    Private Sub btnMouldClose_Click(ByVal sender As Object, ByVal e As EventArgs)
        m_pnlMoulds.Visible = False
    End Sub

    Private Sub btnLocal_Click(ByVal sender As Object, ByVal e As EventArgs)
        FillMouldList(SellatorBase.eToolLocation.tlLocal)
    End Sub

    Private Sub btnUSB_Click(ByVal sender As Object, ByVal e As EventArgs)
        FillMouldList(SellatorBase.eToolLocation.tlUSB)
    End Sub

    Private Sub btnServer_Click(ByVal sender As Object, ByVal e As EventArgs)
        FillMouldList(SellatorBase.eToolLocation.tlServer)
    End Sub

    Private Sub FillMouldList(ByVal Location As SellatorBase.eToolLocation)
        m_lstMoulds.Items.Clear()
        ' An absent stick or a silent server drops back to the local list, after the helper has
        ' shown its warning.
        If Location = SellatorBase.eToolLocation.tlUSB AndAlso Not USBStickPresent() Then Location = SellatorBase.eToolLocation.tlLocal
        If Location = SellatorBase.eToolLocation.tlServer AndAlso Not ToolServerAnswers() Then Location = SellatorBase.eToolLocation.tlLocal
        m_MouldLocation = Location
        ' Only a stick or server list that was actually shown changes where Copy sends local
        ' moulds.
        If Location <> SellatorBase.eToolLocation.tlLocal Then m_CopyTarget = Location
        btnLocal.Checked = Location = SellatorBase.eToolLocation.tlLocal
        btnUSB.Checked = Location = SellatorBase.eToolLocation.tlUSB
        btnServer.Checked = Location = SellatorBase.eToolLocation.tlServer
        For Each item As ToolFileItem In Base.Tools.GetToolFileItems(Location)
            m_lstMoulds.Items.Add(item)
        Next
    End Sub

    Private Function USBStickPresent() As Boolean
        If Base.isUSBStickAvailable Then Return True
        clsMain.ShowMessagebox(Base.Language.GetText("msgNoUSBStick", "No USB stick found."), Base.Language.GetText("msgWarning", "Warning"))
        Return False
    End Function

    Private Function ToolServerAnswers() As Boolean
        ' The server counts as reachable when it returns any list, even an empty one.
        If Base.ToolClient.GetListFromServer() IsNot Nothing Then Return True
        clsMain.ShowMessagebox(Base.Language.GetText("msgNoToolServer", "The tool server does not answer."), Base.Language.GetText("msgWarning", "Warning"))
        Return False
    End Function

    Private Sub btnLoad_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim item As ToolFileItem = TryCast(m_lstMoulds.SelectedItem, ToolFileItem)
        If item Is Nothing Then Return
        ' A mould on the stick or the server is copied to the device first.
        If item.Location <> SellatorBase.eToolLocation.tlLocal AndAlso Not CopyMould(item, SellatorBase.eToolLocation.tlLocal) Then Return
        ' The mould is taken from the local store by file name, so one from the stick or server is
        ' loaded only after its copy has succeeded.
        Base.Tools.ActiveTool = Base.Tools.GetLocalToolByFilename(item.Filename)
        m_pnlMoulds.Visible = False
    End Sub

    Private Sub btnNew_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim name As String = AskMouldName()
        If name = "" Then Return
        ' The call with True decides whether the name is free. When it returns False, a warning is
        ' shown and nothing is created; otherwise the call with False creates the mould.
        If Not Base.Tools.CreateNewTool(name, True) Then
            MouldExists()
            Return
        End If
        Base.Tools.CreateNewTool(name, False)
        ' The new mould becomes the active one, and the local list is shown again.
        Base.Tools.ActiveTool = Base.Tools.GetLocalToolByFilename(name)
        FillMouldList(SellatorBase.eToolLocation.tlLocal)
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        Base.Tools.ActiveTool.Save()
    End Sub

    Private Sub btnSaveAs_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim name As String = AskMouldName()
        If name = "" Then Return
        ' Follows the same check-then-write pattern as New: True decides, False writes, and the
        ' copy under the new name becomes the active mould.
        If Not Base.Tools.ActiveTool.SaveAs(name, True) Then
            MouldExists()
            Return
        End If
        Base.Tools.ActiveTool.SaveAs(name, False)
        Base.Tools.ActiveTool = Base.Tools.GetLocalToolByFilename(name)
        FillMouldList(SellatorBase.eToolLocation.tlLocal)
    End Sub

    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim item As ToolFileItem = TryCast(m_lstMoulds.SelectedItem, ToolFileItem)
        If item Is Nothing Then Return
        ' Names are compared without case. Only the local file of the active mould is protected;
        ' its copies on the stick or server can be deleted.
        If item.Location = SellatorBase.eToolLocation.tlLocal AndAlso item.Toolname.ToUpper = Base.Tools.ActiveTool.Name.ToUpper Then
            clsMain.ShowMessagebox(Base.Language.GetText("msgActiveMouldNoDelete", "The active mould cannot be deleted."), Base.Language.GetText("msgWarning", "Warning"))
            Return
        End If
        If clsMain.ShowMessagebox(Base.Language.GetText("msgDeleteMould", "Delete the mould?") & " " & item.Toolname, Base.Language.GetText("btnMouldDelete", "Delete"), MessageBoxButtons.YesNo) <> DialogResult.Yes Then Return
        item.Delete()
        FillMouldList(m_MouldLocation)
    End Sub

    Private Sub btnCopy_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim item As ToolFileItem = TryCast(m_lstMoulds.SelectedItem, ToolFileItem)
        If item Is Nothing Then Return
        ' A local mould goes to the server when the server list was shown last, otherwise to the
        ' stick, and only if a stick is present. A mould from the stick or server is copied to the
        ' device.
        If item.Location = SellatorBase.eToolLocation.tlLocal AndAlso m_CopyTarget = SellatorBase.eToolLocation.tlServer Then
            If Not CopyMould(item, SellatorBase.eToolLocation.tlServer) Then
                clsMain.ShowMessagebox(Base.Language.GetText("msgMouldNotUploaded", "The server did not take the mould.") & " " & item.LastServerErrorText, Base.Language.GetText("msgWarning", "Warning"))
            End If
        ElseIf item.Location = SellatorBase.eToolLocation.tlLocal Then
            If USBStickPresent() Then CopyMould(item, SellatorBase.eToolLocation.tlUSB)
        Else
            CopyMould(item, SellatorBase.eToolLocation.tlLocal)
        End If
        ' The list shown before the copy is filled again.
        FillMouldList(m_MouldLocation)
    End Sub

    ''' <summary>
    ''' Copies a mould file between the device and the stick or the server; an existing one is
    ''' replaced only when the operator agrees.
    ''' </summary>
    Private Function CopyMould(ByVal item As ToolFileItem, ByVal Target As SellatorBase.eToolLocation) As Boolean
        ' The call with True decides whether to ask first. When it returns False, any answer but
        ' Yes returns False without copying. Otherwise the call with False copies, and its result
        ' is returned.
        If Not item.CopyTo(Target, True) Then
            If clsMain.ShowMessagebox(Base.Language.GetText("msgOverwriteMould", "The mould exists already. Overwrite it?") & " " & item.Toolname, Base.Language.GetText("btnMouldCopy", "Copy"), MessageBoxButtons.YesNo) <> DialogResult.Yes Then Return False
        End If
        Return item.CopyTo(Target, False)
    End Function

    Private Function AskMouldName() As String
        If clsMain.frmTextValueInput Is Nothing Then clsMain.frmTextValueInput = New frmTextValueInput
        Dim name As String = ""
        ' A cancel returns an empty name, which makes every caller stop.
        If clsMain.frmTextValueInput.ShowTextValueInputDialog(Base.Language.GetText("msgMouldName", "Mould name"), name, True) <> DialogResult.OK Then Return ""
        ' Blanks are trimmed, so a name of only spaces also returns empty.
        Return name.Trim
    End Function

    Private Sub MouldExists()
        clsMain.ShowMessagebox(Base.Language.GetText("msgMouldExists", "A mould of this name exists already."), Base.Language.GetText("msgWarning", "Warning"))
    End Sub
#End Region

End Class
