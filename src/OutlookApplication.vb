' Opens an existing Outlook mail item by its entry ID, or creates a new mail item, and shows it in
' an Outlook window. OpenItemDraft records the open Outlook windows before displaying the item. It
' then hands that record to OutlookWindowsApi.BringNewOpenedWindowToFront, which finds the window
' that appears afterwards and raises it. When two item IDs are given, the attachment count decides
' which item is shown, and the other is deleted. Errors prompt the user, and answering Yes re-runs
' the whole method recursively with the same arguments.
Imports OutlookWin = Microsoft.Office.Interop.Outlook

Public Class OutlookApplication
    ''' <summary>
    ''' A count of zero or less skips the attachment check. For example, with an expected count of
    ''' 2, if the first item has 1 attachment and the second has 2, the second item is shown and the
    ''' first is deleted. If neither item matches, nothing is shown and the retry dialog appears.
    ''' </summary>
    Shared Sub OpenItemDraft(itemIdHex As String, secondItemIdHex As String, expectedAttachmentsCount As Integer)
        Try
            ' The snapshot must be taken before Display, so that the window Display opens is the
            ' one missing from it.
            Dim allWindows = OutlookWindowsApi.GetAllOutlookWindows()

            Dim outlookApp As New OutlookWin.Application()

            Dim outlook = outlookApp.GetNamespace("MAPI")

            Dim mailItem As OutlookWin.MailItem = outlook.GetItemFromID(itemIdHex)
            Dim mailItemDelete As OutlookWin.MailItem = Nothing

            If expectedAttachmentsCount > 0 AndAlso (mailItem.Attachments Is Nothing OrElse Not mailItem.Attachments.Count = expectedAttachmentsCount) Then
                If Not String.IsNullOrEmpty(secondItemIdHex) Then
                    mailItemDelete = mailItem
                    ' The first item is only marked here. It is deleted later only if the second
                    ' item matches, because a Nothing mailItem returns before the delete step.
                    mailItem = outlook.GetItemFromID(secondItemIdHex)

                    If expectedAttachmentsCount > 0 AndAlso (mailItem.Attachments Is Nothing OrElse Not mailItem.Attachments.Count = expectedAttachmentsCount) Then
                        mailItem = Nothing
                    End If
                Else
                    mailItem = Nothing
                End If
            Else
                If Not String.IsNullOrEmpty(secondItemIdHex) Then
                    ' When the first item already matches, the second ID names the item to
                    ' discard.
                    mailItemDelete = outlook.GetItemFromID(secondItemIdHex)
                End If
            End If

            If mailItem Is Nothing Then
                Dim error_message = "The number of uploaded attachments does not match."

                ' Each Yes starts another full attempt, which includes a new window snapshot and
                ' further prompts.
                If MessageBox.Show(String.Format(Functions.GetLngText("Beim Öffnen von Outlook ist ein Fehler aufgetreten.{0}Error: {1}{0}{0}Bitte schließen Sie Outlook!{0}{0}Erneut versuchen?", "An error occurred while opening Outlook.{0}Error: {1}{0}{0}Please close Outlook!{0}{0}Try again?"), vbNewLine, error_message), "easyjob Remote Session Enhancer - Outlook Item", MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                    OpenItemDraft(itemIdHex, secondItemIdHex, expectedAttachmentsCount)
                    Return
                End If

                Return
            End If

            If mailItemDelete IsNot Nothing Then
                Try
                    ' Errors from deleting are swallowed so the chosen item is still displayed.
                    mailItemDelete.Delete()
                Catch ex As Exception

                End Try
            End If

            ' This task is not awaited, so the window search polls in the background while Display
            ' runs on this thread. Passing Nothing gives the balloon text no recipient part.
            Task.Run(Async Function() As Task(Of Boolean)
                         Return Await OutlookWindowsApi.BringNewOpenedWindowToFront(Nothing, allWindows)
                     End Function).ConfigureAwait(False)

            ' False makes the window non-modal, so this call returns without waiting for the user.
            mailItem.Display(False)
        Catch ex As Exception
            Dim errorMessage = Functions.GetLngText("Beim Öffnen von Outlook ist ein Fehler aufgetreten.", "An error occurred while opening Outlook.")
            If ex IsNot Nothing Then
                errorMessage &= vbNewLine & vbNewLine & ex.Message
            End If

            errorMessage &= vbNewLine & vbNewLine & Functions.GetLngText("Erneut versuchen?", "Try again?")

            ' Any exception, including a failed ID lookup, offers the same recursive retry.
            If MessageBox.Show(errorMessage, "easyjob Remote Session Enhancer - Outlook Item", MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                OpenItemDraft(itemIdHex, secondItemIdHex, expectedAttachmentsCount)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' There is no exception handling here, so COM or file errors propagate to the caller.
    ''' </summary>
    Public Shared Sub OpenItemNew([to] As String, subject As String, body As String, Optional ByVal attachmentPath As String = Nothing)
        Dim outlookApp = New OutlookWin.Application
        Dim mailItem As OutlookWin.MailItem = CType(outlookApp.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem), OutlookWin.MailItem)
        mailItem.Subject = subject
        mailItem.To = [to]
        mailItem.Body = body

        If Not String.IsNullOrEmpty(attachmentPath) Then
            ' Attaching by value copies the file into the item, so later changes to the file do
            ' not affect the mail.
            mailItem.Attachments.Add(attachmentPath, OutlookWin.OlAttachmentType.olByValue, System.Type.Missing, System.Type.Missing)
        End If

        mailItem.Display(False)
    End Sub
End Class
