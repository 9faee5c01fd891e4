' Displays an InputStream as a tree of rows and keeps that tree in step with the stream on each
' refresh. Under PAT sit the programs, and under each program its elementary streams, PCR and ECM
' rows. CAT holds its EMM rows. DVB streams add NIT, SDT and EIT rows, ATSC streams add TVCT,
' CVCT, MGT and STT rows, and unreferenced PIDs are listed at the end. ShowStream does all the
' drawing: rows are keyed by a three-letter prefix plus a number, then matched, pruned and updated
' in place, unless the sort order changed since the previous call, in which case the tree is
' cleared and rebuilt. Sort only re-runs ShowStream, OnResize rescales the first column, the
' stream's events are re-raised as InputChanged and RateChanged, and ItemDrag packs the dragged
' program, data stream or ghost into a DragData.
Imports MyControls.TreeListView.Collections
Imports MyControls.TreeListView

<System.Drawing.ToolboxBitmap("C:\Garbebex\MODULI\MyControls\StreamView\StreamView\Icon.bmp")>
Partial Public Class InputStreamView
    Inherits StreamView

#Region "Declarations"

    ''' <summary>
    ''' Signature of InputChanged. The sender is the view itself, so handlers reach the parsed data
    ''' through its InputStream property rather than through the event arguments.
    ''' </summary>
    Public Delegate Sub InputChangedEventHandler(ByVal sender As InputStreamView)
    ''' <summary>
    ''' Signature of RateChanged. It also passes only the view, and handlers read the new rates from
    ''' InputStream.
    ''' </summary>
    Public Delegate Sub RateChangedEventHandler(ByVal sender As InputStreamView)
    Public Enum TypeOfInput
        Multiplexer = 0
        Encoder = 1 'Nuova versione 4.0
        OldEncoder = 2 'Vecchia versione non più utilizzata
    End Enum

    ''' <summary>
    ''' The parsed stream every row is drawn from. WithEvents wires InputStream_AfterSet and
    ''' InputStream_RateChanged below to it. The Standard property writes straight through to this
    ''' object, and InputStream hands out this same instance.
    ''' </summary>
    Private WithEvents Stream As New MyClasses.DTVStream.InputStream

    Private WithEvents bgWorker As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Names of root rows ("PAT", "CAT", "MGT") that gained a new child during the current
    ''' ShowStream pass. Each is expanded after EndUpdate so that new items are visible. The list is
    ''' cleared at the start of every pass.
    ''' </summary>
    Private ExpandNodesRoot As New List(Of String)
    ''' <summary>
    ''' Positions, within the PAT row's children, of program rows that gained a new stream or PCR
    ''' row in this pass. They are only used when the sort order did not change, because only then
    ''' do the positions still refer to the same rows after the update.
    ''' </summary>
    Private ExpandNodesSec As New List(Of Integer)
    ''' <summary>
    ''' Names ("PMT" plus program number) of program rows that were open just before a sort change
    ''' cleared the tree. They are reopened by name after the rebuild, because their positions will
    ''' differ.
    ''' </summary>
    Private LastExpandedNodesSec As New List(Of String)
    ''' <summary>
    ''' OldWidth is the control width at the previous resize. OnResize scales column 0 by the ratio
    ''' of the new width to this one. UserWidth is set to the same value at construction and on
    ''' every resize.
    ''' </summary>
    Private OldWidth, UserWidth As Integer
    ''' <summary>
    ''' lSortOrder is the order asked for through Sorting, and lOldSortOrder is the order the tree
    ''' was last drawn with. ShowStream compares them: equal means an in-place update, different
    ''' means clear and rebuild. At its end ShowStream copies the first into the second.
    ''' </summary>
    Private lSortOrder, lOldSortOrder As SortOrdering
    ''' <summary>
    ''' Backing value for ShowDetails. It starts True because the constructor leaves the details
    ''' column visible.
    ''' </summary>
    Private lShowDetails As Boolean = True
    ''' <summary>
    ''' Backing value for ShowRates. It starts False because the constructor hides the rate column.
    ''' </summary>
    Private lShowRates As Boolean = False
    ''' <summary>
    ''' Gate for the column-0 rescaling in OnResize.
    ''' </summary>
    Private bResizeEnable As Boolean = True
    ''' <summary>
    ''' Read only when the PAT or NIT root row is created. Changing it therefore shows up only on
    ''' rows built afterwards, for example after a rebuild.
    ''' </summary>
    Private lShowSiTablesDetails As Boolean = False
    ''' <summary>
    ''' True while the body of ShowStream is running on the UI thread, and read back through
    ''' Showing.
    ''' </summary>
    Private lShowing As Boolean

    ''' <summary>
    ''' Lets ShowStream post itself to the UI thread through BeginInvoke.
    ''' </summary>
    Private Delegate Sub ShowStreamDelegate()

    ' Sort order
    Public Enum SortOrdering
        ''' <summary>
        ''' With None, the PAT association table is left in stream order, but new child rows, CAT
        ''' entries and ghosts are still placed in ascending PID order, because those branches treat
        ''' None like PIDAscending.
        ''' </summary>
        None = 0
        PIDAscending = 1
        PIDDescending = 2
    End Enum

#End Region

#Region "Property"
    Public ReadOnly Property InputStream() As MyClasses.DTVStream.InputStream
        Get
            ' Returns the live stream object that ShowStream reads. Changes made through it show
            ' up in the tree only on the next ShowStream.
            Return Stream
        End Get
    End Property

    Public Shadows Property Name() As String
        Get
            ' Shadows gives this class its own Name member, which reads and writes the base
            ' control's name unchanged.
            Return MyBase.Name
        End Get

        Set(ByVal value As String)
            MyBase.Name = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this does not redraw anything. On the next ShowStream or Sort the new value differs
    ''' from lOldSortOrder, which triggers a full rebuild in the new order.
    ''' </summary>
    Public Property Sorting() As SortOrdering
        Get
            Return lSortOrder
        End Get
        Set(ByVal value As SortOrdering)
            lSortOrder = value
        End Set
    End Property

    Public Property ShowDetails() As Boolean
        Get
            Return lShowDetails
        End Get
        Set(ByVal value As Boolean)
            ' Column 3 is the details column, filled by each row's SubItems(2). The check leaves
            ' the column alone when the value is unchanged.
            If value <> lShowDetails Then
                lShowDetails = value
                ' Hiding the column keeps its text, so turning it back on shows the details again
                ' without a refresh.
                Me.Columns(3).Hidden = Not value
            End If
        End Set
    End Property

    Public Property ShowRates() As Boolean
        Get
            Return lShowRates
        End Get
        Set(ByVal value As Boolean)
            ' Column 2 is the rate column, filled by each row's SubItems(1) in Mb/s.
            If value <> lShowRates Then
                lShowRates = value
                ' The constructor hides this column at start, which is why the backing value
                ' starts False.
                Me.Columns(2).Hidden = Not value
            End If
        End Set
    End Property

    Public Property ShowSiTablesDetails() As Boolean
        Get
            Return lShowSiTablesDetails
        End Get
        Set(ByVal value As Boolean)
            ' Causes no redraw. Only PAT and NIT root rows created after this point read the new
            ' value.
            lShowSiTablesDetails = value
        End Set
    End Property

    Public ReadOnly Property Showing() As Boolean
        Get
            ' Lets callers see whether a refresh pass is currently running.
            Return lShowing
        End Get
    End Property

    Public Property Standard() As MyClasses.DTVStream.DTVStandard
        Get
            ' Reads through to the stream. ShowStream's Select Case on this value decides which
            ' family of SI rows is drawn.
            Return Stream.Standard
        End Get
        Set(ByVal value As MyClasses.DTVStream.DTVStandard)
            ' ShowStream removes only tables of the current standard, so the other standard's
            ' nodes are dropped here before the re-parse.
            Me.Nodes.Clear()
            ' The value is handed to the stream itself, so the next ShowStream both draws and
            ' removes rows according to it.
            Stream.Standard = value
        End Set
    End Property

#End Region

#Region "Costruttore"
    Public Sub New()
        ' Base construction comes first so that Columns and Nodes exist before they are touched
        ' below.
        MyBase.New()

        ' Setting Width raises a resize while OldWidth is still 0, which OnResize ignores.
        ' OldWidth is set at the end, so later resizes scale from this 448-pixel size.
        Width = 448
        UserWidth = Width
        ' Turns visual styles off, as exposed by the base control.
        VisualStyles = False
        ' Set the Initial Column Headers 
        If Me.Columns.Count = 0 Then
            ContainerColumnHeader1 = New ContainerColumnHeader()
            ' Column 0 has no header text. Its width is rescaled in OnResize and auto-sized in
            ' ShowStream when programs are added.
            ContainerColumnHeader1.Width = 202

            ContainerColumnHeader2 = New ContainerColumnHeader()
            ContainerColumnHeader2.Text = "PID"
            ' PID column. OnResize leaves it out of the scaling ratio, so its width never changes
            ' with the control.
            ContainerColumnHeader2.Width = 38

            ContainerColumnHeader3 = New ContainerColumnHeader()
            ContainerColumnHeader3.Text = "Rate [Mb/s]"
            ' Rate column. Rows write their rates here as the rate divided by 1,000,000 with three
            ' decimals.
            ContainerColumnHeader3.Width = 64

            ContainerColumnHeader4 = New ContainerColumnHeader()
            ContainerColumnHeader4.TextAlign = HorizontalAlignment.Left
            ContainerColumnHeader4.Text = " Details"
            ' Details column, left aligned. ShowStream may widen it to fill the space left over by
            ' the other columns.
            ContainerColumnHeader4.Width = 140

            Me.Columns.Add(ContainerColumnHeader1)
            Me.Columns.Add(ContainerColumnHeader2)
            Me.Columns.Add(ContainerColumnHeader3)
            Me.Columns.Add(ContainerColumnHeader4)
            ' Starts hidden, in step with lShowRates = False.
            Me.Columns(2).Hidden = True

        End If
        ' Baseline for the first real resize.
        OldWidth = Me.Width
    End Sub
#End Region

