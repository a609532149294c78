''' <summary>
''' Writes diagnostic messages both to the Windows event log, under a per-program source in its own
''' log, and to a UTF-8 text file in the temp folder named after that source. Init must run first,
''' because it sets the shared source name and file path that later calls use and records whether
''' the file already exists. WriteEventLog also traces each message, caps it at 30000 characters,
''' and falls back to a generic source when the log or source is missing. Every logging failure is
''' swallowed. ExistLogFile, OpenLogFile and EmptyLogFile let the program show or clear the file.
''' </summary>
Public Class Logging

    Private Shared _exename As String
    Private Shared _logFile As String
    Private Shared _logFileExisting As Boolean

    Public Shared Sub Init()
        Logging.Init(System.Reflection.Assembly.GetEntryAssembly())
    End Sub

    ''' <summary>
    ''' The source name is "easyjob 6 " plus the file name with the "rentelin.easyjob." prefix
    ''' removed, e.g. "easyjob 6 RemoteApp".
    ''' </summary>
    Public Shared Sub Init(oAssembly As System.Reflection.Assembly)
        Logging.Init("easyjob 6 " & System.IO.Path.GetFileNameWithoutExtension(oAssembly.Location).Replace("rentelin.easyjob.", ""))
    End Sub

    Public Shared Sub Init(Source As String)
        _exename = Source
        Try
            ' Creating an event source usually needs administrator rights. If this fails,
            ' WriteEventLog later finds the source missing and writes under the generic source
            ' instead.
            If Not System.Diagnostics.EventLog.SourceExists(_exename) Then System.Diagnostics.EventLog.CreateEventSource(_exename, "easyjob 6")
        Catch Ex As Exception
        End Try

        _logFile = IO.Path.Combine(System.IO.Path.GetTempPath(), String.Format("{0}_log.txt", _exename))
        _logFileExisting = IO.File.Exists(_logFile)
    End Sub

    Public Shared Sub WriteEventLog(Message As String, Optional EventType As System.Diagnostics.EventLogEntryType = System.Diagnostics.EventLogEntryType.Information)
        System.Diagnostics.Trace.WriteLine(EventType.ToString().ToUpper & ": " & Message)
        ' The cut comes after tracing, so the trace output keeps the full text while the event log
        ' and file get at most 30000 characters.
        If Message.Length > 30000 Then Message = Message.Substring(0, 30000)

        Try
            If Not System.Diagnostics.EventLog.Exists("easyjob 6") OrElse Not System.Diagnostics.EventLog.SourceExists(_exename) Then
                System.Diagnostics.EventLog.WriteEntry("Unknown easyjob 6 Application", Message, EventType)
            Else
                System.Diagnostics.EventLog.WriteEntry(_exename, Message, EventType)
            End If
        Catch ex As Exception
        End Try

        WriteFileLog(Message, EventType)
    End Sub

    Public Shared Sub WriteEventLog(ex As System.Exception, Optional Message As String = "Exception")
        WriteEventLog(GetExceptionContent(ex, Message), System.Diagnostics.EventLogEntryType.Error)
    End Sub

    Private Shared Sub WriteFileLog(Message As String, Optional EventType As System.Diagnostics.EventLogEntryType = System.Diagnostics.EventLogEntryType.Information)
        Try
            System.IO.File.AppendAllText(_logFile, String.Format("[{0}] [{1}] {2}{3}", EventType.ToString(), DateTime.Now.ToString(), Message, vbNewLine), System.Text.Encoding.UTF8)
            ' The flag is set only after a successful append. ExistLogFile therefore stays False
            ' until something is written, unless the file already existed at Init and was not
            ' emptied since.
            _logFileExisting = True
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Function ExistLogFile() As Boolean
        Return _logFileExisting
    End Function

    Public Shared Sub OpenLogFile()
        If IO.File.Exists(_logFile) Then ExecuteFile(_logFile, "")

    End Sub

    Public Shared Sub EmptyLogFile()
        If IO.File.Exists(_logFile) Then System.IO.File.Delete(_logFile)
        _logFileExisting = False
    End Sub

End Class
