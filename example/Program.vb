' Plays the trading terminal's part: sets what the terminal sets before a start, starts the
' connector, polls it as the terminal does and stops it.
' Arguments: URL LICENCE ACCOUNT [SECONDS] [HEARTBEAT_MS] [DEBUG (1 turns debug logging on)]
Module Program
    Sub Main(args As String())
        ' With no fourth argument the run lasts 10 seconds; a fourth argument that is not a whole
        ' number makes CInt throw before anything starts.
        Dim seconds = If(args.Length > 3, CInt(args(3)), 10)
        If args.Length > 4 Then
            ' The connector reads this interval when it builds a connection's context, so it has
            ' to be set before StartListening to apply to this run.
            WebSocketServer.HeartbeatIntervalMs = CInt(args(4))
        End If
        If args.Length > 5 AndAlso args(5) = "1" Then
            ' The log is cleared before debug logging is switched on, so the file holds only this
            ' run's lines.
            WebSocketServer.ClearDebugLog()
            WebSocketServer.DebugEnabled = True
        End If

        Console.WriteLine("version " & WebSocketServer.GetVersion() & ", protocol " & WebSocketServer.GetProtocolVersion())
        ' False means the start was refused at once, for example for a missing licence or account
        ' or a URL that is not ws or wss; connecting to the host happens after this returns.
        Console.WriteLine("StartListening: " & WebSocketServer.StartListening(args(0), args(1), args(2)))

        Dim lastReport = String.Empty
        Dim watch = Stopwatch.StartNew()
        While watch.Elapsed.TotalSeconds < seconds
            ' GetAuthoritativeFeedAgeMilliseconds gives -1 while no healthy feed is known, which
            ' is what feedAgeUnknown shows.
            Dim report = WebSocketServer.GetStatus() & " code=" & WebSocketServer.GetStatusCode() &
                         " generation=" & WebSocketServer.GetSessionGeneration() &
                         " authorized=" & WebSocketServer.IsSessionAuthorized() &
                         " market=" & WebSocketServer.GetMarketAccessFlags() &
                         " feedHealthy=" & WebSocketServer.IsAuthoritativeFeedHealthy() &
                         " feedAgeUnknown=" & (WebSocketServer.GetAuthoritativeFeedAgeMilliseconds() = -1)
            ' The 250 ms loop reads the same status many times, so a line is printed only when
            ' some reading has changed.
            If report <> lastReport Then
                Console.WriteLine(report)
                lastReport = report
            End If

            Dim message = WebSocketServer.GetData()
            ' GetData returns "__EMPTY__" once its queue is empty, so each pass drains every
            ' waiting message before it sleeps.
            While message <> "__EMPTY__"
                Console.WriteLine("message " & message)
                message = WebSocketServer.GetData()
            End While
            Threading.Thread.Sleep(250)
        End While

        WebSocketServer.StopListening()
        Console.WriteLine("stopped: " & WebSocketServer.GetStatus())
    End Sub
End Module
