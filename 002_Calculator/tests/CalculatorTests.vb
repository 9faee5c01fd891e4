''' <summary>
''' Sets frmCalculator's input controls by name, one after another, and checks that the bitrate and
''' bandwidth text follows each change. Every assertion depends on the values set before it. The
''' expected strings fit symbol rate × bits per symbol × code rate × 188/204 for the bitrate, for
''' example 27.5 × 2 × 1/2 × 188/204 ≈ 25.34, and symbol rate × (1 + roll-off) for the bandwidth,
''' for example 27.5 × 1.35 ≈ 37.1.
''' </summary>
Public Class CalculatorTests
    <Fact>
    Public Sub EachInputRecomputesBitrateAndBandwidth()
        Using form As New frmCalculator()
            Dim c = Function(name As String) form.Controls(name)
            ' The designer's start values: 2.5 MSym/s, QPSK, 1/2, 0.15.
            Assert.Equal("2.30 Mb/s", c("txtBitrate").Text)
            Assert.Equal("2.9 MHz", c("txtBandwidth").Text)
            CType(c("nudSymbolRate"), NumericUpDown).Value = 27.5D
            Assert.Equal("25.34 Mb/s", c("txtBitrate").Text)
            Assert.Equal("31.6 MHz", c("txtBandwidth").Text)
            c("cmbConstellation").Text = "16-QAM"
            Assert.Equal("50.69 Mb/s", c("txtBitrate").Text)
            c("cmbViterbiRate").Text = "3/4"
            Assert.Equal("76.03 Mb/s", c("txtBitrate").Text)
            c("cmbRollOff").Text = "0.35"
            Assert.Equal("37.1 MHz", c("txtBandwidth").Text)
        End Using
    End Sub
End Class
