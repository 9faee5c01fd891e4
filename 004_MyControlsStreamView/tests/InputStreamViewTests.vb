Imports MyClasses
Imports MyClasses.DTVStream
Imports MyControls.StreamView
Imports MyControls.TreeListView

''' <summary>
''' Tests that fill an InputStreamView from packet collections and check the names, texts, colours
''' and column states of its rows; node names are a prefix plus a decimal PID, so ELM257 is PID
''' 0x101.
''' </summary>
Public Class InputStreamViewTests

    Private Shared Function Names(nodes As MyControls.TreeListView.Collections.TreeListNodeCollection) As String()
        ' Returns the Name of each node in collection order, so comparing it with an array checks
        ' both membership and order.
        Return nodes.Cast(Of TreeListNode).Select(Function(n) n.Name).ToArray()
    End Function

    ''' <summary>The view as a host drives it: every InputChanged is shown.</summary>
    Private Shared Function Host(packets As Collections.PacketCollection, rates() As UInt32, ByRef events As String) As InputStreamView
        Dim v As New InputStreamView With {.ShowSiTablesDetails = True, .ShowRates = True}
        ' The events are gathered in a local and copied out after Set, because a ByRef parameter
        ' cannot be used inside a lambda.
        Dim log As String = ""
        AddHandler v.InputChanged, Sub(s)
                                       log &= "I"
                                       ' The handler gets the raising view as s, so ShowStream
                                       ' builds the rows of that same view.
                                       s.ShowStream()
                                   End Sub
        AddHandler v.RateChanged, Sub(s) log &= "R"
        v.InputStream.Tag = "test"
        ' Set raises InputChanged and then RateChanged, which the first test records as "IR"; the
        ' rows exist only because the InputChanged handler above has already run by the time Set
        ' returns.
        v.InputStream.Set(packets, True, rates)
        events = log
        Return v
    End Function

    ''' <summary>
    ''' Pairs of a PID and its rate. The view shows each rate divided by one million with three
    ''' decimals, so 2000000 for 0x101 (257) appears as 2.000 on row ELM257.
    ''' </summary>
    Private Shared ReadOnly DvbRates() As UInt32 = Rates(&H101, 2000000, &H102, 128000, &H201, 64000, &H210, 10000, &H220, 5000, &H230, 3000, &H400, 1000)

    <Fact>
    Public Sub ShowStream_ShowsProgramsCatSiTablesAndUnreferencedPids()
        Dim events As String = Nothing
        Dim v As InputStreamView = Host(Dvb(), DvbRates, events)
        Assert.Equal("IR", events)
        ' GHT1024 is PID 0x400, which has a rate here but belongs to no program or table.
        Assert.Equal({"PAT", "CAT", "NIT", "SDT", "GHT1024"}, Names(v.Nodes))
        Dim pat As TreeListNode = v.Nodes("PAT")
        Assert.Equal("TS Id: 1", pat.SubItems(2).Text)
        Assert.Equal({"PMT1", "PMT2"}, Names(pat.Nodes))
        Dim p1 As TreeListNode = pat.Nodes("PMT1")
        ' The program row joins number and service name in its text; SubItems(0) holds the PMT
        ' PID, 256 = 0x100.
        Assert.Equal({"Prog. 1: One", "256", "Provider: P"}, {p1.Text, p1.SubItems(0).Text, p1.SubItems(2).Text})
        Assert.Equal({"ELM257", "ELM258"}, Names(p1.Nodes))
        Dim video As TreeListNode = p1.Nodes("ELM257")
        Assert.Equal({"Video with PCR", Format(2, "0.000"), "MPEG-2 stream"}, {video.Text, video.SubItems(1).Text, video.SubItems(2).Text})
        ' Program 2 lists its PCR on 0x210 (528), its stream on 0x201 (513) and its ECM on 0x220
        ' (544), in that order, with no sorting applied.
        Assert.Equal({"PCR528", "ELM513", "ECM544"}, Names(pat.Nodes("PMT2").Nodes))
        Assert.Equal("System Id: 2816", pat.Nodes("PMT2").Nodes("ECM544").SubItems(2).Text)
        Assert.Equal({"EMM 5602816"}, Names(v.Nodes("CAT").Nodes))
        Assert.False(v.Columns(2).Hidden)
        ' Column 2 is visible while details are shown; hiding details is then checked through
        ' column 3.
        v.ShowDetails = False
        Assert.True(v.Columns(3).Hidden)
        ' Cut before its PAT, the stream shows the tables that need none.
        Assert.Equal({"CAT", "GHT1024"}, Names(Host(Without(Dvb(), 0), DvbRates, Nothing).Nodes))
        ' PMTs the PAT does not list (as after a PAT change), of program 1 on 0x300 and of program
        ' 3, which the SDT names, change no program's rows.
        Dim stray As Collections.PacketCollection = Dvb(sdtService:=3)
        ' The extra PMT sections go on PIDs 0x300 and 0x310, which the PAT does not list.
        Add(stray, &H300, Section(2, 1, B(&HE3, 1, &HF0, 0, 2, &HE3, 1, &HF0, 0)))
        Add(stray, &H310, Section(2, 3, B(&HE3, &H11, &HF0, 0, 2, &HE3, &H11, &HF0, 0)))
        ' A fresh host for the altered stream, so the only difference from the first view is the
        ' stray PMTs.
        pat = Host(stray, DvbRates, Nothing).Nodes("PAT")
        Assert.Equal({"PCR528", "ELM513", "ECM544"}, Names(pat.Nodes("PMT2").Nodes))
        Assert.Equal({"PMT1", "PMT2"}, Names(pat.Nodes))
    End Sub

    <Fact>
    Public Sub Sort_ReordersProgramsAndStreamsByPid()
        Dim v As InputStreamView = Host(Dvb(), DvbRates, Nothing)
        ' Each Sorting change is followed by Sort, and the assertions read the order afterwards.
        v.Sorting = InputStreamView.SortOrdering.PIDDescending
        v.Sort()
        ' Descending PID puts PMT2 (512) before PMT1 (256), and inside program 1 puts 258 before
        ' 257.
        Assert.Equal({"PMT2", "PMT1"}, Names(v.Nodes("PAT").Nodes))
        Assert.Equal({"ELM258", "ELM257"}, Names(v.Nodes("PAT").Nodes("PMT1").Nodes))
        v.Sorting = InputStreamView.SortOrdering.PIDAscending
        v.Sort()
        Assert.Equal({"PMT1", "PMT2"}, Names(v.Nodes("PAT").Nodes))
        ' The next pass, in a new order, shows an input whose PAT no longer lists the expanded
        ' program 1.
        Dim only2 As Collections.PacketCollection = Without(Dvb(), 0)
        ' A new PID 0 section replaces the PAT that Without removed.
        Add(only2, 0, Section(0, 1, B(0, 2, &HE2, 0)))
        v.Sorting = InputStreamView.SortOrdering.PIDDescending
        ' Set on the same view raises InputChanged again, so the new stream is shown in the
        ' descending order set just before.
        v.InputStream.Set(only2, True, DvbRates)
        Assert.Equal({"PMT2"}, Names(v.Nodes("PAT").Nodes))
    End Sub

    <Fact>
    Public Sub Standard_SwitchShowsThatStandardsTables()
        Dim v As InputStreamView = Host(Atsc(), Rates(&H31, 1000), Nothing)
        ' Under the default DVB standard, only the PAT of the ATSC stream gets a row.
        Assert.Equal({"PAT"}, Names(v.Nodes))
        ' Changing Standard re-lays out the rows with no new Set, adding MGT, TVCT and STT.
        v.Standard = DTVStandard.ATSC
        Assert.Equal({"PAT", "MGT", "TVCT", "STT"}, Names(v.Nodes))
        Assert.Equal({"Prog. 1: ABCDEFG", "Digital TV"}, {v.Nodes("PAT").Nodes("PMT1").Text, v.Nodes("PAT").Nodes("PMT1").SubItems(2).Text})
        v.Standard = DTVStandard.DVB
        ' Switching back drops the ATSC tables again.
        Assert.Equal({"PAT"}, Names(v.Nodes))
        ' Cut before its PAT, an ATSC stream, with a TVCT or a CVCT, shows no table that needs one.
        For Each vct As Integer In {&HC8, &HC9}
            ' A fresh host on each pass, so no rows carry over from the previous VCT case.
            v = Host(Without(Atsc(vct:=vct), 0), Rates(&H31, 1000), Nothing)
            v.Standard = DTVStandard.ATSC
            ' Empty means not even a PAT row, since PID 0 has been cut out.
            Assert.Empty(v.Nodes)
        Next
    End Sub

    <Fact>
    Public Sub Sort_PlacesAPcrOnItsOwnPidInPidOrder()
        ' Rates() with no pairs: the order here depends only on PIDs.
        Dim v As InputStreamView = Host(PcrApart(), Rates(), Nothing)
        v.Sorting = InputStreamView.SortOrdering.PIDAscending
        v.Sort()
        ' The PCR on its own PID, 1312, is placed among the elementary streams by that PID: last
        ' in program 1, first in program 2 at 1552.
        Assert.Equal({"ELM1297", "ELM1298", "PCR1312"}, Names(v.Nodes("PAT").Nodes("PMT1").Nodes))
        Assert.Equal({"PCR1552", "ELM1553", "ELM1554"}, Names(v.Nodes("PAT").Nodes("PMT2").Nodes))
        v.Sorting = InputStreamView.SortOrdering.PIDDescending
        v.Sort()
        Assert.Equal({"PCR1312", "ELM1298", "ELM1297"}, Names(v.Nodes("PAT").Nodes("PMT1").Nodes))
        Assert.Equal({"ELM1554", "ELM1553", "PCR1552"}, Names(v.Nodes("PAT").Nodes("PMT2").Nodes))
    End Sub

    <Fact>
    Public Sub Mgt_ShowsTheEitItListsAndUpdatesItsRow()
        ' MGT test rates: 0x1D00 (7424) at 5000 shows as 0.005 on row EIT0.
        Dim v As InputStreamView = Host(Atsc(eit:=True), Rates(&H31, 1000, &H1D00, 5000, &H1FFB, 2000), Nothing)
        v.Standard = DTVStandard.ATSC
        Assert.Equal({"EIT0"}, Names(v.Nodes("MGT").Nodes))
        Dim eit As TreeListNode = v.Nodes("MGT").Nodes("EIT0")
        Assert.Equal({"EIT-0", "7424", Format(0.005, "0.000")}, {eit.Text, eit.SubItems(0).Text, eit.SubItems(1).Text})
        Assert.Equal(Color.Black, eit.SubItems(1).ForeColor)
        ' The same packets are set again without a rate for 0x1D00; eit is the node read before
        ' the call, so the following assertions pass only if that row is updated in place.
        v.InputStream.Set(v.InputStream.Packets, True, Rates(&H31, 1000, &H1FFB, 2000))
        Assert.Equal({"EIT0"}, Names(v.Nodes("MGT").Nodes))
        Assert.Equal(Format(0, "0.000"), eit.SubItems(1).Text)
        ' A zero rate is drawn in gray, against black while it had one.
        Assert.Equal(Color.Gray, eit.SubItems(1).ForeColor)
    End Sub

    ''' <summary>The example host: opens the packets as a .ts file through its File > Open code; returns its two views.</summary>
    Private Shared Function Open(f As StreamViewExample.frmStreamView, packets As Collections.PacketCollection) As (Input As InputStreamView, Output As OutputStreamView)
        Dim file As String = IO.Path.GetTempFileName()
        ' The packets go to a real file, so the form's own open path parses them.
        IO.File.WriteAllBytes(file, packets.GetBytes())
        ' OpenStream is not public, so it is reached through reflection; a rename breaks this at
        ' run time, not at compile time.
        f.GetType.GetMethod("OpenStream", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {file})
        Dim split As SplitContainer = f.Controls.OfType(Of SplitContainer).First()
        ' Views are found by position: the first SplitContainer, the first control of each panel.
        ' Assigning to the typed tuple narrows each Control, which throws InvalidCastException if
        ' the layout changes.
        Return (split.Panel1.Controls(0), split.Panel2.Controls(0))
    End Function

    <Fact>
    Public Sub FileOpen_ShowsOnlyTheNewFilesRows()
        Dim first, second As New Collections.PacketCollection
        For Each p As Packet In Dvb()
            If p.PID <> &H200 Then first.Add(p)
            ' Both files leave out 0x200; the second also leaves out 0x11, the DVB SDT PID, so it
            ' has no SDT.
            If p.PID <> &H200 AndAlso p.PID <> &H11 Then second.Add(p)
        Next
        ' Program 2 carries MPEG-2 video 0x201, crypted in the first file and in clear in the
        ' second, which has no SDT; unreferenced 0x400 and 0x401 in the first, 0x401 at twice the
        ' rate in the second.
        Add(first, &H200, Section(2, 2, B(&HE2, &H10, &HF0, 6, 9, 4, &HB, 0, &HE2, &H20, 2, &HE2, 1, &HF0, 0)))
        Add(second, &H200, Section(2, 2, B(&HE2, &H10, &HF0, 0, 2, &HE2, 1, &HF0, 0)))
        Add(first, &H400, B(0))
        Add(first, &H401, B(0))
        Add(second, &H401, B(0))
        ' Two packets of 0x401 in the second file against one in the first.
        Add(second, &H401, B(0))
        Using f As New StreamViewExample.frmStreamView
            Open(f, first)
            ' The second file is opened on the same form right after the first; the assertions
            ' check that no row of the first remains.
            Dim v As InputStreamView = Open(f, second).Input
            Assert.Equal({"PAT", "CAT", "NIT", "GHT1025"}, Names(v.Nodes))
            ' With no rate table the rate comes from the packets: two 188-byte packets are 3008
            ' bits, shown as 3008 / 1000000 = 0.003.
            Assert.Equal(Format(2 * 188 * 8 / 1000000, "0.000"), v.Nodes("GHT1025").SubItems(1).Text)
            Dim p1 As TreeListNode = v.Nodes("PAT").Nodes("PMT1"), p2 As TreeListNode = v.Nodes("PAT").Nodes("PMT2")
            ' Without an SDT, program 1's row has no name and an empty provider cell.
            Assert.Equal({"Prog. 1", ""}, {p1.Text, p1.SubItems(2).Text})
            ' The ECM row program 2 had in the first file is gone.
            Assert.Equal({"PCR528", "ELM513"}, Names(p2.Nodes))
            Assert.Equal("MPEG-2 stream", p2.Nodes("ELM513").SubItems(2).Text)
        End Using
    End Sub

    <Fact>
    Public Sub SortMenu_OrdersBothViews()
        Using f As New StreamViewExample.frmStreamView
            Dim views = Open(f, Dvb())
            ' Program 1 is copied into the output before sorting, so both views have streams to
            ' order.
            views.Output.DoDrop(New DragData With {.Element = views.Input.InputStream.PMTs.GetByProgramN(1)(0), .Input = views.Input.InputStream})
            ' The sort item is found by position: the third top-level menu, at the drop-down index
            ' equal to PIDDescending (2), so the menu order must follow the enum.
            CType(f.MainMenuStrip.Items(2), ToolStripMenuItem).DropDownItems(InputStreamView.SortOrdering.PIDDescending).PerformClick()
            Assert.Equal({"ELM258", "ELM257"}, Names(views.Input.Nodes("PAT").Nodes("PMT1").Nodes))
            ' Output rows pad PIDs to four digits (ELM0258), while input rows do not.
            Assert.Equal({"ELM0258", "ELM0257"}, Names(views.Output.Nodes("PAT").Nodes(0).Nodes))
        End Using
    End Sub

    '''<summary>A test view that presses the left button on a row and moves past the drag threshold.</summary>
    Private Class MouseView
        Inherits InputStreamView
        Public Sub DragRow(node As TreeListNode)
            ' Scans every pixel row at x = 100 and takes the first y whose row is node; fails with
            ' InvalidOperationException if the row is not visible.
            Dim y As Integer = Enumerable.Range(0, Height).First(Function(k) GetItemAt(New Point(100, k)) Is node)
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, 100, y, 0))
            ' Moving 40 pixels with the button down goes past the drag threshold; a subclass is
            ' used because OnMouseDown and OnMouseMove are protected.
            OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, 140, y, 0))
        End Sub
    End Class

    <Fact>
    Public Sub ItemDrag_OfAProgramStartsADragCarryingItsPmtAndInput()
        ' Written on the UI thread and read only after Join returns.
        Dim v As MouseView = Nothing, got As DragData = Nothing, failure As Exception = Nothing
        ' The view itself receives the drag: it keeps the data and cancels. Inside the drag loop
        ' a timer moves the pointer over it (timers tick only under Application.Run). The loop
        ' runs on its own thread, so a drag that never ends fails the test instead of hanging it.
        Dim ui As New Threading.Thread(
            Sub()
                v = New MouseView With {.Dock = DockStyle.Fill, .AllowDrop = True}
                AddHandler v.DragEnter, Sub(s, e) got = e.Data.GetData(GetType(DragData))
                ' Cancelling ends the drag loop, so DragRow returns and the Shown handler can
                ' close the form.
                AddHandler v.QueryContinueDrag, Sub(s, e) e.Action = DragAction.Cancel
                AddHandler v.InputChanged, Sub(s) s.ShowStream()
                Dim t As New Timer With {.Interval = 50}
                ' A Windows Forms timer ticks on the UI thread's message loop; the TickCount term
                ' shifts y by up to six pixels, so successive ticks usually set a different point.
                AddHandler t.Tick, Sub() Cursor.Position = v.PointToScreen(New Point(200, 60 + Environment.TickCount Mod 7))
                ' A fixed on-screen location, so cursor positions map onto the view.
                Using f As New Form With {.Size = New Size(500, 400), .StartPosition = FormStartPosition.Manual, .Location = New Point(700, 500)}
                    f.Controls.Add(v)
                    AddHandler f.Shown, Sub()
                                            Try
                                                v.InputStream.Set(Dvb(), True, DvbRates)
                                                t.Start()
                                                v.DragRow(v.Nodes("PAT").Nodes("PMT2"))
                                            Catch ex As Exception
                                                ' An exception on this thread would not reach the
                                                ' test runner, so it is kept and rethrown after
                                                ' Join.
                                                failure = ex
                                            End Try
                                            t.Stop()
                                            ' Stop and Close run on success or failure, ending
                                            ' Application.Run and the thread.
                                            f.Close()
                                        End Sub
                    Application.Run(f)
                End Using
            End Sub) With {.IsBackground = True}
        ui.Start()
        ' Join returns False after 30 seconds if the drag loop never ended.
        Assert.True(ui.Join(30000), "the drag did not end")
        If failure IsNot Nothing Then Throw failure
        Assert.NotNull(got)
        Assert.Same(v.InputStream, got.Input)
        Assert.Equal(2, CType(got.Element, MPEGTables.PMT).ProgramNumber)
        ' Dragging a program row carries its PMT options with IsExpanded set.
        Assert.True(got.PmtOptions.IsExpanded)
    End Sub

End Class
