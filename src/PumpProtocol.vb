''' <summary>
''' collection of all usb-commands
''' </summary>
''' <remarks></remarks>
Public Class PumpProtocol

    ''' <summary>
    ''' Builds a five-byte request frame. Dim buffer(4) declares upper bound 4, so the indices run 0
    ''' to 4 and all start at zero. Only byte 0 receives the command code 0x14 (decimal 20).
    ''' BuildCommand17 and BuildCommand19 build the same shape with 0x11 and 0x13, so the three
    ''' differ only in their first byte.
    ''' </summary>
    Public Function BuildCommand20() As Byte()
        Dim buffer(4) As Byte
        'command
        buffer(0) = &H14
        Return buffer
    End Function

    ''' <summary>
    ''' Same five-byte, zero-filled frame as BuildCommand20, with 0x11 (decimal 17) in byte 0.
    ''' </summary>
    Public Function BuildCommand17() As Byte()
        Dim buffer(4) As Byte
        'command
        buffer(0) = &H11
        Return buffer
    End Function

    ''' <summary>
    ''' Same five-byte, zero-filled frame, with 0x13 (decimal 19) in byte 0.
    ''' </summary>
    Public Function BuildCommand19() As Byte()
        Dim buffer(4) As Byte
        'command
        buffer(0) = &H13
        Return buffer
    End Function

    ''' <summary>
    ''' Turns a firmware file into upload frames. readFirmwareFileAes reads, decrypts and
    ''' hash-checks the file; if it returns Nothing, this method also returns Nothing, so callers
    ''' must test for Nothing before sending. The decrypted image is cut into consecutive 64-byte
    ''' chunks, and each chunk becomes its own 70-byte frame. Byte 0 is 0x10, bytes 1 and 2 hold the
    ''' chunk's offset in the image (low byte first), bytes 3 and 4 are zero, bytes 5 to 68 carry
    ''' the data, and byte 69 is a checksum.
    ''' </summary>
    Public Function BuildFirmwareFrames(ByVal firmwareFile As String, ByVal iv As Byte(), ByVal key As Byte()) As List(Of Byte())
        Dim firmwarePacketStore As New List(Of Byte())
        Dim firmwareAesStore As Byte() = Nothing

        firmwareAesStore = readFirmwareFileAes(firmwareFile, iv, key)
        'dec file
        If Not firmwareAesStore Is Nothing Then
            ' Integer division drops any tail shorter than 64 bytes. A successful read always
            ' yields the 7168-byte buffer, so this gives 7168 \ 64 = 112 frames with no remainder,
            ' at offsets 0 through 7104.
            Dim packetCount As Integer = firmwareAesStore.Length \ 64

            ' This is reset to 0 before each frame's data loop, so each checksum covers only that
            ' frame's 64 data bytes and none of the header bytes 0 to 4.
            Dim packetCheckSum As Integer
            Dim tmpValue As Byte
            For counter As Integer = 0 To packetCount - 1
                'create new packet
                Dim tmpPacket(69) As Byte
                'create address
                Dim memAddress As Integer = counter * 64
                ' Each frame is a fresh 70-element array (upper bound 69), so header bytes not
                ' assigned here would already be zero; the explicit zeros in bytes 3 and 4 only
                ' make the layout visible.
                tmpPacket(0) = &H10
                ' The offset is split into two bytes: the quotient by 256 goes to byte 2 and the
                ' remainder to byte 1. For counter 5, memAddress is 320, so byte 2 = 1 and byte 1
                ' = 320 - 256 = 64. For the last frame, counter 111, the offset is 7104, so byte 2
                ' = 27 and byte 1 = 192. Both values fit a byte because the largest offset is
                ' below 65536.
                tmpPacket(2) = memAddress \ 256
                tmpPacket(1) = memAddress - (tmpPacket(2) * 256)
                tmpPacket(3) = 0
                tmpPacket(4) = 0

                '64 mal
                packetCheckSum = 0
                'put data
                For counterTmp As Integer = 0 To 63
                    ' Data bytes are taken in file order from offset counter * 64, so frame n
                    ' carries image bytes n*64 to n*64+63 at frame positions 5 to 68.
                    tmpValue = firmwareAesStore((counter * 64) + counterTmp)
                    packetCheckSum += tmpValue
                    ' Keeps the running sum within 0 to 255, which is the sum modulo 256. One
                    ' subtraction is enough: the sum was at most 255 before a byte of at most 255
                    ' was added, so it never exceeds 510.
                    If packetCheckSum > 255 Then
                        packetCheckSum -= 256
                    End If
                    tmpPacket(counterTmp + 5) = tmpValue
                Next

                'create check sum
                packetCheckSum = packetCheckSum Xor &HFF
                ' The byte sum is inverted with XOR 0xFF before it is stored. Example: data bytes
                ' summing to 300 leave 44 after the wrap, and 44 XOR 255 = 211. The 64 data bytes
                ' plus this checksum therefore always add up to 255 modulo 256 (44 + 211 = 255),
                ' which a receiver can check.
                tmpPacket(69) = packetCheckSum

                'collect packets
                firmwarePacketStore.Add(tmpPacket)
            Next

            ' The frames are in ascending address order, the order in which the loop built them.
            Return firmwarePacketStore

        Else
            ' Reached when the file could not be read or its digest did not match; the two cases
            ' are not distinguished.
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' read firmware file, 
    ''' decrypt data
    ''' verify checksum
    ''' </summary>
    ''' <param name="firmwareFile">patfile,name</param>
    ''' <returns>firmware data or nothing</returns>
    ''' <remarks></remarks>
    Private Function readFirmwareFileAes(ByVal firmwareFile As String, ByVal iv As Byte(), ByVal key As Byte()) As Byte()
        'firmware format: 
        '512 bit sha512 checksum, unencrypted
        'data, transform block encrypted

        Dim streamReader As New System.IO.StreamReader(firmwareFile)
        ' Reads, decrypts and verifies the firmware image: a 64-byte stored SHA-512 digest
        ' followed by the encrypted image. The StreamReader is used only for its BaseStream, from
        ' which the BinaryReader reads raw bytes. Closing the BinaryReader in the Finally block
        ' also closes that underlying stream.
        Dim binaryReader As New System.IO.BinaryReader(streamReader.BaseStream)
        ' The file length from FileInfo fixes how many encrypted bytes follow the 64-byte digest.
        ' The same length minus 64 is used again as the decryption count.
        Dim fileInfo As New System.IO.FileInfo(firmwareFile)

        'read file 
        Dim imageLength As Integer = 7168 '128 * 56
        Dim storedHash As Byte() = Nothing
        Dim encryptedData As Byte() = Nothing
        ' The decryption target is always 7168 bytes (the inline note shows it as 128 * 56),
        ' whatever the file size. This whole buffer is what gets hashed and returned.
        Dim retBuffer(imageLength - 1) As Byte

        Try
            ' A SHA-512 digest is 64 bytes, matching the 512 bits named in the format note. It is
            ' stored unencrypted and compared only after decryption.
            storedHash = binaryReader.ReadBytes(64)
            ' A file shorter than 64 bytes gives a negative count here. BinaryReader.ReadBytes
            ' throws ArgumentOutOfRangeException for a negative count, and the Catch turns that
            ' into a return of Nothing.
            encryptedData = binaryReader.ReadBytes(CInt(fileInfo.Length) - 64)
        Catch
            Return Nothing
        Finally
            binaryReader.Close()
        End Try

        'transform block decryption
        Dim algorithm As System.Security.Cryptography.SymmetricAlgorithm = System.Security.Cryptography.SymmetricAlgorithm.Create()
        Dim aes As System.Security.Cryptography.ICryptoTransform = Nothing
        ' SymmetricAlgorithm.Create() returns the platform's default symmetric algorithm. Its key
        ' size is set to 256 bits before CreateDecryptor receives the caller's key and IV.
        algorithm.KeySize = 256
        ' With PaddingMode.None no padding bytes are removed, so the decrypted length equals the
        ' encrypted length, and the encrypted section has to be a whole number of cipher blocks.
        algorithm.Padding = System.Security.Cryptography.PaddingMode.None
        aes = algorithm.CreateDecryptor(key, iv)

        ' One TransformBlock call decrypts the whole encrypted section into retBuffer, starting at
        ' offset 0. If the section is shorter than 7168 bytes, the rest of retBuffer keeps its
        ' zeros and still goes into the hash below. The stored digest must therefore cover the
        ' full 7168-byte buffer in the same way.
        aes.TransformBlock(encryptedData, 0, CInt(fileInfo.Length) - 64, retBuffer, 0)

        'compute hash
        Dim shaM As New System.Security.Cryptography.SHA512Managed
        Dim hashValue As Byte() = Nothing
        ' ComputeHash over the full 7168-byte buffer returns a 64-byte digest, the same length as
        ' storedHash, so the comparison loop can index both arrays up to hashValue.Length.
        hashValue = shaM.ComputeHash(retBuffer)

        'compare hash values
        Dim hashOk As Boolean = True
        ' counter starts at 0, the default for an Integer. The loop compares all 64 digest bytes
        ' and does not stop at the first difference; a single mismatch leaves hashOk False.
        Dim counter As Integer
        While counter < hashValue.Length
            If hashValue(counter) <> storedHash(counter) Then
                hashOk = False
            End If
            counter += 1
        End While

        ' The decrypted buffer is returned only when the whole digest matches. Otherwise the
        ' caller gets Nothing, exactly as for an unreadable file.
        If hashOk = True Then
            Return retBuffer
        Else
            Return Nothing
        End If
    End Function

#Region "usb event"

    ''' <summary>
    '''  USB Event
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ControlMessage
        Inherits UnitConverter

        ''' <summary>
        ''' The type byte of this message, 0x02. ResponseCode exposes the same constant, and it
        ''' equals value 2 of MessageType.
        ''' </summary>
        Private Const cCommand As Byte = &H2

        Public ReadOnly Property ResponseCode() As Byte
            Get
                Return cCommand
            End Get
        End Property

        ''' <summary>
        ''' Builds a four-byte event request (upper bound 3). Byte 0 is the 0x02 type byte, and the
        ''' chosen ControlAction follows as a 16-bit little-endian number: ResetController (7) gives
        ''' 02 07 00, with the last byte left zero. Any exception raised while writing makes the
        ''' method return Nothing instead of a partly filled frame.
        ''' </summary>
        Public Function BuildEventBytes(ByVal usbEvent As ControlAction) As Byte()

            Dim byData(3) As Byte
            Dim bytePointer As Integer = 0
            Try
                BinaryCodec.WriteByte(byData, cCommand, bytePointer)
                BinaryCodec.WriteInt16(byData, usbEvent, bytePointer, BinaryCodec.ByteOrder.littleEndian)

            Catch
                byData = Nothing
            End Try

            Return byData

        End Function

        ''' <summary>
        ''' Action codes carried in the event request. They are sent as a 16-bit number, and the
        ''' value 6 is not assigned.
        ''' </summary>
        <System.Flags()> _
        Public Enum ControlAction As Integer
            CheckKeys = 1
            ResetMaxFreq = 2
            LoadDefaults = 3
            LoadEeData = 4
            SaveEeData = 5
            ResetController = 7
            LoadDefaultSensor = 8
        End Enum

    End Class

