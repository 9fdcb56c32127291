''' <summary>
''' Exercises the shared BinaryCodec helpers through their observable results. Each test threads one
''' position variable by reference through a chain of reads or writes, so the order and width of the
''' calls is the layout under test. The helpers fall into four groups: byte-array helpers with a
''' chosen byte order; string helpers that hold one byte per character through code page 1252;
''' bit-mask and power-of-two helpers; and a writer that opens an error window when it runs past the
''' buffer. The last test closes that window from a timer so the call can return.
''' </summary>
Public Class BinaryCodecTests

#Region "byte arrays"

    <Fact>
    Public Sub NumbersRoundTripInBothByteOrders()
        ' Thirteen bytes hold two 16-bit values, two 32-bit values and one byte, and pos ending at
        ' 13 shows that each writer advances by its own width.
        Dim buffer(12) As Byte
        Dim pos As Integer = 0
        ' 4660 is 1234 hex, so big-endian gives 12 34 and little-endian gives 34 12. Likewise
        ' 305419896 is 12345678 hex.
        BinaryCodec.WriteInt16(buffer, 4660, pos, BinaryCodec.ByteOrder.bigEndian)
        BinaryCodec.WriteInt16(buffer, 4660, pos, BinaryCodec.ByteOrder.littleEndian)
        BinaryCodec.WriteUInt32(buffer, 305419896, pos, BinaryCodec.ByteOrder.bigEndian)
        BinaryCodec.WriteUInt32(buffer, 305419896, pos, BinaryCodec.ByteOrder.littleEndian)
        BinaryCodec.WriteByte(buffer, 200, pos)
        Assert.Equal(13, pos)
        Assert.Equal(New Byte() {&H12, &H34, &H34, &H12, &H12, &H34, &H56, &H78, &H78, &H56, &H34, &H12, 200}, buffer)

        ' Reading must repeat the same widths and orders, because reading the first pair
        ' little-endian would give 3412 hex, which is 13330, instead of 4660.
        pos = 0
        Assert.Equal(4660, BinaryCodec.ReadInt16(buffer, pos, BinaryCodec.ByteOrder.bigEndian))
        Assert.Equal(4660, BinaryCodec.ReadInt16(buffer, pos, BinaryCodec.ByteOrder.littleEndian))
        Assert.Equal(305419896L, BinaryCodec.ReadUInt32(buffer, pos, BinaryCodec.ByteOrder.bigEndian))
        Assert.Equal(305419896L, BinaryCodec.ReadUInt32(buffer, pos, BinaryCodec.ByteOrder.littleEndian))
        Assert.Equal(CByte(200), BinaryCodec.ReadByte(buffer, pos))
        Assert.Equal(13, pos)
    End Sub

    <Fact>
    Public Sub ReadInt32IsSignedWhereReadUInt32IsNot()
        ' FF FF FF FF is -1 when signed and 4294967295 when unsigned. 80 00 00 00 read big-endian
        ' as signed gives -2147483648, but read little-endian as unsigned it gives 128.
        Dim buffer As Byte() = {&HFF, &HFF, &HFF, &HFF, &H80, 0, 0, 0}
        Dim pos As Integer = 0
        Assert.Equal(-1L, BinaryCodec.ReadInt32(buffer, pos, BinaryCodec.ByteOrder.littleEndian))
        Assert.Equal(-2147483648L, BinaryCodec.ReadInt32(buffer, pos, BinaryCodec.ByteOrder.bigEndian))
        pos = 0
        Assert.Equal(4294967295L, BinaryCodec.ReadUInt32(buffer, pos, BinaryCodec.ByteOrder.bigEndian))
        Assert.Equal(128L, BinaryCodec.ReadUInt32(buffer, pos, BinaryCodec.ByteOrder.littleEndian))
    End Sub

    <Fact>
    Public Sub ReadersAtTheEndOfTheBuffer()
        Dim buffer As Byte() = {1, 2, 3}
        ' A 16-bit read with one byte left gives 0 and stays put.
        Dim pos As Integer = 2
        Assert.Equal(0, BinaryCodec.ReadInt16(buffer, pos, BinaryCodec.ByteOrder.bigEndian))
        Assert.Equal(2, pos)
        ' A 32-bit read that runs past the end is caught and gives 0.
        pos = 1
        Assert.Equal(0L, BinaryCodec.ReadUInt32(buffer, pos, BinaryCodec.ByteOrder.littleEndian))
        ' ReadByte has no check of its own.
        pos = 3
        Assert.Throws(Of IndexOutOfRangeException)(Function() BinaryCodec.ReadByte(buffer, pos))
    End Sub

