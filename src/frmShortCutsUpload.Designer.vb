<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmShortCutsUpload
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        web = New Microsoft.Web.WebView2.WinForms.WebView2
        pnlDragDrop = New TransparentPanel()
        CType(web, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' web
        ' 
        web.AllowExternalDrop = False
        web.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        web.CreationProperties = Nothing
        web.DefaultBackgroundColor = Color.White
        web.Location = New Point(0, 0)
        web.Margin = New Padding(2)
        web.Name = "web"
        web.Size = New Size(720, 300)
        web.TabIndex = 0
        web.ZoomFactor = 1.0R
        ' 
        ' pnlDragDrop
        ' 
        pnlDragDrop.BackColor = Color.Transparent
        pnlDragDrop.Cursor = Cursors.Hand
        pnlDragDrop.Location = New Point(0, 0)
        pnlDragDrop.Name = "pnlDragDrop"
        pnlDragDrop.Size = New Size(720, 300)
        pnlDragDrop.TabIndex = 1
        ' 
        ' frmShortCutsUpload
        ' 
        AllowDrop = True
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.White
        ClientSize = New Size(720, 300)
        Controls.Add(pnlDragDrop)
        Controls.Add(web)
        Margin = New Padding(2)
        MaximizeBox = False
        Name = "frmShortCutsUpload"
        ShowIcon = False
        StartPosition = FormStartPosition.CenterScreen
        TopMost = True
        CType(web, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents web As Microsoft.Web.WebView2.WinForms.WebView2
    Friend WithEvents pnlDragDrop As TransparentPanel
End Class