#End Region

#Region "value conversion (supports physical value to bin-data)"

    ''' <summary>
    ''' Base class of all six message classes in this file. It holds the shared constants and the
    ''' paired conversions between raw device values and physical values such as frequencies,
    ''' temperatures and flows. Each message can therefore store raw wire values and expose physical
    ''' units.
    ''' </summary>
    Public Class UnitConverter

        Private Const iRwCountBase As Integer = 12000000
        ''' <summary>
        ''' The numerator of every tick conversion: TicksToFrequency, FrequencyToTicks,
        ''' RawToMilliseconds and MillisecondsToRaw all divide it by, or into, the raw count.
        ''' </summary>
        Private Const iRwCountReal As Integer = 1500000

        ' temperature
        Private Const iTemperatureMax As Integer = 100
        Private Const iTemperatureNegativeMax As Integer = 100

        ''' <summary>
        ''' The scale used by RawToPercent and PercentToRaw: one raw step equals 0.01333155 percent.
        ''' </summary>
        Private Const dRawDataTemperatureRampSpeed As Double = 0.01333155

        ' flow
        Private Const iSensorLpm1Pulse60s As Double = 46875
        ''' <summary>
        ''' RawToRpm reports raw rpm values at or above 300000 as 0 rpm.
        ''' </summary>
        Private Const iIdleSpeedCutOn As Long = 300000
        ''' <summary>
        ''' RawToFlow reports raw flow values at or above 600000 as 0.
        ''' </summary>
        Private Const iRawDataFlowInfinite As Long = 600000

        ''' <summary>
        ''' Frequency = 1500000 / ticks / 2. Example: 750 ticks give 1500000 / 750 = 2000, halved to
        ''' 1000. The arithmetic is in Double, so 0 ticks yields positive infinity rather than an
        ''' exception.
        ''' </summary>
        Public Function TicksToFrequency(ByVal time As Integer) As Double
            Dim result As Double = 0

            result = iRwCountReal
            result = result / time

            result = result / 2

            Return result
        End Function

        ''' <summary>
        ''' Inverse of TicksToFrequency: doubles the frequency, truncates it to an Integer, then
        ''' integer-divides 1500000 by it. Example: 1000 becomes 2000 and then 750 ticks, which
        ''' TicksToFrequency turns back into 1000. A frequency below 0.5 truncates to 0, and the
        ''' integer division then throws DivideByZeroException. Frequencies below about 22.9 give
        ''' more than 32767 ticks, which do not fit a 16-bit field.
        ''' </summary>
        Public Function FrequencyToTicks(ByVal frequency As Double) As Integer
            Dim result As Integer = 0

            result = CInt(Fix(frequency * 2))
            result = iRwCountReal \ result

            Return result
        End Function

        ''' <summary>
        ''' Raw temperatures are in hundredths: raw 2350 reads as 23.5, and negative raw values give
        ''' negative temperatures.
        ''' </summary>
        Public Function RawToTemperature(ByVal temperature As Integer) As Double
            Dim result As Double = 0

            result = temperature
            result /= iTemperatureMax

            Return result
        End Function

        ''' <summary>
        ''' Multiplies by 100 and truncates toward zero, so 23.456 becomes 2345 and -1.5 becomes
        ''' -150. Anything finer than 0.01 is dropped.
        ''' </summary>
        Public Function TemperatureToRaw(ByVal temperature As Double) As Integer
            Dim result As Integer = 0

            result = CInt(Fix(temperature * iTemperatureMax))

            Return result
        End Function

        ''' <summary>
        ''' Raw times are in tenths of a second: raw 25 reads as 2.5 seconds.
        ''' </summary>
        Public Function RawToSeconds(ByVal time As Integer) As Double
            Dim result As Double = 0

            result = time
            result /= 10

            Return result
        End Function

        ''' <summary>
        ''' Converts seconds to tenths, truncates, then clamps to 0–255, so the largest storable
        ''' time is 25.5 seconds. For example, 30 seconds gives 300 and is stored as 255, and any
        ''' negative time becomes 0. The clamp keeps the callers' CByte conversions from
        ''' overflowing.
        ''' </summary>
        Public Function SecondsToRaw(ByVal time As Double) As Integer
            Dim result As Integer = 0

            result = CInt(Fix(time * 10))
            If result > 255 Then
                result = 255
            End If
            If result < 0 Then
                result = 0
            End If

            Return result
        End Function

        ''' <summary>
        ''' Integer-divides 1500000 by the raw value first, then takes 1000 over that quotient.
        ''' Example: raw 1500 gives 1000 and then 1 ms; raw 750 gives 2000 and then 0.5 ms. Because
        ''' the first division is integral, a raw value that does not divide 1500000 evenly is
        ''' rounded before the reciprocal. A raw value above 1500000 gives a quotient of 0 and an
        ''' infinite result; raw 0 throws DivideByZeroException.
        ''' </summary>
        Public Function RawToMilliseconds(ByVal time As Integer) As Double
            Dim result As Double = 0

            result = iRwCountReal \ time
            result = 1000 * (1 / result)

            Return result
        End Function

        ''' <summary>
        ''' Works out to milliseconds * 1500, truncated: 1 ms becomes 0.001 s, then 1000 per second,
        ''' then 1500000 / 1000 = 1500 ticks. An input of 0 ms passes through an infinite reciprocal
        ''' and ends as 0.
        ''' </summary>
        Public Function MillisecondsToRaw(ByVal time As Double) As Integer
            Dim result As Integer = 0

            time = time / 1000
            time = 1 / time

            result = CInt(Fix(iRwCountReal / time))

            Return result
        End Function

        ''' <summary>
        ''' Linear scaling with no clamp. Raw 75 reads as about 0.99987, and raw 255, the largest
        ''' value the Byte fields can hold, reads as about 3.3995.
        ''' </summary>
        Public Function RawToPercent(ByVal rawPercent As Integer) As Double
            Dim result As Double = 0

            result = rawPercent * dRawDataTemperatureRampSpeed

            Return result
        End Function

        ''' <summary>
        ''' Divides by the same scale and truncates, then clamps to 1–255. Zero and negative inputs
        ''' both map to 1, so a stored value is never 0. Example: 1.0 gives 75.01 and is stored as
        ''' 75, which reads back as about 0.99987. Callers wrap the result in CByte, and the clamp
        ''' keeps it in range.
        ''' </summary>
        Public Function PercentToRaw(ByVal percent As Double) As Integer
            Dim result As Integer = 0

            result = CInt(Fix(percent / dRawDataTemperatureRampSpeed))
            If result > 255 Then
                result = 255
            End If
            If result <= 0 Then
                result = 1
            End If

            Return result
        End Function

        ''' <summary>
        ''' Computes 2812500 / (rawRpm / (measureEdges / 4)), which equals 2812500 * measureEdges /
        ''' (4 * rawRpm). Example: measureEdges 4 and rawRpm 1875 give 2812500 / 1875 = 1500 rpm.
        ''' Raw values at or above 300000 are forced to 0 after the division. With measureEdges 0
        ''' and a positive raw value the inner quotient is infinite, so the result is also 0. The
        ''' Integer result is truncated, not rounded.
        ''' </summary>
        Public Function RawToRpm(ByVal rawRpm As Long, ByVal measureEdges As Integer) As Integer
            Dim result As Integer = 0

            Dim rpm As Double = iSensorLpm1Pulse60s
            rpm *= 60

            Dim measureEdgesTmp As Double
            Dim measureTmp As Double = measureEdges / 4

            measureEdgesTmp = rawRpm / measureTmp

            rpm = rpm / measureEdgesTmp

            If rawRpm >= iIdleSpeedCutOn Then
                rpm = 0
            End If
            result = CInt(Fix(rpm))

            Return result
        End Function

        ''' <summary>
        ''' Computes 168750000 / (rawFlow / (measureEdges / 2 / calImpulse)). Example: measureEdges
        ''' 2 and calImpulse 1 make the divisor term 1, so rawFlow 168750 gives 1000. Raw values at
        ''' or above 600000 report 0, so with that divisor term the smallest nonzero reading is just
        ''' above 168750000 / 600000 = 281.25. The arithmetic is Double throughout, so a raw value
        ''' of 0 gives positive infinity rather than an exception.
        ''' </summary>
        Public Function RawToFlow(ByVal rawFlow As Long, ByVal measureEdges As Integer, ByVal calImpulse As Integer) As Double
            Dim result As Double = 0

            Dim flow As Double = iSensorLpm1Pulse60s
            flow *= 3600

            Dim measureEdgesTmp As Double
            Dim measureTmp As Double = measureEdges / 2 / calImpulse

            measureEdgesTmp = flow / (rawFlow / measureTmp)

            If rawFlow >= iRawDataFlowInfinite Then
                measureEdgesTmp = 0
            End If

            result = measureEdgesTmp

            Return result
        End Function

        ''' <summary>
        ''' Inverse of RawToFlow, using the same edge and calibration inputs: 168750000 *
        ''' (measureEdges / 2 / calImpulse) / flow, truncated to a Long. Example: flow 1000 with
        ''' measureEdges 2 and calImpulse 1 gives 168750, which RawToFlow turns back into 1000. A
        ''' flow of 0 makes the Double infinite, and CLng of infinity throws OverflowException.
        ''' </summary>
        Public Function FlowToRaw(ByVal flow As Double, ByVal measureEdges As Integer, ByVal calImpulse As Integer) As Long
            Dim impulseMax As Long = 0

            Dim waterVolume As Double = iSensorLpm1Pulse60s
            waterVolume *= 3600

            Dim measureEdgesTmp As Double

            Dim measureTmp As Double = measureEdges / 2 / calImpulse

            measureEdgesTmp = 1 / flow
            measureEdgesTmp *= measureTmp
            measureEdgesTmp *= waterVolume

            impulseMax = CLng(Fix(measureEdgesTmp))

            Return impulseMax

        End Function

        ''' <summary>
        ''' Maps the full byte range to 0–100 percent by dividing by 2.55: 255 reads as 100, and 128
        ''' as about 50.196.
        ''' </summary>
        Public Function ByteToPercent(ByVal data As Byte) As Double
            Dim result As Double = 0

            result = data
            result /= 255 / 100

            Return result
        End Function

        ''' <summary>
        ''' Multiplies by 2.55, clamps to 0–255 and truncates. Example: 50 percent gives 127.5 and
        ''' is stored as 127, which reads back as about 49.8. Out-of-range percentages are clamped
        ''' rather than rejected, so CByte cannot overflow here.
        ''' </summary>
        Public Function PercentToByte(ByVal data As Double) As Byte
            Dim result As Byte = 0

            data *= 255 / 100

            If data > 255 Then
                data = 255
            End If
            If data < 0 Then
                data = 0
            End If

            result = CByte(Fix(data))

            Return result
        End Function

    End Class

#End Region

#Region "Pump"

    ''' <summary>
    ''' Message type 1. TryParse copies a device reply into the private fields, and Serialize writes
    ''' the same fields back out in the same order, so properties can be read and changed between
    ''' the two calls. Most properties convert on every access. A value read back after setting has
    ''' therefore passed through the raw form and may have been rounded.
    ''' </summary>
    Public Class PumpStatusMessage
        Inherits UnitConverter

#Region "constants"
        'command
        Private Const cCommand As Byte = &H1
#End Region

#Region "variables"
        ''' <summary>
        ''' The fields hold raw wire values in frame order. Byte fields take one byte on the wire;
        ''' Integer frequency and counter fields take 16 bits, little-endian.
        ''' </summary>
        Private app_setpointRpm As Byte
        Private app_operatingMode As Byte
        Private app_rotorFrequency As Integer
        Private app_secondaryFrequency As Integer
        Private app_sensorPercent As Byte
        Private app_startDelay As Byte
        Private app_shutdownSeconds As Byte
        Private app_restartSeconds As Byte
        Private app_inletFrequency As Integer
        Private app_rawCounter As Integer
        Private app_pulsePeriod As Integer
        Private app_flowRate As Byte
        Private app_statusByte As Byte
        Private app_levelPercent As Byte
        Private app_tankPercent As Byte
        Private app_timeout As Byte
        Private app_sensorFrequency As Integer
        Private app_extraData(3) As Byte
        ''' <summary>
        ''' Becomes True after the first fully successful TryParse. Nothing in this class clears it,
        ''' so a later failed parse leaves it True.
        ''' </summary>
        Private dataReceived As Boolean
#End Region        ' variables

        Public ReadOnly Property TypeCode() As Byte
            Get
                Return cCommand
            End Get
        End Property

        Public ReadOnly Property IsValid() As Boolean
            Get
                Return dataReceived
            End Get
        End Property

        ''' <summary>
        ''' Stored halved, so one byte covers 0 to 510. Setting 1001 stores 500 and reads back as
        ''' 1000. Any value above 511 makes CByte throw OverflowException.
        ''' </summary>
        Public Property SetpointRpm() As Integer
            Get
                Return (app_setpointRpm * 2)
            End Get
            Set(ByVal Value As Integer)
                app_setpointRpm = CByte(Value \ 2)
            End Set
        End Property

        ''' <summary>
        ''' A raw byte with no conversion. CByte throws OverflowException for values outside 0–255,
        ''' and the same applies to StatusByte.
        ''' </summary>
        Public Property OperatingMode() As Integer
            Get
                Return app_operatingMode
            End Get
            Set(ByVal Value As Integer)
                app_operatingMode = CByte(Value)
            End Set
        End Property

        ''' <summary>
        ''' Stored as ticks through FrequencyToTicks, so most inputs round. Setting 333 stores
        ''' 1500000 \ 666 = 2252 ticks, which read back as about 333.04. SecondaryFrequency,
        ''' InletFrequency and SensorFrequency convert the same way.
        ''' </summary>
        Public Property RotorFrequency() As Double
            Get
                Return TicksToFrequency(app_rotorFrequency)
            End Get
            Set(ByVal Value As Double)
                app_rotorFrequency = FrequencyToTicks(Value)
            End Set
        End Property

        Public Property SecondaryFrequency() As Double
            Get
                Return TicksToFrequency(app_secondaryFrequency)
            End Get
            Set(ByVal Value As Double)
                app_secondaryFrequency = FrequencyToTicks(Value)
            End Set
        End Property

        ''' <summary>
        ''' Stored through PercentToRaw, whose 1–255 clamp keeps CByte in range. Setting 0 stores
        ''' raw 1, which reads back as about 0.0133. LevelPercent and TankPercent work the same way.
        ''' </summary>
        Public Property SensorPercent() As Double
            Get
                Return RawToPercent(app_sensorPercent)
            End Get
            Set(ByVal Value As Double)
                app_sensorPercent = CByte(PercentToRaw(Value))
            End Set
        End Property

        ''' <summary>
        ''' Stored in units of 10, so one byte covers 0–2550. Setting 125 stores 12, which reads
        ''' back as 120. Values of 2560 and above make CByte throw. Timeout uses the same scale.
        ''' </summary>
        Public Property StartDelay() As Integer
            Get
                Return app_startDelay * 10
            End Get
            Set(ByVal Value As Integer)
                app_startDelay = CByte(Value \ 10)
            End Set
        End Property

        ''' <summary>
        ''' Stored in tenths through SecondsToRaw, whose clamp caps the readable value at 25.5
        ''' seconds. RestartSeconds behaves the same.
        ''' </summary>
        Public Property ShutdownSeconds() As Double
            Get
                Return RawToSeconds(app_shutdownSeconds)
            End Get
            Set(ByVal Value As Double)
                app_shutdownSeconds = CByte(SecondsToRaw(Value))
            End Set
        End Property

        Public Property RestartSeconds() As Double
            Get
                Return RawToSeconds(app_restartSeconds)
            End Get
            Set(ByVal Value As Double)
                app_restartSeconds = CByte(SecondsToRaw(Value))
            End Set
        End Property

        Public Property InletFrequency() As Double
            Get
                Return TicksToFrequency(app_inletFrequency)
            End Get
            Set(ByVal Value As Double)
                app_inletFrequency = FrequencyToTicks(Value)
            End Set
        End Property

        ''' <summary>
        ''' The raw 16-bit counter, passed through unchanged in both directions.
        ''' </summary>
        Public Property RawCounter() As Integer
            Get
                Return app_rawCounter
            End Get
            Set(ByVal Value As Integer)
                app_rawCounter = Value
            End Set
        End Property

        ''' <summary>
        ''' Stored through MillisecondsToRaw as milliseconds * 1500. Reading goes through
        ''' RawToMilliseconds, whose integer division can shift the value slightly: raw 1400 gives
        ''' 1500000 \ 1400 = 1071 and reads as about 0.9337 ms instead of 0.9333.
        ''' </summary>
        Public Property PulsePeriod() As Double
            Get
                Return RawToMilliseconds(app_pulsePeriod)
            End Get
            Set(ByVal Value As Double)
                app_pulsePeriod = MillisecondsToRaw(Value)
            End Set
        End Property

        ''' <summary>
        ''' Stored in hundredths: 1.5 becomes 150 and reads back as 1.5. Values from about 2.56
        ''' upward make CByte throw, and digits beyond the second decimal place are truncated.
        ''' </summary>
        Public Property FlowRate() As Double
            Get
                Return app_flowRate * 10 / 1000.0
            End Get
            Set(ByVal Value As Double)
                app_flowRate = CByte(Fix(Value * 1000 / 10))
            End Set
        End Property

        Public Property StatusByte() As Integer
            Get
                Return app_statusByte
            End Get
            Set(ByVal Value As Integer)
                app_statusByte = CByte(Value)
            End Set
        End Property

        Public Property LevelPercent() As Double
            Get
                Return RawToPercent(app_levelPercent)
            End Get
            Set(ByVal Value As Double)
                app_levelPercent = CByte(PercentToRaw(Value))
            End Set
        End Property

        Public Property TankPercent() As Double
            Get
                Return RawToPercent(app_tankPercent)
            End Get
            Set(ByVal Value As Double)
                app_tankPercent = CByte(PercentToRaw(Value))
            End Set
        End Property

        Public Property Timeout() As Integer
            Get
                Return app_timeout * 10
            End Get
            Set(ByVal Value As Integer)
                app_timeout = CByte(Value \ 10)
            End Set
        End Property

        Public Property SensorFrequency() As Double
            Get
                Return TicksToFrequency(app_sensorFrequency)
            End Get
            Set(ByVal Value As Double)
                app_sensorFrequency = FrequencyToTicks(Value)
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the internal four-byte array itself, so changes made through it
        ''' change what Serialize sends. The setter stores the caller's array, which TryParse then
        ''' overwrites in place at indices 0 to 3. An array with fewer than four elements makes
        ''' TryParse return False and Serialize return Nothing through their Catch blocks.
        ''' </summary>
        Public Property ExtraData() As Byte()
            Get
                Return app_extraData
            End Get
            Set(ByVal Value As Byte())
                app_extraData = Value
            End Set
        End Property

