' Lets script in a hosted web page trigger actions in the host application: each public method
' here only raises a matching event, and host code attached to that event does the work. Arguments
' pass through unchanged, except the shortcut form, which arrives as a JSON string and is turned
' into a ShortCutUploadForm first. The class keeps no state of its own. RaiseEvent runs the
' attached handlers synchronously before the method returns, and it does nothing if no handler is
' attached.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json

''' <summary>
''' ComVisible(True) exposes the class to COM, and AutoDual builds a dual interface, so late-bound
''' script callers can reach these public methods by name.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual)>
Public Class webHostObject

    Public Event OnRequestTrayContext()
    Public Event OnRequestShortCutForm()
    Public Event OnRequestShortCutFileSelector()
    Public Event OnSaveSettings(webapiurl As String, username As String, password As String, totpcode As String, autostartEnabled As Boolean, sslIgnoreCertErr As Boolean)
    Public Event OnCheckServerConnection(webapiurl As String, ignoreSSLCertificate As Boolean)
    Public Event OnOpenWebApp()
    Public Event OnPassShortcutForm(form As ShortCutUploadForm)
    Public Event OnDoShortCutUpload()
    Public Event OnCloseWindow()
    Public Event OnOpenNewShortCutUploadForm()
    Public Event OnRequestShortCutObjectAutocomplete(input As String)
    Public Event OnOpenLogFile()
    Public Event OnEmptyLogFile()
    Public Event OnRequestReconnect()
    Public Event OnOpenObjectInWebApp(idtable As Integer, idobject As Integer)
    Public Event OnOpenObjectIneasyjob(idtable As Integer, idobject As Integer)
    Public Event OnOpenHelpPage(specialPageKey As String)

    Public Sub RequestTrayContext()
        RaiseEvent OnRequestTrayContext()
    End Sub

    Public Sub RequestShortcutFileSelector()
        RaiseEvent OnRequestShortCutFileSelector()
    End Sub

    Public Sub SaveSettings(webapiurl As String, username As String, password As String, totpcode As String, autostartEnabled As Boolean, sslIgnoreCertErr As Boolean)
        RaiseEvent OnSaveSettings(webapiurl, username, password, totpcode, autostartEnabled, sslIgnoreCertErr)
    End Sub

    Public Sub CheckServerConnection(webapiurl As String, ignoreSSLCertificate As Boolean)
        RaiseEvent OnCheckServerConnection(webapiurl, ignoreSSLCertificate)
    End Sub

    Public Sub OpenWebApp()
        RaiseEvent OnOpenWebApp()
    End Sub
    Public Sub RequestShortcutForm()
        RaiseEvent OnRequestShortCutForm()
    End Sub

    Public Sub RequestShortCutObjectAutocomplete(input As String)
        RaiseEvent OnRequestShortCutObjectAutocomplete(input)
    End Sub

    Public Sub PassShortcutForm(jsonform As String)
        ' Invalid JSON makes Newtonsoft throw here, before the event is raised, so the exception
        ' goes back to the script caller. A literal "null" yields Nothing, which handlers then
        ' receive.
        Dim form As ShortCutUploadForm = JsonConvert.DeserializeObject(Of ShortCutUploadForm)(jsonform)
        RaiseEvent OnPassShortcutForm(form)
    End Sub

    Public Sub DoShortCutUpload()
        RaiseEvent OnDoShortCutUpload()
    End Sub

    Public Sub OpenNewShortCutUploadForm()
        RaiseEvent OnOpenNewShortCutUploadForm()
    End Sub

    Public Sub CloseWindow()
        RaiseEvent OnCloseWindow()
    End Sub
    Public Sub OpenLogFile()
        RaiseEvent OnOpenLogFile()
    End Sub
    Public Sub EmptyLogFile()
        RaiseEvent OnEmptyLogFile()
    End Sub

    Public Sub RequestReconnect()
        RaiseEvent OnRequestReconnect()
    End Sub
    Public Sub OpenObjectInWebApp(idtable As Integer, idobject As Integer)
        RaiseEvent OnOpenObjectInWebApp(idtable, idobject)
    End Sub
    Public Sub OpenObjectIneasyjob(idtable As Integer, idobject As Integer)
        RaiseEvent OnOpenObjectIneasyjob(idtable, idobject)
    End Sub

    ''' <summary>
    ''' Because the parameter is optional, script can call OpenHelp() with no argument, and handlers
    ''' then get Nothing as the key.
    ''' </summary>
    Public Sub OpenHelp(Optional ByVal specialPageKey As String = Nothing)
        RaiseEvent OnOpenHelpPage(specialPageKey)
    End Sub

End Class
