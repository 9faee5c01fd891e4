' Displays an OutputStream in a tree-list control and lets the user edit or remove its programs.
' The tables involved are the PAT, PMTs and CAT, plus either the DVB SDT/NIT or the ATSC
' TVCT/CVCT. The view holds one OutputStream. Its Standard picks which removal branch runs, and
' StandardBasedInitialization is called again whenever Standard changes. Each BeginEdit method
' opens the editor on a sub-item whose index comes from the shared index fields. RemovePMT strips
' every reference to a PMT from those tables, raises PMTRemoved with the PIDs left unused, then
' calls Refresh, which runs ShowStream and then BuildPackets.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Drawing
Imports MyClasses.DTVStream.ATSCTables
Imports MyClasses.DTVStream.DVBTables
Imports MyClasses.DTVStream.Descriptors
Imports MyClasses.DTVStream.MPEGTables
Imports MyClasses.DTVStream
Imports MyControls.TreeListView

<ToolboxBitmap("C:\Garbebex\MODULI\MyControls\StreamView\StreamView\Icon.bmp")> _
Partial Public Class OutputStreamView
    Inherits StreamView

    Friend WithEvents TreeColumn As MyControls.TreeListView.ContainerColumnHeader
    Friend WithEvents PidColumn As MyControls.TreeListView.ContainerColumnHeader
    Friend WithEvents ProgColumn As MyControls.TreeListView.ContainerColumnHeader
    Friend WithEvents FromColumn As MyControls.TreeListView.ContainerColumnHeader
    Friend WithEvents DetailsColumn As MyControls.TreeListView.ContainerColumnHeader
    Friend WithEvents LcnColumn As MyControls.TreeListView.ContainerColumnHeader
    Friend WithEvents SourceIdColumn As MyControls.TreeListView.ContainerColumnHeader
    Friend WithEvents MajorChannelColumn As MyControls.TreeListView.ContainerColumnHeader
    Friend WithEvents MinorChannelColumn As MyControls.TreeListView.ContainerColumnHeader

    ''' <summary>
    ''' These indexes are Shared, so every instance of the view reads and writes the same values.
    ''' Column indexes address Columns, as in ShowDetailsColumn, while the matching sub-item indexes
    ''' address node SubItems, as in the BeginEdit methods.
    ''' </summary>
    Public Shared TreeColumnIndex As Integer
    Public Shared PidColumnIndex As Integer
    Public Shared ProgColumnIndex As Integer
    Public Shared FromColumnIndex As Integer
    Public Shared DetailsColumnIndex As Integer
    Public Shared PidSubItemIndex As Integer
    Public Shared ProgSubItemIndex As Integer
    Public Shared FromSubItemIndex As Integer
    Public Shared DetailsSubItemIndex As Integer
    Public Shared LcnColumnIndex As Integer
    Public Shared LcnSubItemIndex As Integer
    Public Shared SourceIdColumnIndex As Integer
    Public Shared MajorChannelColumnIndex As Integer
    Public Shared MinorChannelColumnIndex As Integer
    Public Shared SourceIdSubItemIndex As Integer
    Public Shared MajorChannelSubItemIndex As Integer
    Public Shared MinorChannelSubItemIndex As Integer

    ''' <summary>
    ''' Starts as an empty OutputStream, so Standard and Clear work before any stream is assigned.
    ''' </summary>
    Private Stream As New OutputStream
    Private ExpandNodesRoot As New List(Of String)
    Private ExpandNodesSec As New List(Of String)
    Private LastExpandedNodesSec As New List(Of String)
    Private ExpandNodesThird As New List(Of String)
    Private LastExpandedNodesThird As New List(Of String)
    Private OldWidth As Integer
    Private UserWidth As Integer
    Private _ResizeColumnsOnResize As Boolean = False
    Private _ShowDetailsColumn As Boolean = True
    Private _Editable As Boolean = True
    Private _PidCollision As Boolean
    Private _ProgramNumberCollision As Boolean
    Private _SourceIdCollision As Boolean
    Private _LcnCollision As Boolean
    Private _ConflictingPIDs As New List(Of UShort)
    Private _Showing As Boolean = False
    Private _Sorting As SortOrdering
    Private OldSorting As SortOrdering

    Private IsResizeEnable As Boolean = True

