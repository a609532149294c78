' Plain data holders with only auto-implemented properties and nested enums: tray state with its
' upload items, a GUI error, and the fields of an upload form. No member validates or computes
' anything, so each property keeps exactly what is assigned, and unset arrays and strings stay
' Nothing.
Imports System

Public Class TrayContextState

    Public Property WebApiUrl As String
    Public Property WebApiSSLCertIgnoreErrShow As Boolean
    Public Property WebApiSSLCertIgnoreErrEnabled As Boolean
    Public Property WebApiUsername As String
    ''' <summary>
    ''' Holds only a length as an Integer, not password text.
    ''' </summary>
    Public Property WebApiPasswordlength As Integer
    Public Property ApplicationVersion As String
    Public Property WebApiUseSAML As Boolean
    Public Property AutostartEnabled As Boolean
    Public Property LogExisting As Boolean
    Public Property AutostartDisabledReason As String
    ''' <summary>
    ''' A plain Integer with no check against ConStates; a value outside 0 to 4 is kept as assigned.
    ''' </summary>
    Public Property ConnectionState As Integer
    Public Property ConnectionMessage As String
    ''' <summary>
    ''' Nothing until assigned, so readers must handle a missing array as well as an empty one.
    ''' </summary>
    Public Property UploadedItems As TrayContextStateUploadItem()
    Public Property GuiLng As Integer

    ''' <summary>
    ''' Assigning a member to ConnectionState widens to Integer implicitly, but reading the Integer
    ''' back as ConStates needs a conversion such as CType.
    ''' </summary>
    Public Enum ConStates
        ClientNotConfigured = 0
        Disconnected = 1
        Connecting = 2
        Connected = 3
        Reconnecting = 4
    End Enum
End Class

Public Class TrayContextStateUploadItem
    Public Property IdTable As Integer
    Public Property IdObject As Integer
    Public Property ImageBase64 As String
    Public Property FileName As String
    ''' <summary>
    ''' UploadStates gives 0 for Queued and 1 for Uploaded; other integers are not rejected.
    ''' </summary>
    Public Property UploadState As Integer
    Public Property UploadProgress As Integer
    Public Property UploadMessage As String
    Public Property ObjectTitle As String
    Public Property AllowOpenineasyjob As Boolean
    Public Property AllowOpeninWebApp As Boolean

    Public Enum UploadStates
        Queued = 0
        Uploaded = 1
    End Enum
End Class

''' <summary>
''' Besides the message text, two flags mark whether a TOTP token was requested and whether an SSL
''' certificate error occurred.
''' </summary>
Public Class TrayContextGuiError
    Public Property Message As String
    Public Property TOTPTokenRequested As Boolean
    Public Property SSLCertificateErrorOccured As Boolean
End Class

Public Class ShortCutUploadForm
    Public Property GuiLng As Integer
    Public Property IdTable As Integer
    Public Property IdObject As Integer
    Public Property ObjectTitle As String
    Public Property ImageBase64 As String
    Public Property FileName As String
    Public Property FilePath As String
    Public Property Caption As String
    Public Property Description As String
    Public Property Printable As Boolean
    Public Property ShortCutMetaItems As ejWebApiHttp.ShortCutMetaType()
    Public Property Tables As ejWebApiHttp.TableViewModel()
    Public Property IsDMSSettingsLoaded As Boolean
    ''' <summary>
    ''' Nothing until assigned, like the other array properties of this class.
    ''' </summary>
    Public Property IdShortCutMetas As Integer()
    Public Property AllowObjectUpload As Boolean
    Public Property AllowUpload As Boolean
    Public Property Progress As Integer
    Public Property Uploaded As Boolean
    Public Property SetDefault As Boolean
    Public Property ErrorMessage As String
    Public Property IsNewShortCut As Boolean
    ''' <summary>
    ''' Defaults to DateTime.MinValue when never set.
    ''' </summary>
    Public Property Enqueued As DateTime
    Public Property FormRefreshReason As Integer
    Public Property DeleteFileAfterUpload As Boolean
    Public Property AllowOpenineasyjob As Boolean
    Public Property AllowOpeninWebApp As Boolean

End Class
