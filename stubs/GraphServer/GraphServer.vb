' Stand-in for Microsoft Graph and its sign-in service (login.microsoftonline.com), which cannot be
' had here: an HTTPS server that answers the client-secret token request (a wrong secret is
' refused) and the Graph calls that eMailService's Graph.vb makes, with the mail of folders on disk:
' <root>/<user>/<folder id>/<message id>.eml, read when <message id>.read stands beside it.
' Start: mono GraphServer.exe <root> <client secret> (.ci/servers does, with its certificate).
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports MimeKit

''' <summary>
''' Unlike the real sign-in service, the token endpoint here checks only client_secret and ignores
''' client id, tenant, grant type and scope, and a token it issues stays good for the life of the
''' process whatever expires_in says.
''' </summary>
Module GraphServer
    Private ReadOnly Json As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
    Private ReadOnly Tokens As New HashSet(Of String)
    Private Root As String
    Private Secret As String

    Sub Main(args() As String)
        Root = args(0)
        Secret = args(1)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("https://login.microsoftonline.com:443/")
        listener.Prefixes.Add("https://graph.microsoft.com:443/")
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Console.WriteLine(context.Request.HttpMethod & " " & context.Request.Url.ToString())
                Answer(context.Request, context.Response)
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    Private Sub Answer(request As HttpListenerRequest, response As HttpListenerResponse)
        Dim body As String = New StreamReader(request.InputStream).ReadToEnd()
        If request.Url.Host = "login.microsoftonline.com" Then
            If request.Url.AbsolutePath = "/common/discovery/instance" Then
                'the sign-in asks first which hosts serve this cloud: this one
                Dim cloud As New Dictionary(Of String, Object) From {{"preferred_network", "login.microsoftonline.com"}, {"preferred_cache", "login.microsoftonline.com"}, {"aliases", {"login.microsoftonline.com"}}}
                Send(response, 200, New Dictionary(Of String, Object) From {{"api-version", "1.1"}, {"tenant_discovery_endpoint", "https://login.microsoftonline.com/common/v2.0/.well-known/openid-configuration"}, {"metadata", {cloud}}})
            ElseIf request.Url.AbsolutePath.EndsWith("/oauth2/v2.0/token") AndAlso Web.HttpUtility.ParseQueryString(body)("client_secret") = Secret Then
                Dim token As String = Guid.NewGuid().ToString()
                Tokens.Add(token)
                Send(response, 200, New Dictionary(Of String, Object) From {{"token_type", "Bearer"}, {"expires_in", 3600}, {"access_token", token}})
            Else
                Send(response, 401, New Dictionary(Of String, Object) From {{"error", "invalid_client"}, {"error_description", "Invalid client secret provided."}})
            End If
            Return
        End If
        If Not Tokens.Contains(Replace(request.Headers("Authorization"), "Bearer ", "")) Then
            ' A missing or unknown token gets a 401 with an empty body, where Graph sends a JSON
            ' error object.
            Send(response, 401, Nothing)
            Return
        End If

        Dim route As Match = Regex.Match(Uri.UnescapeDataString(request.Url.AbsolutePath), "^/v1\.0/users/([^/]+)/(?:mailFolders/([^/]+)/messages|messages/([^/]+)(/\$value|/attachments|/move)?)$", RegexOptions.IgnoreCase)
        Dim userFolder As String = Path.Combine(Root, route.Groups(1).Value)
        If Not route.Success Then
            Send(response, 404, Nothing)
        ElseIf route.Groups(2).Success Then
            'the messages of a folder, newest first, with the isRead filter "isRead ne true" or "isRead ne false",
            'in pages of $top (10 unless asked) from $skip, and a link to the next page while there is one
            Dim filter As Match = Regex.Match(If(request.QueryString("$filter"), ""), "isRead ne (\w+)", RegexOptions.IgnoreCase)
            Dim files As IEnumerable(Of String) = Directory.GetFiles(Path.Combine(userFolder, route.Groups(2).Value), "*.eml").OrderByDescending(AddressOf File.GetLastWriteTimeUtc)
            Dim messages = files.Select(AddressOf Message).Where(Function(m) Not filter.Success OrElse m("isRead") <> CBool(filter.Groups(1).Value)).ToList()
            Dim skip As Integer = Val(request.QueryString("$skip"))
            Dim top As Integer = If(request.QueryString("$top") Is Nothing, 10, Val(request.QueryString("$top")))
            Dim page As New Dictionary(Of String, Object) From {{"value", messages.Skip(skip).Take(top).ToList()}}
            Dim query = Web.HttpUtility.ParseQueryString(request.Url.Query)
            query("$skip") = skip + top
            If skip + top < messages.Count Then page("@odata.nextLink") = "https://graph.microsoft.com" & request.Url.AbsolutePath & "?" & query.ToString()
            Send(response, 200, page)
        Else
            ' A message id with no file makes Single throw, so the client gets 500 here rather
            ' than Graph's 404.
            Dim mailFile As String = Directory.GetFiles(userFolder, route.Groups(3).Value & ".eml", SearchOption.AllDirectories).Single()
            Dim readMark As String = Path.ChangeExtension(mailFile, ".read")
            Select Case request.HttpMethod & route.Groups(4).Value.ToLower()
                Case "GET/$value"
                    Send(response, 200, File.ReadAllBytes(mailFile))
                Case "GET/attachments"
                    Dim parts = MimeMessage.Load(mailFile).Attachments.OfType(Of MimePart)()
                    Send(response, 200, New Dictionary(Of String, Object) From {{"value", parts.Select(AddressOf Attachment).ToList()}})
                Case "PATCH"
                    If CBool(Field(body, "isRead")) Then File.WriteAllText(readMark, "") Else File.Delete(readMark)
                    Send(response, 200, Message(mailFile))
                Case "POST/move"
                    Dim target As String = Path.Combine(userFolder, CStr(Field(body, "destinationId")))
                    ' A destination folder that does not exist is created here, where Graph
                    ' refuses the move.
                    Directory.CreateDirectory(target)
                    If File.Exists(readMark) Then File.Move(readMark, Path.Combine(target, Path.GetFileName(readMark)))
                    File.Move(mailFile, Path.Combine(target, Path.GetFileName(mailFile)))
                    Send(response, 201, Message(Path.Combine(target, Path.GetFileName(mailFile))))
                Case "DELETE"
                    File.Delete(readMark)
                    File.Delete(mailFile)
                    Send(response, 204, Nothing)
                Case Else
                    Send(response, 405, Nothing)
            End Select
        End If
    End Sub

    ''' <summary>A field of a JSON body, its name in any case, as Graph reads them.</summary>
    Private Function Field(body As String, name As String) As Object
        Return Json.Deserialize(Of Dictionary(Of String, Object))(body).First(Function(f) f.Key.Equals(name, StringComparison.OrdinalIgnoreCase)).Value
    End Function

    Private Function Message(mailFile As String) As Dictionary(Of String, Object)
        Dim mail As MimeMessage = MimeMessage.Load(mailFile)
        ' contentType is always text here, even when content is the HTML body, where Graph reports
        ' html.
        Return New Dictionary(Of String, Object) From {
            {"id", Path.GetFileNameWithoutExtension(mailFile)},
            {"subject", mail.Subject},
            {"isRead", File.Exists(Path.ChangeExtension(mailFile, ".read"))},
            {"createdDateTime", File.GetLastWriteTimeUtc(mailFile).ToString("o")},
            {"sentDateTime", mail.Date.UtcDateTime.ToString("o")},
            {"from", Address(mail.From.Mailboxes.First())},
            {"toRecipients", mail.To.Mailboxes.Select(AddressOf Address).ToList()},
            {"body", New Dictionary(Of String, Object) From {{"contentType", "text"}, {"content", If(mail.TextBody, mail.HtmlBody)}}}}
    End Function

    Private Function Address(mailbox As MailboxAddress) As Object
        Return New Dictionary(Of String, Object) From {{"emailAddress", New Dictionary(Of String, Object) From {{"name", mailbox.Name}, {"address", mailbox.Address}}}}
    End Function

    Private Function Attachment(part As MimePart) As Object
        Using content As New MemoryStream()
            part.Content.DecodeTo(content)
            Return New Dictionary(Of String, Object) From {{"@odata.type", "#microsoft.graph.fileAttachment"}, {"name", part.FileName}, {"contentType", part.ContentType.MimeType}, {"contentBytes", Convert.ToBase64String(content.ToArray())}}
        End Using
    End Function

    Private Sub Send(response As HttpListenerResponse, status As Integer, content As Object)
        response.StatusCode = status
        If content Is Nothing Then Return
        Dim bytes As Byte() = If(TryCast(content, Byte()), Encoding.UTF8.GetBytes(Json.Serialize(content)))
        response.ContentType = If(TypeOf content Is Byte(), "application/octet-stream", "application/json")
        response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub
End Module
