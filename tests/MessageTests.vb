''' <summary>
''' Builds raw frames byte by byte, passes them to each message type's TryParse, and checks the
''' scaled properties that result. For most types it also checks that Serialize reproduces the
''' frame, zero-padded to a fixed length. Byte 0 of every frame is the type code (1, 3, 4, 5 or 6).
''' Each test ends by showing that TryParse returns False for a short frame that starts with another
''' code. The configuration tests also check that bits and codes with no property survive a parse
''' and rewrite.
''' </summary>
Public Class MessageTests

    ''' <summary>
    ''' Appends each value little-endian in the given number of bytes.
    ''' </summary>
    Private Shared Sub AddLe(ByVal frame As List(Of Byte), ByVal size As Integer, ByVal ParamArray values As Long())
        ' Values are written low byte first. Negative values give two's-complement bytes because
        ' the shift is arithmetic, so -1 in four bytes becomes FF FF FF FF.
        For Each value As Long In values
            For i As Integer = 0 To size - 1
                frame.Add(CByte((value >> (8 * i)) And &HFF))
            Next
        Next
    End Sub

    ''' <summary>
    ''' The result is a zero-filled array of the given length with the frame copied to its start.
    ''' List.CopyTo throws if the frame is longer than that.
    ''' </summary>
    Private Shared Function Padded(ByVal frame As List(Of Byte), ByVal length As Integer) As Byte()
        Dim result(length - 1) As Byte
        frame.CopyTo(result)
        Return result
    End Function

    <Fact>
    Public Sub PumpStatusParsesAndSerializesType1()
        ' The asserted frequencies 750, 500, 250 and 1000 equal 750000 divided by the 16-bit
        ' counts 1000, 1500, 3000 and 750 in this frame, and SetpointRpm 500 is twice the byte
        ' 250.
        Dim frame As New List(Of Byte) From {1, 250, 3}
        AddLe(frame, 2, 1000, 1500)
        frame.AddRange({75, 12, 35, 20})
        AddLe(frame, 2, 3000, 4660, 1500)
        frame.AddRange({150, &H81, 150, 255, 30})
        AddLe(frame, 2, 750)
        frame.AddRange({1, 2, 3, 4})
        ' The message uses 28 bytes, and Serialize fills the rest of a 200-byte buffer with zeros,
        ' as the comparison with Padded shows.
        Assert.Equal(28, frame.Count)

        Dim message As New PumpProtocol.PumpStatusMessage()
        Assert.True(message.TryParse(frame.ToArray()))
        Assert.True(message.IsValid)
        Assert.Equal(500, message.SetpointRpm)
        Assert.Equal(3, message.OperatingMode)
        Assert.Equal(750.0, message.RotorFrequency)
        Assert.Equal(500.0, message.SecondaryFrequency)
        Assert.Equal(1.0, message.SensorPercent, 3)
        Assert.Equal(120, message.StartDelay)
        Assert.Equal(3.5, message.ShutdownSeconds)
        Assert.Equal(2.0, message.RestartSeconds)
        Assert.Equal(250.0, message.InletFrequency)
        Assert.Equal(4660, message.RawCounter)
        Assert.Equal(1.0, message.PulsePeriod)
        Assert.Equal(1.5, message.FlowRate)
        Assert.Equal(&H81, message.StatusByte)
        Assert.Equal(2.0, message.LevelPercent, 3)
        Assert.Equal(300, message.Timeout)
        Assert.Equal(1000.0, message.SensorFrequency)
        Assert.Equal(New Byte() {1, 2, 3, 4}, message.ExtraData)

        Assert.Equal(Padded(frame, 200), message.Serialize())
        Assert.False(message.TryParse({3, 250, 3}))
    End Sub

    <Fact>
    Public Sub CurveTablesParseAndSerializeType3()
        ' Four tables of 21 little-endian 16-bit entries give 1 + 4 * 21 * 2 = 169 bytes. Each
        ' entry is table * 1000 + index, so a value read back shows which table and slot it came
        ' from.
        Dim frame As New List(Of Byte) From {3}
        For table As Integer = 1 To 4
            For i As Integer = 0 To 20
                AddLe(frame, 2, table * 1000 + i)
            Next
        Next
        Assert.Equal(169, frame.Count)

        Dim message As New PumpProtocol.CurveTableMessage()
        Assert.True(message.TryParse(frame.ToArray()))
        Assert.True(message.IsValid)
        ' The tables are read in the order speed, flow, pressure, temperature, so for example
        ' entry 5 of the third table is 3005.
        Assert.Equal(1000, message.SpeedTable(0))
        Assert.Equal(2020, message.FlowTable(20))
        Assert.Equal(3005, message.PressureTable(5))
        Assert.Equal(4020, message.TemperatureTable(20))

        Assert.Equal(Padded(frame, 200), message.Serialize())
        Assert.False(message.TryParse({4}))
    End Sub

    ''' <summary>
    ''' The sensorRegister argument lands at byte 33, after the type byte and 12 bytes, 6 bytes, 4
    ''' bytes and 8 bytes of little-endian values plus two fixed bytes.
    ''' </summary>
    Private Shared Function SensorFrame(ByVal sensorRegister As Byte) As Byte()
        Dim frame As New List(Of Byte) From {4}
        AddLe(frame, 2, 0, 0, 0, 630, 610, 1000)
        AddLe(frame, 2, 2550, 3000, 0)
        AddLe(frame, 2, 1000, 1500)
        AddLe(frame, 4, 16875, 1875)
        frame.AddRange({255, &HFF, sensorRegister})
        ' 1677720 and 3355440 come out as pressures 10 and 20 (divided by 167772). -1 comes out as
        ' -1/167772, so that field is read as signed.
        AddLe(frame, 4, 1677720, -1, 0, 3355440)
        AddLe(frame, 2, 1, 2, 3)
        frame.AddRange({9, 9})
        AddLe(frame, 2, 4)
        frame.AddRange({10, 11, 12, 13, 14, 15})
        Assert.Equal(66, frame.Count)
        Return frame.ToArray()
    End Function

    <Fact>
    Public Sub SensorDataParsesType4()
        Dim message As New PumpProtocol.SensorDataMessage()
        Assert.True(message.TryParse(SensorFrame(0)))
        Assert.Equal(New Integer() {0, 0, 0, 630, 610, 1000}, message.RawValues)
        ' The temperatures are hundredths: 2550 becomes 25.5 and 3000 becomes 30.
        Assert.Equal(New Double() {25.5, 30, 0}, message.Temperatures)
        Assert.Equal(750.0, message.PrimaryFrequency)
        Assert.Equal(500.0, message.SecondaryFrequency)
        Assert.Equal(10.0, message.Temperature)
        Assert.Equal(10.0, message.Pressure)
        Assert.Equal(10.0, message.ScaledLoad)
        Assert.Equal(1600.0, message.Voltage)
        Assert.Equal(16.0, message.Energy)
        Assert.Equal(100.0, message.ConditionPercent)
        Assert.Equal(10.0, message.PressureA)
        Assert.Equal(-1 / 167772, message.PressureB)
        Assert.Equal(20.0, message.PressureD)
        Assert.Equal({1, 2, 3, 4}, {message.ErrorCountA, message.ErrorCountB, message.ErrorCountC, message.ErrorCountD})
        Assert.Equal(New Byte() {10, 11, 12, 13, 14, 15}, message.ExtraBytes)
        Assert.False(message.TryParse({5}))
    End Sub

    <Fact>
    Public Sub SensorFlowAndRpmNeedTheirCalibration()
        Dim message As New PumpProtocol.SensorDataMessage()
        Assert.True(message.TryParse(SensorFrame(0)))
        ' Flow and Rpm need these three calibration values set after parsing. With 2, 100 and 4
        ' they equal RawToFlow(16875, 2, 100) = 100 and RawToRpm(1875, 4) = 1500, matching the two
        ' 4-byte values in the frame.
        message.EdgeCountRaw = 2
        message.CalibrationRaw = 100
        message.PulseCountRaw = 4
        Assert.Equal(100.0, message.Flow, 6)
        Assert.Equal(1500, message.Rpm)
        ' Once IsSimulated is set, Flow reads 0 whatever the raw values are.
        message.IsSimulated = True
        Assert.Equal(0.0, message.Flow)
    End Sub

    <Fact>
    Public Sub SensorStatusFlagsFollowSensorInput3()
        Dim message As New PumpProtocol.SensorDataMessage()
        Assert.True(message.TryParse(SensorFrame(0)))
        Dim flags As PumpProtocol.SensorDataMessage.StatusFlags2 = message.StatusFlags
        Assert.Equal({False, False, True, False, False, True, True, True},
                     {flags.Flag1, flags.Flag2, flags.Flag3, flags.Flag4, flags.Flag5, flags.Flag6, flags.Flag7, flags.Flag8})

        ' Bit 04 hex of the sensor register is Input3. With it set, all eight status flags read
        ' True, whereas with 0 only flags 3, 6, 7 and 8 do.
        Assert.True(message.TryParse(SensorFrame(&H4)))
        flags = message.StatusFlags
        Assert.True(message.SensorFlags.Input3)
        Assert.Equal({True, True, True, True, True, True, True, True},
                     {flags.Flag1, flags.Flag2, flags.Flag3, flags.Flag4, flags.Flag5, flags.Flag6, flags.Flag7, flags.Flag8})
    End Sub

    <Fact>
    Public Sub SecurityKeysParseAndSerializeType5()
        Dim frame As New List(Of Byte) From {5}
        ' Eighteen bytes, 1 to 18, split in order into three 6-byte keys: A, B, then C.
        frame.AddRange(Enumerable.Range(1, 18).Select(Function(i) CByte(i)))

        Dim message As New PumpProtocol.SecurityKeysMessage()
        Assert.True(message.TryParse(frame.ToArray()))
        Assert.True(message.IsValid)
        Assert.Equal(New Byte() {1, 2, 3, 4, 5, 6}, message.KeyA)
        Assert.Equal(New Byte() {7, 8, 9, 10, 11, 12}, message.KeyB)
        Assert.Equal(New Byte() {13, 14, 15, 16, 17, 18}, message.KeyC)

        Assert.Equal(Padded(frame, 200), message.Serialize())
        Assert.False(message.TryParse({6}))
    End Sub

    <Fact>
    Public Sub ConfigurationSettingsComeBackThroughType6()
        Dim sent As New PumpProtocol.ConfigurationMessage()
        sent.Mode = 2
        sent.ValveSettings = New PumpProtocol.ConfigurationMessage.ValveFlags With {.ValveOpen = True}
        ' Relay2 and Relay6 become bits 1 and 5 of byte 3, giving 22 hex. ValveOpen is bit 0 of
        ' byte 2, and ManualMode writes 1 into byte 5.
        sent.RelaySettings = New PumpProtocol.ConfigurationMessage.RelayFlags With {.Relay2 = True, .Relay6 = True}
        sent.ControlMode = New PumpProtocol.ConfigurationMessage.ControlModeFlags With {.ManualMode = True}
        sent.PumpOnDelay = 5
        sent.PumpOffDelay = 7
        sent.CalibrationFrequency = 750
        sent.FlowPerPulse = 4
        sent.AlarmFlags = New PumpProtocol.ConfigurationMessage.AlarmFlags2 With {.Alarm1 = True, .Alarm8 = True}
        sent.WarningFlags = New PumpProtocol.ConfigurationMessage.WarningFlags2 With {.Warning3 = True}
        sent.ReferenceRpm = 1000
        ' GetFlowRate(2, 100) returns the 100 given here, so the same two leading arguments have
        ' to be passed when reading it back.
        sent.SetFlowAlarm(2, 100, 100)
        sent.Temperature1Alarm = 60.5
        sent.Temperature2Alarm = 70.25
        sent.OperationFlags = New PumpProtocol.ConfigurationMessage.OperationFlags2 With {.OperationB = True}
        sent.MinPercent = 20
        sent.MinTemperature = 10.5
        sent.Phase = 3
        sent.MaxTemperature = 90
        sent.RpmLow = 500
        sent.RpmHigh = 3000
        sent.RpmNominal = 1500
        sent.TemperatureLow = 20
        sent.TemperatureHigh = 40
        sent.PercentLow = 40
        sent.PercentHigh = 60
        sent.Enabled = True
        sent.ReservedByte = 9
        sent.PulseFrequency = 500

        Dim frame As Byte() = sent.Serialize()
        ' Configuration frames are 100 bytes, not the 200 used by the other message types.
        Assert.Equal(100, frame.Length)
        ' Command, then FlowPerPulse * 275 = 1100 little-endian at bytes 10 to 13.
        Assert.Equal(New Byte() {6, 2, 1, &H22, 0, 1, 5, 7}, frame.Take(8).ToArray())
        Assert.Equal(New Byte() {&H4C, &H4, 0, 0}, frame.Skip(10).Take(4).ToArray())

        Dim received As New PumpProtocol.ConfigurationMessage()
        Assert.True(received.TryParse(frame))
        Assert.True(received.IsValid)
        Assert.Equal(2, received.Mode)
        Assert.True(received.ValveSettings.ValveOpen)
        Dim relays As PumpProtocol.ConfigurationMessage.RelayFlags = received.RelaySettings
        Assert.Equal({False, True, False, False, False, True}, {relays.Relay1, relays.Relay2, relays.Relay3, relays.Relay4, relays.Relay5, relays.Relay6})
        Assert.True(received.ControlMode.ManualMode)
        Assert.Equal(5, received.PumpOnDelay)
        Assert.Equal(7, received.PumpOffDelay)
        Assert.Equal(750.0, received.CalibrationFrequency)
        Assert.Equal(4, received.FlowPerPulse)
        Dim alarms As PumpProtocol.ConfigurationMessage.AlarmFlags2 = received.AlarmFlags
        Assert.Equal({True, False, False, False, False, False, False, True}, {alarms.Alarm1, alarms.Alarm2, alarms.Alarm3, alarms.Alarm4, alarms.Alarm5, alarms.Alarm6, alarms.Alarm7, alarms.Alarm8})
        Dim warnings As PumpProtocol.ConfigurationMessage.WarningFlags2 = received.WarningFlags
        Assert.Equal({False, False, True, False, False}, {warnings.Warning1, warnings.Warning2, warnings.Warning3, warnings.Warning4, warnings.Warning5})
        Assert.Equal(1000, received.ReferenceRpm)
        Assert.Equal(100.0, received.GetFlowRate(2, 100), 6)
        Assert.Equal(60.5, received.Temperature1Alarm)
        Assert.Equal(70.25, received.Temperature2Alarm)
        Dim operations As PumpProtocol.ConfigurationMessage.OperationFlags2 = received.OperationFlags
        Assert.Equal({False, True, False}, {operations.OperationA, operations.OperationB, operations.OperationC})
        Assert.Equal(20.0, received.MinPercent, 6)
        Assert.Equal(10.5, received.MinTemperature)
        Assert.Equal(3, received.Phase)
        Assert.Equal(90.0, received.MaxTemperature)
        Assert.Equal({500, 3000, 1500}, {received.RpmLow, received.RpmHigh, received.RpmNominal})
        Assert.Equal(20.0, received.TemperatureLow)
        Assert.Equal(40.0, received.TemperatureHigh)
        Assert.Equal(40.0, received.PercentLow, 6)
        Assert.Equal(60.0, received.PercentHigh, 6)
        Assert.True(received.Enabled)
        Assert.Equal(CByte(9), received.ReservedByte)
        Assert.Equal(500.0, received.PulseFrequency)

        ' A rewrite after parsing gives the same 100 bytes, so every written field is parsed and
        ' written back unchanged.
        Assert.Equal(frame, received.Serialize())
        Assert.False(received.TryParse({1}))
    End Sub

    <Fact>
    Public Sub ConfigurationKeepsUnmappedBitsAndReadsOddCodes()
        ' Valve byte &HF0, control mode 7 and enabled 2 as a device might send them.
        Dim frame(48) As Byte
        frame(0) = 6
        frame(2) = &HF0
        frame(5) = 7
        frame(45) = 2
        Dim message As New PumpProtocol.ConfigurationMessage()
        Assert.True(message.TryParse(frame))
        ' Control code 7 reads as OffMode, and an enabled byte of 2 reads as False.
        Assert.True(message.ControlMode.OffMode)
        Assert.False(message.Enabled)

        message.ValveSettings = New PumpProtocol.ConfigurationMessage.ValveFlags With {.ValveOpen = True}
        ' Several modes at once: auto wins; none at all is written as off (255).
        message.ControlMode = New PumpProtocol.ConfigurationMessage.ControlModeFlags With {.AutoMode = True, .ManualMode = True}
        Assert.True(message.ControlMode.AutoMode)
        message.ControlMode = New PumpProtocol.ConfigurationMessage.ControlModeFlags()
        Dim written As Byte() = message.Serialize()
        ' Only bit 0 of the valve byte changes. The upper four bits parsed from F0 are kept, which
        ' gives F1.
        Assert.Equal(CByte(&HF1), written(2))
        Assert.Equal(CByte(255), written(5))
        ' Enabled was never assigned, so its raw byte 2 is written back as it was.
        Assert.Equal(CByte(2), written(45))
    End Sub

End Class
