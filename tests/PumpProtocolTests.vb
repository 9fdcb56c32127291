''' <summary>
''' Checks what PumpProtocol produces from its inputs: fixed request bytes, control event bytes,
''' device frames built from an encrypted firmware file, and the scalings of UnitConverter. The
''' firmware tests write their own file, a SHA-512 digest followed by the image under AES-256-CBC,
''' so the expected frames can be computed from the known plain image. A file whose digest does not
''' match the image gives Nothing. The conversion tests cover both directions of each scaling along
''' with its clamping, truncation and division-by-zero cases.
''' </summary>
Public Class PumpProtocolTests

#Region "requests"

    <Fact>
    Public Sub RequestsAreFiveBytesWithOnlyTheCommandSet()
        Dim protocol As New PumpProtocol()
        Assert.Equal(New Byte() {&H14, 0, 0, 0, 0}, protocol.BuildCommand20())
        Assert.Equal(New Byte() {&H11, 0, 0, 0, 0}, protocol.BuildCommand17())
        Assert.Equal(New Byte() {&H13, 0, 0, 0, 0}, protocol.BuildCommand19())
    End Sub

    <Fact>
    Public Sub ControlEventCarriesTheActionLittleEndian()
        Dim control As New PumpProtocol.ControlMessage()
        ' LoadDefaults appears as 3, low byte first, after the leading 2.
        Assert.Equal(New Byte() {2, 3, 0, 0}, control.BuildEventBytes(PumpProtocol.ControlMessage.ControlAction.LoadDefaults))
    End Sub

#End Region

#Region "firmware"

    Private Shared ReadOnly TestKey As Byte() = Enumerable.Range(1, 32).Select(Function(i) CByte(i)).ToArray()
    Private Shared ReadOnly TestIV As Byte() = Enumerable.Range(200, 16).Select(Function(i) CByte(i)).ToArray()
    ''' <summary>
    ''' 7168 bytes is 112 blocks of 64 and a multiple of the 16-byte AES block, so encryption needs
    ''' no padding.
    ''' </summary>
    Private Shared ReadOnly TestImage As Byte() = Enumerable.Range(0, 7168).Select(Function(i) CByte((i * 37 + i \ 64) Mod 256)).ToArray()

    ''' <summary>
    ''' Writes the SHA-512 digest of the test image, then the image encrypted with AES-256-CBC
    ''' without padding.
    ''' </summary>
    Private Shared Function WriteFirmwareFile(ByVal changeDigest As Boolean) As String
        Dim digest As Byte() = New SHA512Managed().ComputeHash(TestImage)
        ' Flipping one bit of the last digest byte is enough to make BuildFirmwareFrames reject
        ' the file.
        If changeDigest Then digest(63) = digest(63) Xor CByte(1)
        Dim encrypted As Byte()
        Using algorithm As Aes = Aes.Create()
            algorithm.Mode = CipherMode.CBC
            algorithm.Padding = PaddingMode.None
            encrypted = algorithm.CreateEncryptor(TestKey, TestIV).TransformFinalBlock(TestImage, 0, TestImage.Length)
        End Using
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(file, digest.Concat(encrypted).ToArray())
        Return file
    End Function

    <Fact>
    Public Sub FirmwareFileBecomesAddressedFramesWithChecksums()
        Dim file As String = WriteFirmwareFile(False)
        Try
            Dim frames As List(Of Byte()) = New PumpProtocol().BuildFirmwareFrames(file, TestIV, TestKey)
            ' Each 64-byte slice of the image becomes a 70-byte frame: a 5-byte header, 64 data
            ' bytes and 1 checksum byte, so 7168 / 64 = 112 frames.
            Assert.Equal(112, frames.Count)
            Assert.All(frames, Sub(frame) Assert.Equal(70, frame.Length))

            ' Frame 5 starts at offset 320 = &H140.
            Dim frame5 As Byte() = frames(5)
            ' The header is 10 hex followed by the slice offset 5 * 64 = 320, low byte first, as
            ' 40 01 00 00.
            Assert.Equal(New Byte() {&H10, &H40, &H1, 0, 0}, frame5.Take(5).ToArray())
            Assert.Equal(TestImage.Skip(320).Take(64).ToArray(), frame5.Skip(5).Take(64).ToArray())
            Dim sum As Integer = TestImage.Skip(320).Take(64).Sum(Function(b) CInt(b))
            ' The checksum is the low byte of the sum of the 64 data bytes, with all its bits
            ' inverted by XOR with FF.
            Assert.Equal(CByte((sum Mod 256) Xor &HFF), frame5(69))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub FirmwareWithAChangedDigestGivesNothing()
        Dim file As String = WriteFirmwareFile(True)
        Try
            Assert.Null(New PumpProtocol().BuildFirmwareFrames(file, TestIV, TestKey))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

