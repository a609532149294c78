Option Strict On


Partial Public Class ejWebApiHttp

    ''' <summary>
    ''' RequestTokenAsync reads SAMLAuthEnabled to choose SAML login over the password grant when no
    ''' code or refresh token exists.
    ''' </summary>
    Public Class GlobalWebSettings
        Public Property GenVersion As Integer
        Public Property WebApiVersion As String
        Public Property WebAppEnabled As Boolean
        Public Property SAMLAuthEnabled As Boolean
    End Class

    Public Class UserWebSettingsAzureSettings
        Public Property ApplicationID As String
        Public Property TenantID As String
    End Class

    ''' <summary>
    ''' After each token request LNG is copied into ApplicationSettings.Language, where 1 selects
    ''' English request headers.
    ''' </summary>
    Public Class UserWebSettings
        Public Property LNG As Integer
        Public Property AzureSettings As UserWebSettingsAzureSettings
    End Class

    Public Class ShortCutMetaType
        Public Property IdShortcutMetaType As Integer
        Public Property Caption As String
    End Class

    Public Class TableViewModel
        Public Property Id As Integer
        Public Property Caption As String
    End Class

    Public Class ShortCutFormData
        Public Property ObjectCaption As String
        Public Property ShortcutMetaTypeSelection As ShortCutMetaType()
        Public Property TableSelection As TableViewModel()
        Public Property AllowShortCutUpload As Boolean
    End Class

    Public Class DMSDetails
        Public Property IdObject As Integer
        Public Property IdTable As Integer
        Public Property ProviderType As Integer
        Public Property Parameter1 As String
        Public Property Parameter2 As String
        Public Property Parameter3 As String
        Public Property WebUrl As String
    End Class

    ''' <summary>
    ''' Parsed from a 400 JSON reply by GetHandleHttpClientError; an error value of "missing_totp"
    ''' sets TOTPTokenRequested, and error_description becomes the readable error.
    ''' </summary>
    Protected Class AccessTokenErrorResponse
        Public Property [error] As String ' I know that the property name is strange but this is the web api naming
        Public Property error_description As String
    End Class

    Protected Class SendCommandModel
        Public Property ClientType As Integer
        Public Property Command As String
    End Class

    Public Class SearchResultItem
        Public Property Id As Integer
        Public Property Caption As String
    End Class

    Public Class RecentProjectSearchResultItem
        Public Property IdProject As Integer
        Public Property Number As String
        Public Property Caption As String
    End Class

    ''' <summary>
    ''' Reply to a shortcut upload; Success False makes UploadShortcutForm put Message on the form
    ''' instead of marking it uploaded.
    ''' </summary>
    Protected Class SaveResponseModel
        Public Property Success As Boolean
        Public Property ID As Integer
        Public Property Message As String
    End Class

    ''' <summary>
    ''' Returned by _ExecuteRequest for 204 replies, which have no body to read.
    ''' </summary>
    Protected Class NoContentResponse
    End Class

    ''' <summary>
    ''' Each value above None is a distinct power of two, so values can be combined bitwise;
    ''' UploadShortcutFormRec passes ShortcutAdd to TriggerNotifyEvent after each successful upload.
    ''' </summary>
    Public Enum e_NotifyEventType As Integer
        None = 0
        All = 1
        JobUpdate = 2
        ProjectUpdate = 4
        ResourceUpdate = 8
        JobPrice = 16
        InvoiceCleared = 32
        TCAUpdate = 64
        PurchaseOrderUpdate = 128
        ServiceUpdate = 256
        PurchaseInvoiceUpdate = 512
        ShortcutAdd = 1024
        InvoiceUpdate = 2048
        AddressUpdate = 4096
    End Enum

    Public Class ConnectToHubResponse
        ''' <summary>
        ''' A new response always starts with IsFatalError False.
        ''' </summary>
        Public Sub New(ByVal success As Boolean)
            Me.Success = success
            Me.IsFatalError = False
        End Sub
        Public Property Success As Boolean
        Public Property IsFatalError As Boolean
    End Class


End Class
