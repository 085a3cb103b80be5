Imports System.IO

''' <summary>
''' Service settings from System/AdvancedSettings.ini, one "Name=Value" line each (the format of
''' Moxa.def and ModBusFTP.def). A name missing from the file, or a missing file, counts as not
''' defined; undefined switches read False.
''' </summary>
Public Class AdvancedSettings
    ''' <summary>
    ''' Kept so that WriteConfig writes back to the same path, which creates the file if it was
    ''' missing when the settings were read.
    ''' </summary>
    Private m_FileName As String
    ''' <summary>
    ''' Names are compared without case, so "ShowCursor" and "showcursor" are one setting. If a name
    ''' appears twice in the file, the later line wins.
    ''' </summary>
    Private m_Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal FileName As String)
        m_FileName = FileName
        ' With no file, the dictionary stays empty, so every IsDefined property reads False and
        ' every switch reads False.
        If Not File.Exists(FileName) Then Return
        For Each NextLine As String In File.ReadAllLines(FileName)
            ' Only lines that split into exactly two parts are kept. A line without "=" or with a
            ' second "=" (for example "A=b=c", which gives three parts) is skipped. "Name=" is
            ' kept with an empty value, so it counts as defined but its switch reads False.
            Dim strPara As String() = NextLine.Split("="c)
            If strPara.Length = 2 AndAlso strPara(0).Trim <> "" Then m_Values(strPara(0).Trim) = strPara(1).Trim
        Next
    End Sub

    Private Function isDefined(ByVal Name As String) As Boolean
        Return m_Values.ContainsKey(Name)
    End Function

    Private Property Switch(ByVal Name As String) As Boolean
        Get
            ' Only "1" or "true" in any case reads True. Any other text, such as "yes" or "2",
            ' reads False.
            Return isDefined(Name) AndAlso (m_Values(Name) = "1" OrElse m_Values(Name).ToUpper = "TRUE")
        End Get
        Set(ByVal value As Boolean)
            ' Setting a switch also defines it, so WriteConfig will write it. The change stays in
            ' memory until WriteConfig is called.
            m_Values(Name) = IIf(value, "1", "0")
        End Set
    End Property

    Public ReadOnly Property IsDefiniedIgnoreAtError As Boolean
        Get
            Return isDefined("IgnoreAtError")
        End Get
    End Property
    Public ReadOnly Property IgnoreAtError As Boolean
        Get
            Return Switch("IgnoreAtError")
        End Get
    End Property
    Public ReadOnly Property DetectOnlyUnderCurrent As Boolean
        Get
            Return Switch("DetectOnlyUnderCurrent")
        End Get
    End Property
    Public ReadOnly Property IsDefinedOffsetForSetPoint As Boolean
        Get
            Return isDefined("OffsetForSetPoint")
        End Get
    End Property
    Public ReadOnly Property OffsetForSetPoint As Boolean
        Get
            Return Switch("OffsetForSetPoint")
        End Get
    End Property
    Public ReadOnly Property isDefinedShowCursor As Boolean
        Get
            Return isDefined("ShowCursor")
        End Get
    End Property
    Public ReadOnly Property ShowCursor As Boolean
        Get
            Return Switch("ShowCursor")
        End Get
    End Property
    Public Property ExtraDebugButtons As Boolean
        Get
            Return Switch("ExtraDebugButtons")
        End Get
        Set(ByVal value As Boolean)
            Switch("ExtraDebugButtons") = value
        End Set
    End Property
    Public Property isSimulation As Boolean
        Get
            Return Switch("isSimulation")
        End Get
        Set(ByVal value As Boolean)
            Switch("isSimulation") = value
        End Set
    End Property

    ''' <summary>
    ''' Writes every defined value back, one "Name=Value" line each.
    ''' </summary>
    Public Sub WriteConfig()
        ' Only the entries held in m_Values are written. Lines skipped while reading are not kept,
        ' so they are lost when the file is rewritten.
        File.WriteAllLines(m_FileName, (From kv In m_Values Select kv.Key & "=" & kv.Value).ToArray)
    End Sub
End Class
