' Declares the nested types used by the output stream view: tag objects for tree nodes, a holder
' for editable service fields, a private lookup from field names to tree nodes, the delegate
' signatures for its edit and add/remove notifications, and enums for edit kinds and sort order.
' The only logic here is the linear search in FieldNodes; everything else defines data shapes and
' callback contracts.
Imports MyClasses.DTVStream
Imports MyClasses.DTVStream.MPEGTables
Imports MyClasses.DTVStream.MPEGTables.PMT
Imports MyControls.TreeListView
Imports MyControls.StreamView.StreamView

Partial Public Class OutputStreamView
    Inherits StreamView

    Public Class PmtNodeTag
        Public From As String
        Public OriginalProgramNumber As UShort
        ''' <summary>
        ''' Unlike ServiceTag, this tag can also reference another tree node.
        ''' </summary>
        Public DuplicateOf As TreeListNode
    End Class

    Public Class ServiceTag
        Public From As String
        Public OriginalProgramNumber As UShort
    End Class

    ''' <summary>
    ''' Every field starts unset, with strings as Nothing and numbers as 0.
    ''' </summary>
    Public Class DuplicationFields
        Public ServiceName As String = Nothing
        Public LCN As UShort = 0
        Public SourceId As UShort = 0
        Public ShortName As String = Nothing
        Public MajorChannelNumber As UShort = 0
        Public MinorchannelNumber As UShort = 0
    End Class

    ''' <summary>
    ''' Keeps field/node-group pairs in insertion order, and lookups compare strings one item at a
    ''' time.
    ''' </summary>
    Private Class FieldNodes
        Private list As New List(Of FieldNodesItem)

        Default Public ReadOnly Property Item(index As Integer) As FieldNodesItem
            Get
                Return list(index)
            End Get
        End Property

        ''' <summary>
        ''' Always appends a new item holding just this node, even if the field already exists.
        ''' Adding the same field twice therefore gives two entries, and IndexOf only ever finds the
        ''' first of them.
        ''' </summary>
        Public Sub Add(field As String, node As TreeListNode)
            Dim newItem As New FieldNodesItem
            newItem.Field = field
            newItem.Nodes.Add(node)
            list.Add(newItem)
        End Sub

        ''' <summary>
        ''' Returns the position of the first item whose Field equals the argument, or -1 when
        ''' nothing matches. Passing -1 to the indexer would throw, so callers must check the result
        ''' first.
        ''' </summary>
        Public Function IndexOf(field As String) As Integer
            For i As Integer = 0 To list.Count - 1
                If list(i).Field = field Then
                    Return i
                End If
            Next
            Return -1
        End Function

        Public Class FieldNodesItem
            Public Field As String
            Public Nodes As New List(Of TreeListNode)
        End Class
    End Class

    Public Delegate Sub AfterEditEventHandler(Item As Object, EditType As EditedItemType, OldValue As UShort)
    ''' <summary>
    ''' Each Before* handler takes cancel by reference, so a subscriber can set it to True to veto
    ''' the edit.
    ''' </summary>
    Public Delegate Sub BeforeEditLCNEventHandler(From As String, ByRef cancel As Boolean)
    Public Delegate Sub BeforeEditMajorChannelEventHandler(From As String, ByRef cancel As Boolean)
    Public Delegate Sub BeforeEditMinorChannelEventHandler(From As String, ByRef cancel As Boolean)
    Public Delegate Sub BeforeEditPIDEventHandler(item As Object, ByRef cancel As Boolean)
    Public Delegate Sub BeforeEditProgNEventHandler(From As String, ByRef cancel As Boolean)
    Public Delegate Sub BeforeEditProviderNameEventHandler(From As String, ByRef cancel As Boolean)
    Public Delegate Sub BeforeEditServiceNameEventHandler(From As String, ByRef cancel As Boolean)
    Public Delegate Sub BeforeEditSourceIdEventHandler(From As String, ByRef cancel As Boolean)
    Public Delegate Sub CancelEditEventHandler()

    Public Enum EditedItemType As Integer
        PID = 0
        ProgramNumber = 1
        SourceId = 2
        LCN = 3
        MajorChannelNumber = 4
        MinorChannelNumber = 5
        ServiceName = 6
        ProviderName = 7
    End Enum

    ''' <summary>
    ''' The *Adding handlers run before a change and, where they carry cancel, can stop it. PMTAdded
    ''' and PMTRemoved then report the PID lists to enable or disable.
    ''' </summary>
    Public Delegate Sub ElementaryStreamAddedEventHandler(TargetPMT As PMT, newProg As PMT.ProgramDefinition)
    Public Delegate Sub ElementaryStreamAddingEventHandler(newProg As PMT.ProgramDefinition, From As String, TargetPMT As PMT, ByRef cancel As Boolean)
    Public Delegate Sub GhostAddingEventHandler(Ghost As Ghost, From As String, TargetPMT As PMT, ServiceType As Byte)
    Public Delegate Sub PMTAddedEventHandler(newPMT As PMT, PIDsToEnable As List(Of UShort))
    Public Delegate Sub PMTAddingEventHandler(From As String, newPMT As PMT, newEMMs As CAT.EMMCollection, ByRef cancel As Boolean)
    Public Delegate Sub PMTRemovedEventHandler(From As String, PmtPID As UShort, PIDsToDisable As List(Of UShort))
    Private Delegate Sub ShowStreamDelegate(newPMT As PMT, isNewPmtExpanded As Boolean)

    Public Enum SortOrdering As Integer
        None = 0
        PIDAscending = 1
        PIDDescending = 2
        ProgramNumberAscending = 3
        ProgramNumberDescending = 4
    End Enum

End Class
