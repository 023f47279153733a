' Provides integer helpers: XOR, AND, OR and complement, shifts, setting, clearing and testing
' single bits, and conversions between numbers and hexadecimal or binary digit strings, each
' overloaded for signed Integer and UInteger. The unsigned string parsers carry a trailing 2 in
' their names, since both versions take only a String and VB cannot overload on return type alone.
' The only state is a text encoding, chosen at construction and used by the byte/string
' conversions.
#Region "Imports"

Imports System.Text
Imports System.Globalization
Imports System.Collections.BitArray

#End Region

Namespace Bitwise
#Region "Bitwise"
    Public Class Bitwise

#Region "Fields"

        ''' <summary>
        ''' UTF-8 unless a code page is given; it affects only BytesToString and StringToBytes.
        ''' </summary>
        Private e As System.Text.Encoding = Nothing

#End Region

#Region "Constructors"

        Public Sub New()
            e = System.Text.Encoding.UTF8
        End Sub

        Public Sub New(ByVal CodePage As Integer)
            ' GetEncoding throws for a code page the platform does not support.
            e = System.Text.Encoding.GetEncoding(CodePage)
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Return DLL Version Info
        ''' </summary>
        Public ReadOnly Property DLLVersion() As Double
            Get
                Return 1.2
            End Get
        End Property

#End Region

#Region "XOR, OR, AND, Complement"
        ''' <summary>Binary XOR (Integer)</summary>
        Public Function [XOR](ByVal a As Integer, ByVal b As Integer) As Integer
            Return (a Xor b)
        End Function
        ''' <summary>Binary AND (Integer)</summary>
        Public Function [AND](ByVal a As Integer, ByVal b As Integer) As Integer
            Return (a And b)
        End Function
        ''' <summary>Binary OR (Integer)</summary>
        Public Function [OR](ByVal a As Integer, ByVal b As Integer) As Integer
            Return (a Or b)
        End Function
        ''' <summary>Binary Complement (Integer)</summary>
        Public Function Complement(ByVal a As Integer) As Integer
            ' Flips every bit, which for Integer equals -a - 1; e.g. Complement(0) is -1 and
            ' Complement(5) is -6.
            Return (Not a)
        End Function

        ''' <summary>Binary XOR (UInteger)</summary>
        Public Function [XOR](ByVal a As UInteger, ByVal b As UInteger) As UInteger
            Return (a Xor b)
        End Function
        ''' <summary>Binary AND (UInteger)</summary>
        Public Function [AND](ByVal a As UInteger, ByVal b As UInteger) As UInteger
            Return (a And b)
        End Function
        ''' <summary>Binary OR (UInteger)</summary>
        Public Function [OR](ByVal a As UInteger, ByVal b As UInteger) As UInteger
            Return (a Or b)
        End Function
        ''' <summary>Binary Complement (UInteger)</summary>
        Public Function Complement(ByVal a As UInteger) As UInteger
            ' For UInteger the result is 4294967295 - a; e.g. Complement(0UI) is 4294967295.
            Return (Not a)
        End Function

#End Region

#Region "HexToDec/DecToHex"
        ''' <summary>
        ''' Convert hexvalue in string to int
        ''' </summary>
        Public Function HexToDec(ByVal HexNumber As String) As Integer
            ' Hex digits of either case are accepted. Eight digits can set the sign bit, so
            ' "FFFFFFFF" gives -1 while "ff" gives 255; more significant digits than fit throw
            ' OverflowException.
            Return Int32.Parse(HexNumber, NumberStyles.HexNumber)
        End Function
        ''' <summary>
        ''' Convert int to hexvalue in string
        ''' </summary>
        Public Function DecToHex(ByVal DecNumber As Integer) As String
            ' Lowercase with no leading zeros; negative values show their two's-complement form,
            ' e.g. 255 gives "ff" and -1 gives "ffffffff".
            Return DecNumber.ToString("x")
        End Function
        ''' <summary>
        ''' Convert hexvalue in string to uint
        ''' </summary>
        Public Function HexToDec2(ByVal HexNumber As String) As UInt32
            Return UInt32.Parse(HexNumber, NumberStyles.HexNumber)
        End Function
        ''' <summary>
        ''' Convert uint to hexvalue in string
        ''' </summary>
        Public Function DecToHex(ByVal DecNumber As UInt32) As String
            Return DecNumber.ToString("x")
        End Function
#End Region

#Region "ByteArrayToString/StringToByteArray"
        ''' <summary>
        ''' Convert Bytes to String
        ''' </summary>
        Public Function BytesToString(ByVal Buffer As Byte(), ByVal Index As Integer, ByVal Count As Integer) As String
            ' Index and Count are byte positions in Buffer.
            Return e.GetString(Buffer, Index, Count)
        End Function

        ''' <summary>
        ''' Convert String to Bytes
        ''' </summary>
        Public Function StringToBytes(ByVal [String] As String, ByVal Index As Integer, ByVal Count As Integer) As Byte()
            ' Index and Count count characters of the string, not bytes; the result is the encoded
            ' bytes of that slice, e.g. with UTF-8, ("aé", 0, 2) gives three bytes.
            Return e.GetBytes([String].ToCharArray, Index, Count)
        End Function
#End Region

#Region "ShiftLeft/ShiftRight"
        Public Function ShiftLeft(ByVal Number As Integer, ByVal Count As Integer) As Integer
            ' VB masks the shift count to its low five bits, so Count 32 leaves Number unchanged
            ' and 33 acts like 1; bits pushed past bit 31 are dropped without an overflow error.
            Return (Number << Count)
        End Function

        Public Function ShiftRight(ByVal Number As Integer, ByVal Count As Integer) As Integer
            ' Arithmetic shift: the sign bit is copied in from the left, so ShiftRight(-8, 1) is
            ' -4.
            Return (Number >> Count)
        End Function

        Public Function ShiftLeft(ByVal Number As UInt32, ByVal Count As Integer) As UInt32
            Return (Number << Count)
        End Function

        Public Function ShiftRight(ByVal Number As UInt32, ByVal Count As Integer) As UInt32
            ' Logical shift: zeros come in from the left, e.g. &H80000000UI shifted right by 31 is
            ' 1.
            Return (Number >> Count)
        End Function
