Imports System.Text

Partial Public Class DTVStream

    Partial Public Class Descriptors
        ''' <summary>
        ''' Smoothing_buffer_descriptor. (ISO 13818-1 Amendment 1 2003)
        ''' </summary>
        Public Class SmoothingBufferDescriptor
            Inherits Descriptor

            ''' <summary>
            ''' Tag byte that ReturnNewDescriptor matches on to build this type from a raw payload.
            ''' </summary>
            Public Const DESCRIPTOR_TAG As Byte = &H10

            Public Sub New(ByVal Data() As Byte)
                MyBase.New(DESCRIPTOR_TAG, Data)
            End Sub

            ''' <summary>
            ''' sb_leak_rate
            ''' <para>22 bits</para>
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public ReadOnly Property SBLeakRate() As UInt32
                Get
                    ' Masks off the top two bits of byte 0 and passes bytes 0 to 2, with a zero
                    ' leading byte, to MyMath.FormatUInt32, so the result keeps only 22 bits. The
                    ' payload must hold at least 3 bytes.
                    Return MyMath.FormatUInt32(0, Data(0) And &H3FI, Data(1), Data(2))
                End Get
            End Property

            ''' <summary>
            ''' sb_size
            ''' <para>22 bits</para>
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public ReadOnly Property SBSize() As UInt32
                Get
                    ' Same 22-bit layout as SBLeakRate, read from bytes 3 to 5. The payload must
                    ' therefore hold at least 6 bytes, although ReturnNewDescriptor does not check
                    ' the length for this tag.
                    Return MyMath.FormatUInt32(0, Data(3) And &H3FI, Data(4), Data(5))
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Stream_identifier_descriptor. (EN 300 468)
        ''' </summary>
        <Serializable()>
        Public Class StreamIdentifierDescriptor
            Inherits Descriptor

            Public Const DESCRIPTOR_TAG As Byte = &H52

            ''' <summary>
            ''' Filled by both constructors, so it always matches payload byte 0.
            ''' </summary>
            Private _ComponentTag As Byte

            Public ReadOnly Property ComponentTag() As Byte
                Get
                    Return _ComponentTag
                End Get
            End Property

            Public Sub New(ByVal Data() As Byte)
                MyBase.New(DESCRIPTOR_TAG, Data)
                ' Byte 0 of the payload is the component tag. An empty payload fails here, because
                ' ReturnNewDescriptor does not check the length for this tag.
                _ComponentTag = Data(0)
            End Sub

            Public Sub New(ByVal ComponentTag As Byte)
                ' Builds a one-byte payload, so GetBytes yields tag, length 1 and the component
                ' tag.
                MyBase.New(DESCRIPTOR_TAG, {ComponentTag})
                _ComponentTag = ComponentTag
            End Sub

        End Class

        ''' <summary>
        ''' Teletext_descriptor. (EN 300 468)
        ''' </summary>
        <Serializable()>
        Public Class TeletextDescriptor
            Inherits Descriptor

            Public Const DESCRIPTOR_TAG As Byte = &H56

            ''' <summary>
            ''' Three characters, indexes 0 to 2, read from payload bytes 0 to 2 and written back to
            ''' them by the setter.
            ''' </summary>
            Private _ISO639LanguageCode(2) As Char

            Public Property ISO639LanguageCode() As Char()
                Get
                    Return _ISO639LanguageCode
                End Get
                Set(ByVal value As Char())
                    _ISO639LanguageCode = value
                    ' The setter writes the three codes straight into the shared payload, so
                    ' GetBytes reflects the new language without rebuilding. The value must have
                    ' at least 3 elements.
                    _Data(0) = Asc(value(0))
                    _Data(1) = Asc(value(1))
                    _Data(2) = Asc(value(2))
                End Set
            End Property

            Private _TeletextType As Byte ' 5bits

            Public ReadOnly Property TeletextType() As Byte
                Get
                    Return _TeletextType
                End Get
            End Property

            Private _TeletextMagazineNumber As Byte ' 3bits

            Public ReadOnly Property TeletextMagazineNumber() As Byte
                Get
                    Return _TeletextMagazineNumber
                End Get
            End Property

            Private _TeletextPageNumber As Byte

            Public ReadOnly Property TeletextPageNumber() As Byte
                Get
                    Return _TeletextPageNumber
                End Get
            End Property

            Public Sub New(ByVal Data() As Byte)
                MyBase.New(DESCRIPTOR_TAG, Data)
                _ISO639LanguageCode(0) = ChrW(Data(0))
                _ISO639LanguageCode(1) = ChrW(Data(1))
                _ISO639LanguageCode(2) = ChrW(Data(2))
                ' Byte 3 packs the type into its top five bits and the magazine into its low
                ' three. For example, 0x4B gives type (0x48 >> 3) = 9 and magazine 3.
                _TeletextType = (Data(3) And &HF8) >> 3
                _TeletextMagazineNumber = Data(3) And &H7
                ' Byte 4 is the page number. ReturnNewDescriptor returns Nothing for payloads
                ' under 5 bytes, so these reads stay in range when built through it.
                _TeletextPageNumber = Data(4)
            End Sub

            Public Sub New(ByVal ISO639LanguageCode() As Char, ByVal TeletextType As Byte,
                      ByVal TeletextMagazineNumber As Byte, ByVal TeletextPageNumber As Byte)
                ' The base constructor gets an empty payload, which is replaced once the fields
                ' are known.
                MyBase.New(DESCRIPTOR_TAG, {})
                Me._ISO639LanguageCode = ISO639LanguageCode
                _TeletextType = TeletextType
                _TeletextMagazineNumber = TeletextMagazineNumber
                _TeletextPageNumber = TeletextPageNumber
                ' Rebuilds the five-byte layout the parsing constructor reads. Type 9 and magazine
                ' 3 give byte 3 = (9 << 3) Or 3 = 0x4B.
                _Data = {Asc(Me._ISO639LanguageCode(0)), Asc(Me._ISO639LanguageCode(1)), Asc(Me._ISO639LanguageCode(2)),
                    (TeletextType << 3) Or TeletextMagazineNumber, TeletextPageNumber}
            End Sub

        End Class

        ''' <summary>
        ''' Conditional_access_descriptor. (ISO 13818-1)
        ''' </summary>
        <System.Serializable()>
        Public Class ConditionalAccessDescriptor
            Inherits Descriptor
            Implements ICloneable

            Public Const DESCRIPTOR_TAG As Byte = &H9
            Private _CAsystemId As UInt16
            Private _CA_PID As UInt16
            Private _PrivateDataBytes As Byte()

            Public Sub New(ByVal Data As Byte())
                MyBase.New(DESCRIPTOR_TAG, Data)
                ' Bytes 0 and 1 form the CA system id, and bytes 2 and 3 carry the PID. The
                ' payload needs at least 4 bytes, because ReturnNewDescriptor does not check its
                ' length for this tag.
                _CAsystemId = MyMath.FormatUInt16(Data(0), Data(1))
                ' The AND with 0x1FFF keeps the 13 PID bits and drops the three bits above them.
                ' For example, bytes E1 00 give 0x0100.
                _CA_PID = MyMath.FormatUInt16(Data(2), Data(3)) And &H1FFF
                ' Everything after the first four bytes is private data. A 4-byte payload gives an
                ' empty array, and a 10-byte payload gives 6 bytes copied from index 4.
                _PrivateDataBytes = CType(Array.CreateInstance(GetType(Byte), Data.Length - 4), Byte())
                Array.ConstrainedCopy(Data, 4, _PrivateDataBytes, 0, Data.Length - 4)
            End Sub

            Public ReadOnly Property CASystemId() As UInt16
                Get
                    Return _CAsystemId
                End Get
            End Property

            Public Property CA_PID() As UInt16
                Get
                    Return _CA_PID
                End Get
                Set(ByVal value As UInt16)
                    _CA_PID = value
                    ' The setter rewrites payload bytes 2 and 3 through MyMath.GetBytesFromUInt16,
                    ' so GetBytes carries the new PID without a rebuild.
                    _Data(2) = MyMath.GetBytesFromUInt16(_CA_PID, True)
                    _Data(3) = MyMath.GetBytesFromUInt16(_CA_PID, False)
                End Set
            End Property

            Public ReadOnly Property PrivateDataBytes() As Byte()
                Get
                    Return _PrivateDataBytes
                End Get
            End Property

            ''' <summary>
            ''' This typed version hides the base Clone and routes through the interface method
            ''' below, so callers get a ConditionalAccessDescriptor without a cast.
            ''' </summary>
            Public Shadows Function Clone() As DTVStream.Descriptors.ConditionalAccessDescriptor
                Return CType(CType(Me, ICloneable).Clone(), DTVStream.Descriptors.ConditionalAccessDescriptor)
            End Function

            Private Overloads Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
                ' A new instance is parsed from a copy of the payload, so every field is rebuilt
                ' from the bytes, including a PID set earlier through CA_PID.
                Return New DTVStream.Descriptors.ConditionalAccessDescriptor(CType(_Data.Clone, Byte()))
            End Function

        End Class

        ''' <summary>
        ''' Base Descriptor
        ''' </summary>
        <System.Serializable()>
        Public Class Descriptor
            Implements ICloneable

            ' Code page 20269, which the name descriptors use, is not built into Mono; the
            ' CodePages provider supplies it.
            Shared Sub New()
                Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
            End Sub

            ''' <summary>
            ''' This is the factory that turns a tag and payload into the matching subclass. The
            ''' Clone methods also use it, so a clone comes back as the same subclass. Teletext,
            ''' logical channel and service location return Nothing when the payload is too short,
            ''' so callers must handle Nothing. Every other listed tag is constructed whatever its
            ''' length.
            ''' </summary>
            Public Shared Function ReturnNewDescriptor(ByVal DescriptorTag As Byte, ByVal Data As Byte()) As Object
                Select Case DescriptorTag
                    Case VideoStreamDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.VideoStreamDescriptor(Data)
                    Case RegistrationDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.RegistrationDescriptor(Data)
                    Case DataStreamAlignmentDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.DataStreamAlignmentDescriptor(Data)
                    Case ConditionalAccessDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.ConditionalAccessDescriptor(Data)
                    Case ISO639LanguageDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.ISO639LanguageDescriptor(Data)
                    Case SmoothingBufferDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.SmoothingBufferDescriptor(Data)
                    Case CarouselIdentifierDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.CarouselIdentifierDescriptor(Data)
                    Case AssociationTagDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.AssociationTagDescriptor(Data)
                    Case NetworkNameDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.NetworkNameDescriptor(Data)
                    Case ServiceListDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.ServiceListDescriptor(Data)
                    Case SatelliteDeliverySystemDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.SatelliteDeliverySystemDescriptor(Data)
                    Case ServiceDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.ServiceDescriptor(Data)
                    Case TeletextDescriptor.DESCRIPTOR_TAG
                        ' The teletext constructor reads bytes 0 to 4, hence the minimum of 5.
                        If Data.Length < 5 Then
                            Return Nothing
                        Else
                            Return New DTVStream.Descriptors.TeletextDescriptor(Data)
                        End If
                    Case StreamIdentifierDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.StreamIdentifierDescriptor(Data)
                    Case CAIdentifierDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.CAIdentifierDescriptor(Data)
                    Case LocalTimeOffsetDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.LocalTimeOffsetDescriptor(Data)
                    Case TerrestrialDeliverySystemDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.TerrestrialDeliverySystemDescriptor(Data)
                    Case FrequencyListDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.FrequencyListDescriptor(Data)
                    Case MHPDataBroadcastIdDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.MHPDataBroadcastIdDescriptor(Data)
                    Case ApplicationSignallingDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.ApplicationSignallingDescriptor(Data)
                    Case T2DeliverySystemDescriptor.DESCRIPTOR_TAG
                        Return New DTVStream.Descriptors.T2DeliverySystemDescriptor(Data)
                    Case LogicalChannelDescriptor.DESCRIPTOR_TAG
                        ' Payloads under 4 bytes give Nothing instead of an instance.
                        If Data.Length < 4 Then
                            Return Nothing
                        Else
                            Return New DTVStream.Descriptors.LogicalChannelDescriptor(Data)
                        End If
                    Case ServiceLocationDescriptor.DESCRIPTOR_TAG
                        If Data.Length < 4 Then
                            Return Nothing
                        Else
                            Return New DTVStream.Descriptors.ServiceLocationDescriptor(Data)
                        End If
                    Case Else
                        ' An unknown tag still becomes a plain Descriptor, so its bytes survive
                        ' and can be re-emitted through GetBytes.
                        Return New Descriptor(DescriptorTag, Data)
                End Select
            End Function

            Private _DescriptorTag As Byte
            ''' <summary>
            ''' This is Friend so that subclass setters and constructors can write the payload
            ''' directly. It defaults to an empty array, but the constructor replaces it with the
            ''' array passed in, which is stored without copying.
            ''' </summary>
            Friend _Data As Byte() = New Byte() {}
            Public Sub New(ByVal DescriptorTag As Byte, ByVal Data As Byte())
                _DescriptorTag = DescriptorTag
                _Data = Data
            End Sub

            Public ReadOnly Property DescriptorTag() As Byte
                Get
                    Return _DescriptorTag
                End Get
            End Property

            Public ReadOnly Property DescriptorLength() As Byte
                Get
                    ' The length is taken from the current payload, not stored, so it follows any
                    ' rebuild of _Data. A payload longer than 255 bytes makes CByte throw.
                    Return CByte(_Data.Length)
                End Get
            End Property

            Public ReadOnly Property Data() As Byte()
                Get
                    Return _Data
                End Get
            End Property

            Public Function GetBytes() As Byte()
                ' An upper bound of Length + 1 gives Length + 2 bytes: tag, length, then payload.
                ' A 3-byte payload yields a 5-byte array.
                Dim Bytes(1 + _Data.Length - 1 + 1) As Byte
                Bytes(0) = _DescriptorTag
                Bytes(1) = DescriptorLength
                Array.Copy(_Data, 0, Bytes, 2, _Data.Length)
                Return Bytes
            End Function

            Public Function Clone() As Object Implements System.ICloneable.Clone
                ' A copy of the payload, so that a setter writing into it leaves the original alone.
                Return ReturnNewDescriptor(_DescriptorTag, CType(_Data.Clone, Byte()))
            End Function

        End Class

        ''' <summary>
        ''' Descriptor containing a language ISO639 code and the audio type
        ''' </summary>
        <System.Serializable()>
        Public Class ISO639LanguageDescriptor
            Inherits [Descriptor]

            Public Const DESCRIPTOR_TAG As Byte = &HA


            ''' <summary>
            ''' Represents a collection of language elements
            ''' </summary>
            <System.Serializable()> Public Class LanguageCollection
                Inherits CollectionBase

                ''' <summary>
                ''' The index is untyped and converted with CInt, so any numeric value is accepted.
                ''' </summary>
                Default Public ReadOnly Property Item(ByVal index) As Language
                    Get
                        Return CType(list(CInt(index)), Language)
                    End Get
                End Property

                Public ReadOnly Property Count() As Integer
                    Get
                        Return MyBase.Count
                    End Get
                End Property

                ''' <summary>
                ''' The owning descriptor handles this event to regenerate its payload after each
                ''' addition.
                ''' </summary>
                Public Event LanguageAdded(ByVal newLanguage As Language)

                ''' <summary>
                ''' Shadows hides the base Add so that every addition goes through here and raises
                ''' LanguageAdded.
                ''' </summary>
                Shadows Sub Add(ByVal newLanguage As Language)
                    list.Add(newLanguage)
                    RaiseEvent LanguageAdded(newLanguage)
                End Sub

            End Class

            ''' <summary>
            ''' Represents and ISO639 language code and its audio type 
            ''' </summary>
            <System.Serializable()> Public Class Language
                Private lISO639LanguageCode(2) As Char
                Public ReadOnly Property ISO639LanguageCode() As Char()
                    Get
                        Return lISO639LanguageCode
                    End Get
                End Property

                Private lAudioType As Byte
                Public ReadOnly Property AudioType() As Byte
                    Get
                        Return lAudioType
                    End Get
                End Property

                Sub New(ByVal ISO639LanguageCode() As Char, ByVal AudioType As Byte)
                    Me.lISO639LanguageCode = ISO639LanguageCode
                    lAudioType = AudioType
                End Sub

            End Class


            ''' <summary>
            ''' WithEvents wires LanguageAdded below to this collection as soon as it is assigned,
            ''' including during parsing.
            ''' </summary>
            Private WithEvents _Languages As LanguageCollection

            Public ReadOnly Property Languages() As LanguageCollection
                Get
                    Return _Languages
                End Get
            End Property

            Sub New(ByVal Data() As Byte)
                MyBase.New(DESCRIPTOR_TAG, Data)
                _Languages = New LanguageCollection

                ' Each language takes 4 bytes: three code characters, then the audio type. An
                ' 8-byte payload yields two languages, at offsets 0 and 4.
                For i As Byte = 0 To Data.Length - 1 Step 4
                    Dim LanguageISO639Code(2) As Char
                    LanguageISO639Code(0) = Chr(Data(i))
                    LanguageISO639Code(1) = Chr(Data(i + 1))
                    LanguageISO639Code(2) = Chr(Data(i + 2))
                    Dim audioType As Byte = Data(i + 3)
                    ' Each Add fires LanguageAdded, so after the loop _Data has been regenerated
                    ' from the collection instead of being the array passed in.
                    _Languages.Add(New Language(LanguageISO639Code, audioType))
                Next
            End Sub

            Sub New()
                ' Starts with an empty payload. Languages added later fill it through the handler.
                MyBase.New(DESCRIPTOR_TAG, New Byte() {})
                _Languages = New LanguageCollection
            End Sub

            Private Sub LanguageAdded(ByVal newLanguage As Language) Handles _Languages.LanguageAdded
                ' The whole payload is rebuilt from all languages on each addition, so its length
                ' is always Count × 4. Three languages give 12 bytes.
                Dim newData(0 To _Languages.Count * 4 - 1) As Byte
                For i As Integer = 0 To _Languages.Count - 1
                    newData(i * 4) = Asc(_Languages(i).ISO639LanguageCode(0))
                    newData((i * 4) + 1) = Asc(_Languages(i).ISO639LanguageCode(1))
                    newData((i * 4) + 2) = Asc(_Languages(i).ISO639LanguageCode(2))
                    newData((i * 4) + 3) = _Languages(i).AudioType
                Next
                ' Replacing _Data changes DescriptorLength and GetBytes at once.
                _Data = newData
            End Sub

        End Class

        ''' <summary>
        ''' Network_name_descriptor. (DVB SI)
        ''' </summary>
        <System.Serializable()>
        Public Class NetworkNameDescriptor
            Inherits Descriptor

            Public Const DESCRIPTOR_TAG As Byte = &H40

            Private _NetworkName As String

            Public Sub New(ByVal Data() As Byte)
                MyBase.New(DESCRIPTOR_TAG, Data)
                ' The whole payload is the name, decoded with code page 20269, which the shared
                ' constructor of Descriptor registers.
                _NetworkName = Encoding.GetEncoding(20269).GetString(Data)
            End Sub

            Public Sub New(ByVal NetworkName As String)
                MyBase.New(DESCRIPTOR_TAG, {})
                _NetworkName = NetworkName
                ' The name is encoded with the same code page the parsing constructor uses, so the
                ' bytes read back as the same text.
                _Data = Encoding.GetEncoding(20269).GetBytes(_NetworkName)
            End Sub

            Public ReadOnly Property NetworkName() As String
                Get
                    Return _NetworkName
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Satellite_delivery_system_descriptor. (EN 300 468)
        ''' </summary>
        <Serializable()>
        Public Class SatelliteDeliverySystemDescriptor
            Inherits Descriptor

            Public Const DESCRIPTOR_TAG As Byte = &H43

            Private _Frequency As Decimal
            ''' <summary>
            ''' In MHz
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property Frequency() As Decimal
                Get
                    Return _Frequency
                End Get
                Set(ByVal value As Decimal)
                    _Frequency = value
                End Set
            End Property

            Private _OrbitalPosition As Decimal
            ''' <summary>
            ''' In Degrees
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property OrbitalPosition() As Decimal
                Get
                    Return _OrbitalPosition
                End Get
                Set(ByVal value As Decimal)
                    _OrbitalPosition = value
                End Set
            End Property

            Private _WestEastFlag As Byte
            Public Property WestEastFlag() As Byte
                Get
                    Return _WestEastFlag
                End Get
                Set(ByVal value As Byte)
                    _WestEastFlag = value
                End Set
            End Property

            Public Enum Polarizations As Byte
                Linear_Horizontal
                Linear_Vertical
                Circular_Left
                Circular_Right
            End Enum

            Private _Polarization As Polarizations
            Public Property Polarization() As Polarizations
                Get
                    Return _Polarization
                End Get
                Set(ByVal value As Polarizations)
                    _Polarization = value
                End Set
            End Property

            Public Enum ModulationSystems As Byte
                DVBS
                DVBS2
            End Enum

            Private _ModulationSystem As ModulationSystems
            Public Property ModulationSystem() As ModulationSystems
                Get
                    Return _ModulationSystem
                End Get
                Set(ByVal value As ModulationSystems)
                    _ModulationSystem = value
                End Set
            End Property

            Public Enum ModulationTypes As Byte
                Auto
                QPSK
                [_8PSK]
                [_16QAM]
            End Enum

            Private _ModulationType As ModulationTypes
            Public Property ModulationType() As ModulationTypes
                Get
                    Return _ModulationType
                End Get
                Set(ByVal value As ModulationTypes)
                    _ModulationType = value
                End Set
            End Property

            Private _SymbolRate As Decimal
            ''' <summary>
            ''' In Msymbols/s
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property SymbolRate() As Decimal
                Get
                    Return _SymbolRate
                End Get
                Set(ByVal value As Decimal)
                    _SymbolRate = value
                End Set
            End Property

            Private _FEC As Byte
            Public Property FEC() As Byte
                Get
                    Return _FEC
                End Get
                Set(ByVal value As Byte)
                    _FEC = value
                End Set
            End Property

            Private _RollOff As Byte
            Public Property RollOff() As Byte
                Get
                    Return _RollOff
                End Get
                Set(ByVal value As Byte)
                    _RollOff = value
                End Set
            End Property

            Public Sub New(ByVal Data() As Byte)
                MyBase.New(DESCRIPTOR_TAG, Data)
                ' All fields come from the 11-byte payload. The bytes are decoded from packed
                ' decimal digits, two per byte.
                SetValuesFromData(Data)
            End Sub

            Public Sub New(
          ByVal Frequency As Decimal,
          ByVal OrbitalPosition As Decimal,
          ByVal WestEastFlag As Byte,
          ByVal Polarization As Polarizations,
          ByVal RollOff As Byte,
          ByVal ModulationSystem As ModulationSystems,
          ByVal ModulationType As ModulationTypes,
          ByVal SymbolRate As Decimal,
          ByVal FEC As Byte)
                MyBase.New(DESCRIPTOR_TAG, {})
                ' The 11-byte layout is bytes 0 to 3 frequency, 4 and 5 orbital position, 6 flags,
                ' and 7 to 10 symbol rate with FEC in the low nibble of byte 10.
                Dim newData(0 To 10) As Byte
                ' Scaling by 100000 turns the decimal frequency into an 8-digit integer, and the
                ' first four BCD bytes go to offsets 0 to 3.
                Array.Copy(MyMath.ToBCDbytes(Frequency * 100000, 8), newData, 4)
                ' One decimal place is kept. For example, 19.2 becomes 192, stored as four digits
                ' in bytes 4 and 5.
                Array.Copy(MyMath.ToBCDbytes(OrbitalPosition * 10, 4), 0, newData, 4, 2)
                ' Bit 7 is the west/east flag, and bits 6 and 5 are the polarization.
                Dim b6 As Byte = (WestEastFlag << 7) Or (Polarization << 5)
                ' Roll-off occupies bits 4 and 3 only for DVB-S2. For DVB-S those bits stay zero,
                ' matching the decoder, which then reports roll-off 0.
                If ModulationSystem = ModulationSystems.DVBS2 Then b6 = b6 Or (RollOff << 3)
                newData(6) = b6 Or (ModulationSystem << 2) Or ModulationType
                ' The symbol rate is scaled by 100000 to 8 digits, and the last digit shares byte
                ' 10 with FEC.
                Dim bSymRate As Byte() = MyMath.ToBCDbytes(SymbolRate * 10000 * 10, 8)
                ' FEC is OR'd into the low nibble of the last BCD byte, so it must fit in four
                ' bits and the last digit must sit in the high nibble.
                bSymRate(3) = bSymRate(3) Or FEC
                Array.Copy(bSymRate, 0, newData, 7, 4)
                _Data = newData
                ' Reading the fields back from the freshly built bytes makes the properties show
                ' the values as encoded, after scaling and BCD.
                SetValuesFromData(newData)
            End Sub

            ''' <summary>
            ''' Each byte holds two decimal digits, high nibble first. Hex exposes the digits, and a
            ''' value below 10 is handled as a single low digit. For bytes 01 17 27 60, the
            ''' frequency is 10 + 1.7 + 0.027 + 0.0006 = 11.7276.
            ''' </summary>
            Private Sub SetValuesFromData(ByVal data As Byte())

                Dim freq As Decimal
                If data(0).ToString.Length < 2 Then
                    freq = data(0) * 10
                Else
                    freq = CDec(Hex(data(0)).Substring(0, 1)) * 100 + CDec(Hex(data(0)).Substring(1, 1)) * 10
                End If
                If data(1).ToString.Length < 2 Then
                    freq += data(1) * 0.1
                Else
                    freq += CDec(Hex(data(1)).Substring(0, 1)) + CDec(Hex(data(1)).Substring(1, 1)) * 0.1
                End If
                If data(2).ToString.Length < 2 Then
                    freq += data(2) * 0.001
                Else
                    freq += CDec(Hex(data(2)).Substring(0, 1)) * 0.01 + CDec(Hex(data(2)).Substring(1, 1)) * 0.001
                End If
                If data(3).ToString.Length < 2 Then
                    freq += data(3) * 0.00001
                Else
                    freq += CDec(Hex(data(3)).Substring(0, 1)) * 0.0001 + CDec(Hex(data(3)).Substring(1, 1)) * 0.00001
                End If
                _Frequency = freq

                ' Same digit rule over bytes 4 and 5. For example, 01 92 gives 10 + 9.2 = 19.2.
                Dim oPos As Decimal
                If data(4).ToString.Length < 2 Then
                    oPos = data(4) * 10
                Else
                    oPos = CDec(Hex(data(4)).Substring(0, 1)) * 100 + CDec(Hex(data(4)).Substring(1, 1)) * 10
                End If
                If data(5).ToString.Length < 2 Then
                    oPos += data(5) * 0.1
                Else
                    oPos += CDec(Hex(data(5)).Substring(0, 1)) + CDec(Hex(data(5)).Substring(1, 1)) * 0.1
                End If
                _OrbitalPosition = oPos

                ' These unpack the bit fields the second constructor packs. For example, 0x85
                ' gives west/east 1, polarization 0, system DVBS2, roll-off 0 and type QPSK.
                _WestEastFlag = CByte((data(6) And &H80) >> 7)
                _Polarization = CByte((data(6) And &H60) >> 5)
                _ModulationSystem = CByte((data(6) And &H4) >> 2)
                ' The roll-off bits are read only for DVB-S2. Otherwise they are reported as 0
                ' whatever they hold.
                If _ModulationSystem = ModulationSystems.DVBS2 Then
                    _RollOff = CByte((data(6) And &H18) >> 3)
                Else
                    _RollOff = 0
                End If
                _ModulationType = CByte(data(6) And &H3)

                ' Bytes 7 to 9 give the first six digits. For example, 02 75 00 decodes to 20 +
                ' 7.5 + 0 = 27.5.
                Dim symbolR As Decimal
                If data(7).ToString.Length < 2 Then
                    symbolR = data(7) * 10
                Else
                    symbolR = CDec(Hex(data(7)).Substring(0, 1)) * 100 + CDec(Hex(data(7)).Substring(1, 1)) * 10
                End If
                If data(8).ToString.Length < 2 Then
                    symbolR += data(8) * 0.1
                Else
                    symbolR += CDec(Hex(data(8)).Substring(0, 1)) + CDec(Hex(data(8)).Substring(1, 1)) * 0.1
                End If
                If data(9).ToString.Length < 2 Then
                    symbolR += data(9) * 0.001
                Else
                    symbolR += CDec(Hex(data(9)).Substring(0, 1)) * 0.01 + CDec(Hex(data(9)).Substring(1, 1)) * 0.001
                End If
                ' Only the high nibble of byte 10 is a symbol rate digit. For example, 0x23 adds
                ' 0.0002, while 0x03 adds nothing.
                If data(10) > 15 Then symbolR += CDec(Hex(data(10)).Substring(0, 1)) * 0.0001
                _SymbolRate = symbolR

                If data(10).ToString.Length < 2 Then ' only some DTVStreamers map FEC without the 0000 at the beggining
                    _FEC = data(10)
                Else
                    _FEC = data(10) And &HF
                End If
            End Sub

        End Class

        <System.Serializable()>
        Partial Public Class ServiceDescriptor
            Inherits Descriptor

            Public Const DESCRIPTOR_TAG As Byte = &H48

            Private _ServiceType As Byte

            Public ReadOnly Property ServiceType() As Byte
                Get
                    Return _ServiceType
                End Get
            End Property

            ''' <summary>
            ''' This counts characters of the decoded string, which after parsing equals the clamped
            ''' byte count read.
            ''' </summary>
            Public ReadOnly Property ServiceProviderNameLength() As Byte
                Get
                    Return CByte(_ServiceProviderName.Length)
                End Get
            End Property

            Private _ServiceProviderName As String = ""
            Public Property ServiceProviderName() As String
                Get
                    Return _ServiceProviderName
                End Get
                Set(ByVal value As String)
                    _ServiceProviderName = value
                    ' OnNameChange is called after each name change, so any work tied to the name
                    ' runs with the new value already stored.
                    OnNameChange()
                End Set
            End Property

            Public ReadOnly Property ServiceNameLength() As Byte
                Get
                    Return CByte(_ServiceName.Length)
                End Get
            End Property

            Private _ServiceName As String = ""
            Public Property ServiceName() As String
                Get
                    Return _ServiceName
                End Get
                Set(ByVal value As String)
                    _ServiceName = value
                    OnNameChange()
                End Set
            End Property

            Public Sub New(ByVal Data() As Byte)
                MyBase.New(DESCRIPTOR_TAG, Data)

                ' Each step checks the remaining length first, so short payloads leave the later
                ' fields at their defaults: type 0 and empty names.
                If Data.Length > 0 Then _ServiceType = Data(0)
                If Data.Length < 2 Then Exit Sub
                Dim ProviderNameLength As Byte = Data(1)
                ' A declared provider length that runs past the end is clamped to the bytes left.
                ' For example, a 4-byte payload declaring 3 reads only 2.
                If 2 + ProviderNameLength > Data.Length Then ProviderNameLength = CByte(Data.Length - 2)
                _ServiceProviderName = Encoding.GetEncoding(20269).GetString(Data, 2, ProviderNameLength)
                ' With no byte left for the service name length, the service name stays empty.
                If 2 + ProviderNameLength >= Data.Length Then Exit Sub
                Dim NameLength As Byte = Data(2 + ProviderNameLength)
                ' The service name length is clamped the same way. For example, the payload 01 03
                ' 'A' 'B' 'C' 02 'X' 'Y' gives type 1, provider "ABC" and name "XY", read from
                ' offset 6.
                If 3 + ProviderNameLength + NameLength > Data.Length Then NameLength = CByte(Data.Length - 3 - ProviderNameLength)
                _ServiceName = Encoding.GetEncoding(20269).GetString(Data, 3 + ProviderNameLength, NameLength)
            End Sub


        End Class

    End Class

End Class