#End Region

#Region "Windows-1252 strings"

    <Fact>
    Public Sub FixedStringSubstitutesLettersAndReadsThemBack()
        Dim raw As String = ""
        ' The result has seven characters and then NUL padding to 10. ö, ß and µ are stored as
        ' characters 239, 226 and 228, and on reading they map back, with the padding read as
        ' spaces except for a NUL in the last slot.
        BinaryCodec.WriteFixedString("Größe µ", 10, raw)
        Assert.Equal("Gr" & ChrW(239) & ChrW(226) & "e " & ChrW(228) & Chr(0) & Chr(0) & Chr(0), raw)
        Dim pos As Integer = 0
        Assert.Equal("Größe µ  " & Chr(0), BinaryCodec.ReadFixedString(raw, pos, 10))
        Assert.Equal(10, pos)
    End Sub

    <Fact>
    Public Sub FixedStringRules()
        ' Longer input is cut to Length - 1 characters and closed with NUL.
        Dim raw As String = ""
        BinaryCodec.WriteFixedString("Pumpe", 4, raw)
        Assert.Equal("Pum" & Chr(0), raw)
        ' Uppercase umlauts come back lowercase, and accents without a substitute are lost.
        raw = ""
        BinaryCodec.WriteFixedString("ÜÉ", 3, raw)
        Dim pos As Integer = 0
        Assert.Equal("üE" & Chr(0), BinaryCodec.ReadFixedString(raw, pos, 3))
        ' Too few characters left: Nothing, and the position stays.
        pos = 1
        Assert.Null(BinaryCodec.ReadFixedString(raw, pos, 3))
        Assert.Equal(1, pos)
    End Sub

    <Fact>
    Public Sub NumbersInStringsAreBigEndianCharacters()
        Dim raw As String = ""
        ' Each byte becomes one character, most significant first, through code page 1252, so byte
        ' 80 hex becomes the euro sign U+20AC rather than U+0080.
        BinaryCodec.AppendInt16ToString(4660, raw)
        BinaryCodec.AppendUInt32ToString(305419896, raw)
        BinaryCodec.AppendByteToString(&H80, raw)
        Assert.Equal(ChrW(&H12) & ChrW(&H34) & ChrW(&H12) & ChrW(&H34) & ChrW(&H56) & ChrW(&H78) & ChrW(&H20AC), raw)

        Dim pos As Integer = 0
        ' The three readers advance by 2, 4 and 1 characters, 7 in total.
        Assert.Equal(4660, BinaryCodec.ReadInt16FromString(raw, pos))
        Assert.Equal(305419896L, BinaryCodec.ReadUInt32FromString(raw, pos))
        Assert.Equal(CByte(&H80), BinaryCodec.ReadByteFromString(raw, pos))
        Assert.Equal(7, pos)
    End Sub

    <Fact>
    Public Sub PlainStringsNibblesAndHighBits()
        Dim raw As String = ""
        ' Unlike WriteFixedString, AppendFixedString keeps ä as it is, pads "ab" with NULs to 4
        ' characters, and cuts "äbcdef" to exactly 3 characters with no closing NUL.
        BinaryCodec.AppendFixedString("ab", 4, raw)
        BinaryCodec.AppendFixedString("äbcdef", 3, raw)
        Dim codec As New BinaryCodec()
        ' The high nibble 3 and the low nibble 10 make the character 3A hex, which is the colon.
        codec.AppendNibbles(3, 10, raw)
        Assert.Equal("ab" & Chr(0) & Chr(0) & "äbc:", raw)

        Dim pos As Integer = 4
        Assert.Equal("äbc", BinaryCodec.ReadSubstring(raw, pos, 3))
        ' The low-nibble reader leaves pos on the same character, and the high-nibble reader then
        ' advances it, so the two must be called in this order.
        Assert.Equal(CByte(10), BinaryCodec.ReadReversedLowBits(raw, pos))
        Assert.Equal(7, pos)
        Assert.Equal(CByte(3), BinaryCodec.ReadReversedHighBits(raw, pos))
        Assert.Equal(8, pos)
        Assert.Null(BinaryCodec.ReadSubstring(raw, pos, 1))
        Assert.Equal(8, pos)
    End Sub

    <Fact>
    Public Sub CharacterReadersAtTheEndAndAbove255()
        ' Byte 9C (hex) is a character above 255 in code page 1252.
        Dim raw As String = ""
        BinaryCodec.AppendByteToString(&H9C, raw)
        Dim pos As Integer = 0
        ' The nibbles come out as C and 9, which shows the readers convert œ back through code
        ' page 1252 instead of using its code point.
        Assert.Equal(CByte(12), BinaryCodec.ReadReversedLowBits(raw, pos))
        Assert.Equal(CByte(9), BinaryCodec.ReadReversedHighBits(raw, pos))
        ' Just past the last character: no data, and the position stays.
        Assert.Equal(CByte(0), BinaryCodec.ReadReversedLowBits(raw, pos))
        Assert.Equal(CByte(0), BinaryCodec.ReadReversedHighBits(raw, pos))
        Assert.Equal(CByte(0), BinaryCodec.ReadByteFromString(raw, pos))
        Assert.Equal(1, pos)
    End Sub