#Region "Metodi"

    ''' <summary>
    ''' Brings the tree in line with the stream's current tables in one pass. The sections run in
    ''' order: PAT with programs and PMT contents, then CAT, then the standard-specific tables, then
    ''' ghosts. Labels and GoTo skip a section whose table is missing, but every path reaches
    ''' EndUpdate and the expand and auto-size steps at the end. Rows are found again by their Name
    ''' keys: PAT, PMT&lt;program&gt;, ELM&lt;pid&gt;, PCR&lt;pid&gt;, ECM&lt;pid&gt;,
    ''' EMM&lt;pid&gt;&lt;system&gt;, GHT&lt;pid&gt;, and so on.
    ''' </summary>
    Public Shadows Sub ShowStream()

        ' Tree rows are UI objects, so a call from another thread is posted to the UI thread
        ' instead. That call returns at once, and the refresh happens later.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New ShowStreamDelegate(AddressOf ShowStream))
            Exit Sub
        End If

        ' Reset to False at the end of the method.
        lShowing = True

        ' save expand nodes
        ExpandNodesRoot.Clear()
        ' The expansion trackers describe only the current pass, so they start empty each time.
        ExpandNodesSec.Clear()
        ' Refilled below only when the sort order changed.
        LastExpandedNodesSec.Clear()
        ' Scratch list of child positions to delete, shared by each pruning step. Each step sorts
        ' and reverses it so removal goes from the highest position down (removing position 1
        ' first would move the old position 3 to 2), then clears it for the next step.
        Dim nodeRemove As New List(Of Integer)


        ' Becomes True when a program row is added. It triggers the column-0 auto-size after
        ' EndUpdate.
        Dim NewGroup As Boolean
        Dim newNode As TreeListNode
        ' The in-place path only places new rows by PID and never moves existing ones, so a new
        ' order needs an empty tree. The names of open program rows are saved before clearing. The
        ' wait cursor is restored near the end.
        If lOldSortOrder <> lSortOrder Then
            Me.Cursor = Cursors.WaitCursor
            ' we need to rebuild all node
            If Me.Nodes.IndexOfKey("PAT") <> -1 Then
                For Each tmpNode As TreeListNode In Me.Nodes("PAT").Nodes
                    ' Only direct children of PAT (program rows) are remembered. Stream rows under
                    ' them are reopened only by being inside a reopened program.
                    If tmpNode.IsExpanded Then LastExpandedNodesSec.Add(tmpNode.Name)
                Next
            End If
            Me.Nodes.Clear()
        End If
        ' Paired with EndUpdate after the ghost section. Every GoTo target lies between the two,
        ' so the pairing holds on all paths.
        Me.BeginUpdate()

        ' Starts False on every pass.
        NewGroup = False

        ' PAT --------------------------------------------------------------------------------
        If Stream.PAT IsNot Nothing AndAlso Stream.PAT.IsCompleted AndAlso Me.Nodes.IndexOfKey("PAT") = -1 Then
            newNode = New TreeListNode()
            newNode.Text = "PAT"
            newNode.Name = "PAT"
            newNode.ImageIndex = 1
            newNode.SelectedImageIndex = 1
            ' Three blank subitems make sure columns 1 to 3 exist before text is written into
            ' them.
            newNode.SubItems.Add("")
            newNode.SubItems.Add("")
            newNode.SubItems.Add("")
            If lShowSiTablesDetails Then
                ' The transport stream id goes into the details column. It is written only here,
                ' when the row is created.
                newNode.SubItems(2).Text = "TS Id: " & Stream.PAT.TransportStreamId.ToString
            End If
            Me.Nodes.Insert(0, newNode)
        ElseIf Stream.PAT Is Nothing OrElse (Stream.PAT IsNot Nothing AndAlso Not Stream.PAT.IsCompleted) Then
            If Me.Nodes.IndexOfKey("PAT") <> -1 Then
                Me.Nodes("PAT").Remove()
                GoTo CAT
            Else
                GoTo CAT
            End If
        End If

        ' Sorting the association table in place sets the order in which the loop below appends
        ' new program rows. With None the stream's own order is kept.
        If lSortOrder = SortOrdering.PIDAscending Then
            Stream.PAT.AssociationTable.SortByPID(MyClasses.DTVStream.MPEGTables.PAT.SortOrdering.Ascending)
        ElseIf lSortOrder = SortOrdering.PIDDescending Then
            Stream.PAT.AssociationTable.SortByPID(MyClasses.DTVStream.MPEGTables.PAT.SortOrdering.Descending)
        End If

        ' Update Extiting
        If lOldSortOrder = lSortOrder Then
            Dim program As MyClasses.DTVStream.MPEGTables.PAT.ProgramAssociationCls
            For Each patNode As TreeListNode In Me.Nodes("PAT").Nodes
                For Each program In Stream.PAT.AssociationTable
                    ' A row's identity is the pair: the PID text in SubItems(0) and the number
                    ' after "PMT" in its Name. For example, Name "PMT12" gives "12".
                    If patNode.SubItems(0).Text = program.PID.ToString AndAlso _
                        patNode.Name.Substring(3) = program.ProgramNumber.ToString Then
                        ' Match found: jump past the Add so the row is kept. VB has no Continue
                        ' that reaches the outer loop.
                        GoTo NextPatNode
                    End If
                Next
                nodeRemove.Add(patNode.Index)
