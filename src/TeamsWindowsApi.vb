Imports System.Collections.Generic

''' <summary>
''' https://www.codeproject.com/Tips/526460/Using-Windows-API-calls-in-Csharp
''' </summary>
Public NotInheritable Class TeamsWindowsApi

    'Current Teams Window handle
    Private Shared CurrentTeamsMainWindowHandle As IntPtr


    ''' <summary>
    ''' Detects the main teams window if possible.
    ''' If more than one window is found it is not possible to detect the main window
    ''' </summary>
    Public Shared Sub DoDetectMainTeamsWindow()

        'At first we try to detect if there is a main teams window
        'with all available teams processes
        Dim allTeamsWindows = GetAllTeamsWindows()

        ' With zero or several matches the main window is ambiguous, so the stored handle is
        ' left unchanged.
        If (allTeamsWindows IsNot Nothing AndAlso allTeamsWindows.Count = 1) Then
            'Current teams window
            CurrentTeamsMainWindowHandle = allTeamsWindows.FirstOrDefault().Item1
        End If

    End Sub

    ''' <summary>
    ''' Brings the main Teams window that DoDetectMainTeamsWindow found to the front, for the chat
    ''' with the given users; nothing when it found none.
    ''' </summary>
    Public Shared Sub BringTeamsToFront(emails As String())
        If CurrentTeamsMainWindowHandle = IntPtr.Zero Then Exit Sub

        WindowsApi.ShowWindow(CurrentTeamsMainWindowHandle, 9)
        WindowsApi.SetForegroundWindow(CurrentTeamsMainWindowHandle)
        Logging.WriteEventLog(String.Format("Teams chat with '{0}' brought to front.", String.Join(",", emails)), EventLogEntryType.Information)
    End Sub

    ''' <summary>
    ''' Search all windows for the Teams process
    ''' </summary>
    Public Shared Function GetAllTeamsWindows() As IEnumerable(Of Tuple(Of IntPtr, String, String))

        Dim allWindows = WindowsApi.GetAllWindowsByProcessName("Teams")

        ' The second process name is only searched when the first one yields no windows.
        If (allWindows Is Nothing OrElse allWindows.Count <= 0) Then
            allWindows = WindowsApi.GetAllWindowsByProcessName("ms-teams")
        End If

        ' Only entries whose third item contains this text are kept. The filter is lazy and
        ' runs each time the result is enumerated.
        Return allWindows.Where(Function(x) x.Item3.Contains("| Microsoft Teams"))

    End Function

End Class
