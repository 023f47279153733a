''' <summary>
''' Checks the bit operations and number-text conversions of one shared Bitwise instance against
''' known results, then probes the edges: the sign bit, binary strings longer than 32 digits, shift
''' counts above 31, and a "0x" prefix that is refused. Integer overloads act as signed, so
''' "FFFFFFFF" reads as -1 through HexToDec, while the UInteger overloads and HexToDec2/BinToDec2
''' keep all 32 bits.
''' </summary>
Public Class BitwiseTests
    Private ReadOnly b As New Bitwise.Bitwise()

    <Fact>
    Public Sub BitOperationsAndConversionsRoundTrip()
        Assert.Equal(6, b.XOR(5, 3))
        Assert.Equal(1, b.AND(5, 3))
        Assert.Equal(7, b.OR(5, 3))
        Assert.Equal(-6, b.Complement(5))
        Assert.Equal(&HFFFFFFFAUI, b.Complement(5UI))
        Assert.Equal("ff", b.DecToHex(255))
        Assert.Equal(255, b.HexToDec("FF"))
        Assert.Equal(&HFFFFFFFFUI, b.HexToDec2("FFFFFFFF"))
        ' DecToBin always pads to 32 digits, so 5 becomes 29 zeros followed by 101.
        Assert.Equal(New String("0"c, 29) & "101", b.DecToBin(5))
        Assert.Equal(5, b.BinToDec("101"))
        Assert.Equal(&H80000001UI, b.BinToDec2("1" & New String("0"c, 30) & "1"))
        Assert.Equal(16, b.ShiftLeft(1, 4))
        ' A signed shift right keeps the sign (-8 becomes -4), while the UInteger overload fills
        ' with zero (&HFFFFFFF8 becomes &H7FFFFFFC).
        Assert.Equal(-4, b.ShiftRight(-8, 1))
        Assert.Equal(&H7FFFFFFCUI, b.ShiftRight(&HFFFFFFF8UI, 1))
        Assert.Equal(9, b.SetBit(1, 3))
        Assert.Equal(1, b.ClearBit(9, 3))
        Assert.True(b.GetBit(9, 3))
        Assert.False(b.GetBit(9, 2))
        Dim bytes As Byte() = b.StringToBytes("häx", 0, 3)
        ' Under the default encoding ä takes two bytes, so three characters give 4 bytes.
        Assert.Equal(4, bytes.Length)
        Assert.Equal("häx", b.BytesToString(bytes, 0, bytes.Length))
    End Sub

    <Fact>
    Public Sub SignBitAndOutOfRangeEdges()
        Assert.Equal(-1, b.HexToDec("FFFFFFFF"))
        Assert.Equal("ffffffff", b.DecToHex(-1))
        Assert.Equal(Integer.MinValue, b.SetBit(0, 31))
        Assert.Equal(Integer.MinValue, b.BinToDec("1" & New String("0"c, 31)))
        ' Characters past the 32nd are ignored; anything but "1" counts as 0.
        Assert.Equal(b.BinToDec(New String("1"c, 32)), b.BinToDec(New String("1"c, 32) & "111"))
        ' "1x0" reads x as 0, giving binary 100, which is 4.
        Assert.Equal(4, b.BinToDec("1x0"))
        ' Shift counts use the low five bits only.
        Assert.Equal(2, b.ShiftLeft(1, 33))
        Assert.Throws(Of FormatException)(Function() b.HexToDec("0xFF"))
        Dim ascii As New Bitwise.Bitwise(20127)
        ' With code page 20127, ä becomes a single byte.
        Assert.Equal(1, ascii.StringToBytes("ä", 0, 1).Length)
    End Sub
End Class
