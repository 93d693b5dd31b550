' Stand-in for Google Drive and its token sign-in, which can't be had here. Usage: DriveStandIn PREFIX FOLDER
' (e.g. http://127.0.0.1:8765/ ./drive). It gives a new token at the key file's token_uri (PREFIX & "token"),
' takes resumable uploads only with a token that it gave (else 401), and writes each uploaded file into
' FOLDER under the name in its metadata.
Module Program
    Private ReadOnly Tokens As New HashSet(Of String)
    Private ReadOnly Uploads As New Dictionary(Of String, (Name As String, Data As MemoryStream))

    Sub Main(args As String())
        Dim listener As New Net.HttpListener()
        listener.Prefixes.Add(args(0))
        listener.Start()
        Do
            Dim context = listener.GetContext()
            Dim request = context.Request
            If request.Url.AbsolutePath = "/token" Then
                Dim token = Guid.NewGuid().ToString("N")
                Tokens.Add(token)
                Reply(context, 200, New JObject(New JProperty("access_token", token), New JProperty("token_type", "Bearer"), New JProperty("expires_in", 3600)))
            ElseIf Not Tokens.Contains(If(request.Headers("Authorization"), "").Replace("Bearer ", "")) Then
                Reply(context, 401, New JObject())
            ElseIf request.HttpMethod = "POST" Then
                'Start of an upload: its metadata, gzip-compressed, gets the address of its session.
                Dim body = request.InputStream
                If request.Headers("Content-Encoding") = "gzip" Then body = New Compression.GZipStream(body, Compression.CompressionMode.Decompress)
                Dim id = Guid.NewGuid().ToString("N")
                Uploads(id) = (CStr(JObject.Parse(New StreamReader(body).ReadToEnd())("name")), New MemoryStream())
                context.Response.AddHeader("Location", args(0) & "upload/" & id)
                Reply(context, 200, New JObject())
            Else
                'A chunk, with Content-Range: bytes FIRST-LAST/TOTAL.
                Dim id = request.Url.Segments.Last()
                request.InputStream.CopyTo(Uploads(id).Data)
                Dim range = Text.RegularExpressions.Regex.Match(request.Headers("Content-Range"), "(\d+)-(\d+)/(\d+)").Groups
                If CLng(range(2).Value) + 1 < CLng(range(3).Value) Then
                    context.Response.AddHeader("Range", "bytes=0-" & range(2).Value)
                    Reply(context, 308, New JObject())
                Else
                    Dim target = Path.Combine(args(1), Uploads(id).Name)
                    File.WriteAllBytes(target & ".part", Uploads(id).Data.ToArray())
                    File.Move(target & ".part", target)
                    Reply(context, 200, New JObject(New JProperty("id", id), New JProperty("name", Uploads(id).Name)))
                End If
            End If
        Loop
    End Sub

    Private Sub Reply(context As Net.HttpListenerContext, status As Integer, json As JObject)
        Dim bytes = Text.Encoding.UTF8.GetBytes(json.ToString())
        context.Response.StatusCode = status
        context.Response.ContentType = "application/json"
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub
End Module
