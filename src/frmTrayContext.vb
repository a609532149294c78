' Runs a tray popup form that hosts a WebView2 page and shows the remote hub's connection status
' and shortcut uploads, with a settings view. The page calls into the form through a host object
' exposed to script as "external", and the form answers by calling JavaScript functions with JSON
' payloads. Whenever content starts loading, the page asks, the hub's connection status changes or
' its upload list changes, the whole state is rebuilt and pushed again on the UI thread.
' Connection tests and settings saves run as tasks whose continuations send errors or results back
' to the page. The form closes when it loses focus, unless a SAML login dialog is open.
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports rentelin.easyjob.WebApi.RemoteApp.Desktop.Win32Api.WindowsForms
Imports System.Reflection
Imports System.Net.Http
Imports System.Security.Authentication
Imports Microsoft.AspNetCore.SignalR.Client

Public Class frmTrayContext

    ''' <summary>
    ''' Hub handlers are attached and detached by hand in InitWebApiHub. A Nothing hub makes the
    ''' page show the "not configured" state.
    ''' </summary>
    Private WithEvents _wp As ejWebApiRemoteHub
    Private WithEvents _hostobject As webHostObject
    ''' <summary>
    ''' Picks the start route: "settings" when True, "traycontext" otherwise.
    ''' </summary>
    Private _openSettings As Boolean
    ''' <summary>
    ''' While True, Deactivate does not close the form. The modal SAML dialog would otherwise
    ''' deactivate the popup and close it during the login.
    ''' </summary>
    Private _preventClosing As Boolean
    Private _autostartEnabled As Boolean
    Private _sslCertIgnoreErrShow As Boolean
    Private _sslCertIgnoreErrEnabled As Boolean
    Private _logExisting As Boolean
    ''' <summary>
    ''' Read together with the autostart status. While it holds text, a save leaves autostart
    ''' unchanged.
    ''' </summary>
    Private _autostartDisabledReason As String
    ''' <summary>
    ''' Set in Closing. A WebView2 initialization failure reported after that point shows no message
    ''' box.
    ''' </summary>
    Private _formClosed As Boolean

    Public Event OnReconnectRequested()
    Public Event OnNewSettings()
    Public Event OnOpenNewShortCutUploadForm()

    Public Sub New(wp As ejWebApiRemoteHub, Optional openSettings As Boolean = False)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        _openSettings = openSettings

        ' Autostart status is taken once here and reused in every state push. Only a successful
        ' autostart change in a save updates it.
        _autostartEnabled = GetStartupTaskStatus(_autostartDisabledReason)
        _logExisting = ExistLogFile()
        ' Both flags come from the stored setting at construction; saving settings updates the
        ' enabled flag, so later state shows the value just stored.
        _sslCertIgnoreErrShow = ApplicationSettings.Current.WebApi_IgnSSLCertErr
        _sslCertIgnoreErrEnabled = ApplicationSettings.Current.WebApi_IgnSSLCertErr

        SetRoundCorners(Me)

        ' Goes through InitWebApiHub so handlers are attached the same way as for a later hub
        ' swap.
        InitWebApiHub(wp)

    End Sub

    Private Sub frmTrayContext_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Starts WebView2 initialization. The outcome arrives only through
        ' CoreWebView2InitializationCompleted, which creates the host object and navigates.
        Invoke(New Action(AddressOf web.EnsureCoreWebView2Async))
    End Sub

    ''' <summary>
    ''' Public so the owner can swap the hub on a live form. Passing Nothing detaches the old hub
    ''' and leaves the form unconfigured.
    ''' </summary>
    Public Sub InitWebApiHub(wp As ejWebApiRemoteHub)

        ' The old hub's handlers are removed first; otherwise a replaced hub would keep pushing
        ' state into this form.
        If _wp IsNot Nothing Then
            RemoveHandler _wp.OnConnectionStatusChange, AddressOf _wp_OnConnectionStatusChange
            RemoveHandler _wp.OnShortCutUploadItemChanged, AddressOf _wp_OnShortCutUploadItemChanged
        End If

        _wp = wp

        If wp IsNot Nothing Then
            AddHandler _wp.OnConnectionStatusChange, AddressOf _wp_OnConnectionStatusChange
            AddHandler _wp.OnShortCutUploadItemChanged, AddressOf _wp_OnShortCutUploadItemChanged
        End If

    End Sub

    Private Sub web_CoreWebView2InitializationCompleted(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2InitializationCompletedEventArgs) Handles web.CoreWebView2InitializationCompleted

        If Not e.IsSuccess Then

            ' On failure nothing is navigated and no host object exists, so the page never loads.
            If Not _formClosed Then

                MessageBox.Show(GetLngText("Beim Laden der Ansicht ist ein Fehler aufgetreten", "An error occurred while loading the view") & ":" & vbNewLine & GetExceptionContent(e.InitializationException), "easyjob Remote Session Enhancer", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Logging.WriteEventLog(e.InitializationException, "Exception")

            End If

        Else

            ' The host object is created only after initialization succeeds, so none of its
            ' handled events can fire before the page exists.
            _hostobject = New webHostObject
            InitRentelinWebView2(web.CoreWebView2)
            web.CoreWebView2.AddHostObjectToScript("external", _hostobject)

            Dim routerPath As String = ""
            ' For example, constructing with openSettings=True navigates to the index path for
            ' "settings".
            If _openSettings Then routerPath = "settings" Else routerPath = "traycontext"

            web.CoreWebView2.Navigate(GetRemoteAppIndexPath(routerPath))

        End If

    End Sub

    ''' <summary>
    ''' Pushes state as soon as the new document starts loading. The page can ask again later
    ''' through OnRequestTrayContext.
    ''' </summary>
    Private Sub web_ContentLoading(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2ContentLoadingEventArgs) Handles web.ContentLoading
        SendCurrentState()
    End Sub

    ''' <summary>
    ''' Builds a full snapshot from the stored settings, the cached flags, the hub status and the
    ''' hub's upload items. Only the password length is included, never the password.
    ''' </summary>
    Private Function GetCurrentState() As TrayContextState

        Dim state As New TrayContextState

        state.GuiLng = ApplicationSettings.Current.Language.Value

        state.WebApiUrl = ApplicationSettings.Current.WebApi_Url
        state.WebApiUsername = ApplicationSettings.Current.WebApi_User
        state.WebApiPasswordlength = ApplicationSettings.Current.WebApi_Password_Length
        state.WebApiUseSAML = ApplicationSettings.Current.WebApi_UseSAML

        state.ApplicationVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString()
        state.AutostartEnabled = _autostartEnabled
        state.LogExisting = _logExisting
        state.AutostartDisabledReason = _autostartDisabledReason
        state.WebApiSSLCertIgnoreErrShow = _sslCertIgnoreErrShow
        state.WebApiSSLCertIgnoreErrEnabled = _sslCertIgnoreErrEnabled

        ' Maps the four hub states one to one. Any other value leaves ConnectionState at its
        ' default, while the hub message is still copied.
        If _wp IsNot Nothing Then
            If _wp.ConnectionState = SignalRConnectionState.Connected Then
                state.ConnectionState = TrayContextState.ConStates.Connected
            ElseIf _wp.ConnectionState = SignalRConnectionState.Connecting Then
                state.ConnectionState = TrayContextState.ConStates.Connecting
            ElseIf _wp.ConnectionState = SignalRConnectionState.Reconnecting Then
                state.ConnectionState = TrayContextState.ConStates.Reconnecting
            ElseIf _wp.ConnectionState = SignalRConnectionState.Disconnected Then
                state.ConnectionState = TrayContextState.ConStates.Disconnected
            End If

            state.ConnectionMessage = _wp.ConnectionStateMessage

        Else

            state.ConnectionState = TrayContextState.ConStates.ClientNotConfigured
            state.ConnectionMessage = GetLngText("Nicht konfiguriert", "Not configured")

        End If

        Dim items As New List(Of TrayContextStateUploadItem)
        If _wp IsNot Nothing Then
            Dim item As TrayContextStateUploadItem = Nothing
            ' Each hub item becomes one page item. Anything not marked Uploaded is reported as
            ' Queued, whatever its progress or error message.
            For Each shortcutitem In _wp.GetUploadItemsList
                item = New TrayContextStateUploadItem
                item.FileName = shortcutitem.FileName
                item.UploadProgress = shortcutitem.Progress
                item.UploadMessage = shortcutitem.ErrorMessage
                If shortcutitem.Uploaded Then
                    item.UploadState = TrayContextStateUploadItem.UploadStates.Uploaded
                Else
                    item.UploadState = TrayContextStateUploadItem.UploadStates.Queued
                End If
                item.ImageBase64 = shortcutitem.ImageBase64
                item.ObjectTitle = shortcutitem.ObjectTitle
                item.AllowOpenineasyjob = shortcutitem.AllowOpenineasyjob
                item.AllowOpeninWebApp = shortcutitem.AllowOpeninWebApp
                item.IdObject = shortcutitem.IdObject
                item.IdTable = shortcutitem.IdTable
                items.Add(item)
            Next
        End If

        state.UploadedItems = items.ToArray

        Return state

    End Function

    ''' <summary>
    ''' Hub events may arrive off the UI thread, so the call re-enters itself through Invoke. An
    ''' Invoke failure is logged and the push is dropped.
    ''' </summary>
    Private Sub SendCurrentState()

        If InvokeRequired Then
            Try
                Invoke(New Action(AddressOf SendCurrentState))
            Catch ex As Exception
                WriteEventLog(ex)
            End Try
            Exit Sub
        End If

        ' The page receives the whole state as one JSON argument to SetTrayContextData.
        Dim jsonStr As String = JsonConvert.SerializeObject(GetCurrentState)
        ExecuteJavascriptFunction(web.CoreWebView2, "SetTrayContextData", jsonStr)

    End Sub

    ''' <summary>
    ''' Marshals to the UI thread like SendCurrentState. The error is skipped if the WebView has not
    ''' finished initializing.
    ''' </summary>
    Private Sub SetContextGuiError(guierror As TrayContextGuiError)

        If InvokeRequired Then
            Invoke(New Action(Sub()
                                  SetContextGuiError(guierror)
                              End Sub))
            Exit Sub
        End If

        ' This check covers calls that arrive before WebView2 initialization has finished.
        If web.CoreWebView2 IsNot Nothing Then
            Dim jsonStr As String = JsonConvert.SerializeObject(guierror)
            ExecuteJavascriptFunction(web.CoreWebView2, "SetContextGuiError", jsonStr)
        End If

    End Sub

    Private Sub _hostobject_OnRequestTrayContext() Handles _hostobject.OnRequestTrayContext
        SendCurrentState()
    End Sub

    Private Sub _wp_OnConnectionStatusChange(conState As SignalRConnectionState, message As String)
        SendCurrentState()
    End Sub

    Private Sub _wp_OnShortCutUploadItemChanged()
        SendCurrentState()
    End Sub

    Private Sub _hostobject_OnOpenLogFile() Handles _hostobject.OnOpenLogFile
        OpenLogFile()
    End Sub

    Private Sub _hostobject_OnEmptyLogFile() Handles _hostobject.OnEmptyLogFile
        EmptyLogFile()
    End Sub

    ''' <summary>
    ''' Uses a separate client with empty credentials just to fetch the global web settings. The
    ''' continuation is not bound to the UI thread, so both outcomes reach the page through Invoke.
    ''' </summary>
    Private Sub _hostobject_OnCheckServerConnection(webapiurl As String, ignoreSSLCertificate As Boolean) Handles _hostobject.OnCheckServerConnection
        Dim webApi As New ejWebApiHttp(webapiurl, "", "", ignoreSSLCertificate)
        Dim task As Task(Of ejWebApiHttp.GlobalWebSettings) = webApi.GetGlobalWebSettingsAsync()
        task.ContinueWith(Sub()

                              ' OrElse matters here: reading Result on a faulted task would throw,
                              ' so the fault test comes first.
                              If task.IsFaulted OrElse task.Result Is Nothing Then

                                  ' The SSL flag is set only when an HttpRequestException wraps an
                                  ' AuthenticationException. The page uses it to offer ignoring
                                  ' certificate errors.
                                  Dim isSSLError = False
                                  If webApi.LastException IsNot Nothing Then
                                      If TypeOf webApi.LastException Is HttpRequestException Then
                                          If TypeOf webApi.LastException.InnerException Is AuthenticationException Then
                                              isSSLError = True
                                          End If
                                      End If
                                  End If

                                  ' Message priority is the client's readable error, then the task
                                  ' exception message, then a generic localized text.
                                  Dim errmsg As String = Nothing
                                  If Not String.IsNullOrEmpty(webApi.LastReadableError) Then
                                      errmsg = webApi.LastReadableError
                                  Else
                                      If task.IsFaulted AndAlso task.Exception IsNot Nothing Then
                                          errmsg = task.Exception.Message
                                      Else
                                          errmsg = GetLngText("Ein Fehler ist aufgetreten.", "An error occured.")
                                      End If
                                  End If
                                  SetContextGuiError(New TrayContextGuiError With {.Message = errmsg, .SSLCertificateErrorOccured = isSSLError})
                                  Exit Sub

                              End If

                              ' On success the fetched settings object is handed to
                              ' SetConnectionTestData as JSON.
                              Invoke(New Action(Sub()

                                                    If web.CoreWebView2 IsNot Nothing Then
                                                        Dim jsonstr As String = JsonConvert.SerializeObject(task.Result)
                                                        ExecuteJavascriptFunction(web.CoreWebView2, "SetConnectionTestData", jsonstr)
                                                    End If

                                                End Sub))

                          End Sub)

    End Sub

    Private Sub _hostobject_OnSaveSettings(webapiurl As String, username As String, password As String, totpcode As String, autostartEnabled As Boolean, sslIgnoreCertErr As Boolean) Handles _hostobject.OnSaveSettings

        ' Null or empty credentials are normalized to empty strings before they are used and
        ' stored.
        If String.IsNullOrEmpty(password) Then password = ""
        If String.IsNullOrEmpty(username) Then username = ""

        ' Re-reads the live autostart status instead of the cached flag. The task is changed only
        ' when the requested value differs and no disabled reason is reported.
        Dim oldAutoStartEnab = GetStartupTaskStatus(_autostartDisabledReason)
        If Not oldAutoStartEnab = autostartEnabled Then
            If String.IsNullOrEmpty(_autostartDisabledReason) Then
                _autostartEnabled = autostartEnabled
                SetStartupTaskBehaviour(autostartEnabled)
            End If
        End If

        ' Cleared before the login attempt, so the old refresh token is gone even if the new
        ' credentials then fail.
        ApplicationSettings.Current.WebApi_RefreshToken = Nothing

        Dim webApi As New ejWebApiHttp(webapiurl, username, password, sslIgnoreCertErr)
        If Not String.IsNullOrEmpty(totpcode) Then webApi.TOTPCode = totpcode
        ' The SAML handler is attached only for this token request and is removed again in the
        ' continuation.
        AddHandler webApi.OnSamlLoginRequired, AddressOf webApi_OnSamlLoginRequired
        Dim task As Task(Of String) = webApi.GetValidAccessToken()
        task.ContinueWith(Sub()

                              RemoveHandler webApi.OnSamlLoginRequired, AddressOf webApi_OnSamlLoginRequired

                              ' On failure nothing is saved. TOTPTokenRequested goes back to the
                              ' page so it can ask for a one-time code and submit again.
                              If task.IsFaulted OrElse String.IsNullOrEmpty(task.Result) Then

                                  Dim errmsg As String = Nothing
                                  If Not String.IsNullOrEmpty(webApi.LastReadableError) Then
                                      errmsg = webApi.LastReadableError
                                  Else
                                      If task.IsFaulted AndAlso task.Exception IsNot Nothing Then
                                          errmsg = task.Exception.Message
                                      Else
                                          errmsg = GetLngText("Ein Fehler ist aufgetreten.", "An error occured.")
                                      End If
                                  End If

                                  Dim jsonstr As String = JsonConvert.SerializeObject(New TrayContextGuiError With {.Message = errmsg, .TOTPTokenRequested = webApi.TOTPTokenRequested})
                                  Invoke(New Action(Sub()
                                                        If web.CoreWebView2 IsNot Nothing Then
                                                            ExecuteJavascriptFunction(web.CoreWebView2, "SetContextGuiError", jsonstr)
                                                        End If
                                                    End Sub))

                                  Exit Sub

                              End If

                              'Save settings to application settings
                              Dim getSettingsTask = webApi.GetLastGlobalWebSettings
                              ' A blocking wait is acceptable here because it runs inside the task
                              ' continuation, not on the UI thread.
                              getSettingsTask.Wait()
                              ' With SAML enabled on the server, the stored username and password
                              ' are blanked and UseSAML is set instead.
                              If getSettingsTask.Result IsNot Nothing AndAlso getSettingsTask.Result.SAMLAuthEnabled Then
                                  username = ""
                                  password = ""
                              End If
                              ApplicationSettings.Current.WebApi_UseSAML = getSettingsTask.Result IsNot Nothing AndAlso getSettingsTask.Result.SAMLAuthEnabled
                              ApplicationSettings.Current.WebApi_Url = webapiurl
                              ApplicationSettings.Current.WebApi_User = username
                              ApplicationSettings.Current.WebApi_Password = password
                              ApplicationSettings.Current.WebApi_IgnSSLCertErr = sslIgnoreCertErr
                              ApplicationSettings.Current.Save()
                              ' Updating the cached flag makes the next state push show the value
                              ' just saved.
                              _sslCertIgnoreErrEnabled = sslIgnoreCertErr

                              ' The page gets the saved state before the owner is told through
                              ' OnNewSettings, which is raised on the UI thread.
                              SendCurrentState()

                              Try
                                  Invoke(New Action(Sub()
                                                        RaiseEvent OnNewSettings()
                                                    End Sub))
                              Catch ex As Exception
                                  WriteEventLog(ex)
                              End Try

                          End Sub)

    End Sub

    ''' <summary>
    ''' Raised on the UI thread. An Invoke failure is deliberately ignored.
    ''' </summary>
    Private Sub _hostobject_OnRequestReconnect() Handles _hostobject.OnRequestReconnect
        Try
            Invoke(New Action(Sub()
                                  RaiseEvent OnReconnectRequested()
                              End Sub))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Both object-open requests are forwarded to the hub on the UI thread.
    ''' </summary>
    Private Sub _hostobject_OnOpenObjectIneasyjob(idtable As Integer, idobject As Integer) Handles _hostobject.OnOpenObjectIneasyjob
        Invoke(New Action(Sub()
                              _wp.OpenObjectIneasyjob(idtable, idobject)
                          End Sub))
    End Sub

    Private Sub _hostobject_OnOpenObjectInWebApp(idtable As Integer, idobject As Integer) Handles _hostobject.OnOpenObjectInWebApp
        Invoke(New Action(Sub()
                              _wp.OpenObjectInWebApp(idtable, idobject)
                          End Sub))
    End Sub

    Private Sub _hostobject_OnOpenHelpPage(specialPageKey As String) Handles _hostobject.OnOpenHelpPage
        Invoke(New Action(Sub()
                              Dim url = "https://help.example/singletopic/remotesessionenhancer"
                              If Not String.IsNullOrEmpty(url) Then
                                  OpenUrl(url)
                              End If
                          End Sub))
    End Sub

    ''' <summary>
    ''' The modal dialog blocks until the login finishes. _preventClosing keeps the popup open while
    ''' the dialog has focus.
    ''' </summary>
    Private Sub webApi_OnSamlLoginRequired(sender As Object, args As SamlLoginRequiredEventArgs)
        _preventClosing = True
        Using frm As New frmSAMLLogin(args)
            frm.ShowDialog()
        End Using
        _preventClosing = False
    End Sub

    ''' <summary>
    ''' Gives popup behaviour: clicking anywhere outside the form closes it.
    ''' </summary>
    Private Sub frmTrayContext_Deactivate(sender As Object, e As EventArgs) Handles MyBase.Deactivate
        If _preventClosing Then Exit Sub
        Close()
    End Sub

    Private Sub _hostobject_OnOpenWebApp() Handles _hostobject.OnOpenWebApp
        If Not String.IsNullOrEmpty(ApplicationSettings.Current.WebApi_Url) Then
            OpenUrl(ApplicationSettings.Current.WebApi_Url)
        End If
    End Sub

    ''' <summary>
    ''' Raised directly on the calling thread, unlike the reconnect and new-settings events.
    ''' </summary>
    Private Sub _hostobject_OnOpenNewShortCutUploadForm() Handles _hostobject.OnOpenNewShortCutUploadForm
        RaiseEvent OnOpenNewShortCutUploadForm()
    End Sub

    ''' <summary>
    ''' The hub comes from outside and may outlive the form, so its status and upload handlers
    ''' are detached here.
    ''' </summary>
    Private Sub frmTrayContext_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
        If _wp IsNot Nothing Then RemoveHandler _wp.OnConnectionStatusChange, AddressOf _wp_OnConnectionStatusChange
        If _wp IsNot Nothing Then RemoveHandler _wp.OnShortCutUploadItemChanged, AddressOf _wp_OnShortCutUploadItemChanged
        If _hostobject IsNot Nothing Then _hostobject = Nothing
        ' Disposing the WebView here releases the browser along with the form.
        web.Dispose()
    End Sub

    ''' <summary>
    ''' Only records the closing. An initialization failure arriving after this is not shown to the
    ''' user.
    ''' </summary>
    Private Sub frmTrayContext_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        _formClosed = True
    End Sub

End Class