#End Region

#Region "unit conversion"

    Private ReadOnly converter As New PumpProtocol.UnitConverter()

    <Fact>
    Public Sub TicksAndTimes()
        ' The frequency is 750000 divided by the ticks, so 1000 ticks give 750. Zero ticks give
        ' infinity, while a frequency of 0.4 throws instead.
        Assert.Equal(750.0, converter.TicksToFrequency(1000))
        Assert.Equal(1000, converter.FrequencyToTicks(750))
        Assert.Equal(Double.PositiveInfinity, converter.TicksToFrequency(0))
        Assert.Throws(Of DivideByZeroException)(Function() converter.FrequencyToTicks(0.4))
        ' One millisecond is 1500 raw units.
        Assert.Equal(1.0, converter.RawToMilliseconds(1500))
        Assert.Equal(1500, converter.MillisecondsToRaw(1))
        ' Tenths of a second in one byte.
        Assert.Equal(3.5, converter.RawToSeconds(35))
        Assert.Equal(35, converter.SecondsToRaw(3.5))
        ' Thirty seconds would be 300 tenths, so the result is clamped to 255, and negative times
        ' clamp to 0.
        Assert.Equal(255, converter.SecondsToRaw(30))
        Assert.Equal(0, converter.SecondsToRaw(-1))
    End Sub

    <Fact>
    Public Sub TemperaturesAreHundredthsTruncated()
        Assert.Equal(25.5, converter.RawToTemperature(2550))
        Assert.Equal(-0.5, converter.RawToTemperature(-50))
        ' Hundredths are truncated toward zero, so 25.509 gives 2550 and -1.239 gives -123.
        Assert.Equal(2550, converter.TemperatureToRaw(25.509))
        Assert.Equal(-123, converter.TemperatureToRaw(-1.239))
    End Sub

    <Fact>
    Public Sub PercentagesAreClamped()
        ' One percent is 75 raw units. 10 percent would be 750 and is clamped to 255, and 0
        ' percent gives 1, not 0.
        Assert.Equal(75, converter.PercentToRaw(1.0))
        Assert.Equal(255, converter.PercentToRaw(10))
        Assert.Equal(1, converter.PercentToRaw(0))
        Assert.Equal(1.0, converter.RawToPercent(75), 3)
        Assert.Equal(100.0, converter.ByteToPercent(255))
        ' On the byte scale 255 is 100 percent, so 50 percent is 127.5, truncated to 127, with
        ' results kept between 0 and 255.
        Assert.Equal(CByte(127), converter.PercentToByte(50))
        Assert.Equal(CByte(255), converter.PercentToByte(150))
        Assert.Equal(CByte(0), converter.PercentToByte(-5))
    End Sub

    <Fact>
    Public Sub RpmAndFlowWithTheirStandstillValues()
        Assert.Equal(1500, converter.RawToRpm(1875, 4))
        ' A raw period as large as 300000 counts as standstill and gives 0 rpm, and RawToFlow
        ' likewise gives 0 for 600000.
        Assert.Equal(0, converter.RawToRpm(300000, 4))
        Assert.Equal(100.0, converter.RawToFlow(16875, 2, 100), 6)
        Assert.Equal(0.0, converter.RawToFlow(600000, 2, 100))
        ' FlowToRaw inverts RawToFlow with the same two calibration arguments, turning flow 100
        ' back into 16875.
        Assert.Equal(16875L, converter.FlowToRaw(100, 2, 100))
    End Sub

#End Region

End Class
