''' <summary>
''' Phases Connected to one Zone
''' </summary>
Public Class ZoneConnector
    Private m_Connector As SellatorBase.ePhaseConnector
    Private m_ZoneNo As Integer

    Friend Sub New(ByVal ZoneNo As Integer)
        MyBase.New()
        m_ZoneNo = ZoneNo
        ' For non-negative numbers this equals ZoneNo Mod 3, so phases cycle: zone 1 gets L1, 2
        ' gets L2, 3 gets L3 and 4 gets L1 again.
        Select Case (ZoneNo + 3) Mod 3
            Case 0 : m_Connector = SellatorBase.ePhaseConnector.L3
            Case 1 : m_Connector = SellatorBase.ePhaseConnector.L1
            Case Else : m_Connector = SellatorBase.ePhaseConnector.L2
        End Select
    End Sub
    ''' <summary>
    ''' Replaces the cyclic default; ZoneConnectors calls it for each valid line of the phase
    ''' definition file.
    ''' </summary>
    Public Sub InitConnectorByDefinitionFile(Connector As SellatorBase.ePhaseConnector)
        m_Connector = Connector
    End Sub

    Public ReadOnly Property ZoneNo As Integer
        Get
            Return m_ZoneNo
        End Get
    End Property

    '-- all Connectore are phaseshifted
    Public ReadOnly Property Connector As SellatorBase.ePhaseConnector
        Get
            Return m_Connector
        End Get
    End Property
    ''' <summary>
    ''' As the default property, it lets callers test a phase by indexing the object with that
    ''' phase.
    ''' </summary>
    Default Public ReadOnly Property isConnectedTo(Connector As SellatorBase.ePhaseConnector) As Boolean
        Get
            Return m_Connector = Connector
        End Get
    End Property
    Public ReadOnly Property Text As String
        Get
            ' On embedded Linux with slave zones configured, no phase label is shown at all.
            If clsMain.PlattformType = SellatorBase.ePlattformType.LinuxEmbedded AndAlso clsMain.Base.SystemSettings.SlaveZoneCount > 0 Then Return ""
            Select Case m_Connector
                Case SellatorBase.ePhaseConnector.L1 : Return "L1"
                Case SellatorBase.ePhaseConnector.L2 : Return "L2"
                Case SellatorBase.ePhaseConnector.L3 : Return "L3"
                Case Else : Return "Lx"
            End Select
        End Get
    End Property

End Class
