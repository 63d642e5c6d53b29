Imports System.Net
Imports System.Text.RegularExpressions

Partial Class HttpSuccessConfig

    ''' <summary>
    ''' Only the response-text rule needs the body; status and length come from the response.
    ''' </summary>
    Friend ReadOnly Property ReadsBody As Boolean
        Get
            Return MatchResp
        End Get
    End Property

    Friend Function Validate(ByVal response As HttpWebResponse, ByVal body As String, ByRef errorMessage As String) As Boolean
        If MatchStatus AndAlso CInt(response.StatusCode) <> StatusCode Then
            errorMessage = "Status code " & CStr(CInt(response.StatusCode)) & ", expected " & CStr(StatusCode)
            Return False
        End If
        If MatchLength AndAlso (response.ContentLength < LengthMin OrElse response.ContentLength > LengthMax) Then
            errorMessage = "Content length " & CStr(response.ContentLength) & " outside " & CStr(LengthMin) & "-" & CStr(LengthMax)
            Return False
        End If
        If MatchResp Then
            Dim matched As Boolean
            If body Is Nothing Then body = String.Empty
            Select Case RespMode
                Case 1
                    matched = body.Contains(RespText)
                Case 2
                    matched = Not body.Contains(RespText)
                Case 3, 4
                    Try
                        matched = Regex.IsMatch(body, RespText) = (RespMode = 3)
                    Catch ex As ArgumentException
                        errorMessage = ex.Message
                        Return False
                    End Try
                Case Else
                    matched = True
            End Select
            If Not matched Then
                errorMessage = "Response text does not meet the rule"
                Return False
            End If
        End If
        Return True
    End Function
End Class