#Region " Eventi "

    Public Event BeforeEditPID As BeforeEditPIDEventHandler
    Public Event BeforeEditProgN As BeforeEditProgNEventHandler
    Public Event BeforeEditSourceId As BeforeEditSourceIdEventHandler
    Public Event BeforeEditLCN As BeforeEditLCNEventHandler
    Public Event BeforeEditMajorChannel As BeforeEditMajorChannelEventHandler
    Public Event BeforeEditMinorChannel As BeforeEditMinorChannelEventHandler
    Public Event BeforeEditServiceName As BeforeEditServiceNameEventHandler
    Public Event BeforeEditProviderName As BeforeEditProviderNameEventHandler
    Public Event AfterEdit As AfterEditEventHandler
    Public Event CancelEdit As CancelEditEventHandler

#End Region

#Region " Costruttore "

    Public Sub New()
        MyBase.New()
        ' The width is fixed before StandardBasedInitialization runs, and UserWidth records it as
        ' the starting width.
        MyBase.Width = 512
        UserWidth = MyBase.Width
        MyBase.VisualStyles = False
        MyBase.ActivationType = ItemActivation.OneClick
        StandardBasedInitialization()
        ' OldWidth is taken after the initialization, so it holds whatever width the control has
        ' once that call returns.
        OldWidth = MyBase.Width
    End Sub

#End Region

#Region " Proprietà "

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property OutputStream() As OutputStream
        Get
            Return Stream
        End Get
        Set(ByVal value As OutputStream)
            ' The order matters here. Standard still reads the old stream at this point, so the
            ' new stream takes the view's current standard before it replaces the old one. This
            ' setter does not call StandardBasedInitialization or redraw anything.
            value.Standard = Standard
            Stream = value
        End Set
    End Property

    <DefaultValue(GetType(Boolean), "False")> _
    Public Property ResizeColumnsOnResize() As Boolean
        Get
            Return _ResizeColumnsOnResize
        End Get
        Set(ByVal value As Boolean)
            _ResizeColumnsOnResize = value
        End Set
    End Property

    Public Property Sorting As SortOrdering
        Get
            Return _Sorting
        End Get
        Set(ByVal value As SortOrdering)
            ' OldSorting is overwritten on every set, even when the new value equals the current
            ' one.
            OldSorting = _Sorting
            _Sorting = value
        End Set
    End Property

    Public Property ShowDetailsColumn() As Boolean
        Get
            Return _ShowDetailsColumn
        End Get
        Set(ByVal value As Boolean)
            ' Acts only on a real change, so setting the same value does not touch the column
            ' again.
            If value <> _ShowDetailsColumn Then
                _ShowDetailsColumn = value
                Me.Columns(DetailsColumnIndex).Hidden = Not value
            End If
        End Set
    End Property

    Public ReadOnly Property PidCollision() As Boolean
        Get
            Return _PidCollision
        End Get
    End Property

    Public ReadOnly Property ProgramNumberCollision() As Boolean
        Get
            Return _ProgramNumberCollision
        End Get
    End Property

    Public ReadOnly Property SourceIdCollision() As Boolean
        Get
            Return _SourceIdCollision
        End Get
    End Property

    Public ReadOnly Property LcnCollision() As Boolean
        Get
            Return _LcnCollision
        End Get
    End Property

    Public Property Editable() As Boolean
        Get
            Return _Editable
        End Get
        Set(ByVal value As Boolean)
            _Editable = value
        End Set
    End Property

    Public ReadOnly Property ConflictingPIDs() As List(Of UShort)
        Get
            ' Returns the field itself, so callers share the same list object as the view.
            Return _ConflictingPIDs
        End Get
    End Property

    Public ReadOnly Property Showing() As Boolean
        Get
            Return _Showing
        End Get
    End Property

    Public ReadOnly Property SelectedItem() As Object
        Get
            ' With no selection the property yields Nothing. Otherwise only the first selected
            ' node is mapped through GetDvbItemOf.
            If SelectedItems.Count = 0 Then
                Return Nothing
            End If
            Return GetDvbItemOf(SelectedItems(0))
        End Get
    End Property

    Public Property Standard() As DTVStandard
        Get
            Return Stream.Standard
        End Get
        Set(ByVal value As DTVStandard)
            ' The standard is stored on the stream first, because StandardBasedInitialization
            ' reads it back through the Standard getter.
            Stream.Standard = value
            Me.StandardBasedInitialization()
        End Set
    End Property

