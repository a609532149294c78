' Shows a SharePoint page in a WebView2 control. The constructor forces env=WebView into the URL
' query. Load starts WebView2 initialization, and the completion handler runs shared setup,
' exposes a webSharepointHostObject to page scripts as "external", then navigates. Each completed
' navigation restarts a 1.5-second timer; when it fires, one script sets window.ExecuteCommand
' from the constructor argument, then the sharepoint_init resource runs. The host object turns
' calls from page script into .NET events on the form.
Imports System.Text
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Public Class frmSharepointView

    Private ReadOnly _sharepointUrl As String
    Private ReadOnly _executeCommand As String
    ''' <summary>
    ''' A System.Timers.Timer raises Elapsed on a thread-pool thread, which is why the handler
    ''' marshals through Invoke before touching the WebView.
    ''' </summary>
    Private WithEvents _timerOpenEditMode As Timers.Timer

    Private WithEvents _hostobject As webSharepointHostObject

    Public Sub New(sharepointUrl As String, Optional ByVal executeCommand As String = Nothing)

        InitializeComponent()

        Dim oUri = New UriBuilder(sharepointUrl)
        ' An existing env value is replaced, not duplicated: the query "x=1&env=Web" becomes
        ' "x=1&env=WebView".
        Dim queryPartsDic = System.Web.HttpUtility.ParseQueryString(oUri.Query)
        queryPartsDic("env") = "WebView"
        oUri.Query = queryPartsDic.ToString()
        _sharepointUrl = oUri.ToString()
        _executeCommand = executeCommand

        _timerOpenEditMode = New Timers.Timer
        ' The timer is not started here; it first starts when a navigation completes.
        _timerOpenEditMode.Interval = 1500
    End Sub

    Private Sub frmSharepointView_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The UI thread waits for the shared environment. Success or failure of
        ' EnsureCoreWebView2Async is reported through CoreWebView2InitializationCompleted, so the
        ' continuation needs no body.
        Invoke(Sub()
                   Dim task = Functions.GetWebView2Environment(Nothing)
                   task.Wait()

                   web.EnsureCoreWebView2Async(task.Result).ContinueWith(Sub()

                                                                         End Sub)
               End Sub)

    End Sub

    Private Sub web_CoreWebView2InitializationCompleted(sender As Object, e As CoreWebView2InitializationCompletedEventArgs) Handles web.CoreWebView2InitializationCompleted
        ' On failure the form stays open with no page loaded.
        If Not e.IsSuccess Then
            MessageBox.Show($"{Functions.GetLngText("Ein Fehler ist aufgetreten", "An error occured")}:{vbCrLf}{Functions.GetExceptionContent(e.InitializationException, "", False)}",
                            $"easyjob Remote Session Enhancer", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Logging.WriteEventLog(e.InitializationException, "Exception")
            Return
        End If

        Functions.InitRentelinWebView2(web.CoreWebView2)

        _hostobject = New webSharepointHostObject()
        ' The object is registered before Navigate, so page scripts can reach it as
        ' chrome.webview.hostObjects.external from the first load.
        web.CoreWebView2.AddHostObjectToScript("external", _hostobject)
        web.CoreWebView2.Navigate(_sharepointUrl)

    End Sub

    Private Sub web_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs) Handles web.NavigationCompleted
        _timerOpenEditMode.Stop()
        ' Stopping and starting resets the countdown, so navigations in quick succession inject
        ' the scripts once, 1.5 s after the last one completes.
        _timerOpenEditMode.Start()
    End Sub

    Private Sub frmSharepointView_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' No page scripts are injected once the form is closed.
        _timerOpenEditMode.Dispose()
    End Sub

    Private Sub _hostobject_NewFileUploadedEvent(siteUrl As String, listUrl As String, listItemId As String) Handles _hostobject.NewFileUploadedEvent

    End Sub

    Private Sub _hostobject_FileDeletedEvent(siteUrl As String, listUrl As String, listItemId As String) Handles _hostobject.FileDeletedEvent

    End Sub

    Private Sub _timerOpenEditMode_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _timerOpenEditMode.Elapsed
        _timerOpenEditMode.Stop()

        Invoke(Async Function() As Task(Of Boolean)
                   Try
                       Dim sbCustomCode = New StringBuilder
                       sbCustomCode.Append("(function() {{")
                       ' JavaScriptStringEncode escapes quotes and backslashes for the
                       ' double-quoted literal: a"b becomes window.ExecuteCommand = "a\"b";.
                       ' Nothing or empty gives "".
                       sbCustomCode.AppendFormat("window.ExecuteCommand = ""{0}"";", If(String.IsNullOrEmpty(_executeCommand), "", System.Web.HttpUtility.JavaScriptStringEncode(_executeCommand)))
                       sbCustomCode.Append("}})()")

                       Await web.CoreWebView2.ExecuteScriptAsync(sbCustomCode.ToString())
                       ' Runs after the first script, so window.ExecuteCommand is already defined
                       ' when the init resource executes.
                       Await web.CoreWebView2.ExecuteScriptAsync(My.Resources.sharepoint_init)
                   Catch ex As Exception
                       ' Script failures are swallowed; the next completed navigation starts the
                       ' timer again.
                       _timerOpenEditMode.Stop()
                   End Try

                   Return True
               End Function)

    End Sub

End Class

''' <summary>
''' WebView2 host objects must be COM-visible. AutoDual exposes the public methods through IDispatch
''' so page script can call NewFileUploaded and FileDeleted.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Public Class webSharepointHostObject
    Public Event NewFileUploadedEvent(siteUrl As String, listUrl As String, listItemId As String)
    Public Event FileDeletedEvent(siteUrl As String, listUrl As String, listItemId As String)

    ''' <summary>
    ''' Forwards the page's arguments unchanged to the form's handlers.
    ''' </summary>
    Public Sub NewFileUploaded(siteUrl As String, listUrl As String, listItemId As String)
        RaiseEvent NewFileUploadedEvent(siteUrl, listUrl, listItemId)
    End Sub

    Public Sub FileDeleted(siteUrl As String, listUrl As String, listItemId As String)
        RaiseEvent FileDeletedEvent(siteUrl, listUrl, listItemId)
    End Sub
End Class
