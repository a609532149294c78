''' <summary>
''' Plain data holder pairing an attachment's position with its path and name, without behaviour.
''' </summary>
Public Class MailAttach
    Public position As Integer
    Public path As String
    Public name As String
End Class
