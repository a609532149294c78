Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' Runs the tray application around one message loop. The constructor builds the tray icon and
''' menu, then starts the connection on a pool thread. Events from the pipe listener, the timer and
''' the ejWebApiRemoteHub in wp reach the UI thread through Invoke, which holds actions until the
''' loop's first idle. ThreadExit takes everything down again.
''' </summary>
Public Class MainApplicationContext
    Inherits ApplicationContext

#Region " STATIC MEMBERS "

    ''' <summary>
    ''' Set first thing in the constructor, so it points at the most recently constructed context
    ''' and is Nothing before any exists.
    ''' </summary>
    Friend Shared ReadOnly Property Current As MainApplicationContext
        Get
            Return _Current
        End Get
    End Property

    Private Shared _Current As MainApplicationContext

#End Region

#Region " PRIVATE MEMBERS "

    ''' <summary>
    ''' Guards _parkedInvokeAction, which pool threads append to in Invoke and the UI thread drains
    ''' in OnApplicationIdle.
    ''' </summary>
    Private _lock As New Object

    Private componentsContainer As IContainer

    ''' <summary>
    ''' Created inside componentsContainer; ThreadExit hides it before disposing so the icon leaves
    ''' the tray at once.
    ''' </summary>
    Private WithEvents notify As NotifyIcon

    ''' <summary>
    ''' A System.Timers.Timer raises Elapsed on a pool thread, which is why its handler goes through
    ''' Invoke. UpdateIconNotify runs it only while connecting or reconnecting.
    ''' </summary>
    Private WithEvents notifyIconAnimation As Timers.Timer
    ''' <summary>
    ''' Flips between 0 and 1 on each tick to pick which of the two icons is shown next.
    ''' </summary>
    Private _curNotifyIconAnimationState As Integer

    Private WithEvents contextMenu As ContextMenuStrip
    Private WithEvents contextMenuItemAppExit As ToolStripMenuItem
    Private WithEvents contextMenuItemAppDebug As ToolStripMenuItem

    ''' <summary>
    ''' Its OnForwardCommand handler never touches the UI directly and always routes through Invoke.
    ''' </summary>
    Private WithEvents ipcCommandListener As NamedPipeCommandListener

    ''' <summary>
    ''' Written by wp_OnConnectionStatusChange before the icon refresh is queued, so
    ''' UpdateIconNotify reads the latest reported state.
    ''' </summary>
    Private _currentRemoteAppConnectionState As SignalRConnectionState

    ''' <summary>
    ''' Stays Nothing until the first Application.Idle; after that it starts an action on the UI
    ''' thread's scheduler, blocking the caller only when asked to.
    ''' </summary>
    Private _invokeFunc As Action(Of Action, Boolean)
    ''' <summary>
    ''' Multicast delegate of every action queued before _invokeFunc existed, kept in the order the
    ''' calls arrived.
    ''' </summary>
    Private _parkedInvokeAction As Action
    ''' <summary>
    ''' Read once at startup; wp_OnOpenTeamsChat uses it to pick the URL scheme.
    ''' </summary>
    Private _teamsClientInstalled As Boolean

    ''' <summary>
    ''' Passed to Functions.GeteasyjobCommandFromArguments at startup. It is cleared when taken, so
    ''' it is forwarded at most once, on the first Connected status.
    ''' </summary>
    Private _reservedProtocolHandlerCommand As String

    ''' <summary>
    ''' Replaced, and the old one disposed, by each InitializeRemoteApp call. It stays Nothing while
    ''' the settings are incomplete.
    ''' </summary>
    Private WithEvents wp As ejWebApiRemoteHub
    ''' <summary>
    ''' At most one panel is kept here; its Closed handler resets the field to Nothing.
    ''' </summary>
    Private WithEvents trayContext As frmTrayContext

#End Region

#Region " PUBLIC EVENTS "

#End Region

#Region " PUBLIC MEMBERS "

#End Region

#Region " PRIVATE PROPERTIES "

#End Region

#Region " PUBLIC METHODS "

#End Region

