Imports MyClasses

''' <summary>Builds raw transport stream bytes by the standards alone (not with the library's builders).</summary>
Friend Class TSBuilder
    ''' <summary>
    ''' Each entry is one 188-byte packet, kept in the order Add was called.
    ''' </summary>
    Public ReadOnly Raw As New List(Of Byte())
    ''' <summary>
    ''' Continuity counter per PID; a PID not yet seen starts at 0.
    ''' </summary>
    Private ReadOnly CC As New Dictionary(Of Integer, Integer)

    ''' <summary>
    ''' MPEG-2 CRC-32: polynomial 0x04C11DB7, register starts at all ones, bits taken most
    ''' significant first, no final XOR, so a section with its CRC appended runs back to zero.
    ''' </summary>
    Public Shared Function Crc(data As IEnumerable(Of Byte)) As UInteger
        Dim c As UInteger = &HFFFFFFFFUI
        For Each b As Byte In data
            c = c Xor (CUInt(b) << 24)
            For i = 1 To 8
                c = If((c And &H80000000UI) <> 0, (c << 1) Xor &H4C11DB7UI, c << 1)
            Next
        Next
        Return c
    End Function
    Public Shared Function U16(v As Integer) As Byte()
        Return {CByte((v >> 8) And &HFF), CByte(v And &HFF)}
    End Function
    Public Shared Function U32(v As UInteger) As Byte()
        Return U16(CInt(v >> 16)).Concat(U16(CInt(v And &HFFFFUI))).ToArray()
    End Function
    ''' <summary>
    ''' CByte throws OverflowException for data over 255 bytes.
    ''' </summary>
    Public Shared Function Desc(tag As Byte, data As Byte()) As Byte()
        Return {tag, CByte(data.Length)}.Concat(data).ToArray()
    End Function
    ''' <summary>A long-form section, version 1, current, followed by its CRC-32.</summary>
    Public Shared Function Section(tableId As Byte, ext As Integer, ParamArray parts As Byte()()) As Byte()
        Dim body = parts.SelectMany(Function(p) p).ToArray()
        ' The length counts what follows the length field: five header bytes (extension, version
        ' byte, section number, last section number), the body and the CRC; a 10-byte body gives
        ' 19, written B0 13.
        Dim len = 5 + body.Length + 4
        ' 0xC3 is reserved bits 11, version 1 and current_next 1; section number and last section
        ' number are both 0.
        Dim s = New Byte() {tableId, CByte(&HB0 Or len >> 8), CByte(len And &HFF)}.Concat(U16(ext)).Concat({CByte(&HC3), CByte(0), CByte(0)}).Concat(body).ToList()
        ' The CRC covers every byte from the table id on.
        s.AddRange(U32(Crc(s)))
        Return s.ToArray()
    End Function
    ''' <summary>Element loop with 12-bit lengths: descriptors prefixed by reserved bits and their length.</summary>
    Public Shared Function Loop12(data As Byte()) As Byte()
        ' For example a 6-byte loop starts F0 06.
        Return U16(&HF000 Or data.Length).Concat(data).ToArray()
    End Function

    Public Sub Add(pid As Integer, start As Boolean, payload As Byte())
        ' c keeps the counter this packet uses; the stored value moves on modulo 16.
        Dim c As Integer = 0
        CC.TryGetValue(pid, c)
        CC(pid) = (c + 1) And 15
        Dim p = Enumerable.Repeat(CByte(&HFF), 188).ToArray()
        ' 0x40 sets payload_unit_start; 0x10 means payload only, no adaptation field; unused bytes
        ' stay 0xFF stuffing.
        p(0) = &H47 : p(1) = CByte(If(start, &H40, 0) Or pid >> 8) : p(2) = CByte(pid And &HFF) : p(3) = CByte(&H10 Or c)
        ' A payload over 184 bytes does not fit and Array.Copy throws.
        Array.Copy(payload, 0, p, 4, payload.Length)
        Raw.Add(p)
    End Sub
    ''' <summary>Pointer field 0, then the section over as many packets as it needs.</summary>
    Public Function Psi(pid As Integer, sec As Byte()) As TSBuilder
        ' Only the first chunk carries the start flag, since the pointer field sits there alone;
        ' Me is returned so calls chain.
        Dim d = {CByte(0)}.Concat(sec).ToArray()
        For o = 0 To d.Length - 1 Step 184
            Add(pid, o = 0, d.Skip(o).Take(184).ToArray())
        Next
        Return Me
    End Function
    Public Function Packets() As DTVStream.Collections.PacketCollection
        Dim pc As New DTVStream.Collections.PacketCollection
        For Each r In Raw
            pc.Add(New DTVStream.Packet(r))
        Next
        Return pc
    End Function

    Public Shared Function Pmt(prog As Integer, pcr As Integer, progInfo As Byte(), ParamArray streams As Byte()()) As Byte()
        ' Table id 2 with the program number as extension; 0xE000 sets the three reserved bits
        ' above the PCR PID.
        Return Section(2, prog, U16(&HE000 Or pcr), Loop12(progInfo), streams.SelectMany(Function(s) s).ToArray())
    End Function
    Public Shared Function Stream(type As Byte, pid As Integer, Optional descs As Byte() = Nothing) As Byte()
        ' Nothing gives an empty loop, F0 00.
        Return {type}.Concat(U16(&HE000 Or pid)).Concat(Loop12(If(descs, {}))).ToArray()
    End Function
    Public Shared Function Ascii(s As String) As Byte()
        Return Text.Encoding.ASCII.GetBytes(s)
    End Function
    Public Shared Function Service(id As Integer, provider As Byte(), name As Byte()) As Byte()
        Dim d = Desc(&H48, {CByte(1), CByte(provider.Length)}.Concat(provider).Concat({CByte(name.Length)}).Concat(name).ToArray())
        ' 0xFC holds reserved bits with both EIT flags clear; 0x8000 sets running status 4 and
        ' free_CA 0 above the 12-bit loop length.
        Return U16(id).Concat({CByte(&HFC)}).Concat(U16(&H8000 Or d.Length)).Concat(d).ToArray()
    End Function

    ''' <summary>DVB: PAT (NIT, programs 1 and 2), PMT 0x100 clear, PMT 0x200 scrambled (ECM 0x210),
    ''' CAT (EMM 0x300), NIT "Test Net", an SDT over two packets, and a payload packet on 0x777.</summary>
    Public Shared Function Dvb() As TSBuilder
        Dim t As New TSBuilder
        ' Extension 0x1234 is the transport stream id; program 0 points to the NIT on 0x10.
        t.Psi(0, Section(0, &H1234, U16(0), U16(&HE010), U16(1), U16(&HE100), U16(2), U16(&HE200)))
        t.Psi(&H100, Pmt(1, &H101, {}, Stream(2, &H101), Stream(3, &H102, Desc(&HA, Ascii("eng").Concat({CByte(0)}).ToArray()))))
        t.Psi(&H200, Pmt(2, &H201, Desc(9, U16(&HB00).Concat(U16(&HE210)).ToArray()), Stream(&H1B, &H201)))
        t.Psi(1, Section(1, &HFFFF, Desc(9, U16(&H500).Concat(U16(&HE300)).ToArray())))
        ' Transport stream id 0x1234, original network id 0x2001, no descriptors.
        Dim tsLoop = U16(&H1234).Concat(U16(&H2001)).Concat(Loop12({})).ToArray()
        ' In the SDT that follows, long provider names push the section past one packet: services
        ' of 83, 62 and 60 bytes give a 208-byte body, a 220-byte section and 221 bytes with the
        ' pointer, so 184 then 37.
        t.Psi(&H10, Section(&H40, &H3001, Loop12(Desc(&H40, Ascii("Test Net"))), Loop12(tsLoop)))
        ' 0xB0 is the degree sign in the default table (ISO/IEC 6937, code page 20269).
        t.Psi(&H11, Section(&H42, &H1234, U16(&H2001), {CByte(&HFF)},
                            Service(1, Ascii("A provider name long enough to need more room"), Ascii("Alpha One Television Channel")),
                            Service(2, Ascii("B provider name long enough to need more room"), Ascii("Deux ").Concat({CByte(&HB0)}).Concat(Ascii("C")).ToArray()),
                            Service(3, Ascii("C provider name long enough to need more room"), Ascii("Gamma"))))
        ' A PES start (prefix 00 00 01, stream id 0xE0) on a PID that no PMT here lists.
        t.Add(&H777, True, {0, 0, 1, &HE0})
        Return t
    End Function
End Class
