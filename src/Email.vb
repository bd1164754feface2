' Builds MimeKit messages and holds the mail settings they need. EmailMessage wraps an HTML body
' with a fixed sender display name and one To address for each list entry.
' EmailMessagewithAttachment does the same but places the body and two MP3 files in a
' multipart/mixed container. EmailGroup, EmailServerSettings and EmailSettings hold named
' recipient lists and server details as public fields.
Option Compare Text
Imports System.IO
Imports MailKit.Net.Smtp
Imports MailKit
Imports MimeKit
Imports MimeKit.Text
Public Class Email

End Class
Public Class EmailMessage
    Public server As String = ""
    Public port As String = ""
    Public auth As Boolean = False
    Public username As String = ""
    Public password As String = ""
    Public msg As MimeMessage = New MimeMessage()
    Public mailfrom As String = ""
    ''' <summary>
    ''' Only server, port, sender and message are set; auth, username and password keep their
    ''' defaults until a caller assigns them. Each recipient gets an empty display name.
    ''' </summary>
    Public Sub New(server As String, port As String, sendto As List(Of String), sendfrom As String, body As String, subject As String)
        mailfrom = sendfrom
        Me.server = server
        Me.port = port
        Dim bodybuilder As New BodyBuilder With {
        .HtmlBody = body
    }
        msg.Body = bodybuilder.ToMessageBody
        msg.Subject = subject
        msg.From.Add(New MailboxAddress("Broadcast Delay Service", sendfrom))
        For i = 0 To sendto.Count - 1
            msg.To.Add(New MailboxAddress("", sendto.Item(i)))
        Next
    End Sub
End Class
Public Class EmailMessagewithAttachment
    Public server As String = ""
    Public port As String = ""
    Public auth As Boolean = False
    Public username As String = ""
    Public password As String = ""
    Public msg As MimeMessage = New MimeMessage()
    Public mailfrom As String = ""
    ''' <summary>
    ''' Any exception, such as a missing audio file, is passed on to the caller.
    ''' </summary>
    Public Sub New(server As String, port As String, sendto As List(Of String), sendfrom As String, body As String, subject As String, dumpaudio As String, onairaudio As String)
        Try
            mailfrom = sendfrom
            Me.server = server
            Me.port = port
            Dim bodybuilder As New BodyBuilder With {
            .HtmlBody = body
        }
            ' The opened file stream becomes the attachment's content, and nothing here closes it.
            Dim attachment As MimePart = New MimePart("audio", "mpeg") With {
            .Content = New MimeContent(File.OpenRead(dumpaudio), ContentEncoding.[Default])
        }
            attachment.ContentDisposition = New ContentDisposition(ContentDisposition.Attachment)
            ' ContentEncoding.Default marks the stream as raw bytes; Base64 is the encoding used
            ' when the part is written out.
            attachment.ContentTransferEncoding = ContentEncoding.Base64
            ' The attachment name is fixed whatever the source path.
            attachment.FileName = "DumpedAudio.mp3"
            Dim attachment2 As MimePart = New MimePart("audio", "mpeg") With {
            .Content = New MimeContent(File.OpenRead(onairaudio), ContentEncoding.[Default])
        }
            attachment2.ContentDisposition = New ContentDisposition(ContentDisposition.Attachment)
            attachment2.ContentTransferEncoding = ContentEncoding.Base64
            attachment2.FileName = "OnAirAudio.mp3"
            ' Now create the multipart/mixed container to hold the message text and the
            ' audio attachments
            Dim multipart = New Multipart("mixed")
            ' The body goes in first, then the attachments, and the parts appear in the message in
            ' this order.
            multipart.Add(bodybuilder.ToMessageBody)
            multipart.Add(attachment)
            multipart.Add(attachment2)
            ' Now set the multipart/mixed as the message body
            msg.Body = multipart
            msg.Subject = subject
            msg.From.Add(New MailboxAddress("Broadcast Delay Service", sendfrom))
            For i = 0 To sendto.Count - 1
                msg.To.Add(New MailboxAddress("", sendto.Item(i)))
            Next
        Catch ex As Exception
            Throw
        End Try

    End Sub
End Class
Public Class EmailGroup
    Public groupname As String = ""
    Public address As List(Of String) = New List(Of String)
    Public _guid As String
    Public Sub New(groupname As String, _guid As String)

        ' VB compares Nothing as equal to "", so an absent or empty id gets a new GUID string; any
        ' other value is kept as the group's id.
        If _guid = "" Then
            Me._guid = Guid.NewGuid.ToString
        Else
            Me._guid = _guid
        End If
        Me.groupname = groupname
    End Sub
    Public Sub Add(address As String)
        Me.address.Add(address)
    End Sub
End Class
Public Class EmailServerSettings
    Public server As String = ""
    Public port As String = ""
    Public auth As Boolean = False
    Public user As String = ""
    Public pass As String = ""
    Public mailfrom As String = ""
    Public Sub New()

    End Sub
End Class
Public Class EmailSettings
    ''' <summary>
    ''' The constructor creates neither this list nor Server, so both are Nothing until assigned.
    ''' </summary>
    Public emailGroups As List(Of EmailGroup)
    Public Server As EmailServerSettings
    Sub New()

    End Sub
End Class
