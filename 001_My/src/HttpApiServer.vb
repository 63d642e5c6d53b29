Imports System.Collections.Specialized
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text

Partial Public NotInheritable Class HttpApiServer

    Private Shared _instance As HttpApiServer
    ''' <summary>
    ''' Log entry for the current failure episode, shared by all instances. BroadcastState creates
    ''' it on the first failure and only updates it afterwards, so default notifiers are dispatched
    ''' once per episode. ReleaseSessionTimer removes it from Logger and resets it to Nothing.
    ''' </summary>
    Private Shared _currentSession As LogEntry
    ''' <summary>
    ''' Built with a 30-second TimeSpan and OnTimerTick as its callback. Start and Stop start and
    ''' stop it. Each tick either rebuilds a server that asked for a restart or drops stale digest
    ''' sessions.
    ''' </summary>
    Private Shared _sessionTimer As New PendingStateContainer.PendingStateHelper(New TimeSpan(0, 0, 30), AddressOf OnTimerTick)
    Private _listener As New HttpListener()
    ''' <summary>
    ''' Set by BroadcastState and read by OnTimerTick. When True, the next tick replaces this
    ''' instance instead of pruning sessions.
    ''' </summary>
    Friend _restartRequested As Boolean = False
    ''' <summary>
    ''' Makes Shutdown idempotent. Once True, later calls return at once, so the listener is stopped
    ''' and released only once.
    ''' </summary>
    Private _stopped As Boolean = False
    ''' <summary>
    ''' Digest sessions keyed by their server nonce. WriteChallenge adds entries, Authenticate looks
    ''' them up by the nonce the client sends back, and RemoveExpiredSessions drops idle ones. The
    ''' dictionary is Shared, so sessions outlive a restarted instance.
    ''' </summary>
    Private Shared _clientSessions As New Dictionary(Of String, ClientSession)()

    ''' <summary>
    ''' Construction calls RunListenerAsync directly, so creating an instance is what starts
    ''' serving. OnTimerTick depends on this to restart after a failure.
    ''' </summary>
    Public Sub New()
        RunListenerAsync()
    End Sub

    ''' <summary>
    ''' Does nothing if a server already exists, so repeated calls neither open a second listener
    ''' nor restart the timer.
    ''' </summary>
    Friend Shared Sub Start()
        If _instance IsNot Nothing Then
            Return
        End If
        _instance = New HttpApiServer()
        _sessionTimer.Start()
    End Sub

    ''' <summary>
    ''' Stops the timer first, so OnTimerTick cannot build a new instance while this one is shut
    ''' down. Passing clearError also removes the current failure log entry through Shutdown.
    ''' </summary>
    Friend Shared Sub [Stop](clearError As Boolean)
        _sessionTimer.Stop()
        If _instance IsNot Nothing Then
            _instance.Shutdown(clearError)
            _instance = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A session is dropped once LastSeenUtc is more than one minute old. LastSeenUtc is set when
    ''' WriteChallenge creates the session and refreshed on each successful Authenticate. A client
    ''' that then presents the dropped nonce gets a challenge with the stale flag set.
    ''' </summary>
    Friend Sub RemoveExpiredSessions()
        Dim threshold As DateTime
        Dim expired As List(Of String)
        Dim pair As KeyValuePair(Of String, ClientSession)
        Dim key As String
        Dim current As DateTime = DateTime.UtcNow
        threshold = current.AddMinutes(-1)
        expired = New List(Of String)()
        ' Keys are gathered first and removed in a second loop, because removing from a Dictionary
        ' while enumerating it throws InvalidOperationException.
        For Each pair In _clientSessions
            If pair.Value.LastSeenUtc < threshold Then
                expired.Add(pair.Key)
            End If
        Next
        For Each key In expired
            _clientSessions.Remove(key)
        Next
    End Sub

    ''' <summary>
    ''' Handles the settings resource. Two method names return the serialized configuration. A third
    ''' replaces it after parsing, deserializing and licence validation. Any other method gets 405.
    ''' </summary>
    Private Sub RouteCollection(context As HttpListenerContext, body As String)
        Dim errorMessage As String
        Dim settings As SfoConfig.SfoOptions
        Dim json As JhsValue
        Select Case context.Request.HttpMethod
            Case StringResolver.ResolveString(1776934249), StringResolver.ResolveString(1776940302)
                WriteJson(context, AppConfig.AppConfig.Serialize())
            ' The failures give different statuses. Unparseable JSON gives 400. A deserialize
            ' exception gives 422, and so does a body that is valid JSON but not an object,
            ' because the failing DirectCast is caught too. A validation failure also gives 422,
            ' but carries the validator's own message.
            Case StringResolver.ResolveString(1776934212)
                json = Nothing
                If Not JhsValue.TryParse(body, json) Then
                    WriteError(context, 400, StringResolver.ResolveString(1776940691))
                    Return
                End If
                settings = Nothing
                Try
                    settings = SfoConfig.SfoOptions.DeSerialize(DirectCast(json, JhsObject))
                Catch ex As Exception
                    WriteError(context, 422, StringResolver.ResolveString(1776940784))
                    Return
                End Try
                errorMessage = Nothing
                If Not LicenseActivator.ValidateSettings(settings, errorMessage) Then
                    WriteError(context, 422, errorMessage)
                    Return
                End If
                ' Settings are applied only after every check has passed, so a rejected body
                ' leaves the current configuration untouched.
                AppConfig.ApplySettings(settings)
                WriteOk(context)
            Case Else
                WriteError(context, 405, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' Routes monitor requests by consuming path segments one at a time. An empty first segment is
    ''' the collection, for listing or creating. Otherwise the segment must be a Guid of an existing
    ''' monitor, and the next segment picks an action on it. SplitPathSegment shortens path on each
    ''' call.
    ''' </summary>
    Private Sub RouteItem(context As HttpListenerContext, path As String, body As String)
        Dim monitor As MonitorService = Nothing
        Dim item As JhsObject
        Dim entry As JhsObject
        Dim action As String
        Dim newDefinition As SfoConfig.ServerSet
        Dim segment As String
        Dim itemUrl As String = String.Empty
        segment = SplitPathSegment(path)
        Dim definition As SfoConfig.ServerSet
        Dim id As Guid
        Dim list As JhsArray
        Dim errorMessage As String
        Dim updateError As String
        Dim json As JhsValue
        Dim updateJson As JhsValue

        If segment.Length = 0 Then
            Select Case context.Request.HttpMethod
                Case StringResolver.ResolveString(1776934249), StringResolver.ResolveString(1776940302)
                    list = New JhsArray()
                    ' Each entry's status has a fixed precedence. A disabled monitor reports the
                    ' disabled value whatever its LastResult is. Otherwise Success and Failure map
                    ' to their own values, and any other result falls back to a fourth value.
                    For Each monitor In AppConfig.Monitors.Values
                        entry = New JhsObject()
                        entry.Add(StringResolver.ResolveString(1776940761), monitor.Definition.ID.ToString())
                        entry.Add(StringResolver.ResolveString(1776940249), monitor.Definition.Name)
                        If monitor.Status = ProbeStatus.Disabled Then
                            entry.Add(StringResolver.ResolveString(1776940736), StringResolver.ResolveString(1776940595))
                        ElseIf monitor.LastResult = ProbeResult.Success Then
                            entry.Add(StringResolver.ResolveString(1776940736), StringResolver.ResolveString(1776940582))
                        ElseIf monitor.LastResult = ProbeResult.Failure Then
                            entry.Add(StringResolver.ResolveString(1776940736), StringResolver.ResolveString(1776940589))
                        Else
                            entry.Add(StringResolver.ResolveString(1776940736), StringResolver.ResolveString(1776940575))
                        End If
                        entry.Add(StringResolver.ResolveString(1776940545), GetRequestOrigin(context) & StringResolver.ResolveString(1776940663) & monitor.Definition.ID.ToString())
                        list.Elements.Add(entry)
                    Next
                    WriteJson(context, list)
                    Return
                Case StringResolver.ResolveString(1776934239)
                    ' The licence limit is checked before the body is even parsed, so a full
                    ' installation rejects creation with 422 whatever the request contains. The
                    ' error text embeds GetMaxMonitors.
                    If AppConfig.Monitors.Count >= LicenseActivator.GetMaxMonitors() Then
                        WriteError(context, 422, StringResolver.ResolveString(1776940644) & CStr(LicenseActivator.GetMaxMonitors()) & StringResolver.ResolveString(1776940620))
                        Return
                    End If
                    json = Nothing
                    If Not JhsValue.TryParse(body, json) Then
                        WriteError(context, 400, StringResolver.ResolveString(1776940985))
                        Return
                    End If
                    newDefinition = Nothing
                    Try
                        newDefinition = SfoConfig.ServerSet.DeSerialize(DirectCast(json, JhsObject))
                    Catch ex As Exception
                        WriteError(context, 422, StringResolver.ResolveString(1776940953))
                        Return
                    End Try
                    errorMessage = Nothing
                    If Not LicenseActivator.ValidateMonitor(newDefinition, errorMessage) Then
                        WriteError(context, 422, errorMessage)
                        Return
                    End If
                    ' The True flag marks this as a new monitor. The update path passes False for
                    ' an existing one.
                    If Not AppConfig.SaveMonitor(newDefinition, True, errorMessage) Then
                        WriteError(context, 422, errorMessage)
                        Return
                    End If
                    ' A successful create answers 201 with a header holding the new monitor's URL,
                    ' built the same way as the list entries' links, and echoes the stored
                    ' definition.
                    context.Response.StatusCode = 201
                    context.Response.StatusDescription = GetStatusText(201)
                    context.Response.Headers.Add(StringResolver.ResolveString(1776941011), GetRequestOrigin(context) & StringResolver.ResolveString(1776940663) & newDefinition.ID.ToString())
                    WriteJson(context, newDefinition.Serialize())
                    Return
                Case Else
                    WriteError(context, 405, Nothing)
                    Return
            End Select
        End If

        ' A segment that is not a Guid and an unknown Guid both give 404, but with different
        ' messages.
        If Not Guid.TryParse(segment, id) Then
            WriteError(context, 404, StringResolver.ResolveString(1776940996))
            Return
        End If
        If Not AppConfig.Monitors.TryGetValue(id, monitor) Then
            WriteError(context, 404, StringResolver.ResolveString(1776940823))
            Return
        End If

        ' Takes the next segment as the action. An empty remainder, as in a request for the
        ' monitor itself, yields String.Empty and selects the details branch.
        segment = SplitPathSegment(path)
        action = segment
        Select Case action
            Case String.Empty
                Select Case context.Request.HttpMethod
                    Case StringResolver.ResolveString(1776934249), StringResolver.ResolveString(1776940302)
                        item = New JhsObject()
                        item.Add(StringResolver.ResolveString(1776940761), monitor.Definition.ID.ToString())
                        item.Add(StringResolver.ResolveString(1776940249), monitor.Definition.Name)
                        If monitor.Status = ProbeStatus.Disabled Then
                            item.Add(StringResolver.ResolveString(1776940736), StringResolver.ResolveString(1776940595))
                        ElseIf monitor.LastResult = ProbeResult.Success Then
                            item.Add(StringResolver.ResolveString(1776940736), StringResolver.ResolveString(1776940582))
                        ElseIf monitor.LastResult = ProbeResult.Failure Then
                            item.Add(StringResolver.ResolveString(1776940736), StringResolver.ResolveString(1776940589))
                        Else
                            item.Add(StringResolver.ResolveString(1776940736), StringResolver.ResolveString(1776940575))
                        End If
                        ' itemUrl ends with the same separator that SplitPathSegment splits on.
                        ' Two of the links append the very strings matched as actions below, the
                        ' definition and status branches, so a client can follow them straight
                        ' back into this router.
                        itemUrl = GetRequestOrigin(context) & StringResolver.ResolveString(1776940663) & monitor.Definition.ID.ToString() & StringResolver.ResolveString(1776940069)
                        item.Add(StringResolver.ResolveString(1776940809), itemUrl & StringResolver.ResolveString(1776940920))
                        item.Add(StringResolver.ResolveString(1776940907), itemUrl & StringResolver.ResolveString(1776940890))
                        item.Add(StringResolver.ResolveString(1776940877), itemUrl & StringResolver.ResolveString(1776939195))
                        WriteJson(context, item)
                    Case StringResolver.ResolveString(1776939181)
                        ' The removal is done through AppConfig by Guid and answered with OK. The
                        ' monitor object already fetched is not used.
                        AppConfig.RemoveMonitor(id)
                        WriteOk(context)
                    Case Else
                        WriteError(context, 405, Nothing)
                        Return
                End Select
            Case StringResolver.ResolveString(1776940920)
                Select Case context.Request.HttpMethod
                    Case StringResolver.ResolveString(1776934249), StringResolver.ResolveString(1776940302)
                        WriteJson(context, monitor.Definition.Serialize())
                    Case StringResolver.ResolveString(1776934212)
                        updateJson = Nothing
                        If Not JhsValue.TryParse(body, updateJson) Then
                            WriteError(context, 400, StringResolver.ResolveString(1776940985))
                            Return
                        End If
                        definition = Nothing
                        Try
                            definition = SfoConfig.ServerSet.DeSerialize(DirectCast(updateJson, JhsObject))
                        Catch ex As Exception
                            WriteError(context, 422, StringResolver.ResolveString(1776940953))
                            Return
                        End Try
                        ' The id from the path overrides any id in the body, so an update cannot
                        ' move or duplicate another monitor's definition.
                        definition.ID = id
                        updateError = Nothing
                        If Not LicenseActivator.ValidateMonitor(definition, updateError) Then
                            WriteError(context, 422, updateError)
                            Return
                        End If
                        If AppConfig.SaveMonitor(definition, False, updateError) Then
                            WriteOk(context)
                        Else
                            WriteError(context, 422, updateError)
                        End If
                    Case Else
                        WriteError(context, 405, Nothing)
                        Return
                End Select
            Case StringResolver.ResolveString(1776940890)
                ' The status action accepts only the two read method names. The GetStatus argument
                ' is False here.
                If context.Request.HttpMethod <> StringResolver.ResolveString(1776934249) AndAlso context.Request.HttpMethod <> StringResolver.ResolveString(1776940302) Then
                    WriteError(context, 405, Nothing)
                    Return
                End If
                WriteJson(context, monitor.GetStatus(False))
            Case StringResolver.ResolveString(1776939152)
                ' Start, stop and check-now are commands. They accept only the method name that
                ' the create branch uses, and answer OK without a body describing the outcome.
                If context.Request.HttpMethod <> StringResolver.ResolveString(1776934239) Then
                    WriteError(context, 405, Nothing)
                    Return
                End If
                monitor.Start()
                WriteOk(context)
            Case StringResolver.ResolveString(1776939140)
                If context.Request.HttpMethod <> StringResolver.ResolveString(1776934239) Then
                    WriteError(context, 405, Nothing)
                    Return
                End If
                monitor.Stop()
                WriteOk(context)
            Case StringResolver.ResolveString(1776939255)
                If context.Request.HttpMethod <> StringResolver.ResolveString(1776934239) Then
                    WriteError(context, 405, Nothing)
                    Return
                End If
                monitor.CheckNow()
                WriteOk(context)
            ' An unrecognised action on an existing monitor gives 404 rather than 405.
            Case Else
                WriteError(context, 404, Nothing)
                Return
        End Select
    End Sub

    ''' <summary>
    ''' Stops the listener, swallowing any exception from HttpListener.Stop so shutdown always
    ''' completes, then drops the reference. clearError decides whether the failure log entry is
    ''' cleared as well. BroadcastState passes False so its entry survives the restart.
    ''' </summary>
    Friend Sub Shutdown(clearError As Boolean)
        If _stopped Then
            Return
        End If
        _stopped = True
        If _listener IsNot Nothing Then
            Try
                _listener.Stop()
            Catch ex As Exception
            End Try
            _listener = Nothing
        End If
        If clearError Then
            ReleaseSessionTimer()
        End If
    End Sub

    ''' <summary>
    ''' Reacts to a listener failure. It flags a restart, shuts this instance down, writes a trace
    ''' message, then records the failure. The first failure of an episode creates a LogEntry and
    ''' notifies every default notifier. Later failures only refresh the same entry's time and text,
    ''' so notifiers are not re-dispatched until ReleaseSessionTimer clears the entry.
    ''' </summary>
    Private Sub BroadcastState(message As String)
        _restartRequested = True
        Shutdown(False)
        TraceLog.Write(TraceLog.LogLevel.Information, message, Nothing)
        Dim logEvent As LogEvent
        Dim subscriber As SfoConfig.NotifyHandler
        Dim entry As LogEntry
        If _currentSession Is Nothing Then
            entry = New LogEntry()
            entry.Level = LogEntry.LogLevel.Error
            entry.Message = message
            _currentSession = entry
            logEvent = New LogEvent()
            logEvent.Severity = EventSeverity.Error
            logEvent.Message = message
            For Each subscriber In AppConfig.AppConfig.DefaultNotifiers
                MacroProcessor.Dispatch(logEvent, subscriber)
            Next
        Else
            _currentSession.Timestamp = DateTime.UtcNow
            _currentSession.Message = message
        End If
        ' Runs in both branches, so Logger receives the shared entry on every failure, not only
        ' the first.
        Logger.Add(_currentSession)
    End Sub

    ''' <summary>
    ''' Removes the failure entry from Logger by reference, using IsCurrentSession, and then forgets
    ''' it. The next BroadcastState therefore starts a fresh episode and notifies again.
    ''' </summary>
    Private Sub ReleaseSessionTimer()
        If _currentSession Is Nothing Then
            Return
        End If
        Logger.RemoveWhere(New Predicate(Of LogEntry)(AddressOf IsCurrentSession), True)
        _currentSession = Nothing
    End Sub

    Public Shared Function GetBasePath(context As HttpListenerContext) As String
        If AppConfig.AppConfig.HttpPrefix.Length = 0 Then
            Return String.Empty
        End If
        Dim index As Integer = AppConfig.AppConfig.HttpPrefix.IndexOf("/"c, 8)
        If index < 0 Or index = AppConfig.AppConfig.HttpPrefix.Length - 1 Then
            Return String.Empty
        End If
        Return AppConfig.AppConfig.HttpPrefix.Substring(index, AppConfig.AppConfig.HttpPrefix.Length - index - 1)
    End Function

    ''' <summary>
    ''' Absolute origin for links and the challenge. It picks one of two scheme strings from
    ''' IsSecureConnection, then appends a separator, the Host the client sent through UserHostName,
    ''' and the base path. The links therefore follow whatever host name the client used.
    ''' </summary>
    Public Shared Function GetRequestOrigin(context As HttpListenerContext) As String
        Return If(context.Request.IsSecureConnection, StringResolver.ResolveString(1776939233), StringResolver.ResolveString(1776939260)) & StringResolver.ResolveString(1776939221) & context.Request.UserHostName & GetBasePath(context)
    End Function

    ''' <summary>
    ''' Checks a digest-style Authorization header against the configured password. An empty
    ''' password admits every request. Each path that fails writes a 401 challenge before returning
    ''' False, so a caller only has to stop on False. A nonce the server doesn't know gets a
    ''' challenge with the stale flag set.
    ''' </summary>
    Friend Shared Function Authenticate(context As HttpListenerContext) As Boolean
        Dim counter As UInteger
        If AppConfig.AppConfig.HttpPassword.Length = 0 Then
            Return True
        End If
        Dim header As String = context.Request.Headers(StringResolver.ResolveString(1776939227))
        If header IsNot Nothing Then
            Dim index As Integer = header.IndexOf(" "c)
            If index >= 0 Then
                ' The scheme is the text before the first space, compared in lower case. A header
                ' with no space at all falls through to the final challenge.
                If header.Substring(0, index).ToLowerInvariant() <> StringResolver.ResolveString(1776939063) Then
                    WriteChallenge(context, False)
                    Return False
                End If
                header = header.Substring(index + 1).Trim()
                If header.Length <> 0 Then
                    Dim values As New NameValueCollection()
                    Dim session As ClientSession
                    Dim hasher As MD5CryptoServiceProvider
                    Dim ansi As Encoding
                    Dim ha2 As String
                    ' Parses comma-separated name=value pairs, each either quoted or bare. Only an
                    ' unterminated quote is rejected outright. Other malformed trailing text just
                    ' ends the loop, and the parameters already read are used. Through
                    ' NameValueCollection.Add, a repeated name joins its values with a comma.
                    Do While header.Length > 0
                        index = header.IndexOf("="c)
                        If index < 0 Then
                            Exit Do
                        End If
                        Dim name As String = header.Substring(0, index).Trim()
                        header = header.Substring(index + 1).Trim()
                        If header.Length = 0 Then
                            Exit Do
                        End If
                        If header(0) = """"c Then
                            index = header.IndexOf(""""c, 1)
                            If index < 0 Then
                                WriteChallenge(context, False)
                                Return False
                            End If
                            values.Add(name, header.Substring(1, index - 1))
                            header = header.Substring(index + 1).Trim()
                        Else
                            ' A bare value ends at the first character from a resolved delimiter
                            ' set, or at the end of the header if none appears.
                            index = header.IndexOfAny(StringResolver.ResolveString(1776939066).ToCharArray())
                            If index < 0 Then
                                index = header.Length
                            End If
                            values.Add(name, header.Substring(0, index).Trim())
                            header = header.Substring(index).Trim()
                        End If
                        If header.Length = 0 Then
                            Exit Do
                        End If
                        If header(0) <> ","c Then
                            Exit Do
                        End If
                        header = header.Substring(1).Trim()
                    Loop

                    ' Full verification happens only when this parameter is present. Without it
                    ' the code falls through to the challenge at the end. When it is present, the
                    ' nonce key and the client's response must be present too, and it must equal
                    ' one fixed value.
                    If values(StringResolver.ResolveString(1776939041)) IsNot Nothing Then
                        If values(StringResolver.ResolveString(1776939026)) Is Nothing Then
                            WriteChallenge(context, False)
                            Return False
                        End If
                        If values(StringResolver.ResolveString(1776929636)) Is Nothing Then
                            WriteChallenge(context, False)
                            Return False
                        End If
                        If values(StringResolver.ResolveString(1776939041)) <> StringResolver.ResolveString(1776939014) Then
                            WriteChallenge(context, False)
                            Return False
                        End If
                        session = Nothing
                        ' The nonce must be one this server issued and has not yet expired. A miss
                        ' answers with stale set, so the client can retry with the fresh nonce in
                        ' the same challenge.
                        If Not _clientSessions.TryGetValue(values(StringResolver.ResolveString(1776939026)), session) Then
                            WriteChallenge(context, True)
                            Return False
                        End If
                        hasher = New MD5CryptoServiceProvider()
                        ansi = Encoding.GetEncoding(1252)
                        ' The second hash is taken over the request method and the client-sent
                        ' parameter, joined by the resolved separator. Every hash input is encoded
                        ' with code page 1252 before MD5, and the results are converted with
                        ' BytesToHexRepeat.
                        ha2 = ByteUtils.BytesToHexRepeat(hasher.ComputeHash(ansi.GetBytes(context.Request.HttpMethod & StringResolver.ResolveString(1776933968) & values(StringResolver.ResolveString(1776939018)))))
                        Dim expected As String
                        Dim counterBytes As Byte()
                        ' With this parameter empty, the expected response uses the short form,
                        ' hashing the first hash, the nonce and the second hash. Otherwise the
                        ' long form also needs two more parameters, one being a counter that must
                        ' decode to exactly four bytes.
                        If String.IsNullOrEmpty(values(StringResolver.ResolveString(1776939120))) Then
                            Dim ha1 As String = ByteUtils.BytesToHexRepeat(hasher.ComputeHash(Encoding.GetEncoding(1252).GetBytes(StringResolver.ResolveString(1776939110) & AppConfig.AppConfig.HttpPassword)))
                            expected = ByteUtils.BytesToHexRepeat(hasher.ComputeHash(ansi.GetBytes(ha1 & StringResolver.ResolveString(1776933968) & session.Nonce & StringResolver.ResolveString(1776933968) & ha2)))
                        Else
                            If values(StringResolver.ResolveString(1776939097)) Is Nothing Then
                                WriteChallenge(context, False)
                                Return False
                            End If
                            If values(StringResolver.ResolveString(1776939084)) Is Nothing Then
                                WriteChallenge(context, False)
                                Return False
                            End If
                            counterBytes = Nothing
                            If Not ByteUtils.TryHexToBytes(values(StringResolver.ResolveString(1776939084)), counterBytes) OrElse counterBytes.Length <> 4 Then
                                WriteChallenge(context, False)
                                Return False
                            End If
                            ' The four counter bytes are read big-endian, so 00 00 01 0A gives
                            ' 266. counter is a local that starts at 0 on each call, so four
                            ' shifts of 8 bits cannot overflow a UInteger.
                            For index = 0 To 3
                                counter = (counter << 8) + counterBytes(index)
                            Next
                            ' Each counter must be strictly greater than the last one accepted for
                            ' this nonce. LastCounter starts at 0, so a first count of 0 is
                            ' refused and repeating a count is refused. The counter is recorded
                            ' before the hash is compared, so a request that fails the comparison
                            ' below still advances it.
                            If counter <= session.LastCounter Then
                                WriteChallenge(context, False)
                                Return False
                            End If
                            session.LastCounter = counter
                            Dim ha1 As String = ByteUtils.BytesToHexRepeat(hasher.ComputeHash(Encoding.GetEncoding(1252).GetBytes(StringResolver.ResolveString(1776939110) & AppConfig.AppConfig.HttpPassword)))
                            expected = ByteUtils.BytesToHexRepeat(hasher.ComputeHash(ansi.GetBytes(ha1 & StringResolver.ResolveString(1776933968) & session.Nonce & StringResolver.ResolveString(1776933968) & values(StringResolver.ResolveString(1776939084)) & StringResolver.ResolveString(1776933968) & values(StringResolver.ResolveString(1776939097)) & StringResolver.ResolveString(1776933968) & values(StringResolver.ResolveString(1776939120)) & StringResolver.ResolveString(1776933968) & ha2)))
                        End If
                        If expected <> values(StringResolver.ResolveString(1776929636)) Then
                            WriteChallenge(context, False)
                            Return False
                        End If
                        ' Only a fully verified request refreshes LastSeenUtc, which keeps the
                        ' session out of RemoveExpiredSessions' one-minute cut.
                        session.LastSeenUtc = DateTime.UtcNow
                        Return True
                    End If
                End If
            End If
        End If
        WriteChallenge(context, False)
        Return False
    End Function

    ''' <summary>
    ''' Bodies are produced by JhsValue.Serialize with arguments True and 0, using the first content
    ''' type string.
    ''' </summary>
    Private Shared Sub WriteJson(context As HttpListenerContext, json As JhsValue)
        WriteResponse(context, StringResolver.ResolveString(1776939443), json.Serialize(True, 0))
    End Sub

    Friend Shared Sub WriteOk(context As HttpListenerContext)
        ' The body is the same resolved string that GetStatusText returns for 200. It is sent with
        ' the plain content type and whatever status the response already has.
        WriteResponse(context, StringResolver.ResolveString(1776939436), StringResolver.ResolveString(1776940582))
    End Sub

    ''' <summary>
    ''' The status description and body both come from GetStatusText, with the message appended
    ''' after a separator only when it is non-empty. A code outside GetStatusText's list throws
    ''' before anything is written.
    ''' </summary>
    Friend Shared Sub WriteError(context As HttpListenerContext, statusCode As Integer, message As String)
        context.Response.StatusCode = statusCode
        Dim text As String = GetStatusText(statusCode)
        context.Response.StatusDescription = text
        If Not String.IsNullOrEmpty(message) Then
            text = text & StringResolver.ResolveString(1776933526) & message
        End If
        WriteResponse(context, StringResolver.ResolveString(1776939436), text)
    End Sub

    ''' <summary>
    ''' Every challenge creates and registers a new session with a fresh nonce and embeds that nonce
    ''' in the header, even when the request failed on a known nonce. Unused sessions are later
    ''' pruned by RemoveExpiredSessions.
    ''' </summary>
    Friend Shared Sub WriteChallenge(context As HttpListenerContext, stale As Boolean)
        Dim session As New ClientSession(context.Request.RemoteEndPoint.Address)
        _clientSessions.Add(session.Nonce, session)
        Dim response As HttpListenerResponse = context.Response
        response.AddHeader(StringResolver.ResolveString(1776939419), StringResolver.ResolveString(1776939508) & GetRequestOrigin(context) & StringResolver.ResolveString(1776939461) & If(stale, StringResolver.ResolveString(1776939466), String.Empty) & StringResolver.ResolveString(1776939303) & session.Nonce & StringResolver.ResolveString(1776939293))
        WriteError(context, 401, Nothing)
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
    Friend Shared Sub WriteResponse(context As HttpListenerContext, contentType As String, content As String)
        Dim data As Byte()
        If AppConfig.AppConfig.HttpLog Then
            TraceLog.Write(TraceLog.LogLevel.Information, StringResolver.ResolveString(1776939378) & context.Request.RemoteEndPoint.Address.ToString() & StringResolver.ResolveString(1776933993) & CStr(context.Response.StatusCode) & StringResolver.ResolveString(1776934241) & context.Response.StatusDescription & StringResolver.ResolveString(1776933526) & CStr(content.Length) & StringResolver.ResolveString(1776939351) & contentType & StringResolver.ResolveString(1776933550), Nothing)
        End If
        ' Every response carries one header that includes the application's version and a second,
        ' fixed header.
        context.Response.AddHeader(StringResolver.ResolveString(1776939352), StringResolver.ResolveString(1776933976) & My.Application.Info.Version.ToString())
        context.Response.AddHeader(StringResolver.ResolveString(1776939339), StringResolver.ResolveString(1776939687))
        context.Response.ContentType = contentType & StringResolver.ResolveString(1776939688)
        data = Encoding.UTF8.GetBytes(content)
        ' The length is the UTF-8 byte count, which can exceed content.Length for non-ASCII text.
        ' For the second read method name, headers and length are sent but the body is skipped.
        ' The response is closed either way.
        context.Response.ContentLength64 = data.Length
        If context.Request.HttpMethod <> StringResolver.ResolveString(1776940302) Then
            context.Response.OutputStream.Write(data, 0, data.Length)
            context.Response.OutputStream.Close()
        End If
        context.Response.Close()
    End Sub

    ''' <summary>
    ''' Maps the codes this server uses to their status texts. Any other code throws, so adding a
    ''' new status means adding it here first.
    ''' </summary>
    Private Shared Function GetStatusText(statusCode As Integer) As String
        Select Case statusCode
            Case 200
                Return StringResolver.ResolveString(1776940582)
            Case 201
                Return StringResolver.ResolveString(1776939650)
            Case 204
                Return StringResolver.ResolveString(1776939764)
            Case 304
                Return StringResolver.ResolveString(1776939747)
            Case 400
                Return StringResolver.ResolveString(1776939728)
            Case 401
                Return StringResolver.ResolveString(1776939726)
            Case 403
                Return StringResolver.ResolveString(1776939579)
            Case 404
                Return StringResolver.ResolveString(1776939563)
            Case 405
                Return StringResolver.ResolveString(1776939547)
            Case 410
                Return StringResolver.ResolveString(1776939634)
            Case 415
                Return StringResolver.ResolveString(1776939623)
            Case 422
                Return StringResolver.ResolveString(1776939610)
            Case 429
                Return StringResolver.ResolveString(1776939967)
            Case Else
                Throw New Exception(StringResolver.ResolveString(1776939927))
        End Select
    End Function

    ''' <summary>
    ''' Returns the text before the first separator and rewrites the ByRef path to the text after
    ''' it. For A, separator, B, separator, C it returns A and leaves B, separator, C. Without a
    ''' separator it returns the whole path and empties it, so a later call returns String.Empty.
    ''' </summary>
    Private Function SplitPathSegment(ByRef path As String) As String
        Dim index As Integer = path.IndexOf(StringResolver.ResolveString(1776940069))
        Dim segment As String
        If index < 0 Then
            segment = path
            path = String.Empty
        Else
            segment = path.Substring(0, index)
            path = path.Substring(index + 1)
        End If
        Return segment
    End Function

    ''' <summary>
    ''' Runs on the session timer. If the current server flagged a restart, a new instance is built,
    ''' whose constructor starts listening again. Otherwise expired digest sessions are pruned. It
    ''' does nothing once Stop has cleared _instance.
    ''' </summary>
    Private Shared Sub OnTimerTick()
        If _instance Is Nothing Then
            Return
        End If
        If _instance._restartRequested Then
            _instance = New HttpApiServer()
        Else
            _instance.RemoveExpiredSessions()
        End If
    End Sub

    ''' <summary>
    ''' Matches by reference, so RemoveWhere deletes only the shared failure entry and leaves other
    ''' entries with the same text.
    ''' </summary>
    Private Shared Function IsCurrentSession(entry As LogEntry) As Boolean
        Return entry Is _currentSession
    End Function

    ''' <summary>
    ''' Per-nonce digest state: the nonce itself, the highest counter accepted, the client's
    ''' address, and the last time the session was issued or used.
    ''' </summary>
    Public NotInheritable Class ClientSession
        Friend Nonce As String
        Friend LastCounter As UInteger
        Friend ClientAddress As IpAddress
        Friend LastSeenUtc As DateTime

        Public Sub New(address As System.Net.IPAddress)
            ' The nonce comes from 16 bytes of RandomNumberGenerator output, passed through
            ' BytesToHexRepeat. The buffer is refilled from AppConfig.Random only after the nonce
            ' has been taken.
            Dim buffer As Byte() = New Byte(15) {}
            Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                rng.GetBytes(buffer)
            End Using
            Nonce = ByteUtils.BytesToHexRepeat(buffer)
            AppConfig.Random.NextBytes(buffer)
            ClientAddress = IpAddress.FromIPAddress(address)
            LastSeenUtc = DateTime.UtcNow
        End Sub
    End Class

End Class
