Imports System.Net

Partial Public NotInheritable Class LicenseActivator

	Friend Shared Async Function DownloadLicenseAsync() As Task(Of OperationResult)

		Dim machineKey As Byte() = GetMachineKey()
		Dim machineHash As String = HashKey(machineKey)

		Dim version As Version = Reflection.Assembly.GetExecutingAssembly().GetName().Version
		Dim dateTicksUtcHoursTruncated As Integer = CInt(Int(Date.UtcNow.Subtract(New Date(634925952000000000L)).TotalHours))

		Dim data As PacketWriter
		data = New PacketWriter
		data.WriteByte(CByte(version.Major))
		data.WriteByte(CByte(version.Minor))
		data.WriteByte(CByte(version.Build))
		data.WriteByte(CByte(dateTicksUtcHoursTruncated >> 16 And 255))
		data.WriteByte(CByte(dateTicksUtcHoursTruncated >> 8 And 255))
		data.WriteByte(CByte(dateTicksUtcHoursTruncated And 255))
		data.WriteString(machineHash)
		Dim message As Byte() = data.ToArray()

		Dim wcs As WebClient = New WebClient

		Dim response As Byte() = Nothing

		Try
			response = Await wcs.DownloadDataTaskAsync(StringResolver.ResolveString(1776941726) & ByteUtils.BytesToHexRepeat(message))
		Catch exception As Exception
			Return OperationResult.Fail(exception.Message)
		End Try

		If response(0) = 0 Then
			Return OperationResult.Fail(Utf8Codec.DecodeUtf8Range(response, 1, response.Length - 1))
		End If

		' strip status byte and verify message
		response = ByteUtils.Slice(response, 1, response.Length - 1)

		If Not VerifySignature(message, response) Then
			Return OperationResult.Fail(Utf8Codec.DecodeUtf8(Convert.FromBase64String(StringResolver.ResolveString(1776941807))))
		End If

		' get UTC time +/- offset from server
		Dim laggard As Integer = (CInt(response(0)) << 16) + (CInt(response(1)) << 8) + response(2)

		Dim record As JhsObject = New JhsObject
		record.Add(StringResolver.ResolveString(1776941608), StringResolver.ResolveString(1776941597))
		record.Add(StringResolver.ResolveString(1776941569), Convert.ToBase64String(machineKey))
		record.Add(StringResolver.ResolveString(1776941683), Convert.ToBase64String(message))
		record.Add(StringResolver.ResolveString(1776941669), Convert.ToBase64String(response))
		record.Serialize(True, 0)
		My.Computer.FileSystem.WriteAllText(AppConfig.GetDataFolder() & StringResolver.ResolveString(1776941655), record.Serialize(True, 0), False)

		Kind = LicenseKind.Licensed
		ActivatedOn = New Date(634925952000000000L).AddHours(dateTicksUtcHoursTruncated)
		ExpiresOn = ActivatedOn.AddHours(laggard)
		data = New PacketWriter
		data.WriteByte(CByte(Kind))
		If Kind = LicenseKind.Licensed Then
			data.WriteDate(ExpiresOn)
		End If
		Dim responseBytes As Byte() = data.ToArray()

		For Each session In SessionRegistry.Sessions
			session.Send(MessageKind.LicenseState, responseBytes)
		Next

		AppConfig.Save(Nothing)

		StateChanged.Notify()

		Return OperationResult.Success

	End Function

	Friend Shared Async Function ValidateLicenseAsync(licenseKey As String) As Task(Of ValidationResult)

		Dim authorizationKey As Byte() = New Byte(14) {}
		If Not TryDecodeKey(licenseKey, authorizationKey, 0) Then
			Return New ValidationResult With {
				.Success = False,
				.Retry = False,
				.Message = StringResolver.ResolveString(1776941635)
			}
		End If

		MachineKey = GetMachineKey()
		Dim lockDecryptHash As String = HashKey(MachineKey)

		Dim lockSourceHash As String = EncodeHash(lockDecryptHash)

		Dim wcs As WebClient = New WebClient

		Dim raw As String
		Try
			raw = Await wcs.DownloadStringTaskAsync(StringResolver.ResolveString(1776942009) & licenseKey & StringResolver.ResolveString(1776942068) & lockSourceHash)
		Catch exception As Exception
			Return New ValidationResult With {
				.Success = False,
				.Retry = True,
				.Message = exception.Message,
				.Hash = lockSourceHash
			}
		End Try

		If raw.Length = 0 OrElse StringResolver.ResolveString(1776942074).IndexOf(raw(0)) < 0 Then
			Return New ValidationResult With {
				.Success = False,
				.Retry = True,
				.Message = StringResolver.ResolveString(1776942049),
				.Hash = lockSourceHash
			}
		End If

		If CStr(raw(0)) = StringResolver.ResolveString(1776941886) Then
			Return New ValidationResult With {
				.Success = False,
				.Retry = False,
				.Message = raw.Substring(1)
			}
		End If

		Dim lockSource As String = raw.Substring(1)

		If Not VerifyLicense(licenseKey, lockSource) Then
			Return New ValidationResult With {
				.Success = False,
				.Retry = False,
				.Message = StringResolver.ResolveString(1776941862)
			}
		End If

		Kind = CType(authorizationKey(2), LicenseKind)
		SaveLicense(licenseKey, lockSource)

		Return New ValidationResult With {
			.Success = True
		}
	End Function

End Class