#Region "usb command convertions"

        ''' <summary>
        ''' usb reply payload data
        ''' </summary>
        ''' <param name="dataBuffer"></param>
        ''' <returns>conversion status, buffer valid</returns>
        ''' <remarks></remarks>
        Public Function TryParse(ByVal dataBuffer() As Byte) As Boolean

            ' A buffer of Nothing is rejected before any field changes. The type byte at index 0
            ' is checked outside the Try, so the buffer must hold at least one byte.
            If dataBuffer Is Nothing Then
                Return False
            End If

            Dim bytePtr As Integer
            ' Only a reply whose first byte is this message's type code is parsed. Any other frame
            ' returns False with all fields untouched.
            If dataBuffer(0) <> cCommand Then
                Return False
            End If

            Try
                ' Reply layout: byte 0 type, 1 setpoint, 2 operating mode, 3–4 rotor frequency,
                ' 5–6 secondary frequency, 7–10 four single bytes, 11–16 three 16-bit values,
                ' 17–21 five single bytes, 22–23 sensor frequency, 24–27 extra data; 28 bytes in
                ' all. Fields are assigned one at a time. If a read throws part-way, the fields
                ' already read keep their new values and the method returns False.
                bytePtr = 0

                'get command 
                BinaryCodec.ReadByte(dataBuffer, bytePtr)
                '
                app_setpointRpm = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_operatingMode = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                '
                app_rotorFrequency = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                app_secondaryFrequency = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                '
                app_sensorPercent = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_startDelay = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                '
                app_shutdownSeconds = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_restartSeconds = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                '
                app_inletFrequency = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                app_rawCounter = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                app_pulsePeriod = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                '
                app_flowRate = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_statusByte = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_levelPercent = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_tankPercent = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_timeout = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                '
                app_sensorFrequency = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                '
                app_extraData(0) = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_extraData(1) = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_extraData(2) = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_extraData(3) = BinaryCodec.ReadByte(dataBuffer, bytePtr)

                ' The flag is set only after every field has been read.
                dataReceived = True
                Return True

            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' create usb-command with parameter values
        ''' </summary>
        ''' <returns>usb-command</returns>
        ''' <remarks></remarks>
        Public Function Serialize() As Byte()

            ' 200-byte frame with only the first 28 bytes filled and the rest left zero. Any
            ' exception, such as an ExtraData set to Nothing, returns Nothing.
            Dim byData(199) As Byte
            Dim bytePtr As Integer = 0

            Try
                'command           
                BinaryCodec.WriteByte(byData, cCommand, bytePtr)

                '
                BinaryCodec.WriteByte(byData, app_setpointRpm, bytePtr)
                BinaryCodec.WriteByte(byData, app_operatingMode, bytePtr)

                '
                BinaryCodec.WriteInt16(byData, app_rotorFrequency, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                BinaryCodec.WriteInt16(byData, app_secondaryFrequency, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                '
                BinaryCodec.WriteByte(byData, app_sensorPercent, bytePtr)
                BinaryCodec.WriteByte(byData, app_startDelay, bytePtr)
                '
                BinaryCodec.WriteByte(byData, app_shutdownSeconds, bytePtr)
                BinaryCodec.WriteByte(byData, app_restartSeconds, bytePtr)
                '
                BinaryCodec.WriteInt16(byData, app_inletFrequency, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                BinaryCodec.WriteInt16(byData, app_rawCounter, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                BinaryCodec.WriteInt16(byData, app_pulsePeriod, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                '
                BinaryCodec.WriteByte(byData, app_flowRate, bytePtr)
                BinaryCodec.WriteByte(byData, app_statusByte, bytePtr)
                BinaryCodec.WriteByte(byData, app_levelPercent, bytePtr)
                BinaryCodec.WriteByte(byData, app_tankPercent, bytePtr)
                BinaryCodec.WriteByte(byData, app_timeout, bytePtr)
                '
                BinaryCodec.WriteInt16(byData, app_sensorFrequency, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                '
                BinaryCodec.WriteByte(byData, app_extraData(0), bytePtr)
                BinaryCodec.WriteByte(byData, app_extraData(1), bytePtr)
                BinaryCodec.WriteByte(byData, app_extraData(2), bytePtr)
                BinaryCodec.WriteByte(byData, app_extraData(3), bytePtr)

            Catch
                byData = Nothing
            End Try

            Return byData
        End Function

#End Region

    End Class

#End Region

#Region "curve tables"

    ''' <summary>
    ''' Message type 3. Four tables of 21 16-bit entries each follow the type byte back to back.
    ''' TryParse fills them from a reply, and Serialize writes them into a 200-byte frame. The
    ''' properties expose the stored arrays themselves, not copies.
    ''' </summary>
    Public Class CurveTableMessage
        Inherits UnitConverter

