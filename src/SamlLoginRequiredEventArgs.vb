''' <summary>
''' Event data holding a Web API URL, auth code, error text and handled flag.
''' </summary>
Public Class SamlLoginRequiredEventArgs
    Inherits System.EventArgs

    Public Property Handled As Boolean
    Public Property WebApiUrl As String
    Public Property AuthCode As String
    Public Property ErrorString As String
End Class
