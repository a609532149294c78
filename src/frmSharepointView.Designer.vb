<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmSharepointView
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        web = New Microsoft.Web.WebView2.WinForms.WebView2()
        CType(web, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' web
        ' 
        web.AllowExternalDrop = True
        web.CreationProperties = Nothing
        web.DefaultBackgroundColor = Color.White
        web.Dock = DockStyle.Fill
        web.Location = New Point(0, 0)
        web.Name = "web"
        web.Size = New Size(972, 533)
        web.TabIndex = 0
        web.ZoomFactor = 1R
        ' 
        ' frmSharepointView
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(972, 533)
        Controls.Add(web)
        Name = "frmSharepointView"
        ShowIcon = False
        StartPosition = FormStartPosition.CenterScreen
        Text = "SharePoint"
        CType(web, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents web As Microsoft.Web.WebView2.WinForms.WebView2

End Class
