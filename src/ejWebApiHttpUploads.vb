Option Strict On

Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Security.Cryptography
Imports System.Text.Json
Imports Newtonsoft.Json
Imports System.Net
Imports System.IO
Imports Microsoft.AspNetCore.SignalR.Client
Imports System.Net.Security
Imports System.Timers.Timer
Imports System.Threading.Tasks
Imports System.Collections.Concurrent

Partial Public Class ejWebApiHttp

    ''' <summary>
    ''' Forms waiting to upload, taken in FIFO order, one at a time, by UploadShortcutFormRec.
    ''' </summary>
    Private _uploadQueue As ConcurrentQueue(Of ShortCutUploadForm)
    ''' <summary>
    ''' Processed forms, newest first, whether they succeeded or not; guarded by _finishTimerLock
    ''' because the timer thread prunes it while GetUploadItemsList copies it.
    ''' </summary>
    Private _finishedUploads As List(Of ShortCutUploadForm)
    Private _uploadingForm As ShortCutUploadForm
    Private _uploadlock As Object
    Private _finishTimerLock As Object
    ''' <summary>
    ''' Set and cleared only under _uploadlock, so at most one UploadShortcutFormRec chain works the
    ''' queue.
    ''' </summary>
    Private _uploading As Boolean
    ''' <summary>
    ''' Successful uploads since the last OnShortCutUploadFinished, which resets it.
    ''' </summary>
    Private _countUploadingFiles As Integer
    Private _lastUploadedFileName As String

    Public Event OnShortCutUploadItemChanged()

    Public Event OnShortCutUploadFinished(ByVal countFileUploaded As Integer, ByVal lastFileName As String)

    ''' <summary>
    ''' Snapshot for display: the form in progress first, then queued forms in order, then finished
    ''' forms newest first.
    ''' </summary>
    Public Function GetUploadItemsList() As IEnumerable(Of ShortCutUploadForm)
        Dim output As New List(Of ShortCutUploadForm)()
        If Not _uploadingForm Is Nothing Then
            output.Add(_uploadingForm)
        End If
        output.AddRange(_uploadQueue.ToArray())
        SyncLock _finishTimerLock
            output.AddRange(_finishedUploads)
        End SyncLock
        Return output
    End Function

    Public Function IsUploadingRunning() As Boolean
        If (_uploadingForm IsNot Nothing) Then Return True
        Return _uploadQueue.Count > 0
    End Function

    ''' <summary>
    ''' Enqueuing comes before the lock so a running chain picks the form up; if none runs, one is
    ''' started and not awaited, so this returns at once.
    ''' </summary>
    Public Sub AddFileToUploadQueue(ByVal form As ShortCutUploadForm)
        _uploadQueue.Enqueue(form)
        RaiseEvent OnShortCutUploadItemChanged()
        SyncLock _uploadlock
            If _uploading = False Then
                _uploading = True
                Me.UploadShortcutFormRec().ConfigureAwait(False)
            End If
        End SyncLock
    End Sub

    Private Sub _clearUpTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles _clearUpTimer.Elapsed
        ClearFinishedItems()
    End Sub

    ''' <summary>
    ''' Age is measured from each form's Enqueued time, not from when its upload finished.
    ''' </summary>
    Public Sub ClearFinishedItems()
        SyncLock _finishTimerLock
            ' Only Show Uploads from the last hour
            Dim cleanUpItems = New List(Of ShortCutUploadForm)()
            cleanUpItems.AddRange(_finishedUploads.Where(Function(x) DateTime.Now - x.Enqueued > TimeSpan.FromHours(1)))
            For Each item In cleanUpItems
                _finishedUploads.Remove(item)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Takes one form, uploads it, records the result, then awaits itself for the next, so uploads
    ''' never overlap and run in queue order. When the dequeue fails and the queue is still empty
    ''' under _uploadlock, it clears _uploading and, if any file uploaded, raises
    ''' OnShortCutUploadFinished with the count and last file name before resetting the count.
    ''' </summary>
    Protected Async Function UploadShortcutFormRec() As Task
        Dim currForm As ShortCutUploadForm = Nothing
        If Not _uploadQueue.TryDequeue(currForm) Then
            SyncLock _uploadlock
                ' A file added after the failed dequeue saw _uploading still set: a new run takes it up.
                If Not _uploadQueue.IsEmpty Then
                    Dim nextRun = Task.Run(AddressOf UploadShortcutFormRec)
                    Return
                End If
                Dim isUploading = _uploading
                _uploading = False
                RaiseEvent OnShortCutUploadItemChanged()
                ' Announced only when files were uploaded; failures keep their message in the list.
                If (isUploading) AndAlso _countUploadingFiles > 0 Then
                    RaiseEvent OnShortCutUploadFinished(_countUploadingFiles, _lastUploadedFileName)
                    _countUploadingFiles = 0
                End If
            End SyncLock
            Return
        End If

        ' Published so GetUploadItemsList and IsUploadingRunning see the form between dequeue and
        ' completion.
        _uploadingForm = currForm
        Dim uploaded = Await UploadShortcutForm(currForm)
        If uploaded Then
            _countUploadingFiles += 1
            _lastUploadedFileName = currForm.FileName
        End If
        _uploadingForm = Nothing
        SyncLock _finishTimerLock
            ' Insert at 0 keeps the list newest first.
            _finishedUploads.Insert(0, currForm)
        End SyncLock

        ' Only a successful upload notifies with ShortcutAdd; a failed form stays listed with its
        ' ErrorMessage.
        If uploaded Then Await TriggerNotifyEvent(currForm.IdTable, currForm.IdObject, e_NotifyEventType.ShortcutAdd)
        ' The chain grows by one await per form and ends only at the empty-queue branch above.
        Await UploadShortcutFormRec()
    End Function

    ''' <summary>
    ''' Posts one form as multipart data: the file under "file", caption, description, printable
    ''' flag and each meta type id as a repeated "idshortcutmetatypes[]" part, with object id, table
    ''' and an optional setdefault flag in the URL. Returns True only for a 2xx reply with Success
    ''' True; HTTP errors, Success False and exceptions return False with a readable message on the
    ''' form.
    ''' </summary>
    Protected Async Function UploadShortcutForm(ByVal form As ShortCutUploadForm, Optional ByVal anonymous As Boolean = False) As Task(Of Boolean)
        Dim method As HttpMethod = Nothing
        Dim reqUrl As String = Nothing

        SyncLock _lock
            If _httpClient Is Nothing Then
                '// Madness: Don't use using(client){...} here, as this will break our reuse of HttpClients ("cannot access deposed object", silly)
                '// Better keep the client instance 
                '// Learn more: http://stackoverflow.com/questions/15705092/do-httpclient-and-httpclienthandler-have-to-be-disposed
                _httpClient = NewHttpClient()
            End If
        End SyncLock

        ' Reset first so a form sent again does not show an old percentage or message.
        form.Progress = 0
        form.ErrorMessage = Nothing
        RaiseEvent OnShortCutUploadItemChanged()

        ' SAVE
        reqUrl = GetWebApiPath("ShortCuts/Upload?id=" & form.IdObject & "&table=" & form.IdTable & If(form.SetDefault, "&setdefault=true", ""))
        method = HttpMethod.Post

        Try
            If anonymous = False AndAlso (Await CheckTokenValidationAsync()) = False Then
                Return False
            End If

            Using request As New Net.Http.HttpRequestMessage(method, reqUrl)
                ' The file is opened before sending, so a missing or unreadable file throws here
                ' and its message becomes the form's error.
                Using fstream = New FileStream(form.FilePath, FileMode.Open, FileAccess.Read)
                    FillWebApiRequestHeaders(request.Headers)

                    If anonymous = False Then
                        request.Headers.Add("Authorization", "Bearer " & _accessToken)
                    End If

                    Using content = New MultipartFormDataContent()
                        content.Add(New StreamContent(fstream), "file", form.FileName)
                        ' A missing caption or description is sent as an empty part, so the server
                        ' always receives all three text fields.
                        content.Add(New StringContent(If(String.IsNullOrEmpty(form.Caption), "", form.Caption)), "caption")
                        content.Add(New StringContent(If(String.IsNullOrEmpty(form.Description), "", form.Description)), "description")
                        content.Add(New StringContent(If(form.Printable, "true", "false")), "printable")

                        If (form.IdShortCutMetas IsNot Nothing AndAlso form.IdShortCutMetas.Length > 0) Then
                            For Each it In form.IdShortCutMetas
                                content.Add(New StringContent(it.ToString()), "idshortcutmetatypes[]")
                            Next
                        End If

                        ' Each percentage the wrapper reports updates the form and raises
                        ' OnShortCutUploadItemChanged.
                        request.Content = New ProgressableStreamContent(content, Sub(percent As Integer)
                                                                                     form.Progress = percent
                                                                                     RaiseEvent OnShortCutUploadItemChanged()
                                                                                 End Sub)
                        Dim response As HttpResponseMessage = Await _httpClient.SendAsync(request)
                        If (CInt(response.StatusCode) >= 200 AndAlso CInt(response.StatusCode) <= 205) Then
                            Dim saveRes As SaveResponseModel = Await response.Content.ReadFromJsonAsync(Of SaveResponseModel)()
                            If saveRes.Success Then
                                form.Uploaded = True
                                form.ErrorMessage = Nothing
                                form.Progress = 100
                                ' A failed delete is only logged, and the upload still counts as
                                ' successful. The enclosing Using disposes the stream again, which
                                ' FileStream permits.
                                If form.DeleteFileAfterUpload Then
                                    Try
                                        ' The file is closed first, as an open file cannot be deleted.
                                        fstream.Dispose()
                                        System.IO.File.Delete(form.FilePath)
                                    Catch ex As Exception
                                        Logging.WriteEventLog(ex, "Error while deleting file.")
                                    End Try
                                End If

                                RaiseEvent OnShortCutUploadItemChanged()
                                Return True
                            Else
                                form.ErrorMessage = saveRes.Message
                            End If
                        Else
                            ' The error text comes from GetHandleHttpClientError directly, so
                            ' TOTPTokenRequested and LastError are not changed by a failed upload.
                            Dim tmp = Await GetHandleHttpClientError(request, response)
                            form.ErrorMessage = tmp.Item2
                        End If
                        RaiseEvent OnShortCutUploadItemChanged()
                        Return False
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Dim errorInfo = GetHandleError(ex, "Error while Uploading Shortcut Form")
            form.ErrorMessage = errorInfo.Item2

            RaiseEvent OnShortCutUploadItemChanged()
            Return False
        End Try
    End Function

End Class
