<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Partial Class WebSocketServer
    ''' <summary>
    ''' Nested in the connector so that the jobs after the licence check can be driven from behind
    ''' it: the authorize endpoint's stand-in always refuses, so those tests hand the context what a
    ''' granted authorization carries, through the calls AuthorizeRuntimeAsync makes with its result.
    ''' </summary>
    Public Class Tests
        Implements IClassFixture(Of CloudStandInFixture)

        ''' <summary>
        ''' The session id is lowercase. AuthorizationAnswerChecks shows that an uppercase copy in
        ''' the session channel and user_id is refused.
        ''' </summary>
        Private Const SessionId As String = "0f8fad5b-d9cb-469f-a165-70867728950e"
        Private Const SessionChannelName As String = SessionChannelPrefix & SessionId
        ''' <summary>
        ''' This is the only channel_data text accepted. An added space, the keys in another order
        ''' or a non-empty user_info are each refused in AuthorizationAnswerChecks.
        ''' </summary>
        Private Const ChannelData As String = "{""user_id"":""" & SessionId & """,""user_info"":{}}"
        ''' <summary>
        ''' A snapshot is framed by '!' and its records are split by '|', with eight comma fields
        ''' each; SnapshotValidatorRules lists the variations that are refused.
        ''' </summary>
        Private Const FirstSnapshot As String = "!101,EURUSD,buy,0.10,1.08500,0,0,2026.12.01 10:00:00!"
        ''' <summary>
        ''' It holds the first record plus a second one, so a test can tell which snapshot GetData
        ''' returned.
        ''' </summary>
        Private Const SecondSnapshot As String = "!101,EURUSD,buy,0.10,1.08500,0,0,2026.12.01 10:00:00|102,XAUUSD,sell,1,2650.5,0,0,2026.12.02 11:30:00!"
        Private Const CompletePlan As String = "{""code"":""complete_all_2_v1"",""label"":""Complete"",""account_limit"":2,""market_access_flags"":7,""markets"":{""forex"":true,""gold"":true,""crypto"":true}}"
        ''' <summary>
        ''' This plan is accepted only together with the starter trade channel;
        ''' AuthorizationAnswerChecks shows that pairing it with the full channel throws.
        ''' </summary>
        Private Const StarterPlan As String = "{""code"":""starter_forex_1_v1"",""label"":""Starter Forex"",""account_limit"":1,""market_access_flags"":1,""markets"":{""forex"":true,""gold"":false,""crypto"":false}}"

        Private ReadOnly cloud As CloudStandInFixture

        ''' <summary>
        ''' xUnit builds a new instance for each test. Because the connector's state is shared and
        ''' test parallelization is off, the connector is stopped here so every test starts from a
        ''' stopped connector in a fresh generation with debug logging off.
        ''' </summary>
        Public Sub New(cloudValue As CloudStandInFixture)
            cloud = cloudValue
            DebugEnabled = False
            StopListening()
        End Sub

        Private Shared Function AuthorizationAnswer(plan As String, channel As String,
                                                    Optional sessionChannel As String = SessionChannelName,
                                                    Optional channelData As String = ChannelData) As Dictionary(Of String, Object)
            ' The answer is built as JSON text and parsed with ParseObject, so the test gets the
            ' same dictionary shape the connector reads from the endpoint. Both channel_data
            ' values are serialized, so they arrive as JSON strings and not as objects.
            Return ParseObject("{""auth"":""key:trade-signature"",""channel"":""" & channel &
                               """,""trade_channel_data"":" & SerializeObject(channelData) &
                               ",""session_auth"":""key:session-signature"",""session_channel"":""" & sessionChannel &
                               """,""session_channel_data"":" & SerializeObject(channelData) &
                               ",""plan"":" & plan & "}")
        End Function

        Private Shared Function ChannelEvent(name As String, channel As String, Optional payload As String = Nothing) As String
            ' This matches a Pusher channel event. Its data is a JSON-encoded string that wraps
            ' the payload, and data is left out when payload is Nothing, as for trade.unavailable
            ' and session.revoked.
            Dim message As New Dictionary(Of String, Object) From {{"event", name}, {"channel", channel}}
            If payload IsNot Nothing Then
                message.Add("data", SerializeObject(New Dictionary(Of String, Object) From {{"payload", payload}}))
            End If
            Return SerializeObject(message)
        End Function

        Private Shared Function WaitForStatus(part As String, Optional milliseconds As Integer = 10000) As String
            Dim watch = Stopwatch.StartNew()
            ' It polls every 20 ms and returns the last status even on timeout, so the caller's
            ' assertion shows the state that was actually reached.
            While Not GetStatus().Contains(part) AndAlso watch.ElapsedMilliseconds < milliseconds
                Thread.Sleep(20)
            End While
            Return GetStatus()
        End Function

        ''' <summary>
        ''' Starts a generation and publishes its context as StartListening does, connects the
        ''' context's socket to the stand-in and gives it a granted authorization, then
        ''' acknowledges the session channel, which sends the trade subscription.
        ''' </summary>
        Private Async Function SubscribeBehindLicenceAsync(plan As String, channel As String) As Task(Of ConnectionContext)
            ' The context is published under connectionStateLock as the current one. The status
            ' readings, the message queue and the generation checks then all refer to it.
            Dim context As New ConnectionContext(BeginNewGeneration(ConnectorState.Connecting, "STARTING"),
                                                 New Uri(cloud.Url), "licence", "5001", HeartbeatIntervalMs)
            SyncLock connectionStateLock
                currentContext = context
            End SyncLock
            ' A real socket to the cloud fixture lets the test see the frames the connector sends,
            ' because the fixture prints every frame it receives.
            Await context.Socket.ConnectAsync(context.ServerUri, CancellationToken.None)

            Dim answer = AuthorizationAnswer(plan, channel)
            Dim auth = "", tradeChannel = "", tradeData = "", sessionAuth = "", sessionChannel = "", sessionData = ""
            ' The channels are parsed first, because ParseRequiredMarketAccessPlan checks the plan
            ' against the parsed trade channel. The flags have to be accepted before the
            ' authorization data is stored.
            Assert.True(TryParseRuntimeAuthorizationChannels(answer, auth, tradeChannel, tradeData, sessionAuth, sessionChannel, sessionData))
            Dim result As New RuntimeAuthorizationResult(auth, tradeChannel, tradeData, sessionAuth, sessionChannel, sessionData,
                                                         ParseRequiredMarketAccessPlan(answer, tradeChannel))
            Assert.True(context.SetMarketAccessFlags(result.MarketAccessFlags))
            context.SetRuntimeAuthorizationData(result.Channel, result.Auth, result.TradeChannelData,
                                                result.SessionChannel, result.SessionAuth, result.SessionChannelData)

            ' The line count is taken as a mark, so WaitForLine only matches lines printed after
            ' the session acknowledgement.
            Dim mark = cloud.LineCount()
            ' Acknowledging the session channel moves the status to SUBSCRIBING and makes the
            ' connector send pusher:subscribe for the trade channel, carrying its channel_data.
            Assert.True(Await HandleMessageAsync(context, ChannelEvent("pusher_internal:subscription_succeeded", SessionChannelName)))
            Assert.EndsWith("state=SUBSCRIBING;detail=PRIVATE_CHANNEL", GetStatus())
            Assert.NotNull(cloud.WaitForLine(mark, "pusher:subscribe", """channel"":""" & channel & """", "channel_data"))
            Return context
        End Function

        Private Async Function AuthorizeBehindLicenceAsync() As Task(Of ConnectionContext)
            ' The trade acknowledgement and a trade.sync complete authorization. The queue then
            ' holds an INFORMATION line followed by the snapshot, and reading both leaves it empty
            ' for the calling test.
            Dim context = Await SubscribeBehindLicenceAsync(CompletePlan, PrismFullTradeChannel)
            Assert.True(Await HandleMessageAsync(context, ChannelEvent("pusher_internal:subscription_succeeded", PrismFullTradeChannel)))
            Assert.True(Await HandleMessageAsync(context, ChannelEvent("trade.sync", PrismFullTradeChannel, FirstSnapshot)))
            Assert.StartsWith("INFORMATION: ", GetData())
            Assert.Equal(FirstSnapshot, GetData())
            Return context
        End Function

        <Fact>
        Public Sub StartRefusesMissingCredentialsBadSchemesAndUnreachableHosts()
            ClearDebugLog()
            ' A missing licence is refused before any connection, and an ERROR message is still
            ' queued for the terminal.
            Assert.False(StartListening(cloud.Url, "", "5001"))
            Assert.EndsWith("state=CREDENTIALSREQUIRED;detail=LICENSE_OR_ACCOUNT_MISSING", GetStatus())
            Assert.Equal("ERROR: License key and MT5 account are required.", GetData())

            ' A scheme other than ws or wss fails the start itself.
            Assert.False(StartListening("http://127.0.0.1:" & cloud.Port & "/app/key", "licence", "5001"))
            Assert.EndsWith("state=ERROR;detail=START_FAILED", GetStatus())

            ' A well-formed ws URL is accepted even though nothing listens on the free port. The
            ' connection failure only shows up later in the status, so the test waits for it.
            Assert.True(StartListening("ws://127.0.0.1:" & CloudStandInFixture.FreePort() & "/app/key", "licence", "5001"))
            Assert.EndsWith("state=ERROR;detail=CONNECT_FAILED", WaitForStatus("state=ERROR"))
            ' Debug logging is off, so nothing is written.
            Assert.Equal("", File.ReadAllText("PrismConnect_Debug.log"))
        End Sub

        <Fact>
        Public Sub StatusFieldsAgreeWithTheOtherReadings()
            ' The empty account makes the start stop at once in a known state, so the full status
            ' text can be compared field by field; code 8 is asserted as the status code for this
            ' state.
            StartListening(cloud.Url, "licence", "")
            Assert.Equal("connector=" & GetVersion() & ";protocol=" & GetProtocolVersion() &
                         ";generation=" & GetSessionGeneration() & ";state=CREDENTIALSREQUIRED;detail=LICENSE_OR_ACCOUNT_MISSING",
                         GetStatus())
            Assert.Equal(8, GetStatusCode())
        End Sub

        <Fact>
        Public Async Function DataGivesControlMessagesFirstOneACallAndOnlyOfTheCurrentGeneration() As Task
            Dim context = Await AuthorizeBehindLicenceAsync()
            ' The update queues the second snapshot. The unavailable event then returns False,
            ' which ends the session, and it queues an ERROR that GetData returns before the
            ' snapshot, even though the ERROR was queued later.
            Assert.True(Await HandleMessageAsync(context, ChannelEvent("trade.update", PrismFullTradeChannel, SecondSnapshot)))
            Assert.False(Await HandleMessageAsync(context, ChannelEvent("trade.unavailable", PrismFullTradeChannel)))
            Assert.Equal("ERROR: SysaVex cloud trade feed unavailable. Reconnecting.", GetData())
            Assert.Equal(SecondSnapshot, GetData())
            Assert.Equal("__EMPTY__", GetData())

            ' StopListening advances the generation, so a message queued for the stopped context's
            ' generation is never returned.
            StopListening()
            EnqueueMessage("ERROR: older generation", context.Generation, True)
            Assert.Equal("__EMPTY__", GetData())
        End Function

        <Fact>
        Public Sub LicenceServerRefusalEndsTheSessionWithItsMessage()
            Dim mark = cloud.LineCount()
            ' StartListening goes through the real authorization POST, which the fixture refuses
            ' with 403. The refusal's message text ends up in the queued ERROR.
            Assert.True(StartListening(cloud.Url, "LIC-TEST", "5001"))
            Assert.EndsWith("state=ERROR;detail=AUTH_REJECTED", WaitForStatus("state=ERROR"))
            Assert.Equal("ERROR: PRISM_AUTH_REJECTED: This stand-in authorizes no licence.", GetData())

            ' The socket id is the second space-separated field of the fixture's "socket <id>
            ' connected" line. It must match the socket_id that the connector posts with the
            ' licence, account, installation id and client version.
            Dim socketLine = cloud.WaitForLine(mark, "socket ", " connected")
            Dim socketId = socketLine.Split(" "c)(1)
            Assert.NotNull(cloud.WaitForLine(mark, "POST /api/v2/runtime/authorize", """license_key"":""LIC-TEST""",
                                             """mt_account"":""5001""", """socket_id"":""" & socketId & """",
                                             """installation_id"":""" & GetStableInstallationId() & """", """client_version"":""2.00"""))
        End Sub

        <Theory>
        <InlineData(False, 7)>
        <InlineData(True, 1)>
        Public Async Function TradeAcknowledgementAndSyncInEitherOrderAuthorize(syncFirst As Boolean, flags As Integer) As Task
            ' Both the starter plan and the full plan are tried. For example, syncFirst True sends
            ' messages(1), the trade.sync, before the acknowledgement, and neither step alone
            ' authorizes the session.
            Dim channel = If(flags = 7, PrismFullTradeChannel, PrismStarterTradeChannel)
            Dim context = Await SubscribeBehindLicenceAsync(If(flags = 7, CompletePlan, StarterPlan), channel)
            Dim messages = {ChannelEvent("pusher_internal:subscription_succeeded", channel), ChannelEvent("trade.sync", channel, FirstSnapshot)}
            Assert.True(Await HandleMessageAsync(context, messages(If(syncFirst, 1, 0))))
            Assert.False(IsSessionAuthorized())
            Assert.True(Await HandleMessageAsync(context, messages(If(syncFirst, 0, 1))))

            Assert.EndsWith("state=AUTHORIZED;detail=PRIVATE_CHANNEL_SYNCHRONIZED", GetStatus())
            ' Once authorized, the information line built for this generation comes first, then
            ' the snapshot. GetMarketAccessFlags then equals the plan's market_access_flags value.
            Assert.Equal(BuildAuthorizationInformation(context.Generation), GetData())
            Assert.Equal(FirstSnapshot, GetData())
            Assert.Equal("__EMPTY__", GetData())
            Assert.True(IsSessionAuthorized())
            Assert.Equal(flags, GetMarketAccessFlags())
        End Function

        <Fact>
        Public Async Function TradeUpdateAloneDoesNotAuthorize() As Task
            Dim context = Await SubscribeBehindLicenceAsync(CompletePlan, PrismFullTradeChannel)
            Assert.True(Await HandleMessageAsync(context, ChannelEvent("pusher_internal:subscription_succeeded", PrismFullTradeChannel)))
            ' A trade.update is handled but does not complete the handshake: the status stays
            ' SUBSCRIBING and nothing is queued, so only trade.sync can authorize.
            Assert.True(Await HandleMessageAsync(context, ChannelEvent("trade.update", PrismFullTradeChannel, FirstSnapshot)))
            Assert.False(IsSessionAuthorized())
            Assert.EndsWith("state=SUBSCRIBING;detail=PRIVATE_CHANNEL", GetStatus())
            Assert.Equal("__EMPTY__", GetData())
        End Function

        <Fact>
        Public Async Function LaterSnapshotIsTheNextPayloadAndReplacesAnUnreadOne() As Task
            Dim context = Await AuthorizeBehindLicenceAsync()
            Assert.True(Await HandleMessageAsync(context, ChannelEvent("trade.update", PrismFullTradeChannel, SecondSnapshot)))
            Assert.Equal(SecondSnapshot, GetData())
            ' The unread FirstSnapshot from the update is overwritten by the sync's
            ' SecondSnapshot, so only the latest payload is read and nothing is left after it.
            Assert.True(Await HandleMessageAsync(context, ChannelEvent("trade.update", PrismFullTradeChannel, FirstSnapshot)))
            Assert.True(Await HandleMessageAsync(context, ChannelEvent("trade.sync", PrismFullTradeChannel, SecondSnapshot)))
            Assert.Equal(SecondSnapshot, GetData())
            Assert.Equal("__EMPTY__", GetData())
        End Function

        <Theory>
        <InlineData("trade.update", "!1,EURUSD,buy!", "UPDATE_SNAPSHOT_INVALID")>
        <InlineData("trade.sync", "!1,EURUSD,buy!", "SYNC_SNAPSHOT_INVALID")>
        <InlineData("trade.unavailable", Nothing, "AUTHORITATIVE_FEED_UNAVAILABLE")>
        <InlineData("session.revoked", Nothing, "SESSION_REVOKED")>
        Public Async Function ChannelEventsThatEndTheSession(name As String, payload As String, detail As String) As Task
            Dim context = Await AuthorizeBehindLicenceAsync()
            Dim expectedChannel = If(name = "session.revoked", SessionChannelName, PrismFullTradeChannel)
            ' The event is sent on the starter channel, which does not belong to this full-plan
            ' session. It is ignored: the call returns True and the status stays AUTHORIZED.
            Assert.True(Await HandleMessageAsync(context, ChannelEvent(name, PrismStarterTradeChannel, payload)))
            Assert.EndsWith("state=AUTHORIZED;detail=PRIVATE_CHANNEL_SYNCHRONIZED", GetStatus())

            ' On the expected channel, the session channel for session.revoked and the trade
            ' channel otherwise, the same event ends the session. A payload with only three fields
            ' counts as an invalid snapshot.
            Assert.False(Await HandleMessageAsync(context, ChannelEvent(name, expectedChannel, payload)))
            Assert.EndsWith("state=ERROR;detail=" & detail, GetStatus())
            Assert.False(IsSessionAuthorized())
        End Function

        <Fact>
        Public Async Function FeedHealthFollowsSnapshotsFailuresAndStops() As Task
            Dim context = Await SubscribeBehindLicenceAsync(CompletePlan, PrismFullTradeChannel)
            ' Before any trade.sync the feed counts as unhealthy and its age reads -1.
            Assert.False(IsAuthoritativeFeedHealthy())
            Assert.Equal(-1L, GetAuthoritativeFeedAgeMilliseconds())

            Assert.True(Await HandleMessageAsync(context, ChannelEvent("pusher_internal:subscription_succeeded", PrismFullTradeChannel)))
            Assert.True(Await HandleMessageAsync(context, ChannelEvent("trade.sync", PrismFullTradeChannel, FirstSnapshot)))
            Assert.True(IsAuthoritativeFeedHealthy())
            Assert.InRange(GetAuthoritativeFeedAgeMilliseconds(), 0L, 10000L)

            ' An unavailable event marks the feed unhealthy again. A fresh authorization restores
            ' it, and StopListening clears it.
            Assert.False(Await HandleMessageAsync(context, ChannelEvent("trade.unavailable", PrismFullTradeChannel)))
            Assert.False(IsAuthoritativeFeedHealthy())
            Assert.Equal(-1L, GetAuthoritativeFeedAgeMilliseconds())

            Await AuthorizeBehindLicenceAsync()
            Assert.True(IsAuthoritativeFeedHealthy())
            StopListening()
            Assert.False(IsAuthoritativeFeedHealthy())
            Assert.Equal(-1L, GetAuthoritativeFeedAgeMilliseconds())
        End Function

        <Fact>
        Public Async Function ServerPingIsAnsweredAndErrorsOrBadMessagesEndTheSession() As Task
            Dim context = Await AuthorizeBehindLicenceAsync()
            Dim mark = cloud.LineCount()
            ' The fixture answers the connector's pong by printing it as a received frame, which
            ' is what the test waits for.
            Assert.True(Await HandleMessageAsync(context, "{""event"":""pusher:ping"",""data"":{}}"))
            Assert.NotNull(cloud.WaitForLine(mark, "frame ", """event"":""pusher:pong"""))

            ' A duplicated "event" key and a JSON array each throw InvalidDataException instead of
            ' returning False.
            Await Assert.ThrowsAsync(Of InvalidDataException)(Function() HandleMessageAsync(context, "{""event"":""pusher:ping"",""event"":""trade.sync""}"))
            Await Assert.ThrowsAsync(Of InvalidDataException)(Function() HandleMessageAsync(context, "[""pusher:ping""]"))

            ' pusher:error returns False and ends the session with CHANNEL_ERROR.
            Assert.False(Await HandleMessageAsync(context, "{""event"":""pusher:error"",""data"":{""code"":4009}}"))
            Assert.EndsWith("state=ERROR;detail=CHANNEL_ERROR", GetStatus())
        End Function

        <Fact>
        Public Async Function HeartbeatPingsAndEndsASilentSession() As Task
            Dim defaultInterval = HeartbeatIntervalMs
            ' The interval is shared static state read when a context is built, so it is lowered
            ' before the context exists and restored in Finally for later tests. At 1000 ms, two
            ' pings fit inside WaitForLine's 10 second limit.
            HeartbeatIntervalMs = 1000
            Try
                Dim context = Await AuthorizeBehindLicenceAsync()
                Dim mark = cloud.LineCount()
                StartHeartbeat(context)
                ' Two pings seen one after the other show the heartbeat repeats, and the session
                ' stays authorized while it does.
                Assert.NotNull(cloud.WaitForLine(mark, "frame ", """event"":""pusher:ping"""))
                mark = cloud.LineCount()
                Assert.NotNull(cloud.WaitForLine(mark, "frame ", """event"":""pusher:ping"""))
                Assert.True(IsSessionAuthorized())

                ' Nothing is received on this context, so the silence deadline ends it.
                Assert.EndsWith("state=ERROR;detail=STALE_INBOUND",
                                WaitForStatus("state=ERROR", context.InboundSilenceDeadlineMilliseconds + 5000))
                Assert.Equal("ERROR: Connection timed out. Reconnecting.", GetData())
                Assert.False(IsSessionAuthorized())
            Finally
                HeartbeatIntervalMs = defaultInterval
            End Try
        End Function

        <Fact>
        Public Async Function SynchronizationDeadlineEndsOnlyAnUnsynchronizedSession() As Task
            Dim context = Await SubscribeBehindLicenceAsync(CompletePlan, PrismFullTradeChannel)
            ' With no trade.sync before the 500 ms deadline, the session ends and a timeout ERROR
            ' is queued.
            StartSynchronizationDeadline(context, 500)
            Assert.EndsWith("state=ERROR;detail=SYNC_HANDSHAKE_TIMEOUT", WaitForStatus("state=ERROR"))
            Assert.Equal("ERROR: Cloud synchronization timed out. Reconnecting.", GetData())

            context = Await SubscribeBehindLicenceAsync(CompletePlan, PrismFullTradeChannel)
            StartSynchronizationDeadline(context, 1000)
            Assert.True(Await HandleMessageAsync(context, ChannelEvent("pusher_internal:subscription_succeeded", PrismFullTradeChannel)))
            Assert.True(Await HandleMessageAsync(context, ChannelEvent("trade.sync", PrismFullTradeChannel, FirstSnapshot)))
            ' Waiting 500 ms past the 1000 ms deadline shows that a deadline firing after
            ' synchronization leaves the session authorized.
            Await Task.Delay(1500)
            Assert.EndsWith("state=AUTHORIZED;detail=PRIVATE_CHANNEL_SYNCHRONIZED", GetStatus())
            Assert.True(IsSessionAuthorized())
        End Function

        <Fact>
        Public Sub StopAdvancesTheGenerationAndEmptiesTheQueues()
            ' With empty credentials the start queues an ERROR. StopListening then raises the
            ' generation by exactly one, reports code 0 for STOPPED and drops that queued message.
            StartListening(cloud.Url, "", "")
            Dim generation = GetSessionGeneration()
            StopListening()
            Assert.Equal(generation + 1, GetSessionGeneration())
            Assert.EndsWith(";generation=" & (generation + 1) & ";state=STOPPED;detail=STOP_REQUESTED", GetStatus())
            Assert.Equal(0, GetStatusCode())
            Assert.Equal("__EMPTY__", GetData())
        End Sub

        <Fact>
        Public Sub DebugLogRecordsFailuresAndIsCleared()
            ClearDebugLog()
            DebugEnabled = True
            ' With debug logging on, the refused scheme's failure text is written to the debug
            ' log, and ClearDebugLog then empties the file.
            Assert.False(StartListening("ftp://127.0.0.1/", "licence", "5001"))
            Assert.Contains("Connector start failed: WebSocket URL must use ws or wss.", File.ReadAllText("PrismConnect_Debug.log"))
            ClearDebugLog()
            Assert.Equal("", File.ReadAllText("PrismConnect_Debug.log"))
        End Sub

        ''' <summary>
        ''' Whitespace outside the '!' frame is allowed but not inside it, and [none] must be
        ''' lowercase. Seven fields, ids 7 and 007 together, a side other than buy or sell, a
        ''' dash-separated or impossible or 1970 date, zero volume, a negative sixth field,
        ''' overflow, hex and a dangling exponent are each refused. Forms such as .5, 5. and 1E+2
        ''' are accepted.
        ''' </summary>
        <Theory>
        <InlineData(FirstSnapshot, True)>
        <InlineData(SecondSnapshot, True)>
        <InlineData(" ![none]! ", True)>
        <InlineData("! [none] !", False)>
        <InlineData("![NONE]!", False)>
        <InlineData("!101,EURUSD,buy,0.10,1.08500,0,0!", False)>
        <InlineData("!7,EURUSD,buy,1,1,0,0,2026.12.01 10:00:00|007,GBPUSD,sell,1,1,0,0,2026.12.01 10:00:00!", False)>
        <InlineData("!101,EURUSD,hold,0.10,1.08500,0,0,2026.12.01 10:00:00!", False)>
        <InlineData("!101,EURUSD,buy,0.10,1.08500,0,0,2026-12-01 10:00:00!", False)>
        <InlineData("!101,EURUSD,buy,0.10,1.08500,0,0,2026.02.30 10:00:00!", False)>
        <InlineData("!101,EURUSD,buy,0.10,1.08500,0,0,1970.01.01 00:00:00!", False)>
        <InlineData("!101,EURUSD,buy,0,1.08500,0,0,2026.12.01 10:00:00!", False)>
        <InlineData("!101,EURUSD,buy,0.10,1.08500,-1,0,2026.12.01 10:00:00!", False)>
        <InlineData("!101,EURUSD,buy,1e999,1.08500,0,0,2026.12.01 10:00:00!", False)>
        <InlineData("!101,EURUSD,buy,0x10,1.08500,0,0,2026.12.01 10:00:00!", False)>
        <InlineData("!101,EURUSD,buy,1.5e,1.08500,0,0,2026.12.01 10:00:00!", False)>
        <InlineData("!101,EURUSD,buy,.5,5.,0,1E+2,2026.12.01 10:00:00!", True)>
        Public Sub SnapshotValidatorRules(payload As String, valid As Boolean)
            Assert.Equal(valid, IsValidAuthoritativeSnapshotPayload(payload))
        End Sub

        <Fact>
        Public Sub AuthorizationAnswerChecks()
            Dim valid = AuthorizationAnswer(StarterPlan, PrismStarterTradeChannel)
            Dim auth = "", channel = "", tradeData = "", sessionAuth = "", sessionChannel = "", sessionData = ""
            Assert.True(TryParseRuntimeAuthorizationChannels(valid, auth, channel, tradeData, sessionAuth, sessionChannel, sessionData))
            ' A valid starter answer parses and yields flags 1. The same plan with the full
            ' channel throws instead of returning a value.
            Assert.Equal(1, ParseRequiredMarketAccessPlan(valid, channel))

            Dim otherChannel = AuthorizationAnswer(StarterPlan, PrismFullTradeChannel)
            Assert.Throws(Of InvalidDataException)(Function() ParseRequiredMarketAccessPlan(otherChannel, PrismFullTradeChannel))

            Dim upperSession = AuthorizationAnswer(CompletePlan, PrismFullTradeChannel, SessionChannelPrefix & SessionId.ToUpperInvariant(),
                                                   ChannelData.Replace(SessionId, SessionId.ToUpperInvariant()))
            Assert.False(TryParseRuntimeAuthorizationChannels(upperSession, auth, channel, tradeData, sessionAuth, sessionChannel, sessionData))

            For Each channelDataValue In {"{""user_id"":""" & SessionId & """, ""user_info"":{}}",
                              "{""user_info"":{},""user_id"":""" & SessionId & """}",
                              "{""user_id"":""" & SessionId & """,""user_info"":{""name"":""x""}}"}
                Dim answer = AuthorizationAnswer(CompletePlan, PrismFullTradeChannel, channelData:=channelDataValue)
                Assert.False(TryParseRuntimeAuthorizationChannels(answer, auth, channel, tradeData, sessionAuth, sessionChannel, sessionData))
            Next
        End Sub

        <Fact>
        Public Sub DuplicateKeyScannerRefusesDuplicatesAndMalformedJson()
            Assert.False(HasDuplicateJsonObjectKeys("{""a"":{""b"":1},""c"":{""b"":[1,-0.5e+3,true,null,""\u00e9""]}}"))
            Assert.True(HasDuplicateJsonObjectKeys("{""a"":1,""a"":2}"))
            Assert.True(HasDuplicateJsonObjectKeys("{""a"":[{""b"":1,""b"":2}]}"))
            Assert.True(HasDuplicateJsonObjectKeys("{""a"":1,""\u0061"":2}"))
            Assert.True(HasDuplicateJsonObjectKeys("{""a"":1} {""b"":2}"))
            Assert.True(HasDuplicateJsonObjectKeys("{""a"":01}"))
            Assert.True(HasDuplicateJsonObjectKeys("{""a"":""tab" & vbTab & """}"))
            Assert.False(HasDuplicateJsonObjectKeys(New String("["c, 64) & New String("]"c, 64)))
            Assert.True(HasDuplicateJsonObjectKeys(New String("["c, 65) & New String("]"c, 65)))
        End Sub

        <Fact>
        Public Sub AccumulatorJoinsSplitCharactersAndRefusesOversizedOrInvalidMessages()
            ' The prefix {"a":" is six bytes, so seven bytes cut the three-byte euro sign after
            ' its first byte. Append returns False until the end of the message, and the joined
            ' bytes still decode.
            Dim euro = Encoding.UTF8.GetBytes("{""a"":""€""}")
            Dim split As New InboundMessageAccumulator()
            Assert.False(split.Append(euro.Take(7).ToArray(), 7, False))
            Assert.True(split.Append(euro.Skip(7).ToArray(), euro.Length - 7, True))
            Assert.Equal("{""a"":""€""}", split.GetMessage())

            Dim large As New InboundMessageAccumulator()
            ' Exactly MaximumInboundMessageBytes is accepted; one more byte throws.
            Assert.False(large.Append(New Byte(MaximumInboundMessageBytes - 1) {}, MaximumInboundMessageBytes, False))
            Assert.Throws(Of InvalidDataException)(Sub() large.Append(New Byte(0) {}, 1, True))

            Dim truncated As New InboundMessageAccumulator()
            ' A message that ends in the middle of a character throws a DecoderFallbackException
            ' instead of being decoded with replacement characters.
            Assert.Throws(Of DecoderFallbackException)(Sub() truncated.Append(euro.Take(7).ToArray(), 7, True))
        End Sub
    End Class
End Class
