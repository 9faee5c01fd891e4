Imports MyClasses.DTVStream.Descriptors

Partial Public Class DTVStream
    Partial Public Class MPEGTables
        ''' <summary>
        ''' Αντιπροσωπευει τον Πινακα Συσχετισμου Προγραμματων.
        ''' </summary>
        Partial Public Class PAT
            ''' <summary>
            ''' Αντιπροσωπευει τα Προγραμματα του Πινακα Συσχετισμου Προγραμματων.
            ''' </summary>
            ''' <remarks></remarks>
            Partial Public Class ProgramAssociationCollection
                Inherits CollectionBase
                Implements ICloneable

                ''' <summary>
                ''' Επιστρέφει τα Προγράμματα Συσχετισμού με το καθορισθέν PID.
                ''' </summary>
                ''' <returns>Μια συλλογή με τα Προγράμματα που βρέθηκαν</returns>
                ''' <remarks></remarks>
                Public Function GetByPID(ByVal PID As UShort) As ProgramAssociationCollection
                    ' Scans every entry and adds each one whose PID equals the argument, so
                    ' several programs that share one PID all come back; when nothing matches, the
                    ' result is an empty collection, never Nothing.
                    Dim Result As New ProgramAssociationCollection
                    For Each Prog As ProgramAssociationCls In List
                        If Prog.PID = PID Then Result.Add(Prog)
                    Next
                    Return Result
                End Function
                ''' <summary>
                ''' Επιστρέφει τα Προγράμματα Συσχετισμού με τον καθορισθέντα Program Number.
                ''' </summary>
                ''' <returns>Μια συλλογή με τα Προγράμματα που βρέθηκαν</returns>
                ''' <remarks></remarks>
                Public Function GetByProgramNumber(ByVal ProgN As UShort) As ProgramAssociationCollection
                    ' Works like GetByPID but compares ProgramNumber; duplicates are all returned,
                    ' and no match gives an empty collection.
                    Dim Result As New ProgramAssociationCollection
                    For Each Prog As ProgramAssociationCls In List
                        If Prog.ProgramNumber = ProgN Then Result.Add(Prog)
                    Next
                    Return Result
                End Function
                ''' <summary>
                ''' Διαγράφει το καθορισμένο Πρόγραμμα Συσχετισμού.
                ''' </summary>
                ''' <param name="Program"></param>
                ''' <remarks></remarks>
                Public Shadows Sub Remove(ByVal Program As ProgramAssociationCls)
                    ' CollectionBase's IList.Remove throws ArgumentException when the entry is not
                    ' in the list, so ProgramRemoved is raised only after a real removal.
                    MyBase.List.Remove(Program)
                    RaiseEvent ProgramRemoved()
                End Sub
                ''' <summary>
                ''' Διαγράφει το Πρόγραμμα Συσχετισμού στο καθορισμένο index.
                ''' </summary>
                ''' <param name="index">O αριθμός index του Προγράμματος που θα διαγραφεί.</param>
                ''' <remarks></remarks>
                Public Shadows Sub RemoveAt(ByVal index As Integer)
                    ' An index outside 0 to Count − 1 throws ArgumentOutOfRangeException here, so
                    ' the event below is not raised for a failed call.
                    MyBase.List.RemoveAt(index)
                    RaiseEvent ProgramRemoved()
                End Sub
                ''' <summary>
                ''' Αιθεντικό Αντίγραφο του αντικειμένου.
                ''' </summary>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Public Shadows Function Clone() As ProgramAssociationCollection
                    ' Returns the ICloneable implementation below, converted to the collection
                    ' type.
                    Return IClone()
                End Function

                ''' <summary>
                ''' Builds a new collection and fills its InnerList directly, which bypasses the
                ''' CollectionBase On* hooks. The copy starts with no event handlers attached.
                ''' </summary>
                Private Function IClone() As Object Implements ICloneable.Clone
                    Dim NewPAT As New ProgramAssociationCollection
                    ' Each entry is cloned rather than shared, so changing a program in the copy
                    ' leaves the original collection's entries untouched.
                    For Each Prog As ProgramAssociationCls In InnerList
                        NewPAT.InnerList.Add(Prog.Clone())
                    Next
                    Return NewPAT
                End Function


                ''' <summary>
                ''' Both events carry no arguments, so a handler that needs to know what changed
                ''' must inspect the collection itself. ProgramRemoved is raised by Remove and
                ''' RemoveAt after the underlying list has changed.
                ''' </summary>
                Public Event ProgramAdded As ProgramAddedEventHandler
                Public Event ProgramRemoved As ProgramRemovedEventHandler

                Public Delegate Sub ProgramAddedEventHandler()
                Public Delegate Sub ProgramRemovedEventHandler()

            End Class
            ''' <summary>
            ''' Αντιπροσωπευει το κάθε Πρόγραμμα Συσχετισμού.
            ''' </summary>
            ''' <remarks></remarks>
            <Serializable()> _
            Public Class ProgramAssociationCls
                Implements ICloneable
                ''' <summary>
                ''' Ενας αριθμός που πιστοποίει αναμεταξύ σχετιζόμενων προγραμμάτων. Σημαντικός όταν υπάρχουν περισσότερα από ένα Προγράμματα Συσχετισμού.
                ''' </summary>
                ''' <remarks></remarks>
                Private lProgramNumber As UShort
                ''' <summary>
                ''' Το PID αναμεταδιδόμενου Πίνακα Προγράμματος ή ο αριθμός  του περίπλοκου προγράμματος.
                ''' </summary>
                ''' <remarks></remarks>
                Private lPID As UShort
                ''' <summary>
                ''' Leaves ProgramNumber and PID at zero until the properties are set.
                ''' </summary>
                Public Sub New()

                End Sub
                Public Sub New(ByVal programNumber As UShort, ByVal PID As UShort)
                    lProgramNumber = programNumber
                    lPID = PID
                End Sub
                ''' <summary>
                ''' Απεικονίζει τον αριθμό  ενός Προγράμματος Συσχετισμού του Πίνακα Συσχετισμού Προγραμματων.
                ''' </summary>
                ''' <value></value>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Public Property ProgramNumber() As UShort
                    Get
                        Return lProgramNumber
                    End Get
                    Set(ByVal value As UShort)
                        lProgramNumber = value
                    End Set
                End Property
                ''' <summary>
                ''' Απεικονίζει το PID Πίνακα Προγράμματος του εκάστοτε Προγράμματος Συσχετισμού.
                ''' </summary>
                ''' <value></value>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Public Property PID() As UShort
                    Get
                        Return lPID
                    End Get
                    Set(ByVal value As UShort)
                        lPID = value
                    End Set
                End Property
                ''' <summary>
                ''' Μπορεί να περιέχει διάφορα δεδομένα για αποθήκευση ή μεταβίβαση με το στιγμιότυπο του Προγράμματος Συσχετισμού.
                ''' </summary>
                ''' <remarks></remarks>
                Private lTag As Object
                ''' <summary>
                ''' Επιτρέπει την αποθήκευση ή την μεταβίβαση διάφορων δεδομένων με το στιγμιότυπο του Προγράμματος Συσχετισμού.
                ''' </summary>
                ''' <value></value>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Public Property Tag() As Object
                    Get
                        Return lTag
                    End Get
                    Set(ByVal value As Object)
                        lTag = value
                    End Set
                End Property
                Public Shadows Function Clone() As ProgramAssociationCls
                    Return IClone()
                End Function
                Private Function IClone() As Object Implements ICloneable.Clone
                    ' MemberwiseClone copies the two UShort fields by value but copies only the
                    ' reference to Tag, so Tag is handled separately below.
                    Dim NewProgAs As ProgramAssociationCls = MemberwiseClone()
                    ' With no Tag the shallow copy is complete. Otherwise the copy's Tag is
                    ' replaced by the object that Cloning.Clone writes into NewTag.
                    If lTag IsNot Nothing Then
                        Dim NewTag As Object = Nothing
                        Cloning.Clone(lTag, NewTag)
                        NewProgAs.lTag = NewTag
                    End If
                    Return NewProgAs
                End Function
            End Class
            ''' <summary>
            ''' Ταξινομική σειρά των προγραμμάτων.
            ''' </summary>
            ''' <remarks></remarks>
            Public Enum SortOrdering
                ''' <summary>
                ''' The values are fixed at 0 and 1.
                ''' </summary>
                Ascending = 0
                Descending = 1
            End Enum
        End Class
        ''' <summary>
        ''' Αντιπροσωπευει τον Πινακα Προγραμματος.
        ''' </summary>
        <Serializable()> _
        Partial Public Class PMT
            Implements ICloneable

            ''' <summary>
            ''' Taken from the 13-bit PID field of the TS header of the first packet of a section.
            ''' </summary>
            Private _PID As UShort
            ''' <summary>
            ''' The 12-bit section_length. The whole section, from table_id through the CRC, is
            ''' _SectionLength + 3 bytes, and AddTablePart sizes BytesTable and tests completeness
            ''' with that figure.
            ''' </summary>
            Private _SectionLength As UInt16
            Private _ProgramNumber As UShort
            ''' <summary>
            ''' Friend so that GetPackets can wrap it from 31 to 0 when the version is incremented.
            ''' </summary>
            Friend _VersionNumber As Byte
            ''' <summary>
            ''' Created with this PMT as its parent. IClone re-creates it for the copy, so the copy
            ''' never points back to the original.
            ''' </summary>
            Private _PCR As New ProgramClockReference(Me)
            ''' <summary>
            ''' Rebuilt from scratch each time a complete section passes its CRC check. Its contents
            ''' also drive ProgramInfoLength and the bytes written by GetPackets.
            ''' </summary>
            Private WithEvents _ProgramInfo As New Collections.DescriptorCollection
            Private _ProgramDefinitions As New ProgramDefinitionCollection(Me)
            Private _ECMs As New ECMCollection(Me)

            ''' <summary>
            ''' Holds the section being reassembled, indexed from table_id at 0. The fixed offsets
            ''' used after the CRC check (8–9 PCR PID, 10–11 program_info_length, 12 first
            ''' descriptor) are section offsets, not packet offsets.
            ''' </summary>
            Private BytesTable() As Byte
            ''' <summary>
            ''' −1 means no packet has been accepted yet. After that it holds the 4-bit continuity
            ''' counter of the last packet stored.
            ''' </summary>
            Private LastProcessedContinuityCounter As SByte = -1

            ''' <summary>
            ''' Write offset into BytesTable. It always moves together with InsertedBytes, and both
            ''' end at _SectionLength + 3 when the section is whole.
            ''' </summary>
            Private BeginWriteFrom As UInt16
            Private InsertedBytes As UInt16

            ''' <summary>
            ''' Friend because ProgramDefinitionCollection.Add sets it to True whenever a definition
            ''' is added.
            ''' </summary>
            Friend _IsCompleted As Boolean
            Private _ContainsCrypted As Boolean


            Private _Tag As PmtTag
            Private _Rate As UInt32
            Private _AITPacket As Packet = Nothing
            ''' <summary>
            ''' Το PID του Πίνακα Προγράμματος.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks>Ο αρ. συσχετίζεται με τον Πίνακα Συσχετισμού Προγραμμάτων.</remarks>
            Public Property PID() As UShort
                Get
                    Return _PID
                End Get
                Set(ByVal value As UShort)
                    _PID = value
                End Set
            End Property
            ''' <summary>
            ''' Ο Αριθμός του Προγράμματος.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property ProgramNumber() As UShort
                Get
                    Return _ProgramNumber
                End Get
                Set(ByVal value As UShort)
                    _ProgramNumber = value
                End Set
            End Property
            ''' <summary>
            ''' Ο Αριθμός Έκδοσης του Πίναα Προγράμματος.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public ReadOnly Property VersionNumber() As Byte
                Get
                    Return _VersionNumber
                End Get
            End Property
            ''' <summary>
            ''' Χρόνος Αναφοράς Προγράμματος. Απεικονίζει το PID των πακέτων που περιέχουν στοιχεία για τον Συγχρονισμό του Προγράμματος.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property PCR() As ProgramClockReference
                Get
                    Return _PCR
                End Get
                Set(ByVal value As ProgramClockReference)
                    _PCR = value
                End Set
            End Property
            ''' <summary>
            ''' Πληροφορίες Προγράμματος. Οριοθετούνται Περιγραφείς ISO που αποθηκεύονται στον Πίνακα Προγράμματος.
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly Property ProgramInfoLength() As UShort
                Get
                    ' Recomputed on every read. Each descriptor counts its 2 header bytes (tag and
                    ' length) plus DescriptorLength. For example, descriptors with lengths 4 and 6
                    ' give 6 + 8 = 14.
                    Dim i As UShort
                    For Each Descr As Descriptor In _ProgramInfo
                        i += 2 + Descr.DescriptorLength
                    Next
                    Return i
                End Get
            End Property
            ''' <summary>
            ''' Ένα σύνολο Περιγραφέων που περιγραφούν το Πρόγραμμα.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public ReadOnly Property ProgramInfo() As Collections.DescriptorCollection
                Get
                    Return _ProgramInfo
                End Get
            End Property
            ''' <summary>
            ''' Τα Στοιχεία του Προγράμματος.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public ReadOnly Property ProgramDefinitions() As ProgramDefinitionCollection
                Get
                    Return _ProgramDefinitions
                End Get
            End Property
            Public ReadOnly Property ECMs() As ECMCollection
                Get
                    Return _ECMs
                End Get
            End Property
            ''' <summary>
            ''' Δηλώνει εάν ο Πίνακος Προγράμματος έχει ολοκληρώθεί ή όχι.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public ReadOnly Property IsCompleted() As Boolean
                Get
                    Return _IsCompleted
                End Get
            End Property
            ''' <summary>
            ''' Δηλώνει εάν τα αποθηκευμένα στοιχεία του Πίνακα Προγράμματος είναι κρυπτογραφημένα. Η κρυπτογράφηση είναι ενεργοποιημένη εάν βρεθεί ένας περιγραφέας Συστήματος Περιορισμένης Πρόσβασης <see cref="ConditionalAccessDescriptor"/>.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public ReadOnly Property ContainsCrypted() As Boolean
                Get
                    Return _ContainsCrypted
                End Get
            End Property
            ''' <summary>
            ''' Αναφέρεται σε πληροφορίες που δεν μπορούν να αποθηκευθούν στόν πίνακα.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property Tag() As PmtTag
                Get
                    Return _Tag
                End Get
                Set(ByVal value As PmtTag)
                    _Tag = value
                End Set
            End Property
            ''' <summary>
            ''' Το Bit Rate του Πακέτου.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property Rate() As UInt32
                Get
                    Return _Rate
                End Get
                Set(ByVal value As UInt32)
                    _Rate = value
                End Set
            End Property
            ''' <summary>
            ''' Αφετέριο πακέτο διεύθυνσης Πίνακα Πληροφοριών Εφαρμογής.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks>Το παρόν πακέτο σχετίζεται με ένα πακέτο που α) καθορίστηκε ως AIT στον PMT και είναι υποχρεωτικώς πακέτο Διεύθυνσης Αφετέριου. Τα προσθετικά πακέτα προς το παρόν δεν είναι υποστηριζόμενα και κρίνονται ως πιθανώς ακυρωμένα πακέτα.</remarks>
            Public Property AITPacket() As Packet
                Get
                    Return _AITPacket
                End Get
                Set(ByVal value As Packet)
                    _AITPacket = value
                End Set
            End Property
            ''' <summary>
            ''' Δημιουργώντας έναν απλό Πίνακα Προγράμματος βήμα-βήμα.
            ''' </summary>
            ''' <remarks></remarks>
            Public Sub AddTablePart(ByVal packet As Packet, Optional ByVal CheckContinuityCounter As Boolean = True)
                'Kάθε Φορά που δέχεται μερικό πίνακα τον καταγράφει μέχρι να είναι ολόκληρος
                Dim Bytes() As Byte = packet.GetBytes

                ' The continuity counter is the low 4 bits of TS header byte 3.
                Dim CC As Byte = (Bytes(3) And 15)
                ' A first packet always restarts reassembly. Any partly collected section is
                ' dropped and the header fields are read again at fixed packet offsets, which
                ' assume table_id sits at byte 5 right after a one-byte pointer field.
                If Packet.IsFirstPacketOfTable(packet) Then
                    ' Mask 8191 (0x1FFF) keeps the 13 PID bits and drops the error, start and
                    ' priority flags.
                    _PID = FormatUInt16(Bytes(1), Bytes(2)) And 8191
                    ' Mask 4095 keeps the 12 section_length bits.
                    _SectionLength = FormatUInt16(Bytes(6), Bytes(7)) And 4095

                    Me._ProgramNumber = MyMath.FormatUInt16(Bytes(8), Bytes(9))
                    ' Bits 1–5 of the byte after program_number. For example, 0xC3 And 62 = 2, and
                    ' 2 / 2 = 1.
                    Me._VersionNumber = CInt((Bytes(10) And 62) / 2)

                    Array.Resize(BytesTable, 0)
                    InsertedBytes = 0
                    BeginWriteFrom = 0

                    ' Three bytes are added for table_id and the two length bytes, which
                    ' section_length does not count.
                    Array.Resize(BytesTable, BytesTable.Length + (_SectionLength + 3))
                    ' After byte 5 a packet holds 183 section bytes. The section fits in one
                    ' packet only when _SectionLength + 3 ≤ 183, that is _SectionLength + 8 ≤ 188.
                    ' A length of 180 copies all 183 bytes at once, while 181 copies 183 of 184
                    ' and waits for one more byte.
                    If _SectionLength + 8 > 188 Then
                        Array.Copy(Bytes, 5, BytesTable, BeginWriteFrom, 183)
                        InsertedBytes = 183
                        BeginWriteFrom = 183
                    Else
                        Array.Copy(Bytes, 5, BytesTable, BeginWriteFrom, _SectionLength + 3)
                        InsertedBytes = _SectionLength + 3
                        BeginWriteFrom = _SectionLength + 3
                    End If
                ElseIf BytesTable IsNot Nothing Then
                    ' An out-of-order packet is simply ignored. The partial buffer and the last
                    ' counter stay as they were, so the next in-sequence packet can still continue
                    ' the section.
                    If CheckContinuityCounter Then
                        ' Accepts only the next counter value, including the wrap from 15 to 0.
                        ' For example, with 7 stored, only 8 is taken, and with 15 stored, only 0
                        ' is taken.
                        If Not (CC = LastProcessedContinuityCounter + 1 Or (CC = 0 And LastProcessedContinuityCounter = 15)) Then Exit Sub
                        ' _PID stays 0 until a first packet has been parsed, so a continuation
                        ' with no start is rejected.
                        If _PID = 0 Then Exit Sub
                    End If

                    ' A continuation packet carries 184 payload bytes after its 4-byte header. It
                    ' fills a whole packet's worth while at least that much is still missing, and
                    ' otherwise copies exactly the remainder, so BytesTable never overflows.
                    If _SectionLength + 3 - InsertedBytes >= 184 Then
                        Array.Copy(Bytes, 4, BytesTable, BeginWriteFrom, 184)
                        InsertedBytes += 184
                        BeginWriteFrom += 184
                    Else
                        Array.Copy(Bytes, 4, BytesTable, BeginWriteFrom, _SectionLength + 3 - InsertedBytes)
                        InsertedBytes += _SectionLength + 3 - InsertedBytes
                        BeginWriteFrom = _SectionLength + 3
                    End If
                Else
                    Exit Sub
                End If

                ' Recorded even when continuity checking is off, so turning checking on later
                ' compares against the most recent packet.
                LastProcessedContinuityCounter = CC

                ' Once the last byte is in, the final 4 bytes are treated as the CRC and checked
                ' against a CRC computed over everything before them.
                If InsertedBytes = _SectionLength + 3 Then
                    Dim CRC32(3) As Byte
                    Array.ConstrainedCopy(BytesTable, _SectionLength + 3 - 4, CRC32, 0, 4)
                    ' Reversed because the comparison below is byte by byte against GetCRC32's
                    ' result, so the stream-order CRC must be flipped to match that byte order.
                    Array.Reverse(CRC32)

                    Dim TableBytes(_SectionLength + 3 - 4 - 1) As Byte
                    Array.ConstrainedCopy(BytesTable, 0, TableBytes, 0, _SectionLength + 3 - 4)

                    Dim correctCRC32 As Byte() = Collections.PacketCollection.GetCRC32(TableBytes)
                    For crcIndex As Integer = 0 To 3
                        If Not correctCRC32(crcIndex) = CRC32(crcIndex) Then
                            ' On a CRC mismatch nothing changes: IsCompleted and the collections
                            ' keep whatever the last good section produced.
                            Exit Sub
                        End If
                    Next
                    ' The flag is set before parsing. If any Exit Sub below is taken because of
                    ' bad lengths, IsCompleted stays True while the collections hold only what was
                    ' parsed up to that point.
                    _IsCompleted = True
                    ' All collections are cleared so that re-receiving a section replaces its
                    ' contents instead of appending duplicates.
                    _ProgramInfo.Clear() : _ECMs.Clear() : _ProgramDefinitions.Clear() : _ContainsCrypted = False
                    _PCR.PID = FormatUInt16(BytesTable(8), BytesTable(9)) And &H1FFF
                    Dim ProgInfoL As UShort = (FormatUInt16(BytesTable(10), BytesTable(11)) And &HFFF)
                    If ProgInfoL > 0 Then
                        'Ανίχνευση Περιγραφέων του Προγράμματος
                        'Πάντα το 12 byte
                        Dim k As Integer = 12
                        Dim progInfoEnd As Integer = ProgInfoL + 12
                        ' The descriptor area must end before the 4 CRC bytes. Otherwise parsing
                        ' stops with empty ProgramInfo and no stream definitions.
                        If progInfoEnd > BytesTable.Length - 4 Then Exit Sub
                        Do While k < progInfoEnd
                            Dim descrNum As Byte = BytesTable(k)
                            ' The crypted flag depends only on the tag byte, so it is set even if
                            ' ReturnNewDescriptor yields no object for this descriptor.
                            If descrNum = ConditionalAccessDescriptor.DESCRIPTOR_TAG Then
                                _ContainsCrypted = True
                            End If
                            Dim lenDescr As Byte = BytesTable(k + 1)
                            ' A descriptor whose declared length runs past program_info_length
                            ' stops all further parsing, including the stream loop.
                            If k + 2 + lenDescr > progInfoEnd Then Exit Sub
                            ' A zero length gives an empty array (upper bound −1), so empty
                            ' descriptors are still passed on.
                            Dim descrByteArr(lenDescr - 1) As Byte
                            Array.Copy(BytesTable, k + 2, descrByteArr, 0, lenDescr)
                            Dim descrObj As Object = Descriptor.ReturnNewDescriptor(descrNum, descrByteArr)
                            ' A descriptor for which ReturnNewDescriptor returns Nothing is left
                            ' out of ProgramInfo. A later GetPackets therefore rebuilds the table
                            ' without it, and ProgramInfoLength shrinks to match.
                            If descrObj IsNot Nothing Then
                                Me._ProgramInfo.Add(CType(descrObj, Descriptor))
                                If TypeOf (descrObj) Is ConditionalAccessDescriptor Then
                                    'Add ECM
                                    Dim cad As ConditionalAccessDescriptor = descrObj
                                    ' Each conditional access descriptor at program level also
                                    ' adds a program-wide ECM entry built from its CA PID and
                                    ' system id.
                                    _ECMs.Add(New PMT.ECM(cad.CA_PID, cad.CASystemId))
                                End If
                            End If
                            k += 2 + lenDescr
                        Loop
                    End If
                    ' Stream entries start right after the program descriptors and run up to the
                    ' CRC. Each one has a 5-byte header: stream_type, a 13-bit elementary PID and
                    ' a 12-bit ES_info_length.
                    Dim i As Integer = 12 + ProgInfoL
                    While i < BytesTable.Length - 4
                        Dim progDefinition As New ProgramDefinition
                        progDefinition._StreamType = BytesTable(i)
                        progDefinition._ElementaryPID = FormatUInt16(BytesTable(i + 1), BytesTable(i + 2)) And 8191
                        Dim ESDescrLength As UShort = (FormatUInt16(BytesTable(i + 3), (BytesTable(i + 4))) And &HFFF)
                        i += 5

                        If ESDescrLength > 0 Then
                            Dim k As Integer = i
                            Dim esInfoEnd As Integer = i + ESDescrLength
                            ' As at program level, an entry whose descriptor area reaches into the
                            ' CRC ends parsing, and that entry is never added.
                            If esInfoEnd > BytesTable.Length - 4 Then Exit Sub
                            Do While k < esInfoEnd
                                If BytesTable(k) = ConditionalAccessDescriptor.DESCRIPTOR_TAG Then
                                    _ContainsCrypted = True
                                End If
                                Dim lenDescr As Byte = BytesTable(k + 1)
                                Dim descrByteArr As Byte() = Array.CreateInstance(GetType(Byte), lenDescr)
                                ' The check runs after the array is created but before anything is
                                ' copied, so an overrunning descriptor aborts parsing before it is
                                ' added to the definition.
                                If k + 2 + lenDescr > esInfoEnd Then Exit Sub
                                Array.ConstrainedCopy(BytesTable, k + 2, descrByteArr, 0, lenDescr)

                                Dim descr As Descriptor = Descriptor.ReturnNewDescriptor(BytesTable(k), descrByteArr)
                                If descr IsNot Nothing Then
                                    progDefinition._Descriptors.Add(descr)
                                    If TypeOf (descr) Is ConditionalAccessDescriptor Then
                                        'Add ECM
                                        Dim cad As ConditionalAccessDescriptor = CType(descr, ConditionalAccessDescriptor)
                                        ' ECMs found in a stream's descriptors go to that stream's
                                        ' own ECM list, not to the PMT-wide _ECMs.
                                        progDefinition._ECMs.Add(New PMT.ECM(cad.CA_PID, cad.CASystemId))
                                    End If
                                End If
                                k += lenDescr + 2
                            Loop
                            i = i + ESDescrLength
                        End If

                        ' Add also sets the definition's parent and marks the table completed.
                        Me._ProgramDefinitions.Add(progDefinition)
                    End While
                Else
                    ' Reached while bytes are still missing. Once a new multi-packet section has
                    ' started, IsCompleted reads False even though the collections still hold the
                    ' previous table.
                    _IsCompleted = False
                End If
            End Sub
            Public Function ElementaryStreamExists(ByVal PID As UShort) As Boolean
                ' This guard is required because, with Count = 0, the loop bound −1 could not be
                ' converted to the Byte counter.
                If _ProgramDefinitions.Count = 0 Then Return False
                For i As Byte = 0 To _ProgramDefinitions.Count - 1
                    If _ProgramDefinitions(i).ElementaryPID = PID Then
                        Return True
                    End If
                Next
                Return False
            End Function

            Public Function GetPackets(ByVal IncrementVersion As Boolean) As Collections.PacketCollection
                Dim pmtpc As New Collections.PacketCollection
                If IncrementVersion Then
                    ' The version field is 5 bits wide, so 31 wraps to 0.
                    If _VersionNumber = 31 Then
                        Me._VersionNumber = 0
                    Else
                        Me._VersionNumber += 1
                    End If
                End If
                ' The 12 fixed bytes run from table_id through program_info_length. Bytes 1–2 are
                ' written only at the end, once the final size is known.
                Dim pmtb(11) As Byte
                pmtb(0) = TableId.PMT
                'pmtb(1) as lenght bytes
                'pmtb(2) as lenght bytes
                pmtb(3) = GetBytesFromUInt16(ProgramNumber, True)
                pmtb(4) = GetBytesFromUInt16(ProgramNumber, False)
                ' The version goes into bits 1–5, and &HC1 sets the two reserved bits and
                ' current_next_indicator. For example, version 3 gives 6 Or &HC1 = &HC7.
                pmtb(5) = (VersionNumber << 1) Or &HC1
                pmtb(6) = 0 'section number
                pmtb(7) = 0 'last section number
                ' &HE0 fills the three reserved bits above the 13-bit PCR PID. &HF0 does the same
                ' for the reserved nibble above the 12-bit length.
                pmtb(8) = GetBytesFromUInt16(PCR.PID, True) Or &HE0
                pmtb(9) = GetBytesFromUInt16(PCR.PID, False)
                pmtb(10) = GetBytesFromUInt16(ProgramInfoLength, True) Or &HF0
                pmtb(11) = GetBytesFromUInt16(ProgramInfoLength, False)
                Dim pos As Integer = pmtb.Length ' as starting byte of ES info structures

                If ProgramInfoLength > 0 Then
                    For Each progDescr As Descriptor In ProgramInfo
                        ' The array grows by each descriptor's 2 header bytes plus its data. The
                        ' program_info_length written above came from DescriptorLength, so the two
                        ' values must agree for the header to match the bytes written.
                        ReDim Preserve pmtb(pmtb.Length + progDescr.Data.Length + 2 - 1)
                        Array.Copy(progDescr.GetBytes, 0, pmtb, pos, progDescr.Data.Length + 2)
                        pos += progDescr.Data.Length + 2
                    Next
                End If

                For Each ESdef As ProgramDefinition In ProgramDefinitions
                    ' Each entry is sized from ElementaryStreamInfoLength. That value has to equal
                    ' the sum of DescriptorLength + 2 over the stream's descriptors, or the copies
                    ' below land outside the grown array.
                    ReDim Preserve pmtb(pmtb.Length + 5 + ESdef.ElementaryStreamInfoLength - 1)
                    pmtb(pos) = ESdef.StreamType
                    pmtb(pos + 1) = GetBytesFromUInt16(ESdef.ElementaryPID, True) Or &HE0
                    pmtb(pos + 2) = GetBytesFromUInt16(ESdef.ElementaryPID, False)
                    pmtb(pos + 3) = GetBytesFromUInt16(ESdef.ElementaryStreamInfoLength, True) Or &HF0
                    pmtb(pos + 4) = GetBytesFromUInt16(ESdef.ElementaryStreamInfoLength, False)
                    pos += 5

                    If ESdef.Descriptors IsNot Nothing Then
                        If ESdef.Descriptors.Count > 0 Then
                            For Each d As Descriptor In ESdef.Descriptors
                                pmtb(pos) = d.DescriptorTag
                                pmtb(pos + 1) = d.DescriptorLength
                                Array.Copy(d.Data, 0, pmtb, pos + 2, d.DescriptorLength)
                                ' The offset advances by the length byte just written, not by
                                ' Data.Length, so the header and the position stay consistent.
                                pos += pmtb(pos + 1) + 2 'length(2 bytes) + length of data
                            Next
                        End If
                    End If
                Next

                ' section_length counts everything after the length field through the 4-byte CRC,
                ' which pmtb does not hold: Length − 3 + 4 = Length + 1. &HB0 sets
                ' section_syntax_indicator and the reserved bits. For example, one stream with no
                ' descriptors gives 17 bytes and a length of 18.
                pmtb(1) = GetBytesFromUInt16(pmtb.Length + 1, True) Or &HB0
                pmtb(2) = GetBytesFromUInt16(pmtb.Length + 1, False)

                ' The section bytes are handed to BuildSection together with this table's PID, and
                ' the resulting packets are returned.
                pmtpc.AddRange(Collections.PacketCollection.BuildSection(pmtb, PID))
                Return pmtpc
            End Function
            Public Function ContainsSameElementaryStreams(ByVal PMT As PMT) As Boolean

                ' The check is one-directional. It passes when every stream PID of the other PMT
                ' exists here, even if this table has extra streams or different stream types.
                For Each PROG As ProgramDefinition In PMT.ProgramDefinitions
                    If _ProgramDefinitions.GetByPID(PROG.ElementaryPID) Is Nothing Then
                        Return False
                    End If
                Next
                Return True
            End Function

            Public Shadows Function Clone() As PMT
                Return IClone()
            End Function
            Private Function IClone() As Object Implements ICloneable.Clone
                ' MemberwiseClone copies value fields and shares references, including BytesTable,
                ' _AITPacket and the collections. The collections, the PCR and the Tag are then
                ' replaced so the copy owns them.
                Dim NewPMT As PMT = MemberwiseClone()

                ' The PCR and both definition-bearing collections are cloned with the new PMT as
                ' parent, so their back-references point to the copy.
                NewPMT._PCR = _PCR.Clone(NewPMT)
                NewPMT._ProgramInfo = _ProgramInfo.Clone
                NewPMT._ProgramDefinitions = _ProgramDefinitions.Clone(NewPMT)
                NewPMT._ECMs = _ECMs.Clone(NewPMT)
                If _Tag IsNot Nothing Then
                    Dim newTag As Object = Nothing
                    Cloning.Clone(_Tag, newTag)
                    NewPMT._Tag = newTag
                End If

                Return NewPMT
            End Function
            ''' <summary>
            ''' This is stricter than ContainsSameElementaryStreams. It requires equal counts and,
            ''' for each PID in PMT1, a PID in PMT2 with the same stream type. With duplicate PIDs,
            ''' only the first match in PMT2 is compared.
            ''' </summary>
            Public Shared Function HaveSameElementaryStreams(ByVal PMT1 As PMT, ByVal PMT2 As PMT) As Boolean
                If PMT1.ProgramDefinitions.Count <> PMT2.ProgramDefinitions.Count Then Return False
                For Each ProgD As ProgramDefinition In PMT1.ProgramDefinitions
                    Dim otherProgD As ProgramDefinition = PMT2.ProgramDefinitions.GetByPID(ProgD.ElementaryPID)
                    If otherProgD Is Nothing Then Return False
                    If otherProgD.StreamType <> ProgD.StreamType Then Return False
                Next
                Return True
            End Function
            ''' <summary>
            ''' Αν.τικείμενο Προγράμματος του Πίνακα Προγράμματος. Αποκαλείται και ως Στοιχειώδες Ρέμα.
            ''' </summary>
            ''' <remarks></remarks>
            <Serializable()> _
            Partial Public Class ProgramDefinitionCollection
                Inherits CollectionBase
                Implements ICloneable

                ''' <summary>
                ''' Handed on to every definition that is added, and its completion flag is set by
                ''' Add.
                ''' </summary>
                Private _ParentPMT As PMT

                Friend Sub New(ByVal parentPMT As PMT)
                    Me._ParentPMT = parentPMT
                End Sub

                Default Public ReadOnly Property Item(ByVal index As Integer) As PMT.ProgramDefinition
                    Get
                        Return CType(List.Item(index), ProgramDefinition)
                    End Get
                End Property


                Public ReadOnly Property Count() As Integer
                    Get
                        Return List.Count
                    End Get
                End Property

                ''' <summary>
                ''' Προσθέτει ένα νέο στοιχείο προγράμματος στο καθορισμένο Πρόγραμμα.
                ''' </summary>
                ''' <param name="newProgDef">Το νέο Στοιχείο Προγράμματος που θα προστεθεί στο Πρόγραμμα.</param>
                ''' <remarks></remarks>
                Public Shadows Sub Add(ByVal newProgDef As ProgramDefinition)
                    ' Adding a definition re-parents it to this PMT and marks the table completed.
                    ' This lets a table built by hand, with no packets, report IsCompleted True.
                    newProgDef._ParentPMT = Me._ParentPMT
                    MyBase.List.Add(newProgDef)
                    _ParentPMT._IsCompleted = True
                End Sub

                ''' <summary>
                ''' A definition that is not in the list makes CollectionBase throw
                ''' ArgumentException. RemoveByPID avoids this by looking the entry up first.
                ''' </summary>
                Public Shadows Sub Remove(ByVal ProgDef As ProgramDefinition)
                    MyBase.List.Remove(ProgDef)
                End Sub
                Public Sub RemoveByPID(ByVal PID As UShort)
                    Dim tmp As ProgramDefinition = Me.GetByPID(PID)
                    ' Only the first entry with that PID is removed, and a missing PID is silently
                    ' ignored.
                    If tmp IsNot Nothing Then Me.Remove(tmp)
                End Sub
                Public Function GetByPID(ByVal PID As UShort) As ProgramDefinition
                    For i As Integer = 0 To List.Count - 1
                        ' The list items are read as Object and their ElementaryPID is accessed
                        ' late-bound. The first match wins, and Nothing means no entry has that
                        ' PID.
                        If List(i).ElementaryPID = PID Then Return List(i)
                    Next
                    Return Nothing
                End Function
                Public Function IndexOf(ByVal PID As UShort) As Integer
                    For i As Integer = 0 To List.Count - 1
                        If List(i).ElementaryPID = PID Then Return i
                    Next
                    ' −1 signals that no entry has the PID.
                    Return -1
                End Function
                Public Function GetVideo() As ProgramDefinition
                    For Each progD As ProgramDefinition In List
                        ' Returns the first entry whose stream type is one of the three listed
                        ' video types. Entries of any other type are passed over, and Nothing is
                        ' returned when no video stream is found.
                        If progD.StreamType = StreamType.ITUT_A_ISO_IEC_11172_2_Video Or progD.StreamType = StreamType.ITUT_REC_H_262_ISO_IEC_13818_2_Video_or_ISO_IEC_11172_2_Constrained_parameter_video_stream Or progD.StreamType = StreamType.ITUT_REC_H_264_ISO_IEC_14496_10 Then Return progD
                    Next
                    Return Nothing
                End Function

            End Class

        End Class
    End Class
End Class