#End Region

#Region "bits"

    <Fact>
    Public Sub SetBitAndIsBitSetWorkOnMasks()
        ' Clearing Bit1 turns F into D, so Bit1 is mask 2 and bits count from 0. IsBitSet needs
        ' every bit of the mask: 85 is contained in 8D, but 03 is not, because bit 1 is clear.
        Dim b As Byte = &HF
        BinaryCodec.SetBit(b, CByte(BinaryCodec.Bit1), False)
        BinaryCodec.SetBit(b, CByte(BinaryCodec.Bit7), True)
        Assert.Equal(CByte(&H8D), b)
        Assert.True(BinaryCodec.IsBitSet(b, CByte(&H85)))
        Assert.False(BinaryCodec.IsBitSet(b, CByte(&H3)))

        Dim i As Integer = 0
        ' A mask with two bits is set or cleared as a whole, so after Bit2 is cleared only 2^20,
        ' which is 1048576, remains.
        BinaryCodec.SetBit(i, CInt(BinaryCodec.Bit20 Or BinaryCodec.Bit2), True)
        BinaryCodec.SetBit(i, CInt(BinaryCodec.Bit2), False)
        Assert.Equal(1048576, i)
        Assert.True(BinaryCodec.IsBitSet(i, CInt(BinaryCodec.Bit20)))

        Dim l As Long = 0
        ' Bit31 is 2147483648, which does not fit a signed Integer, so this uses the Long
        ' overload.
        BinaryCodec.SetBit(l, BinaryCodec.Bit31, True)
        Assert.Equal(2147483648L, l)
        Assert.True(BinaryCodec.IsBitSet(l, BinaryCodec.Bit31))
        Assert.False(BinaryCodec.IsBitSet(l, BinaryCodec.Bit30))
        ' A mask of 0 is always set.
        Assert.True(BinaryCodec.IsBitSet(0L, 0L))
    End Sub

    <Fact>
    Public Sub PowerOfTwoUpTo62()
        ' 2^62 is the largest power that fits a Long, and 63 overflows.
        Assert.Equal(1024L, BinaryCodec.PowerOfTwo(10))
        Assert.Equal(4611686018427387904L, BinaryCodec.PowerOfTwo(62))
        Assert.Throws(Of OverflowException)(Function() BinaryCodec.PowerOfTwo(63))
    End Sub

#End Region

    <Fact>
    Public Sub WriterPastTheEndShowsTheErrorBoxAndKeepsThePosition()
        Dim title As String = Nothing
        ' A Windows Forms timer ticks only while a message loop runs on this thread, so it fires
        ' while the error window is open. It records the title of the first open form and closes
        ' it, which lets WriteByte return.
        Dim closer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler closer.Tick,
            Sub()
                If Application.OpenForms.Count > 0 Then
                    title = Application.OpenForms(0).Text
                    Application.OpenForms(0).Close()
                End If
            End Sub
        closer.Start()
        Dim buffer(1) As Byte
        ' The buffer has two bytes, so pos 2 is one past the last index.
        Dim pos As Integer = 2
        BinaryCodec.WriteByte(buffer, 7, pos)
        closer.Stop()
        Assert.Equal(StringTable.Text114, title)
        Assert.Equal(2, pos)
    End Sub

End Class
