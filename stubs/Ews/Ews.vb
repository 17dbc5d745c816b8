' Stand-in for the EWS Managed API (Microsoft.Exchange.WebServices, not served) and an Exchange
' server: only the members that eMailService's EWS.vb calls, handing on to MailKit's IMAP client.
' The Url's host and port name the IMAP server (https: TLS on connect, checked by MailKit, which
' asks ServicePointManager's callback where one is set); a folder id names an IMAP folder; a
' mailbox is opened by logging in as user\mailbox. Like EWS calls, each call is a session of its own.
Imports System.IO
Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Search
Imports MailKit.Security
Imports MimeKit

Namespace Microsoft.Exchange.WebServices.Data
    Public Enum ExchangeVersion
        Exchange2007_SP1
        Exchange2010
        Exchange2010_SP1
        Exchange2010_SP2
        Exchange2013
        Exchange2013_SP1
    End Enum

    Public Enum WellKnownFolderName
        Inbox
    End Enum

    Public Enum BasePropertySet
        FirstClassProperties
    End Enum

    Public Enum ConflictResolutionMode
        AlwaysOverwrite
    End Enum

    Public Enum DeleteMode
        HardDelete
    End Enum

    Public Class WebCredentials
        Friend ReadOnly User As String
        Friend ReadOnly Password As String

        Public Sub New(user As String, password As String)
            Me.User = user
            Me.Password = password
        End Sub
    End Class

    Public Class Mailbox
        Friend ReadOnly Address As String

        Public Sub New(address As String)
            Me.Address = address
        End Sub
    End Class

    Public Class FolderId
        Friend ReadOnly Name As String
        Friend ReadOnly Mailbox As Mailbox

        Public Sub New(uniqueId As String)
            Name = uniqueId
        End Sub

        Public Sub New(folderName As WellKnownFolderName, Optional mailbox As Mailbox = Nothing)
            Name = folderName.ToString().ToUpper()
            Me.Mailbox = mailbox
        End Sub
    End Class

    Public Class PropertyDefinition
        Friend ReadOnly Name As String

        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class ItemSchema
        Public Shared ReadOnly MimeContent As New PropertyDefinition("MimeContent")
    End Class

    Public Class EmailMessageSchema
        Public Shared ReadOnly IsRead As New PropertyDefinition("IsRead")
    End Class

    Public Class PropertySet
        Friend ReadOnly AdditionalProperties() As PropertyDefinition

        Public Sub New(basePropertySet As BasePropertySet, ParamArray additionalProperties() As PropertyDefinition)
            Me.AdditionalProperties = additionalProperties
        End Sub
    End Class

    Public Class ItemView
        Friend ReadOnly PageSize As Integer
        Public Property Offset As Integer

        Public Sub New(pageSize As Integer)
            Me.PageSize = pageSize
        End Sub
    End Class

    Public Class SearchFilter
        Friend Query As SearchQuery = SearchQuery.All

        ''' <summary>IsRead, the one property that is filtered on, as the IMAP Seen flag.</summary>
        Public Class IsEqualTo
            Inherits SearchFilter

            Public Sub New(propertyDefinition As PropertyDefinition, value As Object)
                Query = If(CBool(value), SearchQuery.Seen, SearchQuery.NotSeen)
            End Sub
        End Class
    End Class

    Public Class FindItemsResults(Of T)
        Public ReadOnly Property Items As List(Of T)
        Public ReadOnly Property MoreAvailable As Boolean
        Public ReadOnly Property NextPageOffset As Integer?

        Friend Sub New(items As List(Of T), nextPageOffset As Integer?)
            Me.Items = items
            Me.MoreAvailable = nextPageOffset.HasValue
            Me.NextPageOffset = nextPageOffset
        End Sub
    End Class

    Public Class ExchangeService
        Public Property Credentials As WebCredentials
        Public Property Url As Uri
        Public ReadOnly Property RequestedServerVersion As ExchangeVersion

        ''' <summary>
        ''' The version is only stored and no call reads it, unlike the EWS Managed API, which sends
        ''' it with every request.
        ''' </summary>
        Public Sub New(requestedServerVersion As ExchangeVersion)
            Me.RequestedServerVersion = requestedServerVersion
        End Sub

        Public Function FindItems(folderId As FolderId, view As ItemView) As FindItemsResults(Of Item)
            Return FindItems(folderId, New SearchFilter(), view)
        End Function

        Public Function FindItems(folderId As FolderId, filter As SearchFilter, view As ItemView) As FindItemsResults(Of Item)
            Return Run(folderId, Function(client, folder)
                                     Dim all = folder.Search(filter.Query)
                                     Dim found = folder.Fetch(all.Skip(view.Offset).Take(view.PageSize).ToList(), MessageSummaryItems.UniqueId Or MessageSummaryItems.Envelope Or MessageSummaryItems.Flags Or MessageSummaryItems.InternalDate)
                                     Dim nextOffset As Integer? = If(view.Offset + view.PageSize < all.Count, view.Offset + view.PageSize, New Integer?)
                                     Return New FindItemsResults(Of Item)(found.Select(Function(s) CType(New EmailMessage(Me, folderId, s), Item)).ToList(), nextOffset)
                                 End Function)
        End Function

        ''' <summary>Logs in to the folder's mailbox, opens the folder and does the work.</summary>
        Friend Function Run(Of T)(folderId As FolderId, work As Func(Of ImapClient, IMailFolder, T)) As T
            Using client As New ImapClient()
                client.Connect(Url.Host, Url.Port, If(Url.Scheme = Uri.UriSchemeHttps, SecureSocketOptions.SslOnConnect, SecureSocketOptions.None))
                client.Authenticate(If(folderId.Mailbox Is Nothing, Credentials.User, Credentials.User & "\" & folderId.Mailbox.Address), Credentials.Password)
                Dim folder As IMailFolder = client.GetFolder(folderId.Name)
                folder.Open(FolderAccess.ReadWrite)
                Dim result As T = work(client, folder)
                client.Disconnect(True)
                Return result
            End Using
        End Function
    End Class

    Public Class ItemId
        Public ReadOnly Property UniqueId As String

        Friend Sub New(uniqueId As String)
            Me.UniqueId = uniqueId
        End Sub
    End Class

    Public Class Item
        Protected ReadOnly Service As ExchangeService
        Protected ReadOnly Folder As FolderId
        Protected ReadOnly Uid As UniqueId
        Public ReadOnly Property Id As ItemId
        Public ReadOnly Property Subject As String
        Public ReadOnly Property DateTimeCreated As Date

        Friend Sub New(service As ExchangeService, folder As FolderId, summary As IMessageSummary)
            Me.Service = service
            Me.Folder = folder
            Uid = summary.UniqueId
            ' The id here is the folder name, an underscore and the IMAP UID, unlike the opaque
            ' base64 ids of EWS.
            Id = New ItemId(folder.Name & "_" & Uid.Id)
            Subject = summary.Envelope.Subject
            DateTimeCreated = summary.InternalDate.Value.LocalDateTime
        End Sub

        Public Sub Move(destinationFolderId As FolderId)
            Service.Run(Folder, Function(client, source) source.MoveTo(Uid, client.GetFolder(destinationFolderId.Name)))
        End Sub

        Public Sub Delete(mode As DeleteMode)
            Service.Run(Folder, Function(client, source)
                                    source.AddFlags(Uid, MessageFlags.Deleted, True)
                                    source.Expunge({Uid})
                                    Return Uid
                                End Function)
        End Sub
    End Class

    Public Class EmailAddress
        Public ReadOnly Property Address As String

        Friend Sub New(address As String)
            Me.Address = address
        End Sub
    End Class

    Public Class MessageBody
        Public ReadOnly Property Text As String

        Friend Sub New(text As String)
            Me.Text = text
        End Sub
    End Class

    Public Class MimeContent
        Public ReadOnly Property Content As Byte()

        Friend Sub New(content As Byte())
            Me.Content = content
        End Sub
    End Class

    Public Class FileAttachment
        Private ReadOnly Part As MimePart
        Public ReadOnly Property Name As String
        Public Property Content As Byte()

        Friend Sub New(part As MimePart)
            Me.Part = part
            Name = If(part.FileName, "")
        End Sub

        Public Sub Load()
            Using decoded As New MemoryStream()
                Part.Content.DecodeTo(decoded)
                Content = decoded.ToArray()
            End Using
        End Sub
    End Class

    Public Class EmailMessage
        Inherits Item
        Public ReadOnly Property From As EmailAddress
        Public ReadOnly Property ToRecipients As List(Of EmailAddress)
        Public ReadOnly Property DateTimeSent As Date
        Public Property IsRead As Boolean
        Public Property Body As MessageBody
        Public Property MimeContent As MimeContent
        Public ReadOnly Property Attachments As New List(Of FileAttachment)

        Friend Sub New(service As ExchangeService, folder As FolderId, summary As IMessageSummary)
            MyBase.New(service, folder, summary)
            ' In this stub From is never Nothing, only its Address can be, unlike EWS, where From
            ' is null for a mail without a sender.
            From = New EmailAddress(summary.Envelope.From.Mailboxes.FirstOrDefault()?.Address)
            ToRecipients = summary.Envelope.To.Mailboxes.Select(Function(m) New EmailAddress(m.Address)).ToList()
            DateTimeSent = If(summary.Envelope.Date, summary.InternalDate.Value).LocalDateTime
            IsRead = summary.Flags.Value.HasFlag(MessageFlags.Seen)
        End Sub

        Public Sub Load(propertySet As PropertySet)
            Dim raw As Byte() = Service.Run(Folder, Function(client, source)
                                                        Using stream As Stream = source.GetStream(Uid), copy As New MemoryStream()
                                                            stream.CopyTo(copy)
                                                            Return copy.ToArray()
                                                        End Using
                                                    End Function)
            Dim message As MimeMessage = MimeMessage.Load(New MemoryStream(raw))
            If propertySet.AdditionalProperties.Contains(ItemSchema.MimeContent) Then MimeContent = New MimeContent(raw)
            ' Body is the text part when there is one, else the HTML, unlike EWS, which returns
            ' the body as HTML by default.
            Body = New MessageBody(If(message.TextBody, message.HtmlBody))
            Attachments.Clear()
            ' Only MIME parts become attachments, so an attached mail never reaches the caller,
            ' unlike EWS, which lists it as an ItemAttachment.
            Attachments.AddRange(message.Attachments.OfType(Of MimePart)().Select(Function(p) New FileAttachment(p)))
        End Sub

        ''' <summary>Writes IsRead back as the Seen flag.</summary>
        Public Sub Update(mode As ConflictResolutionMode)
            ' Only IsRead is written back and the conflict mode is ignored, unlike EWS, which
            ' saves every changed property.
            Service.Run(Folder, Function(client, source)
                                    If IsRead Then source.AddFlags(Uid, MessageFlags.Seen, True) Else source.RemoveFlags(Uid, MessageFlags.Seen, True)
                                    Return Uid
                                End Function)
        End Sub
    End Class
End Namespace
