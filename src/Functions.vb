' Gathers shared helpers used across the program: picking a protocol command out of the
' command-line arguments, reading and toggling the packaged app's startup task, cleaning strings
' for XML and file names, launching files, folders and URLs through the shell, building local and
' login URLs, preparing WebView2 instances and formatting exceptions. Most helpers catch their own
' failures and report them by returning False or Nothing rather than throwing, often after passing
' the exception to Logging.WriteEventLog. User-facing text goes through GetLngText, which picks
' English or German from the current application settings.
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Windows.ApplicationModel

Module Functions

#Region "Protocol Handler"

    ''' <summary>
    ''' Passes back through ejcmd the first non-empty argument that begins with the prefix, whole
    ''' and unchanged, and returns True. When nothing matches, or the array is missing or empty,
    ''' ejcmd is left as it was. StartsWith here is case-sensitive, so an upper-case prefix does not
    ''' match.
    ''' </summary>
    Public Function GeteasyjobCommandFromArguments(args() As String, ByRef ejcmd As String) As Boolean
        If args Is Nothing OrElse args.Length <= 0 Then Return False

        For Each a As String In args
            If Not String.IsNullOrEmpty(a) AndAlso a.StartsWith("easyjob") Then
                ejcmd = a
                Return True
            End If
        Next

        Return False
    End Function

#End Region

#Region "Start Behaviour"

    ''' <summary>
    ''' Reads the packaged startup task's state and blocks until it is known, then maps it to on or
    ''' off. causeForNoChange gets a localized reason only for states the app cannot change:
    ''' disabled by the user or a policy, or enabled by a policy. For the plain Enabled and Disabled
    ''' states it is set to Nothing. An exception thrown before that point leaves causeForNoChange
    ''' as it was.
    ''' </summary>
    Public Function GetStartupTaskStatus(ByRef causeForNoChange As String) As Boolean
        Try
            Dim tStartupTask As Task(Of StartupTask) = StartupTask.GetAsync("easyjobRemoteSessionEnhance").AsTask
            tStartupTask.Wait()
            Dim st As StartupTask = tStartupTask.Result

            causeForNoChange = Nothing
            ' Any state not listed here falls through to the final Return False.
            Select Case st.State
                Case StartupTaskState.Disabled
                    Return False
                Case StartupTaskState.Enabled
                    Return True
                Case StartupTaskState.DisabledByUser, StartupTaskState.DisabledByPolicy
                    causeForNoChange = GetLngText("Durch einen Benutzer oder eine Richtlinie dauerhaft deaktiviert",
                                                  "Permanently deactivated by a user or a policy.")
                    Return False
                Case StartupTaskState.EnabledByPolicy
                    causeForNoChange = GetLngText("Durch eine Richtlinie dauerhaft aktiviert.",
                                                  "Permanently activated by a user or a policy.")
                    Return True
            End Select
        Catch exc As System.Runtime.InteropServices.COMException
            causeForNoChange = GetLngText("Keinen Autostart Eintrag gefunden. Bitte führen Sie die Installation der Applikation erneut durch.",
                                          "No Autostart entry found. Please install the application package again.")
            Return False
        Catch exc As Exception
            Logging.WriteEventLog(exc, "Reading startup task status")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Enabling goes through RequestEnableAsync, which the user or a policy can refuse. Success
    ''' therefore means the returned state is exactly Enabled, and EnabledByPolicy or a refusal
    ''' gives False. Disabling is immediate and reports True. Exceptions are logged and give False.
    ''' </summary>
    Public Function SetStartupTaskBehaviour(activate As Boolean) As Boolean
        Try
            Dim tStartupTask As Task(Of StartupTask) = StartupTask.GetAsync("easyjobRemoteSessionEnhance").AsTask
            tStartupTask.Wait()
            Dim st As StartupTask = tStartupTask.Result

            If activate Then
                Dim tEnableStartupTask As Task(Of StartupTaskState) = st.RequestEnableAsync().AsTask()
                tEnableStartupTask.Wait()
                Return tEnableStartupTask.Result = StartupTaskState.Enabled
            Else
                st.Disable()
                Return True
            End If

        Catch exc As Exception
            Logging.WriteEventLog(exc, "Set startup task behaviour.")
        End Try
        Return False
    End Function

