' Keeps one channel's sampled curves: the current cycle, the two most recent finished cycles and
' an optional reference curve with upper and lower envelopes derived from it. Each sample appended
' during a cycle is checked against the envelopes, and the first violation in a cycle marks the
' curve bad and notifies the parent DMSData once. MoveCurrentToHistoric ends a cycle and rearms
' that notification. Settings exist in three tiers (main, primary dialog, secondary dialog) copied
' between each other by cloning. A private lock guards the value lists and bounds but not the
' settings.
Imports System.Xml

Public Class DMSChannel
    Private m_MyLock As New Object
    Private m_ParentData As DMSData = Nothing
    Private m_ReferenceValues As New List(Of Decimal)
    Private m_CurrentValues As New List(Of Decimal)
    ''' <summary>
    ''' Newest finished cycle first; MoveCurrentToHistoric caps it at two entries.
    ''' </summary>
    Private m_HistoryValues As New List(Of List(Of Decimal))
    Private m_No As Integer

    Private m_ChangesMade As Boolean = False
    Private m_BadCurve As Boolean = False
    Private m_UpperBound As New List(Of Decimal)
    Private m_LowerBound As New List(Of Decimal)
    Private m_MaximumPressure As Integer = 0

    ''' <summary>
    ''' Stays True until the first bad sample of a cycle, so the parent is notified at most once per
    ''' cycle.
    ''' </summary>
    Private m_NewCycle As Boolean = True
    ''' <summary>
    ''' Holds only the latest MaximumBadCountReferenceCount results, oldest first.
    ''' </summary>
    Private m_GoodBadHist As New Queue(Of Boolean)
    Private m_Settings As New ChannelSettings
    Private m_PrimaryDialogSettings As New ChannelSettings
    Private m_SecondaryDialogSettings As New ChannelSettings
    Private m_isReferenceSet As Boolean
    ' DMSChannel
    ReadOnly Property MaximumPressure As Integer
        Get
            Return (m_MaximumPressure)
        End Get
    End Property
    Public Sub New(No As Integer, DMSParent As DMSData)
        ' Wird im xml File nicht geführt da er sich in Zyklen aufbaut 
        m_ParentData = DMSParent
        m_No = No
        ' Two empty lists are seeded so HistoryValues(0) exists and AvailibleHistoryCount is 2
        ' before any cycle has finished.
        For i As Integer = 0 To 1
            m_HistoryValues.Add(New List(Of Decimal))
        Next
    End Sub
    Public Sub Save(ByVal xmlWriter As XmlWriter)
        With xmlWriter
            .WriteStartElement("DMSChannel")
            .WriteAttributeString("No", No.ToString())
            .WriteAttributeString("Sensitivity", m_Settings.Sensitivity)
            .WriteAttributeString("RefZone", m_Settings.RefZoneNo)
            ' Uses the current culture's number format, so the decimal separator written to the
            ' file depends on the machine's culture.
            Dim format As System.Globalization.NumberFormatInfo = System.Globalization.NumberFormatInfo.CurrentInfo.Clone()
            Dim values() As String = (From x In m_ReferenceValues Select x.ToString(format)).ToArray
            Dim text As String = String.Join(" ", values)
            .WriteAttributeString("ReferenceValues", text)
            .WriteAttributeString("LowerBound", Settings.GoodBadLowerMaxPressureDifference)
            .WriteAttributeString("UpperBound", Settings.GoodBadUpperMaxPressureDifference)
            .WriteEndElement()
        End With
        ' A save counts as persisting all pending changes.
        m_ChangesMade = False
    End Sub
    Public Function AvailibleHistoryCount() As Integer
        Return (m_HistoryValues.Count)
    End Function
    ''' <summary>
    ''' Dialog edits flow Secondary to Primary to main Settings; each step clones, so the tiers
    ''' never share an object.
    ''' </summary>
    Public Sub ApplySecondaryToPrimaryDialogDisplaySettings()
        m_PrimaryDialogSettings = m_SecondaryDialogSettings.Clone
    End Sub
    Public Sub ApplyPrimaryToMainDialogDisplaySettings()
        m_Settings = m_PrimaryDialogSettings.Clone
    End Sub
    ''' <summary>
    ''' Discards both dialog tiers' edits by recopying from the main settings.
    ''' </summary>
    Public Sub ResetPrimaryDialogSettings()
        m_PrimaryDialogSettings = m_Settings.Clone
        m_SecondaryDialogSettings = m_Settings.Clone
    End Sub
    Public Sub ResetSecondaryDialogSettings()
        m_SecondaryDialogSettings = m_PrimaryDialogSettings.Clone
    End Sub
    ReadOnly Property BadCurve As Boolean
        Get
            Return m_BadCurve
        End Get
    End Property
    Public Sub MoveCurrentToHistoric()
        SyncLock m_MyLock
            ' The finished list object itself moves into history and a fresh list replaces it, so
            ' later appends never touch history.
            m_HistoryValues.Insert(0, m_CurrentValues)
            m_CurrentValues = New List(Of Decimal)
            If m_HistoryValues.Count > 2 Then
                m_HistoryValues.RemoveAt(m_HistoryValues.Count - 1)
            End If
            ' Clears the per-cycle state so the next cycle starts good with a zero maximum and can
            ' notify again.
            m_BadCurve = False
            m_MaximumPressure = 0
            m_NewCycle = True
        End SyncLock
    End Sub
    ReadOnly Property No As Integer
        Get
            Return m_No
        End Get
    End Property
    ReadOnly Property Settings As ChannelSettings
        Get
            Return m_Settings
        End Get
    End Property
    ReadOnly Property PrimaryDialogSettings As ChannelSettings
        Get
            Return m_PrimaryDialogSettings
        End Get
    End Property
    ReadOnly Property SecondaryDialogSettings As ChannelSettings
        Get
            Return m_SecondaryDialogSettings
        End Get
    End Property
    Public Sub SetCurrentAsReference()
        ' A current curve with at most 90% of MaxEntries counts as incomplete and the last
        ' finished cycle is used instead; with MaxEntries 1000, 900 samples picks history, 901
        ' picks current.
        If m_CurrentValues.Count <= m_ParentData.MaxEntries * 0.9 Then
            SetReferenceValues(m_HistoryValues(0), True)
        Else
            SetReferenceValues(m_CurrentValues.ToList, True)
        End If
    End Sub
    ReadOnly Property IsReferenceSet As Boolean
        Get
            Return m_isReferenceSet
        End Get
    End Property
    Public Sub DelCurrentReference()
        SyncLock m_MyLock
            m_ReferenceValues.Clear()
            ' With an empty reference the bounds become empty, so AppendToCurrentValue skips its
            ' bound checks.
            CalculateBounds()
            m_isReferenceSet = False
            m_ChangesMade = True
        End SyncLock
    End Sub
    ReadOnly Property UpperBound As List(Of Decimal)
        Get
            Return m_UpperBound
        End Get
    End Property
    ReadOnly Property LowerBound As List(Of Decimal)
        Get
            Return m_LowerBound
        End Get
    End Property

    Public Sub CalculateBounds()
        ' The parent's timing difference sets the window width, and this channel's pressure
        ' differences set the vertical offsets.
        m_UpperBound = CalculateOffsetCurve(m_ReferenceValues, m_ParentData.GoodBadMaxTimingDifference, m_Settings.GoodBadUpperMaxPressureDifference, False)
        m_LowerBound = CalculateOffsetCurve(m_ReferenceValues, m_ParentData.GoodBadMaxTimingDifference, m_Settings.GoodBadLowerMaxPressureDifference, True)
    End Sub
    Property ChangesMade As Boolean
        Get
            Return m_ChangesMade
        End Get
        Set(value As Boolean)
            m_ChangesMade = value
        End Set
    End Property
    ReadOnly Property ReferenceValuesCopy As List(Of Decimal)
        Get
            SyncLock m_MyLock
                Return m_ReferenceValues.ToList
            End SyncLock
        End Get
    End Property
    ReadOnly Property CurrentValuesCopy As List(Of Decimal)
        Get
            SyncLock m_MyLock
                Return m_CurrentValues.ToList
            End SyncLock
        End Get
    End Property
    ReadOnly Property HistoryValuesCopy As List(Of List(Of Decimal))
        Get
            SyncLock m_MyLock
                ' Only the outer list is new; the inner lists are the same objects held in
                ' history.
                Return m_HistoryValues.ToList
            End SyncLock
        End Get
    End Property

    ReadOnly Property GoodBadIsActive As Boolean
        Get
            Return IsReferenceSet
        End Get
    End Property
    Public Sub SetReferenceValues(ByVal Reference As List(Of Decimal), Optional ByVal SetChangesMade As Boolean = True)
        SyncLock m_MyLock
            ' Copies the list so later changes by the caller don't alter the reference.
            m_ReferenceValues = Reference.ToList
            CalculateBounds()
            m_isReferenceSet = True
            If SetChangesMade Then
                m_ChangesMade = True
            End If
        End SyncLock
    End Sub
    Public Sub AppendToCurrentValue(ByVal value As Decimal)
        SyncLock m_MyLock
            m_CurrentValues.Add(value)
            ' Samples past the bound length are never checked; touching a bound exactly also
            ' counts as bad, e.g. a lower bound of 100 and a value of 100.
            If m_LowerBound.Count >= m_CurrentValues.Count Then
                If value <= m_LowerBound(m_CurrentValues.Count - 1) Then
                    m_BadCurve = True
                End If
                If value >= m_UpperBound(m_CurrentValues.Count - 1) Then
                    m_BadCurve = True
                End If
            End If
            If m_NewCycle And m_BadCurve Then
                m_NewCycle = False
                ' The parent receives this channel's number.
                m_ParentData.NewBadCurve(No)
            End If
            ' The result is a Decimal assigned to an Integer field, so it is rounded to a whole
            ' number.
            m_MaximumPressure = Math.Max(m_MaximumPressure, value)
        End SyncLock
    End Sub

    Public Sub NewGoodBadCurve(ByVal isBad As Boolean)
        m_GoodBadHist.Enqueue(isBad)
        ' Trims from the front, so only the newest entries survive.
        While m_GoodBadHist.Count > m_ParentData.MaximumBadCountReferenceCount
            m_GoodBadHist.Dequeue()
        End While
    End Sub

    Public Sub ClearReference()
        SyncLock m_MyLock
            m_ReferenceValues = New List(Of Decimal)
            CalculateBounds()
            m_isReferenceSet = False
        End SyncLock
        ' Set after the lock is released, unlike DelCurrentReference.
        m_ChangesMade = True
    End Sub
    ''' <summary>
    ''' Builds a sliding-window envelope: for each index it takes the max (upper) or min (lower) of
    ''' neighbours within XOffset, shifted by YOffset; data {10,20,30}, XOffset 1, YOffset 5 gives
    ''' upper {25,35,35} and lower {5,5,15}.
    ''' </summary>
    Private Function CalculateOffsetCurve(ByVal data As List(Of Decimal), ByVal XOffset As Integer, ByVal YOffset As Integer, ByVal isLower As Boolean)
        Dim offsetcurve As New List(Of Decimal)
        For i As Integer = 0 To data.Count - 1
            ' Held as Integer, so Decimal results are rounded; the upper start of 0 means an upper
            ' bound is never below 0.
            Dim boundvalue As Integer
            If isLower Then
                boundvalue = Integer.MaxValue
            Else
                boundvalue = 0
            End If
            Dim minIndex As Integer
            minIndex = i - XOffset
            For j As Integer = minIndex To i + XOffset
                ' Window positions outside the data are skipped, so edge indexes use a narrower
                ' window.
                If Not ((j < 0) Or (j > data.Count - 1)) Then
                    If isLower Then
                        boundvalue = Math.Min(boundvalue, data(j) - YOffset)
                    Else
                        boundvalue = Math.Max(boundvalue, data(j) + YOffset)
                    End If
                End If
            Next
            offsetcurve.Add(boundvalue)
        Next
        Return (offsetcurve)
    End Function

