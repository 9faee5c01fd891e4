' Duplicates a program in the stream model. A cloned PMT gets a new PID and program number and is
' inserted at one index in both the PMT list and the PAT association table. Service table entries
' that point at the original are then cloned and re-pointed at the copy. For DVB these are the SDT
' and the first NIT transport stream's service list and logical channel descriptors; for ATSC it
' is the TVCT, or else the CVCT. Only tables whose IsCompleted is set are changed, optional
' DuplicationFields override names and channel numbers, and the new PMT is finally passed to
' ShowStream.
Imports MyClasses
Imports MyClasses.DTVStream
Imports System.Windows.Forms
Imports MyClasses.DTVStream.Descriptors
Imports MyClasses.DTVStream.DVBTables
Imports MyClasses.DTVStream.ATSCTables
Imports MyClasses.DTVStream.MPEGTables
Imports MyClasses.DTVStream.DVBTables.SDT
Imports MyClasses.DTVStream.ATSCTables.TVCT
Imports MyClasses.DTVStream.ATSCTables.CVCT
Imports MyClasses.DTVStream.ATSCTables.EIT
Imports MyClasses.DTVStream.ATSCTables.STT

Partial Public Class OutputStreamView
    Inherits StreamView

    Public Sub DuplicatePMT(PmtToDuplicate As PMT, PID As UShort, ProgramNumber As UShort, Optional DupFileds As DuplicationFields = Nothing)

        Dim DupPmt As PMT = PmtToDuplicate.Clone
        ' A missing Tag is created because the overrides and the ServiceTag below read DupPmt.Tag.
        ' An existing one has its From cleared, so the copy carries no PMT-level source.
        If DupPmt.Tag Is Nothing Then DupPmt.Tag = New PMT.PmtTag Else If DupPmt.Tag.From IsNot Nothing Then DupPmt.Tag.From = Nothing
        DupPmt.PID = PID
        DupPmt.ProgramNumber = ProgramNumber

        ' When the original has a source, every definition in the copy records it. A definition
        ' whose SourcePID is still 0 takes its own ElementaryPID, so ElementaryPID 0x101 with
        ' SourcePID 0 ends with SourcePID 0x101.
        If PmtToDuplicate.Tag IsNot Nothing AndAlso PmtToDuplicate.Tag.From IsNot Nothing Then
            For Each definition As PMT.ProgramDefinition In DupPmt.ProgramDefinitions
                If definition.Tag Is Nothing Then definition.Tag = New PMT.DefinitonTag
                definition.Tag.From = PmtToDuplicate.Tag.From
                If definition.Tag.SourcePID = 0 Then definition.Tag.SourcePID = definition.ElementaryPID
            Next
        End If

        ' Numeric fields act as flags: a zero LCN or channel number leaves the cloned value. A
        ' name is applied only when it is non-null and non-empty. The ATSC short name goes into
        ' the same Tag.ServiceName that DVB uses.
        Select Case Standard
            Case DTVStandard.DVB
                If DupFileds IsNot Nothing Then
                    If DupFileds.ServiceName IsNot Nothing AndAlso DupFileds.ServiceName.Length Then DupPmt.Tag.ServiceName = DupFileds.ServiceName
                    If DupFileds.LCN Then DupPmt.Tag.LCN = DupFileds.LCN
                End If
            Case DTVStandard.ATSC
                If DupFileds IsNot Nothing Then
                    If DupFileds.ShortName IsNot Nothing AndAlso DupFileds.ShortName.Length Then DupPmt.Tag.ServiceName = DupFileds.ShortName
                    If DupFileds.MajorChannelNumber Then DupPmt.Tag.MajorChannelNumber = DupFileds.MajorChannelNumber
                    If DupFileds.MinorchannelNumber Then DupPmt.Tag.MinorChannelNumber = DupFileds.MinorchannelNumber
                End If
        End Select

        ' Starts just after the original and skips the following PMTs that have a Tag, stopping at
        ' the first untagged one. With [A untagged, original, C tagged, D untagged], the index
        ' goes 2 to 3 and the copy lands between C and D. If no untagged PMT follows, the loop
        ' ends with InsertIndex equal to Count.
        Dim InsertIndex = Stream.PMTs.IndexOf(PmtToDuplicate) + 1
        For I = InsertIndex To Stream.PMTs.Count - 1
            If Stream.PMTs(I).Tag Is Nothing Then
                InsertIndex = I
                Exit For
            End If
            InsertIndex += 1
        Next
        ' The PAT entry uses the same index as the PMT list, treating both lists as parallel. An
        ' index past the end of the association table appends instead.
        Dim pa As New PAT.ProgramAssociationCls(DupPmt.ProgramNumber, DupPmt.PID)

        ' From and OriginalProgramNumber come from the duplicate's Tag, whose From was cleared
        ' above when a Tag already existed.
        Dim st As New ServiceTag With {
            .From = DupPmt.Tag.From,
            .OriginalProgramNumber = DupPmt.Tag.OriginalProgramNumber
        }
        pa.Tag = st
        If InsertIndex < Stream.PAT.AssociationTable.Count Then
            Stream.PAT.AssociationTable.Insert(InsertIndex, pa)
        Else
            Stream.PAT.AssociationTable.Add(pa)
        End If

        Stream.PMTs.Insert(InsertIndex, DupPmt)


        Select Case Standard
            Case DTVStandard.DVB
                ' The SDT service is found by reference, comparing its Tag with the original PMT
                ' object, and only the first match is cloned.
                If Stream.SDT.IsCompleted Then
                    Dim dupService As SDT.ServiceDescriptionCls = Nothing
                    For Each service As SDT.ServiceDescriptionCls In Stream.SDT.Services
                        If service.Tag Is PmtToDuplicate Then
                            dupService = service.Clone
                            dupService.ServiceId = DupPmt.ProgramNumber
                            dupService.Tag = DupPmt
                            Exit For
                        End If
                    Next
                    If dupService IsNot Nothing AndAlso DupFileds IsNot Nothing AndAlso DupFileds.ServiceName IsNot Nothing AndAlso DupFileds.ServiceName.Length Then
                        ' Exit For right after Remove and Add stops enumeration of the list just
                        ' changed. The new descriptor keeps the service type and provider name but
                        ' is placed at the end of the descriptor list.
                        For Each d As Descriptor In dupService.Descriptors
                            If TypeOf d Is ServiceDescriptor Then
                                Dim ServDesc As ServiceDescriptor = d
                                dupService.Descriptors.Remove(ServDesc)
                                dupService.Descriptors.Add(New ServiceDescriptor(ServDesc.ServiceType, ServDesc.ServiceProviderName, DupFileds.ServiceName))
                                Exit For
                            End If
                        Next
                    End If
                    ' The copied entry is added with or without a new name.
                    If dupService IsNot Nothing Then Stream.SDT.Services.Add(dupService)
                End If

                ' Only the first NIT transport stream is searched. Services there match on program
                ' number, PID and source rather than by reference. Each descriptor gains at most
                ' one entry, and Exit For follows the Add because the list being enumerated has
                ' grown.
                If Stream.NIT.IsCompleted Then
                    Dim ts = Stream.NIT.TransportStreams(0)

                    For Each d As Descriptor In ts.Descriptors
                        If TypeOf d Is ServiceListDescriptor Then
                            Dim slDescriptor As ServiceListDescriptor = d
                            For Each service As ServiceListDescriptor.Service In slDescriptor.Services
                                Dim sPmt As PMT = service.Tag
                                If sPmt.ProgramNumber = PmtToDuplicate.ProgramNumber AndAlso sPmt.PID = PmtToDuplicate.PID AndAlso sPmt.Tag.From = PmtToDuplicate.Tag.From Then
                                    Dim newservice = service.Clone
                                    newservice.ServiceId = DupPmt.ProgramNumber
                                    newservice.Tag = DupPmt
                                    slDescriptor.Services.Add(newservice)
                                    Exit For
                                End If
                            Next
                        ElseIf TypeOf d Is LogicalChannelDescriptor AndAlso DupFileds IsNot Nothing AndAlso DupFileds.LCN Then
                            Dim lcdescriptor As LogicalChannelDescriptor = d
                            For Each service As LogicalChannelDescriptor.Service In lcdescriptor.Services
                                Dim sPmt As PMT = service.Tag
                                If sPmt.ProgramNumber = PmtToDuplicate.ProgramNumber AndAlso sPmt.PID = PmtToDuplicate.PID AndAlso sPmt.Tag.From = PmtToDuplicate.Tag.From Then
                                    Dim newservice = service.Clone
                                    newservice.ServiceId = DupPmt.ProgramNumber
                                    newservice.LogicalChannelNumber = DupFileds.LCN
                                    newservice.Tag = DupPmt
                                    lcdescriptor.Services.Add(newservice)
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
            Case DTVStandard.ATSC
                ' The TVCT takes priority, and the CVCT is used only when the TVCT is missing or
                ' incomplete, so at most one channel table gains a channel. The match again uses
                ' program number, PID and source, and Exit For follows the Add to the enumerated
                ' list.
                If Stream.TVCT IsNot Nothing AndAlso Stream.TVCT.IsCompleted Then
                    For Each svc As TVCTChannel In Stream.TVCT.Channels
                        Dim sPmt As PMT = svc.Tag
                        If sPmt.ProgramNumber = PmtToDuplicate.ProgramNumber AndAlso sPmt.PID = PmtToDuplicate.PID AndAlso sPmt.Tag.From = PmtToDuplicate.Tag.From Then
                            Dim newservice = svc.Clone
                            newservice.ProgramNumber = DupPmt.ProgramNumber
                            newservice.Tag = DupPmt
                            If DupFileds IsNot Nothing Then
                                If DupFileds.SourceId Then newservice.SourceId = DupFileds.SourceId
                                ' Unlike the PMT tag override, any non-null ShortName is applied
                                ' here, even an empty one.
                                If DupFileds.ShortName IsNot Nothing Then newservice.ShortName = DupFileds.ShortName
                                If DupFileds.MajorChannelNumber Then newservice.MajorChannelNumber = DupFileds.MajorChannelNumber
                                If DupFileds.MinorchannelNumber Then newservice.MinorChannelNumber = DupFileds.MinorchannelNumber
                            End If
                            Stream.TVCT.Channels.Add(newservice)
                            Exit For
                        End If
                    Next
                ElseIf Stream.CVCT IsNot Nothing AndAlso Stream.CVCT.IsCompleted Then
                    ' Same handling as the TVCT branch, applied to cable channels.
                    For Each svc As CVCTChannel In Stream.CVCT.Channels
                        Dim sPmt As PMT = svc.Tag
                        If sPmt.ProgramNumber = PmtToDuplicate.ProgramNumber AndAlso sPmt.PID = PmtToDuplicate.PID AndAlso sPmt.Tag.From = PmtToDuplicate.Tag.From Then
                            Dim newservice = svc.Clone
                            newservice.ProgramNumber = DupPmt.ProgramNumber
                            newservice.Tag = DupPmt
                            If DupFileds IsNot Nothing Then
                                If DupFileds.SourceId Then newservice.SourceId = DupFileds.SourceId
                                If DupFileds.ShortName IsNot Nothing Then newservice.ShortName = DupFileds.ShortName
                                If DupFileds.MajorChannelNumber Then newservice.MajorChannelNumber = DupFileds.MajorChannelNumber
                                If DupFileds.MinorchannelNumber Then newservice.MinorChannelNumber = DupFileds.MinorchannelNumber
                            End If
                            Stream.CVCT.Channels.Add(newservice)
                            Exit For
                        End If
                    Next
                End If
        End Select

        ' ShowStream is called last, after the PMT, PAT and service tables all reference the new
        ' program.
        ShowStream(DupPmt, True)

    End Sub

End Class
