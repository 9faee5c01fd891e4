Imports MyClasses
Imports MyClasses.DTVStream
Imports MyClasses.DTVStream.Descriptors
Imports B = MyClasses.Tests.TSBuilder

''' <summary>The building jobs: tables to packets and back, the output stream, descriptors built from values.</summary>
Public Class BuildingTests
    Private Shared Function Parse(pc As Collections.PacketCollection) As InputStream
        Dim s As New InputStream
        s.Set(pc)
        Return s
    End Function
    Private Shared Function Join(ParamArray parts As Collections.PacketCollection()) As Collections.PacketCollection
        Dim pc As New Collections.PacketCollection
        For Each p In parts
            pc.AddRange(p)
        Next
        Return pc
    End Function
    Private Shared Function Ints(ParamArray v As Object()) As Integer()
        Return v.Select(Function(x) CInt(x)).ToArray()
    End Function

#Region "Tables round trips"
    <Fact>
    Public Sub MpegTables_BuildPacketsThatParseBack()
        ' The PAT carries a NIT reference beside two programs; that reference is read back through
        ' IsNITReferenced and does not appear among the association entries checked afterwards.
        Dim pat As New MPEGTables.PAT With {.TransportStreamId = &H1234}
        pat.AddNitReference()
        pat.AssociationTable.Add(1, &H100) : pat.AssociationTable.Add(2, &H200)
        Dim pmt As New MPEGTables.PMT With {.PID = &H100, .ProgramNumber = 1}
        pmt.PCR.PID = &H101
        ' The CA descriptor payload is CA_system_ID 0x0B00 followed by 0xE110, whose top three
        ' reserved bits are set, leaving CA_PID 0x110 in the low 13 bits; the parsed PMT reports
        ' this program-level descriptor as its first ECM.
        pmt.ProgramInfo.Add(New ConditionalAccessDescriptor(B.U16(&HB00).Concat(B.U16(&HE110)).ToArray()))
        Dim pd As New MPEGTables.PMT.ProgramDefinition With {.StreamType = 2, .ElementaryPID = &H101}
        pd.Descriptors.Add(New StreamIdentifierDescriptor(7))
        pmt.ProgramDefinitions.Add(pd)
        pmt.ProgramDefinitions.Add(New MPEGTables.PMT.ProgramDefinition With {.StreamType = 3, .ElementaryPID = &H102})
        Dim pmts As New Collections.PMTCollection
        pmts.Add(pmt)
        Dim cat As New MPEGTables.CAT
        ' The EMM payload is CA_system_ID 0x0500, then 0xE300 giving CA_PID 0x300 in its low 13
        ' bits, then one private data byte 9.
        cat.AccessTable.Add(New MPEGTables.CAT.EMM(B.U16(&H500).Concat(B.U16(&HE300)).Concat({CByte(9)}).ToArray()))

        ' GetPackets(False) builds without raising the version number; the wrap test passes True
        ' to see it rise.
        Dim s = Parse(Join(pat.GetPackets(False), pmts.GetPackets(False), cat.GetPackets(False)))
        Assert.Equal(&H1234, s.PAT.TransportStreamId)
        Assert.True(s.PAT.IsNITReferenced)
        ' Only the two programs come back in the association list, in insertion order, flattened
        ' into (ProgramNumber, PID) pairs.
        Assert.Equal(Ints(1, &H100, 2, &H200), s.PAT.AssociationTable.Cast(Of MPEGTables.PAT.ProgramAssociationCls)().SelectMany(Function(a) Ints(a.ProgramNumber, a.PID)))
        Dim p = s.PMTs(0)
        Assert.Equal(Ints(&H100, 1, &H101, &H110, &HB00), Ints(p.PID, p.ProgramNumber, p.PCR.PID, p.ECMs(0).PID, p.ECMs(0).CASystemId))
        Assert.Equal(Ints(2, &H101, 3, &H102), p.ProgramDefinitions.Cast(Of MPEGTables.PMT.ProgramDefinition)().SelectMany(Function(d) Ints(d.StreamType, d.ElementaryPID)))
        ' The descriptor in the elementary stream loop is rebuilt as its own type, keeping
        ' component tag 7.
        Assert.Equal(7, Assert.IsType(Of StreamIdentifierDescriptor)(p.ProgramDefinitions(0).Descriptors(0)).ComponentTag)
        Dim emm = s.CAT.AccessTable(0)
        Assert.Equal(Ints(&H500, &H300, 9), Ints(emm.CASystemId, emm.CA_PID, emm.PrivateDataBytes(0)))
        ' Sorting keeps entries that are alike.
        pat.AssociationTable.Add(2, &H200)
        ' Sorting by program number descending gives 2, 2, 1; sorting that by PID ascending gives
        ' PIDs 0x100, 0x200, 0x200, so programs 1, 2, 2: the duplicate of program 2 survives both
        ' sorts.
        pat.AssociationTable.SortByProgramNumber(MPEGTables.PAT.SortOrdering.Descending)
        pat.AssociationTable.SortByPID(MPEGTables.PAT.SortOrdering.Ascending)
        Assert.Equal(Ints(1, 2, 2), pat.AssociationTable.Cast(Of MPEGTables.PAT.ProgramAssociationCls)().Select(Function(a) CInt(a.ProgramNumber)))
    End Sub

    <Fact>
    Public Sub DvbTables_BuildPacketsThatParseBack()
        Dim nit As New DVBTables.NIT With {.NetworkId = &H3001}
        nit.NetworkDescriptors.Add(New NetworkNameDescriptor("Net"))
        Dim ts As New DVBTables.NIT.TransportStream With {.TransportStreamId = &H1234, .OriginalNetworkId = &H2001}
        ts.Descriptors.Add(New StreamIdentifierDescriptor(1))
        nit.TransportStreams.Add(ts)
        Dim sdt As New DVBTables.SDT With {.TransportStreamId = &H1234, .OriginalNetworkId = &H2001}
        Dim sv As New DVBTables.SDT.ServiceDescriptionCls With {.ServiceId = 5, .FreeCAmode = True, .EIT_ScheduleFlag = True}
        sv.Descriptors.Add(New ServiceDescriptor(1, "Prov", "Name"))
        sdt.Services.Add(sv)
        ' NIT and SDT packets are read from one joined collection, each table taken from its own
        ' packets.
        Dim s = Parse(Join(nit.GetPackets(False), sdt.GetPackets(False)))
        Assert.Equal(&H3001, s.NIT.NetworkId)
        Assert.Equal("Net", Assert.IsType(Of NetworkNameDescriptor)(s.NIT.NetworkDescriptors(0)).NetworkName)
        Assert.Equal(Ints(&H1234, &H2001, 1), Ints(s.NIT.TransportStreams(0).TransportStreamId, s.NIT.TransportStreams(0).OriginalNetworkId, s.NIT.TransportStreams(0).Descriptors.Count))
        Assert.Equal(Ints(&H1234, &H2001, 5), Ints(s.SDT.TransportStreamId, s.SDT.OriginalNetworkId, s.SDT.Services(0).ServiceId))
        Assert.True(s.SDT.Services(0).FreeCAmode And s.SDT.Services(0).EIT_ScheduleFlag)
        Dim sd = Assert.IsType(Of ServiceDescriptor)(s.SDT.Services(0).Descriptors(0))
        Assert.Equal({"Prov", "Name"}, {sd.ServiceProviderName, sd.ServiceName})

        ' DVB EIT: MJD date and BCD times.
        Dim eit As New DVBTables.EventInformationSection With {.ServiceId = 5, .TransportStreamId = &H1234, .OriginalNetworkId = &H2001}
        ' A leap day and non-zero seconds check that the start date survives as a Modified Julian
        ' Date, and the start time and duration as BCD hours, minutes and seconds.
        Dim ev As New DVBTables.EventInformationSection.ProgramEvent With {.EventId = 77, .StartTime = New Date(2024, 2, 29, 21, 45, 30), .Duration = New TimeSpan(1, 30, 15),
            .RunningStatus = DVBTables.EventInformationSection.ProgramEvent.RunningState.Running, .FreeCAmode = True}
        ev.Descriptors.Add(New StreamIdentifierDescriptor(3))
        eit.ProgramEvents.Add(ev)
        ' Each event takes 12 bytes and the one descriptor 3 more: 16 × 12 + 3 = 195 bytes, plus
        ' 14 header and 4 CRC bytes, is 213, more than the 183 a first packet holds after its
        ' 4-byte header and pointer field.
        For i = 1 To 15                                              ' the section runs over two packets
            eit.ProgramEvents.Add(New DVBTables.EventInformationSection.ProgramEvent With {.StartTime = ev.StartTime})
        Next
        ' Packets are fed one at a time to AddTablePart, so the section must be joined across the
        ' packet boundary before it can be parsed.
        Dim eitBack As New DVBTables.EventInformationSection
        For Each pk As Packet In eit.GetPackets(False)
            eitBack.AddTablePart(pk)
        Next
        Dim e = eitBack.ProgramEvents(0)
        ' All 16 events come back, the first still holding its one descriptor.
        Assert.Equal(Ints(5, &H1234, &H2001, 77, 1, 16), Ints(eitBack.ServiceId, eitBack.TransportStreamId, eitBack.OriginalNetworkId, e.EventId, e.Descriptors.Count, eitBack.ProgramEvents.Count))
        Assert.Equal(ev.StartTime, e.StartTime)
        Assert.Equal(ev.Duration, e.Duration)
        Assert.Equal(ev.RunningStatus, e.RunningStatus)
        Assert.True(e.FreeCAmode)
        ' A packet on PID 0x12 from mid-table is fed before the real table; Sections(0) holding
        ' all 16 events shows it leaves no broken or extra section in front.
        Dim eits As New DVBTables.EIT, midTable As New B
        midTable.Add(&H12, False, {1, 2})                               ' a capture that starts mid-table
        eits.AddTablePart(midTable.Packets()(0), False)
        For Each pk As Packet In eit.GetPackets(False)
            eits.AddTablePart(pk)
        Next
        Assert.Equal(16, eits.Sections(0).ProgramEvents.Count)
        ' Even with no events, the header and CRC still make a section, and it fits one packet.
        Assert.Equal(1, New DVBTables.EventInformationSection().GetPackets(False).Count)     ' a section without events

        ' TOT with its local time offset descriptor; MIP.
        Dim tot As New DVBTables.TOT With {.UTCtime = New Date(1993, 10, 13, 12, 45, 0), .LocalOffsetTimeDescriptor = New LocalTimeOffsetDescriptor With {
            .CountryCode = "GRC".ToCharArray(), .CountryRegionId = 3, .LocalTimeOffset = New TimeSpan(2, 0, 0), .TimeOfChange = New Date(1993, 10, 13, 1, 0, 0), .NextTimeOffset = New TimeSpan(3, 0, 0)}}
        Dim totPacket = tot.GetPacket(False)
        ' Skip(8) passes the 4-byte packet header, the pointer field, table_id and the two
        ' section_length bytes, landing on UTC_time: MJD 49273 is 0xC079 for 13 October 1993, then
        ' 12:45:00 as BCD bytes 0x12 0x45 0x00.
        Assert.Equal(Ints(&HC0, &H79, &H12, &H45, 0), totPacket.GetBytes().Skip(8).Take(5).Select(Function(x) CInt(x)))    ' EN 300 468's own example of UTC_time
        Dim totBack As New DVBTables.TOT
        ' Set reads a whole TOT from one packet; totBack is reused below with a packet that has no
        ' descriptor.
        totBack.Set(totPacket)
        Assert.Equal(tot.UTCtime, totBack.UTCtime)
        Dim lto = totBack.LocalOffsetTimeDescriptor
        Assert.Equal("GRC", New String(lto.CountryCode))
        Assert.Equal(Ints(3, 2, 3), Ints(lto.CountryRegionId, lto.LocalTimeOffset.Hours, lto.NextTimeOffset.Hours))
        Assert.Equal(tot.LocalOffsetTimeDescriptor.TimeOfChange, lto.TimeOfChange)
        ' The 11 bytes after section_length are 5 of UTC_time, 2 of descriptor loop length and 4
        ' of CRC.
        Dim bareTot = New DVBTables.TOT With {.UTCtime = tot.UTCtime}.GetPacket(False)      ' no descriptor: an 11-byte section
        ' Skip(5) passes the packet header and pointer field; byte 7 is the low byte of
        ' section_length, enough since it is 11, so 3 + 11 bytes run from table_id to the last CRC
        ' byte, and the CRC check over them, CRC included, must come to zero.
        Assert.Equal(0UI, B.Crc(bareTot.GetBytes().Skip(5).Take(3 + bareTot(7))))
        ' Setting the bare packet into the reused TOT must drop the descriptor read from the
        ' earlier packet rather than keep it.
        totBack.Set(bareTot)
        Assert.Null(totBack.LocalOffsetTimeDescriptor)

        Dim mip As New DVBTables.MIP
        ' Transmitter 9 gets negative time and frequency offsets, so the signed fields must keep
        ' their sign through build and parse.
        Dim tx As New DVBTables.MIP.TransmitterInformations(9)
        tx.Functions.Add(New DVBTables.MIP.TransmitterInformations.TimeOffsetFunction(-100))
        tx.Functions.Add(New DVBTables.MIP.TransmitterInformations.FrequencyOffsetFunction(-2))
        tx.Functions.Add(New DVBTables.MIP.TransmitterInformations.PrivateDataFunction("ab"))
        mip.TxInformations.Add(tx)
        mip.TxInformations.Add(New DVBTables.MIP.TransmitterInformations(10))
        Dim mipBack As New DVBTables.MIP
        ' GetPacket builds the whole MIP as one packet, and SetMIP parses it back into mipBack.
        mipBack.SetMIP(mip.GetPacket())
        Assert.Equal(2, mipBack.TxInformations.Count)
        Dim txBack As DVBTables.MIP.TransmitterInformations = mipBack.TxInformations(0)
        Assert.Equal(9, txBack.TxIdentifier)
        Assert.Equal(-100, CType(txBack.Functions(0), DVBTables.MIP.TransmitterInformations.TimeOffsetFunction).TimeOffset)
        Assert.Equal(-2, CType(txBack.Functions(1), DVBTables.MIP.TransmitterInformations.FrequencyOffsetFunction).FrequencyOffset)
        ' The private data function's string comes back as the ASCII bytes of "ab".
        Assert.Equal(B.Ascii("ab"), txBack.Functions(2).Data)
        ' A private data function of an empty string builds and parses back.
        Dim txEmpty As New DVBTables.MIP.TransmitterInformations(1), mipEmpty As New DVBTables.MIP
        txEmpty.Functions.Add(New DVBTables.MIP.TransmitterInformations.PrivateDataFunction(""))
        mipEmpty.TxInformations.Add(txEmpty)
        ' mipBack is reused; after this second SetMIP the first function of its first transmitter
        ' must carry tag 3 even though its data is empty.
        mipBack.SetMIP(mipEmpty.GetPacket())
        Assert.Equal(3, CType(mipBack.TxInformations(0), DVBTables.MIP.TransmitterInformations).Functions(0).FunctionTag)
    End Sub

    <Fact>
    Public Sub AtscTables_BuildPacketsThatParseBack()
        Dim mgt As New ATSCTables.MGT
        ' One MGT entry with table type 0x100, PID 0x1D00, version 4 and 500 bytes, each read back
        ' from the parsed stream.
        mgt.MGTTables.Add(New ATSCTables.MGT.MGTTable With {.TableType = &H100, .TableTypePID = &H1D00, .TableTypeVersionNumber = 4, .NumberBytes = 500})
        Dim tvct As New ATSCTables.TVCT With {.TransportStreamId = &HABC}
        ' Major 700 and minor 513 do not fit in one byte, so the 10-bit channel number fields must
        ' keep their high bits across byte boundaries when built and parsed.
        tvct.Channels.Add(New ATSCTables.TVCT.TVCTChannel With {.ShortName = "KABC", .MajorChannelNumber = 700, .MinorChannelNumber = 513, .ModulationMode = ATSCTables.TVCT.TVCTChannel.VCTChannelModulationMode.ATSC_8VSB,
            .CarrierFrequency = 57000000, .ChannelTSID = &HABC, .ProgramNumber = 1, .Hidden = True, .ServiceType = 2, .SourceId = 11})
        Dim cvct As New ATSCTables.CVCT With {.TransportStreamId = &HABD}
        cvct.Channels.Add(New ATSCTables.CVCT.CVCTChannel With {.ShortName = "CABLE1", .MajorChannelNumber = 50, .MinorChannelNumber = 1, .ProgramNumber = 2, .SourceId = 12,
            .PathSelect = ATSCTables.CVCT.CVCTChannel.CVCTPath.Path2, .OutOfBand = True})
        ' MGT, TVCT and CVCT are parsed from one joined collection, each read into its own table
        ' property.
        Dim s = Parse(Join(mgt.GetPackets(False), tvct.GetPackets(False), cvct.GetPackets(False)))
        Dim t = s.MGT.MGTTables(0)
        Assert.Equal(Ints(&H100, &H1D00, 4, 500), Ints(t.TableType, t.TableTypePID, t.TableTypeVersionNumber, t.NumberBytes))
        ' The MGT received again, changed, holds the new values once.
        mgt.Descriptors.Add(New StreamIdentifierDescriptor(1))
        ' The first packet of two builds that differ only in NumberBytes is fed in turn; the
        ' second must replace the first, leaving one entry and one copy of the descriptor, not
        ' two.
        Dim mgtBack As New ATSCTables.MGT
        For Each n In {500, 600}
            mgt.MGTTables(0).NumberBytes = n
            mgtBack.AddTablePart(mgt.GetPackets(False)(0))
        Next
        Assert.Equal(Ints(1, 600, 1), Ints(mgtBack.MGTTables.Count, mgtBack.MGTTables(0).NumberBytes, mgtBack.Descriptors.Count))
        Dim c = s.TVCT.Channels(0)
        ' The short name comes back padded with NUL characters, so it is trimmed before
        ' comparison.
        Assert.Equal("KABC", c.ShortName.TrimEnd(ChrW(0)))
        Assert.Equal(Ints(&HABC, 700, 513, 57000000, 1, 2, 11), Ints(s.TVCT.TransportStreamId, c.MajorChannelNumber, c.MinorChannelNumber, c.CarrierFrequency, c.ProgramNumber, c.ServiceType, c.SourceId))
        Assert.True(c.Hidden)
        Dim cc = s.CVCT.Channels(0)
        Assert.Equal("CABLE1", cc.ShortName.TrimEnd(ChrW(0)))
        Assert.Equal(Ints(&HABD, 50, 1, 2, 12), Ints(s.CVCT.TransportStreamId, cc.MajorChannelNumber, cc.MinorChannelNumber, cc.ProgramNumber, cc.SourceId))
        ' Out-of-band and path select are single-bit fields of the cable channel record; both
        ' values must survive the round trip.
        Assert.True(cc.OutOfBand And cc.PathSelect = ATSCTables.CVCT.CVCTChannel.CVCTPath.Path2)

        ' ETT: an extended text message as a multiple string structure.
        Dim ett As New ATSCTables.ETT With {.PID = &H1E00, .EITTableIdExtension = &H1234, .ETMid = New ATSCTables.ETT.EttEtmId With {.SourceId = 3, .EventId = 9}}
        Dim mss As New ATSCTables.MultipleStringStructure
        For Each word In {"Hello", "world"}
            ' Each string holds a 3-letter language code and one segment whose compressed bytes
            ' are the ASCII word, so the check joins code and text, as in "engHello".
            Dim str As New ATSCTables.MultipleStringStructure.MSSString With {.ISO639LanguageCode = "eng".ToCharArray()}
            Dim seg As New ATSCTables.MultipleStringStructure.MSSString.MSSStringSegment
            seg.CompressedStringBytes.AddRange(B.Ascii(word))
            str.Segments.Add(seg)
            mss.Strings.Add(str)
        Next
        ett.ExtendedTextMessages.Add(mss)
        ' ettBack first gets a packet from mid-table on the ETT's PID, then the whole table twice;
        ' the result must be one table holding one message, not a duplicate.
        Dim ettBack As New ATSCTables.ETT, midTable As New B
        midTable.Add(&H1E00, False, {1, 2})                             ' a capture that starts mid-table
        ettBack.AddTablePart(midTable.Packets()(0))
        For Each pk As Packet In Join(ett.GetPackets(False), ett.GetPackets(False))          ' sent twice
            ' Every built packet must go out on the PID set on the ETT, 0x1E00.
            Assert.Equal(&H1E00, pk.PID)
            ettBack.AddTablePart(pk)
        Next
        Assert.Equal(Ints(&H1234, 3, 9, 1), Ints(ettBack.EITTableIdExtension, ettBack.ETMid.SourceId, ettBack.ETMid.EventId, ettBack.ExtendedTextMessages.Count))
        Dim strs = ettBack.ExtendedTextMessages(0).Strings
        Assert.Equal({"engHello", "engworld"}, strs.Cast(Of ATSCTables.MultipleStringStructure.MSSString)().Select(Function(x) New String(x.ISO639LanguageCode) & Text.Encoding.ASCII.GetString(x.Segments(0).CompressedStringBytes.ToArray())))
    End Sub

    <Fact>
    Public Sub IncrementVersion_WrapsFrom31To0()
        Dim pat As New MPEGTables.PAT
        pat.AssociationTable.Add(1, &H100)
        ' Each GetPackets(True) raises the version before building, so the 1st build reads back 1,
        ' the 31st reads 31, and the 32nd wraps the 5-bit version_number to 0.
        Dim versions = Enumerable.Range(1, 32).Select(Function(i) CInt(Parse(pat.GetPackets(True)).PAT.VersionNumber)).ToArray()
        Assert.Equal({1, 31, 0}, {versions(0), versions(30), versions(31)})
    End Sub

    <Fact>
    Public Sub SectionLongerThanOnePacket_SpreadsOverPacketsAndParsesBack()
        Dim sdt As New DVBTables.SDT With {.TransportStreamId = 1, .OriginalNetworkId = 2}
        For i = 1 To 8
            Dim sv As New DVBTables.SDT.ServiceDescriptionCls With {.ServiceId = CUShort(i)}
            sv.Descriptors.Add(New ServiceDescriptor(1, "A provider with a long name", "Service number " & i))
            sdt.Services.Add(sv)
        Next
        ' Eight services with long provider and service names make one section too long for a
        ' single packet.
        Dim pc = sdt.GetPackets(False)
        Assert.Equal(3, pc.Count)
        ' Only the first packet starts the payload unit; the other two carry the rest of the same
        ' section.
        Assert.Equal({True, False, False}, pc.Cast(Of Packet)().Select(Function(p) p.PayloadUnitStartIndicator))
        ' Header byte 3: 0x1 in the high nibble marks payload only, and the low nibble is the
        ' continuity counter, running 0, 1, 2.
        Assert.Equal({&H10, &H11, &H12}, pc.Cast(Of Packet)().Select(Function(p) CInt(p(3))))
        Dim s = Parse(pc)
        Assert.Equal("Service number 8", CType(s.SDT.Services(7).Descriptors(0), ServiceDescriptor).ServiceName)
        ' A CAT section over two packets: its length comes from the first.
        Dim cat As New MPEGTables.CAT
        For i = 1 To 40
            cat.AccessTable.Add(New MPEGTables.CAT.EMM(B.U16(&H500).Concat(B.U16(&HE000 + i)).ToArray()))
        Next
        ' 40 EMMs of 6 bytes each make 240 bytes plus 12 of header and CRC, more than the 183
        ' payload bytes a first packet has after its header and pointer field.
        Assert.Equal(2, cat.GetPackets(False).Count)
        ' The CA_PIDs come back as 1 to 40 in order, since the top three bits of 0xE000 + i are
        ' the reserved bits.
        Assert.Equal(Enumerable.Range(1, 40), Parse(cat.GetPackets(False)).CAT.AccessTable.Cast(Of MPEGTables.CAT.EMM)().Select(Function(x) CInt(x.CA_PID)))
        ' 29 EMMs make a section of 186 bytes, 3 more than its first packet holds.
        Do While cat.AccessTable.Count > 29 : cat.AccessTable.RemoveAt(0) : Loop
        Assert.Equal(29, Parse(cat.GetPackets(False)).CAT.AccessTable.Count)
    End Sub

    ''' <summary>The sections in one table's packets, each checked against its CRC, after checking that the counters run on.</summary>
    Private Shared Function Sections(pc As Collections.PacketCollection) As List(Of Byte())
        ' The expected byte 3 of packet i is 0x10 Or (i And 15): payload only, with the continuity
        ' counter wrapping from 15 back to 0 across all of a table's packets.
        Assert.Equal(Enumerable.Range(0, pc.Count).Select(Function(i) &H10 Or (i And 15)), pc.Cast(Of Packet)().Select(Function(p) CInt(p(3))))
        ' One byte list per section: a new list at each unit start, extended by the continuation
        ' packets that follow it.
        Dim parts As New List(Of List(Of Byte))
        For Each p As Packet In pc
            ' A starting packet skips its 4 header bytes and the pointer field, the helper taking
            ' the section to begin right after it; continuation packets skip only the header.
            If p.PayloadUnitStartIndicator Then parts.Add(p.GetBytes().Skip(5).ToList()) Else parts.Last().AddRange(p.GetBytes().Skip(4))
        Next
        ' Cuts the stuffing off each list: section_length is the low 4 bits of byte 1 with byte 2,
        ' and 3 more bytes cover table_id and the length field; bytes 0xB3 0xFD give 0x3FD = 1021,
        ' so 1024 bytes are kept.
        Dim result = parts.Select(Function(x) x.Take(3 + ((x(1) And &HF) << 8 Or x(2))).ToArray()).ToList()
        ' The CRC check over each whole section, its own CRC bytes included, must come to zero.
        Assert.All(result, Sub(x) Assert.Equal(0UI, B.Crc(x)))
        ' Bytes 6 and 7 are section_number and last_section_number: for three sections the pairs
        ' must be (0,2), (1,2), (2,2).
        Assert.Equal(Enumerable.Range(0, result.Count).SelectMany(Function(i) Ints(i, result.Count - 1)), result.SelectMany(Function(x) Ints(x(6), x(7))))
        Return result
    End Function

    <Fact>
    Public Sub TablesOfSeveralSections_KeepEverySectionWithItsLengthsCrcsAndCounters()
        Dim pat As New MPEGTables.PAT
        For i = 1 To 300
            pat.AssociationTable.Add(CUShort(i), CUShort(&H100 + i))
        Next
        ' (Length - 12) \ 4 counts programs, since 8 header bytes and 4 CRC bytes surround 4-byte
        ' entries; 253 entries give section_length 5 + 1012 + 4 = 1021, and the remaining 47 go to
        ' the second section.
        Assert.Equal({253, 47}, Sections(pat.GetPackets(False)).Select(Function(x) (x.Length - 12) \ 4))
        Dim cat As New MPEGTables.CAT
        For i = 1 To 200
            cat.AccessTable.Add(New MPEGTables.CAT.EMM(B.U16(&H500).Concat(B.U16(&HE000 + i)).ToArray()))
        Next
        ' Each EMM here is a 6-byte CA descriptor; 168 of them give section_length 5 + 1008 + 4 =
        ' 1017, a 169th would pass 1021, and the other 32 make the second section.
        Assert.Equal({168, 32}, Sections(cat.GetPackets(False)).Select(Function(x) (x.Length - 12) \ 6))
        ' NIT: each section's transport stream loop length gives the entries it holds.
        Dim nit As New DVBTables.NIT
        For i = 1 To 400
            nit.TransportStreams.Add(New DVBTables.NIT.TransportStream With {.TransportStreamId = CUShort(i)})
        Next
        Dim nitSections = Sections(nit.GetPackets(False))
        ' Bytes 10 and 11 hold transport_stream_loop_length, right after the empty network
        ' descriptor loop; 168 six-byte entries fill 1008 bytes, so 400 streams split as 168, 168,
        ' 64.
        Assert.Equal({168, 168, 64}, nitSections.Select(Function(x) ((x(10) And &HF) << 8 Or x(11)) \ 6))
        ' With no network descriptors, each section has 16 bytes outside its stream loop: 10
        ' before the loop length, 2 for it and 4 of CRC.
        Assert.All(nitSections, Sub(x) Assert.Equal(x.Length - 16, (x(10) And &HF) << 8 Or x(11)))
        ' Read back, every section's streams are kept, and the table received again replaces them.
        nit.NetworkDescriptors.Add(New NetworkNameDescriptor("Net"))
        ' The name descriptor is added only now, after the length checks above, which count on an
        ' empty network descriptor loop.
        Dim nitBack = Parse(nit.GetPackets(False)).NIT
        ' The count is taken after the first read; feeding the same sections again must leave 400
        ' streams and one descriptor, not 800 and two.
        Dim firstCount = nitBack.TransportStreams.Count
        For Each pk As Packet In nit.GetPackets(False)
            nitBack.AddTablePart(pk)
        Next
        Assert.Equal(Ints(400, 400, 1), Ints(firstCount, nitBack.TransportStreams.Count, nitBack.NetworkDescriptors.Count))
        ' EIT: every section has the 14-byte header before its 12-byte events.
        Dim eit As New DVBTables.EventInformationSection With {.ServiceId = 5}
        For i = 1 To 200
            eit.ProgramEvents.Add(New DVBTables.EventInformationSection.ProgramEvent With {.EventId = CUShort(i), .StartTime = New Date(2024, 1, 1)})
        Next
        Dim eitSections = Sections(eit.GetPackets(False))
        ' 14 header bytes and 4 CRC bytes surround 12-byte events with empty descriptor loops, so
        ' 200 events split as 84, 84, 32.
        Assert.Equal({84, 84, 32}, eitSections.Select(Function(x) (x.Length - 18) \ 12))
        ' Byte 15 is the low byte of the first event_id after the 14 header bytes; the second
        ' section opens with event 85.
        Assert.Equal(85, CInt(eitSections(1)(15)))                  ' the event that did not fit opens the second section
        ' The EIT of two services: their sections share PID 0x12 and its counters.
        Dim eits As New DVBTables.EIT
        For i = 1 To 2
            ' AddSection appends a new section on each pass, and each is given one event.
            eits.Sections.AddSection().ProgramEvents.Add(New DVBTables.EventInformationSection.ProgramEvent With {.StartTime = New Date(2024, 1, 1)})
        Next
        ' Each section goes out as one packet on PID 0x12, and the counter runs on from 0 to 1
        ' rather than restarting for each section.
        Assert.Equal({&H10, &H11}, eits.GetPackets(False).Cast(Of Packet)().Select(Function(p) CInt(p(3))))
        ' Read back, each section keeps its own events.
        Dim eitBack As New DVBTables.EIT
        For Each pk As Packet In eit.GetPackets(False)
            eitBack.AddTablePart(pk)
        Next
        ' Each parsed section keeps its own event list instead of one merged list.
        Assert.Equal({84, 84, 32}, eitBack.Sections.Cast(Of DVBTables.EventInformationSection)().Select(Function(x) x.ProgramEvents.Count))
        ' The SDT reader follows the counters across the sections and reads every service.
        Dim sdt As New DVBTables.SDT
        For i = 1 To 40
            Dim sv As New DVBTables.SDT.ServiceDescriptionCls With {.ServiceId = CUShort(i)}
            sv.Descriptors.Add(New ServiceDescriptor(1, "A provider with a long name", "Service number " & i))
            sdt.Services.Add(sv)
        Next
        ' Forty services with long service descriptors need three sections; reading must join them
        ' back into all 40 services.
        Assert.Equal(3, Sections(sdt.GetPackets(False)).Count)
        Assert.Equal(40, Parse(sdt.GetPackets(False)).SDT.Services.Count)
    End Sub
