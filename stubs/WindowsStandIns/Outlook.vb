' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook): Outlook is a host program,
' there is no COM here and the interop package is not served. Its mailbox is the folder named by the
' environment variable OUTLOOK_STANDIN_MAILBOX: one subfolder per entry ID holding that draft's
' attachment files.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlItemType
        olMailItem = 0
    End Enum

    Public Enum OlAttachmentType
        olByValue = 1
    End Enum

    Public Class Application

        Friend Shared ReadOnly Property MailboxFolder As String
            Get
                Dim folder = Environment.GetEnvironmentVariable("OUTLOOK_STANDIN_MAILBOX")
                If String.IsNullOrEmpty(folder) Then folder = Path.Combine(Path.GetTempPath(), "outlook-standin-mailbox")
                Return folder
            End Get
        End Property

        ''' <summary>
        ''' The type argument is ignored and every call gives a new NameSpace, whereas Outlook
        ''' supports only "MAPI" as the type.
        ''' </summary>
        Public Function GetNamespace(type As String) As [NameSpace]
            Return New [NameSpace]()
        End Function

        ''' <summary>
        ''' Any itemType gives a MailItem here, whereas Outlook creates an item of the type asked
        ''' for.
        ''' </summary>
        Public Function CreateItem(itemType As OlItemType) As Object
            Dim entryId = Guid.NewGuid().ToString("N").ToUpperInvariant()
            Directory.CreateDirectory(Path.Combine(MailboxFolder, entryId))
            Return New MailItem(entryId)
        End Function

    End Class

    Public Class [NameSpace]

        Public Function GetItemFromID(entryIDItem As String, Optional entryIDStore As Object = Nothing) As Object
            If String.IsNullOrEmpty(entryIDItem) OrElse Not Directory.Exists(Path.Combine(Application.MailboxFolder, entryIDItem)) Then
                Throw New COMException("The operation failed. An object could not be found.", &H8004010F)
            End If
            Return New MailItem(entryIDItem)
        End Function

    End Class

    Public Class MailItem

        Friend Sub New(entryId As String)
            Me.EntryID = entryId
            Me.Attachments = New Attachments(Me.Folder)
        End Sub

        Public ReadOnly Property EntryID As String
        Public Property Subject As String
        Public Property [To] As String
        Public Property Body As String
        Public ReadOnly Property Attachments As Attachments

        Private ReadOnly Property Folder As String
            Get
                Return Path.Combine(Application.MailboxFolder, Me.EntryID)
            End Get
        End Property

        Public Sub Delete()
            Directory.Delete(Me.Folder, True)
        End Sub

        ''' <summary>
        ''' Shows a plain window titled with the subject (or the entry ID) that lists the attachments,
        ''' on a thread of its own as Outlook's own window would be.
        ''' </summary>
        Public Sub Display(Optional modal As Object = False)
            Dim title = If(String.IsNullOrEmpty(Me.Subject), Me.EntryID, Me.Subject)
            Dim files = Me.Attachments.FileNames
            Dim t As New Threading.Thread(Sub()
                                              Dim frm As New Form With {.Text = title, .Width = 400, .Height = 300}
                                              Dim list As New ListBox With {.Dock = DockStyle.Fill}
                                              list.Items.AddRange(files)
                                              frm.Controls.Add(list)
                                              Global.System.Windows.Forms.Application.Run(frm)
                                          End Sub)
            t.SetApartmentState(Threading.ApartmentState.STA)
            t.IsBackground = True
            t.Start()
            If CBool(modal) Then t.Join()
        End Sub

    End Class

    Public Class Attachments

        Private ReadOnly _folder As String

        Friend Sub New(folder As String)
            _folder = folder
        End Sub

        Friend ReadOnly Property FileNames As String()
            Get
                If Not Directory.Exists(_folder) Then Return New String() {}
                Return Directory.GetFiles(_folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Me.FileNames.Length
            End Get
        End Property

        ''' <summary>
        ''' Outlook returns an Attachment object and uses type, position and displayName; this stub
        ''' ignores those three and returns the copied file's path, and a second file of the same
        ''' name overwrites the first.
        ''' </summary>
        Public Function Add(source As Object, Optional type As Object = Nothing, Optional position As Object = Nothing, Optional displayName As Object = Nothing) As Object
            Dim sourcePath = CStr(source)
            Directory.CreateDirectory(_folder)
            Dim target = Path.Combine(_folder, Path.GetFileName(sourcePath))
            File.Copy(sourcePath, target, True)
            Return target
        End Function

    End Class

End Namespace
