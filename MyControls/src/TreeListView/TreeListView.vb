Imports System.Collections.ObjectModel
Imports System.Windows.Forms.VisualStyles
Imports MyControls.TreeListView.EventArgClasses

Namespace TreeListView

    ''' <summary>
    ''' A custom-drawn tree with columns: the tree in column 0, the nodes' sub-items in the others.
    ''' A click selects a row, the +/- glyph expands and collapses, BeginEdit opens a TextBox over a
    ''' cell, and a drag from a node raises ItemDrag.
    ''' </summary>
    Public Class TreeListView
        Inherits Control

        ''' <summary>Settings of an in-place edit: the editor's maximum text length.</summary>
        Public Class EditOption
            ''' <summary>
            ''' Zero or less means no limit of its own: BeginEditing then uses 32767.
            ''' </summary>
            Private lMaxLength As Integer

            Public Sub New(ByVal MaxLength As Integer)
                lMaxLength = MaxLength
            End Sub

            Public ReadOnly Property MaxLength() As Integer
                Get
                    Return lMaxLength
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Pixels per tree level. It is also the width of the +/- glyph cell that OnMouseDown
        ''' tests, and the extra gap GetAutoColumnWidth and BeginEditing add before the image.
        ''' </summary>
        Private Const Indent As Integer = 16

        Private lNodes As Collections.TreeListNodeCollection
        Private lColumns As Collections.ContainerColumnHeaderCollection
        ''' <summary>
        ''' Holds at most one node, since SelectNode clears it before adding. It may still hold a
        ''' node that has left the tree until SelectedItems prunes it.
        ''' </summary>
        Private lSelected As New List(Of TreeListNode)
        Private lBorderStyle As Enums.BorderStyle_PA = Enums.BorderStyle_PA.FixedSingle
        Private lVisualStyles As Boolean = True
        Private lActivationType As ItemActivation = ItemActivation.Standard
        Private lImageList As ImageList
        ''' <summary>
        ''' Nesting depth of BeginUpdate calls, lowered by EndUpdate.
        ''' </summary>
        Private lUpdating As Integer
        ''' <summary>
        ''' Its Value is the index of the first drawn row while it is shown.
        ''' </summary>
        Private WithEvents ScrollBar As New VScrollBar
        ''' <summary>
        ''' One TextBox reused for every in-place edit; BeginEditing moves it over the target cell.
        ''' </summary>
        Private WithEvents Editor As New TextBox
        Private lEdited As TreeListNode
        ''' <summary>
        ''' True only from BeginEditing showing the editor until EndEditing starts closing it;
        ''' lEdited can outlive it until EndEditing finishes.
        ''' </summary>
        Private lEditorOpen As Boolean
        ''' <summary>
        ''' Set by a press on a row outside the glyph, and cleared on release or once ItemDrag is
        ''' raised, so each press raises at most one drag.
        ''' </summary>
        Private lDragNode As TreeListNode
        Private lDragStart As Point

        ''' <summary>Raised when the mouse, with a button down on a node, leaves SystemInformation.DragSize around the press.</summary>
        Public Event ItemDrag As EventHandler(Of TreeListViewItemDragEventArgs)

        Public Sub New()
            ' All painting happens in OnPaint into a double buffer. ResizeRedraw repaints on every
            ' resize, and Selectable lets the control take focus away from the editor.
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
            BackColor = SystemColors.Window
            ' Root collection: owned by this control with no parent node, unlike a node's own
            ' Nodes.
            lNodes = New Collections.TreeListNodeCollection(Me, Nothing)
            lColumns = New Collections.ContainerColumnHeaderCollection(Me)
            ' Both children start hidden; Changed shows the scroll bar when it is needed and
            ' BeginEditing shows the editor.
            ScrollBar.Visible = False
            Editor.Visible = False
            Editor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            Controls.Add(ScrollBar)
            Controls.Add(Editor)
        End Sub

#Region "Properties"

        Public ReadOnly Property Nodes() As Collections.TreeListNodeCollection
            Get
                Return lNodes
            End Get
        End Property

        Public ReadOnly Property Columns() As Collections.ContainerColumnHeaderCollection
            Get
                Return lColumns
            End Get
        End Property

        Public Property BorderStyle() As Enums.BorderStyle_PA
            Get
                Return lBorderStyle
            End Get
            Set(ByVal value As Enums.BorderStyle_PA)
                lBorderStyle = value
                Changed()
            End Set
        End Property

        ''' <summary>True draws the column headers with the system's visual styles when they are available.</summary>
        Public Property VisualStyles() As Boolean
            Get
                Return lVisualStyles
            End Get
            Set(ByVal value As Boolean)
                lVisualStyles = value
                ' Only painting depends on this setting, so it repaints without the layout work of
                ' Changed.
                Invalidate()
            End Set
        End Property

        Public Property ActivationType() As ItemActivation
            Get
                Return lActivationType
            End Get
            Set(ByVal value As ItemActivation)
                lActivationType = value
            End Set
        End Property

        ''' <summary>Images of the nodes, picked by ImageIndex (SelectedImageIndex while selected).</summary>
        Public Property ImageList() As ImageList
            Get
                Return lImageList
            End Get
            Set(ByVal value As ImageList)
                lImageList = value
                Changed()
            End Set
        End Property

        ''' <summary>The selected node (at most one), still in the tree.</summary>
        Public ReadOnly Property SelectedItems() As ReadOnlyCollection(Of TreeListNode)
            Get
                ' First drops nodes whose OwnerView is no longer this control (removed or
                ' detached), then returns a read-only view of the list.
                lSelected.RemoveAll(Function(n) n.OwnerView IsNot Me)
                Return lSelected.AsReadOnly()
            End Get
        End Property

        ''' <summary>The node being edited, Nothing when idle.</summary>
        Public ReadOnly Property EditedObject() As TreeListNode
            Get
                Return lEdited
            End Get
        End Property

#End Region

#Region "Methods"

        Public Sub BeginUpdate()
            ' Calls nest: each one needs a matching EndUpdate before layout and drawing resume.
            lUpdating += 1
        End Sub

        Public Sub EndUpdate()
            ' Clamped at 0 so an unmatched EndUpdate cannot push the count negative. Changed runs
            ' anyway but acts only once the count is back at 0.
            lUpdating = Math.Max(0, lUpdating - 1)
            Changed()
        End Sub

        ''' <summary>The node of the row under a client point, Nothing below the last row or on the header.</summary>
        Public Function GetItemAt(ByVal Point As Point) As TreeListNode
            ' Anything above RowsTop is the header, and the bottom border row is excluded as well.
            If Point.Y < RowsTop OrElse Point.Y >= ClientSize.Height - BorderWidth Then Return Nothing
            Dim rows As List(Of TreeListNode) = GetRows()
            ' Index into the list of shown nodes: with RowsTop 20, RowHeight 17 and TopRow 5, Y =
            ' 60 gives 5 + 40 \ 17 = 7.
            Dim k As Integer = TopRow + (Point.Y - RowsTop) \ RowHeight
            If k < rows.Count Then Return rows(k)
            Return Nothing
        End Function

        ''' <summary>The width that shows the header and every shown cell of column Index.</summary>
        Public Function GetAutoColumnWidth(ByVal Index As Integer) As Integer
            Dim w As Integer
            ' Header text plus 6 pixels of padding; an empty header starts the width at 0.
            If lColumns(Index).Text.Length > 0 Then w = TextRenderer.MeasureText(lColumns(Index).Text, Font).Width + 6
            For Each n As TreeListNode In GetRows()
                If Index = 0 Then
                    ' Tree column: one Indent per level plus one for the glyph, then the image and
                    ' the text, the same offsets DrawRow uses. For a level-1 node with no
                    ' ImageList and 40-pixel text that is 2 * 16 + 0 + 40 + 4 = 76.
                    w = Math.Max(w, (n.Level + 1) * Indent + ImageWidth + TextRenderer.MeasureText(n.Text, Font).Width + 4)
                ElseIf Index <= n.SubItems.Count Then
                    ' Only rows that have a sub-item for this column count; the others leave w
                    ' unchanged.
                    w = Math.Max(w, TextRenderer.MeasureText(n.SubItems(Index - 1).Text, Font).Width + 6)
                End If
            Next
            Return w
        End Function

        Public Sub PerformeAutoSizeOfColumn(ByVal Index As Integer)
            ' Setting Width goes through the column's setter, which asks this control to lay out
            ' again.
            lColumns(Index).Width = GetAutoColumnWidth(Index)
        End Sub

        Protected Sub SetEditedObject(ByVal Node As TreeListNode)
            ' Sets the edited node without opening the editor or touching lEditorOpen.
            lEdited = Node
        End Sub

        ''' <summary>
        ''' Hook called by EndEditing after a committed edit; does nothing unless overridden.
        ''' </summary>
        Protected Overridable Sub OnAfterEdit(ByVal aE As AfterEditEventArgs)
        End Sub

        ''' <summary>
        ''' Hook reached from TreeListNode.Expand through RaiseAfterExpand, after the node is
        ''' already expanded.
        ''' </summary>
        Protected Overridable Sub OnAfterExpand(ByVal aE As TreeListViewEventArgs)
        End Sub

        Protected Overridable Sub OnAfterCollapse(ByVal aE As TreeListViewEventArgs)
        End Sub

