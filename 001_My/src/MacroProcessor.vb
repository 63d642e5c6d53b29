''' <summary>
''' Delivers LogEvents to notification subscribers and fills message templates from event fields.
''' Dispatch drops events whose severity the subscriber has not enabled and hands the rest to a
''' per-subscriber DispatchQueue, whose sender CreateSender makes once. The queue sends events one
''' at a time with up to 60 delivery attempts each, trimming a large backlog as it goes.
''' ExpandMacros and the queue build the same field values, passed through UrlEscape when the caller
''' or channel asks for it.
''' </summary>
Public NotInheritable Class MacroProcessor
    ''' <summary>
    ''' Holds one DispatchQueue per subscriber ID, created on that subscriber's first event and
    ''' reused afterwards.
    ''' </summary>
    Friend Shared _sinks As New Dictionary(Of Guid, DispatchQueue)

    ''' <summary>
    ''' Serialises deliveries for one subscriber: only one drain loop runs at a time, and events
    ''' that arrive while it awaits are appended and picked up by that same loop.
    ''' </summary>
    Friend NotInheritable Class DispatchQueue
        Friend _sender As LoggingProvider
        Private _pending As New Queue(Of LogEvent)
        Private _isRunning As Boolean
        Friend Async Sub EnqueueAndStart(ByVal evt As LogEvent)
            ' With no sender, the event is dropped without being queued.
            If _sender Is Nothing Then Exit Sub

            _pending.Enqueue(evt)

            ' The _isRunning flag makes a second call only enqueue; the call that set the flag
            ' keeps draining until the queue is empty.
            If Not _isRunning Then
                _isRunning = True

                Do While _pending.Count > 0
                    Dim channel = _sender.Channel
                    ' A missing channel ends draining with events still queued; _isRunning is then
                    ' cleared, so the next enqueue starts a new loop.
                    If channel Is Nothing Then Exit Do

                    Dim current As LogEvent
                    SyncLock Me
                        current = _pending.Dequeue
                    End SyncLock

                    ' Up to 60 attempts are made per event, each right after the last. An
                    ' exception from DeliverAsync counts as a failure. After the 60th failure the
                    ' event goes to the back of the queue, behind any newer events.
                    For attempt As Integer = 1 To 60
                        ' Are there previous events still being processed?
                        If _pending.Count > 59 Then
                            ' Take events out of the queue if there is a backlog.
                            Dim previousCount = _pending.Count
                            SyncLock Me
                                ' With more than 59 queued, the first five are kept plus any later
                                ' events with the current event's severity; e.g. 70 queued with 4
                                ' matches among the last 65 leaves 9.
                                Dim kept = _pending.Where(Function(queued, position) position < 5 OrElse queued.Severity = current.Severity).ToArray
                                _pending.Clear()
                                For Each item In kept
                                    _pending.Enqueue(item)
                                Next
                            End SyncLock

                            ' When the trim removed events, this attempt is spent without sending
                            ' and the next attempt sees the smaller queue. When every event
                            ' matched and none was removed, delivery goes ahead with the backlog
                            ' intact.
                            If _pending.Count <> previousCount Then Continue For
                        End If

                        Dim encode As Func(Of String, String) = Nothing

                        ' When UrlEncode is set, every field is URL-escaped.
                        If channel.UrlEncode Then
                            encode = AddressOf UrlEscape
                        Else
                            encode = Function(value) value
                        End If

                        ' The values must follow the parameter order of DeliverAsync. The summary Message is
                        ' passed twice, and missing fields fall back to a resolved default string.
                        Dim message As String = encode(current.GetSummary())
                        Dim detail = encode(current.GetDetails())
                        Dim severityName = encode(SeverityNames.GetName(CInt(current.Severity)))
                        Dim setName = encode(If(current.ServerSetName, StringResolver.ResolveString(1776930702)))
                        Dim setId = encode(current.ServerSetId.ToString)
                        Dim serverAddress = encode(If(current.ServerAddress Is Nothing, StringResolver.ResolveString(1776930702), current.ServerAddress.ToString))
                        Dim serverName = encode(If(current.ServerName, StringResolver.ResolveString(1776930702)))
                        Dim dnsServer = encode(If(current.DnsServerHost Is Nothing, StringResolver.ResolveString(1776930702), current.DnsServerHost.ToDisplayName(False)))
                        Dim hostName = encode(If(current.HostName Is Nothing, StringResolver.ResolveString(1776930702), current.HostName.ToString(False)))
                        Dim timestamp = encode(current.GetTimeText())
                        Dim summary = encode(If(current.Message, StringResolver.ResolveString(1776930702)))
                        Dim note = encode(If(current.Detail, StringResolver.ResolveString(1776930702)))
                        Dim summaryCopy = encode(If(current.Message, StringResolver.ResolveString(1776930702)))

                        Dim delivered As Boolean
                        Try
                            delivered = Await channel.DeliverAsync(current, message, detail, severityName, setName, setId, serverAddress, serverName, dnsServer, hostName, timestamp, summary, note, summaryCopy)
                        Catch ex As System.Exception
                            delivered = False
                        End Try

                        ' Is the transmission complete?
                        If delivered Then
                            Exit For
                        ElseIf attempt = 60 Then
                            ' Put the event back in the queue.
                            _pending.Enqueue(current)
                        End If
                    Next attempt
                Loop

                _isRunning = False
            End If
        End Sub
    End Class


    ''' <summary>
    ''' Placeholders are replaced one after another. A value that contains a later placeholder is
    ''' therefore replaced again, and Message fills two placeholders.
    ''' </summary>
    Friend Shared Function ExpandMacros(ByVal template As String, ByVal evt As LogEvent, ByVal urlEncode As Boolean) As String
        ' Only the substituted values are escaped; the template text itself changes only where
        ' placeholders match.
        Dim encode As Func(Of String, String) = Nothing

        If urlEncode Then
            ' Ensure that all parameters are URL-escaped when this flag is set.
            encode = AddressOf UrlEscape
        Else
            encode = Function(value) value
        End If

        ' Replace literal variables.
        template = template.Replace(StringResolver.ResolveString(1776937219), encode(evt.GetSummary()))
        template = template.Replace(StringResolver.ResolveString(1776937342), encode(evt.GetDetails()))
        template = template.Replace(StringResolver.ResolveString(1776937322), encode(SeverityNames.GetName(CInt(evt.Severity))))
        ' Null optional fields are replaced by one shared resolved default string rather than left
        ' empty.
        template = template.Replace(StringResolver.ResolveString(1776937304), encode(If(evt.ServerSetName, StringResolver.ResolveString(1776930702))))

        template = template.Replace(StringResolver.ResolveString(1776937650), encode(evt.ServerSetId.ToString))
        template = template.Replace(StringResolver.ResolveString(1776937646), encode(If(evt.ServerAddress Is Nothing, StringResolver.ResolveString(1776930702), evt.ServerAddress.ToString)))
        template = template.Replace(StringResolver.ResolveString(1776937629), encode(If(evt.ServerName, StringResolver.ResolveString(1776930702))))
        template = template.Replace(StringResolver.ResolveString(1776937715), encode(If(evt.DnsServerHost Is Nothing, StringResolver.ResolveString(1776930702), evt.DnsServerHost.ToDisplayName(False))))
        template = template.Replace(StringResolver.ResolveString(1776937697), encode(If(evt.HostName Is Nothing, StringResolver.ResolveString(1776930702), evt.HostName.ToString(False))))
        template = template.Replace(StringResolver.ResolveString(1776937693), encode(evt.GetTimeText()))

        ' These placeholders take the raw Message and Detail fields, while the first two use
        ' GetSummary and GetDetails.
        template = template.Replace(StringResolver.ResolveString(1776937674), encode(If(evt.Message, StringResolver.ResolveString(1776930702))))
        template = template.Replace(StringResolver.ResolveString(1776937510), encode(If(evt.Detail, StringResolver.ResolveString(1776930702))))
        template = template.Replace(StringResolver.ResolveString(1776937503), encode(If(evt.Message, StringResolver.ResolveString(1776930702))))

        Return template
    End Function

    ''' <summary>
    ''' Keeps ASCII letters and digits and any character in a resolved allowed set, and turns a
    ''' space into '+'. Every other character is written as its UTF-8 bytes, each as a resolved
    ''' prefix followed by two uppercase hex digits, so a character that encodes to two bytes gives
    ''' two groups.
    ''' </summary>
    Private Shared Function UrlEscape(ByVal value As String) As String
        ' URL-escape each character.
        Dim result As New System.Text.StringBuilder
        For Each ch As Char In value
            Select Case ch
                Case "a"c To "z"c, "A"c To "Z"c, "0"c To "9"c
                    result.Append(ch)
                Case Else
                    If StringResolver.ResolveString(1776937482).Contains(CStr(ch)) Then
                        result.Append(ch)
                    ElseIf ch = " "c Then
                        result.Append("+"c)
                    Else
                        Dim bytes = System.Text.Encoding.UTF8.GetBytes(CStr(ch))
                        ' PadLeft keeps small bytes two digits wide, e.g. byte 10 gives "0A" after
                        ' the prefix.
                        Array.ForEach(bytes, Sub(b) result.Append(StringResolver.ResolveString(1776937439) & Hex(b).PadLeft(2, "0"c)))
                    End If
            End Select
        Next ch

        Return result.ToString
    End Function

    ''' <summary>
    ''' Information requires EvServerDown, Warning EvServerRecover, Failure EvDnsUpdateFail,
    ''' Recovery EvDnsUpdateRecover and Escalation EvGeneral; a severity outside these five is not
    ''' filtered.
    ''' </summary>
    Friend Shared Sub Dispatch(ByVal evt As LogEvent, ByVal subscriber As SfoConfig.NotifyHandler)
        ' Is the current event listened to?
        Select Case evt.Severity
            Case EventSeverity.Information
                If Not subscriber.EvServerDown Then Exit Sub
            Case EventSeverity.Warning
                If Not subscriber.EvServerRecover Then Exit Sub
            Case EventSeverity.Failure
                If Not subscriber.EvDnsUpdateFail Then Exit Sub
            Case EventSeverity.Recovery
                If Not subscriber.EvDnsUpdateRecover Then Exit Sub
            Case EventSeverity.Escalation
                If Not subscriber.EvGeneral Then Exit Sub
        End Select

        ' Can we obtain the subscriber's queue?
        Dim queue As DispatchQueue = Nothing
        ' The sender is built only once per ID, so later changes to the subscriber do not rebuild
        ' it.
        If Not _sinks.TryGetValue(subscriber.ID, queue) Then
            ' Create the queue.
            queue = New DispatchQueue
            ' If CreateSender throws, the queue is never stored, so the subscriber gets no queue
            ' and creation is tried again on its next event.
            queue._sender = CreateSender(subscriber)

            _sinks.Add(subscriber.ID, queue)
        End If

        ' Enqueue the event.
        queue.EnqueueAndStart(evt)
    End Sub

    ''' <summary>
    ''' Throws on an unknown delivery method. The MethodConfig value must match the method's settings type.
    ''' </summary>
    Friend Shared Function CreateSender(ByVal subscriber As SfoConfig.NotifyHandler) As LoggingProvider
        ' Create a sender appropriate for the delivery method.
        Dim sender As LoggingProvider = Nothing

        ' Only WinEvent needs no MethodConfig.
        Select Case subscriber.Method
            Case SfoConfig.NotifyMethod.Email
                sender = New MailSender(DirectCast(subscriber.MethodConfig, NotifierEmailConfig))
            Case SfoConfig.NotifyMethod.WinEvent
                sender = New EventLogSink()
            Case SfoConfig.NotifyMethod.CmdLine
                sender = New CmdLineSender(DirectCast(subscriber.MethodConfig, PluginCmdLineConfig))
            Case SfoConfig.NotifyMethod.Http
                sender = New ContentRequest(DirectCast(subscriber.MethodConfig, BaseHttpConfig))
            Case Else
                Throw New System.Exception(StringResolver.ResolveString(1776937599))
        End Select

        Return sender
    End Function
End Class