#Region " CONSTRUCTOR "

    ''' <summary>
    ''' InitializeComponents must run before UpdateIconNotify, which writes notify and starts or
    ''' stops the timer. The connection starts on a pool thread so the constructor returns and the
    ''' message loop can begin. Any UI work it asks for through Invoke waits for the first idle.
    ''' </summary>
    Public Sub New(ByVal args As String())
        _Current = Me

        'start logging (end init will be done on log function call)
        Logging.Init()

        ' Lets a locked or disconnected session drop the hub connection and an unlocked one
        ' restore it.
        AddHandler SystemEvents.SessionSwitch, AddressOf OnSessionSwitch
        AddHandler Application.Idle, AddressOf OnApplicationIdle
        ' Exceptions that no handler catches on any thread are written to the event log here.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException

        Me.InitializeComponents()

        CheckProtocolHandlerArguments(args)

        Me.UpdateIconNotify()

        ' Not awaited; a settings prompt it raises is parked by Invoke until the loop idles.
        Task.Run(Async Function()
                     Await Me.InitializeRemoteApp()
                 End Function)
    End Sub

    Private Sub InitializeComponents()
        _lock = New Object

        'Init IPC Command Listener
        Me.ipcCommandListener = New NamedPipeCommandListener

        'Register Form Components
        Me.componentsContainer = New Container()
        Me.contextMenu = New ContextMenuStrip(Me.componentsContainer)
        Me.contextMenuItemAppExit = New ToolStripMenuItem()
        Me.contextMenuItemAppDebug = New ToolStripMenuItem()

        'contextMenuItemAppExit
        Me.contextMenuItemAppExit.Name = "cmdAppExit"
        Me.contextMenuItemAppExit.Size = New Size(117, 36)
        Me.contextMenuItemAppExit.Text = "Exit"

        'contextMenuItemAppDebug
        Me.contextMenuItemAppDebug.Name = "cmdAppDebug"
        Me.contextMenuItemAppDebug.Size = New Size(117, 36)
        Me.contextMenuItemAppDebug.Text = "Debug"
        Me.contextMenu.Items.AddRange(New ToolStripItem() {Me.contextMenuItemAppDebug, Me.contextMenuItemAppExit})

        'notifyIconContextMenu
        Me.notify = New NotifyIcon(Me.componentsContainer)
        Me.notify.Text = ""
        Me.notify.Icon = My.Resources.Resources.main
        Me.notify.Visible = True
        Me.notify.ContextMenuStrip = contextMenu

        'setup icon animation for state connection in progress
        Me.notifyIconAnimation = New Timers.Timer
        Me.notifyIconAnimation.Interval = TimeSpan.FromSeconds(1).TotalMilliseconds

        'check teams support
        _teamsClientInstalled = Functions.IsTeamsClientInstalled()
    End Sub

    ''' <summary>
    ''' Looks for a protocol-handler command in the start arguments. wp_OnConnectionStatusChange
    ''' forwards it later, once the hub reports Connected.
    ''' </summary>
    Private Sub CheckProtocolHandlerArguments(args As String())
        Functions.GeteasyjobCommandFromArguments(args, _reservedProtocolHandlerCommand)
    End Sub

#End Region

#Region " EVENTS for MainApplicationContext "

    ''' <summary>
    ''' Runs when the message loop ends, for example through the Exit menu item. The tray icon goes
    ''' first, then the hub is logged out and disposed, then the panel and the pipe listener.
    ''' </summary>
    Private Sub MainApplicationContext_ThreadExit(sender As Object, e As EventArgs) Handles Me.ThreadExit
        If notify IsNot Nothing Then
            notify.Visible = False
            notify.Dispose()
            notify = Nothing
        End If

        If componentsContainer IsNot Nothing Then
            componentsContainer.Dispose()
            componentsContainer = Nothing
        End If

        If wp IsNot Nothing Then
            ' Waited for on a pool thread: the message loop is ending, so a continuation posted
            ' back to this thread would never run.
            Task.Run(Function() wp.LogOut()).Wait()
            wp.Dispose()
            wp = Nothing
        End If

        ' When the panel's Closed event fires during Close, its handler already disposes it and
        ' clears the field. The inner check then skips the second Dispose.
        If trayContext IsNot Nothing Then
            trayContext.Close()
            If trayContext IsNot Nothing Then
                trayContext.Dispose()
                trayContext = Nothing
            End If
        End If

        If ipcCommandListener IsNot Nothing Then
            ipcCommandListener.Dispose()
            ipcCommandListener = Nothing
        End If
    End Sub

#End Region

#Region " EVENTS for UI Thread Handling and global events "

    ''' <summary>
    ''' Runs on the UI thread, so FromCurrentSynchronizationContext captures the WinForms context
    ''' here. The delegate is rebuilt on every idle with a scheduler for that same context.
    ''' </summary>
    Private Sub OnApplicationIdle(sender As Object, e As EventArgs)
        Dim applicationUiTaskScheduler = TaskScheduler.FromCurrentSynchronizationContext()
        _invokeFunc = Sub(ac As Action, doWait As Boolean)
                          If doWait Then
                              ' Blocks the calling thread until the action has run on the UI
                              ' thread. An exception from the action comes back as an
                              ' AggregateException and is logged by Invoke.
                              Task.Factory.StartNew(ac,
                                                  CancellationToken.None,
                                                  TaskCreationOptions.None,
                                                  applicationUiTaskScheduler).Wait()
                          Else
                              ' Fire and forget: exceptions thrown by the action are not seen by
                              ' Invoke.
                              Task.Factory.StartNew(ac,
                                                  CancellationToken.None,
                                                  TaskCreationOptions.None,
                                                  applicationUiTaskScheduler)
                          End If

                      End Sub

        ' The unlocked check spares most idle ticks the lock. The locked re-check covers a thread
        ' that saw _invokeFunc as Nothing and parked an action just before it was set; a later
        ' idle then picks that action up.
        If _parkedInvokeAction IsNot Nothing Then
            SyncLock _lock
                If _parkedInvokeAction IsNot Nothing Then
                    ' Parked actions are started without waiting, so the idle handler never blocks
                    ' the UI thread.
                    _invokeFunc(_parkedInvokeAction, False)
                    _parkedInvokeAction = Nothing
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Entry point for running UI work from any thread. If Invoke(A) and then Invoke(B) arrive
    ''' before the first idle, Combine yields one delegate that runs A and then B in a single task.
    ''' A parked call returns at once, even when doWait is True.
    ''' </summary>
    Private Sub Invoke(ac As Action, Optional doWait As Boolean = False)
        'guarantee that we are in fact on ui thread
        Try
            If _invokeFunc Is Nothing Then
                'UiThread !!is not yet initialized!! Actions parked before it run in order.
                SyncLock _lock
                    ' Combine with a Nothing first argument returns ac itself, so the first parked
                    ' action needs no special case.
                    _parkedInvokeAction = CType([Delegate].Combine(_parkedInvokeAction, ac), Action)
                End SyncLock
                Exit Sub
            End If

            _invokeFunc.Invoke(ac, doWait)
        Catch ex As Exception
            Logging.WriteEventLog(ex, "Exception")
        End Try

    End Sub

    ''' <summary>
    ''' wp is read inside the UI action, so it is whatever hub exists when the action runs. The
    ''' forward runs on a pool thread to keep the UI free. Without a connection, the command is
    ''' reported in a message box and not kept for later.
    ''' </summary>
    Private Sub ipcCommandListener_OnForwardCommand(cmd As String) Handles ipcCommandListener.OnForwardCommand
        Invoke(Sub()
                   If Me.wp Is Nothing Then
                       Exit Sub
                   End If

                   If Me.wp.IsConnected Then
                       Task.Run(
                           Async Function()
                               Await Me.wp.ForwardeasyjobCommand(cmd)
                           End Function)

                       Exit Sub
                   End If

                   MessageBox.Show(String.Format(Functions.GetLngText("Der Befehl '{0}' konnte nicht weitergeleitet werden, weil keine Verbindung zum Server besteht.",
                                                                        "The command '{0}' could not be forwarded because there is no connection to the server."), cmd),
                                    String.Format("{0} - {1}", "easyjob Remote Session Enhancer", "Protocol Handler"), MessageBoxButtons.OK, MessageBoxIcon.Error)
               End Sub, False)
    End Sub

    ''' <summary>
    ''' ExceptionObject is cast to Exception for the log; this handler does nothing beyond logging.
    ''' </summary>
    Private Sub OnUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        If e.ExceptionObject IsNot Nothing Then
            Logging.WriteEventLog(CType(e.ExceptionObject, Exception), "Exception")
        End If
    End Sub

    ''' <summary>
    ''' Lock and disconnect reasons call DisconnectHub(False). Unlock and connect reasons call
    ''' AllowReconnection and then ReconnectHub. Every other reason, such as logon or logoff, leaves
    ''' the connection alone.
    ''' </summary>
    Private Sub OnSessionSwitch(sender As Object, e As SessionSwitchEventArgs)
        If wp Is Nothing Then
            Exit Sub
        End If
        If e.Reason = SessionSwitchReason.SessionLock OrElse
           e.Reason = SessionSwitchReason.RemoteDisconnect OrElse
           e.Reason = SessionSwitchReason.ConsoleDisconnect Then
            wp.DisconnectHub(False)
        ElseIf e.Reason = SessionSwitchReason.SessionUnlock OrElse
               e.Reason = SessionSwitchReason.SessionRemoteControl OrElse
               e.Reason = SessionSwitchReason.RemoteConnect OrElse
               e.Reason = SessionSwitchReason.ConsoleConnect Then
            wp.AllowReconnection()
            wp.ReconnectHub()
        End If
    End Sub

#End Region

#Region " EVENTS for Tray Icon Context "

    Private Sub notify_Click(sender As Object, e As EventArgs) Handles notify.Click

    End Sub

    Private Sub notify_DoubleClick(sender As Object, e As EventArgs) Handles notify.DoubleClick
    End Sub

    ''' <summary>
    ''' Only the left button opens the panel, placed at the cursor; the right button is left to the
    ''' ContextMenuStrip.
    ''' </summary>
    Private Sub notify_MouseClick(sender As Object, e As MouseEventArgs) Handles notify.MouseClick
        If e.Button = MouseButtons.Left Then
            OpenTrayContext(True)
        End If
    End Sub

    Private Sub contextMenuItemAppExit_Click(sender As Object, e As EventArgs) Handles contextMenuItemAppExit.Click
        ' Ends the context's message loop through ExitThread, so ThreadExit logs out and cleans up.
        Me.ExitThread()
    End Sub

#End Region

#Region " EVENTS for WebApi Hub "

    ''' <summary>
    ''' No balloon appears while the panel is open. With 3 files the text is "3 files uploaded."
    ''' plus the click hint. With 1 file named x.pdf it reads "Attachment 'x.pdf' uploaded." plus
    ''' the hint. With no name it is the hint alone. The 10 seconds pass on as 10000 ms.
    ''' </summary>
    Private Sub wp_OnShortCutUploadFinished(countFileUploaded As Integer, lastFileName As String) Handles wp.OnShortCutUploadFinished
        If trayContext IsNot Nothing Then
            Exit Sub
        End If
        Dim txt As String = ""
        If countFileUploaded > 1 Then
            txt = String.Format(Functions.GetLngText("{0} Anhänge hochgeladen.", "{0} files uploaded."), countFileUploaded) & vbCrLf
        ElseIf Not String.IsNullOrEmpty(lastFileName) Then
            txt = String.Format(Functions.GetLngText("Anhang '{0}' hochgeladen.", "Attachment '{0}' uploaded."), lastFileName) & vbCrLf
        End If
        txt += Functions.GetLngText("Hier klicken für weitere Informationen.", "Click here for more information")
        OpenBalloonTip(TimeSpan.FromSeconds(10).TotalMilliseconds,
                                        Functions.GetLngText("easyjob RSE - Hochgeladen", "easyjob RSE - Uploaded"),
                                        txt,
                                        ToolTipIcon.Info,
                                        Sub()
                                            OpenTrayContext(False)
                                        End Sub)
    End Sub

    ''' <summary>
    ''' Callable from any thread, since the form is built inside Invoke. It sits 10 pixels in from
    ''' the right of the primary working area, with its bottom edge on the working area's bottom.
    ''' Example: right edge 1920 and width 300 give Left = 1610.
    ''' </summary>
    Public Sub OpenBalloonTip(timeout As Double, tipTitle As String, tipText As String, tipIcon As ToolTipIcon, Optional onClickAction As Action = Nothing)
        Invoke(
            Sub()
                Dim frmBalloon As New frmBalloonTip(tipTitle, tipText, CInt(timeout), onClickAction)
                frmBalloon.Left = Screen.PrimaryScreen.WorkingArea.Right - frmBalloon.Width - 10
                frmBalloon.Top = Screen.PrimaryScreen.WorkingArea.Bottom - frmBalloon.Height
                frmBalloon.Show()
                frmBalloon.BringToFront()
                frmBalloon.Activate()
            End Sub, False)
    End Sub

    ''' <summary>
    ''' Must run on the UI thread; callers reach it through Invoke or through UI event handlers. Any
    ''' open panel is closed first. Its Closed handler may already have cleared the field, which the
    ''' null-conditional Dispose allows for.
    ''' </summary>
    Public Sub OpenTrayContext(Optional useMousePosition As Boolean = True, Optional openSettings As Boolean = False)
        If trayContext IsNot Nothing Then
            trayContext.Close()
            trayContext?.Dispose()
        End If
        trayContext = New frmTrayContext(Me.wp, openSettings)

        If useMousePosition Then
            ' Centres the panel under the cursor, then pulls it back inside the right edge.
            ' Example: cursor X 1900, width 400 and right edge 1920 give 1700. Since 1700 + 400 >
            ' 1920, it becomes 1520.
            Dim cursorX As Integer = Cursor.Position.X - (trayContext.Width / 2)
            If cursorX + trayContext.Width > Screen.PrimaryScreen.WorkingArea.Right Then
                'Selected Menu to small that context menu would be out of the screen
                'Move to screen Left
                cursorX = Screen.PrimaryScreen.WorkingArea.Right - trayContext.Width
            End If
            trayContext.Left = cursorX
        Else
            ' Without the mouse position, the panel sits 20 pixels in from the working area's
            ' right edge.
            trayContext.Left = Screen.PrimaryScreen.WorkingArea.Right - trayContext.Width - 20
        End If


        'This will stick to screen position even if resolution changes
        trayContext.Top = Screen.PrimaryScreen.WorkingArea.Bottom - trayContext.Height
        trayContext.Show()
        Try
            trayContext.BringToFront()
            trayContext.Activate()
        Catch ex As Exception
            'ignore exception case of activate
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' A previous hub is disposed first. A URL is always required; user and password are required
    ''' only without SAML, and a Nothing password counts as missing. With settings missing, the
    ''' panel opens on its settings page and no hub exists. Otherwise the new hub is handed to any
    ''' open panel before connecting.
    ''' </summary>
    Private Async Function InitializeRemoteApp() As Task
        'Dispose old webapi hub connection if needed
        If wp IsNot Nothing Then
            wp.Dispose()
            wp = Nothing
        End If

        If String.IsNullOrEmpty(ApplicationSettings.Current.WebApi_Url) OrElse
            (Not ApplicationSettings.Current.WebApi_UseSAML AndAlso
             (String.IsNullOrEmpty(ApplicationSettings.Current.WebApi_User) OrElse ApplicationSettings.Current.WebApi_Password Is Nothing)) Then
            'App not ready to establish connection
            Invoke(Sub() OpenTrayContext(False, True))
            Exit Function
        End If

        wp = New ejWebApiRemoteHub(ApplicationSettings.Current.WebApi_Url, ApplicationSettings.Current.WebApi_User, ApplicationSettings.Current.WebApi_Password, ApplicationSettings.Current.WebApi_IgnSSLCertErr)
        trayContext?.InitWebApiHub(wp)

        ' ConnectToRemoteHub's status changes arrive through wp_OnConnectionStatusChange, which
        ' updates the icon.
        Await wp.ConnectToRemoteHub(False)
    End Function

    ''' <summary>
    ''' Must run on the UI thread; handlers reach it through Invoke. Without a URL the icon shows
    ''' "Not configured." and stops animating. Otherwise the connection state picks the icon and the
    ''' text, and {0} becomes the URL. Connected with wp Nothing leaves the text empty. An unlisted
    ''' state only stops the animation.
    ''' </summary>
    Private Sub UpdateIconNotify()
        If String.IsNullOrEmpty(ApplicationSettings.Current.WebApi_Url) Then
            Me.notify.Text = Functions.GetLngText("Nicht konfiguriert.", "Not configured.")
            Me.notify.Icon = My.Resources.main
            notifyIconAnimation.Stop()
            Exit Sub
        End If

        Dim textAdded As String = ""
        If Me._currentRemoteAppConnectionState = SignalRConnectionState.Connected Then
            If Me.wp IsNot Nothing Then
                If wp.IsUploadingRunning() Then
                    textAdded = Functions.GetLngText("Dateien werden hochgeladen...", "Uploading files...")
                    Me.notify.Icon = My.Resources.uploading
                Else
                    textAdded = Functions.GetLngText("Verbunden mit '{0}'", "Connected to '{0}'")
                    Me.notify.Icon = My.Resources.main
                End If
            End If
            notifyIconAnimation.Stop()
        ElseIf Me._currentRemoteAppConnectionState = SignalRConnectionState.Connecting Then
            textAdded = Functions.GetLngText("Verbinden mit '{0}'...", "Connecting to '{0}'...")
            ' While connecting, the icon is left to the timer, which alternates it every second.
            If Not notifyIconAnimation.Enabled Then
                notifyIconAnimation.Start()
            End If
        ElseIf Me._currentRemoteAppConnectionState = SignalRConnectionState.Disconnected Then
            textAdded = Functions.GetLngText("Nicht verbunden. Keine Verbindung mit '{0}' möglich.", "Not connected. No connection with '{0}' possible.")
            Me.notify.Icon = My.Resources.notconnected
            notifyIconAnimation.Stop()
        ElseIf Me._currentRemoteAppConnectionState = SignalRConnectionState.Reconnecting Then
            textAdded = Functions.GetLngText("Verbindung mit '{0}' wird wiederhergestellt...", "Reconnection with '{0}'...")
            If Not notifyIconAnimation.Enabled Then
                notifyIconAnimation.Start()
            End If
        Else
            notifyIconAnimation.Stop()
        End If
        ' A tray icon's text holds at most 63 characters.
        Me.notify.Text = Strings.Left(String.Format(textAdded, ApplicationSettings.Current.WebApi_Url), 63)
    End Sub

    ''' <summary>
    ''' Example: state 0 shows the main icon and moves to 1; state 1 shows the connecting icon and
    ''' moves back to 0.
    ''' </summary>
    Private Sub notifyIconAnimation_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles notifyIconAnimation.Elapsed
        Invoke(Sub()
                   ' A tick queued before the animation was stopped leaves the icon as it is.
                   If Not notifyIconAnimation.Enabled Then Exit Sub
                   If _curNotifyIconAnimationState = 0 Then
                       Me.notify.Icon = My.Resources.main
                       _curNotifyIconAnimationState = 1
                   Else
                       Me.notify.Icon = My.Resources.connecting
                       _curNotifyIconAnimationState = 0
                   End If
               End Sub)
    End Sub

    ''' <summary>
    ''' Not awaited. The method runs synchronously up to its first await, so the old hub's disposal
    ''' and the settings check finish before this handler returns.
    ''' </summary>
    Private Sub trayContext_OnNewSettings() Handles trayContext.OnNewSettings
        InitializeRemoteApp().ConfigureAwait(False)
    End Sub

    ''' <summary>
    ''' Starts the same rebuild as new settings: a fresh hub and a new connection attempt.
    ''' </summary>
    Private Sub trayContext_OnReconnectRequested() Handles trayContext.OnReconnectRequested
        InitializeRemoteApp().ConfigureAwait(False)
    End Sub

    ''' <summary>
    ''' Zero ids are passed for the table and the object.
    ''' </summary>
    Private Sub trayContext_OnOpenNewShortCutUploadForm() Handles trayContext.OnOpenNewShortCutUploadForm
        OpenShortCutUploadForm(0, 0)
    End Sub

    ''' <summary>
    ''' The state is stored before the refresh is queued, so the refresh sees it. The reserved
    ''' command is copied and cleared before forwarding, so a later reconnect does not send it
    ''' again.
    ''' </summary>
    Private Sub wp_OnConnectionStatusChange(conState As SignalRConnectionState, message As String) Handles wp.OnConnectionStatusChange
        _currentRemoteAppConnectionState = conState
        Invoke(AddressOf UpdateIconNotify)

        If conState <> SignalRConnectionState.Connected OrElse
           String.IsNullOrEmpty(_reservedProtocolHandlerCommand) Then
            Exit Sub
        End If

        'Forward protocol handler send command after connection established
        Dim cmd As String = _reservedProtocolHandlerCommand
        _reservedProtocolHandlerCommand = Nothing
        Task.Run(
            Async Function()
                Await wp.ForwardeasyjobCommand(cmd)
            End Function)
    End Sub

    Private Sub wp_OnShortCutUploadItemChanged() Handles wp.OnShortCutUploadItemChanged
        Invoke(AddressOf UpdateIconNotify)
    End Sub

    ''' <summary>
    ''' A weblink takes precedence and opens a modal dialog on the UI thread. Otherwise a mail item
    ''' id opens a draft directly on this event's thread. With both empty, nothing happens.
    ''' </summary>
    Private Sub wp_OnOpenOutlookMailItem(email As String, mailItemID As String, secondMailItemID As String, weblink As String, expectedAttachmentsCount As Integer) Handles wp.OnOpenOutlookMailItem
        If Not String.IsNullOrEmpty(weblink) Then
            Invoke(Sub()
                       Using outlookDialog = New frmOutlookCompose(weblink)
                           outlookDialog.ShowDialog()
                       End Using
                   End Sub)
        ElseIf Not String.IsNullOrEmpty(mailItemID) Then

            OutlookApplication.OpenItemDraft(mailItemID, secondMailItemID, expectedAttachmentsCount)
        End If
    End Sub

    Private Sub wp_OnOpenMailTo(mailtoargs As String) Handles wp.OnOpenMailTo
        If String.IsNullOrEmpty(mailtoargs) Then
            Exit Sub
        End If
        Invoke(
            Sub()
                ' Snapshot of the windows already open. BringNewOpenedWindowToFront receives it so
                ' the window the mailto link creates can be told apart from them.
                Dim openWindows As IEnumerable(Of Tuple(Of IntPtr, String, String)) = OutlookWindowsApi.GetAllOutlookWindows(Nothing)

                Functions.OpenUrl("mailto:" & mailtoargs)

                Task.Run(Async Function()
                             Return Await OutlookWindowsApi.BringNewOpenedWindowToFront(mailtoargs, openWindows)
                         End Function).ConfigureAwait(False)
            End Sub)
    End Sub

    ''' <summary>
    ''' Both URL forms join the addresses with commas, so two entries become "users=first,second".
    ''' </summary>
    Private Sub wp_OnOpenTeamsChat(emails As String()) Handles wp.OnOpenTeamsChat
        Dim teamsUrl As String
        If _teamsClientInstalled Then
            teamsUrl = String.Format("MSTeams:/l/chat/0/0?users={0}", String.Join(",", emails))
        Else
            teamsUrl = String.Format("https://teams.microsoft.com/l/chat/0/0?users={0}", String.Join(",", emails))
        End If

        Functions.OpenUrl(teamsUrl)
        TeamsWindowsApi.DoDetectMainTeamsWindow()
        TeamsWindowsApi.BringTeamsToFront(emails)
    End Sub

    ''' <summary>
    ''' A positive idshortcut wins: the file is downloaded, waited for on this thread, and opened if
    ''' the download returned a file. Otherwise filepath is tried. If that fails, a warning is
    ''' logged and a positive idscbackcompatibility is downloaded and opened the same way.
    ''' </summary>
    Private Sub wp_OnOpenShortCut(idshortcut As Integer, filepath As String, idscbackcompatibility As Integer) Handles wp.OnOpenShortCut
        If idshortcut > 0 Then
            Dim filedwnld As Task(Of FileInfo) = wp.DownloadShortCut(idshortcut, Nothing)
            filedwnld.Wait()
            If filedwnld.Result IsNot Nothing Then
                Functions.ExecutePathWithFailureMessage(filedwnld.Result.FullName, Nothing)
            End If
        ElseIf Not String.IsNullOrEmpty(filepath) Then
            If Functions.ExecutePathWithFailureMessage(filepath, Nothing) = False Then
                Logging.WriteEventLog(String.Format("File open command received. File path '{0}' could not be found.", filepath), EventLogEntryType.Warning)
                If idscbackcompatibility > 0 Then
                    Logging.WriteEventLog(String.Format("Try open file via webapi... (ShortCut: {0}).", idscbackcompatibility), EventLogEntryType.Information)

                    Dim filedwnld As Task(Of FileInfo) = wp.DownloadShortCut(idscbackcompatibility, Nothing)
                    filedwnld.Wait()
                    If filedwnld.Result IsNot Nothing Then
                        Functions.ExecutePathWithFailureMessage(filedwnld.Result.FullName, Nothing)
                    End If

                End If
            End If
        End If
    End Sub

    Private Sub wp_OnOpenShortCutFolder(dirpath As String) Handles wp.OnOpenShortCutFolder
        Functions.ExecutePathWithFailureMessage(dirpath, Nothing)
    End Sub

    Private Sub wp_OnOpenShortCutNewDialog(idtable As Integer, idobject As Integer, setdefault As Boolean, filefilter As String) Handles wp.OnOpenShortCutNewDialog
        OpenShortCutUploadForm(idtable, idobject, setdefault, filefilter)
    End Sub

    Private Sub wp_OnOpenUrl(pageurl As String) Handles wp.OnOpenUrl
        Functions.OpenUrl(pageurl)
    End Sub

    ''' <summary>
    ''' Scheme, host, port and query come from listUrl. UriBuilder's Path setter replaces listUrl's
    ''' whole path with folderUrl.
    ''' </summary>
    Private Sub wp_OnOpenSharepointWithCommand(siteUrl As String, listUrl As String, folderUrl As String, command As String) Handles wp.OnOpenSharepointWithCommand
        'siteurl wird ignoriert --> listurl starts with refers to siteurl (kommt so von der webapi)

        Invoke(Sub()
                   Dim b As UriBuilder = New UriBuilder(listUrl)
                   b.Path = folderUrl

                   Dim sp As New frmSharepointView(b.ToString, command)
                   sp.Show()

                   WindowsApi.BringFormWindowToFront(sp, Nothing)
               End Sub)

    End Sub

    ''' <summary>
    ''' doWait True keeps the raising thread blocked until the modal login form closes, unless
    ''' Invoke parks the action before the first idle.
    ''' </summary>
    Private Sub wp_OnSamlLoginRequired(sender As Object, args As SamlLoginRequiredEventArgs) Handles wp.OnSamlLoginRequired
        Invoke(Sub()
                   Using form As frmSAMLLogin = New frmSAMLLogin(args)
                       form.ShowDialog()
                   End Using
               End Sub, True)
    End Sub

    ''' <summary>
    ''' Exceptions are caught inside the action, because with doWait False Invoke would not see
    ''' them.
    ''' </summary>
    Private Sub wp_OnOpenOneDriveItem(args As OpenLocalOneDriveItemRequest) Handles wp.OnOpenOneDriveItem
        Invoke(Sub()
                   Try
                       SharePoint.OneDriveHandler.HandleOpenItemRequest(args)

                   Catch ex As Exception
                       Logging.WriteEventLog(ex, "Exception")

                   End Try
               End Sub, False)
    End Sub

    ''' <summary>
    ''' With no hub there is nothing to upload to. OK queues the form's data on the hub. Retry reads
    ''' SharepointUrl before Using disposes the form, then shows that page as a topmost modal
    ''' window. Any other result does nothing.
    ''' </summary>
    Private Sub OpenShortCutUploadForm(idtable As Integer, idobject As Integer, Optional setdefault As Boolean = False, Optional filefilter As String = Nothing)
        If wp Is Nothing Then
            Exit Sub
        End If
        Invoke(Sub()
                   Dim sharepointUrlRedirectToBrowser As String = Nothing
                   Using frmS As New frmShortCutsUpload(wp, idtable, idobject, setdefault, filefilter) 'Pass webapi hub
                       Select Case frmS.ShowDialog
                           Case DialogResult.OK
                               'Add shortcut upload to queue
                               wp.AddFileToUploadQueue(frmS.Form)
                           Case DialogResult.Retry
                               'Direct open browser window
                               sharepointUrlRedirectToBrowser = frmS.SharepointUrl
                       End Select
                   End Using
                   If Not String.IsNullOrEmpty(sharepointUrlRedirectToBrowser) Then
                       Using newSharepointWindow As New frmSharepointView(sharepointUrlRedirectToBrowser, Nothing)
                           newSharepointWindow.TopMost = True
                           newSharepointWindow.ShowDialog()
                       End Using
                   End If
               End Sub, False)
    End Sub