#End Region

#Region "DecToBin/BinToDec"
        ''' <summary>
        ''' Int
        ''' </summary>
        Public Function DecToBin(ByVal Number As Integer) As String
            ' The single Integer becomes a 32-bit BitArray with bit 0 as the least significant
            ' bit. Walking from 31 down to 0 puts the most significant bit first and always yields
            ' 32 characters; e.g. 5 gives 29 zeros then "101", and -1 gives 32 ones.
            Dim iArray(0) As Integer
            iArray(0) = Number
            Dim BinArray = New System.Collections.BitArray(iArray)
            Dim sb = New StringBuilder(BinArray.Length)
            For Bit As Integer = BinArray.Length - 1 To 0 Step -1
                sb.Append(If(BinArray(Bit), "1", "0"))
            Next
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Int
        ''' </summary>
        Public Function BinToDec(ByVal BinaryNumber As String) As Integer
            Dim Number As Integer = 0
            Dim Bit As Integer = 1
            ' Only the first 32 characters are used, and the last of them has weight 1; any
            ' character other than "1" counts as 0. E.g. "101": index 2 adds 1, index 1 adds
            ' nothing at weight 2, index 0 adds 4, giving 5. A "1" followed by 31 zeros adds
            ' weight &H80000000 and gives Integer.MinValue.
            For i As Integer = Math.Min(32, BinaryNumber.Length) - 1 To 0 Step -1
                If BinaryNumber.Chars(i) = "1"c Then Number += Bit
                Bit <<= 1
            Next i
            Return Number
        End Function

        ''' <summary>
        ''' UInt
        ''' </summary>
        Public Function DecToBin(ByVal Number As UInt32) As String
            ' BitConverter returns bytes in machine order, little-endian on the usual platforms,
            ' so bit 0 of the BitArray is again the least significant bit and the output has the
            ' same layout as the Integer overload; e.g. 4294967295 gives 32 ones.
            Dim tempArray() As Byte = BitConverter.GetBytes(Number)
            Dim BinArray = New System.Collections.BitArray(tempArray)
            Dim sb = New StringBuilder(BinArray.Length)
            For Bit As Integer = BinArray.Length - 1 To 0 Step -1
                sb.Append(If(BinArray(Bit), "1", "0"))
            Next
            Return sb.ToString
        End Function

        ''' <summary>
        ''' UInt
        ''' </summary>
        Public Function BinToDec2(ByVal BinaryNumber As String) As UInt32
            Dim Number As UInt32 = 0
            Dim Bit As UInt32 = 1
            ' Same digit walk as BinToDec but unsigned, so a 32-digit string starting with "1"
            ' gives values up to 4294967295 instead of a negative number.
            For i As Integer = Math.Min(32, BinaryNumber.Length) - 1 To 0 Step -1
                If BinaryNumber.Chars(i) = "1"c Then Number += Bit
                Bit <<= 1
            Next i
            Return Number
        End Function
#End Region

#Region "BitSet, BitClear, GetBit"

        ''' <summary>
        ''' Set Bit=1
        ''' </summary>
        ''' <param name="Number">Int</param>
        Public Function SetBit(ByVal Number As Integer, ByVal Bit As Integer) As Integer
            ' The shift count is masked to five bits, so Bit 32 sets bit 0, and Bit 31 sets the
            ' sign bit and makes the result negative; e.g. SetBit(4, 0) is 5.
            Return (Number Or (1 << Bit))
        End Function

        ''' <summary>
        ''' Set Bit=1
        ''' </summary>
        ''' <param name="Number">UInt</param>
        Public Function SetBit(ByVal Number As UInteger, ByVal Bit As Integer) As UInteger
            Return (Number Or (1UI << Bit))
        End Function

        ''' <summary>
        ''' Clears Bit: Set Bit=0
        ''' </summary>
        ''' <param name="Number">Int</param>
        Public Function ClearBit(ByVal Number As Integer, ByVal Bit As Integer) As Integer
            ' Not of the one-bit mask keeps every other bit; e.g. ClearBit(7, 1) is 5.
            Return (Number And Not (1 << Bit))
        End Function

        ''' <summary>
        ''' Clears Bit: Set Bit=0
        ''' </summary>
        ''' <param name="Number">Uint</param>
        Public Function ClearBit(ByVal Number As UInteger, ByVal Bit As Integer) As UInteger
            Return (Number And Not (1UI << Bit))
        End Function

        ''' <summary>
        ''' Return value of one specific Bit on given Number
        ''' </summary>
        ''' <param name="Number">Int</param>
        Public Function GetBit(ByVal Number As Integer, ByVal Bit As Integer) As Boolean
            Dim Mask As Integer = (1 << Bit)
            ' True only when the masked bit is set; e.g. GetBit(5, 2) is True and GetBit(5, 1) is
            ' False.
            Return ((Number And Mask) = Mask)
        End Function

        ''' <summary>
        ''' Return value of one specific Bit on given Number
        ''' </summary>
        ''' <param name="Number">Uint</param>
        Public Function GetBit(ByVal Number As UInteger, ByVal Bit As Integer) As Boolean
            Dim Mask As UInteger = (1UI << Bit)
            Return ((Number And Mask) = Mask)
        End Function
#End Region

    End Class
#End Region
End Namespace
