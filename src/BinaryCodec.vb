''' <summary>
''' Packs and unpacks fixed-width fields either in a Byte array, with an explicit ByteOrder, or in a
''' String whose characters stand for bytes through code page 1252, where string-based Int16 and
''' UInt32 fields are always big-endian. Read methods take a ByRef position, return the field found
''' there and, on success and except for ReadReversedLowBits, advance the position by the field
''' width; most return 0 or Nothing without advancing when the position is out of range. Every Write
''' and Append method extends a string or fills a buffer at a ByRef position, and on an exception
''' reports through ShowError and returns normally instead of rethrowing. Fields must therefore be
''' read back in the same order and widths they were written. The BitN constants are single-bit
''' masks for SetBit and IsBitSet, which test and change whole masks rather than bit indexes.
''' </summary>
Public Class BinaryCodec
    ''' <summary>
    ''' Each BitN equals 2^N and serves as a one-bit mask for SetBit and IsBitSet; Bit31 needs the L
    ''' suffix because 2147483648 exceeds Integer.MaxValue.
    ''' </summary>
    Public Const Bit0 As Long = 1
    Public Const Bit1 As Long = 2
    Public Const Bit2 As Long = 4
    Public Const Bit3 As Long = 8
    Public Const Bit4 As Long = 16
    Public Const Bit5 As Long = 32
    Public Const Bit6 As Long = 64
    Public Const Bit7 As Long = 128
    Public Const Bit8 As Long = 256
    Public Const Bit9 As Long = 512
    Public Const Bit10 As Long = 1024
    Public Const Bit11 As Long = 2048
    Public Const Bit12 As Long = 4096
    Public Const Bit13 As Long = 8192
    Public Const Bit14 As Long = 16384
    Public Const Bit15 As Long = 32768
    Public Const Bit16 As Long = 65536
    Public Const Bit17 As Long = 131072
    Public Const Bit18 As Long = 262144
    Public Const Bit19 As Long = 524288
    Public Const Bit20 As Long = 1048576
    Public Const Bit21 As Long = 2097152
    Public Const Bit22 As Long = 4194304
    Public Const Bit23 As Long = 8388608
    Public Const Bit24 As Long = 16777216
    Public Const Bit25 As Long = 33554432
    Public Const Bit26 As Long = 67108864
    Public Const Bit27 As Long = 134217728
    Public Const Bit28 As Long = 268435456
    Public Const Bit29 As Long = 536870912
    Public Const Bit30 As Long = 1073741824
    Public Const Bit31 As Long = 2147483648L

    ''' <summary>
    ''' 2 ^ BitNr is computed as a Double and CLng converts it, so PowerOfTwo(5) returns 32, the
    ''' same value as Bit5; BitNr must stay below 63 for the result to fit in a Long.
    ''' </summary>
    Public Shared Function PowerOfTwo(ByVal BitNr As Integer) As Long
        Return CLng(2 ^ BitNr)
    End Function

    Public Shared Function ReadFixedString(ByVal RawData As String, ByRef PositionCounter As Integer, ByVal Length As Integer) As String
        Dim tmp As Char
        Dim myData As String = Nothing
        ' Returns Nothing, with PositionCounter unchanged, when fewer than Length characters
        ' remain; a Length of 0 also yields Nothing because myData is never assigned.
        If (PositionCounter + Length) <= RawData.Length Then
            For i As Integer = 0 To Length - 1
                tmp = RawData.Chars(PositionCounter)
                ' Each placeholder that WriteFixedString writes is mapped back to one fixed
                ' character code, so both 'Ü' and 'ü', written as 'õ', come back as code 252; NUL
                ' padding becomes a space.
                Select Case tmp
                    Case Chr(0) : tmp = Convert.ToChar(32)
                    Case "õ"c : tmp = Convert.ToChar(252)
                    Case "á"c : tmp = Convert.ToChar(228)
                    Case "ï"c : tmp = Convert.ToChar(246)
                    Case "â"c : tmp = Convert.ToChar(223)
                    Case "ä"c : tmp = Convert.ToChar(181)
                End Select
                ' The last character is forced to NUL whatever was read, matching the terminator
                ' WriteFixedString appends; Length 5 over "ab" plus three NULs gives "ab", two
                ' spaces and a NUL.
                If i = Length - 1 Then tmp = Chr(0)
                myData &= tmp
                PositionCounter += 1
            Next
            Return myData
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Appends exactly Length characters, or one when Length is 0 or 1: up to Length-1 characters
    ''' of myString, truncated or NUL-padded, then a NUL terminator.
    ''' </summary>
    Public Shared Sub WriteFixedString(ByVal myString As String, ByVal Length As Integer, ByRef RawData As String)
        Try
            Dim tmp As Char
            If myString Is Nothing Then myString = ""
            For i As Integer = 0 To Length - 2
                If (i < myString.Length) Then
                    tmp = myString.Chars(i)
                    ' Characters are folded into the placeholders ReadFixedString recognises or
                    ' into plain letters; the accented E, I, i, o and e forms lose their accent
                    ' and do not come back on reading.
                    Select Case tmp
                        Case "Ü"c, "ü"c : tmp = "õ"c
                        Case "À"c, "Á"c, "Ä"c, "ä"c : tmp = "á"c
                        Case "È"c, "É"c, "Ê"c : tmp = "E"c
                        Case "ì"c, "í"c : tmp = "i"c
                        Case "Ì"c, "Í"c : tmp = "I"c
                        Case "Ö"c, "ö"c : tmp = "ï"c
                        Case "ò"c, "ó"c : tmp = "o"c
                        Case "ß"c : tmp = "â"c
                        Case "è"c, "é"c : tmp = "e"c
                        Case "µ"c : tmp = "ä"c
                    End Select
                Else
                    tmp = Chr(0)
                End If
                RawData &= tmp
            Next
            RawData &= Chr(0)
        Catch ex As Exception
            ShowError(StringTable.Text90, ex)
        End Try
    End Sub

    'this function returns one Byte from specified position in the packet header string
    Public Shared Function ReadByteFromString(ByVal RawData As String, ByRef PositionCounter As Integer) As Byte
        Dim b As Byte = Nothing

        ' Past the end this returns 0 without advancing, so callers must compare PositionCounter
        ' to tell that case from a real zero byte.
        If Not (PositionCounter >= RawData.Length) Then
            ' Code page 1252 turns the single character back into the byte AppendByteToString
            ' decoded it from; only element 0 of the buffer is used.
            Dim code As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
            Dim encodedBytes(10) As Byte
            code.GetBytes(RawData, PositionCounter, 1, encodedBytes, 0)
            b = encodedBytes(0)
            PositionCounter += 1
            Return b
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' No bounds check: an index outside buffer throws to the caller and posCounter stays
    ''' unchanged.
    ''' </summary>
    Public Shared Function ReadByte(ByVal buffer() As Byte, ByRef posCounter As Integer) As Byte
        Dim b As Byte = Nothing
        b = buffer(posCounter)
        posCounter += 1
        Return b
    End Function

    ''' <summary>
    ''' Decodes the byte through code page 1252 into one character, the inverse of
    ''' ReadByteFromString.
    ''' </summary>
    Public Shared Sub AppendByteToString(ByVal myByte As Byte, ByRef RawData As String)
        Try
            Dim b(0) As Byte
            b(0) = myByte
            Dim code As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
            RawData &= code.GetString(b, 0, 1)
        Catch ex As Exception
            ShowError(StringTable.Text92, ex)
        End Try
    End Sub

    ''' <summary>
    ''' buffer is written in place; an out-of-range pos is reported by ShowError and pos is not
    ''' advanced.
    ''' </summary>
    Public Shared Sub WriteByte(ByRef buffer() As Byte, ByVal data As Byte, ByRef pos As Integer)
        Try
            buffer(pos) = data
            pos += 1
        Catch ex As Exception
            ShowError(StringTable.Text94, ex)
        End Try
    End Sub

    'this function returns one UInt16 from specified position in the packet header string
    Public Shared Function ReadInt16(ByVal buffer() As Byte, ByRef PositionCounter As Integer, ByVal order As ByteOrder) As Integer
        Dim UInt16Value As Integer = Nothing
        ' The guard only ensures the first byte exists; a missing second byte raises an index
        ' exception that the Catch turns into 0 without advancing.
        If Not (PositionCounter + 1 > buffer.Length) Then
            Try
                ' The result is unsigned, 0 to 65535: bytes &H12 &H34 give 4660 big-endian and
                ' 13330 little-endian. An order other than the two enum values returns 0 without
                ' advancing.
                If order = ByteOrder.bigEndian Then
                    UInt16Value = buffer(PositionCounter) * 256 + buffer(PositionCounter + 1)
                    PositionCounter += 2
                ElseIf order = ByteOrder.littleEndian Then
                    UInt16Value = buffer(PositionCounter + 1) * 256 + buffer(PositionCounter)
                    PositionCounter += 2
                End If
            Catch
                Return Nothing
            End Try
            Return UInt16Value
        Else
            Return Nothing
        End If
    End Function

    'this function returns one UInt16 from specified position in the packet header string
    Public Shared Function ReadInt16FromString(ByVal RawData As String, ByRef PositionCounter As Integer) As Integer
        Dim UInt16Value As Integer = Nothing

        ' Always big-endian. With only one character left, GetBytes throws for the two-character
        ' count, and the Catch returns 0 with PositionCounter unchanged.
        If Not (PositionCounter + 1 > RawData.Length) Then
            Try
                Dim code As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
                Dim encodedBytes(2) As Byte
                code.GetBytes(RawData, PositionCounter, 2, encodedBytes, 0)
                UInt16Value = encodedBytes(0) * 256 + encodedBytes(1)
                PositionCounter += 2
            Catch
                Return Nothing
            End Try
            Return UInt16Value
        Else
            Return Nothing
        End If
    End Function

    Public Shared Sub AppendInt16ToString(ByVal myInteger As Integer, ByRef RawData As String)
        Dim HIntegerVal As Integer = Nothing
        Dim LIntegerVal As Integer = Nothing
        Try
            ' Splits into high and low byte: 4660 gives 18 and 52, that is &H12 &H34. Values
            ' outside 0 to 65535, negatives included, make CByte overflow, so ShowError runs and
            ' nothing is appended.
            HIntegerVal = myInteger \ 256
            LIntegerVal = myInteger - (HIntegerVal * 256)
            Dim bArray(1) As Byte
            bArray(0) = CByte(HIntegerVal)
            bArray(1) = CByte(LIntegerVal)
            Dim code As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
            RawData = RawData & code.GetString(bArray, 0, 2)
        Catch ex As Exception
            ShowError(StringTable.Text96, ex)
        End Try
    End Sub

    Public Shared Sub WriteInt16(ByRef buffer() As Byte, ByVal data As Integer, ByRef pos As Integer, ByVal order As ByteOrder)
        Dim HIntegerVal As Integer = Nothing
        Dim LIntegerVal As Integer = Nothing

        Try
            ' Same split and 0 to 65535 range as AppendInt16ToString; littleEndian stores the low
            ' byte first, at pos.
            HIntegerVal = data \ 256
            LIntegerVal = data - (HIntegerVal * 256)
            If order = ByteOrder.bigEndian Then
                buffer(pos) = CByte(HIntegerVal)
                buffer(pos + 1) = CByte(LIntegerVal)
            ElseIf order = ByteOrder.littleEndian Then
                buffer(pos + 1) = CByte(HIntegerVal)
                buffer(pos) = CByte(LIntegerVal)
            End If
            pos += 2
        Catch ex As Exception
            ShowError(StringTable.Text98, ex)
        End Try
    End Sub

    'this function returns one Int32 from specified position in the packet header string
    Public Shared Function ReadInt32(ByVal buffer() As Byte, ByRef PositionCounter As Integer, ByVal order As ByteOrder) As Long
        Dim UInt32Value As Long = Nothing
        ' As in ReadInt16, the guard covers only the first byte; a short buffer ends in the Catch
        ' and returns 0 with PositionCounter unchanged.
        If Not (PositionCounter + 1 > buffer.Length) Then
            Try
                ' Each byte is scaled by a Double power of two and summed into a Long, giving 0 to
                ' 4294967295 before the sign step.
                If order = ByteOrder.bigEndian Then
                    UInt32Value += buffer(PositionCounter) * 2 ^ 24
                    UInt32Value += buffer(PositionCounter + 1) * 2 ^ 16
                    UInt32Value += buffer(PositionCounter + 2) * 2 ^ 8
                    UInt32Value += buffer(PositionCounter + 3)
                    PositionCounter += 4
                ElseIf order = ByteOrder.littleEndian Then
                    UInt32Value += buffer(PositionCounter + 3) * 2 ^ 24
                    UInt32Value += buffer(PositionCounter + 2) * 2 ^ 16
                    UInt32Value += buffer(PositionCounter + 1) * 2 ^ 8
                    UInt32Value += buffer(PositionCounter)
                    PositionCounter += 4
                End If
                ' Values above Int32.MaxValue become their two's-complement negative, v -
                ' 4294967296: FF FF FF FE is 4294967294, then 4294967295 - 4294967293 = 2, negated
                ' to -2.
                If UInt32Value > Int32.MaxValue Then
                    UInt32Value = UInt32.MaxValue - (UInt32Value - 1)
                    UInt32Value = -UInt32Value
                End If
            Catch
                Return 0
            End Try
            Return UInt32Value
        Else
            Return Nothing
        End If
    End Function

    'this function returns one UInt32 from specified position in the packet header string
    Public Shared Function ReadUInt32(ByVal buffer() As Byte, ByRef PositionCounter As Integer, ByVal order As ByteOrder) As Long
        Dim UInt32Value As Long = Nothing
        ' Same assembly as ReadInt32 without the sign step, so FF FF FF FE stays 4294967294.
        If Not (PositionCounter + 1 > buffer.Length) Then
            Try
                If order = ByteOrder.bigEndian Then
                    UInt32Value += buffer(PositionCounter) * 2 ^ 24
                    UInt32Value += buffer(PositionCounter + 1) * 2 ^ 16
                    UInt32Value += buffer(PositionCounter + 2) * 2 ^ 8
                    UInt32Value += buffer(PositionCounter + 3)
                    PositionCounter += 4
                ElseIf order = ByteOrder.littleEndian Then
                    UInt32Value += buffer(PositionCounter + 3) * 2 ^ 24
                    UInt32Value += buffer(PositionCounter + 2) * 2 ^ 16
                    UInt32Value += buffer(PositionCounter + 1) * 2 ^ 8
                    UInt32Value += buffer(PositionCounter)
                    PositionCounter += 4
                End If
            Catch
                Return 0
            End Try
            Return UInt32Value
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Big-endian with no guard: fewer than four characters left makes GetBytes throw straight to
    ''' the caller; the characters 00 01 00 00 yield 65536.
    ''' </summary>
    Public Shared Function ReadUInt32FromString(ByVal RawData As String, ByRef PositionCounter As Integer) As Long
        Dim UInt32Value As Long = Nothing
        Dim code As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
        Dim b(4) As Byte
        code.GetBytes(RawData, PositionCounter, 4, b, 0)
        UInt32Value = CLng(b(0) * 2 ^ 24)
        UInt32Value += CLng(b(1) * 2 ^ 16)
        UInt32Value += CLng(b(2) * 2 ^ 8)
        UInt32Value += CLng(b(3))

        PositionCounter += 4
        Return UInt32Value
    End Function

    Public Shared Sub AppendUInt32ToString(ByVal myLong As Long, ByRef RawData As String)
        Dim HInteger As Long = Nothing
        Dim H2Integer As Long = Nothing
        Dim L2Integer As Long = Nothing
        Dim LInteger As Long = Nothing
        Try
            ' Successive division takes the bytes from most to least significant: 305419896 gives
            ' 18, 52, 86, 120, that is &H12345678. Inputs of 4294967296 or more, and any negative
            ' value such as a ReadInt32 result, overflow CByte, so ShowError runs and RawData is
            ' unchanged.
            HInteger = myLong \ 16777216
            myLong -= (HInteger * 16777216)
            H2Integer = myLong \ 65536
            myLong -= (H2Integer * 65536)
            L2Integer = myLong \ 256
            LInteger = myLong - (L2Integer * 256)
            Dim bArray(3) As Byte
            bArray(0) = CByte(HInteger)
            bArray(1) = CByte(H2Integer)
            bArray(2) = CByte(L2Integer)
            bArray(3) = CByte(LInteger)
            Dim code As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
            RawData = RawData & code.GetString(bArray, 0, 4)
        Catch ex As Exception
            ShowError(StringTable.Text100, ex)
        End Try
    End Sub

    Public Shared Sub WriteUInt32(ByRef buffer() As Byte, ByVal data As Long, ByRef pos As Integer, ByVal order As ByteOrder)
        Dim HInteger As Long = Nothing
        Dim H2Integer As Long = Nothing
        Dim L2Integer As Long = Nothing
        Dim LInteger As Long = Nothing
        Try
            ' Same byte split and range as AppendUInt32ToString; littleEndian places the least
            ' significant byte at pos.
            HInteger = data \ 16777216
            data -= (HInteger * 16777216)
            H2Integer = data \ 65536
            data -= (H2Integer * 65536)
            L2Integer = data \ 256
            LInteger = data - (L2Integer * 256)
            If order = ByteOrder.bigEndian Then
                buffer(pos) = CByte(HInteger)
                buffer(pos + 1) = CByte(H2Integer)
                buffer(pos + 2) = CByte(L2Integer)
                buffer(pos + 3) = CByte(LInteger)
            ElseIf order = ByteOrder.littleEndian Then
                buffer(pos + 3) = CByte(HInteger)
                buffer(pos + 2) = CByte(H2Integer)
                buffer(pos + 1) = CByte(L2Integer)
                buffer(pos) = CByte(LInteger)
            End If
            pos += 4
        Catch ex As Exception
            ShowError(StringTable.Text102, ex)
        End Try
    End Sub

    Public Shared Function ReadReversedHighBits(ByVal RawData As String, ByRef PositionCounter As Integer) As Byte
        Dim NibbleValue As Byte = Nothing
        Dim myByte As Byte = Nothing
        ' Moves the upper nibble down by testing bits 4 to 7 and adding 2^(i-4): &HA7 has bits 7
        ' and 5 set, giving 8 + 2 = 10. Out of range returns 0 without advancing.
        If PositionCounter < RawData.Length Then
            Dim code As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
            Dim encodedBytes(1) As Byte
            code.GetBytes(RawData, PositionCounter, 1, encodedBytes, 0)
            myByte = encodedBytes(0)
            For i As Integer = 4 To 7 'only need the 4 most significant bits of the byte
                If (myByte And 2 ^ i) = 2 ^ i Then
                    NibbleValue = CByte(NibbleValue + 2 ^ (i - 4))
                End If
            Next i
            PositionCounter += 1
            Return NibbleValue
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function ReadReversedLowBits(ByVal RawData As String, ByRef PositionCounter As Integer) As Byte
        Dim NibbleValue As Byte = Nothing
        Dim myByte As Byte = Nothing
        ' Returns the lower nibble, 7 for &HA7, but never advances PositionCounter, so reading
        ' both halves of one byte means calling this before ReadReversedHighBits.
        If PositionCounter < RawData.Length Then
            myByte = System.Text.Encoding.GetEncoding(1252).GetBytes(RawData.Substring(PositionCounter, 1))(0)
            For i As Integer = 0 To 3
                If (myByte And 2 ^ i) = 2 ^ i Then
                    NibbleValue = CByte(NibbleValue + 2 ^ i)
                End If
            Next i
            Return NibbleValue
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Unlike the other members this is an instance method, so it needs a BinaryCodec object. The
    ''' character code HNibble * 16 + LNibble is used directly, not through code page 1252 as in the
    ''' other Append methods; 10 and 7 give code 167.
    ''' </summary>
    Public Sub AppendNibbles(ByVal HNibble As Byte, ByVal LNibble As Byte, ByRef RawData As String)
        Try
            RawData = RawData & Convert.ToChar(HNibble * 16 + LNibble)
        Catch ex As Exception
            ShowError(StringTable.Text104, ex)
        End Try
    End Sub

    'this function copies the substring from specified position in the packet header string
    Public Shared Function ReadSubstring(ByVal RawData As String, ByRef PositionCounter As Integer, ByVal Length As Integer) As String
        Dim mySubstring As String = Nothing
        ' Copies characters unchanged, with no NUL or placeholder handling; returns Nothing
        ' without advancing when fewer than Length remain.
        If (PositionCounter + Length) <= RawData.Length Then
            mySubstring = RawData.Substring(PositionCounter, Length)
            PositionCounter += Length
            Return mySubstring
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Writes exactly Length characters, truncating or NUL-padding myString without substitution
    ''' and without forcing a final NUL, so reading it with ReadFixedString would replace its last
    ''' character with NUL.
    ''' </summary>
    Public Shared Sub AppendFixedString(ByVal myString As String, ByVal Length As Integer, ByRef RawData As String)
        Try
            Dim tmp As Char
            If myString Is Nothing Then myString = ""
            For i As Integer = 0 To Length - 1
                If (i < myString.Length) Then
                    tmp = myString.Chars(i)
                Else : tmp = Chr(0)
                End If
                RawData &= tmp
            Next

        Catch ex As Exception
            ShowError(StringTable.Text106, ex)
        End Try
    End Sub

    ''' <summary>
    ''' BitNumber is a mask such as Bit1, not a bit index: BitSource 5 with Bit1 and True gives 7,
    ''' with Bit0 and False gives 4. A mask of several bits sets or clears all of them.
    ''' </summary>
    Public Shared Sub SetBit(ByRef BitSource As Long, ByVal BitNumber As Long, ByVal BitValue As Boolean)
        If BitValue = True Then
            BitSource = BitSource Or BitNumber
        Else
            BitSource = (Not BitNumber) And BitSource
        End If
    End Sub

    Public Shared Sub SetBit(ByRef BitSource As Integer, ByVal BitNumber As Integer, ByVal BitValue As Boolean)
        If BitValue = True Then
            BitSource = BitSource Or BitNumber
        Else
            BitSource = (Not BitNumber) And BitSource
        End If
    End Sub

    Public Shared Sub SetBit(ByRef BitSource As Byte, ByVal BitNumber As Byte, ByVal BitValue As Boolean)
        If BitValue = True Then
            BitSource = BitSource Or BitNumber
        Else
            ' 255 Xor the mask is the byte-wide complement, keeping the cleared result within Byte
            ' range.
            BitSource = (255 Xor BitNumber) And BitSource
        End If
    End Sub

    ''' <summary>
    ''' True only when every bit of the mask is set: source 6 with mask 3 gives 2, so False; a mask
    ''' of 0 always yields True.
    ''' </summary>
    Public Shared Function IsBitSet(ByVal Bitsource As Long, ByVal BitNumber As Long) As Boolean
        Dim MaskedValue As Long = Nothing
        Dim BitValue As Boolean = Nothing
        MaskedValue = (Bitsource And BitNumber)
        If MaskedValue = BitNumber Then
            BitValue = True
        Else : BitValue = False
        End If
        Return BitValue
    End Function

    Public Shared Function IsBitSet(ByVal Bitsource As Integer, ByVal BitNumber As Integer) As Boolean
        Dim MaskedValue As Integer = Nothing
        Dim BitValue As Boolean = Nothing
        MaskedValue = (Bitsource And BitNumber)
        If MaskedValue = BitNumber Then
            BitValue = True
        Else : BitValue = False
        End If
        Return BitValue
    End Function

    Public Shared Function IsBitSet(ByVal Bitsource As Byte, ByVal BitNumber As Byte) As Boolean
        Dim MaskedValue As Byte = Nothing
        Dim BitValue As Boolean = Nothing
        MaskedValue = (Bitsource And BitNumber)
        If MaskedValue = BitNumber Then
            BitValue = True
        Else : BitValue = False
        End If
        Return BitValue
    End Function

    ''' <summary>
    ''' Builds the message from the caller's text, the exception message and the name of the method
    ''' that threw, shows it in a modal message box and echoes it to Debug output; every Catch in
    ''' the Write and Append methods ends here, so their callers see no exception.
    ''' </summary>
    Public Shared Sub ShowError(ByVal moduleName As String, ByVal e As System.Exception)
        Dim errMsg As String = Nothing
        Dim errTitle As String = Nothing
        errMsg = StringTable.Text108 & e.Message & StringTable.Text110 & moduleName & StringTable.Text112 & e.TargetSite.Name
        errTitle = StringTable.Text114
        MessageBox.Show(errMsg, errTitle, MessageBoxButtons.OK)
        Debug.Write(errMsg)
    End Sub

    ''' <summary>
    ''' Selects byte order for the buffer-based Int16 and Int32 methods; the string-based methods
    ''' take no order and are big-endian.
    ''' </summary>
    Public Enum ByteOrder
        bigEndian = 0 '00 00 00 01 Int32Value = 1
        littleEndian = 1 '01 00 00 00 Int32Value = 1
    End Enum

End Class
