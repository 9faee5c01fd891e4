Imports MyClasses.DTVStream

''' <summary>Transport streams made here, one packet per PSI section, for the view tests.</summary>
Friend Module TestStreams

    Function B(ParamArray v() As Integer) As Byte()
        Return v.Select(Function(x) CByte(x)).ToArray()
    End Function

    ''' <summary>A long-form section (version 0, current) with its CRC-32.</summary>
    Function Section(tid As Integer, ext As Integer, body As Byte()) As Byte()
        Dim s As New List(Of Byte)(B(tid, &HB0 Or ((body.Length + 9) >> 8), (body.Length + 9) And &HFF, ext >> 8, ext And &HFF, &HC1, 0, 0))
        s.AddRange(body)
        Dim crc As UInteger = &HFFFFFFFFUI
        For Each x As Byte In s
            crc = crc Xor (CUInt(x) << 24)
            For i As Integer = 1 To 8
                crc = If((crc And &H80000000UI) <> 0, (crc << 1) Xor &H4C11DB7UI, crc << 1)
            Next
        Next
        s.AddRange(B(crc >> 24, (crc >> 16) And &HFF, (crc >> 8) And &HFF, crc And &HFF))
        Return s.ToArray()
    End Function

    Sub Add(pk As Collections.PacketCollection, pid As Integer, sec As Byte())
        Dim p() As Byte = Enumerable.Repeat(CByte(&HFF), 188).ToArray()
        Array.Copy(B(&H47, &H40 Or (pid >> 8), pid And &HFF, &H10, 0), p, 5)
        Array.Copy(sec, 0, p, 5, sec.Length)
        pk.Add(New Packet(p))
    End Sub

    ''' <summary>
    ''' DVB, TS id 1: program 1 (PMT 0x100: video 0x101 with PCR, audio 0x102) named "One" by
    ''' provider "P" in the SDT, LCN 5 in the NIT; program 2 (PMT 0x200: private data 0x201,
    ''' PCR 0x210, ECM 0x220 of CA system 0x0B00); CAT with EMM 0x230. PID 0x400 is announced
    ''' nowhere (it shows as unreferenced when the rates carry it). With esEcm, the data stream
    ''' 0x201 has an ECM of its own, 0x221. The SDT names service sdtService.
    ''' </summary>
    Function Dvb(Optional esEcm As Boolean = False, Optional sdtService As Integer = 1) As Collections.PacketCollection
        Dim pk As New Collections.PacketCollection
        Add(pk, 0, Section(0, 1, B(0, 1, &HE1, 0, 0, 2, &HE2, 0)))
        Add(pk, &H100, Section(2, 1, B(&HE1, 1, &HF0, 0, 2, &HE1, 1, &HF0, 0, 3, &HE1, 2, &HF0, 0)))
        Add(pk, &H200, Section(2, 2, B(&HE2, &H10, &HF0, 6, 9, 4, &HB, 0, &HE2, &H20, 6, &HE2, 1, &HF0).Concat(If(esEcm, B(6, 9, 4, &HB, 0, &HE2, &H21), B(0))).ToArray()))
        Add(pk, 1, Section(1, &HFFFF, B(9, 4, &HB, 0, &HE2, &H30)))
        Add(pk, &H10, Section(&H40, 5, B(&HF0, 0, &HF0, 20, 0, 1, 0, 1, &HF0, 14, &H41, 6, 0, 1, 1, 0, 2, 1, &H83, 4, 0, 1, &HFC, 5)))
        Add(pk, &H11, Section(&H42, 1, B(0, 1, &HFF, 0, sdtService, &HFC, &H80, 9, &H48, 7, 1, 1, AscW("P"), 3, AscW("O"), AscW("n"), AscW("e"))))
        Return pk
    End Function

    ''' <summary>
    ''' ATSC, TS id 1: program prog (PMT 0x30, video 0x31 with PCR); on 0x1FFB an MGT listing the
    ''' TVCT (with eit, first EIT-0 on 0x1D00), a TVCT with channel "ABCDEFG" 7.1, source id 1,
    ''' for the program (table id vct: 0xC9 makes it a CVCT), and an STT.
    ''' </summary>
    Function Atsc(Optional prog As Integer = 1, Optional eit As Boolean = False, Optional vct As Integer = &HC8) As Collections.PacketCollection
        Dim pk As New Collections.PacketCollection
        Add(pk, 0, Section(0, 1, B(0, prog, &HE0, &H30)))
        Add(pk, &H30, Section(2, prog, B(&HE0, &H31, &HF0, 0, 2, &HE0, &H31, &HF0, 0)))
        Dim eitTable() As Byte = If(eit, B(1, 0, &HFD, 0, &HE0, 0, 0, 0, &H40, &HF0, 0), B())
        Add(pk, &H1FFB, Section(&HC7, 0, B(0, 0, 1 + eitTable.Length \ 11).Concat(eitTable).Concat(B(0, 0, &HFF, &HFB, &HE0, 0, 0, 0, &H40, &HF0, 0, &HF0, 0)).ToArray()))
        Dim channel As New List(Of Byte)(Text.Encoding.BigEndianUnicode.GetBytes("ABCDEFG"))
        channel.AddRange(B(&HF0, 7 << 2, 1, 4, 0, 0, 0, 0, 0, 1, 0, prog, &HD, &HC2, 0, 1, &HFC, 0))
        Add(pk, &H1FFB, Section(vct, 1, B(0, 1).Concat(channel).Concat(B(&HFC, 0)).ToArray()))
        Add(pk, &H1FFB, Section(&HCD, 0, B(0, 0, 0, 0, 0, 18, &H60, 0)))
        Return pk
    End Function

    ''' <summary>
    ''' DVB, TS id 1, each program's PCR on a PID of its own: program 1 (PMT 0x500: video 0x511,
    ''' audio 0x512, PCR 0x520 above them), program 2 (PMT 0x600: video 0x611, audio 0x612, PCR
    ''' 0x610 below them).
    ''' </summary>
    Function PcrApart() As Collections.PacketCollection
        Dim pk As New Collections.PacketCollection
        Add(pk, 0, Section(0, 1, B(0, 1, &HE5, 0, 0, 2, &HE6, 0)))
        Add(pk, &H500, Section(2, 1, B(&HE5, &H20, &HF0, 0, 2, &HE5, &H11, &HF0, 0, 4, &HE5, &H12, &HF0, 0)))
        Add(pk, &H600, Section(2, 2, B(&HE6, &H10, &HF0, 0, 2, &HE6, &H11, &HF0, 0, 4, &HE6, &H12, &HF0, 0)))
        Return pk
    End Function

    ''' <summary>The packets less those of one PID.</summary>
    Function Without(pk As Collections.PacketCollection, pid As Integer) As Collections.PacketCollection
        Dim r As New Collections.PacketCollection
        For Each p As Packet In pk
            If p.PID <> pid Then r.Add(p)
        Next
        Return r
    End Function

    ''' <summary>Rates in bit/s by PID, as a host passes them.</summary>
    Function Rates(ParamArray pidRate() As Integer) As UInt32()
        Dim r(&H1FFF) As UInt32
        For i As Integer = 0 To pidRate.Length - 1 Step 2
            r(pidRate(i)) = CUInt(pidRate(i + 1))
        Next
        Return r
    End Function

End Module
