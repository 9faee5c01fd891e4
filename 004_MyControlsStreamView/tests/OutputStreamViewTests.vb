Imports MyClasses.DTVStream
Imports MyClasses.DTVStream.MPEGTables
Imports MyClasses.DTVStream.Descriptors
Imports MyControls.StreamView
Imports MyControls.TreeListView

' The views share one display: the drag test of the input view and the message boxes here run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests that drop programs, streams and unreferenced PIDs from InputStreams into an
''' OutputStreamView, edit and remove them, and then read back its PAT, CAT, SDT, NIT and TVCT
''' through the helper projections below.
''' </summary>
Public Class OutputStreamViewTests

    ''' <summary>The output view joined as the example host joins it, logging its events.</summary>
    Private Class Host
        Inherits OutputStreamView
        ''' <summary>
        ''' Entries are added in event order; tests compare whole sequences, a Skip of them, or only
        ''' Last.
        ''' </summary>
        Public Log As New List(Of String)

        Public Sub New(std As DTVStandard)
            Standard = std
            ' A nonzero Height is needed, because DoubleClickCell scans rows from 0 to Height.
            Size = New Size(600, 400)
            ' Logs the PIDs the event asks the host to enable, e.g. "Added 1: 257,258".
            AddHandler PMTAdded, Sub(p, pids) Log.Add("Added " & p.ProgramNumber & ": " & String.Join(",", pids))
            AddHandler ElementaryStreamAdded, Sub(p, d)
                                                  Log.Add("Stream " & d.ElementaryPID & " to " & p.ProgramNumber)
                                                  ' After each added stream the host refreshes that
                                                  ' PMT only.
                                                  Refresh(p)
                                              End Sub
            AddHandler PMTRemoved, Sub(from, pid, pids) Log.Add("Removed " & pid & " from " & from & ": " & String.Join(",", pids))
            AddHandler GhostAdding, Sub(g, from, p, type) Log.Add("Ghost " & g.PID & " from " & from & " to " & p.ProgramNumber & " type " & type)
            AddHandler AfterEdit, Sub(item, type, old)
                                      ' Logs the edit type, the runtime type of the edited item
                                      ' and the numeric old value; a text edit reports 0, e.g.
                                      ' "ServiceName of PMT, old 0".
                                      Log.Add(type.ToString & " of " & item.GetType.Name & ", old " & old)
                                      Refresh()
                                  End Sub
        End Sub

        ''' <summary>The host's DragDrop: a stream or ghost goes to the program of the node it falls on.</summary>
        Public Sub Drop(element As Object, input As InputStream, Optional onNode As TreeListNode = Nothing)
            Dim data As New DragData With {.Element = element, .Input = input}
            ' Climbs from a stream or ECM row up to its program row, so a drop on ELM0257 targets
            ' program 1; with no PMT ancestor onNode ends as Nothing and ToPMT is left unset.
            Do While onNode IsNot Nothing AndAlso Not onNode.Name.StartsWith("PMT")
                onNode = onNode.ParentNode
            Loop
            If onNode IsNot Nothing Then data.DataOptions.ToPMT = GetDvbItemOf(onNode)
            DoDrop(data)
        End Sub

        Public Function Prog(i As Integer) As TreeListNode
            ' The i-th program row under the PAT node; throws if there is no PAT row.
            Return Nodes("PAT").Nodes(i)
        End Function

        ''' <summary>Double-clicks the cell of sub-item subItem (-1: the name) of a program row.</summary>
        Public Sub DoubleClickCell(node As TreeListNode, subItem As Integer)
            node.Selected = True
            Dim y As Integer = Enumerable.Range(0, Height).First(Function(k) GetItemAt(New Point(5, k)) Is node)
            ' Column 0 holds the node text, so sub-item k sits in column k + 1; the click lands 10
            ' pixels inside it.
            Dim r As Rectangle = Columns(subItem + 1).Bounds
            OnDoubleClick(New MouseEventArgs(MouseButtons.Left, 2, r.X + 10, y, 0))
        End Sub

        ''' <summary>Types text into the open editor and ends the edit; returns the text of the message box it showed (a timer closes it), if any.</summary>
        Public Function Type(text As String) As String
            Dim shown As String = Nothing
            Using t As New Timer With {.Interval = 50}
                AddHandler t.Tick, Sub()
                                       ' Polls every 50 ms for a form whose type name is
                                       ' MessageBoxForm and reads its private text field by
                                       ' reflection before closing it.
                                       For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.GetType.Name = "MessageBoxForm").ToArray()
                                           shown = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
                                           f.Close()
                                       Next
                                   End Sub
                t.Start()
                ' The first TextBox child is the open editor; this throws if no editor is open.
                Controls.OfType(Of TextBox).First().Text = text
                ' A message box here is modal, so EndEdit returns only after the timer has closed
                ' it; shown stays Nothing if none appeared.
                EditedObject.EndEdit(False)
            End Using
            Return shown
        End Function
    End Class

    ''' <summary>An input as the host fills it: packets, the source's name in Tag, rates; then the standard.</summary>
    Private Shared Function Input(packets As Collections.PacketCollection, name As String, Optional std As DTVStandard = DTVStandard.DVB) As InputStream
        Dim v As New InputStreamView
        AddHandler v.InputChanged, Sub(s) s.ShowStream()
        v.InputStream.Tag = name
        ' A throwaway InputStreamView just to fill the stream; its only rate is 1000 for 0x400.
        v.InputStream.Set(packets, True, Rates(&H400, 1000))
        ' The standard is set after Set, in the order the summary gives for the host.
        v.Standard = std
        Return v.InputStream
    End Function

    Private Shared Function Pmt(input As InputStream, programNumber As Integer) As PMT
        ' The first PMT with that program number; throws if the input has none.
        Return input.PMTs.GetByProgramN(programNumber)(0)
    End Function

    Private Shared Function Names(nodes As MyControls.TreeListView.Collections.TreeListNodeCollection) As String()
        Return nodes.Cast(Of TreeListNode).Select(Function(n) n.Name).ToArray()
    End Function

    Private Shared Function Pat(s As OutputStream) As String()
        ' One "program:PID" per PAT entry in table order, e.g. "1:256" for PMT PID 0x100.
        Return s.PAT.AssociationTable.Cast(Of PAT.ProgramAssociationCls).Select(Function(a) a.ProgramNumber & ":" & a.PID).ToArray()
    End Function

    ''' <summary>SDT services as "id:name".</summary>
    Private Shared Function Sdt(s As OutputStream) As String()
        ' Uses the first ServiceDescriptor of each service; throws if one has none.
        Return s.SDT.Services.Cast(Of DVBTables.SDT.ServiceDescriptionCls).Select(Function(x) x.ServiceId & ":" & x.Descriptors.OfType(Of ServiceDescriptor).First().ServiceName).ToArray()
    End Function

    ''' <summary>NIT service list ids and LCNs ("id=lcn") of the first transport stream.</summary>
    Private Shared Function Nit(s As OutputStream) As String()
        Dim d = s.NIT.TransportStreams(0).Descriptors.Cast(Of Descriptor)()
        ' Service-list ids come first, then "id=lcn" pairs, so {"1", "2", "1=5"} means two
        ' services, of which only 1 has an LCN, 5.
        Return d.OfType(Of ServiceListDescriptor).SelectMany(Function(x) x.Services.Cast(Of ServiceListDescriptor.Service)).Select(Function(x) CStr(x.ServiceId)).Concat(
               d.OfType(Of LogicalChannelDescriptor).SelectMany(Function(x) x.Services.Cast(Of LogicalChannelDescriptor.Service)).Select(Function(x) x.ServiceId & "=" & x.LogicalChannelNumber)).ToArray()
    End Function

    Private Shared Function Emms(s As OutputStream) As Integer()
        Return s.CAT.AccessTable.Cast(Of CAT.EMM).Select(Function(e) CInt(e.CA_PID)).ToArray()
    End Function

    ''' <summary>TVCT channels as "program name major.minor source".</summary>
    Private Shared Function Tvct(s As OutputStream) As String()
        ' e.g. "1 ABCDEFG 7.1 1": program 1, short name ABCDEFG, channel 7.1, source id 1.
        Return s.TVCT.Channels.Cast(Of ATSCTables.TVCT.TVCTChannel).Select(Function(c) c.ProgramNumber & " " & c.ShortName & " " & c.MajorChannelNumber & "." & c.MinorChannelNumber & " " & c.SourceId).ToArray()
    End Function

    <Fact>
    Public Sub DropProgram_ClonesItIntoPatCatSdtNitAndSelectsIt()
        ' renumber starts at 0, which If treats as False, so the handler leaves program numbers
        ' alone until a value is set.
        Dim v As New Host(DTVStandard.DVB), a As InputStream = Input(Dvb(), "a"), refuse As Boolean = True, renumber As UShort
        AddHandler v.PMTAdding, Sub(from, p, e, ByRef cancel)
                                    v.Log.Add("Adding " & from & " " & p.ProgramNumber & ", EMMs " & e.Count)
                                    cancel = refuse
                                    If renumber Then p.ProgramNumber = renumber
                                End Sub
        ' The refused drop still logs "Adding a 2, EMMs 1" but leaves no PMT and no row.
        v.Drop(Pmt(a, 2), a)
        Assert.Empty(v.OutputStream.PMTs)
        Assert.Empty(v.Nodes)
        refuse = False
        v.Drop(Pmt(a, 1), a)
        v.Drop(Pmt(a, 2), a)
        ' Program 2 brings one EMM and program 1 none; PMTAdded lists program 2's PIDs in
        ' ascending order.
        Assert.Equal({"Adding a 2, EMMs 1", "Adding a 1, EMMs 0", "Added 1: 257,258", "Adding a 2, EMMs 1", "Added 2: 513,528,544,560"}, v.Log)
        Assert.Equal({"1:256", "2:512"}, Pat(v.OutputStream))
        ' The EMM on 0x230 (560) comes with program 2.
        Assert.Equal({&H230}, Emms(v.OutputStream))
        Assert.Equal({"1:One"}, Sdt(v.OutputStream))
        ' Both services are listed, but only service 1 has an LCN.
        Assert.Equal({"1", "2", "1=5"}, Nit(v.OutputStream))
        ' The output holds a copy of the input PMT, not the same object.
        Assert.NotSame(Pmt(a, 1), v.OutputStream.PMTs(0))
        Assert.Equal({"PAT", "CAT", "NIT", "SDT"}, Names(v.Nodes))
        ' Output program names are "PMT" plus the PID and the program number, each padded to four
        ' digits: PMT05120002 is PID 512, program 2.
        Assert.Equal({"PMT02560001", "PMT05120002"}, Names(v.Nodes("PAT").Nodes))
        Assert.Equal({"One", "5", "a"}, {v.Prog(0).Text, v.Prog(0).SubItems(2).Text, v.Prog(0).SubItems(3).Text})
        ' The last dropped program becomes the selected row.
        Assert.Same(v.Prog(1), v.SelectedItems(0))
        ' A handler that renumbers the program: its service is still found in the input, and its
        ' rows and tables take the new number.
        Dim b As InputStream = Input(Dvb(), "b")
        renumber = 9
        ' The b input's program 1 is renumbered to 9 by the handler.
        v.Drop(Pmt(b, 1), b)
        Assert.Equal({"1:One", "9:One"}, Sdt(v.OutputStream))
        Assert.Equal({"1", "2", "9", "1=5", "9=5"}, Nit(v.OutputStream))
        Assert.Equal({"One", "ELM0257", "ELM0258"}, {v.Prog(2).Text}.Concat(Names(v.Prog(2).Nodes)))
        ' Removing the renumbered copy takes entry 9 out of the PAT.
        v.RemovePMT(v.OutputStream.PMTs(2))
        Assert.Equal({"1:256", "2:512"}, Pat(v.OutputStream))
    End Sub

    <Fact>
    Public Sub DropProgram_Atsc_AddsVctChannelAndMgtEntry_AndClashesAcrossInputsTurnRed()
        Dim v As New Host(DTVStandard.ATSC), a As InputStream = Input(Atsc(1), "a", DTVStandard.ATSC), b As InputStream = Input(Atsc(3), "b", DTVStandard.ATSC)
        v.Drop(Pmt(a, 1), a)
        ' A single program cannot collide with anything.
        Assert.False(v.PidCollision Or v.SourceIdCollision Or v.LcnCollision)
        v.Drop(Pmt(b, 3), b)
        Assert.Equal({"1 ABCDEFG 7.1 1", "3 ABCDEFG 7.1 1"}, Tvct(v.OutputStream))
        ' The MGT size of the TVCT is the section length plus the 3 header bytes before it:
        ' table_id and the section_length field.
        Assert.Equal(v.OutputStream.TVCT.SectionLength + 3UI, v.OutputStream.MGT.MGTTables.GetByTableType(ATSCTables.MGT.TableArray.TableType.TVCT).NumberBytes)
        Assert.Equal({"PAT", "MGT", "TVCT"}, Names(v.Nodes))
        Assert.Equal({"ABCDEFG", "1", "7", "1"}, {v.Prog(1).Text, v.Prog(1).SubItems(2).Text, v.Prog(1).SubItems(3).Text, v.Prog(1).SubItems(4).Text})
        ' Both channels share PMT PID, source id 1 and channel 7.1, but their program numbers 1
        ' and 3 differ.
        Assert.True(v.PidCollision And v.SourceIdCollision And v.LcnCollision)
        Assert.False(v.ProgramNumberCollision)
        ' The red cells are program 1's PID and source id, and program 3's minor channel at
        ' SubItems(4).
        Assert.Equal({Color.Red, Color.Red, Color.Red}, {v.Prog(0).SubItems(0).BackColor, v.Prog(0).SubItems(2).BackColor, v.Prog(1).SubItems(4).BackColor})
        ' An unreferenced PID dropped on an ATSC program raises GhostAdding with no DVB service type.
        v.Drop(a.Ghosts(0), a, v.Prog(0))
        ' Under ATSC the ghost's service type is 0.
        Assert.Equal("Ghost 1024 from a to 1 type 0", v.Log.Last)
        ' A PMTAdding handler renumbers a program: its channel is still found, under the new number.
        AddHandler v.PMTAdding, Sub(from, p, e, ByRef cancel) p.ProgramNumber = 5
        Dim c As InputStream = Input(Atsc(4), "c", DTVStandard.ATSC)
        v.Drop(Pmt(c, 4), c)
        Assert.Equal("5 ABCDEFG 7.1 1", Tvct(v.OutputStream).Last)
    End Sub

    <Fact>
    Public Sub DropStreamAndGhost_OnAProgram()
        Dim v As New Host(DTVStandard.DVB), a As InputStream = Input(Dvb(), "a")
        v.Drop(Pmt(a, 1), a)
        Dim refuse As Boolean = True
        AddHandler v.ElementaryStreamAdding, Sub(d, from, p, ByRef cancel) cancel = refuse
        ' PID 0x201 (513) of program 2 is dropped onto program 1's row; the refusal leaves its two
        ' streams.
        v.Drop(Pmt(a, 2).ProgramDefinitions.GetByPID(&H201), a, v.Prog(0))
        Assert.Equal(2, v.OutputStream.PMTs(0).ProgramDefinitions.Count)
        refuse = False
        v.Drop(Pmt(a, 2).ProgramDefinitions.GetByPID(&H201), a, v.Prog(0))
        Assert.Equal("Stream 513 to 1", v.Log.Last)
        Assert.Equal({"ELM0257", "ELM0258", "ELM0513"}, Names(v.Prog(0).Nodes))
        Assert.Equal({"Data", "a"}, {v.Prog(0).Nodes(2).Text, v.Prog(0).Nodes(2).SubItems(3).Text})
        ' Dropped on a stream row, the ghost still reaches program 1 because Drop climbs to the
        ' PMT row; under DVB its type is 1.
        v.Drop(a.Ghosts(0), a, v.Prog(0).Nodes(0))
        Assert.Equal("Ghost 1024 from a to 1 type 1", v.Log.Last)
    End Sub

    <Fact>
    Public Sub EditPid_DoubleClickAsksTheHost_ClashIsRefusedWithItsMessage_FreeValueIsAccepted()
        Dim v As New Host(DTVStandard.DVB), a As InputStream = Input(Dvb(), "a"), refuse As Boolean = True
        AddHandler v.BeforeEditPID, Sub(item, ByRef cancel) cancel = refuse
        v.Drop(Pmt(a, 1), a)
        v.Drop(Pmt(a, 2), a)
        ' The BeforeEditPID handler cancels, so no editor opens and EditedObject stays Nothing.
        v.DoubleClickCell(v.Prog(1), 0)
        Assert.Null(v.EditedObject)
        refuse = False
        v.DoubleClickCell(v.Prog(1), 0)
        ' 256 is program 1's PMT PID, so the new value is refused with a message.
        Assert.Equal("PID 256 already presents on the output stream.", v.Type("256"))
        Assert.Equal({"512", "1:256", "2:512"}, {v.Prog(1).SubItems(0).Text}.Concat(Pat(v.OutputStream)))
        v.DoubleClickCell(v.Prog(1), 0)
        ' 1536 (0x600) is free: no message box, and the PAT entry moves.
        Assert.Null(v.Type("1536"))
        Assert.Equal({"1:256", "2:1536"}, Pat(v.OutputStream))
        Assert.Equal(1536, v.OutputStream.PMTs(1).PID)
        Assert.Equal("PID of PMT, old 512", v.Log.Last)
        ' The row name is rebuilt from the new PID: PMT1536 followed by 0002.
        Assert.Equal("PMT15360002", v.Prog(1).Name)
    End Sub

    <Fact>
    Public Sub Edits_Dvb_NameProviderLcnAndProgramNumberChangeSdtNitAndPat()
        Dim v As New Host(DTVStandard.DVB), a As InputStream = Input(Dvb(), "a")
        v.Drop(Pmt(a, 1), a)
        v.BeginEditServiceName(v.Prog(0))
        Assert.Null(v.Type("Uno"))
        v.BeginEditProviderName(v.Prog(0))
        Assert.Null(v.Type("Q"))
        v.BeginEditLCN(v.Prog(0))
        Assert.Null(v.Type("7"))
        v.BeginEditProgramNumber(v.Prog(0))
        Assert.Null(v.Type("9"))
        ' Skip(1) passes over the "Added" entry; text edits report old 0, the LCN edit its old 5,
        ' the program number edit its old 1.
        Assert.Equal({"ServiceName of PMT, old 0", "ProviderName of PMT, old 0", "LCN of PMT, old 5", "ProgramNumber of PMT, old 1"}, v.Log.Skip(1))
        Assert.Equal({"9:Uno"}, Sdt(v.OutputStream))
        Assert.Equal("Q", v.OutputStream.SDT.Services(0).Descriptors.OfType(Of ServiceDescriptor).First().ServiceProviderName)
        Assert.Equal({"9", "9=7"}, Nit(v.OutputStream))
        Assert.Equal({"9:256"}, Pat(v.OutputStream))
        ' SubItems(1) holds the program number, (2) the LCN and (4) the provider text.
        Assert.Equal({"Uno", "9", "7", "Provider: Q"}, {v.Prog(0).Text, v.Prog(0).SubItems(1).Text, v.Prog(0).SubItems(2).Text, v.Prog(0).SubItems(4).Text})
        ' Program 2 has no LCN: one typed into its empty cell goes into the NIT.
        v.Drop(Pmt(a, 2), a)
        v.BeginEditLCN(v.Prog(1))
        Assert.Null(v.Type("8"))
        ' An LCN for a service without one adds a new "2=8" pair.
        Assert.Equal({"9", "2", "9=7", "2=8"}, Nit(v.OutputStream))
    End Sub

    <Fact>
    Public Sub Edits_Atsc_ShortNameSourceIdAndChannelChangeTheTvct()
        Dim v As New Host(DTVStandard.ATSC), a As InputStream = Input(Atsc(1), "a", DTVStandard.ATSC)
        v.Drop(Pmt(a, 1), a)
        v.BeginEditServiceName(v.Prog(0))
        Assert.Null(v.Type("KXYZ"))
        v.BeginEditSourceId(v.Prog(0))
        Assert.Null(v.Type("9"))
        v.BeginEditMajorChannelNumber(v.Prog(0))
        Assert.Null(v.Type("12"))
        v.BeginEditMinorChannelNumber(v.Prog(0))
        Assert.Null(v.Type("3"))
        Assert.Equal({"1 KXYZ 12.3 9"}, Tvct(v.OutputStream))
        ' Only the edit type, the first word of each log entry, is compared.
        Assert.Equal({"ServiceName", "SourceId", "MajorChannelNumber", "MinorChannelNumber"}, v.Log.Skip(1).Select(Function(x) x.Split(" "c)(0)))
    End Sub

    ''' <summary>Each refused value shows its message and leaves the cell and the tables as they were.</summary>
    Private Shared Sub AssertRefused(v As Host, begin As Action(Of TreeListNode), node As TreeListNode, subItem As Integer, cases As String(,))
        ' The cell text and the whole built output are captured before any refused value is typed.
        Dim before As String = node.SubItems(subItem).Text, tables As Byte() = Built(v)
        For i As Integer = 0 To cases.GetUpperBound(0)
            begin(node)
            ' Each case reopens the editor with begin, because a refused value ends the edit.
            Assert.Equal(cases(i, 1), v.Type(cases(i, 0)))
            Assert.Equal(before, node.SubItems(subItem).Text)
        Next
        ' Byte-for-byte equality of the output shows that no refused value reached any table.
        Assert.Equal(tables, Built(v))
    End Sub

    Private Shared Function Built(v As OutputStreamView) As Byte()
        ' Rebuilds the packets from the current tables, so the bytes reflect every edit up to now.
        v.BuildPackets(False)
        Return v.OutputStream.Packets.GetBytes()
    End Function

    <Fact>
    Public Sub Rules_Dvb_PidProgramNumberAndLcnRangesAndUniqueness()
        Dim v As New Host(DTVStandard.DVB), a As InputStream = Input(Dvb(), "a")
        v.Drop(Pmt(a, 1), a)
        v.Drop(Pmt(a, 2), a)
        ' PIDs run from 32 to 8190; "x" is refused with no message; 528 is program 2's PCR PID, so
        ' stream PIDs count as taken too.
        AssertRefused(v, AddressOf v.BeginEditPID, v.Prog(0), 0, {{"31", "PID value must be equals or greater than 32."}, {"8191", "PID value must be equals or lower than 8190."},
                      {"x", Nothing}, {"528", "PID 528 already presents on the output stream."}})
        ' Program numbers run from 1 to 65535, and 2 belongs to the other program.
        AssertRefused(v, AddressOf v.BeginEditProgramNumber, v.Prog(0), 1, {{"0", "The Program Number value must be within 1 and 65535."}, {"65536", "The Program Number value must be within 1 and 65535."},
                      {"2", "Program Number 2 already presents on the output stream."}})
        ' LCNs run from 1 to 1023; 5 is refused as present, though it is the value this row
        ' already holds.
        AssertRefused(v, AddressOf v.BeginEditLCN, v.Prog(0), 2, {{"0", "The LCN value must be within 1 and 1023."}, {"1024", "The LCN value must be within 1 and 1023."},
                      {"5", "The LCN with value 5 is already presents on the output stream."}})
        ' Program 2 has no LCN, yet its cell still gets the range check.
        AssertRefused(v, AddressOf v.BeginEditLCN, v.Prog(1), 2, {{"0", "The LCN value must be within 1 and 1023."}})
        ' A refused edit raises no AfterEdit, so no entry with "old" appears.
        Assert.Empty(v.Log.Where(Function(x) x.Contains("old")))
    End Sub

    <Fact>
    Public Sub Rules_Atsc_PidSourceIdAndChannelRangesAndUniqueness()
        Dim v As New Host(DTVStandard.ATSC), a As InputStream = Input(Atsc(1), "a", DTVStandard.ATSC), b As InputStream = Input(Atsc(3), "b", DTVStandard.ATSC)
        v.Drop(Pmt(a, 1), a)
        v.Drop(Pmt(b, 3), b)
        v.BeginEditSourceId(v.Prog(1))
        ' Moving program 3 to source id 2 gives the uniqueness case below a value held by another
        ' program.
        Assert.Null(v.Type("2"))
        ' 8187 is 0x1FFB, the PID the PSIP packets use in the last test.
        AssertRefused(v, AddressOf v.BeginEditPID, v.Prog(0), 0, {{"8187", "PID value should be different from 8187."}})
        AssertRefused(v, AddressOf v.BeginEditSourceId, v.Prog(0), 2, {{"0", "The Source Id value must be within 1 and 4095."}, {"4096", "The Source Id value must be within 1 and 4095."},
                      {"2", "Source Id 2 already presents on the output stream."}})
        AssertRefused(v, AddressOf v.BeginEditMajorChannelNumber, v.Prog(0), 3, {{"0", "The Major Channel Number value must be within 1 and 99."}, {"100", "The Major Channel Number value must be within 1 and 99."}})
        AssertRefused(v, AddressOf v.BeginEditMinorChannelNumber, v.Prog(0), 4, {{"0", "The Minor Channel Number value must be within 1 and 999."}, {"1000", "The Minor Channel Number value must be within 1 and 999."}})
    End Sub

    <Fact>
    Public Sub DuplicatePMT_CopiesTheProgramWithItsSdtAndNitEntries()
        Dim v As New Host(DTVStandard.DVB), a As InputStream = Input(Dvb(), "a")
        v.Drop(Pmt(a, 1), a)
        ' SelectedItem is program 1, the last dropped; the copy goes to PID 0x700 (1792) as
        ' program 9, with the name and LCN taken from the fields.
        v.DuplicatePMT(v.SelectedItem, &H700, 9, New OutputStreamView.DuplicationFields With {.ServiceName = "Nine", .LCN = 8})
        Assert.Equal({"1:256", "9:1792"}, Pat(v.OutputStream))
        Assert.Equal({"1:One", "9:Nine"}, Sdt(v.OutputStream))
        Assert.Equal({"1", "9", "1=5", "9=8"}, Nit(v.OutputStream))
        Assert.Equal({257, 258}, v.OutputStream.PMTs(1).ProgramDefinitions.Cast(Of PMT.ProgramDefinition).Select(Function(d) CInt(d.ElementaryPID)))
        Assert.Equal({"PMT02560001", "PMT17920009"}, Names(v.Nodes("PAT").Nodes))
        Assert.Equal("Nine", v.Prog(1).Text)
        ' With no fields given, the copy keeps the original's name "One".
        v.DuplicatePMT(v.OutputStream.PMTs(0), &H800, 10)
        Assert.Equal("10:One", Sdt(v.OutputStream).Last)
        v.DuplicatePMT(v.OutputStream.PMTs(0), &H900, 11, New OutputStreamView.DuplicationFields With {.ServiceName = ""})
        Assert.Equal("11:One", Sdt(v.OutputStream).Last)
    End Sub

    <Fact>
    Public Sub RemovePMT_TakesTheProgramOutOfEveryTable()
        Dim v As New Host(DTVStandard.DVB), a As InputStream = Input(Dvb(), "a")
        v.Drop(Pmt(a, 1), a)
        v.Drop(Pmt(a, 2), a)
        ' A copy shares the CA system of program 2: removing it keeps the EMM.
        v.DuplicatePMT(v.OutputStream.PMTs(1), &H700, 9)
        v.RemovePMT(v.OutputStream.PMTs(2))
        Assert.Equal({&H230}, Emms(v.OutputStream))
        v.Prog(1).Selected = True
        v.RemoveSelectedPMT()
        ' PMTRemoved lists the PIDs the host should disable.
        Assert.Equal("Removed 512 from a: 560,512,528,544,513", v.Log.Last)
        Assert.Equal({"1:256"}, Pat(v.OutputStream))
        ' With the last program that used it gone, the EMM leaves the CAT.
        Assert.Empty(Emms(v.OutputStream))
        Assert.Equal({"1", "1=5"}, Nit(v.OutputStream))
        ' The CAT row disappears with its last EMM.
        Assert.Equal({"PAT", "NIT", "SDT"}, Names(v.Nodes))
        v.RemovePMT(v.OutputStream.PMTs(0))
        Assert.Empty(v.OutputStream.PMTs)
        Assert.Empty(v.OutputStream.SDT.Services)
        Assert.Empty(v.OutputStream.NIT.TransportStreams)
        ' Removing the last program empties every table and leaves no rows.
        Assert.Empty(v.Nodes)
    End Sub

    <Fact>
    Public Sub Collisions_BetweenProgramsFromTwoInputsTurnTheirCellsRed()
        Dim v As New Host(DTVStandard.DVB), a As InputStream = Input(Dvb(), "a"), b As InputStream = Input(Dvb(), "b")
        v.Drop(Pmt(a, 1), a)
        v.Drop(Pmt(a, 2), a)
        Assert.False(v.PidCollision Or v.ProgramNumberCollision Or v.LcnCollision)
        v.Drop(Pmt(b, 1), b)
        ' b's program 1 matches a's program 1 in PMT PID, program number and LCN; Prog(2) is b's
        ' copy.
        Assert.True(v.PidCollision And v.ProgramNumberCollision And v.LcnCollision)
        For Each n As TreeListNode In {v.Prog(0), v.Prog(2)}
            ' The first three sub-items, PID, program number and LCN, turn red on both clashing
            ' rows.
            Assert.Equal({Color.Red, Color.Red, Color.Red}, n.SubItems.Cast(Of ContainerListViewObject.ContainerListViewSubItem).Take(3).Select(Function(s) s.BackColor))
        Next
        ' Program 2 clashes with nothing and keeps a transparent PID cell.
        Assert.Equal(Color.Transparent, v.Prog(1).SubItems(0).BackColor)
    End Sub

    <Fact>
    Public Sub Sort_ReordersPrograms()
        Dim v As New Host(DTVStandard.DVB), a As InputStream = Input(Dvb(), "a")
        v.Drop(Pmt(a, 2), a)
        v.Drop(Pmt(a, 1), a)
        ' With no sorting, rows keep drop order: program 2 before program 1.
        Assert.Equal({"PMT05120002", "PMT02560001"}, Names(v.Nodes("PAT").Nodes))
        v.Sorting = OutputStreamView.SortOrdering.ProgramNumberAscending
        v.Sort()
        Assert.Equal({"PMT02560001", "PMT05120002"}, Names(v.Nodes("PAT").Nodes))
        v.Sorting = OutputStreamView.SortOrdering.PIDDescending
        v.Sort()
        Assert.Equal({"PMT05120002", "PMT02560001"}, Names(v.Nodes("PAT").Nodes))
    End Sub

    <Fact>
    Public Sub Sort_PlacesAPcrOnItsOwnPidInPidOrder()
        Dim v As New Host(DTVStandard.DVB), a As InputStream = Input(PcrApart(), "a")
        v.Drop(Pmt(a, 1), a)
        v.Drop(Pmt(a, 2), a)
        v.Sorting = OutputStreamView.SortOrdering.PIDAscending
        v.Sort()
        Assert.Equal({"ELM1297", "ELM1298", "PCR1312"}, Names(v.Prog(0).Nodes))
        Assert.Equal({"PCR1552", "ELM1553", "ELM1554"}, Names(v.Prog(1).Nodes))
        v.Sorting = OutputStreamView.SortOrdering.PIDDescending
        v.Sort()
        ' The programs are reordered too, so Prog(0) now holds program 2's streams, and Prog(1)
        ' program 1's.
        Assert.Equal({"ELM1554", "ELM1553", "PCR1552"}, Names(v.Prog(0).Nodes))
        Assert.Equal({"PCR1312", "ELM1298", "ELM1297"}, Names(v.Prog(1).Nodes))
    End Sub

    ''' <summary>The output as File > Save output writes it, read back from the file.</summary>
    Private Shared Function Saved(v As OutputStreamView) As InputStream
        Dim file As String = IO.Path.GetTempFileName()
        ' Writes the bytes Built returns, as saving the output does.
        IO.File.WriteAllBytes(file, Built(v))
        Dim packets As New Collections.PacketCollection
        packets.FromTSFile(file)
        IO.File.Delete(file)
        ' The read-back file is parsed as an input named "back" under the view's own standard.
        Return Input(packets, "back", v.Standard)
    End Function

    <Fact>
    Public Sub BuildPackets_ReadBackToTheComposedTables()
        Dim v As New Host(DTVStandard.DVB), a As InputStream = Input(Dvb(), "a")
        v.Drop(Pmt(a, 1), a)
        v.Drop(Pmt(a, 2), a)
        v.BeginEditPID(v.Prog(1))
        ' Program 2's PMT moves to 0x300 (768) before saving.
        v.Type("768")
        Dim back As InputStream = Saved(v)
        ' The saved file holds only tables: PAT 0, CAT 1, NIT 0x10, SDT 0x11 and the PMTs on 0x100
        ' and 0x300.
        Assert.Equal({0, 1, &H10, &H11, &H100, &H300}, back.Packets.Cast(Of Packet).Select(Function(p) CInt(p.PID)).Distinct().OrderBy(Function(p) p))
        Assert.Equal({"1:256", "2:768"}, back.PAT.AssociationTable.Cast(Of PAT.ProgramAssociationCls).Select(Function(x) x.ProgramNumber & ":" & x.PID))
        Assert.Equal({&H230}, back.CAT.AccessTable.Cast(Of CAT.EMM).Select(Function(e) CInt(e.CA_PID)))
        Assert.Equal({&H101, &H102}, Pmt(back, 1).ProgramDefinitions.Cast(Of PMT.ProgramDefinition).Select(Function(d) CInt(d.ElementaryPID)))
        Assert.Equal(&H220, Pmt(back, 2).ECMs(0).PID)
        Assert.Equal("One", back.SDT.Services(0).Descriptors.OfType(Of ServiceDescriptor).First().ServiceName)
        Assert.Equal(5, back.NIT.TransportStreams(0).Descriptors.OfType(Of LogicalChannelDescriptor).First().Services(0).LogicalChannelNumber)
    End Sub

    <Fact>
    Public Sub DropGhost_TheHostAddsItsPidToTheProgram_ShownAndSavedInItsPmt()
        Dim v As New Host(DTVStandard.DVB), a As InputStream = Input(Dvb(), "a")
        ' The example host adds the ghost's PID to the program with stream type 6.
        AddHandler v.GhostAdding, Sub(g, from, p, type) StreamViewExample.frmStreamView.AddGhost(v, g, from, p, 6)
        v.Drop(Pmt(a, 1), a)
        v.Drop(a.Ghosts(0), a, v.Prog(0))
        Assert.Equal({"ELM0257", "ELM0258", "ELM1024"}, Names(v.Prog(0).Nodes))
        Assert.Equal({"Data", "1024", "a"}, {v.Prog(0).Nodes(2).Text, v.Prog(0).Nodes(2).SubItems(0).Text, v.Prog(0).Nodes(2).SubItems(3).Text})
        ' The saved PMT keeps stream type 6 for 0x400.
        Assert.Equal(6, Pmt(Saved(v), 1).ProgramDefinitions.GetByPID(&H400).StreamType)
    End Sub

    <Fact>
    Public Sub Edits_Dvb_InputWithoutSdt_ProgramNumberNameAndDuplicateGoToANewSdt()
        ' An ATSC input read as DVB has no SDT, so edits and copies must create SDT entries.
        Dim v As New Host(DTVStandard.DVB), a As InputStream = Input(Atsc(1), "a")
        v.Drop(Pmt(a, 1), a)
        v.BeginEditProgramNumber(v.Prog(0))
        Assert.Null(v.Type("9"))
        v.BeginEditServiceName(v.Prog(0))
        Assert.Null(v.Type("Uno"))
        v.DuplicatePMT(v.OutputStream.PMTs(0), &H700, 10)
        ' The copy made after the renaming takes the new name Uno.
        Assert.Equal({"9:Uno", "10:Uno"}, Sdt(v.OutputStream))
        Assert.Equal({"Uno", "Uno"}, {v.Prog(0).Text, v.Prog(1).Text})
    End Sub

    <Fact>
    Public Sub Collisions_ADuplicateSharesItsOriginalsEcms_TheSameProgramFromTwoInputsClashes()
        Dim v As New Host(DTVStandard.DVB), a As InputStream = Input(Dvb(True), "a"), b As InputStream = Input(Dvb(True), "b")
        v.Drop(Pmt(a, 2), a)
        v.DuplicatePMT(v.SelectedItem, &H700, 9)
        ' The program's own ECM and its data stream's ECM.
        Dim ecms As Func(Of TreeListNode, Color()) = Function(n) {n.Nodes("ECM0544").SubItems(0).BackColor, n.Nodes("ELM0513").Nodes("ECM0545").SubItems(0).BackColor}
        Assert.False(v.PidCollision)
        ' A copy sharing its original's ECMs is not a PID clash.
        Assert.Equal({Color.Transparent, Color.Transparent, Color.Transparent, Color.Transparent}, ecms(v.Prog(0)).Concat(ecms(v.Prog(1))))
        v.Sorting = OutputStreamView.SortOrdering.PIDDescending        ' the copy's row now comes first
        v.Sort()
        Assert.False(v.PidCollision)
        v.Sorting = OutputStreamView.SortOrdering.None
        v.Sort()
        ' The same program 2 from input b lands at Prog(2), after the copy at Prog(1).
        v.Drop(Pmt(b, 2), b)
        Assert.True(v.PidCollision)
        ' Only the ECMs of the two programs from different inputs turn red.
        Assert.Equal({Color.Red, Color.Red}, {ecms(v.Prog(0))(0), ecms(v.Prog(2))(0)})
        v.Sorting = OutputStreamView.SortOrdering.PIDAscending         ' two programs on one PMT PID sort too
        v.Sort()
        ' Two programs on PMT PID 0x200 sort next to each other, ahead of the copy at 0x700.
        Assert.Equal({&H200, &H200, &H700}, v.Nodes("PAT").Nodes.Cast(Of TreeListNode).Select(Function(n) CInt(n.SubItems(0).Text)))
    End Sub

    <Fact>
    Public Sub BuildPackets_Atsc_TheMgtGivesTheTvctSizeAfterRemoveAndDuplicate_AndPsipCountersRunOn()
        Dim v As New Host(DTVStandard.ATSC), a As InputStream = Input(Atsc(1), "a", DTVStandard.ATSC), b As InputStream = Input(Atsc(3), "b", DTVStandard.ATSC)
        Dim saves As Action(Of Integer) = Sub(channels)
                                              Dim back As InputStream = Saved(v)
                                              Assert.Equal(channels, back.TVCT.Channels.Count)
                                              ' After removal and duplication, the MGT size of the
                                              ' TVCT still equals the section length plus 3.
                                              Assert.Equal(back.TVCT.SectionLength + 3UI, back.MGT.MGTTables.GetByTableType(ATSCTables.MGT.TableArray.TableType.TVCT).NumberBytes)
                                              ' The low four bits of packet byte 3 are the
                                              ' continuity counter of each PSIP packet on 0x1FFB.
                                              Dim counters = back.Packets.Cast(Of Packet).Where(Function(p) p.PID = &H1FFB).Select(Function(p) p(3) And &HF).ToArray()
                                              ' The counters must run 0, 1, 2, … with no gap or
                                              ' restart across the saved packets.
                                              Assert.Equal(Enumerable.Range(0, counters.Length), counters)
                                          End Sub
        v.Drop(Pmt(a, 1), a)
        v.Drop(Pmt(b, 3), b)
        v.RemovePMT(v.OutputStream.PMTs(1))
        saves(1)
        v.DuplicatePMT(v.OutputStream.PMTs(0), &H700, 9)
        ' The copy of program 1 at 0x700 as program 9 adds a second channel.
        saves(2)
    End Sub

End Class