#Region "constants"
        'command
        Private Const cCommand As Byte = &H3
#End Region

#Region "variables"
        ''' <summary>
        ''' An upper bound of 20 gives 21 elements, indices 0 to 20, which is exactly the range
        ''' every loop in TryParse and Serialize walks.
        ''' </summary>
        Private app_speedTable(20) As Integer
        Private app_flowTable(20) As Integer
        Private app_pressureTable(20) As Integer
        Private app_temperatureTable(20) As Integer
        Private dataValid As Boolean
#End Region        ' variables

        Public ReadOnly Property TypeCode() As Byte
            Get
                Return cCommand
            End Get
        End Property

        Public ReadOnly Property IsValid() As Boolean
            Get
                Return dataValid
            End Get
        End Property

        ''' <summary>
        ''' The setter keeps the caller's array and the getter hands out the stored one, so TryParse
        ''' later writes into whichever array was set last. A replacement array with fewer than 21
        ''' elements makes TryParse return False and Serialize return Nothing. Elements beyond index
        ''' 20 are ignored. The other three tables behave the same.
        ''' </summary>
        Public Property SpeedTable() As Integer()
            Get
                Return app_speedTable
            End Get
            Set(ByVal Value As Integer())
                app_speedTable = Value
            End Set
        End Property

        Public Property FlowTable() As Integer()
            Get
                Return app_flowTable
            End Get
            Set(ByVal Value As Integer())
                app_flowTable = Value
            End Set
        End Property

        Public Property PressureTable() As Integer()
            Get
                Return app_pressureTable
            End Get
            Set(ByVal Value As Integer())
                app_pressureTable = Value
            End Set
        End Property

        Public Property TemperatureTable() As Integer()
            Get
                Return app_temperatureTable
            End Get
            Set(ByVal Value As Integer())
                app_temperatureTable = Value
            End Set
        End Property

#Region "usb command convertions"

        ''' <summary>
        ''' usb reply payload data
        ''' </summary>
        ''' <param name="dataBuffer"></param>
        ''' <returns>conversion status, buffer valid</returns>
        ''' <remarks></remarks>
        Public Function TryParse(ByVal dataBuffer() As Byte) As Boolean

            ' A buffer of Nothing is rejected before any field changes. The buffer must hold at
            ' least one byte for the type check that follows.
            If dataBuffer Is Nothing Then
                Return False
            End If

            Dim bytePtr As Integer
            If dataBuffer(0) <> cCommand Then
                Return False
            End If

            Try

                ' Layout: byte 0 type, bytes 1–42 speed table, 43–84 flow table, 85–126 pressure
                ' table, 127–168 temperature table; 169 bytes in all. If a read throws part-way,
                ' earlier tables keep their updated values, later ones stay untouched, and the
                ' method returns False.
                bytePtr = 0
                'get command 
                BinaryCodec.ReadByte(dataBuffer, bytePtr)
                '
                Dim i As Integer
                For i = 0 To 20
                    app_speedTable(i) = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                Next
                '
                For i = 0 To 20
                    app_flowTable(i) = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                Next
                '
                For i = 0 To 20
                    app_pressureTable(i) = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                Next
                '
                For i = 0 To 20
                    app_temperatureTable(i) = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                Next
                '
                dataValid = True
                ' dataValid is set only after all 84 values have been read, and nothing in this
                ' class clears it.
                Return True

            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' create usb-command with parameter values
        ''' </summary>
        ''' <returns>usb-command</returns>
        ''' <remarks></remarks>
        Public Function Serialize() As Byte()

            ' Only the first 169 bytes of the 200-byte frame are written; the remaining 31 stay
            ' zero.
            Dim byData(199) As Byte
            Dim bytePtr As Integer = 0

            Try
                ' command
                BinaryCodec.WriteByte(byData, cCommand, bytePtr)
                '
                Dim i As Integer
                For i = 0 To 20
                    BinaryCodec.WriteInt16(byData, app_speedTable(i), bytePtr, BinaryCodec.ByteOrder.littleEndian)
                Next
                '
                For i = 0 To 20
                    BinaryCodec.WriteInt16(byData, app_flowTable(i), bytePtr, BinaryCodec.ByteOrder.littleEndian)
                Next
                '
                For i = 0 To 20
                    BinaryCodec.WriteInt16(byData, app_pressureTable(i), bytePtr, BinaryCodec.ByteOrder.littleEndian)
                Next
                '
                For i = 0 To 20
                    BinaryCodec.WriteInt16(byData, app_temperatureTable(i), bytePtr, BinaryCodec.ByteOrder.littleEndian)
                Next

            Catch
                byData = Nothing
            End Try

            Return byData
        End Function

#End Region

    End Class

#End Region

#Region "Sensor"

    ''' <summary>
    ''' Message type 4, parse only: TryParse copies a sensor reply into private fields, and the
    ''' properties convert them on each read; there is no Serialize. Flow and Rpm also depend on
    ''' calibration and count inputs that the caller supplies through write-only properties, so
    ''' those must be set before reading Flow or Rpm. Unlike the other classes with a TryParse, this
    ''' one keeps no validity flag.
    ''' </summary>
    Public Class SensorDataMessage
        Inherits UnitConverter

#Region "constants"
        ''' <summary>
        ''' Divisors and factor used by ConvertPressure, ConvertTemperature and ConvertVoltage. They
        ''' are applied to the raw readings at indices 4, 3 and 5.
        ''' </summary>
        Private Const dPressureDivisor As Double = 61
        Private Const dTemperatureDivisor As Double = 63
        Private Const dVoltageFactor As Double = 1.6
        'command
        Private Const cCommand As Byte = &H4
#End Region

#Region "variables"
        ''' <summary>
        ''' These four fields are set only through the write-only properties, never by TryParse, so
        ''' their values survive repeated parses.
        ''' </summary>
        Private sen_calibration As Integer
        Private sen_pulseCount As Integer
        Private sen_edgeCount As Integer
        Private sen_simulated As Boolean
        Private sen_rawValues(5) As Integer
        ''' <summary>
        ''' These are converted by RawToTemperature during TryParse, unlike the raw readings, which
        ''' are converted on each property read.
        ''' </summary>
        Private sen_temperatures(2) As Double
        Private sen_primaryFrequency As Integer
        Private sen_secondaryFrequency As Integer
        Private sen_flow As Long
        Private sen_rpm As Long
        Private sen_condition As Byte
        Private sen_statusRegister As Byte
        Private sen_sensorRegister As Byte
        Private sen_pressureA As Long
        Private sen_pressureB As Long
        Private sen_pressureC As Long
        Private sen_pressureD As Long
        Private sen_errorsA As Integer
        Private sen_errorsB As Integer
        Private sen_errorsC As Integer
        Private sen_errorsD As Integer
        Private sen_extraBytes(5) As Byte
        ''' <summary>
        ''' Cached structures that StatusFlags and SensorFlags refresh and return. Because they are
        ''' Structures, callers receive copies.
        ''' </summary>
        Private statusState As StatusFlags2
        Private sensorState As SensorFlags2
