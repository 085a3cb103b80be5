''' <summary>
''' One valve-gate channel of the NVS board, numbered like NVSChannel.No (1-based).
''' </summary>
Public Class NVSValve
    Private m_No As Integer

    Friend Sub New(ByVal No As Integer)
        m_No = No
    End Sub

    Public ReadOnly Property No() As Integer
        Get
            Return m_No
        End Get
    End Property
End Class

''' <summary>
''' The board's channel slots. The configuration is taken from the active mould's NVS channels each
''' time it is sent, so a mould change needs only NVSController.SendConfig.
''' </summary>
Public Class NVSValves
    Private m_Valves As New List(Of NVSValve)

    ' Layout of bytes 12..4017 of the configuration packet, worked out from NVSController and
    ' NVSChannel: bytes 1..11 are the header (3..4 sensor length in 0.1 mm, big-endian), and a
    ' channel holds five open/close steps of one decimal. So one record per channel slot, slot n at
    ' 12 + (n - 1) * 27: [0] channel no, [1] 255 active / 0, then per step 1..5
    ' [type (NVSController.eStepType: None when the step is undefined, else Time_Relative or
    ' Way_Relative by the control type), open hi, lo, close hi, lo], values in tenths (0.1 s or
    ' 0.1 mm, as the sensor length) as signed 16 bit, big-endian. Unused bytes stay 0.
    Private Const FirstRecordByte As Integer = 12
    Private Const RecordSize As Integer = 27
    Private Const StepCount As Integer = 5

    Public Sub New(ByVal MaxChannelCount As Integer)
        For No As Integer = 1 To MaxChannelCount
            m_Valves.Add(New NVSValve(No))
        Next
    End Sub

    Public Function GetChannelByNo(ByVal No As Integer) As NVSValve
        Return m_Valves.Find(Function(v As NVSValve) v.No = No)
    End Function

    Public Sub GetWagoArray(ByRef b As Byte(), ByVal ControlType As NVSController.eControlType)
        Dim ActiveTool As Tool = clsMain.Base.Tools.ActiveTool
        If ActiveTool Is Nothing Then Exit Sub

        Dim StepType As NVSController.eStepType = NVSController.eStepType.Way_Relative
        If ControlType = NVSController.eControlType.Time_WithoutEndContacts Or ControlType = NVSController.eControlType.Time_WithEndContacts Then
            StepType = NVSController.eStepType.Time_Relative
        End If

        For Each Ch As NVSChannel In ActiveTool.NVSChannels
            Dim Pos As Integer = FirstRecordByte + (Ch.No - 1) * RecordSize
            If GetChannelByNo(Ch.No) Is Nothing Or Pos + RecordSize > b.Length Then Continue For

            b(Pos) = Ch.No
            b(Pos + 1) = CByte(Ch.IsActive)
            For StepNo As Integer = 1 To StepCount
                Dim p As Integer = Pos + 2 + (StepNo - 1) * 5
                If Ch.isOpenCloseStepDefined(StepNo) Then b(p) = StepType
                PutTenths(b, p + 1, Ch.GetOpenValue(StepNo))
                PutTenths(b, p + 3, Ch.GetCloseValue(StepNo))
            Next
        Next
    End Sub

    Private Sub PutTenths(ByVal b As Byte(), ByVal Pos As Integer, ByVal Value As Decimal)
        Dim Raw As Short = CShort(Math.Round(Value * 10D))
        b(Pos) = BitConverter.GetBytes(Raw)(1)
        b(Pos + 1) = BitConverter.GetBytes(Raw)(0)
    End Sub
End Class
