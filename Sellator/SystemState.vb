''' <summary>
''' Keeps the machine's run-time state: the operation mode, the regulation and diagnosis sub-modes,
''' and the boost and reduction (setback) state machines with their timers, alarm-contact results
''' and interface-monitoring timestamps. Most timed behaviour moves forward only in GUISystemBeat,
''' which recomputes remaining boost, reduction and switch-off times from stored start stamps and
''' then refreshes both cached alarm-contact results. The mode setters and the Enable/Disable
''' methods only set states and stamps, and most of them raise OperationModeChanged. Configured
''' durations, zones and error flags are read live from clsMain.Base.Tools.ActiveTool, so its values
''' decide every countdown.
''' </summary>
Public Class SystemState

    ''' <summary>
    ''' Raised by the OperationMode setter, EnableBoost, DisableBoost, EnableReduction,
    ''' ConfirmReduction and DisableReduction, and by GUISystemBeat when the boost timer or the
    ''' reduction timer runs out. Reset and the untimed jump of the reduction to asEnabledExternal
    ''' change state without raising it.
    ''' </summary>
    Public Event OperationModeChanged()

#Region "ConstDiag"

#End Region

#Region "Variables"


    Private m_ChangesMade As Boolean = False
    Private m_BoostState As eBoostState
    Private m_ReductionState As eReductionState

    ''' <summary>
    ''' One flag serves both boost and reduction, so whichever of EnableBoost or EnableReduction was
    ''' called last sets it.
    ''' </summary>
    Private m_BoostReductionExternalActivated As Boolean
    ''' <summary>
    ''' Set only when the boost setpoint condition is met in GUISystemBeat, not in EnableBoost, so
    ''' the boost countdown starts after the wait for the setpoint.
    ''' </summary>
    Private m_BoostStartTime As Date
    Private m_ReductionActivationTime As Date
    Private m_OperationMode As eOperationMode = eOperationMode.RegulationZonesOff
    Private m_ActualSynchronisationStepTemp As Double
    ''' <summary>
    ''' Remaining boost time, recomputed on each beat while the boost runs and the boost timer is
    ''' enabled; set to Nothing, which is a zero TimeSpan, when the boost ends.
    ''' </summary>
    Private m_RemainingTime As TimeSpan
    Private m_RemainingReductionTime As TimeSpan
    Private m_DiagZoneIdx As Integer
    Private m_DiagHeatupZones As List(Of Zone)
    Private m_DiagZonesSortedByCurrent As List(Of Zone)
    Private m_SwitchOffActivationTime As Date
    Private m_SwitchOffRemainingTime As TimeSpan
    Private m_AutoSwitchOffActivated As Boolean = False
    Private m_SystemRunMode As eSystemRegulationMode
    Private m_SystemDiagMode As eSystemDiagMode
    Private m_StartupStartTime As Date

    ''' <summary>
    ''' The two alarm-contact results are cached here and change only when
    ''' CalculateIsAlarm1ContactCondition or CalculateIsAlarm2ContactCondition runs.
    ''' </summary>
    Private m_isAlarm1ContactCondition As Boolean
    Private m_isAlarm2ContactCondition As Boolean

    ''' <summary>
    ''' Set by CalculateIsAlarm1ContactCondition on the first evaluation without any zone warning;
    ''' cleared by the OperationMode setter, EnableBoost and EnableReduction. isSystemReadyToLOG
    ''' depends on it.
    ''' </summary>
    Private m_TempBandReachedOneTime As Boolean = False
    Private m_ContractorOverwrite As Boolean = False
    ''' <summary>
    ''' Nothing gives Date.MinValue, so until the first stamp the SGM wait counts as long
    ''' overstepped.
    ''' </summary>
    Private m_LastSGMReadyTime As Date = Nothing
    ''' <summary>
    ''' Stays False until NewInterfaceConnection runs, so the two-minute interface check cannot
    ''' report an error before the first connection.
    ''' </summary>
    Private m_InterfaceMonitoringInitialized As Boolean
    Private m_LastInterfaceConnection As Date = Nothing
    Private m_OPCUAClientCount As Integer
#End Region


    ''' <summary>
    ''' Friend, so instances can be created only inside this assembly; all initial values come from
    ''' the field initializers.
    ''' </summary>
    Friend Sub New()



    End Sub

    Public Property ContractorOverwrite() As Boolean
        Get
            Return m_ContractorOverwrite
        End Get
        Set(ByVal value As Boolean)
            m_ContractorOverwrite = value
        End Set
    End Property

    ''' <summary>
    ''' The getter creates an empty list when none is set, so it does not return Nothing, even after
    ''' Nothing was assigned through the setter.
    ''' </summary>
    Public Property DiagZonesSortedByCurrent() As List(Of Zone)
        Get
            If (m_DiagZonesSortedByCurrent Is Nothing) Then
                m_DiagZonesSortedByCurrent = New List(Of Zone)
            End If
            Return m_DiagZonesSortedByCurrent
        End Get
        Set(ByVal value As List(Of Zone))
            m_DiagZonesSortedByCurrent = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy creation as DiagZonesSortedByCurrent: a getter call after Nothing was assigned
    ''' returns a new empty list.
    ''' </summary>
    Public Property DiagHeatupZones() As List(Of Zone)
        Get
            If (m_DiagHeatupZones Is Nothing) Then
                m_DiagHeatupZones = New List(Of Zone)
            End If
            Return m_DiagHeatupZones
        End Get
        Set(ByVal value As List(Of Zone))
            m_DiagHeatupZones = value
        End Set
    End Property
    Public Property DiagZoneIdx() As Integer
        Get
            Return m_DiagZoneIdx
        End Get
        Set(ByVal value As Integer)
            m_DiagZoneIdx = value
        End Set
    End Property

    Public Property ActualSynchronisationStepTemp() As Double
        Get
            Return m_ActualSynchronisationStepTemp
        End Get
        Set(ByVal value As Double)
            m_ActualSynchronisationStepTemp = value
        End Set
    End Property

    ''' <summary>
    ''' The remaining time is the tool's StartupTimeSeconds minus the seconds since the startup
    ''' stamp, with the hours field cut off by Substring(3). Example: 120 s configured and 45 s
    ''' elapsed give 75 s, "00:01:15", shown as "01:15".
    ''' </summary>
    Public ReadOnly Property StartupRemainingTimeString() As String
        Get
            If (m_SystemRunMode = eSystemRegulationMode.StartUpInProcess) Then
                Return TimeSpan.FromSeconds(clsMain.Base.Tools.ActiveTool.StartupTimeSeconds - System.Math.Abs(DateDiff(DateInterval.Second, m_StartupStartTime, Now))).ToString().Substring(3)
            End If
            Return ""
        End Get
    End Property

    Public Property SystemDiagMode() As eSystemDiagMode
        Get
            Return m_SystemDiagMode
        End Get
        Set(ByVal value As eSystemDiagMode)
            m_SystemDiagMode = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the same field as the run mode that the OperationMode setter changes
    ''' directly.
    ''' </summary>
    Public Property SystemRegulationMode() As eSystemRegulationMode
        Get
            Return m_SystemRunMode
        End Get
        Set(ByVal value As eSystemRegulationMode)
            ' The start stamp is taken only on the transition into StartUpInProcess, so setting
            ' the same mode again does not restart the startup countdown.
            If m_SystemRunMode <> eSystemRegulationMode.StartUpInProcess And value = eSystemRegulationMode.StartUpInProcess Then
                m_StartupStartTime = Now
            End If
            ' Entering Regulating restarts the SGM ready wait measured by
            ' isSGMReadyTimeOverstepped.
            If m_SystemRunMode <> eSystemRegulationMode.Regulating And value = eSystemRegulationMode.Regulating Then
                m_LastSGMReadyTime = Now
            End If

            m_SystemRunMode = value
        End Set
    End Property

    Public ReadOnly Property isAdaptionInProcess() As Boolean
        Get
            Return clsMain.Base.Tools.ActiveTool.isAdaptionInProcess
        End Get
    End Property

    Public ReadOnly Property isHeatThroughInProcess() As Boolean
        Get

            ' In Visual Basic And binds tighter than Or, so this is true in HeatThroughInProcess
            ' or HeatThroughStart, and in HeatupFinishedOrDisabled or HeatupInProcess only when a
            ' nonzero heat-through time is configured.
            Return m_SystemRunMode = eSystemRegulationMode.HeatThroughInProcess Or
                m_SystemRunMode = eSystemRegulationMode.HeatThroughStart Or
                m_SystemRunMode = eSystemRegulationMode.HeatupFinishedOrDisabled And clsMain.Base.Tools.ActiveTool.HeatThroughingTimeSeconds <> 0 Or
                m_SystemRunMode = eSystemRegulationMode.HeatupInProcess And clsMain.Base.Tools.ActiveTool.HeatThroughingTimeSeconds <> 0
        End Get
    End Property

    Public ReadOnly Property isHeatThroughWaitingTimeElapse() As Boolean
        Get

            ' Outside the two heat-through modes the wait counts as elapsed, so callers can test
            ' it in any mode. Example: 300 s configured and a start stamp 310 s ago give True, 290
            ' s ago False.
            If m_SystemRunMode = eSystemRegulationMode.HeatThroughInProcess Then

                ' Abs makes the result independent of the argument order of DateDiff; a configured
                ' time of 0 means no waiting at all.
                If System.Math.Abs(CInt(DateDiff(DateInterval.Second, Now, clsMain.Base.Tools.ActiveTool.HeatThroughStartTime))) >= clsMain.Base.Tools.ActiveTool.HeatThroughingTimeSeconds Or clsMain.Base.Tools.ActiveTool.HeatThroughingTimeSeconds = 0 Then
                    Return True
                Else
                    Return False
                End If

            ElseIf m_SystemRunMode = eSystemRegulationMode.HeatThroughStart Then
                Return False
            Else
                Return True
            End If
        End Get

    End Property

    ''' <summary>
    ''' In every mode other than StartUpInProcess the startup wait counts as elapsed.
    ''' </summary>
    Public ReadOnly Property isStartupWaitingTimeElapse() As Boolean
        Get
            If m_SystemRunMode = eSystemRegulationMode.StartUpInProcess Then
                Return System.Math.Abs(DateDiff(DateInterval.Second, m_StartupStartTime, Now)) >= clsMain.Base.Tools.ActiveTool.StartupTimeSeconds
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property isStartupInProcess() As Boolean
        Get
            ' Also counts WaitingForStartupProcess, which isStartupWaitingTimeElapse does not
            ' time.
            Return m_SystemRunMode = eSystemRegulationMode.StartUpInProcess Or m_SystemRunMode = eSystemRegulationMode.WaitingForStartupProcess
        End Get
    End Property

    Public ReadOnly Property isHeatupInProcess() As Boolean
        Get
            Return m_SystemRunMode = eSystemRegulationMode.HeatupInProcess
        End Get
    End Property

    Public ReadOnly Property isHeatupInProcessStatusBar() As Boolean
        Get
            ' Excludes the heat-up type ManTempNOHeatup, so the status bar does not show heat-up
            ' for that tool setting.
            Return m_SystemRunMode = eSystemRegulationMode.HeatupInProcess And clsMain.Base.Tools.ActiveTool.HeatupType <> Tool.eHeatupType.ManTempNOHeatup
        End Get
    End Property

    Public Property OperationMode() As eOperationMode
        Get
            Return m_OperationMode
        End Get
        Set(ByVal value As eOperationMode)
            ' The mode is stored first, then the regulation or diagnosis sub-mode follows it;
            ' these writes go to the fields directly, so the SystemRegulationMode setter's time
            ' stamps are not taken here.
            m_OperationMode = value
            Select Case m_OperationMode
                Case eOperationMode.RegulationZonesOff
                    ' Switching the zones off also ends any boost or reduction, without touching
                    ' their remaining times.
                    m_BoostState = eBoostState.asDisabled
                    m_ReductionState = eReductionState.asDisabled
                    m_SystemRunMode = eSystemRegulationMode.ZonesOff
                Case eOperationMode.RegulationZonesOn
                    m_SystemRunMode = eSystemRegulationMode.ZonesSwitchedOn
                Case eOperationMode.DiagnoseStarted
                    m_SystemDiagMode = eSystemDiagMode.DiagnoseStarted
                Case eOperationMode.DiagnoseStopped
                    m_SystemDiagMode = eSystemDiagMode.DiagnoseStopped
            End Select
            ' On hardware that supports it, the hardware diagnostic is started only when entering
            ' DiagnoseStopped and stopped for every other mode.
            If clsMain.Base.Hardware.SupportsHardwareDiagnostic = Device.eHardwareDiagnosticAvailible.Supported Then
                If m_OperationMode = eOperationMode.DiagnoseStopped Then
                    clsMain.Base.Hardware.StartHardwareDiagnostic()
                Else
                    clsMain.Base.Hardware.StopHardwareDiagnostic()
                End If
            End If

            ' Any mode change clears the temperature-band flag, so isSystemReadyToLOG stays False
            ' until the next warning-free alarm-1 evaluation.
            m_TempBandReachedOneTime = False
            RaiseEvent OperationModeChanged()
        End Set
    End Property

    Public ReadOnly Property isRegulationMode() As Boolean
        Get
            Return m_OperationMode = eOperationMode.RegulationZonesOff Or m_OperationMode = eOperationMode.RegulationZonesOn
        End Get
    End Property

    Public ReadOnly Property isDiagnosticMode() As Boolean
        Get
            Return m_OperationMode = eOperationMode.DiagnoseStarted Or m_OperationMode = eOperationMode.DiagnoseStopped
        End Get
    End Property

    ''' <summary>
    ''' Writes the mode field directly, so unlike the OperationMode setter it raises no event, does
    ''' not change the run or diagnosis sub-mode and does not touch the hardware diagnostic. A mode
    ''' outside both groups is left unchanged.
    ''' </summary>
    Public Sub Reset()
        If isRegulationMode Then
            m_OperationMode = eOperationMode.RegulationZonesOff
        ElseIf isDiagnosticMode Then
            m_OperationMode = eOperationMode.DiagnoseStopped
        End If
        m_BoostState = eBoostState.asDisabled
        m_ReductionState = eReductionState.asDisabled

    End Sub

    Public ReadOnly Property isBootsOrReductionExternalActivated As Boolean
        Get
            Return m_BoostReductionExternalActivated
        End Get
    End Property

    ''' <summary>
    ''' Restarting the boost always goes back to waiting for the setpoint; the countdown starts
    ''' later in GUISystemBeat. The SGM ready stamp is refreshed as well.
    ''' </summary>
    Public Sub EnableBoost(ByVal ExternalActivated As Boolean)
        m_BoostReductionExternalActivated = ExternalActivated

        m_TempBandReachedOneTime = False
        m_BoostState = eBoostState.asWaitForBoostSetPoint
        m_LastSGMReadyTime = Now
        RaiseEvent OperationModeChanged()

    End Sub

    Public Sub DisableBoost()
        m_BoostState = eBoostState.asDisabled
        ' Nothing assigns TimeSpan.Zero.
        m_RemainingTime = Nothing
        RaiseEvent OperationModeChanged()
    End Sub

    ''' <summary>
    ''' External activation enters asTimerStarted, which GUISystemBeat times; internal activation
    ''' enters asEnabledIntern, which the beat does not advance and which only DisableReduction or a
    ''' zones-off mode ends.
    ''' </summary>
    Public Sub EnableReduction(ByVal ExternalActivated As Boolean)
        m_BoostReductionExternalActivated = ExternalActivated
        m_ReductionActivationTime = Now
        m_TempBandReachedOneTime = False

        If ExternalActivated Then
            m_ReductionState = eReductionState.asTimerStarted
        Else
            m_ReductionState = eReductionState.asEnabledIntern
        End If
        RaiseEvent OperationModeChanged()
    End Sub

    ''' <summary>
    ''' asExternalConfirmed is not handled by GUISystemBeat and does not count for
    ''' ReductionInProcess.
    ''' </summary>
    Public Sub ConfirmReduction()
        m_ReductionState = eReductionState.asExternalConfirmed
        RaiseEvent OperationModeChanged()
    End Sub

    Public Sub DisableReduction()
        ' Ending an internal reduction while the interface check reports an error disarms the
        ' check, so isInterfaceMonitoringError reads False until the next NewInterfaceConnection.
        If m_ReductionState = eReductionState.asEnabledIntern And isInterfaceMonitoringError Then ResetInterfaceConnection()
        m_ReductionState = eReductionState.asDisabled
        m_RemainingReductionTime = Nothing
        ' Ending a reduction restarts the SGM ready wait.
        m_LastSGMReadyTime = Now
        RaiseEvent OperationModeChanged()
    End Sub

    Public ReadOnly Property BoostState() As eBoostState
        Get
            Return m_BoostState
        End Get
    End Property

    Public ReadOnly Property ReductionState() As eReductionState
        Get
            Return m_ReductionState
        End Get
    End Property

    ''' <summary>
    ''' asWaitForBoostSetPoint does not count as in process; isAlarmMessageCondition and the
    ''' BoostAlarm contact use BoostState &lt;&gt; asDisabled instead and so include the waiting
    ''' state.
    ''' </summary>
    Public ReadOnly Property BoostInProcess() As Boolean
        Get
            Return m_BoostState = eBoostState.asEnabledExtern Or m_BoostState = eBoostState.asEnabledIntern
        End Get
    End Property

    Public ReadOnly Property RemainingReductionTimeText() As String
        Get
            ' Shows the value computed by the last beat, minutes and seconds only. Example: 29 min
            ' 55 s left gives "00:29:55", shown as "29:55".
            If m_ReductionState = eReductionState.asTimerStarted Then
                Return m_RemainingReductionTime.ToString().Substring(3)
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property RemainingBoostTimeText() As String
        Get
            ' Without a boost timer no time is shown, because the boost then has no end time.
            If clsMain.Base.Tools.ActiveTool.BoostTimerEnabled Then
                ' The hours are shown only from one hour on.
                If m_BoostState = eBoostState.asEnabledExtern Or m_BoostState = eBoostState.asEnabledIntern Then
                    Return If(m_RemainingTime.TotalHours >= 1, m_RemainingTime.ToString(), m_RemainingTime.ToString().Substring(3))
                Else
                    ' Before the boost is running, this shows the full configured BoostTime.
                    ' Example: 15 min gives "15:00", 90 min "01:30:00".
                    Dim Configured As New TimeSpan(0, clsMain.Base.Tools.ActiveTool.BoostTime, 0)
                    Return If(Configured.TotalHours >= 1, Configured.ToString(), Configured.ToString().Substring(3))
                End If
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property RemainingSwichoffTimeText() As String
        Get
            ' Shown only while the reduction sits in asEnabledExternal and the switch-off delay is
            ' enabled, again without the hours field.
            If clsMain.Base.Tools.ActiveTool.isSwitchOffDelayEnabled And m_ReductionState = eReductionState.asEnabledExternal Then
                Return m_SwitchOffRemainingTime.ToString().Substring(3)
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property ReductionInProcess() As Boolean
        Get
            ' asTimerStarted and asExternalConfirmed are not counted, so an external reduction
            ' counts here only after its timer has run out.
            Return m_ReductionState = eReductionState.asEnabledExternal Or m_ReductionState = eReductionState.asEnabledIntern
        End Get
    End Property

    ''' <summary>
    ''' Advances the boost and reduction state machines by elapsed wall-clock time, then recomputes
    ''' both alarm contacts; the timers move and the contacts change only as often as this is
    ''' called.
    ''' </summary>
    Public Sub GUISystemBeat()

        Select Case m_BoostState
            Case eBoostState.asWaitForBoostSetPoint
                ' Stays True only if no active zone defines a boost temperature; then the boost
                ' starts at once.
                Dim noActiveZoneHasBoostDefined As Boolean = True
                'Vorabklärung ob alle Zonen die eine Boosttemperatur definiert haben diese erreicht sind

                For Each zone In clsMain.Base.Tools.ActiveTool.Zones

                    If zone.isActiv Then
                        If zone.isBoostDefined Then noActiveZoneHasBoostDefined = False
                        ' The loop ends at the first active zone that defines a boost temperature
                        ' and has reached it, so that one zone is enough to start the countdown;
                        ' with defined but unreached boost zones the state keeps waiting.
                        If zone.isBoostDefined And zone.isBoostTempReached Then
                            m_BoostStartTime = Now

                            ' IIf returns Object, which is converted back to eBoostState on
                            ' assignment; the shared external flag decides between the two running
                            ' states.
                            m_BoostState = IIf(m_BoostReductionExternalActivated, eBoostState.asEnabledExtern, eBoostState.asEnabledIntern)
                            Exit For
                        End If
                    End If
                Next
                If noActiveZoneHasBoostDefined Then
                    m_BoostStartTime = Now
                    m_BoostState = IIf(m_BoostReductionExternalActivated, eBoostState.asEnabledExtern, eBoostState.asEnabledIntern)
                End If
            Case eBoostState.asEnabledExtern, eBoostState.asEnabledIntern
                If clsMain.Base.Tools.ActiveTool.BoostTimerEnabled Then

                    ' Remaining time is the configured BoostTime in minutes minus whole seconds
                    ' since the boost started. Example: 10 min and 125 s elapsed give 475 s, shown
                    ' as "07:55".
                    Dim diff As Integer = DateDiff(DateInterval.Second, m_BoostStartTime, Now)
                    m_RemainingTime = New TimeSpan(0, clsMain.Base.Tools.ActiveTool.BoostTime, 0)
                    m_RemainingTime = m_RemainingTime.Subtract(New TimeSpan(0, 0, diff))
                    ' At zero or below the boost ends by itself; without a boost timer a running
                    ' boost lasts until DisableBoost or a zones-off mode.
                    If (m_RemainingTime.TotalSeconds <= 0.0) Then
                        m_BoostState = eBoostState.asDisabled
                        RaiseEvent OperationModeChanged()
                        m_RemainingTime = Nothing
                    End If
                End If
        End Select

        Select Case m_ReductionState
            Case eReductionState.asTimerStarted
                If clsMain.Base.Tools.ActiveTool.ReductionTimerEnabled Then

                    Dim diff As Integer = DateDiff(DateInterval.Second, m_ReductionActivationTime, Now)
                    ' Example: ReductionTime 30 min expires after 1800 s, which moves the state to
                    ' asEnabledExternal and starts the switch-off clock.
                    m_RemainingReductionTime = New TimeSpan(0, clsMain.Base.Tools.ActiveTool.ReductionTime, 0)
                    m_RemainingReductionTime = m_RemainingReductionTime.Subtract(New TimeSpan(0, 0, diff))
                    If (m_RemainingReductionTime.TotalSeconds <= 0.0) Then
                        m_ReductionState = eReductionState.asEnabledExternal
                        ' The switch-off clock begins with the full SwitchOffDelay and its own
                        ' start stamp, and the auto-switch-off flag is cleared for the new period.
                        m_SwitchOffRemainingTime = New TimeSpan(0, clsMain.Base.Tools.ActiveTool.SwitchOffDelay, 0)
                        m_SwitchOffActivationTime = Now
                        m_AutoSwitchOffActivated = False
                        RaiseEvent OperationModeChanged()
                        m_RemainingReductionTime = Nothing
                    End If
                Else
                    ' Without a reduction timer the switch-off clock starts at once.
                    m_ReductionState = eReductionState.asEnabledExternal
                    m_SwitchOffActivationTime = Now
                    m_AutoSwitchOffActivated = False
                End If

            Case eReductionState.asEnabledExternal
                If clsMain.Base.Tools.ActiveTool.isSwitchOffDelayEnabled Then
                    m_ReductionState = eReductionState.asEnabledExternal
                    ' Example: SwitchOffDelay 5 min and 320 s since activation give -20 s, so the
                    ' auto-switch-off flag is set.
                    Dim diff As Integer = DateDiff(DateInterval.Second, m_SwitchOffActivationTime, Now)

                    m_SwitchOffRemainingTime = New TimeSpan(0, clsMain.Base.Tools.ActiveTool.SwitchOffDelay, 0)
                    m_SwitchOffRemainingTime = m_SwitchOffRemainingTime.Subtract(New TimeSpan(0, 0, diff))
                    If (m_SwitchOffRemainingTime.TotalSeconds <= 0.0) Then
                        ' Once set, this stays True until the reduction turns external again;
                        ' DisableReduction does not clear it.
                        m_AutoSwitchOffActivated = True
                    End If
                End If
        End Select
        ' Both contacts are refreshed after the state changes above, so they already reflect a
        ' boost or reduction that ended in this beat.
        CalculateIsAlarm1ContactCondition()
        CalculateIsAlarm2ContactCondition()
    End Sub

    ''' <summary>
    ''' Set by GUISystemBeat when the switch-off delay has run out in asEnabledExternal.
    ''' </summary>
    Public ReadOnly Property isAutoSwitchOffActivated As Boolean
        Get
            Return m_AutoSwitchOffActivated
        End Get
    End Property

    Public ReadOnly Property isSwitchOffDelayEnabled() As Boolean
        Get
            Return clsMain.Base.Tools.ActiveTool.isSwitchOffDelayEnabled
        End Get
    End Property

    Public ReadOnly Property isLeakDetected() As Boolean
        Get
            Return clsMain.Base.Tools.ActiveTool.isLeakDetected
        End Get
    End Property

    Public ReadOnly Property isLeakDetectedAndAcknowledged() As Boolean
        Get
            Return clsMain.Base.Tools.ActiveTool.isLeakDetectedAndAcknowledged
        End Get
    End Property

    Public ReadOnly Property isAlarmMessageCondition() As Boolean
        Get
            ' True for an alarm-1 contact condition, a detected leak, any boost state other than
            ' disabled (waiting included), or a watchdog error unless the system settings ignore
            ' it.
            Return isAlarm1ContactCondition Or isLeakDetected Or BoostState <> eBoostState.asDisabled Or (isWatchDogError And clsMain.Base.SystemSettings.IgnoreWatchDogError = False)


        End Get
    End Property

    Public ReadOnly Property isTRIACError() As Boolean
        Get
            Return clsMain.Base.Tools.ActiveTool.isTRIACError
        End Get
    End Property

    Public ReadOnly Property isWatchDogError() As Boolean
        Get
            Return clsMain.Base.Tools.ActiveTool.isWatchDogError
        End Get
    End Property

    Public ReadOnly Property isDiagStartPossible() As Boolean
        Get
            ' True only if at least one zone is active and every active zone has a diagnostic
            ' status of zdePart1NoError or zdePart2NoError; with no active zone it is False.
            Dim diagActive As Boolean = False
            For Each zone In clsMain.Base.Tools.ActiveTool.Zones
                If zone.isActiv Then
                    diagActive = True
                    With zone.Diagnostic
                        If Not (.Status = eZoneDiagStatus.zdePart1NoError Or .Status = eZoneDiagStatus.zdePart2NoError) Then
                            diagActive = False
                            Exit For
                        End If
                    End With
                End If
            Next
            Return diagActive
        End Get
    End Property

    Public ReadOnly Property isDiagAlarmCondition() As Boolean
        Get
            ' True as soon as one active zone has any diagnostic status other than the two
            ' no-error states; inactive zones are skipped.
            For Each zone In clsMain.Base.Tools.ActiveTool.Zones
                If zone.isActiv Then
                    With zone.Diagnostic
                        If Not (.Status = eZoneDiagStatus.zdePart1NoError Or .Status = eZoneDiagStatus.zdePart2NoError) Then
                            Return True
                        End If
                    End With
                End If
            Next
            Return False
        End Get
    End Property

    Public ReadOnly Property isSystemReadyToLOG() As Boolean
        Get
            Dim ret As Boolean = False
            ' Logging is allowed only with the zones on and after the temperature band has been
            ' reached once since the last mode, boost or reduction change.
            If OperationMode = eOperationMode.RegulationZonesOn Then ret = m_TempBandReachedOneTime
            Return ret
        End Get
    End Property

    Public ReadOnly Property isAlarm2ContactCondition() As Boolean
        Get

            Return m_isAlarm2ContactCondition

        End Get
    End Property

    ''' <summary>
    ''' Recomputes the cached alarm-2 result according to the configured use of the second contact.
    ''' A use with no Case below leaves the previous value unchanged.
    ''' </summary>
    Public Sub CalculateIsAlarm2ContactCondition()
        Select Case clsMain.Base.SystemSettings.AlarmContactTwoUse
            Case eAlarmContactTwoUse.MonitorZones
                Dim monitoringWarning As Boolean = False
                For Each zone In clsMain.Base.Tools.ActiveTool.Zones
                    ' Only active monitoring zones whose alarm action is Alarm2 and that have a
                    ' temperature warning set the contact.
                    If zone.isActiv AndAlso zone.ZoneTyp = eZoneTyp.ztMonitoring AndAlso zone.MonitoringZoneAlarmAction = eMonitoringZoneAlarmAction.Alarm2 AndAlso zone.isTempWarning Then
                        monitoringWarning = True
                        Exit For
                    End If
                Next

                m_isAlarm2ContactCondition = monitoringWarning
            Case eAlarmContactTwoUse.Absenkung
                Dim absenungWarning As Boolean = False
                ' Inverted sense: while a reduction is in process the contact is True unless an
                ' active regulation zone has a temperature warning; outside a reduction it is
                ' False.
                If ReductionInProcess Then
                    absenungWarning = True
                    For Each zone In clsMain.Base.Tools.ActiveTool.Zones
                        If zone.isActiv AndAlso zone.ZoneTyp = eZoneTyp.ztRegulation AndAlso zone.isTempWarning Then
                            absenungWarning = False
                            Exit For
                        End If
                    Next
                End If

                m_isAlarm2ContactCondition = absenungWarning
            Case eAlarmContactTwoUse.Leckage
                m_isAlarm2ContactCondition = isLeakDetected
            Case eAlarmContactTwoUse.AlarmSignal
                Dim alarmWarning As Boolean = False
                ' Zone warnings count only with the zones on and after the tool has reached its
                ' alarm band once; a current warning or a temperature warning on any active zone
                ' sets the contact.
                If OperationMode = eOperationMode.RegulationZonesOn AndAlso clsMain.Base.Tools.ActiveTool.hasReachedAlarmBandOneTime Then
                    For Each zone In clsMain.Base.Tools.ActiveTool.Zones
                        If zone.isActiv Then
                            If Not zone.isCurrentWarning Then
                                If zone.isTempWarning Then
                                    alarmWarning = True
                                    Exit For
                                End If
                            Else
                                alarmWarning = True
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' A detected leak overrides the zone result when the settings enable the contact
                ' on leak.
                If isLeakDetected And clsMain.Base.SystemSettings.AlarmContactOnLeak = True Then
                    m_isAlarm2ContactCondition = True
                Else
                    m_isAlarm2ContactCondition = alarmWarning
                End If


            Case eAlarmContactTwoUse.BoostAlarm
                ' Any boost state other than disabled, including waiting for the setpoint, holds
                ' the contact; after the boost it stays on while any active zone with a healthy
                ' sensor still has boost cooling pending.
                If Not BoostState = eBoostState.asDisabled Then
                    m_isAlarm2ContactCondition = True
                Else
                    Dim boostWarning As Boolean = False

                    'Erst Abkühlen
                    For Each zone In clsMain.Base.Tools.ActiveTool.Zones
                        If zone.isActiv AndAlso zone.SensorState = eSensorState.seNoError AndAlso zone.isBoostCoolingPending Then
                            boostWarning = True
                            Exit For
                        End If
                    Next
                    m_isAlarm2ContactCondition = boostWarning
                End If
        End Select
    End Sub

    Public ReadOnly Property isAlarm1ContactCondition() As Boolean
        Get
            Return m_isAlarm1ContactCondition
        End Get
    End Property


    ''' <summary>
    ''' Also stamped by the SystemRegulationMode setter, EnableBoost, DisableReduction and
    ''' isSGMReadyTimeInProcess.
    ''' </summary>
    Public Property LastSGMReadyTime() As Date
        Get
            Return m_LastSGMReadyTime
        End Get
        Set(ByVal value As Date)
            m_LastSGMReadyTime = value
        End Set
    End Property

    ''' <summary>
    ''' True when a wait time is defined and now is later than the last stamp plus SGMReadyTime
    ''' minutes. Example: 15 min configured, so it turns True 15 min after the last stamp.
    ''' </summary>
    Public ReadOnly Property isSGMReadyTimeOverstepped() As Boolean
        Get
            If Not clsMain.Base.Tools.ActiveTool.SGMReadyWaitTimeDefined Then
                Return False
            Else
                Return DateTime.Compare(Date.Now, m_LastSGMReadyTime.AddMinutes(clsMain.Base.Tools.ActiveTool.SGMReadyTime)) > 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reading this property has side effects: each case that returns False before the Regulating
    ''' check restarts the SGM wait stamp, so the wait runs only while none of them holds.
    ''' </summary>
    Public ReadOnly Property isSGMReadyTimeInProcess() As Boolean
        Get
            If Not clsMain.Base.Tools.ActiveTool.SGMReadyWaitTimeDefined Then
                m_LastSGMReadyTime = Now
                Return False
            End If

            If Not ReductionState = eReductionState.asDisabled Then

                m_LastSGMReadyTime = Now
                Return False
            End If
            If Not BoostState = eBoostState.asDisabled Then

                m_LastSGMReadyTime = Now
                Return False
            End If

            ' A True result from the ICPWe2SGM input contact check restarts the wait; otherwise,
            ' in Regulating, the property is True until the wait time is overstepped.
            If clsMain.Base.Hardware.CheckInputContact(Device.eInputContact.ICPWe2SGM, False) Then
                m_LastSGMReadyTime = Now
                Return False
            ElseIf SystemRegulationMode = eSystemRegulationMode.Regulating Then
                Return Not isSGMReadyTimeOverstepped
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Recomputes the cached alarm-1 result. The checks run in a fixed order and the first match
    ''' decides; only the zone scan at the end can set the temperature-band flag.
    ''' </summary>
    Public Sub CalculateIsAlarm1ContactCondition()
        If OperationMode <> eOperationMode.RegulationZonesOn Then
            m_isAlarm1ContactCondition = True
            Exit Sub
        End If

        ' A boost in process makes the contact False regardless of zone warnings, while outside
        ' zones-on, during reduction, adaption, startup, heat-through or a leak with the
        ' contact-on-leak setting it is True.
        If BoostInProcess Then
            m_isAlarm1ContactCondition = False
            Exit Sub
        End If

        If ReductionInProcess Then
            m_isAlarm1ContactCondition = True
            Exit Sub
        End If

        If clsMain.Base.Tools.ActiveTool.isAdaptionInProcess Or isStartupInProcess Then
            m_isAlarm1ContactCondition = True
            Exit Sub
        End If

        If isLeakDetected And clsMain.Base.SystemSettings.AlarmContactOnLeak = True Then
            m_isAlarm1ContactCondition = True
            Exit Sub
        End If

        If isHeatThroughInProcess Then
            m_isAlarm1ContactCondition = True
            Exit Sub
        End If

        Dim anZoneIsInWarningCondition As Boolean = False

        If Not clsMain.Base.Tools.ActiveTool Is Nothing Then
            For Each zone In clsMain.Base.Tools.ActiveTool.Zones
                If zone.isActiv Then
                    If zone.SensorState = eSensorState.seNoError Then
                        ' For regulation zones a current warning always counts, while a
                        ' temperature warning is ignored while boost cooling is still pending for
                        ' that zone.
                        If zone.ZoneTyp = eZoneTyp.ztRegulation Then
                            If zone.isCurrentWarning Then
                                anZoneIsInWarningCondition = True
                                Exit For
                            ElseIf zone.isTempWarning Then
                                If Not zone.isBoostCoolingPending Then
                                    anZoneIsInWarningCondition = True
                                    Exit For
                                Else
                                    Continue For
                                End If
                            End If
                        Else
                            ' Zones of any other type count only when their alarm action is Alarm1
                            ' and they have a temperature warning.
                            If zone.MonitoringZoneAlarmAction = eMonitoringZoneAlarmAction.Alarm1 Then
                                If zone.isTempWarning Then
                                    anZoneIsInWarningCondition = True
                                    Exit For
                                End If
                            End If
                        End If
                    Else
                        ' A zone with a sensor error counts unless it has a parallel zone; unless
                        ' IgnoreAdjusterModeOnSensorError is set, a zone in manual adjuster mode
                        ' is exempt as well.
                        If clsMain.Base.IgnoreAdjusterModeOnSensorError Then
                            If Not zone.hasParallelZone Then
                                anZoneIsInWarningCondition = True
                                Exit For
                            End If
                        Else
                            If Not zone.hasParallelZone And Not zone.isAdjusterModeManual Then
                                anZoneIsInWarningCondition = True
                                Exit For
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' The first warning-free evaluation marks the temperature band as reached; the flag then
        ' stays set until a mode, boost or reduction change clears it.
        If Not m_TempBandReachedOneTime And Not anZoneIsInWarningCondition Then
            m_TempBandReachedOneTime = True
        End If
        m_isAlarm1ContactCondition = anZoneIsInWarningCondition

    End Sub

    ''' <summary>
    ''' True only when monitoring is enabled in the settings, a connection has been recorded since
    ''' the last reset, and that connection is more than two minutes old.
    ''' </summary>
    Public ReadOnly Property isInterfaceMonitoringError() As Boolean
        Get
            If Not clsMain.Base.SystemSettings.MonitorInterfaceAktive Then Return False
            If Not m_InterfaceMonitoringInitialized Then Return False
            Return DateTime.Compare(m_LastInterfaceConnection.AddMinutes(2), DateTime.Now) < 0
        End Get
    End Property

    Public Property OPCUAClientCount() As Integer
        Get
            Return m_OPCUAClientCount
        End Get
        Set(ByVal value As Integer)
            m_OPCUAClientCount = value
        End Set
    End Property

    ''' <summary>
    ''' Each call refreshes the two-minute window and arms the check after a
    ''' ResetInterfaceConnection.
    ''' </summary>
    Public Sub NewInterfaceConnection()
        m_LastInterfaceConnection = DateTime.Now
        m_InterfaceMonitoringInitialized = True
    End Sub

    ''' <summary>
    ''' Disarms the check without clearing the last connection time; the next NewInterfaceConnection
    ''' arms it again.
    ''' </summary>
    Public Sub ResetInterfaceConnection()
        m_InterfaceMonitoringInitialized = False

    End Sub

#Region "Tests + Boost"
    Public Sub SetReductionTimeToZero()
        ' Moves the reduction start back to the first day of the previous year, so at the next
        ' beat in asTimerStarted the elapsed seconds exceed a ReductionTime shorter than that span
        ' and the reduction passes to asEnabledExternal.
        m_ReductionActivationTime = New Date(Now.Year - 1, 1, 1)
    End Sub


#End Region

End Class
