' Applies a finished cell edit in the output stream tree to the stream tables behind it. The
' edited column is found from the edited sub-item index, where -1 means the node's own text, the
' service name. The new text is then checked, and if it fails the old text is restored and the
' method exits, sometimes after a message box. Otherwise the matching stream object is found by
' program number, PID and source and updated: the PMT, PAT association, program definition, PCR,
' ECM or EMM descriptor, LCN service, or ATSC virtual channel. Finally AfterEdit is raised with
' the changed object, the kind of edit and the old numeric value.
Imports MyClasses
Imports MyClasses.DTVStream
Imports MyClasses.DTVStream.Descriptors
Imports MyClasses.DTVStream.MPEGTables
Imports MyClasses.DTVStream.MPEGTables.PMT
Imports MyClasses.DTVStream.DVBTables.NIT
Imports MyClasses.DTVStream.ATSCTables
Imports MyControls.TreeListView


Partial Public Class OutputStreamView
    Inherits StreamView

    ''' <summary>
    ''' Every early Exit Sub below leaves the stream untouched and skips both the AfterEdit event
    ''' and the SetEditedObject call at the end, so only completed changes are reported.
    ''' </summary>
    Protected Overrides Sub OnAfterEdit(ByVal aE As MyControls.TreeListView.EventArgClasses.AfterEditEventArgs)

        ' The base handling runs before any of the stream changes below.
        MyBase.OnAfterEdit(aE)

        ' The node's name encodes the row kind in its first three characters, the PID in the next
        ' four, and the program number from the eighth character on, matching the keys built with
        ' Format(..., "0000") further down.
        Dim item As TreeListNode = aE.Item
        ' -1 stands for an edit of the node's own text rather than a sub-item, and is handled
        ' below as a service name change.
        Dim editedSubItemIndex As Integer = -1
        If aE.Item.EditedSubItem IsNot Nothing Then
            editedSubItemIndex = aE.Item.EditedSubItem.Index
        End If

        ' With no previous value in a DVB stream, an edit of sub-item 4 that leaves the details
        ' cell non-empty only gets the "Provider: " prefix put back into that cell. Nothing in the
        ' stream changes and no event is raised.
        If aE.OldValue Is Nothing AndAlso Stream.Standard = DTVStandard.DVB AndAlso editedSubItemIndex = 4 AndAlso Not item.SubItems(DetailsSubItemIndex).Text.Length = 0 Then
            item.SubItems(DetailsSubItemIndex).Text = "Provider: " & item.SubItems(DetailsSubItemIndex).Text
            Exit Sub
        End If

        ' Every branch below needs the previous value to locate the object being changed, but for
        ' a DVB LCN typed into an empty cell, which is new.
        If aE.OldValue Is Nothing AndAlso Not (Stream.Standard = DTVStandard.DVB AndAlso editedSubItemIndex = LcnSubItemIndex AndAlso item.SubItems(LcnSubItemIndex).Text.Length > 0) Then Exit Sub

        ' This holds the previous cell value, whichever column was edited.
        ' For program number, LCN and source id edits it is the old number. An empty or
        ' non-numeric old value leaves it at 0.
        Dim oldValue As UShort
        UInt16.TryParse(aE.OldValue, oldValue)

        ' Stays at its default value when no branch below assigns it, and is passed unchanged to
        ' AfterEdit.
        Dim editedType As EditedItemType

        ' Stays Nothing when no matching stream object is found, yet AfterEdit is still raised
        ' with it; a program number edit on a non-PMT row is one such case.
        Dim changedObj As Object = Nothing

        If editedSubItemIndex = -1 Then

            editedType = EditedItemType.ServiceName

            Dim pid As UShort
            ' The PID cell is parsed only to find the PMT. If it is not a number, the old name
            ' is restored and the name change is dropped.
            If Not UInt16.TryParse(item.SubItems(PidSubItemIndex).Text, pid) Then
                item.Text = aE.OldValue
                Exit Sub
            End If

            ' Tag.From names the input stream the row came from. Several output PMTs can share a
            ' program number and PID, so the source is what picks the one meant.
            Dim source As String = item.Tag.From

            ' GetByProgramN receives the program cell text through implicit conversion, and the
            ' result is narrowed by PID; the first PMT from the same source gets the new name.
            For Each curPmt As PMT In OutputStream.PMTs.GetByProgramN(item.SubItems(ProgSubItemIndex).Text).GetByPID(pid)

                If curPmt.Tag.From = source Then

                    changedObj = curPmt

                    ChangePMTServiceName(curPmt, item.Text)

                    Exit For

                End If

            Next

        ElseIf editedSubItemIndex = PidSubItemIndex Then

            ' The checks run in order: not a number, below 32, above 8190, TablePID.BASE_PID in an
            ' ATSC stream, then already used in the stream. Each failure restores the old text.
            editedType = EditedItemType.PID

            Dim newPid As UShort

            If Not UInt16.TryParse(item.SubItems(PidSubItemIndex).Text, newPid) Then
                item.SubItems(PidSubItemIndex).Text = aE.OldValue
                Exit Sub
            ElseIf newPid < 32 Then
                MsgBox("PID value must be equals or greater than 32.", MsgBoxStyle.Information)
                item.SubItems(PidSubItemIndex).Text = aE.OldValue
                Exit Sub
            ElseIf newPid > 8190 Then
                MsgBox("PID value must be equals or lower than 8190.", MsgBoxStyle.Information)
                item.SubItems(PidSubItemIndex).Text = aE.OldValue
                Exit Sub
            ElseIf Standard = DTVStandard.ATSC AndAlso newPid = TablePID.BASE_PID Then
                MsgBox("PID value should be different from 8187.", MsgBoxStyle.Information)
                item.SubItems(PidSubItemIndex).Text = aE.OldValue
                Exit Sub
            ElseIf Stream.IsPIDPresent(newPid) AndAlso newPid <> oldValue Then
                MsgBox("PID " & CStr(newPid) & " already presents on the output stream.", MsgBoxStyle.Exclamation)
                item.SubItems(PidSubItemIndex).Text = aE.OldValue
                Exit Sub
            End If

            ' The three-letter prefix of the node name selects the kind of row whose PID was
            ' edited.
            Select Case item.Name.Substring(0, 3)

                Case "PMT"

                    Dim progNumber As UShort = item.SubItems(ProgSubItemIndex).Text
                    ' The source cell may list several sources separated by commas, and only the
                    ' first is used, so "A,B" becomes "A".
                    Dim source As String = item.SubItems(FromSubItemIndex).Text
                    If source.Contains(",") Then
                        source = source.Split(",")(0)
                    End If

                    ' Both this PMT lookup and the PAT lookup below use oldValue, so they have to
                    ' run before any PID is reassigned. The first matching PMT is taken.
                    Dim editedPmt As PMT = GetPMTsFrom(source).GetByProgramN(progNumber).GetByPID(oldValue)(0)

                    ' Only the first PAT association for this program and old PID whose Tag.From
                    ' matches the source is repointed. Others with the same numbers but from other
                    ' sources keep the old PID.
                    Dim associations As PAT.ProgramAssociationCollection = Stream.PAT.AssociationTable.GetByPID(oldValue).GetByProgramNumber(progNumber)

                    For Each association As PAT.ProgramAssociationCls In associations
                        If association.Tag.From = source Then
                            association.PID = newPid
                            Exit For
                        End If
                    Next

                    editedPmt.PID = newPid

                    changedObj = editedPmt

                    ' Records the key of the PMT row under its new PID in the same name format as
                    ' the nodes. For example, PID 300 with program 3 gives "PMT03000003".
                    LastExpandedNodesSec.Add("PMT" & Format(editedPmt.PID, "0000") & Format(editedPmt.ProgramNumber, "0000"))

                Case "ELM"

                    ' A clash with a sibling elementary stream restores the old text without any
                    ' message. PCR siblings are skipped, so an elementary stream may share its PID
                    ' with the PCR.
                    If Not newPid = oldValue Then
                        For Each child As TreeListNode In item.ParentNode.Nodes
                            If child IsNot item AndAlso Not child.Text = "PCR" Then
                                If CUShort(child.SubItems(PidSubItemIndex).Text) = newPid Then
                                    item.SubItems(PidSubItemIndex).Text = aE.OldValue
                                    Exit Sub
                                End If
                            End If
                        Next
                    End If

                    ' The second segment of the node's path, read from its eighth character on,
                    ' gives the program number through implicit conversion.
                    Dim progNumber As UShort = item.FullPath.Split("\")(1).Substring(7)
                    Dim source As String = item.ParentNode.SubItems(FromSubItemIndex).Text
                    If source.Contains(",") Then
                        source = source.Split(",")(0)
                    End If

                    ' Only the first PMT from this source with the program number is changed. Its
                    ' program definition for the old PID is moved, and the PCR follows when it
                    ' used the same PID.
                    For Each curPmt As PMT In GetPMTsFrom(source)

                        If curPmt.ProgramNumber = progNumber Then

                            Dim progDef As ProgramDefinition = curPmt.ProgramDefinitions.GetByPID(oldValue)
                            progDef.ElementaryPID = newPid

                            changedObj = progDef

                            If curPmt.PCR.PID = oldValue Then
                                curPmt.PCR.PID = newPid
                            End If

                            Exit For

                        End If

                    Next

                Case "PCR"

                    ' Unlike the elementary stream case, every sibling counts here, so the PCR
                    ' cannot take a PID already shown on any other row under the same program.
                    If Not newPid = oldValue Then
                        For Each child As TreeListNode In item.ParentNode.Nodes
                            If child IsNot item Then
                                If CUShort(child.SubItems(PidSubItemIndex).Text) = newPid Then
                                    item.SubItems(PidSubItemIndex).Text = aE.OldValue
                                    Exit Sub
                                End If
                            End If
                        Next
                    End If

                    ' The program number and source come from the parent PMT row, since the PCR
                    ' node sits directly under it.
                    Dim progNumber As UShort = item.ParentNode.SubItems(ProgSubItemIndex).Text
                    Dim source As String = item.ParentNode.SubItems(FromSubItemIndex).Text
                    If source.Contains(",") Then
                        source = source.Split(",")(0)
                    End If

                    For Each curPmt As PMT In GetPMTsFrom(source)

                        If curPmt.ProgramNumber = progNumber Then

                            curPmt.PCR.PID = newPid

                            changedObj = curPmt.PCR

                            Exit For

                        End If

                    Next

                Case "ECM"

                    ' A clash with any other row under the same parent restores the old text
                    ' without a message.
                    If Not newPid = oldValue Then
                        For Each child As TreeListNode In item.ParentNode.Nodes
                            If child IsNot item Then
                                If CUShort(child.SubItems(PidSubItemIndex).Text) = newPid Then
                                    item.SubItems(PidSubItemIndex).Text = aE.OldValue
                                    Exit Sub
                                End If
                            End If
                        Next
                    End If

                    ' The path depth tells where the ECM sits. Four segments place it under an
                    ' elementary stream, so it belongs to a program definition; three place it
                    ' directly under the PMT, at program level.
                    Dim split As String() = item.FullPath.Split("\")
                    Dim progNumber As UShort = split(1).Substring(7)
                    Dim source As String = Nothing

                    ' The source is read from the PMT row, which is one or two levels up depending
                    ' on depth. At any other depth it stays Nothing.
                    If split.Length = 4 Then
                        source = item.ParentNode.ParentNode.SubItems(FromSubItemIndex).Text
                    ElseIf split.Length = 3 Then
                        source = item.ParentNode.SubItems(FromSubItemIndex).Text
                    End If

                    For Each curPmt As PMT In GetPMTsFrom(source)

                        If curPmt.ProgramNumber = progNumber Then

                            If split.Length = 4 Then

                                Dim esPID As UShort = split(2).Substring(3)

                                ' Every program definition of the PMT is scanned, not only the one
                                ' on the ECM's path. Each ECM on the old PID is moved, as is the
                                ' first CA descriptor per definition that points to it.
                                For Each progDef As ProgramDefinition In curPmt.ProgramDefinitions

                                    For Each ecmItem As ECM In progDef.ECMs

                                        If ecmItem.PID = oldValue Then

                                            ecmItem.PID = newPid

                                        End If

                                    Next

                                    For Each desc As Descriptor In progDef.Descriptors

                                        ' Only ConditionalAccessDescriptor entries carry a CA_PID,
                                        ' so other descriptor types are passed over.
                                        If TypeOf desc Is ConditionalAccessDescriptor Then

                                            Dim caDesc As ConditionalAccessDescriptor = desc

                                            If caDesc.CA_PID = oldValue Then

                                                caDesc.CA_PID = newPid

                                                ' The reported object is the ECM found by the
                                                ' descriptor's CA system id, so the event carries
                                                ' the ECM rather than the descriptor.
                                                changedObj = progDef.ECMs.GetBySystemId(caDesc.CASystemId)

                                                ' This leaves only the descriptor loop of the
                                                ' current program definition; the outer loop goes on
                                                ' to the next definition.
                                                Exit For

                                            End If

                                        End If

                                    Next

                                Next

                            ElseIf split.Length = 3 Then

                                ' Program-level ECMs follow the same steps, using the PMT's own
                                ' ECM list and its ProgramInfo descriptors.
                                For Each ecmItem As ECM In curPmt.ECMs

                                    If ecmItem.PID = oldValue Then

                                        ecmItem.PID = newPid

                                    End If

                                Next

                                For Each desc As Descriptor In curPmt.ProgramInfo

                                    If TypeOf desc Is ConditionalAccessDescriptor Then

                                        Dim caDesc As ConditionalAccessDescriptor = desc

                                        If caDesc.CA_PID = oldValue Then

                                            caDesc.CA_PID = newPid

                                            changedObj = curPmt.ECMs.GetBySystemId(caDesc.CASystemId)

                                            Exit For

                                        End If

                                    End If

                                Next

                            End If

                            ' Only the first PMT from this source with the program number is
                            ' updated.
                            Exit For

                        End If

                    Next

                ' EMM rows live in the CAT access table, so the PMT is not involved here.
                Case "EMM"

                    If Not newPid = oldValue Then
                        For Each child As TreeListNode In item.ParentNode.Nodes
                            If child IsNot item Then
                                If CUShort(child.SubItems(PidSubItemIndex).Text) = newPid Then
                                    item.SubItems(PidSubItemIndex).Text = aE.OldValue
                                    Exit Sub
                                End If
                            End If
                        Next
                    End If

                    ' The first descriptor on the old PID is moved and gives the reported object
                    ' through its CA system id. The collection from GetByPID(oldValue) is then
                    ' moved as well, so other EMM descriptors that were on the old PID follow. For
                    ' example, two descriptors on PID 600 both end up on the new PID.
                    For Each caDesc As ConditionalAccessDescriptor In Stream.CAT.AccessTable

                        If caDesc.CA_PID = oldValue Then

                            caDesc.CA_PID = newPid

                            changedObj = Stream.CAT.AccessTable.GetBySystemId(caDesc.CASystemId)

                            Exit For

                        End If

                    Next

                    Dim emms As CAT.EMMCollection = Stream.CAT.AccessTable.GetByPID(oldValue)

                    For Each caDesc As ConditionalAccessDescriptor In emms

                        caDesc.CA_PID = newPid

                    Next

            End Select


        ElseIf editedSubItemIndex = ProgSubItemIndex Then

            editedType = EditedItemType.ProgramNumber

            ' Program numbers can be edited only on PMT rows. On other rows the event is raised
            ' with Nothing as the changed object.
            If item.Name.Substring(0, 3) = "PMT" Then

                Dim progNum As Integer

                If Not Integer.TryParse(item.SubItems(ProgSubItemIndex).Text, progNum) Then
                    item.SubItems(ProgSubItemIndex).Text = aE.OldValue
                    Exit Sub
                ElseIf progNum < 1 OrElse progNum > 65535 Then
                    MsgBox("The Program Number value must be within 1 and 65535.", MsgBoxStyle.Information)
                    item.SubItems(ProgSubItemIndex).Text = aE.OldValue
                    Exit Sub
                End If

                Dim selectedPmt As PMT = Nothing

                ' A PMT that already uses the new number is refused unless it is the one being
                ' renumbered. PMTs holding the old number are matched by source, and the last such
                ' match is kept. For example, with old 5 and new 7, an existing program 7 causes a
                ' refusal.
                For Each curPmt As PMT In Stream.PMTs

                    If curPmt.ProgramNumber = progNum AndAlso Not curPmt.ProgramNumber = oldValue Then
                        MsgBox("Program Number " & CStr(progNum) & " already presents on the output stream.", MsgBoxStyle.Exclamation)
                        item.SubItems(ProgSubItemIndex).Text = aE.OldValue
                        Exit Sub
                    ElseIf curPmt.ProgramNumber = oldValue Then

                        If curPmt.Tag.From = item.Tag.From Then

                            selectedPmt = curPmt

                        End If

                    End If

                Next

                ' ChangeProgramNumber does the renumbering and returns the object that is reported
                ' as changed.
                changedObj = ChangeProgramNumber(selectedPmt, CType(progNum, UShort))

                ' The key is built after the change, so it carries the new program number.
                LastExpandedNodesSec.Add("PMT" & Format(selectedPmt.PID, "0000") & Format(selectedPmt.ProgramNumber, "0000"))

            End If

        Else

            ' All remaining columns depend on the standard: LCN and provider for DVB, source id
            ' and channel numbers for ATSC.
            Select Case Standard

                Case DTVStandard.DVB

                    If editedSubItemIndex = LcnSubItemIndex Then

                        editedType = EditedItemType.LCN

                        Dim pid As UShort
                        If Not UInt16.TryParse(item.SubItems(PidSubItemIndex).Text, pid) Then
                            ' The old value can be Nothing for an LCN typed into an empty cell, so
                            ' the cell is reset to an empty string in that case.
                            item.SubItems(LcnSubItemIndex).Text = If(aE.OldValue, "")
                            Exit Sub
                        Else
                            If item.Name.Substring(0, 3) = "PMT" Then

                                Dim newLcn As Integer = 0

                                ' An empty cell leaves newLcn at 0, which means the LCN is
                                ' cleared. A typed "0" is refused explicitly, so 0 can only come
                                ' from an empty cell. For example, "" passes and removes the
                                ' entry, "0" shows the message, and "1024" is out of range.
                                If item.SubItems(LcnSubItemIndex).Text.Length > 0 AndAlso Not Integer.TryParse(item.SubItems(LcnSubItemIndex).Text, newLcn) Then
                                    item.SubItems(LcnSubItemIndex).Text = If(aE.OldValue, "")
                                    Exit Sub
                                ElseIf newLcn < 0 OrElse newLcn > 1023 OrElse item.SubItems(LcnSubItemIndex).Text = "0" Then
                                    MsgBox("The LCN value must be within 1 and 1023.", MsgBoxStyle.Information)
                                    item.SubItems(LcnSubItemIndex).Text = If(aE.OldValue, "")
                                    Exit Sub
                                ElseIf Stream.IsLcnPresent(CType(newLcn, UInt16)) Then
                                    MsgBox("The LCN with value " & CStr(newLcn) & " is already presents on the output stream.", MsgBoxStyle.Exclamation)
                                    item.SubItems(LcnSubItemIndex).Text = If(aE.OldValue, "")
                                    Exit Sub
                                End If

                                Dim source As String = item.SubItems(FromSubItemIndex).Text
                                If source.Contains(",") Then
                                    source = source.Split(",")(0)
                                End If

                                Dim pmts As MyClasses.DTVStream.Collections.PMTCollection = OutputStream.PMTs.GetByProgramN(item.SubItems(ProgSubItemIndex).Text).GetByPID(pid)

                                For Each assocPMT As PMT In pmts

                                    ' The LCN is kept on the PMT's tag as well as in the NIT. The
                                    ' PMT matched here is also what the NIT service entry is
                                    ' tagged with.
                                    If assocPMT.Tag.From = source Then

                                        changedObj = assocPMT
                                        assocPMT.Tag.LCN = CType(newLcn, UInt16)

                                        Exit For

                                    End If

                                Next

                                Dim lcnDesc As LogicalChannelDescriptor = Nothing
                                Dim lcnService As LogicalChannelDescriptor.Service = Nothing

                                ' All LCN bookkeeping uses the first NIT transport stream. It is
                                ' created together with an LCN descriptor only when there is none
                                ' and a real LCN is being set.
                                If Stream.NIT.TransportStreams.Count = 0 AndAlso Not newLcn = 0 Then

                                    Stream.NIT.TransportStreams.Add(New DVBTables.NIT.TransportStream)
                                    lcnDesc = New LogicalChannelDescriptor
                                    Stream.NIT.TransportStreams(0).Descriptors.Add(lcnDesc)

                                ElseIf Stream.NIT.TransportStreams.Count > 0 Then

                                    ' Every LCN descriptor of the first transport stream is
                                    ' scanned, and lcnDesc ends as the last one found. A service
                                    ' matches only when it has the old number and is tagged with
                                    ' this PMT.
                                    For Each desc As Descriptor In Stream.NIT.TransportStreams(0).Descriptors
                                        If TypeOf desc Is LogicalChannelDescriptor Then
                                            lcnDesc = desc
                                            For Each srv As LogicalChannelDescriptor.Service In lcnDesc.Services
                                                If srv.LogicalChannelNumber = oldValue AndAlso srv.Tag Is changedObj Then
                                                    lcnService = srv
                                                    If newLcn = 0 Then
                                                        ' Exit For follows right after Remove, so the
                                                        ' enumeration never continues over the changed
                                                        ' collection.
                                                        lcnDesc.Services.Remove(srv)
                                                    End If
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    Next

                                    ' Ensures a descriptor exists to hold a new service entry when
                                    ' the transport stream had none.
                                    If lcnDesc Is Nothing Then
                                        lcnDesc = New LogicalChannelDescriptor
                                        Stream.NIT.TransportStreams(0).Descriptors.Add(lcnDesc)
                                    End If

                                End If

                                ' No existing entry was found, so a new service is added for
                                ' the PMT's program number and tagged with the PMT for later
                                ' lookups; a zero LCN with no transport stream has none to clear.
                                If lcnService Is Nothing AndAlso lcnDesc IsNot Nothing Then

                                    ' changedObj is typed Object, so ProgramNumber is read through
                                    ' late binding on the PMT found above.
                                    lcnService = New LogicalChannelDescriptor.Service(changedObj.ProgramNumber, 1, newLcn)
                                    lcnService.Tag = changedObj
                                    lcnDesc.Services.Add(lcnService)

                                ElseIf lcnService IsNot Nothing Then

                                    ' The existing service keeps its tag and program number; only
                                    ' its channel number changes.
                                    lcnService.LogicalChannelNumber = newLcn

                                End If

                            End If
                        End If
                    ElseIf editedSubItemIndex = DetailsSubItemIndex Then

                        editedType = EditedItemType.ProviderName

                        Dim pid As UShort

                        If Not UInt16.TryParse(item.SubItems(PidSubItemIndex).Text, pid) Then
                            ' The details cell shows the provider with a "Provider: " prefix, so
                            ' the restored text gets it back.
                            item.SubItems(DetailsSubItemIndex).Text = "Provider: " & aE.OldValue
                            Exit Sub
                        Else

                            Dim source As String = item.Tag.From

                            ' The PMT is picked the same way as for a service name edit: by
                            ' program number, PID and the row's source.
                            For Each curPmt As PMT In OutputStream.PMTs.GetByProgramN(item.SubItems(ProgSubItemIndex).Text).GetByPID(pid)

                                If curPmt.Tag.From = source Then

                                    changedObj = curPmt

                                    ChangePMTProviderName(curPmt, item.SubItems(DetailsSubItemIndex).Text)

                                    Exit For

                                End If

                            Next

                        End If

                    End If

                Case DTVStandard.ATSC

                    ' Source id, major and minor channel edits apply only to PMT rows. Each
                    ' updates the TVCT when it exists and is complete, otherwise the CVCT under
                    ' the same condition, and never both.
                    If editedSubItemIndex = SourceIdSubItemIndex Then

                        editedType = EditedItemType.SourceId

                        If item.Name.Substring(0, 3) = "PMT" Then

                            Dim newSourceId As Integer = 0

                            ' An empty cell leaves newSourceId at 0, which passes these checks,
                            ' while a typed "0" is refused.
                            If item.SubItems(SourceIdSubItemIndex).Text.Length > 0 AndAlso Not Integer.TryParse(item.SubItems(SourceIdSubItemIndex).Text, newSourceId) Then
                                item.SubItems(SourceIdSubItemIndex).Text = aE.OldValue
                                Exit Sub
                            ElseIf newSourceId < 0 OrElse newSourceId > 4095 OrElse item.SubItems(SourceIdSubItemIndex).Text = "0" Then
                                MsgBox("The Source Id value must be within 1 and 4095.", MsgBoxStyle.Information)
                                item.SubItems(SourceIdSubItemIndex).Text = aE.OldValue
                                Exit Sub
                            End If

                            If Stream.TVCT IsNot Nothing AndAlso Stream.TVCT.IsCompleted Then

                                For Each chan As TVCT.TVCTChannel In Stream.TVCT.Channels

                                    ' A value already used by another channel is refused; the
                                    ' channel holding the old value does not count. For example,
                                    ' with old 10 and new 12, an existing channel with 12 causes a
                                    ' refusal.
                                    If chan.SourceId = newSourceId AndAlso Not chan.SourceId = oldValue Then
                                        MsgBox("Source Id " & CStr(newSourceId) & " already presents on the output stream.", MsgBoxStyle.Exclamation)
                                        item.SubItems(SourceIdSubItemIndex).Text = aE.OldValue
                                        Exit Sub
                                    End If

                                Next

                                ' PID and program number come from the node name. "PMT02560003"
                                ' gives Substring(3, 4) = "0256", so PID 256, and Substring(7) =
                                ' "0003", so program 3.
                                Dim pid As UInt16 = item.Name.Substring(3, 4)
                                Dim progNum As UInt16 = item.Name.Substring(7)
                                Dim source As String = item.SubItems(FromSubItemIndex).Text
                                If source.Contains(",") Then
                                    source = source.Split(",")(0)
                                End If

                                ' The first PMT matching source, program and PID is the one the
                                ' channels are tagged with.
                                Dim selectedPmt As PMT = GetPMTsFrom(source).GetByProgramN(progNum).GetByPID(pid)(0)

                                For Each tChan As TVCT.TVCTChannel In Stream.TVCT.Channels
                                    ' Channels are linked to their PMT by reference through Tag,
                                    ' and only the first such channel is changed.
                                    If tChan.Tag Is selectedPmt Then
                                        tChan.SourceId = newSourceId
                                        Exit For
                                    End If
                                Next

                                changedObj = selectedPmt

                            ElseIf Stream.CVCT IsNot Nothing AndAlso Stream.CVCT.IsCompleted Then

                                For Each chan As CVCT.CVCTChannel In Stream.CVCT.Channels
                                    If chan.SourceId = newSourceId AndAlso Not chan.SourceId = oldValue Then
                                        MsgBox("Source Id " & CStr(newSourceId) & " already presents on the output stream.", MsgBoxStyle.Exclamation)
                                        item.SubItems(SourceIdSubItemIndex).Text = aE.OldValue
                                        Exit Sub
                                    End If
                                Next

                                ' Same steps as the TVCT case above, applied to cable channels.
                                Dim pid As UInt16 = item.Name.Substring(3, 4)
                                Dim progNum As UInt16 = item.Name.Substring(7)
                                Dim source As String = item.SubItems(FromSubItemIndex).Text
                                If source.Contains(",") Then
                                    source = source.Split(",")(0)
                                End If

                                Dim selectedPmt As PMT = GetPMTsFrom(source).GetByProgramN(progNum).GetByPID(pid)(0)

                                For Each tChan As CVCT.CVCTChannel In Stream.CVCT.Channels
                                    If tChan.Tag Is selectedPmt Then
                                        tChan.SourceId = newSourceId
                                        Exit For
                                    End If
                                Next

                                changedObj = selectedPmt

                            End If

                        End If

                    ElseIf editedSubItemIndex = MajorChannelSubItemIndex Then

                        editedType = EditedItemType.MajorChannelNumber

                        If item.Name.Substring(0, 3) = "PMT" Then

                            Dim newMajorChannelNumber As Integer = 0

                            ' An empty cell leaves 0, which the lower bound refuses. No uniqueness
                            ' check is made for channel numbers.
                            If item.SubItems(MajorChannelSubItemIndex).Text.Length > 0 AndAlso Not Integer.TryParse(item.SubItems(MajorChannelSubItemIndex).Text, newMajorChannelNumber) Then
                                item.SubItems(MajorChannelSubItemIndex).Text = aE.OldValue
                                Exit Sub
                            ElseIf newMajorChannelNumber < 1 OrElse newMajorChannelNumber > 99 OrElse item.SubItems(MajorChannelSubItemIndex).Text = "0" Then
                                MsgBox("The Major Channel Number value must be within 1 and 99.", MsgBoxStyle.Information)
                                item.SubItems(MajorChannelSubItemIndex).Text = aE.OldValue
                                Exit Sub
                            End If

                            ' Same channel lookup as for source id: TVCT first, then CVCT, with
                            ' the PMT found from the node name.
                            If Stream.TVCT IsNot Nothing AndAlso Stream.TVCT.IsCompleted Then

                                Dim pid As UInt16 = item.Name.Substring(3, 4)
                                Dim progNum As UInt16 = item.Name.Substring(7)
                                Dim source As String = item.SubItems(FromSubItemIndex).Text
                                If source.Contains(",") Then
                                    source = source.Split(",")(0)
                                End If

                                Dim selectedPmt As PMT = GetPMTsFrom(source).GetByProgramN(progNum).GetByPID(pid)(0)

                                For Each tChan As TVCT.TVCTChannel In Stream.TVCT.Channels
                                    If tChan.Tag Is selectedPmt Then
                                        tChan.MajorChannelNumber = newMajorChannelNumber
                                        Exit For
                                    End If
                                Next

                                changedObj = selectedPmt

                            ElseIf Stream.CVCT IsNot Nothing AndAlso Stream.CVCT.IsCompleted Then

                                Dim pid As UInt16 = item.Name.Substring(3, 4)
                                Dim progNum As UInt16 = item.Name.Substring(7)
                                Dim source As String = item.SubItems(FromSubItemIndex).Text
                                If source.Contains(",") Then
                                    source = source.Split(",")(0)
                                End If

                                Dim selectedPmt As PMT = GetPMTsFrom(source).GetByProgramN(progNum).GetByPID(pid)(0)

                                For Each tChan As CVCT.CVCTChannel In Stream.CVCT.Channels
                                    If tChan.Tag Is selectedPmt Then
                                        tChan.MajorChannelNumber = newMajorChannelNumber
                                        Exit For
                                    End If
                                Next

                                changedObj = selectedPmt

                            End If

                        End If


                    ElseIf editedSubItemIndex = MinorChannelSubItemIndex Then

                        editedType = EditedItemType.MinorChannelNumber

                        If item.Name.Substring(0, 3) = "PMT" Then

                            Dim newMinorChannelNumber As Integer = 0

                            ' The same rules apply as for the major number, with 1 to 999 allowed.
                            If item.SubItems(MinorChannelSubItemIndex).Text.Length > 0 AndAlso Not Integer.TryParse(item.SubItems(MinorChannelSubItemIndex).Text, newMinorChannelNumber) Then
                                item.SubItems(MinorChannelSubItemIndex).Text = aE.OldValue
                                Exit Sub
                            ElseIf newMinorChannelNumber < 1 OrElse newMinorChannelNumber > 999 OrElse item.SubItems(MinorChannelSubItemIndex).Text = "0" Then
                                MsgBox("The Minor Channel Number value must be within 1 and 999.", MsgBoxStyle.Information)
                                item.SubItems(MinorChannelSubItemIndex).Text = aE.OldValue
                                Exit Sub
                            End If

                            ' TVCT is preferred, and the CVCT is used only when there is no
                            ' complete TVCT.
                            If Stream.TVCT IsNot Nothing AndAlso Stream.TVCT.IsCompleted Then

                                Dim pid As UInt16 = item.Name.Substring(3, 4)
                                Dim progNum As UInt16 = item.Name.Substring(7)
                                Dim source As String = item.SubItems(FromSubItemIndex).Text
                                If source.Contains(",") Then
                                    source = source.Split(",")(0)
                                End If

                                Dim selectedPmt As PMT = GetPMTsFrom(source).GetByProgramN(progNum).GetByPID(pid)(0)

                                For Each tChan As TVCT.TVCTChannel In Stream.TVCT.Channels
                                    If tChan.Tag Is selectedPmt Then
                                        tChan.MinorChannelNumber = newMinorChannelNumber
                                        Exit For
                                    End If
                                Next

                                changedObj = selectedPmt

                            ElseIf Stream.CVCT IsNot Nothing AndAlso Stream.CVCT.IsCompleted Then

                                Dim pid As UInt16 = item.Name.Substring(3, 4)
                                Dim progNum As UInt16 = item.Name.Substring(7)
                                Dim source As String = item.SubItems(FromSubItemIndex).Text
                                If source.Contains(",") Then
                                    source = source.Split(",")(0)
                                End If

                                Dim selectedPmt As PMT = GetPMTsFrom(source).GetByProgramN(progNum).GetByPID(pid)(0)

                                For Each tChan As CVCT.CVCTChannel In Stream.CVCT.Channels
                                    If tChan.Tag Is selectedPmt Then
                                        tChan.MinorChannelNumber = newMinorChannelNumber
                                        Exit For
                                    End If
                                Next

                                changedObj = selectedPmt

                            End If

                        End If

                    End If

            End Select

        End If

        ' oldValue is the parsed old cell text, so for service name and provider edits it is 0
        ' unless the old text happened to be numeric.
        RaiseEvent AfterEdit(changedObj, editedType, oldValue)

        ' Clears the edited object in the base class. This is reached only after a completed edit,
        ' never after an early exit.
        MyBase.SetEditedObject(Nothing)

    End Sub

End Class
