' Keeps the settings of one zone group of a Sellator.Tool and converts them to and from one XML
' element named Group. Membership is not stored here: Zones filters the parent tool's zones by
' GroupKey on every read. The zone-level properties (average, leak state, border clamping) walk
' that filtered list. Setters of the saved settings raise ChangesMade, while loading and Save
' clear it. A dialog edits copies of three settings between InitDialogTempValues and
' ConfirmDialogTempValues, and Groups holds the groups and maps Modbus TCP group numbers to keys.
Option Explicit On
Imports System.Xml

''' <summary>
''' A zone group of a Sellator.Tool. Zones are not stored here: a zone belongs to the group only
''' while its GroupKey equals Key.
''' </summary>
Public Class Group
    ''' <summary>
    ''' Raised by the setters of RateLevelBorder, isLeakControlled, HeatupForwardLevel and RateLevel
    ''' and by InitDialogTempValues; setting MaxTemp, MinTemp or IncreasedLeakLimit does not touch
    ''' it.
    ''' </summary>
    Private m_ChangesMade As Boolean = False
    Private m_Parent As Sellator.Tool
    Private m_Key As String
    Private m_Name As String
    Private m_isLeakControlled As Boolean
    Private m_HeatupForwardLevel As Integer
    Private m_RateLevel As Integer
    'Temp
    Private m_isLeakControlledTemp As Boolean
    Private m_HeatupForwardLevelTemp As Integer
    Private m_RateLevelTemp As Integer

    ''' <summary>
    ''' The -1 remains only for groups made with the key constructor; the XML constructor replaces
    ''' it with the parent's limits before reading attributes.
    ''' </summary>
    Private m_MaxTemp As Double = -1
    Private m_MinTemp As Double = -1

    Private m_RateLevelBorder As Integer

    ''' <summary>
    ''' Save does not write this value and the XML constructor does not read it, so it comes back
    ''' False after a reload.
    ''' </summary>
    Private m_increasedLeakLimit As Boolean = False

    ''' <summary>
    ''' Creates a group whose name equals its key, with rate level 50, heatup level 0, leak control
    ''' off and the parent's rate level border.
    ''' </summary>
    Friend Sub New(ByVal Parent As Sellator.Tool, ByVal Key As String)
        m_Parent = Parent
        m_Key = Key
        m_Name = Key
        m_isLeakControlled = False
        m_RateLevel = 50
        m_RateLevelBorder = m_Parent.RateLevelBorder
    End Sub

    Friend Sub New(ByVal Parent As Sellator.Tool, ByVal Reader As System.Xml.XmlReader)


        m_Parent = Parent
        m_Key = "@"
        m_Name = "@err"
        m_isLeakControlled = False
        m_HeatupForwardLevel = 0
        m_RateLevel = 50

        m_MaxTemp = Parent.MaxTemp
        m_MinTemp = Parent.MinTemp

        m_RateLevelBorder = m_Parent.RateLevelBorder


        With Reader
            For i As Integer = 0 To .AttributeCount
                Reader.MoveToNextAttribute()
                ' Attribute names are matched in upper case, so their letter case does not matter,
                ' and a later attribute overwrites what an earlier one set.
                Select Case Reader.Name.ToUpper
                    ' A key of "I" is stored as "J", and the name is set to the key, so a Name
                    ' attribute wins only if it comes after Key; for example Key="I" followed by
                    ' Name="Hot" gives key J and name Hot.
                    Case "KEY" : m_Key = Reader.Value
                        If m_Key = "I" Then
                            m_Key = "J"
                        End If
                        m_Name = m_Key
                    Case "NAME" : m_Name = Reader.Value
                        If m_Name = "I" Then
                            m_Name = "J"
                        End If
                    ' Only "true" in any letter case gives True; any other value, including an
                    ' empty one, gives False.
                    Case "LEAKCONTROLLED" : m_isLeakControlled = (Reader.Value.ToUpper = System.Boolean.TrueString.ToUpper)
                    ' A flag without a level: True maps to level 10, and a HeatupForwardLevel
                    ' attribute read after it replaces that.
                    Case "HEATUPFORWARD" : If Reader.Value.ToUpper = System.Boolean.TrueString.ToUpper Then
                            m_HeatupForwardLevel = 10
                        End If
                    Case "HEATUPFORWARDLEVEL" : m_HeatupForwardLevel = clsMain.StringToDouble(Reader.Value)
                    Case "RATELEVEL" : m_RateLevel = clsMain.StringToDouble(Reader.Value)
                    Case "MINTEMP" : m_MinTemp = clsMain.StringToDouble(Reader.Value)
                    Case "MAXTEMP" : m_MaxTemp = clsMain.StringToDouble(Reader.Value)
                    Case "RATELEVELBORDER" : m_RateLevelBorder = Reader.Value
                End Select
            Next i
        End With
        ' Loading is not a change, so the flag starts cleared.
        m_ChangesMade = False
    End Sub

    Friend Sub Save(ByVal XMLWriter As System.Xml.XmlTextWriter)
        ' The attribute names match the ones the XML constructor reads, so a saved group loads
        ' back with the same values; only the Group element is written and the caller owns the
        ' surrounding document.
        XMLWriter.WriteStartElement("Group")
        XMLWriter.WriteAttributeString("Key", m_Key)
        XMLWriter.WriteAttributeString("Name", m_Name)
        XMLWriter.WriteAttributeString("LeakControlled", m_isLeakControlled.ToString)
        XMLWriter.WriteAttributeString("HeatupForwardLevel", m_HeatupForwardLevel.ToString)
        XMLWriter.WriteAttributeString("RateLevel", clsMain.DoubleToString(m_RateLevel))
        XMLWriter.WriteAttributeString("MaxTemp", m_MaxTemp)
        XMLWriter.WriteAttributeString("MinTemp", m_MinTemp)
        XMLWriter.WriteAttributeString("RateLevelBorder", m_RateLevelBorder.ToString)
        XMLWriter.WriteEndElement()
        m_ChangesMade = False
    End Sub

    Public Property RateLevelBorder() As Integer
        Get
            Return m_RateLevelBorder
        End Get
        Set(ByVal value As Integer)
            m_RateLevelBorder = value
            'Alle werte übernehmen
            For Each Z As Zone In Me.Zones
                If Z.RateLevelManual > m_RateLevelBorder Then
                    Z.RateLevelManual = m_RateLevelBorder
                End If
            Next
            m_ChangesMade = True
        End Set
    End Property

    Public ReadOnly Property Zones() As Sellator.Zones
        Get
            ' A new list is built on each read, so adding to or removing from it does not change
            ' membership; only a zone's GroupKey does.
            Dim Liste As New Zones
            For Each Z As Zone In m_Parent.Zones
                If Z.GroupKey = m_Key Then
                    Liste.Add(Z)
                End If
            Next
            Return Liste
        End Get
    End Property

    Public ReadOnly Property LeckargeControlRateLevelAvg() As Double
        Get
            Dim Summe As Double = 0
            ' Zones builds a fresh list here and again for the Count below.
            For Each Z As Zone In Zones
                Summe += Z.LeckargeControlRateLevelAvg
            Next
            ' Mean over member zones, e.g. 20 and 40 give 30; with no zones the sum stays 0 and no
            ' division takes place.
            If Summe <> 0 Then Summe /= Zones.Count
            Return Summe
        End Get
    End Property

    Public ReadOnly Property LeakDetected() As Boolean
        Get
            ' Stops at the first zone with a leak; a group without zones reports False.
            For Each Z As Zone In Zones
                If Z.isLeakDetected Then Return True
            Next
            Return False
        End Get
    End Property

    Public ReadOnly Property Parent() As Sellator.Tool
        Get
            Return m_Parent
        End Get
    End Property
    Public ReadOnly Property No() As Integer
        Get
            ' 1-based position in "ABCDEFGHIJK": "A" gives 1 and "K" gives 11, so the logbook
            ' shows the key as Chr(No + 64). A key not found there gives 0.
            Return ("ABCDEFGHIJK").IndexOf(m_Key) + 1
        End Get
    End Property
    Public ReadOnly Property Key() As String
        Get
            Return m_Key
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property ChangesMade() As Boolean
        Get
            Return m_ChangesMade
        End Get
    End Property

#Region " Leckmeldung "
    Public Property isLeakControlled() As Boolean
        Get
            Return m_isLeakControlled
        End Get
        Set(ByVal value As Boolean)
            m_isLeakControlled = value
            m_ChangesMade = True
        End Set

    End Property

#Region " Heatup forward "
    Public Property HeatupForwardLevel() As Integer
        Get
            Return m_HeatupForwardLevel
        End Get
        Set(ByVal value As Integer)
            m_HeatupForwardLevel = value
            m_ChangesMade = True
        End Set
    End Property
    Public ReadOnly Property isHeatupForwardLevelDefined() As Boolean
        Get
            ' 0 means no heatup-forward level, which is also what loading leaves when neither
            ' heatup attribute is present.
            Return (m_HeatupForwardLevel <> 0)
        End Get
    End Property

#End Region

#Region " Rate Level "
    Public Property RateLevel() As Integer
        Get
            Return m_RateLevel
        End Get
        Set(ByVal value As Integer)
            m_RateLevel = value
            m_ChangesMade = True
        End Set
    End Property
#End Region

#End Region


#Region " Temp variablen für den Dialog "
    ''' <summary>
    ''' Must run before a dialog shows the temp properties so they start from the live values; it
    ''' marks the group changed even if the dialog is cancelled later.
    ''' </summary>
    Public Sub InitDialogTempValues()
        m_isLeakControlledTemp = m_isLeakControlled
        m_RateLevelTemp = m_RateLevel
        m_HeatupForwardLevelTemp = m_HeatupForwardLevel
        m_ChangesMade = True
    End Sub
    ''' <summary>
    ''' Copies the dialog values back without setting ChangesMade itself; leaving this call out
    ''' discards the edits.
    ''' </summary>
    Public Sub ConfirmDialogTempValues()
        m_isLeakControlled = m_isLeakControlledTemp
        m_RateLevel = m_RateLevelTemp
        m_HeatupForwardLevel = m_HeatupForwardLevelTemp
    End Sub
#Region " Leckmeldung / Hestupforward "
    Public Property isLeakControlledDialogTemp() As Boolean
        Get
            Return m_isLeakControlledTemp
        End Get
        Set(ByVal value As Boolean)
            m_isLeakControlledTemp = value
        End Set
    End Property
    Public Property HeatupForwardLevelTemp() As Integer
        Get
            Return m_HeatupForwardLevelTemp
        End Get
        Set(ByVal value As Integer)
            m_HeatupForwardLevelTemp = value
        End Set
    End Property
#End Region
#Region " Rate Level "
    Public Property RateLevelDialogTemp() As Integer
        Get
            Return m_RateLevelTemp
        End Get
        Set(ByVal value As Integer)
            m_RateLevelTemp = value
        End Set
    End Property
#End Region

#End Region

    Public ReadOnly Property MaxTempDisplay() As Double
        Get
            ' The stored MaxTemp is passed to the base's GetDisplayTemp; there is no setter for
            ' the display value.
            Return clsMain.Base.GetDisplayTemp(MaxTemp)
        End Get
    End Property
    Public ReadOnly Property MinTempDisplay() As Double
        Get
            Return clsMain.Base.GetDisplayTemp(MinTemp)
        End Get
    End Property

    Public Property MaxTemp() As Double
        Get
            Return m_MaxTemp
        End Get
        Set(ByVal value As Double)
            m_MaxTemp = value
        End Set
    End Property
    Public Property MinTemp() As Double
        Get
            Return m_MinTemp
        End Get
        Set(ByVal value As Double)
            m_MinTemp = value
        End Set
    End Property

    Public Property IncreasedLeakLimit() As Boolean
        Get
            Return m_increasedLeakLimit
        End Get
        Set(ByVal value As Boolean)
            m_increasedLeakLimit = value
        End Set
    End Property

End Class

Public Class Groups
    Inherits List(Of Sellator.Group)
    Friend Sub New()
        MyBase.New()
    End Sub
    Friend Sub AddGroup(ByVal G As Group)
        MyBase.Add(G)
    End Sub
    Public Function ModbusTCPGroupIDToKey(ByVal ModbusTCPGroupID As Integer) As String
        Select Case ModbusTCPGroupID
            Case 0 : Return ""
            Case 1 To 8 : Return Chr(64 + ModbusTCPGroupID)
            Case 9 To 10 : Return Chr(64 + ModbusTCPGroupID + 1)
            Case Else : Return ""
        End Select
    End Function
End Class
