' Handles mouse and tree events for the output stream view and declares its add/remove events. A
' double-click works out which tree level and column was hit and finds the source that row came
' from. It then raises a matching Before event that listeners can cancel, and starts an inline
' editor if nothing cancels. A single click closes any open editor. Expanding or collapsing
' rebuilds two lists of expanded node names under PAT, and dragging certain rows hands the
' selected program definition to drag-and-drop.
Imports MyClasses.DTVStream
Imports MyClasses.DTVStream.MPEGTables
Imports MyControls.TreeListView
Imports MyControls.TreeListView.EventArgClasses


Partial Public Class OutputStreamView
    Inherits StreamView

    Protected Overrides Sub OnDoubleClick(ByVal e As EventArgs)
        MyBase.OnDoubleClick(e)
        ' An editor that is still open is closed before another one may start, and listeners hear
        ' about it through CancelEdit.
        If EditedObject IsNot Nothing Then
            EditedObject.EndEdit(False)
            RaiseEvent CancelEdit()
        End If
        Dim source As String
        ' The event args are treated as MouseEventArgs so that the pointer location can pick both
        ' the node and the column.
        Dim mouseArgs As MouseEventArgs = e
        Dim node As TreeListNode = Me.GetItemAt(mouseArgs.Location)
        ' A miss on empty space, or a root node whose path has no backslash, is never edited.
        If node Is Nothing OrElse node.FullPath.Split("\").Length = 1 Then Exit Sub
        If node.FullPath.Contains("PMT") Then
            ' The loop climbs levels - 2 parents to reach the second-level node. For example, a
            ' path of three parts runs the loop once, and that node's Tag supplies From.
            Dim levels As Integer = node.FullPath.Split("\").Length
            Dim parent As TreeListNode = node
            For k As Integer = 1 To levels - 2
                parent = parent.ParentNode
            Next
            source = parent.Tag.From
        Else
            ' Otherwise source is set only for a PMT.DefinitonTag; any other node leaves it
            ' Nothing.
            If node.Tag IsNot Nothing AndAlso TypeOf node.Tag Is PMT.DefinitonTag Then
                source = node.Tag.From
            End If
        End If
        Dim subItem As ContainerListViewObject.ContainerListViewSubItem = node.GetSubItemAt(mouseArgs.Location)
        ' The same cancel value goes to whichever Before event is raised, and the editor starts
        ' only if it is still False afterwards.
        Dim cancel As Object = False
        If subItem Is Nothing Then
            ' A double-click outside every column on a second-level node edits the service name,
            ' and only when _Editable is set.
            If node.FullPath.Split("\").Length = 2 Then
                RaiseEvent BeforeEditServiceName(source, cancel)
                If _Editable AndAlso cancel = False Then BeginEditServiceName(node)
            End If
        ElseIf subItem.Index = PidSubItemIndex Then
            ' A non-zero length converts to True, so empty cells are skipped.
            If subItem.Text.Length Then
                RaiseEvent BeforeEditPID(Me.SelectedItem, cancel)
                If Not cancel Then BeginEditPID(SelectedItems(0))
            End If
        ElseIf subItem.Index = ProgSubItemIndex Then
            If subItem.Text.Length Then
                RaiseEvent BeforeEditProgN(source, cancel)
                If Not cancel Then BeginEditProgramNumber(SelectedItems(0))
            End If
        Else
            ' The remaining columns depend on the standard. DVB offers LCN and provider name, and
            ' ATSC offers source id and major and minor channel, each only when the selected item
            ' is a PMT.
            Select Case Standard
                Case DTVStandard.DVB
                    If subItem.Index = LcnSubItemIndex Then
                        If Not TypeOf Me.SelectedItem Is PMT Then Exit Sub
                        RaiseEvent BeforeEditLCN(source, cancel)
                        If Not cancel Then BeginEditLCN(SelectedItems(0))
                    ElseIf subItem.Index = DetailsSubItemIndex Then
                        If Not TypeOf Me.SelectedItem Is PMT Then Exit Sub
                        RaiseEvent BeforeEditProviderName(source, cancel)
                        If Not cancel Then BeginEditProviderName(SelectedItems(0))
                    End If
                Case DTVStandard.ATSC
                    If subItem.Index = SourceIdSubItemIndex Then
                        If TypeOf Me.SelectedItem Is PMT Then
                            RaiseEvent BeforeEditSourceId(source, cancel)
                            If Not cancel Then BeginEditSourceId(SelectedItems(0))
                        End If
                    ElseIf subItem.Index = MajorChannelSubItemIndex Then
                        If TypeOf Me.SelectedItem Is PMT Then
                            RaiseEvent BeforeEditMajorChannel(source, cancel)
                            If Not cancel Then BeginEditMajorChannelNumber(SelectedItems(0))
                        End If

                    ElseIf subItem.Index = MinorChannelSubItemIndex Then
                        If TypeOf Me.SelectedItem Is PMT Then
                            RaiseEvent BeforeEditMinorChannel(source, cancel)
                            If Not cancel Then BeginEditMinorChannelNumber(SelectedItems(0))
                        End If
                    End If
            End Select
        End If
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        MyBase.OnClick(e)
        If EditedObject IsNot Nothing Then
            EditedObject.EndEdit(True)
            RaiseEvent CancelEdit()
        End If
    End Sub

    Protected Overrides Sub OnAfterExpand(aE As TreeListViewEventArgs)
        MyBase.OnAfterExpand(aE)
        ' Both lists are cleared and refilled on every expand, so they hold exactly the second-
        ' and third-level nodes beneath PAT that are expanded now.
        LastExpandedNodesSec.Clear()
        LastExpandedNodesThird.Clear()
        If Me.Nodes("PAT") Is Nothing Then Exit Sub
        For Each tn1 As TreeListNode In Me.Nodes("PAT").Nodes
            If tn1.IsExpanded Then LastExpandedNodesSec.Add(tn1.Name)
            For Each tn2 As TreeListNode In tn1.Nodes
                If tn2.IsExpanded Then LastExpandedNodesThird.Add(tn2.Name)
            Next
        Next
    End Sub

    Protected Overrides Sub OnAfterCollapse(aE As TreeListViewEventArgs)
        MyBase.OnAfterCollapse(aE)
        ' This is the same rebuild as in OnAfterExpand, so the lists also stay current after a
        ' collapse.
        LastExpandedNodesSec.Clear()
        LastExpandedNodesThird.Clear()
        If Me.Nodes("PAT") Is Nothing Then Exit Sub
        For Each tn1 As TreeListNode In Me.Nodes("PAT").Nodes
            If tn1.IsExpanded Then LastExpandedNodesSec.Add(tn1.Name)
            For Each tn2 As TreeListNode In tn1.Nodes
                If tn2.IsExpanded Then LastExpandedNodesThird.Add(tn2.Name)
            Next
        Next

    End Sub

    Private Sub OutputStreamView_ItemDrag(sender As Object, e As TreeListViewItemDragEventArgs) Handles Me.ItemDrag
        If e.Button <> MouseButtons.Left OrElse Me.SelectedItem Is Nothing Then Exit Sub
        ' Only rows showing image 20 or 21 start a drag, and the selected item is then taken as a
        ' PMT.ProgramDefinition.
        If e.Item(0).ImageIndex = 20 OrElse e.Item(0).ImageIndex = 21 Then
            Dim definition As PMT.ProgramDefinition = Me.SelectedItem
            Dim data As New DragData
            data.Element = definition
            ' Both Move and Copy are offered, and the drop target decides which one applies.
            Me.DoDragDrop(data, DragDropEffects.Move Or DragDropEffects.Copy)
        End If
    End Sub


#Region " Properties "

#End Region

#Region " Events "

    ''' <summary>
    ''' Shadows hides the same-named base events, so handlers attached through a StreamView
    ''' reference are not bound to these.
    ''' </summary>
    Public Shadows Event PMTAdding As PMTAddingEventHandler

    Public Shadows Event ElementaryStreamAdding As ElementaryStreamAddingEventHandler

    Public Shadows Event GhostAdding As GhostAddingEventHandler

    Public Shadows Event PMTAdded As PMTAddedEventHandler

    Public Shadows Event ElementaryStreamAdded As ElementaryStreamAddedEventHandler

    Public Shadows Event PMTRemoved As PMTRemovedEventHandler

#End Region

End Class
