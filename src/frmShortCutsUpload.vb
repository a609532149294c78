' A modal dialog that lets the user pick one file, attach caption, description and meta types to
' it, and hand the result back as a ShortCutUploadForm. The UI is a WebView2 page; page script
' calls the host object, whose events land in the handlers here, which update the state fields and
' call SendFormData. SendFormData loads user settings, form data and DMS settings from the remote
' hub, then pushes the whole state back to the page as JSON. Startup order is Load, WebView2
' initialization, host object registration, then navigation. The dialog ends with OK and Form
' filled, with Cancel, or with Retry and SharepointUrl set.
Imports System.IO
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports rentelin.easyjob.WebApi.RemoteApp.Desktop.Win32Api.FileThumbnail

Public Class frmShortCutsUpload
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Every remote call goes through this hub; when a call returns Nothing, its LastReadableError
    ''' is what the page is shown.
    ''' </summary>
    Private _webhandler As ejWebApiRemoteHub
    ''' <summary>
    ''' Both ids are zero at construction for a new shortcut. For a new shortcut they then follow
    ''' the page's choice, and -3 is the recent projects entry that SendFormData adds to the table
    ''' list.
    ''' </summary>
    Private _idtable As Integer
    Private _idobject As Integer
    ''' <summary>
    ''' Assigned only after WebView2 initialization succeeds, so none of its handlers can run before
    ''' the page exists.
    ''' </summary>
    Private WithEvents _hostobject As webHostObject
    Private _currentCaption As String
    Private _currentDescription As String
    Private _currentPrintable As Boolean
    Private _currentFilename As String
    Private _currentFilePath As String
    Private _currentIdsShortCutMeta() As Integer
    ''' <summary>
    ''' Holds a complete PNG data URI, so the page can use it directly as an image source.
    ''' </summary>
    Private _currentThumbnailBase64 As String
    Private _objectTitle As String
    ''' <summary>
    ''' Replaced only when the server returns a non-empty list, so an empty reply keeps the earlier
    ''' types.
    ''' </summary>
    Private _shortCutMetaTypes() As ejWebApiHttp.ShortCutMetaType
    Private _tableSelection() As ejWebApiHttp.TableViewModel
    ''' <summary>
    ''' Set only after form data arrives, so a failed first load is tried again on the next
    ''' SendFormData.
    ''' </summary>
    Private _formLoaded As Boolean
    ''' <summary>
    ''' True when the user settings carry an Azure tenant id, which turns on the per-object DMS
    ''' check.
    ''' </summary>
    Private _DoLoadDMSDetails As Boolean
    Private _objectFormDataLoaded As Boolean
    Private _objectFormDataAllowUpload As Boolean
    ''' <summary>
    ''' True once the DMS check has run for the current object or is not needed; while false,
    ''' SendFormData repeats the check.
    ''' </summary>
    Private _DMSSettingsLoaded As Boolean

    Private Property DMSSettingsLoaded As Boolean
        Get
            Return _DMSSettingsLoaded
        End Get
        Set(value As Boolean)
            _DMSSettingsLoaded = value
        End Set
    End Property

    ''' <summary>
    ''' Filled only on the OK path in _hostobject_OnDoShortCutUpload.
    ''' </summary>
    Public Property Form As ShortCutUploadForm

    ''' <summary>
    ''' Set only when the dialog ends with Retry.
    ''' </summary>
    Public Property SharepointUrl As String

    '-----
    'Creates fileshortcut through draganddrop
    'Or metadata shortcuts from metadata
    '-----

    Private _isNewShortcut As Boolean
    ''' <summary>
    ''' True only for a file written to the temp folder from a virtual drop; a file picked from disk
    ''' resets it to False.
    ''' </summary>
    Private _deleteFileAfterUpload As Boolean

    Private _setDefault As Boolean
    Private _fileFilter As String

    ''' <summary>
    ''' For example, New(hub, 0, 0, False, "") starts a new shortcut where the user chooses table
    ''' and object in the page. The drop panel stays hidden until SendFormData decides whether an
    ''' upload is possible.
    ''' </summary>
    Sub New(webhandler As ejWebApiRemoteHub, idtable As Integer, idobject As Integer, setdefault As Boolean, filefilter As String)

        InitializeComponent()

        _webhandler = webhandler
        _idtable = idtable
        _idobject = idobject
        _setDefault = setdefault
        _fileFilter = filefilter
        _isNewShortcut = idtable = 0 AndAlso idobject = 0

        pnlDragDrop.Visible = False
    End Sub

    ''' <summary>
    ''' Only starts WebView2 creation; the real setup happens in the InitializationCompleted
    ''' handler, so the continuation does nothing.
    ''' </summary>
    Private Sub frmShortCutsUpload_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Invoke(Sub()
                      web.EnsureCoreWebView2Async().ContinueWith(
                          Sub()

                          End Sub)
                  End Sub)
    End Sub

    ''' <summary>
    ''' On failure the page is never loaded, so no host events follow and the dialog stays empty.
    ''' </summary>
    Private Sub web_CoreWebView2InitializationCompleted(sender As Object, e As CoreWebView2InitializationCompletedEventArgs) Handles web.CoreWebView2InitializationCompleted
        'When initizalize completed
        If e.IsSuccess() = False Then
            MessageBox.Show(Functions.GetLngText("Ein Fehler ist aufgetreten", "An error occured") & ":" & vbNewLine & Functions.GetExceptionContent(e.InitializationException, "", False), "easyjob Remote Session Enhancer", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Logging.WriteEventLog(e.InitializationException, "Exception")
            Return
        End If
        Functions.InitRentelinWebView2(web.CoreWebView2)

        _hostobject = New webHostObject
        ' Page script reaches the host object under the name "external"; its calls raise the
        ' events handled below.
        web.CoreWebView2.AddHostObjectToScript("external", _hostobject)

        web.CoreWebView2.Navigate(Functions.GetRemoteAppIndexPath("shortcutupload"))
    End Sub

    ''' <summary>
    ''' Callers run on pool threads, so the work is marshalled to the UI thread. The page switches
    ''' to its file selection view and the native panel is shown over it to take drops and clicks.
    ''' SendFormData hides the panel again once a file path is set.
    ''' </summary>
    Private Sub SetFullScreenDropDownPanel()
        Me.Invoke(New Action(
                    Sub()
                        Call Functions.ExecuteJavascriptFunction(web.CoreWebView2, "SetFullScreenShortCutFileSelection")
                        pnlDragDrop.Visible = True
                    End Sub))
    End Sub


    ''' <summary>
    ''' AndAlso binds tighter than OrElse, so a refresh runs when the first non-empty caption
    ''' arrives, or when a new shortcut's table or object differs. Example: stored table 5 and
    ''' object 0, page sends table 5 and object 12, so the refresh runs.
    ''' </summary>
    Private Sub _hostobject_OnPassShortcutForm(uploadForm As ShortCutUploadForm) Handles _hostobject.OnPassShortcutForm

        Dim tableObjectChanged As Boolean = False

        If String.IsNullOrEmpty(_currentCaption) AndAlso Not String.IsNullOrEmpty(uploadForm.Caption) _
            OrElse _isNewShortcut AndAlso (uploadForm.IdTable <> _idtable OrElse uploadForm.IdObject <> _idobject) Then

            'Load Table fields
            tableObjectChanged = True

        End If

        ' Stored even when no refresh follows, so the upload always uses the page's latest values.
        _currentCaption = uploadForm.Caption
        _currentDescription = uploadForm.Description
        _currentPrintable = uploadForm.Printable
        _currentIdsShortCutMeta = uploadForm.IdShortCutMetas
        If _isNewShortcut Then
            _idtable = uploadForm.IdTable
            _idobject = uploadForm.IdObject
            If uploadForm.IdObject > 0 Then
                _objectTitle = uploadForm.ObjectTitle
            End If
            ' When a new shortcut loses its table or object, the DMS settings are marked unloaded
            ' and the chosen file is dropped. The next SendFormData then checks the DMS settings
            ' again once both ids are set (-3 counts as a table).
            If _DoLoadDMSDetails AndAlso DMSSettingsLoaded Then
                ' A zero table or an object of zero or less counts as an incomplete selection.
                If _idtable = 0 OrElse _idobject <= 0 Then
                    Me.DMSSettingsLoaded = False
                    _currentFilePath = Nothing
                    _currentFilename = Nothing
                End If
            End If
        End If
        ' The refresh runs off the UI thread and passes on the page's own refresh reason.
        If tableObjectChanged Then
            Task.Run(Async Function()
                         Await SendFormData(uploadForm.FormRefreshReason)
                     End Function).ConfigureAwait(False)
        End If

    End Sub

    ''' <summary>
    ''' The handler returns to the page at once; the pool thread then blocks on Invoke while the
    ''' modal dialog runs on the UI thread.
    ''' </summary>
    Private Sub _hostobject_OnRequestShortCutFileSelector() Handles _hostobject.OnRequestShortCutFileSelector
        Task.Run(Sub()

                     Me.Invoke(Sub()
                                   OpenAttachmentSelection()
                               End Sub)

                 End Sub).ConfigureAwait(False)
    End Sub

    ''' <summary>
    ''' With no table chosen, the page gets no reply. For -3 the typed input is ignored and recent
    ''' projects are listed as "number caption". Any other table is searched on the server. A
    ''' Nothing result is sent to the page as an error instead.
    ''' </summary>
    Private Sub _hostobject_OnRequestShortCutObjectAutocomplete(input As String) Handles _hostobject.OnRequestShortCutObjectAutocomplete

        If _idtable = 0 Then Return

        Task.Run(Async Function()
                     Dim result As ejWebApiHttp.SearchResultItem()
                     If _idtable = -3 Then

                         Dim recent = Await _webhandler.RecentProjects()
                         If recent IsNot Nothing Then
                             result = recent.Select(
                                 Function(a) New ejWebApiHttp.SearchResultItem() With {
                                     .Id = a.IdProject,
                                     .Caption = $"{a.Number} {a.Caption}"
                                 }).ToArray()
                         Else
                             result = Nothing
                         End If

                     Else

                         result = Await _webhandler.SearchObjects(_idtable, input)

                     End If

                     If result Is Nothing Then
                         Dim errorjson = JsonConvert.SerializeObject(New TrayContextGuiError With {.Message = _webhandler.LastReadableError})
                         Me.Invoke(New Action(
                             Sub()
                                 Functions.ExecuteJavascriptFunction(web.CoreWebView2, "SetContextGuiError", errorjson)
                             End Sub))
                     Else
                         Dim resultjson = JsonConvert.SerializeObject(result)
                         Me.Invoke(New Action(
                             Sub()
                                 Functions.ExecuteJavascriptFunction(web.CoreWebView2, "SetShortCutFormAutocomplete", resultjson)
                             End Sub))
                     End If
                 End Function)
    End Sub

    ''' <summary>
    ''' The filter is applied only when one was passed in. Cancelling keeps the current selection
    ''' and triggers no refresh.
    ''' </summary>
    Private Sub OpenAttachmentSelection()

        Using dlg = New OpenFileDialog()
            If Not String.IsNullOrEmpty(_fileFilter) Then
                dlg.Filter = _fileFilter
            End If

            If dlg.ShowDialog() <> DialogResult.OK Then
                Return
            End If

            SelectFile(dlg.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Builds the result only from stored fields, with no further server call. The -3 pseudo-table
    ''' is mapped back to e_Table.Project, and the open-in flags are derived from that mapped id.
    ''' </summary>
    Private Sub _hostobject_OnDoShortCutUpload() Handles _hostobject.OnDoShortCutUpload
        Dim result As New ShortCutUploadForm
        result.Caption = _currentCaption
        result.Description = _currentDescription
        result.Printable = _currentPrintable
        result.FileName = _currentFilename
        result.FilePath = _currentFilePath
        result.IdShortCutMetas = _currentIdsShortCutMeta
        result.ImageBase64 = _currentThumbnailBase64
        result.IdTable = If(_idtable = -3, e_Table.Project, _idtable)
        result.IdObject = _idobject
        result.Enqueued = Date.Now
        result.ObjectTitle = _objectTitle
        result.DeleteFileAfterUpload = _deleteFileAfterUpload
        result.AllowOpenineasyjob = ejWebApiHttp.GetAllowOpenIneasyjob(result.IdTable)
        result.AllowOpeninWebApp = ejWebApiHttp.GetAllowOpenInWebApp(result.IdTable)
        result.SetDefault = _setDefault
        Me.Form = result
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' A drop of exactly one path is selected directly. Otherwise a virtual file with a
    ''' FileGroupDescriptor is written to the temp folder and selected with the delete flag set.
    ''' Failures are only logged, and the window is still brought to the front.
    ''' </summary>
    Private Sub frmShortCutsUpload_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
        Dim files As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
        If files IsNot Nothing AndAlso files.Length = 1 Then
            SelectFile(files(0))
        ElseIf e.Data.GetDataPresent("FileGroupDescriptor") Then
            Try
                'netDrop doesnt work correctly with outlook files
                'From: Microsoft Outlook
                'So please read the file info your self
                Dim sb As New Text.StringBuilder("")
                Dim destinationFilePath As String
                Dim rx As System.IO.MemoryStream

                'Haven't found a dox about this object but it seem to be 
                'information abount the data  
                Using fileDesc As IO.Stream = e.Data.GetData("FileGroupDescriptor")
                    ' VB array bounds are inclusive, so the buffer has 513 bytes. Reading stops at
                    ' the first zero byte from offset 76, and each byte becomes one character.
                    Dim firstByte(512) As Byte
                    fileDesc.Read(firstByte, 0, 512)
                    Dim i As Integer = 76
                    While firstByte(i) <> 0
                        sb.Append(Convert.ToChar(firstByte(i)))
                        i += 1
                    End While
                End Using

                'and the FileContents will give us a memory stream
                'to the contents of the file
                Dim tempFolder As String = IO.Path.GetFullPath(IO.Path.GetTempPath())
                ' GetFileName drops any directory parts of the read name; an empty result ends the
                ' drop without writing a file.
                Dim droppedFileName As String = IO.Path.GetFileName(sb.ToString)
                If String.IsNullOrEmpty(droppedFileName) Then Return
                destinationFilePath = IO.Path.GetFullPath(IO.Path.Combine(tempFolder, droppedFileName))
                ' If the combined full path does not begin with the temp folder, nothing is
                ' written.
                If Not destinationFilePath.StartsWith(tempFolder, StringComparison.OrdinalIgnoreCase) Then Return
                rx = e.Data.GetData("FileContents", True)

                If rx Is Nothing Then Return
                Using rx
                    ' FileMode.Create overwrites an existing temp file with the same name.
                    Using fileStream = New FileStream(destinationFilePath, FileMode.Create, FileAccess.Write)
                        rx.CopyTo(fileStream)
                    End Using
                End Using

                If File.Exists(destinationFilePath) Then
                    Call SelectFile(destinationFilePath, True)
                End If

            Catch ex As Exception
                Logging.WriteEventLog(ex, "Exception")
            End Try
        End If
        Me.BringToFront()
        Me.Activate()
    End Sub
    ''' <summary>
    ''' Copy is offered only for exactly one path or for a FileGroupDescriptor; None for anything
    ''' else means DragDrop is never raised.
    ''' </summary>
    Private Sub frmShortCutsUpload_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
        Dim files As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
        'Only allow draganddrop of 1 file
        If files Is Nothing OrElse files.Length <= 0 OrElse files.Length > 1 Then
            If e.Data.GetDataPresent("FileGroupDescriptor") Then
                'Attached filed throught 
                e.Effect = DragDropEffects.Copy
            Else
                e.Effect = DragDropEffects.None
            End If
        Else
            e.Effect = DragDropEffects.Copy
        End If
    End Sub

    ''' <summary>
    ''' A panel click goes the same way as the page's request for the file selector.
    ''' </summary>
    Private Sub pnlDragDrop_Click(sender As Object, e As EventArgs) Handles pnlDragDrop.Click
        Task.Run(Sub()

                     Me.Invoke(Sub()
                                   OpenAttachmentSelection()
                               End Sub)

                 End Sub).ConfigureAwait(False)
    End Sub

    ''' <summary>
    ''' Form stays Nothing on this path.
    ''' </summary>
    Private Sub _hostobject_OnCloseWindow() Handles _hostobject.OnCloseWindow
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs on a pool thread, so every UI access goes through Invoke. Order: the one-time load of
    ''' settings and form data, then the DMS or permission check for the selected object, then the
    ''' full state sent to the page.
    ''' </summary>
    Private Async Function SendFormData(formRefreshReason As Integer) As Task

        If _formLoaded = False Then
            'Load settings first to check if dms settings are existing
            Dim userSettings = Await _webhandler.GetUserWebSettingsAsync()
            ' Without a tenant id, the DMS check is skipped and marked done, and the drop panel is
            ' shown right away.
            If userSettings Is Nothing OrElse userSettings.AzureSettings Is Nothing OrElse String.IsNullOrEmpty(userSettings.AzureSettings.TenantID) Then
                Me.DMSSettingsLoaded = True
                _DoLoadDMSDetails = False
                SetFullScreenDropDownPanel()
            Else
                _DoLoadDMSDetails = True
            End If

            ' A new shortcut asks with ids 0 and 0 here.
            Dim formdata = Await _webhandler.GetShortCutFormData(_idtable, _idobject)
            If formdata IsNot Nothing Then
                _objectFormDataLoaded = True
                If formdata.ShortcutMetaTypeSelection IsNot Nothing AndAlso formdata.ShortcutMetaTypeSelection.Length > 0 Then
                    _shortCutMetaTypes = formdata.ShortcutMetaTypeSelection
                End If
                If _isNewShortcut Then
                    If formdata.TableSelection IsNot Nothing Then
                        ' Entries with Id 34 are left out, and a recent projects entry is appended
                        ' when the project table is present. Example: [Project, 34, X] becomes
                        ' [Project, X, -3].
                        Dim list = formdata.TableSelection.Where(Function(a) Not a.Id = 34).ToList()
                        If list.Count > 0 Then
                            If list.Where(Function(p) p.Id = e_Table.Project).Count > 0 Then
                                list.Add(New ejWebApiHttp.TableViewModel With {
                                    .Id = -3,
                                    .Caption = Functions.GetLngText("Letzte Projekte", "Recent projects")})
                            End If
                        End If
                        _tableSelection = list.ToArray()
                    Else
                        _tableSelection = Nothing
                    End If
                    If _tableSelection IsNot Nothing AndAlso _tableSelection.Length > 0 Then
                        ' A new shortcut starts with the first table preselected.
                        _idtable = _tableSelection(0).Id
                    End If
                End If
                If _isNewShortcut Then
                    _objectTitle = Functions.GetLngText("Anhang hochladen", "Upload attachment")
                    ' A new shortcut may not upload until the DMS branch or a reason 4 refresh
                    ' loads the permission for a chosen object.
                    _objectFormDataAllowUpload = False
                Else
                    _objectTitle = formdata.ObjectCaption
                    _objectFormDataAllowUpload = formdata.AllowShortCutUpload
                End If

                Me.Invoke(
                    Sub()
                        Me.Text = _objectTitle
                    End Sub)

                _formLoaded = True
            ElseIf Not String.IsNullOrEmpty(_webhandler.LastReadableError) Then
                _objectFormDataLoaded = False
                Dim errorjson = JsonConvert.SerializeObject(New TrayContextGuiError With {.Message = _webhandler.LastReadableError})
                Me.Invoke(
                    Sub()
                        Call Functions.ExecuteJavascriptFunction(web.CoreWebView2, "SetContextGuiError", errorjson)
                    End Sub)
            End If

        End If

        ' This DMS check runs once per object selection and needs an object above zero and a
        ' table; -3 (recent projects) is asked for as table 3.
        If _DoLoadDMSDetails AndAlso Not Me.DMSSettingsLoaded AndAlso _idobject > 0 AndAlso _idtable <> 0 Then
            'Load dms setting for the object
            Dim dmsdetails = Await _webhandler.GetDMSSettings(_idtable, _idobject)
            If dmsdetails IsNot Nothing Then
                ' Provider type 1 with a WebUrl ends the dialog; without a URL, the drop panel is
                ' offered instead.
                If dmsdetails.ProviderType = 1 Then
                    If Not String.IsNullOrEmpty(dmsdetails.WebUrl) Then
                        ' The dialog ends with Retry, and the caller gets SharepointUrl instead of
                        ' Form. Return skips sending the form to the page. This runs on a pool
                        ' thread, so the dialog is ended on the UI thread.
                        Me.Invoke(
                            Sub()
                                DialogResult = DialogResult.Retry
                                SharepointUrl = dmsdetails.WebUrl
                                Close()
                            End Sub)
                        Return
                    Else
                        SetFullScreenDropDownPanel()
                        Me.DMSSettingsLoaded = True
                    End If
                Else
                    ' Other providers fetch the form data for the chosen object to learn whether
                    ' upload is allowed. The check is marked done either way, but a Nothing
                    ' dmsdetails leaves it open for the next call.
                    Dim formdata = Await _webhandler.GetShortCutFormData(_idtable, _idobject)
                    If formdata IsNot Nothing Then
                        _objectFormDataLoaded = True
                        _objectFormDataAllowUpload = formdata.AllowShortCutUpload
                        If formdata.AllowShortCutUpload Then
                            SetFullScreenDropDownPanel()
                        End If
                    Else
                        _objectFormDataLoaded = False
                    End If
                    Me.DMSSettingsLoaded = True
                End If

            End If
        ElseIf Not _DoLoadDMSDetails AndAlso formRefreshReason = 4 AndAlso _idtable <> 0 AndAlso _idobject > 0 Then
            'Reload formdata when the table are changed
            Dim formdata = Await _webhandler.GetShortCutFormData(_idtable, _idobject)
            If formdata IsNot Nothing Then
                _objectFormDataLoaded = True
                _objectFormDataAllowUpload = formdata.AllowShortCutUpload
            Else
                _objectFormDataLoaded = False
            End If
        End If

        ' AllowObjectUpload is true whenever either id is zero or less. AllowUpload needs a file,
        ' an object above zero, a non-zero table and a loaded permission. Example: file set, table
        ' -3, object 17, permission true, so both are true.
        Dim json = New ShortCutUploadForm With {
            .IdTable = _idtable,
            .IdObject = _idobject,
            .GuiLng = ApplicationSettings.Current.Language.Value,
            .ObjectTitle = _objectTitle,
            .Caption = _currentCaption,
            .Description = _currentDescription,
            .Printable = _currentPrintable,
            .FileName = _currentFilename,
            .FilePath = _currentFilePath,
            .IdShortCutMetas = _currentIdsShortCutMeta,
            .ShortCutMetaItems = _shortCutMetaTypes,
            .ImageBase64 = _currentThumbnailBase64,
            .Tables = _tableSelection,
            .AllowObjectUpload = _idobject <= 0 OrElse _idtable <= 0 OrElse (_objectFormDataLoaded AndAlso _objectFormDataAllowUpload),
            .AllowUpload = Not String.IsNullOrEmpty(_currentFilePath) AndAlso _idobject > 0 AndAlso _idtable <> 0 AndAlso (_objectFormDataLoaded AndAlso _objectFormDataAllowUpload),
            .IsNewShortCut = _isNewShortcut,
            .FormRefreshReason = formRefreshReason,
            .DeleteFileAfterUpload = _deleteFileAfterUpload,
            .IsDMSSettingsLoaded = Me.DMSSettingsLoaded
        }
        'Refresh current created form
        Dim jsonstr = JsonConvert.SerializeObject(json)
        Me.Invoke(
            Sub()
                Call Functions.ExecuteJavascriptFunction(web.CoreWebView2, "SetShortCutForm", jsonstr)

                ' Once a file is chosen, the native panel is hidden so the page's form is
                ' reachable again.
                If Not String.IsNullOrEmpty(_currentFilePath) Then
                    pnlDragDrop.Visible = False
                End If
            End Sub)

    End Function

    ''' <summary>
    ''' Reason 0 is the page's initial request; the first call also runs the one-time load.
    ''' </summary>
    Private Sub _hostobject_OnRequestShortCutForm() Handles _hostobject.OnRequestShortCutForm
        Task.Run(Async Function()
                     Await SendFormData(0)
                 End Function)
    End Sub

    ''' <summary>
    ''' Stores path, name and delete flag, turns a 200x200 shell thumbnail into a PNG data URI, then
    ''' refreshes the page with reason 1.
    ''' </summary>
    Private Sub SelectFile(filepath As String, Optional deleteFileAfterUpload As Boolean = False)
        Dim finfo = New FileInfo(filepath)
        _currentFilePath = finfo.FullName
        _currentFilename = finfo.Name
        _deleteFileAfterUpload = deleteFileAfterUpload
        Using thumb = WindowsThumbnailProvider.GetThumbnail(finfo.FullName, 200, 200, ThumbnailOptions.None)
            Using stream As New MemoryStream()
                thumb.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
                _currentThumbnailBase64 = "data:image/png;base64," & Convert.ToBase64String(stream.ToArray())
            End Using
        End Using
        'Update form data 
        Task.Run(Async Function()
                     Await SendFormData(formRefreshReason:=1)
                 End Function)
    End Sub
End Class
