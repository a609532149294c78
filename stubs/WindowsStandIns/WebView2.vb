' Stand-in for the WebView2 browser control (Microsoft.Web.WebView2): the served control needs
' Windows' native loader and fails to initialise under Mono. It loads pages (file: from disk, http(s)
' with a GET that follows redirects) and raises the control's events, but runs no script: every
' script it is given is kept, in order, and every host object is kept under its name, so that a
' caller can read them and act as the page. It paints its Source and the last script it was given.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http

Namespace Microsoft.Web.WebView2.Core

    Public Class CoreWebView2Environment

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Both folder arguments are ignored, unlike WebView2, which runs its browser and keeps its
        ''' user data from them.
        ''' </summary>
        Public Shared Function CreateAsync(Optional browserExecutableFolder As String = Nothing, Optional userDataFolder As String = Nothing) As Task(Of CoreWebView2Environment)
            Return Task.FromResult(New CoreWebView2Environment())
        End Function

    End Class

    Public Class CoreWebView2Settings
        Public Property IsGeneralAutofillEnabled As Boolean = True
        Public Property IsPasswordAutosaveEnabled As Boolean = True
        Public Property IsZoomControlEnabled As Boolean = True
        Public Property AreDevToolsEnabled As Boolean = True
        Public Property AreBrowserAcceleratorKeysEnabled As Boolean = True
        Public Property AreDefaultContextMenusEnabled As Boolean = True
    End Class

    Public Class CoreWebView2InitializationCompletedEventArgs
        Inherits EventArgs

        Friend Sub New(ex As Exception)
            Me.InitializationException = ex
        End Sub

        Public ReadOnly Property InitializationException As Exception

        Public ReadOnly Property IsSuccess As Boolean
            Get
                Return Me.InitializationException Is Nothing
            End Get
        End Property
    End Class

    Public Class CoreWebView2ContentLoadingEventArgs
        Inherits EventArgs
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs

        Friend Sub New(isSuccess As Boolean)
            Me.IsSuccess = isSuccess
        End Sub

        Public ReadOnly Property IsSuccess As Boolean
    End Class

    Public Class CoreWebView2

        Private ReadOnly _owner As WinForms.WebView2

        Friend Sub New(owner As WinForms.WebView2)
            _owner = owner
        End Sub

        Public ReadOnly Property Settings As New CoreWebView2Settings

        ''' <summary>Every script given to ExecuteScriptAsync, in order.</summary>
        Public ReadOnly Property ExecutedScripts As New List(Of String)

        ''' <summary>Every object given to AddHostObjectToScript, by its name.</summary>
        Public ReadOnly Property HostObjects As New Dictionary(Of String, Object)

        Public Sub AddHostObjectToScript(name As String, rawObject As Object)
            SyncLock Me.HostObjects
                Me.HostObjects(name) = rawObject
            End SyncLock
        End Sub

        ''' <summary>
        ''' The task always gives the text "null", where WebView2 gives the script's result as JSON.
        ''' </summary>
        Public Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            SyncLock Me.ExecutedScripts
                Me.ExecutedScripts.Add(javaScript)
            End SyncLock
            _owner.Invalidate()
            Return Task.FromResult("null")
        End Function

        Public Sub Navigate(uri As String)
            Task.Run(Async Function()
                         Dim target As New Uri(uri)
                         Dim success As Boolean
                         Try
                             If target.IsFile Then
                                 success = File.Exists(target.LocalPath)
                             Else
                                 Using client As New HttpClient()
                                     Using response = Await client.GetAsync(target)
                                         target = response.RequestMessage.RequestUri
                                         success = response.IsSuccessStatusCode
                                     End Using
                                 End Using
                             End If
                         Catch ex As Exception
                             success = False
                         End Try
                         _owner.OnNavigated(target, success)
                     End Function)
        End Sub

    End Class

End Namespace

Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits Control
        Implements ISupportInitialize

        Public Event CoreWebView2InitializationCompleted As EventHandler(Of Core.CoreWebView2InitializationCompletedEventArgs)
        Public Event ContentLoading As EventHandler(Of Core.CoreWebView2ContentLoadingEventArgs)
        Public Event NavigationCompleted As EventHandler(Of Core.CoreWebView2NavigationCompletedEventArgs)

        Public Property AllowExternalDrop As Boolean
        Public Property CreationProperties As Object
        Public Property DefaultBackgroundColor As Color = Color.White
        Public Property ZoomFactor As Double = 1.0R
        Public Property Source As Uri
        Public ReadOnly Property CoreWebView2 As Core.CoreWebView2

        ''' <summary>
        ''' The environment argument is ignored, unlike WebView2, which initialises the control from
        ''' it.
        ''' </summary>
        Public Function EnsureCoreWebView2Async(Optional environment As Core.CoreWebView2Environment = Nothing) As Task
            Dim done As New TaskCompletionSource(Of Boolean)
            RunOnControlThread(Sub()
                                   If _CoreWebView2 Is Nothing Then _CoreWebView2 = New Core.CoreWebView2(Me)
                                   RaiseEvent CoreWebView2InitializationCompleted(Me, New Core.CoreWebView2InitializationCompletedEventArgs(Nothing))
                                   done.TrySetResult(True)
                               End Sub)
            Return done.Task
        End Function

        ''' <summary>
        ''' Sets Source to where the load ended, then raises ContentLoading and NavigationCompleted on
        ''' the control's thread.
        ''' </summary>
        Friend Sub OnNavigated(target As Uri, success As Boolean)
            RunOnControlThread(Sub()
                                   Me.Source = target
                                   RaiseEvent ContentLoading(Me, New Core.CoreWebView2ContentLoadingEventArgs())
                                   RaiseEvent NavigationCompleted(Me, New Core.CoreWebView2NavigationCompletedEventArgs(success))
                                   Me.Invalidate()
                               End Sub)
        End Sub

        Private Sub RunOnControlThread(action As Action)
            If Me.IsDisposed Then Return
            If Me.IsHandleCreated Then
                Me.BeginInvoke(action)
            Else
                action()
            End If
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.Clear(Me.DefaultBackgroundColor)
            Dim lastScript As String = Nothing
            If _CoreWebView2 IsNot Nothing Then
                SyncLock _CoreWebView2.ExecutedScripts
                    lastScript = _CoreWebView2.ExecutedScripts.LastOrDefault()
                End SyncLock
            End If
            Dim text = String.Format("{0}{1}{1}{2}", Me.Source, Environment.NewLine, lastScript)
            TextRenderer.DrawText(e.Graphics, text, Me.Font, Me.ClientRectangle, Color.Black, TextFormatFlags.WordBreak)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

    End Class

End Namespace
