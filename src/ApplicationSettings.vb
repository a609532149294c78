' Holds per-user settings that are stored as XML under the roaming application data folder, and
' shares one lazily loaded instance. Current reads and deserializes the file on first access,
' decrypts the stored password and refresh token into properties the XML ignores, replaces the
' result with defaults when there is no file or no URL, and picks a default language. Save
' encrypts those values back into the serialized properties before writing the file.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class ApplicationSettings
    Inherits SerializableObject2

    Public Const EJSETTINGSPATH As String = "rentelin software\easyjob Remote Session Enhancer"
    Public Const WEBVIEW2USERFOLDERNAME As String = "WebView2"
    Public Const FILE_SETTINGS As String = "Settings.xml"
    Public Const EASYJOB_X As String = "easyjob 6"
    Public Const REMOTEAPP_NAME As String = "easyjob Remote Session Enhancer"

    ''' <summary>
    ''' Cached instance for all callers; it is filled on the first Current access and not reloaded
    ''' after that.
    ''' </summary>
    Private Shared _current As ApplicationSettings

    Public Property WebApi_Url As String

    Public Property WebApi_IgnSSLCertErr As Boolean

    Public Property WebApi_UseSAML As Boolean

    Public Property WebApi_User As String

    Public Property WebApi_EncPassword As String

    ''' <summary>
    ''' Plain password kept in memory only; Save writes it to the file through WebApi_EncPassword.
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    Public Property WebApi_Password As String

    Public Property WebApi_EncRefreshToken As String

    <Xml.Serialization.XmlIgnore>
    Public Property WebApi_RefreshToken As String
    Public Property Language As Integer?

    <Xml.Serialization.XmlIgnore>
    Public ReadOnly Property WebApi_Password_Length As Integer
        Get
            ' Gives 0 for both a null and an empty password.
            If String.IsNullOrEmpty(WebApi_Password) Then Return 0
            Return WebApi_Password.Length
        End Get
    End Property


    Public Shared ReadOnly Property Current As ApplicationSettings
        Get
            If _current Is Nothing Then
                Dim objSettingsFile As New FileInfo(SettingsFilePath)
                If objSettingsFile.Exists Then
                    _current = ApplicationSettings.GetDeserializedObject(Of ApplicationSettings)(File.ReadAllText(objSettingsFile.FullName))
                    ' When no encrypted password was stored, the plain password stays null instead
                    ' of being decrypted.
                    If _current.WebApi_EncPassword IsNot Nothing Then
                        _current.WebApi_Password = CryptoHelper.DecryptString(_current.WebApi_EncPassword)
                    Else
                        _current.WebApi_Password = Nothing
                    End If
                    _current.WebApi_RefreshToken = CryptoHelper.DecryptString(_current.WebApi_EncRefreshToken)
                End If
                ' Loaded settings with no URL are dropped entirely, including credentials, and
                ' replaced by a fresh instance.
                If _current Is Nothing OrElse String.IsNullOrEmpty(_current.WebApi_Url) Then
                    _current = New ApplicationSettings
                End If
                ' Only runs when Language is unset, so a saved value is kept. A culture such as
                ' "en-US" gives 1 and "de-DE" gives 0.
                If Not _current.Language.HasValue Then
                    If System.Threading.Thread.CurrentThread.CurrentCulture.TwoLetterISOLanguageName.ToLower = "en" Then
                        _current.Language = 1 ' English
                    Else
                        _current.Language = 0
                    End If
                End If
            End If
            Return _current
        End Get
    End Property

    Friend Shared ReadOnly Property SettingsFilePath As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), EJSETTINGSPATH, FILE_SETTINGS)
        End Get
    End Property

    Public Sub Save()
        ' Encrypting first matters because the plain properties are XmlIgnore'd and would
        ' otherwise be lost on reload.
        WebApi_EncPassword = CryptoHelper.EncryptString(WebApi_Password)
        WebApi_EncRefreshToken = CryptoHelper.EncryptString(WebApi_RefreshToken)
        ' Creates the settings folder on the first save; CreateDirectory does nothing when the
        ' folder already exists.
        Directory.CreateDirectory(Path.GetDirectoryName(SettingsFilePath))
        File.WriteAllText(SettingsFilePath, Me.Serialize, Encoding.UTF8)
    End Sub

    Public Sub New()

    End Sub
End Class
