''' <summary>Big-endian byte helpers and packed BCD used by the tables and descriptors.</summary>
Public Module MyMath
    Public Function FormatUInt16(ByVal Hi As Byte, ByVal Lo As Byte) As UInt16
        Return CUShort((CUInt(Hi) << 8) Or Lo)
    End Function
    Public Function FormatUInt32(ByVal B3 As Byte, ByVal B2 As Byte, ByVal B1 As Byte, ByVal B0 As Byte) As UInt32
        Return (CUInt(B3) << 24) Or (CUInt(B2) << 16) Or (CUInt(B1) << 8) Or B0
    End Function
    Public Function GetBytesFromUInt16(ByVal Value As UInt16, ByVal Msb As Boolean) As Byte
        Return CByte(If(Msb, Value >> 8, Value And &HFFUS))
    End Function
    Public Function GetBytesFromUInt32(ByVal Value As UInt32, ByVal Index As Byte) As Byte
        Return CByte((Value >> (8 * Index)) And &HFFUI)
    End Function
    ''' <summary>Packed BCD of the integer part of Value, most significant digit first, Digits/2 bytes.</summary>
    Public Function ToBCDbytes(ByVal Value As Decimal, ByVal Digits As Integer) As Byte()
        Dim Result(Digits \ 2 - 1) As Byte
        Dim v As Long = CLng(Math.Floor(Math.Abs(Value)))
        For i As Integer = Result.Length - 1 To 0 Step -1
            Result(i) = CByte((v Mod 10) Or ((v \ 10) Mod 10) << 4)
            v \= 100
        Next
        Return Result
    End Function
    ''' <summary>The time of Value as HH MM SS in packed BCD (Digits/2 bytes).</summary>
    Public Function ToBCDbytes(ByVal Value As Date, ByVal Digits As Integer) As Byte()
        Return ToBCDbytes(Value.Hour * 10000 + Value.Minute * 100 + Value.Second, Digits)
    End Function
End Module