NextPatNode:
            Next
            ' Highest position first, so each RemoveAt leaves the positions still to remove
            ' unchanged.
            nodeRemove.Sort()
            nodeRemove.Reverse()
            For Each index As Integer In nodeRemove
                Me.Nodes("PAT").Nodes.RemoveAt(index)
            Next
            nodeRemove.Clear()
        End If

        ' Update and insert new node
        For Each program As MyClasses.DTVStream.MPEGTables.PAT.ProgramAssociationCls In Stream.PAT.AssociationTable
            Dim lPid As UInt16 = program.PID
            Dim parentNode As TreeListNode = Nothing
            ' search parent
            For Each tNode As TreeListNode In Me.Nodes("PAT").Nodes
                ' Matched on both PID and number, like the pruning above. A program whose PMT PID
                ' changed loses its old row above and gets a new one here.
                If CUShort(tNode.SubItems(0).Text) = program.PID AndAlso _
                    CUShort(tNode.Name.Substring(3)) = program.ProgramNumber Then
                    parentNode = tNode
                End If
            Next

            If parentNode Is Nothing Then
                newNode = New TreeListNode
                ' Example: program 12 reads "Prog. 12". SDT or channel table data may later append
                ' ": name".
                newNode.Text = "Prog. " & CStr(program.ProgramNumber)
                newNode.SubItems.Add(CStr(lPid))
                newNode.SubItems.Add("")
                newNode.SubItems.Add("")
                newNode.SubItems(2).TextAlign = HorizontalAlignment.Left
                ' This key is how the PMT, SDT, NIT, channel table and drag code find the row
                ' again.
                newNode.Name = "PMT" & CStr(program.ProgramNumber)
                newNode.ForeColor = Color.Black
                ' Off so that the subitem colours set below are used instead of the row's own
                ' style.
                newNode.UseItemStyleForSubItems = False
                newNode.ImageIndex = 2
                newNode.SelectedImageIndex = 2
                Me.Nodes("PAT").Nodes.Add(newNode)
                ' Open PAT after the update so the new program shows.
                If ExpandNodesRoot.IndexOf("PAT") = -1 Then
                    ExpandNodesRoot.Add("PAT")
                End If
                parentNode = newNode
                NewGroup = True
            End If

            Dim foreColor As Color
            Dim imageIndex As Integer

            ' A program with a parsed PMT is black with image 2; without one it is gray with image
            ' 3. The NIT, SDT and channel table code later turns 2 into 34 and 3 into 35, so that
            ' difference survives.
            If Stream.PMTs.GetIndicesByProgramN(program.ProgramNumber).Length > 0 Then
                foreColor = Color.Black
                imageIndex = 2
            Else
                foreColor = Color.Gray
                imageIndex = 3
            End If
            parentNode.ForeColor = foreColor
            ' Subitems are coloured one by one because UseItemStyleForSubItems is False.
            For Each sItem As ContainerListViewObject.ContainerListViewSubItem In parentNode.SubItems
                sItem.ForeColor = foreColor
            Next
            parentNode.ImageIndex = imageIndex
            parentNode.SelectedImageIndex = imageIndex

        Next

        ' Elementary Stream
        For Each pmt As MyClasses.DTVStream.MPEGTables.PMT In Stream.PMTs
            ' The Count is used as a Boolean: nonzero means the PAT lists this program number.
            ' PMTs for unlisted programs get no rows.
            If Stream.PAT.AssociationTable.GetByProgramNumber(pmt.ProgramNumber).Count Then
                ' An unfinished PMT leaves the row's current children as they are for this pass.
                If pmt.IsCompleted Then
                    Dim parent As TreeListNode = Nothing
                    For Each p As TreeListNode In Me.Nodes("PAT").Nodes
                        ' Found by the same PID and number pair. A PMT on a PID other than the one
                        ' the PAT gives for that number finds no row and is skipped.
                        If CUShort(p.SubItems(0).Text) = pmt.PID AndAlso CUShort(p.Name.Substring(3)) = pmt.ProgramNumber Then
                            parent = p
                        End If
                    Next
                    If parent IsNot Nothing Then


                        ' Prune stale children: ELM rows whose PID the PMT no longer lists, and a
                        ' PCR row whose PID is no longer the PCR PID. ECM rows are not checked
                        ' here. Each child name is a three-letter prefix followed by a number.
                        For Each Elm As TreeListNode In parent.Nodes
                            Dim pid As UInt16 = CUShort(Elm.Name.Substring(3))
                            If Elm.Name.Substring(0, 3) = "ELM" AndAlso Not pmt.ElementaryStreamExists(pid) Then
                                nodeRemove.Add(Elm.Index)
                            ElseIf Elm.Name.Substring(0, 3) = "PCR" AndAlso pmt.PCR.PID <> pid Then
                                nodeRemove.Add(Elm.Index)
                            End If
                        Next
                        nodeRemove.Sort()
                        nodeRemove.Reverse()
                        For Each index As Integer In nodeRemove
                            parent.Nodes(index).Remove()
                        Next
                        nodeRemove.Clear()
                        ' Stays True unless a listed, non-reserved stream carries the PCR. In that
                        ' case the stream row shows it and no separate PCR row is needed.
                        Dim showPcrNode As Boolean = True
                        If pmt.ProgramDefinitions.Count > 0 Then
                            ' sort pid list
                            Dim ProgramPid As New List(Of UInt16)
                            For Each ProgDef As MyClasses.DTVStream.MPEGTables.PMT.ProgramDefinition In pmt.ProgramDefinitions
                                ProgramPid.Add(ProgDef.ElementaryPID)
                            Next
                            If Not ProgramPid.Contains(pmt.PCR.PID) Then ProgramPid.Add(pmt.PCR.PID)
                            If lOldSortOrder <> lSortOrder Then
                                ProgramPid.Sort()
                                ' Sorting reads the property here, which holds the same value as
                                ' lSortOrder.
                                If Sorting = SortOrdering.PIDDescending Then ProgramPid.Reverse()
                            End If

                            For n As Integer = 0 To ProgramPid.Count - 1
                                Dim programElement As MyClasses.DTVStream.MPEGTables.PMT.ProgramDefinition = pmt.ProgramDefinitions.GetByPID(ProgramPid.Item(n))
                                ' A standalone PCR PID has no program definition, so it is skipped
                                ' here and handled by the PCR block after this loop.
                                If programElement Is Nothing Then Continue For
                                Dim lPid As UInt16 = programElement.ElementaryPID
                                Dim streamType As Byte = programElement.StreamType
                                Dim streamTypeName As String
                                Dim streamTypeName2 As String = ""
                                Dim ImageIndex As Integer
                                ' Maps the stream type to a label, a details text and a base
                                ' image: video 4, audio 12, PES data 20, private sections 38,
                                ' DSM-CC 36, other 30. Offsets are added later: +2 when the stream
                                ' carries the PCR, +4 for crypted audio or video, +1 for zero
                                ' rate. For example, crypted MPEG-2 video carrying the PCR with no
                                ' traffic gets 4+2+4+1 = 11.
                                Select Case streamType
                                    ' Reserved types get no row at all. If such a PID carries the
                                    ' PCR, showPcrNode stays True and a separate PCR row is shown
                                    ' instead.
                                    Case MyClasses.DTVStream.StreamType.ITUT_ISO_IEC_Reserved
                                        ' Pid nascosto dall'utente
                                        Continue For
                                    Case MyClasses.DTVStream.StreamType.ITUT_A_ISO_IEC_11172_2_Video
                                        streamTypeName = "Video"
                                        streamTypeName2 = "MPEG-1 stream"
                                        ImageIndex = 4
                                    Case MyClasses.DTVStream.StreamType.ITUT_REC_H_262_ISO_IEC_13818_2_Video_or_ISO_IEC_11172_2_Constrained_parameter_video_stream
                                        streamTypeName = "Video"
                                        streamTypeName2 = "MPEG-2 stream"
                                        ImageIndex = 4
                                    Case MyClasses.DTVStream.StreamType.ISO_IEC_11172_3_Audio
                                        streamTypeName = "Audio"
                                        streamTypeName2 = "MPEG-1 stream"
                                        ImageIndex = 12
                                    Case MyClasses.DTVStream.StreamType.ISO_IEC_13818_3_Audio
                                        streamTypeName = "Audio"
                                        streamTypeName2 = "MPEG-2 stream"
                                        ImageIndex = 12
                                    Case MyClasses.DTVStream.StreamType.ITUT_REC_H_222_0_ISO_IEC_13818_1_private_sections
                                        streamTypeName = "Private Sections"
                                        streamTypeName2 = ""
                                        ImageIndex = 38
                                    Case MyClasses.DTVStream.StreamType.ITUT_REC_H_222_0_ISO_IEC_13818_1_PES_packets_containing_private_data
                                        streamTypeName = "Data"
                                        streamTypeName2 = "PES carrying Private Data"
                                        ImageIndex = 20
                                    Case MyClasses.DTVStream.StreamType.ISO_IEC_13818_6_type_A
                                        streamTypeName = "DSM-CC"
                                        streamTypeName2 = "Multiprotocol Encapsulation"
                                        ImageIndex = 36
                                    Case MyClasses.DTVStream.StreamType.ISO_IEC_13818_6_type_B
                                        streamTypeName = "DSM-CC"
                                        streamTypeName2 = "User-Network Messages"
                                        ImageIndex = 36
                                    Case MyClasses.DTVStream.StreamType.ISO_IEC_13818_6_type_C
                                        streamTypeName = "DSM-CC"
                                        streamTypeName2 = "Stream Descriptors"
                                        ImageIndex = 36
                                    Case MyClasses.DTVStream.StreamType.ISO_IEC_13818_6_type_D
                                        streamTypeName = "DSM-CC"
                                        streamTypeName2 = "Sections of any types"
                                        ImageIndex = 36
                                    Case MyClasses.DTVStream.StreamType.ISO_IEC_13818_7_Audio_with_ADTS_transport_syntax
                                        streamTypeName = "Audio"
                                        streamTypeName2 = "AAC stream"
                                        ImageIndex = 12
                                    Case MyClasses.DTVStream.StreamType.ITUT_REC_H_264_ISO_IEC_14496_10
                                        streamTypeName = "Video"
                                        streamTypeName2 = "H.264 stream"
                                        ImageIndex = 4
                                    Case MyClasses.DTVStream.StreamType.AC_3_Audio_stream
                                        streamTypeName = "Audio"
                                        streamTypeName2 = "AC-3 stream"
                                        ImageIndex = 12
                                    Case MyClasses.DTVStream.StreamType.E_AC_3
                                        streamTypeName = "Audio"
                                        streamTypeName2 = "E-AC-3 stream"
                                        ImageIndex = 12
                                    Case Else
                                        streamTypeName = "Other"
                                        ' streamTypeName2 stays empty here, so the details column
                                        ' of these rows is left blank.
                                        ImageIndex = 30
                                End Select

                                ' Compares the row's PID with the PMT's PCR PID.
                                If lPid = pmt.PCR.PID Then
                                    ' Si tratta di un pid che contiene PCR
                                    streamTypeName = streamTypeName & " with PCR"
                                    ' The row also shows the PCR, which is why no separate PCR row
                                    ' is added for this program.
                                    ImageIndex += 2
                                    showPcrNode = False
                                End If

                                ' ContainsCrypted belongs to the whole PMT, so every audio or
                                ' video row of such a program is marked. Contains still matches
                                ' after the " with PCR" suffix, for example "Video with PCR".
                                If pmt.ContainsCrypted Then
                                    If streamTypeName.Contains("Video") OrElse streamTypeName.Contains("Audio") Then
                                        streamTypeName2 = "Crypted " & streamTypeName2
                                        ImageIndex += 4
                                    End If
                                End If

                                Dim newSubNode As TreeListNode

                                ' New rows are built only when the "ELM"+PID key is missing.
                                ' Existing rows are fetched and then updated like new ones.
                                If parent.Nodes.IndexOfKey("ELM" & CStr(lPid)) = -1 Then
                                    newSubNode = New TreeListNode

                                    newSubNode.SubItems.Add(CStr(programElement.ElementaryPID))
                                    newSubNode.SubItems.Add("")
                                    newSubNode.SubItems.Add("")
                                    newSubNode.SubItems(2).TextAlign = HorizontalAlignment.Left
                                    ' Empty for Other, which keeps the details column blank.
                                    If streamTypeName2.Length > 0 Then
                                        newSubNode.SubItems(2).Text = streamTypeName2
                                    End If
                                    newSubNode.Name = "ELM" & CStr(lPid)
                                    newSubNode.UseItemStyleForSubItems = False
                                    ' Inserts before the first sibling the new PID should precede,
                                    ' reading each sibling's number from its name after the
                                    ' three-letter prefix. None uses the ascending branch.
                                    ' Example, ascending: siblings 101 and 104 with new PID 102
                                    ' puts it at position 1; with new PID 200 no sibling qualifies
                                    ' and it is appended.
                                    Select Case lSortOrder
                                        Case SortOrdering.PIDDescending
                                            For Each child As TreeListNode In parent.Nodes
                                                Dim pid2 As UInt16 = CUShort(child.Name.Substring(3))
                                                If lPid > pid2 Then
                                                    parent.Nodes.Insert(child.Index, newSubNode)
                                                    ' Leaves the loop at once, because the sibling
                                                    ' collection has just changed.
                                                    GoTo LoopCont
                                                End If
                                            Next
                                            parent.Nodes.Add(newSubNode)
                                        Case Else
                                            For Each child As TreeListNode In parent.Nodes
                                                Dim pid2 As UInt16 = CUShort(child.Name.Substring(3))
                                                If lPid < pid2 Then
                                                    parent.Nodes.Insert(child.Index, newSubNode)
                                                    GoTo LoopCont
                                                End If
                                            Next
                                            parent.Nodes.Add(newSubNode)
                                    End Select
