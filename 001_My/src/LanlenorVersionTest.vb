Imports System.Text.RegularExpressions

#Region " Base Class "

Partial Friend Class ProbeEvaluator

    ''' <summary>
    ''' Performs the test.
    ''' </summary>
    ''' <returns>the result of the test</returns>
    Protected Async Function PerformTest(ByVal target As String, Optional ByVal expectDone As Boolean = True) As Task(Of CheckOutcome)
        ' Wait up to qc.bem seconds when a result is needed (numeric checks on, or expectDone);
        ' otherwise the timeout is zero.
        Dim session = New ProbeSession(qc.bej, target, If(qc.bel Or expectDone, TimeSpan.FromSeconds(qc.bem), TimeSpan.Zero))

        Try
            ' ask the test to check a value
            If qc.bel OrElse expectDone Then
                Await session.afi()
            Else
                ' Started but not awaited, so this method returns before the probe finishes and
                ' sees none of its result.
                Dim pending = session.afi()
            End If
        Catch ex As ProbeSession.ProbeSessionException
            Return New CheckOutcome With {.aqj = False, .aql = StringResolver.ResolveString(1776931780) + ex.InnerException.Message}
        Catch ex As TimeoutException
            Return New CheckOutcome With {.aqj = False, .aql = StringResolver.ResolveString(1776931629) + CStr(qc.bem) + StringResolver.ResolveString(1776931696)}
        End Try

        ' With nothing to compare and no completion wanted, starting the probe counts as success.
        If Not qc.bel AndAlso Not expectDone Then
            Return New CheckOutcome With {.aqj = True}
        End If

        Dim result = New CheckOutcome()
        result.aqj = True

        If qc.bel Then

            ' first lets get the target string
            Dim text = session.afg()
            Dim value = text

            ' Keep only the text before the first of either marker. The full text is still used
            ' for the rule checks below.
            Dim index = value.IndexOf(StringResolver.ResolveString(1776931681))
            If (index >= 0) Then
                value = value.Substring(0, index)
            End If

            index = value.IndexOf(StringResolver.ResolveString(1776931689))
            If (index >= 0) Then
                value = value.Substring(0, index)
            End If

            ' Shorten long text for display, e.g. 40 characters become the first 23 plus a suffix.
            If (value.Length > 25) Then
                value = value.Substring(0, 23) + StringResolver.ResolveString(1776931665)
            End If

            Dim builder = New System.Text.StringBuilder(value.Length)
            For i As Integer = 0 To value.Length - 1
                ' Codes outside 32..126 show as '?', e.g. a tab (9) or 'é' (233).
                index = AscW(value(i))
                builder.Append(If(index < 32 OrElse index > 126, "?"c, value(i)))
            Next

            result.aqk = StringResolver.ResolveString(1776931655) + CStr(session.aff()) + If(builder.Length > 0, StringResolver.ResolveString(1776934070) + builder.ToString(), String.Empty)

            ' qc.ben picks the numeric rule against qc.beo: 0 always passes, 1 equal, 2 not equal,
            ' 3 greater, 4 less. Any other value keeps the True set above.
            Select Case qc.ben
                Case 0
                    result.aqj = True

                Case 1
                    result.aqj = (session.aff() = qc.beo)

                Case 2
                    result.aqj = Not (session.aff() = qc.beo)

                Case 3
                    result.aqj = (session.aff() > qc.beo)

                Case 4
                    result.aqj = (session.aff() < qc.beo)
            End Select

            If Not result.aqj Then
                result.aql = StringResolver.ResolveString(1776934076)
            ElseIf qc.bep > 0 Then

                Select Case qc.bep
                    Case 1
                        result.aqj = text.Contains(qc.beq)
                    Case 2
                        result.aqj = Not text.Contains(qc.beq)

                    Case 3
                        ' The regex is built from qc.beq on every call. An invalid pattern throws
                        ' here, and this method does not catch it.
                        Dim regex = New Regex(qc.beq)
                        result.aqj = regex.IsMatch(text)

                    Case 4
                        Dim regex = New Regex(qc.beq)
                        result.aqj = Not regex.IsMatch(text)
                End Select

                If Not result.aqj Then
                    result.aql = StringResolver.ResolveString(1776934026)
                End If
            End If

        End If

        ' This replaces the summary built above.
        If expectDone Then
            result.aqk = StringResolver.ResolveString(1776934082) + CStr(session.aff()) + StringResolver.ResolveString(1776933924) + session.afg() + StringResolver.ResolveString(1776933902) + session.afh()
        End If

        Return result

    End Function

End Class

#End Region

Friend NotInheritable Class ProbeRequestSender
    Inherits ProbeEvaluator
    Implements CheckBase

    Public Async Function SendRequest(ByVal value As Object) As Task(Of CheckOutcome)

        ' value.ToString() fills the placeholder in the template. The test is then run with
        ' expectDone False.
        Dim target = qc.bek.Replace(StringResolver.ResolveString(1776937646), value.ToString())
        Return Await PerformTest(target, False)

    End Function

End Class
