''' <summary>
''' Recomputes a digital link's bitrate and occupied bandwidth whenever the symbol rate, code rate,
''' constellation or roll-off changes, since every input handler simply calls Calculate. Calculate
''' maps the selected items to numeric factors and writes formatted results to two text boxes.
''' </summary>
Public Class frmCalculator
    Private Sub nudSymbolRate_ValueChanged(sender As Object, e As EventArgs) Handles nudSymbolRate.ValueChanged
        Calculate()
    End Sub

    Private Sub cmbViterbiRate_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbViterbiRate.SelectedIndexChanged
        Calculate()
    End Sub

    Private Sub cmbConstellation_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbConstellation.SelectedIndexChanged
        Calculate()
    End Sub

    Private Sub cmbRollOff_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbRollOff.SelectedIndexChanged
        Calculate()
    End Sub

    Private Sub Calculate()
        ' Singles start at zero, so a selection matching no Case leaves its factor at 0.
        Dim sngBitsPerSymbol, sngViterbi, sngBandwidth, sngBitrate As Single
        Select Case cmbConstellation.SelectedItem
            Case "QPSK"
                sngBitsPerSymbol = 2
            Case "16-QAM"
                sngBitsPerSymbol = 4
            Case "32-QAM"
                sngBitsPerSymbol = 5
            Case "64-QAM"
                sngBitsPerSymbol = 6
            Case "128-QAM"
                sngBitsPerSymbol = 7
            Case "256-QAM"
                sngBitsPerSymbol = 8
        End Select
        Select Case cmbViterbiRate.SelectedItem
            Case "1/2"
                sngViterbi = 1 / 2
            Case "2/3"
                sngViterbi = 2 / 3
            Case "3/4"
                sngViterbi = 3 / 4
            Case "5/6"
                sngViterbi = 5 / 6
            Case "7/8"
                sngViterbi = 7 / 8
            Case "9/10"
                sngViterbi = 9 / 10
            Case "11/12"
                sngViterbi = 11 / 12
            Case "13/14"
                sngViterbi = 13 / 14
        End Select
        ' Parsing with en-US keeps a roll-off item like "0.35" valid on machines using comma
        ' decimals.
        Dim sngAlpha As Single = Convert.ToSingle(cmbRollOff.SelectedItem, New System.Globalization.CultureInfo("En-US"))
        ' Example: 27.5 symbol rate, 3/4, QPSK gives 27.5 × 235/255 × 0.75 × 2 ≈ 38.01 Mb/s.
        sngBitrate = nudSymbolRate.Value * (235 / 255) * sngViterbi * sngBitsPerSymbol
        ' Example: 27.5 with roll-off 0.35 gives 37.125, shown as 37.1 MHz.
        sngBandwidth = nudSymbolRate.Value * (1 + sngAlpha)

        ' The "0.00" format keeps trailing zeros after rounding, so 38 shows as 38.00.
        txtBitrate.Text = Format(Math.Round(sngBitrate, 2), "0.00") & " Mb/s"
        txtBandwidth.Text = Format(Math.Round(sngBandwidth, 1), "0.0") & " MHz"
    End Sub
End Class