' Marks the program row to be opened at the end. Positions are stored, not names, and are used
' only when the order is unchanged.
LoopCont:                               If Not ExpandNodesSec.Contains(parent.Index) Then
                                        ExpandNodesSec.Add(parent.Index)
                                    End If
                                Else
                                    newSubNode = parent.Nodes("ELM" & CStr(lPid))
                                End If

                                ' The label is rewritten on every pass, so a PCR or type change
                                ' shows without recreating the row.
                                newSubNode.Text = streamTypeName
                                ' Rate
                                Dim rateColor As Color = Color.Black
                                ' A stream with no measured rate is gray and uses the next image
                                ' up.
                                If programElement.Rate = 0 Then
                                    ImageIndex += 1
                                    rateColor = Color.Gray
                                End If
                                newSubNode.ForeColor = rateColor
                                For Each sItem As ContainerListViewObject.ContainerListViewSubItem In newSubNode.SubItems
                                    sItem.ForeColor = rateColor
                                Next
                                newSubNode.ImageIndex = ImageIndex
                                newSubNode.SelectedImageIndex = ImageIndex
                                ' For example, a rate of 3250000 shows as 3.250 in the rate
                                ' column.
                                newSubNode.SubItems(1).Text = Format(programElement.Rate / 1000000, "0.000")

                                ' ECM children are built only while the stream row has none. Once
                                ' they exist, this block is skipped on later passes. If every
                                ' descriptor later disappears, the ElseIf below clears them.
                                If programElement.Descriptors.Count > 0 AndAlso newSubNode.Nodes.Count = 0 Then
                                    ' Fare ricerca ECM aggiunta dalla versione 2.1
                                    Dim ecmRate As UInt32
                                    ' Each conditional access descriptor on the stream adds an ECM
                                    ' child keyed by its CA PID.
                                    For id As Byte = 0 To programElement.Descriptors.Count - 1
                                        If TypeOf (programElement.Descriptors(id)) Is MyClasses.DTVStream.Descriptors.ConditionalAccessDescriptor Then
                                            With CType(programElement.Descriptors(id), MyClasses.DTVStream.Descriptors.ConditionalAccessDescriptor)
                                                Dim PID As UInt16 = .CA_PID
                                                Dim SystemID As UInt16 = .CASystemId

                                                ' parent.Nodes("ELM" & lPid) is the stream row
                                                ' handled above, so the ECM lookup runs within that
                                                ' row's children.
                                                Dim ecmNode As TreeListNode = parent.Nodes("ELM" & lPid).Nodes("ECM" & PID)
                                                If ecmNode Is Nothing Then
                                                    ecmNode = New TreeListNode
                                                    ecmNode.Text = "ECM"
                                                    ecmNode.SubItems.Add(PID)
                                                    ecmNode.SubItems.Add("")
                                                    ecmNode.SubItems(1).TextAlign = HorizontalAlignment.Center
                                                    ' The CA system id goes into the details column.
                                                    ecmNode.SubItems.Add("System Id: " & SystemID)
                                                    ecmNode.SubItems(2).TextAlign = HorizontalAlignment.Left
                                                    ecmNode.Name = "ECM" & PID
                                                    ecmNode.UseItemStyleForSubItems = False
                                                    parent.Nodes("ELM" & lPid).Nodes.Add(ecmNode)
                                                End If
                                                ' The ECM rate is read from the stream's ECM
                                                ' collection by CA PID.
                                                ecmRate = Stream.ECMs.GetByPID(PID).Rate
                                                rateColor = Color.Black
                                                ' Zero rate means gray and image 27; otherwise black
                                                ' and image 26, the same pair used for program-level
                                                ' ECM rows.
                                                If ecmRate = 0 Then
                                                    rateColor = Color.Gray
                                                    ecmNode.ImageIndex = 27
                                                    ecmNode.SelectedImageIndex = 27
                                                Else
                                                    ecmNode.ImageIndex = 26
                                                    ecmNode.SelectedImageIndex = 26
                                                End If
                                                ecmNode.ForeColor = rateColor
                                                For Each sItem As ContainerListViewObject.ContainerListViewSubItem In ecmNode.SubItems
                                                    sItem.ForeColor = rateColor
                                                Next
                                                ' Rate text in the same 0.000 Mb/s format as the
                                                ' other rows.
                                                parent.Nodes("ELM" & lPid).Nodes("ECM" & PID).SubItems(1).Text = Format(ecmRate / 1000000, "0.000")
                                            End With
                                        End If
                                    Next
                                ElseIf programElement.Descriptors.Count = 0 AndAlso newSubNode.Nodes.Count > 0 Then
                                    ' Il descrittore è stato tolto, si tratta di giá presente e l'utente
                                    ' ha modificato il programma tramite l'editor PMT
                                    newSubNode.Nodes.Clear()
                                End If
                            Next n
                        End If


                        ' ****** PCR ******
                        If showPcrNode AndAlso pmt.PCR.PID <> 8191 Then
                            ' the pid of the parent program doesn't contan the pcr and this pid is different from 8191
                            Dim pcrNode As TreeListNode
                            ' A separate PCR row is needed only when no shown stream carries the
                            ' PCR and the PCR PID is not 8191, the value MPEG-2 systems use to
                            ' signal no PCR. It is keyed "PCR"+PID.
                            pcrNode = parent.Nodes("PCR" & pmt.PCR.PID)
                            If pcrNode Is Nothing Then
                                ' the program does not contains this PCR, so add it
                                pcrNode = New TreeListNode
                                pcrNode.Text = "PCR"
                                ' Unlike stream rows, the PCR and ECM rows centre the rate column.
                                pcrNode.SubItems.Add(pmt.PCR.PID)
                                pcrNode.SubItems.Add("")
                                pcrNode.SubItems.Add("")
                                pcrNode.SubItems(1).TextAlign = HorizontalAlignment.Center
                                pcrNode.Name = "PCR" & pmt.PCR.PID
                                pcrNode.UseItemStyleForSubItems = False
                                ' Unsorted, the PCR goes first; in a PID order, before the first row
                                ' it precedes, or last when it precedes none.
                                Dim InsertIndex As Integer = If(Sorting = SortOrdering.None, 0, parent.Nodes.Count)
                                ' Example, ascending: children with PIDs 100 and 200 and PCR 150
                                ' gives position 1. With PCR 300 no child is larger, so the
                                ' default Count puts it last. Descending mirrors this with the
                                ' comparison reversed.
                                If Sorting = SortOrdering.PIDAscending Then
                                    For n As Integer = 0 To parent.Nodes.Count - 1
                                        If pmt.PCR.PID < CUShort(parent.Nodes(n).SubItems(0).Text) Then
                                            InsertIndex = n
                                            Exit For
                                        End If
                                    Next
                                ElseIf Sorting = SortOrdering.PIDDescending Then
                                    For n As Integer = 0 To parent.Nodes.Count - 1
                                        If pmt.PCR.PID > CUShort(parent.Nodes(n).SubItems(0).Text) Then
                                            InsertIndex = n
                                            Exit For
                                        End If
                                    Next
                                End If
                                parent.Nodes.Insert(InsertIndex, pcrNode)
                                ' A new PCR row opens its program at the end of the pass, like a
                                ' new stream row.
                                If Not ExpandNodesSec.Contains(parent.Index) Then
                                    ExpandNodesSec.Add(parent.Index)
                                End If
                            End If
                            ' Update
                            Dim rateColor As Color = Color.Black
                            ' Zero rate means gray and image 29; otherwise black and image 28.
                            If pmt.PCR.Rate = 0 Then
                                rateColor = Color.Gray
                                pcrNode.ImageIndex = 29
                                pcrNode.SelectedImageIndex = 29
                            Else
                                pcrNode.ImageIndex = 28
                                pcrNode.SelectedImageIndex = 28
                            End If
                            pcrNode.ForeColor = rateColor
                            For Each sItem As ContainerListViewObject.ContainerListViewSubItem In pcrNode.SubItems
                                sItem.ForeColor = rateColor
                            Next
                            ' Written through the key again; this is the same row as pcrNode.
                            parent.Nodes("PCR" & pmt.PCR.PID).SubItems(1).Text = Format(pmt.PCR.Rate / 1000000, "0.000")
                        Else
                            Dim pcrNode As TreeListNode
                            ' A stream now carries the PCR, or the PID is 8191, so a leftover PCR
                            ' row under the current PID is dropped.
                            pcrNode = parent.Nodes("PCR" & pmt.PCR.PID)
                            If pcrNode IsNot Nothing Then pcrNode.Remove()
                        End If

                        ' ****** Program Info ******
                        If pmt.ContainsCrypted AndAlso pmt.ProgramInfoLength > 0 Then
                            ' Program-level CA descriptors add ECM rows directly under the program
                            ' row, after its stream rows. Unlike per-stream ECMs, their rates are
                            ' refreshed on every pass.
                            For Each Desc As MyClasses.DTVStream.Descriptors.Descriptor In pmt.ProgramInfo
                                If TypeOf (Desc) Is MyClasses.DTVStream.Descriptors.ConditionalAccessDescriptor Then
                                    With CType(Desc, MyClasses.DTVStream.Descriptors.ConditionalAccessDescriptor)
                                        Dim PID As UInt16 = .CA_PID
                                        Dim SystemID As UInt16 = .CASystemId

                                        ' Found by "ECM"+CA PID among the program's children, so
                                        ' each CA PID appears once per program.
                                        Dim ecmNode As TreeListNode = parent.Nodes("ECM" & PID)
                                        If ecmNode Is Nothing Then
                                            ecmNode = New TreeListNode
                                            ecmNode.Text = "ECM"
                                            ecmNode.SubItems.Add(PID)
                                            ecmNode.SubItems.Add("")
                                            ecmNode.SubItems(1).TextAlign = HorizontalAlignment.Center
                                            ecmNode.SubItems.Add("System Id: " & SystemID)
                                            ecmNode.SubItems(2).TextAlign = HorizontalAlignment.Left
                                            ecmNode.Name = "ECM" & PID
                                            ecmNode.UseItemStyleForSubItems = False
                                            parent.Nodes.Add(ecmNode)
                                        End If
                                        ' The rate is read from the stream's ECM collection by CA
                                        ' PID.
                                        Dim ecmRate As UInt32 = Stream.ECMs.GetByPID(PID).Rate
                                        Dim rateColor As Color = Color.Black
                                        If ecmRate = 0 Then
                                            rateColor = Color.Gray
                                            ecmNode.ImageIndex = 27
                                            ecmNode.SelectedImageIndex = 27
                                        Else
                                            ecmNode.ImageIndex = 26
                                            ecmNode.SelectedImageIndex = 26
                                        End If
                                        ecmNode.ForeColor = rateColor
                                        For Each sItem As ContainerListViewObject.ContainerListViewSubItem In ecmNode.SubItems
                                            sItem.ForeColor = rateColor
                                        Next
                                        ' The same rate formatting as the other rows.
                                        parent.Nodes("ECM" & PID).SubItems(1).Text = Format(ecmRate / 1000000, "0.000")
                                    End With
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next

        'CAT
