Imports MyClasses.DTVStream.MPEGTables
Imports MyClasses.DTVStream.DVBTables
Imports MyClasses.DTVStream.ATSCTables
Imports MyClasses.DTVStream.Descriptors
Imports MyClasses.DTVStream
Imports MyClasses.DTVStream.Collections

Partial Public Class OutputStreamView
    Inherits StreamView

#Region " Show methods "

    ''' <summary>
    ''' This rebuilds the whole tree from Stream. When newPMT matches a PMT by PID and program
    ''' number, that program's node is expanded if isNewPmtExpanded is True.
    ''' </summary>
    Private Sub ShowStream(Optional ByVal newPMT As PMT = Nothing, Optional ByVal isNewPmtExpanded As Boolean = True)
        ' WinForms controls may only be touched from the thread that created their handle. A call
        ' from any other thread is therefore posted to the UI thread, and nothing in the Else
        ' branch runs on the calling thread.
        If Me.InvokeRequired Then
            ' The delegate points back at this same method. The posted call re-enters it on the UI
            ' thread, where InvokeRequired is False, and the rebuild runs with the same newPMT and
            ' isNewPmtExpanded values.
            Dim d As New ShowStreamDelegate(AddressOf ShowStream)
            ' BeginInvoke returns at once, so callers on other threads do not wait for the
            ' rebuild. The argument order must match the parameters.
            Me.BeginInvoke(d, New Object() {newPMT, isNewPmtExpanded})
        Else
            ' _Showing stays True from here until the line after EndUpdate at the EndShow label.
            ' Every path through the rebuild reaches that label, including the GoTo for an empty
            ' tree and the Exit Select in the ATSC branch, so the flag is cleared again at the end
            ' of each call.
            _Showing = True

            ' Nothing here means no node was selected, and the restore step at the end then does
            ' nothing.
            Dim selItemPath As String = Nothing
            ' The path is taken before Nodes.Clear, so it can be restored after the rebuild.
            If Me.SelectedItems.Count > 0 Then selItemPath = Me.SelectedItems(0).FullPath

            ' The three ExpandNodes lists are per-call work lists: node names are queued while
            ' nodes are built and are expanded after EndUpdate. They are separate from the
            ' LastExpanded lists, which carry expansion from one call to the next.
            Me.ExpandNodesRoot.Clear()
            Me.ExpandNodesSec.Clear()
            Me.ExpandNodesThird.Clear()
            ' deletedItems holds child indices that are removed only after a scan finishes, so a
            ' child collection is never changed while For Each is still walking it.
            Dim deletedItems As New List(Of Integer)

            ' BeginUpdate suspends repainting while the tree is rebuilt. It is paired with the
            ' EndUpdate at the EndShow label, which every path below reaches.
            Me.BeginUpdate()
            ' The tree starts empty, so the "existing node" lookups below find only nodes added
            ' earlier in this same call.
            Me.Nodes.Clear()

            ' A PAT without associations gets no node.
            If Stream.PAT IsNot Nothing AndAlso Stream.PAT.AssociationTable.Count > 0 Then
                ' Right after Nodes.Clear no root node exists, so a fresh PAT node is built here.
                ' The Else branch reads the text after the seven-character "TS Id: " prefix, for
                ' example "TS Id: 1025" yields 1025, and rewrites the text only when the id
                ' differs.
                If Me.Nodes.IndexOfKey("PAT") = -1 Then
                    Dim pat_Node As New TreeListView.TreeListNode
                    pat_Node.Text = "PAT"
                    pat_Node.Name = "PAT"
                    ' Image 1 is the image this method gives table-level nodes: PAT, CAT, NIT,
                    ' SDT, EIT, TDT, TOT, MIP, MGT, TVCT, CVCT and the EIT children under MGT all
                    ' get it.
                    pat_Node.ImageIndex = 1
                    pat_Node.SelectedImageIndex = 1

                    ' This adds DetailsSubItemIndex + 1 empty sub-items, so every column index
                    ' used below must not be greater than DetailsSubItemIndex. Every node built in
                    ' this method repeats this step before it writes any column.
                    For x As Integer = 0 To Me.DetailsSubItemIndex
                        pat_Node.SubItems.Add("")
                    Next
                    pat_Node.SubItems.Item(Me.DetailsSubItemIndex).Text = "TS Id: " & Stream.PAT.TransportStreamId
                    ' Inserting at index 0 puts the PAT first among the root nodes. The CAT, MGT,
                    ' TVCT and CVCT steps below count the PAT node when they work out their own
                    ' index.
                    Me.Nodes.Insert(0, pat_Node)
                Else
                    If CUShort(Me.Nodes.Item("PAT").SubItems.Item(Me.DetailsSubItemIndex).Text.Substring(7)) <> Stream.PAT.TransportStreamId Then
                        Me.Nodes.Item("PAT").SubItems.Item(Me.DetailsSubItemIndex).Text = "TS Id: " & Stream.PAT.TransportStreamId
                    End If
                End If

                ' Sorting and tagging below work on displayService. Program nodes are created in
                ' its order.
                Dim displayService As PAT.ProgramAssociationCollection = Stream.PAT.AssociationTable.Clone

                For Each serv As PAT.ProgramAssociationCls In displayService
                    ' Every association gets a ServiceTag here, so the serv.Tag.From comparisons
                    ' below never read from a null Tag.
                    If serv.Tag Is Nothing Then serv.Tag = New ServiceTag
                Next

                ' Only the four named orderings reorder the clone; SortOrdering.None and any other
                ' value leave it in PAT order. The chosen order decides where each new program
                ' node is inserted in the loop below.
                Select Case _Sorting
                    Case SortOrdering.PIDAscending
                        displayService.SortByPID(PAT.SortOrdering.Ascending)
                    Case SortOrdering.PIDDescending
                        displayService.SortByPID(PAT.SortOrdering.Descending)
                    Case SortOrdering.ProgramNumberAscending
                        displayService.SortByProgramNumber(PAT.SortOrdering.Ascending)
                    Case SortOrdering.ProgramNumberDescending
                        displayService.SortByProgramNumber(PAT.SortOrdering.Descending)
                    Case SortOrdering.None
                        'Do noting
                End Select

                ' i is the association's position in the sorted clone, and it doubles as the
                ' insertion index of a new program node, so the children of the PAT node follow
                ' the sorted order.
                For i As Integer = 0 To displayService.Count - 1
                    Dim serv As PAT.ProgramAssociationCls = displayService.Item(i)

                    Dim progPid As UShort = serv.PID

                    Dim progNode As TreeListView.TreeListNode = Nothing

                    ' A program node is identified by PID, program number, From and
                    ' OriginalProgramNumber. The same PID and program number from two sources give
                    ' two separate nodes.
                    For Each n As TreeListView.TreeListNode In Me.Nodes.Item("PAT").Nodes
                        ' Both the PID and program number texts were written from UShort values
                        ' when the program node was made, so CUShort can read them back. The loop
                        ' finds a node only when all four keys match an association handled
                        ' earlier in this call.
                        If CUShort(n.SubItems.Item(Me.PidSubItemIndex).Text) = serv.PID AndAlso CUShort(n.SubItems.Item(Me.ProgSubItemIndex).Text) = serv.ProgramNumber AndAlso _
                         n.Tag.From = serv.Tag.From AndAlso n.Tag.OriginalProgramNumber = serv.Tag.OriginalProgramNumber Then
                            progNode = n
                            Exit For
                        End If
                    Next

                    If progNode Is Nothing Then
                        progNode = New TreeListView.TreeListNode
                        progNode.Text = "Prog. " & serv.ProgramNumber
                        ' The key is "PMT" plus the PID and the program number, each padded to
                        ' four digits: PID 256 and program 3 give "PMT02560003". The TVCT and CVCT
                        ' steps read the program number back from the eighth character on. Two
                        ' programs with the same PID and number from different sources share this
                        ' name.
                        progNode.Name = "PMT" & Format(serv.PID, "0000") & Format(serv.ProgramNumber, "0000")

                        For x As Integer = 0 To Me.DetailsSubItemIndex
                            progNode.SubItems.Add("")
                        Next

                        ' The UShort values are turned into text here. The matching and collision
                        ' steps later parse or compare these strings, so the texts must stay plain
                        ' decimal numbers.
                        progNode.SubItems.Item(Me.PidSubItemIndex).Text = progPid
                        progNode.SubItems.Item(Me.ProgSubItemIndex).Text = serv.ProgramNumber
                        progNode.ForeColor = Color.Black
                        ' With UseItemStyleForSubItems False, each sub-item keeps its own
                        ' ForeColor and BackColor. The colouring loops and the red collision marks
                        ' below depend on this, because otherwise the node's own colours would
                        ' apply to every column.
                        progNode.UseItemStyleForSubItems = False
                        progNode.ImageIndex = 2
                        progNode.SelectedImageIndex = 2

                        ' The From column stays empty for an association without a source. Such
                        ' nodes are the ones that the DuplicateOf step after the PMT pass links to
                        ' an original.
                        If serv.Tag.From IsNot Nothing Then progNode.SubItems.Item(Me.FromSubItemIndex).Text = serv.Tag.From

                        progNode.SubItems.Item(Me.DetailsSubItemIndex).TextAlign = HorizontalAlignment.Left

                        ' The tag keeps From and OriginalProgramNumber, which the matching in the
                        ' NIT, SDT and collision steps compares against.
                        progNode.Tag = New PmtNodeTag

                        If serv.Tag IsNot Nothing Then
                            progNode.Tag.From = serv.Tag.From
                            progNode.Tag.OriginalProgramNumber = serv.Tag.OriginalProgramNumber
                        End If

                        ' The sorted position is clamped to the current child count, so Insert
                        ' never goes past the end. For example, position 5 with 3 children inserts
                        ' at 3.
                        Dim insIdx As Integer = i
                        If insIdx > Me.Nodes.Item("PAT").Nodes.Count Then insIdx = Me.Nodes.Item("PAT").Nodes.Count

                        Me.Nodes.Item("PAT").Nodes.Insert(insIdx, progNode)

                        ' The PAT root is queued for expansion when its first program node is
                        ' created. The IndexOf check keeps a single entry however many programs
                        ' are added.
                        If Me.ExpandNodesRoot.IndexOf("PAT") = -1 Then Me.ExpandNodesRoot.Add("PAT")
                    End If

                    Dim hasPmt As Boolean = False

                    ' A program is shown active only if a PMT with its program number has the same
                    ' From value. Otherwise it turns gray and uses image 3.
                    Dim indices As Integer() = Stream.PMTs.GetIndicesByProgramN(serv.ProgramNumber)

                    ' GetIndicesByProgramN gives positions in Stream.PMTs. Only one PMT with a
                    ' matching From is needed, so the loop stops at the first. With no indices,
                    ' the program stays inactive.
                    For Each idx As Integer In indices
                        Dim pPmt As PMT = Stream.PMTs.Item(idx)
                        ' A PMT without a Tag never counts, even when the association has no
                        ' source either.
                        If pPmt.Tag IsNot Nothing AndAlso pPmt.Tag.From = serv.Tag.From Then
                            hasPmt = True
                            Exit For
                        End If
                    Next

                    ' Black marks a program that has a PMT from the same source, and gray marks
                    ' every other program. The choice is made again on each call, for nodes found
                    ' by the lookup above as well as for new ones.
                    Dim nodeForeColor As Color

                    If hasPmt Then
                        nodeForeColor = Color.Black
                    Else
                        nodeForeColor = Color.Gray

                        ' Images 2 and 3 must be set before the NIT, SDT and VCT steps below,
                        ' which map 2 to 34 and 3 to 35 for radio and audio services.
                        progNode.ImageIndex = 3
                        progNode.SelectedImageIndex = 3
                    End If

                    progNode.ForeColor = nodeForeColor

                    For Each si As TreeListView.ContainerListViewObject.ContainerListViewSubItem In progNode.SubItems
                        si.ForeColor = nodeForeColor
                    Next
                Next

                ' This second pass fills program children from each PMT. A PMT is skipped when no
                ' association matches it on program number, PID, From and OriginalProgramNumber,
                ' or when its Tag is Nothing.
                For Each streamPmt As PMT In Stream.PMTs
                    ' Filtering the clone first by program number and then by PID leaves only the
                    ' associations that point at this PMT. When nothing is left, the PMT is not in
                    ' the PAT and gets no children.
                    Dim patCols As PAT.ProgramAssociationCollection = displayService.GetByProgramNumber(streamPmt.ProgramNumber).GetByPID(streamPmt.PID)

                    If patCols.Count = 0 Then Continue For

                    Dim patItem As PAT.ProgramAssociationCls = Nothing
                    ' Several associations can share a PID and program number when they come from
                    ' different sources. The source and the original program number single out the
                    ' one that belongs to this PMT.
                    For Each p As PAT.ProgramAssociationCls In patCols
                        If streamPmt.Tag IsNot Nothing AndAlso streamPmt.Tag.From = p.Tag.From AndAlso streamPmt.Tag.OriginalProgramNumber = p.Tag.OriginalProgramNumber Then
                            patItem = p
                            Exit For
                        End If
                    Next

                    If patItem Is Nothing Then Continue For


                    ' The node for this PMT was created in the first pass, because patItem matched
                    ' it on the same four keys: PID, program number, From and
                    ' OriginalProgramNumber.
                    Dim progNode As TreeListView.TreeListNode

                    For Each n As TreeListView.TreeListNode In Me.Nodes.Item("PAT").Nodes
                        If CUShort(n.SubItems.Item(Me.PidSubItemIndex).Text) = streamPmt.PID AndAlso CUShort(n.SubItems.Item(Me.ProgSubItemIndex).Text) = streamPmt.ProgramNumber AndAlso _
                         n.Tag.From = streamPmt.Tag.From AndAlso n.Tag.OriginalProgramNumber = streamPmt.Tag.OriginalProgramNumber Then
                            progNode = n
                            Exit For
                        End If
                    Next


                    ' This appends the original service name, or the original program number when
                    ' no name is known, to the From column. For example, From "In1" with original
                    ' program 5 becomes "In1, Prog.5".
                    If streamPmt.Tag.From IsNot Nothing AndAlso streamPmt.Tag.ServiceName IsNot Nothing Then
                        ' length is the current end of the From text, so Insert at that position
                        ' appends. The original service name is added only when it differs from
                        ' the current service name. When no original name is known, a non-zero
                        ' original program number is used instead, and zero adds nothing.
                        Dim length As Integer = progNode.SubItems.Item(Me.FromSubItemIndex).Text.Length

                        If streamPmt.Tag.OriginalServiceName IsNot Nothing AndAlso streamPmt.Tag.ServiceName <> streamPmt.Tag.OriginalServiceName Then
                            progNode.SubItems.Item(Me.FromSubItemIndex).Text = progNode.SubItems.Item(Me.FromSubItemIndex).Text.Insert(length, ", " & streamPmt.Tag.OriginalServiceName)
                        ElseIf streamPmt.Tag.OriginalServiceName Is Nothing AndAlso streamPmt.Tag.OriginalProgramNumber <> 0 Then
                            progNode.SubItems.Item(Me.FromSubItemIndex).Text = progNode.SubItems.Item(Me.FromSubItemIndex).Text.Insert(length, ", Prog." & streamPmt.Tag.OriginalProgramNumber)
                        End If
                    End If


                    'Delete ELM
                    For Each n As TreeListView.TreeListNode In progNode.Nodes
                        ' Every child of a program node must carry a numeric PID text. ECM
                        ' children match neither prefix and are left in place here.
                        Dim ePID As UShort = CUShort(n.SubItems.Item(Me.PidSubItemIndex).Text)
                        ' Children are classified by the first three characters of their names:
                        ' "ELM" for elementary streams, "PCR" for the separate clock node and
                        ' "ECM" for program-level CA nodes. Every child name built in this method
                        ' starts with such a three-letter prefix.
                        If n.Name.Substring(0, 3) = "ELM" Then
                            ' An elementary node is dropped when the PMT no longer lists its PID.
                            ' A PCR node is dropped when the PCR has moved to another PID.
                            If Not streamPmt.ElementaryStreamExists(ePID) Then
                                deletedItems.Add(n.Index)
                            End If
                        ElseIf n.Name.Substring(0, 3) = "PCR" Then
                            If streamPmt.PCR.PID <> ePID Then
                                deletedItems.Add(n.Index)
                            End If
                        End If
                    Next

                    ' Removing from the highest index down keeps the indices that are still to be
                    ' removed valid.
                    deletedItems.Sort()
                    ' Sort followed by Reverse gives descending indices, so 0, 3, 1 becomes 3, 1,
                    ' 0. Removing index 3 first leaves indices 1 and 0 pointing at the right
                    ' nodes.
                    deletedItems.Reverse()

                    For Each idx As Integer In deletedItems
                        progNode.Nodes.Item(idx).Remove()
                    Next
                    ' deletedItems is shared by the program, CAT and MGT steps, so it must be
                    ' empty after each use.
                    deletedItems.Clear()


                    ' add_pcr becomes False when an elementary stream carries the PCR.
                    Dim add_pcr As Boolean = True

                    ' A PMT with no program definitions gets no elementary nodes, and add_pcr
                    ' stays True, so a valid PCR is shown as a separate node.
                    If streamPmt.ProgramDefinitions.Count > 0 Then

                        ' esPIDs lists the stream PIDs in the PMT's own order. The definitions are
                        ' visited through this list rather than directly, so the list can be
                        ' re-sorted without touching the PMT.
                        Dim esPIDs As New List(Of UShort)

                        For Each pd As PMT.ProgramDefinition In streamPmt.ProgramDefinitions
                            esPIDs.Add(pd.ElementaryPID)
                        Next

                        ' The PCR PID is added once, even when no elementary stream carries it.
                        ' When GetByPID returns Nothing for a PID, that PID is
                        ' skipped.
                        If Not esPIDs.Contains(streamPmt.PCR.PID) Then esPIDs.Add(streamPmt.PCR.PID)

                        ' PIDs are re-sorted only when the ordering changed since the last call.
                        ' Otherwise they keep the PMT order.
                        If Me.OldSorting <> Me._Sorting Then
                            ' Sort gives ascending PIDs, and only PIDDescending reverses them.
                            ' Every other ordering, None included, visits the PIDs in ascending
                            ' order after a change.
                            esPIDs.Sort()
                            If Sorting = SortOrdering.PIDDescending Then esPIDs.Reverse()
                        End If

                        For i As Integer = 0 To esPIDs.Count - 1
                            ' The definition is fetched by PID, so after sorting, the index i no
                            ' longer follows the definition order.
                            Dim progDef As PMT.ProgramDefinition = streamPmt.ProgramDefinitions.GetByPID(esPIDs.Item(i))

                            If progDef Is Nothing Then Continue For

                            ' ePID and esType are read once here, because the node lookup, the PCR
                            ' test and the Select below all use them.
                            Dim ePID As UShort = progDef.ElementaryPID
                            Dim esType As Byte = progDef.StreamType
                            Dim desc As String = ""
                            Dim nodeText As String
                            Dim imageIndex As Integer

                            ' The stream type picks the label, the description and a base image
                            ' index. Offsets are added later: +2 when the stream carries the PCR,
                            ' +4 when it is crypted video or audio, and +1 when its rate is 0. For
                            ' example, crypted MPEG-2 video with PCR and a zero rate gives 4 + 2 +
                            ' 4 + 1 = 11. The image list has to keep this layout.
                            Select Case esType
                                Case StreamType.ITUT_ISO_IEC_Reserved
                                    ' Reserved stream types get no node at all.
                                    Continue For
                                ' Each Case only fixes the text and a base image, and the PCR,
                                ' crypt and rate offsets are added on top. Video starts at 4 and
                                ' audio at 12, so video covers 4 to 11 and audio 12 to 19 with
                                ' every offset applied.
                                Case StreamType.ITUT_A_ISO_IEC_11172_2_Video
                                    nodeText = "Video"
                                    desc = "MPEG-1 stream"
                                    imageIndex = 4
                                Case StreamType.ITUT_REC_H_262_ISO_IEC_13818_2_Video_or_ISO_IEC_11172_2_Constrained_parameter_video_stream
                                    nodeText = "Video"
                                    desc = "MPEG-2 stream"
                                    imageIndex = 4
                                Case StreamType.ISO_IEC_11172_3_Audio
                                    nodeText = "Audio"
                                    desc = "MPEG-1 stream"
                                    imageIndex = 12
                                Case StreamType.ISO_IEC_13818_3_Audio
                                    nodeText = "Audio"
                                    desc = "MPEG-2 stream"
                                    imageIndex = 12
                                Case StreamType.ITUT_REC_H_222_0_ISO_IEC_13818_1_private_sections
                                    nodeText = "Private Sections"
                                    ' Private sections get no description, so their Details column
                                    ' stays blank.
                                    imageIndex = 38
                                Case StreamType.ITUT_REC_H_222_0_ISO_IEC_13818_1_PES_packets_containing_private_data
                                    nodeText = "Data"
                                    desc = "PES carrying Private Data"
                                    imageIndex = 20
                                Case StreamType.ISO_IEC_13818_6_type_A
                                    nodeText = "DSM-CC"
                                    desc = "Multiprotocol Encapsulation"
                                    imageIndex = 36
                                Case StreamType.ISO_IEC_13818_6_type_B
                                    nodeText = "DSM-CC"
                                    desc = "User-Network Messages"
                                    imageIndex = 36
                                Case StreamType.ISO_IEC_13818_6_type_C
                                    nodeText = "DSM-CC"
                                    desc = "Stream Descriptors"
                                    imageIndex = 36
                                Case StreamType.ISO_IEC_13818_6_type_D
                                    nodeText = "DSM-CC"
                                    desc = "Sections of any types"
                                    imageIndex = 36
                                Case StreamType.ISO_IEC_13818_7_Audio_with_ADTS_transport_syntax
                                    nodeText = "Audio"
                                    desc = "AAC stream"
                                    imageIndex = 12
                                Case StreamType.ITUT_REC_H_264_ISO_IEC_14496_10
                                    nodeText = "Video"
                                    desc = "H.264 stream"
                                    imageIndex = 4
                                Case StreamType.AC_3_Audio_stream
                                    nodeText = "Audio"
                                    desc = "AC-3 stream"
                                    imageIndex = 12
                                Case StreamType.E_AC_3
                                    nodeText = "Audio"
                                    desc = "E-AC-3 stream"
                                    imageIndex = 12
                                ' Any stream type not named above shows as "Other", with base
                                ' image 30 and no description.
                                Case Else
                                    nodeText = "Other"
                                    imageIndex = 30
                            End Select

                            ' When the PCR travels on this elementary stream, the stream node
                            ' shows it, and no separate PCR node is added for the program.
                            If ePID = streamPmt.PCR.PID Then
                                nodeText = nodeText & " with PCR"
                                imageIndex += 2
                                add_pcr = False
                            End If

                            ' ContainsCrypted belongs to the whole PMT, so every video and audio
                            ' stream of a crypted program is labelled crypted. Data and other
                            ' streams never are.
                            If streamPmt.ContainsCrypted Then
                                ' The test reads nodeText, so "Video with PCR" and "Audio with
                                ' PCR" also match, and their crypted images take both offsets. For
                                ' example, crypted audio with PCR gives 12 + 2 + 4 = 18.
                                If nodeText.Contains("Video") OrElse nodeText.Contains("Audio") Then
                                    desc = "Crypted " & desc
                                    imageIndex += 4
                                End If
                            End If


                            Dim elmNode As TreeListView.TreeListNode = Nothing

                            ' Elementary nodes are matched by the "ELM" prefix and the PID alone.
                            For Each n As TreeListView.TreeListNode In progNode.Nodes
                                ' Elementary nodes are looked up among this program's children
                                ' only. The same PID under two programs therefore gives two
                                ' separate nodes, which the PID collision step later compares.
                                If n.Name.Substring(0, 3) = "ELM" AndAlso CUShort(n.SubItems.Item(Me.PidSubItemIndex).Text) = ePID Then
                                    elmNode = n
                                    Exit For
                                End If
                            Next


                            If elmNode Is Nothing Then

                                elmNode = New TreeListView.TreeListNode
                                ' For example, PID 33 gives "ELM0033". The checks on the first
                                ' three characters read the prefix of this name.
                                elmNode.Name = "ELM" & Format(ePID, "0000")

                                For x As Integer = 0 To Me.DetailsSubItemIndex
                                    elmNode.SubItems.Add("")
                                Next
                                ' The PID column gets the output PID. A source PID that differs is
                                ' shown only in the From column.
                                elmNode.SubItems.Item(Me.PidSubItemIndex).Text = progDef.ElementaryPID
                                If progDef.Tag IsNot Nothing Then
                                    ' The node keeps the definition's Tag, whose From is the first
                                    ' choice when the collision step works out a stream's source.
                                    elmNode.Tag = progDef.Tag
                                    If progDef.Tag.From IsNot Nothing Then
                                        elmNode.SubItems.Item(Me.FromSubItemIndex).Text = progDef.Tag.From
                                        ' A source PID is shown only when it is non-zero and
                                        ' differs from the output PID. For example, source PID 100
                                        ' remapped to 200 shows "In1, PID 100".
                                        If progDef.Tag.SourcePID <> 0 AndAlso progDef.Tag.SourcePID <> progDef.ElementaryPID Then
                                            elmNode.SubItems.Item(Me.FromSubItemIndex).Text &= ", PID " & progDef.Tag.SourcePID
                                        End If
                                    ElseIf progDef.Tag.SourcePID <> 0 AndAlso progDef.Tag.SourcePID <> progDef.ElementaryPID Then
                                        elmNode.SubItems.Item(Me.FromSubItemIndex).Text = "PID " & progDef.Tag.SourcePID
                                    End If
                                End If

                                elmNode.SubItems.Item(Me.DetailsSubItemIndex).TextAlign = HorizontalAlignment.Left


                                ' Only a non-empty description is written, so Private Sections and
                                ' Other streams keep an empty Details cell.
                                If desc.Length > 0 Then elmNode.SubItems.Item(Me.DetailsSubItemIndex).Text = desc

                                elmNode.UseItemStyleForSubItems = False


                                ' The new node goes before the first child with a larger PID, or a
                                ' smaller one in descending order. Exit Select skips the Add, so a
                                ' node is appended only when no such child exists. No sorting and
                                ' the program-number orderings both use ascending PIDs here.
                                Select Case Me._Sorting
                                    ' For example, with children at PIDs 300 and 200, a new node
                                    ' at PID 250 is inserted at index 1, between them. Every child
                                    ' kind takes part in this comparison through its PID column,
                                    ' including PCR and program-level ECM nodes.
                                    Case SortOrdering.PIDDescending
                                        For Each n As TreeListView.TreeListNode In progNode.Nodes
                                            Dim nPID As UInt16 = CUShort(n.SubItems.Item(Me.PidSubItemIndex).Text)
                                            If ePID > nPID Then
                                                progNode.Nodes.Insert(n.Index, elmNode)
                                                Exit Select
                                            End If
                                        Next
                                        progNode.Nodes.Add(elmNode)
                                    ' For example, with children at PIDs 100 and 300, a new node
                                    ' at PID 200 is inserted at index 1. A node at PID 400 passes
                                    ' every child and is appended by the Add after the loop.
                                    Case Else
                                        For Each n As TreeListView.TreeListNode In progNode.Nodes
                                            Dim nPID As UInt16 = CUShort(n.SubItems.Item(Me.PidSubItemIndex).Text)
                                            If ePID < nPID Then
                                                progNode.Nodes.Insert(n.Index, elmNode)
                                                Exit Select
                                            End If
                                        Next
                                        progNode.Nodes.Add(elmNode)
                                End Select

                                ' Expansion comes back from the state saved at the end of the
                                ' previous call.
                                If Me.LastExpandedNodesSec.Contains(progNode.Name) AndAlso Not Me.ExpandNodesSec.Contains(progNode.Name) Then Me.ExpandNodesSec.Add(progNode.Name)
                                ' newPMT is matched on PID and program number only. Program nodes
                                ' from different sources that share those two values are therefore
                                ' all queued for expansion.
                                If newPMT IsNot Nothing AndAlso newPMT.PID = streamPmt.PID AndAlso newPMT.ProgramNumber = streamPmt.ProgramNumber Then
                                    If isNewPmtExpanded AndAlso Not Me.ExpandNodesSec.Contains(progNode.Name) Then
                                        Me.ExpandNodesSec.Add(progNode.Name)
                                    End If
                                End If

                                ' An elementary node is reopened when its name was saved as
                                ' expanded at the end of the last call. Names like "ELM0033"
                                ' repeat across programs, so one saved name can reopen the node in
                                ' several programs.
                                If Me.LastExpandedNodesThird.Contains(elmNode.Name) AndAlso Not Me.ExpandNodesThird.Contains(elmNode.Name) Then Me.ExpandNodesThird.Add(elmNode.Name)

                            End If

                            ' Text, colour and image are refreshed on reused nodes as well.
                            elmNode.Text = nodeText
                            ' Black is the default, and only a zero rate turns the node gray.
                            Dim nodeForeColor As Color = Color.Black


                            ' A zero rate means the stream is inactive. It is drawn in gray with
                            ' the image one step further on.
                            If progDef.Rate = 0 Then
                                ' For example, MPEG-2 video that carries the PCR has image 4 + 2 =
                                ' 6, and with a zero rate it becomes 7.
                                imageIndex += 1
                                nodeForeColor = Color.Gray
                            End If

                            elmNode.ForeColor = nodeForeColor

                            For Each si As TreeListView.ContainerListViewObject.ContainerListViewSubItem In elmNode.SubItems
                                si.ForeColor = nodeForeColor
                            Next

                            elmNode.ImageIndex = imageIndex
                            elmNode.SelectedImageIndex = imageIndex

                            ' With ECMs, each one gets a child under the elementary node, and the
                            ' Continue For at the end skips the clearing step. Without ECMs, the
                            ' node's children are cleared.
                            If progDef.ECMs.Count <> 0 Then

                                For Each ecm As PMT.ECM In progDef.ECMs
                                    Dim ecmPID As UShort = ecm.PID
                                    Dim caSystemId As UShort = ecm.CASystemId

                                    Dim ecmNode As TreeListView.TreeListNode = Nothing

                                    ' ECM children are looked up by PID alone, because this method
                                    ' adds no other kind of child under an elementary node.
                                    For Each n As TreeListView.TreeListNode In elmNode.Nodes
                                        If CUShort(n.SubItems.Item(Me.PidSubItemIndex).Text) = ecmPID Then
                                            ecmNode = n
                                            Exit For
                                        End If
                                    Next

                                    If ecmNode Is Nothing Then

                                        ecmNode = New TreeListView.TreeListNode
                                        ecmNode.Text = "ECM"
                                        ' ECM names are "ECM" plus the four-digit PID, for example
                                        ' PID 1500 gives "ECM1500".
                                        ecmNode.Name = "ECM" & Format(ecmPID, "0000")
                                        ' The ECM's own Tag is stored on the node. The collision
                                        ' step, however, matches ECMs through their programs
                                        ' rather than through this tag.
                                        ecmNode.Tag = ecm.Tag

                                        For j As Integer = 0 To Me.DetailsSubItemIndex
                                            ecmNode.SubItems.Add("")
                                        Next

                                        ecmNode.SubItems.Item(Me.PidSubItemIndex).Text = ecmPID
                                        ecmNode.SubItems.Item(Me.DetailsSubItemIndex).Text = "System Id: " & caSystemId
                                        ecmNode.SubItems.Item(Me.DetailsSubItemIndex).TextAlign = HorizontalAlignment.Left
                                        ecmNode.UseItemStyleForSubItems = False
                                        elmNode.Nodes.Add(ecmNode)
                                    End If
                                    ' The ECM node is matched by PID only, so ECMs that share a
                                    ' PID share a node. The rate comes from the GetByPID result.
                                    Dim ecmrate As UInteger = progDef.ECMs.GetByPID(ecmPID).Rate


                                    Dim ecmNodeForeColor As Color = Color.Black

                                    If ecmrate = 0 Then
                                        ecmNodeForeColor = Color.Gray
                                        ' ECM images come as a pair: 26 when active and 27 when
                                        ' the rate is 0. PCR uses 28 and 29, and EMM uses 24 and
                                        ' 25.
                                        ecmNode.ImageIndex = 27
                                        ecmNode.SelectedImageIndex = 27
                                    Else
                                        ecmNode.ImageIndex = 26
                                        ecmNode.SelectedImageIndex = 26
                                    End If

                                    ecmNode.ForeColor = ecmNodeForeColor


                                    For Each si As TreeListView.ContainerListViewObject.ContainerListViewSubItem In ecmNode.SubItems
                                        si.ForeColor = ecmNodeForeColor
                                    Next

                                    ' The From column follows the same rule as for elementary and
                                    ' PCR nodes. It shows the source name, plus ", PID n" when the
                                    ' source PID is non-zero and differs. With no source name it
                                    ' shows only "PID n", and with no Tag it shows nothing.
                                    If ecm.Tag IsNot Nothing Then
                                        If ecm.Tag.From IsNot Nothing Then
                                            ecmNode.SubItems.Item(Me.FromSubItemIndex).Text = ecm.Tag.From
                                            If ecm.Tag.SourcePID <> 0 AndAlso ecm.Tag.SourcePID <> ecmPID Then
                                                ecmNode.SubItems.Item(Me.FromSubItemIndex).Text &= ", PID " & ecm.Tag.SourcePID
                                            End If
                                        ElseIf ecm.Tag.SourcePID <> 0 AndAlso ecm.Tag.SourcePID <> ecmPID Then
                                            ecmNode.SubItems.Item(Me.FromSubItemIndex).Text = "PID " & ecm.Tag.SourcePID
                                        End If
                                    End If

                                Next
                                ' Continue For moves on to the next PID, so only streams with no
                                ' ECMs reach the Nodes.Clear below.
                                Continue For
                            End If

                            ' An elementary stream without ECMs keeps no ECM children.
                            elmNode.Nodes.Clear()
                        Next
                    End If

                    ' A separate PCR node is added only when no elementary stream carries the PCR.
                    ' PID 8191 is the MPEG-2 null PID, which a PMT uses to mean no PCR, and 0 is
                    ' excluded as well.
                    If add_pcr AndAlso streamPmt.PCR.PID <> 8191 AndAlso streamPmt.PCR.PID <> 0 Then

                        Dim pcrNode As TreeListView.TreeListNode = Nothing

                        For Each n As TreeListView.TreeListNode In progNode.Nodes
                            ' A PCR node is matched by its "PCR" prefix and its PID. A PCR that
                            ' moved to another PID therefore gets a new node, and the old one was
                            ' removed in the cleanup step above.
                            If n.Name.Substring(0, 3) = "PCR" AndAlso CUShort(n.SubItems.Item(Me.PidSubItemIndex).Text) = streamPmt.PCR.PID Then
                                pcrNode = n
                                Exit For
                            End If
                        Next


                        If pcrNode Is Nothing Then
                            pcrNode = New TreeListView.TreeListNode
                            pcrNode.Text = "PCR"
                            ' PCR names are "PCR" plus the four-digit PID, for example PID 8190
                            ' gives "PCR8190".
                            pcrNode.Name = "PCR" & Format(streamPmt.PCR.PID, "0000")

                            For j As Integer = 0 To Me.DetailsSubItemIndex
                                pcrNode.SubItems.Add("")
                            Next
                            pcrNode.SubItems.Item(Me.PidSubItemIndex).Text = streamPmt.PCR.PID
                            ' The PCR's source is shown the same way as for elementary streams.
                            If streamPmt.PCR.Tag IsNot Nothing Then
                                If streamPmt.PCR.Tag.From IsNot Nothing Then
                                    pcrNode.SubItems.Item(Me.FromSubItemIndex).Text = streamPmt.PCR.Tag.From
                                    If streamPmt.PCR.Tag.SourcePID <> 0 AndAlso streamPmt.PCR.Tag.SourcePID <> streamPmt.PCR.PID Then
                                        pcrNode.SubItems.Item(Me.FromSubItemIndex).Text &= ", PID " & streamPmt.PCR.Tag.SourcePID
                                    End If
                                ElseIf streamPmt.PCR.Tag.SourcePID <> 0 AndAlso streamPmt.PCR.Tag.SourcePID <> streamPmt.PCR.PID Then
                                    pcrNode.SubItems.Item(Me.FromSubItemIndex).Text = "PID " & streamPmt.PCR.Tag.SourcePID
                                End If
                            End If


                            pcrNode.UseItemStyleForSubItems = False

                            ' With any ordering other than the two PID orders, the PCR node goes
                            ' first; in a PID order, before the first row it precedes, or last.
                            Dim insIdx As Integer = If(Me.Sorting = SortOrdering.PIDAscending OrElse Me.Sorting = SortOrdering.PIDDescending, progNode.Nodes.Count, 0)

                            ' For example, in PID ascending order with children at PIDs 100 and
                            ' 300, a PCR at PID 200 stops the loop at k = 1 and goes between them.
                            ' When no child has a larger PID, insIdx keeps the child count and the
                            ' node goes last.
                            If Me.Sorting = SortOrdering.PIDAscending Then

                                For k As Integer = 0 To progNode.Nodes.Count - 1
                                    If streamPmt.PCR.PID < CUShort(progNode.Nodes.Item(k).SubItems.Item(Me.PidSubItemIndex).Text) Then
                                        insIdx = k
                                        Exit For
                                    End If
                                Next
                            ElseIf Me.Sorting = SortOrdering.PIDDescending Then

                                ' The descending case stops at the first child with a smaller PID.
                                ' Children at 300 and 100 put a PCR at 200 in position 1.
                                For k As Integer = 0 To progNode.Nodes.Count - 1
                                    If streamPmt.PCR.PID > CUShort(progNode.Nodes.Item(k).SubItems.Item(Me.PidSubItemIndex).Text) Then
                                        insIdx = k
                                        Exit For
                                    End If
                                Next
                            End If

                            progNode.Nodes.Insert(insIdx, pcrNode)
                        End If

                        ' Colour and image are set here for a reused PCR node too, so a PCR whose
                        ' rate drops to 0 turns gray.
                        Dim pcrNodeForeColor As Color = Color.Black

                        If streamPmt.PCR.Rate = 0 Then
                            pcrNodeForeColor = Color.Gray
                            pcrNode.ImageIndex = 29
                            pcrNode.SelectedImageIndex = 29
                        Else
                            pcrNode.ImageIndex = 28
                            pcrNode.SelectedImageIndex = 28
                        End If

                        pcrNode.ForeColor = pcrNodeForeColor

                        For Each si As TreeListView.ContainerListViewObject.ContainerListViewSubItem In pcrNode.SubItems
                            si.ForeColor = pcrNodeForeColor
                        Next

                        ' The expansion checks are repeated here, so that a program with no
                        ' elementary streams, whose only child is the PCR node, still gets its
                        ' expansion restored. The Contains checks keep the name from being listed
                        ' twice.
                        If Me.LastExpandedNodesSec.Contains(progNode.Name) AndAlso Not Me.ExpandNodesSec.Contains(progNode.Name) Then Me.ExpandNodesSec.Add(progNode.Name)

                        If newPMT IsNot Nothing AndAlso newPMT.PID = streamPmt.PID AndAlso newPMT.ProgramNumber = streamPmt.ProgramNumber Then
                            If isNewPmtExpanded AndAlso Not Me.ExpandNodesSec.Contains(progNode.Name) Then
                                Me.ExpandNodesSec.Add(progNode.Name)
                            End If
                        End If

                    Else
                        ' When the PCR travels on an elementary stream, or has PID 0 or 8191, a
                        ' PCR child with that PID is removed. The loop exits right after the
                        ' removal, so only the first match is removed.
                        For Each n As TreeListView.TreeListNode In progNode.Nodes
                            If n.Name.Substring(0, 3) = "PCR" AndAlso CUShort(n.SubItems.Item(Me.PidSubItemIndex).Text) = streamPmt.PCR.PID Then
                                n.Remove()
                                Exit For
                            End If
                        Next
                    End If

                    ' CA descriptors at program level become ECM nodes directly under the program,
                    ' beside its streams.
                    If streamPmt.ContainsCrypted Then
                        ' Program-level descriptors are read only when the PMT reports a non-zero
                        ' ProgramInfoLength.
                        If streamPmt.ProgramInfoLength > 0 Then
                            For Each desc As Descriptor In streamPmt.ProgramInfo
                                If TypeOf desc Is ConditionalAccessDescriptor Then
                                    Dim conAccDesc As ConditionalAccessDescriptor = DirectCast(desc, ConditionalAccessDescriptor)

                                    Dim caPid As UShort = conAccDesc.CA_PID
                                    Dim caSystemId As UShort = conAccDesc.CASystemId

                                    Dim ecmNode As TreeListView.TreeListNode = Nothing

                                    For Each n As TreeListView.TreeListNode In progNode.Nodes
                                        ' Only "ECM" children of the program are compared, so a CA
                                        ' PID equal to an elementary stream PID still gets its own
                                        ' ECM node.
                                        If n.Name.Substring(0, 3) = "ECM" AndAlso CUShort(n.SubItems.Item(Me.PidSubItemIndex).Text) = caPid Then
                                            ecmNode = n
                                            Exit For
                                        End If
                                    Next

                                    If ecmNode Is Nothing Then
                                        ecmNode = New TreeListView.TreeListNode
                                        ecmNode.Text = "ECM"
                                        ecmNode.Name = "ECM" & Format(caPid, "0000")

                                        For j As Integer = 0 To Me.DetailsSubItemIndex
                                            ecmNode.SubItems.Add("")
                                        Next

                                        ecmNode.SubItems.Item(Me.PidSubItemIndex).Text = caPid
                                        ecmNode.SubItems.Item(Me.ProgSubItemIndex).TextAlign = HorizontalAlignment.Center
                                        ecmNode.SubItems.Item(Me.DetailsSubItemIndex).Text = "System Id: " & caSystemId
                                        ecmNode.SubItems.Item(Me.DetailsSubItemIndex).TextAlign = HorizontalAlignment.Left
                                        ecmNode.UseItemStyleForSubItems = False

                                        ' Program-level ECM nodes are appended after the streams
                                        ' and the PCR node, without any PID ordering.
                                        progNode.Nodes.Add(ecmNode)
                                    End If

                                    ' The rate is looked up in the PMT's own ECM list by the CA
                                    ' PID.
                                    Dim ecmrate As UInteger = streamPmt.ECMs.GetByPID(caPid).Rate
                                    Dim ecmNodeForeColor As Color = Color.Black

                                    If ecmrate = 0 Then
                                        ecmNodeForeColor = Color.Gray
                                        ecmNode.ImageIndex = 27
                                        ecmNode.SelectedImageIndex = 27
                                    Else
                                        ecmNode.ImageIndex = 26
                                        ecmNode.SelectedImageIndex = 26
                                    End If

                                    ecmNode.ForeColor = ecmNodeForeColor

                                    For Each si As TreeListView.ContainerListViewObject.ContainerListViewSubItem In ecmNode.SubItems
                                        si.ForeColor = ecmNodeForeColor
                                    Next

                                End If
                            Next
                        End If
                    End If

                Next
                ' A copy made by DuplicatePMT has no From; its original is the first program with
                ' a source and the same original program number, wherever the sorting puts it.
                For Each vCopy As TreeListView.TreeListNode In Me.Nodes.Item("PAT").Nodes
                    ' Nodes with a source are skipped, and the search ignores nodes without one,
                    ' so a copy is never linked to itself or to another copy. For example, a copy
                    ' with original program number 5 is linked to the first sourced program whose
                    ' original number is 5. If there is none, DuplicateOf becomes Nothing.
                    If vCopy.Tag.From Is Nothing Then vCopy.Tag.DuplicateOf = Me.Nodes.Item("PAT").Nodes.Cast(Of TreeListView.TreeListNode).FirstOrDefault(Function(n) n.Tag.From IsNot Nothing AndAlso n.Tag.OriginalProgramNumber = vCopy.Tag.OriginalProgramNumber)
                Next
            Else
                ' The PAT node is removed when the stream has no PAT or its association table is
                ' empty.
                If Me.Nodes.IndexOfKey("PAT") <> -1 Then
                    Me.Nodes.Item("PAT").Remove()
                End If
            End If

            ' The CAT node appears only for a CAT with at least one entry.
            If Stream.CAT IsNot Nothing AndAlso Stream.CAT.AccessTable.Count > 0 Then

                If Me.Nodes.IndexOfKey("CAT") = -1 Then
                    Dim catNode As New TreeListView.TreeListNode
                    catNode.Text = "CAT"
                    catNode.Name = "CAT"
                    catNode.ImageIndex = 1
                    catNode.SelectedImageIndex = 1

                    For i As Integer = 0 To Me.DetailsSubItemIndex
                        catNode.SubItems.Add("")
                    Next

                    ' The CAT node sits right after the PAT node, or first when there is no PAT
                    ' node.
                    If Me.Nodes.IndexOfKey("PAT") = -1 Then
                        Me.Nodes.Insert(0, catNode)
                    Else
                        ' Index 1 places the CAT right after the PAT, because the PAT node was
                        ' inserted at index 0.
                        Me.Nodes.Insert(1, catNode)
                    End If
                End If

                If Stream.CAT.Tag IsNot Nothing Then
                    ' The CAT's Tag is written straight into the From column as text.
                    Me.Nodes.Item("CAT").SubItems.Item(Me.FromSubItemIndex).Text = Stream.CAT.Tag
                End If

                ' This sorts Stream.CAT.AccessTable itself. Only PIDAscending and the zero value
                ' of the enum sort ascending; every other ordering sorts descending.
                If Me._Sorting = SortOrdering.PIDAscending OrElse Me._Sorting = Nothing Then
                    Stream.CAT.AccessTable.Sort(CAT.SortOrdering.Ascending)
                Else
                    Stream.CAT.AccessTable.Sort(CAT.SortOrdering.Descending)
                End If

                ' While the ordering is unchanged, only EMM nodes whose PID and system id pair has
                ' gone are dropped. After a change, all are rebuilt in the new order.
                If Me.OldSorting = Me._Sorting Then
                    For Each caNode As TreeListView.TreeListNode In Me.Nodes.Item("CAT").Nodes

                        Dim caPid As UInt16 = System.Convert.ToUInt16(caNode.SubItems.Item(Me.PidSubItemIndex).Text)
                        ' EMM names put the system id after the first seven characters, "EMM" plus
                        ' the PID padded to four, so Substring(7) returns the id.
                        Dim caSystemId As UInt16 = System.Convert.ToUInt16(caNode.Name.Substring(7))
                        Dim CaFound As Boolean = False

                        For Each conAccDesc As ConditionalAccessDescriptor In Stream.CAT.AccessTable
                            If conAccDesc.CA_PID = caPid AndAlso conAccDesc.CASystemId = caSystemId Then
                                CaFound = True
                                Exit For
                            End If
                        Next

                        If Not CaFound Then deletedItems.Add(caNode.Index)
                    Next

                    For Each idx As Integer In deletedItems
                        Me.Nodes.Item("CAT").Nodes.Item(idx).Remove()
                    Next
                    deletedItems.Clear()

                Else
                    ' After an ordering change, the EMM nodes are cleared, so the loop below
                    ' appends them all again in the newly sorted table order.
                    Me.Nodes.Item("CAT").Nodes.Clear()
                End If

                ' Each entry is matched to an existing node or appended, so the EMM children
                ' follow the table order set by the sort above.
                For Each emm As CAT.EMM In Stream.CAT.AccessTable


                    Dim emmNode As TreeListView.TreeListNode = Nothing

                    For Each n As TreeListView.TreeListNode In Me.Nodes.Item("CAT").Nodes
                        ' EMM nodes are matched by both the CA PID and the system id.
                        If CUShort(n.SubItems.Item(Me.PidSubItemIndex).Text) = emm.CA_PID AndAlso CUShort(n.Name.Substring(7)) = emm.CASystemId Then
                            emmNode = n
                            Exit For
                        End If
                    Next


                    If emmNode Is Nothing Then
                        emmNode = New TreeListView.TreeListNode
                        emmNode.Text = "EMM"
                        ' PadLeft pads the PID with spaces to four characters: CA_PID 22 and
                        ' system id 1234 give "EMM  221234", and Substring(7) then yields "1234".
                        ' This fixed offset holds for PIDs of up to four digits.
                        emmNode.Name = "EMM" & emm.CA_PID.ToString.PadLeft(4) & emm.CASystemId.ToString
                        For j As Integer = 0 To Me.DetailsSubItemIndex
                            emmNode.SubItems.Add("")
                        Next
                        emmNode.SubItems.Item(Me.PidSubItemIndex).Text = emm.CA_PID
                        emmNode.SubItems.Item(Me.DetailsSubItemIndex).Text = "System Id: " & emm.CASystemId
                        emmNode.SubItems.Item(Me.DetailsSubItemIndex).TextAlign = HorizontalAlignment.Left
                        emmNode.ImageIndex = 24
                        emmNode.SelectedImageIndex = 24
                        emmNode.UseItemStyleForSubItems = False
                        emmNode.Tag = emm.Tag
                        Me.Nodes.Item("CAT").Nodes.Add(emmNode)
                        ' CAT is queued for expansion the first time an EMM node is created in
                        ' this call.
                        If Me.ExpandNodesRoot.IndexOf("CAT") = -1 Then Me.ExpandNodesRoot.Add("CAT")
                    End If

                    Dim emmRate As UInteger = emm.Rate

                    Dim nodeForeColor As Color = Color.Black

                    If emmRate = 0 Then
                        nodeForeColor = Color.Gray
                        emmNode.ImageIndex = 25
                        emmNode.SelectedImageIndex = 25
                    Else
                        emmNode.ImageIndex = 24
                        emmNode.SelectedImageIndex = 24
                    End If

                    emmNode.ForeColor = nodeForeColor


                    For Each si As TreeListView.ContainerListViewObject.ContainerListViewSubItem In emmNode.SubItems
                        si.ForeColor = nodeForeColor
                    Next

                    If emm.Tag IsNot Nothing Then
                        If emm.Tag.From IsNot Nothing Then
                            emmNode.SubItems.Item(Me.FromSubItemIndex).Text = emm.Tag.From
                            If emm.Tag.SourcePID <> 0 AndAlso emm.Tag.SourcePID <> emm.CA_PID Then
                                emmNode.SubItems.Item(Me.FromSubItemIndex).Text &= ", PID " & emm.Tag.SourcePID
                            End If
                        ElseIf emm.Tag.SourcePID <> 0 AndAlso emm.Tag.SourcePID <> emm.CA_PID Then
                            emmNode.SubItems.Item(Me.FromSubItemIndex).Text = "PID " & emm.Tag.SourcePID
                        End If
                    End If

                Next


            Else
                If Me.Nodes.IndexOfKey("CAT") <> -1 Then
                    Me.Nodes.Item("CAT").Remove()
                End If
            End If

            ' Only DVB and ATSC add service information nodes. Any other Standard value leaves
            ' just the PAT, CAT and unreferenced stream nodes.
            Select Case Stream.Standard
                ' The DVB case shows NIT, SDT, EIT, TDT, TOT and MIP nodes, and it writes service
                ' data from the NIT and the SDT into the program nodes.
                Case DTVStandard.DVB

                    ' The checks here treat a missing "PAT" key as Nothing. Table nodes are shown
                    ' only next to a PAT node.
                    If Stream.NIT IsNot Nothing AndAlso Stream.NIT.IsCompleted AndAlso Me.Nodes.Item("PAT") IsNot Nothing Then

                        ' The NIT node is appended after the existing root nodes and shows
                        ' "Network Id: " followed by the id, for example "Network Id: 12". The
                        ' Else branch reads the text after that twelve-character prefix.
                        If Me.Nodes.IndexOfKey("NIT") = -1 Then
                            Dim network_node As New TreeListView.TreeListNode
                            network_node.Text = "NIT"
                            network_node.Name = "NIT"
                            network_node.ImageIndex = 1
                            network_node.SelectedImageIndex = 1

                            For x As Integer = 0 To Me.DetailsSubItemIndex
                                network_node.SubItems.Add("")
                            Next
                            network_node.SubItems.Item(Me.DetailsSubItemIndex).Text = "Network Id: " & Stream.NIT.NetworkId
                            Me.Nodes.Add(network_node)
                        Else
                            If CUShort(Me.Nodes.Item("NIT").SubItems.Item(Me.DetailsSubItemIndex).Text.Substring(12)) <> Stream.NIT.NetworkId Then
                                Me.Nodes.Item("NIT").SubItems.Item(Me.DetailsSubItemIndex).Text = "Network Id: " & Stream.NIT.NetworkId
                            End If
                        End If

                        ' The service list and logical channel descriptors inside the transport
                        ' stream loop update program nodes in place. Neither of them adds children
                        ' under the NIT node.
                        If Stream.NIT.TransportStreams.Count > 0 Then
                            For Each ts As NIT.TransportStream In Stream.NIT.TransportStreams
                                For Each desc As Descriptor In ts.Descriptors

                                    If TypeOf desc Is ServiceListDescriptor Then
                                        Dim serv_list_desc As ServiceListDescriptor = DirectCast(desc, ServiceListDescriptor)

                                        For Each serv As ServiceListDescriptor.Service In serv_list_desc.Services

                                            Dim elmfound As Boolean = False

                                            ' Each listed service is compared with the program
                                            ' nodes until one matches. A service whose Tag is not
                                            ' a PMT matching that program, source and original
                                            ' number changes nothing.
                                            For Each pat_node As TreeListView.TreeListNode In Me.Nodes.Item("PAT").Nodes

                                                Dim program_number As UInt16 = CUShort(pat_node.SubItems.Item(Me.ProgSubItemIndex).Text)

                                                Dim servicePmt As PMT = serv.Tag

                                                ' When servicePmt is set, its Tag must be non-null
                                                ' for the From comparison.
                                                If servicePmt IsNot Nothing AndAlso servicePmt.ProgramNumber = program_number AndAlso servicePmt.Tag.From = pat_node.Tag.From AndAlso servicePmt.Tag.OriginalProgramNumber = pat_node.Tag.OriginalProgramNumber Then
                                                    ' Only digital radio sound services change a program
                                                    ' node. Its image moves from 2 to 34 or from 3 to
                                                    ' 35, which keeps the active and inactive
                                                    ' difference. Other service types still count as a
                                                    ' match but leave the node as it is.
                                                    Select Case serv.ServiceType
                                                        Case DVBServiceType.Digital_Radio_Sound_Service

                                                            If pat_node.ImageIndex = 2 Then
                                                                pat_node.ImageIndex = 34
                                                                pat_node.SelectedImageIndex = 34
                                                            ElseIf pat_node.ImageIndex = 3 Then
                                                                pat_node.ImageIndex = 35
                                                                pat_node.SelectedImageIndex = 35
                                                            End If

                                                    End Select
                                                    elmfound = True
                                                    Exit For
                                                End If

                                            Next

                                            If elmfound Then
                                                Continue For
                                            End If

                                        Next
                                        ' A descriptor is of one type only, so the LCN check is
                                        ' not needed after a service list.
                                        Continue For
                                    End If

                                    If TypeOf desc Is LogicalChannelDescriptor Then
                                        Dim lcn_desc As LogicalChannelDescriptor = DirectCast(desc, LogicalChannelDescriptor)

                                        For Each serv As LogicalChannelDescriptor.Service In lcn_desc.Services

                                            For Each pat_node As TreeListView.TreeListNode In Me.Nodes.Item("PAT").Nodes

                                                ' Program nodes with an empty program text and
                                                ' services without a PMT are skipped.
                                                If Not String.IsNullOrEmpty(pat_node.SubItems.Item(Me.ProgSubItemIndex).Text) AndAlso serv.Tag IsNot Nothing Then
                                                    Dim program_number As UInt16 = CUShort(pat_node.SubItems.Item(Me.ProgSubItemIndex).Text)
                                                    Dim servicePmt As PMT = serv.Tag

                                                    ' The LCN is written into each program node that
                                                    ' matches on service id, source and original program
                                                    ' number. Unlike the service list loop, this search
                                                    ' does not stop at the first match.
                                                    If serv.ServiceId = program_number AndAlso servicePmt.Tag.From = pat_node.Tag.From AndAlso servicePmt.Tag.OriginalProgramNumber = pat_node.Tag.OriginalProgramNumber Then
                                                        ' A logical channel number of 0 is shown as an empty
                                                        ' cell, and the LCN duplicate check ignores empty
                                                        ' cells, so several services with LCN 0 are never
                                                        ' flagged.
                                                        If serv.LogicalChannelNumber <> 0 Then
                                                            pat_node.SubItems.Item(Me.LcnSubItemIndex).Text = serv.LogicalChannelNumber
                                                        Else
                                                            pat_node.SubItems.Item(Me.LcnSubItemIndex).Text = ""
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        Next
                                    End If

                                Next
                                ' Only the first transport stream of the NIT is read.
                                Exit For
                            Next
                        End If
                    Else
                        ' Without a completed NIT or without a PAT node, any NIT node is removed.
                        If Me.Nodes.IndexOfKey("NIT") <> -1 Then
                            Me.Nodes.Item("NIT").Remove()
                        End If
                    End If

                    ' The SDT node needs a completed SDT with at least one service. Unlike the NIT
                    ' node, it is added without checking for a PAT node.
                    If Stream.SDT IsNot Nothing AndAlso Stream.SDT.IsCompleted AndAlso Stream.SDT.Services.Count > 0 Then

                        If Me.Nodes.IndexOfKey("SDT") = -1 Then
                            Dim sdt_node As New TreeListView.TreeListNode
                            sdt_node.Text = "SDT"
                            sdt_node.Name = "SDT"
                            sdt_node.ImageIndex = 1
                            sdt_node.SelectedImageIndex = 1

                            ' The SDT node gets no empty sub-items, unlike the nodes built with
                            ' the DetailsSubItemIndex loop, so none of its columns may be written.
                            ' The EIT, TDT, TOT and MIP nodes are built the same way.
                            Me.Nodes.Add(sdt_node)
                        End If

                        ' Each SDT service reaches the program nodes through the ServiceDescriptor
                        ' among its descriptors. A service with no such descriptor changes
                        ' nothing.
                        For Each serv As SDT.ServiceDescriptionCls In Stream.SDT.Services

                            Dim elmfound As Boolean = False

                            For Each desc As Descriptor In serv.Descriptors

                                If TypeOf desc Is ServiceDescriptor Then

                                    Dim srv_desc As ServiceDescriptor = DirectCast(desc, ServiceDescriptor)

                                    If Me.Nodes.Item("PAT") IsNot Nothing Then
                                        For Each pat_node As TreeListView.TreeListNode In Me.Nodes.Item("PAT").Nodes

                                            If Not String.IsNullOrEmpty(pat_node.SubItems.Item(Me.ProgSubItemIndex).Text) AndAlso serv.Tag IsNot Nothing Then

                                                Dim program_number As UInt16 = CUShort(pat_node.SubItems.Item(Me.ProgSubItemIndex).Text)
                                                Dim servicePmt As PMT = serv.Tag

                                                ' A match needs the program number to equal the
                                                ' service id, and the PMT in the service's Tag must
                                                ' share its source and original program number with
                                                ' the node.
                                                If program_number = serv.ServiceId AndAlso pat_node.Tag.From = servicePmt.Tag.From AndAlso servicePmt.Tag.OriginalProgramNumber = pat_node.Tag.OriginalProgramNumber Then

                                                    Select Case srv_desc.ServiceType
                                                        Case DVBServiceType.Digital_Radio_Sound_Service
                                                            If pat_node.ImageIndex = 2 Then
                                                                pat_node.ImageIndex = 34
                                                                pat_node.SelectedImageIndex = 34
                                                            ElseIf pat_node.ImageIndex = 3 Then
                                                                pat_node.ImageIndex = 35
                                                                pat_node.SelectedImageIndex = 35
                                                            End If
                                                    End Select

                                                    ' A non-empty service name replaces the "Prog. n"
                                                    ' text.
                                                    If srv_desc.ServiceName.Length > 0 Then pat_node.Text = srv_desc.ServiceName

                                                    ' The provider text replaces whatever the Details
                                                    ' cell held. PerformeAutoSizeOfColumn is then called
                                                    ' for the Details column after each such write.
                                                    With pat_node.SubItems.Item(Me.DetailsSubItemIndex)
                                                        If srv_desc.ServiceProviderName.Length > 0 Then
                                                            .Text = "Provider: " & srv_desc.ServiceProviderName
                                                            Me.PerformeAutoSizeOfColumn(Me.DetailsColumnIndex)
                                                        End If
                                                    End With
                                                    elmfound = True
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                    End If
                                End If

                                If elmfound Then
                                    Continue For
                                End If

                            Next
                        Next
                    Else
                        ' A completed SDT with no services keeps its node. The node is removed
                        ' only when the SDT is missing or incomplete.
                        If Stream.SDT Is Nothing OrElse Not Stream.SDT.IsCompleted Then
                            If Me.Nodes.IndexOfKey("SDT") <> -1 Then
                                Me.Nodes.Item("SDT").Remove()

                                If Me.Nodes.Count > 0 Then
                                    For Each m_node As TreeListView.TreeListNode In Me.Nodes.Item("PAT").Nodes
                                        Dim colon_idx As Integer = m_node.SubItems.Item(Me.DetailsSubItemIndex).Text.IndexOf(":")
                                        If colon_idx <> -1 Then
                                            m_node.SubItems.Item(Me.DetailsSubItemIndex).Text.Remove(colon_idx)
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If

                    ' The EIT node appears only when the stream reports EIT data with a non-zero
                    ' rate and a PAT node exists. Otherwise any EIT node is removed.
                    If Me.Nodes.Item("PAT") IsNot Nothing AndAlso Stream.EITPresent AndAlso Stream.EITRate > 0 Then
                        If Me.Nodes.IndexOfKey("EIT") = -1 Then
                            Dim eit_node As New TreeListView.TreeListNode
                            eit_node.Text = "EIT"
                            eit_node.Name = "EIT"
                            eit_node.ImageIndex = 1
                            eit_node.SelectedImageIndex = 1
                            Me.Nodes.Add(eit_node)
                        End If
                    Else
                        If Me.Nodes.IndexOfKey("EIT") <> -1 Then
                            Me.Nodes.Item("EIT").Remove()
                        End If
                    End If

                    ' A TOT that carries a local time offset descriptor adds two root nodes, TDT
                    ' and then TOT. Both are keyed on the TOT node, so the removal branch drops
                    ' the TDT node together with it.
                    If Stream.TOT IsNot Nothing AndAlso Me.Nodes.Item("PAT") IsNot Nothing AndAlso Stream.TOT.LocalOffsetTimeDescriptor IsNot Nothing Then

                        If Me.Nodes.IndexOfKey("TOT") = -1 Then
                            Dim tdt_node As New TreeListView.TreeListNode
                            tdt_node.Text = "TDT"
                            tdt_node.Name = "TDT"
                            tdt_node.ImageIndex = 1
                            tdt_node.SelectedImageIndex = 1
                            Me.Nodes.Add(tdt_node)

                            Dim tot_node As New TreeListView.TreeListNode
                            tot_node.Text = "TOT"
                            tot_node.Name = "TOT"
                            tot_node.ImageIndex = 1
                            tot_node.SelectedImageIndex = 1
                            Me.Nodes.Add(tot_node)
                        End If

                    Else
                        If Me.Nodes.IndexOfKey("TOT") <> -1 Then
                            Me.Nodes.Item("TDT").Remove()
                            Me.Nodes.Item("TOT").Remove()
                        End If
                    End If

                    ' The MIP node needs at least one transmitter information entry and a PAT
                    ' node.
                    If Stream.MIP IsNot Nothing AndAlso Me.Nodes.Item("PAT") IsNot Nothing AndAlso Not Stream.MIP.TxInformations.Count = 0 Then
                        If Me.Nodes.IndexOfKey("MIP") = -1 Then
                            Dim mip_node As New TreeListView.TreeListNode
                            mip_node.Text = "MIP"
                            mip_node.Name = "MIP"
                            mip_node.ImageIndex = 1
                            mip_node.SelectedImageIndex = 1
                            Me.Nodes.Add(mip_node)
                        End If
                    End If

                ' The ATSC case shows MGT, TVCT and CVCT nodes, each only next to a PAT node. The
                ' TVCT and CVCT channel data is written into the program nodes.
                Case DTVStandard.ATSC

                    ' The MGT node needs a completed MGT and a PAT node. Its children are one node
                    ' per EIT table type listed in the MGT.
                    If Stream.MGT IsNot Nothing AndAlso Stream.MGT.IsCompleted AndAlso Me.Nodes.Item("PAT") IsNot Nothing Then

                        Dim mgt_node As TreeListView.TreeListNode

                        If Me.Nodes.IndexOfKey("MGT") = -1 Then
                            mgt_node = New TreeListView.TreeListNode
                            mgt_node.Text = "MGT"
                            mgt_node.Name = "MGT"
                            mgt_node.ImageIndex = 1
                            mgt_node.SelectedImageIndex = 1

                            ' idx counts the fixed root nodes that come first. For example, with
                            ' both PAT and CAT present, idx is 2 and the MGT becomes the third
                            ' root node.
                            Dim idx As Integer = 0

                            ' MGT goes after PAT and CAT when those exist. TVCT and CVCT also go
                            ' after MGT.
                            If Me.Nodes.IndexOfKey("PAT") <> -1 Then idx += 1
                            If Me.Nodes.IndexOfKey("CAT") <> -1 Then idx += 1

                            Me.Nodes.Insert(idx, mgt_node)
                        Else
                            ' For an existing MGT node, children whose PID no longer appears in
                            ' any MGT table are removed from the highest index down, as in the
                            ' program cleanup.
                            mgt_node = Me.Nodes.Item("MGT")

                            For Each m_node As TreeListView.TreeListNode In mgt_node.Nodes
                                Dim pid As UInt16 = CUShort(m_node.SubItems.Item(Me.PidSubItemIndex).Text)
                                ' MGT children whose PID no MGT table uses any more are collected
                                ' for removal.
                                If Stream.MGT.MGTTables.GetByPID(pid).Count = 0 Then
                                    deletedItems.Add(m_node.Index)
                                End If
                            Next

                            deletedItems.Sort()
                            deletedItems.Reverse()

                            For Each idx As Integer In deletedItems
                                mgt_node.Nodes.Item(idx).Remove()
                            Next
                            deletedItems.Clear()

                        End If

                        If Stream.MGT.MGTTables.Count > 0 Then

                            For Each mgt_item As MGT.MGTTable In Stream.MGT.MGTTables

                                Dim evt_number As Integer

                                ' Table types 256 to 383 are the ATSC EIT slots, numbered from 0.
                                ' For example, 258 shows as "EIT-2". Other table types get no
                                ' node.
                                If mgt_item.TableType >= 256 AndAlso mgt_item.TableType <= 383 Then
                                    evt_number = mgt_item.TableType - 256

                                    Dim nd As TreeListView.TreeListNode
                                    Dim forec As Color

                                    ' EIT children are keyed "EIT" plus the slot number, for
                                    ' example "EIT2" for table type 258, while their text reads
                                    ' "EIT-2".
                                    If mgt_node.Nodes.IndexOfKey("EIT" & evt_number) = -1 Then

                                        nd = New TreeListView.TreeListNode
                                        With nd
                                            .UseItemStyleForSubItems = False
                                            .Text = "EIT-" & evt_number
                                            .Name = "EIT" & evt_number
                                            .ImageIndex = 1
                                            .SelectedImageIndex = 1

                                            For x As Integer = 0 To Me.DetailsSubItemIndex
                                                nd.SubItems.Add("")
                                            Next
                                            .SubItems.Item(Me.PidSubItemIndex).TextAlign = HorizontalAlignment.Center
                                            ' The PID column holds the table's PID. Both the
                                            ' ordered insertion below and the MGT cleanup parse it
                                            ' back with CUShort.
                                            .SubItems.Item(Me.PidSubItemIndex).Text = mgt_item.TableTypePID
                                        End With

                                        ' This uses the same PID-ordered insertion as the
                                        ' elementary nodes.
                                        Select Case _Sorting
                                            ' For example, in descending order with EIT children
                                            ' at PIDs 7000 and 6000, a table at PID 6500 is
                                            ' inserted at index 1.
                                            Case SortOrdering.PIDDescending
                                                For Each m_node As TreeListView.TreeListNode In mgt_node.Nodes
                                                    Dim nPID As UInt16 = CUShort(m_node.SubItems.Item(Me.PidSubItemIndex).Text)
                                                    If mgt_item.TableTypePID > nPID Then
                                                        mgt_node.Nodes.Insert(m_node.Index, nd)
                                                        Exit Select
                                                    End If
                                                Next
                                                mgt_node.Nodes.Add(nd)
                                            Case Else
                                                For Each m_node As TreeListView.TreeListNode In mgt_node.Nodes
                                                    Dim nPID As UInt16 = CUShort(m_node.SubItems.Item(Me.PidSubItemIndex).Text)
                                                    If mgt_item.TableTypePID < nPID Then
                                                        mgt_node.Nodes.Insert(m_node.Index, nd)
                                                        Exit Select
                                                    End If
                                                Next
                                                mgt_node.Nodes.Add(nd)
                                        End Select

                                        ' MGT is queued for expansion whenever a new EIT child is
                                        ' added.
                                        If Not Me.ExpandNodesRoot.Contains("MGT") Then Me.ExpandNodesRoot.Add("MGT")

                                    Else
                                        nd = mgt_node.Nodes.Item("EIT" & evt_number)
                                    End If

                                    forec = Color.Black

                                    ' Colour is refreshed for new and existing EIT children alike,
                                    ' and a table with a zero rate turns gray.
                                    If mgt_item.Rate = 0 Then
                                        forec = Color.Gray
                                    End If

                                    nd.ForeColor = forec

                                    For Each si As TreeListView.ContainerListViewObject.ContainerListViewSubItem In nd.SubItems
                                        si.ForeColor = forec
                                    Next
                                End If

                            Next

                        End If
                    Else
                        ' The MGT node is removed only when the MGT is missing or incomplete. A
                        ' completed MGT without a PAT node neither adds nor removes it.
                        If Stream.MGT Is Nothing OrElse Not Stream.MGT.IsCompleted Then
                            If Me.Nodes.IndexOfKey("MGT") <> -1 Then
                                Me.Nodes.Item("MGT").Remove()
                            End If
                        End If
                    End If

                    ' The TVCT node needs a completed TVCT and a PAT node.
                    If Stream.TVCT IsNot Nothing AndAlso Stream.TVCT.IsCompleted AndAlso Me.Nodes.Item("PAT") IsNot Nothing Then

                        If Me.Nodes.IndexOfKey("TVCT") = -1 Then
                            Dim tvct_node As New TreeListView.TreeListNode
                            tvct_node.Text = "TVCT"
                            tvct_node.Name = "TVCT"
                            tvct_node.ImageIndex = 1
                            tvct_node.SelectedImageIndex = 1

                            Dim idx As Integer = 0

                            If Me.Nodes.IndexOfKey("PAT") <> -1 Then idx += 1
                            If Me.Nodes.IndexOfKey("CAT") <> -1 Then idx += 1
                            ' With PAT, CAT and MGT all present, idx is 3, so the TVCT follows all
                            ' three.
                            If Me.Nodes.IndexOfKey("MGT") <> -1 Then idx += 1

                            Me.Nodes.Insert(idx, tvct_node)
                        End If


                        If Stream.TVCT.Channels.Count > 0 Then
                            For Each tvctCh As TVCT.TVCTChannel In Stream.TVCT.Channels
                                For Each pat_node As TreeListView.TreeListNode In Me.Nodes.Item("PAT").Nodes
                                    ' Program node names end with the four-digit program number
                                    ' after the first seven characters, so "PMT02560003" gives 3.
                                    Dim program As UInt16 = CUShort(pat_node.Name.Substring(7))

                                    ' Only the first program node with this program number takes
                                    ' the channel data.
                                    If tvctCh.ProgramNumber = program Then

                                        ' Service types not listed here leave the Details cell
                                        ' unchanged.
                                        Select Case tvctCh.ServiceType
                                            Case ATSCCodes.ServiceType.TV_ANALOG_picture_and_EAS_and_CC_and_can_contain_TS_and_I_or_SI_and_AC_3
                                                pat_node.SubItems.Item(Me.DetailsSubItemIndex).Text = "Analog TV"
                                            Case ATSCCodes.ServiceType.TV_DIGITAL_picture_and_EAS_and_CC_and_can_contain_TS_and_I_or_SI_and_AC_3
                                                pat_node.SubItems.Item(Me.DetailsSubItemIndex).Text = "Digital TV"
                                            Case ATSCCodes.ServiceType.Audio_Service
                                                pat_node.SubItems.Item(Me.DetailsSubItemIndex).Text = "Audio Service"
                                                ' An audio service gets the radio image, moving 2 to
                                                ' 34 and 3 to 35, the same mapping that the DVB
                                                ' service steps use.
                                                If pat_node.ImageIndex = 2 Then
                                                    pat_node.ImageIndex = 34
                                                    pat_node.SelectedImageIndex = 34
                                                ElseIf pat_node.ImageIndex = 3 Then
                                                    pat_node.ImageIndex = 35
                                                    pat_node.SelectedImageIndex = 35
                                                End If
                                            Case ATSCCodes.ServiceType.Data_Only_Service
                                                pat_node.SubItems.Item(Me.DetailsSubItemIndex).Text = "Data Only Service"
                                            Case ATSCCodes.ServiceType.Software_Download_Service
                                                pat_node.SubItems.Item(Me.DetailsSubItemIndex).Text = "Software Download Service"
                                        End Select

                                        ' A non-empty short name replaces the "Prog. n" text. The
                                        ' CVCT step below does not apply short names.
                                        If tvctCh.ShortName.Length <> 0 Then pat_node.Text = tvctCh.ShortName
                                        ' This source id text is what the ATSC source id duplicate
                                        ' check compares.
                                        pat_node.SubItems.Item(Me.SourceIdSubItemIndex).Text = tvctCh.SourceId

                                        ' A channel number of 0 leaves its cell empty. The ATSC
                                        ' channel check needs both cells non-empty, so a channel
                                        ' with a zero part is never compared.
                                        If tvctCh.MajorChannelNumber <> 0 Then
                                            pat_node.SubItems.Item(Me.MajorChannelSubItemIndex).Text = tvctCh.MajorChannelNumber
                                        Else
                                            pat_node.SubItems.Item(Me.MajorChannelSubItemIndex).Text = ""
                                        End If

                                        If tvctCh.MinorChannelNumber <> 0 Then
                                            pat_node.SubItems.Item(Me.MinorChannelSubItemIndex).Text = tvctCh.MinorChannelNumber
                                        Else
                                            pat_node.SubItems.Item(Me.MinorChannelSubItemIndex).Text = ""
                                        End If

                                        Exit For
                                    End If
                                Next
                            Next
                        End If
                    Else
                        ' The CVCT is considered only when the TVCT is not shown. When a TVCT node
                        ' is removed, Exit Select leaves the ATSC case, and the CVCT is not
                        ' processed in this call.
                        If Stream.TVCT Is Nothing OrElse Not Stream.TVCT.IsCompleted Then
                            If Me.Nodes.IndexOfKey("TVCT") <> -1 Then
                                Me.Nodes.Item("TVCT").Remove()
                                Exit Select
                            End If
                        End If

                        'CVCT
                        If Stream.CVCT IsNot Nothing AndAlso Stream.CVCT.IsCompleted AndAlso Me.Nodes.Item("PAT") IsNot Nothing Then

                            If Me.Nodes.IndexOfKey("CVCT") = -1 Then
                                Dim cvct_node As New TreeListView.TreeListNode
                                cvct_node.Text = "CVCT"
                                cvct_node.Name = "CVCT"
                                cvct_node.ImageIndex = 1
                                cvct_node.SelectedImageIndex = 1

                                Dim idx As Integer = 0

                                If Me.Nodes.IndexOfKey("PAT") <> -1 Then idx += 1
                                If Me.Nodes.IndexOfKey("CAT") <> -1 Then idx += 1
                                If Me.Nodes.IndexOfKey("MGT") <> -1 Then idx += 1

                                Me.Nodes.Insert(idx, cvct_node)
                            End If

                            If Stream.CVCT.Channels.Count > 0 Then

                                For Each tvctCh As TVCT.TVCTChannel In Stream.CVCT.Channels

                                    ' A CVCT channel is applied only when its ChannelTSID equals
                                    ' the PAT's transport stream id, so channels of other
                                    ' transport streams are ignored. Stream.PAT is set here,
                                    ' because the PAT node exists only when it is.
                                    If tvctCh.ChannelTSID = Stream.PAT.TransportStreamId Then
                                        For Each pat_node As TreeListView.TreeListNode In Me.Nodes.Item("PAT").Nodes
                                            Dim program As UInt16 = CUShort(pat_node.Name.Substring(7))

                                            If tvctCh.ProgramNumber = program Then

                                                Select Case tvctCh.ServiceType
                                                    Case ATSCCodes.ServiceType.TV_ANALOG_picture_and_EAS_and_CC_and_can_contain_TS_and_I_or_SI_and_AC_3
                                                        pat_node.SubItems.Item(Me.DetailsSubItemIndex).Text = "Analog TV"
                                                    Case ATSCCodes.ServiceType.TV_DIGITAL_picture_and_EAS_and_CC_and_can_contain_TS_and_I_or_SI_and_AC_3
                                                        pat_node.SubItems.Item(Me.DetailsSubItemIndex).Text = "Digital TV"
                                                    Case ATSCCodes.ServiceType.Audio_Service
                                                        pat_node.SubItems.Item(Me.DetailsSubItemIndex).Text = "Audio Service"
                                                        If pat_node.ImageIndex = 2 Then
                                                            pat_node.ImageIndex = 34
                                                            pat_node.SelectedImageIndex = 34
                                                        ElseIf pat_node.ImageIndex = 3 Then
                                                            pat_node.ImageIndex = 35
                                                            pat_node.SelectedImageIndex = 35
                                                        End If
                                                    Case ATSCCodes.ServiceType.Data_Only_Service
                                                        pat_node.SubItems.Item(Me.DetailsSubItemIndex).Text = "Data Only Service"
                                                    Case ATSCCodes.ServiceType.Software_Download_Service
                                                        pat_node.SubItems.Item(Me.DetailsSubItemIndex).Text = "Software Download Service"
                                                End Select

                                                pat_node.SubItems.Item(Me.SourceIdSubItemIndex).Text = tvctCh.SourceId

                                                If tvctCh.MajorChannelNumber <> 0 Then
                                                    pat_node.SubItems.Item(Me.MajorChannelSubItemIndex).Text = tvctCh.MajorChannelNumber
                                                Else
                                                    pat_node.SubItems.Item(Me.MajorChannelSubItemIndex).Text = ""
                                                End If

                                                If tvctCh.MinorChannelNumber <> 0 Then
                                                    pat_node.SubItems.Item(Me.MinorChannelSubItemIndex).Text = tvctCh.MinorChannelNumber
                                                Else
                                                    pat_node.SubItems.Item(Me.MinorChannelSubItemIndex).Text = ""
                                                End If

                                                Exit For
                                            End If
                                        Next
                                    End If

                                Next
                            End If

                        Else
                            ' A CVCT node is removed when the CVCT is missing or incomplete.
                            If Stream.CVCT Is Nothing OrElse Not Stream.CVCT.IsCompleted Then
                                If Me.Nodes.IndexOfKey("CVCT") <> -1 Then
                                    Me.Nodes.Item("CVCT").Remove()
                                End If
                            End If
                        End If
                    End If

            End Select

            'Ghosts
            If Stream.Ghosts.Count > 0 Then

                ' This sorts Stream.Ghosts itself. Only PIDDescending reverses the order.
                If Me._Sorting = SortOrdering.PIDDescending Then
                    Stream.Ghosts.Sort(GhostCollection.SortingType.Descending)
                Else
                    Stream.Ghosts.Sort(GhostCollection.SortingType.Ascending)
                End If

                ' Ghost nodes are appended after all table nodes, one per PID, in the order of the
                ' sorted ghost list.
                For Each g As Ghost In Stream.Ghosts
                    Dim ghost_node As TreeListView.TreeListNode = Nothing

                    ' Each ghost searches the root nodes by key name, so a ghost PID that is
                    ' already shown reuses its node.
                    For Each ch_node As TreeListView.TreeListNode In Me.Nodes
                        ' Unreferenced streams are root nodes named "GHT" plus the four-digit PID.
                        If ch_node.Name = "GHT" & Format(g.PID, "0000") Then
                            ghost_node = ch_node
                            Exit For
                        End If
                    Next

                    If ghost_node Is Nothing Then
                        ghost_node = New TreeListView.TreeListNode
                        ghost_node.Text = "Unreferenced"
                        ghost_node.Name = "GHT" & Format(g.PID, "0000")
                        ghost_node.ImageIndex = 40
                        ghost_node.SelectedImageIndex = 40

                        For x As Integer = 0 To Me.DetailsSubItemIndex
                            ghost_node.SubItems.Add("")
                        Next

                        ghost_node.SubItems.Item(Me.PidSubItemIndex).Text = g.PID
                        ' The ghost's Tag is shown as its From text.
                        ghost_node.SubItems.Item(Me.FromSubItemIndex).Text = g.Tag

                        ghost_node.SubItems.Item(Me.PidSubItemIndex).TextAlign = HorizontalAlignment.Center
                        ghost_node.SubItems.Item(Me.FromSubItemIndex).TextAlign = HorizontalAlignment.Center

                        ghost_node.UseItemStyleForSubItems = False

                        Me.Nodes.Add(ghost_node)
                    End If
                Next

            Else
                ' Stepping backward keeps the remaining indices valid while nodes are removed.
                For idx As Integer = Me.Nodes.Count - 1 To 0 Step -1
                    ' With no ghosts, every root node whose name starts with "GHT" is removed.
                    If Me.Nodes.Item(idx).Name.StartsWith("GHT") Then
                        Me.Nodes.RemoveAt(idx)
                    End If
                Next
            End If

            ' An empty tree skips collision marking, but EndUpdate below still runs.
            If Me.Nodes.Count = 0 Then
                ' GoTo jumps straight to EndShow, so the collision flags and the conflicting PID
                ' list are not reset for an empty tree.
                GoTo EndShow
            End If

            ' The collision flags and the conflicting PID list are rebuilt from scratch on every
            ' call.
            _PidCollision = False
            _ProgramNumberCollision = False
            _SourceIdCollision = False
            _LcnCollision = False
            Me._ConflictingPIDs.Clear()


            ' Each of the four variables gets its own new FieldNodes, and each maps a key text to
            ' the nodes that hold it. lcnfieldnodes serves both the DVB logical channel numbers
            ' and the ATSC "major/minor" keys, because a stream follows only one standard.
            Dim pfieldnodes, prognfieldnodes, lcnfieldnodes, sidfieldnodes As New FieldNodes
            ' strKey and fidx are reused for every lookup below. strKey holds the text of the cell
            ' being checked, and fidx its position in a FieldNodes list, with -1 meaning that text
            ' has not been seen yet.
            Dim strKey As String
            Dim fidx As Integer

            If Me.Nodes.Item("PAT") IsNot Nothing Then
                For Each patNode As TreeListView.TreeListNode In Me.Nodes.Item("PAT").Nodes
                    ' Cells are reset to Transparent before each check, so only collisions found
                    ' in this call stay red.
                    patNode.SubItems.Item(Me.PidSubItemIndex).BackColor = Color.Transparent
                    patNode.SubItems.Item(Me.ProgSubItemIndex).BackColor = Color.Transparent

                    ' On a repeated program number, the current node and every earlier node with
                    ' that number turn red.
                    strKey = patNode.SubItems.Item(Me.ProgSubItemIndex).Text
                    fidx = prognfieldnodes.IndexOf(strKey)

                    ' For example, take programs numbered 1, 2 and 1 in that order. The second 1
                    ' finds the first in prognfieldnodes, both cells turn red, and the second node
                    ' joins the group.
                    If fidx <> -1 Then
                        patNode.SubItems.Item(Me.ProgSubItemIndex).BackColor = Color.Red
                        For Each itm As TreeListView.TreeListNode In prognfieldnodes.Item(fidx).Nodes
                            itm.SubItems.Item(Me.ProgSubItemIndex).BackColor = Color.Red
                        Next
                        Me._ProgramNumberCollision = True
                        prognfieldnodes.Item(fidx).Nodes.Add(patNode)
                    Else
                        ' The first holder of a program number starts a new group keyed by its
                        ' text.
                        prognfieldnodes.Add(strKey, patNode)

                    End If

                    ' pfieldnodes is one map for the whole tree: program PMT PIDs, stream and PCR
                    ' PIDs, ECM PIDs and finally EMM PIDs all go into it, so clashes between
                    ' different kinds of node are compared too.
                    strKey = patNode.SubItems.Item(Me.PidSubItemIndex).Text
                    fidx = pfieldnodes.IndexOf(strKey)

                    If fidx <> -1 Then
                        For Each itm As TreeListView.TreeListNode In pfieldnodes.Item(fidx).Nodes
                            ' When another program node already holds this PMT PID, the program is
                            ' flagged only if that holder's path has more than two segments or its
                            ' From text differs. A PMT PID shared by two programs of the same
                            ' source is therefore not marked.
                            If itm.FullPath.Split(New Char() {"\"c}).Length > 2 OrElse itm.SubItems.Item(Me.FromSubItemIndex).Text <> patNode.SubItems.Item(Me.FromSubItemIndex).Text Then
                                patNode.SubItems.Item(Me.PidSubItemIndex).BackColor = Color.Red
                                itm.SubItems.Item(Me.PidSubItemIndex).BackColor = Color.Red
                                Me._PidCollision = True
                            End If
                        Next
                    Else
                        ' When the PMT PID is already held, the program node is compared with the
                        ' holders but is not added to their group. Only the first holder of a PMT
                        ' PID starts a group.
                        pfieldnodes.Add(strKey, patNode)
                    End If

                    ' The children here are elementary, PCR and program-level ECM nodes. Each one
                    ' is checked against every earlier holder of its PID and then joins that PID's
                    ' group.
                    For Each progDefNode As TreeListView.TreeListNode In patNode.Nodes
                        progDefNode.SubItems.Item(Me.PidSubItemIndex).BackColor = Color.Transparent

                        strKey = progDefNode.SubItems.Item(Me.PidSubItemIndex).Text
                        fidx = pfieldnodes.IndexOf(strKey)
                        If fidx <> -1 Then
                            For Each itm As TreeListView.TreeListNode In pfieldnodes.Item(fidx).Nodes
                                ' An ECM holder sits under an elementary node, so the program it
                                ' belongs to is one level higher.
                                Dim itemParent As TreeListView.TreeListNode = itm.ParentNode

                                ' Name.Contains("ELM") is true for an elementary parent, and the
                                ' parent of that node is the program node.
                                If itemParent.Name.Contains("ELM") Then
                                    itemParent = itemParent.ParentNode
                                End If


                                ' Node texts carry the stream label. Two streams therefore differ
                                ' in text when one is video and the other audio, or when only one
                                ' of them carries the PCR.
                                Dim progdefnodetext As String = progDefNode.Text
                                Dim pitemtext As String = itm.Text
                                Dim issue As Boolean = False

                                ' The same PID under two different labels is always a collision.
                                ' For example, "Video with PCR" in one program and "Audio" in
                                ' another is flagged.
                                If pitemtext <> progdefnodetext Then
                                    issue = True

                                ElseIf (itemParent.Name <> patNode.Name OrElse itemParent.Tag.From <> patNode.Tag.From) AndAlso patNode.Tag.DuplicateOf IsNot itemParent AndAlso itemParent.Tag.DuplicateOf IsNot patNode Then
                                    ' A copy shares its original's PIDs, so the two are not
                                    ' checked against each other, in either order. Two Data,
                                    ' two DSM-CC or two Private Sections nodes with the same PID
                                    ' are never flagged, even across programs or sources.
                                    If Not (progdefnodetext.Contains("Data") And pitemtext.Contains("Data")) AndAlso _
                                        Not (progdefnodetext.Contains("DSM-CC") And pitemtext.Contains("DSM-CC")) AndAlso _
                                        Not (progdefnodetext.Contains("Private Sections") And pitemtext.Contains("Private Sections")) Then

                                        Dim progdefNodeFrom As String = Nothing
                                        Dim itemNodeFrom As String = Nothing

                                        ' The effective source is chosen in this order: the node's
                                        ' own Tag.From, then the program's Tag.From, then the text
                                        ' of the From column.
                                        If progDefNode.Tag IsNot Nothing AndAlso progDefNode.Tag.From IsNot Nothing Then
                                            progdefNodeFrom = progDefNode.Tag.From

                                        ElseIf patNode.Tag IsNot Nothing AndAlso patNode.Tag.From IsNot Nothing Then
                                            progdefNodeFrom = patNode.Tag.From
                                        End If

                                        If itm.Tag IsNot Nothing AndAlso itm.Tag.From IsNot Nothing Then
                                            itemNodeFrom = itm.Tag.From

                                        ElseIf itemParent.Tag IsNot Nothing AndAlso itemParent.Tag.From IsNot Nothing Then
                                            itemNodeFrom = itemParent.Tag.From
                                        End If

                                        ' When neither the node nor its program has a source in
                                        ' its Tag, the From column text is used, and that text may
                                        ' be empty. Two empty texts are equal and raise no issue.
                                        If progdefNodeFrom Is Nothing Then
                                            progdefNodeFrom = progDefNode.SubItems.Item(Me.FromSubItemIndex).Text
                                        End If
                                        If itemNodeFrom Is Nothing Then
                                            itemNodeFrom = itm.SubItems.Item(Me.FromSubItemIndex).Text
                                        End If

                                        ' An issue is raised only when both sources are known and
                                        ' differ. For example, two audio streams with PID 101 from
                                        ' "In1" and "In2" are flagged, while two audio streams
                                        ' with that PID from the same input in two programs are
                                        ' not.
                                        If Not ((progdefNodeFrom Is Nothing) Or (itemNodeFrom Is Nothing)) AndAlso progdefNodeFrom <> itemNodeFrom Then
                                            issue = True
                                        End If

                                    End If
                                End If

                                ' Both cells turn red, the new holder's and the earlier holder's,
                                ' and the PID collision flag is set.
                                If issue Then
                                    progDefNode.SubItems.Item(Me.PidSubItemIndex).BackColor = Color.Red
                                    itm.SubItems.Item(Me.PidSubItemIndex).BackColor = Color.Red
                                    Me._PidCollision = True
                                End If

                            Next
                            ' The node joins its PID group after the comparison, so later holders
                            ' are compared with it as well.
                            pfieldnodes.Item(fidx).Nodes.Add(progDefNode)
                        Else
                            pfieldnodes.Add(strKey, progDefNode)
                        End If

                        ' ECM nodes under elementary streams are checked against every earlier
                        ' holder of their PID.
                        For Each scrambleNode As TreeListView.TreeListNode In progDefNode.Nodes
                            scrambleNode.SubItems.Item(Me.PidSubItemIndex).BackColor = Color.Transparent

                            strKey = scrambleNode.SubItems.Item(Me.PidSubItemIndex).Text
                            fidx = pfieldnodes.IndexOf(strKey)
                            If fidx <> -1 Then
                                For Each itm As TreeListView.TreeListNode In pfieldnodes.Item(fidx).Nodes
                                    Dim itemGrandParent As TreeListView.TreeListNode = itm.ParentNode.ParentNode
                                    ' An ECM PID is flagged when its other holder belongs to
                                    ' another program, unless one of the two is a copy of the
                                    ' other (Tag.DuplicateOf).
                                    If itemGrandParent.Name <> patNode.Name AndAlso patNode.Tag.DuplicateOf IsNot itemGrandParent AndAlso itemGrandParent.Tag.DuplicateOf IsNot patNode Then
                                        scrambleNode.SubItems.Item(Me.PidSubItemIndex).BackColor = Color.Red
                                        itm.SubItems.Item(Me.PidSubItemIndex).BackColor = Color.Red
                                        Me._PidCollision = True
                                    End If
                                Next
                                pfieldnodes.Item(fidx).Nodes.Add(scrambleNode)
                            Else
                                ' The first holder of an ECM PID starts a new group, keyed by the
                                ' same PID text that the lookups use.
                                pfieldnodes.Add(scrambleNode.SubItems.Item(Me.PidSubItemIndex).Text, scrambleNode)
                            End If
                        Next
                    Next

                    ' The LCN cell colour is reset on every call before the duplicate check.
                    patNode.SubItems.Item(Me.LcnSubItemIndex).BackColor = Color.Transparent

                    Select Case Me.Standard
                        Case DTVStandard.DVB
                            ' The LCN key is the text written by the NIT step, and an empty text
                            ' means no LCN.
                            Dim lcnKey As String = patNode.SubItems.Item(Me.LcnSubItemIndex).Text
                            ' DVB: every non-empty LCN shared by programs turns red on all of its
                            ' holders.
                            If lcnKey.Length > 0 Then
                                fidx = lcnfieldnodes.IndexOf(lcnKey)

                                ' For example, take two programs that both have LCN 7. The second
                                ' finds the first's group, both LCN cells turn red and
                                ' _LcnCollision is set.
                                If fidx <> -1 Then
                                    patNode.SubItems.Item(Me.LcnSubItemIndex).BackColor = Color.Red
                                    For Each itm As TreeListView.TreeListNode In lcnfieldnodes.Item(fidx).Nodes
                                        itm.SubItems.Item(Me.LcnSubItemIndex).BackColor = Color.Red
                                    Next
                                    Me._LcnCollision = True
                                    lcnfieldnodes.Item(fidx).Nodes.Add(patNode)
                                Else
                                    lcnfieldnodes.Add(lcnKey, patNode)
                                End If
                            End If

                        Case DTVStandard.ATSC
                            '// Source Id
                            Dim sourceIdKey As String = patNode.SubItems.Item(Me.SourceIdSubItemIndex).Text

                            ' ATSC: every non-empty source id shared by programs turns red on all
                            ' of its holders.
                            If sourceIdKey.Length > 0 Then
                                ' Source ids written by the TVCT or CVCT step are keyed by their
                                ' text.
                                fidx = sidfieldnodes.IndexOf(sourceIdKey)

                                If fidx <> -1 Then
                                    patNode.SubItems.Item(Me.SourceIdSubItemIndex).BackColor = Color.Red
                                    For Each itm As TreeListView.TreeListNode In sidfieldnodes.Item(fidx).Nodes
                                        itm.SubItems.Item(Me.SourceIdSubItemIndex).BackColor = Color.Red
                                    Next
                                    Me._SourceIdCollision = True
                                    sidfieldnodes.Item(fidx).Nodes.Add(patNode)
                                Else
                                    sidfieldnodes.Add(sourceIdKey, patNode)
                                End If
                            End If


                            '// Channel
                            Dim majorChannelKey As String = patNode.SubItems.Item(Me.MajorChannelSubItemIndex).Text

                            Dim minorChannelKey As String = patNode.SubItems.Item(Me.MinorChannelSubItemIndex).Text

                            If majorChannelKey.Length <> 0 AndAlso minorChannelKey.Length <> 0 Then

                                ' The channel key joins both numbers, for example 7 and 1 give
                                ' "7/1". Only the minor channel cell is coloured on a collision.
                                Dim channelKey As String = majorChannelKey & "/" & minorChannelKey

                                ' Channel keys share a list with the DVB LCN keys. The "/" in the
                                ' key keeps a channel key from matching a plain LCN text.
                                fidx = lcnfieldnodes.IndexOf(channelKey)

                                If fidx <> -1 Then
                                    patNode.SubItems.Item(Me.MinorChannelSubItemIndex).BackColor = Color.Red
                                    For Each itm As TreeListView.TreeListNode In lcnfieldnodes.Item(fidx).Nodes
                                        itm.SubItems.Item(Me.MinorChannelSubItemIndex).BackColor = Color.Red
                                    Next
                                    Me._LcnCollision = True
                                    lcnfieldnodes.Item(fidx).Nodes.Add(patNode)
                                Else
                                    lcnfieldnodes.Add(channelKey, patNode)
                                End If
                            End If
                    End Select

                Next
            End If

            ' CAT nodes are checked last, after every program PID is in pfieldnodes. An EMM that
            ' shares a PID with any non-EMM node turns the whole group red. EMMs that share a PID
            ' only with each other are not flagged.
            If Me.Nodes.Item("CAT") IsNot Nothing Then
                For Each emmNode As TreeListView.TreeListNode In Me.Nodes.Item("CAT").Nodes
                    emmNode.SubItems.Item(Me.PidSubItemIndex).BackColor = Color.Transparent
                    strKey = emmNode.SubItems.Item(Me.PidSubItemIndex).Text
                    fidx = pfieldnodes.IndexOf(strKey)

                    If fidx <> -1 Then
                        For Each itm As TreeListView.TreeListNode In pfieldnodes.Item(fidx).Nodes
                            ' For example, an EMM on PID 200 that an audio stream also uses turns
                            ' the EMM, the audio node and every other holder of PID 200 red. If
                            ' all holders are EMMs, nothing is marked.
                            If Not itm.Name.StartsWith("EMM") Then
                                emmNode.SubItems.Item(Me.PidSubItemIndex).BackColor = Color.Red
                                For Each conflNode As TreeListView.TreeListNode In pfieldnodes.Item(fidx).Nodes
                                    conflNode.SubItems.Item(Me.PidSubItemIndex).BackColor = Color.Red
                                Next
                                Me._PidCollision = True
                            End If
                        Next
                        ' The EMM joins the PID group afterwards, so a later EMM with the same PID
                        ' finds it there.
                        pfieldnodes.Item(fidx).Nodes.Add(emmNode)
                    Else
                        pfieldnodes.Add(emmNode.SubItems.Item(Me.PidSubItemIndex).Text, emmNode)
                    End If
                Next
            End If

' EndShow is the shared exit of the rebuild, reached either by falling through or from the
' empty-tree GoTo.
EndShow:
            ' EndUpdate comes before the expansions, so Expand and the column sizing below work on
            ' the finished tree.
            Me.EndUpdate()
            _Showing = False

            ' Each root name was listed only when a node with that key was added in this call.
            For Each nodeExp As String In Me.ExpandNodesRoot
                ' Only the root names queued in this call are expanded, which can be PAT, CAT and
                ' MGT.
                Me.Nodes.Item(nodeExp).Expand()
            Next

            If Me.ExpandNodesSec.Count > 0 Then

                For Each nodeExp As String In Me.ExpandNodesSec
                    ' ExpandNodesSec holds only program node names, so it is non-empty only when a
                    ' PAT node exists.
                    For Each n As TreeListView.TreeListNode In Me.Nodes.Item("PAT").Nodes
                        ' Every program node is checked against each queued name, so program nodes
                        ' from several sources that share a name all expand.
                        If n.Name = nodeExp Then
                            n.Expand()
                        End If

                        ' This check runs for every program node, not only the one that was named,
                        ' so an elementary node whose name was saved expands wherever that name
                        ' appears. It runs only while ExpandNodesSec has at least one name.
                        For Each c As TreeListView.TreeListNode In n.Nodes
                            If Me.ExpandNodesThird.Contains(c.Name) Then
                                c.Expand()
                            End If
                        Next

                    Next
                Next
            End If

            ' Column widths are adjusted only when the PAT node is expanded and the Details column
            ' is visible.
            If Me.Nodes.Count > 0 AndAlso Me.Nodes.Item("PAT") IsNot Nothing AndAlso Me.Nodes.Item("PAT").IsExpanded AndAlso Not Me.Columns(Me.DetailsColumnIndex).Hidden Then
                Me.PerformeAutoSizeOfColumn(5)

                ' When the Details column ends short of the control's right edge, it takes the
                ' remaining width less 4. For example, width 800, tree 200, PID 60, program 60,
                ' hidden LCN and From 120 give 800 - 200 - 60 - 60 - 0 - 120 - 4 = 356.
                If Me.Columns(Me.DetailsColumnIndex).Bounds.Right < (Me.Width - 4) Then
                    Dim lcnWidth As Integer = 0

                    ' A hidden LCN column counts as zero width in the sum below.
                    If Not Me.Columns(Me.LcnColumnIndex).Hidden Then lcnWidth = Me.Columns(Me.LcnColumnIndex).Width

                    Me.Columns(Me.DetailsColumnIndex).Width = Me.Width - Me.Columns(Me.TreeColumnIndex).Width - Me.Columns(Me.PidColumnIndex).Width - Me.Columns(Me.ProgColumnIndex).Width - lcnWidth - Me.Columns(Me.FromColumnIndex).Width - 4
                End If
            End If

            ' Expansion state is saved for the next call, because Nodes.Clear at the start
            ' discards it.
            Me.LastExpandedNodesSec.Clear()
            Me.LastExpandedNodesThird.Clear()


            If Me.Nodes.Item("PAT") IsNot Nothing Then
                For Each ch_node As TreeListView.TreeListNode In Me.Nodes.Item("PAT").Nodes
                    ' Only program and elementary node expansion is saved here. Root nodes are
                    ' reopened through the ExpandNodesRoot list instead.
                    If ch_node.IsExpanded Then LastExpandedNodesSec.Add(ch_node.Name)
                    For Each c_node As TreeListView.TreeListNode In ch_node.Nodes
                        If c_node.IsExpanded Then LastExpandedNodesThird.Add(c_node.Name)
                    Next
                Next
            End If

            ' Selection is restored only when something was selected before the rebuild and the
            ' new tree has nodes.
            If selItemPath IsNot Nothing AndAlso Me.Nodes.Count > 0 Then

                ' The selection is restored by walking the saved path segments as node keys, and
                ' it stops quietly when a segment no longer exists. A single-segment path is
                ' reselected only for a "GHT" node.
                Dim paths As String() = selItemPath.Split(New Char() {"\"c})
                ' The first path segment is used as a root key, for example "PAT". When that root
                ' no longer exists, selectedNode is Nothing and the walk below does nothing.
                Dim selectedNode As TreeListView.TreeListNode =
                    Me.Nodes.Item(paths(0))

                If paths.Length > 1 Then
                    For i As Integer = 1 To paths.Length - 1
                        If selectedNode IsNot Nothing Then
                            selectedNode = selectedNode.Nodes.Item(paths(i))

                            If i = paths.Length - 1 AndAlso selectedNode IsNot Nothing Then
                                ' Only the node of the last segment is selected, and the nodes
                                ' along the way are only followed.
                                selectedNode.Selected = True
                            End If
                        End If
                    Next

                ElseIf selectedNode IsNot Nothing AndAlso selectedNode.Name.StartsWith("GHT") Then
                    selectedNode.Selected = True
                End If

            End If

            ' OldSorting records the ordering used in this call. The next call therefore re-sorts
            ' stream PIDs and rebuilds the EMM nodes only when _Sorting has changed in the
            ' meantime.
            Me.OldSorting = Me._Sorting

        End If
    End Sub

#End Region

End Class
