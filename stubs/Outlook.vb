' Stand-in for Outlook's Application object, as the program uses it: CreateItem(0) gives a mail
' item; Send, standing in for Outlook's own sending, writes the message and its attachments as
' one .eml file into the Outbox folder beside the program.
Imports System.Net.Mail
Imports System.Runtime.InteropServices

Namespace Outlook

    <ProgId("Outlook.Application")>
    Public Class Application

        Public Function CreateItem(ByVal ItemType As Integer) As MailItem
            Return New MailItem
        End Function

    End Class

    Public Class MailItem
        Public Property [To] As String = ""
        Public Property Cc As String = ""
        Public Property Subject As String = ""
        Public Property Body As String = ""
        Public ReadOnly Property Attachments As New Attachments

        Public Sub Send()
            Dim lOutbox As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Outbox")
            IO.Directory.CreateDirectory(lOutbox)
            Using lMsg As New MailMessage
                lMsg.From = New MailAddress(Environment.UserName & "@localhost")
                For Each lAddress As String In Me.To.Split(";"c)
                    If lAddress.Trim <> "" Then lMsg.To.Add(lAddress.Trim)
                Next
                For Each lAddress As String In Cc.Split(";"c)
                    If lAddress.Trim <> "" Then lMsg.CC.Add(lAddress.Trim)
                Next
                lMsg.Subject = Subject
                lMsg.Body = Body
                For Each lFile As String In Attachments.Files
                    lMsg.Attachments.Add(New Attachment(lFile))
                Next
                Dim lClient As New SmtpClient With {
                    .DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory,
                    .PickupDirectoryLocation = lOutbox}
                lClient.Send(lMsg)
            End Using
        End Sub
    End Class

    Public Class Attachments
        Friend ReadOnly Files As New List(Of String)

        Public Sub Add(ByVal Source As String)
            Files.Add(Source)
        End Sub
    End Class

End Namespace
