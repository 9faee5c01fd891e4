' Rescales the output view's columns when the control is resized, so they keep their share of the
' width beyond the Pid column. Four columns are stretched by the ratio of new to old usable width,
' but none goes below its auto width. If the six leading columns then overflow the control, only
' the tree column gives back the excess. The new width is stored in OldWidth for the next resize.
Imports System.Windows.Forms.VisualStyles
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Drawing.Design
Imports System.Runtime.CompilerServices
Imports MyControls.TreeListView.Enums

Partial Public Class OutputStreamView
    Inherits StreamView

#Region "Declarations"

#Region "Public Shared"

#End Region

#End Region

#Region "Private"

#Region "Resize"

#End Region

#Region "Controls"

#End Region

#End Region

#Region "Protected"

#Region "Controls"

#End Region

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Skips the first sizing, while OldWidth is still zero, and any zero-width control.
        If _ResizeColumnsOnResize AndAlso (OldWidth <> 0) AndAlso (Me.Width <> 0) Then
            Dim ScaleFactor As Double
            ' Usable width excludes the Pid column and a border allowance of 4 or 2. Example with
            ' FixedSingle, Pid 50, old width 504 and new width 804: (804-54)/(504-54) gives about
            ' 1.667, so a 150-wide tree column becomes 250.
            If BorderStyle = BorderStyle_PA.FixedSingle Then
                ScaleFactor = (Me.Width - PidColumn.Width - 4) / (OldWidth - PidColumn.Width - 4)
            ElseIf BorderStyle = BorderStyle_PA.None Then
                ScaleFactor = (Me.Width - PidColumn.Width - 2) / (OldWidth - PidColumn.Width - 2)
            End If
            ' For any other border style ScaleFactor stays 0, so every scaled width is 0 and the
            ' auto widths below take over.
            Dim TreeColumnWidth As Integer = CInt(Me.Columns(TreeColumnIndex).Width * ScaleFactor)
            Dim ProgColumnWidth As Integer = CInt(Me.Columns(ProgColumnIndex).Width * ScaleFactor)
            Dim FromColumnWidth As Integer = CInt(Me.Columns(FromColumnIndex).Width * ScaleFactor)
            Dim LcnColumnWidth As Integer = CInt(Me.Columns(LcnColumnIndex).Width * ScaleFactor)
            Dim AutoTreeColumnWidth As Integer = Me.GetAutoColumnWidth(StreamView_Columns.InputView)
            Dim AutoProgColumnWidth As Integer = Me.GetAutoColumnWidth(StreamView_Columns.Type)
            Dim AutoLcnColumnWidth As Integer = Me.GetAutoColumnWidth(StreamView_Columns.OutputView)
            Dim AutoFromColumnWidth As Integer = Me.GetAutoColumnWidth(StreamView_Columns.From)
            ' Each column is floored at its auto width, even if that means ignoring the scale.
            If AutoTreeColumnWidth > TreeColumnWidth Then
                TreeColumnWidth = AutoTreeColumnWidth
            End If
            If AutoProgColumnWidth > ProgColumnWidth Then
                ProgColumnWidth = AutoProgColumnWidth
            End If
            If AutoLcnColumnWidth > LcnColumnWidth Then
                LcnColumnWidth = AutoLcnColumnWidth
            End If
            If AutoFromColumnWidth > FromColumnWidth Then
                FromColumnWidth = AutoFromColumnWidth
            End If
            Me.Columns(TreeColumnIndex).Width = TreeColumnWidth
            Me.Columns(ProgColumnIndex).Width = ProgColumnWidth
            Me.Columns(LcnColumnIndex).Width = LcnColumnWidth
            Me.Columns(FromColumnIndex).Width = FromColumnWidth
            Dim totalWidth As Integer
            ' Adds 4 pixels per column for columns 0 through 5.
            For index As Integer = 0 To 5
                totalWidth += Me.Columns(index).Width + 4
            Next
            Dim difference As Integer = totalWidth - Me.Width - 2
            ' Only the tree column absorbs the overflow, and still not below its auto width, so
            ' the total can stay wider than the control.
            If difference > 0 Then
                TreeColumnWidth -= difference
                If AutoTreeColumnWidth > TreeColumnWidth Then
                    TreeColumnWidth = AutoTreeColumnWidth
                End If
                Me.Columns(TreeColumnIndex).Width = TreeColumnWidth
            End If
            ' Becomes the baseline for the next resize ratio.
            OldWidth = Me.Width
            UserWidth = Me.Width
        End If
    End Sub

#End Region

End Class
