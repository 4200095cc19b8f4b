<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.disconnectButton = New System.Windows.Forms.Button()
        Me.connectButton = New System.Windows.Forms.Button()
        Me.IPAddrValue = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.axisSelX = New System.Windows.Forms.NumericUpDown()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.axisSelY = New System.Windows.Forms.NumericUpDown()
        Me.GroupBoxConn = New System.Windows.Forms.GroupBox()
        Me.rmcType = New System.Windows.Forms.ComboBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.posLimXValue = New System.Windows.Forms.Label()
        Me.negLimXValue = New System.Windows.Forms.Label()
        Me.posLimYValue = New System.Windows.Forms.Label()
        Me.negLimYValue = New System.Windows.Forms.Label()
        Me.xyPlotBox = New System.Windows.Forms.PictureBox()
        Me.TrailLenBar = New System.Windows.Forms.TrackBar()
        Me.Label1 = New System.Windows.Forms.Label()
        CType(Me.axisSelX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.axisSelY, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxConn.SuspendLayout()
        CType(Me.xyPlotBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TrailLenBar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'disconnectButton
        '
        Me.disconnectButton.Location = New System.Drawing.Point(9, 175)
        Me.disconnectButton.Name = "disconnectButton"
        Me.disconnectButton.Size = New System.Drawing.Size(92, 21)
        Me.disconnectButton.TabIndex = 16
        Me.disconnectButton.Text = "Disconnect"
        Me.disconnectButton.UseVisualStyleBackColor = True
        '
        'connectButton
        '
        Me.connectButton.Location = New System.Drawing.Point(9, 148)
        Me.connectButton.Name = "connectButton"
        Me.connectButton.Size = New System.Drawing.Size(92, 21)
        Me.connectButton.TabIndex = 15
        Me.connectButton.Text = "Connect"
        Me.connectButton.UseVisualStyleBackColor = True
        '
        'IPAddrValue
        '
        Me.IPAddrValue.Location = New System.Drawing.Point(12, 70)
        Me.IPAddrValue.Name = "IPAddrValue"
        Me.IPAddrValue.Size = New System.Drawing.Size(95, 20)
        Me.IPAddrValue.TabIndex = 19
        Me.IPAddrValue.TabStop = False
        Me.IPAddrValue.Text = "192.168.0.62"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(9, 54)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(61, 13)
        Me.Label9.TabIndex = 19
        Me.Label9.Text = "IP Address:"
        '
        'axisSelX
        '
        Me.axisSelX.Location = New System.Drawing.Point(54, 96)
        Me.axisSelX.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.axisSelX.Minimum = New Decimal(New Integer() {10000, 0, 0, -2147483648})
        Me.axisSelX.Name = "axisSelX"
        Me.axisSelX.Size = New System.Drawing.Size(39, 20)
        Me.axisSelX.TabIndex = 11
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(9, 98)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(39, 13)
        Me.Label10.TabIndex = 20
        Me.Label10.Text = "X-Axis:"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(9, 124)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(39, 13)
        Me.Label11.TabIndex = 21
        Me.Label11.Text = "Y-Axis:"
        '
        'axisSelY
        '
        Me.axisSelY.Location = New System.Drawing.Point(54, 122)
        Me.axisSelY.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.axisSelY.Minimum = New Decimal(New Integer() {10000, 0, 0, -2147483648})
        Me.axisSelY.Name = "axisSelY"
        Me.axisSelY.Size = New System.Drawing.Size(39, 20)
        Me.axisSelY.TabIndex = 22
        Me.axisSelY.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'GroupBoxConn
        '
        Me.GroupBoxConn.Controls.Add(Me.rmcType)
        Me.GroupBoxConn.Controls.Add(Me.Label18)
        Me.GroupBoxConn.Controls.Add(Me.axisSelY)
        Me.GroupBoxConn.Controls.Add(Me.Label11)
        Me.GroupBoxConn.Controls.Add(Me.Label10)
        Me.GroupBoxConn.Controls.Add(Me.axisSelX)
        Me.GroupBoxConn.Controls.Add(Me.Label9)
        Me.GroupBoxConn.Controls.Add(Me.IPAddrValue)
        Me.GroupBoxConn.Controls.Add(Me.disconnectButton)
        Me.GroupBoxConn.Controls.Add(Me.connectButton)
        Me.GroupBoxConn.Location = New System.Drawing.Point(12, 12)
        Me.GroupBoxConn.Name = "GroupBoxConn"
        Me.GroupBoxConn.Size = New System.Drawing.Size(115, 203)
        Me.GroupBoxConn.TabIndex = 23
        Me.GroupBoxConn.TabStop = False
        Me.GroupBoxConn.Text = "Connection"
        '
        'rmcType
        '
        Me.rmcType.FormattingEnabled = True
        Me.rmcType.Items.AddRange(New Object() {"RMC70", "RMC150"})
        Me.rmcType.Location = New System.Drawing.Point(9, 32)
        Me.rmcType.Name = "rmcType"
        Me.rmcType.Size = New System.Drawing.Size(94, 21)
        Me.rmcType.TabIndex = 24
        Me.rmcType.Text = "RMC70"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(9, 16)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(61, 13)
        Me.Label18.TabIndex = 23
        Me.Label18.Text = "RMC Type:"
        '
        'Timer1
        '
        Me.Timer1.Interval = 50
        '
        'posLimXValue
        '
        Me.posLimXValue.AutoSize = True
        Me.posLimXValue.Location = New System.Drawing.Point(402, 4)
        Me.posLimXValue.Name = "posLimXValue"
        Me.posLimXValue.Size = New System.Drawing.Size(19, 13)
        Me.posLimXValue.TabIndex = 20
        Me.posLimXValue.Text = "20"
        '
        'negLimXValue
        '
        Me.negLimXValue.AutoSize = True
        Me.negLimXValue.Location = New System.Drawing.Point(180, 4)
        Me.negLimXValue.Name = "negLimXValue"
        Me.negLimXValue.Size = New System.Drawing.Size(13, 13)
        Me.negLimXValue.TabIndex = 27
        Me.negLimXValue.Text = "0"
        '
        'posLimYValue
        '
        Me.posLimYValue.AutoSize = True
        Me.posLimYValue.Location = New System.Drawing.Point(140, 15)
        Me.posLimYValue.Name = "posLimYValue"
        Me.posLimYValue.Size = New System.Drawing.Size(25, 13)
        Me.posLimYValue.TabIndex = 28
        Me.posLimYValue.Text = "202"
        '
        'negLimYValue
        '
        Me.negLimYValue.AutoSize = True
        Me.negLimYValue.Location = New System.Drawing.Point(140, 244)
        Me.negLimYValue.Name = "negLimYValue"
        Me.negLimYValue.Size = New System.Drawing.Size(13, 13)
        Me.negLimYValue.TabIndex = 29
        Me.negLimYValue.Text = "0"
        '
        'xyPlotBox
        '
        Me.xyPlotBox.BackColor = System.Drawing.Color.White
        Me.xyPlotBox.Location = New System.Drawing.Point(165, 20)
        Me.xyPlotBox.Name = "xyPlotBox"
        Me.xyPlotBox.Size = New System.Drawing.Size(270, 270)
        Me.xyPlotBox.TabIndex = 34
        Me.xyPlotBox.TabStop = False
        '
        'TrailLenBar
        '
        Me.TrailLenBar.Location = New System.Drawing.Point(12, 244)
        Me.TrailLenBar.Maximum = 100
        Me.TrailLenBar.Minimum = 2
        Me.TrailLenBar.Name = "TrailLenBar"
        Me.TrailLenBar.Size = New System.Drawing.Size(115, 45)
        Me.TrailLenBar.TabIndex = 35
        Me.TrailLenBar.TabStop = False
        Me.TrailLenBar.TickFrequency = 5
        Me.TrailLenBar.Value = 25
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 228)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(63, 13)
        Me.Label1.TabIndex = 25
        Me.Label1.Text = "Trail Length"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(490, 319)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TrailLenBar)
        Me.Controls.Add(Me.xyPlotBox)
        Me.Controls.Add(Me.negLimYValue)
        Me.Controls.Add(Me.posLimYValue)
        Me.Controls.Add(Me.negLimXValue)
        Me.Controls.Add(Me.posLimXValue)
        Me.Controls.Add(Me.GroupBoxConn)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(300, 300)
        Me.Name = "Form1"
        Me.Text = "2-D RMC Monitor"
        CType(Me.axisSelX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.axisSelY, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxConn.ResumeLayout(False)
        Me.GroupBoxConn.PerformLayout()
        CType(Me.xyPlotBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TrailLenBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents disconnectButton As System.Windows.Forms.Button
    Friend WithEvents connectButton As System.Windows.Forms.Button
    Friend WithEvents IPAddrValue As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents axisSelX As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents axisSelY As System.Windows.Forms.NumericUpDown
    Friend WithEvents GroupBoxConn As System.Windows.Forms.GroupBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents posLimXValue As System.Windows.Forms.Label
    Friend WithEvents negLimXValue As System.Windows.Forms.Label
    Friend WithEvents posLimYValue As System.Windows.Forms.Label
    Friend WithEvents negLimYValue As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents rmcType As System.Windows.Forms.ComboBox
    Friend WithEvents xyPlotBox As System.Windows.Forms.PictureBox
    Friend WithEvents TrailLenBar As System.Windows.Forms.TrackBar
    Friend WithEvents Label1 As System.Windows.Forms.Label

End Class
