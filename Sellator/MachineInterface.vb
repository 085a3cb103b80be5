''' <summary>
''' Starts the machine interfaces chosen in the settings and answers their requests from the
''' active mould and the settings. The main window calls Start after Base exists and Close on exit.
''' </summary>
Public Class MachineInterface
    ''' <summary>
    ''' Port handed to a serial protocol's Init; the settings hold none.
    ''' </summary>
    Private Const SerialPortName As String = "/dev/ttyS1"

    ''' <summary>
    ''' Catalog built by Start around the Base it is given; it is Nothing until the first Start, and
    ''' so is the Protocols property.
    ''' </summary>
    Private Shared m_Protocols As Protocols
    ''' <summary>
    ''' Holds only protocols whose Init succeeded and that have HandleRequest attached; Close
    ''' detaches these and empties the list again.
    ''' </summary>
    Private Shared m_Started As New List(Of IProtocol)

    Public Shared ReadOnly Property Protocols As Protocols
        Get
            Return m_Protocols
        End Get
    End Property

    Public Shared ReadOnly Property StartedProtocols As List(Of IProtocol)
        Get
            Return m_Started
        End Get
    End Property

    ''' <summary>
    ''' Creates the catalog with Base as the kernel and starts the serial and the Ethernet
    ''' protocol selected in the settings (1-based index, 0 = none), each only when licensed.
    ''' </summary>
    Public Shared Sub Start(Base As SellatorBase)
        ' Calling Start again first detaches and closes the protocols of the previous call, so no
        ' handler is attached twice. On the first call the list is empty and nothing happens.
        Close()
        m_Protocols = New Protocols(Base)
        With Base.SystemSettings
            StartProtocol(m_Protocols.GetSerialProtocolByIndex(.ProtocolSerial), SerialPortName, .ProtocolSettingsSerial)
            ' The Ethernet protocol gets an empty port string.
            StartProtocol(m_Protocols.GetEthernetProtocolByIndex(.ProtocolEthernet), "", .ProtocolSettingsEthernet)
        End With
    End Sub

    Private Shared Sub StartProtocol(Protocol As IProtocol, Port As String, SettingString As String)
        ' A missing or unlicensed protocol is skipped without a handler being attached.
        If Protocol Is Nothing OrElse Not m_Protocols.isProtocolLicenced(Protocol.ProtocolTyp) Then Exit Sub
        If SettingString = "" Then SettingString = Protocol.DefaultSettingString
        ' The handler is attached before Init, so a request raised during Init already reaches
        ' HandleRequest; a failed Init detaches it again.
        AddHandler Protocol.RequestFromDevice, AddressOf HandleRequest
        ' Device ID, zone count and first display zone are read from clsMain.Base, not from the
        ' Base given to Start.
        With clsMain.Base.SystemSettings
            If Protocol.Init(.DeviceID, .DeviceZoneCount, Port, SettingString, .FirstDisplayZoneNo) Then
                m_Started.Add(Protocol)
            Else
                RemoveHandler Protocol.RequestFromDevice, AddressOf HandleRequest
            End If
        End With
    End Sub

    Public Shared Sub Close()
        For Each Protocol As IProtocol In m_Started
            RemoveHandler Protocol.RequestFromDevice, AddressOf HandleRequest
            Protocol.Close()
        Next
        ' Emptying the list keeps a second Close, or the Close inside Start, from closing the same
        ' protocols twice.
        m_Started.Clear()
    End Sub

    ''' <summary>
    ''' RequestFromDevice handler: every zone request is answered from the zone with the request's
    ''' number in the active mould, or from the settings; what cannot be served stays not rrOK.
    ''' Written values are saved at the end.
    ''' </summary>
    Public Shared Sub HandleRequest(ByRef Req As DeviceRequest)
        Dim Base As SellatorBase = clsMain.Base
        ' The flags collect changes so that tool and settings are each saved once, after every
        ' zone request is handled.
        Dim ToolChanged As Boolean = False
        Dim SettingsChanged As Boolean = False
        ' Called on every request, even when none of its zone requests can be served.
        Base.SystemState.NewInterfaceConnection()

        For Each zr As ZoneRequest In Req.ZoneRequests
            Try
                ' Only a permanent write counts as a write; any other request type is handled as a
                ' read.
                Dim isWrite As Boolean = (zr.RequestTyp = ZoneRequest.eRequestTyp.rtWriteParameterPermanent)
                Dim Tool As Tool = Base.Tools.ActiveTool
                Dim Zone As Zone = Nothing
                ' Zone stays Nothing without an active mould or without a zone of that number, and
                ' then every zone-bound parameter ends as rrNotSupported.
                If Tool IsNot Nothing Then Zone = Tool.GetZoneByNo(zr.DeviceNo)
                Dim ok As Boolean = False

                Select Case zr.ParameterTyp
                    Case ZoneRequest.eParameterTyp.ptFanucActualValue
                        ' In a one-line If the statements after the colon belong to Then, so ok is
                        ' set only when the value was read. Writes to the actual value are
                        ' refused.
                        If Zone IsNot Nothing And Not isWrite Then zr.Value = Zone.TempActualValueDisplay : ok = True
                    Case ZoneRequest.eParameterTyp.ptFanucSetPoint
                        If Zone IsNot Nothing And Not isWrite Then zr.Value = Zone.TempSetPointDisplay : ok = True
                    Case ZoneRequest.eParameterTyp.ptFanucLimitValueHigh
                        If Zone IsNot Nothing Then
                            If isWrite Then
                                ' The written value is turned back from the display unit with
                                ' GetSystemTempDiffOnly, the reverse of the read branch.
                                Zone.InterfaceTempUpperLevel = Base.GetSystemTempDiffOnly(zr.Value)
                                ToolChanged = True
                            Else
                                zr.Value = Base.GetDisplayTempDiffOnly(Zone.InterfaceTempUpperLevel)
                            End If
                            ok = True
                        End If
                    Case ZoneRequest.eParameterTyp.ptFanucLimitValueLow
                        ' Unlike the high limit, the low limit can only be read.
                        If Zone IsNot Nothing And Not isWrite Then zr.Value = Base.GetDisplayTempDiffOnly(Zone.InterfaceTempLowerLevel) : ok = True
                    Case ZoneRequest.eParameterTyp.ptFanucOutputPower
                        If Zone IsNot Nothing And Not isWrite Then zr.Value = Zone.RateLevelActual : ok = True
                    Case ZoneRequest.eParameterTyp.ptFanucAdaption
                        If Zone IsNot Nothing Then
                            If isWrite Then
                                ' Any nonzero value sets the request flag and 0 clears it; a read
                                ' reports 1 while a request waits or an adaption runs.
                                Zone.hasAdaptionRequestFlag = (zr.Value <> 0)
                                ToolChanged = True
                            Else
                                zr.Value = If(Zone.hasAdaptionRequestFlag OrElse Zone.isAdaptionInProcess, 1, 0)
                            End If
                            ok = True
                        End If
                    Case ZoneRequest.eParameterTyp.ptElotechSensor
                        ' sent as a whole number, but the protocol divides every written value by 10
                        If isWrite Then
                            ' Example: sensor type 3 arrives as 0.3 and 0.3 * 10 rounds to 3. A
                            ' number that is not an eSensorType member leaves ok False.
                            Dim Typ As Integer = CInt(Math.Round(zr.Value * 10))
                            If [Enum].IsDefined(GetType(SellatorBase.eSensorType), Typ) Then
                                Base.SystemSettings.SensorType = CType(Typ, SellatorBase.eSensorType)
                                SettingsChanged = True
                                ok = True
                            End If
                        Else
                            zr.Value = CInt(Base.SystemSettings.SensorType) : ok = True
                        End If
                    Case ZoneRequest.eParameterTyp.ptFanucTempUnit
                        If isWrite Then
                            ' There is no scaling by 10 here, and the value must be whole: 1.0
                            ' passes, while 1.4 rounds to 1 but fails Unit = zr.Value and is
                            ' refused.
                            Dim Unit As Integer = CInt(Math.Round(zr.Value))
                            If [Enum].IsDefined(GetType(SellatorBase.eTempUnit), Unit) And Unit = zr.Value Then
                                Base.SystemSettings.TempUnit = CType(Unit, SellatorBase.eTempUnit)
                                SettingsChanged = True
                                ok = True
                            End If
                        Else
                            zr.Value = CInt(Base.SystemSettings.TempUnit) : ok = True
                        End If
                    Case ZoneRequest.eParameterTyp.ptElotechSoftwareVersion
                        ' Every digit of the version is joined, for example "2.1.5" to 215. With
                        ' no digits the request is refused; a digit string too long for CInt
                        ' throws and ends as rrNotSupported.
                        Dim Digits As String = New String(("" & SellatorBase.SoftwareVersion).Where(Function(c) Char.IsDigit(c)).ToArray)
                        If Not isWrite And Digits <> "" Then zr.Value = CInt(Digits) : ok = True
                End Select

                ' Parameter types that no Case handles leave ok False.
                zr.RequestResult = If(ok, ZoneRequest.eRequestResult.rrOK, ZoneRequest.eRequestResult.rrNotSupported)
            Catch ex As Exception
                ' A failure affects only this zone request; the loop goes on with the next one.
                zr.RequestResult = ZoneRequest.eRequestResult.rrNotSupported
            End Try
        Next

        Try
            If ToolChanged Then Base.Tools.ActiveTool.Save()
            If SettingsChanged Then Base.SystemSettings.Save()
        Catch ex As Exception
            ' not saved: the write is not permanent
            For Each zr As ZoneRequest In Req.ZoneRequests
                ' The written values stay in memory; only the results of every permanent write,
                ' the ones that did not change anything included, report the failure.
                If zr.RequestTyp = ZoneRequest.eRequestTyp.rtWriteParameterPermanent Then zr.RequestResult = ZoneRequest.eRequestResult.rrNotSupported
            Next
        End Try
    End Sub
End Class
