Imports System.Timers
Imports Microsoft.Web.WebView2.Core

''' <summary>
''' Hosts the web mail compose page in WebView2, clicks its edit button once the page has loaded,
''' and closes itself once the send button is gone again.
''' </summary>
Public Class frmOutlookCompose

#Region "timer"
    Private WithEvents _timerOpenEditMode As Timers.Timer
#End Region

#Region "state"
    ''' <summary>
    ''' Moves forward only: Initialize until the edit button was clicked, MailComposeOpening until
    ''' the send button appears, MailComposeOpened while it stays.
    ''' </summary>
    Public Enum e_OutlookComposeOpenState
        Initialize
        MailComposeOpening
        MailComposeOpened
    End Enum
#End Region

#Region "props"
    Private _state As e_OutlookComposeOpenState
    ''' <summary>
    ''' Counts consecutive failed checks in the current state and is reset to 0 on every state
    ''' change.
    ''' </summary>
    Private _tries As Integer
    Private _composeUrl As String
#End Region

    Public Sub New(composeurl As String)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        _composeUrl = composeurl

        _state = e_OutlookComposeOpenState.Initialize
        _tries = 0
        _timerOpenEditMode = New System.Timers.Timer()
        ' Checks run 2000 ms apart.
        _timerOpenEditMode.Interval = TimeSpan.FromSeconds(2).TotalMilliseconds
    End Sub

    Private Sub frmOutlookCompose_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Invoke(Sub()
                   Dim taskenv = Functions.GetWebView2Environment(Nothing)
                   taskenv.Wait()

                   web.EnsureCoreWebView2Async(taskenv.Result).ContinueWith(Sub()
                                                                            End Sub)
               End Sub)
    End Sub

    ''' <summary>
    ''' Navigation starts only after the core is ready. On failure the error is shown and logged,
    ''' and the form stays open without a page.
    ''' </summary>
    Private Sub web_CoreWebView2InitializationCompleted(sender As Object, e As CoreWebView2InitializationCompletedEventArgs) Handles web.CoreWebView2InitializationCompleted
        If e.IsSuccess = False Then
            MessageBox.Show(Functions.GetLngText("Ein Fehler ist aufgetreten", "An error occured") & ":" & vbNewLine & Functions.GetExceptionContent(e.InitializationException, "", False), "easyjob Remote Session Enhancer", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Logging.WriteEventLog(e.InitializationException, "Exception")
            Return
        End If

        Functions.InitRentelinWebView2(web.CoreWebView2)
        web.CoreWebView2.Navigate(_composeUrl)
    End Sub

    Private Sub web_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs) Handles web.NavigationCompleted
        ' Stop followed by Start restarts the countdown, so every completed navigation gets the
        ' full 2 s before the next check.
        _timerOpenEditMode.Stop()
        _timerOpenEditMode.Start()
    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a worker thread, so Invoke moves the script call onto
    ''' the UI thread that owns the WebView2.
    ''' </summary>
    Private Sub _timerOpenEditMode_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _timerOpenEditMode.Elapsed
        _timerOpenEditMode.Stop()

        MyBase.Invoke(Async Function() As Task(Of Boolean)
                          Try
                              Dim result As String = Nothing

                              Dim command As String = Nothing
                              If _state = e_OutlookComposeOpenState.Initialize Then
                                  ' Returns true after clicking the element with the EditRegular
                                  ' icon, or false if no such element exists yet.
                                  command = "(function() {var editBtn = document.querySelector(""*[data-icon-name=\""EditRegular\""]"");if(editBtn) {editBtn.click();return true;} else {return false;}})()"
                              ElseIf _state = e_OutlookComposeOpenState.MailComposeOpening OrElse _state = e_OutlookComposeOpenState.MailComposeOpened Then
                                  command = "(function() {return document.querySelector(""*[data-testid=\""ComposeSendButton\""]"") !== null;})()"
                              End If

                              ' ExecuteScriptAsync returns the script result as JSON, so a boolean
                              ' arrives as the text "true" or "false".
                              result = Await web.CoreWebView2.ExecuteScriptAsync(command)

                              If String.IsNullOrEmpty(result) Then
                                  Return False
                              End If

                              If _state = e_OutlookComposeOpenState.Initialize Then
                                  If result = "true" Then
                                      _state = e_OutlookComposeOpenState.MailComposeOpening
                                      _tries = 0
                                  Else
                                      _tries += 1
                                      ' After the fourth miss in a row (tries = 4), polling stops
                                      ' and the form stays as it is.
                                      If _tries > 3 Then
                                          _timerOpenEditMode.Stop()
                                      End If
                                  End If
                              ElseIf _state = e_OutlookComposeOpenState.MailComposeOpening Then
                                  If result = "true" Then
                                      _state = e_OutlookComposeOpenState.MailComposeOpened
                                      _tries = 0
                                  Else
                                      _tries += 1
                                      If _tries > 3 Then
                                          _timerOpenEditMode.Stop()
                                      End If
                                  End If
                              ElseIf _state = e_OutlookComposeOpenState.MailComposeOpened Then
                                  ' Once an opened compose view no longer has a send button, the
                                  ' form closes itself.
                                  If Not result = "true" Then
                                      _timerOpenEditMode.Stop()
                                      Close()
                                  End If
                              End If
                          Catch ex As Exception
                              ' Any failure while running the script ends polling. The form stays
                              ' open.
                              _timerOpenEditMode.Stop()
                          End Try

                          Return True
                      End Function)

        _timerOpenEditMode.Start()
    End Sub
End Class