CAT:
        ' Reached either after the PAT section or straight from the GoTo when PAT is missing or
        ' unfinished.
        If Not Stream.CAT Is Nothing AndAlso Stream.CAT.IsCompleted Then
            If Me.Nodes.IndexOfKey("CAT") = -1 Then
                newNode = New TreeListNode()
                newNode.Text = "CAT"
                newNode.Name = "CAT"
                newNode.ImageIndex = 1
                newNode.SelectedImageIndex = 1
                newNode.SubItems.Add("")
                newNode.SubItems.Add("")
                ' CAT sits directly after PAT when PAT is shown, otherwise first.
                If Me.Nodes.IndexOfKey("PAT") = -1 Then
                    Me.Nodes.Insert(0, newNode)
                Else
                    Me.Nodes.Insert(1, newNode)
                End If
            End If

        ElseIf Me.Nodes.IndexOfKey("CAT") <> -1 Then
            ' The CAT row and its EMMs go, and the EMM work is skipped.
            Me.Nodes.Item("CAT").Remove()
            GoTo NIT
        Else
            GoTo NIT
        End If

        ' None counts as ascending here.
        If lSortOrder = SortOrdering.PIDAscending OrElse lSortOrder = SortOrdering.None Then
            Stream.CAT.AccessTable.Sort(MyClasses.DTVStream.MPEGTables.CAT.SortOrdering.Ascending)
        Else
            Stream.CAT.AccessTable.Sort(MyClasses.DTVStream.MPEGTables.CAT.SortOrdering.Descending)
        End If
        ' In-place pass: delete EMM rows whose CA PID and system id pair is no longer in the
        ' table.
        If lOldSortOrder = lSortOrder Then
            For Each catEmm As TreeListNode In Me.Nodes("CAT").Nodes
                ' Keys hold a four-character padded PID followed by the system id. For example,
                ' PID 100 with system 2306 gives "EMM 1002306": Substring(3, 4) is " 100", which
                ' converts to 100 because leading blanks are accepted, and Substring(7) is "2306".
                Dim PID As UInt16 = System.Convert.ToUInt16(catEmm.Name.Substring(3, 4))
                Dim SystemID As UInt16 = System.Convert.ToUInt16(catEmm.Name.Substring(7))
                For Each cad As MyClasses.DTVStream.Descriptors.ConditionalAccessDescriptor In Stream.CAT.AccessTable
                    If cad.CA_PID = PID AndAlso cad.CASystemId = SystemID Then
                        GoTo NextCatNode
                    End If
                Next
                nodeRemove.Add(catEmm.Index)
NextCatNode:
            Next
            ' Highest position first, as in the other pruning steps.
            nodeRemove.Sort()
            nodeRemove.Reverse()
            For Each index As Integer In nodeRemove
                Me.Nodes("CAT").Nodes.Item(index).Remove()
            Next
            nodeRemove.Clear()

        Else
            ' After a sort change the tree was already cleared, so the CAT row is new; clearing
            ' its children keeps that true.
            Me.Nodes("CAT").Nodes.Clear()
        End If

        ' Update and insert new node
        For Each emm As MyClasses.DTVStream.MPEGTables.CAT.EMM In Stream.CAT.AccessTable
            ' The key is built the same way as at creation, so existing rows are found and only
            ' updated.
            Dim emmNode As TreeListNode = Me.Nodes("CAT").Nodes("EMM" & emm.CA_PID.ToString.PadLeft(4) & emm.CASystemId.ToString)
            If emmNode Is Nothing Then
                newNode = New TreeListNode
                newNode.Text = "EMM"
                newNode.SubItems.Add(CStr(emm.CA_PID))
                newNode.SubItems.Add("")
                newNode.SubItems(1).TextAlign = HorizontalAlignment.Center
                newNode.SubItems.Add("System Id: " & CStr(emm.CASystemId))
                newNode.SubItems(2).TextAlign = HorizontalAlignment.Left
                ' PadLeft(4) keeps the PID part exactly four characters for PIDs up to 9999, which
                ' the parsing above relies on.
                newNode.Name = "EMM" & emm.CA_PID.ToString.PadLeft(4) & CStr(emm.CASystemId)
                newNode.ImageIndex = 24
                newNode.SelectedImageIndex = 24
                newNode.UseItemStyleForSubItems = False
                Me.Nodes("CAT").Nodes.Add(newNode)
                ' Open CAT after the update so the new EMM shows.
                If ExpandNodesRoot.IndexOf("CAT") = -1 Then
                    ExpandNodesRoot.Add("CAT")
                End If
                emmNode = newNode
            End If
            ' Update rate
            Dim rate As UInt32 = emm.Rate
            Dim rateColor As Color = Color.Black
            ' Zero rate means gray and image 25; otherwise image 24.
            If rate = 0 Then
                rateColor = Color.Gray
                emmNode.ImageIndex = 25
                emmNode.SelectedImageIndex = 25
            Else
                emmNode.ImageIndex = 24
                emmNode.SelectedImageIndex = 24
            End If
            emmNode.ForeColor = rateColor
            For Each sItem As ContainerListViewObject.ContainerListViewSubItem In emmNode.SubItems
                sItem.ForeColor = rateColor
            Next
            ' The same 0.000 Mb/s formatting as the other rate cells.
            emmNode.SubItems(1).Text = Format(rate / 1000000, "0.000")
        Next

        'NIT
