Imports System.Runtime.InteropServices

''' <summary>
''' Finds the windows of other programs and brings them, or the program's own forms, to the front.
''' The window list comes from the processes, so it works where there is no user32 as well; user32
''' is called only with a real (non-zero) window handle.
''' </summary>
Public NotInheritable Class WindowsApi

    <DllImport("user32.dll", EntryPoint:="ShowWindow")>
    Private Shared Function NativeShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="SetForegroundWindow")>
    Private Shared Function NativeSetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' One tuple per main window of the processes with that name: (window handle, process name,
    ''' window title).
    ''' </summary>
    Public Shared Function GetAllWindowsByProcessName(processName As String) As IEnumerable(Of Tuple(Of IntPtr, String, String))
        Return GetWindows(Process.GetProcessesByName(processName))
    End Function

    Private Shared Function GetWindows(processes As IEnumerable(Of Process)) As List(Of Tuple(Of IntPtr, String, String))
        Dim windows As New List(Of Tuple(Of IntPtr, String, String))
        For Each p In processes
            Try
                windows.Add(Tuple.Create(p.MainWindowHandle, p.ProcessName, If(p.MainWindowTitle, "")))
            Catch ex As Exception
                ' The process ended while it was read.
            End Try
        Next
        Return windows
    End Function

    Public Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
        If hWnd = IntPtr.Zero Then Return False
        Try
            Return NativeShowWindow(hWnd, nCmdShow)
        Catch ex As DllNotFoundException
            Return False
        End Try
    End Function

    Public Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
        If hWnd = IntPtr.Zero Then Return False
        Try
            Return NativeSetForegroundWindow(hWnd)
        Catch ex As DllNotFoundException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restores and activates one of the program's own forms; focusControl, when given, gets the
    ''' focus.
    ''' </summary>
    Public Shared Sub BringFormWindowToFront(frm As Form, Optional focusControl As Control = Nothing)
        If frm Is Nothing OrElse frm.IsDisposed Then Return
        If frm.WindowState = FormWindowState.Minimized Then frm.WindowState = FormWindowState.Normal
        frm.BringToFront()
        frm.Activate()
        focusControl?.Focus()
    End Sub

    ''' <summary>
    ''' Looks for a window, not among exceptWindows, whose title names the opened file or folder, for
    ''' two seconds in the background, and brings it to the front.
    ''' </summary>
    Public Shared Sub BringNewOpenedAttachmentWindowToFront(exceptWindows As IEnumerable(Of Tuple(Of IntPtr, String, String)), fileName As String, fileNameWithoutExtension As String, folderName As String)
        Dim names = {fileName, fileNameWithoutExtension, folderName}.Where(Function(n) Not String.IsNullOrEmpty(n)).ToArray()
        If names.Length = 0 Then Return

        Task.Run(Async Function()
                     For i = 0 To 19
                         Dim found = GetWindows(Process.GetProcesses()).FirstOrDefault(
                             Function(w) w.Item1 <> IntPtr.Zero AndAlso
                                 (exceptWindows Is Nothing OrElse Not exceptWindows.Contains(w)) AndAlso
                                 names.Any(Function(n) w.Item3.IndexOf(n, StringComparison.OrdinalIgnoreCase) >= 0))
                         If found IsNot Nothing Then
                             ShowWindow(found.Item1, 9)
                             SetForegroundWindow(found.Item1)
                             Return
                         End If
                         Await Task.Delay(100)
                     Next
                 End Function)
    End Sub

End Class