#End Region        ' variables

        Public ReadOnly Property TypeCode() As Byte
            Get
                Return cCommand
            End Get
        End Property

        ''' <summary>
        ''' Passed as the calImpulse divisor when Flow is computed.
        ''' </summary>
        Public WriteOnly Property CalibrationRaw() As Integer
            Set(ByVal Value As Integer)
                sen_calibration = Value
            End Set
        End Property

        ''' <summary>
        ''' Passed as measureEdges when Rpm is computed.
        ''' </summary>
        Public WriteOnly Property PulseCountRaw() As Integer
            Set(ByVal Value As Integer)
                sen_pulseCount = Value
            End Set
        End Property

        ''' <summary>
        ''' Passed as measureEdges when Flow is computed.
        ''' </summary>
        Public WriteOnly Property EdgeCountRaw() As Integer
            Set(ByVal Value As Integer)
                sen_edgeCount = Value
            End Set
        End Property

        ''' <summary>
        ''' While this is True, Flow reads 0 without calling RawToFlow.
        ''' </summary>
        Public WriteOnly Property IsSimulated() As Boolean
            Set(ByVal Value As Boolean)
                sen_simulated = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the internal array of six raw 16-bit readings, not a copy. Indices 3, 4 and 5
        ''' feed Temperature, Pressure and Voltage; indices 0 to 2 are available only here.
        ''' </summary>
        Public ReadOnly Property RawValues() As Integer()
            Get
                Return sen_rawValues
            End Get
        End Property

        Public ReadOnly Property Temperatures() As Double()
            Get
                Return sen_temperatures
            End Get
        End Property

        ''' <summary>
        ''' Tick-based like the pump frequencies: raw 750 reads as 1000.
        ''' </summary>
        Public ReadOnly Property PrimaryFrequency() As Double
            Get
                Return TicksToFrequency(sen_primaryFrequency)
            End Get
        End Property

        Public ReadOnly Property SecondaryFrequency() As Double
            Get
                Return TicksToFrequency(sen_secondaryFrequency)
            End Get
        End Property

        ''' <summary>
        ''' If EdgeCountRaw and CalibrationRaw are left at 0, the divisor term is 0 / 2 / 0, which
        ''' is NaN in Double arithmetic. Flow then returns NaN unless the raw flow reaches the
        ''' 600000 cut-off.
        ''' </summary>
        Public ReadOnly Property Flow() As Double
            Get
                If Not sen_simulated Then
                    Return RawToFlow(sen_flow, sen_edgeCount, sen_calibration)
                Else
                    Return 0
                End If
            End Get
        End Property

        ''' <summary>
        ''' If PulseCountRaw is left at 0 and the raw value is positive, RawToRpm divides by an
        ''' infinite quotient and returns 0.
        ''' </summary>
        Public ReadOnly Property Rpm() As Integer
            Get
                Return RawToRpm(sen_rpm, sen_pulseCount)
            End Get
        End Property

        ''' <summary>
        ''' Shows the 0–255 condition byte as 0–100 percent.
        ''' </summary>
        Public ReadOnly Property ConditionPercent() As Double
            Get
                Return ByteToPercent(sen_condition)
            End Get
        End Property

        ''' <summary>
        ''' Flags 1, 2, 4 and 5 come from register bits 0, 1, 3 and 4 only while sensor input 3 (bit
        ''' 2 of the sensor register) is set; otherwise they are forced to False. Flags 3, 6, 7 and
        ''' 8 always mirror bits 2, 5, 6 and 7. Reading this property also refreshes the cached
        ''' SensorFlags structure.
        ''' </summary>
        Public ReadOnly Property StatusFlags() As StatusFlags2
            Get
                If Not SensorFlags.Input3 Then
                    statusState.Flag1 = False
                    statusState.Flag2 = False
                    statusState.Flag4 = False
                    statusState.Flag5 = False
                Else
                    statusState.Flag1 = BinaryCodec.IsBitSet(sen_statusRegister, BinaryCodec.Bit0)
                    statusState.Flag2 = BinaryCodec.IsBitSet(sen_statusRegister, BinaryCodec.Bit1)
                    statusState.Flag4 = BinaryCodec.IsBitSet(sen_statusRegister, BinaryCodec.Bit3)
                    statusState.Flag5 = BinaryCodec.IsBitSet(sen_statusRegister, BinaryCodec.Bit4)
                End If
                statusState.Flag3 = BinaryCodec.IsBitSet(sen_statusRegister, BinaryCodec.Bit2)
                statusState.Flag6 = BinaryCodec.IsBitSet(sen_statusRegister, BinaryCodec.Bit5)
                statusState.Flag7 = BinaryCodec.IsBitSet(sen_statusRegister, BinaryCodec.Bit6)
                statusState.Flag8 = BinaryCodec.IsBitSet(sen_statusRegister, BinaryCodec.Bit7)
                Return statusState
            End Get
        End Property

        ''' <summary>
        ''' Maps bits 0 to 2 of the sensor register onto the three inputs; bits 3 to 7 are not
        ''' exposed.
        ''' </summary>
        Public ReadOnly Property SensorFlags() As SensorFlags2
            Get
                sensorState.Input1 = BinaryCodec.IsBitSet(sen_sensorRegister, BinaryCodec.Bit0)
                sensorState.Input2 = BinaryCodec.IsBitSet(sen_sensorRegister, BinaryCodec.Bit1)
                sensorState.Input3 = BinaryCodec.IsBitSet(sen_sensorRegister, BinaryCodec.Bit2)
                Return sensorState
            End Get
        End Property

        ''' <summary>
        ''' All four pressures divide their raw 32-bit value by 167772, so raw 16777200 reads as
        ''' exactly 100.
        ''' </summary>
        Public ReadOnly Property PressureA() As Double
            Get
                Return ConvertPressureRaw(sen_pressureA)
            End Get
        End Property

        Public ReadOnly Property PressureB() As Double
            Get
                Return ConvertPressureRaw(sen_pressureB)
            End Get
        End Property

        Public ReadOnly Property PressureC() As Double
            Get
                Return ConvertPressureRaw(sen_pressureC)
            End Get
        End Property

        Public ReadOnly Property PressureD() As Double
            Get
                Return ConvertPressureRaw(sen_pressureD)
            End Get
        End Property

        Public ReadOnly Property ErrorCountA() As Integer
            Get
                Return sen_errorsA
            End Get
        End Property

        Public ReadOnly Property ErrorCountB() As Integer
            Get
                Return sen_errorsB
            End Get
        End Property

        Public ReadOnly Property ErrorCountC() As Integer
            Get
                Return sen_errorsC
            End Get
        End Property

        Public ReadOnly Property ErrorCountD() As Integer
            Get
                Return sen_errorsD
            End Get
        End Property

        Public ReadOnly Property ExtraBytes() As Byte()
            Get
                Return sen_extraBytes
            End Get
        End Property

        ''' <summary>
        ''' raw * 1.6, so raw 1000 reads as 1600.
        ''' </summary>
        Public ReadOnly Property Voltage() As Double
            Get
                Return ConvertVoltage(sen_rawValues(5))
            End Get
        End Property

        ''' <summary>
        ''' Pressure scaled by the condition fraction. Raw pressure 610 gives 610 / 61 = 10. A
        ''' condition byte of 255 (100 percent) leaves 10, while 128 leaves about 5.02.
        ''' </summary>
        Public ReadOnly Property ScaledLoad() As Double
            Get
                Return ConvertPressure(sen_rawValues(4)) * (ByteToPercent(sen_condition) / 100)
            End Get
        End Property

        ''' <summary>
        ''' raw / 63, so raw 630 reads as 10.
        ''' </summary>
        Public ReadOnly Property Temperature() As Double
            Get
                Return ConvertTemperature(sen_rawValues(3))
            End Get
        End Property

        ''' <summary>
        ''' raw / 61, so raw 610 reads as 10.
        ''' </summary>
        Public ReadOnly Property Pressure() As Double
            Get
                Return ConvertPressure(sen_rawValues(4))
            End Get
        End Property

        ''' <summary>
        ''' Voltage divided by 1000, times Pressure. Raw voltage 1000 gives 1.6 and raw pressure 610
        ''' gives 10, so the result is 16.
        ''' </summary>
        Public ReadOnly Property Energy() As Double
            Get
                Return ConvertVoltage(sen_rawValues(5)) / 1000 * ConvertPressure(sen_rawValues(4))
            End Get
        End Property

