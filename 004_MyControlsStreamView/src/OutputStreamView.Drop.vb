' Builds an output transport stream from elements dragged out of input streams, then turns its
' tables into packets. DoDrop handles three kinds of drop: a whole PMT, a single elementary stream
' added to an output PMT, or a Ghost, which only raises an event. A PMT drop copies the program
' into the output PAT and PMT list, and its matching EMMs into the CAT. For DVB it also fills NIT
' service list and channel number entries and an SDT service; for ATSC it fills a virtual channel
' and its MGT entry. Copied objects carry tags that record the input they came from and their
' input PIDs or program numbers. Events before each change let listeners cancel it, and
' BuildPackets later regenerates every packet from the tables held in Stream.
Imports MyClasses.DTVStream
Imports MyClasses.DTVStream.DVBTables
Imports MyClasses.DTVStream.MPEGTables
Imports MyClasses.DTVStream.Descriptors
Imports MyClasses.DTVStream.ATSCTables
Imports MyClasses.DTVStream.Collections

Partial Public Class OutputStreamView
    Inherits StreamView

    ''' <summary>
    ''' The order of the branches matters. A PMT is handled as a program only when an input is
    ''' present. With no input, the element is always treated as a ProgramDefinition. The Ghost
    ''' branch is reached only with an input and an element that is neither a PMT nor a
    ''' ProgramDefinition.
    ''' </summary>
    Public Sub DoDrop(ByVal OriginationData As DragData)
        ' Holds the input's Tag, which is stamped as From on every object copied in this drop. It
        ' stays Nothing when there is no input.
        Dim vFrom As String
        Dim Input As InputStream = OriginationData.Input
        If Input IsNot Nothing Then
            vFrom = Input.Tag
        End If

        If Input IsNot Nothing AndAlso TypeOf OriginationData.Element Is PMT Then

            ' The new PmtTag keeps the source and the program number as it is now, before
            ' PMTAdding runs. The PCR tag keeps the input PCR PID as SourcePID.
            Dim vPmt As PMT = OriginationData.Element.Clone
            vPmt.Tag = New PMT.PmtTag
            vPmt.Tag.From = vFrom
            vPmt.Tag.OriginalProgramNumber = vPmt.ProgramNumber
            vPmt.PCR.Tag = New PMT.DefinitonTag
            vPmt.PCR.Tag.SourcePID = vPmt.PCR.PID

            ' The search stops at the first matching service and at its first ServiceDescriptor,
            ' even if that name is empty. An empty name leaves OriginalServiceName unset.
            If Standard = DTVStandard.DVB Then
                If OriginationData.Input.SDT IsNot Nothing Then
                    For Each vSdtService As DVBTables.SDT.ServiceDescriptionCls In OriginationData.Input.SDT.Services
                        If vSdtService.ServiceId = vPmt.ProgramNumber Then
                            For Each vDesc As Descriptor In vSdtService.Descriptors
                                If TypeOf vDesc Is ServiceDescriptor Then
                                    Dim vServDesc As ServiceDescriptor = vDesc
                                    If vServDesc.ServiceName.Length > 0 Then
                                        vPmt.Tag.OriginalServiceName = vServDesc.ServiceName
                                    End If
                                    Exit For
                                End If
                            Next
                            Exit For
                        End If
                    Next
                End If
            End If

            ' Collects tagged clones of input CAT EMMs whose CA system matches an ECM of the
            ' program. The collection goes to PMTAdding, so listeners see it before anything
            ' reaches the output CAT.
            Dim vEMMs As New CAT.EMMCollection
            If vPmt.ContainsCrypted Then

                For Each vEcm As PMT.ECM In OriginationData.Element.ECMs
                    ' Programme-level ECMs only bring in an EMM whose CA system is not yet in
                    ' the output CAT. Elementary-level ECMs below skip that check and rely on
                    ' Contains alone. Before the first crypted drop there is no output CAT yet.
                    If Stream.CAT Is Nothing OrElse Stream.CAT.AccessTable.GetBySystemId(vEcm.CASystemId) Is Nothing Then
                        ' The EMM comes from the input CAT, looked up by CA system id. An ECM
                        ' whose system has no EMM there adds nothing.
                        Dim vEmm As CAT.EMM = Input.CAT.AccessTable.GetBySystemId(vEcm.CASystemId)
                        If vEmm IsNot Nothing Then
                            Dim vEmmA As CAT.EMM = vEmm.Clone
                            vEmmA.Tag = New PMT.DefinitonTag
                            vEmmA.Tag.From = vFrom
                            vEmmA.Tag.SourcePID = vEmmA.CA_PID
                            ' Several ECMs can name the same CA system, so an EMM the collection
                            ' already reports as contained is not added twice.
                            If Not vEMMs.Contains(vEmmA) Then vEMMs.Add(vEmmA)
                        End If
                    End If
                Next

                ' Each elementary stream may carry its own ECMs. These are looked up the same way,
                ' but without the check against the output CAT.
                For Each vProgDef As PMT.ProgramDefinition In vPmt.ProgramDefinitions
                    For Each vEcm As PMT.ECM In vProgDef.ECMs
                        Dim vEmmSource As CAT.EMM = Input.CAT.AccessTable.GetBySystemId(vEcm.CASystemId)
                        If vEmmSource IsNot Nothing Then
                            Dim vEmm As CAT.EMM = vEmmSource.Clone
                            vEmm.Tag = New PMT.DefinitonTag
                            vEmm.Tag.From = vFrom
                            vEmm.Tag.SourcePID = vEmm.CA_PID
                            If Not vEMMs.Contains(vEmm) Then vEMMs.Add(vEmm)
                        End If
                    Next
                Next

            End If

            ' A listener may set vCancel. Nothing in Stream has changed yet, so a cancelled drop
            ' leaves the output untouched.
            Dim vCancel As Boolean = False
            RaiseEvent PMTAdding(vFrom, vPmt, vEMMs, vCancel)

            If vCancel Then Exit Sub

            ' This is the program number in the input, recorded before PMTAdding, which may have
            ' renumbered vPmt. It is used below as the service id when matching the input tables.
            Dim vInputProgramNumber As UShort = vPmt.Tag.OriginalProgramNumber
            ' Gathers every PID the new program occupies in the output, and PMTAdded reports them.
            ' For example, video 0x100, audio 0x101 and PCR 0x100 give [0x100, 0x101], because the
            ' PCR is added only when absent.
            Dim vPIDs As New List(Of UShort)

            For Each vProgDef As PMT.ProgramDefinition In vPmt.ProgramDefinitions
                vPIDs.Add(vProgDef.ElementaryPID)
            Next

            If Not vPIDs.Contains(vPmt.PCR.PID) Then
                vPIDs.Add(vPmt.PCR.PID)
            End If

            ' The PAT entry uses the program number and PMT PID as they stand after PMTAdding. Its
            ' ServiceTag keeps the source and the input program number.
            Dim vAssociation As New PAT.ProgramAssociationCls(vPmt.ProgramNumber, vPmt.PID)

            Dim vTag As New ServiceTag
            vTag.From = vFrom
            vTag.OriginalProgramNumber = vPmt.Tag.OriginalProgramNumber
            vAssociation.Tag = vTag

            ' The output PAT is created on the first program drop.
            If Stream.PAT Is Nothing Then Stream.PAT = New PAT
            Stream.PAT.AssociationTable.Add(vAssociation)

            ' Each elementary stream gets a new tag whose SourcePID is its PID after PMTAdding.
            ' Any tag it had before is replaced.
            For Each vProgDef As PMT.ProgramDefinition In vPmt.ProgramDefinitions
                vProgDef.Tag = New PMT.DefinitonTag
                vProgDef.Tag.SourcePID = vProgDef.ElementaryPID
            Next

            Stream.PMTs.Add(vPmt)

            If vPmt.ContainsCrypted Then

                ' The output CAT is created on the first crypted program. ECM PIDs from both
                ' levels are then added to vPIDs without repeats.
                If Stream.CAT Is Nothing Then Stream.CAT = New CAT

                For Each vEcm As PMT.ECM In vPmt.ECMs
                    If Not vPIDs.Contains(vEcm.PID) Then vPIDs.Add(vEcm.PID)
                Next
                For Each vProgDef As PMT.ProgramDefinition In vPmt.ProgramDefinitions
                    For Each vEcm As PMT.ECM In vProgDef.ECMs
                        If Not vPIDs.Contains(vEcm.PID) Then vPIDs.Add(vEcm.PID)
                    Next
                Next

                ' Checks whether all EMMs of this drop share one source. Two EMMs from "A" set
                ' vCommonFrom to "A", so the CAT takes "A" as its Tag and every EMM in the output
                ' CAT has its From cleared. EMMs from "A" and "B" set vCommon False and keep their
                ' own tags.
                Dim vCommon As Boolean = True
                Dim vCommonFrom As String = ""
                For Each vEmm As CAT.EMM In vEMMs
                    Stream.CAT.AccessTable.Add(vEmm)
                    If Not vPIDs.Contains(vEmm.CA_PID) Then vPIDs.Add(vEmm.CA_PID)
                    If vEmm.Tag.From <> vCommonFrom Then
                        If vCommonFrom = "" Then
                            vCommonFrom = vEmm.Tag.From
                        Else
                            vCommon = False
                        End If
                    End If
                Next
                If vCommon Then
                    Stream.CAT.Tag = vCommonFrom
                    For Each vEMM As CAT.EMM In Stream.CAT.AccessTable
                        vEMM.Tag.From = Nothing
                    Next
                End If

            End If

            ' Both start as Nothing. They are set only when the input NIT lists the service, or
            ' for vService by the fallback below.
            Dim vService As ServiceListDescriptor.Service
            Dim vLCNService As LogicalChannelDescriptor.Service
            Select Case Standard
                Case DTVStandard.DVB
                    If Input.NIT IsNot Nothing Then
                        If Input.NIT.TransportStreams.Count > 0 Then

                            ' Only the first transport stream of the input NIT is searched.
                            ' Entries are matched by the input program number but written with the
                            ' output program number. A later matching descriptor overwrites an
                            ' earlier one.
                            Dim vNITTS As NIT.TransportStream = Input.NIT.TransportStreams(0)
                            For Each Descr As Descriptor In vNITTS.Descriptors
                                If TypeOf Descr Is ServiceListDescriptor Then
                                    Dim vSLDesc As ServiceListDescriptor = Descr
                                    For Each Serv As ServiceListDescriptor.Service In vSLDesc.Services
                                        If Serv.ServiceId = vInputProgramNumber Then
                                            vService = New ServiceListDescriptor.Service(vPmt.ProgramNumber, Serv.ServiceType)
                                            vService.Tag = vPmt
                                            Exit For
                                        End If
                                    Next
                                ElseIf TypeOf Descr Is LogicalChannelDescriptor Then
                                    Dim vLCNDesc As LogicalChannelDescriptor = Descr
                                    For Each serv As LogicalChannelDescriptor.Service In vLCNDesc.Services
                                        If serv.ServiceId = vInputProgramNumber Then
                                            ' The channel number is also kept on the PMT tag,
                                            ' apart from the NIT entry.
                                            vPmt.Tag.LCN = serv.LogicalChannelNumber
                                            vLCNService = New LogicalChannelDescriptor.Service(vPmt.ProgramNumber, serv.VisibleServiceFlag, serv.LogicalChannelNumber)
                                            vLCNService.Tag = vPmt
                                            Exit For
                                        End If
                                    Next
                                End If
                            Next

                        End If
                    End If

                    ' When the input NIT has no entry, the service type is 1. The exception is a
                    ' program with no video and at least one audio stream, which becomes a radio
                    ' service; for example, a PMT with two audio streams and no video.
                    If vService Is Nothing Then
                        Dim vServiceType As Byte = 1
                        If vPmt.ProgramDefinitions.GetVideo Is Nothing AndAlso vPmt.ProgramDefinitions.GetAudio.Length > 0 Then vServiceType = DVBServiceType.Digital_Radio_Sound_Service
                        vService = New ServiceListDescriptor.Service(vPmt.ProgramNumber, vServiceType)
                        vService.Tag = vPmt
                    End If

                    ' vService is never Nothing here after the fallback. The first transport
                    ' stream of the output NIT is therefore always ensured.
                    If vService IsNot Nothing OrElse vLCNService IsNot Nothing Then
                        If Stream.NIT Is Nothing Then Stream.NIT = New NIT
                        If Stream.NIT.TransportStreams.Count = 0 Then Stream.NIT.TransportStreams.Add(New NIT.TransportStream)
                        Dim vSLDesc As ServiceListDescriptor = Nothing, vLCNDesc As LogicalChannelDescriptor = Nothing
                        ' Reuses the service list and channel number descriptors already in the
                        ' output NIT's first transport stream. If several of a kind exist, the
                        ' last one wins. A missing one is created and appended.
                        For Each Desc As Descriptor In Stream.NIT.TransportStreams(0).Descriptors
                            If TypeOf Desc Is ServiceListDescriptor Then
                                vSLDesc = Desc
                            ElseIf TypeOf Desc Is LogicalChannelDescriptor Then
                                vLCNDesc = Desc
                            End If
                        Next
                        If vService IsNot Nothing Then
                            If vSLDesc Is Nothing Then
                                vSLDesc = New ServiceListDescriptor
                                Stream.NIT.TransportStreams(0).Descriptors.Add(vSLDesc)
                            End If
                            vSLDesc.Services.Add(vService)
                        End If
                        If vLCNService IsNot Nothing Then
                            If vLCNDesc Is Nothing Then
                                vLCNDesc = New LogicalChannelDescriptor
                                Stream.NIT.TransportStreams(0).Descriptors.Add(vLCNDesc)
                            End If
                            vLCNDesc.Services.Add(vLCNService)
                        End If
                    End If

                    ' The output SDT exists after any DVB drop, even when the input has none. In
                    ' that case no service is added.
                    If Stream.SDT Is Nothing Then Stream.SDT = New DVBTables.SDT
                    If Input.SDT IsNot Nothing Then
                        For Each vSDTvs As DVBTables.SDT.ServiceDescriptionCls In Input.SDT.Services
                            If vSDTvs.ServiceId = vInputProgramNumber Then
                                For Each Desc As Descriptor In vSDTvs.Descriptors
                                    If TypeOf Desc Is ServiceDescriptor Then
                                        Dim vServDesc As ServiceDescriptor = Desc
                                        ' ServiceName and ProviderName come from the last
                                        ' ServiceDescriptor of the input service and are kept on
                                        ' the PMT tag.
                                        vPmt.Tag.ServiceName = vServDesc.ServiceName
                                        vPmt.Tag.ProviderName = vServDesc.ServiceProviderName
                                    End If
                                Next
                                ' Each descriptor is rebuilt from its tag and data through
                                ' ReturnNewDescriptor. The service is given the output program
                                ' number and is tied to vPmt through Tag.
                                Dim vNewServDescr As New DVBTables.SDT.ServiceDescriptionCls
                                For Each vDescr As Descriptor In vSDTvs.Descriptors
                                    vNewServDescr.Descriptors.Add(Descriptor.ReturnNewDescriptor(vDescr.DescriptorTag, vDescr.Data))
                                Next
                                vNewServDescr.EIT_PresentFollowingFlag = vSDTvs.EIT_PresentFollowingFlag
                                vNewServDescr.EIT_ScheduleFlag = vSDTvs.EIT_ScheduleFlag
                                vNewServDescr.FreeCAmode = vSDTvs.FreeCAmode
                                vNewServDescr.RunningStatus = vSDTvs.RunningStatus
                                vNewServDescr.ServiceId = vPmt.ProgramNumber
                                vNewServDescr.Tag = vPmt
                                Stream.SDT.Services.Add(vNewServDescr)

                                Exit For
                            End If
                        Next
                    End If

                ' A TVCT in the input is used in preference to a CVCT. The CVCT is read only when
                ' the input has no TVCT.
                Case DTVStandard.ATSC
                    If Stream.MGT Is Nothing Then Stream.MGT = New MGT

                    If Input.TVCT IsNot Nothing Then
                        If Stream.TVCT Is Nothing Then Stream.TVCT = New TVCT
                        ' The channel is found by the input program number, cloned and given the
                        ' output program number. Its major and minor numbers are kept on the PMT
                        ' tag.
                        Dim vTChannel As TVCT.TVCTChannel = Input.TVCT.Channels.GetByProgramNumber(vInputProgramNumber)
                        If vTChannel IsNot Nothing Then
                            Dim vNewTChannel As TVCT.TVCTChannel = vTChannel.Clone
                            vNewTChannel.ProgramNumber = vPmt.ProgramNumber
                            vPmt.Tag.MajorChannelNumber = vTChannel.MajorChannelNumber
                            vPmt.Tag.MinorChannelNumber = vTChannel.MinorChannelNumber
                            vNewTChannel.Tag = vPmt
                            ' A zero TransportStreamId in the output PAT leaves the channel's
                            ' copied ChannelTSID as it was.
                            If Stream.PAT.TransportStreamId <> 0 Then vNewTChannel.ChannelTSID = Stream.PAT.TransportStreamId
                            Stream.TVCT.Channels.Add(vNewTChannel)
                        End If
                        ' The MGT entry for the TVCT is cloned from the input MGT the first time.
                        ' Its byte count is the section length plus the 3 header bytes that
                        ' section_length does not count, so a section length of 100 gives 103.
                        If Stream.MGT.MGTTables.GetByTableType(MGT.TableArray.TableType.TVCT) Is Nothing Then Stream.MGT.MGTTables.Add(Input.MGT.MGTTables.GetByTableType(MGT.TableArray.TableType.TVCT).Clone)
                        Stream.MGT.MGTTables.GetByTableType(MGT.TableArray.TableType.TVCT).NumberBytes = Stream.TVCT.SectionLength + 3
                    ElseIf Input.CVCT IsNot Nothing Then
                        If Stream.CVCT Is Nothing Then Stream.CVCT = New CVCT
                        Dim vCChannel As CVCT.CVCTChannel = Input.CVCT.Channels.GetByProgramNumber(vInputProgramNumber)
                        If vCChannel IsNot Nothing Then
                            Dim vNewCChannel As CVCT.CVCTChannel = vCChannel.Clone
                            vNewCChannel.ProgramNumber = vPmt.ProgramNumber
                            vPmt.Tag.MajorChannelNumber = vCChannel.MajorChannelNumber
                            vPmt.Tag.MinorChannelNumber = vCChannel.MinorChannelNumber
                            vNewCChannel.Tag = vPmt
                            If Stream.PAT.TransportStreamId <> 0 Then vNewCChannel.ChannelTSID = Stream.PAT.TransportStreamId
                            Stream.CVCT.Channels.Add(vNewCChannel)
                        End If
                        ' Same handling as the TVCT path, using the CVCT entry of the MGT.
                        If Stream.MGT.MGTTables.GetByTableType(MGT.TableArray.TableType.CVCT_CADS_ON) Is Nothing Then Stream.MGT.MGTTables.Add(Input.MGT.MGTTables.GetByTableType(MGT.TableArray.TableType.CVCT_CADS_ON).Clone)
                        Stream.MGT.MGTTables.GetByTableType(MGT.TableArray.TableType.CVCT_CADS_ON).NumberBytes = Stream.CVCT.SectionLength + 3
                    End If
            End Select
            ' After ShowStream, the last node under PAT is selected. When it is the only one, the
            ' tree column is auto-sized.
            ShowStream(vPmt, OriginationData.PmtOptions.IsExpanded)

            Me.Nodes("PAT").Nodes(Me.Nodes("PAT").Nodes.Count - 1).Selected = True
            If Me.Nodes("PAT").Nodes.Count = 1 Then
                Me.Columns(OutputStreamView.TreeColumnIndex).Width = GetAutoColumnWidth(0)
            End If

            ' Listeners receive the program's output PIDs, including ECM and EMM PIDs for crypted
            ' programs.
            RaiseEvent PMTAdded(vPmt, vPIDs)

        ElseIf Input Is Nothing OrElse TypeOf OriginationData.Element Is PMT.ProgramDefinition Then
            Dim vElement As PMT.ProgramDefinition = OriginationData.Element
            ' The elementary stream goes into the PMT that DataOptions names as target. It keeps
            ' any tag it already has; otherwise its SourcePID is the dragged stream's PID.
            Dim vPmt As PMT = OriginationData.DataOptions.ToPMT

            Dim vProgDef As PMT.ProgramDefinition = vElement.Clone(vPmt)
            If vProgDef.Tag Is Nothing Then
                vProgDef.Tag = New PMT.DefinitonTag
                vProgDef.Tag.SourcePID = vElement.ElementaryPID
            End If

            If Input Is Nothing Then
                ' With no input, the source is taken from the dragged stream's own parent PMT tag.
                vFrom = vElement.ParentPMT.Tag.From
            End If
            vProgDef.Tag.From = vFrom
            Dim vCancelStream As Boolean = False
            RaiseEvent ElementaryStreamAdding(vProgDef, vFrom, vPmt, vCancelStream)
            ' Cancelling here happens before the stream is added, so the target PMT is unchanged.
            If vCancelStream Then Exit Sub
            vPmt.ProgramDefinitions.Add(vProgDef)

            ' If the dragged stream carried its parent's PCR, the target PMT takes over that PCR
            ' PID and rate. The PCR is tagged with its source.
            If vElement.ParentPMT.PCR.PID = vElement.ElementaryPID Then
                vPmt.PCR.PID = vElement.ParentPMT.PCR.PID
                vPmt.PCR.Rate = vElement.ParentPMT.PCR.Rate
                vPmt.PCR.Tag = New PMT.DefinitonTag
                vPmt.PCR.Tag.From = vFrom
                vPmt.PCR.Tag.SourcePID = vElement.ParentPMT.PCR.PID
            End If

            RaiseEvent ElementaryStreamAdded(vPmt, vProgDef)
        ElseIf TypeOf OriginationData.Element Is Ghost Then
            ' Changes no table itself. It only finds the DVB service type of the target PMT and
            ' passes it, with the input Tag, to GhostAdding.
            Dim vToPmt As PMT = OriginationData.DataOptions.ToPMT
            Dim vGhost As Ghost = OriginationData.Element

            ' This stays 0 when there is no target PMT, no SDT (ATSC) or its SDT entry has no
            ' service descriptor; otherwise the last service descriptor found wins.
            Dim vDvbServiceType As Byte

            If vToPmt IsNot Nothing AndAlso Stream.SDT IsNot Nothing Then
                For Each SDTvs As DVBTables.SDT.ServiceDescriptionCls In Stream.SDT.Services
                    ' The SDT service is matched to the target PMT by reference through its Tag,
                    ' as set by the PMT drop path.
                    If SDTvs.Tag Is vToPmt Then
                        For Each Desc As Descriptor In SDTvs.Descriptors
                            If TypeOf Desc Is ServiceDescriptor Then
                                vDvbServiceType = DirectCast(Desc, ServiceDescriptor).ServiceType
                            End If
                        Next
                        Exit For
                    End If
                Next
            End If

            RaiseEvent GhostAdding(vGhost, OriginationData.Input.Tag, vToPmt, vDvbServiceType)
        End If
    End Sub

    ''' <summary>
    ''' Clears and rebuilds all packets from the current tables in a fixed order: TOT for DVB, then
    ''' PAT and CAT, then NIT and SDT or MGT, TVCT and CVCT, then PMTs. Tables that are absent or
    ''' empty are skipped. VersionIncrementing is passed to every table's packet builder.
    ''' </summary>
    Public Sub BuildPackets(ByVal VersionIncrementing As Boolean)
        Stream.Packets.Clear()

        If Standard = DTVStandard.DVB AndAlso Stream.TOT IsNot Nothing Then
            Stream.Packets.Add(Stream.TOT.GetPacket(VersionIncrementing))
        End If

        If Stream.PAT IsNot Nothing AndAlso Stream.PAT.AssociationTable.Count > 0 Then
            Stream.Packets.AddRange(Stream.PAT.GetPackets(VersionIncrementing))
        End If

        If Stream.CAT IsNot Nothing AndAlso Stream.CAT.AccessTable.Count > 0 Then
            Stream.Packets.AddRange(Stream.CAT.GetPackets(VersionIncrementing))
        End If

        Select Case Standard
            Case DTVStandard.DVB
                If Stream.NIT IsNot Nothing AndAlso Stream.NIT.TransportStreams.Count > 0 Then
                    Stream.Packets.AddRange(Stream.NIT.GetPackets(VersionIncrementing))
                End If

                If Stream.SDT IsNot Nothing AndAlso Stream.SDT.Services.Count > 0 Then
                    Stream.Packets.AddRange(Stream.SDT.GetPackets(VersionIncrementing))
                End If
            Case DTVStandard.ATSC
                ' The MGT gives each VCT's size as built now, after any duplicate or removal.
                If Stream.TVCT IsNot Nothing Then Stream.MGT.MGTTables.GetByTableType(MGT.TableArray.TableType.TVCT).NumberBytes = Stream.TVCT.SectionLength + 3
                If Stream.CVCT IsNot Nothing Then Stream.MGT.MGTTables.GetByTableType(MGT.TableArray.TableType.CVCT_CADS_ON).NumberBytes = Stream.CVCT.SectionLength + 3
                ' The MGT is built only after both byte counts above are refreshed, so it lists
                ' the sizes of the VCT sections emitted next.
                If Stream.MGT IsNot Nothing AndAlso Stream.MGT.MGTTables.Count <> 0 Then Stream.Packets.AddRange(Stream.MGT.GetPackets(VersionIncrementing))
                If Stream.TVCT IsNot Nothing AndAlso Stream.TVCT.Channels.Count <> 0 Then Stream.Packets.AddRange(Stream.TVCT.GetPackets(VersionIncrementing))
                If Stream.CVCT IsNot Nothing AndAlso Stream.CVCT.Channels.Count <> 0 Then Stream.Packets.AddRange(Stream.CVCT.GetPackets(VersionIncrementing))
                ' The MGT, TVCT and CVCT share PID 0x1FFB, so their counters run on across them.
                Stream.Packets.RunOnContinuityCounters(TablePID.MGT)
        End Select

        ' PMT packets are built last, after every shared table.
        If Stream.PMTs.Count > 0 Then
            Stream.Packets.AddRange(Stream.PMTs.GetPackets(VersionIncrementing))
        End If
    End Sub

    ''' <summary>
    ''' Returns a new collection of the output PMTs whose tag source equals From. PMTs without a tag
    ''' are skipped, and the result is empty when none match. Under VB string comparison, a From of
    ''' Nothing also matches "".
    ''' </summary>
    Public Function GetPMTsFrom(ByVal From As String) As PMTCollection
        Dim vPMTs As New PMTCollection
        For Each vPMT As PMT In Stream.PMTs
            If vPMT.Tag IsNot Nothing AndAlso vPMT.Tag.From = From Then vPMTs.Add(vPMT)
        Next
        Return vPMTs
    End Function

End Class
