' Keeps a fixed pool of 32 DMSChannel objects together with display and alarm settings, and a
' rolling log that records which channels flagged a bad curve in each recent cycle. AddChannel
' fills the channels from XML in slot order. Only the first ChannelCount (or DialogChannelCount)
' channels are exposed, while bulk operations reach every slot under a shared lock. Each cycle
' ends with MoveToHistory, which shifts every channel's current data into history and opens a
' fresh log entry. NewBadCurve marks bits in the newest entry, and AlarmConditionGoodBad and
' RecentBadCurve read the log back.
Imports System.Globalization
Imports System.Xml

Public Class DMSData
    Public Event ChannelCountChanged()
    Public Event ChangedValues(ByVal Reset As Boolean)
    Public Event GoodBadChanged()
    Public Event ResetCurrentCurve()

    ''' <summary>
    ''' Sets both the number of channel slots and the bit width of every good/bad log entry, so bit
    ''' i of an entry belongs to channel i + 1.
    ''' </summary>
    Private Const m_MaxChannels As Integer = 32
    Private Const InitialVisibleChannels As Integer = 4

    Private m_MyLock As New Object
    ''' <summary>
    ''' The array is declared with 33 elements here, but the constructor re-dimensions it to exactly
    ''' m_MaxChannels elements.
    ''' </summary>
    Private m_Channels(m_MaxChannels) As DMSChannel
    Private m_ChannelCount As Integer
    Private m_DialogChannelCount As Integer
    Private m_CycleTime As Integer = 10
    Private m_MaxPressure As Integer = 400
    Private m_GoodBadMaxTimingDifference As Integer = 5

    Public Const MaximumHistoryData As Integer = 2
    Public Const ValuesPerSecond As Integer = 50
    Private m_ChangesMade As Boolean = False
    Private m_ChannelAddCounter As Integer = 0
    Private m_DIs(1) As Boolean
    Private m_DOs(1) As Boolean
    Private m_AI() As Decimal
    Private m_ShowGrid As Boolean = True
    Private m_ShowCrosshair As Boolean = True
    Private m_DMSApplyBandToAll As Boolean = True
    Private m_InvertDMSAlarm As Boolean

    ''' <summary>
    ''' Holds one BitArray per cycle, with the oldest entry at the front and the current cycle's
    ''' entry at the back.
    ''' </summary>
    Private m_GoodBadLog As New Queue(Of BitArray)
    Private m_MaximumBadCountPercentage As Integer = 5
    Private m_MaximumBadCountReferenceCount As Integer = 100

    Public Sub New()

        ' Gives indexes 0 to m_MaxChannels - 1, which is exactly 32 slots.
        ReDim m_Channels(m_MaxChannels - 1)
        m_ChannelAddCounter = 0   ' needed in case DMSData() gets rebuilt later on
        m_ChannelCount = 0
        m_DialogChannelCount = 0
        m_CycleTime = 10
        m_ChangesMade = False
        m_MaxPressure = 400

        ' Every slot gets a channel whose number is 1-based (slot 0 is channel 1), and only the
        ' first four start out visible in all three settings sets.
        For i As Integer = LBound(m_Channels) To UBound(m_Channels)
            m_Channels(i) = New DMSChannel(i + 1, Me)
            If i < InitialVisibleChannels Then
                m_Channels(i).Settings.GlobalVisible = True
                m_Channels(i).PrimaryDialogSettings.GlobalVisible = True
                m_Channels(i).SecondaryDialogSettings.GlobalVisible = True
            End If
        Next i

        ' Seeds the log with an empty entry so that NewBadCurve has a newest entry to mark before
        ' the first MoveToHistory.
        m_GoodBadLog.Enqueue(New BitArray(m_MaxChannels))
    End Sub

    ' Property that holds how many samples should be kept in order to calculate a bad percent.
    Public Property MaximumBadCountReferenceCount() As Integer
        Get
            Return m_MaximumBadCountReferenceCount
        End Get
        Set
            m_MaximumBadCountReferenceCount = Value
        End Set
    End Property

    ' Property that holds the percentage of a bad cycle before the global bad is set
    Public Property MaximumBadCountPercentage() As Integer
        Get
            Return m_MaximumBadCountPercentage
        End Get
        Set
            m_MaximumBadCountPercentage = Value
        End Set
    End Property

    Private m_BadCurve As Boolean
    Public ReadOnly Property BadCurve() As Boolean
        Get
            Return m_BadCurve
        End Get
    End Property

    Public Property GoodBadMaxTimingDifference() As Integer
        Get
            Return m_GoodBadMaxTimingDifference
        End Get
        Set(ByVal value As Integer)
            m_GoodBadMaxTimingDifference = value
            ' Recomputes bounds on all 32 slots, inactive ones included, because the bounds depend
            ' on this timing difference.
            For Each ch As DMSChannel In AllChannels
                ch.CalculateBounds
            Next
        End Set
    End Property

    Public Property DIs() As Boolean()
        Get
            Return m_DIs
        End Get
        Set(ByVal Value As Boolean())
            m_DIs = Value
        End Set
    End Property
    Public Property DOs() As Boolean()
        Get
            Return m_DOs
        End Get
        Set(ByVal Value As Boolean())
            m_DOs = Value
        End Set
    End Property

    Public Property ChannelCount() As Integer
        Get
            Return m_ChannelCount
        End Get
        Set(ByVal value As Integer)
            ' Every slot from the new count upward is replaced by a fresh channel, so shrinking
            ' the count discards those channels' settings. For example, value 3 rebuilds slots 3
            ' to 31 as channels 4 to 32, while a value of 32 or more rebuilds nothing.
            m_ChannelCount = value
            For j As Integer = m_ChannelCount To m_MaxChannels - 1
                m_Channels(j) = New DMSChannel(j + 1, Me)
            Next j
            RaiseEvent ChannelCountChanged()
        End Set
    End Property

    Public Property DialogChannelCount() As Integer
        Get
            Return m_DialogChannelCount
        End Get
        Set(ByVal value As Integer)
            m_DialogChannelCount = value
        End Set
    End Property

    Sub ApplySecondaryToPrimaryDialogDisplaySettings()
        SyncLock m_MyLock
            For Each Ch As DMSChannel In m_Channels
                Ch.ApplySecondaryToPrimaryDialogDisplaySettings()
            Next
        End SyncLock
    End Sub

    Sub ApplyPrimaryToMainDialogDisplaySettings()
        SyncLock m_MyLock
            For Each Ch As DMSChannel In m_Channels
                With Ch
                    .ApplyPrimaryToMainDialogDisplaySettings()
                    .CalculateBounds
                End With
            Next
        End SyncLock
    End Sub

    Sub ResetPrimaryDialogSettings()
        SyncLock m_MyLock
            For Each Ch As DMSChannel In m_Channels
                Ch.ResetPrimaryDialogSettings()
            Next
        End SyncLock
    End Sub

    Sub ResetSecondaryDialogSettings()
        SyncLock m_MyLock
            For Each Ch As DMSChannel In m_Channels
                Ch.ResetSecondaryDialogSettings()
            Next
        End SyncLock
    End Sub

    Public Property MaxPressure() As Integer
        Get
            Return m_MaxPressure
        End Get
        Set(ByVal value As Integer)
            m_MaxPressure = value
        End Set
    End Property

    Public Property CycleTime() As Integer
        Get
            Return m_CycleTime
        End Get
        Set(ByVal value As Integer)
            m_CycleTime = value
        End Set
    End Property

    Sub HandleToolChange()
        For Each Ch As DMSChannel In m_Channels
            Ch.CalculateBounds
        Next
    End Sub

    Public ReadOnly Property DialogChannels() As DMSChannel()
        Get
            SyncLock m_MyLock
                ' Returns a new array holding the first m_DialogChannelCount slots.
                DialogChannels = m_Channels.Take(m_DialogChannelCount).ToArray
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Channels() As DMSChannel()
        Get
            SyncLock m_MyLock
                Channels = m_Channels.Take(m_ChannelCount).ToArray
            End SyncLock
        End Get
    End Property

    ' Event AddChannel
    ' To get a channel for adding selected parameters
    Public ReadOnly Property AllChannels() As DMSChannel()
        Get
            SyncLock m_MyLock
                ' Returns the backing array itself, with all 32 slots, so element changes made by
                ' callers affect this object.
                AllChannels = m_Channels
            End SyncLock
        End Get
    End Property

    ' Event AddChannel
    ' used to point out the recently added channel
    ' so that changes from XML are not detected
    Public Property ChangesMade() As Boolean
        Get
            ' Only active channels are consulted, and any one of them reporting a change makes the
            ' result True whatever the local flag says.
            For Each Ch As DMSChannel In Channels
                If Ch.ChangesMade Then Return True
            Next
            Return m_ChangesMade
        End Get
        Set(ByVal value As Boolean)
            m_ChangesMade = value
        End Set
    End Property

    Public ReadOnly Property MaxEntries() As Integer
        Get
            ' Gives the sample count of one cycle, for example 10 seconds * 50 = 500 entries.
            Return CycleTime * ValuesPerSecond
        End Get
    End Property

    Public Property ShowGrid() As Boolean
        Get
            Return m_ShowGrid
        End Get
        Set(ByVal value As Boolean)
            m_ShowGrid = value
        End Set
    End Property

    Public Property ShowCrosshair() As Boolean
        Get
            Return m_ShowCrosshair
        End Get
        Set(ByVal value As Boolean)
            m_ShowCrosshair = value
        End Set
    End Property

    Public Property InvertAlarm() As Boolean
        Get
            Return m_InvertDMSAlarm
        End Get
        Set(ByVal value As Boolean)
            m_InvertDMSAlarm = value
        End Set
    End Property

    Public Sub AddChannel(ByVal Reader As XmlReader)
        ' Reference values are parsed with a copy of the current culture's number format, so their
        ' decimal separator follows the current culture.
        Dim ourNFI As NumberFormatInfo = CType(NumberFormatInfo.CurrentInfo.Clone(), NumberFormatInfo)

        ' Each call fills the next slot in order. The counter is only reset in the constructor, so
        ' the index stays valid for at most 32 calls per instance.
        Dim Channel As DMSChannel = m_Channels(m_ChannelAddCounter)
        Dim refValues As New List(Of Decimal)
        m_ChannelAddCounter += 1

        ' Read all attributes
        With Reader
            For i As Integer = 0 To .AttributeCount - 1
                .MoveToNextAttribute()
                ' Names are compared in upper case, so attribute names match regardless of case.
                Select Case .Name.ToUpper
                    Case "NO" : If CType(.Value, Integer) = Channel.No Then Continue For
                    Case "SENSITIVITY" : Channel.Settings.Sensitivity = CType(.Value, Decimal)
                    Case "REFZONE" : Channel.Settings.RefZoneNo = CType(.Value, Integer)
                    Case "REFERENCEVALUES"
                        ' The list is space-separated, so for example "1 2 3" yields three
                        ' decimals. An empty attribute splits into a single empty string and is
                        ' skipped, which leaves the channel's reference values untouched.
                        Dim values As String() = .Value.Split(" "c)
                        If values.Length > 0 AndAlso values(0) <> "" Then
                            refValues.AddRange(values.Select(Function(value As String) Convert.ToDecimal(value, ourNFI)))
                            Channel.SetReferenceValues(refValues, False)
                        End If

                    Case "LOWERBOUND" : Channel.Settings.GoodBadLowerMaxPressureDifference = CType(.Value, Integer)
                    Case "UPPERBOUND" : Channel.Settings.GoodBadUpperMaxPressureDifference = CType(.Value, Integer)
                End Select
            Next
        End With
    End Sub

    ' Data Flow
    Sub MoveToHistory()
        ' Every slot moves to history, not just the active ones.
        For Each dc As DMSChannel In m_Channels
            With dc
                .MoveCurrentToHistoric
                .NewGoodBadCurve(False)
            End With
        Next
        SyncLock m_MyLock
            ' The new entry becomes the target of NewBadCurve for the next cycle. The trim keeps
            ' at most MaximumBadCountReferenceCount entries; with 100, the 101st enqueue drops the
            ' oldest entry.
            m_GoodBadLog.Enqueue(New BitArray(m_MaxChannels))
            While m_GoodBadLog.Count > MaximumBadCountReferenceCount
                m_GoodBadLog.Dequeue
            End While
        End SyncLock

        ' The bad flag is cleared before the events fire, so handlers already see the new cycle's
        ' state.
        m_BadCurve = False
        RaiseEvent ResetCurrentCurve()
        RaiseEvent ChangedValues(True)
        RaiseEvent GoodBadChanged()
    End Sub


    ' Data Flow
    Public Function BadCurveDefined() As Boolean
        ' Returns True when any active channel has good/bad checking active.
        Return Channels.Any(Function(dmsChannel As DMSChannel) dmsChannel.GoodBadIsActive)
    End Function

    Public Sub NewBadCurve(ByVal no As Integer)
        m_BadCurve = True
        ' no is 1-based, so channel 3 sets bit 2 of the current cycle's entry.
        m_GoodBadLog.Last()(no - 1) = True
        RaiseEvent GoodBadChanged()
    End Sub

    ReadOnly Property AlarmConditionGoodBad() As Boolean
        Get
            ' With zones off the alarm is never raised, whatever the log holds.
            If Not m_ZonesOn Then Return False
            Dim cnt As Integer
            SyncLock m_MyLock
                ' Counts every set bit across all cycles and channels, so two channels that go bad
                ' in the same cycle count twice.
                For Each arr As BitArray In m_GoodBadLog
                    For Each bit As Boolean In arr
                        If bit Then cnt += 1
                    Next
                Next
                ' Uses integer division for the threshold. With 5% of 100 the limit is 5, so six
                ' bad bits raise the alarm; with 5% of 30 the limit is 1, so two bad bits do.
                Return cnt > (m_MaximumBadCountPercentage * m_MaximumBadCountReferenceCount) \ 100
            End SyncLock
        End Get
    End Property

    Private m_ZonesOn As Boolean
    Sub ZonesOn(ByVal b As Boolean)
        ' The log is cleared only on a real change of state, and it is then reseeded with one
        ' empty entry so that NewBadCurve still has an entry to mark.
        If m_ZonesOn = b Then Exit Sub
        SyncLock m_MyLock
            m_GoodBadLog.Clear()
            m_GoodBadLog.Enqueue(New BitArray(m_MaxChannels))  ' add empty set 
        End SyncLock
        m_ZonesOn = b
    End Sub

    ' Data Flow
    Public Function RecentBadCurve(ByVal no As Integer) As Boolean
        SyncLock m_MyLock
            ' Scans the last six entries, including the current cycle. The i >= 0 guard handles a
            ' shorter log: with 3 entries, i runs from -3 to 2 and only entries 0 to 2 are
            ' checked.
            For i As Integer = m_GoodBadLog.Count - 6 To m_GoodBadLog.Count - 1
                If i >= 0 AndAlso m_GoodBadLog(i)(no - 1) Then Return True
            Next
            Return False
        End SyncLock
    End Function

End Class