#Region "usb command convertions"

        ''' <summary>
        ''' usb reply payload data
        ''' </summary>
        ''' <param name="dataBuffer"></param>
        ''' <returns>conversion status, buffer valid</returns>
        ''' <remarks></remarks>
        Public Function TryParse(ByVal dataBuffer() As Byte) As Boolean

            ' Same guards as the other parsers: Nothing or a wrong type byte returns False before
            ' any field changes, and the buffer must hold at least one byte.
            If dataBuffer Is Nothing Then
                Return False
            End If

            Dim bytePtr As Integer
            Dim tmpValue As Integer
            If dataBuffer(0) <> cCommand Then
                Return False
            End If

            Try
                ' Layout: byte 0 type, 1–12 six raw readings, 13–18 three temperatures, 19–22 two
                ' frequencies, 23–26 flow and 27–30 rpm as 32-bit values, 31 condition, 32 status
                ' register, 33 sensor register, 34–49 four 32-bit pressures, 50–55 three error
                ' counters, 56–57 skipped, 58–59 the fourth counter, 60–65 extra bytes; 66 bytes
                ' in all.
                bytePtr = 0
                'get command 
                BinaryCodec.ReadByte(dataBuffer, bytePtr)

                'get actual sensor values
                sen_rawValues(0) = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                sen_rawValues(1) = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                sen_rawValues(2) = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                sen_rawValues(3) = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                sen_rawValues(4) = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                sen_rawValues(5) = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                '
                tmpValue = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                ' The temperatures are converted to hundredths here, once, rather than in their
                ' property.
                sen_temperatures(0) = RawToTemperature(tmpValue)
                tmpValue = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                sen_temperatures(1) = RawToTemperature(tmpValue)
                tmpValue = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                sen_temperatures(2) = RawToTemperature(tmpValue)
                '
                sen_primaryFrequency = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                sen_secondaryFrequency = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                ' Flow and rpm are read as unsigned 32-bit values into Long fields, which hold the
                ' whole unsigned range. Pressure A is read the same way, while pressures B to D
                ' are read as signed 32-bit values.
                sen_flow = BinaryCodec.ReadUInt32(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                sen_rpm = BinaryCodec.ReadUInt32(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                '
                sen_condition = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                sen_statusRegister = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                sen_sensorRegister = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                '
                sen_pressureA = BinaryCodec.ReadUInt32(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                sen_pressureB = BinaryCodec.ReadInt32(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                sen_pressureC = BinaryCodec.ReadInt32(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                sen_pressureD = BinaryCodec.ReadInt32(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                '
                sen_errorsA = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                sen_errorsB = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                sen_errorsC = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                ' The two bytes at offsets 56 and 57 are read and discarded to advance the
                ' pointer, so the fourth error counter comes from offsets 58–59. Removing these
                ' reads would shift that counter and every extra byte by two.
                BinaryCodec.ReadByte(dataBuffer, bytePtr)
                BinaryCodec.ReadByte(dataBuffer, bytePtr)
                sen_errorsD = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                '
                For counter As Integer = 0 To 5
                    ' The six extra bytes from offsets 60 to 65 overwrite the internal array that
                    ' ExtraBytes returns.
                    sen_extraBytes(counter) = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                Next

                ' Returns True without setting any flag. If a read throws, the fields read so far
                ' keep their new values and the method returns False.
                Return True

            Catch
                Return False
            End Try

        End Function

#End Region

        ''' <summary>
        ''' Private helpers that turn a raw reading into a physical value with a single division or
        ''' multiplication by the class constants. Pressure, ScaledLoad, Energy, Temperature and
        ''' Voltage share them.
        ''' </summary>
        Private Function ConvertPressure(ByVal value As Integer) As Double
            Return value / dPressureDivisor
        End Function

        Private Function ConvertTemperature(ByVal value As Integer) As Double
            Return value / dTemperatureDivisor
        End Function

        Private Function ConvertVoltage(ByVal value As Integer) As Double
            Return value * dVoltageFactor
        End Function

        ''' <summary>
        ''' Takes a Long because the pressure fields hold 32-bit readings.
        ''' </summary>
        Private Function ConvertPressureRaw(ByVal value As Long) As Double
            Return value / 167772
        End Function

        ''' <summary>
        ''' Snapshot of the status register filled by StatusFlags: FlagN corresponds to register bit
        ''' N-1.
        ''' </summary>
        Public Structure StatusFlags2
            Public Flag1 As Boolean
            Public Flag2 As Boolean
            Public Flag3 As Boolean
            Public Flag4 As Boolean
            Public Flag5 As Boolean
            Public Flag6 As Boolean
            Public Flag7 As Boolean
            Public Flag8 As Boolean
        End Structure

        ''' <summary>
        ''' Snapshot of bits 0 to 2 of the sensor register, filled by SensorFlags.
        ''' </summary>
        Public Structure SensorFlags2
            Public Input1 As Boolean
            Public Input2 As Boolean
            Public Input3 As Boolean
        End Structure

    End Class

#End Region

#Region " keys "

    ''' <summary>
    ''' Message type 5, carrying three six-byte values. TryParse copies them out of a reply, and
    ''' Serialize writes them into a 200-byte frame. The properties hand out and accept the arrays
    ''' themselves rather than copies.
    ''' </summary>
    Public Class SecurityKeysMessage
        Inherits UnitConverter

#Region "constants"
        'command
        Private Const cCommand As Byte = &H5
#End Region

#Region "variables"
        ''' <summary>
        ''' Each array has upper bound 5, so six bytes, which is the count every loop below walks.
        ''' </summary>
        Private app_keyA(5) As Byte
        Private app_keyB(5) As Byte
        Private app_keyC(5) As Byte
        ' # flags
        Private dataValid As Boolean
#End Region        ' variables

        Public ReadOnly Property TypeCode() As Byte
            Get
                Return cCommand
            End Get
        End Property

        Public ReadOnly Property IsValid() As Boolean
            Get
                Return dataValid
            End Get
        End Property

        ''' <summary>
        ''' An array passed to the setter becomes the one that TryParse later overwrites in place.
        ''' An array with fewer than six elements makes TryParse return False and Serialize return
        ''' Nothing. KeyB and KeyC behave the same.
        ''' </summary>
        Public Property KeyA() As Byte()
            Get
                Return app_keyA
            End Get
            Set(ByVal Value As Byte())
                app_keyA = Value
            End Set
        End Property

        Public Property KeyB() As Byte()
            Get
                Return app_keyB
            End Get
            Set(ByVal Value As Byte())
                app_keyB = Value
            End Set
        End Property

        Public Property KeyC() As Byte()
            Get
                Return app_keyC
            End Get
            Set(ByVal Value As Byte())
                app_keyC = Value
            End Set
        End Property

#Region "usb command convertions"

        ''' <summary>
        ''' usb reply payload data
        ''' </summary>
        ''' <param name="dataBuffer"></param>
        ''' <returns>conversion status, buffer valid</returns>
        ''' <remarks></remarks>
        Public Function TryParse(ByVal dataBuffer() As Byte) As Boolean
            ' A buffer of Nothing or a wrong type byte returns False before any field changes. The
            ' buffer must hold at least one byte.
            If dataBuffer Is Nothing Then
                Return False
            End If

            Dim bytePtr As Integer
            If dataBuffer(0) <> cCommand Then
                Return False
            End If

            Try
                ' Layout: byte 0 type, bytes 1–6 KeyA, 7–12 KeyB, 13–18 KeyC; 19 bytes in all.
                bytePtr = 0
                'get command 
                BinaryCodec.ReadByte(dataBuffer, bytePtr)
                'get actual pump key values
                Dim i As Integer
                For i = 0 To 5
                    app_keyA(i) = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                Next
                For i = 0 To 5
                    app_keyB(i) = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                Next
                For i = 0 To 5
                    app_keyC(i) = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                Next

                ' Set only after all 18 bytes have been read, and never cleared in this class.
                dataValid = True
                Return True

            Catch
                Return False
            End Try

        End Function

        ''' <summary>
        ''' create usb-command with parameter values
        ''' </summary>
        ''' <returns>usb-command</returns>
        ''' <remarks></remarks>
        Public Function Serialize() As Byte()

            ' Only the first 19 of the 200 bytes are written; the rest stay zero.
            Dim byData(199) As Byte
            Dim bytePtr As Integer = 0

            Try
                ' command
                BinaryCodec.WriteByte(byData, cCommand, bytePtr)
                ' keys   
                Dim i As Integer
                For i = 0 To 5
                    BinaryCodec.WriteByte(byData, app_keyA(i), bytePtr)
                Next
                For i = 0 To 5
                    BinaryCodec.WriteByte(byData, app_keyB(i), bytePtr)
                Next
                For i = 0 To 5
                    BinaryCodec.WriteByte(byData, app_keyC(i), bytePtr)
                Next

            Catch
                byData = Nothing
            End Try

            Return byData
        End Function

#End Region

    End Class

#End Region

#Region "system"

    ''' <summary>
    ''' Message type 6. TryParse fills the raw fields from a 49-byte reply. The properties decode
    ''' them: bit fields become flag structures, ticks become frequencies and hundredths become
    ''' temperatures. Serialize writes every field back in the same order into a 100-byte frame.
    ''' Bit-field setters pass the byte loaded by TryParse to SetBit one named bit at a time, so
    ''' bits without a named flag are never passed to SetBit.
    ''' </summary>
    Public Class ConfigurationMessage
        Inherits UnitConverter

#Region "constants"
        ''' <summary>
        ''' FlowPerPulse is stored multiplied by this scale.
        ''' </summary>
        Private Const iFlowPulseScale As Long = 275
        ''' <summary>
        ''' Same value as the base-class constant, which is Private and not visible here. The
        ''' reference-rpm conversions use this copy.
        ''' </summary>
        Private Const iSensorLpm1Pulse60s As Double = 46875
        'command
        Private Const cCommand As Byte = &H6
#End Region

#Region "variables"
        Private app_mode As Byte
        Private app_valveByte As Byte
        Private app_relayByte As Byte
        ''' <summary>
        ''' Byte 4 of the frame has no property. TryParse stores it and Serialize sends it back
        ''' unchanged. It is separate from ReservedByte, which is byte 46.
        ''' </summary>
        Private app_reserved As Byte
        Private app_controlMode As Byte
        Private app_pumpOnDelay As Byte
        Private app_pumpOffDelay As Byte
        Private app_calibrationFrequency As Integer
        Private app_flowPerPulse As Long
        Private app_alarmByte As Byte
        Private app_warningByte As Byte
        Private app_referenceRpm As Integer
        Private app_flowAlarm As Long
        Private app_temperatureAlarm(1) As Integer
        Private app_operationByte As Byte
        Private app_minPercent As Byte
        Private app_minTemperature As Integer
        Private app_phase As Byte
        Private app_maxTemperature As Integer
        Private app_rpmLow As Integer
        Private app_rpmHigh As Integer
        Private app_rpmNominal As Integer
        Private app_temperatureLow As Integer
        Private app_temperatureHigh As Integer
        Private app_percentLow As Byte
        Private app_percentHigh As Byte
        Private app_enabled As Byte
        Private app_reservedByte As Byte
        Private app_pulseFrequency As Integer
        Private dataValid As Boolean
        ''' <summary>
        ''' Cached structures, refreshed from the raw bytes on each property read. Because they are
        ''' Structures, callers receive copies.
        ''' </summary>
        Private valveState As ValveFlags
        Private relayState As RelayFlags
        Private controlModeState As ControlModeFlags
        Private alarmState As AlarmFlags2
        Private warningState As WarningFlags2
        Private operationState As OperationFlags2
#End Region        ' variables

        Public ReadOnly Property TypeCode() As Byte
            Get
                Return cCommand
            End Get
        End Property

        Public ReadOnly Property IsValid() As Boolean
            Get
                Return dataValid
            End Get
        End Property

#Region "system properties"

        ''' <summary>
        ''' A raw byte with no conversion. CByte throws OverflowException for values outside 0–255,
        ''' as do PumpOnDelay, PumpOffDelay and Phase.
        ''' </summary>
        Public Property Mode() As Integer
            Get
                Return app_mode
            End Get
            Set(ByVal Value As Integer)
                app_mode = CByte(Value)
            End Set
        End Property

        ''' <summary>
        ''' Only bit 0 of the valve byte is named. The setter passes only that bit to SetBit.
        ''' </summary>
        Public Property ValveSettings() As ValveFlags
            Get
                valveState.ValveOpen = BinaryCodec.IsBitSet(app_valveByte, BinaryCodec.Bit0)
                Return valveState
            End Get
            Set(ByVal Value As ValveFlags)
                valveState = Value
                BinaryCodec.SetBit(app_valveByte, BinaryCodec.Bit0, valveState.ValveOpen)
            End Set
        End Property

        ''' <summary>
        ''' Bits 0 to 5 map to Relay1 through Relay6. Bits 6 and 7 have no flag and are never passed
        ''' to SetBit.
        ''' </summary>
        Public Property RelaySettings() As RelayFlags
            Get
                relayState.Relay1 = BinaryCodec.IsBitSet(app_relayByte, BinaryCodec.Bit0)
                relayState.Relay2 = BinaryCodec.IsBitSet(app_relayByte, BinaryCodec.Bit1)
                relayState.Relay3 = BinaryCodec.IsBitSet(app_relayByte, BinaryCodec.Bit2)
                relayState.Relay4 = BinaryCodec.IsBitSet(app_relayByte, BinaryCodec.Bit3)
                relayState.Relay5 = BinaryCodec.IsBitSet(app_relayByte, BinaryCodec.Bit4)
                relayState.Relay6 = BinaryCodec.IsBitSet(app_relayByte, BinaryCodec.Bit5)
                Return relayState
            End Get
            Set(ByVal Value As RelayFlags)
                relayState = Value
                BinaryCodec.SetBit(app_relayByte, BinaryCodec.Bit0, relayState.Relay1)
                BinaryCodec.SetBit(app_relayByte, BinaryCodec.Bit1, relayState.Relay2)
                BinaryCodec.SetBit(app_relayByte, BinaryCodec.Bit2, relayState.Relay3)
                BinaryCodec.SetBit(app_relayByte, BinaryCodec.Bit3, relayState.Relay4)
                BinaryCodec.SetBit(app_relayByte, BinaryCodec.Bit4, relayState.Relay5)
                BinaryCodec.SetBit(app_relayByte, BinaryCodec.Bit5, relayState.Relay6)
            End Set
        End Property

        ''' <summary>
        ''' Decodes the byte as a single choice: 0 is auto, 1 manual, 2 test, and any other value
        ''' off. A received 7 therefore reads as OffMode, and setting that structure back stores
        ''' 255, not 7.
        ''' </summary>
        Public Property ControlMode() As ControlModeFlags
            Get
                If app_controlMode = 0 Then
                    controlModeState.AutoMode = True
                    controlModeState.ManualMode = False
                    controlModeState.TestMode = False
                    controlModeState.OffMode = False
                ElseIf app_controlMode = 1 Then
                    controlModeState.AutoMode = False
                    controlModeState.ManualMode = True
                    controlModeState.TestMode = False
                    controlModeState.OffMode = False
                ElseIf app_controlMode = 2 Then
                    controlModeState.AutoMode = False
                    controlModeState.ManualMode = False
                    controlModeState.TestMode = True
                    controlModeState.OffMode = False
                Else
                    controlModeState.AutoMode = False
                    controlModeState.ManualMode = False
                    controlModeState.TestMode = False
                    controlModeState.OffMode = True
                End If
                Return controlModeState
            End Get
            Set(ByVal Value As ControlModeFlags)
                ' When several flags are True, the first in the order Auto, Manual, Test wins.
                ' With all four False, 255 is stored even if OffMode itself is False.
                controlModeState = Value
                If controlModeState.AutoMode Then
                    app_controlMode = 0
                ElseIf controlModeState.ManualMode Then
                    app_controlMode = 1
                ElseIf controlModeState.TestMode Then
                    app_controlMode = 2
                Else
                    app_controlMode = 255
                End If
            End Set
        End Property

        Public Property PumpOnDelay() As Integer
            Get
                Return app_pumpOnDelay
            End Get
            Set(ByVal Value As Integer)
                app_pumpOnDelay = CByte(Value)
            End Set
        End Property

        Public Property PumpOffDelay() As Integer
            Get
                Return app_pumpOffDelay
            End Get
            Set(ByVal Value As Integer)
                app_pumpOffDelay = CByte(Value)
            End Set
        End Property

        ''' <summary>
        ''' Tick-based like the other frequencies: 1000 is stored as 750 ticks.
        ''' </summary>
        Public Property CalibrationFrequency() As Double
            Get
                Return TicksToFrequency(app_calibrationFrequency)
            End Get
            Set(ByVal Value As Double)
                app_calibrationFrequency = FrequencyToTicks(Value)
            End Set
        End Property

        ''' <summary>
        ''' Stored multiplied by 275 and read back with integer division. So 4 is stored as 1100 and
        ''' reads as 4, while a received raw 1000 reads as 3, with the remainder of 175 dropped.
        ''' </summary>
        Public Property FlowPerPulse() As Integer
            Get
                Return CInt(app_flowPerPulse \ iFlowPulseScale)
            End Get
            Set(ByVal Value As Integer)
                app_flowPerPulse = Value * iFlowPulseScale
            End Set
        End Property

        ''' <summary>
        ''' All eight bits of the alarm byte map, in order, to Alarm1 through Alarm8.
        ''' </summary>
        Public Property AlarmFlags() As AlarmFlags2
            Get
                alarmState.Alarm1 = BinaryCodec.IsBitSet(app_alarmByte, BinaryCodec.Bit0)
                alarmState.Alarm2 = BinaryCodec.IsBitSet(app_alarmByte, BinaryCodec.Bit1)
                alarmState.Alarm3 = BinaryCodec.IsBitSet(app_alarmByte, BinaryCodec.Bit2)
                alarmState.Alarm4 = BinaryCodec.IsBitSet(app_alarmByte, BinaryCodec.Bit3)
                alarmState.Alarm5 = BinaryCodec.IsBitSet(app_alarmByte, BinaryCodec.Bit4)
                alarmState.Alarm6 = BinaryCodec.IsBitSet(app_alarmByte, BinaryCodec.Bit5)
                alarmState.Alarm7 = BinaryCodec.IsBitSet(app_alarmByte, BinaryCodec.Bit6)
                alarmState.Alarm8 = BinaryCodec.IsBitSet(app_alarmByte, BinaryCodec.Bit7)
                Return alarmState
            End Get
            Set(ByVal Value As AlarmFlags2)
                alarmState = Value
                BinaryCodec.SetBit(app_alarmByte, BinaryCodec.Bit0, alarmState.Alarm1)
                BinaryCodec.SetBit(app_alarmByte, BinaryCodec.Bit1, alarmState.Alarm2)
                BinaryCodec.SetBit(app_alarmByte, BinaryCodec.Bit2, alarmState.Alarm3)
                BinaryCodec.SetBit(app_alarmByte, BinaryCodec.Bit3, alarmState.Alarm4)
                BinaryCodec.SetBit(app_alarmByte, BinaryCodec.Bit4, alarmState.Alarm5)
                BinaryCodec.SetBit(app_alarmByte, BinaryCodec.Bit5, alarmState.Alarm6)
                BinaryCodec.SetBit(app_alarmByte, BinaryCodec.Bit6, alarmState.Alarm7)
                BinaryCodec.SetBit(app_alarmByte, BinaryCodec.Bit7, alarmState.Alarm8)
            End Set
        End Property

        ''' <summary>
        ''' Bits 0 to 4 map to Warning1 through Warning5; bits 5 to 7 are never passed to SetBit.
        ''' </summary>
        Public Property WarningFlags() As WarningFlags2
            Get
                warningState.Warning1 = BinaryCodec.IsBitSet(app_warningByte, BinaryCodec.Bit0)
                warningState.Warning2 = BinaryCodec.IsBitSet(app_warningByte, BinaryCodec.Bit1)
                warningState.Warning3 = BinaryCodec.IsBitSet(app_warningByte, BinaryCodec.Bit2)
                warningState.Warning4 = BinaryCodec.IsBitSet(app_warningByte, BinaryCodec.Bit3)
                warningState.Warning5 = BinaryCodec.IsBitSet(app_warningByte, BinaryCodec.Bit4)
                Return warningState
            End Get
            Set(ByVal Value As WarningFlags2)
                warningState = Value
                BinaryCodec.SetBit(app_warningByte, BinaryCodec.Bit0, warningState.Warning1)
                BinaryCodec.SetBit(app_warningByte, BinaryCodec.Bit1, warningState.Warning2)
                BinaryCodec.SetBit(app_warningByte, BinaryCodec.Bit2, warningState.Warning3)
                BinaryCodec.SetBit(app_warningByte, BinaryCodec.Bit3, warningState.Warning4)
                BinaryCodec.SetBit(app_warningByte, BinaryCodec.Bit4, warningState.Warning5)
            End Set
        End Property

        ''' <summary>
        ''' Stored through RpmToRawReference, so 1000 rpm is stored as 284 and reads back as 1000.
        ''' Because of the truncation, neighbouring speeds can share a raw value: 999 also stores
        ''' 284.
        ''' </summary>
        Public Property ReferenceRpm() As Integer
            Get
                Return RawToRpmReference(app_referenceRpm)
            End Get
            Set(ByVal Value As Integer)
                app_referenceRpm = RpmToRawReference(Value)
            End Set
        End Property

        ''' <summary>
        ''' The class does not keep the edge and calibration inputs, so the caller must pass the
        ''' same values used with SetFlowAlarm. Setting 1000 with edges 2 and calImpulse 1 stores
        ''' 168750, and reading with those same values returns 1000. A stored raw value of 600000 or
        ''' more reads as 0.
        ''' </summary>
        Public Function GetFlowRate(ByVal edges As Integer, ByVal calImpulse As Integer) As Double
            Return RawToFlow(app_flowAlarm, edges, calImpulse)
        End Function

        ''' <summary>
        ''' A flowAlarm of 0 makes FlowToRaw throw OverflowException.
        ''' </summary>
        Public Sub SetFlowAlarm(ByVal edges As Integer, ByVal calImpulse As Integer, ByVal flowAlarm As Double)
            app_flowAlarm = FlowToRaw(flowAlarm, edges, calImpulse)
        End Sub

        ''' <summary>
        ''' In hundredths, like every temperature field here: 45.5 is stored as 4550.
        ''' Temperature2Alarm uses the second array element in the same way.
        ''' </summary>
        Public Property Temperature1Alarm() As Double
            Get
                Return RawToTemperature(app_temperatureAlarm(0))
            End Get
            Set(ByVal Value As Double)
                app_temperatureAlarm(0) = TemperatureToRaw(Value)
            End Set
        End Property

        Public Property Temperature2Alarm() As Double
            Get
                Return RawToTemperature(app_temperatureAlarm(1))
            End Get
            Set(ByVal Value As Double)
                app_temperatureAlarm(1) = TemperatureToRaw(Value)
            End Set
        End Property

        ''' <summary>
        ''' Bits 0 to 2 map to OperationA through OperationC; bits 3 to 7 are never passed to
        ''' SetBit.
        ''' </summary>
        Public Property OperationFlags() As OperationFlags2
            Get
                operationState.OperationA = BinaryCodec.IsBitSet(app_operationByte, BinaryCodec.Bit0)
                operationState.OperationB = BinaryCodec.IsBitSet(app_operationByte, BinaryCodec.Bit1)
                operationState.OperationC = BinaryCodec.IsBitSet(app_operationByte, BinaryCodec.Bit2)
                Return operationState
            End Get
            Set(ByVal Value As OperationFlags2)
                operationState = Value
                BinaryCodec.SetBit(app_operationByte, BinaryCodec.Bit0, operationState.OperationA)
                BinaryCodec.SetBit(app_operationByte, BinaryCodec.Bit1, operationState.OperationB)
                BinaryCodec.SetBit(app_operationByte, BinaryCodec.Bit2, operationState.OperationC)
            End Set
        End Property

        ''' <summary>
        ''' A byte scaled to 0–100 percent through ByteToPercent and PercentToByte: 50 is stored as
        ''' 127 and reads back as about 49.8. PercentLow and PercentHigh work the same way.
        ''' </summary>
        Public Property MinPercent() As Double
            Get
                Return ByteToPercent(app_minPercent)
            End Get
            Set(ByVal Value As Double)
                app_minPercent = PercentToByte(Value)
            End Set
        End Property

        Public Property MinTemperature() As Double
            Get
                Return RawToTemperature(app_minTemperature)
            End Get
            Set(ByVal Value As Double)
                app_minTemperature = TemperatureToRaw(Value)
            End Set
        End Property

        Public Property Phase() As Integer
            Get
                Return app_phase
            End Get
            Set(ByVal Value As Integer)
                app_phase = CByte(Value)
            End Set
        End Property

        Public Property MaxTemperature() As Double
            Get
                Return RawToTemperature(app_maxTemperature)
            End Get
            Set(ByVal Value As Double)
                app_maxTemperature = TemperatureToRaw(Value)
            End Set
        End Property

        ''' <summary>
        ''' Raw 16-bit values with no conversion, unlike ReferenceRpm. RpmHigh and RpmNominal are
        ''' the same.
        ''' </summary>
        Public Property RpmLow() As Integer
            Get
                Return app_rpmLow
            End Get
            Set(ByVal Value As Integer)
                app_rpmLow = Value
            End Set
        End Property

        Public Property RpmHigh() As Integer
            Get
                Return app_rpmHigh
            End Get
            Set(ByVal Value As Integer)
                app_rpmHigh = Value
            End Set
        End Property

        Public Property RpmNominal() As Integer
            Get
                Return app_rpmNominal
            End Get
            Set(ByVal Value As Integer)
                app_rpmNominal = Value
            End Set
        End Property

        ''' <summary>
        ''' In hundredths, as for the other temperatures: 20.25 is stored as 2025. TemperatureHigh,
        ''' MinTemperature and MaxTemperature work the same way.
        ''' </summary>
        Public Property TemperatureLow() As Double
            Get
                Return RawToTemperature(app_temperatureLow)
            End Get
            Set(ByVal Value As Double)
                app_temperatureLow = TemperatureToRaw(Value)
            End Set
        End Property

        Public Property TemperatureHigh() As Double
            Get
                Return RawToTemperature(app_temperatureHigh)
            End Get
            Set(ByVal Value As Double)
                app_temperatureHigh = TemperatureToRaw(Value)
            End Set
        End Property

        Public Property PercentLow() As Double
            Get
                Return ByteToPercent(app_percentLow)
            End Get
            Set(ByVal Value As Double)
                app_percentLow = PercentToByte(Value)
            End Set
        End Property

        Public Property PercentHigh() As Double
            Get
                Return ByteToPercent(app_percentHigh)
            End Get
            Set(ByVal Value As Double)
                app_percentHigh = PercentToByte(Value)
            End Set
        End Property

        ''' <summary>
        ''' Only a byte of exactly 1 reads True. A received 2 reads False, and setting that value
        ''' back stores 0.
        ''' </summary>
        Public Property Enabled() As Boolean
            Get
                If app_enabled = 1 Then
                    Return True
                Else
                    Return False
                End If
            End Get
            Set(ByVal Value As Boolean)
                If Value Then
                    app_enabled = 1
                Else
                    app_enabled = 0
                End If
            End Set
        End Property

        ''' <summary>
        ''' Byte 46 of the frame, passed through unchanged.
        ''' </summary>
        Public Property ReservedByte() As Byte
            Get
                Return app_reservedByte
            End Get
            Set(ByVal Value As Byte)
                app_reservedByte = Value
            End Set
        End Property

        Public Property PulseFrequency() As Double
            Get
                Return TicksToFrequency(app_pulseFrequency)
            End Get
            Set(ByVal Value As Double)
                app_pulseFrequency = FrequencyToTicks(Value)
            End Set
        End Property

#End Region

#Region "usb command convertions"

        ''' <summary>
        ''' usb reply payload data
        ''' </summary>
        ''' <param name="dataBuffer"></param>
        ''' <returns>conversion status, buffer valid</returns>
        ''' <remarks></remarks>
        Public Function TryParse(ByVal dataBuffer() As Byte) As Boolean
            ' Same guards as the other parsers: Nothing or a wrong type byte returns False before
            ' any field changes, and the buffer must hold at least one byte.
            If dataBuffer Is Nothing Then
                Return False
            End If

            Dim bytePtr As Integer
            If dataBuffer(0) <> cCommand Then
                Return False
            End If

            Try
                ' Layout after the type byte: bytes 1–7 seven single bytes from mode to pump-off
                ' delay, 8–9 calibration frequency, 10–13 flow per pulse, 14 alarms, 15 warnings,
                ' 16–17 reference rpm, 18–21 flow alarm, 22–25 two temperature alarms, 26
                ' operation, 27 minimum percent, 28–29 minimum temperature, 30 phase, 31–32
                ' maximum temperature, 33–42 five 16-bit values, 43–46 four single bytes, 47–48
                ' pulse frequency; 49 bytes in all.
                bytePtr = 0
                'get command 
                BinaryCodec.ReadByte(dataBuffer, bytePtr)
                '
                app_mode = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_valveByte = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_relayByte = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_reserved = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_controlMode = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_pumpOnDelay = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_pumpOffDelay = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_calibrationFrequency = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                app_flowPerPulse = BinaryCodec.ReadUInt32(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                app_alarmByte = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_warningByte = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_referenceRpm = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                app_flowAlarm = BinaryCodec.ReadUInt32(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                app_temperatureAlarm(0) = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                app_temperatureAlarm(1) = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                app_operationByte = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_minPercent = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_minTemperature = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                app_phase = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_maxTemperature = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                app_rpmLow = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                app_rpmHigh = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                app_rpmNominal = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                app_temperatureLow = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                app_temperatureHigh = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                app_percentLow = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_percentHigh = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_enabled = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_reservedByte = BinaryCodec.ReadByte(dataBuffer, bytePtr)
                app_pulseFrequency = BinaryCodec.ReadInt16(dataBuffer, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                '
                dataValid = True
                ' dataValid is set only after every field has been read, and it is never cleared
                ' in this class. A read that throws leaves the earlier fields updated and returns
                ' False.
                Return True

            Catch
                Return False
            End Try

        End Function

        ''' <summary>
        ''' create usb-command with parameter values
        ''' </summary>
        ''' <returns>usb-command</returns>
        ''' <remarks></remarks>
        Public Function Serialize() As Byte()

            ' A 100-byte frame, unlike the 200 bytes of the other messages. The 49 bytes written
            ' match the TryParse layout, and the remaining 51 stay zero. Any exception returns
            ' Nothing.
            Dim byData(99) As Byte
            Dim bytePtr As Integer
            bytePtr = 0

            Try
                ' command
                BinaryCodec.WriteByte(byData, cCommand, bytePtr)
                ' data
                BinaryCodec.WriteByte(byData, app_mode, bytePtr)
                BinaryCodec.WriteByte(byData, app_valveByte, bytePtr)
                BinaryCodec.WriteByte(byData, app_relayByte, bytePtr)
                BinaryCodec.WriteByte(byData, app_reserved, bytePtr)
                BinaryCodec.WriteByte(byData, app_controlMode, bytePtr)
                BinaryCodec.WriteByte(byData, app_pumpOnDelay, bytePtr)
                BinaryCodec.WriteByte(byData, app_pumpOffDelay, bytePtr)
                BinaryCodec.WriteInt16(byData, app_calibrationFrequency, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                BinaryCodec.WriteUInt32(byData, app_flowPerPulse, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                BinaryCodec.WriteByte(byData, app_alarmByte, bytePtr)
                BinaryCodec.WriteByte(byData, app_warningByte, bytePtr)
                BinaryCodec.WriteInt16(byData, app_referenceRpm, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                BinaryCodec.WriteUInt32(byData, app_flowAlarm, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                BinaryCodec.WriteInt16(byData, app_temperatureAlarm(0), bytePtr, BinaryCodec.ByteOrder.littleEndian)
                BinaryCodec.WriteInt16(byData, app_temperatureAlarm(1), bytePtr, BinaryCodec.ByteOrder.littleEndian)
                BinaryCodec.WriteByte(byData, app_operationByte, bytePtr)
                BinaryCodec.WriteByte(byData, app_minPercent, bytePtr)
                BinaryCodec.WriteInt16(byData, app_minTemperature, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                BinaryCodec.WriteByte(byData, app_phase, bytePtr)
                BinaryCodec.WriteInt16(byData, app_maxTemperature, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                BinaryCodec.WriteInt16(byData, app_rpmLow, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                BinaryCodec.WriteInt16(byData, app_rpmHigh, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                BinaryCodec.WriteInt16(byData, app_rpmNominal, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                BinaryCodec.WriteInt16(byData, app_temperatureLow, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                BinaryCodec.WriteInt16(byData, app_temperatureHigh, bytePtr, BinaryCodec.ByteOrder.littleEndian)
                BinaryCodec.WriteByte(byData, app_percentLow, bytePtr)
                BinaryCodec.WriteByte(byData, app_percentHigh, bytePtr)
                BinaryCodec.WriteByte(byData, app_enabled, bytePtr)
                BinaryCodec.WriteByte(byData, app_reservedByte, bytePtr)
                BinaryCodec.WriteInt16(byData, app_pulseFrequency, bytePtr, BinaryCodec.ByteOrder.littleEndian)

            Catch
                byData = Nothing
            End Try

            Return byData
        End Function

#End Region

        ''' <summary>
        ''' Computes 1 / rpm * 46875 / 9.9 * 60, which is about 284090.9 / rpm, then truncates: 1000
        ''' rpm gives 284. An rpm of 0 makes the Double infinite, and CInt then throws
        ''' OverflowException.
        ''' </summary>
        Public Function RpmToRawReference(ByVal rpm As Integer) As Integer
            Dim result As Integer = 0
            Dim tmpValue As Double = rpm

            tmpValue = 1 / tmpValue * iSensorLpm1Pulse60s / 9.9 * 60
            result = CInt(Fix(tmpValue))

            Return result
        End Function

        ''' <summary>
        ''' The inverse, 46875 / (raw / 60 * 9.9). Example: 284 / 60 = 4.7333, times 9.9 = 46.86,
        ''' and 46875 / 46.86 = 1000.3, truncated to 1000. A raw value of 0 also ends in an infinite
        ''' Double and OverflowException.
        ''' </summary>
        Public Function RawToRpmReference(ByVal rawRpm As Integer) As Integer
            Dim result As Integer = 0
            Dim tmpValue As Double = rawRpm

            tmpValue /= 60
            tmpValue *= 9.9
            Dim rpmTmp As Double = iSensorLpm1Pulse60s / tmpValue
            result = CInt(Fix(rpmTmp))

            Return result
        End Function

        ''' <summary>
        ''' Snapshot of the alarm byte: AlarmN corresponds to bit N-1.
        ''' </summary>
        Public Structure AlarmFlags2
            Public Alarm1 As Boolean
            Public Alarm2 As Boolean
            Public Alarm3 As Boolean
            Public Alarm4 As Boolean
            Public Alarm5 As Boolean
            Public Alarm6 As Boolean
            Public Alarm7 As Boolean
            Public Alarm8 As Boolean
        End Structure

        Public Structure ValveFlags
            Public ValveOpen As Boolean
        End Structure

        Public Structure OperationFlags2
            Public OperationA As Boolean
            Public OperationB As Boolean
            Public OperationC As Boolean
        End Structure

        Public Structure RelayFlags
            Public Relay1 As Boolean
            Public Relay2 As Boolean
            Public Relay3 As Boolean
            Public Relay4 As Boolean
            Public Relay5 As Boolean
            Public Relay6 As Boolean
        End Structure

        ''' <summary>
        ''' Only one flag is meaningful at a time; the ControlMode getter always sets exactly one of
        ''' them True.
        ''' </summary>
        Public Structure ControlModeFlags
            Public AutoMode As Boolean
            Public ManualMode As Boolean
            Public TestMode As Boolean
            Public OffMode As Boolean
        End Structure

        Public Structure WarningFlags2
            Public Warning1 As Boolean
            Public Warning2 As Boolean
            Public Warning3 As Boolean
            Public Warning4 As Boolean
            Public Warning5 As Boolean
        End Structure

    End Class

#End Region

    ''' <summary>
    ''' all usb-commands for raw-data-read
    ''' </summary>
    <System.Flags()> _
    Public Enum MessageType As Byte
        ''' <summary>
        ''' Values 1 to 6 equal, in order, the type bytes of PumpStatusMessage, ControlMessage,
        ''' CurveTableMessage, SensorDataMessage, SecurityKeysMessage and ConfigurationMessage,
        ''' although the member names differ from the class names.
        ''' </summary>
        PumpAdvanced = 1
        PumpEventReport = 2
        SensorSettingsData = 3
        PumpDataTransfer = 4
        Keys = 5
        aquastreamSettings = 6
    End Enum

End Class
