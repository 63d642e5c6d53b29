Imports System.Net.NetworkInformation
Imports System.Security.Cryptography

Partial Public NotInheritable Class LicenseActivator

	Friend Enum LicenseKind As Byte
		Unlicensed = 0
		Licensed = 1
	End Enum

	' What an install without a licence may hold.
	Private Const UnlicensedMaxMonitors As Integer = 1
	Private Const UnlicensedMaxServers As Integer = 2
	Private Const UnlicensedMaxDnsServers As Integer = 1

	' The public key (RSA, XML form) that checks the licence server's signatures. The first commit does not
	' hold it, so no signature verifies and nothing becomes licensed.
	Private Shared ReadOnly SignatureKey As String = Nothing

	Friend Shared Kind As LicenseKind = LicenseKind.Unlicensed
	Friend Shared ActivatedOn As Date
	Friend Shared ExpiresOn As Date
	Friend Shared MachineKey As Byte()
	Friend Shared ReadOnly StateChanged As New LicenseState()
	Private Shared _lastPurge As Date

	Friend NotInheritable Class LicenseState
		Friend Event Changed As EventHandler

		Friend Sub Notify()
			RaiseEvent Changed(Nothing, EventArgs.Empty)
		End Sub
	End Class

	''' <summary>
	''' A licence counts while its kind is not Unlicensed and, when it has an end, the end is not passed.
	''' The last purge date from the history stands in for the clock when the clock is behind it.
	''' </summary>
	Private Shared Function IsLicensed() As Boolean
		If Kind = LicenseKind.Unlicensed Then Return False
		If ExpiresOn = Date.MinValue Then Return True
		Return ExpiresOn > If(_lastPurge > Date.UtcNow, _lastPurge, Date.UtcNow)
	End Function

	Friend Shared Function GetMachineKey() As Byte()
		Dim identity As New Text.StringBuilder(Environment.MachineName)
		Dim addresses As New List(Of String)
		For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
			If nic.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
			Dim mac As String = nic.GetPhysicalAddress().ToString()
			If mac.Length > 0 Then addresses.Add(mac)
		Next
		addresses.Sort(StringComparer.Ordinal)
		For Each mac As String In addresses
			identity.Append("|"c).Append(mac)
		Next
		Using sha As SHA256 = SHA256.Create()
			Return sha.ComputeHash(Utf8Codec.EncodeUtf8(identity.ToString()))
		End Using
	End Function

	Friend Shared Function HashKey(bytes As Byte()) As String
		Using sha As SHA256 = SHA256.Create()
			Return Convert.ToBase64String(sha.ComputeHash(bytes))
		End Using
	End Function

	Friend Shared Function EncodeHash(hash As String) As String
		Return Uri.EscapeDataString(hash)
	End Function

	''' <summary>
	''' A key is 32 hex digits (dashes between groups are ignored): 15 key bytes and a check byte, the first
	''' byte of the SHA-256 of the 15. Anything else is refused.
	''' </summary>
	Friend Shared Function TryDecodeKey(key As String, bytes As Byte(), offset As Integer) As Boolean
		If key Is Nothing Then Return False
		Dim raw As Byte() = Nothing
		If Not ByteUtils.TryHexToBytes(key.Trim().Replace("-", ""), raw) OrElse raw.Length <> 16 Then Return False
		Dim check As Byte()
		Using sha As SHA256 = SHA256.Create()
			check = sha.ComputeHash(raw, 0, 15)
		End Using
		If check(0) <> raw(15) Then Return False
		Array.Copy(raw, 0, bytes, offset, 15)
		Return True
	End Function

	''' <summary>
	''' The response holds three bytes (the hours the licence runs) and then the server's signature of the
	''' message followed by those three bytes. Without the public key nothing verifies.
	''' </summary>
	Friend Shared Function VerifySignature(message As Byte(), response As Byte()) As Boolean
		If SignatureKey Is Nothing OrElse message Is Nothing OrElse response Is Nothing OrElse response.Length <= 3 Then Return False
		Using rsa As New RSACryptoServiceProvider()
			rsa.FromXmlString(SignatureKey)
			Return rsa.VerifyData(ByteUtils.ConcatArrays(message, ByteUtils.Slice(response, 0, 3)), CryptoConfig.MapNameToOID("SHA256"), ByteUtils.Slice(response, 3, response.Length - 3))
		End Using
	End Function

	''' <summary>The lock source is a server response as above (Base64) to the key and this machine's hash.</summary>
	Friend Shared Function VerifyLicense(key As String, lockSource As String) As Boolean
		If MachineKey Is Nothing Then MachineKey = GetMachineKey()
		Dim response As Byte()
		Try
			response = Convert.FromBase64String(lockSource)
		Catch ex As FormatException
			Return False
		End Try
		Return VerifySignature(Utf8Codec.EncodeUtf8(key & HashKey(MachineKey)), response)
	End Function

	Friend Shared Sub SaveLicense(key As String, lockSource As String)
		Dim record As JhsObject = New JhsObject
		record.Add("key", key)
		record.Add("lock", lockSource)
		My.Computer.FileSystem.WriteAllText(AppConfig.GetDataFolder() & StringResolver.ResolveString(1776941655), record.Serialize(True, 0), False)
		StateChanged.Notify()
	End Sub

	''' <summary>
	''' Reads the licence file that DownloadLicenseAsync or SaveLicense wrote. Whatever does not verify on this
	''' machine leaves the install unlicensed.
	''' </summary>
	Friend Shared Sub LoadLicense()
		Kind = LicenseKind.Unlicensed
		ActivatedOn = Date.MinValue
		ExpiresOn = Date.MinValue
		MachineKey = GetMachineKey()
		Dim path As String = AppConfig.GetDataFolder() & StringResolver.ResolveString(1776941655)
		Dim json As JhsValue = Nothing
		If IO.File.Exists(path) AndAlso JhsValue.TryParse(IO.File.ReadAllText(path), json) AndAlso TypeOf json Is JhsObject Then
			Dim record As JhsObject = DirectCast(json, JhsObject)
			Try
				If record.Members.ContainsKey("key") Then
					Dim authorizationKey As Byte() = New Byte(14) {}
					If TryDecodeKey(record.GetString("key"), authorizationKey, 0) AndAlso VerifyLicense(record.GetString("key"), record.GetString("lock", String.Empty)) Then
						Kind = CType(authorizationKey(2), LicenseKind)
					End If
				Else
					Dim message As Byte() = Convert.FromBase64String(record.GetString(StringResolver.ResolveString(1776941683)))
					Dim response As Byte() = Convert.FromBase64String(record.GetString(StringResolver.ResolveString(1776941669)))
					If ByteUtils.BytesEqual(Convert.FromBase64String(record.GetString(StringResolver.ResolveString(1776941569))), MachineKey) AndAlso message.Length >= 6 AndAlso VerifySignature(message, response) Then
						Kind = LicenseKind.Licensed
						ActivatedOn = New Date(634925952000000000L).AddHours((CInt(message(3)) << 16) + (CInt(message(4)) << 8) + message(5))
						ExpiresOn = ActivatedOn.AddHours((CInt(response(0)) << 16) + (CInt(response(1)) << 8) + response(2))
					End If
				End If
			Catch ex As Exception
				Kind = LicenseKind.Unlicensed
			End Try
		End If
		TraceLog.Write(TraceLog.LogLevel.Information, "Licence: " & If(IsLicensed(), Kind.ToString(), LicenseKind.Unlicensed.ToString()), Nothing)
		StateChanged.Notify()
	End Sub

	Friend Shared Function GetMaxMonitors() As Integer
		Return If(IsLicensed(), Integer.MaxValue, UnlicensedMaxMonitors)
	End Function

	Friend Shared Function ValidateMonitor([set] As SfoConfig.ServerSet, ByRef msg As String) As Boolean
		If IsLicensed() Then Return True
		If [set].Servers.Count > UnlicensedMaxServers Then
			msg = "Without a licence a server set holds at most " & CStr(UnlicensedMaxServers) & " servers."
			Return False
		End If
		If [set].DnsServers.Count > UnlicensedMaxDnsServers Then
			msg = "Without a licence a server set updates at most " & CStr(UnlicensedMaxDnsServers) & " DNS server."
			Return False
		End If
		Return True
	End Function

	Friend Shared Function ValidateSettings(options As SfoConfig.SfoOptions, ByRef msg As String) As Boolean
		If IsLicensed() Then Return True
		If options.DefaultDNSServers.Count > UnlicensedMaxDnsServers Then
			msg = "Without a licence at most " & CStr(UnlicensedMaxDnsServers) & " default DNS server is allowed."
			Return False
		End If
		Return True
	End Function

	''' <summary>The history's last purge date, read at the start.</summary>
	Friend Shared Sub cwa(lastPurge As Date)
		_lastPurge = lastPurge
	End Sub

End Class

Friend NotInheritable Class OperationResult
	Private ReadOnly _succeeded As Boolean
	Friend ReadOnly pz As String

	Private Sub New(succeeded As Boolean, message As String)
		_succeeded = succeeded
		pz = message
	End Sub

	Friend Shared Function Fail(message As String) As OperationResult
		Return New OperationResult(False, message)
	End Function

	Friend Shared ReadOnly Property Success As OperationResult
		Get
			Return New OperationResult(True, Nothing)
		End Get
	End Property

	Friend Function qb() As Boolean
		Return _succeeded
	End Function
End Class

Friend NotInheritable Class ValidationResult
	Friend Success As Boolean
	Friend Retry As Boolean
	Friend Message As String
	Friend Hash As String
End Class