#End Region

    ''' <summary>
    ''' Tests a code point against the XML 1.0 Char production: tab, line feed, carriage return and
    ''' the ranges 0x20–0xD7FF, 0xE000–0xFFFD and 0x10000–0x10FFFF. Single UTF-16 surrogate units
    ''' (0xD800–0xDFFF) and 0xFFFE/0xFFFF fail, so callers testing one Char at a time must treat
    ''' pairs themselves.
    ''' </summary>
    Public Function IsLegalXmlChar(character As Integer) As Boolean
        Return character = &H9 OrElse
            character = &HA OrElse
            character = &HD OrElse
            (character >= &H20 AndAlso character <= &HD7FF) OrElse
            (character >= &HE000 AndAlso character <= &HFFFD) OrElse
            (character >= &H10000 AndAlso character <= &H10FFFF)
    End Function
    ''' <summary>
    ''' Invalid characters are dropped when ReplaceInvalidWithChar is empty, otherwise replaced by
    ''' that whole string. Both halves of a surrogate pair stand for one character from U+10000 on
    ''' and are kept.
    ''' </summary>
    Public Function SanitizeXmlString(xml As String, Optional ReplaceInvalidWithChar As String = "") As String
        Dim buffer As New StringBuilder(xml.Length)
        For i = 0 To xml.Length - 1
            Dim c As Char = xml(i)
            ' A high surrogate is kept when the next unit pairs with it, and a low surrogate when
            ' the previous unit does. A lone surrogate fails both tests and the XML check, so it
            ' is dropped or replaced. Example: "a" + U+D83D + U+DE00 keeps all three units, while
            ' "a" + U+D83D keeps only "a", and U+0001 is removed.
            If IsLegalXmlChar(AscW(c)) OrElse Char.IsSurrogatePair(xml, i) OrElse (i > 0 AndAlso Char.IsSurrogatePair(xml, i - 1)) Then
                buffer.Append(c)
            Else
                If Not String.IsNullOrEmpty(ReplaceInvalidWithChar) Then
                    buffer.Append(ReplaceInvalidWithChar)
                End If
            End If
        Next
        Return buffer.ToString()
    End Function

    ''' <summary>
    ''' Returns False without trying when the path is not an existing file, so folders and URLs are
    ''' refused here. Otherwise the shell opens the file with its associated program. Any launch
    ''' exception becomes False without being logged.
    ''' </summary>
    Public Function ExecuteFile(strFileName As String, Optional strParams As String = "") As Boolean
        If Not File.Exists(strFileName) Then Return False

        Try
            Process.Start(New ProcessStartInfo(strFileName, strParams) With {.UseShellExecute = True})
        Catch
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Unlike ExecuteFile it also accepts an existing folder, which the shell opens in a window.
    ''' After launching, it passes the folder name, or the file name with and without extension, to
    ''' WindowsApi.BringNewOpenedAttachmentWindowToFront. A missing path returns False silently. A
    ''' failure at launch, or in that window call, is logged and shown in a localized message box
    ''' before returning False.
    ''' </summary>
    Public Function ExecutePathWithFailureMessage(path As String, strParams As String) As Boolean
        Dim isdir As Boolean = False
        If Not File.Exists(path) Then
            If Directory.Exists(path) Then
                isdir = True
            Else
                Return False
            End If
        End If

        Try
            Process.Start(New ProcessStartInfo(path, strParams) With {.UseShellExecute = True})

            If isdir Then
                Dim di As New DirectoryInfo(path)
                WindowsApi.BringNewOpenedAttachmentWindowToFront(Nothing, di.Name, Nothing, di.Name)
            Else
                Dim fi As String = System.IO.Path.GetFileName(path)
                Dim fi_woext As String = System.IO.Path.GetFileNameWithoutExtension(path)
                WindowsApi.BringNewOpenedAttachmentWindowToFront(Nothing, fi, fi_woext, Nothing)
            End If

        Catch ex As Exception
            Logging.WriteEventLog(ex)
            If isdir Then
                Dim caption As String = GetLngText("Ordner anzeigen", "Open folder")
                MessageBox.Show(GetLngText("Der Ordner konnte nicht angezeigt werden.", "The folder could not be opened."),
                                caption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                Dim caption As String = GetLngText("Datei anzeigen", "Open file")
                MessageBox.Show(GetLngText("Die Datei konnte nicht ausgeführt werden.", "The file could not be executed."),
                                caption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            Return False
        End Try

        Return True
    End Function

    Public Function GetRemoteAppIndexPath(Optional routerPath As String = Nothing) As String
        Dim location As String = Assembly.GetExecutingAssembly().Location
        Dim uriBuilder As New UriBuilder(location)
        Dim assemblyPath As String = Uri.UnescapeDataString(uriBuilder.Path)
        Dim ui As String = "file://" + Path.Combine(Path.GetDirectoryName(assemblyPath), "Web", "index.html")
        If Not String.IsNullOrEmpty(routerPath) Then ui += "#/" + routerPath
        Return ui
    End Function

    ''' <summary>
    ''' Appends the SAML login path with the fixed client identifier as query parameter to the given
    ''' base URL exactly as passed. A null or empty base gives Nothing instead of a relative path.
    ''' </summary>
    Public Function GetSAMLLoginUrl(webapiurl As String) As String
        If String.IsNullOrEmpty(webapiurl) Then Return Nothing
        Return String.Format("{0}/api.json/saml/login?ejwebapiclient={1}",
                             webapiurl,
                             "RemoteApp")
    End Function

    ''' <summary>
    ''' Hands the target to the shell's default handler, so web URLs and registered protocols both
    ''' work. Launch errors become False without logging.
    ''' </summary>
    Public Function OpenUrl(url As String) As Boolean
        Try
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds a call such as fn('a','b') by wrapping each argument in single quotes. Backslashes
    ''' are escaped first and single quotes second, so C:\x's becomes 'C:\\x\'s'; doing quotes first
    ''' would double the backslash just added for the quote. No arguments give fn().
    ''' </summary>
    Public Function ExecuteJavascriptFunction(webview As CoreWebView2, [function] As String, ParamArray args() As String) As String
        If webview Is Nothing Then Return Nothing

        Dim sParams As New StringBuilder
        For Each a As String In args
            If sParams.Length > 0 Then sParams.Append(",")
            sParams.Append("'")
            sParams.Append(a.Replace("\", "\\").Replace("'", "\'"))
            sParams.Append("'")
        Next


        ' The script task is not awaited, so the method returns Nothing before the script runs,
        ' and the script's result or error is not observed here.
        webview.ExecuteScriptAsync([function] & "(" & sParams.ToString & ")").ConfigureAwait(False)

        Return Nothing
    End Function

    ''' <summary>
    ''' Turns off autofill, password saving, zoom controls, developer tools, browser accelerator
    ''' keys and the default context menus on the given core. A null core is ignored.
    ''' </summary>
    Public Sub InitRentelinWebView2(webview2 As CoreWebView2)
        If webview2 Is Nothing Then Return
        webview2.Settings.IsGeneralAutofillEnabled = False
        webview2.Settings.IsPasswordAutosaveEnabled = False
        webview2.Settings.IsZoomControlEnabled = False
        webview2.Settings.AreDevToolsEnabled = False
        webview2.Settings.AreBrowserAcceleratorKeysEnabled = False
        webview2.Settings.AreDefaultContextMenusEnabled = False
    End Sub

    ''' <summary>
    ''' Tests only whether a class key of that name exists under HKEY_CLASSES_ROOT, where URL
    ''' protocol handlers are registered. The opened key is disposed straight away, and any registry
    ''' error counts as not installed.
    ''' </summary>
    Public Function IsTeamsClientInstalled() As Boolean
        Try
            Dim teamsurlkey As RegistryKey
            Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.ClassesRoot, RegistryView.Default)
                teamsurlkey = baseKey.OpenSubKey("msteams", False)
            End Using
            teamsurlkey?.Dispose()
            Return teamsurlkey IsNot Nothing
        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' A Language value of 1 selects the English text; any other value gives German.
    ''' </summary>
    Public Function GetLngText(de As String, en As String) As String
        If ApplicationSettings.Current.Language = 1 Then
            Return en
        Else
            Return de
        End If
    End Function

#Region "Strings Management"
    ''' <summary>
    ''' Removes each of the characters " * : &lt; &gt; ? / \ | ' # wherever it occurs, so
    ''' "a:b#c.txt" becomes "abc.txt". Null becomes an empty string, and an empty string is returned
    ''' as is.
    ''' </summary>
    Public Function GetStringWithoutOneDriveSpecialChars(str2Convert As String) As String
        If str2Convert Is Nothing Then Return ""
        If str2Convert.Length = 0 Then Return str2Convert

        '/Special names and characters/ 
        '       *Leading or trailing spaces.
        '       *Names that begin with a tilde ~.
        '       * "_vti_" anywhere in the name.
        '       *Names that end with a period ..
        '       *Names that have consecutive periods.
        '       *Names that contain these characters: " * : < > ? / \ | and also the period "." in combination with "patch" as for example in "Languagepatch.txt".
        'https://support.microsoft.com/en-us/office/invalid-file-names-and-file-types-in-onedrive-onedrive-for-business-and-sharepoint-64883a5d-228e-48f5-b3d2-eb39e07630fa#invalidcharacters=windows


        For Each c As Char In """*:<>?/\|'#".ToCharArray
            str2Convert = str2Convert.Replace(c, "")
        Next
        Return str2Convert
    End Function
#End Region

    ''' <summary>
    ''' Formats the additional message, then Type, Message and optionally StackTrace lines, followed
    ''' by one InnerMessage line per inner exception down the chain. With the default empty
    ''' additional message the text starts with a line break. An empty message falls back to the
    ''' short type name. A COMException also gets its HRESULT as eight hex digits, e.g. "
    ''' (0x80004005)". Null input returns Nothing.
    ''' </summary>
    Public Function GetExceptionContent(ex As Exception, Optional additionalmessage As String = "", Optional inclDetails As Boolean = True) As String
        If (ex Is Nothing) Then Return Nothing
        Dim exMessage As String = ex.Message
        Dim fullName As String = ex.GetType().FullName
        If String.IsNullOrEmpty(exMessage) Then exMessage = ex.GetType().Name
        If TypeOf ex Is System.Runtime.InteropServices.COMException Then exMessage &= " (0x" & CType(ex, System.Runtime.InteropServices.COMException).ErrorCode.ToString("X8") & ")"
        Dim resultMessage As String = String.Format(
            "{1}{0}Type: {2}{0}" & "Message: {3}{0}" & "{4}",
            vbNewLine,
              additionalmessage,
            fullName,
            exMessage,
        If(inclDetails, "StackTrace:" & ex.StackTrace, ""))
        Dim iex As Exception = ex.InnerException
        While iex IsNot Nothing
            resultMessage &= vbNewLine & "InnerMessage: " & iex.Message
            iex = iex.InnerException
        End While
        Return resultMessage
    End Function

    ''' <summary>
    ''' Creates the environment with the installed WebView2 runtime and a user-data folder under the
    ''' roaming application data folder, so cookies and storage persist between runs.
    ''' </summary>
    Public Async Function GetWebView2Environment(Optional additionalFoldername As String = Nothing) As Task(Of CoreWebView2Environment)
        Dim foldername As String = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "rentelin software\easyjob Remote Session Enhancer", "WebView2")
        ' A given folder name keeps a browser profile of its own below that folder.
        If Not String.IsNullOrEmpty(additionalFoldername) Then foldername = IO.Path.Combine(foldername, additionalFoldername)
        Return Await CoreWebView2Environment.CreateAsync(Nothing, foldername)
    End Function

End Module
