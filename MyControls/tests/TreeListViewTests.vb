Imports MyControls.TreeListView
Imports MyControls.TreeListView.EventArgClasses

''' <summary>
''' Tests in this xUnit collection do not run in parallel with each other, so only one of these
''' forms is up at a time.
''' </summary>
<Collection("WinForms")>
Public Class TreeListViewTests

    ''' <summary>Records the edits and reaches the protected mouse handlers.</summary>
    Private Class Probe
        Inherits TreeListView.TreeListView
        ''' <summary>Each edit as "OldValue|edited sub-item index (-1 for Text)|node Text".</summary>
        Public Edits As New List(Of String)
        Public Drags As New List(Of TreeListViewItemDragEventArgs)

        ''' <summary>
        ''' The first column spans X 0 to 149 and "PID" spans 150 to 199, so the tests' X = 10 and
        ''' 60 hit node text and X = 160 hits SubItems(0).
        ''' </summary>
        Public Sub New()
            Size = New Drawing.Size(300, 200)
            Dim c0 As New ContainerColumnHeader() With {.Width = 150}
            Columns.Add(c0)
            Columns.Add(New ContainerColumnHeader() With {.Text = "PID", .Width = 50})
            AddHandler ItemDrag, Sub(s, e) Drags.Add(e)
        End Sub

        Protected Overrides Sub OnAfterEdit(ByVal aE As AfterEditEventArgs)
            ' A Nothing OldValue shows as "<Nothing>"; a Nothing EditedSubItem gives -1, meaning
            ' the node's Text was edited.
            Edits.Add($"{If(aE.OldValue, "<Nothing>")}|{If(aE.Item.EditedSubItem?.Index, -1)}|{aE.Item.Text}")
        End Sub

        Public Sub Mouse(ByVal Down As Boolean, ByVal X As Integer, ByVal Y As Integer)
            ' A press sends one click; a move sends zero clicks with the left button still
            ' reported, which is how the drag test is driven.
            Dim e As New MouseEventArgs(MouseButtons.Left, If(Down, 1, 0), X, Y, 0)
            If Down Then OnMouseDown(e) Else OnMouseMove(e)
        End Sub
    End Class

    Private Shared Function NewNode(ByVal Name As String, ByVal Text As String, ParamArray SubItems As String()) As TreeListNode
        Dim n As New TreeListNode() With {.Name = Name, .Text = Text}
        For Each s As String In SubItems
            n.SubItems.Add(s)
        Next
        Return n
    End Function

    ''' <summary>Runs Test on a shown form hosting a Probe.</summary>
    Private Shared Sub OnForm(ByVal Test As Action(Of Probe))
        ' DoEvents lets the shown form work through its queued messages before Test measures rows;
        ' both form and view are disposed afterwards.
        Using f As New Form(), v As New Probe()
            f.Controls.Add(v)
            f.Show()
            Application.DoEvents()
            Test(v)
        End Using
    End Sub

    ''' <summary>The node of each row band from top to bottom at X = 10 (Nothing for header and blank space).</summary>
    Private Shared Function Bands(ByVal v As Probe) As List(Of (Node As TreeListNode, Y As Integer))
        Dim r As New List(Of (Node As TreeListNode, Y As Integer))
        For y As Integer = 0 To v.ClientSize.Height - 1
            Dim n As TreeListNode = v.GetItemAt(New Drawing.Point(10, y))
            ' A band starts at the first pixel row whose node differs by reference from the one
            ' above, so its Y is that band's top edge.
            If r.Count = 0 OrElse r(r.Count - 1).Node IsNot n Then r.Add((n, y))
        Next
        Return r
    End Function

    <Fact>
    Public Sub KeyedLookupAndFullPathUseNames()
        Dim v As New Probe()
        Dim pat As TreeListNode = NewNode("PAT", "PAT")
        v.Nodes.Add(pat)
        pat.Nodes.Add(NewNode("PMT1", "Prog. 1"))
        pat.Nodes.Add(NewNode("PMT2", "Prog. 2"))
        ' This is a duplicate key: the lookups below expect the first "PMT2" (index 1), so elm
        ' lands under "Prog. 2".
        pat.Nodes.Add(NewNode("PMT2", "Prog. 2 again"))
        Dim elm As TreeListNode = NewNode("ELM0033", "Video")
        pat.Nodes("PMT2").Nodes.Add(elm)

        Assert.Equal(1, pat.Nodes.IndexOfKey("PMT2"))
        Assert.Same(pat.Nodes(1), pat.Nodes("PMT2"))
        Assert.Equal(-1, v.Nodes.IndexOfKey("CAT"))
        Assert.Null(v.Nodes("CAT"))
        ' FullPath is built from Names, not Texts, joined by "\".
        Assert.Equal("PAT\PMT2\ELM0033", elm.FullPath)
    End Sub

    <Fact>
    Public Sub GetItemAtFollowsExpandAndCollapse()
        OnForm(Sub(v)
                   Dim pat As TreeListNode = NewNode("PAT", "PAT", "")
                   Dim prog As TreeListNode = NewNode("PMT1", "Prog. 1", "100")
                   Dim cat As TreeListNode = NewNode("CAT", "CAT", "1")
                   pat.Nodes.Add(prog)
                   v.Nodes.Add(pat)
                   v.Nodes.Add(cat)
                   pat.Expand()
                   Dim rows = Bands(v)
                   ' The bands are the header, the expanded PAT, its child, CAT, and the blank
                   ' space below.
                   Assert.Equal(New TreeListNode() {Nothing, pat, prog, cat, Nothing}, rows.Select(Function(b) b.Node))
                   ' At X = 160 the PID cell is the first sub-item; the first column holds Text,
                   ' so X = 10 returns no sub-item.
                   Assert.Same(prog.SubItems(0), prog.GetSubItemAt(New Drawing.Point(160, rows(2).Y)))
                   Assert.Null(prog.GetSubItemAt(New Drawing.Point(10, rows(2).Y)))

                   v.Mouse(True, 8, rows(1).Y + 2) ' the +/- glyph of PAT
                   ' Collapsing removes the child's band, leaving CAT directly under PAT.
                   Assert.False(pat.IsExpanded)
                   Assert.Equal(New TreeListNode() {Nothing, pat, cat, Nothing}, Bands(v).Select(Function(b) b.Node))
               End Sub)
    End Sub

    <Fact>
    Public Sub EditRaisesOnAfterEditWithOldValue()
        OnForm(Sub(v)
                   Dim prog As TreeListNode = NewNode("PMT1", "Prog. 1", "")
                   v.Nodes.Add(prog)
                   ' The option's 7 turns up as the edit box's MaxLength, and the box starts with
                   ' the node's Text.
                   prog.BeginEdit(New TreeListView.TreeListView.EditOption(7))
                   Assert.Same(prog, v.EditedObject)
                   Dim box As TextBox = v.Controls.OfType(Of TextBox)().Single()
                   Assert.Equal(7, box.MaxLength)
                   Assert.Equal("Prog. 1", box.Text)
                   box.Text = "News"
                   ' A non-cancelled end commits the text and records "Prog. 1|-1|News".
                   prog.EndEdit(False)

                   ' Sub-item 0 is edited next; its record shows no OldValue and index 0.
                   prog.BeginEdit(0, Nothing)
                   box.Text = "256"
                   prog.EndEdit(False)

                   prog.BeginEdit(0, Nothing)
                   box.Text = "999"
                   prog.EndEdit(True) ' cancelled: no event, no change

                   ' Only the two committed edits are recorded, and no edit stays open afterwards.
                   Assert.Equal({"Prog. 1|-1|News", "<Nothing>|0|News"}, v.Edits)
                   Assert.Equal("256", prog.SubItems(0).Text)
                   Assert.Null(v.EditedObject)
               End Sub)
    End Sub

    <Fact>
    Public Sub PressSelectsAndDragPastThresholdRaisesItemDrag()
        OnForm(Sub(v)
                   Dim prog As TreeListNode = NewNode("PMT1", "Prog. 1", "100")
                   v.Nodes.Add(prog)
                   ' Band 1 is the first node row; 2 px down keeps the point inside it.
                   Dim y As Integer = Bands(v)(1).Y + 2
                   v.Mouse(True, 60, y)
                   Assert.Same(prog, v.SelectedItems(0))
                   ' A one-pixel move stays under the drag threshold.
                   v.Mouse(False, 61, y)
                   Assert.Empty(v.Drags)
                   ' Moving a full DragSize width away from the press crosses the threshold, so
                   ' exactly one ItemDrag is raised for the pressed node.
                   v.Mouse(False, 60 + SystemInformation.DragSize.Width, y)
                   Assert.Same(prog, v.Drags.Single().Item(0))
                   Assert.Equal(MouseButtons.Left, v.Drags.Single().Button)
               End Sub)
    End Sub

End Class
