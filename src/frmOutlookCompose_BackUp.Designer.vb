<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOutlookCompose
    Inherits System.Windows.Forms.Form

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <Global.System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.wv = New Microsoft.Web.WebView2.WinForms.WebView2()
        Me.pbLoading = New System.Windows.Forms.PictureBox()
        CType(Me.wv, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbLoading, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'wv
        '
        Me.wv.AllowExternalDrop = True
        Me.wv.CreationProperties = Nothing
        Me.wv.DefaultBackgroundColor = System.Drawing.Color.WhiteSmoke
        Me.wv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wv.Location = New System.Drawing.Point(0, 0)
        Me.wv.Name = "wv"
        Me.wv.Size = New System.Drawing.Size(1220, 676)
        Me.wv.TabIndex = 0
        Me.wv.ZoomFactor = 1R
        '
        'pbLoading
        '
        Me.pbLoading.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbLoading.Image = My.Resources.Resources.loading_32
        Me.pbLoading.Location = New System.Drawing.Point(1188, 644)
        Me.pbLoading.Name = "pbLoading"
        Me.pbLoading.Size = New System.Drawing.Size(32, 32)
        Me.pbLoading.TabIndex = 1
        Me.pbLoading.TabStop = False
        '
        'frmOutlookCompose
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(1220, 676)
        Me.Controls.Add(Me.pbLoading)
        Me.Controls.Add(Me.wv)
        Me.Name = "frmOutlookCompose"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Send Mail"
        CType(Me.wv, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbLoading, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

End Sub

    Private wv As Microsoft.Web.WebView2.WinForms.WebView2
    Private pbLoading As PictureBox
End Class
