Imports System.Threading

Partial Friend NotInheritable Class DnsCheck
    Inherits CheckBase

    ''' <summary>
    ''' Returns a failed outcome on a transport error, a truncated reply, or any response code other
    ''' than NoError and NameError. When ExpectedAddress is set, an answer record must also carry
    ''' that address.
    ''' </summary>
    Public Overrides Async Function ExecuteAsync(ByVal Address As IpAddress, ByVal Token As CancellationToken) As Task(Of CheckOutcome)
        Dim QueryType As AppConfig.DnsRecordType = If(Me.Settings.QTypeAAAA, AppConfig.DnsRecordType.AAAA, AppConfig.DnsRecordType.A)
        Dim Response As DnsClient.Envelope(Of DnsMessageReader) = Await DnsClient.QueryAsync(Address, Me.Settings.QName, QueryType, Me.Settings.QRD)
        Dim FunctionReturn As New CheckOutcome
        Dim Reader As DnsMessageReader
        FunctionReturn.Successful = False
        If Not String.IsNullOrEmpty(Response.ErrorMessage) Then
            FunctionReturn.Message = Response.ErrorMessage
            Return FunctionReturn
        End If
        Reader = Response.Value
        If Reader.IsTruncated() Then
            FunctionReturn.Message = StringResolver.ResolveString(1776933227)
            Return FunctionReturn
        End If
        ' NameError is let through here. An expected-address check can still fail it later if no
        ' matching record is found.
        If Reader.GetResponseCode() <> DnsMessageReader.DnsResponseCode.NoError And Reader.GetResponseCode() <> DnsMessageReader.DnsResponseCode.NameError Then
            FunctionReturn.Message = StringResolver.ResolveString(1776937763) & CByte(Reader.GetResponseCode()).ToString() & StringResolver.ResolveString(1776933543) & DnsMessageReader.GetRecordTypeName(CByte(Reader.GetResponseCode())) & StringResolver.ResolveString(1776933550)
            Return FunctionReturn
        End If
        If Me.Settings.MatchIP IsNot Nothing Then
            Dim Found As Boolean = False
            Dim AnswerName As String = Nothing
            Dim AnswerType As AppConfig.DnsRecordType
            Dim AnswerClass As Integer
            Dim TimeToLive As Integer
            Dim DataLength As Integer
            If Not Reader.ValidateResponse(1) Then
                FunctionReturn.Message = StringResolver.ResolveString(1776915507)
                Return FunctionReturn
            End If
            For Index As Integer = 0 To Reader.GetSectionCount(1) - 1
                If Not Reader.ReadDomainName(AnswerName, False) Then
                    FunctionReturn.Message = StringResolver.ResolveString(1776915507)
                    Return FunctionReturn
                End If
                ' Each record's fixed fields are type (2 bytes), class (2), TTL (4) and data
                ' length (2), so at least 10 bytes must remain.
                If Reader.GetRemaining() < 10 Then
                    FunctionReturn.Message = StringResolver.ResolveString(1776915507)
                    Return FunctionReturn
                End If
                AnswerType = CType(Reader.ReadUInt16(), AppConfig.DnsRecordType)
                AnswerClass = Reader.ReadUInt16()
                TimeToLive = Reader.ReadInt32()
                DataLength = Reader.ReadUInt16()
                ' A CNAME of class 1 for the queried name fails the check outright. The alias is
                ' not followed to an address.
                If AnswerType = AppConfig.DnsRecordType.CName AndAlso AnswerClass = 1 AndAlso AnswerName = Me.Settings.QName.ToString(False) Then
                    FunctionReturn.Message = StringResolver.ResolveString(1776937730)
                    Return FunctionReturn
                End If
                ' Mismatched name, type or class, or a length other than 4 for A or 16 for AAAA,
                ' is skipped by its data length. This keeps the reader aligned on the next record.
                If AnswerName <> Me.Settings.QName.ToString(False) OrElse AnswerType <> QueryType OrElse AnswerClass <> 1 OrElse (AnswerType = AppConfig.DnsRecordType.A AndAlso DataLength <> 4 OrElse AnswerType = AppConfig.DnsRecordType.AAAA AndAlso DataLength <> 16) Then
                    Reader.Skip(DataLength)
                ElseIf IpAddress.FromBytes(Reader.ReadBytes(DataLength)) = Me.Settings.MatchIP Then
                    Found = True
                    ' The scan stops at the first matching record, and any later records are left
                    ' unread.
                    Exit For
                End If
            Next
            If Not Found Then
                FunctionReturn.Successful = False
                FunctionReturn.Message = StringResolver.ResolveString(1776937821) & Me.Settings.MatchIP.ToString()
                Return FunctionReturn
            End If
        End If
        ' This runs only after any address check has passed, so an address mismatch is reported
        ' first.
        If Me.Settings.MatchAA AndAlso Not Response.IsAuthoritative Then
            FunctionReturn.Successful = False
            FunctionReturn.Message = StringResolver.ResolveString(1776915593)
            Return FunctionReturn
        End If
        FunctionReturn.Successful = True
        Return FunctionReturn
    End Function
End Class
