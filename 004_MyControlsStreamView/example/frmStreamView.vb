Imports MyClasses
Imports MyControls.StreamView

''' <summary>
''' The host of the two stream views: opens a .ts file into the input view (the file named on the
''' command line first), lets the user pick the standard and the sort order, compose the output
''' by dragging programs and streams to the output view, duplicate and remove its programs, and
''' save it as a .ts file.
''' </summary>
Public Class frmStreamView
    Inherits Form

    Friend WithEvents InputView As New InputStreamView
    Friend WithEvents OutputView As New OutputStreamView
    Private WithEvents mnuOpen As New ToolStripMenuItem("&Open...")
    Private WithEvents mnuSave As New ToolStripMenuItem("&Save output...")
    Private WithEvents mnuDuplicate As New ToolStripMenuItem("&Duplicate...")
    Private WithEvents mnuRemove As New ToolStripMenuItem("&Remove")
    Private WithEvents mnuDVB As New ToolStripMenuItem("&DVB")
    Private WithEvents mnuATSC As New ToolStripMenuItem("&ATSC")
    Private ReadOnly mnuSort As New ToolStripMenuItem("&Sort")
    Private ReadOnly split As New SplitContainer With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "Stream views"
        Size = New Size(1100, 600)
        InputView.Dock = DockStyle.Fill
        InputView.ShowRates = True
        OutputView.Dock = DockStyle.Fill
        OutputView.AllowDrop = True
        split.Panel1.Controls.Add(InputView)
        split.Panel2.Controls.Add(OutputView)
        Dim menu As New MenuStrip
        Dim mnuFile As New ToolStripMenuItem("&File")
        mnuFile.DropDownItems.Add(mnuOpen)
        mnuFile.DropDownItems.Add(mnuSave)
        mnuFile.DropDownItems.Add("E&xit", Nothing, Sub() Close())
        Dim mnuStandard As New ToolStripMenuItem("S&tandard")
        mnuStandard.DropDownItems.AddRange({mnuDVB, mnuATSC})
        mnuDVB.Checked = True
        For Each order As InputStreamView.SortOrdering In [Enum].GetValues(GetType(InputStreamView.SortOrdering))
            Dim item As New ToolStripMenuItem(order.ToString) With {.Tag = order, .Checked = order = InputStreamView.SortOrdering.None}
            AddHandler item.Click, AddressOf mnuSortOrder_Click
            mnuSort.DropDownItems.Add(item)
        Next
        Dim mnuProgram As New ToolStripMenuItem("&Program")
        mnuProgram.DropDownItems.AddRange({mnuDuplicate, mnuRemove})
        menu.Items.AddRange({mnuFile, mnuStandard, mnuSort, mnuProgram})
        Controls.Add(split)
        Controls.Add(menu)
        MainMenuStrip = menu
    End Sub

    Private Sub frmStreamView_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        split.SplitterDistance = split.Width \ 2
        Dim args() As String = Environment.GetCommandLineArgs()
        If args.Length > 1 Then OpenStream(args(1))
    End Sub

    ''' <summary>
    ''' Reads the file and hands it to the input view, emptied first: a new file is a new stream,
    ''' so no row of the previous file stays. The rates are the host's part: each PID's
    ''' packets are counted over the file taken as one second of stream, in bit/s.
    ''' </summary>
    Private Sub OpenStream(ByVal path As String)
        Dim packets As New DTVStream.Collections.PacketCollection
        packets.FromTSFile(path)
        Dim rates(&H1FFF) As UInt32
        For Each p As DTVStream.Packet In packets
            rates(p.PID) += 188UI * 8UI
        Next
        InputView.InputStream.Tag = IO.Path.GetFileName(path)
        InputView.Nodes.Clear()
        InputView.InputStream.Set(packets, True, rates)
        Text = "Stream views - " & IO.Path.GetFileName(path)
    End Sub

    ''' <summary>
    ''' Every new parse of the input (a new file or a standard switch) is shown.
    ''' </summary>
    Private Sub InputView_InputChanged(sender As InputStreamView) Handles InputView.InputChanged
        InputView.ShowStream()
    End Sub

    Private Sub mnuOpen_Click(sender As Object, e As EventArgs) Handles mnuOpen.Click
        Using dlg As New OpenFileDialog With {.Filter = "Transport streams (*.ts)|*.ts|All files|*.*"}
            If dlg.ShowDialog(Me) = DialogResult.OK Then OpenStream(dlg.FileName)
        End Using
    End Sub

    Private Sub mnuStandard_Click(sender As Object, e As EventArgs) Handles mnuDVB.Click, mnuATSC.Click
        mnuDVB.Checked = sender Is mnuDVB
        mnuATSC.Checked = sender Is mnuATSC
        Dim standard As DTVStream.DTVStandard = If(mnuATSC.Checked, DTVStream.DTVStandard.ATSC, DTVStream.DTVStandard.DVB)
        OutputView.Standard = standard
        InputView.Standard = standard
    End Sub

    Private Sub mnuSortOrder_Click(sender As Object, e As EventArgs)
        For Each item As ToolStripMenuItem In mnuSort.DropDownItems
            item.Checked = item Is sender
        Next
        InputView.Sorting = CType(sender, ToolStripMenuItem).Tag
        InputView.Sort()
        OutputView.Sorting = CType(sender, ToolStripMenuItem).Tag
        OutputView.Sort()
    End Sub

    Private Sub OutputView_DragOver(sender As Object, e As DragEventArgs) Handles OutputView.DragEnter, OutputView.DragOver
        e.Effect = If(e.Data.GetDataPresent(GetType(DragData)), DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    ''' <summary>
    ''' A program is dropped as it is; a stream or an unreferenced PID goes to the program under
    ''' the drop point.
    ''' </summary>
    Private Sub OutputView_DragDrop(sender As Object, e As DragEventArgs) Handles OutputView.DragDrop
        Dim data As DragData = e.Data.GetData(GetType(DragData))
        If data Is Nothing Then Exit Sub
        If Not TypeOf data.Element Is DTVStream.MPEGTables.PMT Then
            Dim node As MyControls.TreeListView.TreeListNode = OutputView.GetItemAt(OutputView.PointToClient(New Point(e.X, e.Y)))
            Do While node IsNot Nothing AndAlso Not node.Name.StartsWith("PMT")
                node = node.ParentNode
            Loop
            If node Is Nothing Then Exit Sub
            data.DataOptions.ToPMT = OutputView.GetDvbItemOf(node)
        End If
        OutputView.DoDrop(data)
    End Sub

    ''' <summary>
    ''' The output view raises these after changing its tables; the host shows the change.
    ''' </summary>
    Private Sub OutputView_ElementaryStreamAdded(TargetPMT As DTVStream.MPEGTables.PMT, newProg As DTVStream.MPEGTables.PMT.ProgramDefinition) Handles OutputView.ElementaryStreamAdded
        OutputView.Refresh(TargetPMT)
    End Sub

    ''' <summary>
    ''' An unreferenced PID dropped on a program is added to it under the stream type the user gives.
    ''' </summary>
    Private Sub OutputView_GhostAdding(Ghost As DTVStream.Ghost, From As String, TargetPMT As DTVStream.MPEGTables.PMT, ServiceType As Byte) Handles OutputView.GhostAdding
        Dim streamType As Byte
        If Not Byte.TryParse(InputBox("Stream type of PID " & Ghost.PID & ":", "Add PID", ""), streamType) Then Exit Sub
        AddGhost(OutputView, Ghost, From, TargetPMT, streamType)
    End Sub

    ''' <summary>
    ''' Adds the ghost's PID to the program as an elementary stream of the given type, tagged with its
    ''' source as dropped streams are, and shows the program again.
    ''' </summary>
    Public Shared Sub AddGhost(View As OutputStreamView, Ghost As DTVStream.Ghost, From As String, TargetPMT As DTVStream.MPEGTables.PMT, StreamType As Byte)
        Dim definition As New DTVStream.MPEGTables.PMT.ProgramDefinition With {.ElementaryPID = Ghost.PID, .StreamType = StreamType, .Rate = Ghost.Rate}
        definition.Tag = New DTVStream.MPEGTables.PMT.DefinitonTag With {.From = From, .SourcePID = Ghost.PID}
        TargetPMT.ProgramDefinitions.Add(definition)
        View.Refresh(TargetPMT)
    End Sub

    Private Sub OutputView_AfterEdit(Item As Object, EditType As OutputStreamView.EditedItemType, OldValue As UShort) Handles OutputView.AfterEdit
        OutputView.Refresh()
    End Sub

    ''' <summary>
    ''' Copies the selected output program under the PID and program number the user gives.
    ''' </summary>
    Private Sub mnuDuplicate_Click(sender As Object, e As EventArgs) Handles mnuDuplicate.Click
        Dim pmt As DTVStream.MPEGTables.PMT = TryCast(OutputView.SelectedItem, DTVStream.MPEGTables.PMT)
        If pmt Is Nothing Then Exit Sub
        Dim pid, programNumber As UShort
        If Not UShort.TryParse(InputBox("PID of the copy:", "Duplicate", ""), pid) Then Exit Sub
        If Not UShort.TryParse(InputBox("Program number of the copy:", "Duplicate", ""), programNumber) Then Exit Sub
        OutputView.DuplicatePMT(pmt, pid, programNumber)
    End Sub

    Private Sub mnuRemove_Click(sender As Object, e As EventArgs) Handles mnuRemove.Click
        If OutputView.SelectedItems.Count > 0 Then OutputView.RemoveSelectedPMT()
    End Sub

    ''' <summary>
    ''' Builds the output's packets (PAT, CAT, SI tables and PMTs) and writes them to a .ts file.
    ''' </summary>
    Private Sub mnuSave_Click(sender As Object, e As EventArgs) Handles mnuSave.Click
        Using dlg As New SaveFileDialog With {.Filter = "Transport streams (*.ts)|*.ts|All files|*.*"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            OutputView.BuildPackets(False)
            IO.File.WriteAllBytes(dlg.FileName, OutputView.OutputStream.Packets.GetBytes())
        End Using
    End Sub

End Class
