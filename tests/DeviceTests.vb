''' <summary>
''' CANBusValue's request cycle and SDO frames, CANBusValues' lookups and DeviceZone's rules, without
''' the CAN bus. The identifiers are the ones DRV_TR16.Init defines.
''' </summary>
Public Class DeviceTests

    ''' <summary>
    ''' The shared constructor runs once, before the first test of the class uses CANBusValue. Each
    ''' definition gives the object index, the write and read command bytes and a factor. The factor
    ''' multiplies on write and divides on read: 10 for the setpoint, 100 for the line current and 1
    ''' for the rest.
    ''' </summary>
    Shared Sub New()
        Device.DefineCANBusIdentifier(CANBusValue.eValueType.HeatingTempSetpoint, &H7450, &H2B, &H40, True, 10)
        Device.DefineCANBusIdentifier(CANBusValue.eValueType.LineCurrent, &H2400, &H2B, &H40, True, 100)
        Device.DefineCANBusIdentifier(CANBusValue.eValueType.Phase1Zones, &H1500, &H22, &H40, True, 1)
        Device.DefineCANBusIdentifier("ZoneMode", &H2421, &H2F, &H0, False, 1)
    End Sub

    <Fact>
    Public Sub WriteCycleSendsValueTimesFactorToTheZonesSubIndex()
        ' Zone 6 is the second zone of its controller: sub-index 2.
        Dim v As New CANBusValue(CANBusValue.eValueType.HeatingTempSetpoint, 6)
        ' SendWriteRequest only stores the value and marks it as ready to send. Nothing goes out
        ' until a sender takes the frame from GetWriteCmd.
        v.SendWriteRequest(250.5)
        Assert.Equal(CANBusValue.eValueRequestState.Write_DataAvailible, v.ValueRequestState)

        ' The frame is the command byte, then the index low byte first (0x7450 becomes 50 74),
        ' then the sub-index, then the data low byte first. 250.5 times 10 is 2505, which is
        ' 0x09C9, so the data bytes are C9 09.
        Assert.Equal(New Byte() {&H2B, &H50, &H74, 2, &HC9, &H9, 0, 0}, v.GetWriteCmd())
        ' The test sets the state a transmission leaves, so that ConfirmWrite finds the request
        ' sent.
        v.ValueRequestState = CANBusValue.eValueRequestState.WriteRequest_Send
        v.ConfirmWrite()

        Assert.Equal(CANBusValue.eValueRequestState.Read_HasValue, v.ValueRequestState)
        ' Value(True) hands out the confirmed value and also consumes it, so the state drops back
        ' to Void.
        Assert.Equal(250.5, v.Value(True))
        Assert.Equal(CANBusValue.eValueRequestState.Void, v.ValueRequestState)
    End Sub

    <Fact>
    Public Sub ReadCycleDividesTheReplyByTheFactor()
        Dim v As New CANBusValue(CANBusValue.eValueType.LineCurrent, 1)
        v.SendReadRequest()
        Assert.Equal(CANBusValue.eValueRequestState.Read_DataAvailible, v.ValueRequestState)
        ' The read frame carries the read command 0x40 and the zone's sub-index, with the data
        ' bytes left at zero.
        Assert.Equal(New Byte() {&H40, &H0, &H24, 1, 0, 0, 0, 0}, v.GetReadCmd())
        v.ValueRequestState = CANBusValue.eValueRequestState.WriteRequest_Send

        ' 0x04E2 = 1250 hundredths of an ampere.
        v.ConfirmRead(New Byte() {&H4B, &H0, &H24, 1, &HE2, &H4, 0, 0})

        Assert.Equal(CANBusValue.eValueRequestState.Read_HasValue, v.ValueRequestState)
        ' The reply's data bytes E2 04 give 1250, and 1250 divided by 100 is 12.5. Value(False)
        ' reads without consuming, so the state stays Read_HasValue.
        Assert.Equal(12.5, v.Value(False))
        Assert.Equal(CANBusValue.eValueRequestState.Read_HasValue, v.ValueRequestState)
    End Sub

    <Fact>
    Public Sub ValueBytesFollowTheCommandsSize()
        ' 2F: one byte; 2B: two bytes of a negative value, nothing beyond; 22: four bytes, sub 0.
        Dim mode As New CANBusValue("ZONEMODE", 3)
        mode.SendWriteRequest(2)
        ' With command 0x2F only byte 4 carries the value, and the other three data bytes stay
        ' zero.
        Assert.Equal(New Byte() {&H2F, &H21, &H24, 3, 2, 0, 0, 0}, mode.GetWriteCmd())

        Dim sp As New CANBusValue(CANBusValue.eValueType.HeatingTempSetpoint, 4)
        sp.SendWriteRequest(-1)
        ' -1 times 10 is -10, which is 0xFFF6 in two bytes. Bytes 6 and 7 stay zero instead of
        ' being filled with FF.
        Assert.Equal(New Byte() {&H2B, &H50, &H74, 4, &HF6, &HFF, 0, 0}, sp.GetWriteCmd())

        Dim mask As New CANBusValue(CANBusValue.eValueType.Phase1Zones, 0)
        mask.SendWriteRequest(&H1000F)
        ' With factor 1, 0x1000F is written as four bytes low first: 0F 00 01 00.
        Assert.Equal(New Byte() {&H22, &H0, &H15, 0, &HF, 0, 1, 0}, mask.GetWriteCmd())
    End Sub

    <Fact>
    Public Sub VersionReplyGivesTheVersionText()
        Dim v As New CANBusValue(CANBusValue.eValueType.FirmwareVersion, 0)
        v.SendReadRequest()
        ' The text comes from bytes 1 to 6. Byte 0 and the trailing zero byte are not part of
        ' "TR16V2".
        v.ConfirmRead(New Byte() {0, Asc("T"), Asc("R"), Asc("1"), Asc("6"), Asc("V"), Asc("2"), 0})
        ' VersionsString(True) leaves the state at Read_HasValue, unlike Value(True).
        Assert.Equal("TR16V2", v.VersionsString(True))
        Assert.Equal(CANBusValue.eValueRequestState.Read_HasValue, v.ValueRequestState)
    End Sub

    <Fact>
    Public Sub DriverValueIsFoundWhateverTheCase()
        Dim values As New CANBusValues
        Dim publicValue As New CANBusValue(CANBusValue.eValueType.HeatingOutput, 1)
        ' The value is built with the name in upper case, although the identifier was defined as
        ' "ZoneMode".
        Dim driverValue As New CANBusValue("ZONEMODE", 1)
        values.Add(driverValue)
        values.Add(publicValue)

        ' Driver values are found by name without regard to case, and public values by their type.
        ' A name that was never added gives Nothing rather than an error.
        Assert.Same(driverValue, values.GetDriverValue("ZoneMode"))
        Assert.Same(publicValue, values.GetPublicValue(CANBusValue.eValueType.HeatingOutput))
        Assert.Null(values.GetDriverValue("ErrorReset"))
    End Sub

    <Fact>
    Public Sub ZoneErrorsAreKeptApart()
        Dim zone As New DeviceZone(1, Nothing)
        ' Each error is a separate flag. Clearing the sensor error leaves the cable break set.
        zone.UpdateSetZoneError(DeviceZone.eZoneError.zeSensorError, True)
        zone.UpdateSetZoneError(DeviceZone.eZoneError.zeCableBreak, True)
        zone.UpdateSetZoneError(DeviceZone.eZoneError.zeSensorError, False)

        Assert.False(zone.CheckZoneError(DeviceZone.eZoneError.zeSensorError))
        Assert.True(zone.CheckZoneError(DeviceZone.eZoneError.zeCableBreak))
        Assert.False(zone.CheckZoneError(DeviceZone.eZoneError.zeHeatingElementError))
    End Sub

    <Fact>
    Public Sub FirstTemperatureIsDropped()
        Dim zone As New DeviceZone(1, Nothing)
        ' The first reading after construction is dropped, so TempActual keeps its initial 0.0
        ' until the second update.
        zone.UpdateRuntimeValueTemeratur(80)
        Assert.Equal(0.0, zone.TempActual)
        zone.UpdateRuntimeValueTemeratur(81.5)
        Assert.Equal(81.5, zone.TempActual)
    End Sub

    <Theory>
    <InlineData(DeviceZone.eOperationMode.Normal, DeviceZone.eSubOperationMode.NormalError)>
    <InlineData(DeviceZone.eOperationMode.AdaptionAfterCommissioning, DeviceZone.eSubOperationMode.AdaptionStartCurrent)>
    <InlineData(DeviceZone.eOperationMode.Diagnostic, DeviceZone.eSubOperationMode.NotDefined)>
    <InlineData(DeviceZone.eOperationMode.Off, DeviceZone.eSubOperationMode.NotDefined)>
    Public Sub ModeStartsAtTheSubModeTheDriverHandles(Mode As DeviceZone.eOperationMode, Expected As DeviceZone.eSubOperationMode)
        Dim zone As New DeviceZone(1, Nothing)
        ' The zone starts at NormalOK so the assertion shows that assigning OperationMode
        ' overwrites the sub-mode. Diagnostic and Off fall back to NotDefined.
        zone.SetSubOperationMode(DeviceZone.eSubOperationMode.NormalOK)
        zone.OperationMode = Mode
        Assert.Equal(Expected, zone.SubOperationMode)
    End Sub

End Class
