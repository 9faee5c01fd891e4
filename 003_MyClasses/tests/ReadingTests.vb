Imports MyClasses
Imports MyClasses.DTVStream
Imports MyClasses.DTVStream.Descriptors
Imports B = MyClasses.Tests.TSBuilder

Public Class ReadingTests
    Private Shared Function PIDs(pc As Collections.PacketCollection) As Integer()
        Return pc.Cast(Of Packet)().Select(Function(p) CInt(p.PID)).ToArray()
    End Function

    ''' <summary>
    ''' Builds two packets and puts three bytes in front of them, so the reader must find where the
    ''' packets really start before it reads any header.
    ''' </summary>
    <Fact>
    Public Sub FromTSFile_SyncsOnTwoSyncBytesAndReadsHeaderFields()
        Dim t As New B
        t.Add(&H123, True, {})
        ' Byte 1 = 0xE1 sets the top three header bits and leaves 1 as the high PID bits, so the
        ' PID stays 0x123. Byte 3 = 0x2A puts adaptation field control at 2 (binary 10) and the
        ' continuity counter at 0xA.
        t.Raw(0)(1) = &HE1 : t.Raw(0)(3) = &H2A        ' error, start and priority flags; adaptation field only
        ' The one payload byte equals the 0x47 sync value, so a sync byte inside a payload must
        ' not be read as a packet start.
        t.Add(&H456, False, {&H47})
        Dim f = IO.Path.GetTempFileName()
        ' The lone 0x47 at offset 1 comes before the real packet start at offset 3. The test
        ' expects the reader to skip it and sync only where sync bytes repeat.
        IO.File.WriteAllBytes(f, {CByte(&H12), CByte(&H47), CByte(0)}.Concat(t.Raw.SelectMany(Function(r) r)).ToArray())
        Dim pc As New Collections.PacketCollection
        pc.FromTSFile(f)
        IO.File.Delete(f)
        Assert.Equal({&H123, &H456}, PIDs(pc))
        Assert.True(pc(0).TransportErrorIndicator And pc(0).PayloadUnitStartIndicator And pc(0).TransportPriority)
        Assert.False(pc(1).TransportErrorIndicator Or pc(1).PayloadUnitStartIndicator Or pc(1).TransportPriority)
        ' The first packet carries only an adaptation field (2), and the second only a payload
        ' (1).
        Assert.Equal({2, 1}, {pc(0).AdaptationFieldControl, pc(1).AdaptationFieldControl}.Select(Function(x) CInt(x)))
        ' Reading back the second packet must give its bytes unchanged.
        Assert.Equal(t.Raw(1), pc(1).GetBytes())
    End Sub

    <Fact>
    Public Sub FromFile_ReadsPairSwapped256ByteRecords()
        Dim t As New B
        t.Add(&H101, True, {1, 2, 3}) : t.Add(&H102, False, {4})
        Dim file(511) As Byte
        For r = 0 To 1
            ' Steps by two so that file byte i gets packet byte i+1 and the other way round. For
            ' example, file(256) holds packet 1 byte 1 and file(257) holds packet 1 byte 0.
            For i = 0 To 187 Step 2
                file(r * 256 + i) = t.Raw(r)(i + 1) : file(r * 256 + i + 1) = t.Raw(r)(i)
            Next
        Next
        Dim f = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(f, file)
        Dim pc As New Collections.PacketCollection
        pc.FromFile(f)
        IO.File.Delete(f)
        Assert.Equal(2, pc.Count)
        Assert.Equal(t.Raw(0), pc(0).GetBytes())
        Assert.Equal(t.Raw(1), pc(1).GetBytes())
    End Sub

    <Fact>
    Public Sub Collection_IndicesSortGetBytesAndRemove()
        Dim t As New B
        ' PIDs alternate, so 0x200 sits at indices 0 and 2.
        For Each pid In {&H200, &H100, &H200, &H100}
            t.Add(pid, False, {})
        Next
        Dim pc = t.Packets()
        Assert.Equal({0, 2}, pc.GetAllIndicesOf(&H200))
        pc.SortByPID()
        Assert.Equal({&H100, &H100, &H200, &H200}, PIDs(pc))
        ' Assert.Same checks that it is the very array of packet 1. After sorting by PID, the two
        ' 0x100 packets keep their order (1 then 3).
        Assert.Same(t.Raw(1), pc(0).GetBytes())                   ' order kept within a PID
        ' GetBytes joins the sorted packets in order 1, 3, 0, 2.
        Assert.Equal(t.Raw(1).Concat(t.Raw(3)).Concat(t.Raw(0)).Concat(t.Raw(2)), pc.GetBytes())
        pc.RemoveByPID(&H100)
        Assert.Equal({&H200, &H200}, PIDs(pc))
    End Sub

    <Fact>
    Public Sub Set_FillsDvbTablesWithTypedDescriptorsAndNames()
        Dim s As New InputStream
        ' Sets the tables from the DVB sample stream built by the builder.
        s.Set(B.Dvb().Packets())
        Assert.Equal(&H1234, s.PAT.TransportStreamId)
        Assert.Equal({&H100, &H200}, s.PMTs.Cast(Of MPEGTables.PMT)().Select(Function(p) CInt(p.PID)))
        Dim p1 = s.PMTs(0), p2 = s.PMTs(1)
        Assert.Equal({1, &H101, &H101, &H102}, {p1.ProgramNumber, p1.PCR.PID, p1.ProgramDefinitions(0).ElementaryPID, p1.ProgramDefinitions(1).ElementaryPID}.Select(Function(x) CInt(x)))
        Assert.Equal(3, p1.ProgramDefinitions(1).StreamType)
        Assert.True(p2.ContainsCrypted)
        Assert.Equal(&H210, p2.ECMs(0).PID) : Assert.Equal(&HB00, p2.ECMs(0).CASystemId)
        ' The PAT and a PMT received once more hold their entries once.
        For Each pk As Packet In B.Dvb().Packets()
            ' Feeds the PAT and PMT 0x200 packets again. The counts checked next stay as they were
            ' after the first Set.
            If pk.PID = 0 Then s.PAT.AddTablePart(pk) Else If pk.PID = &H200 Then p2.AddTablePart(pk)
        Next
        Assert.Equal({2, 1, 1, 1}, {s.PAT.AssociationTable.Count, p2.ProgramInfo.Count, p2.ECMs.Count, p2.ProgramDefinitions.Count})
        Assert.Equal(&H300, s.CAT.AccessTable(0).CA_PID) : Assert.Equal(&H500, s.CAT.AccessTable(0).CASystemId)
        Assert.Equal(&H3001, s.NIT.NetworkId)
        Assert.Equal("Test Net", Assert.IsType(Of NetworkNameDescriptor)(s.NIT.NetworkDescriptors(0)).NetworkName)
        Assert.Equal(&H2001, s.NIT.TransportStreams(0).OriginalNetworkId)
        Assert.True(s.SDT.IsCompleted)
        Dim names = s.SDT.Services.Cast(Of DVBTables.SDT.ServiceDescriptionCls)().Select(Function(v) Assert.IsType(Of ServiceDescriptor)(v.Descriptors(0))).ToArray()
        Assert.Equal({"Alpha One Television Channel", "Deux " & ChrW(&HB0) & "C", "Gamma"}, names.Select(Function(d) d.ServiceName))
        Assert.Equal("B provider name long enough to need more room", names(1).ServiceProviderName)
    End Sub

    <Fact>
    Public Sub Set_WithRates_SetsRatesGhostsAndEvents_AndStandardChangeReparses()
        Dim s As New InputStream
        Dim afterSet = 0, rateChanged = 0
        AddHandler s.AfterSet, Sub() afterSet += 1
        AddHandler s.RateChanged, Sub() rateChanged += 1
        ' One rate slot for every 13-bit PID, 0 to 0x1FFF.
        Dim rates(&H1FFF) As UInteger
        rates(&H101) = 1000 : rates(&H210) = 10 : rates(&H777) = 500 : rates(&H1FFB) = 300 : rates(&H15) = 5
        s.Set(B.Dvb().Packets(), True, rates)
        Assert.Equal(1000UI, s.PMTs(0).ProgramDefinitions(0).Rate)
        Assert.Equal(10UI, s.PMTs(1).ECMs(0).Rate)
        Assert.Equal(10UI, s.PMTs(1).Clone().ECMs(0).Rate)         ' as the output view copies a program
        ' Of the PIDs given a rate, only 0x777 and 0x1FFB are reported as ghosts here.
        Assert.Equal({&H777, &H1FFB}, s.Ghosts.Cast(Of Ghost)().Select(Function(g) CInt(g.PID)))
        Assert.True(s.IsRateChanged And s.MIPPresent)
        ' One Set raises AfterSet and RateChanged once each.
        Assert.Equal({1, 1}, {afterSet, rateChanged})
        s.Standard = DTVStandard.ATSC                                ' 0x1FFB is the PSIP base PID there
        Assert.Equal({&H777}, s.Ghosts.Cast(Of Ghost)().Select(Function(g) CInt(g.PID)))
        Assert.Equal(2, s.PMTs.Count)
        ' Changing the standard parses again and raises AfterSet a second time, but not
        ' RateChanged.
        Assert.Equal({2, 1}, {afterSet, rateChanged})
    End Sub

    <Fact>
    Public Sub Set_FillsAtscTables()
        Dim t As New B
        ' PAT with transport stream 0xABC and program 1. The 13 low bits of 0xE030 give PMT PID
        ' 0x30.
        t.Psi(0, B.Section(0, &HABC, B.U16(1), B.U16(&HE030)))
        t.Psi(&H30, B.Pmt(1, &H31, {}, B.Stream(2, &H31), B.Stream(&H81, &H34)))
        ' MGT entry: table type 0x100, then 0xFD00, whose low 13 bits give PID 0x1D00. Then a
        ' version byte, a size of 500 and a zero descriptor length in the low 12 bits of 0xF000.
        Dim mgtTable = B.U16(&H100).Concat(B.U16(&HFD00)).Concat({CByte(&HE4)}).Concat(B.U32(500)).Concat(B.U16(&HF000)).ToArray()
        t.Psi(&H1FFB, B.Section(&HC7, 0, {CByte(0)}, B.U16(1), mgtTable, B.U16(&HF000)))
        ' Each channel holds a 7-char UTF-16 short name, then a word with major number shifted 18
        ' and minor shifted 8. For example, major 7 and minor 5 give 0xF0000000 Or 0x1C0000 Or
        ' 0x500 Or 4. It ends with the source id and an empty descriptor loop.
        Dim channel = Function(name As String, major As Integer, minor As Integer, src As Integer) _
            Text.Encoding.BigEndianUnicode.GetBytes(name.PadRight(7, ChrW(0))).Concat(B.U32((&HFUI << 28) Or (CUInt(major) << 18) Or (CUInt(minor) << 8) Or 4UI)) _
                .Concat(B.U32(0)).Concat(B.U16(&HABC)).Concat(B.U16(1)).Concat(B.U16(&HDC2)).Concat(B.U16(src)).Concat(B.U16(&HFC00)).ToArray()
        ' Five channels need two packets.
        t.Psi(&H1FFB, B.Section(&HC8, &HABC, {CByte(0), CByte(5)}, channel("KABC", 7, 1, 1), channel("KB", 7, 2, 2), channel("KC", 7, 3, 3), channel("KD", 7, 4, 4), channel("KE", 7, 5, 5), B.U16(&HFC00)))
        ' Table 0xC9 holds one cable channel, 50.1, with source id 9.
        t.Psi(&H1FFB, B.Section(&HC9, &HABC, {CByte(0), CByte(1)}, channel("CABLE1", 50, 1, 9), B.U16(&HFC00)))
        t.Psi(&H1FFB, B.Section(&HCD, 0, {CByte(0)}, B.U32(1300000000), {CByte(18)}, B.U16(&H6000)))
        t.Psi(&H1D00, B.Section(&HCB, 9, {CByte(0), CByte(0)}))
        Dim s As New InputStream
        s.Set(t.Packets())
        Assert.Equal(&H1D00, s.MGT.MGTTables(0).TableTypePID)
        Assert.Equal(&H100, s.MGT.MGTTables(0).TableType)
        Assert.Equal({"KABC", "KB", "KC", "KD", "KE"}, s.TVCT.Channels.Cast(Of ATSCTables.TVCT.TVCTChannel)().Select(Function(c) c.ShortName.TrimEnd(ChrW(0))))
        Assert.Equal({7, 5, 5}, {s.TVCT.Channels(4).MajorChannelNumber, s.TVCT.Channels(4).MinorChannelNumber, s.TVCT.Channels(4).SourceId}.Select(Function(x) CInt(x)))
        Assert.Equal({50, 1, 9}, {s.CVCT.Channels(0).MajorChannelNumber, s.CVCT.Channels(0).MinorChannelNumber, s.CVCT.Channels(0).SourceId}.Select(Function(x) CInt(x)))
        Assert.Equal({0, 0}, {s.TVCT.ProtocolVersion, s.CVCT.ProtocolVersion}.Select(Function(x) CInt(x)))
        Assert.NotNull(s.EITs(&H1D00US, 9US))
        Assert.True(s.STTPresent)
    End Sub

    <Fact>
    Public Sub Crc32_OfSectionFollowedByItsCrcIsZero()
        ' PMT section for program 1 with an empty program loop. The builder puts a CRC at its end.
        Dim sec = B.Section(2, 1, B.U16(&HE101), B.Loop12({}))
        ' A CRC-32 taken over a section and its own stored CRC comes out as zero.
        Assert.Equal({0, 0, 0, 0}, Collections.PacketCollection.GetCRC32(sec).Select(Function(x) CInt(x)))
        Dim crc = Collections.PacketCollection.GetCRC32(sec.Take(sec.Length - 4).ToArray())
        ' The stored CRC matches the computed one only after its byte order is reversed.
        Array.Reverse(crc)
        Assert.Equal(sec.Skip(sec.Length - 4), crc)
    End Sub

    <Fact>
    Public Sub Pmt_SpreadOverThreePackets_Parses()
        ' 80 stream entries of 5 bytes make 400 bytes, more than two packets' payloads hold, so
        ' the PMT spans three packets.
        Dim streams = Enumerable.Range(0, 80).Select(Function(i) B.Stream(4, &H400 + i)).ToArray()
        Dim t = New B().Psi(&H100, B.Pmt(1, &H400, {}, streams))
        Assert.Equal(3, t.Raw.Count)
        Dim s As New InputStream
        s.Set(t.Packets())
        Assert.Equal(80, s.PMTs(0).ProgramDefinitions.Count)
        ' The last entry's PID is 0x400 + 79 = 0x44F.
        Assert.Equal(&H44F, s.PMTs(0).ProgramDefinitions(79).ElementaryPID)
    End Sub

    <Fact>
    Public Sub Pmt_VideoStreamDescriptor_ReadsItsFlagsFromTheirBits()
        Dim s As New InputStream
        ' Descriptor tag 2 with 0x9A = 1 0011 0 1 0: multiple frame rate on, frame rate code 3,
        ' MPEG-1-only off, constrained on and still picture off. With MPEG-1-only off, 0x48 is
        ' profile and level. The top bits of 0x7F give chroma format 01 and frame rate extension
        ' on.
        s.Set(New B().Psi(&H100, B.Pmt(1, &H101, {}, B.Stream(2, &H101, B.Desc(2, {&H9A, &H48, &H7F})))).Packets())
        Dim v = Assert.IsType(Of VideoStreamDescriptor)(s.PMTs(0).ProgramDefinitions(0).Descriptors(0))
        Assert.Equal({True, False, True, False, True}, {v.MultipleFrameRateFlag, v.MPEG1OnlyFlag, v.ConstrainedParameterFlag, v.StillPictureFlag, v.FrameRateExtensionFlag})
        Assert.Equal(VideoStreamDescriptor.FrameRateCodes.FR25, v.FrameRateCode)
    End Sub

    <Fact>
    Public Sub ContinuityCheck_DropsOutOfSequencePacket()
        Dim t = B.Dvb()
        ' Picks the packets whose PID low byte is 0x11, the SDT packets of the sample stream.
        Dim sdt = t.Raw.Where(Function(r) r(2) = &H11).ToArray()
        ' 0x10 keeps adaptation field control at 1 (payload only) and sets the counter to 5.
        sdt(1)(3) = CByte(&H10 Or 5)                                ' counter jumps from 0 to 5
        Dim s As New InputStream
        s.Set(t.Packets(), True)
        Assert.False(s.SDT.IsCompleted)
        s.Set(t.Packets(), False)
        Assert.True(s.SDT.IsCompleted)
        ' A continuation packet that comes before any first packet is ignored.
        Dim cont As New Packet(sdt(1))
        Dim nit As New DVBTables.NIT, tvct As New ATSCTables.TVCT, cvct As New ATSCTables.CVCT, ett As New ATSCTables.ETT, sdtFromCont As New DVBTables.SDT
        ' Each table gets only the continuation packet and must add no entries.
        nit.AddTablePart(cont, False) : tvct.AddTablePart(cont, False) : cvct.AddTablePart(cont, False) : ett.AddTablePart(cont, False) : sdtFromCont.AddTablePart(cont, False)
        Assert.Equal(0, nit.TransportStreams.Count + tvct.Channels.Count + cvct.Channels.Count + ett.ExtendedTextMessages.Count + sdtFromCont.Services.Count)
    End Sub
End Class
