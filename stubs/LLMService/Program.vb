' Stand-in for OpenAI's and Azure OpenAI's REST services, which can't be reached here. It serves
' the calls that the library makes, with its state in memory, and runs a command against itself:
'   LLMService <command> [arguments...]
' The command gets AZURE_OPENAI_ENDPOINT (this service's Azure address), HTTPS_PROXY (a CONNECT
' proxy that sends api.openai.com:443 to this service's own TLS listener and tunnels anything else
' straight on) and SSL_CERT_FILE (the existing bundle plus this service's certificate, made at
' start). Its exit code is the command's.
Module Program
    Private ReadOnly Gate As New Object()
    Private ReadOnly Threads As New Dictionary(Of String, List(Of JsonObject)) ' messages, oldest first
    Private ReadOnly Runs As New Dictionary(Of String, JsonObject)
    Private ReadOnly Files As New Dictionary(Of String, JsonObject)
    Private ReadOnly VectorStores As New Dictionary(Of String, JsonObject)
    Private ReadOnly ThreadStores As New Dictionary(Of String, String) ' thread id -> its vector store
    Private ReadOnly Words As String() = {"threads", "messages", "runs", "files", "vector_stores", "deployments", "chat", "completions"}

    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: LLMService <command> [arguments...]")
            Return 2
        End If
        Dim certificate = CreateCertificate()
        Dim builder = WebApplication.CreateBuilder()
        builder.Logging.ClearProviders()
        builder.WebHost.ConfigureKestrel(Sub(options)
                                             options.Listen(IPAddress.Loopback, 0)
                                             options.Listen(IPAddress.Loopback, 0, Sub(listen) listen.UseHttps(certificate))
                                         End Sub)
        Dim app = builder.Build()
        app.Run(AddressOf HandleAsync)
        app.StartAsync().Wait()
        Dim plainUrl = app.Urls.First(Function(url) url.StartsWith("http:"))
        Dim tlsPort = New Uri(app.Urls.First(Function(url) url.StartsWith("https:"))).Port

        Dim proxy As New TcpListener(IPAddress.Loopback, 0)
        proxy.Start()
        Dim proxying = ServeProxyAsync(proxy, tlsPort)

        Dim systemBundle = If(Environment.GetEnvironmentVariable("SSL_CERT_FILE"), "/etc/ssl/certs/ca-certificates.crt")
        Dim bundle = Path.Combine(Path.GetTempPath(), $"llmservice-{Environment.ProcessId}.pem")
        File.WriteAllText(bundle, If(File.Exists(systemBundle), File.ReadAllText(systemBundle), "") & vbLf & certificate.ExportCertificatePem() & vbLf)

        Dim start As New ProcessStartInfo(args(0))
        For Each argument In args.Skip(1)
            start.ArgumentList.Add(argument)
        Next
        start.Environment("AZURE_OPENAI_ENDPOINT") = plainUrl & "/openai/"
        start.Environment("HTTPS_PROXY") = $"http://127.0.0.1:{CType(proxy.LocalEndpoint, IPEndPoint).Port}"
        start.Environment("SSL_CERT_FILE") = bundle
        Using command = Process.Start(start)
            command.WaitForExit()
            File.Delete(bundle)
            Return command.ExitCode
        End Using
    End Function

    Private Function CreateCertificate() As X509Certificate2
        Using key = RSA.Create(2048)
            Dim request As New CertificateRequest("CN=api.openai.com", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Dim names As New SubjectAlternativeNameBuilder()
            names.AddDnsName("api.openai.com")
            request.CertificateExtensions.Add(names.Build())
            request.CertificateExtensions.Add(New X509EnhancedKeyUsageExtension(New OidCollection From {New Oid("1.3.6.1.5.5.7.3.1")}, False))
            Using certificate = request.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddDays(7))
                Return X509CertificateLoader.LoadPkcs12(certificate.Export(X509ContentType.Pfx), Nothing)
            End Using
        End Using
    End Function

    Private Async Function ServeProxyAsync(listener As TcpListener, tlsPort As Integer) As Task
        Do
            Dim client = Await listener.AcceptTcpClientAsync()
            Dim tunnelling = TunnelAsync(client, tlsPort)
        Loop
    End Function

    Private Async Function TunnelAsync(accepted As TcpClient, tlsPort As Integer) As Task
        Using client = accepted, upstream As New TcpClient()
            Try
                Dim stream = client.GetStream()
                Dim head As New StringBuilder()
                Dim one(0) As Byte
                Do Until head.ToString().EndsWith(vbCrLf & vbCrLf)
                    If Await stream.ReadAsync(one, 0, 1) = 0 Then Return
                    head.Append(ChrW(one(0)))
                Loop
                Dim target = head.ToString().Split(" "c) ' CONNECT host:port HTTP/1.1
                Dim separator = target(1).LastIndexOf(":"c)
                Dim host = target(1).Substring(0, separator)
                If target(0) <> "CONNECT" Then
                    Await stream.WriteAsync(Encoding.ASCII.GetBytes("HTTP/1.1 405 Method Not Allowed" & vbCrLf & vbCrLf))
                    Return
                ElseIf host = "api.openai.com" Then
                    Await upstream.ConnectAsync(IPAddress.Loopback, tlsPort)
                Else
                    Await upstream.ConnectAsync(host, CInt(target(1).Substring(separator + 1)))
                End If
                Await stream.WriteAsync(Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf))
                Dim upstreamStream = upstream.GetStream()
                Await Task.WhenAny(stream.CopyToAsync(upstreamStream), upstreamStream.CopyToAsync(stream))
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException
            End Try
        End Using
    End Function

    Private Async Function HandleAsync(context As HttpContext) As Task
        Dim request = context.Request
        Dim path = request.Path.Value
        Dim azure = path.StartsWith("/openai/")
        Dim authorization = request.Headers.Authorization.ToString()
        Dim key = If(azure, request.Headers("api-key").ToString(), If(authorization.StartsWith("Bearer"), authorization.Substring(6).Trim(), ""))
        Dim answer As (Status As Integer, Body As JsonNode)
        ' Any non-empty key is accepted here, whereas OpenAI and Azure OpenAI reject unknown keys
        ' with 401; only an empty or missing key fails.
        If key = "" Then
            answer = Fail(401, "Incorrect or missing API key.")
        ElseIf If(azure, Not request.Query.ContainsKey("api-version"), Not path.StartsWith("/v1/")) Then
            answer = Fail(404, "Resource not found.")
        Else
            Try
                Dim form As IFormCollection = Nothing
                Dim body As JsonNode = Nothing
                If request.HasFormContentType Then
                    form = Await request.ReadFormAsync()
                Else
                    Dim text = Await New StreamReader(request.Body).ReadToEndAsync()
                    If text <> "" Then body = JsonNode.Parse(text)
                End If
                SyncLock Gate
                    answer = Route(request.Method, path.Substring(If(azure, 8, 4)).Split("/"c), body, form)
                End SyncLock
            Catch ex As Exception When TypeOf ex Is Text.Json.JsonException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is NullReferenceException
                answer = Fail(400, "Invalid request body: " & ex.Message)
            End Try
        End If
        context.Response.StatusCode = answer.Status
        context.Response.ContentType = "application/json"
        Await context.Response.WriteAsync(answer.Body.ToJsonString())
    End Function

    Private Function Route(method As String, parts As String(), body As JsonNode, form As IFormCollection) As (Integer, JsonNode)
        Dim shape = method & " " & String.Join("/", parts.Select(Function(part) If(Words.Contains(part), part, "*")))
        Dim thread As List(Of JsonObject) = Nothing
        If parts(0) = "threads" AndAlso parts.Length > 1 AndAlso Not Threads.TryGetValue(parts(1), thread) Then
            Return Fail(404, $"No thread found with id '{parts(1)}'.")
        End If
        Select Case shape
            Case "POST threads"
                Dim id = NewId("thread_")
                Threads(id) = New List(Of JsonObject)
                Return (200, New JsonObject From {{"id", id}, {"object", "thread"}, {"created_at", Timestamp()}})
            Case "POST threads/*/messages"
                Return AddMessage(parts(1), thread, body)
            Case "GET threads/*/messages"
                ' All messages come back in one page with has_more false, whereas the real list
                ' endpoint returns at most 20 by default and pages the rest.
                Dim newestFirst = thread.AsEnumerable().Reverse().Select(Function(message) message.DeepClone()).ToArray()
                Return (200, New JsonObject From {{"object", "list"}, {"data", New JsonArray(newestFirst)}, {"has_more", False}})
            Case "GET threads/*/messages/*"
                Dim message = thread.FirstOrDefault(Function(m) m("id").ToString() = parts(3))
                Return If(message Is Nothing, Fail(404, $"No message found with id '{parts(3)}'."), (200, message.DeepClone()))
            Case "POST threads/*/runs"
                Dim assistant = body?("assistant_id")?.ToString()
                If String.IsNullOrEmpty(assistant) Then Return Fail(400, "Missing required parameter: 'assistant_id'.")
                ' The assistant id is taken as given, whereas the real service answers 404 for an
                ' unknown assistant. A run without a model gets gpt-4o here rather than the
                ' assistant's model.
                Dim run As New JsonObject From {{"id", NewId("run_")}, {"object", "thread.run"}, {"created_at", Timestamp()}, {"thread_id", parts(1)},
                                                {"assistant_id", assistant}, {"model", If(body("model")?.ToString(), "gpt-4o")}, {"status", "queued"}}
                Runs(run("id").ToString()) = run
                Return (200, run.DeepClone())
            Case "GET threads/*/runs/*"
                Dim run As JsonObject = Nothing
                If Not Runs.TryGetValue(parts(3), run) OrElse run("thread_id").ToString() <> parts(1) Then Return Fail(404, $"No run found with id '{parts(3)}'.")
                ' A queued run is finished in one step on its first poll, so it never reports
                ' in_progress and never advances unless fetched. The real service works runs on
                ' its own whether or not anyone polls.
                If run("status").ToString() = "queued" Then CompleteRun(run, thread)
                Return (200, run.DeepClone())
            Case "POST files"
                Dim upload = form?.Files("file")
                Dim purpose = form?("purpose").ToString()
                If upload Is Nothing OrElse String.IsNullOrEmpty(purpose) Then Return Fail(400, "A file and a purpose are required.")
                Dim file As New JsonObject From {{"id", NewId("file-")}, {"object", "file"}, {"bytes", upload.Length}, {"created_at", Timestamp()},
                                                 {"filename", upload.FileName}, {"purpose", purpose}, {"status", "processed"}}
                Files(file("id").ToString()) = file
                Return (200, file.DeepClone())
            Case "GET files/*", "DELETE files/*"
                If Not Files.ContainsKey(parts(1)) Then Return Fail(404, $"No such File object: {parts(1)}")
                If method = "GET" Then Return (200, Files(parts(1)).DeepClone())
                Files.Remove(parts(1))
                Return (200, New JsonObject From {{"id", parts(1)}, {"object", "file"}, {"deleted", True}})
            Case "GET vector_stores"
                ' Every vector store is listed at once with has_more false, where the real
                ' endpoint pages them.
                Dim stores = VectorStores.Values.Select(Function(store) store.DeepClone()).ToArray()
                Return (200, New JsonObject From {{"object", "list"}, {"data", New JsonArray(stores)}, {"has_more", False}})
            Case "DELETE vector_stores/*"
                If Not VectorStores.Remove(parts(1)) Then Return Fail(404, $"No vector store found with id '{parts(1)}'.")
                Return (200, New JsonObject From {{"id", parts(1)}, {"object", "vector_store.deleted"}, {"deleted", True}})
            Case "POST chat/completions", "POST deployments/*/chat/completions"
                Return ChatCompletion(If(parts(0) = "deployments", parts(1), body?("model")?.ToString()), body)
        End Select
        Return Fail(404, $"Unknown request: {shape}")
    End Function

    Private Function AddMessage(threadId As String, thread As List(Of JsonObject), body As JsonNode) As (Integer, JsonNode)
        Dim role = body?("role")?.ToString()
        Dim content = body?("content")?.ToString()
        If (role <> "user" AndAlso role <> "assistant") OrElse String.IsNullOrEmpty(content) Then
            Return Fail(400, "A message needs the role user or assistant and a content.")
        End If
        Dim attachments = If(body("attachments")?.AsArray(), New JsonArray())
        Dim unknown = attachments.FirstOrDefault(Function(attachment) Not Files.ContainsKey(If(attachment("file_id")?.ToString(), "")))
        If unknown IsNot Nothing Then Return Fail(404, $"No such File object: {unknown("file_id")}")
        For Each attachment In attachments
            If If(attachment("tools")?.AsArray().Any(Function(tool) tool("type")?.ToString() = "file_search"), False) Then
                AddToThreadStore(threadId, attachment("file_id").ToString())
            End If
        Next
        Dim message = NewMessage(threadId, role, content, attachments.DeepClone())
        thread.Add(message)
        Return (200, message.DeepClone())
    End Function

    ''' <summary>The service puts a file that a message gives to file_search into the thread's vector store.</summary>
    Private Sub AddToThreadStore(threadId As String, fileId As String)
        Dim storeId As String = Nothing
        If Not ThreadStores.TryGetValue(threadId, storeId) OrElse Not VectorStores.ContainsKey(storeId) Then
            storeId = NewId("vs_")
            ThreadStores(threadId) = storeId
            VectorStores(storeId) = New JsonObject From {{"id", storeId}, {"object", "vector_store"}, {"created_at", Timestamp()}, {"name", $"Vector store for {threadId}"},
                                                         {"status", "completed"}, {"file_ids", New JsonArray()}}
        End If
        VectorStores(storeId)("file_ids").AsArray().Add(fileId)
    End Sub

    ''' <summary>Answers the thread's last user message, naming the files attached to it.</summary>
    Private Sub CompleteRun(run As JsonObject, thread As List(Of JsonObject))
        Dim question = thread.LastOrDefault(Function(message) message("role").ToString() = "user")
        If question Is Nothing Then
            run("status") = "failed"
            run("last_error") = New JsonObject From {{"code", "invalid_prompt"}, {"message", "The thread has no user message."}}
            Return
        End If
        Dim names = question("attachments").AsArray().Select(Function(attachment) attachment("file_id").ToString()).
            Select(Function(id) If(Files.ContainsKey(id), Files(id)("filename").ToString(), id)).ToList()
        ' The reply only quotes the question and names the attached files; no model writes it.
        Dim reply = $"Answer to ""{question("content")(0)("text")("value")}"""
        If names.Count > 0 Then reply &= $", read from {String.Join(", ", names)}"
        Dim answer = NewMessage(run("thread_id").ToString(), "assistant", reply & ".", New JsonArray())
        answer("run_id") = run("id").ToString()
        thread.Add(answer)
        run("status") = "completed"
    End Sub

    Private Function ChatCompletion(model As String, body As JsonNode) As (Integer, JsonNode)
        Dim messages = body?("messages")?.AsArray()
        If String.IsNullOrEmpty(model) OrElse messages Is Nothing OrElse messages.Count = 0 Then
            Return Fail(400, "A model and a non-empty messages array are required.")
        End If
        Dim texts As New List(Of String)
        Dim images = 0
        For Each message In messages
            If TypeOf message("content") Is JsonValue Then
                texts.Add(message("content").ToString())
                Continue For
            End If
            For Each part In message("content").AsArray()
                If part("type")?.ToString() = "text" Then
                    texts.Add(part("text").ToString())
                ElseIf part("type")?.ToString() = "image_url" Then
                    If Not IsBase64DataUrl(part("image_url")?("url")?.ToString()) Then Return Fail(400, "Each image_url must be a data: URL with valid base64 content.")
                    images += 1
                End If
            Next
        Next
        ' The answer is built from the request itself, by counting images and joining texts, and
        ' the model or deployment name is never checked. The real service answers with generated
        ' text and rejects unknown models.
        Dim answer As New JsonObject From {{"role", "assistant"}, {"content", $"Read {images} image(s) with the text: {String.Join(" ", texts)}"}}
        Dim choice As New JsonObject From {{"index", 0}, {"message", answer}, {"finish_reason", "stop"}}
        Return (200, New JsonObject From {{"id", NewId("chatcmpl-")}, {"object", "chat.completion"}, {"created", Timestamp()}, {"model", model}, {"choices", New JsonArray(choice)}})
    End Function

    Private Function IsBase64DataUrl(url As String) As Boolean
        Const marker = ";base64,"
        If url Is Nothing OrElse Not url.StartsWith("data:") OrElse Not url.Contains(marker) Then Return False
        Try
            Return Convert.FromBase64String(url.Substring(url.IndexOf(marker) + marker.Length)).Length > 0
        Catch ex As FormatException
            Return False
        End Try
    End Function

    Private Function NewMessage(threadId As String, role As String, text As String, attachments As JsonNode) As JsonObject
        Dim textPart As New JsonObject From {{"type", "text"}, {"text", New JsonObject From {{"value", text}, {"annotations", New JsonArray()}}}}
        Return New JsonObject From {{"id", NewId("msg_")}, {"object", "thread.message"}, {"created_at", Timestamp()}, {"thread_id", threadId},
                                    {"role", role}, {"content", New JsonArray(textPart)}, {"attachments", attachments}}
    End Function

    Private Function Fail(status As Integer, message As String) As (Integer, JsonNode)
        Dim errorType = If(status = 401, "invalid_api_key", "invalid_request_error")
        Return (status, New JsonObject From {{"error", New JsonObject From {{"message", message}, {"type", errorType}}}})
    End Function

    Private Function NewId(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 24)
    End Function

    Private Function Timestamp() As Long
        Return DateTimeOffset.UtcNow.ToUnixTimeSeconds()
    End Function
End Module
