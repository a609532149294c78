''' <summary>
''' Plain data holder for one message's id, date, sender, subject, unread flag and atts integer.
''' </summary>
Public Class MailEnvelop
    Public id As String
    Public [date] As DateTime
    Public [from] As String
    Public subject As String
    Public unread As Boolean
    Public atts As Integer
End Class
