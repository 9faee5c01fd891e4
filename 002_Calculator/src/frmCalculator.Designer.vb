<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCalculator
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCalculator))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.nudSymbolRate = New System.Windows.Forms.NumericUpDown()
        Me.cmbViterbiRate = New MyControls.ReadOnlyComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbConstellation = New MyControls.ReadOnlyComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtBitrate = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtBandwidth = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cmbRollOff = New MyControls.ReadOnlyComboBox()
        CType(Me.nudSymbolRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(30, 34)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(67, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Symbol Rate"
        '
        'nudSymbolRate
        '
        Me.nudSymbolRate.DecimalPlaces = 1
        Me.nudSymbolRate.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.nudSymbolRate.Location = New System.Drawing.Point(100, 32)
        Me.nudSymbolRate.Maximum = New Decimal(New Integer() {48, 0, 0, 0})
        Me.nudSymbolRate.Minimum = New Decimal(New Integer() {25, 0, 0, 65536})
        Me.nudSymbolRate.Name = "nudSymbolRate"
        Me.nudSymbolRate.Size = New System.Drawing.Size(41, 20)
        Me.nudSymbolRate.TabIndex = 1
        Me.nudSymbolRate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudSymbolRate.Value = New Decimal(New Integer() {25, 0, 0, 65536})
        '
        'cmbViterbiRate
        '
        Me.cmbViterbiRate.FormattingEnabled = True
        Me.cmbViterbiRate.Items.AddRange(New Object() {"1/2", "2/3", "3/4", "5/6", "7/8", "9/10", "11/12", "13/14"})
        Me.cmbViterbiRate.Location = New System.Drawing.Point(100, 113)
        Me.cmbViterbiRate.Name = "cmbViterbiRate"
        Me.cmbViterbiRate.ReadOnly = True
        Me.cmbViterbiRate.SearchingMode = MyControls.ReadOnlyComboBox.ReadOnlyComboBoxSearchingMode.StartWith
        Me.cmbViterbiRate.Size = New System.Drawing.Size(88, 21)
        Me.cmbViterbiRate.TabIndex = 2
        Me.cmbViterbiRate.Text = "1/2"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(30, 116)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(62, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Viterbi Rate"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(30, 75)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(67, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Constellation"
        '
        'cmbConstellation
        '
        Me.cmbConstellation.FormattingEnabled = True
        Me.cmbConstellation.Items.AddRange(New Object() {"QPSK", "16-QAM", "32-QAM", "64-QAM", "128-QAM", "256-QAM"})
        Me.cmbConstellation.Location = New System.Drawing.Point(100, 72)
        Me.cmbConstellation.Name = "cmbConstellation"
        Me.cmbConstellation.ReadOnly = True
        Me.cmbConstellation.SearchingMode = MyControls.ReadOnlyComboBox.ReadOnlyComboBoxSearchingMode.StartWith
        Me.cmbConstellation.Size = New System.Drawing.Size(88, 21)
        Me.cmbConstellation.TabIndex = 4
        Me.cmbConstellation.Text = "QPSK"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(142, 34)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(46, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "MSym/s"
        '
        'txtBitrate
        '
        Me.txtBitrate.BackColor = System.Drawing.SystemColors.Info
        Me.txtBitrate.Location = New System.Drawing.Point(256, 74)
        Me.txtBitrate.Name = "txtBitrate"
        Me.txtBitrate.ReadOnly = True
        Me.txtBitrate.Size = New System.Drawing.Size(100, 20)
        Me.txtBitrate.TabIndex = 7
        Me.txtBitrate.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(253, 58)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(37, 13)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Bitrate"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(253, 113)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(57, 13)
        Me.Label6.TabIndex = 10
        Me.Label6.Text = "Bandwidth"
        '
        'txtBandwidth
        '
        Me.txtBandwidth.BackColor = System.Drawing.SystemColors.Info
        Me.txtBandwidth.Location = New System.Drawing.Point(256, 129)
        Me.txtBandwidth.Name = "txtBandwidth"
        Me.txtBandwidth.ReadOnly = True
        Me.txtBandwidth.Size = New System.Drawing.Size(100, 20)
        Me.txtBandwidth.TabIndex = 9
        Me.txtBandwidth.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(30, 157)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(42, 13)
        Me.Label7.TabIndex = 12
        Me.Label7.Text = "Roll-Off"
        '
        'cmbRollOff
        '
        Me.cmbRollOff.FormattingEnabled = True
        Me.cmbRollOff.Items.AddRange(New Object() {"0.15", "0.20", "0.25", "0.30", "0.35"})
        Me.cmbRollOff.Location = New System.Drawing.Point(100, 154)
        Me.cmbRollOff.Name = "cmbRollOff"
        Me.cmbRollOff.ReadOnly = True
        Me.cmbRollOff.SearchingMode = MyControls.ReadOnlyComboBox.ReadOnlyComboBoxSearchingMode.StartWith
        Me.cmbRollOff.Size = New System.Drawing.Size(88, 21)
        Me.cmbRollOff.TabIndex = 11
        Me.cmbRollOff.Text = "0.15"
        '
        'frmCalculator
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(405, 207)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.cmbRollOff)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtBandwidth)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtBitrate)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cmbConstellation)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmbViterbiRate)
        Me.Controls.Add(Me.nudSymbolRate)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label4)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmCalculator"
        Me.Text = "Bitrate & Bandwidth Calculator"
        CType(Me.nudSymbolRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents nudSymbolRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbViterbiRate As MyControls.ReadOnlyComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmbConstellation As MyControls.ReadOnlyComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtBitrate As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtBandwidth As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmbRollOff As MyControls.ReadOnlyComboBox

End Class
