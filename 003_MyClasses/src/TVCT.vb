Imports System.ComponentModel
Imports System.IO

Partial Public Class DTVStream
    Partial Public Class ATSCTables
        Partial Public Class TVCT
            Implements ICloneable
            ''' <summary>
            ''' Accumulates the section bytes, from the table id onward, across successive packets
            ''' until the declared length is reached.
            ''' </summary>
            Private SectionStream As Byte()
            ''' <summary>
            ''' The 12-bit section length read from the first packet; the whole section is this
            ''' value plus 3 bytes.
            ''' </summary>
            Private InputSectionLength As UInt16
            Friend _VersionNumber As Byte
            Private _ProtocolVersion As Byte
            Private _TransportStreamId As UInt16
            Private _IsCompleted As Boolean

            ''' <summary>
            ''' GetStream returns everything except the CRC, with the 3-byte header included, so the
            ''' section length is Length - 3 + 4 = Length + 1. Passing False leaves the version
            ''' unchanged.
            ''' </summary>
            Public ReadOnly Property SectionLength As UInt16
                Get
                    Return Me.GetStream(False).Length + 1
                End Get
            End Property
            Public Property TransportStreamId As UInt16
                Get
                    Return _TransportStreamId
                End Get
                Set(value As UInt16)
                    _TransportStreamId = value
                End Set
            End Property
            Public ReadOnly Property VersionNumber As Byte
                Get
                    Return _VersionNumber
                End Get
            End Property
            Public ReadOnly Property ProtocolVersion As Byte
                Get
                    Return _ProtocolVersion
                End Get
            End Property
            Public ReadOnly Property Channels As TVCTChannelCollection
                Get
                    Return _Channels
                End Get
            End Property
            ''' <summary>
            ''' Each descriptor counts its 2-byte tag/length header plus its payload.
            ''' </summary>
            Public ReadOnly Property AdditionalDescriptorsLength As UInt16
                Get
                    Dim result As UInt16
                    For Each d As DTVStream.Descriptors.Descriptor In _AdditionalDescriptors
                        result += 2 + d.DescriptorLength
                    Next
                    Return result
                End Get
            End Property
            Public ReadOnly Property AdditionalDescriptors As DTVStream.Collections.DescriptorCollection
                Get
                    Return _AdditionalDescriptors
                End Get
            End Property
            Public ReadOnly Property IsCompleted As Boolean
                Get
                    Return _IsCompleted
                End Get
            End Property

            ''' <summary>
            ''' A first packet restarts the buffer from its header. Later packets are appended only
            ''' after a first packet and only if the continuity check passes. Once the buffer
            ''' reaches the declared length, the CRC is verified and channels and descriptors are
            ''' parsed.
            ''' </summary>
            Public Sub AddTablePart(ByVal packet As Packet, Optional ByVal CheckContinuityCounter As Boolean = True)
                Dim PacketData As Byte() = packet.GetBytes()
                ' The continuity counter is the low 4 bits of transport header byte 3.
                Dim PacketContinuityCounter As Byte = PacketData(3) And 15
                If DTVStream.Packet.IsFirstPacketOfTable(packet) Then
                    ' Offsets assume a 4-byte transport header and a pointer field at byte 4,
                    ' which puts the table id at byte 5. The section length is the low 12 bits of
                    ' bytes 6 and 7.
                    InputSectionLength = BigEndianBitConverter.ToUInt16(PacketData, 6) And 4095
                    ' The version sits in bits 1 to 5 of byte 10. For example, 0xC3 And 62 = 2,
                    ' and 2 / 2 gives version 1.
                    _VersionNumber = (PacketData(10) And 62) / 2
                    _ProtocolVersion = PacketData(13)
                    ' The section fits in one packet when length + 3 + 5 header bytes is at most
                    ' 188; otherwise all 183 bytes after the pointer field are taken.
                    If InputSectionLength + 8 > 188 Then
                        ReDim Preserve SectionStream(182)
                        Array.Copy(PacketData, 5, SectionStream, 0, 183)
                    Else
                        ReDim Preserve SectionStream(InputSectionLength + 2)
                        Array.Copy(PacketData, 5, SectionStream, 0, InputSectionLength + 3)
                    End If
                ElseIf SectionStream IsNot Nothing Then
                    If CheckContinuityCounter Then
                        ' A packet is accepted only when its counter is one more than the last,
                        ' with 15 wrapping to 0. A rejected packet returns before the stored
                        ' counter is updated.
                        If Not (PacketContinuityCounter = LastProcessedContinuityCounter + 1 Or (PacketContinuityCounter = 0 And LastProcessedContinuityCounter = 15)) Then
                            Exit Sub
                        End If
                    End If
                    ' If 184 or more bytes are still missing, the packet's whole 184-byte payload
                    ' is appended. Otherwise only the missing bytes are copied and the rest of the
                    ' payload is skipped. For example, with a section length of 300 (303 bytes
                    ' total) and 183 bytes from the first packet, 120 bytes are copied.
                    If InputSectionLength + 3 - SectionStream.Length >= 184 Then
                        ReDim Preserve SectionStream(SectionStream.Length + 183)
                        Array.Copy(PacketData, 4, SectionStream, SectionStream.Length - 184, 184)
                    Else
                        Dim CopyLength As Integer = InputSectionLength + 3 - SectionStream.Length
                        ReDim Preserve SectionStream(SectionStream.Length + CopyLength - 1)
                        Array.Copy(PacketData, 4, SectionStream, SectionStream.Length - CopyLength, CopyLength)
                    End If
                Else
                    Exit Sub
                End If
                ' The counter is recorded only for packets that were actually used.
                LastProcessedContinuityCounter = PacketContinuityCounter
                If SectionStream.Length = InputSectionLength + 3 Then
                    ' Fewer than 14 bytes cannot hold the 10-byte header plus the 4-byte CRC.
                    If InputSectionLength + 3 < 14 Then Exit Sub
                    Dim StreamCRC(3) As Byte
                    Array.ConstrainedCopy(SectionStream, InputSectionLength + 3 - 4, StreamCRC, 0, 4)
                    ' The received CRC is reversed so its byte order lines up with the array
                    ' GetCRC32 returns.
                    Array.Reverse(StreamCRC)
                    Dim SectionData(InputSectionLength + 3 - 4 - 1) As Byte
                    Array.ConstrainedCopy(SectionStream, 0, SectionData, 0, InputSectionLength + 3 - 4)
                    Dim SectionCRCData As Byte() = DTVStream.Collections.PacketCollection.GetCRC32(SectionData)
                    For i As Integer = 0 To 3
                        ' Any mismatching byte abandons parsing; _IsCompleted stays False and the
                        ' parsed fields stay unchanged.
                        If SectionCRCData(i) <> StreamCRC(i) Then Exit Sub
                    Next i
                    ' Set before parsing, so a section that is cut short later still counts as
                    ' complete.
                    _IsCompleted = True

                    _TransportStreamId = BigEndianBitConverter.ToUInt16(SectionStream, 3)

                    ' Parsing limit: the end of the section, excluding the 4 CRC bytes.
                    Dim SectionDataEnd As Integer = InputSectionLength + 3 - 4
                    ' num_channels is byte 9, and channel records begin at byte 10.
                    Dim ChannelsCount As Byte = SectionStream(9)
                    Dim StartIndex As Integer = 10
                    ' With zero channels declared, the additional descriptors are not parsed
                    ' either.
                    If ChannelsCount > 0 Then
                        ' The loop counts entries already in Channels toward the declared number.
                        Do While Channels.Count < ChannelsCount
                            ' Each channel record has 32 fixed bytes before its descriptors.
                            If StartIndex + 32 > SectionDataEnd Then Exit Sub
                            Dim channel As New TVCTChannel
                            With channel
                                ' The short name is 14 bytes, which is seven UTF-16 big-endian
                                ' characters.
                                .ShortName = System.Text.Encoding.BigEndianUnicode.GetString(SectionStream, StartIndex, 14)
                                ' The 10-bit major number is the low 4 bits of byte 14 followed by
                                ' the top 6 bits of byte 15. For example, bytes F0 1C give major
                                ' 7.
                                .MajorChannelNumber = BigEndianBitConverter.ToUInt16(New Byte() {(SectionStream(StartIndex + 14) And 15) >> 2, (((SectionStream(StartIndex + 14) And 3) << 6) Or ((SectionStream(StartIndex + 15) And 252) >> 2))}, 0)
                                ' The 10-bit minor number is the low 2 bits of byte 15 followed by
                                ' byte 16. For example, 1C 01 gives minor 1.
                                .MinorChannelNumber = BigEndianBitConverter.ToUInt16(New Byte() {(SectionStream(StartIndex + 15) And 3), (SectionStream(StartIndex + 16))}, 0)
                                .ModulationMode = CType(SectionStream(StartIndex + 17), TVCTChannel.VCTChannelModulationMode)
                                .CarrierFrequency = BigEndianBitConverter.ToUInt32(SectionStream, StartIndex + 18)
                                .ChannelTSID = BigEndianBitConverter.ToUInt16(SectionStream, StartIndex + 22)
                                .ProgramNumber = BigEndianBitConverter.ToUInt16(SectionStream, StartIndex + 24)
                                .ETMLocation = (SectionStream(StartIndex + 26) And 192) >> 6
                                ' Each masked value converts to True when non-zero.
                                .AccessControlled = SectionStream(StartIndex + 26) And 32
                                .Hidden = SectionStream(StartIndex + 26) And 16
                                .HideGuide = SectionStream(StartIndex + 26) And 2
                                .ServiceType = SectionStream(StartIndex + 27) And 63
                                .SourceId = BigEndianBitConverter.ToUInt16(SectionStream, StartIndex + 28)
                            End With
                            ' The channel's descriptor length is the low 10 bits of bytes 30 and
                            ' 31.
                            Dim ChannelDescriptorsLength As UInt16 = BigEndianBitConverter.ToUInt16(SectionStream, StartIndex + 30) And 1023
                            StartIndex += 32
                            ' If the descriptors would pass the data end, parsing stops and this
                            ' channel is not added.
                            If StartIndex + ChannelDescriptorsLength > SectionDataEnd Then Exit Sub
                            If ChannelDescriptorsLength > 0 Then
                                Dim channelDescriptorIndex As Integer = StartIndex
                                Dim channelDescriptorsEnd As Integer = StartIndex + ChannelDescriptorsLength
                                ' Walks tag/length/payload entries and stops at a truncated one.
                                ' Tags for which ReturnNewDescriptor gives Nothing are skipped,
                                ' but the index still moves past them.
                                Do While channelDescriptorIndex + 2 <= channelDescriptorsEnd
                                    Dim descriptorTag As Byte = SectionStream(channelDescriptorIndex)
                                    Dim descriptorLength As Byte = SectionStream(channelDescriptorIndex + 1)
                                    If channelDescriptorIndex + 2 + descriptorLength > channelDescriptorsEnd Then Exit Do
                                    Dim descriptorDataStream As Byte() = New Byte(descriptorLength - 1) {}
                                    Array.Copy(SectionStream, channelDescriptorIndex + 2, descriptorDataStream, 0, descriptorLength)
                                    Dim newDescriptor As Object = DTVStream.Descriptors.Descriptor.ReturnNewDescriptor(descriptorTag, descriptorDataStream)
                                    If newDescriptor IsNot Nothing Then channel.Descriptors.Add(newDescriptor)
                                    channelDescriptorIndex += 2 + descriptorLength
                                Loop
                                ' Advances by the declared length even if the inner loop stopped
                                ' early.
                                StartIndex += ChannelDescriptorsLength
                            End If
                            ' Adding the channel raises ChannelAdded, which also sets
                            ' _IsCompleted.
                            _Channels.Add(channel)
                        Loop

                        If StartIndex + 2 > SectionDataEnd Then Exit Sub
                        ' After the channel records, a 10-bit additional descriptors length is
                        ' followed by descriptors parsed the same way as the channel descriptors.
                        Dim AdditionalDescriptorsLength As UInt16 = BigEndianBitConverter.ToUInt16(SectionStream, StartIndex) And 1023
                        StartIndex += 2
                        If StartIndex + AdditionalDescriptorsLength > SectionDataEnd Then Exit Sub
                        If AdditionalDescriptorsLength > 0 Then
                            Dim descriptorIndex As Integer = StartIndex
                            Dim descriptorsEnd As Integer = StartIndex + AdditionalDescriptorsLength
                            Do While descriptorIndex + 2 <= descriptorsEnd
                                Dim descriptorTag As Byte = SectionStream(descriptorIndex)
                                Dim descriptorLength As Byte = SectionStream(descriptorIndex + 1)
                                If descriptorIndex + 2 + descriptorLength > descriptorsEnd Then Exit Do
                                Dim descriptorDataStream As Byte() = New Byte(descriptorLength - 1) {}
                                Array.Copy(SectionStream, descriptorIndex + 2, descriptorDataStream, 0, descriptorLength)
                                Dim newDescriptor As Object = DTVStream.Descriptors.Descriptor.ReturnNewDescriptor(descriptorTag, descriptorDataStream)
                                If newDescriptor IsNot Nothing Then _AdditionalDescriptors.Add(newDescriptor)
                                descriptorIndex += 2 + descriptorLength
                            Loop
                        End If
                    End If
                End If
            End Sub
            Public Function GetPackets(ByVal IncrementVersion As Boolean) As DTVStream.Collections.PacketCollection
                Dim res As New DTVStream.Collections.PacketCollection
                Dim stream As Byte() = GetStream(IncrementVersion)
                ' Bytes 1 and 2 are still zero from GetStream. The length is counted over the
                ' Integer's four big-endian bytes, of which bytes 2 and 3 form the low 16 bits.
                ' For example, a 46-byte stream gives 47, which is written as F0 2F.
                Dim LengthBytes As Byte() = BigEndianBitConverter.GetBytes(stream.Length + 1)
                ' The OR with 0xF0 sets the syntax indicator, the private bit and the two reserved
                ' bits above the 12-bit length.
                LengthBytes(2) = LengthBytes(2) Or 240
                Array.Copy(LengthBytes, 2, stream, 1, 2)
                res.AddRange(DTVStream.Collections.PacketCollection.BuildSection(stream, TablePID.TVCT))
                Return res
            End Function
            Public Function Clone() As TVCT
                Return IClone()
            End Function
            Private Function IClone() As Object Implements ICloneable.Clone
                ' MemberwiseClone copies fields shallowly, so both collections are replaced with
                ' clones to keep the copy independent of the original.
                Dim res As TVCT = CType(MemberwiseClone(), TVCT)
                res._AdditionalDescriptors = _AdditionalDescriptors.Clone()
                res._Channels = _Channels.Clone()
                Return res
            End Function
            Private Function GetStream(ByVal IncrementVersion As Boolean) As Byte()
                ' The version is a 5-bit field, so it wraps from 31 back to 0.
                If IncrementVersion = True Then
                    If _VersionNumber = 31 Then
                        _VersionNumber = 0
                    Else
                        _VersionNumber += 1
                    End If
                End If
                ' Builds the 10-byte header; bytes 1, 2, 6, 7 and 8 stay zero here, and GetPackets
                ' fills the length later.
                Dim res As Byte() = New Byte(9) {}
                res(0) = TableId.TVCT

                res(3) = BigEndianBitConverter.GetBytes(_TransportStreamId)(0)
                res(4) = BigEndianBitConverter.GetBytes(_TransportStreamId)(1)

                ' 193 sets the two reserved bits and current_next_indicator. For example, version
                ' 3 gives 6 Or 193 = 199.
                res(5) = (_VersionNumber << 1) Or 193

                ' More than 255 channels makes the conversion to Byte overflow.
                res(9) = _Channels.Count

                Dim Position As Integer = res.Length

                For Each ch As TVCTChannel In _Channels

                    ' Grows the array by 32 fixed bytes plus this channel's descriptor bytes.
                    ReDim Preserve res(res.Length - 1 + 32 + ch.DescriptorsLength)

                    With ch
                        Dim ShortNameBytes As Byte() = System.Text.Encoding.BigEndianUnicode.GetBytes(.ShortName)
                        ' Names shorter than seven characters leave zero padding, because ReDim
                        ' fills new bytes with zeros.
                        Array.Copy(ShortNameBytes, 0, res, Position, ShortNameBytes.Length)
                        ' Reverses the parse packing: byte 14 is four reserved 1 bits and major
                        ' bits 9 to 6. Byte 15 is major bits 5 to 0 and minor bits 9 and 8. Major
                        ' 7 with minor 1 gives F0 1C 01.
                        res(Position + 14) = (BigEndianBitConverter.GetBytes(.MajorChannelNumber)(0) << 2) Or (BigEndianBitConverter.GetBytes(.MajorChannelNumber)(1) >> 6) Or 240
                        res(Position + 15) = (BigEndianBitConverter.GetBytes(.MajorChannelNumber)(1) << 2) Or (BigEndianBitConverter.GetBytes(.MinorChannelNumber)(0) And 3)
                        res(Position + 16) = BigEndianBitConverter.GetBytes(.MinorChannelNumber)(1)
                        res(Position + 17) = .ModulationMode
                        Array.Copy(BigEndianBitConverter.GetBytes(.CarrierFrequency), 0, res, Position + 18, 4)
                        Array.Copy(BigEndianBitConverter.GetBytes(.ChannelTSID), 0, res, Position + 22, 2)
                        Array.Copy(BigEndianBitConverter.GetBytes(.ProgramNumber), 0, res, Position + 24, 2)
                        ' 12 sets the two reserved bits 3 and 2, and the final 1 sets bit 0; the
                        ' flags fill bits 7 to 4 and bit 1.
                        res(Position + 26) = (.ETMLocation << 6) Or (If(.AccessControlled, 1, 0) << 5) Or (If(.Hidden, 1, 0) << 4) Or 12 Or (If(.HideGuide, 1, 0) << 1) Or 1
                        ' 192 sets the two reserved bits above the 6-bit service type.
                        res(Position + 27) = 192 Or (.ServiceType And 63)
                        Array.Copy(BigEndianBitConverter.GetBytes(.SourceId), 0, res, Position + 28, 2)
                        Dim DescriptorsLengthBytes As Byte() = BigEndianBitConverter.GetBytes(.DescriptorsLength)
                        ' The OR with 252 sets the six reserved bits above the 10-bit descriptor
                        ' length.
                        DescriptorsLengthBytes(0) = DescriptorsLengthBytes(0) Or 252
                        Array.Copy(DescriptorsLengthBytes, 0, res, Position + 30, 2)
                    End With
                    Position += 32
                    For Each d As DTVStream.Descriptors.Descriptor In ch.Descriptors
                        res(Position) = d.DescriptorTag
                        res(Position + 1) = d.DescriptorLength
                        Array.Copy(d.Data, 0, res, Position + 2, d.DescriptorLength)
                        ' The position advances by the length just written into the array.
                        Position += 2 + res(Position + 1)
                    Next
                Next

                ' Adds two bytes for the additional descriptors length field; each descriptor then
                ' grows the array by its own size.
                ReDim Preserve res(res.Length + 1)
                Dim AdditionalDescriptorsLengthBytes As Byte() = BigEndianBitConverter.GetBytes(AdditionalDescriptorsLength)
                AdditionalDescriptorsLengthBytes(0) = AdditionalDescriptorsLengthBytes(0) Or 252
                Array.Copy(AdditionalDescriptorsLengthBytes, 0, res, Position, 2)
                Position += 2
                For Each d As DTVStream.Descriptors.Descriptor In _AdditionalDescriptors
                    ReDim Preserve res(res.Length + 2 + d.DescriptorLength - 1)
                    res(Position) = d.DescriptorTag
                    res(Position + 1) = d.DescriptorLength
                    Array.Copy(d.Data, 0, res, Position + 2, d.DescriptorLength)
                    Position += 2 + res(Position + 1)
                Next

                Return res
            End Function
            ''' <summary>
            ''' Any Add to the collection marks the table as complete, including channels added in
            ''' code rather than parsed.
            ''' </summary>
            Private Sub _Channels_ChannelAdded() Handles _Channels.ChannelAdded
                _IsCompleted = True
            End Sub
            ''' <summary>
            ''' Only Add raises ChannelAdded; Remove and RemoveAt do not.
            ''' </summary>
            Public Class TVCTChannelCollection
                Inherits CollectionBase
                Implements ICloneable

                Default Public ReadOnly Property Item(ByVal index As Integer) As TVCTChannel
                    Get
                        Return CType(InnerList.Item(index), TVCTChannel)
                    End Get
                End Property
                Public Shadows ReadOnly Property Count As Integer
                    Get
                        Return InnerList.Count
                    End Get
                End Property

                Public Shadows Sub Add(ByVal Channel As TVCTChannel)
                    InnerList.Add(Channel)
                    RaiseEvent ChannelAdded()
                End Sub
                Public Shadows Sub Remove(ByVal Channel As TVCTChannel)
                    InnerList.Remove(Channel)
                End Sub
                Public Shadows Sub RemoveAt(ByVal index As Integer)
                    InnerList.RemoveAt(index)
                End Sub

                ''' <summary>
                ''' Returns the first channel with a matching program number, or Nothing when none
                ''' matches.
                ''' </summary>
                Public Function GetByProgramNumber(ByVal ProgramNumber As UInt16) As TVCTChannel
                    For Each ch As TVCTChannel In InnerList
                        If ch.ProgramNumber = ProgramNumber Then Return ch
                    Next
                    Return Nothing
                End Function

                Public Function Clone() As TVCTChannelCollection
                    Return IClone()
                End Function
                ''' <summary>
                ''' Channels are cloned into InnerList directly, so the copy raises no ChannelAdded
                ''' events.
                ''' </summary>
                Private Function IClone() As Object Implements ICloneable.Clone
                    Dim res As New TVCTChannelCollection
                    For Each ch As TVCTChannel In InnerList
                        res.InnerList.Add(ch.Clone())
                    Next
                    Return res
                End Function
                Friend Event ChannelAdded()
            End Class
            Public Class TVCTChannel
                Implements ICloneable
                Public Property ShortName As String
                Public Property MajorChannelNumber As UInt16
                Public Property MinorChannelNumber As UInt16
                Public Property ModulationMode As VCTChannelModulationMode
                Public Property CarrierFrequency As UInt32
                Public Property ChannelTSID As UInt16
                Public Property ProgramNumber As UInt16
                Public Property ETMLocation As VCTChannelETMLocation
                Public Property AccessControlled As Boolean
                Public Property Hidden As Boolean
                Public Property HideGuide As Boolean
                Public Property ServiceType As Byte
                Public Property SourceId As UInt16
                ''' <summary>
                ''' GetStream uses this value both to size the channel's space and to write its
                ''' 10-bit length field.
                ''' </summary>
                Public ReadOnly Property DescriptorsLength As UInt16
                    Get
                        Dim res As UInt16
                        For Each d As DTVStream.Descriptors.Descriptor In _Descriptors
                            res += 2 + d.DescriptorLength
                        Next
                        Return res
                    End Get
                End Property
                Friend _Descriptors As New DTVStream.Collections.DescriptorCollection
                Public ReadOnly Property Descriptors As DTVStream.Collections.DescriptorCollection
                    Get
                        Return _Descriptors
                    End Get
                End Property
                ''' <summary>
                ''' Holds a PMT reference that GetStream does not encode.
                ''' </summary>
                Public Property Tag As MPEGTables.PMT

                Public Function Clone() As TVCTChannel
                    Return IClone()
                End Function
                Private Function IClone() As Object Implements ICloneable.Clone
                    ' The channel gets its own descriptor collection, so changing the copy's
                    ' descriptors leaves the original unchanged.
                    Dim res As TVCTChannel = CType(MemberwiseClone(), TVCTChannel)
                    res._Descriptors = _Descriptors.Clone()
                    Return res
                End Function
                ''' <summary>
                ''' The values match the 2-bit ETM field; a parsed value of 3 has no named member.
                ''' </summary>
                Public Enum VCTChannelETMLocation As Integer
                    NoETM = 0
                    InThisPSIP = 1
                    SpecifiedByChannelTSID = 2
                End Enum
                ''' <summary>
                ''' Members take the values 0 to 5 in order. A parsed byte is cast directly, so
                ''' other values appear as unnamed members.
                ''' </summary>
                Public Enum VCTChannelModulationMode As Byte
                    Reserved
                    Analog
                    SCTE1
                    SCTE2
                    ATSC_8VSB
                    ATSC_16VSB
                End Enum
            End Class

        End Class

    End Class

End Class
