<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SimCabTest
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
        Me.btnGo = New System.Windows.Forms.Button()
        Me.cbRunway = New System.Windows.Forms.ComboBox()
        Me.chkEdge = New System.Windows.Forms.CheckBox()
        Me.chkCL = New System.Windows.Forms.CheckBox()
        Me.chkThreshold = New System.Windows.Forms.CheckBox()
        Me.chkStop = New System.Windows.Forms.CheckBox()
        Me.chkTDZone = New System.Windows.Forms.CheckBox()
        Me.chkPV = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkApproach = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cbAirport = New System.Windows.Forms.ComboBox()
        Me.btnAllOn = New System.Windows.Forms.Button()
        Me.btnAllOff = New System.Windows.Forms.Button()
        Me.gbCategory = New System.Windows.Forms.GroupBox()
        Me.rbApronEdge = New System.Windows.Forms.RadioButton()
        Me.rbBeacon = New System.Windows.Forms.RadioButton()
        Me.rbTaxiways = New System.Windows.Forms.RadioButton()
        Me.rbRunway = New System.Windows.Forms.RadioButton()
        Me.btnAuto = New System.Windows.Forms.Button()
        Me.gbCategory.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnGo
        '
        Me.btnGo.Location = New System.Drawing.Point(412, 161)
        Me.btnGo.Name = "btnGo"
        Me.btnGo.Size = New System.Drawing.Size(148, 46)
        Me.btnGo.TabIndex = 4
        Me.btnGo.Text = "Control Lights"
        Me.btnGo.UseVisualStyleBackColor = True
        '
        'cbRunway
        '
        Me.cbRunway.FormattingEnabled = True
        Me.cbRunway.Location = New System.Drawing.Point(71, 54)
        Me.cbRunway.Name = "cbRunway"
        Me.cbRunway.Size = New System.Drawing.Size(50, 21)
        Me.cbRunway.TabIndex = 5
        '
        'chkEdge
        '
        Me.chkEdge.AutoSize = True
        Me.chkEdge.Location = New System.Drawing.Point(148, 56)
        Me.chkEdge.Name = "chkEdge"
        Me.chkEdge.Size = New System.Drawing.Size(51, 17)
        Me.chkEdge.TabIndex = 6
        Me.chkEdge.Text = "Edge"
        Me.chkEdge.UseVisualStyleBackColor = True
        '
        'chkCL
        '
        Me.chkCL.AutoSize = True
        Me.chkCL.Location = New System.Drawing.Point(214, 58)
        Me.chkCL.Name = "chkCL"
        Me.chkCL.Size = New System.Drawing.Size(44, 17)
        Me.chkCL.TabIndex = 7
        Me.chkCL.Text = "C/L"
        Me.chkCL.UseVisualStyleBackColor = True
        '
        'chkThreshold
        '
        Me.chkThreshold.AutoSize = True
        Me.chkThreshold.Location = New System.Drawing.Point(360, 58)
        Me.chkThreshold.Name = "chkThreshold"
        Me.chkThreshold.Size = New System.Drawing.Size(73, 17)
        Me.chkThreshold.TabIndex = 9
        Me.chkThreshold.Text = "Threshold"
        Me.chkThreshold.UseVisualStyleBackColor = True
        '
        'chkStop
        '
        Me.chkStop.AutoSize = True
        Me.chkStop.Location = New System.Drawing.Point(536, 58)
        Me.chkStop.Name = "chkStop"
        Me.chkStop.Size = New System.Drawing.Size(51, 17)
        Me.chkStop.TabIndex = 10
        Me.chkStop.Text = "Stop "
        Me.chkStop.UseVisualStyleBackColor = True
        '
        'chkTDZone
        '
        Me.chkTDZone.AutoSize = True
        Me.chkTDZone.Location = New System.Drawing.Point(450, 58)
        Me.chkTDZone.Name = "chkTDZone"
        Me.chkTDZone.Size = New System.Drawing.Size(69, 17)
        Me.chkTDZone.TabIndex = 11
        Me.chkTDZone.Text = "TD Zone"
        Me.chkTDZone.UseVisualStyleBackColor = True
        '
        'chkPV
        '
        Me.chkPV.AutoSize = True
        Me.chkPV.Location = New System.Drawing.Point(593, 58)
        Me.chkPV.Name = "chkPV"
        Me.chkPV.Size = New System.Drawing.Size(79, 17)
        Me.chkPV.TabIndex = 12
        Me.chkPV.Text = "PAPI/VASI"
        Me.chkPV.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(19, 57)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(46, 13)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "Runway"
        '
        'chkApproach
        '
        Me.chkApproach.AutoSize = True
        Me.chkApproach.Location = New System.Drawing.Point(277, 58)
        Me.chkApproach.Name = "chkApproach"
        Me.chkApproach.Size = New System.Drawing.Size(72, 17)
        Me.chkApproach.TabIndex = 14
        Me.chkApproach.Text = "Approach"
        Me.chkApproach.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(234, 25)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(37, 13)
        Me.Label2.TabIndex = 16
        Me.Label2.Text = "Airport"
        '
        'cbAirport
        '
        Me.cbAirport.FormattingEnabled = True
        Me.cbAirport.Location = New System.Drawing.Point(277, 22)
        Me.cbAirport.Name = "cbAirport"
        Me.cbAirport.Size = New System.Drawing.Size(79, 21)
        Me.cbAirport.TabIndex = 15
        '
        'btnAllOn
        '
        Me.btnAllOn.Location = New System.Drawing.Point(205, 161)
        Me.btnAllOn.Name = "btnAllOn"
        Me.btnAllOn.Size = New System.Drawing.Size(66, 46)
        Me.btnAllOn.TabIndex = 20
        Me.btnAllOn.Text = "All On"
        Me.btnAllOn.UseVisualStyleBackColor = True
        '
        'btnAllOff
        '
        Me.btnAllOff.Location = New System.Drawing.Point(292, 161)
        Me.btnAllOff.Name = "btnAllOff"
        Me.btnAllOff.Size = New System.Drawing.Size(57, 46)
        Me.btnAllOff.TabIndex = 21
        Me.btnAllOff.Text = "All Off"
        Me.btnAllOff.UseVisualStyleBackColor = True
        '
        'gbCategory
        '
        Me.gbCategory.Controls.Add(Me.rbApronEdge)
        Me.gbCategory.Controls.Add(Me.rbBeacon)
        Me.gbCategory.Controls.Add(Me.rbTaxiways)
        Me.gbCategory.Controls.Add(Me.rbRunway)
        Me.gbCategory.Location = New System.Drawing.Point(127, 92)
        Me.gbCategory.Name = "gbCategory"
        Me.gbCategory.Size = New System.Drawing.Size(433, 50)
        Me.gbCategory.TabIndex = 23
        Me.gbCategory.TabStop = False
        Me.gbCategory.Text = "Category"
        '
        'rbApronEdge
        '
        Me.rbApronEdge.AutoSize = True
        Me.rbApronEdge.Location = New System.Drawing.Point(222, 19)
        Me.rbApronEdge.Name = "rbApronEdge"
        Me.rbApronEdge.Size = New System.Drawing.Size(81, 17)
        Me.rbApronEdge.TabIndex = 3
        Me.rbApronEdge.TabStop = True
        Me.rbApronEdge.Text = "Apron Edge"
        Me.rbApronEdge.UseVisualStyleBackColor = True
        '
        'rbBeacon
        '
        Me.rbBeacon.AutoSize = True
        Me.rbBeacon.Location = New System.Drawing.Point(332, 19)
        Me.rbBeacon.Name = "rbBeacon"
        Me.rbBeacon.Size = New System.Drawing.Size(95, 17)
        Me.rbBeacon.TabIndex = 2
        Me.rbBeacon.TabStop = True
        Me.rbBeacon.Text = "Airport Beacon"
        Me.rbBeacon.UseVisualStyleBackColor = True
        '
        'rbTaxiways
        '
        Me.rbTaxiways.AutoSize = True
        Me.rbTaxiways.Location = New System.Drawing.Point(123, 19)
        Me.rbTaxiways.Name = "rbTaxiways"
        Me.rbTaxiways.Size = New System.Drawing.Size(69, 17)
        Me.rbTaxiways.TabIndex = 1
        Me.rbTaxiways.TabStop = True
        Me.rbTaxiways.Text = "Taxiways"
        Me.rbTaxiways.UseVisualStyleBackColor = True
        '
        'rbRunway
        '
        Me.rbRunway.AutoSize = True
        Me.rbRunway.Location = New System.Drawing.Point(18, 19)
        Me.rbRunway.Name = "rbRunway"
        Me.rbRunway.Size = New System.Drawing.Size(64, 17)
        Me.rbRunway.TabIndex = 0
        Me.rbRunway.TabStop = True
        Me.rbRunway.Text = "Runway"
        Me.rbRunway.UseVisualStyleBackColor = True
        '
        'btnAuto
        '
        Me.btnAuto.Location = New System.Drawing.Point(125, 161)
        Me.btnAuto.Name = "btnAuto"
        Me.btnAuto.Size = New System.Drawing.Size(57, 46)
        Me.btnAuto.TabIndex = 24
        Me.btnAuto.Text = "Auto"
        Me.btnAuto.UseVisualStyleBackColor = True
        '
        'SimCabTest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(684, 228)
        Me.Controls.Add(Me.btnAuto)
        Me.Controls.Add(Me.gbCategory)
        Me.Controls.Add(Me.btnAllOff)
        Me.Controls.Add(Me.btnAllOn)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cbAirport)
        Me.Controls.Add(Me.chkApproach)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.chkPV)
        Me.Controls.Add(Me.chkTDZone)
        Me.Controls.Add(Me.chkStop)
        Me.Controls.Add(Me.chkThreshold)
        Me.Controls.Add(Me.chkCL)
        Me.Controls.Add(Me.chkEdge)
        Me.Controls.Add(Me.cbRunway)
        Me.Controls.Add(Me.btnGo)
        Me.Name = "SimCabTest"
        Me.Text = "SimCab"
        Me.gbCategory.ResumeLayout(False)
        Me.gbCategory.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnGo As Button
    Friend WithEvents cbRunway As ComboBox
    Friend WithEvents chkEdge As CheckBox
    Friend WithEvents chkCL As CheckBox
    Friend WithEvents chkThreshold As CheckBox
    Friend WithEvents chkStop As CheckBox
    Friend WithEvents chkTDZone As CheckBox
    Friend WithEvents chkPV As CheckBox
    Friend WithEvents Label1 As Label
    Friend WithEvents chkApproach As CheckBox
    Friend WithEvents Label2 As Label
    Friend WithEvents cbAirport As ComboBox
    Friend WithEvents btnAllOn As Button
    Friend WithEvents btnAllOff As Button
    Friend WithEvents gbCategory As GroupBox
    Friend WithEvents rbApronEdge As RadioButton
    Friend WithEvents rbBeacon As RadioButton
    Friend WithEvents rbTaxiways As RadioButton
    Friend WithEvents rbRunway As RadioButton
    Friend WithEvents btnAuto As Button
End Class
