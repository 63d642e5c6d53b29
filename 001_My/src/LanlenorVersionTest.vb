' Runs an external program as a probe and turns its exit code and output into a CheckOutcome.
' ProbeRequestSender puts the address into the argument template and calls PerformTest with
' expectDone False. In that case, unless Config.WaitForExit is set, the program is only started
' and success is returned at once. When waiting, the exit code is tested under
' Config.ExitCodeComp, and only if that passes is the full output tested under Config.StdOutComp.
' Info carries a short cleaned excerpt of the output.
Imports System.Text.RegularExpressions

#Region " Base Class "

Partial Friend Class ProbeEvaluator

    ''' <summary>
    ''' Performs the test.
    ''' </summary>
    ''' <returns>the result of the test</returns>
    Protected Async Function PerformTest(ByVal target As String, Optional ByVal expectDone As Boolean = True) As Task(Of CheckOutcome)
        ' Wait up to Config.WaitTime seconds when a result is needed (numeric checks on, or expectDone);
        ' otherwise the timeout is zero.
        Dim session = New ProbeSession(Config.ExecFile, target, If(Config.WaitForExit Or expectDone, TimeSpan.FromSeconds(Config.WaitTime), TimeSpan.Zero))

        ' Only these two exception types become failed outcomes; any other exception from the
        ' session reaches the caller.
        Try
            ' ask the test to check a value
            If Config.WaitForExit OrElse expectDone Then
                Await session.RunAsync()
            Else
                ' The task is started but not awaited, so the method goes on at once and this Try
                ' never sees what the run throws later.
                Dim pending = session.RunAsync()
            End If
        Catch ex As ProbeSession.ProbeSessionException
            ' The message uses the inner exception's text, so it relies on ProbeSessionException
            ' wrapping the actual cause.
            Return New CheckOutcome With {.Successful = False, .Message = StringResolver.ResolveString(1776931780) + ex.InnerException.Message}
        Catch ex As TimeoutException
            Return New CheckOutcome With {.Successful = False, .Message = StringResolver.ResolveString(1776931629) + CStr(Config.WaitTime) + StringResolver.ResolveString(1776931696)}
        End Try

        ' On this path success means only that starting did not throw; the exit code and output
        ' are never read.
        If Not Config.WaitForExit AndAlso Not expectDone Then
            Return New CheckOutcome With {.Successful = True}
        End If

        Dim result = New CheckOutcome()
        result.Successful = True

        If Config.WaitForExit Then

            ' first lets get the target string
            Dim text = session.GetOutput()
            ' value is a working copy for the display excerpt, while text keeps the full output
            ' that the output checks below test.
            Dim value = text

            ' The output is cut at the first hit of each of two markers, in this order, so only
            ' what comes before both remains.
            Dim index = value.IndexOf(StringResolver.ResolveString(1776931681))
            If (index >= 0) Then
                value = value.Substring(0, index)
            End If

            index = value.IndexOf(StringResolver.ResolveString(1776931689))
            If (index >= 0) Then
                value = value.Substring(0, index)
            End If

            ' Excerpts over 25 characters keep their first 23 plus a suffix. For example, 40
            ' characters become 23 plus the suffix, while exactly 25 stay whole.
            If (value.Length > 25) Then
                value = value.Substring(0, 23) + StringResolver.ResolveString(1776931665)
            End If

            Dim builder = New System.Text.StringBuilder(value.Length)
            ' index is reused as the character code. Anything outside printable ASCII 32 to 126,
            ' such as a tab (9), becomes '?'.
            For i As Integer = 0 To value.Length - 1
                index = AscW(value(i))
                builder.Append(If(index < 32 OrElse index > 126, "?"c, value(i)))
            Next

            result.Info = StringResolver.ResolveString(1776931655) + CStr(session.GetExitCode()) + If(builder.Length > 0, StringResolver.ResolveString(1776934070) + builder.ToString(), String.Empty)

            ' Config.ExitCodeComp picks the numeric rule against Config.ExitCodeCompTo: 0 always passes, 1 equal, 2 not equal,
            ' 3 greater, 4 less. Any other value keeps the True set above.
            Select Case Config.ExitCodeComp
                Case 0
                    result.Successful = True

                Case 1
                    result.Successful = (session.GetExitCode() = Config.ExitCodeCompTo)

                Case 2
                    result.Successful = Not (session.GetExitCode() = Config.ExitCodeCompTo)

                Case 3
                    result.Successful = (session.GetExitCode() > Config.ExitCodeCompTo)

                Case 4
                    result.Successful = (session.GetExitCode() < Config.ExitCodeCompTo)
            End Select

            ' Output checks run only after the exit-code rule passed, so a failure carries one of
            ' the two messages, never both.
            If Not result.Successful Then
                result.Message = StringResolver.ResolveString(1776934076)
            ElseIf Config.StdOutComp > 0 Then

                Select Case Config.StdOutComp
                    Case 1
                        ' String.Contains is ordinal and case-sensitive, and it tests the whole
                        ' untrimmed output.
                        result.Successful = text.Contains(Config.StdOutCompTo)
                    Case 2
                        result.Successful = Not text.Contains(Config.StdOutCompTo)

                    Case 3
                        ' The regex is built from Config.StdOutCompTo on every call. An invalid pattern throws
                        ' here, and this method does not catch it.
                        Dim regex = New Regex(Config.StdOutCompTo)
                        result.Successful = regex.IsMatch(text)

                    Case 4
                        Dim regex = New Regex(Config.StdOutCompTo)
                        result.Successful = Not regex.IsMatch(text)
                End Select

                If Not result.Successful Then
                    result.Message = StringResolver.ResolveString(1776934026)
                End If
            End If

        End If

        ' This replaces the short Info built above with the exit code, standard output and error
        ' output. ProbeRequestSender passes False, so its outcomes keep the short form.
        If expectDone Then
            result.Info = StringResolver.ResolveString(1776934082) + CStr(session.GetExitCode()) + StringResolver.ResolveString(1776933924) + session.GetOutput() + StringResolver.ResolveString(1776933902) + session.GetErrorOutput()
        End If

        Return result

    End Function

End Class

#End Region

Friend NotInheritable Class ProbeRequestSender
    Inherits ProbeEvaluator

    ''' <summary>
    ''' Each occurrence of a placeholder in Config.ExecArgs is replaced by the address text before
    ''' the program runs.
    ''' </summary>
    Public Overrides Async Function ExecuteAsync(ByVal value As IpAddress, ByVal token As System.Threading.CancellationToken) As Task(Of CheckOutcome)

        Dim target = Config.ExecArgs.Replace(StringResolver.ResolveString(1776937646), value.ToString())
        Return Await PerformTest(target, False)

    End Function

End Class
