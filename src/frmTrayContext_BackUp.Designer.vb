<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTrayContext_BackUp
    Inherits System.Windows.Forms.Form

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <Global.System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlMember1 = New System.Windows.Forms.Panel()
        Me.lblConnectionState = New System.Windows.Forms.Label()
        Me.pbAnimation = New System.Windows.Forms.PictureBox()
        Me.lblServerName = New System.Windows.Forms.Label()
        Me.lblAppName = New System.Windows.Forms.Label()
        Me.pbLogo = New System.Windows.Forms.PictureBox()
        Me.flpnlMember2 = New valePanel()
        Me.flpnlMember3 = New valePanel()
        Me.pnlMember1.SuspendLayout()
        CType(Me.pbAnimation, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlMember1
        '
        Me.pnlMember1.Controls.Add(Me.lblConnectionState)
        Me.pnlMember1.Controls.Add(Me.pbAnimation)
        Me.pnlMember1.Controls.Add(Me.lblServerName)
        Me.pnlMember1.Controls.Add(Me.lblAppName)
        Me.pnlMember1.Controls.Add(Me.pbLogo)
        Me.flpnlMember3.SetFlowBreak(Me.pnlMember1, True)
        Me.pnlMember1.Location = New System.Drawing.Point(3, 3)
        Me.pnlMember1.Name = "pnlMember1"
        Me.pnlMember1.Size = New System.Drawing.Size(300, 127)
        Me.pnlMember1.TabIndex = 15
        '
        'lblConnectionState
        '
        Me.lblConnectionState.Location = New System.Drawing.Point(156, 3)
        Me.lblConnectionState.MinimumSize = New System.Drawing.Size(100, 0)
        Me.lblConnectionState.Name = "lblConnectionState"
        Me.lblConnectionState.Size = New System.Drawing.Size(120, 40)
        Me.lblConnectionState.TabIndex = 17
        Me.lblConnectionState.Text = "lblConnectionState"
        Me.lblConnectionState.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pbAnimation
        '
        Me.pbAnimation.Location = New System.Drawing.Point(3, 3)
        Me.pbAnimation.Name = "pbAnimation"
        Me.pbAnimation.Size = New System.Drawing.Size(32, 32)
        Me.pbAnimation.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbAnimation.TabIndex = 22
        Me.pbAnimation.TabStop = False
        '
        'lblServerName
        '
        Me.lblServerName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblServerName.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblServerName.Location = New System.Drawing.Point(3, 45)
        Me.lblServerName.Name = "lblServerName"
        Me.lblServerName.Size = New System.Drawing.Size(120, 20)
        Me.lblServerName.TabIndex = 21
        Me.lblServerName.Text = "Server Name"
        Me.lblServerName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblAppName
        '
        Me.lblAppName.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.lblAppName.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.lblAppName.Location = New System.Drawing.Point(54, 3)
        Me.lblAppName.Name = "lblAppName"
        Me.lblAppName.Size = New System.Drawing.Size(185, 36)
        Me.lblAppName.TabIndex = 20
        Me.lblAppName.Text = "easyjob Remote Session Enhancer"
        Me.lblAppName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pbLogo
        '
        Me.pbLogo.Image = My.Resources.Resources.main_48
        Me.pbLogo.Location = New System.Drawing.Point(12, 4)
        Me.pbLogo.Name = "pbLogo"
        Me.pbLogo.Size = New System.Drawing.Size(36, 36)
        Me.pbLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbLogo.TabIndex = 19
        Me.pbLogo.TabStop = False
        '
        'flpnlMember2
        '
        Me.flpnlMember2.AutoSizeBehaviour = valePanel.enAutoSizeBehaviour.AutoSizeEnabled
        Me.flpnlMember2.FlowBreak = True
        Me.flpnlMember2.Location = New System.Drawing.Point(3, 12)
        Me.flpnlMember2.Name = "flpnlMember2"
        Me.flpnlMember2.Padding = New System.Windows.Forms.Padding(12, 4, 12, 4)
        Me.flpnlMember2.Size = New System.Drawing.Size(294, 4)
        Me.flpnlMember2.TabIndex = 3
        '
        'flpnlMember3
        '
        Me.flpnlMember3.AutoSize = True
        Me.flpnlMember3.AutoSizeBehaviour = valePanel.enAutoSizeBehaviour.SizeFitControls_DynamicFormSizeWidth
        Me.flpnlMember3.AutoSizeLimit.MaxWidth = 600
        Me.flpnlMember3.Controls.Add(Me.pnlMember1)
        Me.flpnlMember3.Location = New System.Drawing.Point(6, 95)
        Me.flpnlMember3.Name = "flpnlMember3"
        Me.flpnlMember3.Padding = New System.Windows.Forms.Padding(3)
        Me.flpnlMember3.Size = New System.Drawing.Size(306, 133)
        Me.flpnlMember3.TabIndex = 2
        '
        'frmTrayContext
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(250, 300)
        Me.Controls.Add(Me.flpnlMember2)
        Me.Controls.Add(Me.flpnlMember3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "frmTrayContext_BackUp"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.ResumeLayout(False)

        Me.pnlMember1.ResumeLayout(False)
        CType(Me.pbAnimation, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

End Sub

    Private flpnlMember2 As valePanel
    Private flpnlMember3 As valePanel
    Private pnlMember1 As Panel
    Private lblConnectionState As Label
    Private pbAnimation As PictureBox
    Private lblServerName As Label
    Private lblAppName As Label
    Private pbLogo As PictureBox
End Class
