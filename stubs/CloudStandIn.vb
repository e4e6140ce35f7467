' Stand-in for the cloud that the connector talks to, for runs and tests on this machine only.
' It listens on 127.0.0.1 at the port given as its argument and serves, on that one host and port:
' - a WebSocket channel server speaking the Pusher protocol: it announces each connection with a
'   fresh socket id, answers pusher:ping with pusher:pong and otherwise only reads;
' - the runtime authorization endpoint, POST /api/v2/runtime/authorize. That endpoint is a licence
'   server, so this stand-in always refuses it with 403, whatever the request holds.
' Anything else gets 404. Every request and every received frame is printed on one line.
Module CloudStandIn
    Private ReadOnly outputLock As New Object()

    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & CInt(args(0)) & "/")
        listener.Start()
        Print("listening on 127.0.0.1:" & args(0))
        Do
            Dim context = listener.GetContext()
            Task.Run(Function() HandleAsync(context))
        Loop
    End Sub

    Private Sub Print(line As String)
        SyncLock outputLock
            Console.WriteLine(line)
            Console.Out.Flush()
        End SyncLock
    End Sub

    Private Async Function HandleAsync(context As HttpListenerContext) As Task
        Dim request = context.Request
        Try
            If request.IsWebSocketRequest Then
                Print("request " & request.HttpMethod & " " & request.RawUrl & " (WebSocket upgrade)")
                Await RunChannelAsync((Await context.AcceptWebSocketAsync(Nothing)).WebSocket)
                Return
            End If

            Dim body As String
            Using reader As New IO.StreamReader(request.InputStream, Encoding.UTF8)
                body = Await reader.ReadToEndAsync()
            End Using
            Print("request " & request.HttpMethod & " " & request.RawUrl & " " & body)

            If request.HttpMethod = "POST" AndAlso request.Url.AbsolutePath = "/api/v2/runtime/authorize" Then
                Await RespondAsync(context.Response, 403, JsonSerializer.Serialize(New Dictionary(Of String, String) From {
                    {"message", "This stand-in authorizes no licence."}
                }))
            Else
                Await RespondAsync(context.Response, 404, "{""message"":""Not found.""}")
            End If
        Catch ex As Exception
            Print("error " & ex.Message)
        End Try
    End Function

    Private Async Function RespondAsync(response As HttpListenerResponse, status As Integer, body As String) As Task
        Dim bytes = Encoding.UTF8.GetBytes(body)
        response.StatusCode = status
        response.ContentType = "application/json"
        response.ContentLength64 = bytes.Length
        Await response.OutputStream.WriteAsync(bytes, 0, bytes.Length)
        response.Close()
    End Function

    Private Async Function RunChannelAsync(socket As WebSocket) As Task
        Dim socketId = Random.Shared.Next(1, Integer.MaxValue) & "." & Random.Shared.Next(1, Integer.MaxValue)
        ' As the Pusher protocol sends it, data is itself a JSON-encoded string.
        Dim data = JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
            {"socket_id", socketId}, {"activity_timeout", 120}
        })
        Await SendAsync(socket, JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
            {"event", "pusher:connection_established"}, {"data", data}
        }))
        Print("socket " & socketId & " connected")

        Dim buffer(8191) As Byte
        Dim message As New IO.MemoryStream()
        While socket.State = WebSocketState.Open
            Dim result = Await socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), Threading.CancellationToken.None)
            If result.MessageType = WebSocketMessageType.Close Then
                Exit While
            End If

            message.Write(buffer, 0, result.Count)
            If result.EndOfMessage Then
                Dim text = Encoding.UTF8.GetString(message.ToArray())
                message.SetLength(0)
                Print("frame " & socketId & " " & text)
                If EventName(text) = "pusher:ping" Then
                    Await SendAsync(socket, "{""event"":""pusher:pong"",""data"":{}}")
                End If
            End If
        End While
        Print("socket " & socketId & " closed")
    End Function

    Private Function EventName(text As String) As String
        Try
            Using document = JsonDocument.Parse(text)
                Dim value As JsonElement
                If document.RootElement.ValueKind = JsonValueKind.Object AndAlso
                   document.RootElement.TryGetProperty("event", value) AndAlso
                   value.ValueKind = JsonValueKind.String Then
                    Return value.GetString()
                End If
            End Using
        Catch ex As JsonException
        End Try
        Return String.Empty
    End Function

    Private Function SendAsync(socket As WebSocket, text As String) As Task
        Return socket.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(text)), WebSocketMessageType.Text, True, Threading.CancellationToken.None)
    End Function
End Module
