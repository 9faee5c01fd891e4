''' <summary>BitConverter in network (big-endian) byte order.</summary>
Public NotInheritable Class BigEndianBitConverter
    Public Shared Function ToUInt16(ByVal Value As Byte(), ByVal StartIndex As Integer) As UInt16
        ' The byte at StartIndex is the high byte, so 12 34 gives 0x1234; StartIndex + 1 must lie
        ' inside Value.
        Return CUShort((CUInt(Value(StartIndex)) << 8) Or Value(StartIndex + 1))
    End Function
    Public Shared Function ToUInt32(ByVal Value As Byte(), ByVal StartIndex As Integer) As UInt32
        ' Most significant byte comes first, so 00 00 01 02 gives 258.
        Return (CUInt(Value(StartIndex)) << 24) Or (CUInt(Value(StartIndex + 1)) << 16) Or (CUInt(Value(StartIndex + 2)) << 8) Or Value(StartIndex + 3)
    End Function
    Public Shared Function GetBytes(ByVal Value As UInt16) As Byte()
        Return {CByte(Value >> 8), CByte(Value And &HFFUS)}
    End Function
    Public Shared Function GetBytes(ByVal Value As UInt32) As Byte()
        Return {CByte(Value >> 24), CByte((Value >> 16) And &HFFUI), CByte((Value >> 8) And &HFFUI), CByte(Value And &HFFUI)}
    End Function
    Public Shared Function GetBytes(ByVal Value As Integer) As Byte()
        ' CUInt of a negative Integer would overflow, so the sign bit is cleared before the
        ' conversion and set again afterwards, keeping the two's complement bits. Example: -1
        ' gives FF FF FF FF.
        Return GetBytes(CUInt(Value And &H7FFFFFFF) Or If(Value < 0, &H80000000UI, 0UI))
    End Function
End Class
