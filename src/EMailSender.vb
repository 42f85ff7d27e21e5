' Builds MimeKit messages for outgoing mail and holds the mail configuration: recipients come from
' EmailGroup entries, and EmailSettings pairs those groups with one EmailServerSettings. Each
' message class fills its public fields and its whole MimeMessage in the constructor, so msg is
' complete once construction returns. auth, username and password keep their defaults there, for
' the caller to set. The attachment variant wraps the HTML body and up to two MP3 files in a
' multipart/mixed body.
Imports MailKit
Imports MailKit.Security
Imports MimeKit
Imports System.IO
Imports Newtonsoft.Json
Imports log4net

Public Class Email

End Class

Public Class EmailMessage
    Public server As String = ""

    Public port As String = ""

    Public auth As Boolean = False

    Public username As String = ""

    Public password As String = ""

    Public msg As New MimeKit.MimeMessage


    Public mailfrom As String = ""

    ''' <summary>
    ''' Every entry in sendto becomes a To address with an empty display name. Its sendPre and
    ''' sendPost flags are not read here, so any filtering must happen before the call. An empty
    ''' list gives a message with no To recipients.
    ''' </summary>
    Public Sub New(server As String, port As String, sendto As List(Of EmailAddress), ByVal sendfrom As String, ByVal body As String, ByVal subject As String)
        Me.mailfrom = sendfrom
        Me.server = server
        Me.port = port
        Dim builder = New BodyBuilder() With {.HtmlBody = body}
        msg.Body = builder.ToMessageBody()
        msg.Subject = subject
        ' The sender's display name is fixed; only the address comes from sendfrom.
        msg.From.Add(New MimeKit.MailboxAddress("Broadcast Delay Service", sendfrom))
        For i = 0 To (sendto.Count - 1)
            msg.To.Add(New MimeKit.MailboxAddress("", sendto(i).address))
        Next
    End Sub

End Class


Public Class EmailMessagewithAttachment
    Public server As String = ""

    Public port As String = ""

    Public auth As Boolean = False

    Public username As String = ""

    Public password As String = ""

    Public msg As New MimeKit.MimeMessage


    Public mailfrom As String = ""

    ''' <summary>
    ''' Each non-empty audio path is opened with File.OpenRead during construction, so a missing or
    ''' locked file throws here. The Catch rethrows that exception unchanged.
    ''' </summary>
    Public Sub New(server As String, port As String, sendto As List(Of EmailAddress), ByVal sendfrom As String, ByVal body As String, ByVal subject As String, ByVal dumpaudio As String, ByVal onairaudio As String)
        Try
            Me.mailfrom = sendfrom
            Me.server = server
            Me.port = port
            Dim builder = New BodyBuilder() With {.HtmlBody = body}
            ' Parts go in a fixed order: the HTML body first, then the dump audio, then the on-air
            ' audio.
            Dim multipart As New Multipart("mixed")
            multipart.Add(builder.ToMessageBody())
            If (Not String.IsNullOrEmpty(dumpaudio)) Then
                Dim dumpAttachment = New MimePart("audio", "mpeg") With {
                   .Content = New MimeContent(File.OpenRead(dumpaudio)),
                   .ContentDisposition = New ContentDisposition(ContentDisposition.Attachment),
                   .ContentTransferEncoding = ContentEncoding.Base64,
                   .FileName = "DumpedAudio.mp3"
               }

                ' now add the attachment to the multipart
                multipart.Add(dumpAttachment)
            End If
            If (Not String.IsNullOrEmpty(onairaudio)) Then
                Dim onAirAttachment = New MimePart("audio", "mpeg") With {
                   .Content = New MimeContent(File.OpenRead(onairaudio)),
                   .ContentDisposition = New ContentDisposition(ContentDisposition.Attachment),
                   .ContentTransferEncoding = ContentEncoding.Base64,
                   .FileName = "OnAirAudio.mp3"
               }

                ' now add the attachment to the multipart
                multipart.Add(onAirAttachment)
            End If
            ' now set the multipart as the message body
            msg.Body = multipart
            msg.Subject = subject
            msg.From.Add(New MimeKit.MailboxAddress("Broadcast Delay Service", sendfrom))
            For i = 0 To (sendto.Count - 1)
                msg.To.Add(New MimeKit.MailboxAddress("", sendto(i).address))
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

End Class

Public Class EmailAddress
    Public address As String

    Public sendPre As Boolean

    Public sendPost As Boolean
End Class

Public Class EmailGroup
    Public groupname As String = ""

    Public address As New List(Of EmailAddress)

    Public _guid As String

    Public Sub New(groupname As String, _guid As String)
        ' VB string comparison treats Nothing as equal to "", so a missing id also gets a fresh
        ' GUID. Any other value is kept, so a reloaded group keeps its identity.
        If _guid = "" Then
            Me._guid = System.Guid.NewGuid().ToString()
        Else
            Me._guid = _guid
        End If
        Me.groupname = groupname
    End Sub

    ''' <summary>
    ''' Both flags default to True, and addresses are appended without a duplicate check.
    ''' </summary>
    Public Sub Add(ByVal address As String, Optional ByVal pre As Boolean = True, Optional ByVal post As Boolean = True)
        Me.address.Add(New EmailAddress With {.address = address, .sendPre = pre, .sendPost = post})

    End Sub
End Class

Public Class EmailServerSettings
    Public server As String = ""

    Public port As String = ""

    Public auth As Boolean = False

    Public user As String = ""

    Public pass As String = ""

    Public mailfrom As String = ""

    Public sendAudio As Boolean = False
End Class

''' <summary>
''' Both fields start as Nothing; no code here initializes them.
''' </summary>
Public Class EmailSettings
    Public emailGroups As List(Of EmailGroup)

    Public Server As EmailServerSettings

End Class
