' Runs one WebSocket session at a time against a Pusher-style server, authorizes it over HTTP, and
' hands validated trade snapshots and status text to a caller that polls the shared getters.
' StartListening and StopListening each advance a shared generation counter under
' connectionStateLock, and every queued message, status write and timer callback checks that
' counter, so work from an older session is dropped. The handshake runs in order: socket connect,
' connection_established, HTTP authorization, session-channel subscribe, trade-channel subscribe,
' then a valid trade.sync snapshot, after which the state becomes Authorized. Heartbeat and
' deadline timers end a session through FailCurrentConnection when the server falls silent or
' stops answering.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.WebSockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization

Public Class WebSocketServer
    ''' <summary>
    ''' Reported in every status string and in the authorization information message, so the polling
    ''' caller can tell which connector build answered.
    ''' </summary>
    Private Const ConnectorVersion As String = "2.0.0.0"
    Private Const RuntimeClientVersion As String = "2.00"
    ''' <summary>
    ''' Sent as the protocol field of status and information messages; it is not sent to the server.
    ''' </summary>
    Private Const ProtocolVersion As Integer = 2
    ''' <summary>
    ''' Bound on each inbound queue; when full, the oldest entry is dropped so the newest state
    ''' survives.
    ''' </summary>
    Private Const MaxQueueDepth As Integer = 20
    ''' <summary>
    ''' Floor applied to HeartbeatIntervalMs in the ConnectionContext constructor, so a tiny or
    ''' negative setting still yields a one-second heartbeat.
    ''' </summary>
    Private Const MinimumHeartbeatIntervalMs As Integer = 1000
    ''' <summary>
    ''' The inbound silence deadline is twice the heartbeat interval but never less than this, so
    ''' short heartbeats do not cause early timeouts.
    ''' </summary>
    Private Const MinimumInboundSilenceDeadlineMs As Integer = 15000
    Private Const InboundSilenceMultiplier As Integer = 2
    ''' <summary>
    ''' Applied through a linked token to ConnectAsync only; once the socket is open, liveness is
    ''' enforced by the silence deadline instead.
    ''' </summary>
    Private Const ConnectTimeoutMs As Integer = 15000
    ''' <summary>
    ''' Time allowed from sending the session-channel subscription to completing authorization with
    ''' a valid snapshot.
    ''' </summary>
    Private Const SynchronizationHandshakeTimeoutMs As Integer = 15000
    ''' <summary>
    ''' Upper and lower clamps for the wait after a resync ping; the constructor derives the value
    ''' from half the heartbeat interval.
    ''' </summary>
    Private Const MaximumAuthoritativeResponseDeadlineMs As Integer = 15000
    Private Const MinimumAuthoritativeResponseDeadlineMs As Integer = 250
    ''' <summary>
    ''' A resync ping is requested at most once per this interval, measured from authorization or
    ''' from the previous request.
    ''' </summary>
    Private Const AuthoritativeRequestIntervalMs As Integer = 180000
    ''' <summary>
    ''' Limits on the snapshot script: record count, characters per record, symbol length, numeric
    ''' field length and total length.
    ''' </summary>
    Private Const MaximumAuthoritativeSnapshotRecords As Integer = 2000
    Private Const MaximumAuthoritativeSnapshotRecordCharacters As Integer = 384
    Private Const MaximumAuthoritativeSnapshotSymbolCharacters As Integer = 64
    Private Const MaximumAuthoritativeSnapshotDecimalCharacters As Integer = 64
    Private Const MaximumAuthoritativeSnapshotCharacters As Integer = 770001
    ''' <summary>
    ''' Ceiling on one reassembled WebSocket message, enforced by InboundMessageAccumulator before
    ''' decoding each fragment.
    ''' </summary>
    Private Const MaximumInboundMessageBytes As Integer = 1048576
    ''' <summary>
    ''' The HTTP authorization reply is capped both in bytes buffered and in decoded characters.
    ''' </summary>
    Private Const MaximumRuntimeAuthorizationResponseBytes As Long = 32768
    Private Const MaximumRuntimeAuthorizationResponseCharacters As Integer = 16384
    ''' <summary>
    ''' Length caps for auth tokens and channel names in the authorization reply.
    ''' </summary>
    Private Const MaximumAuthorizationTokenLength As Integer = 512
    Private Const MaximumAuthorizationChannelLength As Integer = 200
    ''' <summary>
    ''' Caps on the session channel data string; the byte cap is also reused to truncate rejection
    ''' detail text.
    ''' </summary>
    Private Const MaximumSessionChannelDataCharacters As Integer = 128
    Private Const MaximumSessionChannelDataBytes As Integer = 256
    ''' <summary>
    ''' The installation id is the first 16 digest bytes rendered as lowercase hex, giving this many
    ''' characters.
    ''' </summary>
    Private Const InstallationIdHexLength As Integer = 32
    ''' <summary>
    ''' Session channels must be this prefix followed by a lowercase hyphenated GUID.
    ''' </summary>
    Private Const SessionChannelPrefix As String = "presence-runtime-session."
    ''' <summary>
    ''' The only two trade channels the authorization reply may grant; the plan code decides which
    ''' one is required.
    ''' </summary>
    Private Const PrismFullTradeChannel As String = "private-trade-updates.sysavex"
    Private Const PrismStarterTradeChannel As String = "private-trade-updates.sysavex.starter-forex-v1"
    Private Const MaximumPlanCodeLength As Integer = 48
    Private Const MaximumPlanLabelLength As Integer = 64
    Private Const MaximumPlanAccountLimit As Integer = 999
    ''' <summary>
    ''' Market access bits: Forex 1, Gold 2, Crypto 4; MarketAccessAll is their union 1 Or 2 Or 4 =
    ''' 7.
    ''' </summary>
    Private Const MarketAccessForex As Integer = 1
    Private Const MarketAccessGold As Integer = 2
    Private Const MarketAccessCrypto As Integer = 4
    Private Const MarketAccessAll As Integer = 7

    ' Connection state remains the boundary between the MT5 polling loop and the WebSocket transport.
    Private Shared ReadOnly connectionStateLock As New Object()
    ''' <summary>
    ''' Control messages (errors, information) and data messages (snapshots) are queued separately
    ''' so GetData can give control text priority.
    ''' </summary>
    Private Shared ReadOnly controlMessages As New ConcurrentQueue(Of QueuedMessage)
    Private Shared ReadOnly dataMessages As New ConcurrentQueue(Of QueuedMessage)
    ''' <summary>
    ''' One client shared by all sessions; its 10 second timeout surfaces as a cancellation, which
    ''' HandleMessageAsync reports as AUTH_TIMEOUT.
    ''' </summary>
    Private Shared ReadOnly httpClient As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(10)}
    ''' <summary>
    ''' JavaScriptSerializer is shared, so every use goes through jsonLock.
    ''' </summary>
    Private Shared ReadOnly json As New JavaScriptSerializer()
    Private Shared ReadOnly jsonLock As New Object()
    ''' <summary>
    ''' Computed once when the type is initialized and reused for every authorization request.
    ''' </summary>
    Private Shared ReadOnly stableInstallationId As String = ComputeInstallationId()

    ''' <summary>
    ''' Incremented only inside BeginNewGeneration; read with Interlocked.Read so getters outside
    ''' the lock see a whole 64-bit value.
    ''' </summary>
    Private Shared connectionGeneration As Long = 0
    ''' <summary>
    ''' The context that owns the live socket; Nothing between BeginNewGeneration and a successful
    ''' publication in StartListening.
    ''' </summary>
    Private Shared currentContext As ConnectionContext = Nothing
    ''' <summary>
    ''' Always written together with currentStatus under connectionStateLock, so the code and the
    ''' text never disagree.
    ''' </summary>
    Private Shared currentState As ConnectorState = ConnectorState.Stopped
    ''' <summary>
    ''' Built by BuildStatus, so a status read before any start has the same shape as later ones.
    ''' </summary>
    Private Shared currentStatus As String = BuildStatus(ConnectorState.Stopped, 0, String.Empty)

    ''' <summary>
    ''' Only WriteDebugLog checks this flag; ClearDebugLog ignores it.
    ''' </summary>
    Public Shared DebugEnabled As Boolean = False
    ''' <summary>
    ''' Read once when StartListening builds the context, so a change applies only to the next
    ''' session.
    ''' </summary>
    Public Shared HeartbeatIntervalMs As Integer = 45000

    ''' <summary>
    ''' GetStatusCode returns these numbers, and BuildStatus writes the uppercased name, so renaming
    ''' or renumbering a member changes what the caller sees.
    ''' </summary>
    Private Enum ConnectorState
        Stopped = 0
        Connecting = 1
        TransportConnected = 2
        Authorizing = 3
        Subscribing = 4
        Authorized = 5
        Disconnected = 6
        [Error] = 7
        CredentialsRequired = 8
    End Enum

    ''' <summary>
    ''' The relative file name resolves against the process's current directory; write failures are
    ''' swallowed so logging cannot break the connection.
    ''' </summary>
    Private Shared Sub WriteDebugLog(message As String)
        If DebugEnabled Then
            Try
                File.AppendAllText("PrismConnect_Debug.log", "[" & DateTime.UtcNow.ToString("O", CultureInfo.InvariantCulture) & "] " & message & Environment.NewLine)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Truncates the log file to empty; any IO error is ignored.
    ''' </summary>
    Public Shared Sub ClearDebugLog()
        Try
            File.WriteAllText("PrismConnect_Debug.log", String.Empty)
        Catch
        End Try
    End Sub

    Public Shared Function GetVersion() As String
        Return ConnectorVersion
    End Function

    Public Shared Function GetProtocolVersion() As Integer
        Return ProtocolVersion
    End Function

    ''' <summary>
    ''' Lets the caller notice that a new session has replaced the one it was reading.
    ''' </summary>
    Public Shared Function GetSessionGeneration() As Long
        Return Interlocked.Read(connectionGeneration)
    End Function

    ''' <summary>
    ''' Falls back to Forex-only access when no context is published or the published one belongs to
    ''' an older generation.
    ''' </summary>
    Public Shared Function GetMarketAccessFlags() As Integer
        SyncLock connectionStateLock
            If currentContext Is Nothing OrElse currentContext.Generation <> Interlocked.Read(connectionGeneration) Then
                Return MarketAccessForex
            End If

            Return currentContext.GetMarketAccessFlags()
        End SyncLock
    End Function

    Public Shared Function GetStatusCode() As Integer
        ' A single locked snapshot keeps the status route free of torn state.
        SyncLock connectionStateLock
            ' The enum's numeric value, for example 5 for Authorized or 8 for CredentialsRequired.
            Return CInt(currentState)
        End SyncLock
    End Function

    Public Shared Function GetStatus() As String
        SyncLock connectionStateLock
            Return currentStatus
        End SyncLock
    End Function

    Public Shared Function IsSessionAuthorized() As Boolean
        ' Authorization is active only when the public state and current context agree.
        SyncLock connectionStateLock
            Return currentState = ConnectorState.Authorized AndAlso currentContext IsNot Nothing AndAlso currentContext.IsAuthorized()
        End SyncLock
    End Function

    Public Shared Function IsAuthoritativeFeedHealthy() As Boolean
        SyncLock connectionStateLock
            ' No generation check is needed here: a failed or stopped context stays published, but
            ' SetUnauthorized and StopTransport clear its healthy flag, so this returns False.
            Return currentContext IsNot Nothing AndAlso currentContext.IsAuthoritativeFeedHealthy()
        End SyncLock
    End Function

    Public Shared Function GetAuthoritativeFeedAgeMilliseconds() As Long
        SyncLock connectionStateLock
            ' -1 means no context; the context itself also returns -1 when it has no snapshot time
            ' recorded.
            If currentContext Is Nothing Then
                Return -1
            End If

            Return currentContext.AuthoritativeFeedAgeMilliseconds()
        End SyncLock
    End Function

    Private Shared Function IsCurrentConnection(context As ConnectionContext) As Boolean
        ' A context is current only when both the counter and object reference agree.
        If context Is Nothing Then
            Return False
        End If

        SyncLock connectionStateLock
            ' After BeginNewGeneration the counter has moved and currentContext is Nothing, so an
            ' old context fails both tests.
            Return context.Generation = Interlocked.Read(connectionGeneration) AndAlso
                   Object.ReferenceEquals(context, currentContext)
        End SyncLock
    End Function

    Private Shared Function SanitizeStatusDetail(detail As String) As String
        ' Status detail is a delimited machine token, not free form diagnostic text.
        If String.IsNullOrEmpty(detail) Then
            Return String.Empty
        End If

        ' Semicolons would split the status into extra fields and line breaks would split it into
        ' lines; for example "a;b" followed by a newline becomes "a_b ".
        Return detail.Replace(";", "_").Replace(vbCr, " ").Replace(vbLf, " ")
    End Function

    Private Shared Function BuildStatus(state As ConnectorState, generation As Long, detail As String) As String
        ' The status route returns one complete status snapshot to the MT5 bridge.
        Return "connector=" & ConnectorVersion &
               ";protocol=" & ProtocolVersion.ToString(CultureInfo.InvariantCulture) &
               ";generation=" & generation.ToString(CultureInfo.InvariantCulture) &
               ";state=" & state.ToString().ToUpperInvariant() &
               ";detail=" & SanitizeStatusDetail(detail)
    End Function

    Private Shared Sub SetStatusForGeneration(generation As Long, state As ConnectorState, detail As String)
        ' This path is used before a context exists, so it can only affect the current generation.
        SyncLock connectionStateLock
            ' StartListening calls this with the generation it began; if a newer Start or Stop has
            ' run since, the write is dropped.
            If generation <> Interlocked.Read(connectionGeneration) Then
                Return
            End If

            currentState = state
            currentStatus = BuildStatus(state, generation, detail)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Used once a context exists; both the generation and the object identity must match before
    ''' the shared status is overwritten.
    ''' </summary>
    Private Shared Sub SetStatus(context As ConnectionContext, state As ConnectorState, detail As String)
        ' Context mutations are ignored once another generation has become current.
        If context Is Nothing Then
            Return
        End If

        SyncLock connectionStateLock
            If context.Generation <> Interlocked.Read(connectionGeneration) OrElse
               Not Object.ReferenceEquals(context, currentContext) Then
                Return
            End If

            currentState = state
            currentStatus = BuildStatus(state, context.Generation, detail)
        End SyncLock
    End Sub

    Private Shared Sub SetDisconnectedIfCurrent(context As ConnectionContext)
        ' Clean shutdown may leave an error visible, but it must not erase the failure cause.
        If context Is Nothing Then
            Return
        End If

        SyncLock connectionStateLock
            If context.Generation <> Interlocked.Read(connectionGeneration) OrElse
               Not Object.ReferenceEquals(context, currentContext) Then
                Return
            End If

            ' Error and Stopped already describe why the session ended, so the generic
            ' RECEIVE_LOOP_ENDED only replaces transitional states such as Connecting or
            ' Authorized.
            If currentState = ConnectorState.Error OrElse currentState = ConnectorState.Stopped Then
                Return
            End If

            currentState = ConnectorState.Disconnected
            currentStatus = BuildStatus(ConnectorState.Disconnected, context.Generation, "RECEIVE_LOOP_ENDED")
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each queued string carries the generation it was produced for, so GetData can skip leftovers
    ''' from an older session.
    ''' </summary>
    Private NotInheritable Class QueuedMessage
        Public ReadOnly Generation As Long
        Public ReadOnly Value As String

        Public Sub New(generationValue As Long, messageValue As String)
            Generation = generationValue
            Value = messageValue
        End Sub
    End Class

    Private Shared Sub ClearQueueLocked(queue As ConcurrentQueue(Of QueuedMessage))
        ' The connection-state lock must already be held by the caller.
        Dim discarded As QueuedMessage = Nothing
        ' The empty loop body is intentional: TryDequeue in the condition removes one item per
        ' pass until it returns False on an empty queue.
        Do
        Loop While queue.TryDequeue(discarded)
    End Sub

    Private Shared Sub ClearInboundQueuesLocked()
        ' Every connection generation starts with empty control and data queues.
        ClearQueueLocked(controlMessages)
        ClearQueueLocked(dataMessages)
    End Sub

    Private Shared Sub EnqueueLocked(queue As ConcurrentQueue(Of QueuedMessage), message As String, generation As Long)
        ' The fixed bound preserves the newest inbound state without growing unboundedly.
        While queue.Count >= MaxQueueDepth
            Dim discarded As QueuedMessage = Nothing
            queue.TryDequeue(discarded)
        End While

        queue.Enqueue(New QueuedMessage(generation, message))
    End Sub

    Private Shared Sub EnqueueMessage(message As String, generation As Long, isControlMessage As Boolean)
        ' A generation check under the lock prevents stale messages from entering a newer session.
        If String.IsNullOrWhiteSpace(message) Then
            Return
        End If

        SyncLock connectionStateLock
            ' A stale generation is rejected inside the same lock that BeginNewGeneration uses to
            ' clear the queues, so a late message cannot slip in after the clear.
            If generation <> Interlocked.Read(connectionGeneration) Then
                Return
            End If

            ' Data queue then holds at most one unread snapshot, since each new one empties it
            ' first; control messages are only bounded by MaxQueueDepth.
            If Not isControlMessage Then
                ' Each authoritative payload supersedes older unread trade payloads.
                ClearQueueLocked(dataMessages)
            End If

            EnqueueLocked(If(isControlMessage, controlMessages, dataMessages), message, generation)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns one message per call: all control entries are tried before any data entry, so with
    ''' an error and a snapshot queued, the first call yields the error, the next the snapshot, then
    ''' the __EMPTY__ sentinel.
    ''' </summary>
    Public Shared Function GetData() As String
        ' Control messages take priority over payloads so handshake errors are not delayed.
        SyncLock connectionStateLock
            Dim generation = Interlocked.Read(connectionGeneration)
            Dim queued As QueuedMessage = Nothing

            While controlMessages.TryDequeue(queued)
                ' Entries from another generation or with empty text are discarded as they are
                ' dequeued and the loop moves on to the next one.
                If queued IsNot Nothing AndAlso queued.Generation = generation AndAlso Not String.IsNullOrEmpty(queued.Value) Then
                    Return queued.Value
                End If
            End While

            While dataMessages.TryDequeue(queued)
                If queued IsNot Nothing AndAlso queued.Generation = generation AndAlso Not String.IsNullOrEmpty(queued.Value) Then
                    Return queued.Value
                End If
            End While
        End SyncLock

        ' Sentinel for an empty queue; real messages are never blank because EnqueueMessage
        ' rejects them.
        Return "__EMPTY__"
    End Function

    Private Shared Function BeginNewGeneration(state As ConnectorState, detail As String) As Long
        ' Advancing the generation invalidates every callback and task from the old session.
        Dim obsoleteContext As ConnectionContext = Nothing
        Dim generation As Long

        SyncLock connectionStateLock
            ' The old context is detached and the counter advanced atomically with the queue clear
            ' and the status write, so no reader sees the new generation with old messages.
            obsoleteContext = currentContext
            currentContext = Nothing
            generation = Interlocked.Increment(connectionGeneration)
            ClearInboundQueuesLocked()
            currentState = state
            currentStatus = BuildStatus(state, generation, detail)
        End SyncLock

        ' Teardown runs after the lock is released because it disposes timers and aborts the
        ' socket, which should not happen while status readers wait on the lock.
        If obsoleteContext IsNot Nothing Then
            obsoleteContext.StopTransport()
        End If

        Return generation
    End Function

    Public Shared Function StartListening(url As String, license As String, account As String) As Boolean
        ' HttpClient stays reusable; generation isolation prevents late messages from crossing sessions.
        Dim generation = BeginNewGeneration(ConnectorState.Connecting, "STARTING")
        Dim context As ConnectionContext = Nothing

        Try
            ' Missing credentials report CredentialsRequired and queue an error but never create a
            ' socket.
            If String.IsNullOrWhiteSpace(license) OrElse String.IsNullOrWhiteSpace(account) Then
                SetStatusForGeneration(generation, ConnectorState.CredentialsRequired, "LICENSE_OR_ACCOUNT_MISSING")
                EnqueueMessage("ERROR: License key and MT5 account are required.", generation, True)
                Return False
            End If

            ' A relative or malformed URL throws here and is reported as START_FAILED by the catch
            ' below.
            Dim parsedUri As New Uri(url, UriKind.Absolute)
            If parsedUri.Scheme <> "ws" AndAlso parsedUri.Scheme <> "wss" Then
                Throw New UriFormatException("WebSocket URL must use ws or wss.")
            End If

            context = New ConnectionContext(generation, parsedUri, license, account, HeartbeatIntervalMs)
            Dim published As Boolean = False

            ' Only a context that won publication may be owned by the status route.
            SyncLock connectionStateLock
                If generation = Interlocked.Read(connectionGeneration) Then
                    currentContext = context
                    published = True
                End If
            End SyncLock

            If Not published Then
                ' The unpublished context already owns a ClientWebSocket and a cancellation
                ' source, so it is torn down here.
                context.StopTransport()
                Return False
            End If

            ' Not awaited; ConnectAndRunAsync catches its own failures and reports them through
            ' the status and queues, and True only means the attempt was started.
            Task.Run(Function() ConnectAndRunAsync(context))
            Return True
        Catch ex As Exception
            WriteDebugLog("Connector start failed: " & ex.Message)
            ' Once the context is published, failure goes through FailCurrentConnection so its
            ' transport is also torn down; before that, only the status for this generation is
            ' written.
            If context IsNot Nothing Then
                FailCurrentConnection(context, "START_FAILED", "ERROR: Connection to SysaVex cloud servers failed.")
            Else
                SetStatusForGeneration(generation, ConnectorState.[Error], "START_FAILED")
                EnqueueMessage("ERROR: Connection to SysaVex cloud servers failed.", generation, True)
            End If

            Return False
        End Try
    End Function

    ''' <summary>
    ''' The OperationCanceledException it throws is caught silently by the async callers, so an
    ''' obsolete session ends without publishing an error.
    ''' </summary>
    Private Shared Sub ThrowIfObsolete(context As ConnectionContext)
        ' Async methods call this at every network and parsing boundary.
        If context Is Nothing OrElse context.Token.IsCancellationRequested OrElse
           Not IsCurrentConnection(context) Then
            Throw New OperationCanceledException()
        End If
    End Sub

    Private Shared Sub FailCurrentConnection(context As ConnectionContext, detailCode As String, clientMessage As String)
        ' Only the first current failure publishes an error and transport teardown.
        If IsCurrentConnection(context) AndAlso context.TryBeginFailure() Then
            context.SetUnauthorized()
            SetStatus(context, ConnectorState.[Error], detailCode)
            EnqueueMessage(clientMessage, context.Generation, True)
            context.StopTransport()
        End If
    End Sub

    ''' <summary>
    ''' Called when the context reports a completed handshake; it republishes that snapshot through
    ''' TryPublishAuthorization and, on success, disposes the synchronization deadline timer so it
    ''' cannot fail the session later.
    ''' </summary>
    Private Shared Function PublishCompletedAuthorization(context As ConnectionContext, authoritativeSnapshot As String) As Boolean
        If context Is Nothing OrElse Not IsValidAuthoritativeSnapshotPayload(authoritativeSnapshot) Then
            Return False
        End If

        Dim informationMessage = BuildAuthorizationInformation(context.Generation)
        If TryPublishAuthorization(context.Generation, informationMessage, authoritativeSnapshot) Then
            context.CancelSynchronizationDeadline()
            Return True
        End If

        ' If publication loses to a generation change or a cleared flag, the context is made
        ' unauthorized so it cannot stay half-authorized.
        context.SetUnauthorized()
        Return False
    End Function

    Private Shared Function BuildAuthorizationInformation(generation As Long) As String
        Return "INFORMATION: License validated successfully. connector=" & ConnectorVersion &
               ";protocol=" & ProtocolVersion.ToString(CultureInfo.InvariantCulture) &
               ";generation=" & generation.ToString(CultureInfo.InvariantCulture)
    End Function

    Private Shared Function TryPublishAuthorization(generation As Long, informationMessage As String, initialPayload As String) As Boolean
        If Not IsValidAuthoritativeSnapshotPayload(initialPayload) Then
            Return False
        End If

        ' State, status, the information message and the first snapshot are all published under
        ' one lock, so a poller sees either none of them or all of them.
        SyncLock connectionStateLock
            ' The active context must still match before authorization becomes visible.
            If generation <> Interlocked.Read(connectionGeneration) Then
                Return False
            End If

            ' The context's own flags are rechecked because a deadline or failure may have cleared
            ' authorization between the handshake and this point.
            If currentContext Is Nothing OrElse currentContext.Generation <> generation OrElse
               currentContext.Token.IsCancellationRequested OrElse Not currentContext.IsAuthorized() Then
                Return False
            End If

            currentState = ConnectorState.Authorized
            currentStatus = BuildStatus(ConnectorState.Authorized, generation, "PRIVATE_CHANNEL_SYNCHRONIZED")
            EnqueueLocked(controlMessages, informationMessage, generation)
            EnqueueLocked(dataMessages, initialPayload, generation)
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' The payload format is !record|record|...! with eight comma-separated fields per record:
    ''' ticket, symbol, buy or sell, volume, open price, profitLoss, swap and a time; the special
    ''' body [none] means no records.
    ''' </summary>
    Private Shared Function IsValidAuthoritativeSnapshotPayload(payload As String) As Boolean
        If String.IsNullOrWhiteSpace(payload) OrElse
           payload.Length > MaximumAuthoritativeSnapshotCharacters Then
            Return False
        End If

        ' The cloud snapshot is an AutoTrade Web script, so delimiters are part of its contract.
        Dim normalizedPayload = TrimSnapshotSpaces(payload)
        ' For example, "  ![none]!  " trims to ![none]! and is accepted, while ![none] without the
        ' closing mark is rejected.
        If normalizedPayload.Length < 3 OrElse normalizedPayload(0) <> "!"c OrElse
           normalizedPayload(normalizedPayload.Length - 1) <> "!"c Then
            Return False
        End If

        Dim body = normalizedPayload.Substring(1, normalizedPayload.Length - 2)
        If String.Equals(body, "[none]", StringComparison.Ordinal) Then
            ' AutoTrade Web uses this token for a healthy account without open trades.
            Return True
        End If

        ' After the outer marks are removed, another exclamation mark or a double quote anywhere
        ' in the body is rejected, so one payload cannot hold two scripts or quoted text.
        If body.Length = 0 OrElse body.IndexOf("!"c) >= 0 OrElse body.IndexOf(""""c) >= 0 Then
            Return False
        End If

        Dim records = body.Split("|"c)
        ' Split always returns at least one element, so the zero check only guards the record
        ' limit; for example a|b|c gives three records, and a|| gives an empty record that fails
        ' below.
        If records.Length = 0 OrElse records.Length > MaximumAuthoritativeSnapshotRecords Then
            Return False
        End If

        ' Ticket numbers must be unique across the whole payload; a repeated ticket rejects it.
        Dim tickets As New HashSet(Of Long)()
        For Each record In records
            If record.Length = 0 OrElse record.Length > MaximumAuthoritativeSnapshotRecordCharacters Then
                Return False
            End If

            Dim fields = record.Split(","c)
            ' Exactly eight fields per record; a symbol containing a comma would change the count
            ' and be rejected.
            If fields.Length <> 8 Then
                Return False
            End If

            For index = 0 To fields.Length - 1
                fields(index) = TrimSnapshotSpaces(fields(index))
            Next

            Dim ticket As Long
            Dim volume As Double
            Dim openPrice As Double
            Dim profitLoss As Double
            Dim swap As Double

            ' Ticket, symbol, side and time are checked first; the side is compared
            ' case-insensitively, so BUY and Sell both pass.
            If Not TryParsePositiveLongStrict(fields(0), ticket) OrElse
               Not tickets.Add(ticket) OrElse Not IsValidSnapshotSymbol(fields(1)) OrElse
               (Not String.Equals(fields(2), "buy", StringComparison.OrdinalIgnoreCase) AndAlso
                Not String.Equals(fields(2), "sell", StringComparison.OrdinalIgnoreCase)) OrElse
               Not TryParseAuthoritativeSnapshotTime(fields(7)) Then
                Return False
            End If

            ' Volume and open price must be greater than zero, and the profitLoss and swap fields
            ' must be zero or more, each after the strict decimal check.
            If Not TryParseFiniteDecimal(fields(3), volume) OrElse volume <= 0.0 OrElse
               Not TryParseFiniteDecimal(fields(4), openPrice) OrElse openPrice <= 0.0 OrElse
               Not TryParseFiniteDecimal(fields(5), profitLoss) OrElse profitLoss < 0.0 OrElse
               Not TryParseFiniteDecimal(fields(6), swap) OrElse swap < 0.0 Then
                Return False
            End If
        Next

        Return True
    End Function

    Private Shared Function IsValidSnapshotSymbol(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) OrElse
           value.Length > MaximumAuthoritativeSnapshotSymbolCharacters Then
            Return False
        End If

        ' The accepted range 32 to 126 is printable ASCII including the space, so EURUSD passes
        ' but a tab or an accented letter does not.
        For Each symbolCharacter In value
            ' The bridge consumes symbols without JSON decoding, so controls and non-ASCII characters are rejected.
            Dim characterValue = AscW(symbolCharacter)
            If characterValue < 32 OrElse characterValue > 126 Then
                Return False
            End If
        Next

        Return True
    End Function

    Private Shared Function TrimSnapshotSpaces(value As String) As String
        ' Ordinary spaces are ignored, but other control characters remain rejected content.
        If value Is Nothing Then
            Return String.Empty
        End If

        ' Only the space character is trimmed; a tab next to a field stays in the value and makes
        ' the strict parsers reject it.
        Return value.Trim(" "c)
    End Function

    Private Shared Function TryParsePositiveLongStrict(value As String, ByRef parsed As Long) As Boolean
        parsed = 0
        Dim normalizedValue = TrimSnapshotSpaces(value)
        ' Long.MaxValue has 19 digits, so longer input cannot fit; 19-digit values above the
        ' maximum still fail in Long.TryParse.
        If normalizedValue.Length = 0 OrElse normalizedValue.Length > 19 Then
            Return False
        End If

        ' Digits only: no sign, spaces or separators, so -5 and 1,000 fail, while 007 passes and
        ' parses as 7.
        For Each numericCharacter In normalizedValue
            If numericCharacter < "0"c OrElse numericCharacter > "9"c Then
                Return False
            End If
        Next

        ' Zero is rejected after parsing, so 0 and 000 are not valid tickets.
        Return Long.TryParse(normalizedValue, NumberStyles.None, CultureInfo.InvariantCulture, parsed) AndAlso
               parsed > 0
    End Function

    ''' <summary>
    ''' Accepts an optional sign, digits with at most one decimal point, and an optional exponent;
    ''' for example 1.5e-3 passes, while 1e, e5, 0x1F and 1,5 fail.
    ''' </summary>
    Private Shared Function TryParseFiniteDecimal(value As String, ByRef parsed As Double) As Boolean
        ' Decimal mode rejects hexadecimal, separators and symbols before parsing.
        parsed = 0
        Dim normalizedValue = TrimSnapshotSpaces(value)
        If normalizedValue.Length = 0 OrElse normalizedValue.Length > MaximumAuthoritativeSnapshotDecimalCharacters Then
            Return False
        End If

        Dim index = 0
        ' A leading sign is consumed once; a lone + or - leaves nothing to scan and fails at the
        ' next check.
        If normalizedValue(index) = "+"c OrElse normalizedValue(index) = "-"c Then
            index += 1
        End If

        If index >= normalizedValue.Length Then
            Return False
        End If

        Dim hasIntegerDigit = False
        Dim hasFractionDigit = False
        Dim hasExponent = False
        Dim hasExponentDigit = False

        While index < normalizedValue.Length
            Dim numericCharacter = normalizedValue(index)
            ' Every digit before the exponent sets hasIntegerDigit, including digits after the
            ' point, so .5 and 5. are both accepted.
            If numericCharacter >= "0"c AndAlso numericCharacter <= "9"c Then
                If hasExponent Then
                    hasExponentDigit = True
                Else
                    hasIntegerDigit = True
                End If
            ElseIf numericCharacter = "."c AndAlso Not hasFractionDigit AndAlso Not hasExponent Then
                hasFractionDigit = True
            ElseIf (numericCharacter = "e"c OrElse numericCharacter = "E"c) AndAlso
                   Not hasExponent AndAlso hasIntegerDigit Then
                hasExponent = True
                If index + 1 < normalizedValue.Length AndAlso
                   (normalizedValue(index + 1) = "+"c OrElse normalizedValue(index + 1) = "-"c) Then
                    index += 1
                End If

                If index + 1 >= normalizedValue.Length Then
                    Return False
                End If
            Else
                Return False
            End If

            index += 1
        End While

        ' Digits after the exponent are required, so a value ending right after the exponent
        ' letter is rejected.
        If Not hasIntegerDigit OrElse (hasExponent AndAlso Not hasExponentDigit) Then
            Return False
        End If

        ' The scanner only decides which strings reach Double.TryParse; NaN and infinity are still
        ' rejected afterwards, for example when an exponent overflows the double range.
        Return Double.TryParse(normalizedValue, NumberStyles.Float, CultureInfo.InvariantCulture, parsed) AndAlso
               Not Double.IsNaN(parsed) AndAlso Not Double.IsInfinity(parsed)
    End Function

    Private Shared Function TryParseAuthoritativeSnapshotTime(value As String) As Boolean
        ' The contract accepts exactly YYYY.MM.DD HH:MM:SS with positional separators.
        Dim normalizedValue = TrimSnapshotSpaces(value)
        If normalizedValue.Length <> 19 Then
            Return False
        End If

        ' Fixed positions: dots at 4 and 7, a space at 10, colons at 13 and 16, digits everywhere
        ' else, so 19 characters like YYYY.MM.DD HH:MM:SS are the only shape that passes.
        For index = 0 To normalizedValue.Length - 1
            Dim timeCharacter = normalizedValue(index)
            Select Case index
                Case 4, 7
                    If timeCharacter <> "."c Then
                        Return False
                    End If
                Case 10
                    If timeCharacter <> " "c Then
                        Return False
                    End If
                Case 13, 16
                    If timeCharacter <> ":"c Then
                        Return False
                    End If
                Case Else
                    If timeCharacter < "0"c OrElse timeCharacter > "9"c Then
                        Return False
                    End If
            End Select
        Next

        Dim parsedTime As Date
        ' The exact parse adds calendar checks the position scan cannot make, such as rejecting
        ' month 13 or day 30 of February, and the result must fall inside the range written below.
        Return DateTime.TryParseExact(normalizedValue, "yyyy.MM.dd HH:mm:ss",
                                      CultureInfo.InvariantCulture,
                                      DateTimeStyles.None,
                                      parsedTime) AndAlso
               parsedTime > New Date(1970, 1, 1) AndAlso
               parsedTime <= New Date(3000, 12, 31, 23, 59, 59)
    End Function

    ''' <summary>
    ''' Returns Nothing when the JSON is valid but not an object, such as an array or a string;
    ''' malformed JSON throws from the serializer and is not caught here.
    ''' </summary>
    Private Shared Function ParseObject(value As String) As Dictionary(Of String, Object)
        ' JavaScriptSerializer is protected because it keeps mutable serializer state.
        SyncLock jsonLock
            Return TryCast(json.DeserializeObject(value), Dictionary(Of String, Object))
        End SyncLock
    End Function

    Private Shared Function IsJsonWhitespace(character As Char) As Boolean
        ' RFC 8259 permits only these four whitespace characters between JSON tokens.
        Return character = " "c OrElse character = ChrW(9) OrElse
               character = ChrW(10) OrElse character = ChrW(13)
    End Function

    ''' <summary>
    ''' Advances index past JSON whitespace only; any other character, including a vertical tab or
    ''' form feed, stops the skip and is then rejected by the caller.
    ''' </summary>
    Private Shared Sub SkipJsonWhitespace(value As String, ByRef index As Integer)
        ' Keeping this scanner explicit prevents parser differentials at the trust boundary.
        While index < value.Length AndAlso IsJsonWhitespace(value(index))
            index += 1
        End While
    End Sub

    Private Shared Function IsJsonHexDigit(character As Char) As Boolean
        Return (character >= "0"c AndAlso character <= "9"c) OrElse
               (character >= "a"c AndAlso character <= "f"c) OrElse
               (character >= "A"c AndAlso character <= "F"c)
    End Function

    ''' <summary>
    ''' Scans one quoted JSON string starting at index, checks each escape and control character by
    ''' hand, then decodes just that literal with the shared serializer; on success index points
    ''' just past the closing quote.
    ''' </summary>
    Private Shared Function TryReadJsonString(value As String,
                                              ByRef index As Integer,
                                              ByRef decoded As String) As Boolean
        ' The slice decoder reuses the System.Web serializer only after exact boundaries are known.
        decoded = Nothing
        If index >= value.Length OrElse value(index) <> """"c Then
            Return False
        End If

        Dim start = index
        index += 1
        While index < value.Length
            Dim current = value(index)
            ' The closing quote fixes the exact literal boundary, so the serializer decodes that
            ' one string and nothing beyond it.
            If current = """"c Then
                index += 1
                Dim literal = value.Substring(start, index - start)
                Try
                    SyncLock jsonLock
                        decoded = TryCast(json.DeserializeObject(literal), String)
                    End SyncLock
                Catch
                    Return False
                End Try

                Return decoded IsNot Nothing
            End If

            ' The escape letter is validated here so an unsupported escape such as \x fails the
            ' scan instead of depending on the serializer's tolerance.
            If current = "\"c Then
                index += 1
                If index >= value.Length Then
                    Return False
                End If

                Select Case value(index)
                    Case """"c, "\"c, "/"c, "b"c, "f"c, "n"c, "r"c, "t"c
                        index += 1
                    Case "u"c
                        If index + 4 >= value.Length Then
                            Return False
                        End If

                        For hexOffset = 1 To 4
                            If Not IsJsonHexDigit(value(index + hexOffset)) Then
                                Return False
                            End If
                        Next

                        index += 5
                    Case Else
                        Return False
                End Select
                Continue While
            End If

            ' Raw control characters below 32 must be escaped in JSON, so an unescaped tab or
            ' newline inside a string fails the scan.
            If current < ChrW(32) Then
                Return False
            End If

            index += 1
        End While

        ' Reaching the end of the text without a closing quote means an unterminated string.
        Return False
    End Function

    ''' <summary>
    ''' Dispatches on the first character of the next value and advances index past it; depth counts
    ''' open objects and arrays, and anything deeper than 64 is refused so the recursion stays
    ''' bounded.
    ''' </summary>
    Private Shared Function TryScanJsonValueForDuplicateKeys(value As String,
                                                             ByRef index As Integer,
                                                             depth As Integer,
                                                             ByRef duplicateFound As Boolean) As Boolean
        ' Values must be consumed even after a duplicate is found, otherwise boundaries drift.
        If depth > 64 Then
            Return False
        End If

        SkipJsonWhitespace(value, index)
        If index >= value.Length Then
            Return False
        End If

        Select Case value(index)
            Case "{"c
                Return TryScanJsonObjectForDuplicateKeys(value, index, depth + 1, duplicateFound)
            Case "["c
                Return TryScanJsonArrayForDuplicateKeys(value, index, depth + 1, duplicateFound)
            Case """"c
                Dim ignored As String = Nothing
                ' Strings are consumed for their boundaries only; their decoded value is not
                ' needed here.
                Return TryReadJsonString(value, index, ignored)
            Case "t"c
                Return TryConsumeJsonLiteral(value, index, "true")
            Case "f"c
                Return TryConsumeJsonLiteral(value, index, "false")
            Case "n"c
                Return TryConsumeJsonLiteral(value, index, "null")
            Case Else
                ' Anything else must be a number; an unexpected character such as a single quote
                ' fails in the number scanner.
                Return TryScanStrictJsonNumber(value, index)
        End Select
    End Function

    Private Shared Function TryConsumeJsonLiteral(value As String,
                                                  ByRef index As Integer,
                                                  literal As String) As Boolean
        ' Matches the exact lowercase literal with an ordinal compare, so True or nul fails.
        If index + literal.Length > value.Length OrElse
           String.Compare(value, index, literal, 0, literal.Length, StringComparison.Ordinal) <> 0 Then
            Return False
        End If

        index += literal.Length
        Return True
    End Function

    Private Shared Function IsJsonDigit(character As Char) As Boolean
        Return character >= "0"c AndAlso character <= "9"c
    End Function

    ''' <summary>
    ''' Follows the JSON number grammar: optional minus, then 0 or a digit run not starting with 0,
    ''' then an optional fraction and exponent each needing digits; -0.5e+3 passes, while 01, 1.,
    ''' .5, +1 and a lone minus fail.
    ''' </summary>
    Private Shared Function TryScanStrictJsonNumber(value As String, ByRef index As Integer) As Boolean
        Dim cursor = index
        If cursor < value.Length AndAlso value(cursor) = "-"c Then
            cursor += 1
        End If

        If cursor >= value.Length Then
            Return False
        End If

        If value(cursor) = "0"c Then
            cursor += 1
            ' JSON forbids leading zeros, so 0 may not be followed by another digit.
            If cursor < value.Length AndAlso IsJsonDigit(value(cursor)) Then
                Return False
            End If
        ElseIf value(cursor) >= "1"c AndAlso value(cursor) <= "9"c Then
            cursor += 1
            While cursor < value.Length AndAlso IsJsonDigit(value(cursor))
                cursor += 1
            End While
        Else
            Return False
        End If

        If cursor < value.Length AndAlso value(cursor) = "."c Then
            cursor += 1
            If cursor >= value.Length OrElse Not IsJsonDigit(value(cursor)) Then
                Return False
            End If
            While cursor < value.Length AndAlso IsJsonDigit(value(cursor))
                cursor += 1
            End While
        End If

        If cursor < value.Length AndAlso (value(cursor) = "e"c OrElse value(cursor) = "E"c) Then
            cursor += 1
            If cursor < value.Length AndAlso (value(cursor) = "+"c OrElse value(cursor) = "-"c) Then
                cursor += 1
            End If
            If cursor >= value.Length OrElse Not IsJsonDigit(value(cursor)) Then
                Return False
            End If
            While cursor < value.Length AndAlso IsJsonDigit(value(cursor))
                cursor += 1
            End While
        End If

        ' index only moves on success, so a caller that sees False still has the position where
        ' the bad number began.
        index = cursor
        Return True
    End Function

    ''' <summary>
    ''' Reads key, colon and value pairs until the closing brace; a duplicate only sets
    ''' duplicateFound, and scanning continues so the whole document is still checked for
    ''' well-formedness.
    ''' </summary>
    Private Shared Function TryScanJsonObjectForDuplicateKeys(value As String,
                                                             ByRef index As Integer,
                                                             depth As Integer,
                                                             ByRef duplicateFound As Boolean) As Boolean
        ' Each object keeps its own key set, permitting safe repeated keys in child objects.
        If depth > 64 OrElse index >= value.Length OrElse value(index) <> "{"c Then
            Return False
        End If

        index += 1
        SkipJsonWhitespace(value, index)
        ' An empty object is accepted right away; otherwise a key string must come next, so a
        ' trailing comma as in {"a":1,} fails.
        If index < value.Length AndAlso value(index) = "}"c Then
            index += 1
            Return True
        End If

        Dim keys As New HashSet(Of String)(StringComparer.Ordinal)
        While True
            Dim key As String = Nothing
            If Not TryReadJsonString(value, index, key) Then
                Return False
            End If
            If Not keys.Add(key) Then
                duplicateFound = True
            End If

            SkipJsonWhitespace(value, index)
            If index >= value.Length OrElse value(index) <> ":"c Then
                Return False
            End If
            index += 1

            ' The value is scanned at this object's depth; the value scanner adds one when it
            ' meets a nested container.
            If Not TryScanJsonValueForDuplicateKeys(value, index, depth, duplicateFound) Then
                Return False
            End If

            SkipJsonWhitespace(value, index)
            If index >= value.Length Then
                Return False
            End If
            If value(index) = "}"c Then
                index += 1
                Return True
            End If
            If value(index) <> ","c Then
                Return False
            End If
            index += 1
            SkipJsonWhitespace(value, index)
        End While
    End Function

    ''' <summary>
    ''' Mirrors the object scanner without keys: values separated by commas until the closing
    ''' bracket, rejecting a trailing comma or a missing separator.
    ''' </summary>
    Private Shared Function TryScanJsonArrayForDuplicateKeys(value As String,
                                                             ByRef index As Integer,
                                                             depth As Integer,
                                                             ByRef duplicateFound As Boolean) As Boolean
        ' Arrays are validated recursively so nested objects cannot bypass duplicate detection.
        If depth > 64 OrElse index >= value.Length OrElse value(index) <> "["c Then
            Return False
        End If

        index += 1
        SkipJsonWhitespace(value, index)
        If index < value.Length AndAlso value(index) = "]"c Then
            index += 1
            Return True
        End If

        While True
            If Not TryScanJsonValueForDuplicateKeys(value, index, depth, duplicateFound) Then
                Return False
            End If

            SkipJsonWhitespace(value, index)
            If index >= value.Length Then
                Return False
            End If
            If value(index) = "]"c Then
                index += 1
                Return True
            End If
            If value(index) <> ","c Then
                Return False
            End If
            index += 1
            SkipJsonWhitespace(value, index)
        End While
    End Function

    ''' <summary>
    ''' Returns True for empty text, malformed JSON, duplicate keys at any depth, or any
    ''' non-whitespace after the first value, so every caller treats True as a reason to reject.
    ''' </summary>
    Private Shared Function HasDuplicateJsonObjectKeys(value As String) As Boolean
        ' The scanner validates the complete document and owns escape decoding precisely.
        If String.IsNullOrEmpty(value) Then
            Return True
        End If

        Dim index = 0
        Dim duplicateFound = False
        ' Malformed JSON is fail-closed and treated exactly like ambiguous JSON.
        If Not TryScanJsonValueForDuplicateKeys(value, index, 0, duplicateFound) Then
            Return True
        End If

        SkipJsonWhitespace(value, index)
        ' Trailing content such as {}x or two documents back to back leaves index short of the end
        ' and counts as a failure.
        Return duplicateFound OrElse index <> value.Length
    End Function

    Private Shared Function SerializeObject(value As Object) As String
        ' JavaScriptSerializer is a shared mutable instance, so heartbeat and sends serialize access.
        SyncLock jsonLock
            Return json.Serialize(value)
        End SyncLock
    End Function

    ''' <summary>
    ''' Hashes the uppercased machine name, user name and application folder with a fixed prefix,
    ''' joined by NUL characters so fields cannot run together, and keeps the first 16 bytes of the
    ''' SHA-256 digest as 32 lowercase hex characters.
    ''' </summary>
    Private Shared Function ComputeInstallationId() As String
        ' Domain separation prevents the identifier from being a raw machine or user name hash.
        Dim machineName = If(Environment.MachineName, String.Empty).Trim().ToUpperInvariant()
        Dim userName = If(Environment.UserName, String.Empty).Trim().ToUpperInvariant()
        Dim baseDirectory = If(AppDomain.CurrentDomain.BaseDirectory, String.Empty)

        Try
            If baseDirectory <> String.Empty Then
                ' A folder that GetFullPath cannot normalize is used as it was given.
                baseDirectory = Path.GetFullPath(baseDirectory)
            End If
        Catch
        End Try

        ' Trailing separators are removed so C:\App\ and C:\App hash the same.
        baseDirectory = baseDirectory.TrimEnd(Path.DirectorySeparatorChar,
                                              Path.AltDirectorySeparatorChar).ToUpperInvariant()
        Dim material = "sysavex-installation-v1" & vbNullChar &
                       machineName & vbNullChar &
                       userName & vbNullChar &
                       baseDirectory

        Dim digest As Byte()
        Using hasher = SHA256.Create()
            digest = hasher.ComputeHash(Encoding.UTF8.GetBytes(material))
        End Using

        Dim identity As New StringBuilder(InstallationIdHexLength)
        ' Only the first 16 of the 32 digest bytes are used; each byte becomes two hex digits,
        ' giving InstallationIdHexLength characters.
        For index = 0 To 15
            identity.Append(digest(index).ToString("x2", CultureInfo.InvariantCulture))
        Next

        Return identity.ToString()
    End Function

    Private Shared Function GetStableInstallationId() As String
        Return stableInstallationId
    End Function

    ''' <summary>
    ''' Builds the JSON body for the authorization POST from the session credentials, the socket id
    ''' given by the server, the fixed product code, the installation id and the client version.
    ''' </summary>
    Private Shared Function BuildRuntimeAuthorizationRequest(context As ConnectionContext,
                                                             socketId As String) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)() From {
            {"license_key", context.LicenseKey},
            {"mt_account", context.AccountNumber},
            {"socket_id", socketId},
            {"product_code", "sysavex"},
            {"installation_id", GetStableInstallationId()},
            {"client_version", RuntimeClientVersion}
        }
    End Function

    ''' <summary>
    ''' Rejects null, blank, over-length or padded values and any value with a whitespace or control
    ''' character anywhere, since tokens and channel names are single opaque words.
    ''' </summary>
    Private Shared Function IsBoundedAuthorizationPrimitive(value As String, maximumLength As Integer) As Boolean
        If String.IsNullOrWhiteSpace(value) OrElse value.Length > maximumLength OrElse
           value <> value.Trim() Then
            Return False
        End If

        For Each valueCharacter In value
            If Char.IsControl(valueCharacter) OrElse Char.IsWhiteSpace(valueCharacter) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Accepts session data only in one exact form: a JSON object with user_id equal to the GUID
    ''' after the channel prefix and an empty user_info object, with no extra keys or spacing.
    ''' </summary>
    Private Shared Function IsValidSessionChannelData(sessionChannel As String,
                                                     sessionChannelData As String) As Boolean
        ' presence-runtime-session binds one opaque GUID to one compact user-info payload.
        If Not sessionChannel.StartsWith(SessionChannelPrefix, StringComparison.Ordinal) Then
            Return False
        End If

        Dim identity = sessionChannel.Substring(SessionChannelPrefix.Length)
        Dim parsedIdentity As Guid
        ' The GUID must already be in lowercase hyphenated form; an uppercase or braced GUID
        ' parses but fails the round-trip comparison.
        If Not Guid.TryParseExact(identity, "D", parsedIdentity) OrElse
           identity <> parsedIdentity.ToString("D") Then
            Return False
        End If

        ' Size, padding and duplicate-key checks run before ParseObject, so only well-formed,
        ' unambiguous JSON is handed to the serializer.
        If String.IsNullOrWhiteSpace(sessionChannelData) OrElse
           sessionChannelData.Length > MaximumSessionChannelDataCharacters OrElse
           Encoding.UTF8.GetByteCount(sessionChannelData) > MaximumSessionChannelDataBytes OrElse
           sessionChannelData <> sessionChannelData.Trim() OrElse
           HasDuplicateJsonObjectKeys(sessionChannelData) Then
            Return False
        End If

        Dim dataValues = ParseObject(sessionChannelData)
        ' Exactly these two keys; any additional member rejects the data.
        If Not HasExactKeys(dataValues, "user_id", "user_info") Then
            Return False
        End If

        Dim userId = TryCast(dataValues("user_id"), String)
        If userId Is Nothing OrElse userId <> identity Then
            Return False
        End If

        Dim userInfo = TryCast(dataValues("user_info"), Dictionary(Of String, Object))
        If userInfo Is Nothing OrElse userInfo.Count <> 0 Then
            Return False
        End If

        ' The final comparison pins the serialized text itself, so differences the parsed checks
        ' cannot see, such as spacing or escape style, are also rejected.
        Return sessionChannelData = "{""user_id"":""" & identity & """,""user_info"":{}}"
    End Function

    ''' <summary>
    ''' Extracts the six string fields from the parsed reply and applies every cross-field rule; all
    ''' outputs start empty, so a False result never leaves partial values behind.
    ''' </summary>
    Private Shared Function TryParseRuntimeAuthorizationChannels(authorization As Dictionary(Of String, Object),
                                                                ByRef auth As String,
                                                                ByRef channel As String,
                                                                ByRef tradeChannelData As String,
                                                                ByRef sessionAuth As String,
                                                                ByRef sessionChannel As String,
                                                                ByRef sessionChannelData As String) _
                                                                As Boolean
        ' The Runtime descriptor must contain the six separate authorization primitives.
        auth = String.Empty
        channel = String.Empty
        tradeChannelData = String.Empty
        sessionAuth = String.Empty
        sessionChannel = String.Empty
        sessionChannelData = String.Empty
        If authorization Is Nothing OrElse Not authorization.ContainsKey("auth") OrElse
           Not authorization.ContainsKey("channel") OrElse
           Not authorization.ContainsKey("trade_channel_data") OrElse
           Not authorization.ContainsKey("session_auth") OrElse
           Not authorization.ContainsKey("session_channel") OrElse
           Not authorization.ContainsKey("session_channel_data") Then
            Return False
        End If

        ' TryCast leaves Nothing for a value that is not a string, and the primitive checks below
        ' then reject it.
        auth = TryCast(authorization("auth"), String)
        channel = TryCast(authorization("channel"), String)
        tradeChannelData = TryCast(authorization("trade_channel_data"), String)
        sessionAuth = TryCast(authorization("session_auth"), String)
        sessionChannel = TryCast(authorization("session_channel"), String)
        sessionChannelData = TryCast(authorization("session_channel_data"), String)
        ' Besides format checks, the trade channel must be one of the two known channels, the
        ' trade and session channel data must be identical, and the trade channel must differ from
        ' the session channel.
        If Not IsBoundedAuthorizationPrimitive(auth, MaximumAuthorizationTokenLength) OrElse
           Not IsBoundedAuthorizationPrimitive(channel, MaximumAuthorizationChannelLength) OrElse
           (Not String.Equals(channel, PrismFullTradeChannel, StringComparison.Ordinal) AndAlso
            Not String.Equals(channel, PrismStarterTradeChannel, StringComparison.Ordinal)) OrElse
           Not IsBoundedAuthorizationPrimitive(sessionAuth, MaximumAuthorizationTokenLength) OrElse
           Not IsBoundedAuthorizationPrimitive(sessionChannel, MaximumAuthorizationChannelLength) OrElse
           Not IsValidSessionChannelData(sessionChannel, sessionChannelData) OrElse
           Not String.Equals(tradeChannelData, sessionChannelData, StringComparison.Ordinal) OrElse
           String.Equals(channel, sessionChannel, StringComparison.Ordinal) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds a pusher:subscribe event through the shared serializer; channel_data is written only
    ''' when present, and since it is itself JSON text it is embedded as an escaped string.
    ''' </summary>
    Private Shared Function BuildPrivateSubscriptionMessage(channel As String,
                                                           auth As String,
                                                           channelData As String) As String
        ' The value is produced by the same serializer on every transport.
        Dim subscriptionData As New Dictionary(Of String, Object)() From {
            {"channel", channel},
            {"auth", auth}
        }
        If channelData <> String.Empty Then
            subscriptionData.Add("channel_data", channelData)
        End If

        Return SerializeObject(New Dictionary(Of String, Object)() From {
            {"event", "pusher:subscribe"},
            {"data", subscriptionData}
        })
    End Function

    Private Shared Function GetString(values As Dictionary(Of String, Object), name As String) As String
        ' Every payload field is optional at the parser boundary and defaults to the empty string.
        If values Is Nothing OrElse Not values.ContainsKey(name) OrElse values(name) Is Nothing Then
            Return String.Empty
        End If

        ' Appending an empty string turns a TryCast miss into an empty string, so a number or
        ' object in the field reads as "".
        Return TryCast(values(name), String) & ""
    End Function

    ''' <summary>
    ''' Returns Nothing when the field is absent, blank, not an object, or a string that fails to
    ''' parse; a string holding a JSON array also gives Nothing because ParseObject returns only
    ''' objects.
    ''' </summary>
    Private Shared Function GetObject(values As Dictionary(Of String, Object), name As String) As Dictionary(Of String, Object)
        ' Pusher may encode its data field either as a nested object or as a JSON string.
        If values Is Nothing OrElse Not values.ContainsKey(name) Then
            Return Nothing
        End If

        Dim nested = TryCast(values(name), Dictionary(Of String, Object))
        If nested IsNot Nothing Then
            Return nested
        End If

        Dim encoded = TryCast(values(name), String)
        If String.IsNullOrWhiteSpace(encoded) Then
            Return Nothing
        End If

        Try
            Return ParseObject(encoded)
        Catch ex As ArgumentException
            Return Nothing
        Catch ex As InvalidOperationException
            Return Nothing
        End Try
    End Function

    Private Shared Function NormalizeMarketAccessFlags(flags As Integer) As Integer
        ' Absence or an invalid value is least-privilege Forex, while exact All is preserved.
        If flags = MarketAccessAll Then
            Return MarketAccessAll
        End If

        Return MarketAccessForex
    End Function

    ''' <summary>
    ''' Because dictionary keys are unique, equal counts plus the presence of every expected key
    ''' means the key set is exactly the expected one.
    ''' </summary>
    Private Shared Function HasExactKeys(values As Dictionary(Of String, Object),
                                         ParamArray expectedKeys() As String) As Boolean
        If values Is Nothing OrElse values.Count <> expectedKeys.Length Then
            Return False
        End If

        For Each expectedKey In expectedKeys
            If Not values.ContainsKey(expectedKey) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Like the authorization primitive check but allowing interior spaces, so labels such as
    ''' Lifetime VIP pass while a padded or multi-line value does not.
    ''' </summary>
    Private Shared Function IsBoundedPlanText(value As String, maximumLength As Integer) As Boolean
        If String.IsNullOrWhiteSpace(value) OrElse value.Length > maximumLength OrElse
           value <> value.Trim() Then
            Return False
        End If

        For Each textCharacter In value
            If Char.IsControl(textCharacter) Then
                Return False
            End If
        Next

        Return True
    End Function

    Private Shared Function TryGetStrictInteger(values As Dictionary(Of String, Object),
                                                name As String,
                                                ByRef parsed As Integer) As Boolean
        ' Strings and decimal representations are rejected at the runtime control boundary.
        parsed = 0
        If values Is Nothing OrElse Not values.ContainsKey(name) OrElse values(name) Is Nothing Then
            Return False
        End If

        Dim candidate = values(name)
        ' The serializer hands back small whole numbers as Integer and larger ones as Long; any
        ' other boxed type, including strings and fractional numbers, is refused.
        If TypeOf candidate Is Integer Then
            parsed = DirectCast(candidate, Integer)
            Return True
        End If

        If TypeOf candidate Is Long Then
            Dim wideValue = DirectCast(candidate, Long)
            ' A Long outside the Integer range is rejected instead of being truncated.
            If wideValue < Integer.MinValue OrElse wideValue > Integer.MaxValue Then
                Return False
            End If
            parsed = CInt(wideValue)
            Return True
        End If

        Return False
    End Function

    Private Shared Function TryGetStrictBoolean(values As Dictionary(Of String, Object),
                                                name As String,
                                                ByRef parsed As Boolean) As Boolean
        parsed = False
        ' Only a real JSON boolean passes; the string "true" or the number 1 does not.
        If values Is Nothing OrElse Not values.ContainsKey(name) OrElse
           Not TypeOf values(name) Is Boolean Then
            Return False
        End If

        parsed = DirectCast(values(name), Boolean)
        Return True
    End Function

    ''' <summary>
    ''' Validates the plan object against a fixed table of codes: each code has a required label and
    ''' account limit and an expected flag value, and both the numeric flags and the per-market
    ''' booleans must equal that value.
    ''' </summary>
    Private Shared Function TryParseMarketAccessPlan(authorization As Dictionary(Of String, Object),
                                                     ByRef flags As Integer) As Boolean
        ' Plan metadata is validated as a single authorization package before it can be consumed.
        flags = 0
        If authorization Is Nothing OrElse Not authorization.ContainsKey("plan") Then
            Return False
        End If

        Dim plan = TryCast(authorization("plan"), Dictionary(Of String, Object))
        If Not HasExactKeys(plan, "code", "label", "account_limit", "market_access_flags", "markets") Then
            Return False
        End If

        Dim code = TryCast(plan("code"), String)
        Dim label = TryCast(plan("label"), String)
        If Not IsBoundedPlanText(code, MaximumPlanCodeLength) OrElse
           Not IsBoundedPlanText(label, MaximumPlanLabelLength) Then
            Return False
        End If

        Dim accountLimit As Integer
        Dim flagsValue As Integer
        ' account_limit must be from 1 to 999 for every code; the legacy code adds no tighter
        ' limit of its own.
        If Not TryGetStrictInteger(plan, "account_limit", accountLimit) OrElse
           Not TryGetStrictInteger(plan, "market_access_flags", flagsValue) OrElse
           accountLimit < 1 OrElse accountLimit > MaximumPlanAccountLimit Then
            Return False
        End If

        Dim markets = TryCast(plan("markets"), Dictionary(Of String, Object))
        If Not HasExactKeys(markets, "forex", "gold", "crypto") Then
            Return False
        End If

        Dim forex As Boolean
        Dim gold As Boolean
        Dim crypto As Boolean
        If Not TryGetStrictBoolean(markets, "forex", forex) OrElse
           Not TryGetStrictBoolean(markets, "gold", gold) OrElse
           Not TryGetStrictBoolean(markets, "crypto", crypto) Then
            Return False
        End If

        Dim expectedFlags As Integer
        ' An unknown plan code is rejected, so a new plan needs a case here and in
        ' ParseRequiredMarketAccessPlan.
        Select Case code
            Case "starter_forex_1_v1"
                If label <> "Starter Forex" OrElse accountLimit <> 1 Then
                    Return False
                End If
                expectedFlags = MarketAccessForex
            Case "complete_all_2_v1"
                If label <> "Complete" OrElse accountLimit <> 2 Then
                    Return False
                End If
                expectedFlags = MarketAccessAll
            Case "vip_all_5_v1"
                If label <> "Lifetime VIP" OrElse accountLimit <> 5 Then
                    Return False
                End If
                expectedFlags = MarketAccessAll
            Case "legacy_full_v1"
                If label <> "Legacy / grandfathered" Then
                    Return False
                End If
                expectedFlags = MarketAccessAll
            Case Else
                Return False
        End Select

        ' For a Complete plan with forex, gold and crypto all true this is 1 Or 2 Or 4 = 7,
        ' matching its expected flags; Starter must have only forex true, giving 1.
        Dim marketFlags = (If(forex, MarketAccessForex, 0) Or
                           If(gold, MarketAccessGold, 0) Or
                           If(crypto, MarketAccessCrypto, 0))
        If flagsValue <> expectedFlags OrElse marketFlags <> expectedFlags Then
            Return False
        End If

        flags = expectedFlags
        Return True
    End Function

    ''' <summary>
    ''' Throws InvalidDataException unless the plan is valid and its code maps to the trade channel
    ''' actually granted: the starter code requires the starter channel, every other known code the
    ''' full channel.
    ''' </summary>
    Private Shared Function ParseRequiredMarketAccessPlan(authorization As Dictionary(Of String, Object),
                                                          authorizedChannel As String) As Integer
        Dim flags As Integer
        If Not TryParseMarketAccessPlan(authorization, flags) Then
            Throw New InvalidDataException("Runtime authorization response contains an invalid plan.")
        End If

        ' Both casts cannot fail here because TryParseMarketAccessPlan has already checked that
        ' plan is an object and code a bounded string.
        Dim planCode = DirectCast(DirectCast(authorization("plan"), Dictionary(Of String, Object))("code"), String)
        Dim expectedChannel As String = String.Empty
        Select Case planCode
            Case "starter_forex_1_v1"
                expectedChannel = PrismStarterTradeChannel
            Case "complete_all_2_v1", "vip_all_5_v1", "legacy_full_v1"
                expectedChannel = PrismFullTradeChannel
            Case Else
                Throw New InvalidDataException("Runtime authorization response contains an invalid plan.")
        End Select

        If Not String.Equals(authorizedChannel, expectedChannel, StringComparison.Ordinal) Then
            Throw New InvalidDataException("Runtime authorization plan and channel do not match.")
        End If

        Return flags
    End Function

    Private Shared Function ExtractSocketId(root As Dictionary(Of String, Object)) As String
        ' The server's data field may be an object or a JSON-encoded string; GetObject handles
        ' both and an absent id comes back as "".
        Return GetString(GetObject(root, "data"), "socket_id")
    End Function

    ''' <summary>
    ''' Used only for non-success HTTP replies; 422 is written as a cast from its integer code.
    ''' </summary>
    Private Shared Function IsPermanentAuthorizationRejection(statusCode As HttpStatusCode) As Boolean
        ' Only 401, 403 and 422 are deterministic rejections; other failures are treated as temporary.
        Return statusCode = HttpStatusCode.Unauthorized OrElse
               statusCode = HttpStatusCode.Forbidden OrElse
               statusCode = CType(422, HttpStatusCode)
    End Function

    Private Shared Function BuildAuthorizationRejectedClientMessage(detail As String) As String
        ' The prefix lets the MT5 bridge invalidate stored credentials without parsing free text.
        Dim sanitizedDetail = If(detail, String.Empty).Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        If sanitizedDetail = String.Empty Then
            sanitizedDetail = "License or MT5 account authorization failed."
        End If
        If sanitizedDetail.Length > MaximumSessionChannelDataBytes Then
            sanitizedDetail = sanitizedDetail.Substring(0, MaximumSessionChannelDataBytes)
        End If

        Return "ERROR: PRISM_AUTH_REJECTED: " & sanitizedDetail
    End Function

    ''' <summary>
    ''' Arms a one-shot timer that fails the session if authorization has not completed in time; the
    ''' timer is stored in the context so completion or teardown can dispose it.
    ''' </summary>
    Private Shared Sub StartSynchronizationDeadline(context As ConnectionContext, timeoutMilliseconds As Integer)
        If context Is Nothing Then
            Return
        End If

        ' Keeps the due time at 1 ms or more, so a zero or negative argument still yields a
        ' one-shot deadline instead of an immediate firing or a Timer argument exception.
        Dim timeoutLease = Math.Max(1, timeoutMilliseconds)

        Dim deadline As Timer = Nothing
        deadline = New Timer(Sub(state)
                                 Try
                                     ' Claiming the terminal transition prevents a timeout from
                                     ' publishing after transport failure or teardown.
                                     If context.Token.IsCancellationRequested OrElse
                                        Not IsCurrentConnection(context) OrElse
                                        Not context.TryClaimSynchronizationTimeout() Then
                                         Return
                                     End If

                                     FailCurrentConnection(context, "SYNC_HANDSHAKE_TIMEOUT",
                                                           "ERROR: Cloud synchronization timed out. Reconnecting.")
                                 Catch ex As Exception
                                     WriteDebugLog("Synchronization deadline failed: " & ex.Message)
                                     ' An unexpected exception in the callback still ends the
                                     ' session as a timeout, but only while the context is current
                                     ' and not cancelled.
                                     If IsCurrentConnection(context) AndAlso
                                        Not context.Token.IsCancellationRequested Then
                                         FailCurrentConnection(context, "SYNC_HANDSHAKE_TIMEOUT",
                                                               "ERROR: Cloud synchronization timed out. Reconnecting.")
                                     End If
                                 End Try
                             End Sub,
                             Nothing,
                             timeoutLease,
                             Timeout.Infinite)
        context.SetSynchronizationDeadline(deadline)
    End Sub

    ''' <summary>
    ''' Arms a one-shot timer after a resync ping; if no trade.sync clears the pending flag before
    ''' it fires, the claim below drops authorization and the session fails.
    ''' </summary>
    Private Shared Sub StartAuthoritativeResponseDeadline(context As ConnectionContext,
                                                         timeoutMilliseconds As Integer)
        If context Is Nothing Then
            Return
        End If

        Dim timeoutLease = Math.Max(1, timeoutMilliseconds)

        Dim deadline As Timer = Nothing
        deadline = New Timer(Sub(state)
                                 Try
                                     If context.Token.IsCancellationRequested OrElse
                                        Not IsCurrentConnection(context) OrElse
                                        Not context.TryClaimAuthoritativeResponseTimeout() Then
                                         Return
                                     End If

                                     FailCurrentConnection(context, "AUTHORITATIVE_RESPONSE_TIMEOUT",
                                                           "ERROR: SysaVex cloud trade feed unavailable. Reconnecting.")
                                 Catch ex As Exception
                                     WriteDebugLog("Authoritative response deadline failed: " & ex.Message)
                                     If IsCurrentConnection(context) AndAlso
                                        Not context.Token.IsCancellationRequested Then
                                         FailCurrentConnection(context, "AUTHORITATIVE_RESPONSE_TIMEOUT",
                                                               "ERROR: SysaVex cloud trade feed unavailable. Reconnecting.")
                                     End If
                                 End Try
                             End Sub,
                             Nothing,
                             timeoutLease,
                             Timeout.Infinite)
        context.SetAuthoritativeResponseDeadline(deadline)
    End Sub

    ''' <summary>
    ''' Immutable carrier from the HTTP call to AuthorizeRuntimeAsync; market access flags are
    ''' normalized on construction, so only 1 or 7 is stored.
    ''' </summary>
    Private NotInheritable Class RuntimeAuthorizationResult
        Public ReadOnly Auth As String
        Public ReadOnly Channel As String
        Public ReadOnly TradeChannelData As String
        Public ReadOnly SessionAuth As String
        Public ReadOnly SessionChannel As String
        Public ReadOnly SessionChannelData As String
        Public ReadOnly MarketAccessFlags As Integer

        Public Sub New(authValue As String,
                       channelValue As String,
                       tradeChannelDataValue As String,
                       sessionAuthValue As String,
                       sessionChannelValue As String,
                       sessionChannelDataValue As String,
                       marketAccessFlagsValue As Integer)
            Auth = authValue
            Channel = channelValue
            TradeChannelData = tradeChannelDataValue
            SessionAuth = sessionAuthValue
            SessionChannel = sessionChannelValue
            SessionChannelData = sessionChannelDataValue
            MarketAccessFlags = NormalizeMarketAccessFlags(marketAccessFlagsValue)
        End Sub
    End Class

    ''' <summary>
    ''' Derives the HTTP endpoint from the WebSocket URL: wss becomes https and ws becomes http,
    ''' with the path replaced and any query removed.
    ''' </summary>
    Private Shared Function ApiUri(source As Uri, path As String) As Uri
        ' The WebSocket URI and the same-origin API share the host and port.
        Dim builder As New UriBuilder(source) With {
            .Scheme = If(source.Scheme = "wss", "https", "http"),
            .Path = path,
            .Query = String.Empty
        }
        ' A default port for the WebSocket scheme is cleared so the new scheme's own default
        ' applies; wss on 443 maps to https with no explicit port, while an explicit port such as
        ' ws on 8080 is kept as http on 8080.
        If source.IsDefaultPort Then
            builder.Port = -1
        End If

        Return builder.Uri
    End Function

    ''' <summary>
    ''' With True the ping asks the server for an authoritative resync, which must be answered by a
    ''' trade.sync before the response deadline.
    ''' </summary>
    Private Shared Function BuildHeartbeatMessage(requestAuthoritativeSynchronization As Boolean) As String
        If requestAuthoritativeSynchronization Then
            Return "{""event"":""pusher:ping"",""data"":{""prism_resync"":true}}"
        End If

        Return "{""event"":""pusher:ping"",""data"":{}}"
    End Function

    Private Shared Sub StartHeartbeat(context As ConnectionContext)
        ' The timer only schedules sends; SendLock prevents interleaving WebSocket fragments.
        Dim heartbeat As Timer = Nothing
        ' Periodic timer whose first tick comes one interval after start; ticks may overlap when a
        ' send is slow, and SendLock serializes their sends.
        heartbeat = New Timer(
            Async Sub(state)
                ' Timer callbacks cannot propagate exceptions, so failures are observed explicitly.
                Try
                    ThrowIfObsolete(context)
                    ' A second silence check besides the receive-side deadline; with the default
                    ' 45000 ms heartbeat the limit is 90000 ms since the last inbound frame.
                    If context.InboundSilenceAgeMilliseconds() >=
                       context.InboundSilenceDeadlineMilliseconds Then
                        FailCurrentConnection(context, "STALE_INBOUND", "ERROR: Connection timed out. Reconnecting.")
                        Return
                    End If

                    If context.Socket.State = WebSocketState.Open Then
                        Dim reservedChannel As String = String.Empty
                        ' A resync is requested only after authorization, while the feed is
                        ' healthy, with no earlier request pending, and at least 180 s after the
                        ' last request.
                        Dim reserved = context.TryBeginAuthoritativeResponseWait(reservedChannel)
                        If reserved Then
                            ' The response deadline is armed before the ping is sent, so a
                            ' trade.sync that arrives very quickly still finds the pending wait to
                            ' clear.
                            StartAuthoritativeResponseDeadline(context,
                                                               context.AuthoritativeResponseDeadlineMilliseconds)
                        End If

                        Await SendMessageAsync(context, BuildHeartbeatMessage(reserved)).ConfigureAwait(False)
                    End If
                Catch ex As OperationCanceledException
                Catch ex As Exception
                    WriteDebugLog("Heartbeat failed: " & ex.Message)
                    If IsCurrentConnection(context) AndAlso Not context.Token.IsCancellationRequested Then
                        FailCurrentConnection(context, "HEARTBEAT_SEND_FAILED", "ERROR: Connection to SysaVex cloud servers interrupted.")
                    End If
                End Try
            End Sub,
            Nothing,
            context.HeartbeatIntervalMilliseconds,
            context.HeartbeatIntervalMilliseconds)
        context.SetHeartbeat(heartbeat)
    End Sub

    Public Shared Sub StopListening()
        ' Unlike StartListening, this never creates a socket; it only advances the generation,
        ' which tears down the current one.
        StopListeningInternal()
    End Sub

    Private Shared Sub StopListeningInternal()
        ' Stopping is itself a new generation; it invalidates in-flight prices and authorization.
        BeginNewGeneration(ConnectorState.Stopped, "STOP_REQUESTED")
    End Sub

    ''' <summary>
    ''' Collects the fragments of one WebSocket message, decoding them as strict UTF-8 as they
    ''' arrive and enforcing the 1 MiB total; each instance serves exactly one message.
    ''' </summary>
    Private NotInheritable Class InboundMessageAccumulator
        Private Shared ReadOnly strictUtf8 As New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False,
                                                               throwOnInvalidBytes:=True)
        ''' <summary>
        ''' One decoder per message keeps its internal state across calls to Convert, so fragments
        ''' are decoded in sequence by the same decoder.
        ''' </summary>
        Private ReadOnly decoder As Decoder = strictUtf8.GetDecoder()
        Private ReadOnly builder As New StringBuilder()
        Private totalBytes As Integer = 0
        Private messageCompleted As Boolean = False

        Public Function Append(buffer() As Byte,
                               count As Integer,
                               endOfMessage As Boolean) As Boolean
            ' Once a final fragment has been appended the instance refuses more data; callers
            ' create a new accumulator per message.
            If messageCompleted Then
                Throw New InvalidOperationException("The WebSocket message is already complete.")
            End If
            If buffer Is Nothing OrElse count < 0 OrElse count > buffer.Length Then
                Throw New ArgumentOutOfRangeException(NameOf(count))
            End If
            ' Written as a subtraction so the running total cannot overflow: after 1,040,000 bytes
            ' a further 8,192 fits within the remaining 8,576, but the next 8,192 exceeds the 384
            ' left and throws.
            If count > MaximumInboundMessageBytes - totalBytes Then
                Throw New InvalidDataException("WebSocket message too large.")
            End If

            ' Sized by GetMaxCharCount so output space never limits the conversion; any shortfall
            ' reported below comes from the input itself.
            Dim decodedCharacters(strictUtf8.GetMaxCharCount(count) - 1) As Char
            Dim bytesUsed As Integer = 0
            Dim charsUsed As Integer = 0
            Dim completed As Boolean = False
            ' Invalid byte sequences throw because the encoding was built with
            ' throwOnInvalidBytes; the flush argument is the end-of-message flag.
            decoder.Convert(buffer, 0, count,
                            decodedCharacters, 0, decodedCharacters.Length,
                            endOfMessage,
                            bytesUsed, charsUsed, completed)
            If bytesUsed <> count OrElse Not completed Then
                Throw New InvalidDataException(
                    "WebSocket UTF-8 fragment could not be decoded completely.")
            End If

            totalBytes += count
            If charsUsed > 0 Then
                builder.Append(decodedCharacters, 0, charsUsed)
            End If
            ' Only the final fragment marks the message complete and makes GetMessage usable.
            messageCompleted = endOfMessage
            Return messageCompleted
        End Function

        Public Function GetMessage() As String
            If Not messageCompleted Then
                Throw New InvalidOperationException("The WebSocket message is incomplete.")
            End If

            Return builder.ToString()
        End Function
    End Class

    ''' <summary>
    ''' Per-session state: the immutable socket, credentials and derived timeouts, plus handshake
    ''' flags, timers and timestamps guarded by mutableStateLock; the handshake methods advance
    ''' those flags in a fixed order that StopTransport resets.
    ''' </summary>
    Private NotInheritable Class ConnectionContext
        Public ReadOnly Generation As Long
        Public ReadOnly ServerUri As Uri
        Public ReadOnly LicenseKey As String
        Public ReadOnly AccountNumber As String
        Public ReadOnly Socket As ClientWebSocket
        Public ReadOnly Cancellation As CancellationTokenSource
        Public ReadOnly Token As CancellationToken
        Public ReadOnly SendLock As SemaphoreSlim
        Public ReadOnly HeartbeatIntervalMilliseconds As Integer
        Public ReadOnly InboundSilenceDeadlineMilliseconds As Integer
        Public ReadOnly AuthoritativeResponseDeadlineMilliseconds As Integer

        ' Identity, credentials and socket are immutable; subscription data is lock-protected.
        Private ReadOnly mutableStateLock As New Object()
        Private privateChannelValue As String = String.Empty
        Private privateAuthValue As String = String.Empty
        Private privateChannelDataValue As String = String.Empty
        Private sessionControlChannelValue As String = String.Empty
        Private sessionControlAuthValue As String = String.Empty
        Private sessionControlChannelDataValue As String = String.Empty
        ''' <summary>
        ''' Handshake flags set in order: session channel acknowledged and trade subscription
        ''' claimed together, then trade subscription acknowledged and sync snapshot received in
        ''' either order, and finally subscription authorized.
        ''' </summary>
        Private sessionControlAcknowledgedValue As Boolean = False
        Private tradeSubscriptionClaimedValue As Boolean = False
        Private subscriptionAcknowledgedValue As Boolean = False
        Private synchronizationSnapshotReceivedValue As Boolean = False
        ''' <summary>
        ''' The newest valid snapshot seen before authorization; it becomes the first published
        ''' snapshot once the handshake completes.
        ''' </summary>
        Private pendingSnapshotValue As String = Nothing
        Private subscriptionAuthorizedValue As Boolean = False
        ''' <summary>
        ''' Set when the synchronization deadline claims the timeout, after which late
        ''' acknowledgements and snapshots are ignored.
        ''' </summary>
        Private synchronizationDeadlineClaimedValue As Boolean = False
        Private heartbeatTimerValue As Timer = Nothing
        Private synchronizationDeadlineTimerValue As Timer = Nothing
        Private authoritativeResponseDeadlineTimerValue As Timer = Nothing
        ''' <summary>
        ''' Stopwatch timestamps read and written with Interlocked; zero for the snapshot and
        ''' request times means not recorded.
        ''' </summary>
        Private lastInboundTimestamp As Long
        Private lastAuthoritativeSnapshotTimestamp As Long
        Private lastAuthoritativeRequestTimestamp As Long
        Private authoritativeFeedHealthyValue As Boolean = False
        Private authoritativeResponsePendingValue As Boolean = False
        Private marketAccessFlagsValue As Integer = MarketAccessForex
        Private marketAccessAssignedValue As Boolean = False
        ''' <summary>
        ''' Integers so Interlocked can make them one-way flags: StopTransport and TryBeginFailure
        ''' each succeed once per context.
        ''' </summary>
        Private transportStopped As Integer = 0
        Private failurePublished As Integer = 0

        Public Sub New(generationValue As Long,
                       serverUriValue As Uri,
                       licenseValue As String,
                       accountValue As String,
                       heartbeatIntervalValue As Integer)
            ' Allocate OS transport resources only while constructing a current session context.
            Generation = generationValue
            ServerUri = serverUriValue
            LicenseKey = licenseValue
            AccountNumber = accountValue
            Socket = New ClientWebSocket()
            ' A zero interval turns off the socket's built-in keep-alive, leaving liveness
            ' entirely to the heartbeat timer and the silence deadline.
            Socket.Options.KeepAliveInterval = TimeSpan.Zero
            Cancellation = New CancellationTokenSource()
            Token = Cancellation.Token
            SendLock = New SemaphoreSlim(1, 1)
            lastAuthoritativeSnapshotTimestamp = 0
            lastAuthoritativeRequestTimestamp = 0

            ' With the default 45000 ms: silence deadline 90000 ms, response deadline min(15000,
            ' max(250, 22500)) = 15000 ms. With 400 ms the heartbeat is raised to 1000, silence
            ' becomes max(15000, 2000) = 15000 and response max(250, 500) = 500.
            Dim heartbeatLease = Math.Max(MinimumHeartbeatIntervalMs, heartbeatIntervalValue)
            HeartbeatIntervalMilliseconds = heartbeatLease
            ' Computed as Long and clamped to Integer.MaxValue, so a very large heartbeat cannot
            ' overflow the doubling.
            Dim inboundLease As Long = CLng(heartbeatLease) * InboundSilenceMultiplier
            inboundLease = Math.Max(MinimumInboundSilenceDeadlineMs, inboundLease)
            inboundLease = Math.Min(CLng(Integer.MaxValue), inboundLease)
            InboundSilenceDeadlineMilliseconds = CInt(inboundLease)
            AuthoritativeResponseDeadlineMilliseconds = Math.Min(
                MaximumAuthoritativeResponseDeadlineMs,
                Math.Max(MinimumAuthoritativeResponseDeadlineMs, heartbeatLease \ 2))
            ' Starting the silence clock at construction means the connect phase counts toward the
            ' first silence check.
            MarkInboundActivity()
        End Sub

        Public Sub MarkInboundActivity()
            ' Any valid inbound frame extends liveness without publishing an event.
            Interlocked.Exchange(lastInboundTimestamp, Stopwatch.GetTimestamp())
        End Sub

        ''' <summary>
        ''' Converts Stopwatch ticks to milliseconds; with a frequency of 10,000,000 ticks per
        ''' second, 25,000,000 elapsed ticks give 2500 ms. Non-positive differences report 0.
        ''' </summary>
        Public Function InboundSilenceAgeMilliseconds() As Long
            Dim lastTimestamp = Interlocked.Read(lastInboundTimestamp)
            Dim elapsedTicks = Stopwatch.GetTimestamp() - lastTimestamp
            If elapsedTicks <= 0 Then
                Return 0
            End If

            Return CLng(elapsedTicks * 1000.0R / Stopwatch.Frequency)
        End Function

        Public Sub SetAuthorizationData(channel As String)
            SetRuntimeAuthorizationDataCore(channel, String.Empty, String.Empty,
                                            String.Empty, String.Empty, String.Empty, True)
        End Sub

        ''' <summary>
        ''' Stores the authorization reply with the session channel not yet acknowledged, so the
        ''' session subscription must succeed before the trade channel is subscribed.
        ''' </summary>
        Public Sub SetRuntimeAuthorizationData(channel As String,
                                               auth As String,
                                               tradeChannelData As String,
                                               sessionChannel As String,
                                               sessionAuth As String,
                                               sessionChannelData As String)
            SetRuntimeAuthorizationDataCore(channel, auth, tradeChannelData,
                                            sessionChannel, sessionAuth,
                                            sessionChannelData, False)
        End Sub

        Private Sub SetRuntimeAuthorizationDataCore(channel As String,
                                                    auth As String,
                                                    tradeChannelData As String,
                                                    sessionChannel As String,
                                                    sessionAuth As String,
                                                    sessionChannelData As String,
                                                    sessionAlreadyAcknowledged As Boolean)
            ' A new channel invalidates every synchronization obligation from the old channel.
            Dim discardedPendingResponseTimer As Timer = Nothing
            SyncLock mutableStateLock
                privateChannelValue = channel
                privateAuthValue = auth
                privateChannelDataValue = tradeChannelData
                sessionControlChannelValue = sessionChannel
                sessionControlAuthValue = sessionAuth
                sessionControlChannelDataValue = sessionChannelData
                sessionControlAcknowledgedValue = sessionAlreadyAcknowledged
                ' The claim flag follows the session flag, so a context stored already
                ' acknowledged can receive trade events without a session round trip.
                tradeSubscriptionClaimedValue = sessionAlreadyAcknowledged
                subscriptionAcknowledgedValue = False
                synchronizationSnapshotReceivedValue = False
                pendingSnapshotValue = Nothing
                subscriptionAuthorizedValue = False
                synchronizationDeadlineClaimedValue = False
                authoritativeFeedHealthyValue = False
                authoritativeResponsePendingValue = False
                ' The pending response timer is taken out under the lock and disposed after it, so
                ' its callback cannot run against the new channel.
                discardedPendingResponseTimer = authoritativeResponseDeadlineTimerValue
                authoritativeResponseDeadlineTimerValue = Nothing
                Interlocked.Exchange(lastAuthoritativeSnapshotTimestamp, 0)
                Interlocked.Exchange(lastAuthoritativeRequestTimestamp, 0)
            End SyncLock
            If discardedPendingResponseTimer IsNot Nothing Then
                discardedPendingResponseTimer.Dispose()
            End If
        End Sub

        ''' <summary>
        ''' The first call fixes the access level for the context; a later call returns True only if
        ''' it asks for the same normalized value, and every call fails after the transport stops.
        ''' </summary>
        Public Function SetMarketAccessFlags(flags As Integer) As Boolean
            Dim normalizedFlags = NormalizeMarketAccessFlags(flags)
            SyncLock mutableStateLock
                If Interlocked.CompareExchange(transportStopped, 0, 0) <> 0 Then
                    Return False
                End If

                If marketAccessAssignedValue Then
                    ' Access is authorized once for a connection generation.
                    Return marketAccessFlagsValue = normalizedFlags
                End If

                marketAccessFlagsValue = normalizedFlags
                marketAccessAssignedValue = True
                Return True
            End SyncLock
        End Function

        Public Function GetMarketAccessFlags() As Integer
            SyncLock mutableStateLock
                Return NormalizeMarketAccessFlags(marketAccessFlagsValue)
            End SyncLock
        End Function

        Public Function IsExpectedPrivateChannel(channel As String) As Boolean
            SyncLock mutableStateLock
                ' Trade events are accepted only after the trade subscription was claimed and only
                ' for the stored trade channel; an empty channel never matches.
                Return sessionControlAcknowledgedValue AndAlso
                       tradeSubscriptionClaimedValue AndAlso
                       channel <> String.Empty AndAlso
                       channel = privateChannelValue
            End SyncLock
        End Function

        ''' <summary>
        ''' Used by session.revoked so only the signed session channel can end the session.
        ''' </summary>
        Public Function IsExpectedSessionControlChannel(channel As String) As Boolean
            SyncLock mutableStateLock
                Return channel <> String.Empty AndAlso
                       sessionControlChannelValue <> String.Empty AndAlso
                       channel = sessionControlChannelValue
            End SyncLock
        End Function

        ''' <summary>
        ''' Hands out the session subscription only before it has been acknowledged and while every
        ''' part is present, so it is sent at most once per handshake.
        ''' </summary>
        Public Function TryGetSessionControlSubscription(ByRef channel As String,
                                                         ByRef auth As String,
                                                         ByRef channelData As String) As Boolean
            channel = String.Empty
            auth = String.Empty
            channelData = String.Empty
            SyncLock mutableStateLock
                If Interlocked.CompareExchange(transportStopped, 0, 0) <> 0 OrElse
                   sessionControlAcknowledgedValue OrElse
                   tradeSubscriptionClaimedValue OrElse
                   sessionControlChannelValue = String.Empty OrElse
                   sessionControlAuthValue = String.Empty OrElse
                   sessionControlChannelDataValue = String.Empty Then
                    Return False
                End If

                channel = sessionControlChannelValue
                auth = sessionControlAuthValue
                channelData = sessionControlChannelDataValue
                Return True
            End SyncLock
        End Function

        ''' <summary>
        ''' Claims the step from session to trade subscription exactly once: the session channel
        ''' must match and the trade credentials be present, and the trade values are returned for
        ''' the subscribe message.
        ''' </summary>
        Public Function TryAcknowledgeSessionControlSubscription(channel As String,
                                                                ByRef tradeChannel As String,
                                                                ByRef tradeAuth As String,
                                                                ByRef tradeChannelData As String) _
                                                                As Boolean
            tradeChannel = String.Empty
            tradeAuth = String.Empty
            tradeChannelData = String.Empty
            SyncLock mutableStateLock
                If Interlocked.CompareExchange(transportStopped, 0, 0) <> 0 OrElse
                   sessionControlAcknowledgedValue OrElse
                   tradeSubscriptionClaimedValue OrElse
                   channel = String.Empty OrElse
                   channel <> sessionControlChannelValue OrElse
                   privateChannelValue = String.Empty OrElse
                   privateAuthValue = String.Empty OrElse
                   privateChannelDataValue = String.Empty Then
                    Return False
                End If

                sessionControlAcknowledgedValue = True
                tradeSubscriptionClaimedValue = True
                tradeChannel = privateChannelValue
                tradeAuth = privateAuthValue
                tradeChannelData = privateChannelDataValue
                Return True
            End SyncLock
        End Function

        ''' <summary>
        ''' Records the trade channel's subscription success; if a sync snapshot has already
        ''' arrived, this completes authorization and returns that snapshot.
        ''' </summary>
        Public Function RecordSubscriptionAcknowledgement(channel As String,
                                                         ByRef authoritativeSnapshot As String) As Boolean
            SyncLock mutableStateLock
                ' A repeated acknowledgement must never reset the synchronization clock.
                If subscriptionAuthorizedValue OrElse synchronizationDeadlineClaimedValue Then
                    Return False
                End If

                If Not sessionControlAcknowledgedValue OrElse
                   Not tradeSubscriptionClaimedValue OrElse
                   channel = String.Empty OrElse channel <> privateChannelValue Then
                    Return False
                End If

                subscriptionAcknowledgedValue = True
                Return TryCompleteAuthorizationLocked(authoritativeSnapshot)
            End SyncLock
        End Function

        ''' <summary>
        ''' Stores a valid snapshot before authorization and marks the feed healthy; only a
        ''' trade.sync sets the synchronization flag, so a trade.update alone cannot complete the
        ''' handshake but can replace the snapshot that will be published.
        ''' </summary>
        Public Function RecordPreAuthorizationSnapshot(channel As String,
                                                       payload As String,
                                                       isSynchronizationSnapshot As Boolean,
                                                       ByRef authoritativeSnapshot As String) As Boolean
            SyncLock mutableStateLock
                If subscriptionAuthorizedValue OrElse synchronizationDeadlineClaimedValue Then
                    Return False
                End If

                If Not sessionControlAcknowledgedValue OrElse
                   Not tradeSubscriptionClaimedValue OrElse
                   channel = String.Empty OrElse channel <> privateChannelValue OrElse
                   Not IsValidAuthoritativeSnapshotPayload(payload) Then
                    Return False
                End If

                pendingSnapshotValue = payload
                RecordAuthoritativeFeedHealthLocked()
                If isSynchronizationSnapshot Then
                    synchronizationSnapshotReceivedValue = True
                End If

                Return TryCompleteAuthorizationLocked(authoritativeSnapshot)
            End SyncLock
        End Function

        ''' <summary>
        ''' Must be called with mutableStateLock held; on success it starts the resync interval from
        ''' now and hands over the pending snapshot exactly once.
        ''' </summary>
        Private Function TryCompleteAuthorizationLocked(ByRef authoritativeSnapshot As String) As Boolean
            ' Handshake and a valid snapshot may arrive in either order before authorization exists.
            If Not sessionControlAcknowledgedValue OrElse
               Not tradeSubscriptionClaimedValue OrElse
               Not subscriptionAcknowledgedValue OrElse
               Not synchronizationSnapshotReceivedValue OrElse
               String.IsNullOrWhiteSpace(pendingSnapshotValue) Then
                Return False
            End If

            subscriptionAuthorizedValue = True
            Interlocked.Exchange(lastAuthoritativeRequestTimestamp,
                                 Stopwatch.GetTimestamp())
            authoritativeSnapshot = pendingSnapshotValue
            pendingSnapshotValue = Nothing
            Return True
        End Function

        Public Function RecordAuthorizedSnapshot(channel As String,
                                                 payload As String) As Boolean
            Return RecordAuthorizedSnapshotCore(channel, payload, False)
        End Function

        Public Function RecordAuthorizedSynchronization(channel As String,
                                                        payload As String) As Boolean
            Return RecordAuthorizedSnapshotCore(channel, payload, True)
        End Function

        ''' <summary>
        ''' Accepts a valid snapshot only on the authorized trade channel; a trade.sync additionally
        ''' settles a pending resync request and returns its timer for disposal outside the lock.
        ''' </summary>
        Private Function RecordAuthorizedSnapshotCore(channel As String,
                                                      payload As String,
                                                      satisfiesAuthoritativeResponse As Boolean) As Boolean
            Dim completedResponseTimer As Timer = Nothing
            SyncLock mutableStateLock
                If Not sessionControlAcknowledgedValue OrElse
                   Not tradeSubscriptionClaimedValue OrElse
                   Not subscriptionAuthorizedValue OrElse
                   channel = String.Empty OrElse channel <> privateChannelValue OrElse
                   Not IsValidAuthoritativeSnapshotPayload(payload) Then
                    Return False
                End If

                RecordAuthoritativeFeedHealthLocked()
                If satisfiesAuthoritativeResponse Then
                    authoritativeResponsePendingValue = False
                    completedResponseTimer = authoritativeResponseDeadlineTimerValue
                    authoritativeResponseDeadlineTimerValue = Nothing
                End If
            End SyncLock
            If completedResponseTimer IsNot Nothing Then
                completedResponseTimer.Dispose()
            End If

            Return True
        End Function

        Private Sub RecordAuthoritativeFeedHealthLocked()
            authoritativeFeedHealthyValue = True
            Interlocked.Exchange(lastAuthoritativeSnapshotTimestamp,
                                 Stopwatch.GetTimestamp())
        End Sub

        Public Function IsAuthoritativeFeedHealthy() As Boolean
            SyncLock mutableStateLock
                Return authoritativeFeedHealthyValue
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns -1 until a snapshot time is recorded and again after a reset; otherwise the age
        ''' in milliseconds, computed like InboundSilenceAgeMilliseconds.
        ''' </summary>
        Public Function AuthoritativeFeedAgeMilliseconds() As Long
            Dim lastTimestamp = Interlocked.Read(lastAuthoritativeSnapshotTimestamp)
            If lastTimestamp <= 0 Then
                Return -1
            End If

            Dim elapsedTicks = Stopwatch.GetTimestamp() - lastTimestamp
            If elapsedTicks <= 0 Then
                Return 0
            End If

            Return CLng(elapsedTicks * 1000.0R / Stopwatch.Frequency)
        End Function

        Public Function TryBeginAuthoritativeResponseWait(ByRef channel As String) As Boolean
            channel = String.Empty
            SyncLock mutableStateLock
                If Interlocked.CompareExchange(transportStopped, 0, 0) <> 0 OrElse
                   Not subscriptionAuthorizedValue OrElse
                   Not authoritativeFeedHealthyValue OrElse
                   authoritativeResponsePendingValue OrElse
                   privateChannelValue = String.Empty Then
                    Return False
                End If

                Dim nowTimestamp = Stopwatch.GetTimestamp()
                ' On a machine where Stopwatch.Frequency is 10,000,000, the 180000 ms interval is
                ' 1,800,000,000 ticks.
                Dim intervalTicks = CLng(Stopwatch.Frequency * CDbl(AuthoritativeRequestIntervalMs) / 1000.0R)
                Dim lastRequest = Interlocked.Read(lastAuthoritativeRequestTimestamp)
                ' If authorization completes 2 s after the heartbeat started, the 180 s tick is
                ' only 178 s later, so with a 45 s heartbeat the first resync ping goes out at the
                ' 225 s tick.
                If nowTimestamp - lastRequest < intervalTicks Then
                    Return False
                End If

                authoritativeResponsePendingValue = True
                Interlocked.Exchange(lastAuthoritativeRequestTimestamp, nowTimestamp)
                channel = privateChannelValue
                Return True
            End SyncLock
        End Function

        Public Function IsAuthoritativeResponsePending() As Boolean
            SyncLock mutableStateLock
                Return authoritativeResponsePendingValue
            End SyncLock
        End Function

        ''' <summary>
        ''' A timer that arrives after the wait was settled, the authorization dropped, or the
        ''' transport stopped is disposed at once instead of being kept.
        ''' </summary>
        Public Sub SetAuthoritativeResponseDeadline(timerValue As Timer)
            SyncLock mutableStateLock
                If Interlocked.CompareExchange(transportStopped, 0, 0) <> 0 OrElse
                   Not subscriptionAuthorizedValue OrElse
                   Not authoritativeResponsePendingValue Then
                    timerValue.Dispose()
                    Return
                End If

                If authoritativeResponseDeadlineTimerValue IsNot Nothing Then
                    authoritativeResponseDeadlineTimerValue.Dispose()
                End If
                authoritativeResponseDeadlineTimerValue = timerValue
            End SyncLock
        End Sub

        ''' <summary>
        ''' Succeeds only while a resync is still pending; it clears authorization and health so the
        ''' following failure leaves no authorized state behind.
        ''' </summary>
        Public Function TryClaimAuthoritativeResponseTimeout() As Boolean
            SyncLock mutableStateLock
                If Interlocked.CompareExchange(transportStopped, 0, 0) <> 0 OrElse
                   Not subscriptionAuthorizedValue OrElse
                   Not authoritativeResponsePendingValue Then
                    Return False
                End If

                authoritativeResponsePendingValue = False
                subscriptionAuthorizedValue = False
                authoritativeFeedHealthyValue = False
                authoritativeResponseDeadlineTimerValue = Nothing
                Return True
            End SyncLock
        End Function

        Public Function IsAuthorizedForChannel(channel As String) As Boolean
            SyncLock mutableStateLock
                Return subscriptionAuthorizedValue AndAlso
                       authoritativeFeedHealthyValue AndAlso
                       channel <> String.Empty AndAlso
                       channel = privateChannelValue
            End SyncLock
        End Function

        Public Function IsAuthorized() As Boolean
            SyncLock mutableStateLock
                Return subscriptionAuthorizedValue AndAlso authoritativeFeedHealthyValue
            End SyncLock
        End Function

        ''' <summary>
        ''' Succeeds only before authorization and while a trade channel is stored; setting the
        ''' claimed flag blocks any late acknowledgement from completing the handshake.
        ''' </summary>
        Public Function TryClaimSynchronizationTimeout() As Boolean
            SyncLock mutableStateLock
                If Interlocked.CompareExchange(transportStopped, 0, 0) <> 0 OrElse
                   subscriptionAuthorizedValue OrElse
                   synchronizationDeadlineClaimedValue OrElse
                   privateChannelValue = String.Empty Then
                    Return False
                End If

                synchronizationDeadlineClaimedValue = True
                Return True
            End SyncLock
        End Function

        ''' <summary>
        ''' Drops authorization and health and cancels any pending resync wait; channel data stays,
        ''' so the session is not reset to an earlier handshake step.
        ''' </summary>
        Public Sub SetUnauthorized()
            Dim discardedPendingResponseTimer As Timer = Nothing
            SyncLock mutableStateLock
                subscriptionAuthorizedValue = False
                authoritativeFeedHealthyValue = False
                authoritativeResponsePendingValue = False
                discardedPendingResponseTimer = authoritativeResponseDeadlineTimerValue
                authoritativeResponseDeadlineTimerValue = Nothing
            End SyncLock
            If discardedPendingResponseTimer IsNot Nothing Then
                discardedPendingResponseTimer.Dispose()
            End If
        End Sub

        Public Function TryBeginFailure() As Boolean
            Return Interlocked.CompareExchange(failurePublished, 1, 0) = 0
        End Function

        ''' <summary>
        ''' Replaces any earlier heartbeat timer; after the transport stops, the new timer is
        ''' disposed immediately so no orphan timer keeps firing.
        ''' </summary>
        Public Sub SetHeartbeat(timerValue As Timer)
            SyncLock mutableStateLock
                If Interlocked.CompareExchange(transportStopped, 0, 0) <> 0 Then
                    timerValue.Dispose()
                    Return
                End If

                If heartbeatTimerValue IsNot Nothing Then
                    heartbeatTimerValue.Dispose()
                End If
                heartbeatTimerValue = timerValue
            End SyncLock
        End Sub

        ''' <summary>
        ''' Refused after authorization as well as after stop, so a deadline armed late cannot fail
        ''' an already completed handshake.
        ''' </summary>
        Public Sub SetSynchronizationDeadline(timerValue As Timer)
            SyncLock mutableStateLock
                If Interlocked.CompareExchange(transportStopped, 0, 0) <> 0 OrElse
                   subscriptionAuthorizedValue Then
                    timerValue.Dispose()
                    Return
                End If

                If synchronizationDeadlineTimerValue IsNot Nothing Then
                    synchronizationDeadlineTimerValue.Dispose()
                End If
                synchronizationDeadlineTimerValue = timerValue
            End SyncLock
        End Sub

        Public Sub CancelSynchronizationDeadline()
            SyncLock mutableStateLock
                If synchronizationDeadlineTimerValue IsNot Nothing Then
                    synchronizationDeadlineTimerValue.Dispose()
                    synchronizationDeadlineTimerValue = Nothing
                End If
            End SyncLock
        End Sub

        Public Sub StopTransport()
            ' Exchanging transportStopped makes stop and failure teardown idempotent.
            If Interlocked.Exchange(transportStopped, 1) = 0 Then
                Dim heartbeatTimer As Timer = Nothing
                Dim synchronizationTimer As Timer = Nothing
                Dim pendingResponseTimer As Timer = Nothing
                ' All flags, channel data and timers are reset under the lock, and the timers are
                ' disposed after it is released.
                SyncLock mutableStateLock
                    subscriptionAuthorizedValue = False
                    subscriptionAcknowledgedValue = False
                    synchronizationSnapshotReceivedValue = False
                    pendingSnapshotValue = Nothing
                    synchronizationDeadlineClaimedValue = False
                    privateChannelValue = String.Empty
                    privateAuthValue = String.Empty
                    privateChannelDataValue = String.Empty
                    sessionControlChannelValue = String.Empty
                    sessionControlAuthValue = String.Empty
                    sessionControlChannelDataValue = String.Empty
                    sessionControlAcknowledgedValue = False
                    tradeSubscriptionClaimedValue = False
                    authoritativeFeedHealthyValue = False
                    authoritativeResponsePendingValue = False
                    Interlocked.Exchange(lastAuthoritativeSnapshotTimestamp, 0)
                    Interlocked.Exchange(lastAuthoritativeRequestTimestamp, 0)
                    heartbeatTimer = heartbeatTimerValue
                    heartbeatTimerValue = Nothing
                    synchronizationTimer = synchronizationDeadlineTimerValue
                    synchronizationDeadlineTimerValue = Nothing
                    pendingResponseTimer = authoritativeResponseDeadlineTimerValue
                    authoritativeResponseDeadlineTimerValue = Nothing
                End SyncLock
                If heartbeatTimer IsNot Nothing Then
                    heartbeatTimer.Dispose()
                End If
                If synchronizationTimer IsNot Nothing Then
                    synchronizationTimer.Dispose()
                End If
                If pendingResponseTimer IsNot Nothing Then
                    pendingResponseTimer.Dispose()
                End If

                ' Inform blocking waiters first, allowing outstanding async work to unwind.
                Try
                    ' Cancelling first lets awaiting sends, receives and delays observe the token
                    ' before the socket is aborted beneath them.
                    Cancellation.Cancel()
                Catch
                End Try

                Try
                    ' Abort closes the socket without a close handshake; errors during teardown
                    ' are ignored because the context is no longer used.
                    Socket.Abort()
                    Socket.Dispose()
                Catch
                End Try
                Try
                    Cancellation.Dispose()
                Catch
                End Try
            End If
        End Sub
    End Class

    ''' <summary>
    ''' POSTs the authorization request, bounds and checks the reply, maps HTTP failures to a
    ''' permanent rejection or a temporary failure, and validates channels and plan before returning
    ''' the result.
    ''' </summary>
    Private Shared Async Function RequestRuntimeAuthorizationAsync(context As ConnectionContext,
                                                                  socketId As String) _
                                                                  As Task(Of RuntimeAuthorizationResult)
        ' HttpClient is shared across sessions; generation checks separate stale responses.
        If String.IsNullOrWhiteSpace(socketId) Then
            Throw New InvalidDataException("Missing socket identifier.")
        End If
        ThrowIfObsolete(context)
        Dim request = BuildRuntimeAuthorizationRequest(context, socketId)

        ' The authorization endpoint is on the same host and port as the WebSocket URL, as derived
        ' by ApiUri.
        Dim serverUri = ApiUri(context.ServerUri, "/api/v2/runtime/authorize")
        Using postContent As New StringContent(SerializeObject(request),
                                              Encoding.UTF8,
                                              "application/json")
            Using response = Await httpClient.PostAsync(serverUri,
                                                       postContent,
                                                       context.Token).ConfigureAwait(False)
                ThrowIfObsolete(context)

                ' The declared length is checked against the 32 KiB ceiling before body I/O.
                Dim declaredLength = response.Content.Headers.ContentLength
                ' A declared length over 32768 bytes fails before any body is read; a reply
                ' without a declared length is still bounded by the buffering call below.
                If declaredLength.HasValue AndAlso
                   declaredLength.Value > MaximumRuntimeAuthorizationResponseBytes Then
                    Throw New InvalidDataException(
                        "Runtime authorization response is too large.")
                End If

                ' LoadIntoBufferAsync with a size limit fails if the body grows beyond 32768
                ' bytes, so an undeclared length cannot force an unbounded read.
                Await response.Content.LoadIntoBufferAsync(
                    MaximumRuntimeAuthorizationResponseBytes).ConfigureAwait(False)
                Dim responseText = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                ThrowIfObsolete(context)
                ' The decoded text is also capped at 16384 characters and re-measured in UTF-8
                ' bytes.
                If responseText.Length > MaximumRuntimeAuthorizationResponseCharacters OrElse
                   Encoding.UTF8.GetByteCount(responseText) >
                       MaximumRuntimeAuthorizationResponseBytes Then
                    Throw New InvalidDataException(
                        "Runtime authorization response is too large.")
                End If
                ' Error bodies are parsed only for a message; a body that is not JSON leaves the
                ' default text in place.
                If Not response.IsSuccessStatusCode Then
                    Dim detail = "License or MT5 account authorization failed."
                    Try
                        detail = GetString(ParseObject(responseText), "message")
                        If String.IsNullOrWhiteSpace(detail) Then
                            detail = "License or MT5 account authorization failed."
                        End If
                    Catch
                    End Try

                    ' 401, 403 and 422 become UnauthorizedAccessException, which
                    ' HandleMessageAsync reports with the rejection prefix; any other status
                    ' becomes a temporary failure.
                    If IsPermanentAuthorizationRejection(response.StatusCode) Then
                        Throw New UnauthorizedAccessException(detail)
                    End If

                    Throw New HttpRequestException(
                        "Runtime authorization service is temporarily unavailable.")
                End If
                ' The duplicate and well-formedness scan runs before ParseObject, so a reply with
                ' repeated keys is refused instead of being resolved to one of its values.
                If HasDuplicateJsonObjectKeys(responseText) Then
                    Throw New InvalidDataException(
                        "Authorization response contains duplicate or invalid JSON keys.")
                End If

                Dim authorization = ParseObject(responseText)
                Dim auth As String = String.Empty
                Dim channel As String = String.Empty
                Dim tradeChannelData As String = String.Empty
                Dim sessionAuth As String = String.Empty
                Dim sessionChannel As String = String.Empty
                Dim sessionChannelData As String = String.Empty
                If Not TryParseRuntimeAuthorizationChannels(authorization, auth, channel,
                                                            tradeChannelData, sessionAuth,
                                                            sessionChannel,
                                                            sessionChannelData) Then
                    Throw New InvalidDataException("Invalid authorization response.")
                End If

                ' The plan must match the authorized trade channel.
                Dim marketAccessFlags = ParseRequiredMarketAccessPlan(authorization, channel)
                ThrowIfObsolete(context)

                Return New RuntimeAuthorizationResult(auth,
                                                     channel,
                                                     tradeChannelData,
                                                     sessionAuth,
                                                     sessionChannel,
                                                     sessionChannelData,
                                                     marketAccessFlags)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Applies the authorization result to the context, moves the status to Subscribing, arms the
    ''' synchronization deadline, and sends the session channel subscription.
    ''' </summary>
    Private Shared Async Function AuthorizeRuntimeAsync(context As ConnectionContext,
                                                       socketId As String) As Task
        ' The authorization result publishes all authorization data as one state transition.
        Dim result = Await RequestRuntimeAuthorizationAsync(context, socketId).ConfigureAwait(False)
        ThrowIfObsolete(context)
        ' The plan's market access must be accepted by the context before any channel data is
        ' stored.
        If Not context.SetMarketAccessFlags(result.MarketAccessFlags) Then
            Throw New InvalidDataException("Runtime market access could not be retained.")
        End If
        context.SetRuntimeAuthorizationData(result.Channel, result.Auth, result.TradeChannelData,
                                            result.SessionChannel, result.SessionAuth,
                                            result.SessionChannelData)
        SetStatus(context, ConnectorState.Subscribing, "SESSION_CONTROL_CHANNEL")
        ' The deadline starts before the session subscription is sent, so the whole subscribe and
        ' sync sequence must finish within 15 s.
        StartSynchronizationDeadline(context, SynchronizationHandshakeTimeoutMs)
        Dim sessionChannel = String.Empty
        Dim sessionAuth = String.Empty
        Dim sessionChannelData = String.Empty
        ' Reading the subscription back from the context means a transport stopped in the meantime
        ' yields an error instead of a send on a dead session.
        If Not context.TryGetSessionControlSubscription(
                sessionChannel, sessionAuth, sessionChannelData) Then
            Throw New InvalidDataException(
                "Runtime session control authorization could not be retained.")
        End If

        Await SendMessageAsync(
            context,
            BuildPrivateSubscriptionMessage(sessionChannel, sessionAuth, sessionChannelData)).ConfigureAwait(False)
    End Function

    Private Shared Async Function SendMessageAsync(context As ConnectionContext, message As String) As Task
        ' ClientWebSocket permits concurrent receive/send, but not concurrent sends.
        ' WaitAsync honours the context token, so a send queued behind another ends with
        ' OperationCanceledException once the session stops.
        Await context.SendLock.WaitAsync(context.Token).ConfigureAwait(False)
        Try
            ThrowIfObsolete(context)
            ' A closed or aborted socket raises InvalidOperationException, which callers report as
            ' a send or connection failure.
            If context.Socket.State <> WebSocketState.Open Then
                Throw New InvalidOperationException("WebSocket is not open.")
            End If

            ' Each message is sent as a single complete text frame.
            Dim bytes = Encoding.UTF8.GetBytes(message)
            Await context.Socket.SendAsync(New ArraySegment(Of Byte)(bytes), WebSocketMessageType.Text, True, context.Token).ConfigureAwait(False)
            ThrowIfObsolete(context)
        Finally
            context.SendLock.Release()
        End Try
    End Function

    ''' <summary>
    ''' Connects within the timeout, starts the heartbeat, and runs the receive loop until the
    ''' session ends; any non-cancellation failure is reported as CONNECT_FAILED.
    ''' </summary>
    Private Shared Async Function ConnectAndRunAsync(context As ConnectionContext) As Task
        ' The token supplies connect timeout; receive liveness is separately enforced while receiving.
        Try
            ThrowIfObsolete(context)
            ' ServicePointManager.SecurityProtocol is a process-wide setting, so this assignment
            ' replaces the protocol choice for other code in the same process as well.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Using connectSource = CancellationTokenSource.CreateLinkedTokenSource(context.Token)
                connectSource.CancelAfter(ConnectTimeoutMs)
                Try
                    Await context.Socket.ConnectAsync(context.ServerUri, connectSource.Token).ConfigureAwait(False)
                Catch ex As OperationCanceledException
                    ' Tells a connect timeout apart from a session stop: only when the linked
                    ' source fired but the session token did not is it reported as a timeout.
                    If Not context.Token.IsCancellationRequested AndAlso
                       connectSource.IsCancellationRequested Then
                        Throw New TimeoutException("WebSocket connection timed out.", ex)
                    End If

                    Throw
                End Try
            End Using
            ThrowIfObsolete(context)
            ' The silence clock restarts once the socket is open, so a slow connect does not eat
            ' into the first receive deadline.
            context.MarkInboundActivity()

            SetStatus(context, ConnectorState.TransportConnected, "SOCKET_OPEN")
            ' The heartbeat starts before any server message, so silence checks and pings run
            ' during the authorization handshake too.
            StartHeartbeat(context)
            ThrowIfObsolete(context)
            Await ReceiveLoopAsync(context).ConfigureAwait(False)
            ThrowIfObsolete(context)
        Catch ex As OperationCanceledException
        Catch ex As Exception
            WriteDebugLog("Connection failed: " & ex.Message)
            FailCurrentConnection(context, "CONNECT_FAILED", "ERROR: Connection to SysaVex cloud servers failed.")
        End Try
    End Function

    ''' <summary>
    ''' Receives and handles whole messages until the token is cancelled, the context is replaced,
    ''' the socket closes, or a handler returns False; unexpected errors are reported as
    ''' CONNECTION_INTERRUPTED.
    ''' </summary>
    Private Shared Async Function ReceiveLoopAsync(context As ConnectionContext) As Task
        Try
            Do While (Not context.Token.IsCancellationRequested AndAlso
                      IsCurrentConnection(context) AndAlso
                      context.Socket.State = WebSocketState.Open)
                Dim message = Await ReceiveMessageAsync(context).ConfigureAwait(False)
                If message Is Nothing Then
                    Exit Do
                End If

                Dim shouldContinue = Await HandleMessageAsync(context, message).ConfigureAwait(False)
                If Not shouldContinue Then
                    Exit Do
                End If
            Loop
        Catch ex As OperationCanceledException
        Catch ex As Exception
            WriteDebugLog("Receive failed: " & ex.Message)
            If IsCurrentConnection(context) AndAlso Not context.Token.IsCancellationRequested Then
                FailCurrentConnection(context, "CONNECTION_INTERRUPTED", "ERROR: Connection to SysaVex cloud servers interrupted.")
            End If
        Finally
            ' Runs on every exit, so authorization is always cleared, a non-error state becomes
            ' Disconnected, and the transport is torn down.
            context.SetUnauthorized()
            SetDisconnectedIfCurrent(context)
            context.StopTransport()
        End Try
    End Function

    Private Shared Async Function ReceiveMessageAsync(context As ConnectionContext) As Task(Of String)
        ' Continue receiving until EndOfMessage so fragmented frames form one logical message.
        Dim buffer = New Byte(8191) {}
        Dim accumulator As New InboundMessageAccumulator()
        Do
            ThrowIfObsolete(context)
            ' Each fragment waits against a fresh silence deadline; with the default heartbeat a
            ' gap over 90000 ms between fragments ends the session as STALE_INBOUND.
            Dim receiveTask = context.Socket.ReceiveAsync(
                New ArraySegment(Of Byte)(buffer),
                context.Token)

            Dim silenceDeadline As Task
            Using silenceSource = CancellationTokenSource.CreateLinkedTokenSource(
                context.Token)
                silenceDeadline = Task.Delay(
                    context.InboundSilenceDeadlineMilliseconds,
                    silenceSource.Token)
                ' WhenAny races the receive against the deadline; if the deadline wins, the
                ' session fails and Nothing ends the receive loop.
                Dim completed = Await Task.WhenAny(receiveTask, silenceDeadline).ConfigureAwait(False)
                If completed Is silenceDeadline Then
                    FailCurrentConnection(context,
                                          "STALE_INBOUND",
                                          "ERROR: Connection timed out. Reconnecting.")
                    Return Nothing
                End If
                ' Cancelling the delay after the receive wins releases its timer instead of
                ' leaving it to run out.
                silenceSource.Cancel()
            End Using

            Dim result = Await receiveTask.ConfigureAwait(False)
            ThrowIfObsolete(context)
            ' Any received frame, even an unfinished fragment, counts as inbound activity for the
            ' silence checks.
            context.MarkInboundActivity()

            ' A close frame ends the session as a server disconnect and is reported to the caller
            ' as an error.
            If result.MessageType = WebSocketMessageType.Close Then
                FailCurrentConnection(context, "SERVER_DISCONNECTED", "ERROR: You have been disconnected by the server.")
                Return Nothing
            End If

            ' Binary frames are refused with an exception, which the receive loop reports as an
            ' interrupted connection.
            If result.MessageType <> WebSocketMessageType.Text Then
                Throw New InvalidDataException(
                    "WebSocket message must be UTF-8 text.")
            End If

            If accumulator.Append(buffer, result.Count,
                                  result.EndOfMessage) Then
                Return accumulator.GetMessage()
            End If
        Loop
    End Function

    ''' <summary>
    ''' Validates the message as one JSON object and dispatches on its event name; unknown events
    ''' are ignored, and each terminal failure publishes its own error and returns False.
    ''' </summary>
    Private Shared Async Function HandleMessageAsync(context As ConnectionContext, message As String) As Task(Of Boolean)
        ' Returning false stops receive only for terminal current-connection failures.
        ThrowIfObsolete(context)
        ' Malformed or duplicate-key messages throw, ending the session as CONNECTION_INTERRUPTED,
        ' so ParseObject only ever sees well-formed JSON.
        If HasDuplicateJsonObjectKeys(message) Then
            Throw New InvalidDataException(
                "WebSocket message contains duplicate or invalid JSON keys.")
        End If

        Dim values = ParseObject(message)
        If values Is Nothing Then
            Throw New InvalidDataException(
                "WebSocket message must be a JSON object.")
        End If
        Select Case GetString(values, "event")
            ' The server's first event starts authorization; every error from it is converted to a
            ' status here and the receive loop is stopped.
            Case "pusher:connection_established"
                SetStatus(context, ConnectorState.Authorizing, "RUNTIME_AUTH")
                Try
                    Await AuthorizeRuntimeAsync(context, ExtractSocketId(values)).ConfigureAwait(False)
                Catch ex As UnauthorizedAccessException
                    ' Only deterministic authorization rejection tells the MT5 layer to forget credentials.
                    FailCurrentConnection(context, "AUTH_REJECTED", BuildAuthorizationRejectedClientMessage(ex.Message))
                    Return False
                Catch ex As OperationCanceledException
                    If IsCurrentConnection(context) AndAlso
                       Not context.Token.IsCancellationRequested Then
                        WriteDebugLog("Authorization timed out: " & ex.Message)
                        FailCurrentConnection(context, "AUTH_TIMEOUT",
                                              "ERROR: Cloud authorization timed out. Reconnecting.")
                    End If
                    Return False
                Catch ex As Exception
                    WriteDebugLog("Authorization failed: " & ex.Message)
                    FailCurrentConnection(context, "AUTH_FAILED", "ERROR: Authentication failed. Disconnected from server.")
                    Return False
                End Try
            ' A subscription success is first offered as the session channel acknowledgement,
            ' which sends the trade subscription; otherwise it is treated as the trade channel's
            ' acknowledgement.
            Case "pusher_internal:subscription_succeeded", "pusher:subscription_succeeded"
                ThrowIfObsolete(context)
                Dim subscribedChannel = GetString(values, "channel")
                Dim tradeChannel = String.Empty
                Dim tradeAuth = String.Empty
                Dim tradeChannelData = String.Empty
                If context.TryAcknowledgeSessionControlSubscription(
                        subscribedChannel,
                        tradeChannel,
                        tradeAuth,
                        tradeChannelData) Then
                    SetStatus(context, ConnectorState.Subscribing, "PRIVATE_CHANNEL")
                    Await SendMessageAsync(
                        context,
                        BuildPrivateSubscriptionMessage(
                            tradeChannel,
                            tradeAuth,
                            tradeChannelData)).ConfigureAwait(False)
                    Return True
                Else
                    ' A success for any other channel, or a repeat, is ignored because
                    ' RecordSubscriptionAcknowledgement returns False.
                    Dim authoritativeSnapshot As String = Nothing
                    If context.RecordSubscriptionAcknowledgement(
                        subscribedChannel,
                        authoritativeSnapshot) Then
                        If Not PublishCompletedAuthorization(
                            context, authoritativeSnapshot) Then
                            Return False
                        End If
                    End If
                End If
            ' Only a revocation naming the current session channel ends the session; others are
            ' ignored.
            Case "session.revoked"
                ThrowIfObsolete(context)
                Dim revokedSessionChannel = GetString(values, "channel")
                If Not context.IsExpectedSessionControlChannel(
                       revokedSessionChannel) Then
                    ' Control-plane notifications carry the signed channel; unrelated traffic cannot revoke this generation.
                    Return True
                End If

                FailCurrentConnection(context, "SESSION_REVOKED", "ERROR: PRISM_SESSION_REVOKED: Runtime session revoked. Reauthorizing.")
                Return False
            ' Before authorization a valid sync can complete the handshake; after it, each sync
            ' replaces the unread snapshot and settles any pending resync request.
            Case "trade.sync"
                ThrowIfObsolete(context)
                Dim syncChannel = GetString(values, "channel")
                If Not context.IsExpectedPrivateChannel(syncChannel) Then
                    ' A signed stale authoritative response cannot affect the current channel state.
                    Return True
                End If

                ' The snapshot sits in data.payload, where data may be an object or a JSON-encoded
                ' string; a missing or invalid payload on the expected channel ends the session.
                Dim syncPayload = GetString(GetObject(values, "data"), "payload")
                If String.IsNullOrWhiteSpace(syncPayload) Then
                    FailCurrentConnection(context, "SYNC_SNAPSHOT_MISSING", "ERROR: Cloud synchronization failed. Reconnecting.")
                    Return False
                End If
                If Not IsValidAuthoritativeSnapshotPayload(syncPayload) Then
                    FailCurrentConnection(context, "SYNC_SNAPSHOT_INVALID", "ERROR: Cloud synchronization failed. Reconnecting.")
                    Return False
                End If
                ' When the context refuses the snapshot as authorized, it may still be a
                ' pre-authorization snapshot; it is stored there and may complete authorization.
                If context.RecordAuthorizedSynchronization(syncChannel, syncPayload) Then
                    EnqueueMessage(syncPayload, context.Generation, False)
                Else
                    Dim authoritativeSnapshot As String = Nothing
                    If context.RecordPreAuthorizationSnapshot(syncChannel, syncPayload, True, authoritativeSnapshot) AndAlso
                       Not PublishCompletedAuthorization(context, authoritativeSnapshot) Then
                        Return False
                    End If
                End If
            ' Handled like trade.sync except that an update neither satisfies a pending resync
            ' nor, on its own, completes authorization.
            Case "trade.update"
                ThrowIfObsolete(context)
                Dim updateChannel = GetString(values, "channel")
                If Not context.IsExpectedPrivateChannel(updateChannel) Then
                    ' A signed stale authoritative response cannot affect the current channel state.
                    Return True
                End If

                Dim updatePayload = GetString(GetObject(values, "data"), "payload")
                If String.IsNullOrWhiteSpace(updatePayload) Then
                    FailCurrentConnection(context, "UPDATE_SNAPSHOT_MISSING", "ERROR: Cloud update failed. Reconnecting.")
                    Return False
                End If
                If Not IsValidAuthoritativeSnapshotPayload(updatePayload) Then
                    FailCurrentConnection(context, "UPDATE_SNAPSHOT_INVALID", "ERROR: Cloud update failed. Reconnecting.")
                    Return False
                End If
                If context.RecordAuthorizedSnapshot(updateChannel, updatePayload) Then
                    EnqueueMessage(updatePayload, context.Generation, False)
                Else
                    Dim authoritativeSnapshot As String = Nothing
                    If context.RecordPreAuthorizationSnapshot(updateChannel, updatePayload, False, authoritativeSnapshot) AndAlso
                       Not PublishCompletedAuthorization(context, authoritativeSnapshot) Then
                        Return False
                    End If
                End If
            ' The feed is withdrawn only when the event names the expected trade channel.
            Case "trade.unavailable"
                ThrowIfObsolete(context)
                Dim unavailableChannel = GetString(values, "channel")
                If Not context.IsExpectedPrivateChannel(unavailableChannel) Then
                    ' Only the currently authorized private channel may revoke the feed.
                    Return True
                End If

                FailCurrentConnection(context, "AUTHORITATIVE_FEED_UNAVAILABLE",
                                      "ERROR: SysaVex cloud trade feed unavailable. Reconnecting.")
                Return False
            Case "pusher:ping"
                ' Answering the server's ping with a pong; the send is serialized with the
                ' heartbeat through SendLock.
                Await SendMessageAsync(context, "{""event"":""pusher:pong"",""data"":{}}").ConfigureAwait(False)
            ' Any protocol, subscription or authorization error from the server ends the session
            ' with a generic channel error.
            Case "pusher:error", "pusher:subscription_error", "auth:error"
                FailCurrentConnection(context, "CHANNEL_ERROR", "ERROR: Cloud channel error. Reconnecting.")
                Return False
        End Select
        ' Events that reach this point, including unknown ones, keep the receive loop running.
        Return True
    End Function
End Class