#End Region

#Region "Friend plumbing"

        ''' <summary>Lays out the scroll bar and redraws, unless between BeginUpdate and EndUpdate.</summary>
        Friend Sub Changed()
            ' Control's constructor resizes before this class's fields exist.
            If lColumns Is Nothing OrElse lUpdating > 0 Then Exit Sub
            ' Counts the whole rows that fit below the header. With ClientSize.Height 200, border
            ' 1, Font.Height 13 (header 19, RowsTop 20) and RowHeight 17, this is (200 - 1 - 20) \
            ' 17 = 10.
            Dim visible As Integer = (ClientSize.Height - BorderWidth - RowsTop) \ RowHeight
            Dim count As Integer = GetRows().Count
            If visible > 0 AndAlso count > visible Then
                ' Placed against the right border, from the top of the rows to the bottom border,
                ' so it never covers the header.
                ScrollBar.SetBounds(ClientSize.Width - BorderWidth - ScrollBar.Width, RowsTop, ScrollBar.Width, ClientSize.Height - BorderWidth - RowsTop)
                ' With Maximum count - 1 and LargeChange visible, the highest value the user can
                ' reach is count - visible: 50 rows with 10 visible give 40.
                ScrollBar.Maximum = count - 1
                ScrollBar.LargeChange = visible
                ' Pulls the view back when rows were removed or collapsed, so no empty space shows
                ' below the last row.
                If ScrollBar.Value > count - visible Then ScrollBar.Value = count - visible
                ScrollBar.Visible = True
            Else
                ' With no scroll bar every row is drawn from the first; the reset keeps Value
                ' consistent with that.
                ScrollBar.Value = 0
                ScrollBar.Visible = False
            End If
            Invalidate()
        End Sub

        Friend Sub RaiseAfterExpand(ByVal Node As TreeListNode)
            OnAfterExpand(New TreeListViewEventArgs(Node))
        End Sub

        Friend Sub RaiseAfterCollapse(ByVal Node As TreeListNode)
            OnAfterCollapse(New TreeListViewEventArgs(Node))
        End Sub

        Friend Sub SelectNode(ByVal Node As TreeListNode, ByVal Value As Boolean)
            If Value Then
                ' Setting True replaces the selection instead of adding to it.
                lSelected.Clear()
                lSelected.Add(Node)
            Else
                lSelected.Remove(Node)
            End If
            ' Selection changes only the row colours, so no layout pass is needed.
            Invalidate()
        End Sub

        Friend Function ColumnBounds(ByVal Column As ContainerColumnHeader) As Rectangle
            ' Adds up the widths of the shown columns before this one, starting after the left
            ' border; hidden columns add 0 and get width 0 themselves.
            Dim x As Integer = BorderWidth
            For Each c As ContainerColumnHeader In lColumns
                If c Is Column Then Exit For
                If Not c.Hidden Then x += c.Width
            Next
            ' Top and height are the header's; callers that draw rows use only X and the width.
            Return New Rectangle(x, BorderWidth, If(Column.Hidden, 0, Column.Width), HeaderHeight)
        End Function

        ''' <summary>Index of the shown column that holds client X, -1 outside every column.</summary>
        Friend Function ColumnIndexAt(ByVal X As Integer) As Integer
            For i As Integer = 0 To lColumns.Count - 1
                Dim r As Rectangle = ColumnBounds(lColumns(i))
                ' Hidden columns have width 0, so no X falls inside them and they are skipped.
                If X >= r.Left AndAlso X < r.Right Then Return i
            Next
            Return -1
        End Function

        ''' <summary>Opens the editor over the node's text (SubItemIndex -1) or over one of its sub-items.</summary>
        Friend Sub BeginEditing(ByVal Node As TreeListNode, ByVal SubItemIndex As Integer, ByVal Options As EditOption)
            ' Commits any edit still open before a new one starts.
            EndEditing(False)
            Dim k As Integer = GetRows().IndexOf(Node)
            ' Stops when the node is not shown (collapsed away or not in this control) or the
            ' target column does not exist. SubItemIndex -1 needs column 0; sub-item k needs
            ' column k + 1.
            If k = -1 OrElse lColumns.Count <= SubItemIndex + 1 Then Exit Sub
            Dim r As Rectangle = ColumnBounds(lColumns(SubItemIndex + 1))
            Dim x As Integer = r.X
            If SubItemIndex = -1 Then
                ' Skips the indent, glyph and image so the editor covers only the node's text,
                ' matching where DrawRow starts it.
                x += (Node.Level + 1) * Indent + ImageWidth
                Node.EditedSubItem = Nothing
                Editor.Text = Node.Text
            Else
                Node.EditedSubItem = Node.SubItems(SubItemIndex)
                Editor.Text = Node.EditedSubItem.Text
            End If
            ' Falls back to 32767 when no usable limit is given.
            Editor.MaxLength = If(Options Is Nothing OrElse Options.MaxLength <= 0, 32767, Options.MaxLength)
            Editor.Font = Font
            ' The top follows the row's position relative to the first shown row; the width is
            ' what remains of the column, at least 20 pixels.
            Editor.SetBounds(x, RowsTop + (k - TopRow) * RowHeight, Math.Max(r.Right - x, 20), RowHeight)
            lEdited = Node
            lEditorOpen = True
            Editor.Visible = True
            ' Focus moves to the editor so typing goes there, and a click elsewhere raises its
            ' Leave.
            Editor.Focus()
            Editor.SelectAll()
        End Sub

        ''' <summary>Closes the editor. Unless cancelled, the text goes into the cell and OnAfterEdit gets the old text (Nothing when it was empty).</summary>
        Friend Sub EndEditing(ByVal Cancel As Boolean)
            If Not lEditorOpen Then Exit Sub
            ' Cleared first: hiding the focused editor raises Leave, which calls back here.
            lEditorOpen = False
            Dim node As TreeListNode = lEdited
            ' Nothing means the node's own Text was being edited.
            Dim subItem As ContainerListViewObject.ContainerListViewSubItem = node.EditedSubItem
            Dim hadFocus As Boolean = Editor.Focused
            Editor.Visible = False
            ' Hands focus back to the control only when the editor held it, so closing from code
            ' does not pull focus from elsewhere.
            If hadFocus Then Focus()
            If Not Cancel Then
                Dim oldValue As String
                If subItem Is Nothing Then
                    oldValue = node.Text
                    node.Text = Editor.Text
                Else
                    oldValue = subItem.Text
                    subItem.Text = Editor.Text
                End If
                If oldValue = "" Then oldValue = Nothing
                OnAfterEdit(New AfterEditEventArgs(node, oldValue))
            End If
            ' An OnAfterEdit override may have opened a new edit; clearing only when no editor is
            ' open keeps that new edit's node.
            If Not lEditorOpen Then
                node.EditedSubItem = Nothing
                lEdited = Nothing
            End If
        End Sub

