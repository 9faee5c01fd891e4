Imports MyClasses
Imports MyClasses.DTVStream.Descriptors

''' <summary>Reads a .ts file with the library and prints the tables it finds; with a second path, writes the stream rebuilt from those tables there.</summary>
Module Program
    Function Main(args As String()) As Integer
        ' Only one or two paths are accepted. Any other count prints the usage to standard error
        ' and returns 2.
        If args.Length < 1 OrElse args.Length > 2 Then Console.Error.WriteLine("usage: MyClassesExample file.ts [rebuilt.ts]") : Return 2
        Dim packets As New DTVStream.Collections.PacketCollection
        packets.FromTSFile(args(0))
        Dim s As New DTVStream.InputStream
        ' The packets are loaded in full before Set is called, and every table printed below is
        ' read from s afterwards.
        s.Set(packets)
        Console.WriteLine("{0} packets", packets.Count)
        ' Each single table (PAT, CAT, NIT, SDT, MGT, TVCT, CVCT) is checked for Nothing, since a
        ' stream may lack it, while the PMT and EIT collections are looped over directly.
        If s.PAT IsNot Nothing Then
            Console.WriteLine("PAT: TSID 0x{0:X4}, version {1}", s.PAT.TransportStreamId, s.PAT.VersionNumber)
            For Each pa As DTVStream.MPEGTables.PAT.ProgramAssociationCls In s.PAT.AssociationTable
                Console.WriteLine("  program {0} -> PID 0x{1:X4}", pa.ProgramNumber, pa.PID)
            Next
        End If
        For Each pm As DTVStream.MPEGTables.PMT In s.PMTs
            ' The X4 formats pad PIDs to four hex digits, so PID 256 prints as 0x0100.
            Console.WriteLine("PMT PID 0x{0:X4}: program {1}, PCR 0x{2:X4}{3}", pm.PID, pm.ProgramNumber, pm.PCR.PID, If(pm.ContainsCrypted, ", scrambled", ""))
            For Each e As DTVStream.MPEGTables.PMT.ECM In pm.ECMs
                Console.WriteLine("  ECM PID 0x{0:X4}, CA system 0x{1:X4}", e.PID, e.CASystemId)
            Next
            For Each pd As DTVStream.MPEGTables.PMT.ProgramDefinition In pm.ProgramDefinitions
                Console.WriteLine("  stream type 0x{0:X2} PID 0x{1:X4}{2}", pd.StreamType, pd.ElementaryPID, Describe(pd.Descriptors))
            Next
        Next
        If s.CAT IsNot Nothing Then
            For Each emm As DTVStream.MPEGTables.CAT.EMM In s.CAT.AccessTable
                Console.WriteLine("CAT EMM PID 0x{0:X4}, CA system 0x{1:X4}", emm.CA_PID, emm.CASystemId)
            Next
        End If
        If s.NIT IsNot Nothing Then
            Console.WriteLine("NIT: network 0x{0:X4}{1}", s.NIT.NetworkId, Describe(s.NIT.NetworkDescriptors))
            For Each ts As DTVStream.DVBTables.NIT.TransportStream In s.NIT.TransportStreams
                Console.WriteLine("  TS 0x{0:X4}, original network 0x{1:X4}{2}", ts.TransportStreamId, ts.OriginalNetworkId, Describe(ts.Descriptors))
            Next
        End If
        If s.SDT IsNot Nothing Then
            Console.WriteLine("SDT: TSID 0x{0:X4}, original network 0x{1:X4}", s.SDT.TransportStreamId, s.SDT.OriginalNetworkId)
            For Each sv As DTVStream.DVBTables.SDT.ServiceDescriptionCls In s.SDT.Services
                Console.WriteLine("  service {0}{1}{2}", sv.ServiceId, If(sv.FreeCAmode, " (scrambled)", ""), Describe(sv.Descriptors))
            Next
        End If
        If s.MGT IsNot Nothing Then
            Console.WriteLine("MGT: version {0}, {1} tables", s.MGT.VersionNumber, s.MGT.MGTTables.Count)
            ' Each MGT entry lists another table by its type, PID, version and size in bytes.
            For Each t As DTVStream.ATSCTables.MGT.MGTTable In s.MGT.MGTTables
                Console.WriteLine("  table type 0x{0:X4} PID 0x{1:X4} version {2}, {3} bytes", t.TableType, t.TableTypePID, t.TableTypeVersionNumber, t.NumberBytes)
            Next
        End If
        ' TVCT and CVCT share PrintChannels, which receives only the table's name, TSID and
        ' channel collection.
        If s.TVCT IsNot Nothing Then PrintChannels("TVCT", s.TVCT.TransportStreamId, s.TVCT.Channels)
        If s.CVCT IsNot Nothing Then PrintChannels("CVCT", s.CVCT.TransportStreamId, s.CVCT.Channels)
        For Each eit As DTVStream.ATSCTables.EIT In s.EITs
            Console.WriteLine("ATSC EIT PID 0x{0:X4}, source {1}", eit.PID, eit.SourceId)
        Next
        If s.STTPresent Then Console.WriteLine("STT present")
        If args.Length = 2 Then
            ' The output stream is built only from the tables parsed above. The packets themselves
            ' are not copied.
            Dim o As DTVStream.OutputStream = s.ExportTablesToOutputDVBStream()
            ' BuildPacketsStream needs a PAT, and a NIT in DVB mode; an empty one is not written.
            If o.NIT Is Nothing Then o.NIT = New DTVStream.DVBTables.NIT
            o.BuildPacketsStream()
            ' The rebuilt packets are written to the second path as one byte array, replacing any
            ' file already there.
            IO.File.WriteAllBytes(args(1), o.Packets.GetBytes())
            Console.WriteLine("rebuilt stream: {0} packets written to {1}", o.Packets.Count, args(1))
        End If
        Return 0
    End Function

    ''' <summary>A virtual channel table's channels (a CVCT channel is a TVCT channel too).</summary>
    Sub PrintChannels(table As String, tsid As UInt16, channels As IEnumerable)
        Console.WriteLine("{0}: TSID 0x{1:X4}", table, tsid)
        ' The channels parameter is typed IEnumerable so that either table's collection can be
        ' passed. For Each casts every element to TVCTChannel, so an element of any other type
        ' throws InvalidCastException.
        For Each c As DTVStream.ATSCTables.TVCT.TVCTChannel In channels
            ' ShortName may be padded with trailing NUL characters, which are trimmed so the name
            ' prints cleanly.
            Console.WriteLine("  {0}.{1} {2}: program {3}, source {4}{5}", c.MajorChannelNumber, c.MinorChannelNumber, c.ShortName.TrimEnd(ChrW(0)), c.ProgramNumber, c.SourceId, Describe(c.Descriptors))
        Next
    End Sub

    ''' <summary>The names and languages that typed descriptors carry.</summary>
    Function Describe(ds As DTVStream.Collections.DescriptorCollection) As String
        ' An empty descriptor collection returns an empty string. Each entry begins with ", ", so
        ' callers can append the result to a line whether or not it is empty.
        Dim r As String = ""
        For Each d As Descriptor In ds
            If TypeOf d Is ServiceDescriptor Then
                ' Assigning a Descriptor to a ServiceDescriptor variable is an implicit narrowing
                ' conversion, and the TypeOf test above ensures it succeeds.
                Dim sd As ServiceDescriptor = d
                r &= String.Format(", type 0x{0:X2} ""{1}"" by ""{2}""", sd.ServiceType, sd.ServiceName, sd.ServiceProviderName)
            ElseIf TypeOf d Is NetworkNameDescriptor Then
                r &= String.Format(", name ""{0}""", CType(d, NetworkNameDescriptor).NetworkName)
            Else
                ' Descriptors without a case here show their class name and tag, so a tag of 10
                ' prints as (0x0A).
                r &= String.Format(", {0} (0x{1:X2})", d.GetType().Name, d.DescriptorTag)
            End If
        Next
        Return r
    End Function
End Module
