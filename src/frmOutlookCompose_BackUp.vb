Imports Newtonsoft.Json.Linq

Public Class frmOutlookCompose

#Region " STATIC MEMBERS "

#End Region

#Region " PUBLIC EVENTS "

#End Region

#Region " PUBLIC MEMBERS "

#End Region

#Region " PRIVATE MEMBERS "

    ''' <summary>
    ''' The mailto URL is kept here until navigation completes, because it is posted to the page
    ''' only then.
    ''' </summary>
    Private _composeMailtoUrl As String

#End Region

#Region " PUBLIC PROPERTIES "

#End Region

#Region " PRIVATE PROPERTIES "

#End Region

#Region " CONSTRUCTOR "

    ''' <summary>
    ''' InitWebView2 is started but not awaited, so the constructor returns while pbLoading is still
    ''' showing. If the task faults, the exception is only logged. NavigationCompleted then never
    ''' fires, and the loading indicator stays visible.
    ''' </summary>
    Public Sub New(ByVal composeMailtoUrl As String)
        InitializeComponent()

        'setup layout
        Me.Icon = My.Resources.Resources.main

        Me.Text = Functions.GetLngText("easyjob Mail öffnen...", "Open easyjob Mail...")
        Me.pbLoading.Visible = True

        _composeMailtoUrl = composeMailtoUrl

        'init webview; a failure is logged
        InitWebView2(composeMailtoUrl).ContinueWith(Sub(t) Logging.WriteEventLog(t.Exception, "Exception"), TaskContinuationOptions.OnlyOnFaulted)
    End Sub

    Private Async Function InitWebView2(composeMailtoUrl As String) As Task
        Dim env = Await Microsoft.Web.WebView2.Core.CoreWebView2Environment.CreateAsync(
            userDataFolder:=WebView2Helper.UserDataDirectory)
        ' EnsureCoreWebView2Async must complete before CoreWebView2 is touched, as it is below and
        ' in the NavigationCompleted handler.
        Await Me.wv.EnsureCoreWebView2Async(env)
#If DEBUG Then
        Me.wv.CoreWebView2.OpenDevToolsWindow()
#End If
        Dim url As String = String.Format("{0}/Content/_WebApi/HTML/outlookZoomSupport.html", ApplicationSettings.Current.WebApi_Url.SanitizeUrl())
        ' The handler is attached before Source is set, so the completion of the first navigation
        ' cannot be missed.
        AddHandler wv.NavigationCompleted, AddressOf WebView2_NavigationCompleted
        Me.wv.Source = New Uri(url)
    End Function

    ''' <summary>
    ''' WebView2 raises NavigationCompleted for every navigation, including failed ones. Each time,
    ''' the loading indicator is hidden and the createOutlookItem message with the stored mailto URL
    ''' is posted again.
    ''' </summary>
    Private Sub WebView2_NavigationCompleted(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2NavigationCompletedEventArgs)
        Me.pbLoading.Visible = False
        Me.wv.Visible = True
        'wenn eh gerade noch window updated wird:
        Dim message As JObject = New JObject(
                                        New JProperty("type", "createOutlookItem"),
                                         New JProperty("mailtoUrl", _composeMailtoUrl))
        Me.wv.CoreWebView2.PostWebMessageAsJson(message.ToString)

    End Sub

#End Region

#Region " PRIVATE METHODS "

    Private Sub frmOutlookCompose_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
    End Sub

#End Region

#Region " PUBLIC METHODS "

#End Region

End Class
