' Stand-in for Limilabs Mail.dll (not served): only the members that eMailService calls, handing on
' to MailKit and MimeKit. POP3 UIDs are the server's UIDL; IMAP UIDs are the folder's UIDs.
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Net.Pop3
Imports MailKit.Search
Imports MailKit.Security
Imports MimeKit

Namespace Limilabs.Client
    Public Class ServerCertificateValidateEventArgs
        Inherits EventArgs
        Public Property Certificate As X509Certificate
        Public Property SslPolicyErrors As SslPolicyErrors
        Public Property IsValid As Boolean
    End Class

    ''' <summary>The connection, TLS check, login and close that Pop3 and Imap share.</summary>
    Public MustInherit Class ClientBase(Of T As MailService)
        Implements IDisposable
        Protected ReadOnly Client As T
        Public Event ServerCertificateValidate As EventHandler(Of ServerCertificateValidateEventArgs)

        Protected Sub New(client As T)
            Me.Client = client
            client.ServerCertificateValidationCallback = AddressOf Validate
        End Sub

        Private Function Validate(sender As Object, certificate As X509Certificate, chain As X509Chain, errors As SslPolicyErrors) As Boolean
            Dim e As New ServerCertificateValidateEventArgs With {.Certificate = certificate, .SslPolicyErrors = errors, .IsValid = errors = SslPolicyErrors.None}
            RaiseEvent ServerCertificateValidate(Me, e)
            Return e.IsValid
        End Function

        Public Sub ConnectSSL(host As String, port As Integer)
            Client.Connect(host, port, SecureSocketOptions.SslOnConnect)
        End Sub

        Public Sub Connect(host As String, port As Integer)
            Client.Connect(host, port, SecureSocketOptions.None)
        End Sub

        Public Sub UseBestLogin(user As String, password As String)
            Client.Authenticate(user, password)
        End Sub

        Public Sub Close()
            Client.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Client.Dispose()
        End Sub

        Protected Shared Function ReadAll(stream As Stream) As Byte()
            Using source = stream, ms As New MemoryStream
                source.CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Function
    End Class
End Namespace

Namespace Limilabs.Client.POP3
    ''' <summary>Deletes take effect when the session is closed.</summary>
    Public Class Pop3
        Inherits ClientBase(Of Pop3Client)
        Private Uids As IList(Of String)

        Public Sub New()
            MyBase.New(New Pop3Client(Limilabs.Mail.Log.Logger))
        End Sub

        Public Function GetAll() As List(Of String)
            Uids = Client.GetMessageUids()
            Return Uids.ToList()
        End Function

        Public Function GetMessageByUID(uid As String) As Byte()
            Return ReadAll(Client.GetStream(Index(uid)))
        End Function

        Public Sub DeleteMessageByUID(uid As String)
            Client.DeleteMessage(Index(uid))
        End Sub

        ''' <summary>A message keeps its number for the session, deleted ones too.</summary>
        Private Function Index(uid As String) As Integer
            If Uids Is Nothing Then GetAll()
            Return Uids.IndexOf(uid)
        End Function
    End Class
End Namespace

Namespace Limilabs.Client.IMAP
    Public Enum Flag
        All
        Unseen
        Seen
        Flagged
    End Enum

    Public Class Imap
        Inherits ClientBase(Of ImapClient)
        Private ReadOnly Queries() As SearchQuery = {SearchQuery.All, SearchQuery.NotSeen, SearchQuery.Seen, SearchQuery.Flagged}
        Private Folder As IMailFolder

        Public Sub New()
            MyBase.New(New ImapClient(Limilabs.Mail.Log.Logger))
        End Sub

        Public Sub Login(user As String, password As String)
            Client.Authenticate(user, password)
        End Sub

        Public Sub SelectInbox()
            [Select](Client.Inbox.FullName)
        End Sub

        Public Sub [Select](name As String)
            Folder = Client.GetFolder(name)
            Folder.Open(FolderAccess.ReadWrite)
        End Sub

        Public Function Search(what As Flag) As List(Of Long)
            Return Folder.Search(Queries(what)).Select(Function(u) CLng(u.Id)).ToList()
        End Function

        Public Function GetMessageByUID(uid As Long) As Byte()
            Return ReadAll(Folder.GetStream(New UniqueId(CUInt(uid))))
        End Function

        Public Sub MarkMessageSeenByUID(uid As Long)
            Folder.AddFlags(New UniqueId(CUInt(uid)), MessageFlags.Seen, True)
        End Sub

        Public Sub MoveByUID(uid As Long, target As String)
            Folder.MoveTo(New UniqueId(CUInt(uid)), Client.GetFolder(target))
        End Sub

        Public Sub DeleteMessageByUID(uid As Long)
            Folder.AddFlags(New UniqueId(CUInt(uid)), MessageFlags.Deleted, True)
            Folder.Expunge({New UniqueId(CUInt(uid))})
        End Sub
    End Class
End Namespace

Namespace Limilabs.Mail
    ''' <summary>With Enabled, the protocol exchange goes to Trace, secrets masked.</summary>
    Public Class Log
        Implements IProtocolLogger
        Public Shared Property Enabled As Boolean
        Public Property AuthenticationSecretDetector As IAuthenticationSecretDetector Implements IProtocolLogger.AuthenticationSecretDetector

        Friend Shared Function Logger() As IProtocolLogger
            Return If(Enabled, New Log(), New NullProtocolLogger())
        End Function

        Public Sub LogConnect(uri As Uri) Implements IProtocolLogger.LogConnect
            Trace.WriteLine("Connected to " & uri.ToString())
        End Sub

        Public Sub LogClient(buffer() As Byte, offset As Integer, count As Integer) Implements IProtocolLogger.LogClient
            Dim copy = buffer.Skip(offset).Take(count).ToArray()
            For Each secret In If(AuthenticationSecretDetector?.DetectSecrets(buffer, offset, count), New List(Of AuthenticationSecret))
                For i = secret.StartIndex - offset To secret.StartIndex - offset + secret.Length - 1
                    copy(i) = AscW("*"c)
                Next
            Next
            Trace.Write("C: " & System.Text.Encoding.UTF8.GetString(copy))
        End Sub

        Public Sub LogServer(buffer() As Byte, offset As Integer, count As Integer) Implements IProtocolLogger.LogServer
            Trace.Write("S: " & System.Text.Encoding.UTF8.GetString(buffer, offset, count))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Trace.Flush()
        End Sub
    End Class

    Public Class MailBuilder
        Public Function CreateFromEml(eml As Byte()) As IMail
            Return New Mail(MimeMessage.Load(New MemoryStream(eml)))
        End Function
    End Class

    Public Interface IMail
        ReadOnly Property From As List(Of Headers.MailBox)
        ReadOnly Property [To] As List(Of Headers.MailBox)
        ReadOnly Property Subject As String
        ReadOnly Property [Date] As Date?
        ReadOnly Property Attachments As List(Of MIME.MimeData)
        Function GetBodyAsText() As String
    End Interface

    Friend Class Mail
        Implements IMail
        Private ReadOnly Message As MimeMessage

        Public Sub New(message As MimeMessage)
            Me.Message = message
        End Sub

        Public ReadOnly Property From As List(Of Headers.MailBox) Implements IMail.From
            Get
                Return Message.From.Mailboxes.Select(Function(m) New Headers.MailBox With {.Address = m.Address}).ToList()
            End Get
        End Property

        Public ReadOnly Property [To] As List(Of Headers.MailBox) Implements IMail.To
            Get
                Return Message.To.Mailboxes.Select(Function(m) New Headers.MailBox With {.Address = m.Address}).ToList()
            End Get
        End Property

        Public ReadOnly Property Subject As String Implements IMail.Subject
            Get
                Return Message.Subject
            End Get
        End Property

        Public ReadOnly Property [Date] As Date? Implements IMail.Date
            Get
                Return If(Message.Headers.Contains(HeaderId.Date), Message.Date.LocalDateTime, New Date?)
            End Get
        End Property

        Public ReadOnly Property Attachments As List(Of MIME.MimeData) Implements IMail.Attachments
            Get
                Return Message.Attachments.OfType(Of MimePart).Select(Function(p) New MIME.MimeData(p)).ToList()
            End Get
        End Property

        ''' <summary>The text body, else the HTML body without its tags.</summary>
        Public Function GetBodyAsText() As String Implements IMail.GetBodyAsText
            ' Only tags are removed here, so HTML entities stay encoded and the text inside style
            ' and script elements stays in, where Mail.dll converts an HTML-only body to plain
            ' text.
            Return If(Message.TextBody, System.Text.RegularExpressions.Regex.Replace(If(Message.HtmlBody, ""), "<[^>]*>", ""))
        End Function
    End Class
End Namespace

Namespace Limilabs.Mail.Headers
    Public Class MailBox
        Public Property Address As String
    End Class
End Namespace

Namespace Limilabs.Mail.MIME
    Public Class MimeData
        Private ReadOnly Part As MimePart

        Friend Sub New(part As MimePart)
            Me.Part = part
        End Sub

        Public ReadOnly Property FileName As String
            Get
                Return If(Part.FileName, "")
            End Get
        End Property

        ''' <summary>The file name without characters that a path cannot hold.</summary>
        Public ReadOnly Property SafeFileName As String
            Get
                Return String.Concat(FileName.Where(Function(c) Not Path.GetInvalidFileNameChars().Contains(c) AndAlso c <> "\"c))
            End Get
        End Property

        Public Sub Save(fileName As String)
            Using file As FileStream = System.IO.File.Create(fileName)
                Part.Content.DecodeTo(file)
            End Using
        End Sub
    End Class
End Namespace
