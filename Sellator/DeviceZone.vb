''' <summary>
''' Holds the state of one zone: its operation, sub-operation and calibration modes, the last
''' adaption result, runtime readings (temperature, current, rate level, status word 2, sensor
''' state) and a bit mask of zone errors. The Friend update methods take readings and state in, and
''' the read-only properties and CheckZoneError hand them back unchanged, with two exceptions. The
''' first temperature update is dropped, and setting OperationMode also resets the sub-operation
''' mode and, for Diagnostic, the adaption result. The constructor fills Values with one CANBusValue
''' per value type index, each tagged with the zone number. CreateDriverValue can append further
''' keyed values later.
''' </summary>
Public Class DeviceZone
    ''' <summary>
    ''' Numbered like the module's ZoneMode and the low nibble of status word 2.
    ''' </summary>
    Public Enum eOperationMode
        Off = 0
        AdaptionAfterCommissioning = 1
        Normal = 2
        Diagnostic = 3
    End Enum

    ''' <summary>
    ''' NotDefined is the sub-mode for Off and Diagnostic, and the value before any mode is set. The
    ''' OperationMode setter picks the starting value for the other modes.
    ''' </summary>
    Public Enum eSubOperationMode
        NotDefined = -1
        NormalError = 0
        NormalOK = 1
        AdaptionStartCurrent = 2
        AdaptionCurrent = 3
        WaitForDiagnosticFinished = 4
    End Enum

    ''' <summary>
    ''' StartCalibration sets Requested, and every other step comes through SetNewCalibrationMode,
    ''' which takes any value in any order, so this class enforces no sequence.
    ''' </summary>
    Public Enum eCalibrationMode
        Undefined = -1
        Requested = 0
        Started = 1
        OffsetRequested = 2
        OffsetRead = 3
        Finished = 4
    End Enum

    ''' <summary>
    ''' Setting OperationMode to Diagnostic sets InProcess; all other values arrive through
    ''' UpdateRuntimeValueLastAdaptionResult.
    ''' </summary>
    Public Enum eAdaptionResult
        NotDefined = 0
        InProcess = 1
        Successful = 2
        Unsuccessful = 3
        Aborted = 4
        NotPossible = 5
    End Enum

    Public Enum eZoneError
        NoError = 0
        zeHeatingElementError = 1
        zeDeviceError = 2
        zeSensorError = 3
        zeTooHighLeakCurrent = 4
        zeCableBreak = 5
        zePhaseError = 6
        zeKTYError = 7
    End Enum

    Public Enum eSensorState
        Normal = 0
        ShortCircuit = 1
        OpenCircuit = 2
    End Enum


    Private m_No As Integer
    Private m_Parent As DeviceController

    Private m_LastAdaptionResult As eAdaptionResult = eAdaptionResult.NotDefined

    Private m_OperationMode As eOperationMode = eOperationMode.Off
    Private m_SubOperationMode As eSubOperationMode = eSubOperationMode.NotDefined

    Private m_CalibrationMode As eCalibrationMode = eCalibrationMode.Undefined

    Private m_RuntimeTemp As Double
    Private m_RuntimeRatelevel As Integer

    Private m_RuntimeCurrent As Double
    Private m_RuntimeStatusWord2 As Integer

    Private m_SensorState As eSensorState
    ''' <summary>
    ''' Starts at 0 with no bit set. CheckZoneError(NoError) is True only after
    ''' UpdateSetZoneError(NoError, True) sets bit 0, not merely because the mask is empty.
    ''' </summary>
    Private m_ZoneError As eZoneError

    Private m_Values As New CANBusValues

    Private m_isEnabled As Boolean = False

    Public Property IsEnabled As Boolean
        Get
            Return m_isEnabled
        End Get
        Set(value As Boolean)
            m_isEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' True until the first UpdateRuntimeValueTemeratur call, which it makes return without
    ''' storing.
    ''' </summary>
    Private m_DiscardOnce As Boolean = True

    ''' <summary>
    ''' For example, ClearBit(33, 0) gives bitmask 2 ^ 0 = 1, and 33 And Not 1 = 32. 2 ^ Bit is a
    ''' Double and is converted to Integer on assignment.
    ''' </summary>
    Private Function ClearBit(ByVal Value As Integer, ByVal Bit As Integer) As Integer
        Dim bitmask As Integer = 2 ^ Bit
        Return Value And Not bitmask
    End Function

    ''' <summary>
    ''' Tests the single bit at position Bit, so CheckBit(32, 5) is True and CheckBit(32, 0) is
    ''' False.
    ''' </summary>
    Private Function CheckBit(ByVal Value As Integer, ByVal Bit As Integer) As Boolean
        Dim bitmask As Integer = 2 ^ Bit
        Return (Value And bitmask) > 0
    End Function

    ''' <summary>
    ''' Public unlike its two siblings. For example, SetBit(0, 5) = 32, and SetBit(32, 5) stays 32
    ''' because setting a bit twice changes nothing.
    ''' </summary>
    Public Function SetBit(ByVal Value As Integer, ByVal Bit As Integer) As Integer
        Dim bitmask As Integer = 2 ^ Bit
        Return Value Or bitmask
    End Function

    Friend Sub New(No As Integer, Parent As DeviceController)
        m_No = No
        m_Parent = Parent
        m_Values = New CANBusValues
        ' One value per index from 0 up to the count clsMain reports, each tagged with this zone's
        ' number, so Values starts with one entry per value type, in index order.
        For v = 0 To clsMain.GetItemCountForValueTypeEnum() - 1
            Dim aValue = New CANBusValue(v, No)
            m_Values.Add(aValue)
        Next
    End Sub

    Friend Function CreateDriverValue(ValueKey As String) As CANBusValue
        ' The key is upper-cased before storing. Each call appends a new value, so calling twice
        ' with one key gives two entries.
        Dim NewDriverValue = New CANBusValue(ValueKey.ToUpper, m_No)
        m_Values.Add(NewDriverValue)
        Return NewDriverValue
    End Function

    Friend Sub SetSubOperationMode(NewSubOperationMode As eSubOperationMode)
        m_SubOperationMode = NewSubOperationMode

    End Sub

    Friend Sub UpdateZoneRuntimeValueStatusWort2(Status As Integer)

        m_RuntimeStatusWord2 = Status

    End Sub
    Friend Sub UpdateRuntimeValueTemeratur(Temp As Double)
        ' The very first temperature after construction is dropped, leaving TempActual at 0 until
        ' a second call arrives; every later call stores its value.
        If m_DiscardOnce Then
            m_DiscardOnce = False
            Exit Sub

        End If


        m_RuntimeTemp = Temp

    End Sub
    Friend Sub UpdateRuntimeValueCurrent(Current As Double)
        m_RuntimeCurrent = Current

    End Sub

    Friend Sub UpdateRuntimeValueRateLevel(Ratelevel As Integer)
        m_RuntimeRatelevel = Ratelevel
    End Sub

    Friend Sub UpdateRuntimeValueSensorState(SensorState As eSensorState)

        m_SensorState = SensorState

    End Sub


    ''' <summary>
    ''' The error code is a bit position, not a flag value, and m_ZoneError holds a mask. For
    ''' example, zeCableBreak (5) sets bit 5, adding 32, and NoError (0) sets bit 0. Read it
    ''' through CheckZoneError, not as an eZoneError.
    ''' </summary>
    Friend Sub UpdateSetZoneError(ZoneError As eZoneError, isError As Boolean)
        ' Only the one bit is touched and other error bits keep their state. For example, a mask
        ' of 32 (cable break) with zeSensorError (3) set becomes 40.
        If isError Then
            m_ZoneError = SetBit(m_ZoneError, ZoneError)
        Else
            m_ZoneError = ClearBit(m_ZoneError, ZoneError)
        End If

    End Sub


    Friend Sub UpdateRuntimeValueLastAdaptionResult(Result As eAdaptionResult)
        m_LastAdaptionResult = Result
    End Sub

    Public ReadOnly Property Values As CANBusValues
        Get
            Return m_Values
        End Get
    End Property

    Public ReadOnly Property RuntimeStatusWord2 As Integer

        Get
            Return m_RuntimeStatusWord2
        End Get


    End Property


    ReadOnly Property TempActual As Double
        Get
            Return m_RuntimeTemp
        End Get
    End Property

    ReadOnly Property RatelevelActual As Integer
        Get
            Return m_RuntimeRatelevel
        End Get
    End Property

    ReadOnly Property CurrentActual As Double
        Get
            Return m_RuntimeCurrent
        End Get
    End Property

    ReadOnly Property SensorState As eSensorState
        Get
            Return m_SensorState
        End Get
    End Property

    Public Function CheckZoneError(ZoneError As eZoneError) As Boolean
        Return CheckBit(m_ZoneError, ZoneError)
    End Function

    Public ReadOnly Property No As Integer
        Get
            Return m_No
        End Get
    End Property

    Public ReadOnly Property Parent As DeviceController
        Get
            Return m_Parent
        End Get
    End Property

    Public ReadOnly Property LastAdaptionResult As eAdaptionResult
        Get
            Return m_LastAdaptionResult
        End Get
    End Property

    Public ReadOnly Property SubOperationMode As eSubOperationMode
        Get
            Return m_SubOperationMode
        End Get
    End Property

    Public ReadOnly Property CalibrationMode As eCalibrationMode
        Get
            Return m_CalibrationMode
        End Get
    End Property

    ''' <summary>
    ''' Sets the mode without any check; StartCalibration is the shorthand for Requested.
    ''' </summary>
    Public Sub SetNewCalibrationMode(Mode As eCalibrationMode)
        m_CalibrationMode = Mode
    End Sub

    Public Sub StartCalibration()
        m_CalibrationMode = eCalibrationMode.Requested
    End Sub

    Public Property OperationMode As eOperationMode
        Get
            Return m_OperationMode
        End Get
        Set(value As eOperationMode)
            m_OperationMode = value

            ' Only Diagnostic touches the result; other modes keep the last adaption result.
            If m_OperationMode = eOperationMode.Diagnostic Then
                m_LastAdaptionResult = eAdaptionResult.InProcess
            End If

            ' Each mode restarts its sub-mode at the step the driver starts it from, even when the
            ' mode is unchanged: Normal first clears a heating element error. A value outside the
            ' enum leaves the sub-mode as it was.
            Select Case m_OperationMode
                Case eOperationMode.Off, eOperationMode.Diagnostic
                    m_SubOperationMode = eSubOperationMode.NotDefined
                Case eOperationMode.AdaptionAfterCommissioning
                    m_SubOperationMode = eSubOperationMode.AdaptionStartCurrent
                Case eOperationMode.Normal
                    m_SubOperationMode = eSubOperationMode.NormalError
                Case Else
            End Select


        End Set
    End Property


End Class
