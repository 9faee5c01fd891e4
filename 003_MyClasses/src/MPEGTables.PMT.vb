Partial Public Class DTVStream

#Region "Tables"
    Partial Public Class MPEGTables
        Partial Public Class PMT
            Implements ICloneable

            Partial Public Class ProgramDefinitionCollection
                Inherits CollectionBase
                Implements ICloneable

                ''' <summary>
                ''' Returns, in collection order, the definitions whose stream type is either of the
                ''' two MPEG audio types, or an empty array when none match. The array is new, but
                ''' its elements are the same ProgramDefinition objects held by the collection.
                ''' </summary>
                Public Function GetAudio() As PMT.ProgramDefinition()
                    Dim MyArray As List(Of PMT.ProgramDefinition) = New List(Of PMT.ProgramDefinition)
                    For Each Definition As PMT.ProgramDefinition In MyBase.List
                        If Definition.StreamType = StreamType.ISO_IEC_11172_3_Audio Or _
                            Definition.StreamType = StreamType.ISO_IEC_13818_3_Audio Then MyArray.Add(Definition)
                    Next
                    Return MyArray.ToArray
                End Function
                ''' <summary>
                ''' Uses the same filter-and-copy pattern as GetAudio, keeping only the PES private
                ''' data stream type.
                ''' </summary>
                Public Function GetPrivateData() As PMT.ProgramDefinition()
                    Dim MyArray As List(Of PMT.ProgramDefinition) = New List(Of PMT.ProgramDefinition)
                    For Each Definition As PMT.ProgramDefinition In MyBase.List
                        If Definition.StreamType = StreamType.ITUT_REC_H_222_0_ISO_IEC_13818_1_PES_packets_containing_private_data Then MyArray.Add(Definition)
                    Next
                    Return MyArray.ToArray
                End Function
                ''' <summary>
                ''' Collects the private sections type and every raw stream type byte above 6 except
                ''' the H.264 type. Because the test compares the byte itself, it also catches types
                ''' that have no StreamType member.
                ''' </summary>
                Public Function GetOtherTypes() As PMT.ProgramDefinition()
                    Dim MyArray As List(Of PMT.ProgramDefinition) = New List(Of PMT.ProgramDefinition)
                    For Each Definition As PMT.ProgramDefinition In MyBase.List
                        ' In VB, Not binds more loosely than =, so "Not A = B" reads as Not (A =
                        ' B). OrElse skips the range test when the private sections type already
                        ' matched.
                        If Definition.StreamType = StreamType.ITUT_REC_H_222_0_ISO_IEC_13818_1_private_sections OrElse (Definition.StreamType > &H6 And Not Definition.StreamType = StreamType.ITUT_REC_H_264_ISO_IEC_14496_10) Then
                            MyArray.Add(Definition)
                        End If
                    Next
                    Return MyArray.ToArray
                End Function
                ''' <summary>
                ''' A match needs both the PID and the stream type to agree, so an entry with the
                ''' same PID but a different type counts as absent. elm is dereferenced on the first
                ''' comparison, so it can be Nothing only when the collection is empty.
                ''' </summary>
                Public Function ElementaryExists(ByVal elm As PMT.ProgramDefinition) As Boolean
                    For Each Definition As PMT.ProgramDefinition In MyBase.List
                        If Definition.ElementaryPID = elm.ElementaryPID AndAlso Definition.StreamType = elm.StreamType Then Return True
                    Next
                    Return False
                End Function

                ''' <summary>
                ''' Clones each definition against newParentPMT, so every copied entry points at the
                ''' new PMT. The copies go in through InnerList, which bypasses CollectionBase's
                ''' OnInsert and OnValidate hooks.
                ''' </summary>
                Public Function Clone(ByVal newParentPMT As PMT) As PMT.ProgramDefinitionCollection
                    Dim nPDC As New PMT.ProgramDefinitionCollection(newParentPMT)
                    For Each nPD As PMT.ProgramDefinition In InnerList
                        nPDC.InnerList.Add(nPD.Clone(newParentPMT))
                    Next
                    Clone = nPDC
                End Function
                Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
                End Function
            End Class

            ''' <summary>
            ''' One elementary stream entry of a PMT: stream type, PID, descriptor loop and ECM
            ''' list, plus a Rate and a Tag kept beside the parsed data.
            ''' </summary>
            <Serializable()> _
            Public Class ProgramDefinition
                Implements ICloneable

                Friend _StreamType As Byte
                Friend _ElementaryPID As UInt16

                ''' <summary>
                ''' WithEvents lets handlers in this class attach to the descriptor collection's
                ''' events through Handles clauses.
                ''' </summary>
                Friend WithEvents _Descriptors As Collections.DescriptorCollection
                Private _ShowOnlyReferenced As Boolean
                Private _Rate As UInteger
                Friend _ParentPMT As PMT
                Friend _ECMs As ECMCollection

                ''' <summary>
                ''' _ParentPMT is still Nothing when the ECM collection is created, so ECMs added to
                ''' it without a parent of their own keep Nothing as parent. Clone later builds a
                ''' collection with the real parent.
                ''' </summary>
                Public Sub New()
                    _Descriptors = New Collections.DescriptorCollection
                    _ShowOnlyReferenced = False
                    _ECMs = New ECMCollection(_ParentPMT)
                End Sub

                Public Property StreamType() As Byte
                    Get
                        Return _StreamType
                    End Get
                    Set(ByVal Value As Byte)
                        _StreamType = Value
                    End Set
                End Property
                Public Property ElementaryPID() As UInt16
                    Get
                        Return _ElementaryPID
                    End Get
                    Set(ByVal Value As UInt16)
                        _ElementaryPID = Value
                    End Set
                End Property
                ''' <summary>
                ''' Computes the size of the descriptor loop as written: each descriptor takes a tag
                ''' byte and a length byte plus its payload. For payloads of 3 and 10 bytes that
                ''' gives 5 + 12 = 17. An empty collection gives 0.
                ''' </summary>
                Public ReadOnly Property ElementaryStreamInfoLength() As UInt16
                    Get
                        Dim dsclen As UInt16
                        For Each dscrptr As Descriptors.Descriptor In _Descriptors
                            dsclen += (2 + dscrptr.DescriptorLength)
                        Next
                        Return dsclen
                    End Get
                End Property
                Public ReadOnly Property Descriptors() As Collections.DescriptorCollection
                    Get
                        Return _Descriptors
                    End Get
                End Property
                Public ReadOnly Property ECMs() As ECMCollection
                    Get
                        Return _ECMs
                    End Get
                End Property
                Public Property ShowOnlyReferenced() As Boolean
                    Get
                        Return _ShowOnlyReferenced
                    End Get
                    Set(ByVal Value As Boolean)
                        _ShowOnlyReferenced = Value
                    End Set
                End Property
                Public Property Rate() As UInteger
                    Get
                        Return _Rate
                    End Get
                    Set(ByVal value As UInteger)
                        _Rate = value
                    End Set
                End Property
                Public ReadOnly Property ParentPMT() As PMT
                    Get
                        Return _ParentPMT
                    End Get
                End Property
                Public Property Tag() As DefinitonTag

                ''' <summary>
                ''' MemberwiseClone copies every field, which would leave the copy sharing the
                ''' descriptor and ECM collections with the original. Both are therefore replaced by
                ''' the results of their own Clone methods, and the parent is repointed to
                ''' newParentPMT.
                ''' </summary>
                Public Function Clone(ByVal newParentPMT As PMT) As PMT.ProgramDefinition
                    Dim nPD As PMT.ProgramDefinition = MemberwiseClone()
                    nPD._ParentPMT = newParentPMT
                    nPD._Descriptors = _Descriptors.Clone
                    nPD._ECMs = _ECMs.Clone(newParentPMT)

                    Dim tmpTag As Object
                    ' _Tag is the backing field of the auto-implemented Tag property. In a
                    ' single-line If, both statements after the colon run only when the condition
                    ' holds. Without a tag, the copy keeps the Nothing it got from
                    ' MemberwiseClone.
                    If _Tag IsNot Nothing Then Cloning.Clone(_Tag, tmpTag) : nPD._Tag = tmpTag
                    Clone = nPD
                End Function
                Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
                End Function
            End Class
            ''' <summary>
            ''' Holds the PCR PID of a program with its Rate and Tag. The Friend constructor
            ''' requires a parent PMT, and the ByRef parameter is only read.
            ''' </summary>
            <Serializable()>
            Public Class ProgramClockReference
                Implements ICloneable

                Private _PID As UShort
                Private _Rate As UInteger
                Private _ParentPMT As PMT
                Public Property Tag() As DefinitonTag

                Friend Sub New(ByRef parentPMT As PMT)
                    _ParentPMT = parentPMT
                End Sub

                Public Property PID() As UShort
                    Get
                        Return _PID
                    End Get
                    Set(ByVal value As UShort)
                        _PID = value
                    End Set
                End Property
                Public Property Rate() As UInteger
                    Get
                        Return _Rate
                    End Get
                    Set(ByVal Value As UInteger)
                        _Rate = Value
                    End Set
                End Property
                Public ReadOnly Property ParentPMT() As PMT
                    Get
                        Return _ParentPMT
                    End Get
                End Property

                ''' <summary>
                ''' A shallow copy is enough for PID and Rate because they are value fields. Only
                ''' the parent and the Tag need separate handling, and the Tag goes through
                ''' Cloning.Clone.
                ''' </summary>
                Public Function Clone(ByVal newParentPMT As PMT) As PMT.ProgramClockReference
                    Dim nPCR As ProgramClockReference = MemberwiseClone()
                    nPCR._ParentPMT = newParentPMT

                    Dim tmpTag As Object
                    If _Tag IsNot Nothing Then Cloning.Clone(_Tag, tmpTag) : nPCR._Tag = tmpTag
                    Clone = nPCR
                End Function
                Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
                End Function
            End Class

            ''' <summary>
            ''' A list of ECM entries tied to one PMT. Add gives parentless ECMs the collection's
            ''' parent, and the lookups search linearly.
            ''' </summary>
            <Serializable()>
            Public Class ECMCollection
                Inherits CollectionBase
                Implements ICloneable

                Private _ParentPMT As PMT

                ''' <summary>
                ''' Going through CollectionBase.List, an index outside 0 to Count - 1 throws
                ''' ArgumentOutOfRangeException.
                ''' </summary>
                Default Public ReadOnly Property Item(ByVal index As Integer) As ECM
                    Get
                        Return MyBase.List(index)
                    End Get
                End Property
                Public ReadOnly Property Count() As Integer
                    Get
                        Return MyBase.List.Count
                    End Get
                End Property
                Friend ReadOnly Property ParentPMT() As PMT
                    Get
                        Return _ParentPMT
                    End Get
                End Property

                Friend Sub New(ByVal parentPMT As PMT)
                    _ParentPMT = parentPMT
                End Sub
                ''' <summary>
                ''' Only an ECM without a parent receives this collection's parent; one already
                ''' attached elsewhere keeps its own. Add appends without calling Contains, so the
                ''' same PID and system id pair can be stored twice.
                ''' </summary>
                Public Sub Add(ByVal NewECM As ECM)
                    If NewECM._ParentPMT Is Nothing Then NewECM._ParentPMT = _ParentPMT
                    MyBase.List.Add(NewECM)
                End Sub
                ''' <summary>
                ''' Returns the first ECM carrying the PID, or Nothing when none does.
                ''' </summary>
                Public Function GetByPID(ByVal PID As UInt16) As ECM
                    For Each currentECM As ECM In MyBase.List
                        If currentECM.PID = PID Then Return currentECM
                    Next
                    Return Nothing
                End Function
                ''' <summary>
                ''' Several ECMs can share a CA system id; only the first in list order is returned,
                ''' or Nothing.
                ''' </summary>
                Public Function GetBySystemId(ByVal SystemId As UInt16) As ECM
                    For Each currentECM As ECM In MyBase.List
                        If currentECM.CASystemId = SystemId Then Return currentECM
                    Next
                    Return Nothing
                End Function

                ''' <summary>
                ''' Equality is by PID and CA system id together, not by reference, so a separately
                ''' built ECM with the same pair counts as contained.
                ''' </summary>
                Public Function Contains(ByVal ECM As ECM) As Boolean
                    For Each ECMToCompare As ECM In MyBase.List
                        If ECMToCompare.PID = ECM.PID AndAlso ECMToCompare.CASystemId = ECM.CASystemId Then Return True
                    Next
                    Return False
                End Function
                ''' <summary>
                ''' Each ECM is cloned with newParentPMT as its parent. The copies go through
                ''' InnerList rather than Add, so the parent comes only from ECM.Clone.
                ''' </summary>
                Public Function Clone(ByVal newParentPMT As PMT) As PMT.ECMCollection
                    Dim nECMs As New ECMCollection(newParentPMT)
                    For Each ECM As ECM In InnerList
                        nECMs.InnerList.Add(ECM.Clone(newParentPMT))
                    Next
                    Clone = nECMs
                End Function
                Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
                End Function
            End Class
            ''' <summary>
            ''' CASystemId can be set only through the constructor, so an ECM's system id stays
            ''' fixed for its lifetime.
            ''' </summary>
            <Serializable()>
            Public Class ECM
                Implements ICloneable

                Private _PID As UInt16
                Private _CASystemId As UInt16
                Private _Tag As PMT.DefinitonTag
                Private _Rate As UInteger
                Friend _ParentPMT As PMT

                Public Property PID() As UInt16
                    Get
                        Return _PID
                    End Get
                    Set(ByVal Value As UInt16)
                        _PID = Value
                    End Set
                End Property
                Public ReadOnly Property CASystemId() As UInt16
                    Get
                        Return _CASystemId
                    End Get
                End Property
                Public Property Tag() As PMT.DefinitonTag
                    Get
                        Return _Tag
                    End Get
                    Set(ByVal Value As PMT.DefinitonTag)
                        _Tag = Value
                    End Set
                End Property
                Public Property Rate() As UInteger
                    Get
                        Return _Rate
                    End Get
                    Set(ByVal value As UInteger)
                        _Rate = value
                    End Set
                End Property
                Public ReadOnly Property ParentPMT() As PMT
                    Get
                        Return _ParentPMT
                    End Get
                End Property

                Public Sub New(ByVal PID As UInt16, ByVal CASystemId As UInt16)
                    _PID = PID
                    _CASystemId = CASystemId
                End Sub
                ''' <summary>
                ''' Builds the copy through the constructor rather than MemberwiseClone, then
                ''' carries over Rate and copies the Tag through Cloning.Clone. CType throws
                ''' InvalidCastException when newParent is not a PMT; Nothing gives a copy with no
                ''' parent.
                ''' </summary>
                Public Function Clone(ByVal newParent As Object) As PMT.ECM
                    Dim nECM As New PMT.ECM(_PID, _CASystemId)
                    nECM._ParentPMT = CType(newParent, PMT)
                    nECM._Rate = _Rate
                    Dim tmpTag As Object
                    If _Tag IsNot Nothing Then Cloning.Clone(_Tag, tmpTag) : nECM._Tag = tmpTag
                    Clone = nECM
                End Function
                Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
                End Function
            End Class

            ''' <summary>
            ''' Plain serializable record with public fields; numeric fields start at 0 and strings
            ''' at Nothing.
            ''' </summary>
            <Serializable()> _
            Public Class PmtTag
                Public From As String
                Public OriginalProgramNumber As UInt16
                Public ServiceName As String = Nothing
                Public OriginalServiceName As String = Nothing
                Public ProviderName As String = Nothing
                Public LCN As UInt16 = 0
                Public SourceId As UInt16 = 0
                Public MajorChannelNumber As UInt16 = 0
                Public MinorChannelNumber As UInt16 = 0
            End Class

            ''' <summary>
            ''' The Tag type of ProgramDefinition, ProgramClockReference and ECM. The Clone methods
            ''' of those classes pass it to Cloning.Clone so each copy gets its own instance.
            ''' </summary>
            <Serializable>
            Public Class DefinitonTag
                Public From As String
                Public SourcePID As UInt16
            End Class

        End Class

    End Class
#End Region

    Partial Public Class DVBTables

        ''' <summary>
        ''' Rebuilds EIT sections from transport packets into a list, one EventInformationSection
        ''' per section start, and turns them back into packets. Continuation packets always go to
        ''' the most recently started section.
        ''' </summary>
        <Serializable> _
        Public Class EIT
            ''' <summary>
            ''' Holds the continuity counter of the last accepted packet and starts at 0.
            ''' Continuation packets are checked against it to catch gaps.
            ''' </summary>
            Private LastProcessedContinuityCounter As Byte
            Public ReadOnly Property Sections() As EventInformationSectionCollection
                Get
                    Return _Sections
                End Get
            End Property
            Private _Sections As New EventInformationSectionCollection
            Private _Rate As UInteger
            Public Property Rate() As UInteger
                Get
                    Return _Rate
                End Get
                Set(ByVal value As UInteger)
                    _Rate = value
                End Set
            End Property
            Public Sub AddTablePart(ByVal packet As Packet, Optional ByVal CheckContinuityCounter As Boolean = True)
                ' The low four bits of header byte 3 hold the 4-bit continuity counter.
                Dim Continuity As Byte = packet(3) And &HF 'get the Continuity Counter
                If Packet.IsFirstPacketOfSection(packet) Then 'each section, present, following or schedule, is one EventInformationSection
                    ' A packet that is not currently applicable is dropped before a section is
                    ' created, and the counter is not updated.
                    If Not Packet.IsCurrentlyApplicable(packet) Then Exit Sub
                    _Sections.AddSection.AddTablePart(packet, CheckContinuityCounter)
                ElseIf _Sections.Count > 0 Then
                    ' Byte arithmetic makes 15 + 1 = 16, which no 4-bit counter equals, so the
                    ' 15-to-0 wrap is tested separately. Last 15 then 0 is accepted; last 7 then 9
                    ' is dropped.
                    If CheckContinuityCounter AndAlso Not (Continuity = LastProcessedContinuityCounter + 1 Or (Continuity = 0 And LastProcessedContinuityCounter = 15)) Then Exit Sub
                    _Sections(_Sections.Count - 1).AddTablePart(packet, CheckContinuityCounter)
                Else
                    ' A continuation packet that arrives before any section start has no section
                    ' to join and is dropped.
                    Exit Sub
                End If

                ' Only accepted packets reach this line. After a gap, every later continuation
                ' packet keeps mismatching until the next section start.
                LastProcessedContinuityCounter = Continuity
            End Sub
            ''' <summary>
            ''' Concatenates each section's packets in list order, passing IncrementVersion through
            ''' to each section.
            ''' </summary>
            Public Function GetPackets(IncrementVersion As Boolean) As Collections.PacketCollection
                Dim tmp As New Collections.PacketCollection
                For Each section As EventInformationSection In _Sections
                    tmp.AddRange(section.GetPackets(IncrementVersion))
                Next
                ' Every section goes on PID 0x12, so the counters run on across them.
                tmp.RunOnContinuityCounters(TablePID.EIT)
                Return tmp
            End Function
        End Class
        ''' <summary>
        ''' Keeps sections in arrival order. EIT reads the last one to append continuation packets.
        ''' </summary>
        <Serializable()> _
        Public Class EventInformationSectionCollection
            Inherits CollectionBase
            Default Public ReadOnly Property Item(ByVal index As Integer) As EventInformationSection
                Get
                    Return MyBase.InnerList(index)
                End Get
            End Property
            ''' <summary>
            ''' Shadows CollectionBase.Count and returns the same value.
            ''' </summary>
            Public Shadows ReadOnly Property Count() As Integer
                Get
                    Return MyBase.Count
                End Get
            End Property
            ''' <summary>
            ''' Creates an empty section, appends it and returns it, so the caller can feed it the
            ''' first packet straight away.
            ''' </summary>
            Public Function AddSection() As EventInformationSection
                Dim section As New EventInformationSection
                MyBase.InnerList.Add(section)
                Return section
            End Function
        End Class
        <Serializable()> _
        Partial Public Class EventInformationSection
            Implements ICloneable
            ''' <summary>
            ''' Header fields parsed from the first packet of the section; the section length sets
            ''' the reassembly size.
            ''' </summary>
            Private lTableId As Byte
            Private lSectionLength As UInt16
            Private lServiceId As UInt16
            Private lVersionNumber As Byte
            Private lTransportStreamId As UInt16
            Private lOriginalNetworkId As UInt16
            Private lSegmentLastSectionNumber As Byte
            Private lLastTableId As Byte
            Private lProgramEvents As New EventInformationSection.ProgramEventCollection
            Private lTag As Object

            ''' <summary>
            ''' BytesTable holds the whole section from table_id through the CRC, lSectionLength + 3
            ''' bytes. BeginWriteFrom and InsertedBytes advance together as the write offset and the
            ''' count of bytes stored.
            ''' </summary>
            Private BytesTable() As Byte
            ''' <summary>
            ''' Starts at -1 and is then set from each stored packet. A section's first packet is
            ''' stored without the continuity check.
            ''' </summary>
            Private LastProcessedContinuityCounter As SByte = -1
            Private BeginWriteFrom As UInt16
            Private InsertedBytes As UInt16
            ''' <summary>
            ''' Set only after the reassembled section passes its CRC check.
            ''' </summary>
            Friend lIsCompleted As Boolean

            Public Property ServiceId() As UShort
                Get
                    Return lServiceId
                End Get
                Set(ByVal Value As UShort)
                    lServiceId = Value
                End Set
            End Property
            Public ReadOnly Property VersionNumber() As Byte
                Get
                    Return lVersionNumber
                End Get
            End Property
            Public Property TransportStreamId() As UInt16
                Get
                    Return lTransportStreamId
                End Get
                Set(ByVal value As UInt16)
                    lTransportStreamId = value
                End Set
            End Property
            Public Property OriginalNetworkId() As UInt16
                Get
                    Return lOriginalNetworkId
                End Get
                Set(ByVal value As UInt16)
                    lOriginalNetworkId = value
                End Set
            End Property
            Public ReadOnly Property ProgramEvents() As EventInformationSection.ProgramEventCollection
                Get
                    Return lProgramEvents
                End Get
            End Property
            Public Property Tag() As Object
                Get
                    Return lTag
                End Get
                Set(ByVal value As Object)
                    lTag = value
                End Set
            End Property
            ''' <summary>
            ''' Appends one packet's share of the section to BytesTable. Once all lSectionLength + 3
            ''' bytes are present and the CRC matches, it parses the event loop into lProgramEvents.
            ''' </summary>
            Public Sub AddTablePart(ByVal packet As Packet, Optional ByVal CheckContinuityCounter As Boolean = True)
                Dim bytes() As Byte = packet.GetBytes
                Dim Continuity As Byte = bytes(3) And &HF 'get the Continuity Counter
                If Packet.IsFirstPacketOfSection(packet) Then 'if is first packet of the section

                    ' The section is read at fixed offset 5, after the 4-byte header and a pointer
                    ' byte. This matches a pointer_field of 0 and no adaptation field.
                    lTableId = bytes(5)
                    ' section_length is the low 12 bits of bytes 6 and 7; And 4095 drops the flag
                    ' bits above it.
                    lSectionLength = MyMath.FormatUInt16(bytes(6), bytes(7)) And 4095
                    lServiceId = MyMath.FormatUInt16(bytes(8), bytes(9))
                    lTransportStreamId = MyMath.FormatUInt16(bytes(13), bytes(14))
                    lOriginalNetworkId = MyMath.FormatUInt16(bytes(15), bytes(16))

                    ' Resizing to 0 first discards any earlier content, so the buffer is exactly
                    ' section length + 3 bytes and zero-filled.
                    Array.Resize(BytesTable, 0)
                    InsertedBytes = 0
                    BeginWriteFrom = 0

                    Array.Resize(BytesTable, BytesTable.Length + (lSectionLength + 3))
                    ' The 5 bytes before the section plus lSectionLength + 3 decide whether the
                    ' section spills past 188 bytes. If it does, the first packet gives 183 bytes:
                    ' section_length 300 (303 bytes) stores 183 here and 120 from the next packet.
                    ' Section_length 100 (103 bytes) fits whole.
                    If lSectionLength + 8 > 188 Then
                        Array.Copy(bytes, 5, BytesTable, BeginWriteFrom, 183)
                        InsertedBytes = 183
                        BeginWriteFrom = 183
                    Else
                        Array.Copy(bytes, 5, BytesTable, BeginWriteFrom, lSectionLength + 3)
                        InsertedBytes = lSectionLength + 3
                        BeginWriteFrom = lSectionLength + 3
                    End If

                Else
                    ' Uses the same continuity rule as EIT.AddTablePart. A dropped packet leaves
                    ' the buffer and counters as they were.
                    If CheckContinuityCounter AndAlso Not (Continuity = LastProcessedContinuityCounter + 1 Or (Continuity = 0 And LastProcessedContinuityCounter = 15)) Then Exit Sub
                    ' A full 184-byte payload is copied while at least that much remains,
                    ' otherwise exactly the remainder, so stuffing bytes after the section are
                    ' never stored. Section_length 500 (503 bytes) fills as 183, then 184 (367),
                    ' then 136 (503).
                    If lSectionLength + 3 - InsertedBytes >= 184 Then
                        Array.Copy(bytes, 4, BytesTable, BeginWriteFrom, 184)
                        InsertedBytes += 184
                        BeginWriteFrom += 184
                    Else
                        Array.Copy(bytes, 4, BytesTable, BeginWriteFrom, lSectionLength + 3 - InsertedBytes)
                        InsertedBytes += (lSectionLength + 3 - InsertedBytes)
                        BeginWriteFrom = lSectionLength + 3
                    End If

                End If
                LastProcessedContinuityCounter = Continuity

                'check if completed
                If InsertedBytes = lSectionLength + 3 Then
                    ' The last four bytes of the section are the CRC; the checksum is computed
                    ' over everything before them.
                    Dim crcBytes(3) As Byte
                    Array.ConstrainedCopy(BytesTable, lSectionLength + 3 - 4, crcBytes, 0, 4)
                    ' Reversed so their order matches the byte array returned by
                    ' PacketCollection.GetCRC32.
                    Array.Reverse(crcBytes)
                    Dim bytesTableWithoutCRC32(lSectionLength + 3 - 4 - 1) As Byte
                    Array.ConstrainedCopy(BytesTable, 0, bytesTableWithoutCRC32, 0, lSectionLength + 3 - 4)
                    Dim calculatedCrc32 As Byte() = Collections.PacketCollection.GetCRC32(bytesTableWithoutCRC32)

                    ' Any mismatched byte returns at once: lIsCompleted stays False and no events
                    ' are parsed.
                    For i As Integer = 0 To 3 Step 1
                        If Not calculatedCrc32(i) = crcBytes(i) Then Return
                    Next
                    lIsCompleted = True

                    'collect information

                    Dim xI As Integer = 14
                    ' The event loop starts at offset 14, after the 14 header bytes from table_id
                    ' through last_table_id. Each event header is 12 bytes (id 2, start 5,
                    ' duration 3, status and length 2) and must end before the 4 CRC bytes.
                    While xI + 12 <= BytesTable.Length - 4
                        Dim ProgEvent As New EventInformationSection.ProgramEvent
                        ProgEvent.EventId = MyMath.FormatUInt16(BytesTable(xI), BytesTable(xI + 1))
                        xI += 2

                        ' The start date is a 16-bit day count, turned into year, month and day by
                        ' the floor-based formula below.
                        Dim Days As UInt16 = MyMath.FormatUInt16(BytesTable(xI), BytesTable(xI + 1))
                        xI += 2
                        ' Int floors each quotient, so fractional days and months are truncated
                        ' before the next step uses them.
                        Dim Yx As Integer = Int((Days - 15078.2) / 365.25)
                        Dim Mx As Integer = Int((Days - 14956.1 - Int(Yx * 365.25)) / 30.6001)
                        Dim D As Integer = Days - 14956 - Int(Yx * 365.25) - Int(Mx * 30.6001)
                        Dim K As Integer = 0
                        ' Mx of 14 or 15 means January or February of the following year. Mx 14
                        ' gives month 1 and year + 1, Mx 15 gives month 2, and Mx 10 gives month 9
                        ' with K = 0.
                        If Mx = 14 Or Mx = 15 Then K = 1
                        Dim Month As Integer = Mx - 1 - K * 12
                        Dim Year As Integer = 1900 + Yx + K
                        ' Times are BCD. Hex turns a byte into its hex digits, which implicitly
                        ' convert to Integer: &H15 gives "15", that is 15, not 21. A byte with a
                        ' non-decimal digit, such as &HFF, gives a string that cannot convert and
                        ' throws.
                        Dim Hour As Integer = Hex(BytesTable(xI))
                        Dim Minutes As Integer = Hex(BytesTable(xI + 1))
                        Dim Seconds As Integer = Hex(BytesTable(xI + 2))
                        xI += 3
                        ' DateTime throws ArgumentOutOfRangeException when a decoded field is out
                        ' of range, such as hour 25.
                        ProgEvent.StartTime = New DateTime(Year, Month, D, Hour, Minutes, Seconds)

                        Hour = Hex(BytesTable(xI))
                        Minutes = Hex(BytesTable(xI + 1))
                        Seconds = Hex(BytesTable(xI + 2))
                        ' The duration is three BCD bytes for hours, minutes and seconds, decoded
                        ' the same way as the start time.
                        ProgEvent.Duration = New TimeSpan(Hour, Minutes, Seconds)
                        xI += 3

                        ' Running status is the top three bits, free_CA_mode bit 4, and the loop
                        ' length the low 12 bits of the same two bytes. For &H90 &H25 this gives
                        ' status 4, FreeCAmode True and length 37.
                        ProgEvent.RunningStatus = (BytesTable(xI) And &HE0) >> 5
                        ProgEvent.FreeCAmode = ((BytesTable(xI) And &H10) >> 4) <> 0
                        Dim DescriptorsLength As UInt16 = MyMath.FormatUInt16(BytesTable(xI), BytesTable(xI + 1)) And 4095
                        xI += 2

                        If DescriptorsLength > 0 Then
                            Dim Descrtmp() As Byte = Array.CreateInstance(GetType(Byte), 0)
                            Dim LastByte As UInt16 = xI + DescriptorsLength
                            ' LastByte is where this event's descriptor loop ends. The parsing
                            ' bound is clamped so descriptors never read into the CRC.
                            Dim EndOfDescriptors As Integer = Math.Min(LastByte, BytesTable.Length - 4)
                            ' Each descriptor is a tag byte, a length byte and that many payload
                            ' bytes. The loop stops when the header or the body would pass the
                            ' bound.
                            Do While xI + 2 <= EndOfDescriptors AndAlso xI + 2 + BytesTable(xI + 1) <= EndOfDescriptors
                                Array.Resize(Descrtmp, BytesTable(xI + 1))
                                Array.Copy(BytesTable, xI + 2, Descrtmp, 0, BytesTable(xI + 1))
                                ' A Nothing result from ReturnNewDescriptor is skipped, so
                                ' unrecognised tags are left out of the event's descriptors.
                                Dim tmpDesc As Object = Descriptors.Descriptor.ReturnNewDescriptor(BytesTable(xI), Descrtmp)
                                If tmpDesc IsNot Nothing Then ProgEvent.Descriptors.Add(tmpDesc)
                                xI += BytesTable(xI + 1) + 2
                            Loop
                            ' Jumping to LastByte keeps the next event aligned even when a
                            ' truncated descriptor ended the loop early.
                            xI = LastByte
                        End If
                        ' Each completed section appends its events; nothing here clears
                        ' lProgramEvents.
                        lProgramEvents.Add(ProgEvent)
                    End While
                End If

            End Sub

        End Class

    End Class

End Class
