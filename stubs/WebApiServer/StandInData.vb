' Stand-in WebApi server: the data it answers from (data.json beside it, overridable on the command
' line) and what it has received since it started.
Imports System.Collections.Concurrent

Public Class GlobalWebSettings
    Public Property GenVersion As Integer
    Public Property WebApiVersion As String
    Public Property WebAppEnabled As Boolean
    Public Property SAMLAuthEnabled As Boolean
End Class

''' <summary>
''' The sign-in service here has no identity provider: it signs in UserName directly, unless Refused
''' is set or the name matches no user.
''' </summary>
Public Class SamlSettings
    Public Property UserName As String
    Public Property Refused As Boolean
End Class

Public Class UserEntry
    Public Property UserName As String
    Public Property Password As String
    Public Property TwoFactor As Boolean
    Public Property LNG As Integer
    Public Property TenantID As String
End Class

Public Class ShortcutMetaType
    Public Property IdShortcutMetaType As Integer
    Public Property Caption As String
End Class

Public Class TableEntry
    Public Property Id As Integer
    Public Property Caption As String
    Public Property ShortcutMetaTypes As New List(Of ShortcutMetaType)
End Class

Public Class ObjectEntry
    Public Property IdTable As Integer
    Public Property Id As Integer
    Public Property Number As String
    Public Property Caption As String
    Public Property AllowShortCutUpload As Boolean
End Class

Public Class DMSEntry
    Public Property IdTable As Integer
    Public Property IdObject As Integer
    Public Property ProviderType As Integer
    Public Property WebUrl As String
End Class

Public Class StandInData
    Public Property [Global] As New GlobalWebSettings
    Public Property TokenLifetimeSeconds As Integer = 3600
    Public Property TokenSigningKey As String
    Public Property ServerSentEventsOnly As Boolean
    Public Property Saml As New SamlSettings
    Public Property Users As New List(Of UserEntry)
    Public Property Tables As New List(Of TableEntry)
    Public Property Objects As New List(Of ObjectEntry)
    Public Property RecentProjects As New List(Of Integer)
    Public Property DMS As New List(Of DMSEntry)

    Public Function FindUser(userName As String) As UserEntry
        Return Users.FirstOrDefault(Function(u) String.Equals(u.UserName, userName, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function FindObject(idTable As Integer, id As Integer) As ObjectEntry
        Return Objects.FirstOrDefault(Function(o) o.IdTable = idTable AndAlso o.Id = id)
    End Function
End Class

Public Class StoredUpload
    Public Property ID As Integer
    Public Property IdTable As Integer
    Public Property IdObject As Integer
    Public Property SetDefault As Boolean
    Public Property FileName As String
    Public Property Caption As String
    Public Property Description As String
    Public Property Printable As Boolean
    Public Property IdShortcutMetaTypes As Integer()
    Public Property UserName As String
    <Text.Json.Serialization.JsonIgnore>
    Public Property Content As Byte()
End Class

''' <summary>
''' What the server received and issued. Tokens are signed with the data's key, so they stay valid
''' when the server is started again, as a real server's do; revoked and used ones are remembered
''' as long as the process lives.
''' </summary>
Public Class ServerState
    Public ReadOnly RevokedTokens As New ConcurrentDictionary(Of String, Boolean)
    Public ReadOnly AuthorizationCodes As New ConcurrentDictionary(Of String, Tuple(Of String, DateTime))
    Public ReadOnly TotpCodes As New ConcurrentDictionary(Of String, String)
    Public ReadOnly Commands As New ConcurrentQueue(Of String)
    Public ReadOnly KeepAlives As New ConcurrentQueue(Of String)
    Public ReadOnly Uploads As New ConcurrentDictionary(Of Integer, StoredUpload)
    Public NextUploadId As Integer = 100

    Private ReadOnly _key As Byte()

    Public Sub New(signingKey As String)
        _key = Text.Encoding.UTF8.GetBytes(signingKey)
    End Sub

    Public Function IssueToken(kind As String, userName As String, lifetime As TimeSpan) As String
        Dim payload = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(String.Join("|", kind, userName, DateTime.UtcNow.Add(lifetime).Ticks, Guid.NewGuid().ToString("N"))))
        Return payload & "." & Sign(payload)
    End Function

    ''' <summary>
    ''' The user of a token of that kind that is signed here, unexpired and not revoked, or Nothing.
    ''' </summary>
    Public Function UserOfToken(token As String, Optional kind As String = "access") As String
        If String.IsNullOrEmpty(token) OrElse RevokedTokens.ContainsKey(token) Then Return Nothing
        Dim parts = token.Split("."c)
        If parts.Length <> 2 OrElse parts(1) <> Sign(parts(0)) Then Return Nothing
        Dim fields = Text.Encoding.UTF8.GetString(Convert.FromBase64String(parts(0))).Split("|"c)
        If fields(0) <> kind OrElse New DateTime(Long.Parse(fields(2)), DateTimeKind.Utc) < DateTime.UtcNow Then Return Nothing
        Return fields(1)
    End Function

    Private Function Sign(payload As String) As String
        Return Convert.ToHexString(Security.Cryptography.HMACSHA256.HashData(_key, Text.Encoding.UTF8.GetBytes(payload)))
    End Function
End Class
