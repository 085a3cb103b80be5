''' <summary>
''' Models the controllers of a device: DeviceControllers is a plain list whose Add passes straight
''' to the base list. Each DeviceController creates its module-level CANBusValues in the
''' constructor, passing 0 as the second argument where zone values pass their zone number. Each
''' value is exposed through its own read-only property and also gathered into Values. Zones are
''' attached later through AddZone into a DeviceZones collection that indexes them by number.
''' isPhysController depends on the controller's position in its parent device's Controller list, so
''' the order in which controllers are added matters.
''' </summary>
Public Class DeviceControllers
    Inherits List(Of DeviceController)

    ''' <summary>
    ''' Declared Overloads with the base signature, so calls through a DeviceControllers reference
    ''' land here and then pass to List.Add unchanged.
    ''' </summary>
    Friend Overloads Sub Add(Item As DeviceController)
        MyBase.Add(Item)
    End Sub


End Class

Public Class DeviceController
    Private m_Parent As Device
    Private m_No As Integer

    Private m_HardwareVersionValue As CANBusValue
    Private m_SoftwareVersionValue As CANBusValue
    Private m_BootloaderVersionValue As CANBusValue
    Private m_FrequencyValue As CANBusValue
    Private m_SaveParameterValue As CANBusValue
    Private m_Phase1ZonesValue As CANBusValue
    Private m_Phase2ZonesValue As CANBusValue
    Private m_Phase3ZonesValue As CANBusValue
    Private m_LeakageCurrentValue As CANBusValue
    Private m_StartCurrentMeasurementValue As CANBusValue
    ''' <summary>
    ''' Exposed through Zones; DeviceZones.Add keeps its by-number index in step with the list.
    ''' </summary>
    Private m_Zones As New DeviceZones

    Private m_Dips As CANBusValue
    Private m_DiagnosticStateMachine As CANBusValue
    Private m_DiagnosticStart As CANBusValue
    Private m_SinglePhaseOnly As CANBusValue

    ''' <summary>
    ''' Replaced with a new collection in the constructor before anything is added.
    ''' </summary>
    Private m_ControllerValues As New CANBusValues

    Friend Sub New(No As Integer, Parent As Device)
        m_No = No
        m_Parent = Parent
        m_HardwareVersionValue = New CANBusValue(CANBusValue.eValueType.HardwareVersion, 0)
        m_SoftwareVersionValue = New CANBusValue(CANBusValue.eValueType.FirmwareVersion, 0)
        m_BootloaderVersionValue = New CANBusValue(CANBusValue.eValueType.BootLoaderVersion, 0)
        m_FrequencyValue = New CANBusValue(CANBusValue.eValueType.Frequency, 0)
        m_SaveParameterValue = New CANBusValue(CANBusValue.eValueType.StoreParameters, 0)

        m_Phase1ZonesValue = New CANBusValue(CANBusValue.eValueType.Phase1Zones, 0)
        m_Phase2ZonesValue = New CANBusValue(CANBusValue.eValueType.Phase2Zones, 0)
        m_Phase3ZonesValue = New CANBusValue(CANBusValue.eValueType.Phase3Zones, 0)

        m_LeakageCurrentValue = New CANBusValue(CANBusValue.eValueType.LeakageCurrentBorder, 0)
        m_StartCurrentMeasurementValue = New CANBusValue(CANBusValue.eValueType.StartCurrentMeasure, 0)

        m_Dips = New CANBusValue(CANBusValue.eValueType.Dips, 0)
        m_DiagnosticStateMachine = New CANBusValue(CANBusValue.eValueType.DiagnosticStateMachine, 0)
        m_DiagnosticStart = New CANBusValue(CANBusValue.eValueType.DiagnosticStart, 0)
        m_SinglePhaseOnly = New CANBusValue(CANBusValue.eValueType.SinglePhaseOnly, 0)

        m_ControllerValues = New CANBusValues

        ' Values enumerates in this order. m_SinglePhaseOnly, created above, is not added, so it
        ' is reached only through the SinglePhaseOnly property.
        m_ControllerValues.Add(m_HardwareVersionValue)
        m_ControllerValues.Add(m_SoftwareVersionValue)
        m_ControllerValues.Add(m_BootloaderVersionValue)
        m_ControllerValues.Add(m_FrequencyValue)
        m_ControllerValues.Add(m_SaveParameterValue)

        m_ControllerValues.Add(m_Phase1ZonesValue)
        m_ControllerValues.Add(m_Phase2ZonesValue)
        m_ControllerValues.Add(m_Phase3ZonesValue)

        m_ControllerValues.Add(m_LeakageCurrentValue)
        m_ControllerValues.Add(m_StartCurrentMeasurementValue)

        m_ControllerValues.Add(m_Dips)
        m_ControllerValues.Add(m_DiagnosticStateMachine)
        m_ControllerValues.Add(m_DiagnosticStart)

    End Sub

    ''' <summary>
    ''' Holds the same CANBusValue objects the individual properties return, so a change made
    ''' through either is seen through both.
    ''' </summary>
    Public ReadOnly Property Values As CANBusValues
        Get
            Return m_ControllerValues
        End Get
    End Property

    Public ReadOnly Property No As Integer
        Get
            Return m_No
        End Get
    End Property

    Public ReadOnly Property Parent As Device
        Get
            Return m_Parent
        End Get
    End Property


    Public ReadOnly Property SaveParameterValue As CANBusValue
        Get
            Return m_SaveParameterValue
        End Get
    End Property

    Public ReadOnly Property FrequencyValue As CANBusValue
        Get
            Return m_FrequencyValue
        End Get
    End Property

    Public ReadOnly Property HardwareVersionValue As CANBusValue
        Get
            Return m_HardwareVersionValue
        End Get
    End Property

    Public ReadOnly Property SoftwareVersionValue As CANBusValue
        Get
            Return m_SoftwareVersionValue
        End Get
    End Property

    Public ReadOnly Property BootloaderVersionValue As CANBusValue
        Get
            Return m_BootloaderVersionValue
        End Get
    End Property


    Public ReadOnly Property Phase1ZonesValue As CANBusValue
        Get
            Return m_Phase1ZonesValue
        End Get
    End Property

    Public ReadOnly Property Phase2ZonesValue As CANBusValue
        Get
            Return m_Phase2ZonesValue
        End Get
    End Property


    Public ReadOnly Property Phase3ZonesValue As CANBusValue
        Get
            Return m_Phase3ZonesValue
        End Get
    End Property

    Public ReadOnly Property LeakageCurrentValue As CANBusValue
        Get
            Return m_LeakageCurrentValue
        End Get
    End Property

    Public ReadOnly Property StartCurrentMeasurementValue As CANBusValue
        Get
            Return m_StartCurrentMeasurementValue
        End Get
    End Property

    Public ReadOnly Property Dips As CANBusValue
        Get
            Return m_Dips
        End Get
    End Property

    Public ReadOnly Property DiagnosticStateMachine As CANBusValue
        Get
            Return m_DiagnosticStateMachine
        End Get
    End Property

    Public ReadOnly Property DiagnosticStart As CANBusValue
        Get
            Return m_DiagnosticStart
        End Get
    End Property

    Public ReadOnly Property Zones As DeviceZones
        Get
            Return m_Zones
        End Get
    End Property

    Public ReadOnly Property SinglePhaseOnly As CANBusValue
        Get
            Return m_SinglePhaseOnly
        End Get
    End Property

    ''' <summary>
    ''' Every fourth controller of the device, by list position, is the physical module that takes
    ''' the module-level writes (phase masks, leak border, single phase, diagnostic start).
    ''' </summary>
    Public ReadOnly Property isPhysController As Boolean
        Get
            ' IndexOf gives the position in the parent's Controller list. Positions 0, 4 and 8
            ' give True and positions 1 to 3 give False. A controller not in the list gets -1, and
            ' -1 Mod 4 is -1 in VB, so it gives False. Inserting or removing controllers changes
            ' which ones count.
            Return m_Parent.Controller.IndexOf(Me) Mod 4 = 0
        End Get
    End Property

    ''' <summary>
    ''' Goes through DeviceZones.Add, so GetZoneByNo then finds the zone by its No. A No below 1
    ''' throws from the array store after the zone is already in the list.
    ''' </summary>
    Friend Sub AddZone(Zone As DeviceZone)

        m_Zones.Add(Zone)

    End Sub

End Class