#Region " EVENTS for Tray Context Window "

    ''' <summary>
    ''' Clearing the field lets OpenTrayContext and wp_OnShortCutUploadFinished see that no panel is
    ''' open.
    ''' </summary>
    Private Sub trayContext_Closed(sender As Object, e As EventArgs) Handles trayContext.Closed
        trayContext.Dispose()
        trayContext = Nothing
    End Sub

#End Region

#Region " EVENTS for Tray Context Menu "

    ''' <summary>
    ''' Collects the version, the app-data folders, the settings path and the URL into one modal
    ''' message.
    ''' </summary>
    Private Sub contextMenuItemAppDebug_Click(sender As Object, e As EventArgs) Handles contextMenuItemAppDebug.Click
        Dim msg As New StringBuilder
        msg.Append("easyjob Remote Session Enhancer - ")
        msg.AppendLine(Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString)
        msg.AppendLine()
        msg.Append("AppData Directory: ")
        msg.AppendLine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        msg.AppendLine()
        msg.Append("LocalAppData Directory: ")
        msg.AppendLine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
        msg.AppendLine()
        msg.Append("Settings path: ")
        msg.AppendLine(ApplicationSettings.SettingsFilePath)
        msg.AppendLine()
        msg.Append("WebApi Url: ")
        msg.AppendLine(ApplicationSettings.Current.WebApi_Url)
        msg.AppendLine()

        MessageBox.Show(msg.ToString, "Debug Message", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

#End Region

End Class