#End Region

    <Fact>
    Public Sub OutputStream_RebuildsExportedTablesInOrder()
        Dim s As New InputStream
        s.Set(B.Dvb().Packets())
        ' Export gives an OutputStream whose tables are clones; each change made next is checked
        ' against the input stream afterwards.
        Dim o = s.ExportTablesToOutputDVBStream()
        ' The exported tables are clones: changing them leaves the input's alone.
        Dim lcn As New LogicalChannelDescriptor
        lcn.Services.Add(New LogicalChannelDescriptor.Service(1, 1, 101))
        o.NIT.TransportStreams(0).Descriptors.Add(lcn)
        o.PMTs(0).ProgramDefinitions(0).Descriptors.Add(New StreamIdentifierDescriptor(2))
        o.PMTs(0).ECMs.Add(New MPEGTables.PMT.ECM(&H120, 1))
        CType(o.PMTs(1).ProgramInfo(0), ConditionalAccessDescriptor).CA_PID = &H211
        o.CAT.AccessTable(0).CA_PID = &H301
        o.PAT.AssociationTable.Add(9, &H900)
        o.SDT.Services(0).ServiceId = 42
        ' The input keeps no added descriptors or ECMs, CA_PIDs 0x210 and 0x300, two programs and
        ' first service id 2; the CA_PIDs are read through new descriptors built from the stored
        ' payload bytes.
        Assert.Equal(Ints(0, 0, 0, &H210, &H300, 2, 1), Ints(s.NIT.TransportStreams(0).Descriptors.Count, s.PMTs(0).ProgramDefinitions(0).Descriptors.Count, s.PMTs(0).ECMs.Count,
            New ConditionalAccessDescriptor(s.PMTs(1).ProgramInfo(0).Data).CA_PID, New ConditionalAccessDescriptor(s.CAT.AccessTable(0).Data).CA_PID, s.PAT.AssociationTable.Count, s.SDT.Services(0).ServiceId))

        ' BuildPacketsStream turns the changed tables into the packets held in o.Packets.
        o.BuildPacketsStream()
        ' Distinct keeps first appearances in order, so this checks the build order: PAT, NIT, the
        ' two PMTs, CAT, then SDT.
        Assert.Equal(Ints(0, &H10, &H100, &H200, 1, &H11), o.Packets.Cast(Of Packet)().Select(Function(p) CInt(p.PID)).Distinct())
        ' The SI table packets leave out the PMT PIDs 0x100 and 0x200.
        Assert.Equal(Ints(0, &H10, 1, &H11), o.GetSiTablePackets().Cast(Of Packet)().Select(Function(p) CInt(p.PID)).Distinct())
        Dim r = Parse(o.Packets)
        Assert.Equal(Ints(1, &H100, 2, &H200, 9, &H900), r.PAT.AssociationTable.Cast(Of MPEGTables.PAT.ProgramAssociationCls)().SelectMany(Function(a) Ints(a.ProgramNumber, a.PID)))
        Assert.Equal(2, r.PAT.VersionNumber)                   ' read as 1, built incremented
        Assert.Equal(Ints(&H101, &H102, &H201), r.PMTs.Cast(Of MPEGTables.PMT)().SelectMany(Function(p) p.ProgramDefinitions.Cast(Of MPEGTables.PMT.ProgramDefinition)().Select(Function(d) CInt(d.ElementaryPID))))
        ' The CA descriptor changed in the second PMT's program info is read back as that PMT's
        ' ECM, with PID 0x211.
        Assert.Equal(Ints(&H211, &H301), Ints(r.PMTs(1).ECMs(0).PID, r.CAT.AccessTable(0).CA_PID))
        Assert.Equal("Test Net", CType(r.NIT.NetworkDescriptors(0), NetworkNameDescriptor).NetworkName)
        ' Service ids 42, 2, 3: the change to the first service is built, and the services keep
        ' their order.
        Assert.Equal(Ints(42, 2, 3), r.SDT.Services.Cast(Of DVBTables.SDT.ServiceDescriptionCls)().Select(Function(v) CInt(v.ServiceId)))

        ' An output stream filled from the rebuilt packets answers for its PIDs, LCNs and ECMs.
        Dim f As New OutputStream
        ' FillFromPackets parses the rebuilt packets into a new OutputStream.
        f.FillFromPackets(Join(o.Packets))
        ' 0x210 is absent because its only reference was changed to 0x211.
        Assert.Equal({True, True, False}, {f.IsPIDPresent(&H211), f.IsPIDPresent(&H301), f.IsPIDPresent(&H210)})
        ' Only LCN 101, added to the NIT's first transport stream, is found.
        Assert.Equal({True, False}, {f.IsLcnPresent(101), f.IsLcnPresent(102)})
        Assert.Equal(Ints(&H211), f.GetAllECMs().Cast(Of MPEGTables.PMT.ECM)().Select(Function(x) CInt(x.PID)))
        ' Clear empties the tables; an empty table is not built.
        f.Clear()
        f.PAT.AssociationTable.Add(1, &H100)
        ' After Clear only the PAT has content, so only PID 0 is built.
        f.BuildPacketsStream()
        Assert.Equal(Ints(0), f.Packets.Cast(Of Packet)().Select(Function(p) CInt(p.PID)))
    End Sub

    ''' <summary>
    ''' The auto-property's backing field is private to this class, so copying a LinkedTag has to
    ''' reach fields declared on the base type.
    ''' </summary>
    Public Class TagBase
        Public Property From As String
    End Class
    ''' <summary>A host's tag: a constant, a link back to itself, and a field private to its base class.</summary>
    Public Class LinkedTag
        Inherits TagBase
        ''' <summary>
        ''' Const fields are literal and cannot be set through reflection, so a member-by-member
        ''' copy must pass over them.
        ''' </summary>
        Public Const Kind As Integer = 1
        ''' <summary>
        ''' Points back to its own object, forming a cycle that the copy must reproduce without
        ''' looping.
        ''' </summary>
        Public Owner As LinkedTag
    End Class

    <Fact>
    Public Sub Clone_CopiesTagsWithConstantsCyclesAndBaseClassFields()
        Dim pat As New MPEGTables.PAT
        pat.AssociationTable.Add(1, &H100)
        Dim tag As New LinkedTag With {.From = "input"}
        tag.Owner = tag
        pat.AssociationTable(0).Tag = tag
        ' Clone copies the PAT down to each entry's Tag: the copy is a new object, its Owner
        ' points to the copy itself, and the inherited From is kept.
        Dim copy As LinkedTag = pat.Clone().AssociationTable(0).Tag
        Assert.NotSame(tag, copy)
        Assert.Same(copy, copy.Owner)
        Assert.Equal("input", copy.From)
    End Sub

    <Fact>
    Public Sub DescriptorsBuiltFromValues_RegenerateTheirPayloadAndParseBack()
        ' Changing ServiceName after construction must regenerate the payload, which the
        ' reflection loop below reads back.
        Dim sd As New ServiceDescriptor(&H19, "Prov", "Old")
        sd.ServiceName = "New name"
        Dim lcn As New LogicalChannelDescriptor
        lcn.Services.Add(New LogicalChannelDescriptor.Service(7, 1, 100))
        ' Channel number 900 needs more than 8 bits, so the regenerated payload must keep its high
        ' bits.
        lcn.Services(0).LogicalChannelNumber = 900
        lcn.Services(0).Tag = sd
        ' GetById, given id 7 and the tag, returns the stored instance itself.
        Assert.Same(lcn.Services(0), lcn.Services.GetById(7, sd))
        Dim sl As New ServiceListDescriptor
        sl.Services.Add(New ServiceListDescriptor.Service(7, 1))
        sl.Services.Add(New ServiceListDescriptor.Service(8, 2))
        ' The second service's id changes to 9 after it is added; the payload read back must show
        ' 9.
        sl.Services(1).ServiceId = 9
        ' Decimal values with up to five fractional digits must come back exactly from the
        ' descriptor's BCD fields.
        Dim sat As New SatelliteDeliverySystemDescriptor(11.77775D, 19.2D, 1, SatelliteDeliverySystemDescriptor.Polarizations.Linear_Vertical, 1, SatelliteDeliverySystemDescriptor.ModulationSystems.DVBS2,
                                                         SatelliteDeliverySystemDescriptor.ModulationTypes._8PSK, 27.5D, 3)
        Dim sat15 As New SatelliteDeliverySystemDescriptor(12.5D, 13D, 0, SatelliteDeliverySystemDescriptor.Polarizations.Linear_Vertical, 0, SatelliteDeliverySystemDescriptor.ModulationSystems.DVBS2,
                                                           SatelliteDeliverySystemDescriptor.ModulationTypes._8PSK, 22D, 15)       ' FEC 15: no convolutional coding
        Dim ter As New TerrestrialDeliverySystemDescriptor(474, TerrestrialDeliverySystemDescriptor.BandWidthEnum._8MHZ, TerrestrialDeliverySystemDescriptor.PriorityEnum.High, False, True,
                                                           TerrestrialDeliverySystemDescriptor.ConstellationEnum._64QAM, 1, TerrestrialDeliverySystemDescriptor.CodeRate._2_3, TerrestrialDeliverySystemDescriptor.CodeRate._3_4,
                                                           TerrestrialDeliverySystemDescriptor.GuardIntervalEnum._1_8, TerrestrialDeliverySystemDescriptor.TransmissionModeEnum._2k, 1)
        ' The time of change is a full date and time, coded as MJD and BCD like the TOT's UTC
        ' time.
        Dim lto As New LocalTimeOffsetDescriptor With {.CountryCode = "DEU".ToCharArray(), .CountryRegionId = 5, .LocalTimeOffsetPolarity = True, .LocalTimeOffset = New TimeSpan(1, 30, 0),
            .TimeOfChange = New Date(2025, 3, 30, 1, 0, 0), .NextTimeOffset = New TimeSpan(2, 0, 0)}
        lto.CountryRegionId = 2                                      ' replaces the region bits
        Dim slc As New ServiceLocationDescriptor({&HE1, 0, 1, 2, &HE1, 1, &H65, &H6E, &H67})
        ' Setting PcrPID after construction must rewrite the payload bytes, as must setting CA_PID
        ' on the next descriptor.
        slc.PcrPID = &H123
        Dim ca As New ConditionalAccessDescriptor({&HB, 0, &HE1, 0, 7})
        ca.CA_PID = &H222
        Dim lang As New ISO639LanguageDescriptor
        lang.Languages.Add(New ISO639LanguageDescriptor.Language("ell".ToCharArray(), 1))
        Dim t2 As New T2DeliverySystemDescriptor(1, &H203, T2DeliverySystemDescriptor.T2SisoMiso.MISO, T2DeliverySystemDescriptor.T2Bandwidth.B_8MHz,
                                                 T2DeliverySystemDescriptor.T2GuardInterval.GI_1d8, T2DeliverySystemDescriptor.T2TransmissionMode.TM_8k, 0, 1)
        Dim cell As New T2DeliverySystemDescriptor.T2Cell(5, 47400000)
        cell.SubCells.Add(New T2DeliverySystemDescriptor.T2Cell.T2SubCell With {.CellIdExtension = 9, .TransponserFrequency = 49000000})
        t2.Cells.Add(cell)
        Dim assoc As New AssociationTagDescriptor(7, 2, {1, 2, 3})
        Dim mhp As New MHPDataBroadcastIdDescriptor With {.DataBroadcastId = &HF0}

        Dim built As Descriptor() = {sd, lcn, sl, sat, sat15, ter, lto, slc, ca, lang, t2, assoc, mhp}
        For Each d In built
            ' GetBytes yields tag, length and payload; Skip(2) leaves the payload, from which
            ' ReturnNewDescriptor must build the same descriptor type with equal Data.
            Dim back As Descriptor = Descriptor.ReturnNewDescriptor(d.DescriptorTag, d.GetBytes().Skip(2).ToArray())
            Assert.IsType(d.GetType(), back)
            Assert.Equal(d.Data, back.Data)
            ' Compares every non-indexed property whose type is a value type or String, so scalar
            ' fields are checked without naming them; arrays and lists are checked separately
            ' below.
            For Each prop In d.GetType().GetProperties().Where(Function(x) x.GetIndexParameters().Length = 0 AndAlso (x.PropertyType.IsValueType OrElse x.PropertyType Is GetType(String)))
                Assert.Equal(prop.GetValue(d), prop.GetValue(back))
            Next
        Next
        ' The values in the regenerated payloads, checked where they are not plain properties.
        Assert.Equal({"DEU", "ell"}, {New String(New LocalTimeOffsetDescriptor(lto.Data).CountryCode), New String(New ISO639LanguageDescriptor(lang.Data).Languages(0).ISO639LanguageCode)})
        Dim lcnBack = New LogicalChannelDescriptor(lcn.Data).Services(0)
        Assert.Equal(Ints(7, 1, 900, &H123, &H222), Ints(lcnBack.ServiceId, lcnBack.VisibleServiceFlag, lcnBack.LogicalChannelNumber, New ServiceLocationDescriptor(slc.Data).PcrPID, New ConditionalAccessDescriptor(ca.Data).CA_PID))
        Assert.Equal(Ints(7, 1, 9, 2), New ServiceListDescriptor(sl.Data).Services.Cast(Of ServiceListDescriptor.Service)().SelectMany(Function(v) Ints(v.ServiceId, v.ServiceType)))
        ' Decimal equality checks that the frequencies and symbol rates come out exactly as given,
        ' and FEC 15 is kept as given.
        Assert.Equal({11.77775D, 19.2D, 27.5D, 22D, 15D, 474D}, {sat.Frequency, sat.OrbitalPosition, sat.SymbolRate, sat15.SymbolRate, sat15.FEC, ter.CenterFrequency})
        ' A cell added to a received T2 descriptor joins the received ones.
        Dim t2Back = New T2DeliverySystemDescriptor(t2.Data)
        t2Back.Cells.Add(New T2DeliverySystemDescriptor.T2Cell(6, 48200000))
        Dim cells = New T2DeliverySystemDescriptor(t2Back.Data).Cells
        Assert.Equal(Ints(5, 47400000, 9, 49000000, 6, 48200000, 0), Ints(cells(0).CellId, cells(0).CenterFrequency(0), cells(0).SubCells(0).CellIdExtension,
            cells(0).SubCells(0).TransponserFrequency, cells(1).CellId, cells(1).CenterFrequency(0), cells(1).SubCells.Count))
        ' Private data follows the selector, whose length the payload gives.
        Assert.Equal({CByte(9)}, New AssociationTagDescriptor({0, 7, 0, 0, 8, 0, 0, 0, 1, 0, 0, 1, 0, 9}).PrivateDataBytes)
        ' A descriptor built from values with no private data argument has no private data bytes.
        Assert.Empty(New AssociationTagDescriptor(7, 1, 2).PrivateDataBytes)
    End Sub
End Class
