' Models the ATSC Master Guide Table and the multiple string structure text container, with typed
' collections for each, and converts MGT transport packets to objects and back. MGT.AddTablePart
' gathers a section's bytes from successive packets into SectionStream and checks continuity
' counters. Once the declared length is reached, it verifies the CRC and parses table entries and
' descriptors into MGTTables and Descriptors. GetPackets goes the other way: it serialises the
' current fields into section bytes and passes them to PacketCollection.BuildSection. Clone
' throughout starts from a shallow MemberwiseClone or an empty collection, then swaps nested
' collections for element-by-element clones.
Option Strict On

Partial Public Class DTVStream
    Partial Public Class ATSCTables

        Partial Public Class MultipleStringStructure
            Implements ICloneable

            ''' <summary>
            ''' A multiple string structure is a list of MSSString entries, each a language code
            ''' with its segments. The list is created with the instance and replaced only on the
            ''' clone, so callers edit it in place through Strings.
            ''' </summary>
            Private _Strings As New MSSStringCollection
            Public ReadOnly Property Strings() As MSSStringCollection
                Get
                    Return _Strings
                End Get
            End Property
            ''' <summary>
            ''' The typed Clone routes through the ICloneable implementation, so both entry points
            ''' return the same copy; the collection and table classes below follow the same
            ''' pattern.
            ''' </summary>
            Public Shadows Function Clone() As MultipleStringStructure
                Return DirectCast(DirectCast(Me, ICloneable).Clone, MultipleStringStructure)
            End Function
            Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
                ' MemberwiseClone copies field references, so _Strings is swapped for a cloned
                ' list next; without that step the copy and the original would share one string
                ' list.
                Dim Copy As MultipleStringStructure = DirectCast(MyBase.MemberwiseClone, MultipleStringStructure)
                Copy._Strings = Me._Strings.Clone()

                Return Copy
            End Function

            ''' <summary>
            ''' One language variant of the text: a three-character language code plus the ordered
            ''' segments that make up the string.
            ''' </summary>
            Public Class MSSString
                Implements ICloneable

                ''' <summary>
                ''' Declared with upper bound 2, giving three characters. The setter stores whatever
                ''' array it receives without checking its length, and a clone shares this same
                ''' array with its source because MemberwiseClone copies the reference.
                ''' </summary>
                Private _ISO639LanguageCode(2) As Char
                Public Property ISO639LanguageCode() As Char()
                    Get
                        Return _ISO639LanguageCode
                    End Get
                    Set(ByVal value As Char())
                        _ISO639LanguageCode = value
                    End Set
                End Property

                Private _Segments As New MSSStringSegmentCollection
                Public ReadOnly Property Segments() As MSSStringSegmentCollection
                    Get
                        Return _Segments
                    End Get
                End Property

                Public Shadows Function Clone() As MSSString
                    Return DirectCast(DirectCast(Me, ICloneable).Clone, MSSString)
                End Function
                Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
                    Dim Copy As MSSString = DirectCast(MyBase.MemberwiseClone, MSSString)
                    Copy._Segments = Me._Segments.Clone()

                    Return Copy
                End Function

                ''' <summary>
                ''' One piece of a string: a compression method, a mode byte and the raw bytes, kept
                ''' exactly as given, since no decoding happens in this class.
                ''' </summary>
                Public Class MSSStringSegment
                    Implements ICloneable

                    ''' <summary>
                    ''' Byte-backed, so each value maps to a single byte. 0, 1 and 2 are the only
                    ''' named values, but the field can still hold any other byte.
                    ''' </summary>
                    Public Enum CompressionMethod As Byte
                        NoCompression = 0
                        HuffmanType1 = 1
                        HuffmanType2 = 2
                    End Enum
                    Private _CompressionType As CompressionMethod
                    Public Property CompressionType() As CompressionMethod
                        Get
                            Return _CompressionType
                        End Get
                        Set(ByVal value As CompressionMethod)
                            _CompressionType = value
                        End Set
                    End Property
                    Private _Mode As Byte
                    Public Property Mode() As Byte
                        Get
                            Return _Mode
                        End Get
                        Set(ByVal value As Byte)
                            _Mode = value
                        End Set
                    End Property
                    Private _CompressedStringBytes As New List(Of Byte)
                    Public ReadOnly Property CompressedStringBytes() As List(Of Byte)
                        Get
                            Return _CompressedStringBytes
                        End Get
                    End Property

                    Public Function Clone() As MSSStringSegment
                        Return DirectCast(DirectCast(Me, ICloneable).Clone, MSSStringSegment)
                    End Function
                    Private Function IClone() As Object Implements ICloneable.Clone
                        ' Only a shallow copy. The clone's CompressedStringBytes is the same List
                        ' instance as the original's, so bytes added through either one show up in
                        ' both.
                        Return DirectCast(MyBase.MemberwiseClone, MSSStringSegment)
                    End Function
                End Class
                ''' <summary>
                ''' A typed wrapper over CollectionBase's InnerList. A Nothing passed to Add is
                ''' accepted by the list but makes Clone throw when it calls Item.Clone on it.
                ''' </summary>
                Public Class MSSStringSegmentCollection
                    Inherits CollectionBase
                    Implements ICloneable

                    ''' <summary>
                    ''' An index outside 0 to Count - 1 throws ArgumentOutOfRangeException from the
                    ''' underlying ArrayList.
                    ''' </summary>
                    Default Public ReadOnly Property Item(ByVal index As Integer) As MSSStringSegment
                        Get
                            Return DirectCast(InnerList(index), MSSStringSegment)
                        End Get
                    End Property
                    Public ReadOnly Property Count() As Integer
                        Get
                            Return InnerList.Count
                        End Get
                    End Property
                    Public Sub Add(ByVal Item As MSSStringSegment)
                        InnerList.Add(Item)
                    End Sub
                    Public Sub Remove(ByVal Item As MSSStringSegment)
                        InnerList.Remove(Item)
                    End Sub
                    Public Sub RemoveAt(ByVal index As Integer)
                        InnerList.RemoveAt(index)
                    End Sub
                    Public Shadows Function Clone() As MSSStringSegmentCollection
                        Return DirectCast(DirectCast(Me, ICloneable).Clone, MSSStringSegmentCollection)
                    End Function
                    ''' <summary>
                    ''' Builds a fresh collection and fills its InnerList directly with per-item
                    ''' clones, so the copy shares no segment objects with the source.
                    ''' </summary>
                    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
                        Dim Copy As New MSSStringSegmentCollection
                        For Each Item As MSSStringSegment In InnerList
                            Copy.InnerList.Add(Item.Clone)
                        Next

                        Return Copy
                    End Function
                End Class
            End Class

            ''' <summary>
            ''' The list of language variants inside one multiple string structure, using the same
            ''' typed wrapper pattern as the segment collection.
            ''' </summary>
            Public Class MSSStringCollection
                Inherits CollectionBase
                Implements ICloneable

                Default Public ReadOnly Property Item(ByVal index As Integer) As MSSString
                    Get
                        Return DirectCast(InnerList(index), MSSString)
                    End Get
                End Property
                Public ReadOnly Property Count() As Integer
                    Get
                        Return InnerList.Count
                    End Get
                End Property
                Public Sub Add(ByVal Item As MSSString)
                    InnerList.Add(Item)
                End Sub
                Public Sub Remove(ByVal Item As MSSString)
                    InnerList.Remove(Item)
                End Sub
                Public Sub RemoveAt(ByVal index As Integer)
                    InnerList.RemoveAt(index)
                End Sub
                Public Shadows Function Clone() As MSSStringCollection
                    Return DirectCast(DirectCast(Me, ICloneable).Clone, MSSStringCollection)
                End Function
                ''' <summary>
                ''' Each MSSString clone in turn clones its segments, so the copy is independent
                ''' down to segment objects, apart from the language code arrays and byte lists
                ''' described on those types.
                ''' </summary>
                Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
                    Dim Copy As New MSSStringCollection
                    For Each Item As MSSString In InnerList
                        Copy.InnerList.Add(Item.Clone)
                    Next

                    Return Copy
                End Function
            End Class

        End Class

        ''' <summary>
        ''' The same wrapper pattern one level up, holding whole multiple string structures; its
        ''' Clone copies each structure with its strings and segments.
        ''' </summary>
        Public Class MultipleStringStructureCollection
            Inherits CollectionBase
            Implements ICloneable

            Default Public ReadOnly Property Item(ByVal index As Integer) As MultipleStringStructure
                Get
                    Return DirectCast(InnerList(index), MultipleStringStructure)
                End Get
            End Property
            Public ReadOnly Property Count() As Integer
                Get
                    Return InnerList.Count
                End Get
            End Property
            Public Sub Add(ByVal Item As MultipleStringStructure)
                InnerList.Add(Item)
            End Sub
            Public Sub Remove(ByVal Item As MultipleStringStructure)
                InnerList.Remove(Item)
            End Sub
            Public Sub RemoveAt(ByVal index As Integer)
                InnerList.RemoveAt(index)
            End Sub
            Public Shadows Function Clone() As MultipleStringStructureCollection
                Return DirectCast(DirectCast(Me, ICloneable).Clone, MultipleStringStructureCollection)
            End Function
            Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
                Dim Copy As New MultipleStringStructureCollection
                For Each Item As MultipleStringStructure In InnerList
                    Copy.InnerList.Add(Item.Clone)
                Next

                Return Copy
            End Function
        End Class

        ''' <summary>
        ''' Holds one MGT section's decoded content, namely the header version fields, the
        ''' table-type entries and the section-level descriptors, together with the reassembly state
        ''' used while packets arrive.
        ''' </summary>
        Public Class MGT
            Implements ICloneable

            ''' <summary>
            ''' Collects the section from its table_id byte onward; it is complete when its length
            ''' equals SectionLength + 3.
            ''' </summary>
            Private SectionStream As Byte()
            ''' <summary>
            ''' The 12-bit section_length from the header, counting the bytes that follow the length
            ''' field, CRC included.
            ''' </summary>
            Friend SectionLength As UInt16
            ''' <summary>
            ''' A 5-bit version from 0 to 31, read from the header by AddTablePart and stepped by
            ''' GetPackets on request.
            ''' </summary>
            Friend _VersionNumber As Byte
            Private _ProtocolVersion As Byte
            ''' <summary>
            ''' Starts at -1, outside the 0 to 15 range of a continuity counter, and then holds the
            ''' counter of the last packet accepted.
            ''' </summary>
            Private LastProcessedContinuityCounter As SByte = -1

            ''' <summary>
            ''' Declared WithEvents so the TableAdded handler at the end of this class runs on each
            ''' Add.
            ''' </summary>
            Private WithEvents _MGTTables As New MGTTableCollection
            ''' <summary>
            ''' One entry of the table-type loop: 11 fixed bytes followed by this entry's own
            ''' descriptors.
            ''' </summary>
            Public Class MGTTable
                Implements ICloneable

                Private _TableType As UInt16
                Public Property TableType() As UInt16
                    Get
                        Return _TableType
                    End Get
                    Set(ByVal value As UInt16)
                        _TableType = value
                    End Set
                End Property
                Private _TableTypePID As UInt16
                Public Property TableTypePID() As UInt16
                    Get
                        Return _TableTypePID
                    End Get
                    Set(ByVal value As UInt16)
                        _TableTypePID = value
                    End Set
                End Property
                Private _TableTypeVersionNumber As Byte
                Public Property TableTypeVersionNumber() As Byte
                    Get
                        Return _TableTypeVersionNumber
                    End Get
                    Set(ByVal value As Byte)
                        _TableTypeVersionNumber = value
                    End Set
                End Property
                Private _NumberBytes As UInt32
                Public Property NumberBytes() As UInt32
                    Get
                        Return _NumberBytes
                    End Get
                    Set(ByVal value As UInt32)
                        _NumberBytes = value
                    End Set
                End Property
                ''' <summary>
                ''' Derived rather than stored. Each descriptor counts its two header bytes plus
                ''' DescriptorLength, so descriptors of lengths 3 and 5 give 5 + 7 = 12. GetPackets
                ''' relies on this total to size the array it fills.
                ''' </summary>
                Public ReadOnly Property TableTypeDescriptorsLength() As UInt16
                    Get
                        Dim Result As UInt16
                        For Each Descriptor As Descriptors.Descriptor In _Descriptors
                            Result += CType((2 + Descriptor.DescriptorLength), UInt16)
                        Next

                        Return Result
                    End Get
                End Property
                Private _Descriptors As New DTVStream.Collections.DescriptorCollection
                Public ReadOnly Property Descriptors() As DTVStream.Collections.DescriptorCollection
                    Get
                        Return _Descriptors
                    End Get
                End Property
                Private _Rate As UInt32
                Public Property Rate() As UInt32
                    Get
                        Return _Rate
                    End Get
                    Set(ByVal value As UInt32)
                        _Rate = value
                    End Set
                End Property

                Public Shadows Function Clone() As MGTTable
                    Return DirectCast(DirectCast(Me, ICloneable).Clone, MGTTable)
                End Function
                ''' <summary>
                ''' A shallow copy plus a cloned descriptor collection; the numeric fields are value
                ''' types, so they copy by value.
                ''' </summary>
                Private Function IClone() As Object Implements ICloneable.Clone
                    Dim Copy As MGTTable = DirectCast(MyBase.MemberwiseClone, MGTTable)
                    Copy._Descriptors = Me._Descriptors.Clone()

                    Return Copy
                End Function
            End Class
            ''' <summary>
            ''' The ordered entries of an MGT. It raises TableAdded so the owning MGT can react to
            ''' additions.
            ''' </summary>
            Public Class MGTTableCollection
                Inherits CollectionBase
                Implements ICloneable

                Default Public ReadOnly Property Item(ByVal index As Integer) As MGTTable
                    Get
                        Return DirectCast(InnerList(index), MGTTable)
                    End Get
                End Property
                Public ReadOnly Property Count() As Integer
                    Get
                        Return InnerList.Count
                    End Get
                End Property
                ''' <summary>
                ''' Add is the only member that raises TableAdded. Remove, RemoveAt and Clear do
                ''' not, and Clone writes to InnerList directly, so it raises nothing either.
                ''' </summary>
                Public Sub Add(ByVal Table As MGTTable)
                    InnerList.Add(Table)
                    RaiseEvent TableAdded()
                End Sub
                Public Sub Remove(ByVal Table As MGTTable)
                    InnerList.Remove(Table)
                End Sub
                Public Sub RemoveAt(ByVal index As Integer)
                    InnerList.RemoveAt(index)
                End Sub
                ''' <summary>
                ''' Returns a new collection of the matching entries, which are the same MGTTable
                ''' objects, not copies; it is empty when none match. Its Add calls raise TableAdded
                ''' on that new collection, not on this one.
                ''' </summary>
                Public Function GetByPID(ByVal PID As UInt16) As MGTTableCollection
                    Dim Tables As New MGTTableCollection
                    For Each Table As MGTTable In InnerList
                        If Table.TableTypePID = PID Then Tables.Add(Table)
                    Next

                    Return Tables
                End Function
                ''' <summary>
                ''' The first match in list order wins. It returns Nothing when no entry has that
                ''' type, so callers must check the result before using it.
                ''' </summary>
                Public Function GetByTableType(ByVal TableType As UInt16) As MGTTable
                    For Each Table As MGTTable In InnerList

                        If Table.TableType = TableType Then Return Table

                    Next

                    Return Nothing
                End Function
                Public Shadows Function Clone() As MGTTableCollection
                    Return DirectCast(DirectCast(Me, ICloneable).Clone, MGTTableCollection)
                End Function
                Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
                    Dim Copy As New MGTTableCollection
                    For Each Item As MGTTable In InnerList
                        Copy.InnerList.Add(Item.Clone)
                    Next

                    Return Copy
                End Function
                ''' <summary>
                ''' Friend, so only code in this assembly can handle it; MGT uses it to mark itself
                ''' completed.
                ''' </summary>
                Friend Event TableAdded()
            End Class

            Public ReadOnly Property VersionNumber() As Byte
                Get
                    Return _VersionNumber
                End Get
            End Property
            ''' <summary>
            ''' Only Version 0 exists.
            ''' </summary>
            Public ReadOnly Property ProtocolVersion() As Byte
                Get
                    Return _ProtocolVersion
                End Get
            End Property
            ''' <summary>
            ''' Counts the entries currently in MGTTables instead of keeping the header value, so it
            ''' follows any edits. CType throws OverflowException if the count passes 65535.
            ''' </summary>
            Public ReadOnly Property TablesDefined() As UInt16
                Get
                    Return CType(_MGTTables.Count, UInt16)
                End Get
            End Property
            Public ReadOnly Property MGTTables() As MGTTableCollection
                Get
                    Return _MGTTables
                End Get
            End Property
            ''' <summary>
            ''' Computed from _Descriptors with the same two-plus-length rule as each entry's
            ''' descriptor length.
            ''' </summary>
            Public ReadOnly Property DescriptorsLength() As UInt16
                Get
                    Dim Result As UInt16
                    For Each Descriptor As Descriptors.Descriptor In _Descriptors
                        Result += CType((2 + Descriptor.DescriptorLength), UInt16)
                    Next

                    Return Result
                End Get
            End Property
            Private _Descriptors As New DTVStream.Collections.DescriptorCollection
            Public ReadOnly Property Descriptors() As DTVStream.Collections.DescriptorCollection
                Get
                    Return _Descriptors
                End Get
            End Property
            ''' <summary>
            ''' Set when a section passes its CRC check and by the TableAdded handler; nothing in
            ''' this class clears it.
            ''' </summary>
            Private _IsCompleted As Boolean
            Public ReadOnly Property IsCompleted() As Boolean
                Get
                    Return _IsCompleted
                End Get
            End Property
            ''' <summary>
            ''' Feeds one transport packet of an MGT section. A first packet resets SectionStream
            ''' and reads the header, and later packets append payload until the section is whole,
            ''' at which point it is checked and parsed. A later packet is ignored if no first
            ''' packet has been seen, or, when CheckContinuityCounter is set, if its counter does
            ''' not follow the last one.
            ''' </summary>
            Public Sub AddTablePart(ByVal packet As DTVStream.Packet, Optional ByVal CheckContinuityCounter As Boolean = True)
                Dim PacketBytes As Byte() = packet.GetBytes
                ' The continuity counter is the low 4 bits of the fourth header byte.
                Dim ContinuityCounter As Byte = CType((PacketBytes(3) And &HF), Byte)

                ' The copy from offset 5 treats byte 4 as a pointer field and assumes the section
                ' begins straight after it. Section_length is the low 12 bits of packet bytes 6
                ' and 7, and the protocol version sits at packet byte 13, which is section byte 8.
                If DTVStream.Packet.IsFirstPacketOfTable(packet) Then
                    'this is the first packet containing table data for a new table

                    SectionLength = CType((MyMath.FormatUInt16(PacketBytes(6), PacketBytes(7)) And &HFFF), UInt16)
                    ' For example, a byte of 0xC7 masks to 0x06, which halves to version 3.
                    _VersionNumber = CType(((PacketBytes(10) And &H3E) / 2), Byte) '00111110 (mask for version number & '00001111 / 00000010 (excludes first bit)
                    _ProtocolVersion = PacketBytes(13)

                    ' The whole section is SectionLength + 3 bytes and 5 bytes precede it, so a
                    ' total beyond 188 spills into later packets and only 183 bytes fit here. For
                    ' example, SectionLength 400 gives 403 bytes: 183 land here, the next packet
                    ' adds 184 to reach 367, and the last adds the remaining 36.
                    If SectionLength + 8 > 188 Then
                        ' The bound is inclusive, so 182 gives 183 elements, matching the copy
                        ' length below.
                        ReDim Preserve SectionStream(182)
                        Array.Copy(PacketBytes, 5, SectionStream, 0, 183)
                    Else
                        ' The whole section fits, and bound SectionLength + 2 gives exactly
                        ' SectionLength + 3 elements.
                        ReDim Preserve SectionStream(SectionLength + 2)
                        Array.Copy(PacketBytes, 5, SectionStream, 0, (SectionLength + 3))
                    End If
                Else
                    'this is a following packet containing table data for an existing table
                    If SectionStream Is Nothing Then Exit Sub
                    ' LastProcessedContinuityCounter is also set by the first packet, so the chain
                    ' starts from that packet's counter. A repeated counter fails both tests and
                    ' is dropped.
                    If CheckContinuityCounter Then
                        Dim IncrementedContinuityCounter As Boolean = (ContinuityCounter = LastProcessedContinuityCounter + 1)
                        ' Counters are 4 bits wide, so 15 followed by 0 is the one wrap accepted.
                        Dim ExceptionForRollover As Boolean = (ContinuityCounter = 0 And LastProcessedContinuityCounter = 15)
                        If Not (IncrementedContinuityCounter Or ExceptionForRollover) Then Exit Sub
                    End If

                    ' The remaining byte count is SectionLength + 3 minus what is already stored.
                    ' A full 184-byte payload (bytes 4 to 187) is taken while at least that much
                    ' remains, otherwise only the remainder, so SectionStream never grows past the
                    ' section length.
                    If SectionLength + 3 - SectionStream.Length >= 184 Then
                        ReDim Preserve SectionStream(SectionStream.Length + 183)
                        Array.Copy(PacketBytes, 4, SectionStream, SectionStream.Length - 184, 184)
                    Else
                        Dim NewDataLength As Integer = SectionLength + 3 - SectionStream.Length
                        ReDim Preserve SectionStream(SectionStream.Length + (NewDataLength - 1))
                        Array.Copy(PacketBytes, 4, SectionStream, SectionStream.Length - NewDataLength, NewDataLength)
                    End If
                End If
                ' Reached only by accepted packets; the early exits above keep the previous
                ' counter.
                LastProcessedContinuityCounter = CType(ContinuityCounter, SByte)

                ' The section is complete when the stored length reaches SectionLength + 3, the
                ' bytes from table_id through the CRC.
                If SectionStream.Length = SectionLength + 3 Then
                    'table header (11 bytes), descriptors length (2 bytes) and CRC (4 bytes)
                    If SectionStream.Length < 17 Then Exit Sub

                    Dim CRC32 As Byte() = New Byte(3) {}
                    ' The last four bytes are the stored CRC. They are reversed before comparing,
                    ' so the check expects GetCRC32 to return its bytes in that reversed order.
                    Array.ConstrainedCopy(SectionStream, SectionLength + 3 - 4, CRC32, 0, 4)
                    Array.Reverse(CRC32)

                    ' CRCSource covers every byte before the CRC; bound (SectionLength + 3 - 4) -
                    ' 1 gives SectionLength - 1 elements.
                    Dim CRCSourceLength As Integer = ((SectionLength + 3) - 4) - 1
                    Dim CRCSource As Byte() = New Byte(CRCSourceLength) {}
                    Array.ConstrainedCopy(SectionStream, 0, CRCSource, 0, SectionLength + 3 - 4)
                    Dim ComputedCRC As Byte() = DTVStream.Collections.PacketCollection.GetCRC32(CRCSource)

                    ' A single mismatching byte leaves IsCompleted and the previously parsed
                    ' tables and descriptors untouched.
                    For iCRC As Integer = 0 To 3
                        If Not ComputedCRC(iCRC) = CRC32(iCRC) Then
                            'invalid CRC
                            Exit Sub
                        End If
                    Next

                    ' Set as soon as the CRC matches and before parsing, so it stays True even if
                    ' a bounds check below stops parsing partway.
                    _IsCompleted = True
                    ' A section received again replaces what an earlier one gave.
                    _MGTTables.Clear()
                    _Descriptors.Clear()

                    ' DataEnd is the index of the first CRC byte, and each bounds check below
                    ' stops parsing before reaching it.
                    Dim DataEnd As Integer = SectionStream.Length - 4
                    ' tables_defined sits at section bytes 9 and 10, and the entries begin at byte
                    ' 11, right after it.
                    Dim NumTablesDefined As UInt16 = MyMath.FormatUInt16(SectionStream(9), SectionStream(10))
                    Dim Position As Integer = 11
                    If Not NumTablesDefined = 0 Then
                        ' Entries are added until the collection holds NumTablesDefined tables.
                        While _MGTTables.Count < NumTablesDefined
                            ' Each entry needs 11 fixed bytes. A count larger than the data can
                            ' hold stops parsing and keeps the entries read so far.
                            If Position + 11 > DataEnd Then Exit Sub
                            Dim NewTable As New MGTTable

                            ' The entry layout is: type (2 bytes), PID in the low 13 bits of the
                            ' next 2, version in the low 5 bits of 1 byte, byte count (4), and
                            ' descriptor length in the low 12 bits of the last 2.
                            NewTable.TableType = MyMath.FormatUInt16(SectionStream(Position), SectionStream(Position + 1))
                            NewTable.TableTypePID = CType((MyMath.FormatUInt16(SectionStream(Position + 2), SectionStream(Position + 3)) And &H1FFF), UInt16)
                            NewTable.TableTypeVersionNumber = CType((SectionStream(Position + 4) And (&H1F)), Byte)
                            NewTable.NumberBytes = MyMath.FormatUInt32(SectionStream(Position + 5), SectionStream(Position + 6), SectionStream(Position + 7), SectionStream(Position + 8))
                            Dim TableTypeDescriptorsLength As UInt16 = CType((MyMath.FormatUInt16(SectionStream(Position + 9), SectionStream(Position + 10)) And &HFFF), UInt16)
                            Position += 11
                            ' A declared descriptor length that runs into the CRC ends parsing
                            ' before this entry is added.
                            If Position + TableTypeDescriptorsLength > DataEnd Then Exit Sub
                            If Not TableTypeDescriptorsLength = 0 Then
                                Dim DescriptorPosition As Integer = Position
                                ' Each descriptor is a tag byte, a length byte and that many
                                ' payload bytes, and both checks keep reads inside this entry's
                                ' area. For example, length 7 holding a tag with length 3 and then
                                ' a tag with length 0 yields two descriptors, ending at offset 7.
                                Do
                                    If DescriptorPosition + 2 > Position + TableTypeDescriptorsLength Then Exit Sub
                                    Dim Tag As Byte = SectionStream(DescriptorPosition)
                                    Dim TagLength As Byte = SectionStream(DescriptorPosition + 1)
                                    If DescriptorPosition + 2 + TagLength > Position + TableTypeDescriptorsLength Then Exit Sub
                                    Dim TagPayload As Byte() = New Byte(TagLength - 1) {}
                                    Array.Copy(SectionStream, (DescriptorPosition + 2), TagPayload, 0, TagLength)

                                    ' Building the descriptor is left to ReturnNewDescriptor. When
                                    ' it returns Nothing the bytes are not kept, so GetPackets
                                    ' will not write them back out.
                                    Dim NewDescriptor As Object = DTVStream.Descriptors.Descriptor.ReturnNewDescriptor(Tag, TagPayload)
                                    If Not NewDescriptor Is Nothing Then NewTable.Descriptors.Add(DirectCast(NewDescriptor, Descriptors.Descriptor))

                                    DescriptorPosition += (2 + TagLength)
                                Loop Until DescriptorPosition >= (TableTypeDescriptorsLength + Position)
                                Position += TableTypeDescriptorsLength
                            End If

                            ' Add raises TableAdded, which sets IsCompleted through the handler at
                            ' the end of this class.
                            _MGTTables.Add(NewTable)
                        End While
                    End If

                    ' After the loop, Position points at the section-level descriptors_length; a
                    ' section with no entries comes straight here from byte 11.
                    If Position + 2 > DataEnd Then Exit Sub
                    Dim DescriptorsLength As UInt16 = CType((MyMath.FormatUInt16(SectionStream(Position), SectionStream(Position + 1)) And &HFFF), UInt16)
                    Position += 2
                    If Position + DescriptorsLength > DataEnd Then Exit Sub
                    ' This is the same tag-length-payload walk as for the entries, bounded by
                    ' DescriptorsLength, with results going to the section's own collection.
                    If Not DescriptorsLength = 0 Then
                        Dim DescriptorPosition As Integer = Position
                        Do
                            If DescriptorPosition + 2 > Position + DescriptorsLength Then Exit Sub
                            Dim Tag As Byte = SectionStream(DescriptorPosition)
                            Dim TagLength As Byte = SectionStream(DescriptorPosition + 1)
                            If DescriptorPosition + 2 + TagLength > Position + DescriptorsLength Then Exit Sub
                            Dim TagPayload As Byte() = New Byte(TagLength - 1) {}
                            Array.Copy(SectionStream, (DescriptorPosition + 2), TagPayload, 0, TagLength)

                            Dim NewDescriptor As Object = DTVStream.Descriptors.Descriptor.ReturnNewDescriptor(Tag, TagPayload)
                            If Not NewDescriptor Is Nothing Then _Descriptors.Add(DirectCast(NewDescriptor, Descriptors.Descriptor))

                            DescriptorPosition += (2 + TagLength)
                        Loop Until DescriptorPosition >= (DescriptorsLength + Position)
                    End If
                End If
            End Sub
            ''' <summary>
            ''' Serialises the current fields and collections, not SectionStream, into a section
            ''' without its CRC, and hands it to BuildSection to be split into packets on the MGT
            ''' PID.
            ''' </summary>
            Public Function GetPackets(ByVal IncrementVersion As Boolean) As DTVStream.Collections.PacketCollection
                Dim NewPackets As New DTVStream.Collections.PacketCollection()

                ' The version is a 5-bit field, so incrementing wraps from 31 to 0. The new value
                ' stays in _VersionNumber for later calls.
                If IncrementVersion Then
                    If _VersionNumber = 31 Then
                        _VersionNumber = 0
                    Else
                        _VersionNumber += CType(1, Byte)
                    End If
                End If

                Dim SectionData As Byte()
                ' Bound 10 gives the 11 header bytes up to tables_defined. Bytes 3 and 4 stay 0,
                ' and bytes 1 and 2 are filled last, once the size is known.
                SectionData = New Byte(10) {}
                SectionData(0) = CByte(TableId.MGT) '0xC7
                ' 193 sets the top two bits and the lowest bit around the 5-bit version. For
                ' example, version 3 shifts to 6, and 6 Or 193 gives 199.
                SectionData(5) = (_VersionNumber << 1) Or CType(193, Byte) '11XXXXX1
                SectionData(6) = CByte(&H0) 'section number (0)
                SectionData(7) = CByte(&H0) 'last section number (0)
                SectionData(8) = _ProtocolVersion 'protocol version
                ' tables_defined comes from the same collection the loop below writes, so the
                ' count matches the entries emitted.
                SectionData(9) = MyMath.GetBytesFromUInt16(TablesDefined, True)
                SectionData(10) = MyMath.GetBytesFromUInt16(TablesDefined, False)

                'invariably the next bytes will be part of a 4 byte CRC, but that will be assigned in BuildSection()

                Dim RunningLength As Integer = SectionData.Length
                For Each Table As MGTTable In _MGTTables
                    'resize to add Table
                    ReDim Preserve SectionData(SectionData.Length + 11 + Table.TableTypeDescriptorsLength - 1)

                    ' The ReDim above grew the array by exactly 11 + TableTypeDescriptorsLength,
                    ' the fixed part plus the descriptors with their two-byte headers, so these
                    ' writes fill it to the end.
                    With Table
                        SectionData(RunningLength) = MyMath.GetBytesFromUInt16(.TableType, True)
                        SectionData(RunningLength + 1) = MyMath.GetBytesFromUInt16(.TableType, False)
                        ' Or with &HE0 sets the three reserved bits above the 13-bit PID; the
                        ' version byte below gets the same above its 5 bits.
                        SectionData(RunningLength + 2) = CType(MyMath.GetBytesFromUInt16(.TableTypePID, True) Or &HE0, Byte)
                        SectionData(RunningLength + 3) = MyMath.GetBytesFromUInt16(.TableTypePID, False)
                        SectionData(RunningLength + 4) = CType(.TableTypeVersionNumber Or &HE0, Byte)
                        ' Indexes 3 down to 0 go to positions 5 to 8, the same order FormatUInt32
                        ' reads them back in when parsing.
                        SectionData(RunningLength + 5) = MyMath.GetBytesFromUInt32(.NumberBytes, CType(3, Byte))
                        SectionData(RunningLength + 6) = MyMath.GetBytesFromUInt32(.NumberBytes, CType(2, Byte))
                        SectionData(RunningLength + 7) = MyMath.GetBytesFromUInt32(.NumberBytes, CType(1, Byte))
                        SectionData(RunningLength + 8) = MyMath.GetBytesFromUInt32(.NumberBytes, CType(0, Byte))
                        ' &HF0 fills the four reserved bits above the 12-bit descriptor length.
                        SectionData(RunningLength + 9) = CType(MyMath.GetBytesFromUInt16(.TableTypeDescriptorsLength, True) Or &HF0, Byte)
                        SectionData(RunningLength + 10) = MyMath.GetBytesFromUInt16(.TableTypeDescriptorsLength, False)

                        RunningLength += 11

                        For Each Descriptor As Descriptors.Descriptor In .Descriptors
                            SectionData(RunningLength) = Descriptor.DescriptorTag
                            SectionData(RunningLength + 1) = Descriptor.DescriptorLength
                            Array.Copy(Descriptor.Data, 0, SectionData, (RunningLength + 2), Descriptor.DescriptorLength)

                            ' The step reads the length back from the byte just written, advancing
                            ' 2 + DescriptorLength to the next descriptor's tag position.
                            RunningLength += (SectionData(RunningLength + 1) + 2)
                        Next
                    End With
                Next

                'add descriptors length (NOT assigned by BuildSection())
                ReDim Preserve SectionData(SectionData.Length + 1)
                ' The section-level length goes right after the last entry, whose bytes end at
                ' RunningLength.
                SectionData(RunningLength) = CType(MyMath.GetBytesFromUInt16(DescriptorsLength, True) Or &HF0, Byte)
                SectionData(RunningLength + 1) = MyMath.GetBytesFromUInt16(DescriptorsLength, False)

                RunningLength += 2

                For Each Descriptor As Descriptors.Descriptor In _Descriptors
                    ' Each section-level descriptor grows the array by its own 2 +
                    ' DescriptorLength bytes just before it is written.
                    ReDim Preserve SectionData(SectionData.Length + Descriptor.DescriptorLength + 2 - 1)

                    SectionData(RunningLength) = Descriptor.DescriptorTag
                    SectionData(RunningLength + 1) = Descriptor.DescriptorLength
                    Array.Copy(Descriptor.Data, 0, SectionData, (RunningLength + 2), Descriptor.DescriptorLength)

                    RunningLength += (SectionData(RunningLength + 1) + 2)
                Next

                'assign table length
                SectionData(1) = CType(MyMath.GetBytesFromUInt16(CType((SectionData.Length + 1), UInt16), True) Or &HF0, Byte) 'assign MSB of table length with bit pattern '1111XXXX
                ' Length + 1 equals the section_length value: the final section is Length + 4
                ' bytes with its CRC, and the field excludes the first 3. For example, no entries
                ' and no descriptors give 13 bytes here, so 14 is written.
                SectionData(2) = MyMath.GetBytesFromUInt16(CType((SectionData.Length + 1), UInt16), False) 'assign LSB of table length

                NewPackets.AddRange(DTVStream.Collections.PacketCollection.BuildSection(SectionData, CUShort(TablePID.MGT)))

                Return NewPackets
            End Function
            Public Shadows Function Clone() As MGT
                Return DirectCast(DirectCast(Me, ICloneable).Clone, MGT)
            End Function
            ''' <summary>
            ''' The descriptor and table collections are deep-copied, while SectionStream, the
            ''' counters and the flags are copied as they stand, with the array copied by reference.
            ''' </summary>
            Private Function IClone() As Object Implements ICloneable.Clone
                Dim Copy As MGT = DirectCast(MyBase.MemberwiseClone, MGT)
                Copy._Descriptors = Me._Descriptors.Clone()
                Copy._MGTTables = Me._MGTTables.Clone()

                Return Copy
            End Function
            ''' <summary>
            ''' Runs on every Add to _MGTTables, both during parsing and when callers add through
            ''' MGTTables.Add, so adding a table by hand also marks the MGT completed.
            ''' </summary>
            Private Sub _MGTTables_TableAdded() Handles _MGTTables.TableAdded
                _IsCompleted = True
            End Sub
        End Class
        Public Class STT

        End Class
        Partial Public Class TVCT
            Implements ICloneable

            ''' <summary>
            ''' Begins at -1, outside the 0 to 15 range of a continuity counter, as in MGT.
            ''' </summary>
            Private LastProcessedContinuityCounter As SByte = -1

            ''' <summary>
            ''' Declared WithEvents so TVCT can handle events raised by its channel collection.
            ''' </summary>
            Private WithEvents _Channels As New TVCTChannelCollection
            Private _AdditionalDescriptors As New DTVStream.Collections.DescriptorCollection

        End Class

    End Class
End Class