#End Region

#Region "Layout"

        Private ReadOnly Property BorderWidth() As Integer
            Get
                Select Case lBorderStyle
                    ' Border thickness in pixels; every layout position is offset by it.
                    Case Enums.BorderStyle_PA.FixedSingle : Return 1
                    Case Enums.BorderStyle_PA.Fixed3D : Return 2
                    Case Else : Return 0
                End Select
            End Get
        End Property

        Private ReadOnly Property HeaderHeight() As Integer
            Get
                ' Font height plus 6 pixels of padding.
                Return Font.Height + 6
            End Get
        End Property

        Private ReadOnly Property RowsTop() As Integer
            Get
                Return BorderWidth + HeaderHeight
            End Get
        End Property

        Private ReadOnly Property RowHeight() As Integer
            Get
                ' Tall enough for the taller of text and image, plus 4 pixels of padding.
                Return Math.Max(Font.Height, If(lImageList Is Nothing, 0, lImageList.ImageSize.Height)) + 4
            End Get
        End Property

        Private ReadOnly Property ImageWidth() As Integer
            Get
                ' Image width plus a 2-pixel gap before the text; 0 without an ImageList.
                Return If(lImageList Is Nothing, 0, lImageList.ImageSize.Width + 2)
            End Get
        End Property

        Private ReadOnly Property TopRow() As Integer
            Get
                ' A hidden scroll bar means the list starts at the first row, whatever its Value.
                Return If(ScrollBar.Visible, ScrollBar.Value, 0)
            End Get
        End Property

        ''' <summary>The shown nodes, top to bottom: roots and the children of expanded nodes.</summary>
        Private Function GetRows() As List(Of TreeListNode)
            Dim rows As New List(Of TreeListNode)
            ' Depth-first walk: each node is followed by its descendants when it is expanded, so
            ' the list order is the on-screen order.
            AddRows(lNodes, rows)
            Return rows
        End Function

        Private Shared Sub AddRows(ByVal Nodes As Collections.TreeListNodeCollection, ByVal Rows As List(Of TreeListNode))
            For Each n As TreeListNode In Nodes
                Rows.Add(n)
                If n.IsExpanded Then AddRows(n.Nodes, Rows)
            Next
        End Sub

#End Region

#Region "Painting"

        Private Shared Function CellFlags(ByVal Align As HorizontalAlignment) As TextFormatFlags
            ' Left alignment needs no flag; the ellipsis cuts text that does not fit on a single
            ' line.
            Dim f As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis
            If Align = HorizontalAlignment.Center Then f = f Or TextFormatFlags.HorizontalCenter
            If Align = HorizontalAlignment.Right Then f = f Or TextFormatFlags.Right
            Return f
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            Dim b As Integer = BorderWidth
            ' Right edge for rows, leaving room for the scroll bar when it shows.
            Dim right As Integer = ClientSize.Width - b - If(ScrollBar.Visible, ScrollBar.Width, 0)
            g.Clear(BackColor)

            ' Clips header drawing to the header band inside the border.
            g.SetClip(Rectangle.FromLTRB(b, b, ClientSize.Width - b, RowsTop))
            For Each c As ContainerColumnHeader In lColumns
                If c.Hidden Then Continue For
                Dim r As Rectangle = ColumnBounds(c)
                If lVisualStyles AndAlso VisualStyleRenderer.IsSupported Then
                    Dim vr As New VisualStyleRenderer(VisualStyleElement.Header.Item.Normal)
                    vr.DrawBackground(g, r)
                Else
                    ControlPaint.DrawButton(g, r, ButtonState.Normal)
                End If
                ' Text is inset 2 pixels on each side of the header cell.
                TextRenderer.DrawText(g, c.Text, Font, Rectangle.Inflate(r, -2, 0), ForeColor, CellFlags(c.TextAlign))
            Next

            Dim rows As List(Of TreeListNode) = GetRows()
            Dim h As Integer = RowHeight
            Dim y As Integer = RowsTop
            Dim area As Rectangle = Rectangle.FromLTRB(b, RowsTop, right, ClientSize.Height - b)
            ' Starts at the first scrolled-to row and stops once a row would start below the
            ' drawing area; DrawRow clips a partly shown last row.
            For k As Integer = TopRow To rows.Count - 1
                If y >= area.Bottom Then Exit For
                DrawRow(g, rows(k), New Rectangle(b, y, right - b, h), area)
                y += h
            Next
            ' Clip reset so the border is drawn over the full client rectangle.
            g.ResetClip()

            If lBorderStyle = Enums.BorderStyle_PA.FixedSingle Then
                ControlPaint.DrawBorder(g, ClientRectangle, SystemColors.ControlDark, ButtonBorderStyle.Solid)
            ElseIf lBorderStyle = Enums.BorderStyle_PA.Fixed3D Then
                ControlPaint.DrawBorder3D(g, ClientRectangle, Border3DStyle.Sunken)
            End If
            MyBase.OnPaint(e)
        End Sub

        Private Sub DrawRow(ByVal g As Graphics, ByVal Node As TreeListNode, ByVal Row As Rectangle, ByVal Area As Rectangle)
            Dim selected As Boolean = lSelected.Contains(Node)
            ' An empty row colour falls back to the control's ForeColor.
            Dim fore As Color = If(Node.ForeColor.IsEmpty, ForeColor, Node.ForeColor)
            g.SetClip(Area)
            If selected Then
                ' The highlight spans the whole row across all columns, and selected text always
                ' uses HighlightText.
                g.FillRectangle(SystemBrushes.Highlight, Row)
                fore = SystemColors.HighlightText
            End If
            For i As Integer = 0 To lColumns.Count - 1
                Dim c As ContainerColumnHeader = lColumns(i)
                ' Column i shows sub-item i - 1, so a row with 2 sub-items draws only columns 0 to
                ' 2.
                If c.Hidden OrElse i > Node.SubItems.Count Then Continue For
                ' The cell rectangle is clipped to the rows area, so cells never spill into the
                ' header, border or scroll bar.
                Dim r As New Rectangle(ColumnBounds(c).X, Row.Y, c.Width, Row.Height)
                g.SetClip(Rectangle.Intersect(r, Area))
                If i = 0 Then
                    Dim x As Integer = r.X + Node.Level * Indent
                    If Node.Nodes.Count > 0 Then
                        ' The glyph box is 9 pixels (an 8 by 8 DrawRectangle covers 9), centred
                        ' vertically in the row and placed 4 pixels in from the level's indent.
                        Dim gx As Integer = x + 4, gy As Integer = r.Y + (r.Height - 9) \ 2
                        g.FillRectangle(SystemBrushes.Window, gx, gy, 8, 8)
                        g.DrawRectangle(SystemPens.ControlDark, gx, gy, 8, 8)
                        g.DrawLine(SystemPens.WindowText, gx + 2, gy + 4, gx + 6, gy + 4)
                        ' The horizontal bar always draws; the vertical one draws only when
                        ' collapsed, turning - into +.
                        If Not Node.IsExpanded Then g.DrawLine(SystemPens.WindowText, gx + 4, gy + 2, gx + 4, gy + 6)
                    End If
                    x += Indent
                    If lImageList IsNot Nothing Then
                        ' SelectedImageIndex is used only while selected and set; an index outside
                        ' the list's range draws nothing.
                        Dim img As Integer = If(selected AndAlso Node.SelectedImageIndex >= 0, Node.SelectedImageIndex, Node.ImageIndex)
                        If img >= 0 AndAlso img < lImageList.Images.Count Then
                            lImageList.Draw(g, x, r.Y + (r.Height - lImageList.ImageSize.Height) \ 2, img)
                        End If
                        x += ImageWidth
                    End If
                    TextRenderer.DrawText(g, Node.Text, Font, Rectangle.FromLTRB(x, r.Y, r.Right, r.Bottom), fore, CellFlags(HorizontalAlignment.Left))
                Else
                    Dim s As ContainerListViewObject.ContainerListViewSubItem = Node.SubItems(i - 1)
                    Dim sFore As Color = fore
                    If Not Node.UseItemStyleForSubItems Then
                        ' Colours with alpha 0, such as Transparent, fill nothing.
                        If Not s.BackColor.IsEmpty AndAlso s.BackColor.A > 0 Then
                            Using br As New SolidBrush(s.BackColor)
                                g.FillRectangle(br, r)
                            End Using
                        End If
                        ' Selected rows keep HighlightText even when the sub-item has its own
                        ' colour.
                        If Not selected AndAlso Not s.ForeColor.IsEmpty Then sFore = s.ForeColor
                    End If
                    TextRenderer.DrawText(g, s.Text, Font, Rectangle.Inflate(r, -2, 0), sFore, CellFlags(s.TextAlign))
                End If
            Next
        End Sub

#End Region

#Region "Input"

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            ' Taking focus makes an open editor lose it, which commits the edit through
            ' Editor_Leave.
            Focus()
            lDragNode = Nothing
            Dim n As TreeListNode = GetItemAt(e.Location)
            If n Is Nothing Then Exit Sub
            If n.Nodes.Count > 0 AndAlso lColumns.Count > 0 Then
                Dim gx As Integer = ColumnBounds(lColumns(0)).X + n.Level * Indent
                ' A hit on the glyph cell, one Indent wide at the node's level, toggles the node
                ' and neither selects it nor starts a drag.
                If e.X >= gx AndAlso e.X < gx + Indent Then
                    If n.IsExpanded Then n.Collapse() Else n.Expand()
                    Exit Sub
                End If
            End If
            SelectNode(n, True)
            lDragNode = n
            lDragStart = e.Location
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If lDragNode Is Nothing OrElse e.Button = MouseButtons.None Then Exit Sub
            Dim d As Size = SystemInformation.DragSize
            ' The drag box is centred on the press. With DragSize 4 by 4 and a press at (100, 50),
            ' the box spans (98, 48) to (102, 52), so a move to X = 102 leaves it.
            If Not New Rectangle(lDragStart.X - d.Width \ 2, lDragStart.Y - d.Height \ 2, d.Width, d.Height).Contains(e.Location) Then
                Dim n As TreeListNode = lDragNode
                ' Cleared before raising, so the handler's own mouse activity cannot raise a
                ' second drag for this press.
                lDragNode = Nothing
                RaiseEvent ItemDrag(Me, New TreeListViewItemDragEventArgs(e.Button, New TreeListNode() {n}))
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            lDragNode = Nothing
            MyBase.OnMouseUp(e)
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            If Not ScrollBar.Visible Then Exit Sub
            ' Each wheel event moves MouseWheelScrollLines rows in the direction of Delta,
            ' whatever its size; wheeling up lowers Value.
            Dim v As Integer = ScrollBar.Value - Math.Sign(e.Delta) * SystemInformation.MouseWheelScrollLines
            ' Clamped to the same top value Changed allows, count - visible.
            ScrollBar.Value = Math.Max(0, Math.Min(v, ScrollBar.Maximum - ScrollBar.LargeChange + 1))
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            ' The visible row count and the scroll bar bounds depend on the client size.
            Changed()
        End Sub

        Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
            MyBase.OnFontChanged(e)
            ' HeaderHeight and RowHeight are derived from the font.
            Changed()
        End Sub

        Private Sub ScrollBar_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ScrollBar.ValueChanged
            ' The editor's position was computed for the old first row, so the edit is committed
            ' before the rows move.
            EndEditing(False)
            Invalidate()
        End Sub

        Private Sub Editor_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Editor.KeyDown
            If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Escape Then
                ' Suppressed so the TextBox gets no key press for it; Escape cancels and Enter
                ' commits.
                e.SuppressKeyPress = True
                EndEditing(e.KeyCode = Keys.Escape)
            End If
        End Sub

        Private Sub Editor_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles Editor.Leave
            ' Losing focus to anything else commits the typed text.
            EndEditing(False)
        End Sub

#End Region

    End Class

End Namespace