NIT:
        ' The tables below are shown once the PAT is complete; a capture may hold no PAT yet.
        Dim patCompleted As Boolean = Stream.PAT IsNot Nothing AndAlso Stream.PAT.IsCompleted

        ' DVB draws NIT, SDT and EIT; ATSC draws TVCT, CVCT, MGT and STT. Any other standard value
        ' adds neither family.
        Select Case Stream.Standard
            Case MyClasses.DTVStream.DTVStandard.DVB
                ' The NIT needs a complete PAT, because services are matched against the PAT's
                ' transport stream id and its program rows.
                If Not Stream.NIT Is Nothing AndAlso Stream.NIT.IsCompleted AndAlso patCompleted Then
                    If Me.Nodes.IndexOfKey("NIT") = -1 Then
                        newNode = New TreeListNode()
                        newNode.Text = "NIT"
                        newNode.Name = "NIT"
                        newNode.ImageIndex = 1
                        newNode.SelectedImageIndex = 1
                        newNode.SubItems.Add("")
                        newNode.SubItems.Add("")
                        newNode.SubItems.Add("")
                        If lShowSiTablesDetails Then
                            newNode.SubItems(2).Text = "Network Id: " & Stream.NIT.NetworkId.ToString
                        End If
                        ' Position is after whichever of PAT and CAT are present. For example,
                        ' with both present NIT goes at 2.
                        Dim index As Integer
                        If Me.Nodes.IndexOfKey("PAT") <> -1 Then index += 1
                        If Me.Nodes.IndexOfKey("CAT") <> -1 Then index += 1
                        Me.Nodes.Insert(index, newNode)
                    End If
                    ' Only the transport stream entry whose id equals the PAT's is used. Its
                    ' service list descriptors switch the matching program rows to the radio
                    ' images.
                    If Stream.NIT.TransportStreams.Count > 0 Then
                        For Each ts As MyClasses.DTVStream.DVBTables.NIT.TransportStream In Stream.NIT.TransportStreams
                            If ts.TransportStreamId = Stream.PAT.TransportStreamId Then
                                For Each d As MyClasses.DTVStream.Descriptors.Descriptor In ts.Descriptors
                                    If TypeOf (d) Is MyClasses.DTVStream.Descriptors.ServiceListDescriptor Then
                                        Dim serviceList As MyClasses.DTVStream.Descriptors.ServiceListDescriptor = CType(d, MyClasses.DTVStream.Descriptors.ServiceListDescriptor)
                                        For Each s As MyClasses.DTVStream.Descriptors.ServiceListDescriptor.Service In serviceList.Services
                                            For Each programNode As TreeListNode In Me.Nodes("PAT").Nodes
                                                ' The program number is read from the row key, for
                                                ' example "PMT12" gives 12.
                                                Dim programNumber As UInt16 = CUShort(programNode.Name.Substring(3))
                                                If s.ServiceId = programNumber Then
                                                    Select Case s.ServiceType
                                                        Case &H1
                                                            'TV
                                                        Case MyClasses.DTVStream.DVBServiceType.Digital_Radio_Sound_Service
                                                            ' Radio
                                                            If programNode.ImageIndex = 2 Then
                                                                ' Image 2 becomes 34 and image 3 becomes 35, keeping
                                                                ' the difference between a program with a PMT and
                                                                ' one without.
                                                                programNode.ImageIndex = 34
                                                                programNode.SelectedImageIndex = 34
                                                            ElseIf programNode.ImageIndex = 3 Then
                                                                programNode.ImageIndex = 35
                                                                programNode.SelectedImageIndex = 35
                                                            End If
                                                        Case Else
                                                    End Select
                                                    ' A program row is matched at most once per service.
                                                    Exit For
                                                End If
                                            Next
                                        Next
                                    End If

                                Next
                                ' Only the first matching transport stream entry is used.
                                Exit For
                            End If
                        Next
                    End If

                ElseIf Stream.NIT Is Nothing OrElse Not Stream.NIT.IsCompleted Then
                    ' Reached only when the NIT is missing or unfinished.
                    If Me.Nodes.IndexOfKey("NIT") <> -1 Then Me.Nodes("NIT").Remove()
                End If

                'SDT
                If Not Stream.SDT Is Nothing AndAlso Stream.SDT.IsCompleted AndAlso Stream.SDT.Services.Count > 0 AndAlso Not Me.Nodes("PAT") Is Nothing Then
                    ' SDT goes after whichever of PAT, CAT and NIT are present. Its condition
                    ' needs a PAT row to exist, not patCompleted.
                    If Me.Nodes.IndexOfKey("SDT") = -1 Then
                        newNode = New TreeListNode()
                        newNode.Text = "SDT"
                        newNode.Name = "SDT"
                        newNode.ImageIndex = 1
                        newNode.SelectedImageIndex = 1
                        newNode.SubItems.Add("")
                        newNode.SubItems.Add("")
                        Dim index As Integer
                        If Me.Nodes.IndexOfKey("PAT") <> -1 Then index += 1
                        If Me.Nodes.IndexOfKey("CAT") <> -1 Then index += 1
                        If Me.Nodes.IndexOfKey("NIT") <> -1 Then index += 1
                        Me.Nodes.Insert(index, newNode)
                    End If
                    ' For each service, the first ServiceDescriptor that lands on an existing
                    ' program row names that row and sets its provider text.
                    For Each s As MyClasses.DTVStream.DVBTables.SDT.ServiceDescriptionCls In Stream.SDT.Services
                        For Each d As MyClasses.DTVStream.Descriptors.Descriptor In s.Descriptors
                            If TypeOf (d) Is MyClasses.DTVStream.Descriptors.ServiceDescriptor Then
                                With CType(d, MyClasses.DTVStream.Descriptors.ServiceDescriptor)

                                    Dim programNumber As UInt16
                                    Dim pmtIndex As Integer
                                    Dim programNode As TreeListNode
                                    ' find pmt index of the component
                                    pmtIndex = Stream.PMTs.GetFirstIndexByProgramN(s.ServiceId)
                                    ' if -1, the service does not contains in our input; a program the PAT does not list has no row
                                    If pmtIndex <> -1 AndAlso Me.Nodes("PAT").Nodes("PMT" & s.ServiceId) IsNot Nothing Then
                                        ' Equals s.ServiceId, because the PMT was found by that
                                        ' number.
                                        programNumber = Stream.PMTs.Item(pmtIndex).ProgramNumber
                                        ' The row found here is the same one the key check above
                                        ' required.
                                        programNode = Me.Nodes("PAT").Nodes("PMT" & programNumber.ToString)
                                        Select Case .ServiceType
                                            Case &H1
                                                ' nothing to be done
                                            Case MyClasses.DTVStream.DVBServiceType.Digital_Radio_Sound_Service
                                                ' Radio
                                                If programNode.ImageIndex = 2 Then
                                                    ' The same mapping as in the NIT branch: image 2
                                                    ' becomes 34 and 3 becomes 35.
                                                    programNode.ImageIndex = 34
                                                    programNode.SelectedImageIndex = 34
                                                ElseIf programNode.ImageIndex = 3 Then
                                                    programNode.ImageIndex = 35
                                                    programNode.SelectedImageIndex = 35
                                                End If
                                            Case Else
                                        End Select

                                        ' The service name follows ": ". Example: "Prog. 5"
                                        ' becomes "Prog. 5: News". If the name later changes to
                                        ' "Sport", the colon at index 7 is found, Substring(9)
                                        ' gives "News", Remove(7) restores "Prog. 5" and ": Sport"
                                        ' is appended.
                                        Dim colonIndex As Integer = programNode.Text.IndexOf(":")
                                        If colonIndex = -1 Then
                                            If .ServiceName.Length > 0 Then
                                                programNode.Text &= ": " & .ServiceName
                                            End If
                                        Else
                                            Dim oldServiceName As String = programNode.Text.Substring(colonIndex + 2)
                                            If Not .ServiceName = oldServiceName Then
                                                programNode.Text = programNode.Text.Remove(colonIndex)
                                                programNode.Text &= ": " & .ServiceName
                                            End If
                                        End If
                                        ' The details column of the program row is replaced by
                                        ' "Provider: ..." or emptied when there is no provider
                                        ' name.
                                        Dim SubItem As ContainerListViewObject.ContainerListViewSubItem = programNode.SubItems(2)
                                        If .ServiceProviderName.Length > 0 Then
                                            SubItem.Text = "Provider: " & .ServiceProviderName
                                        Else
                                            SubItem.Text = ""
                                        End If
                                        ' Ends the descriptor loop for this service once a program
                                        ' row has been updated.
                                        Exit For
                                    End If
                                End With
                            End If
                        Next
                    Next

                ElseIf Stream.SDT Is Nothing OrElse Not Stream.SDT.IsCompleted Then
                    ' Dropping the SDT row also cuts each program's details text at its first
                    ' colon. The name suffix in the row text is left as it is.
                    If Me.Nodes.IndexOfKey("SDT") <> -1 Then
                        Me.Nodes("SDT").Remove()
                        If Me.Nodes.IndexOfKey("PAT") <> -1 Then
                            For Each patNode As TreeListNode In Me.Nodes("PAT").Nodes
                                Dim index As Integer = patNode.SubItems(2).Text.IndexOf(":")
                                If index <> -1 Then patNode.SubItems(2).Text = patNode.SubItems(2).Text.Remove(index)
                            Next
                        End If
                    End If
                End If
                'EIT

                If Not Me.Nodes("PAT") Is Nothing AndAlso Stream.EITPresent Then
                    ' An EIT row with no children is appended at the end of the root whenever the
                    ' stream reports an EIT and a PAT row exists.
                    If Me.Nodes.IndexOfKey("EIT") = -1 Then
                        newNode = New TreeListNode()
                        newNode.Text = "EIT"
                        newNode.Name = "EIT"
                        newNode.ImageIndex = 1
                        newNode.SelectedImageIndex = 1
                        Me.Nodes.Add(newNode)
                    End If
                ElseIf Me.Nodes.IndexOfKey("EIT") <> -1 Then
                    ' Removed when the EIT flag is gone or there is no PAT row.
                    Me.Nodes("EIT").Remove()
                End If

            Case MyClasses.DTVStream.DTVStandard.ATSC
                ' ******* TVCT **************
                If Not Stream.TVCT Is Nothing AndAlso Stream.TVCT.IsCompleted AndAlso patCompleted Then

                    ' TVCT goes after whichever of PAT and CAT are present.
                    If Me.Nodes.IndexOfKey("TVCT") = -1 Then
                        newNode = New TreeListNode()
                        newNode.Text = "TVCT"
                        newNode.Name = "TVCT"
                        newNode.ImageIndex = 1
                        newNode.SelectedImageIndex = 1
                        newNode.SubItems.Add("")
                        newNode.SubItems.Add("")
                        newNode.SubItems.Add("")
                        Dim index As Integer
                        If Me.Nodes.IndexOfKey("PAT") <> -1 Then index += 1
                        If Me.Nodes.IndexOfKey("CAT") <> -1 Then index += 1
                        Me.Nodes.Insert(index, newNode)
                    End If
                    If Stream.TVCT.Channels.Count > 0 Then
                        For Each channel As MyClasses.DTVStream.ATSCTables.TVCT.TVCTChannel In Stream.TVCT.Channels
                            ' Channels are matched to program rows by transport stream id and
                            ' program number. The service type sets the details text, and the
                            ' short name is added to the row text the same way the SDT adds
                            ' service names.
                            If channel.ChannelTSID = Stream.PAT.TransportStreamId Then
                                For Each programNode As TreeListNode In Me.Nodes("PAT").Nodes
                                    Dim programNumber As UInt16 = CUShort(programNode.Name.Substring(3))
                                    If channel.ProgramNumber = programNumber Then

                                        ' Service types not listed here leave the details text
                                        ' unchanged.
                                        Select Case channel.ServiceType
                                            Case MyClasses.DTVStream.ATSCCodes.ServiceType.TV_ANALOG_picture_and_EAS_and_CC_and_can_contain_TS_and_I_or_SI_and_AC_3
                                                programNode.SubItems(2).Text = ("Analog TV")

                                            Case MyClasses.DTVStream.ATSCCodes.ServiceType.TV_DIGITAL_picture_and_EAS_and_CC_and_can_contain_TS_and_I_or_SI_and_AC_3
                                                programNode.SubItems(2).Text = ("Digital TV")
                                            Case MyClasses.DTVStream.ATSCCodes.ServiceType.Audio_Service
                                                programNode.SubItems(2).Text = ("Audio Service")
                                                ' An audio service uses the same image mapping as
                                                ' DVB radio: 2 becomes 34 and 3 becomes 35.
                                                If programNode.ImageIndex = 2 Then
                                                    programNode.ImageIndex = 34
                                                    programNode.SelectedImageIndex = 34
                                                ElseIf programNode.ImageIndex = 3 Then
                                                    programNode.ImageIndex = 35
                                                    programNode.SelectedImageIndex = 35
                                                End If
                                            Case MyClasses.DTVStream.ATSCCodes.ServiceType.Data_Only_Service
                                                programNode.SubItems(2).Text = ("Data Only Service")
                                            Case MyClasses.DTVStream.ATSCCodes.ServiceType.Software_Download_Service
                                                programNode.SubItems(2).Text = ("Software Download Service")
                                        End Select
                                        ' Same ": name" handling as in the SDT branch, using the
                                        ' channel's ShortName.
                                        Dim colonIndex As Integer = programNode.Text.IndexOf(":")
                                        If colonIndex = -1 Then
                                            If channel.ShortName.Length > 0 Then
                                                programNode.Text &= ": " & channel.ShortName
                                            End If
                                        Else
                                            Dim oldServiceName As String = programNode.Text.Substring(colonIndex + 2)
                                            If Not channel.ShortName = oldServiceName Then
                                                programNode.Text = programNode.Text.Remove(colonIndex)
                                                programNode.Text &= ": " & channel.ShortName
                                            End If
                                        End If
                                        ' One program row per channel.
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    End If

                Else
                    ' This Else also runs when the TVCT is complete but the PAT is not. When a
                    ' TVCT row was just removed, the jump to MGT skips the CVCT for this pass;
                    ' otherwise the CVCT is handled below.
                    If Stream.TVCT Is Nothing OrElse Not Stream.TVCT.IsCompleted Then
                        If Me.Nodes.IndexOfKey("TVCT") <> -1 Then
                            Me.Nodes("TVCT").Remove()
                            GoTo MGT
                        End If
                    End If

                    ' ******* CVCT **************

                    If Not Stream.CVCT Is Nothing AndAlso Stream.CVCT.IsCompleted AndAlso patCompleted Then

                        ' CVCT uses the same position rule as TVCT: after whichever of PAT and CAT
                        ' are present.
                        If Me.Nodes.IndexOfKey("CVCT") = -1 Then
                            newNode = New TreeListNode()
                            newNode.Text = "CVCT"
                            newNode.Name = "CVCT"
                            newNode.ImageIndex = 1
                            newNode.SelectedImageIndex = 1
                            newNode.SubItems.Add("")
                            newNode.SubItems.Add("")
                            newNode.SubItems.Add("")
                            Dim index As Integer = 0
                            If Me.Nodes.IndexOfKey("PAT") <> -1 Then index += 1
                            If Me.Nodes.IndexOfKey("CAT") <> -1 Then index += 1
                            Me.Nodes.Insert(index, newNode)
                        End If
                        If Stream.CVCT.Channels.Count > 0 Then
                            For Each channel As MyClasses.DTVStream.ATSCTables.TVCT.TVCTChannel In Stream.CVCT.Channels
                                ' Same channel-to-program matching as the TVCT, reading the CVCT's
                                ' channel list.
                                If channel.ChannelTSID = Stream.PAT.TransportStreamId Then
                                    For Each programNode As TreeListNode In Me.Nodes("PAT").Nodes
                                        Dim programNumber As UInt16 = CUShort(programNode.Name.Substring(3))
                                        If channel.ProgramNumber = programNumber Then

                                            Select Case channel.ServiceType
                                                Case MyClasses.DTVStream.ATSCCodes.ServiceType.TV_ANALOG_picture_and_EAS_and_CC_and_can_contain_TS_and_I_or_SI_and_AC_3
                                                    programNode.SubItems(2).Text = ("Analog TV")

                                                Case MyClasses.DTVStream.ATSCCodes.ServiceType.TV_DIGITAL_picture_and_EAS_and_CC_and_can_contain_TS_and_I_or_SI_and_AC_3
                                                    programNode.SubItems(2).Text = ("Digital TV")
                                                Case MyClasses.DTVStream.ATSCCodes.ServiceType.Audio_Service
                                                    programNode.SubItems(2).Text = ("Audio Service")
                                                    If programNode.ImageIndex = 2 Then
                                                        programNode.ImageIndex = 34
                                                        programNode.SelectedImageIndex = 34
                                                    ElseIf programNode.ImageIndex = 3 Then
                                                        programNode.ImageIndex = 35
                                                        programNode.SelectedImageIndex = 35
                                                    End If
                                                Case MyClasses.DTVStream.ATSCCodes.ServiceType.Data_Only_Service
                                                    programNode.SubItems(2).Text = ("Data Only Service")
                                                Case MyClasses.DTVStream.ATSCCodes.ServiceType.Software_Download_Service
                                                    programNode.SubItems(2).Text = ("Software Download Service")
                                            End Select
                                            ' Same name suffix handling as for the TVCT and SDT.
                                            Dim colonIndex As Integer = programNode.Text.IndexOf(":")
                                            If colonIndex = -1 Then
                                                If channel.ShortName.Length > 0 Then
                                                    programNode.Text &= ": " & channel.ShortName
                                                End If
                                            Else
                                                Dim oldServiceName As String = programNode.Text.Substring(colonIndex + 2)
                                                If Not channel.ShortName = oldServiceName Then
                                                    programNode.Text = programNode.Text.Remove(colonIndex)
                                                    programNode.Text &= ": " & channel.ShortName
                                                End If
                                            End If
                                            Exit For
                                        End If
                                    Next
                                End If
                            Next
                        End If

                    ElseIf Stream.CVCT Is Nothing OrElse Not Stream.CVCT.IsCompleted Then
                        ' Dropped when the CVCT is missing or unfinished.
                        If Me.Nodes.IndexOfKey("CVCT") <> -1 Then Me.Nodes("CVCT").Remove()
                    End If
                End If
