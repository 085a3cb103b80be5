' Models one heating zone of a tool. It loads its settings from a Zone XML element and saves them
' back, takes live readings through the CANUpdate* methods, and works out from them the effective
' set point, rate level, warnings, leak state and diagnostic status that the CAN* and CANBus*
' members hand out. Temperature updates feed a five-sample trend window and a 3600-slot ring
' buffer that RateLevelErrorAverage reads back. Rate-level updates feed two 60-sample windows, one
' for display and one for leak control. A zone can follow a leader zone through ParallelZoneNo and
' then takes its set point, rate level and several checks from that leader, and most setters raise
' m_ChangesMade so the zone gets written by Save.
Imports System.Xml

Public Class Zone
    Implements IComparable(Of Zone)

    ''' <summary>
    ''' Keeps two separate PID parameter sets, one for PCCV1 controllers and one for PLUG, so
    ''' switching controller type does not lose the other set. Parameter_* and IsAdaptionDone always
    ''' use the set for the controller type fixed at construction. SetSpecific* and GetSpecific*
    ''' address a set directly, which loading and saving use for both.
    ''' </summary>
    Public Class PID
        ''' <summary>
        ''' A mutable record of one parameter set. GetPIDs returns the stored instance itself, so
        ''' writing through it changes the stored set.
        ''' </summary>
        Private Class Intern_PID
            Public m_Parameter_P As Double
            Public m_Parameter_I As Double
            Public m_Parameter_D As Double
            Public m_isAdaptionDone As Boolean
        End Class

        ''' <summary>
        ''' Defaults for the PLUG set, assigned by the constructor.
        ''' </summary>
        Public Const defaultParam_v2_P As Double = 4
        Public Const defaultParam_v2_I As Double = 10
        Public Const defaultParam_v2_D As Double = 3

        ''' <summary>
        ''' Defaults for the PCCV1 set, assigned by the constructor.
        ''' </summary>
        Public Const defaultParam_v1_P As Double = 1.5
        Public Const defaultParam_v1_I As Double = 100
        Public Const defaultParam_v1_D As Double = 20

        ''' <summary>
        ''' The controller type the Parameter_* properties pass to GetPIDs. It is not changed after
        ''' construction.
        ''' </summary>
        Private m_ControllerType As Device.eControllerType

        ''' <summary>
        ''' Holds the two keys PCCV1 and PLUG, both created in the constructor; no member adds
        ''' further keys.
        ''' </summary>
        Private m_PIDList As New Dictionary(Of Device.eControllerType, Intern_PID)

        ''' <summary>
        ''' Creates both sets with their defaults and adaption not done, whatever controllerType is,
        ''' so the dictionary always holds both keys.
        ''' </summary>
        Public Sub New(controllerType As Device.eControllerType)
            m_ControllerType = controllerType
            Dim newEntry As Intern_PID = Nothing
            newEntry = New Intern_PID
            newEntry.m_Parameter_P = defaultParam_v1_P
            newEntry.m_Parameter_I = defaultParam_v1_I
            newEntry.m_Parameter_D = defaultParam_v1_D
            newEntry.m_isAdaptionDone = False
            m_PIDList(Device.eControllerType.PCCV1) = newEntry
            newEntry = New Intern_PID
            newEntry.m_Parameter_P = defaultParam_v2_P
            newEntry.m_Parameter_I = defaultParam_v2_I
            newEntry.m_Parameter_D = defaultParam_v2_D
            newEntry.m_isAdaptionDone = False
            m_PIDList(Device.eControllerType.PLUG) = newEntry
        End Sub

        ''' <summary>
        ''' Goes through GetPIDs, so passing PCC, TMC or TRM8 writes the PLUG set.
        ''' </summary>
        Public Sub SetPIDs(Controller As Device.eControllerType, P As Double, I As Double, D As Double, AdaDone As Boolean)
            Dim tmp As Intern_PID = GetPIDs(Controller)
            tmp.m_Parameter_P = P
            tmp.m_Parameter_I = I
            tmp.m_Parameter_D = D
            tmp.m_isAdaptionDone = AdaDone
        End Sub
        ''' <summary>
        ''' A type other than PCCV1, PLUG, PCC, TMC or TRM8 has no entry, and the dictionary lookup
        ''' then throws KeyNotFoundException.
        ''' </summary>
        Private Function GetPIDs(Controller As Device.eControllerType) As Intern_PID
            ' PCC, TMC and TRM8 share the PLUG parameter set.
            If Controller = Device.eControllerType.PCC OrElse Controller = Device.eControllerType.TMC OrElse Controller = Device.eControllerType.TRM8 Then
                Return m_PIDList(Device.eControllerType.PLUG)
            Else
                Return m_PIDList(Controller)
            End If
        End Function
        ''' <summary>
        ''' Reads and writes the set chosen by the zone's own controller type. For example, a TMC
        ''' zone edits the PLUG values.
        ''' </summary>
        Public Property Parameter_P As Double
            Get
                Return GetPIDs(m_ControllerType).m_Parameter_P
            End Get
            Set(value As Double)
                GetPIDs(m_ControllerType).m_Parameter_P = value
            End Set
        End Property
        Public Property Parameter_I As Double
            Get
                Return GetPIDs(m_ControllerType).m_Parameter_I
            End Get
            Set(value As Double)
                GetPIDs(m_ControllerType).m_Parameter_I = value
            End Set
        End Property
        Public Property Parameter_D As Double
            Get
                Return GetPIDs(m_ControllerType).m_Parameter_D
            End Get
            Set(value As Double)
                GetPIDs(m_ControllerType).m_Parameter_D = value
            End Set
        End Property

        Public Property IsAdaptionDone As Boolean
            Get
                Return GetPIDs(m_ControllerType).m_isAdaptionDone
            End Get
            Set(value As Boolean)
                GetPIDs(m_ControllerType).m_isAdaptionDone = value
            End Set
        End Property

        ''' <summary>
        ''' These index the dictionary without the mapping in GetPIDs, so only PCCV1 and PLUG are
        ''' valid keys here. The zone's XML loader uses them to fill both sets.
        ''' </summary>
        Public Sub SetSpecificP(Controller As Device.eControllerType, P As Double)
            m_PIDList(Controller).m_Parameter_P = P
        End Sub
        Public Sub SetSpecificI(Controller As Device.eControllerType, I As Double)
            m_PIDList(Controller).m_Parameter_I = I
        End Sub
        Public Sub SetSpecificD(Controller As Device.eControllerType, D As Double)
            m_PIDList(Controller).m_Parameter_D = D
        End Sub
        Public Sub SetSpecificAdaDone(Controller As Device.eControllerType, AdaDone As Boolean)
            m_PIDList(Controller).m_isAdaptionDone = AdaDone
        End Sub
        ''' <summary>
        ''' Used by Zone.Save to write both sets whatever the active controller type. The key
        ''' arrives as Object and is converted for the dictionary lookup.
        ''' </summary>
        Public Function GetSpecificP(Controller As Object) As Double
            Return m_PIDList(Controller).m_Parameter_P
        End Function
        Public Function GetSpecificI(Controller As Object) As Double
            Return m_PIDList(Controller).m_Parameter_I
        End Function
        Public Function GetSpecificD(Controller As Object) As Double
            Return m_PIDList(Controller).m_Parameter_D
        End Function
        Public Function GetSpecificAdaDone(Controller As Object) As Boolean
            Return m_PIDList(Controller).m_isAdaptionDone
        End Function
    End Class

    ''' <summary>
    ''' Runs the per-zone diagnosis. It holds the current step of a fixed nine-step sequence and
    ''' that step's start time. Its status is recalculated from the parent zone's live state until a
    ''' result above zdePart1NoError is latched through the Status setter.
    ''' </summary>
    Public Class ZoneDiagnostic
        Private m_Parent As Zone
        ''' <summary>
        ''' Values up to zdePart1NoError are provisional and are recalculated on each read of Status
        ''' or RawStatus. Larger values stay until ResetStatus or ResetZoneState.
        ''' </summary>
        Private m_DiagStatus As eZoneDiagStatus = eZoneDiagStatus.zdeDiagNotDone
        ''' <summary>
        ''' Step number counted from 1. A value of 0 means no step is running, and StepDuration and
        ''' StepRateLevel then report 0.
        ''' </summary>
        Private m_ActualStep As Integer = 0

        Private m_ActualStepStartTime As DateTime

        ''' <summary>
        ''' Rate level in percent for each step, paired by index with m_DiagStepTimes; step n uses
        ''' index n - 1.
        ''' </summary>
        Private m_DiagRateLevels() As Double = New Double() {0, 50, 0, 75, 0, 100, 0, 50, 0}
        ''' <summary>
        ''' Duration of each step in seconds, and its length of 9 is the step count. For example,
        ''' step 6 runs at 100 percent for 5 s, and step 8 runs at 50 percent for 20 s.
        ''' </summary>
        Private m_DiagStepTimes() As Double = New Double() {10, 3, 5, 3, 5, 5, 5, 20, 1}

        ''' <summary>
        ''' The zone recorded as corresponding to this one. Zone.Save writes its No, or "0" when
        ''' none is set.
        ''' </summary>
        Private m_CorrespondZone As Zone

        Friend Sub New(Parent As Zone)
            m_Parent = Parent
        End Sub

        Public ReadOnly Property hasCorrespondZone As Boolean
            Get
                Return m_CorrespondZone IsNot Nothing
            End Get
        End Property

        Public Property CorrespondZone As Zone
            Get
                Return m_CorrespondZone
            End Get
            Set(value As Zone)
                m_CorrespondZone = value
            End Set
        End Property

        ''' <summary>
        ''' Clears both the status and the step, but leaves the step start time as it was.
        ''' </summary>
        Public Sub ResetZoneState()
            m_DiagStatus = eZoneDiagStatus.zdeDiagNotDone
            m_ActualStep = 0
        End Sub

        Public ReadOnly Property ActualStepStartTime As DateTime
            Get
                Return m_ActualStepStartTime
            End Get
        End Property
        ''' <summary>
        ''' Setting the step also stamps its start time, which StatusText uses to show the remaining
        ''' seconds.
        ''' </summary>
        Public Property ActualStep As Integer
            Get
                Return m_ActualStep
            End Get
            Set(Value As Integer)
                m_ActualStep = Value
                m_ActualStepStartTime = Now
            End Set
        End Property

        ''' <summary>
        ''' Looks up the display information for RawStatus, so the IgnoreOverCurrent masking that
        ''' Status applies does not affect it.
        ''' </summary>
        Public ReadOnly Property Information As DiagInfomation
            Get
                Return Base.Language.DiagInformations.GetDiagInfoByDiagErr(Me.RawStatus)
            End Get
        End Property

        Public ReadOnly Property DiagStepsCount As Integer
            Get
                Return m_DiagStepTimes.Length
            End Get
        End Property

        ''' <summary>
        ''' Reads the duration of the running step, converted to Integer. For example, step 2 gives
        ''' m_DiagStepTimes(1) = 3 and step 0 gives 0. Valid steps run from 1 to DiagStepsCount.
        ''' </summary>
        Public ReadOnly Property StepDuration As Integer
            Get
                If Me.m_ActualStep > 0 Then
                    Return Me.m_DiagStepTimes(Me.m_ActualStep - 1)
                Else
                    Return 0
                End If
            End Get
        End Property
        ''' <summary>
        ''' The level for the running step, converted to Integer. Step 0 gives 0, and step 3 gives
        ''' m_DiagRateLevels(2) = 0.
        ''' </summary>
        Public ReadOnly Property StepRateLevel As Integer
            Get
                If Me.m_ActualStep > 0 Then
                    Return Me.m_DiagRateLevels(Me.m_ActualStep - 1)
                Else
                    Return 0
                End If
            End Get
        End Property
        ''' <summary>
        ''' Clears only the status and leaves the step counter alone, unlike ResetZoneState.
        ''' </summary>
        Public Sub ResetStatus()
            Me.m_DiagStatus = eZoneDiagStatus.zdeDiagNotDone
        End Sub
        ''' <summary>
        ''' Follows the same recalculate-or-latched rule as Status, but without the
        ''' IgnoreOverCurrent masking. Each read of a provisional status overwrites m_DiagStatus
        ''' with a fresh calculation.
        ''' </summary>
        Public ReadOnly Property RawStatus As eZoneDiagStatus
            Get
                If Me.m_DiagStatus <= eZoneDiagStatus.zdePart1NoError Then
                    Me.m_DiagStatus = Me.CalculateZoneDiagState
                    Return Me.m_DiagStatus
                Else
                    Return Me.m_DiagStatus
                End If
            End Get
        End Property

        ''' <summary>
        ''' The getter recalculates and stores the status while it is at or below zdePart1NoError,
        ''' and turns zde11 or zde12 into zdePart1NoError when the parent zone ignores over-current.
        ''' The setter drops values at or below zdePart1NoError, so callers can only latch a result;
        ''' ResetStatus clears it.
        ''' </summary>
        Public Property Status As eZoneDiagStatus
            Get
                If Me.m_DiagStatus <= eZoneDiagStatus.zdePart1NoError Then
                    Me.m_DiagStatus = Me.CalculateZoneDiagState
                    If (Me.m_DiagStatus = eZoneDiagStatus.zde11 OrElse Me.m_DiagStatus = eZoneDiagStatus.zde12) AndAlso Me.m_Parent.IgnoreOverCurrent Then
                        Me.m_DiagStatus = eZoneDiagStatus.zdePart1NoError
                    End If
                    Return Me.m_DiagStatus
                Else
                    Return Me.m_DiagStatus
                End If
            End Get
            Set(Value As eZoneDiagStatus)
                If Value > eZoneDiagStatus.zdePart1NoError Then
                    Me.m_DiagStatus = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Works out the provisional status from the parent zone's activity, currents, sensor state
        ''' and type. While the system diagnosis has just started it reports no error. For an active
        ''' zone outside a running diagnosis, no diagnostic current lets the sensor decide: zde1 for
        ''' a healthy regulation zone, zde2 for a reversed sensor, zde3 for a broken one. A current
        ''' above FuseCurrent gives zde12 and one above QuestionableCurrent gives zde11. Otherwise
        ''' the sensor gives zde5, zde4, or zde10 for a healthy monitoring zone.
        ''' </summary>
        Private Function CalculateZoneDiagState() As eZoneDiagStatus
            Dim ToolDiagResult As eZoneDiagStatus = eZoneDiagStatus.zdePart1NoError

            ' All dotted members below refer to the parent zone, not to this diagnostic object.
            With m_Parent
                If Base.SystemState.SystemDiagMode = eSystemDiagMode.DiagnoseStarted Then
                    Return eZoneDiagStatus.zdePart1NoError
                ElseIf .isActiv Then
                    If Base.SystemState.SystemDiagMode <> eSystemDiagMode.DiagnoseInProccess Then
                        If .DiagnosticCurrent = 0 Then
                            ' A zone that follows another zone skips the sensor checks and keeps
                            ' zdePart1NoError.
                            If .hasParallelZone = True Then
                            Else
                                Select Case .SensorState
                                    Case eSensorState.seNoError
                                        If .ZoneTyp = eZoneTyp.ztMonitoring Then
                                            ToolDiagResult = eZoneDiagStatus.zdePart1NoError
                                        Else
                                            ToolDiagResult = eZoneDiagStatus.zde1
                                        End If
                                    Case eSensorState.seReverseConnect
                                        ToolDiagResult = eZoneDiagStatus.zde2
                                    Case eSensorState.seSensorBreak
                                        ToolDiagResult = eZoneDiagStatus.zde3
                                End Select
                            End If
                        ' Example with FuseCurrent 10 and QuestionableCurrent 8: a current of 12
                        ' gives zde12, a current of 9 gives zde11, and a current of 5 falls
                        ' through to the sensor checks.
                        ElseIf .DiagnosticCurrent > SellatorBase.FuseCurrent Then
                            ToolDiagResult = eZoneDiagStatus.zde12
                        ElseIf .DiagnosticCurrent > SellatorBase.QuestionableCurrent Then
                            ToolDiagResult = eZoneDiagStatus.zde11
                        ElseIf .hasParallelZone = True Then
                        Else
                            Select Case .SensorState
                                Case eSensorState.seReverseConnect
                                    ToolDiagResult = eZoneDiagStatus.zde5
                                Case eSensorState.seSensorBreak
                                    ToolDiagResult = eZoneDiagStatus.zde4
                                Case eSensorState.seNoError
                                    If .ZoneTyp = eZoneTyp.ztMonitoring Then
                                        ToolDiagResult = eZoneDiagStatus.zde10
                                    End If
                            End Select
                        End If
                    ' During a running diagnosis the actual current takes the place of the
                    ' diagnostic current. A regulation zone with no current and a healthy sensor
                    ' stays at zdePart1NoError here, unlike the zde1 it gets outside the
                    ' diagnosis.
                    ElseIf .CurrentActualValue = 0 Then
                        If .hasParallelZone = True Then
                        Else
                            Select Case .SensorState
                                Case eSensorState.seNoError
                                    If .ZoneTyp = eZoneTyp.ztMonitoring Then
                                        ToolDiagResult = eZoneDiagStatus.zdePart1NoError
                                    End If
                                Case eSensorState.seReverseConnect
                                    ToolDiagResult = eZoneDiagStatus.zde2
                                Case eSensorState.seSensorBreak
                                    ToolDiagResult = eZoneDiagStatus.zde3
                            End Select
                        End If
                    ElseIf .hasParallelZone = True Then
                    ElseIf .SensorState = eSensorState.seReverseConnect Then
                        ToolDiagResult = eZoneDiagStatus.zde5
                    ElseIf .SensorState = eSensorState.seSensorBreak Then
                        ToolDiagResult = eZoneDiagStatus.zde4
                    ElseIf .ZoneTyp = eZoneTyp.ztMonitoring Then
                        ToolDiagResult = eZoneDiagStatus.zde10
                    End If
                ' For an inactive zone: no diagnostic current gives zde7 unless the sensor is
                ' broken. Current with a healthy sensor gives zde9, and current with any sensor
                ' fault gives zde8.
                ElseIf .DiagnosticCurrent = 0 Then
                    If .SensorState <> eSensorState.seSensorBreak Then
                        ToolDiagResult = eZoneDiagStatus.zde7
                    End If
                ElseIf .SensorState = eSensorState.seNoError Then
                    ToolDiagResult = eZoneDiagStatus.zde9
                Else
                    ToolDiagResult = eZoneDiagStatus.zde8
                End If
                ' Only a no-error result is upgraded. With a nonzero diagnostic current and
                ' current set point, outside a running diagnosis, an installed current outside the
                ' alarm band turns it into zde6.
                If ((ToolDiagResult = eZoneDiagStatus.zdePart1NoError) AndAlso (Not .DiagnosticCurrent = 0)) AndAlso ((Not .CurrentSetPoint = 0) AndAlso (Not (Base.SystemState.SystemDiagMode = eSystemDiagMode.DiagnoseInProccess) AndAlso Me.isCurrentWarning())) Then
                    ToolDiagResult = eZoneDiagStatus.zde6
                    Return ToolDiagResult
                Else
                    Return ToolDiagResult
                End If
            End With
        End Function

        ''' <summary>
        ''' Compares the installed current with the set point, using the active tool's alarm band as
        ''' a percentage of the set point, and returns False when either value is 0. For example,
        ''' set point 10 and band 20 give ±2, so 7.5 or 12.5 warns and 11 does not.
        ''' </summary>
        Public Function isCurrentWarning() As Boolean
            With m_Parent
                If ((Not .CurrentInstalledValue = 0) AndAlso (Not .CurrentSetPoint = 0)) Then
                    Dim tmp_HeatCurrentAlarmBand As Double = .CurrentSetPoint / 100 * Base.Tools.ActiveTool.HeatCurrentAlarmBand
                    If (.CurrentInstalledValue < .CurrentSetPoint - tmp_HeatCurrentAlarmBand) OrElse (.CurrentInstalledValue > .CurrentSetPoint + tmp_HeatCurrentAlarmBand) Then
                        Return True
                    End If
                End If
            End With
            Return False
        End Function

        ''' <summary>
        ''' While this zone is the one under test, shows the step, the remaining seconds and the
        ''' rate level; step 2 after 1 s fills in "2,2s,50%". Otherwise it maps Status to the step 1
        ''' or step 2 OK text, or to the generic error text.
        ''' </summary>
        Public ReadOnly Property StatusText As String
            Get
                With Base.SystemState
                    ' DiagZonesSortedByCurrent(DiagZoneIdx) names the zone under test, and only
                    ' that zone shows the running text.
                    If (.SystemDiagMode = eSystemDiagMode.DiagnoseInProccess) AndAlso (.DiagZonesSortedByCurrent(.DiagZoneIdx).No = Me.m_Parent.No) Then
                        ' DateDiff counts whole seconds, and Math.Abs keeps the elapsed time
                        ' positive whatever the argument order.
                        Dim tmpDuration As Integer = Me.StepDuration - Math.Abs(DateDiff(DateInterval.Second, Now, Me.ActualStepStartTime))
                        Return String.Format(Base.Language.GetText("StatusDiagRunning", "Test ({0}) ..."), Me.m_ActualStep.ToString & "," & tmpDuration.ToString & "s," & Me.StepRateLevel.ToString & "%")
                    Else
                        Select Case Me.Status
                            Case eZoneDiagStatus.zdePart1NoError
                                Return Base.Language.GetText("StatusDiagStep1", "OK (Step 1)")
                            Case eZoneDiagStatus.zdePart2NoError
                                Return Base.Language.GetText("StatusDiagStep2", "OK (Step 2)")
                            Case Else
                                Return Base.Language.GetText("StatusErrorDetails", "Fehler")
                        End Select
                    End If
                End With
            End Get
        End Property

    End Class

    ''' <summary>
    ''' An editing buffer for a settings dialog. It holds candidate values apart from the zone so
    ''' they can be thrown away, and it remembers the first Value and ZoneName assigned so the
    ''' dialog can tell what changed.
    ''' </summary>
    Public Class ZoneDialogTemp
        Private m_Parent As Zone
        Private m_Value As Double
        ''' <summary>
        ''' Double.MaxValue marks "not yet assigned". The first Value assignment fills it, and later
        ''' ones leave it alone.
        ''' </summary>
        Private m_UnChangedValue As Double = Double.MaxValue
        Private m_AdaptionRequestFlag As Boolean
        Private m_Activ As Boolean
        Private m_AdjusterMode As Boolean
        Private m_GroupKey As String
        Private m_ZoneName As String
        ''' <summary>
        ''' ":INIT:" marks "not yet assigned" for the first ZoneName, in the same way.
        ''' </summary>
        Private m_UnChangedZoneName As String = ":INIT:"
        Private m_isErrorRateLevelValue As Boolean

        Private m_ZoneType As eZoneTyp = eZoneTyp.ztRegulation
        Private m_TempMonitoringUpper As Double = 0
        Private m_TempMonitoringLower As Double = 0
        Private m_MonitoringZoneAlarmAction As eMonitoringZoneAlarmAction

        Friend Sub New(Parent As Zone)
            m_Parent = Parent
        End Sub

        ''' <summary>
        ''' For example, assigning "Nozzle" and then "Manifold" leaves ZoneName as "Manifold" and
        ''' UnChangedZoneName as "Nozzle".
        ''' </summary>
        Public Property ZoneName As String
            Get
                Return m_ZoneName
            End Get
            Set(Value As String)
                m_ZoneName = Value
                If m_UnChangedZoneName = ":INIT:" Then
                    m_UnChangedZoneName = Value
                End If
            End Set
        End Property

        Public Property MonitoringZoneAlarmAction As eMonitoringZoneAlarmAction
            Get
                Return m_MonitoringZoneAlarmAction
            End Get
            Set(value As eMonitoringZoneAlarmAction)
                m_MonitoringZoneAlarmAction = value
            End Set
        End Property

        ''' <summary>
        ''' For example, setting 200 and then 210 leaves Value at 210 and UnChangedValue at 200.
        ''' </summary>
        Public Property Value As Double
            Get
                Return m_Value
            End Get
            Set(Value As Double)
                m_Value = Value
                If m_UnChangedValue = Double.MaxValue Then
                    m_UnChangedValue = Value
                End If
            End Set
        End Property


        Public Property TempMonitoringUpper As Double
            Get
                Return m_TempMonitoringUpper
            End Get
            Set(value As Double)
                m_TempMonitoringUpper = value
            End Set
        End Property

        Public Property TempMonitoringLower As Double
            Get
                Return m_TempMonitoringLower
            End Get
            Set(value As Double)
                m_TempMonitoringLower = value
            End Set
        End Property

        Public Property isErrorRateLevelValue As Boolean
            Get
                Return m_isErrorRateLevelValue
            End Get
            Set(Value As Boolean)
                m_isErrorRateLevelValue = Value
            End Set
        End Property

        ''' <summary>
        ''' Treats Value as a zone number and is True when it differs from the owning zone's No.
        ''' </summary>
        Public ReadOnly Property hasParallelZone As Boolean
            Get
                Return m_Parent.No <> Value
            End Get
        End Property

        Public ReadOnly Property UnChangedValue As Double
            Get
                Return m_UnChangedValue
            End Get
        End Property

        Public ReadOnly Property UnChangedZoneName As String
            Get
                Return m_UnChangedZoneName
            End Get
        End Property

        Public Property GroupKey As String
            Get
                Return m_GroupKey
            End Get
            Set(Value As String)
                m_GroupKey = Value
            End Set
        End Property

        Public Property AdjusterMode As Boolean
            Get
                Return m_AdjusterMode
            End Get
            Set(value As Boolean)
                m_AdjusterMode = value
            End Set
        End Property

        ''' <summary>
        ''' A monitoring zone type always reads False. The stored flag is kept, though, and shows
        ''' again if the type changes back.
        ''' </summary>
        Public Property AdaptionRequestFlag As Boolean
            Get
                If m_ZoneType = eZoneTyp.ztMonitoring Then
                    Return False
                End If
                Return m_AdaptionRequestFlag
            End Get
            Set(Value As Boolean)
                m_AdaptionRequestFlag = Value
            End Set
        End Property

        Public Property Activ As Boolean
            Get
                Return m_Activ
            End Get
            Set(value As Boolean)
                m_Activ = value
            End Set
        End Property

        Public Property ZoneType As eZoneTyp
            Get
                Return m_ZoneType
            End Get
            Set(value As eZoneTyp)
                m_ZoneType = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Position of the zone marker on one of the tool's ten pictures, as width and height
    ''' percentages; 0,0 means the zone is not placed on that picture. The change flag lets
    ''' Zone.ChangesMade notice edits, and Zone.Save clears it.
    ''' </summary>
    Public Class ZonePictureLocation
        Private m_PicNo As Integer
        Private m_WidthPercent As Integer
        Private m_HeightPercent As Integer
        Private m_ChangesMade As Boolean

        ''' <summary>
        ''' Construction does not count as a change, so freshly loaded positions are not reported as
        ''' edits.
        ''' </summary>
        Sub New(PicNo As Integer, WidthPercent As Integer, HeightPercent As Integer)
            m_PicNo = PicNo
            m_WidthPercent = WidthPercent
            m_HeightPercent = HeightPercent
            m_ChangesMade = False
        End Sub

        Public ReadOnly Property PicNo As Integer
            Get
                Return m_PicNo
            End Get
        End Property

        Public Property WidthPercent As Integer
            Get
                Return m_WidthPercent
            End Get
            Set(Value As Integer)
                m_WidthPercent = Value
                m_ChangesMade = True
            End Set
        End Property

        Public Property HeightPercent As Integer
            Get
                Return m_HeightPercent
            End Get
            Set(Value As Integer)
                m_HeightPercent = Value
                m_ChangesMade = True
            End Set
        End Property

        ''' <summary>
        ''' Only both values at zero mean unplaced. For example, 0,0 is unplaced while 0,30 counts
        ''' as placed.
        ''' </summary>
        Public ReadOnly Property islocated As Boolean
            Get
                If (m_HeightPercent = 0) And (m_WidthPercent = 0) Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        ''' <summary>
        ''' Placing sets both percentages to NewLocationPercent, which is 50 unless given; unplacing
        ''' zeroes both. Either way counts as a change.
        ''' </summary>
        Public Sub SetisLocated(islocated As Boolean, Optional NewLocationPercent As Integer = 50)
            If islocated Then
                m_HeightPercent = NewLocationPercent
                m_WidthPercent = NewLocationPercent
            Else
                m_HeightPercent = 0
                m_WidthPercent = 0
            End If
            m_ChangesMade = True
        End Sub

        Public ReadOnly Property ChangesMade As Boolean
            Get
                Return m_ChangesMade
            End Get
        End Property

        Public Sub ResetChangeMadeFlag()
            m_ChangesMade = False
        End Sub
    End Class

    ''' <summary>
    ''' Set by most setters and by the constructor that takes a number; Save and the XML constructor
    ''' clear it. ChangesMade also looks at the picture locations.
    ''' </summary>
    Private m_ChangesMade As Boolean = False
    ''' <summary>
    ''' Raised when TempSetPoint is set with isTemporär True. Only the TemporaryChangesMade setter
    ''' clears it.
    ''' </summary>
    Private m_TemporaryChangesMade As Boolean = False
    ''' <summary>
    ''' The last set point written without isTemporär, so a temporary set point can be told apart
    ''' from it.
    ''' </summary>
    Private m_TemporaryTempSetPoint As Double
    Private m_Parent As Tool

    ''' <summary>
    ''' SetRunMode changes the run mode and its start time together, and RunModeDuration measures
    ''' from that time.
    ''' </summary>
    Private m_RunMode As eZoneRunMode = eZoneRunMode.zrmStopped
    Private m_RunModeStartTime As DateTime = Now

    Private m_No As Integer
    ''' <summary>
    ''' Hardware position. ZoneIndex is this minus one and selects the connector.
    ''' </summary>
    Private m_HWNo As Integer
    Private m_Name As String
    Private m_GroupKey As String

    Private m_TempSetPoint As Double
    Private m_TempReduction As Double
    Private m_TempBoost As Double
    ''' <summary>
    ''' Display offset added to actual temperatures, and also to set points when the advanced
    ''' setting asks for it.
    ''' </summary>
    Private m_TempOffSet As Double = 0
    ''' <summary>
    ''' The value -1 means "use the tool's level"; see TempUpperLevel and TempLowerLevel.
    ''' </summary>
    Private m_TempUpperLevel As Double
    Private m_TempLowerLevel As Double

    Private m_MonitoringZoneAlarmAction As eMonitoringZoneAlarmAction

    Private m_ADAStartTime As DateTime
    ''' <summary>
    ''' Counts unchanged polls of CANBusTempSetPointEffectivChanged; every fifth one forces a
    ''' resend.
    ''' </summary>
    Private m_TempSetPointReNewTime As Integer
    Private m_MaxAdaCurrent As Double
    ''' <summary>
    ''' Built with clsMain.ControllerType, so the Parameter_* properties follow the controller type
    ''' in force when the zone is created.
    ''' </summary>
    Private m_PID As New PID(clsMain.ControllerType)
    ''' <summary>
    ''' The values last reported through the CANBusParameter_*_Changed properties. A difference from
    ''' the current value means a change is still to be reported.
    ''' </summary>
    Private m_Parameter_P_OldValue As Double = 0
    Private m_Parameter_I_OldValue As Double = 0
    Private m_Parameter_D_OldValue As Double = 0
    ''' <summary>
    ''' Number of the leader zone, equal to m_No when the zone runs on its own. ParallelZoneNo
    ''' repairs out-of-range values when it is read.
    ''' </summary>
    Private m_ParallelZone As Integer
    ''' <summary>
    ''' Percentage added to the leader's rate level for a following zone. It is cleared when the
    ''' zone is unlinked.
    ''' </summary>
    Private m_ParallelZoneRateLevelDelta As Integer = 0
    ''' <summary>
    ''' The leader's number mirrored for OPC UA, or 0 when the zone follows nobody.
    ''' </summary>
    Private m_parallelZoneNoOpcBuffer As Integer = 0
    Private m_Activ As Boolean = True
    Private m_hasAdaptionRequest As Boolean = False
    Private m_CurrentSetPoint As Double
    Private m_AdjusterModeManual As Boolean = False
    ''' <summary>
    ''' The last rate level received from the bus.
    ''' </summary>
    Private m_RateLevelActual As Integer
    Private m_RateLevelManual As Integer
    ''' <summary>
    ''' The rate level used while the sensor reports a fault. On a sensor break it is seeded from
    ''' RateLevelErrorAverage when it is still 0.
    ''' </summary>
    Private m_RateLevelError As Integer
    ''' <summary>
    ''' The previous manual level, compared by CANBusRateLevelManualChanged.
    ''' </summary>
    Private m_RateLevelManual_OldValue As Integer


    Private m_TempActualValue As Double
    ''' <summary>
    ''' The value -1 means no flag is held. Otherwise it holds the set point that was in force
    ''' before a lowering; see the TempSetPoint setter.
    ''' </summary>
    Private m_OverTempFlagValue As Double = -1
    ''' <summary>
    ''' A sliding window of up to five recent temperatures, oldest first.
    ''' </summary>
    Private m_LastTempActualValues() As Double
    ''' <summary>
    ''' The temperature from the previous update; it is 0 before the first one.
    ''' </summary>
    Private m_LastTempActualValue As Double
    ''' <summary>
    ''' The snapshot taken by SaveDiagCompareTempValue for DiagTempTendency.
    ''' </summary>
    Private m_TempCompareValue As Double
    Private m_isTRIACError As Boolean
    Private m_isSensorBreakError As Boolean
    Private m_isOverTemperaturError As Boolean = False
    Private m_isWatchDogError As Boolean

    Private m_CurrentActualValue As Double
    Private m_CurrentInstalledValue As Double

    Private m_SensorState As eSensorState
    ''' <summary>
    ''' Latched by a reading below -1, so later in-range readings still report a reversed sensor.
    ''' </summary>
    Private m_isReverseConnectPending As Boolean
    ''' <summary>
    ''' True while the zone cools back down after boost. It widens the upper warning limit by
    ''' TempBoost and pauses leak control.
    ''' </summary>
    Private m_isBoostCoolingPending As Boolean
    Private m_LastBoostCoolingTime As DateTime
    ''' <summary>
    ''' Set whenever a boost set point is produced. It allows boost cooling to start again for 60 s
    ''' after the last boost.
    ''' </summary>
    Private m_BoostRecentlyActive As Boolean = False

    ''' <summary>
    ''' The last effective set point sent. It starts at MaxValue so the first comparison reports a
    ''' change.
    ''' </summary>
    Private m_TempSetPointEffectiv_OldValue As Double = Double.MaxValue
    ''' <summary>
    ''' The last effective rate level sent, with the same MaxValue start.
    ''' </summary>
    Private m_RateLevelEffectiv_OldValue As Integer = Integer.MaxValue

    ''' <summary>
    ''' True once the leak window has collected more than 60 in-range samples.
    ''' </summary>
    Private m_LeckargeControlReady As Boolean
    ''' <summary>
    ''' A window of rate levels sampled while the temperature is in range, at most 60 entries.
    ''' m_LeckargeControlRateLevelAvg holds their sum, not their mean.
    ''' </summary>
    Private m_LeckargeControlMemory As ArrayList
    Private m_LeckargeControlRateLevelAvg As Double

    ''' <summary>
    ''' The sum of the entries in m_RateLevelMemory; RateLevelActualSoft divides it by the count.
    ''' </summary>
    Private m_RateLevelAvg As Double
    ''' <summary>
    ''' Up to 60 of the latest rate levels. It is Nothing until the first update, and again after
    ''' the zone stops.
    ''' </summary>
    Private m_RateLevelMemory As ArrayList

    ''' <summary>
    ''' An intermediate target used by synchronised heat-up. Its setter keeps it between 0 and
    ''' TempSetPoint.
    ''' </summary>
    Private m_TempSynchronisationStep As Double = 0

    Private m_InternalErrorCounter As Integer
    ''' <summary>
    ''' The raw summary state word from the bus, shown by SummaryZoneStateInfoText.
    ''' </summary>
    Private m_CANSummaryZoneState As Integer

    Private m_DialogTemp As ZoneDialogTemp
    Private m_Diagnostic As ZoneDiagnostic

    ''' <summary>
    ''' Index of the newest entry in the three ring buffers. It moves downwards, so older entries
    ''' sit at higher indices until the wrap.
    ''' </summary>
    Private m_WritePointer As Integer = 1
    ''' <summary>
    ''' Three ring buffers of 3600 entries each, written together by CreateLongTermEntry.
    ''' </summary>
    Private m_TempValues() As Double
    Private m_RateLevelValues() As Double
    Private m_TempSetPointValues() As Double

    ''' <summary>
    ''' Ten entries for pictures 1 to 10, at index PicNo - 1.
    ''' </summary>
    Private m_PictureLocations(9) As ZonePictureLocation

    ''' <summary>
    ''' Levels on the interface side. The value 0 means "not set", which the getters replace with
    ''' the tool's level.
    ''' </summary>
    Private m_LowerLevel As Double = 0
    Private m_UpperLevel As Double = 0
    ''' <summary>
    ''' The value 1 means no readiness is saved. Otherwise it holds CInt of the readiness saved when
    ''' boost paused leak control: -1 for True, 0 for False.
    ''' </summary>
    Private m_LeckargeControlReadyFlag As Integer = 1
    Private m_isOverTemperaturErrorCounter As Integer = 0
    Private m_isOverTemperaturErrorLastValue As Boolean = False
    Private m_isOverTemperaturErrorTime As DateTime = DateTime.MinValue
    Private m_isOverTemperaturPermanentError As Boolean = False

    Private m_ZoneTyp As eZoneTyp = eZoneTyp.ztRegulation
    Private m_TempMonitoringUpper As Double = 5
    Private m_TempMonitoringLower As Double = 5

    Private m_DocuDiagnosticStatus As eZoneDiagStatus
    Private m_DocuDiagnosticCurrent As Double
    Private m_DocuDiagnosticCorrespondZone As Integer
    Private m_DocuDiagnosticDateTime As DateTime

    Private m_DiagnosticRawCurrent As Double
    Private m_IgnoreOverCurrent As Boolean = False

    ''' <summary>
    ''' The cached result of the RateLevelBorder getter. m_RateLevelBorder_old is the value last
    ''' reported by CANBusRateLevelBorderChanged.
    ''' </summary>
    Private m_RateLevelBorder As Integer = -1
    Private m_RateLevelBorder_old As Integer = -1

    ''' <summary>
    ''' A cap set from OPC UA; -1 means none.
    ''' </summary>
    Private m_RateLevelBorder_OPC_UA As Integer = -1

    ''' <summary>
    ''' Holds a Boolean. It becomes True once the adaption request is set from OPC UA, and is read
    ''' through CBool.
    ''' </summary>
    Private m_isAdaRemoteDefinied As Object = False

    ''' <summary>
    ''' The count and sum of the RateLevelActualSoft samples taken on each read of KilowattHours,
    ''' plus the time of the first sample.
    ''' </summary>
    Private m_RateLevelCounter As Int64
    Private m_RateLevelSum As Int64
    Private m_RateLevelFirstEntryDateTime As DateTime = DateTime.MinValue

    Private m_isPhaseError As Boolean
    Private m_isKTYError As Boolean
    Private m_isCableBreak As Boolean
    Private m_isPolError As Boolean
    Private m_OPCUAEvenHeatUp As Boolean
    Private m_OPCUAEvenHeatUpWasSetOnce As Boolean
    Private m_OPCUAEvenHeatUpGroup As Integer
    Private m_OPCUAEvenHeatUpGroupWasSetOnce As Boolean

    Private m_LeakAcknowledged As Boolean = False

    ''' <summary>
    ''' Extra rate-level points that a group with an increased leak limit tolerates above its own
    ''' rate level.
    ''' </summary>
    Private Const LeakAcknowledgedOffset As Integer = 5

    Public ReadOnly Property AllPIDs() As PID
        Get
            Return m_PID
        End Get
    End Property

    Public Property MaxAdaCurrent As Double
        Get
            Return m_MaxAdaCurrent
        End Get
        Set(value As Double)
            m_MaxAdaCurrent = value
        End Set
    End Property

    Public ReadOnly Property OpcuaEvenHeatUpGroupWasSetOnce As Boolean
        Get
            Return m_OPCUAEvenHeatUpGroupWasSetOnce
        End Get
    End Property

    ''' <summary>
    ''' Writing marks the group as set, so OpcuaEvenHeatUpGroupWasSetOnce stays True from then on.
    ''' </summary>
    Public Property OpcuaEvenHeatUpGroup As Integer
        Get
            Return m_OPCUAEvenHeatUpGroup
        End Get
        Set(value As Integer)
            m_OPCUAEvenHeatUpGroup = value
            m_OPCUAEvenHeatUpGroupWasSetOnce = True
        End Set
    End Property

    Public ReadOnly Property OpcuaEvenHeatUpWasSetOnce As Boolean
        Get
            Return m_OPCUAEvenHeatUpWasSetOnce
        End Get
    End Property

    ''' <summary>
    ''' Writing marks the flag as set, so OpcuaEvenHeatUpWasSetOnce stays True from then on.
    ''' </summary>
    Public Property OPCUAEvenHeatUp As Boolean
        Get
            Return m_OPCUAEvenHeatUp
        End Get
        Set(value As Boolean)
            m_OPCUAEvenHeatUp = value
            m_OPCUAEvenHeatUpWasSetOnce = True
        End Set
    End Property

    ''' <summary>
    ''' Read by ZoneDiagnostic.Status to treat zde11 and zde12 as no error. It is saved as
    ''' DiagnosticIgnoreOverCurrent.
    ''' </summary>
    Public Property IgnoreOverCurrent As Boolean
        Get
            Return m_IgnoreOverCurrent
        End Get
        Set(Value As Boolean)
            m_IgnoreOverCurrent = Value
        End Set
    End Property



    ''' <summary>
    ''' Loads a zone from the attributes of the reader's current element. Levels start from the
    ''' tool's values, picture locations start unplaced, and the ring buffers exist before any
    ''' attribute is read, so attributes only override these. Names are matched case-insensitively.
    ''' A Boolean attribute is True only when its value equals "True", ignoring case. Diagnostic
    ''' documentation values are taken only when isDocuTool is set.
    ''' </summary>
    Friend Sub New(Parent As Tool, Reader As XmlReader, Optional isDocuTool As Boolean = False)
        m_Parent = Parent
        m_SensorState = eSensorState.seNoError
        m_TempActualValue = 0
        m_OverTempFlagValue = -1
        m_RateLevelActual = 0
        m_CurrentActualValue = 0
        m_CurrentInstalledValue = 0
        m_CurrentSetPoint = 0
        m_RateLevelError = 0
        m_isReverseConnectPending = False
        m_isBoostCoolingPending = False
        m_BoostRecentlyActive = False

        m_LeckargeControlReady = False
        m_LeckargeControlMemory = New ArrayList
        m_LeckargeControlRateLevelAvg = 0

        m_TempUpperLevel = m_Parent.TempUpperLevel
        m_TempLowerLevel = m_Parent.TempLowerLevel

        m_TempSynchronisationStep = 0

        For i As Integer = 1 To 10
            m_PictureLocations(i - 1) = New ZonePictureLocation(i, 0, 0)
        Next

        CreateLongTermStorage()

        With Reader
            ' MoveToNextAttribute steps to each attribute in turn, and the Select keys on the
            ' upper-cased name.
            For Idx As Integer = 0 To .AttributeCount
                .MoveToNextAttribute()

                Select Case .Name.ToUpper
                    Case "NO"
                        ' Integer attributes rely on implicit conversion from the string value.
                        m_No = Reader.Value
                    Case "HWNO"
                        m_HWNo = Reader.Value
                    Case "NAME"
                        m_Name = Reader.Value
                    Case "GROUP"
                        m_GroupKey = Reader.Value
                    Case "ACTIV"
                        m_Activ = Reader.Value.ToUpper = Boolean.TrueString.ToUpper
                    Case "ADAPTIONDONE"
                        ' Attributes without a suffix fill the PLUG set and the _V1 ones fill the
                        ' PCCV1 set, so both sets survive a reload whichever controller is active.
                        m_PID.SetSpecificAdaDone(Device.eControllerType.PLUG, Reader.Value.ToUpper = Boolean.TrueString.ToUpper)
                    Case "ADAPTIONDONE_V1"
                        m_PID.SetSpecificAdaDone(Device.eControllerType.PCCV1, Reader.Value.ToUpper = Boolean.TrueString.ToUpper)
                    Case "ADAPTIONREQUEST"
                        m_hasAdaptionRequest = Reader.Value.ToUpper = Boolean.TrueString.ToUpper
                    Case "TEMPSETPOINT"
                        m_TempSetPoint = clsMain.StringToDouble(Reader.Value)
                    Case "TEMPBOOST"
                        m_TempBoost = clsMain.StringToDouble(Reader.Value)
                    Case "TEMPREDUCTION"
                        m_TempReduction = clsMain.StringToDouble(Reader.Value)
                    Case "PARAMETERP"
                        m_PID.SetSpecificP(Device.eControllerType.PLUG, clsMain.StringToDouble(Reader.Value))
                    Case "PARAMETERP_V1"
                        m_PID.SetSpecificP(Device.eControllerType.PCCV1, clsMain.StringToDouble(Reader.Value))
                    Case "PARAMETERI"
                        m_PID.SetSpecificI(Device.eControllerType.PLUG, clsMain.StringToDouble(Reader.Value))
                    Case "PARAMETERI_V1"
                        m_PID.SetSpecificI(Device.eControllerType.PCCV1, clsMain.StringToDouble(Reader.Value))
                    Case "PARAMETERD"
                        m_PID.SetSpecificD(Device.eControllerType.PLUG, clsMain.StringToDouble(Reader.Value))
                    Case "PARAMETERD_V1"
                        m_PID.SetSpecificD(Device.eControllerType.PCCV1, clsMain.StringToDouble(Reader.Value))
                    Case "PARALLELZONE"
                        m_ParallelZone = Reader.Value
                    Case "PARALLELZONERATELEVELDELTA"
                        m_ParallelZoneRateLevelDelta = Reader.Value
                    Case "ADJUSTERMODE"
                        m_AdjusterModeManual = Reader.Value.ToUpper = Boolean.TrueString.ToUpper
                    Case "RATELEVEL"
                        m_RateLevelManual = StringToDouble(Reader.Value)
                        m_RateLevelManual_OldValue = m_RateLevelManual
                    Case "TEMPOFFSET"
                        m_TempOffSet = StringToDouble(Reader.Value)
                    Case "CURRENTSETPOINT"
                        m_CurrentSetPoint = StringToDouble(Reader.Value)
                    Case "PICTURELOCATION"
                        ' The format is PicNo,Width,Height triplets separated by semicolons. For
                        ' example, "1,40,60;2,0,0" places picture 1 at 40/60 and leaves picture 2
                        ' unplaced. PicNo must lie between 1 and 10.
                        Dim Triplets() As String = Reader.Value.Split(";")
                        For Each Triplet As String In Triplets
                            Dim Values() As String = Triplet.Split(",")
                            Dim PicNo As Integer = Values(0)
                            m_PictureLocations(PicNo - 1) = New ZonePictureLocation(PicNo, Values(1), Values(2))
                        Next

                    Case "ZONETYPE"
                        ' Enum fields take the stored integer that Save wrote.
                        m_ZoneTyp = Reader.Value
                    Case "TEMPMONITORINGUPPER"
                        m_TempMonitoringUpper = clsMain.StringToDouble(Reader.Value)
                    Case "TEMPMONITORINGLOWER"
                        m_TempMonitoringLower = clsMain.StringToDouble(Reader.Value)
                    Case "MONITORINGZONEALARMACTION"
                        m_MonitoringZoneAlarmAction = Reader.Value

                    ' Compared against the upper-cased literal so the mixed-case attribute name
                    ' matches.
                    Case "DiagnosticStatus".ToUpper
                        If isDocuTool Then
                            m_DocuDiagnosticStatus = Reader.Value
                        End If

                    Case "DiagnosticCurrent".ToUpper
                        If isDocuTool Then
                            m_DocuDiagnosticCurrent = StringToDouble(Reader.Value)
                        End If

                    Case "DiagnosticCorrespondZone".ToUpper
                        If isDocuTool Then
                            m_DocuDiagnosticCorrespondZone = Reader.Value
                        End If

                    Case "DiagnosticDateTime".ToUpper
                        If isDocuTool Then
                            m_DocuDiagnosticDateTime = Reader.Value
                        End If


                    ' A stored -1 keeps the zone following the tool's level; see TempUpperLevel.
                    Case "TempUpperLevel".ToUpper
                        m_TempUpperLevel = clsMain.StringToDouble(Reader.Value)
                    Case "TempLowerLevel".ToUpper
                        m_TempLowerLevel = clsMain.StringToDouble(Reader.Value)
                    Case "DiagnosticIgnoreOverCurrent".ToUpper
                        Me.IgnoreOverCurrent = Reader.Value.ToUpper = Boolean.TrueString.ToUpper
                End Select


            Next
        End With

        ' The energy total in KilowattHours starts again with every load.
        m_RateLevelCounter = 0
        m_RateLevelSum = 0
        m_RateLevelFirstEntryDateTime = DateTime.MinValue

        ' Treating the loaded PID values as already reported keeps the CANBusParameter_*_Changed
        ' properties False until a real change.
        m_Parameter_P_OldValue = Parameter_P
        m_Parameter_I_OldValue = Parameter_I
        m_Parameter_D_OldValue = Parameter_D

        ' A freshly loaded zone has no unsaved changes, and the temporary set point starts equal
        ' to the loaded one.
        m_ChangesMade = False
        m_TemporaryChangesMade = False
        m_TemporaryTempSetPoint = m_TempSetPoint
    End Sub

    ''' <summary>
    ''' These come from the DiagnosticStatus, DiagnosticCurrent and DiagnosticCorrespondZone
    ''' attributes. They keep their defaults unless the zone was loaded for a documentation tool.
    ''' </summary>
    Public ReadOnly Property DocuDiagnosticCorrespondZone As Integer
        Get
            Return m_DocuDiagnosticCorrespondZone
        End Get
    End Property

    Public ReadOnly Property DocuDiagnosticCurrent As Double
        Get
            Return m_DocuDiagnosticCurrent
        End Get
    End Property

    Public ReadOnly Property DocuDiagnosticStatus As eZoneDiagStatus
        Get
            Return m_DocuDiagnosticStatus
        End Get
    End Property

    ''' <summary>
    ''' Creates a new zone numbered No. It runs on its own (ParallelZone = No) and is active, with
    ''' -1 levels so they follow the tool, the tool's reduction temperature, and Alarm1 as
    ''' monitoring action. It is marked changed so the next save writes it.
    ''' </summary>
    Friend Sub New(Parent As Tool, No As Integer)
        m_Parent = Parent
        m_No = No
        m_HWNo = No
        m_Name = ""
        m_GroupKey = ""
        m_Activ = True
        m_TempActualValue = 0
        m_OverTempFlagValue = -1
        m_TempSetPoint = 0
        m_AdjusterModeManual = False
        m_RateLevelManual = 0
        m_RateLevelError = 0
        m_isReverseConnectPending = False
        m_isBoostCoolingPending = False
        m_BoostRecentlyActive = False

        m_CurrentActualValue = 0
        m_CurrentInstalledValue = 0
        m_CurrentSetPoint = 0

        m_ParallelZone = m_No
        m_ParallelZoneRateLevelDelta = 0
        m_TempBoost = 0

        m_LeckargeControlReady = False
        m_LeckargeControlMemory = New ArrayList
        m_LeckargeControlRateLevelAvg = 0

        m_TempSynchronisationStep = 0

        m_TempUpperLevel = -1
        m_TempLowerLevel = -1

        m_TempReduction = Parent.ReductionTemp
        m_MonitoringZoneAlarmAction = eMonitoringZoneAlarmAction.Alarm1

        CreateLongTermStorage()

        For i As Integer = 1 To 10
            m_PictureLocations(i - 1) = New ZonePictureLocation(i, 0, 0)
        Next

        m_RateLevelCounter = 0
        m_RateLevelSum = 0
        m_RateLevelFirstEntryDateTime = DateTime.MinValue

        m_ChangesMade = True
        m_TemporaryChangesMade = False
        m_TemporaryTempSetPoint = m_TempSetPoint
    End Sub

    ''' <summary>
    ''' True when the OPC UA buffer names another zone. The buffer is 0 for a zone that follows
    ''' nobody, and 0 differs from any zone No of 1 or more.
    ''' </summary>
    Public ReadOnly Property hasOPCUAParallelZone As Boolean
        Get
            Return ParallelZoneNoOPCUABuffer <> No
        End Get
    End Property

    Public Property ParallelZoneNoOPCUABuffer As Integer
        Get
            Return m_parallelZoneNoOpcBuffer
        End Get
        Set(value As Integer)
            m_parallelZoneNoOpcBuffer = value
        End Set
    End Property

    ''' <summary>
    ''' During startup initialisation or startup with startup reduction, the getter uses the active
    ''' tool's StartupPowerReduction. Otherwise a grouped regulation zone takes its group's border
    ''' and every other zone takes the tool's. An OPC UA cap can then lower the result but never
    ''' raise it: tool border 80 with cap 60 gives 60, and cap 90 gives 80. The setter stores only
    ''' that cap.
    ''' </summary>
    Public Property RateLevelBorder As Integer
        Get
            ' "And" evaluates both sides. The condition needs one of the two startup modes plus
            ' the tool's startup reduction mode.
            If (Base.SystemState.SystemRegulationMode = eSystemRegulationMode.InitStartupProcess Or Base.SystemState.SystemRegulationMode = eSystemRegulationMode.StartUpInProcess) And (Me.Parent.StartupMode = eStartupMode.smStartupReduction) Then
                m_RateLevelBorder = Base.Tools.ActiveTool.StartupPowerReduction
            Else
                If Me.hasGroup AndAlso Me.ZoneTyp = eZoneTyp.ztRegulation Then
                    m_RateLevelBorder = Me.Group.RateLevelBorder
                Else
                    m_RateLevelBorder = Me.Parent.RateLevelBorder
                End If
            End If
            If m_RateLevelBorder_OPC_UA <> -1 AndAlso m_RateLevelBorder_OPC_UA < m_RateLevelBorder Then
                m_RateLevelBorder = m_RateLevelBorder_OPC_UA
            End If
            Return m_RateLevelBorder
        End Get
        Set(value As Integer)
            Me.m_RateLevelBorder_OPC_UA = value
        End Set
    End Property

    Public Property MonitoringZoneAlarmAction As eMonitoringZoneAlarmAction
        Get
            Return m_MonitoringZoneAlarmAction
        End Get
        Set(value As eMonitoringZoneAlarmAction)
            m_MonitoringZoneAlarmAction = value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Converted as a temperature difference, since the level is an offset from the set point.
    ''' </summary>
    Public ReadOnly Property TempUpperLevelDisplay As Double
        Get
            Return Base.GetDisplayTempDiffOnly(Me.TempUpperLevel)
        End Get
    End Property

    ''' <summary>
    ''' Copies the tool's current level into the zone as its own value. The zone then no longer
    ''' follows later tool changes, as -1 would.
    ''' </summary>
    Friend Sub ResetUpperTempLevel()
        m_TempUpperLevel = Me.m_Parent.TempUpperLevel
        m_ChangesMade = True
    End Sub
    Friend Sub ResetLowerTempLevel()
        m_TempLowerLevel = Me.m_Parent.TempLowerLevel
        m_ChangesMade = True
    End Sub


    ''' <summary>
    ''' The value -1 means the getter returns the tool's level. Assigning the value already stored
    ''' does not mark a change.
    ''' </summary>
    Public Property TempUpperLevel As Double
        Get
            If m_TempUpperLevel <> -1 Then
                Return m_TempUpperLevel
            Else
                Return m_Parent.TempUpperLevel
            End If
        End Get
        Set(value As Double)

            If value <> m_TempUpperLevel Then
                m_TempUpperLevel = value
                m_ChangesMade = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' Indexed by ZoneIndex, which is HWNo - 1.
    ''' </summary>
    Public ReadOnly Property Connector As ZoneConnector
        Get
            Return Base.ZoneConnectors(ZoneIndex)
        End Get
    End Property

    Public ReadOnly Property TempLowerLevelDisplay As Double
        Get
            Return Base.GetDisplayTempDiffOnly(Me.TempLowerLevel)
        End Get
    End Property

    Public Property TempLowerLevel As Double
        Get
            If m_TempLowerLevel <> -1 Then
                Return m_TempLowerLevel
            Else
                Return m_Parent.TempLowerLevel
            End If
        End Get
        Set(value As Double)
            If value <> m_TempLowerLevel Then
                m_TempLowerLevel = value
                m_ChangesMade = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' PicNo counts from 1, and 1 to 10 are valid.
    ''' </summary>
    Public Function GetPictureLocation(PicNo As Integer) As ZonePictureLocation
        Return m_PictureLocations(PicNo - 1)
    End Function



    ''' <summary>
    ''' The value 0 means not set, and the first read copies the tool's lower level in. The setter
    ''' stores the value, takes the largest level among active zones, and writes it to the tool if
    ''' it is above 0. For example, active zones at 3 and 5 plus an inactive one at 10 give the tool
    ''' 5.
    ''' </summary>
    Public Property InterfaceTempLowerLevel As Double
        Get
            If m_LowerLevel = 0 Then
                m_LowerLevel = Me.Parent.TempLowerLevel
            End If
            Return m_LowerLevel
        End Get
        Set(Value As Double)
            m_LowerLevel = Value
            Dim tmpLowerLevel As Double = 0
            For Each tmpZone As Zone In Me.Parent.Zones
                ' Reading each zone's property fills in the tool's level first when the zone's
                ' value is still 0, so untouched zones count with the tool's current level.
                If tmpZone.isActiv AndAlso tmpZone.InterfaceTempLowerLevel > tmpLowerLevel Then
                    tmpLowerLevel = tmpZone.InterfaceTempLowerLevel
                End If
            Next
            If tmpLowerLevel <> 0 Then
                Me.Parent.TempLowerLevel = tmpLowerLevel
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same scheme for the upper level: the largest among active zones goes to the tool.
    ''' </summary>
    Public Property InterfaceTempUpperLevel As Double
        Get
            If m_UpperLevel = 0 Then
                m_UpperLevel = Me.Parent.TempUpperLevel
            End If
            Return m_UpperLevel
        End Get
        Set(Value As Double)
            m_UpperLevel = Value
            Dim tmpUpperLevel As Double = 0
            For Each tmpZone As Zone In Me.Parent.Zones
                If tmpZone.isActiv AndAlso tmpZone.InterfaceTempUpperLevel > tmpUpperLevel Then
                    tmpUpperLevel = tmpZone.InterfaceTempUpperLevel
                End If
            Next
            If tmpUpperLevel <> 0 Then
                Me.Parent.TempUpperLevel = tmpUpperLevel
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shows the raw state and, in brackets, bits 4 to 14 read as a number. For example, 4660 masks
    ''' to 4660 and shifts down to 291, giving "4660 (291)".
    ''' </summary>
    Public ReadOnly Property SummaryZoneStateInfoText As String
        Get
            Return Me.m_CANSummaryZoneState.ToString & " (" & ((Me.m_CANSummaryZoneState And &H7FFF) >> 4).ToString & ")"
        End Get
    End Property

    ''' <summary>
    ''' Clamps the value to the range 0 to TempSetPoint. With set point 200, assigning 250 stores
    ''' 200 and assigning -3 stores 0.
    ''' </summary>
    Public Property TempSynchronisationStep As Double
        Get
            Return m_TempSynchronisationStep
        End Get
        Set(Value As Double)
            If Value > Me.TempSetPoint Then
                m_TempSynchronisationStep = Me.TempSetPoint
            Else
                m_TempSynchronisationStep = Value
                If m_TempSynchronisationStep < 0 Then
                    m_TempSynchronisationStep = 0
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Counts as reached 5 degrees before the step, so step 150 is reached from 145. Monitoring
    ''' zones always count as reached.
    ''' </summary>
    Public ReadOnly Property isSynchronisationStepReached As Boolean
        Get
            If Me.ZoneTyp = eZoneTyp.ztMonitoring Then
                Return True
            Else
                Return Me.TempActualValue >= Me.m_TempSynchronisationStep - 5
            End If
        End Get
    End Property

    ''' <summary>
    ''' Monitoring zones always report ready, whatever the window holds.
    ''' </summary>
    Public ReadOnly Property LeckargeControlReady As Boolean
        Get
            If Me.ZoneTyp = eZoneTyp.ztMonitoring Then
                Return True
            Else
                Return Me.m_LeckargeControlReady
            End If
        End Get
    End Property

    ''' <summary>
    ''' Fill level of the 60-entry leak window as a percentage: 30 entries give 50 and 60 entries
    ''' give 100.
    ''' </summary>
    Public ReadOnly Property LeckargeControlMemoryPercent As Integer
        Get
            Return 1.666666666666666667 * Me.m_LeckargeControlMemory.Count
        End Get
    End Property

    ''' <summary>
    ''' Needs a ready window and a group. A window average above the group's rate level is a leak,
    ''' unless the group has an increased limit and the average stays within LeakAcknowledgedOffset
    ''' above that level. With group level 40 and an increased limit, 43 is no leak and 46 is.
    ''' </summary>
    Public ReadOnly Property isLeakDetected As Boolean
        Get
            If Me.LeckargeControlReady Then
                If Me.Group Is Nothing Then
                    Return False
                End If

                If Me.LeckargeControlRateLevelAvg <= Me.Group.RateLevel Then
                    Return False

                ElseIf Me.LeckargeControlRateLevelAvg <= Me.Group.RateLevel + LeakAcknowledgedOffset And Me.Group.IncreasedLeakLimit Then
                    Return False

                Else
                    Return True
                End If
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Reports the band that an increased limit tolerates: an average above the group's level but
    ''' below that level plus LeakAcknowledgedOffset, with IncreasedLeakLimit set. With group level
    ''' 40, 43 gives True, while 46 gives False because isLeakDetected covers it.
    ''' </summary>
    Public ReadOnly Property isLeakDetectedInExtendenTolerance As Boolean
        Get
            If Me.LeckargeControlReady Then
                If Me.Group Is Nothing Then
                    Return False
                End If

                If Me.LeckargeControlRateLevelAvg <= Me.Group.RateLevel Then
                    Return False

                ElseIf Me.LeckargeControlRateLevelAvg < Me.Group.RateLevel + LeakAcknowledgedOffset And Me.Group.IncreasedLeakLimit Then
                    Return True

                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Mean of the leak window: the stored sum divided by the entry count, or 0 when the window is
    ''' empty.
    ''' </summary>
    Public ReadOnly Property LeckargeControlRateLevelAvg As Double
        Get
            If Me.m_LeckargeControlMemory.Count > 0 Then
                Return Me.m_LeckargeControlRateLevelAvg / Me.m_LeckargeControlMemory.Count
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Whole seconds since the last SetRunMode.
    ''' </summary>
    Public ReadOnly Property RunModeDuration As Long
        Get
            Return Math.Abs(DateDiff(DateInterval.Second, Me.m_RunModeStartTime, Now))
        End Get
    End Property

    Public ReadOnly Property RunMode As eZoneRunMode
        Get
            Return m_RunMode
        End Get
    End Property

    ''' <summary>
    ''' Starting adaption takes the installed current as the new current set point, which
    ''' recalculates tool power and marks a change, and records the adaption start. Stopping resets
    ''' the synchronisation step and drops the soft rate-level window, so RateLevelActualSoft reads
    ''' 0 until new updates arrive.
    ''' </summary>
    Public Sub SetRunMode(NewMode As eZoneRunMode)
        m_RunMode = NewMode
        m_RunModeStartTime = Now
        If NewMode = eZoneRunMode.zrmAdaptionStarting Then
            Me.CurrentSetPoint = Me.CurrentInstalledValue
            m_ADAStartTime = Now
        End If

        If NewMode = eZoneRunMode.zrmStopped Then
            m_TempSynchronisationStep = 0
            m_RateLevelMemory = Nothing
            m_RateLevelAvg = 0
        End If
    End Sub

    ''' <summary>
    ''' Whole minutes since the last switch to zrmAdaptionStarting.
    ''' </summary>
    Public ReadOnly Property ADARuntimeMinutes As Integer
        Get
            Return DateDiff(DateInterval.Minute, Me.m_ADAStartTime, Now)
        End Get
    End Property

    ''' <summary>
    ''' The set point capped at 100: 230 gives 100 and 80 gives 80.
    ''' </summary>
    Public ReadOnly Property TempStartup As Double
        Get
            Dim Temp As Double = m_TempSetPoint
            If Temp < 100 Then
                Return Temp
            Else
                Return 100
            End If
        End Get
    End Property

    ''' <summary>
    ''' A sensor fault or a monitoring zone counts as ready. Only a healthy regulation zone at or
    ''' above TempStartup holds the startup back.
    ''' </summary>
    Public ReadOnly Property isTempReadyForStartup As Boolean
        Get
            If (Me.SensorState = eSensorState.seNoError) And (Not (Me.ZoneTyp = eZoneTyp.ztMonitoring)) Then
                Return Me.m_TempActualValue < Me.TempStartup
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reached within 2 degrees, so with TempStartup 100 a reading of 98.5 counts. Faulty sensors
    ''' and monitoring zones count as reached.
    ''' </summary>
    Public ReadOnly Property hasStartupTempReached As Boolean
        Get
            If (Me.SensorState = eSensorState.seNoError) And (Not (Me.ZoneTyp = eZoneTyp.ztMonitoring)) Then
                Return Me.m_TempActualValue > Me.TempStartup - 2
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' The same 2-degree rule, against the reference temperature chosen by the tool's heat-up mode.
    ''' </summary>
    Public ReadOnly Property hasHeatupReferenceTempReached As Boolean
        Get
            If (Me.SensorState = eSensorState.seNoError) And (Not (Me.ZoneTyp = eZoneTyp.ztMonitoring)) Then
                Return Me.m_TempActualValue > Me.HeatupReferenceTemp - 2
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property hasReductionTempReached As Boolean
        Get
            If (Me.SensorState = eSensorState.seNoError) And (Not (Me.ZoneTyp = eZoneTyp.ztMonitoring)) Then
                Return Me.m_TempActualValue > Me.TempReduction - 2
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unlike the checks above, monitoring zones are tested too; only a sensor fault skips the
    ''' test.
    ''' </summary>
    Public ReadOnly Property hasSetPointTempReached As Boolean
        Get
            If Me.SensorState = eSensorState.seNoError Then
                Return Me.m_TempActualValue > Me.m_TempSetPoint - 2
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Calls the property with its default, so the adaption-finishing modes are not included.
    ''' </summary>
    Public Function isAdaptionInProcessWrapper() As Boolean
        Return isAdaptionInProcess()
    End Function
    ''' <summary>
    ''' By default only zrmAdaptionStarting counts. With IncludeADAFinishingProcess the read-PID,
    ''' finished and auto-starting modes count as well. Monitoring zones never count as adapting.
    ''' </summary>
    Public ReadOnly Property isAdaptionInProcess(Optional IncludeADAFinishingProcess As Boolean = False) As Boolean
        Get
            If ZoneTyp = eZoneTyp.ztMonitoring Then
                Return False
            End If
            Select Case m_RunMode
                Case eZoneRunMode.zrmAdaptionStarting
                    Return True
                Case Else
                    If IncludeADAFinishingProcess Then
                        Return m_RunMode = eZoneRunMode.zrmAdaptionReadPID Or m_RunMode = eZoneRunMode.zrmAdaptionFinished Or m_RunMode = eZoneRunMode.zrmRunningAutoStarting
                    Else
                        Return False
                    End If

            End Select
        End Get
    End Property

    ''' <summary>
    ''' The alarm band is a percentage of the current set point, so set point 10 with band 20 allows
    ''' 8 to 12. A band of 100 turns the check off, and a TRIAC error always warns. With zones on,
    ''' the actual current is compared, only on its lower side when DetectOnlyUnderCurrent is set.
    ''' With zones off or in diagnosis, the installed current is compared; other operation modes
    ''' give False.
    ''' </summary>
    Public ReadOnly Property isCurrentWarning() As Boolean
        Get
            If ZoneTyp = eZoneTyp.ztMonitoring Then
                Return False
            End If

            If m_Parent.HeatCurrentAlarmBand = 100 Then Return False

            Dim MaxHeatCurrentDiffByUser As Double
            Dim isCurrentInAlarm As Boolean = False

            MaxHeatCurrentDiffByUser = (m_CurrentSetPoint / 100) * m_Parent.HeatCurrentAlarmBand

            If Me.m_isTRIACError Then
                Return True
            End If


            Select Case Base.SystemState.OperationMode
                Case eOperationMode.RegulationZonesOn
                    If Base.AdvancedSettings.DetectOnlyUnderCurrent Then
                        If (Me.m_CurrentActualValue < Me.m_CurrentSetPoint - MaxHeatCurrentDiffByUser) Then
                            isCurrentInAlarm = True
                        End If
                    Else

                        If (Me.m_CurrentActualValue < Me.m_CurrentSetPoint - MaxHeatCurrentDiffByUser) OrElse (Me.m_CurrentActualValue > Me.m_CurrentSetPoint + MaxHeatCurrentDiffByUser) Then
                            isCurrentInAlarm = True
                        End If
                    End If

                Case eOperationMode.RegulationZonesOff, eOperationMode.DiagnoseStopped, eOperationMode.DiagnoseStarted
                    If (Me.m_CurrentInstalledValue < Me.m_CurrentSetPoint - MaxHeatCurrentDiffByUser) OrElse (Me.m_CurrentInstalledValue > Me.m_CurrentSetPoint + MaxHeatCurrentDiffByUser) Then
                        isCurrentInAlarm = True
                    End If
            End Select
            Return isCurrentInAlarm
        End Get
    End Property


    Public ReadOnly Property isBoostCoolingPending As Boolean
        Get
            Return m_isBoostCoolingPending
        End Get
    End Property

    ''' <summary>
    ''' A boost of 0 means no boost is defined.
    ''' </summary>
    Public ReadOnly Property isBoostDefined As Boolean
        Get
            Return m_TempBoost <> 0
        End Get
    End Property

    ''' <summary>
    ''' Reached 2 degrees below set point plus boost. Without a boost, or for a monitoring zone, it
    ''' counts as reached.
    ''' </summary>
    Public ReadOnly Property isBoostTempReached As Boolean
        Get
            If Me.isBoostDefined And Not (Me.ZoneTyp = eZoneTyp.ztMonitoring) Then
                Return Me.m_TempActualValue >= Me.m_TempSetPoint + Me.m_TempBoost - 2
            Else
                Return True
            End If

        End Get
    End Property
    ''' <summary>
    ''' Narrows isTempWarning to the upward direction. A warning counts when a sensor fault caused
    ''' it or the temperature is above set point plus upper level. With set point 200 and upper
    ''' level 10, a warning at 215 counts and one at 185 does not.
    ''' </summary>
    Public ReadOnly Property isOverTemperature() As Boolean
        'Is IsTempWarning?
        Get
            If (Me.isTempWarning) Then
                ' Is isSensorError?
                If Me.hasSensorError = True Then
                    Return True
                ElseIf Me.TempActualValue > Me.TempSetPoint + TempUpperLevel Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' The downward counterpart: a warning counts when a sensor fault caused it or the temperature
    ''' is below set point minus lower level.
    ''' </summary>
    Public ReadOnly Property isUnderTemperature() As Boolean
        'Is IsTempWarning?
        Get
            If (Me.isTempWarning) Then
                ' Is isSensorError?
                If Me.hasSensorError = True Then
                    Return True
                ElseIf Me.TempActualValue < Me.TempSetPoint - TempLowerLevel Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Monitoring zones warn on a sensor fault or outside set point ± their monitoring bands.
    ''' Regulation zones that follow a leader never warn, and manual ones never warn unless
    ''' IgnoreAdjusterModeOnSensorError is set. Otherwise a sensor fault warns, and the limits then
    ''' depend on the system state. Normal operation uses set point ± levels, with the upper limit
    ''' widened by TempBoost while boost cooling is pending. Boost uses the widened upper limit, and
    ''' reduction uses the reduction temperature ± levels.
    ''' </summary>
    Public ReadOnly Property isTempWarning() As Boolean
        Get
            Dim result As Boolean = False

            If (Me.m_ZoneTyp = eZoneTyp.ztMonitoring) Then
                If Me.hasSensorError = True Then
                    Return True
                End If
                ' With set point 200 and monitoring bands 5 and 5, 206 or 194 warns and 203 does
                ' not.
                Return (Me.TempActualValue > Me.TempSetPoint + TempMonitoringUpper) OrElse (Me.TempActualValue < Me.TempSetPoint - TempMonitoringLower)
            End If

            If Base.IgnoreAdjusterModeOnSensorError Then
                'dont ignore under control zones
                If Me.hasParallelZone = True Then
                    Return False
                End If
            Else
                If Me.hasParallelZone = True OrElse isAdjusterModeManual Then
                    Return False
                End If
            End If

            With Me
                result = .hasSensorError
                If result Then
                    Return True
                End If
                ' Outside boost, more than 30 degrees above the upper limit warns at once, even
                ' during reduction.
                If (Not Base.SystemState.BoostInProcess) AndAlso ((.TempActualValue > (.TempSetPoint + .TempUpperLevel + 30))) Then
                    Return True
                End If

                If (Not Base.SystemState.BoostInProcess) And (Not Base.SystemState.ReductionInProcess) Then
                    If (.isBoostCoolingPending = False) Then
                        ' With set point 200, upper level 10 and boost 20, 215 warns normally. It
                        ' does not warn while boost cooling is pending, because the limit is then
                        ' 230.
                        If (.TempActualValue > .TempSetPoint + .TempUpperLevel) Then
                            result = True
                        End If
                    Else
                        If (.TempActualValue > .TempSetPoint + .TempBoost + .TempUpperLevel) Then
                            result = True
                        End If
                    End If
                    If (.m_TempActualValue < (.TempSetPoint - .TempLowerLevel)) Then
                        result = True
                    End If
                ElseIf Base.SystemState.BoostInProcess Then
                    If (.TempActualValue > .TempSetPoint + .TempBoost + .TempUpperLevel) Then
                        result = True
                    End If
                    If (.m_TempActualValue < (.TempSetPoint - .TempLowerLevel)) Then
                        result = True
                    End If
                Else
                    ' During reduction the band moves to the reduction temperature, so reduction
                    ' 150 with levels of 10 accepts 140 to 160.
                    If (.TempActualValue > .TempReduction + .TempUpperLevel) OrElse (.TempActualValue < .TempReduction - .TempLowerLevel) Then
                        result = True
                    End If
                End If
                Return result
            End With
        End Get
    End Property

    Public ReadOnly Property isWatchDogError() As Boolean
        Get
            Return Me.m_isWatchDogError
        End Get
    End Property

    Public ReadOnly Property isOverTemperaturPermanentError() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property isOverTemperaturError() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property isTRIACError() As Boolean
        Get
            Return Me.m_isTRIACError
        End Get
    End Property

    Public ReadOnly Property SensorState As eSensorState
        Get
            Return Me.m_SensorState
        End Get
    End Property

    Public ReadOnly Property hasSensorError As Boolean
        Get
            Return Me.m_SensorState <> eSensorState.seNoError
        End Get
    End Property

    Public Property TemporaryChangesMade As Boolean
        Get
            Return m_TemporaryChangesMade
        End Get
        Set(value As Boolean)
            m_TemporaryChangesMade = value
        End Set
    End Property

    ''' <summary>
    ''' Checks the zone's own flag first, then any picture location edited since the last save.
    ''' </summary>
    Public ReadOnly Property ChangesMade As Boolean
        Get
            If m_ChangesMade = True Then
                Return True
            Else
                Dim hasChangeMade As Boolean = False

                For i As Integer = 1 To 10
                    If m_PictureLocations(i - 1).ChangesMade Then
                        hasChangeMade = True
                        Exit For
                    End If
                Next
                Return hasChangeMade
            End If
        End Get
    End Property

    ''' <summary>
    ''' Created on first access and kept until ResetDialogTempValues, so a dialog works on one
    ''' buffer across reads.
    ''' </summary>
    Public ReadOnly Property DialogTempValues As ZoneDialogTemp
        Get
            If m_DialogTemp Is Nothing Then
                m_DialogTemp = New ZoneDialogTemp(Me)
            End If
            Return m_DialogTemp
        End Get
    End Property

    ''' <summary>
    ''' Created on first access and kept from then on.
    ''' </summary>
    Public ReadOnly Property Diagnostic As ZoneDiagnostic
        Get
            If m_Diagnostic Is Nothing Then
                m_Diagnostic = New ZoneDiagnostic(Me)
            End If
            Return m_Diagnostic
        End Get
    End Property

    ''' <summary>
    ''' The next DialogTempValues read starts a fresh buffer whose original values are unassigned.
    ''' </summary>
    Public Sub ResetDialogTempValues()
        m_DialogTemp = Nothing
    End Sub

    Public ReadOnly Property Parent As Tool
        Get
            Return m_Parent
        End Get
    End Property

    Public Property isActiv As Boolean
        Get
            Return m_Activ
        End Get
        Set(Value As Boolean)
            m_Activ = Value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' These multiply a current by the mains voltage, so 2 A at 230 V gives 460.
    ''' </summary>
    Public ReadOnly Property WorkSetPoint As Double
        Get
            Return m_CurrentSetPoint * Base.SystemSettings.MainsVoltage
        End Get
    End Property

    Public ReadOnly Property WorkActualValue As Double
        Get
            Return m_CurrentActualValue * Base.SystemSettings.MainsVoltage
        End Get
    End Property

    Public ReadOnly Property WorkInstalledValue As Double
        Get
            Return m_CurrentInstalledValue * Base.SystemSettings.MainsVoltage
        End Get
    End Property

    ''' <summary>
    ''' Mains voltage divided by installed current, for example 230 / 2 = 115. It is 0 when no
    ''' current is installed.
    ''' </summary>
    Public ReadOnly Property OhmicResistor As Double
        Get
            Dim tmpResistance As Double = 0
            If m_CurrentInstalledValue <> 0 Then
                tmpResistance = Base.SystemSettings.MainsVoltage / m_CurrentInstalledValue
            End If
            Return tmpResistance
        End Get
    End Property
    ''' <summary>
    ''' With hardware diagnosis the raw reading is converted: raw 2 gives 44 / (0.2 × 1.414214) - 15
    ''' ≈ 140.6. A raw value below 0.05 or a result above 10000 gives 0, and results are at least
    ''' 0.1. Without hardware diagnosis the resistance from the installed current is used.
    ''' </summary>
    Public ReadOnly Property DiagnosticOhmicResistor As Double
        Get
            If Base.Hardware.SupportsHardwareDiagnostic = Device.eHardwareDiagnosticAvailible.Supported Then
                If (Me.m_DiagnosticRawCurrent < 0.05) Then
                    Return 0
                End If
                If (Not (Me.m_DiagnosticRawCurrent = 0)) Then
                    Dim r As Double = ((44 / ((Me.m_DiagnosticRawCurrent / 10) * 1.414214)) - 15)
                    If r > 10000 Then
                        Return 0
                    Else
                        Return Math.Max(r, 0.1)
                    End If
                End If
                Return 0
            End If
            Return Me.OhmicResistor()
        End Get
    End Property
    ''' <summary>
    ''' Mains voltage divided by the diagnostic resistance, so 230 / 140.6 ≈ 1.64 with the example
    ''' above. It is 0 when the resistance is 0, and without hardware diagnosis the installed
    ''' current is returned.
    ''' </summary>
    Public ReadOnly Property DiagnosticCurrent As Double
        Get
            If Base.Hardware.SupportsHardwareDiagnostic = Device.eHardwareDiagnosticAvailible.Supported Then
                If ((((Me.DiagnosticOhmicResistor = 0))) OrElse (Me.DiagnosticOhmicResistor = 0)) Then
                    Return 0
                End If
                Return ((Base.SystemSettings.MainsVoltage / Me.DiagnosticOhmicResistor()))
            End If
            Return (Me.CurrentInstalledValue())
        End Get
    End Property
    ''' <summary>
    ''' Diagnostic current times mains voltage, or the installed power without hardware diagnosis.
    ''' </summary>
    Public ReadOnly Property DiagnosticWorkActualValue As Double
        Get
            If Base.Hardware.SupportsHardwareDiagnostic = Device.eHardwareDiagnosticAvailible.Supported Then
                If ((((Me.DiagnosticOhmicResistor = 0))) OrElse (Me.DiagnosticOhmicResistor = 0)) Then
                    Return 0
                End If
                Return (Me.DiagnosticCurrent() * Base.SystemSettings.MainsVoltage)
            End If
            Return (Me.WorkInstalledValue())
        End Get
    End Property
    ''' <summary>
    ''' Setting it recalculates the tool's installed power at once, so the tool's total follows each
    ''' zone change.
    ''' </summary>
    Public Property CurrentSetPoint As Double
        Get
            Return m_CurrentSetPoint
        End Get
        Set(Value As Double)
            m_CurrentSetPoint = Value
            m_Parent.CalculateToolPowerInstalled()

            m_ChangesMade = True
        End Set

    End Property



    ''' <summary>
    ''' Each read adds one RateLevelActualSoft sample, and the first read fixes the start time, so
    ''' the first read gives 0 and the result depends on polling. The energy is current set point ×
    ''' mean rate level / 100 × mains voltage × hours / 1000. For example, 2 A, mean 50 and 230 V
    ''' over one hour give 0.23.
    ''' </summary>
    Public ReadOnly Property KilowattHours As Double
        Get
            If m_RateLevelCounter = 0 Then
                m_RateLevelFirstEntryDateTime = Now
            End If

            m_RateLevelCounter += 1
            m_RateLevelSum += Me.RateLevelActualSoft
            Dim hours As Double = DateDiff(DateInterval.Second, m_RateLevelFirstEntryDateTime, Now) / 3600

            Return Me.CurrentSetPoint * (m_RateLevelSum / m_RateLevelCounter / 100) * Base.SystemSettings.MainsVoltage * hours / 1000

        End Get

    End Property

    Public ReadOnly Property CurrentActualValue As Double
        Get
            Return m_CurrentActualValue
        End Get
    End Property

    Public ReadOnly Property CurrentInstalledValue As Double
        Get
            Return m_CurrentInstalledValue
        End Get
    End Property

    ''' <summary>
    ''' The setters record the previous value as the last reported one, so the matching
    ''' CANBusParameter_*_Changed reports the new value once.
    ''' </summary>
    Public Property Parameter_P As Double
        Get
            Return m_PID.Parameter_P
        End Get
        Set(value As Double)
            m_Parameter_P_OldValue = m_PID.Parameter_P
            m_PID.Parameter_P = value
            m_ChangesMade = True
        End Set
    End Property

    Public Property Parameter_I As Double
        Get
            Return m_PID.Parameter_I
        End Get
        Set(value As Double)
            m_Parameter_I_OldValue = m_PID.Parameter_I
            m_PID.Parameter_I = value
            m_ChangesMade = True
        End Set
    End Property

    Public Property Parameter_D As Double
        Get
            Return m_PID.Parameter_D
        End Get
        Set(value As Double)
            m_Parameter_D_OldValue = m_PID.Parameter_D
            m_PID.Parameter_D = value
            m_ChangesMade = True
        End Set
    End Property
    ''' <summary>
    ''' Adds the offset only when the advanced setting is defined and turned on. The TempSetPoint
    ''' setter subtracts it in the same case, so display and storage stay in step.
    ''' </summary>
    Public ReadOnly Property TempSetPointDisplay As Double
        Get
            If Base.AdvancedSettings.IsDefinedOffsetForSetPoint Then
                If Base.AdvancedSettings.OffsetForSetPoint Then
                    Return Base.GetDisplayTemp(m_TempSetPoint + m_TempOffSet)
                End If
            End If
            Return Base.GetDisplayTemp(m_TempSetPoint)
        End Get
    End Property

    ''' <summary>
    ''' Sets the set point without marking changes or touching the over-temperature flag. It also
    ''' pulls the synchronisation step down when the step now lies above the set point.
    ''' </summary>
    Public Sub InterfaceTempSetPoint(Value As Double)
        m_TempSetPoint = Value

        If m_TempSetPoint < m_TempSynchronisationStep Then
            m_TempSynchronisationStep = m_TempSetPoint
        End If
    End Sub

    ''' <summary>
    ''' The last set point assigned with isTemporär False.
    ''' </summary>
    Public ReadOnly Property TemporaryTempSetPoint As Double
        Get
            Return m_TemporaryTempSetPoint
        End Get
    End Property

    ''' <summary>
    ''' The setter first removes the offset from a displayed value when that is enabled, so offset 5
    ''' turns 205 into 200. A non-temporary assignment marks the zone changed and becomes the new
    ''' TemporaryTempSetPoint. A temporary one only raises TemporaryChangesMade.
    ''' </summary>
    Public Property TempSetPoint(Optional isTemporär As Boolean = False) As Double
        Get
            Return m_TempSetPoint
        End Get
        Set(Value As Double)
            If Base.AdvancedSettings.IsDefinedOffsetForSetPoint Then
                If Base.AdvancedSettings.OffsetForSetPoint Then
                    Value -= m_TempOffSet
                End If
            End If

            ' Lowering the set point records the old one, and the record is dropped once a new
            ' value exceeds it. For example, going from 220 to 200 records 220; then 210 keeps it
            ' and 230 clears it.
            If m_OverTempFlagValue <> -1 Then
                If Not (m_OverTempFlagValue >= Value) Then
                    m_OverTempFlagValue = -1
                End If
            ElseIf Value < m_TempSetPoint Then
                m_OverTempFlagValue = m_TempSetPoint
            End If

            InterfaceTempSetPoint(Value)
            If isTemporär = False Then
                m_ChangesMade = True
                m_TemporaryTempSetPoint = Value
            Else
                m_TemporaryChangesMade = True
            End If
        End Set


    End Property

    ''' <summary>
    ''' Turning manual mode on also detaches the zone from its leader, so it runs on its own manual
    ''' level.
    ''' </summary>
    Public Property isAdjusterModeManual As Boolean
        Get
            Return m_AdjusterModeManual
        End Get
        Set(Value As Boolean)
            m_AdjusterModeManual = Value
            If m_AdjusterModeManual Then
                m_ParallelZone = m_No
            End If
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Closed loop means neither following a leader nor manual. Any assignment, whatever its value,
    ''' unlinks the zone and turns manual off; 0 is out of range and falls back to the zone's own
    ''' number.
    ''' </summary>
    Public Property ClosedLoopMode As Boolean
        Get
            Return Not (Me.hasParallelZone OrElse Me.isAdjusterModeManual)
        End Get
        Set(value As Boolean)
            Me.ParallelZoneNo = 0
            Me.isAdjusterModeManual = False
        End Set
    End Property

    ''' <summary>
    ''' The zone runs open-loop when it follows a leader, when its sensor is faulty and the error
    ''' level is in use, or when it is manual.
    ''' </summary>
    Public ReadOnly Property isAdjusterModeSummary As Boolean
        Get
            If Me.hasParallelZone = True Then
                Return True
            End If

            If Me.SensorState <> eSensorState.seNoError Then
                Return True
            End If
            Return Me.m_AdjusterModeManual
        End Get
    End Property

    Public ReadOnly Property RateLevelEffectiv As Integer
        Get
            Return CalculateRateLevelEffectiv()
        End Get
    End Property

    ''' <summary>
    ''' Chooses the rate level to send. It is the diagnostic step level while this zone is under
    ''' test. A following zone gets its leader's manual level, its leader's error level, or its
    ''' leader's actual level scaled by ParallelZoneRateLevelDelta. Otherwise the zone's own manual
    ''' or error level is used, and a closed-loop zone with a healthy sensor gets 0. Any exception
    ''' is thrown again with the step reached and the diagnosis indices.
    ''' </summary>
    Private Function CalculateRateLevelEffectiv() As Integer
        Dim step_err As Integer = 1
        Try

            step_err = 1
            With Base.SystemState
                If ((.OperationMode = eOperationMode.DiagnoseStarted) AndAlso (.SystemDiagMode = eSystemDiagMode.DiagnoseInProccess)) AndAlso (.DiagZonesSortedByCurrent(.DiagZoneIdx).No = Me.No) Then
                    Return Me.Diagnostic.StepRateLevel
                End If
            End With
            step_err = 2
            If Me.hasParallelZone Then
                With Me.ParallelZone
                    If .isAdjusterModeManual Then
                        Return .RateLevelManual
                    End If
                    If .SensorState <> eSensorState.seNoError Then
                        Return .RateLevelError
                    End If
                    If Me.ParallelZoneRateLevelDelta <> 0 Then
                        ' The delta is a percentage of the leader's level: leader 60 with delta 10
                        ' gives 66, and delta -20 gives 48.
                        Return (.RateLevelActual + ((.RateLevelActual / 100) * Me.ParallelZoneRateLevelDelta))
                    End If
                    Return .RateLevelActual
                End With
            End If
            If Me.isAdjusterModeManual Then
                Return Me.m_RateLevelManual
            End If
            If Me.SensorState <> eSensorState.seNoError Then
                Return Me.m_RateLevelError
            End If

        Catch ex As Exception
            Dim tmpMessage As String = "CalculateRateLevelEffectiv" & vbCrLf & "DebugStep=" & step_err.ToString & vbCrLf
            tmpMessage &= "DiagZoneIdx=" & Base.SystemState.DiagZoneIdx.ToString & vbCrLf & "DiagZonesSortedByCurrent.count=" & Base.SystemState.DiagZonesSortedByCurrent.Count.ToString & vbCrLf
            tmpMessage &= "StepRateLevel=" & Me.Diagnostic.StepRateLevel.ToString
            Throw New Exception(tmpMessage, ex)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Mean of the last 60 or fewer bus rate levels, rounded to Integer. It is 0 before any update
    ''' and after stopping.
    ''' </summary>
    Public ReadOnly Property RateLevelActualSoft As Integer
        Get
            Dim Result As Integer = 0
            If (m_RateLevelMemory IsNot Nothing) AndAlso (m_RateLevelMemory.Count > 0) Then
                Result = (m_RateLevelAvg / m_RateLevelMemory.Count)
            End If
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Averages the rate level over 120 stored entries, indices 5 to 124, which skips the 5 newest.
    ''' It returns 0 unless the zone is active, zones are on, and the run mode is at least 130 s
    ''' old. Every one of those entries must also hold a finite temperature within the lower and
    ''' upper levels around the set point, and a finite rate level. For example, levels summing to
    ''' 6000 give 50.
    ''' </summary>
    Public ReadOnly Property RateLevelErrorAverage As Integer
        Get
            If Me.isActiv = False Then
                Return 0
            End If
            If Base.SystemState.OperationMode <> eOperationMode.RegulationZonesOn Then
                Return 0
            End If

            If Me.RunModeDuration < 60 * 2 + 10 Then
                Return 0
            End If

            Dim PowerCount As Integer = 0
            Dim TempActual As Double
            Dim TempUpLevel As Double = Me.TempUpperLevel
            Dim PowerAct As Double
            Dim TempSek As Double

            For TempSek = 5 To 60 * 2 + 5 - 1

                TempActual = Me.GetLongTermStorageValue(eLongTermEntryTyp.TempActual, TempSek)
                If Double.IsInfinity(TempActual) Or Double.IsNaN(TempActual) Then
                    Return 0
                End If

                If TempActual < Me.TempSetPoint - Me.TempLowerLevel Then
                    Return 0
                End If

                If TempActual > Me.TempSetPoint + TempUpLevel Then
                    Return 0
                End If

                PowerAct = Me.GetLongTermStorageValue(eLongTermEntryTyp.RateLevelActual, TempSek)
                If Double.IsInfinity(PowerAct) Or Double.IsNaN(PowerAct) Then
                    Return 0
                End If
                PowerCount += PowerAct
            Next TempSek
            ' The division gives a Double, which is rounded back into the Integer.
            PowerCount = PowerCount / (60 * 2)
            Return PowerCount
        End Get
    End Property

    Public ReadOnly Property RateLevelActual As Integer
        Get
            Return m_RateLevelActual
        End Get
    End Property

    Public Property RateLevelError As Integer
        Get
            Return m_RateLevelError
        End Get
        Set(Value As Integer)
            m_RateLevelError = Value
        End Set
    End Property

    ''' <summary>
    ''' Keeps the previous value so CANBusRateLevelManualChanged sees the change.
    ''' </summary>
    Public Property RateLevelManual As Integer
        Get
            Return m_RateLevelManual
        End Get
        Set(Value As Integer)
            m_RateLevelManual_OldValue = m_RateLevelManual
            m_RateLevelManual = Value
            m_ChangesMade = True
        End Set
    End Property

    Public ReadOnly Property TempReductionDisplay As Double
        Get
            Return Base.GetDisplayTemp(m_TempReduction)
        End Get
    End Property

    Public Property TempReduction As Double
        Get
            Return m_TempReduction
        End Get
        Set(Value As Double)
            m_TempReduction = Value
            m_ChangesMade = True
        End Set
    End Property

    Public ReadOnly Property TempBoostDisplay As Double
        Get
            Return Base.GetDisplayTempDiffOnly(m_TempBoost)
        End Get
    End Property

    Public Property TempBoost As Double
        Get
            Return m_TempBoost
        End Get
        Set(Value As Double)
            m_TempBoost = Value
            m_ChangesMade = True
        End Set
    End Property

    Public ReadOnly Property TempOffsetDisplay As Double
        Get
            Return Base.GetDisplayTempDiffOnly(Me.m_TempOffSet)
        End Get
    End Property

    Public Property TempMonitoringUpper As Double
        Get
            Return m_TempMonitoringUpper
        End Get
        Set(value As Double)
            m_TempMonitoringUpper = value
            m_ChangesMade = True
        End Set
    End Property

    Public Property TempMonitoringLower As Double
        Get
            Return m_TempMonitoringLower
        End Get
        Set(value As Double)
            m_TempMonitoringLower = value
            m_ChangesMade = True
        End Set
    End Property


    Public ReadOnly Property TempMonitoringUpperDisplay As Double
        Get
            Return Base.GetDisplayTempDiffOnly(m_TempMonitoringUpper)
        End Get
    End Property

    Public ReadOnly Property TempMonitoringLowerDisplay As Double
        Get
            Return Base.GetDisplayTempDiffOnly(Me.m_TempMonitoringLower)
        End Get
    End Property


    Public Property TempOffset As Double
        Get
            Return m_TempOffSet
        End Get
        Set(Value As Double)
            m_TempOffSet = Value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' A zone that refers to itself runs on its own.
    ''' </summary>
    Public ReadOnly Property hasParallelZone As Boolean
        Get
            Return Me.ParallelZoneNo <> Me.No
        End Get
    End Property

    ''' <summary>
    ''' The zones of the same tool that follow this one.
    ''' </summary>
    Public ReadOnly Property ParallelZones As Zones
        Get
            Dim Result As New Zones
            For Each tmpZone As Zone In Me.m_Parent.Zones
                If tmpZone.hasParallelZone AndAlso (tmpZone.ParallelZoneNo = Me.No) Then
                    Result.Add(tmpZone)
                End If
            Next
            Return Result
        End Get
    End Property

    Public ReadOnly Property hasParallelZoneReferences As Boolean
        Get
            For Each tmpZone As Zone In Me.m_Parent.Zones
                If tmpZone.hasParallelZone AndAlso (tmpZone.ParallelZoneNo = Me.No) Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Looks the leader up at position ParallelZoneNo - 1 in the tool's zone list.
    ''' </summary>
    Public ReadOnly Property ParallelZone As Zone
        Get
            Return Parent.Zones(ParallelZoneNo - 1)
        End Get
    End Property

    Public Property ParallelZoneRateLevelDelta As Integer
        Get
            Return m_ParallelZoneRateLevelDelta
        End Get
        Set(Value As Integer)
            m_ParallelZoneRateLevelDelta = Value
            m_ChangesMade = True
        End Set
    End Property


    ''' <summary>
    ''' Out-of-range numbers, including 0, fall back to the zone's own number both on read and on
    ''' write. Linking to another zone ends manual mode, and unlinking clears the rate-level delta.
    ''' The OPC UA buffer gets 0 for a self-link and the leader's number otherwise.
    ''' </summary>
    Public Property ParallelZoneNo As Integer
        Get
            If (m_ParallelZone < 1) Or (m_ParallelZone > Me.m_Parent.Zones.Count) Then
                m_ParallelZone = m_No
            End If
            Return m_ParallelZone
        End Get
        Set(Value As Integer)
            If (Value < 1) Or (Value > Me.m_Parent.Zones.Count) Then
                m_ParallelZone = m_No
            Else
                m_ParallelZone = Value
            End If
            If Me.hasParallelZone = True Then
                Me.m_AdjusterModeManual = False
            Else
                m_ParallelZoneRateLevelDelta = 0
            End If
            m_ChangesMade = True
            m_parallelZoneNoOpcBuffer = IIf(m_ParallelZone = m_No, 0, m_ParallelZone)
        End Set
    End Property

    ''' <summary>
    ''' Compares the newest and oldest of the five samples: 200.0 to 200.7 is Up, 200.0 to 199.4 is
    ''' Down, and anything within 0.5 is Equal. Fewer than five samples always give Equal.
    ''' </summary>
    Public ReadOnly Property TempTendency As eTempTendecy
        Get
            If m_LastTempActualValues IsNot Nothing Then
                If m_LastTempActualValues.Count = 5 Then
                    If m_LastTempActualValues(m_LastTempActualValues.Count - 1) > m_LastTempActualValues(0) + 0.5 Then
                        Return eTempTendecy.Up
                    ElseIf m_LastTempActualValues(m_LastTempActualValues.Count - 1) < m_LastTempActualValues(0) - 0.5 Then
                        Return eTempTendecy.Down
                    End If
                End If
            End If
            Return eTempTendecy.Equal
        End Get
    End Property

    ''' <summary>
    ''' Mean of the window, or 0 when no sample has arrived.
    ''' </summary>
    Private Function GetLastTempAverage() As Double
        Dim Sum As Double = 0
        If m_LastTempActualValues IsNot Nothing Then
            For i As Integer = 0 To m_LastTempActualValues.Count - 1
                Sum += m_LastTempActualValues(i)
            Next
            Sum /= m_LastTempActualValues.Count
        End If
        Return Sum

    End Function

    ''' <summary>
    ''' Compares the current temperature with the snapshot from SaveDiagCompareTempValue, which has
    ''' to be taken first. The threshold is 0.5, or 1 on PCCV1 controllers, so a snapshot of 100
    ''' with threshold 1 gives Up at 101.5.
    ''' </summary>
    Public ReadOnly Property DiagTempTendency As eTempTendecy
        Get
            Dim TresholdValue As Double = 0.5

            If clsMain.ControllerType = Device.eControllerType.PCCV1 Then

                TresholdValue = 1
            End If

            If m_TempActualValue > (m_TempCompareValue + TresholdValue) Then
                Return eTempTendecy.Up
            ElseIf m_TempActualValue < (m_TempCompareValue - TresholdValue) Then
                Return eTempTendecy.Down
            End If
            Return eTempTendecy.Equal
        End Get
    End Property

    ''' <summary>
    ''' Takes the snapshot that DiagTempTendency compares against.
    ''' </summary>
    Public Sub SaveDiagCompareTempValue()
        m_TempCompareValue = m_TempActualValue
    End Sub

    Public ReadOnly Property TempActualValue As Double
        Get
            Return m_TempActualValue
        End Get
    End Property

    ''' <summary>
    ''' A following zone answers for its leader. Only the lower side is checked: at or above set
    ''' point minus 2, so with set point 200 both 198 and 260 count. A faulty sensor gives False.
    ''' </summary>
    Public ReadOnly Property isActualTempInTwoDegreeRange As Boolean
        Get
            If Me.hasParallelZone Then
                Return Me.ParallelZone.isActualTempInTwoDegreeRange
            Else
                If Not Me.hasSensorError Then
                    Return m_TempActualValue >= Me.m_TempSetPoint - 2
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Adds the offset to the measured value before converting it for display.
    ''' </summary>
    Public ReadOnly Property TempActualValueDisplay As Double
        Get
            Return Base.GetDisplayTemp(m_TempActualValue + m_TempOffSet)
        End Get
    End Property

    Public ReadOnly Property No As Integer
        Get
            Return m_No
        End Get
    End Property

    Public ReadOnly Property DisplayNo As Integer
        Get
            Return Base.SystemSettings.GetDisplayZoneNo(m_No)
        End Get
    End Property

    ''' <summary>
    ''' Hardware index counted from 0, used for the connector list.
    ''' </summary>
    Public ReadOnly Property ZoneIndex As Integer
        Get
            Return m_HWNo - 1
        End Get
    End Property

    ''' <summary>
    ''' Monitoring zones count as ungrouped even when a key is stored.
    ''' </summary>
    Public ReadOnly Property hasGroup As Boolean
        Get
            Return (Not (m_GroupKey = "")) And (Me.ZoneTyp = eZoneTyp.ztRegulation)
        End Get
    End Property

    ''' <summary>
    ''' Looked up on the tool by the stored key on every read.
    ''' </summary>
    Public ReadOnly Property Group As Group
        Get
            Return m_Parent.GetGroupByKey(m_GroupKey)
        End Get
    End Property

    ''' <summary>
    ''' Maps the group letter to a number from its character code: "A" gives 1 and "H" gives 8.
    ''' Letters after "I" are shifted down by one, so "J" gives 9 and "K" gives 10. Only the first
    ''' character counts, and ungrouped zones give 0.
    ''' </summary>
    Public ReadOnly Property ModbusTCPGroupID As Integer
        Get
            If Not Me.hasGroup Then
                Return 0
            End If

            If Asc(Me.GroupKey) > Asc("I") Then
                Return (Asc(Me.GroupKey) - 64) - 1
            Else
                Return Asc(Me.GroupKey) - 64

            End If
        End Get
    End Property

    Public Property GroupKey As String
        Get
            Return m_GroupKey
        End Get
        Set(Value As String)
            m_GroupKey = Value
            m_ChangesMade = True
        End Set
    End Property

    Public ReadOnly Property GroupDisplayText As String
        Get
            If Me.m_ZoneTyp = eZoneTyp.ztMonitoring Then
                Return "M"
            Else
                Return m_GroupKey
            End If
        End Get
    End Property

    ''' <summary>
    ''' Any type change marks the zone changed. Only the switch to monitoring touches the links, and
    ''' it first unlinks this zone from its own leader.
    ''' </summary>
    Public Property ZoneTyp As eZoneTyp
        Get
            Return m_ZoneTyp
        End Get
        Set(Value As eZoneTyp)
            m_ZoneTyp = Value
            If Value = eZoneTyp.ztMonitoring Then
                If Me.ParallelZoneNo <> Me.No Then
                    Me.ParallelZoneNo = Me.No
                End If
                ' Becoming a monitoring zone unlinks this zone and every zone following it.
                For Each tmpZone As Zone In Me.m_Parent.Zones
                    ' Each zone that names this one as leader is set back to its own number, so it
                    ' runs on its own from then on.
                    If tmpZone.hasParallelZone AndAlso (tmpZone.ParallelZoneNo = Me.No) Then
                        tmpZone.ParallelZoneNo = tmpZone.No
                    End If
                Next

            End If
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Falls back to "Zone " plus the display number when no name is set.
    ''' </summary>
    Public ReadOnly Property Caption As String
        Get
            If m_Name = "" Then
                Return "Zone " & Me.DisplayNo.ToString
            Else
                Return m_Name
            End If
        End Get
    End Property

    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(Value As String)
            m_Name = Value
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Setting it from OPC UA also marks the flag as remotely defined. Nothing in Zone resets that
    ''' mark.
    ''' </summary>
    Public Property hasAdaptionRequestFlag(Optional SourceOPCUA As Boolean = False) As Boolean
        Get
            Return Me.m_hasAdaptionRequest
        End Get
        Set(Value As Boolean)
            m_hasAdaptionRequest = Value
            m_ChangesMade = True
            If SourceOPCUA Then
                m_isAdaRemoteDefinied = True
            End If
        End Set
    End Property

    Public ReadOnly Property isAdaFlagRemoteDefinied As Boolean
        Get
            Return CBool(Me.m_isAdaRemoteDefinied)
        End Get
    End Property

    ''' <summary>
    ''' Adaption is needed when requested, or when not yet done and the tool adapts automatically.
    ''' It is possible only with a healthy sensor, a set point of at least 100 and a regulation
    ''' zone, so a set point of 90 never qualifies.
    ''' </summary>
    Public ReadOnly Property isAdaptionNecessaryANDPossible As Boolean

        Get
            Return (Me.hasAdaptionRequestFlag OrElse ((Not Me.isAdaptionDone AndAlso Me.Parent.AutoAdaption))) AndAlso (Not Me.hasSensorError AndAlso (Me.TempSetPoint >= 100 AndAlso (Not (Me.ZoneTyp = eZoneTyp.ztMonitoring))))
        End Get
    End Property

    ''' <summary>
    ''' Finishing adaption clears the request and marks each follower as done too. It does so
    ''' through the same setter, so the followers' own followers are reached as well.
    ''' </summary>
    Public Property isAdaptionDone As Boolean
        Get
            Return m_PID.IsAdaptionDone

        End Get
        Set(Value As Boolean)
            m_PID.IsAdaptionDone = Value
            If Value Then
                m_hasAdaptionRequest = False
                If Me.hasParallelZoneReferences Then
                    For Each tmpZone As Zone In Me.ParallelZones
                        tmpZone.isAdaptionDone = True
                    Next
                End If
            End If
            m_ChangesMade = True
        End Set
    End Property

    ''' <summary>
    ''' Monitoring zones give 0, followers take their leader's value, and diagnosis modes give 0.
    ''' With zones on, the first match wins: own adaption (set point), reduction, another zone
    ''' adapting (half), startup (TempStartup), heat-up by type, then boost (set point plus boost,
    ''' which also starts boost cooling). If no case applies, including with zones off, the set
    ''' point itself is used. The result is clamped to 0 up to set point plus boost.
    ''' </summary>
    Public ReadOnly Property TempSetPointStartup As Double
        Get
            If Me.ZoneTyp = eZoneTyp.ztMonitoring Then
                Return 0
            End If
            If Me.hasParallelZone = True Then
                Return Me.ParallelZone.TempSetPointStartup
            End If

            If Base.SystemState.OperationMode = eOperationMode.DiagnoseStarted OrElse Base.SystemState.OperationMode = eOperationMode.DiagnoseStopped Then
                Return 0
            End If

            Dim Result As Double = m_TempSetPoint
            If Base.SystemState.OperationMode = eOperationMode.RegulationZonesOn Then

                If Me.isAdaptionInProcess Then
                    Result = m_TempSetPoint
                ElseIf Base.SystemState.ReductionInProcess = True Then
                    Result = m_TempReduction
                ElseIf Me.Parent.isAdaptionInProcess AndAlso Not Me.isAdaptionInProcess Then
                    ' Another zone of the tool adapting halves this zone's target, so 200 becomes
                    ' 100.
                    Result = Me.TempSetPoint * 0.5
                ElseIf Base.SystemState.isStartupInProcess OrElse Base.SystemState.SystemRegulationMode = eSystemRegulationMode.AdaptionFinishedOrNotNecessaryOrInitHeatUp OrElse Base.SystemState.SystemRegulationMode = eSystemRegulationMode.StartupFinishedOrDisabled Then
                    Result = TempStartup
                ElseIf Base.SystemState.isHeatupInProcess Then
                    Select Case Me.Parent.HeatupType
                        Case Tool.eHeatupType.Standard
                            Result = Me.TempSetPoint
                        Case Tool.eHeatupType.ZoneSynchronisation
                            Result = Me.TempSynchronisationStep
                        Case Tool.eHeatupType.GroupHeatupForward
                            If Me.hasGroup AndAlso Me.Group.isHeatupForwardLevelDefined AndAlso Me.Group.HeatupForwardLevel <= Me.Parent.ActualHeatupForwardLevel Then
                                Result = Me.TempSetPoint
                            Else
                                Result = 0
                            End If

                    End Select
                ElseIf Base.SystemState.BoostInProcess OrElse Base.SystemState.BoostState = eBoostState.asWaitForBoostSetPoint Then
                    Result = m_TempSetPoint + m_TempBoost
                    m_isBoostCoolingPending = True
                    m_BoostRecentlyActive = True
                    m_LastBoostCoolingTime = Now
                End If
            End If
            If Result < 0 Then
                Result = 0
            End If
            ' Final clamp: the result stays between 0 and set point plus boost.
            If Result > m_TempSetPoint + m_TempBoost Then
                Result = m_TempSetPoint + m_TempBoost
            End If
            Return Result
        End Get
    End Property


    Private Function CalculateTempSetPointEffectiv() As Double

        Return Me.CalculateTempSetPointEffectiv_V2

    End Function


    ''' <summary>
    ''' The reference temperature chosen by the tool's heat-up mode. Any other mode gives 0, the
    ''' default of a Function that ends without Return.
    ''' </summary>
    Public ReadOnly Property HeatupReferenceTemp As Double
        Get
            Select Case Me.Parent.HeatUpMode
                Case eHeatUpMode.hmNormalSetPoint
                    Return Me.TempSetPoint
                Case eHeatUpMode.hmReduction
                    Return Me.TempReduction
                Case eHeatUpMode.hmStartup
                    Return Me.TempStartup

            End Select
        End Get
    End Property

    ''' <summary>
    ''' The effective set point sent to the controller. Monitoring zones, diagnosis and zones off
    ''' give 0. With zones on, a follower takes its leader's value, and otherwise the first matching
    ''' state wins: own adaption, reduction, another zone adapting (half), startup, switching on
    ''' (0), heat-up by type, boost. If none applies the set point itself is used, clamped to 0 up
    ''' to set point plus boost.
    ''' </summary>
    Private Function CalculateTempSetPointEffectiv_V2() As Double


        If Me.ZoneTyp = eZoneTyp.ztMonitoring Then
            Return 0
        End If
        Dim Result As Double = m_TempSetPoint

        Select Case Base.SystemState.OperationMode
            Case eOperationMode.DiagnoseStarted, eOperationMode.DiagnoseStopped
                Return 0

            Case eOperationMode.RegulationZonesOff
                Return 0

            Case eOperationMode.RegulationZonesOn
                If Me.hasParallelZone Then
                    Return Me.ParallelZone.TempSetPointEffectiv
                End If

                If Base.SystemState.OperationMode = eOperationMode.RegulationZonesOn Then
                    If Me.isAdaptionInProcess Then
                        Result = m_TempSetPoint
                    ElseIf Base.SystemState.ReductionInProcess = True Then
                        Result = m_TempReduction
                    ElseIf Me.Parent.isAdaptionInProcess AndAlso Not Me.isAdaptionInProcess Then
                        Result = Me.TempSetPoint * 0.5
                    ElseIf Base.SystemState.isStartupInProcess OrElse Base.SystemState.SystemRegulationMode = eSystemRegulationMode.AdaptionFinishedOrNotNecessaryOrInitHeatUp OrElse Base.SystemState.SystemRegulationMode = eSystemRegulationMode.StartupFinishedOrDisabled Then
                        Result = TempStartup
                    ElseIf Base.SystemState.SystemRegulationMode = eSystemRegulationMode.ZonesSwitchedOn Or Base.SystemState.SystemRegulationMode = eSystemRegulationMode.StartupFinishedOrDisabled Or Base.SystemState.SystemRegulationMode = eSystemRegulationMode.InitStartupProcess Then
                        Result = 0
                    ElseIf Base.SystemState.isHeatupInProcess Then
                        Select Case Me.Parent.HeatupType
                            Case Tool.eHeatupType.Standard
                                Result = Me.HeatupReferenceTemp()

                            Case Tool.eHeatupType.ZoneSynchronisation
                                If Me.Parent.HeatUpFinished Then
                                    Result = Me.HeatupReferenceTemp()
                                Else
                                    ' With the actual temperature at 137.4, a step of 120 gives
                                    ' 135 (the actual value rounded down to a multiple of 5), and
                                    ' a step of 150 gives 150.
                                    If Me.TempSynchronisationStep > Me.TempActualValue Then
                                        Result = Me.TempSynchronisationStep
                                    Else
                                        'steps of 5
                                        Result = Me.TempActualValue - (Me.TempActualValue Mod 5)
                                    End If
                                End If
                            ' Groups whose forward level the tool has reached go to the reference
                            ' temperature, and so does any zone once heat-up has finished. The
                            ' others hold the synchronisation step, capped at the set point.
                            Case Tool.eHeatupType.GroupHeatupForward
                                If Me.hasGroup AndAlso Me.Group.isHeatupForwardLevelDefined AndAlso Me.Group.HeatupForwardLevel <= Me.Parent.ActualHeatupForwardLevel Then
                                    Result = Me.HeatupReferenceTemp
                                ElseIf Me.Parent.HeatUpFinished Then
                                    Result = Me.HeatupReferenceTemp
                                ElseIf Me.TempSynchronisationStep < Me.TempSetPoint Then
                                    Result = Me.TempSynchronisationStep
                                Else
                                    Result = Me.TempSetPoint
                                End If
                        End Select
                    ElseIf Base.SystemState.BoostInProcess OrElse Base.SystemState.BoostState = eBoostState.asWaitForBoostSetPoint Then
                        ' Boost adds TempBoost and starts boost cooling. After boost, the warning
                        ' limit stays widened until the temperature is back within set point plus
                        ' upper level.
                        Result = m_TempSetPoint + m_TempBoost
                        m_isBoostCoolingPending = True
                        m_BoostRecentlyActive = True

                        m_LastBoostCoolingTime = Now
                    End If
                End If
        End Select

        If Result < 0 Then
            Result = 0
        End If
        If Result > m_TempSetPoint + m_TempBoost Then
            Result = m_TempSetPoint + m_TempBoost
        End If
        Return Result
    End Function


    Public ReadOnly Property TempSetPointEffectiv As Double
        Get
            Return CalculateTempSetPointEffectiv()
        End Get
    End Property

    Public ReadOnly Property TempSetPointEffectivDisplay As Double
        Get
            Return Base.GetDisplayTemp(CalculateTempSetPointEffectiv())
        End Get
    End Property

    ''' <summary>
    ''' More than three counts, that is from the fourth on, mark an internal error until the counter
    ''' is reset.
    ''' </summary>
    Public ReadOnly Property isInternalError As Boolean
        Get
            Return Me.m_InternalErrorCounter > 3
        End Get
    End Property

    Public Sub CountInternalError()
        Me.m_InternalErrorCounter += 1
    End Sub

    Public Sub ResetInternalErrorCounter()
        Me.m_InternalErrorCounter = 0
    End Sub

    ''' <summary>
    ''' SecondIdx 0 is the newest entry and higher indices are older, out of 3600 entries in all.
    ''' Any other type returns 0.
    ''' </summary>
    Public Function GetLongTermStorageValue(ValueTyp As eLongTermEntryTyp, SecondIdx As Integer) As Double
        Select Case ValueTyp
            Case eLongTermEntryTyp.RateLevelActual
                Return m_RateLevelValues(CalculateLongTermStorageIndex(SecondIdx))

            Case eLongTermEntryTyp.TempActual
                Return m_TempValues(CalculateLongTermStorageIndex(SecondIdx))

            Case eLongTermEntryTyp.TempSetPoint
                Return m_TempSetPointValues(CalculateLongTermStorageIndex(SecondIdx))

        End Select
    End Function


    ''' <summary>
    ''' True when the effective set point differs from the value last sent through
    ''' CANTempSetPointEffectiv, and also on every fifth unchanged poll, so an unchanged value is
    ''' still sent again from time to time. Each True resets the poll counter.
    ''' </summary>
    Public ReadOnly Property CANBusTempSetPointEffectivChanged As Boolean
        Get
            If m_TempSetPointEffectiv_OldValue <> CalculateTempSetPointEffectiv() Then
                Me.m_TempSetPointReNewTime = 0
                Return True
            Else
                Me.m_TempSetPointReNewTime += 1
                If (Me.m_TempSetPointReNewTime >= 5) Then
                    Me.m_TempSetPointReNewTime = 0
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Has no side effect; CANRateLevelEffectiv records the value that was sent.
    ''' </summary>
    Public ReadOnly Property CANBusRateLevelEffectivChanged As Boolean
        Get
            Return m_RateLevelEffectiv_OldValue <> CalculateRateLevelEffectiv()
        End Get
    End Property

    Public ReadOnly Property CANBusRateLevelManualChanged As Boolean
        Get
            Return m_RateLevelManual <> m_RateLevelManual_OldValue
        End Get
    End Property

    ''' <summary>
    ''' Reading reports a pending change and marks it as reported, so only the first read after a
    ''' change is True.
    ''' </summary>
    Public ReadOnly Property CANBusParameter_P_Changed As Boolean
        Get
            CANBusParameter_P_Changed = Parameter_P <> m_Parameter_P_OldValue
            m_Parameter_P_OldValue = Parameter_P
        End Get

    End Property

    Public ReadOnly Property CANBusParameter_I_Changed As Boolean
        Get
            CANBusParameter_I_Changed = Parameter_I <> m_Parameter_I_OldValue
            m_Parameter_I_OldValue = Parameter_I
        End Get
    End Property

    Public ReadOnly Property CANBusParameter_D_Changed As Boolean
        Get
            CANBusParameter_D_Changed = Parameter_D <> m_Parameter_D_OldValue
            m_Parameter_D_OldValue = Parameter_D
        End Get
    End Property

    ''' <summary>
    ''' Follows the same read-once rule. RateLevelBorder is evaluated twice, and each evaluation
    ''' refreshes the cached border.
    ''' </summary>
    Public ReadOnly Property CANBusRateLevelBorderChanged As Boolean
        Get
            CANBusRateLevelBorderChanged = Me.RateLevelBorder <> m_RateLevelBorder_old
            m_RateLevelBorder_old = Me.RateLevelBorder
        End Get
    End Property

    ''' <summary>
    ''' Takes P from the bus without reporting it back as a change, marks the zone for saving, and
    ''' passes the value on to every follower.
    ''' </summary>
    Public Sub CANUpdateParameter_P(Value As Double)
        Me.Parameter_P = Value
        m_Parameter_P_OldValue = Value
        m_ChangesMade = True
        If Me.hasParallelZoneReferences Then
            For Each tmpZone As Zone In Me.ParallelZones
                tmpZone.Parameter_P = Value
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same as CANUpdateParameter_P but for I; the value arrives as Integer.
    ''' </summary>
    Public Sub CANUpdateParameter_I(Value As Integer)
        Me.Parameter_I = Value
        m_Parameter_I_OldValue = Value
        m_ChangesMade = True
        If Me.hasParallelZoneReferences Then
            For Each tmpZone As Zone In Me.ParallelZones
                tmpZone.Parameter_I = Value
            Next
        End If
    End Sub

    Public Sub CANUpdateIsSensorBreakError(Value As Boolean)
        m_isSensorBreakError = Value
    End Sub

    Public Sub CANUpdateIsTRIACError(Value As Boolean)
        m_isTRIACError = Value
    End Sub

    Public Sub CANUpdateCANSummaryZoneState(SummaryZoneState As Integer)
        Me.m_CANSummaryZoneState = SummaryZoneState
    End Sub

    Public Sub CANUpdateIsWatchDogError(value As Boolean)
        Me.m_isWatchDogError = value
    End Sub

    ''' <summary>
    ''' Same as CANUpdateParameter_P but for D; the value arrives as Integer.
    ''' </summary>
    Public Sub CANUpdateParameter_D(Value As Integer)
        Me.Parameter_D = Value
        m_Parameter_D_OldValue = Value
        m_ChangesMade = True
        If Me.hasParallelZoneReferences Then
            For Each tmpZone As Zone In Me.ParallelZones
                tmpZone.Parameter_D = Value
            Next
        End If
    End Sub

    ''' <summary>
    ''' Stores the bus rate level and keeps a rolling sum over 60 samples for RateLevelActualSoft.
    ''' For active grouped zones under leak control it also feeds the leak window, which reduction
    ''' clears. Outside boost and boost cooling, samples taken in range are added; past 60 the
    ''' oldest is dropped and the window becomes ready. Out-of-range samples restart a window that
    ''' is not yet ready. Boost or boost cooling pauses the window and saves its readiness for
    ''' later.
    ''' </summary>
    Public Sub CANUpdateRateLevel(Value As Integer)
        m_RateLevelActual = Value


        If m_RateLevelMemory Is Nothing Then
            m_RateLevelMemory = New ArrayList()
        End If

        m_RateLevelMemory.Add(m_RateLevelActual)
        m_RateLevelAvg += m_RateLevelActual

        ' The 61st sample pushes the oldest one out, keeping 60.
        If m_RateLevelMemory.Count > (1 * 60) Then
            m_RateLevelAvg -= m_RateLevelMemory(0)
            m_RateLevelMemory.Remove(m_RateLevelMemory(0))
        End If

        If Me.isActiv AndAlso Me.hasGroup AndAlso Me.Group.isLeakControlled Then
            If Base.SystemState.ReductionState = eReductionState.asEnabledExternal OrElse Base.SystemState.ReductionState = eReductionState.asEnabledIntern Then
                m_LeckargeControlReady = False
                m_LeckargeControlMemory = New ArrayList
                m_LeckargeControlRateLevelAvg = 0
            Else
                If Base.SystemState.BoostState = eBoostState.asDisabled Then
                    If Not Me.isBoostCoolingPending Then
                        ' Restores the readiness saved when boost paused the window: -1 converts
                        ' back to True and 0 to False, while 1 means nothing was saved.
                        If m_LeckargeControlReadyFlag <> 1 Then
                            m_LeckargeControlReady = CBool(m_LeckargeControlReadyFlag)
                        End If
                        m_LeckargeControlReadyFlag = 1
                        If Me.isActualTempInTwoDegreeRange Then
                            m_LeckargeControlMemory.Add(m_RateLevelActual)
                            m_LeckargeControlRateLevelAvg += m_RateLevelActual
                            If m_LeckargeControlMemory.Count > (1 * 60) Then
                                m_LeckargeControlRateLevelAvg -= m_LeckargeControlMemory(0)
                                m_LeckargeControlMemory.Remove(m_LeckargeControlMemory(0))
                                m_LeckargeControlReady = True
                            End If
                        Else
                            If m_LeckargeControlReady = False Then
                                m_LeckargeControlMemory = New ArrayList
                                m_LeckargeControlRateLevelAvg = 0
                                m_LeckargeControlReady = False
                            End If
                        End If
                    Else
                        ' Saves readiness only once per pause, so repeated boost updates keep the
                        ' first saved value.
                        If m_LeckargeControlReadyFlag = 1 Then
                            m_LeckargeControlReadyFlag = CInt(Me.m_LeckargeControlReady)
                        End If
                        m_LeckargeControlReady = False

                    End If
                Else
                    If m_LeckargeControlReadyFlag = 1 Then
                        m_LeckargeControlReadyFlag = CInt(Me.m_LeckargeControlReady)
                    End If
                    m_LeckargeControlReady = False
                End If
            End If
        Else
            ' Zones without leak control never become ready.
            m_LeckargeControlReady = False
        End If
    End Sub

    ''' <summary>
    ''' Readings below 0.05 become 0, and for inactive zones so do readings below 0.1. For example,
    ''' 0.08 stays for an active zone and becomes 0 for an inactive one.
    ''' </summary>
    Public Sub CANUpdateCurrentInstalledValue(Value As Double)
        m_CurrentInstalledValue = Value
        If m_CurrentInstalledValue < 0.05 Then
            m_CurrentInstalledValue = 0
        End If

        If (Not Me.isActiv) AndAlso (m_CurrentInstalledValue < 0.1) Then
            m_CurrentInstalledValue = 0
        End If
    End Sub

    Public Property DiagnosticRawCurrent As Double
        Get
            Return m_DiagnosticRawCurrent
        End Get
        Set(Value As Double)
            m_DiagnosticRawCurrent = Value
        End Set
    End Property

    ''' <summary>
    ''' With a healthy sensor, a rise of more than 100 since the previous update counts, for example
    ''' 120 to 230. The very first reading, with a previous value of 0, never counts. With a faulty
    ''' sensor, only a sensor break counts.
    ''' </summary>
    Public Function isSensorBreakTemperaturIncrease() As Boolean
        If Me.SensorState = eSensorState.seNoError Then
            If m_LastTempActualValue <> 0 Then
                If Me.m_TempActualValue > Me.m_LastTempActualValue + 100 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return Me.SensorState = eSensorState.seSensorBreak
        End If
    End Function

    ''' <summary>
    ''' Stores the temperature, shifts it into the five-sample window, updates boost cooling, sets
    ''' the sensor state from MaxSensorValue and -1, and writes one ring-buffer entry. The boost and
    ''' sensor checks use the new value, and the ring entry records the sensor state that results.
    ''' </summary>
    Public Sub CANUpdateTempActualValue(Value As Double, MaxSensorValue As Double)
        m_LastTempActualValue = m_TempActualValue
        m_TempActualValue = Value

        If m_LastTempActualValues Is Nothing Then
            ReDim m_LastTempActualValues(0)
            m_LastTempActualValues(0) = Me.m_TempActualValue
        Else
            ' The window grows to five entries and then shifts left, so index 4 always holds the
            ' newest.
            If m_LastTempActualValues.Count < 5 Then
                ReDim Preserve m_LastTempActualValues(m_LastTempActualValues.Count)
                m_LastTempActualValues(m_LastTempActualValues.Count - 1) = Me.m_TempActualValue
            Else
                For j As Integer = 0 To 3
                    m_LastTempActualValues(j) = m_LastTempActualValues(j + 1)
                Next
                m_LastTempActualValues(4) = Me.m_TempActualValue
            End If
        End If

        ' Boost cooling ends once the temperature is back at or below set point plus upper level.
        ' Within 60 s after a boost, a non-manual zone with a healthy sensor between that limit
        ' and 20 degrees above it starts cooling again. With set point 200 and upper level 10, 225
        ' starts cooling again and 235 does not.
        If Me.m_isBoostCoolingPending Then
            If Me.TempActualValue <= Me.TempSetPoint + Me.TempUpperLevel Then
                Me.m_isBoostCoolingPending = False
            End If

        ElseIf Me.m_BoostRecentlyActive Then
            If Not Me.isAdjusterModeManual And (Me.SensorState = eSensorState.seNoError) AndAlso (Me.TempActualValue > Me.TempSetPoint + Me.TempUpperLevel) And (Me.TempActualValue < Me.TempSetPoint + Me.TempUpperLevel + 20) Then
                Me.m_isBoostCoolingPending = True
                Me.m_BoostRecentlyActive = False
            End If

            If Math.Abs(DateDiff(DateInterval.Second, Me.m_LastBoostCoolingTime, Now)) >= 60 Then
                Me.m_BoostRecentlyActive = False
            End If
        End If

        ' A value above the sensor maximum is a break. The reverse latch is cleared, and the error
        ' level is seeded from the recent average if none is set yet.
        If (Me.m_TempActualValue > MaxSensorValue) Then
            Me.m_SensorState = eSensorState.seSensorBreak
            Me.m_isReverseConnectPending = False
            If Me.m_RateLevelError = 0 Then
                Me.m_RateLevelError = Me.RateLevelErrorAverage
            End If
        ElseIf Me.m_TempActualValue < -1 Then
            ' A value below -1 is a reversed sensor and latches it. Later in-range readings keep
            ' reporting it until a break reading clears the latch.
            Me.m_SensorState = eSensorState.seReverseConnect
            Me.m_isReverseConnectPending = False
            Me.m_isReverseConnectPending = True
        Else
            If Not Me.m_isReverseConnectPending Then
                Me.m_SensorState = eSensorState.seNoError
            Else
                Me.m_SensorState = eSensorState.seReverseConnect
            End If
        End If

        CreateLongTermEntry()
    End Sub

    ''' <summary>
    ''' The value to send. Recording it makes CANBusTempSetPointEffectivChanged False until the
    ''' value changes, and monitoring zones send and record 0.
    ''' </summary>
    Public ReadOnly Property CANTempSetPointEffectiv As Double
        Get
            If Me.ZoneTyp = eZoneTyp.ztMonitoring Then
                Me.m_TempSetPointEffectiv_OldValue = 0
                Return 0
            Else
                Dim Result As Double = CalculateTempSetPointEffectiv()
                Me.m_TempSetPointEffectiv_OldValue = Result
                Return Result
            End If
        End Get
    End Property

    ''' <summary>
    ''' The value to send, recorded for CANBusRateLevelEffectivChanged.
    ''' </summary>
    Public ReadOnly Property CANRateLevelEffectiv As Integer
        Get
            Dim Result As Integer = CalculateRateLevelEffectiv()
            Me.m_RateLevelEffectiv_OldValue = Result
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Readings below 0.05 become 0.
    ''' </summary>
    Public Sub CANUpdateCurrentActualValue(Value As Double)
        m_CurrentActualValue = Value
        If m_CurrentActualValue < 0.05 Then
            m_CurrentActualValue = 0
        End If
    End Sub


    ''' <summary>
    ''' The group's limit when the zone is grouped and the group defines one (not -1); otherwise the
    ''' tool's limit.
    ''' </summary>
    Friend ReadOnly Property MinTemp As Double
        Get
            If Me.hasGroup AndAlso Me.Group.MinTemp <> -1 Then
                Return Me.Group.MinTemp
            Else
                Return m_Parent.MinTemp
            End If
        End Get
    End Property

    Friend ReadOnly Property MaxTemp As Double
        Get
            If Me.hasGroup AndAlso Me.Group.MaxTemp <> -1 Then
                Return Me.Group.MaxTemp
            Else
                Return m_Parent.MaxTemp
            End If
        End Get
    End Property

    Public ReadOnly Property MinTempDisplay As Double
        Get
            Return Base.GetDisplayTemp(Me.MinTemp)
        End Get
    End Property

    Public ReadOnly Property MaxTempDisplay As Double
        Get
            Return Base.GetDisplayTemp(Me.MaxTemp)
        End Get
    End Property

    ''' <summary>
    ''' An offset from the newest entry that wraps once past 3599, so pointer 3590 with index 20
    ''' gives 10. It holds for SecondIdx from 0 to 3599.
    ''' </summary>
    Friend Function CalculateLongTermStorageIndex(SecondIdx As Integer) As Integer
        Dim Result As Integer = m_WritePointer + SecondIdx
        If Result > (3600 - 1) Then
            Result -= 3600
        End If
        Return Result

    End Function


    ''' <summary>
    ''' Returns new 3600-entry copies ordered newest first, by copying from the write pointer to the
    ''' end and then from 0 up to the pointer. For example, pointer 3000 copies 600 entries and then
    ''' 3000.
    ''' </summary>
    Public Sub GetAllValues(ByRef TempSetPointArray As Double(), ByRef TempActualPointArray As Double(), ByRef RateLevelArray As Double())
        ReDim TempSetPointArray(3600 - 1)
        ReDim TempActualPointArray(3600 - 1)
        ReDim RateLevelArray(3600 - 1)
        Array.Copy(m_TempSetPointValues, m_WritePointer, TempSetPointArray, 0, 3600 - m_WritePointer)
        Array.Copy(m_TempSetPointValues, 0, TempSetPointArray, 3600 - m_WritePointer, m_WritePointer)
        Array.Copy(m_TempValues, m_WritePointer, TempActualPointArray, 0, 3600 - m_WritePointer)
        Array.Copy(m_TempValues, 0, TempActualPointArray, 3600 - m_WritePointer, m_WritePointer)
        Array.Copy(m_RateLevelValues, m_WritePointer, RateLevelArray, 0, 3600 - m_WritePointer)
        Array.Copy(m_RateLevelValues, 0, RateLevelArray, 3600 - m_WritePointer, m_WritePointer)
    End Sub

    ''' <summary>
    ''' Allocates the three 3600-entry buffers and fills them from clsMain.NANDoubleArray, for as
    ''' many entries as that array has. It restarts writing at 0, so the first entry lands at index
    ''' 3599.
    ''' </summary>
    Friend Sub CreateLongTermStorage()
        ReDim m_TempValues(3600 - 1)
        ReDim m_RateLevelValues(3600 - 1)
        ReDim m_TempSetPointValues(3600 - 1)
        Array.Copy(clsMain.NANDoubleArray, 0, m_TempValues, 0, clsMain.NANDoubleArray.Length)
        Array.Copy(clsMain.NANDoubleArray, 0, m_RateLevelValues, 0, clsMain.NANDoubleArray.Length)
        Array.Copy(clsMain.NANDoubleArray, 0, m_TempSetPointValues, 0, clsMain.NANDoubleArray.Length)
        m_WritePointer = 0
    End Sub

    ''' <summary>
    ''' Moves the pointer down one with wrap, then writes the temperature (NaN during a sensor
    ''' fault), the rate level and the set point. Any exception is caught and discarded, so the
    ''' calling temperature update carries on.
    ''' </summary>
    Friend Sub CreateLongTermEntry()
        Try
            m_WritePointer -= 1
            If m_WritePointer < 0 Then
                m_WritePointer = 3599
            End If
            If Me.SensorState = eSensorState.seNoError Then
                m_TempValues(m_WritePointer) = m_TempActualValue
            Else
                m_TempValues(m_WritePointer) = Double.NaN
            End If
            m_RateLevelValues(m_WritePointer) = Me.RateLevelActual
            m_TempSetPointValues(m_WritePointer) = Me.TempSetPoint()
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Writes one Zone element with every persisted setting, and clears the change flags of the
    ''' zone and its picture locations. Both PID sets are written whatever the controller type.
    ''' Levels are written raw, so -1 keeps following the tool after a reload. The diagnostic status
    ''' is read through Status, which may recalculate it.
    ''' </summary>
    Friend Sub Save(XMLWriter As XmlTextWriter)
        m_ChangesMade = False
        With XMLWriter
            .WriteStartElement("Zone")
            .WriteAttributeString("No", m_No.ToString)
            .WriteAttributeString("HWNo", m_HWNo.ToString)
            .WriteAttributeString("Name", m_Name)
            .WriteAttributeString("Group", m_GroupKey)
            .WriteAttributeString("Activ", m_Activ.ToString)

            .WriteAttributeString("AdaptionDone", m_PID.GetSpecificAdaDone(Device.eControllerType.PLUG).ToString)
            .WriteAttributeString("AdaptionDone_V1", m_PID.GetSpecificAdaDone(Device.eControllerType.PCCV1).ToString)
            .WriteAttributeString("AdaptionRequest", m_hasAdaptionRequest.ToString)
            .WriteAttributeString("TempSetPoint", DoubleToString(m_TempSetPoint))
            .WriteAttributeString("TempBoost", DoubleToString(m_TempBoost))
            .WriteAttributeString("TempReduction", DoubleToString(m_TempReduction))
            .WriteAttributeString("ParameterP", DoubleToString(m_PID.GetSpecificP(Device.eControllerType.PLUG)))
            .WriteAttributeString("ParameterP_V1", DoubleToString(m_PID.GetSpecificP(Device.eControllerType.PCCV1)))
            .WriteAttributeString("ParameterI", DoubleToString(m_PID.GetSpecificI(Device.eControllerType.PLUG)))
            .WriteAttributeString("ParameterI_V1", DoubleToString(m_PID.GetSpecificI(Device.eControllerType.PCCV1)))
            .WriteAttributeString("ParameterD", DoubleToString(m_PID.GetSpecificD(Device.eControllerType.PLUG)))
            .WriteAttributeString("ParameterD_V1", DoubleToString(m_PID.GetSpecificD(Device.eControllerType.PCCV1)))
            .WriteAttributeString("ParallelZone", m_ParallelZone.ToString)
            .WriteAttributeString("ParallelZoneRateLevelDelta", m_ParallelZoneRateLevelDelta.ToString)
            .WriteAttributeString("AdjusterMode", m_AdjusterModeManual.ToString)

            .WriteAttributeString("RateLevel", DoubleToString(m_RateLevelManual))
            .WriteAttributeString("TempOffset", DoubleToString(m_TempOffSet))
            .WriteAttributeString("CurrentSetPoint", DoubleToString(m_CurrentSetPoint))

            Dim PicLoc As String = ""
            For i As Integer = 1 To 10
                ' Builds the triplet format the loader parses, for example "1,0,0;2,40,60;..."
                ' with no semicolon after the tenth triplet.
                PicLoc &= i.ToString & "," & m_PictureLocations(i - 1).WidthPercent.ToString & "," & m_PictureLocations(i - 1).HeightPercent.ToString
                If Not i = 10 Then
                    PicLoc &= ";"
                End If
                m_PictureLocations(i - 1).ResetChangeMadeFlag()
            Next
            .WriteAttributeString("PictureLocation", PicLoc)

            .WriteAttributeString("DiagnosticStatus", CInt(Me.Diagnostic.Status).ToString)
            ' The installed current is stored as the diagnostic current.
            .WriteAttributeString("DiagnosticCurrent", DoubleToString(Me.m_CurrentInstalledValue))
            If Me.Diagnostic.hasCorrespondZone Then
                .WriteAttributeString("DiagnosticCorrespondZone", Me.Diagnostic.CorrespondZone.No.ToString)
            Else
                .WriteAttributeString("DiagnosticCorrespondZone", "0")
            End If
            ' The Boolean becomes "True" or "False", which the loader compares ignoring case.
            .WriteAttributeString("DiagnosticIgnoreOverCurrent", Me.IgnoreOverCurrent)

            .WriteAttributeString("ZoneType", CInt(Me.ZoneTyp).ToString)
            .WriteAttributeString("TempMonitoringUpper", DoubleToString(m_TempMonitoringUpper))
            .WriteAttributeString("TempMonitoringLower", DoubleToString(m_TempMonitoringLower))
            .WriteAttributeString("MonitoringZoneAlarmAction", CInt(m_MonitoringZoneAlarmAction).ToString)

            .WriteAttributeString("TempUpperLevel", DoubleToString(m_TempUpperLevel))
            .WriteAttributeString("TempLowerLevel", DoubleToString(m_TempLowerLevel))

            .WriteEndElement()
        End With
        m_ChangesMade = False
    End Sub


    ''' <summary>
    ''' Orders by actual current, ascending. A Nothing argument sorts before any zone.
    ''' </summary>
    Public Function CompareTo(other As Zone) As Integer Implements IComparable(Of Zone).CompareTo
        If other IsNot Nothing Then
            Return CurrentActualValue.CompareTo(other.CurrentActualValue)
        End If
        Return 1
    End Function

    Public Sub CANUpdateIsPhaseError(checkZoneError As Boolean)
        m_isPhaseError = checkZoneError
    End Sub

    Public Sub CANUpdateIsKTYError(checkZoneError As Boolean)
        m_isKTYError = checkZoneError
    End Sub

    Public Sub CANUpdateIsPolError(checkZoneError As Boolean)
        m_isPolError = checkZoneError
    End Sub

    Public Sub CANUpdateIsCableBreak(checkZoneError As Boolean)
        m_isCableBreak = checkZoneError
    End Sub

    Public ReadOnly Property isKTYError As Boolean
        Get
            Return Me.m_isKTYError
        End Get
    End Property

    Public ReadOnly Property isPolError As Boolean
        Get
            Return Me.m_isPolError
        End Get
    End Property

    Public ReadOnly Property isCableBreak As Boolean
        Get
            Return Me.m_isCableBreak
        End Get
    End Property

    Public ReadOnly Property isPhaseError As Boolean
        Get
            Return Me.m_isPhaseError
        End Get
    End Property

End Class