#End Region

#Region " Metodi "

    Public Sub BeginEditServiceName(ByVal node As TreeListNode)
        Dim EditOption As Integer
        ' DVB passes 255 and ATSC passes 7. Any other standard leaves EditOption at its default of
        ' 0.
        Select Case Standard
            Case DTVStandard.DVB
                EditOption = 255
            Case DTVStandard.ATSC
                EditOption = 7
        End Select
        node.BeginEdit(New MyControls.TreeListView.TreeListView.EditOption(EditOption))
    End Sub

    Public Sub BeginEditPID(ByVal node As TreeListNode)
        node.BeginEdit(PidSubItemIndex, Nothing)
    End Sub

    Public Sub BeginEditProgramNumber(ByVal node As TreeListNode)
        node.BeginEdit(ProgSubItemIndex, Nothing)
    End Sub

    Public Sub BeginEditSourceId(ByVal node As TreeListNode)
        node.BeginEdit(SourceIdSubItemIndex, Nothing)
    End Sub

    Public Sub BeginEditLCN(ByVal node As TreeListNode)
        node.BeginEdit(LcnSubItemIndex, Nothing)
    End Sub

    Public Sub BeginEditMajorChannelNumber(ByVal node As TreeListNode)
        node.BeginEdit(MajorChannelSubItemIndex, Nothing)
    End Sub

    Public Sub BeginEditMinorChannelNumber(ByVal node As TreeListNode)
        node.BeginEdit(MinorChannelSubItemIndex, Nothing)
    End Sub

    Public Sub BeginEditProviderName(ByVal node As TreeListNode)
        ' When the Details text is not empty, its first 10 characters are dropped before the
        ' editor opens. For example, a 15-character text is left with its last 5 characters. An
        ' empty text is edited as it is.
        If node.SubItems(DetailsSubItemIndex).Text.Length > 0 Then
            node.SubItems(DetailsSubItemIndex).Text = node.SubItems(DetailsSubItemIndex).Text.Substring(10)
        End If
        node.BeginEdit(DetailsSubItemIndex, Nothing)
    End Sub

    ''' <summary>Rimuove un PMT dallo stream.</summary>
    Public Sub RemovePMT(ByVal PMT As PMT)
        ' prima rimuovo nella PAT
        For i = 0 To Stream.PAT.AssociationTable.Count - 1
            ' A PAT entry matches only when its program number, Tag.From and
            ' Tag.OriginalProgramNumber all equal the PMT's values. Only the first match is
            ' removed.
            Dim ProgNumber As UShort = Stream.PAT.AssociationTable.Item(i).ProgramNumber
            Dim Tag As ServiceTag = Stream.PAT.AssociationTable.Item(i).Tag
            If ProgNumber = PMT.ProgramNumber AndAlso _
               Tag.From = PMT.Tag.From AndAlso _
               Tag.OriginalProgramNumber = PMT.Tag.OriginalProgramNumber Then
                ' The loop bound was computed once at the start. Exit For stops the loop from
                ' indexing past the end of the list after RemoveAt shifts the entries down.
                Stream.PAT.AssociationTable.RemoveAt(i)
                Exit For
            End If
        Next i
        ' The PIDs that no program of the output uses once this one is gone, for PMTRemoved.
        Dim PIDsToDisable As New List(Of UShort)
        ' controllo la CAT se ci sono ECM nel PMT
        If PMT.ContainsCrypted Then
            ' Collects each CA system id the removed PMT uses, at program level and per elementary
            ' stream, without duplicates.
            Dim CasIds As New List(Of UShort)
            For Each ECM As PMT.ECM In PMT.ECMs
                If Not CasIds.Contains(ECM.CASystemId) Then CasIds.Add(ECM.CASystemId)
            Next ECM
            For Each PD As PMT.ProgramDefinition In PMT.ProgramDefinitions
                For Each ECM As PMT.ECM In PD.ECMs
                    If Not CasIds.Contains(ECM.CASystemId) Then CasIds.Add(ECM.CASystemId)
                Next ECM
            Next PD
            ' The removed PMT is still in the list at this point, so it is skipped by reference.
            ' Any id that another PMT also uses is dropped from CasIds. Example: the removed PMT
            ' uses 0x0100 and 0x0500, and another PMT uses 0x0500, so CasIds ends as {0x0100}.
            For Each t As PMT In OutputStream.PMTs
                If Not t Is PMT Then
                    For Each ECM As PMT.ECM In t.ECMs
                        If CasIds.Contains(ECM.CASystemId) Then CasIds.Remove(ECM.CASystemId)
                    Next ECM
                    For Each PD As PMT.ProgramDefinition In t.ProgramDefinitions
                        For Each ECM As PMT.ECM In PD.ECMs
                            If CasIds.Contains(ECM.CASystemId) Then CasIds.Remove(ECM.CASystemId)
                        Next ECM
                    Next PD
                End If
            Next t
            ' CasIds now holds the IDs that no other program uses: the CAT is replaced by a new one
            ' without their entries.
            Dim NewCat As New CAT
            For Each Emm As CAT.EMM In OutputStream.CAT.AccessTable
                ' EMM entries whose id is still in use are copied into the new CAT. Each dropped
                ' entry's CA_PID is queued for PMTRemoved.
                If Not CasIds.Contains(Emm.CASystemId) Then NewCat.AccessTable.Add(Emm) Else PIDsToDisable.Add(Emm.CA_PID)
            Next Emm
            OutputStream.CAT = NewCat
        End If
        ' regola il PMT nello stream
        Stream.PMTs.Remove(PMT)
        ' rimuove eventuali riferimenti al PMT dall'NIT/TVCT - SDT/CVCT
        Select Case Standard
            Case DTVStandard.DVB
                ' SDT
                If Not Stream.SDT Is Nothing Then
                    If Stream.SDT.Services.Count > 0 Then
                        For Each Service As SDT.ServiceDescriptionCls In Stream.SDT.Services
                            ' Services are matched by reference to the PMT object, not by program
                            ' number. Exit For is needed because the list was changed while it was
                            ' being enumerated.
                            If Service.Tag Is PMT Then
                                Stream.SDT.Services.Remove(Service)
                                Exit For
                            End If
                        Next Service
                    End If
                End If
                ' NIT
                If Not Stream.NIT Is Nothing Then
                    If Stream.NIT.TransportStreams.Count > 0 Then
Redo:
                        ' Removing an item from a collection invalidates its enumerator. After a
                        ' removal, the GoTo labels restart the enumeration from the beginning, and
                        ' entries that no longer match are simply passed over.
                        For Each TransportStream As NIT.TransportStream In Stream.NIT.TransportStreams
Redo1:
                            For Each D As Descriptor In TransportStream.Descriptors
                                If TypeOf D Is ServiceListDescriptor Then ' Service List Descriptor
                                    ' rimuovo le informazioni nell'SLD
                                    Dim SLD As ServiceListDescriptor = D
                                    For Each Service As ServiceListDescriptor.Service In SLD.Services
                                        If Service.Tag Is PMT Then
                                            SLD.Services.Remove(Service)
                                            Exit For
                                        End If
                                    Next Service
                                    ' se l'SLD è vuoto lo tolgo dal TS, quindi il TS, se non ci sono più descrittori, verrà a sua volta rimosso
                                    If SLD.Services.Count = 0 Then
                                        ' An empty service list descriptor is removed. Once a
                                        ' transport stream has no descriptors left, the stream
                                        ' itself is removed further down.
                                        TransportStream.Descriptors.Remove(D)
                                        GoTo Redo1
                                    End If
                                ElseIf TypeOf D Is LogicalChannelDescriptor Then
                                    ' rimuovo le informazioni dell'LCD
                                    Dim LCD As LogicalChannelDescriptor = D
                                    For Each Service As LogicalChannelDescriptor.Service In LCD.Services
                                        If Service.Tag Is PMT Then
                                            LCD.Services.Remove(Service)
                                            Exit For
                                        End If
                                    Next Service
                                    ' se l'LCD è vuoto lo tolgo dal TS, quindi il TS, se non ci sono più descrittori, verrà a sua volta rimosso
                                    If LCD.Services.Count = 0 Then
                                        ' Handled the same way as the service list descriptor: an
                                        ' empty logical channel descriptor is removed so that its
                                        ' transport stream can be removed too.
                                        TransportStream.Descriptors.Remove(D)
                                        GoTo Redo1
                                    End If
                                End If
                            Next D
                            If TransportStream.Descriptors.Count = 0 Then
                                ' Removing the transport stream invalidates the outer enumerator,
                                ' so the scan of transport streams starts again from Redo.
                                Stream.NIT.TransportStreams.Remove(TransportStream)
                                GoTo Redo
                            End If
                        Next TransportStream
                    End If
                End If
            Case DTVStandard.ATSC
                ' The TVCT takes precedence. The CVCT is searched only when there is no TVCT.
                If Not Stream.TVCT Is Nothing Then
                    For Each Channel As TVCT.TVCTChannel In Stream.TVCT.Channels
                        If Channel.Tag Is PMT Then
                            Stream.TVCT.Channels.Remove(Channel)
                            Exit For
                        End If
                    Next Channel
                ElseIf Not Stream.CVCT Is Nothing Then
                    For Each Channel As CVCT.CVCTChannel In Stream.CVCT.Channels
                        If Channel.Tag Is PMT Then
                            Stream.CVCT.Channels.Remove(Channel)
                            Exit For
                        End If
                    Next Channel
                End If
        End Select
        ' Candidate PIDs are the PMT's own PID, the PCR PID, every ECM PID and every elementary
        ' PID. The list can hold the same PID twice, for example when the PCR is carried on the
        ' video PID.
        Dim RemovedPIDs As New List(Of UShort) From {PMT.PID, PMT.PCR.PID}
        For Each ECM As PMT.ECM In PMT.ECMs
            RemovedPIDs.Add(ECM.PID)
        Next ECM
        For Each PD As PMT.ProgramDefinition In PMT.ProgramDefinitions
            RemovedPIDs.Add(PD.ElementaryPID)
            For Each ECM As PMT.ECM In PD.ECMs
                RemovedPIDs.Add(ECM.PID)
            Next ECM
        Next PD
        For Each PID As UShort In RemovedPIDs
            ' A PID is queued only once, and only if no remaining part of the output still carries
            ' it. PIDs already added from the CAT are not added again.
            If Not PIDsToDisable.Contains(PID) AndAlso Not OutputStream.IsPIDPresent(PID) Then PIDsToDisable.Add(PID)
        Next PID
        ' The event reports the source stream (Tag.From), the removed PMT's PID and the PIDs that
        ' are now unused. Refresh then runs with no changed PMT.
        RaiseEvent PMTRemoved(PMT.Tag.From, PMT.PID, PIDsToDisable)
        Me.Refresh(Nothing)
    End Sub

    ''' <summary>Rimuove il PMT selezionato.</summary>
    Public Sub RemoveSelectedPMT()
        ' Needs at least one selected node. Only a node whose Name starts with "PMT" is removed,
        ' and the object behind it comes from SelectedItem.
        If SelectedItems(0).Name.StartsWith("PMT") Then
            RemovePMT(SelectedItem)
        End If
    End Sub

    Public Shadows Sub Refresh(Optional ByVal changedPMT As PMT = Nothing)
        ' Passes changedPMT and True on to ShowStream, then calls BuildPackets with False.
        ShowStream(changedPMT, True)
        BuildPackets(False)
    End Sub

    Public Shadows Sub [Sort]()
        ' Unlike Refresh, this calls only ShowStream and does not call BuildPackets.
        ShowStream(Nothing, True)
    End Sub

    Public Shadows Sub Clear()
        ' Empties both the stream and the tree nodes. The collision flags and ConflictingPIDs are
        ' left unchanged.
        Stream.Clear()
        Nodes.Clear()
    End Sub

#End Region

End Class