MGT:
                ' The MGT also waits for a complete PAT.
                If Not Stream.MGT Is Nothing AndAlso Stream.MGT.IsCompleted AndAlso patCompleted Then
                    Dim MGTNode As TreeListNode
                    If Me.Nodes.IndexOfKey("MGT") = -1 Then
                        MGTNode = New TreeListNode()
                        MGTNode.Text = "MGT"
                        MGTNode.Name = "MGT"
                        MGTNode.ImageIndex = 1
                        MGTNode.SelectedImageIndex = 1
                        With MGTNode
                            .SubItems.Add("")
                            .SubItems.Add("")
                            .SubItems.Add("")
                        End With
                        Dim index As Integer = 0
                        If Me.Nodes.IndexOfKey("PAT") <> -1 Then index += 1
                        If Me.Nodes.IndexOfKey("CAT") <> -1 Then index += 1
                        Me.Nodes.Insert(index, MGTNode)
                    Else
                        ' The row already exists, so children whose PID (SubItems(0)) the MGT no
                        ' longer lists are removed, highest position first.
                        MGTNode = Me.Nodes("MGT")
                        ' Delete
                        For Each tableNode As TreeListNode In MGTNode.Nodes
                            Dim pid As UInt16 = CUShort(tableNode.SubItems(0).Text)
                            If Stream.MGT.MGTTables.GetByPID(pid).Count = 0 Then
                                nodeRemove.Add(tableNode.Index)
                            End If
                        Next
                        nodeRemove.Sort()
                        nodeRemove.Reverse()
                        For Each index As Integer In nodeRemove
                            MGTNode.Nodes.Item(index).Remove()
                        Next
                        nodeRemove.Clear()

                    End If
                    ' Table types 4 and 5 get no row. Of the ranges tested, only 0x100 to 0x17F
                    ' creates a child; the other ranges leave MGTChildNode as Nothing, so nothing
                    ' is drawn for them.
                    If Stream.MGT.MGTTables.Count > 0 Then
                        For Each listedTable As MyClasses.DTVStream.ATSCTables.MGT.MGTTable In Stream.MGT.MGTTables
                            ' set MGT subnodes (Type item)
                            Dim MGTChildNode As TreeListNode = Nothing
                            If listedTable.TableType <> &H4 AndAlso listedTable.TableType <> &H5 Then
                                ' decode Table type
                                If listedTable.TableType >= &H100 AndAlso listedTable.TableType <= &H17F Then
                                    ' EIT slots, numbered from 0: table type 0x100 is "EIT-0", key "EIT0".
                                    MGTChildNode = MGTNode.Nodes("EIT" & (listedTable.TableType - &H100))
                                    ' An existing slot row is found by key. A new row is only
                                    ' built here and is added to MGTNode below.
                                    If MGTChildNode Is Nothing Then MGTChildNode = New TreeListNode With {.Text = "EIT-" & (listedTable.TableType - &H100), .Name = "EIT" & (listedTable.TableType - &H100)}
                                ElseIf listedTable.TableType >= &H200 AndAlso listedTable.TableType <= &H27F Then

                                ElseIf listedTable.TableType >= &H301 AndAlso listedTable.TableType <= &H3FF Then

                                ElseIf listedTable.TableType >= &H301 Then

                                End If
                            End If

                            If Not MGTChildNode Is Nothing Then

                                ' Set-up and placement happen once, for rows not yet under MGT.
                                ' Later passes only refresh colour and rate.
                                If MGTNode.Nodes.IndexOfKey(MGTChildNode.Name) = -1 Then
                                    MGTChildNode.ImageIndex = 1
                                    MGTChildNode.SelectedImageIndex = 1
                                    With MGTChildNode
                                        .SubItems.Add("") 'PID
                                        .SubItems(0).TextAlign = HorizontalAlignment.Center
                                        .SubItems(0).Text = CStr(listedTable.TableTypePID)
                                        .SubItems.Add("") 'rate
                                        .SubItems(1).TextAlign = HorizontalAlignment.Center
                                        .SubItems.Add("") 'details
                                    End With
                                    ' The same ordered insertion as for stream rows, but comparing
                                    ' the PID text in SubItems(0). None uses ascending.
                                    Select Case lSortOrder
                                        Case SortOrdering.PIDDescending

                                            For Each sibling As TreeListNode In MGTNode.Nodes
                                                Dim pid2 As UInt16 = CUShort(sibling.SubItems(0).Text)
                                                If listedTable.TableTypePID > pid2 Then
                                                    MGTNode.Nodes.Insert(sibling.Index, MGTChildNode)
                                                    GoTo LoopNewMGT
                                                End If
                                            Next
                                            MGTNode.Nodes.Add(MGTChildNode)
                                        Case Else
                                            For Each sibling As TreeListNode In MGTNode.Nodes
                                                Dim pid2 As UInt16 = CUShort(sibling.SubItems(0).Text)
                                                If listedTable.TableTypePID < pid2 Then
                                                    MGTNode.Nodes.Insert(sibling.Index, MGTChildNode)
                                                    GoTo LoopNewMGT
                                                End If
                                            Next
                                            MGTNode.Nodes.Add(MGTChildNode)
                                    End Select
