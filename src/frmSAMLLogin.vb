Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Web


Public Class frmSAMLLogin
    ''' <summary>
    ''' Holds both the input (WebApiUrl) and the result fields (AuthCode, ErrorString, Handled) that
    ''' the caller reads after the dialog closes.
    ''' </summary>
    Private _SamlOptions As SamlLoginRequiredEventArgs
    Public Property SamlOptions() As SamlLoginRequiredEventArgs
        Get
            Return _SamlOptions
        End Get
        Set(ByVal value As SamlLoginRequiredEventArgs)
            _SamlOptions = value
        End Set
    End Property

    Public Sub New(args As SamlLoginRequiredEventArgs)
        InitializeComponent()
        Me.SamlOptions = args
    End Sub

    ''' <summary>
    ''' Waits synchronously for the WebView2 environment, then starts core initialization;
    ''' completion is handled in web_CoreWebView2InitializationCompleted, not in the empty
    ''' continuation.
    ''' </summary>
    Private Sub frmSAMLLogin_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Invoke(
            New Action(
                Sub()
                    Dim envTask As Task(Of CoreWebView2Environment) = GetWebView2Environment(Nothing)
                    envTask.Wait()
                    web.EnsureCoreWebView2Async(envTask.Result).ContinueWith(Sub()
                                                                             End Sub)
                End Sub
            )
       )

    End Sub

    ''' <summary>
    ''' On success, configures the control and opens the login page built from WebApiUrl. On
    ''' failure, it shows a localized error and logs it, and leaves the form open with no result
    ''' set.
    ''' </summary>
    Private Sub web_CoreWebView2InitializationCompleted(sender As Object, e As CoreWebView2InitializationCompletedEventArgs) Handles web.CoreWebView2InitializationCompleted
        If e.IsSuccess Then
            InitRentelinWebView2(web.CoreWebView2)
            web.CoreWebView2.Navigate(GetSAMLLoginUrl(Me.SamlOptions.WebApiUrl))
        Else
            MessageBox.Show(GetLngText("Ein Fehler ist aufgetreten", "An error occured") + ":" + vbNewLine + GetExceptionContent(e.InitializationException, "", False), "easyjob Remote Session Enhancer", MessageBoxButtons.OK, MessageBoxIcon.Error)
            WriteEventLog(e.InitializationException, "Exception")
        End If
    End Sub

    Private Sub web_ContentLoading(sender As Object, e As CoreWebView2ContentLoadingEventArgs) Handles web.ContentLoading
    End Sub

    ''' <summary>
    ''' Checks each completed navigation for the redirect to the native-client callback, whose query
    ''' carries either an error or a code. The error takes precedence: "?code=abc&amp;error=denied"
    ''' calls HandleResponse(Nothing, "denied"). If neither is present, a fixed message is reported.
    ''' </summary>
    Private Sub web_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs) Handles web.NavigationCompleted
        If web.Source.ToString().Contains("api.json/saml/LoginNativeClient") Then
            Dim match = HttpUtility.ParseQueryString(web.Source.Query)
            If match IsNot Nothing AndAlso Not String.IsNullOrEmpty(match("error")) Then
                Me.HandleResponse(Nothing, match("error"))
            ElseIf match IsNot Nothing AndAlso Not String.IsNullOrEmpty(match("code")) Then
                Me.HandleResponse(match("code"), Nothing)

            Else
                Me.HandleResponse(Nothing, "Answer query has no content.")

            End If
        End If
    End Sub

    ''' <summary>
    ''' Exactly one of code and errorstring is non-Nothing, yet DialogResult is OK in both cases, so
    ''' callers must check ErrorString or AuthCode rather than the dialog result.
    ''' </summary>
    Private Sub HandleResponse(code As String, errorstring As String)
        Me.SamlOptions.AuthCode = code
        Me.SamlOptions.ErrorString = errorstring
        Me.SamlOptions.Handled = True

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
