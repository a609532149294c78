<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTrayContext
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
        CType(web, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' web
        ' 
        web.AllowExternalDrop = False
        web.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        web.CreationProperties = Nothing
        web.DefaultBackgroundColor = Color.White
        web.Location = New Point(0, 0)
        web.Name = "web"
        web.Size = New Size(400, 500)
        web.TabIndex = 0
        web.ZoomFactor = 1R
        ' 
        ' frmTrayContext
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(401, 500)
        ControlBox = False
        Controls.Add(web)
        FormBorderStyle = FormBorderStyle.None
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmTrayContext"
        ShowIcon = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Text = "frmTrayContext"
        TopMost = True
        CType(web, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents web As Microsoft.Web.WebView2.WinForms.WebView2

End Class
