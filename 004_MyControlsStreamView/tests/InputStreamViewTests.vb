Imports MyClasses
Imports MyClasses.DTVStream
Imports MyControls.StreamView
Imports MyControls.TreeListView

Public Class InputStreamViewTests

#Region "A transport stream made here: one packet per PSI section"

    Private Shared Function B(ParamArray v() As Integer) As Byte()
        Return v.Select(Function(x) CByte(x)).ToArray()
    End Function

    ''' <summary>A long-form section (version 0, current) with its CRC-32.</summary>
    Private Shared Function Section(tid As Integer, ext As Integer, body As Byte()) As Byte()
        Dim s As New List(Of Byte)(B(tid, &HB0 Or ((body.Length + 9) >> 8), (body.Length + 9) And &HFF, ext >> 8, ext And &HFF, &HC1, 0, 0))
        s.AddRange(body)
        Dim crc As UInteger = &HFFFFFFFFUI
        For Each x As Byte In s
            crc = crc Xor (CUInt(x) << 24)
            For i As Integer = 1 To 8
                crc = If((crc And &H80000000UI) <> 0, (crc << 1) Xor &H4C11DB7UI, crc << 1)
            Next
        Next
        s.AddRange(B(crc >> 24, (crc >> 16) And &HFF, (crc >> 8) And &HFF, crc And &HFF))
        Return s.ToArray()
    End Function

    Private Shared Sub Add(pk As Collections.PacketCollection, pid As Integer, sec As Byte())
        Dim p() As Byte = Enumerable.Repeat(CByte(&HFF), 188).ToArray()
        Array.Copy(B(&H47, &H40 Or (pid >> 8), pid And &HFF, &H10, 0), p, 5)
        Array.Copy(sec, 0, p, 5, sec.Length)
        pk.Add(New Packet(p))
    End Sub

    ''' <summary>
    ''' DVB, TS id 1: program 1 (PMT 0x100: video 0x101 with PCR, audio 0x102) named "One" by
    ''' provider "P" in the SDT; program 2 (PMT 0x200: private data 0x201, PCR 0x210, ECM 0x220
    ''' of CA system 0x0B00); CAT with EMM 0x230; NIT; PID 0x400 carried but announced nowhere.
    ''' </summary>
    Private Shared Function Dvb() As Collections.PacketCollection
        Dim pk As New Collections.PacketCollection
        Add(pk, 0, Section(0, 1, B(0, 1, &HE1, 0, 0, 2, &HE2, 0)))
        Add(pk, &H100, Section(2, 1, B(&HE1, 1, &HF0, 0, 2, &HE1, 1, &HF0, 0, 3, &HE1, 2, &HF0, 0)))
        Add(pk, &H200, Section(2, 2, B(&HE2, &H10, &HF0, 6, 9, 4, &HB, 0, &HE2, &H20, 6, &HE2, 1, &HF0, 0)))
        Add(pk, 1, Section(1, &HFFFF, B(9, 4, &HB, 0, &HE2, &H30)))
        Add(pk, &H10, Section(&H40, 5, B(&HF0, 0, &HF0, 0)))
        Add(pk, &H11, Section(&H42, 1, B(0, 1, &HFF, 0, 1, &HFC, &H80, 9, &H48, 7, 1, 1, AscW("P"), 3, AscW("O"), AscW("n"), AscW("e"))))
        Return pk
    End Function

    ''' <summary>
    ''' ATSC, TS id 1: program 1 (PMT 0x30, video 0x31 with PCR); on 0x1FFB an MGT listing the
    ''' TVCT, a TVCT with channel "ABCDEFG" 7.1 for program 1, and an STT.
    ''' </summary>
    Private Shared Function Atsc() As Collections.PacketCollection
        Dim pk As New Collections.PacketCollection
        Add(pk, 0, Section(0, 1, B(0, 1, &HE0, &H30)))
        Add(pk, &H30, Section(2, 1, B(&HE0, &H31, &HF0, 0, 2, &HE0, &H31, &HF0, 0)))
        Add(pk, &H1FFB, Section(&HC7, 0, B(0, 0, 1, 0, 0, &HFF, &HFB, &HE0, 0, 0, 0, &H40, &HF0, 0, &HF0, 0)))
        Dim channel As New List(Of Byte)(Text.Encoding.BigEndianUnicode.GetBytes("ABCDEFG"))
        channel.AddRange(B(&HF0, 7 << 2, 1, 4, 0, 0, 0, 0, 0, 1, 0, 1, &HD, &HC2, 0, 1, &HFC, 0))
        Add(pk, &H1FFB, Section(&HC8, 1, B(0, 1).Concat(channel).Concat(B(&HFC, 0)).ToArray()))
        Add(pk, &H1FFB, Section(&HCD, 0, B(0, 0, 0, 0, 0, 18, &H60, 0)))
        Return pk
    End Function

#End Region

    ''' <summary>Rates in bit/s by PID, as a host passes them.</summary>
    Private Shared Function Rates(ParamArray pidRate() As Integer) As UInt32()
        Dim r(&H1FFF) As UInt32
        For i As Integer = 0 To pidRate.Length - 1 Step 2
            r(pidRate(i)) = CUInt(pidRate(i + 1))
        Next
        Return r
    End Function

    Private Shared Function Names(nodes As MyControls.TreeListView.Collections.TreeListNodeCollection) As String()
        Return nodes.Cast(Of TreeListNode).Select(Function(n) n.Name).ToArray()
    End Function

    ''' <summary>The view as a host drives it: every InputChanged is shown.</summary>
    Private Shared Function Host(packets As Collections.PacketCollection, rates() As UInt32, ByRef events As String) As InputStreamView
        Dim v As New InputStreamView With {.ShowSiTablesDetails = True, .ShowRates = True}
        Dim log As String = ""
        AddHandler v.InputChanged, Sub(s)
                                       log &= "I"
                                       s.ShowStream()
                                   End Sub
        AddHandler v.RateChanged, Sub(s) log &= "R"
        v.InputStream.Tag = "test"
        v.InputStream.Set(packets, True, rates)
        events = log
        Return v
    End Function

    Private Shared ReadOnly DvbRates() As UInt32 = Rates(&H101, 2000000, &H102, 128000, &H201, 64000, &H210, 10000, &H220, 5000, &H230, 3000, &H400, 1000)

    <Fact>
    Public Sub ShowStream_ShowsProgramsCatSiTablesAndUnreferencedPids()
        Dim events As String = Nothing
        Dim v As InputStreamView = Host(Dvb(), DvbRates, events)
        Assert.Equal("IR", events)
        Assert.Equal({"PAT", "CAT", "NIT", "SDT", "GHT1024"}, Names(v.Nodes))
        Dim pat As TreeListNode = v.Nodes("PAT")
        Assert.Equal("TS Id: 1", pat.SubItems(2).Text)
        Assert.Equal({"PMT1", "PMT2"}, Names(pat.Nodes))
        Dim p1 As TreeListNode = pat.Nodes("PMT1")
        Assert.Equal({"Prog. 1: One", "256", "Provider: P"}, {p1.Text, p1.SubItems(0).Text, p1.SubItems(2).Text})
        Assert.Equal({"ELM257", "ELM258"}, Names(p1.Nodes))
        Dim video As TreeListNode = p1.Nodes("ELM257")
        Assert.Equal({"Video with PCR", Format(2, "0.000"), "MPEG-2 stream"}, {video.Text, video.SubItems(1).Text, video.SubItems(2).Text})
        Assert.Equal({"PCR528", "ELM513", "ECM544"}, Names(pat.Nodes("PMT2").Nodes))
        Assert.Equal("System Id: 2816", pat.Nodes("PMT2").Nodes("ECM544").SubItems(2).Text)
        Assert.Equal({"EMM 5602816"}, Names(v.Nodes("CAT").Nodes))
        Assert.False(v.Columns(2).Hidden)
        v.ShowDetails = False
        Assert.True(v.Columns(3).Hidden)
    End Sub

    <Fact>
    Public Sub Sort_ReordersProgramsAndStreamsByPid()
        Dim v As InputStreamView = Host(Dvb(), DvbRates, Nothing)
        v.Sorting = InputStreamView.SortOrdering.PIDDescending
        v.Sort()
        Assert.Equal({"PMT2", "PMT1"}, Names(v.Nodes("PAT").Nodes))
        Assert.Equal({"ELM258", "ELM257"}, Names(v.Nodes("PAT").Nodes("PMT1").Nodes))
        v.Sorting = InputStreamView.SortOrdering.PIDAscending
        v.Sort()
        Assert.Equal({"PMT1", "PMT2"}, Names(v.Nodes("PAT").Nodes))
    End Sub

    <Fact>
    Public Sub Standard_SwitchShowsThatStandardsTables()
        Dim v As InputStreamView = Host(Atsc(), Rates(&H31, 1000), Nothing)
        Assert.Equal({"PAT"}, Names(v.Nodes))
        v.Standard = DTVStandard.ATSC
        Assert.Equal({"PAT", "MGT", "TVCT", "STT"}, Names(v.Nodes))
        Assert.Equal({"Prog. 1: ABCDEFG", "Digital TV"}, {v.Nodes("PAT").Nodes("PMT1").Text, v.Nodes("PAT").Nodes("PMT1").SubItems(2).Text})
        v.Standard = DTVStandard.DVB
        Assert.Equal({"PAT"}, Names(v.Nodes))
    End Sub

    '''<summary>A test view that presses the left button on a row and moves past the drag threshold.</summary>
    Private Class MouseView
        Inherits InputStreamView
        Public Sub DragRow(node As TreeListNode)
            Dim y As Integer = Enumerable.Range(0, Height).First(Function(k) GetItemAt(New Point(100, k)) Is node)
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, 100, y, 0))
            OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, 140, y, 0))
        End Sub
    End Class

    <Fact>
    Public Sub ItemDrag_OfAProgramStartsADragCarryingItsPmtAndInput()
        Dim v As MouseView = Nothing, got As DragData = Nothing, failure As Exception = Nothing
        ' The view itself receives the drag: it keeps the data and cancels. Inside the drag loop
        ' a timer moves the pointer over it (timers tick only under Application.Run). The loop
        ' runs on its own thread, so a drag that never ends fails the test instead of hanging it.
        Dim ui As New Threading.Thread(
            Sub()
                v = New MouseView With {.Dock = DockStyle.Fill, .AllowDrop = True}
                AddHandler v.DragEnter, Sub(s, e) got = e.Data.GetData(GetType(DragData))
                AddHandler v.QueryContinueDrag, Sub(s, e) e.Action = DragAction.Cancel
                AddHandler v.InputChanged, Sub(s) s.ShowStream()
                Dim t As New Timer With {.Interval = 50}
                AddHandler t.Tick, Sub() Cursor.Position = v.PointToScreen(New Point(200, 60 + Environment.TickCount Mod 7))
                Using f As New Form With {.Size = New Size(500, 400), .StartPosition = FormStartPosition.Manual, .Location = New Point(700, 500)}
                    f.Controls.Add(v)
                    AddHandler f.Shown, Sub()
                                            Try
                                                v.InputStream.Set(Dvb(), True, DvbRates)
                                                t.Start()
                                                v.DragRow(v.Nodes("PAT").Nodes("PMT2"))
                                            Catch ex As Exception
                                                failure = ex
                                            End Try
                                            t.Stop()
                                            f.Close()
                                        End Sub
                    Application.Run(f)
                End Using
            End Sub) With {.IsBackground = True}
        ui.Start()
        Assert.True(ui.Join(30000), "the drag did not end")
        If failure IsNot Nothing Then Throw failure
        Assert.NotNull(got)
        Assert.Same(v.InputStream, got.Input)
        Assert.Equal(2, CType(got.Element, MPEGTables.PMT).ProgramNumber)
        Assert.True(got.PmtOptions.IsExpanded)
    End Sub

End Class
