' Represents one numbered channel of a Tool, with five open/close steps kept as ten decimals and
' saved as an XML element. The values travel as comma-separated tenths in the OpenCloseValues
' attribute: reading divides by 10 and saving multiplies by 10. Each setter flags the channel as
' changed and notifies the parent Tool, while Save and the XML constructor clear the flag.
' DialogTemp hands out a lazily built copy for editing, which ResetDialogTempValues discards.
Imports System.Globalization

Public Class NVSChannel
    Private m_Parent As Tool

    Private m_No As Integer
    Private m_OpenCloseValues(9) As Decimal
    Private m_ChangesMade As Boolean = False
    Private m_ChannelDialogTemp As ChannelDialogTemp

    Private m_IsActive As Boolean = True

    Public Property IsActive() As Boolean
        Get
            Return m_IsActive
        End Get
        Set(ByVal value As Boolean)
            m_IsActive = value
        End Set
    End Property

    Friend Sub New(ByVal Parent As Tool, ByVal No As Integer)
        m_No = No
        m_Parent = Parent

        ' The text "-10" parses to -1.0 as step 1's open value, so a new channel starts with step
        ' 1 defined and everything else zero; it is marked changed because it has never been
        ' saved.
        m_OpenCloseValues = GetOpenCloseValues("-10,0,0,0,0,0,0,0,0,0")
        m_ChangesMade = True
    End Sub

    Friend Sub New(ByVal Parent As Tool, ByVal Reader As System.Xml.XmlReader)
        m_Parent = Parent

        With Reader
            ' Attributes are matched by name, so their order does not matter, and unknown names
            ' are ignored.
            For Idx As Integer = 0 To .AttributeCount
                .MoveToNextAttribute()

                Select Case .Name.ToUpper
                    Case "NO"
                        m_No = .Value

                    Case "OPENCLOSEVALUES"
                        m_OpenCloseValues = GetOpenCloseValues(.Value)

                    Case "ISACTIVE"
                        ' The attribute text, written by Save through Boolean.ToString, is
                        ' converted implicitly to Boolean.
                        m_IsActive = .Value
                End Select
            Next
        End With

        m_ChangesMade = False
    End Sub

    Friend Sub Save(ByVal XMLWriter As Xml.XmlTextWriter)
        XMLWriter.WriteStartElement("NVSChannel")
        XMLWriter.WriteAttributeString("No", m_No.ToString)
        XMLWriter.WriteAttributeString("OpenCloseValues", GetOpenCloseValues(m_OpenCloseValues))
        XMLWriter.WriteAttributeString("IsActive", m_IsActive.ToString)
        XMLWriter.WriteEndElement()
        m_ChangesMade = False
    End Sub

    ''' <summary>
    ''' Missing trailing entries become 0 and entries past the tenth are ignored. Parsing uses the
    ''' invariant culture to match Save, so "15,-3" gives 1.5 and -0.3, then eight zeros.
    ''' </summary>
    Private Function GetOpenCloseValues(ByVal Values As String) As Decimal()
        Dim Splitted() As String = Values.Split(","c)
        Dim arrOpenCloseValues(9) As Decimal

        For Idx As Integer = 0 To 9
            If Idx > Splitted.Count - 1 Then
                arrOpenCloseValues(Idx) = 0
            Else
                arrOpenCloseValues(Idx) = Decimal.Parse(Splitted(Idx), CultureInfo.InvariantCulture) / 10D
            End If
        Next

        Return arrOpenCloseValues
    End Function

    ''' <summary>
    ''' Reverses the parser: each value is multiplied by 10, formatted in the invariant culture and
    ''' joined with commas, with none after the last.
    ''' </summary>
    Private Function GetOpenCloseValues(ByVal Values() As Decimal) As String
        Dim Ret As String = ""

        For Idx As Integer = 0 To 9
            Ret &= (Values(Idx) * 10D).ToString(CultureInfo.InvariantCulture)

            If Idx <> 9 Then
                Ret &= ","
            End If
        Next

        Return Ret
    End Function

    Public Sub ResetDialogTempValues()
        m_ChannelDialogTemp = Nothing
    End Sub

    ''' <summary>
    ''' Built on first access from the current values and IsActive, then reused until
    ''' ResetDialogTempValues clears it.
    ''' </summary>
    Public ReadOnly Property DialogTemp() As ChannelDialogTemp
        Get
            If m_ChannelDialogTemp Is Nothing Then
                m_ChannelDialogTemp = New ChannelDialogTemp(m_OpenCloseValues)
                m_ChannelDialogTemp.IsActive = IsActive
            End If

            Return m_ChannelDialogTemp
        End Get
    End Property

    Public ReadOnly Property ChangesMade() As Boolean
        Get
            Return m_ChangesMade
        End Get
    End Property

    Public ReadOnly Property No() As Integer
        Get
            Return m_No
        End Get
    End Property

    ''' <summary>
    ''' A step counts as defined when its open value is nonzero; the close value is not checked.
    ''' </summary>
    Public Function isOpenCloseStepDefined(ByVal OpenCloseStep As Integer) As Boolean
        Return (GetOpenValue(OpenCloseStep) <> 0D)
    End Function

    Public Function GetOpenValue(ByVal OpenCloseStep As Integer) As Decimal
        Dim Idx As Integer = (OpenCloseStep - 1) * 2

        Return m_OpenCloseValues(Idx)
    End Function

    Public Sub SetOpenValue(ByVal OpenCloseStep As Integer, ByVal Value As Decimal)
        ' Step 1 maps to index 0 and step 5 to index 8; each close value sits at the next odd
        ' index.
        Dim Idx As Integer = (OpenCloseStep - 1) * 2

        m_ChangesMade = True

        m_OpenCloseValues(Idx) = Value

        m_Parent.SetNVSChangesMade()
    End Sub

    Public Function GetCloseValue(ByVal OpenCloseStep As Integer) As Decimal
        Dim Idx As Integer = ((OpenCloseStep - 1) * 2) + 1

        Return m_OpenCloseValues(Idx)
    End Function

    Public Sub SetCloseValue(ByVal OpenCloseStep As Integer, ByVal Value As Decimal)
        Dim Idx As Integer = ((OpenCloseStep - 1) * 2) + 1

        m_ChangesMade = True
        m_OpenCloseValues(Idx) = Value

        m_Parent.SetNVSChangesMade()
    End Sub
End Class
