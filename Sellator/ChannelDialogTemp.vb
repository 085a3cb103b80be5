''' <summary>
''' Holds a scratch copy of one channel's ten open/close values and its active flag, so a dialog can
''' edit them apart from the channel. The values form five steps: the open value sits at index
''' (step-1)*2 and the close value right after it. Steps 1 to 5 are valid; for example, step 3 uses
''' indices 4 and 5.
''' </summary>
Public Class ChannelDialogTemp
    Private m_OpenCloseValues(9) As Decimal
    Private m_IsActive As Boolean = True

    Public Property IsActive() As Boolean
        Get
            Return m_IsActive
        End Get
        Set(ByVal value As Boolean)
            m_IsActive = value
        End Set
    End Property

    ''' <summary>
    ''' Copies element by element, so later edits here leave the source array untouched; the source
    ''' needs at least ten entries.
    ''' </summary>
    Friend Sub New(ByVal OpenCloseValues() As Decimal)
        For Idx As Integer = 0 To 9
            m_OpenCloseValues(Idx) = OpenCloseValues(Idx)
        Next
    End Sub

    ''' <summary>
    ''' Zeroes every open and close value but leaves IsActive as it is.
    ''' </summary>
    Public Sub ResetToProcessControl()
        For Idx As Integer = 0 To m_OpenCloseValues.Count - 1
            m_OpenCloseValues(Idx) = 0
        Next
    End Sub

    Public Function GetOpenValue(ByVal OpenCloseStep As Integer) As Decimal
        Dim Idx As Integer = (OpenCloseStep - 1) * 2
        Return m_OpenCloseValues(Idx)
    End Function

    Public Sub SetOpenValue(ByVal OpenCloseStep As Integer, ByVal Value As Decimal)
        Dim Idx As Integer = (OpenCloseStep - 1) * 2
        m_OpenCloseValues(Idx) = Value
    End Sub

    Public Function GetCloseValue(ByVal OpenCloseStep As Integer) As Decimal
        Dim Idx As Integer = ((OpenCloseStep - 1) * 2) + 1
        Return m_OpenCloseValues(Idx)
    End Function

    Public Sub SetCloseValue(ByVal OpenCloseStep As Integer, ByVal Value As Decimal)
        Dim Idx As Integer = ((OpenCloseStep - 1) * 2) + 1
        m_OpenCloseValues(Idx) = Value
    End Sub
End Class
