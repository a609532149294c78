''' <summary>
''' Finds Outlook's top-level windows through a process-name lookup in WindowsApi and brings a newly
''' opened one to the foreground. Each window is a tuple of a handle and two strings, and the third
''' string is searched for keywords. Callers first take a snapshot with GetAllOutlookWindows. They
''' then pass it to BringNewOpenedWindowToFront, which polls with widening criteria until a window
''' is found or the attempts run out. On success it shows a balloon tip whose click raises the
''' window again, and on failure it writes an event log entry.
''' </summary>
Public Class OutlookWindowsApi
    ''' <summary>
    ''' Except compares tuples by value. A window therefore counts as new if its handle or either
    ''' string differs from every snapshot entry, for example when its Item3 has changed.
    ''' </summary>
    Shared Function GetAllOutlookWindows(Optional ByVal exceptWindows As IEnumerable(Of Tuple(Of IntPtr, String, String)) = Nothing) As IEnumerable(Of Tuple(Of IntPtr, String, String))
        Dim allWindows = WindowsApi.GetAllWindowsByProcessName("outlook")

        If exceptWindows IsNot Nothing Then
            Return allWindows.Except(exceptWindows)
        End If

        Return allWindows
    End Function

    Shared Async Function BringNewOpenedWindowToFront(ByVal mailtoargs As String, ByVal exceptWindows As IEnumerable(Of Tuple(Of IntPtr, String, String))) As Task(Of Boolean)
        If Not String.IsNullOrEmpty(mailtoargs) Then
            Dim index = mailtoargs.IndexOf("?")
            If index > -1 Then
                mailtoargs = mailtoargs.Substring(0, index)
            End If

            mailtoargs = String.Format("'{0}' ", mailtoargs)
        Else
            mailtoargs = ""
        End If

        ' There are 40 passes with a 100 ms delay after each miss, about four seconds in total.
        For i = 0 To 39
            Dim allOutlook As IEnumerable(Of Tuple(Of IntPtr, String, String))

            ' Passes 0 to 14 accept only windows that are absent from the snapshot.
            If i < 15 Then
                allOutlook = GetAllOutlookWindows(exceptWindows)
            Else
                allOutlook = GetAllOutlookWindows()

                ' Passes 15 to 34 accept any Outlook window whose Item3 contains "nachricht" or
                ' "message", ignoring case. Passes 35 to 39 accept any Outlook window at all.
                If i < 35 Then
                    allOutlook = allOutlook.Where(Function(t) t.Item3.ToLower().Contains("nachricht") OrElse t.Item3.ToLower().Contains("message"))
                End If
            End If

            Dim newOutlookWindow = allOutlook.FirstOrDefault()
            ' A zero handle is treated the same as no window found.
            If newOutlookWindow Is Nothing OrElse newOutlookWindow.Item1 = IntPtr.Zero Then
                Await Task.Delay(100)
            Else
                WindowsApi.ShowWindow(newOutlookWindow.Item1, 9)
                WindowsApi.SetForegroundWindow(newOutlookWindow.Item1)

                ' The tip stays for four seconds. Clicking it reuses the captured handle to show
                ' and focus the window again.
                MainApplicationContext.Current.OpenBalloonTip(TimeSpan.FromSeconds(4).TotalMilliseconds, Functions.GetLngText("easyjob RSE - Outlook", "easyjob RSE - Outlook"), String.Format(Functions.GetLngText("Outlook {0}wurde geöffnet.", "Outlook {0}opened."), mailtoargs), ToolTipIcon.Info, Sub()
                                                                                                                                                                                                                                                                             WindowsApi.ShowWindow(newOutlookWindow.Item1, 9)
                                                                                                                                                                                                                                                                             WindowsApi.SetForegroundWindow(newOutlookWindow.Item1)
                                                                                                                                                                                                                                                                         End Sub)

                Return True
            End If
        Next

        ' This runs only after all 40 passes have failed. The entry is logged as information and
        ' the function returns False.
        Logging.WriteEventLog(String.Format("Could not find outlook {0} window.", mailtoargs), EventLogEntryType.Information)
        Return False
    End Function
End Class