End Class
''' <summary>
''' Per-channel display flags plus the sensitivity, reference zone and good/bad pressure thresholds;
''' Clone gives each settings tier its own copy.
''' </summary>
Public Class ChannelSettings
    Public GlobalVisible As Boolean
    Public ShowCurrent As Boolean = True
    Public ShowRef As Boolean
    Public Sensitivity As Decimal = 10
    Public RefZoneNo As Integer = 0
    Public GoodBadLowerMaxPressureDifference As Integer = 50
    Public GoodBadUpperMaxPressureDifference As Integer = 50
    ''' <summary>
    ''' Visibility per history age; ages never set read as False.
    ''' </summary>
    Private m_ShowHist As New Dictionary(Of Integer, Boolean)
    ' ChannelSettings
    Default Property ShowHistoric(ByVal Age As Integer) As Boolean
        Get
            If m_ShowHist.ContainsKey(Age) Then
                Return (m_ShowHist(Age))
            Else
                Return (False)
            End If
        End Get
        Set(value As Boolean)
            m_ShowHist(Age) = value
        End Set
    End Property
    ''' <summary>
    ''' Only the display flags are reset; GlobalVisible, Sensitivity, RefZoneNo and the thresholds
    ''' keep their values.
    ''' </summary>
    Public Sub Reset()
        ShowCurrent = True
        ShowRef = False
        m_ShowHist = New Dictionary(Of Integer, Boolean)
    End Sub
    Public Function Clone() As ChannelSettings
        Dim cs As New ChannelSettings
        cs.GlobalVisible = GlobalVisible
        cs.ShowCurrent = ShowCurrent
        cs.ShowRef = ShowRef
        cs.ShowCurrent = ShowCurrent
        ' A new dictionary so toggling history visibility on the clone doesn't affect the source.
        cs.m_ShowHist = New Dictionary(Of Integer, Boolean)(m_ShowHist)
        cs.Sensitivity = Sensitivity
        cs.RefZoneNo = RefZoneNo
        cs.GoodBadLowerMaxPressureDifference = GoodBadLowerMaxPressureDifference
        cs.GoodBadUpperMaxPressureDifference = GoodBadUpperMaxPressureDifference
        Return (cs)
    End Function
End Class