' Open MGT after the update so the new table row shows.
LoopNewMGT:                             If Not ExpandNodesRoot.Contains("MGT") Then
                                        ExpandNodesRoot.Add("MGT")
                                    End If
                                End If


                                ' Update
                                Dim foreColor As Color = Color.Black
                                ' A table with zero rate is gray.
                                If listedTable.Rate = 0 Then
                                    foreColor = Color.Gray
                                End If
                                MGTChildNode.ForeColor = foreColor
                                For Each sb As ContainerListViewObject.ContainerListViewSubItem In MGTChildNode.SubItems
                                    sb.ForeColor = foreColor
                                Next
                                ' The same 0.000 Mb/s formatting as the other rates.
                                MGTChildNode.SubItems(1).Text = Format(listedTable.Rate / 1000000, "0.000")
                            End If
                        Next
                    End If
                ElseIf Stream.MGT Is Nothing OrElse Not Stream.MGT.IsCompleted Then
                    If Me.Nodes.IndexOfKey("MGT") <> -1 Then Me.Nodes("MGT").Remove()
                End If
                'STT
                ' Decodificato ma non ancora utilizzato
                If Stream.STTPresent AndAlso patCompleted Then
                    ' An STT row with no children is appended at the end of the root once the
                    ' stream reports an STT and the PAT is complete.
                    If Me.Nodes.IndexOfKey("STT") = -1 Then
                        newNode = New TreeListNode
                        newNode.Text = "STT"
                        newNode.Name = "STT"
                        newNode.ImageIndex = 1
                        newNode.SelectedImageIndex = 1
                        Me.Nodes.Add(newNode)
                    End If
                ElseIf Not Stream.STTPresent AndAlso Me.Nodes.IndexOfKey("STT") <> -1 Then
                    ' Removed only when the STT flag clears.
                    Me.Nodes("STT").Remove()
                End If
        End Select

        ' Ghosts
        If Stream.Ghosts.Count > 0 Then
            ' sort
            If lSortOrder = SortOrdering.PIDDescending Then
                ' Sorting only affects which new ghost rows are appended first; existing ghost
                ' rows are not moved.
                Stream.Ghosts.Sort(MyClasses.DTVStream.Collections.GhostCollection.SortingType.Descending)
            Else
                Stream.Ghosts.Sort(MyClasses.DTVStream.Collections.GhostCollection.SortingType.Ascending)
            End If
            ' Each ghost is matched by "GHT" plus a four-digit PID. For example, PID 33 gives
            ' "GHT0033". New rows go at the end of the root, and their rate text is set only when
            ' the row is created.
            For Each element As MyClasses.DTVStream.Ghost In Stream.Ghosts
                Dim ghostNode As TreeListNode = Nothing
                For Each g As TreeListNode In Me.Nodes
                    If g.Name = "GHT" & Format(element.PID, "0000") Then
                        ghostNode = g
                        Exit For
                    End If
                Next
                If ghostNode Is Nothing Then
                    ghostNode = New TreeListNode
                    ghostNode.Text = "Unreferenced"
                    ghostNode.Name = "GHT" & Format(element.PID, "0000")
                    ghostNode.ImageIndex = 40
                    ghostNode.SelectedImageIndex = 40
                    ghostNode.SubItems.Add(CStr(element.PID))
                    ghostNode.SubItems(0).TextAlign = HorizontalAlignment.Center
                    ghostNode.SubItems.Add(Format(element.Rate / 1000000, "0.000"))
                    ghostNode.SubItems(1).TextAlign = HorizontalAlignment.Center
                    ghostNode.UseItemStyleForSubItems = False
                    Me.Nodes.Add(ghostNode)
                End If
            Next
        Else
            ' With no ghosts at all, every GHT row is removed. The walk goes backward so RemoveAt
            ' does not shift rows not yet visited.
            For i As Integer = Me.Nodes.Count - 1 To 0 Step -1
                If Me.Nodes.Item(i).Name.StartsWith("GHT") Then Me.Nodes.RemoveAt(i)
            Next
        End If
        ' Expansion and column sizing run after EndUpdate, against the finished tree.
        Me.EndUpdate()
        For Each g As String In ExpandNodesRoot
            ' Each name here was added this pass, when its root row had a new child.
            Me.Nodes(g).Expand()
        Next
        ' With an unchanged order, ExpandNodesSec holds the indices of programs that gained
        ' children this pass. After a rebuild, programs are reopened by the names saved before
        ' clearing, those the PAT still lists.
        If lOldSortOrder = lSortOrder Then
            For Each i As Integer In ExpandNodesSec
                Me.Nodes("PAT").Nodes(i).Expand()
            Next
        Else
            For Each str As String In LastExpandedNodesSec
                If Me.Nodes.IndexOfKey("PAT") <> -1 AndAlso Me.Nodes("PAT").Nodes(str) IsNot Nothing Then Me.Nodes("PAT").Nodes(str).Expand()
            Next
        End If
        ' Mantengo la larghezza di autodimensionamento della prima colonna per dare spazio 
        ' agli elementi delle Program Association agli utenti
        If NewGroup Then
            ' Column 0 is auto-sized only when a program row was added, so the new "Prog. n" text
            ' fits.
            Me.PerformeAutoSizeOfColumn(0)
        End If
        ' With PAT open, the details column is auto-sized and then stretched to fill the remaining
        ' width. Example: width 448, column 0 at 202, PID at 38 and the rate column hidden
        ' (counted as 0) gives 448-202-38-0-4 = 204.
        If Me.Nodes.IndexOfKey("PAT") <> -1 AndAlso Me.Nodes("PAT").IsExpanded Then
            ' Modifica alla larghezza della colonna dello Stream Container
            ' + 2 lane sopra il bordo + 2 lane sotto.
            Me.PerformeAutoSizeOfColumn(3)
            Dim rateWidth As Integer
            If Not Me.Columns(2).Hidden Then
                rateWidth = Me.Columns(2).Width
            End If
            If Me.Columns(3).Bounds.Right < Me.Width - 4 Then
                Me.Columns(3).Width = Me.Width - Me.Columns(0).Width - Me.Columns(1).Width - rateWidth - 4
            End If
        End If
        ' Restores the cursor set at the start of a rebuild.
        Me.Cursor = Cursors.Default

        ' The next call compares against this value, so it runs in place unless Sorting changes
        ' again.
        lOldSortOrder = lSortOrder
        lShowing = False

    End Sub

    ''' <summary>
    ''' The reordering comes from Sorting differing from the last drawn order. With the order
    ''' unchanged this is a plain refresh.
    ''' </summary>
    Public Shadows Sub Sort()
        ' Also posts itself to the UI thread when called from another thread.
        ShowStream()
    End Sub

#End Region

#Region "Eventi"

    ''' <summary>
    ''' Scales column 0 by the change in usable width, then keeps it at least as wide as its
    ''' content.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)
        ' OldWidth is 0 until the constructor finishes, which skips the resize raised by the
        ' constructor's own Width assignment.
        If bResizeEnable AndAlso OldWidth <> 0 AndAlso Me.Width <> 0 Then
            Dim widthRatio As Double
            ' The usable width leaves out the fixed PID column and the border. Example, Fixed3D
            ' going from 448 to 548: (548-38-4)/(448-38-4) = 506/406 ≈ 1.246, so a 202-pixel
            ' column 0 becomes 252. Any other border style leaves the ratio at 0.
            If MyBase.BorderStyle = Enums.BorderStyle_PA.Fixed3D Then
                widthRatio = (Me.Width - ContainerColumnHeader2.Width - 4) / (OldWidth - ContainerColumnHeader2.Width - 4)
            ElseIf MyBase.BorderStyle = Enums.BorderStyle_PA.FixedSingle Then
                widthRatio = (Me.Width - ContainerColumnHeader2.Width - 2) / (OldWidth - ContainerColumnHeader2.Width - 2)
            End If
            Dim newWidth As Integer = CInt(Me.Columns(0).Width * widthRatio)

            ' With rows present, column 0 never shrinks below the width its content needs.
            If Nodes.Count Then
                Dim autoWidth As Integer = GetAutoColumnWidth(0)
                If autoWidth > newWidth Then newWidth = autoWidth
            End If
            Me.Columns(0).Width = newWidth
            ' Becomes the baseline for the next resize.
            OldWidth = Me.Width
            UserWidth = Me.Width
        End If
    End Sub

    ''' <summary>
    ''' Raised whenever the wrapped stream raises AfterSet, with the view as sender.
    ''' </summary>
    Public Event InputChanged As InputChangedEventHandler

    Private Sub InputStream_AfterSet() Handles Stream.AfterSet
        ' Forwards the stream's event, replacing the source with this view.
        RaiseEvent InputChanged(Me)
    End Sub

    ''' <summary>
    ''' Raised whenever the wrapped stream raises RateChanged.
    ''' </summary>
    Public Event RateChanged As RateChangedEventHandler

    Private Sub InputStream_RateChanged() Handles Stream.RateChanged
        ' Forwards the stream's rate change, with the view as sender.
        RaiseEvent RateChanged(Me)
    End Sub

    ''' <summary>
    ''' A left-button drag of a program row, a private-data PES row or a ghost row starts drag and
    ''' drop with a DragData holding the stream and the matching element. Other rows start no drag.
    ''' </summary>
    Private Sub StreamView_ItemDrag(ByVal sender As Object, ByVal e As EventArgClasses.TreeListViewItemDragEventArgs) Handles Me.ItemDrag
        If e.Button = MouseButtons.Left Then
            ' Program rows are recognised by their "PMT" key prefix. The PMT is found by the
            ' number after it.
            If e.Item(0).Name.Substring(0, 3) = "PMT" Then

                ' Area Drag and Drop - modifica aggiunta dalla v2.6
                Dim Data As New DragData

                For Each pmt As MyClasses.DTVStream.MPEGTables.PMT In Stream.PMTs
                    If pmt.ProgramNumber = CDbl(e.Item(0).Name.Substring(3)) Then
                        Data.Element = pmt
                        Exit For
                    End If
                Next
                Data.Input = Stream
                ' Passes along whether the program row was open at drag time.
                Data.PmtOptions.IsExpanded = e.Item(0).IsExpanded
                DoDragDrop(Data, DragDropEffects.Move Or DragDropEffects.Copy)

            ElseIf e.Item(0).ImageIndex = 20 OrElse _
                   e.Item(0).ImageIndex = 21 Then
                ' Gestione modifiche binarie
                Dim Data As New DragData
                ' Images 20 and 21 are the private-data PES rows without the PCR: base 20, plus 1
                ' at zero rate. PCR-carrying rows (22, 23) do not match here. The element is found
                ' through the parent program's number and the row's PID text.
                For Each pmt As MyClasses.DTVStream.MPEGTables.PMT In Stream.PMTs
                    If pmt.ProgramNumber = CDbl(e.Item(0).ParentNode.Name.Substring(3)) Then
                        ' cerco il program element

                        For Each elm As MyClasses.DTVStream.MPEGTables.PMT.ProgramDefinition In pmt.ProgramDefinitions
                            If elm.ElementaryPID = CDbl(e.Item(0).SubItems(0).Text) Then
                                Data.Element = elm
                                ' Leaves both loops once the element is found. If none matches,
                                ' Data.Element stays unset.
                                GoTo ElementFound
                            End If
                        Next
                    End If
                Next
ElementFound:
                Data.Input = Stream
                DoDragDrop(Data, DragDropEffects.Move Or DragDropEffects.Copy)

            ElseIf e.Item(0).Name.Contains("GHT") Then
                Dim Data As New DragData
                ' The ghost is found by rebuilding its "GHT" plus four-digit PID key.
                For Each g As MyClasses.DTVStream.Ghost In Stream.Ghosts
                    If e.Item(0).Name = "GHT" & Format(g.PID, "0000") Then
                        Data.Element = g
                        Exit For
                    End If
                Next
                Data.Input = Stream
                DoDragDrop(Data, DragDropEffects.Move Or DragDropEffects.Copy)
            End If
        End If
    End Sub


#End Region

End Class
