Imports MyClasses.DTVStream
Imports MyClasses.DTVStream.Collections
Imports MyClasses.DTVStream.MPEGTables
Imports MyClasses.DTVStream.DVBTables
Imports MyClasses.DTVStream.ATSCTables
Imports MyClasses.DTVStream.Descriptors
Imports MyControls.TreeListView

Partial Public Class OutputStreamView
    Inherits StreamView

#Region "Initializers"
    ''' <summary>
    ''' Exchanges program number (if appropriate) in: PAT, PMT, SDT, NIT, TVCT/CVCT
    ''' </summary>
    Public Function ChangeProgramNumber(PMT As PMT, NewProgN As UShort) As PMT
        'Program number from PAT:
        Dim Items = Stream.PAT.AssociationTable.GetByProgramNumber(PMT.ProgramNumber).GetByPID(PMT.PID)
        ' The PAT query above uses the old program number and PID, so PMT.ProgramNumber must only
        ' be changed after it.
        For Each item As PAT.ProgramAssociationCls In Items
            ' Several sources can share a program number and PID, so the PAT entry is picked by
            ' source and original program number. Only the first match is changed.
            If item.Tag.From = PMT.Tag.From AndAlso item.Tag.OriginalProgramNumber = PMT.Tag.OriginalProgramNumber Then
                item.ProgramNumber = NewProgN
                Exit For
            End If
        Next
        'Program number from PMT:
        PMT.ProgramNumber = NewProgN
        ' The key is built after the change, so it carries the new number: "PMT" plus PID and
        ' program number padded to four digits, e.g. PID 256 and program 3 give "PMT02560003".
        LastExpandedNodesSec.Add("PMT" & Format(PMT.PID, "0000") & Format(PMT.ProgramNumber, "0000"))
        'Program number from SDT:
        Select Case Standard
            Case DTVStandard.DVB

                For Each _ServiceDescription As SDT.ServiceDescriptionCls In Stream.SDT.Services
                    ' SDT, NIT and VCT entries are matched by reference to this PMT, not by id, so
                    ' the old number is not needed here.
                    If _ServiceDescription.Tag Is PMT Then
                        _ServiceDescription.ServiceId = NewProgN
                        Exit For
                    End If
                Next
                'Program number from NIT
                If Stream.NIT.TransportStreams.Count > 0 Then
                    Dim _servicelist As ServiceListDescriptor
                    ' Only the first transport stream of the NIT is searched for service list and
                    ' logical channel descriptors.
                    For Each _Descriptor As Descriptor In Stream.NIT.TransportStreams(0).Descriptors
                        If TypeOf (_Descriptor) Is ServiceListDescriptor Then
                            _servicelist = _Descriptor
                            For Each _service As ServiceListDescriptor.Service In _servicelist.Services
                                If _service.Tag Is PMT Then
                                    _service.ServiceId = NewProgN
                                    Exit For
                                End If
                            Next
                        ElseIf TypeOf (_Descriptor) Is LogicalChannelDescriptor Then
                            Dim _lcn As LogicalChannelDescriptor = _Descriptor
                            For Each _ch As LogicalChannelDescriptor.Service In _lcn.Services
                                If _ch.Tag Is PMT Then
                                    _ch.ServiceId = NewProgN
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
            Case DTVStandard.ATSC

                ' TVCT has priority; CVCT is only updated when there is no TVCT.
                If Not Stream.TVCT Is Nothing Then
                    'Cable
                    For Each channel As TVCT.TVCTChannel In Stream.TVCT.Channels
                        If channel.Tag Is PMT Then
                            channel.ProgramNumber = NewProgN
                            Exit For
                        End If
                    Next
                ElseIf Not Stream.CVCT Is Nothing Then
                    'Terrestrial
                    For Each channel As CVCT.CVCTChannel In Stream.CVCT.Channels
                        If channel.Tag Is PMT Then
                            channel.ProgramNumber = NewProgN
                            Exit For
                        End If
                    Next
                End If
        End Select
        Return PMT
    End Function
    ''' <summary>
    ''' Exchanges PMT (if appropriate) in: PAT
    ''' </summary>
    Public Function ChangePMTPID(PMT As PMT, NewPID As UShort) As PMT
        'La modifica della program number fa scattare innanzitutto changeprogramnumber(helper), 
        '(quindi la modifica della ProgramAssociation SOLO se è stata dettato dall'utente (invarianza delle altre strutture refereneziate)
        'Program number from PAT:
        Dim Items = Stream.PAT.AssociationTable.GetByProgramNumber(PMT.ProgramNumber).GetByPID(PMT.PID)
        ' The PAT query uses the old PID, so PMT.PID is assigned only after this loop.
        For Each item As PAT.ProgramAssociationCls In Items
            If item.Tag.From = PMT.Tag.From AndAlso item.Tag.OriginalProgramNumber = PMT.Tag.OriginalProgramNumber Then
                item.PID = NewPID
                Exit For
            End If
        Next
        PMT.PID = NewPID
        'From PMT
        LastExpandedNodesSec.Add("PMT" & Format(PMT.PID, "0000") & Format(PMT.ProgramNumber, "0000"))
        Return PMT
    End Function
    ''' <summary>
    ''' Change service name in: SDT, NIT, TVCT/CVCT
    ''' </summary>
    Public Sub ChangePMTServiceName(PMT As PMT, NewServiceName As String)
        ' The name is stored on the tag first. ChangePMTProviderName reads it to decide whether
        ' the service descriptor may be removed.
        PMT.Tag.ServiceName = NewServiceName
        Select Case Standard
            Case DTVStandard.DVB
                'SDT
                Dim service As SDT.ServiceDescriptionCls
                For Each _service As SDT.ServiceDescriptionCls In OutputStream.SDT.Services
                    If _service.Tag Is PMT Then
                        service = _service
                        Exit For
                    End If
                Next
                ' A missing SDT entry is created with the current program number and tagged with
                ' this PMT, so later changes find it by reference.
                If service Is Nothing Then
                    service = New SDT.ServiceDescriptionCls
                    service.ServiceId = PMT.ProgramNumber
                    service.Tag = PMT
                    OutputStream.SDT.Services.Add(service)
                End If
                Dim servicedscr As ServiceDescriptor
                ' The descriptor is removed only when both the service name and the provider name
                ' would be empty.
                For Each dscr As Descriptor In service.Descriptors
                    If TypeOf dscr Is ServiceDescriptor Then
                        servicedscr = dscr
                        If NewServiceName.Length = 0 Then
                            If PMT.Tag.ProviderName Is Nothing OrElse PMT.Tag.ProviderName.Length = 0 Then
                                'no provider and no servicename means we must erase this descriptor
                                service.Descriptors.Remove(dscr)
                                ' Leaving the loop right after Remove keeps the enumeration from
                                ' continuing over the changed collection.
                                Exit For
                            End If
                        End If
                    End If
                Next
                ' Service type: the NIT service list type when it lists this PMT, else 1. With no
                ' NIT at all, 2 when the PMT has no video. With a NIT that does not list the PMT,
                ' it stays 1 and video is not checked.
                If servicedscr Is Nothing Then
                    'no current descriptor: create it
                    'We need to define whether the PMT refer to an Audio radio or a Tv channel
                    Dim [type] As Byte = 1 'Default: Digital television service (tv)
                    If Stream.NIT.TransportStreams.Count > 0 Then
                        Dim _servicelist As ServiceListDescriptor
                        For Each _Descriptor As Descriptor In Stream.NIT.TransportStreams(0).Descriptors
                            If TypeOf (_Descriptor) Is ServiceListDescriptor Then
                                _servicelist = _Descriptor
                                For Each _service As ServiceListDescriptor.Service In _servicelist.Services
                                    If _service.Tag Is PMT Then
                                        [type] = _service.ServiceType
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    Else
                        'No NIT. We must guess whether the service is or not a Tv:
                        If PMT.ProgramDefinitions.GetVideo Is Nothing Then [type] = DVBServiceType.Digital_Radio_Sound_Service 'Digital audio-only stream
                    End If
                    ' The new descriptor carries only the service name; the provider name is left
                    ' empty.
                    service.Descriptors.Add(New ServiceDescriptor([type], "", NewServiceName))
                Else
                    servicedscr.ServiceName = NewServiceName
                End If
            Case DTVStandard.ATSC
                ' Unlike ChangeProgramNumber, a table is used only once completed. If the TVCT
                ' exists but is not completed, the CVCT is tried.
                If Not Stream.TVCT Is Nothing AndAlso Stream.TVCT.IsCompleted Then
                    For Each channel As TVCT.TVCTChannel In Stream.TVCT.Channels
                        If channel.Tag Is PMT Then
                            channel.ShortName = NewServiceName
                            Exit For
                        End If
                    Next
                ElseIf Not Stream.CVCT Is Nothing AndAlso Stream.CVCT.IsCompleted Then
                    For Each channel As CVCT.CVCTChannel In Stream.CVCT.Channels
                        If channel.Tag Is PMT Then
                            channel.ShortName = NewServiceName
                            Exit For
                        End If
                    Next
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Change provider name in: SDT
    ''' </summary>
    Public Sub ChangePMTProviderName(PMT As PMT, NewProviderName As String)
        ' The name is stored on the tag first. ChangePMTServiceName reads it to decide whether the
        ' service descriptor may be removed.
        PMT.Tag.ProviderName = NewProviderName
        'SDT
        Dim service As SDT.ServiceDescriptionCls
        For Each _service As SDT.ServiceDescriptionCls In OutputStream.SDT.Services
            If _service.Tag Is PMT Then
                service = _service
                Exit For
            End If
        Next
        If service Is Nothing Then
            service = New SDT.ServiceDescriptionCls
            service.ServiceId = PMT.ProgramNumber
            service.Tag = PMT
            OutputStream.SDT.Services.Add(service)
        End If
        Dim servicedscr As ServiceDescriptor
        For Each dscr As Descriptor In service.Descriptors
            If TypeOf dscr Is ServiceDescriptor Then
                servicedscr = dscr
                If NewProviderName.Length = 0 Then
                    If PMT.Tag.ServiceName Is Nothing OrElse PMT.Tag.ServiceName.Length = 0 Then
                        'no provider and no servicename means we must erase this descriptor
                        service.Descriptors.Remove(dscr)
                        Exit For
                    End If
                End If
            End If
        Next
        If servicedscr Is Nothing Then
            'no current descriptor: create it
            'We need to define whether the PMT refer to an Audio radio or a Tv channel
            Dim [type] As Byte = 1 'Default: Digital television service (tv)
            If Stream.NIT.TransportStreams.Count > 0 Then
                Dim _servicelist As ServiceListDescriptor
                For Each _Descriptor As Descriptor In Stream.NIT.TransportStreams(0).Descriptors
                    If TypeOf (_Descriptor) Is ServiceListDescriptor Then
                        _servicelist = _Descriptor
                        For Each _service As ServiceListDescriptor.Service In _servicelist.Services
                            If _service.Tag Is PMT Then
                                [type] = _service.ServiceType
                                Exit For
                            End If
                        Next
                    End If
                Next
            Else
                'No NIT. We must guess whether the service is or not a Tv:
                If PMT.ProgramDefinitions.GetVideo Is Nothing Then [type] = DVBServiceType.Digital_Radio_Sound_Service 'Digital audio-only stream
            End If
            ' The new descriptor carries only the provider name; the service name is left empty.
            service.Descriptors.Add(New ServiceDescriptor([type], NewProviderName, ""))
        Else
            servicedscr.ServiceProviderName = NewProviderName
        End If
    End Sub
    ''' <summary>
    ''' Returns total rate of the PMTs corresponding to this program number (from specified source) and PID in Mbps
    ''' </summary>
    Public Function GetProgramPayLoad(ProgN As UShort, PID As UShort, From As String) As Decimal
        Dim _PMTs = OutputStream.PMTs.GetByProgramN(ProgN).GetByPID(PID)
        ' Only the first PMT from the given source is counted.
        For Each PMT As PMT In _PMTs
            If PMT.Tag.From = From Then
                ' The PCR rate plus every elementary stream rate is summed in a UInt32 before
                ' scaling.
                Dim rate As UInt32 = PMT.PCR.Rate
                For Each pd As PMT.ProgramDefinition In PMT.ProgramDefinitions
                    rate += pd.Rate
                Next
                ' The sum is divided by 1,000,000 and rounded to three decimals, e.g. 3,192,000
                ' gives 3.192.
                Return Decimal.Round(CDec(rate / 1000000), 3)
            End If
        Next
        ' 0 is returned when no PMT with this program number and PID comes from the given source.
        Return 0
    End Function
    ''' <summary>
    ''' Returns the object corresponding to a given tree node
    ''' </summary>
    Public Function GetDvbItemOf(node As TreeListNode) As Object

        'Valore di ritorno:
        Dim ret As Object

        'Controllo che va fatto in pi punti, è comodo portarlo qua (2n passaggio per lo sviluppo dell'albero)
        Select Case node.Name.Substring(0, 3)
            ' The first three characters of the node name select the kind of object, so every node
            ' name must be at least three characters long.
            Case "PAT"
                ret = Stream.PAT
            Case "PMT"
                'Estrapolo le info richieste dalle proprietà del nodo (come da innesco): PID e program number;
                Dim _pid, _progNumber As UInt16
                Dim _pmtFrom As String
                ' PID and program number are read back from the cell texts and converted to
                ' UInt16, so those cells must hold plain numbers.
                _pid = node.SubItems(PidSubItemIndex).Text
                _progNumber = node.SubItems(ProgSubItemIndex).Text
                _pmtFrom = node.Tag.From
                Dim _PMT = GetPMT(_pid, _progNumber, _pmtFrom)
                If Not _PMT Is Nothing Then
                    ret = _PMT
                Else
                    ' A node with no matching PMT gets an empty PMT instead of Nothing.
                    ret = New PMT 'default item (in case we select the "file" node which is not cointained in an helper)
                End If

            Case "PCR"
                'In questo caso la chiave di innesco punta direttamente al padre 
                'che ne ha la cardinalità univoca
                Dim pmtNode As TreeListNode = node.ParentNode
                Dim _pid, _progNumber As UInt16
                Dim _pmtFrom As String
                _pid = pmtNode.SubItems(PidSubItemIndex).Text
                _progNumber = pmtNode.SubItems(ProgSubItemIndex).Text
                _pmtFrom = pmtNode.Tag.From
                'Assegno al valore di ritorno la PMT.PCR 
                ret = GetPMT(_pid, _progNumber, _pmtFrom).PCR
            Case "ELM"
                Dim pmtNode As TreeListNode = node.ParentNode
                Dim _pid, _progNumber As UInt16
                Dim _pmtFrom As String
                _pid = pmtNode.SubItems(PidSubItemIndex).Text
                _progNumber = pmtNode.SubItems(ProgSubItemIndex).Text
                _pmtFrom = pmtNode.Tag.From
                Dim stream_pid As UInt16
                stream_pid = node.SubItems(PidSubItemIndex).Text
                ret = GetPMT(_pid, _progNumber, _pmtFrom).ProgramDefinitions.GetByPID(stream_pid)
            Case "ECM"
                'Ho fisicamente una chiave dipendente (genealogia padre-nonno) e un diretto genitore. 
                Dim pmtNode As TreeListNode
                'Il padre è sicuramente una volta EC e una volta EC+ES
                '(i due nodi hanno medesimo set di dati)
                Dim path() As String = node.FullPath.Split("\")
                ' A path of four levels puts the PMT node at the grandparent, a path of three at
                ' the parent.
                If path.Length = 4 Then
                    'ECM
                    pmtNode = node.ParentNode.ParentNode
                ElseIf path.Length = 3 Then
                    'EC ma è la medesima cosa
                    pmtNode = node.ParentNode
                End If
                Dim _pid, _progNumber As UInt16
                Dim _pmtFrom As String
                _pid = pmtNode.SubItems(PidSubItemIndex).Text
                _progNumber = pmtNode.SubItems(ProgSubItemIndex).Text
                _pmtFrom = pmtNode.Tag.From
                Dim ecm_pid As UInt16
                ecm_pid = node.SubItems(PidSubItemIndex).Text
                'Assegno al valore di ritorno la PMT.ECM
                ret = GetPMT(_pid, _progNumber, _pmtFrom).ECMs.GetByPID(ecm_pid)
            Case "CAT"
                'Ritorno CAT collection:
                ret = Stream.CAT
            Case "EMM"
                'Ritorno il sistema di accesso condizionato applicabile: CaCollection item:
                Dim sysId As UInt16
                ' The conditional access system id is parsed from the node name starting at
                ' character index 7.
                sysId = (node.Name.Substring(7))
                ret = Stream.CAT.AccessTable.GetBySystemId(sysId)
            Case "SDT"
                'Ritorno la collection:
                ret = Stream.SDT
            Case "NIT"
                'ritorno la collection:
                ret = Stream.NIT
            Case "GHT"
                Dim _pid As UInt16 = node.SubItems(PidSubItemIndex).Text
                ' Ghosts are matched on PID and on the text of the From column, compared with the
                ' ghost's tag.
                Dim _from As String = node.SubItems(FromSubItemIndex).Text
                'RICERCA ESPLICITA TRAMITE ITERATORE:
                For Each g As Ghost In Stream.Ghosts
                    If g.PID = _pid AndAlso g.Tag = _from Then
                        ret = g
                        Exit For
                    End If
                Next
        End Select
        ' A node name with an unlisted prefix returns Nothing.
        Return ret
    End Function
#End Region

    ''' <summary>
    ''' To be called in initialization and in standard change
    ''' </summary>
    Private Sub StandardBasedInitialization()
        'Clear columns and set the tree column labels:
        Columns.Clear()

        TreeColumn = New ContainerColumnHeader()
        TreeColumn.Width = 164
        PidColumn = New ContainerColumnHeader()
        PidColumn.Text = "PID"
        PidColumn.Width = 32
        ProgColumn = New ContainerColumnHeader()
        ProgColumn.Text = "Prog"
        ProgColumn.Width = 32
        Columns.Add(TreeColumn)
        Columns.Add(PidColumn)
        Columns.Add(ProgColumn)

        ' Column indices count the tree column at 0 while sub-item indices do not, so each
        ' sub-item index is its column index minus one (PID: column 1, sub-item 0).
        TreeColumnIndex = 0
        PidColumnIndex = 1
        ProgColumnIndex = 2

        PidSubItemIndex = 0
        ProgSubItemIndex = 1
        ' The standard-specific columns are added between Prog and From, so From and Details are
        ' at 4 and 5 for DVB and at 6 and 7 for ATSC.
        Select Case Standard
            Case DTVStandard.DVB
                LcnColumn = New ContainerColumnHeader()
                LcnColumn.Text = "LCN"
                LcnColumn.Width = 32
                Columns.Add(LcnColumn)

                LcnColumnIndex = 3
                FromColumnIndex = 4
                DetailsColumnIndex = 5

                LcnSubItemIndex = 2
                FromSubItemIndex = 3
                DetailsSubItemIndex = 4
            Case DTVStandard.ATSC
                SourceIdColumn = New ContainerColumnHeader()
                SourceIdColumn.Text = "Src Id"
                SourceIdColumn.Width = 34
                MajorChannelColumn = New ContainerColumnHeader()
                MajorChannelColumn.Text = "Mjr Ch"
                MajorChannelColumn.Width = 42
                MinorChannelColumn = New ContainerColumnHeader()
                MinorChannelColumn.Text = "Mnr Ch"
                MinorChannelColumn.Width = 42
                Columns.Add(SourceIdColumn)
                Columns.Add(MajorChannelColumn)
                Columns.Add(MinorChannelColumn)

                SourceIdColumnIndex = 3
                MajorChannelColumnIndex = 4
                MinorChannelColumnIndex = 5
                FromColumnIndex = 6
                DetailsColumnIndex = 7

                SourceIdSubItemIndex = 2
                MajorChannelSubItemIndex = 3
                MinorChannelSubItemIndex = 4
                FromSubItemIndex = 5
                DetailsSubItemIndex = 6
        End Select

        FromColumn = New ContainerColumnHeader()
        FromColumn.Text = "From"
        FromColumn.Width = 40
        DetailsColumn = New ContainerColumnHeader()
        DetailsColumn.TextAlign = HorizontalAlignment.Left
        DetailsColumn.Text = " Details"
        DetailsColumn.Width = 140
        ' From and Details are added last so their positions match the indices set in the Select
        ' above.
        Columns.Add(FromColumn)
        Columns.Add(DetailsColumn)
    End Sub

    ''' <summary>
    ''' Returns the PMT with the given PID and program number from the given source
    ''' </summary>
    Private Function GetPMT(PID As UShort, ProgN As UShort, From As String) As PMT
        ' The PID, program number and source triple must be unique. No match gives Nothing, one
        ' match gives that PMT, and more than one throws.
        Dim _PMTs = GetPMTsFrom(From).GetByProgramN(ProgN).GetByPID(PID)
        If _PMTs.Count = 0 Then
            Return Nothing
        ElseIf _PMTs.Count = 1 Then
            Return _PMTs(0)
        Else
            Throw New Exception()
        End If
    End Function

End Class
