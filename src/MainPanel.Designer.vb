<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainPanel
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
        Me.btnReconnect = New System.Windows.Forms.Button()
        Me.btnDisconnect = New System.Windows.Forms.Button()
        Me.lblProjects = New System.Windows.Forms.Label()
        Me.lblDisplayed = New System.Windows.Forms.Label()
        Me.lblSpawning = New System.Windows.Forms.Label()
        Me.lblRemoving = New System.Windows.Forms.Label()
        Me.lblGroundInfo = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnTest = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnReconnect
        '
        Me.btnReconnect.Location = New System.Drawing.Point(45, 136)
        Me.btnReconnect.Name = "btnReconnect"
        Me.btnReconnect.Size = New System.Drawing.Size(116, 24)
        Me.btnReconnect.TabIndex = 0
        Me.btnReconnect.Text = "Reconnect"
        Me.btnReconnect.UseVisualStyleBackColor = True
        '
        'btnDisconnect
        '
        Me.btnDisconnect.Location = New System.Drawing.Point(202, 136)
        Me.btnDisconnect.Name = "btnDisconnect"
        Me.btnDisconnect.Size = New System.Drawing.Size(116, 24)
        Me.btnDisconnect.TabIndex = 2
        Me.btnDisconnect.Text = "Disconnect"
        Me.btnDisconnect.UseVisualStyleBackColor = True
        '
        'lblProjects
        '
        Me.lblProjects.AutoSize = True
        Me.lblProjects.Location = New System.Drawing.Point(54, 19)
        Me.lblProjects.Name = "lblProjects"
        Me.lblProjects.Size = New System.Drawing.Size(96, 13)
        Me.lblProjects.TabIndex = 6
        Me.lblProjects.Text = "Projects Deployed:"
        '
        'lblDisplayed
        '
        Me.lblDisplayed.AutoSize = True
        Me.lblDisplayed.Location = New System.Drawing.Point(199, 19)
        Me.lblDisplayed.Name = "lblDisplayed"
        Me.lblDisplayed.Size = New System.Drawing.Size(90, 13)
        Me.lblDisplayed.TabIndex = 7
        Me.lblDisplayed.Text = "Lights Displayed: "
        '
        'lblSpawning
        '
        Me.lblSpawning.AutoSize = True
        Me.lblSpawning.Location = New System.Drawing.Point(201, 47)
        Me.lblSpawning.Name = "lblSpawning"
        Me.lblSpawning.Size = New System.Drawing.Size(88, 13)
        Me.lblSpawning.TabIndex = 8
        Me.lblSpawning.Text = "Being Spawned: "
        '
        'lblRemoving
        '
        Me.lblRemoving.AutoSize = True
        Me.lblRemoving.Location = New System.Drawing.Point(201, 75)
        Me.lblRemoving.Name = "lblRemoving"
        Me.lblRemoving.Size = New System.Drawing.Size(91, 13)
        Me.lblRemoving.TabIndex = 9
        Me.lblRemoving.Text = "To Be Removed: "
        '
        'lblGroundInfo
        '
        Me.lblGroundInfo.AutoSize = True
        Me.lblGroundInfo.Location = New System.Drawing.Point(211, 103)
        Me.lblGroundInfo.Name = "lblGroundInfo"
        Me.lblGroundInfo.Size = New System.Drawing.Size(112, 13)
        Me.lblGroundInfo.TabIndex = 10
        Me.lblGroundInfo.Text = "Awaiting Ground Info: "
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(27, 103)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(39, 13)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "Label1"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(122, 103)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(39, 13)
        Me.Label2.TabIndex = 12
        Me.Label2.Text = "Label2"
        '
        'btnTest
        '
        Me.btnTest.Location = New System.Drawing.Point(324, 136)
        Me.btnTest.Name = "btnTest"
        Me.btnTest.Size = New System.Drawing.Size(116, 24)
        Me.btnTest.TabIndex = 13
        Me.btnTest.Text = "Test"
        Me.btnTest.UseVisualStyleBackColor = True
        '
        'MainPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(448, 185)
        Me.Controls.Add(Me.btnTest)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblGroundInfo)
        Me.Controls.Add(Me.lblRemoving)
        Me.Controls.Add(Me.lblSpawning)
        Me.Controls.Add(Me.lblDisplayed)
        Me.Controls.Add(Me.lblProjects)
        Me.Controls.Add(Me.btnDisconnect)
        Me.Controls.Add(Me.btnReconnect)
        Me.Name = "MainPanel"
        Me.Text = "Form1"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnReconnect As System.Windows.Forms.Button
    Friend WithEvents btnDisconnect As System.Windows.Forms.Button

    Friend WithEvents lblProjects As System.Windows.Forms.Label
    Friend WithEvents lblDisplayed As System.Windows.Forms.Label
    Friend WithEvents lblSpawning As System.Windows.Forms.Label
    Friend WithEvents lblRemoving As System.Windows.Forms.Label
    Friend WithEvents lblGroundInfo As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnTest As Button
End Class
