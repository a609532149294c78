Imports rentelin.easyjob.WebApi.RemoteApp.Desktop.SharePoint

Public Class frmTrayContext_BackUp

    Private _curLinkTextHandler As String

    Public Event OnNewSettings()
    Public Event OnReconnectRequested()
    Public Event OnOpenNewShortCutUploadForm()

    ''' <summary>
    ''' InitializeComponent runs first because the label and theme setup below use controls it
    ''' creates; the log line marks each construction.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Logging.WriteLog("frmTrayContext.new")

        'setup layout
        Me.Icon = My.Resources.Resources.main
        Me.lblAppName.Text = "easyjob Remote Session Enhancer"

        SetupThemeManager()
    End Sub


End Class
