Imports System.IO
Imports System.Security.Cryptography

Public Class LicenceTests

    Private Shared Sub UseEmptyDataFolder()
        AppConfig.DataFolder = Path.Combine(Path.GetTempPath(), "g-licence-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(AppConfig.DataFolder)
    End Sub

    ' A key in TryDecodeKey's form (15 bytes, kind Licensed in byte 2, check byte) that no server ever issued.
    Private Shared Function WellFormedKey() As String
        Dim raw(15) As Byte
        For i As Integer = 0 To 14
            raw(i) = CByte(i * 17 + 3)
        Next
        raw(2) = CByte(LicenseActivator.LicenseKind.Licensed)
        Using sha As SHA256 = SHA256.Create()
            raw(15) = sha.ComputeHash(raw, 0, 15)(0)
        End Using
        Dim hex As String = BitConverter.ToString(raw).Replace("-", "")
        Return hex.Substring(0, 8) & "-" & hex.Substring(8, 8) & "-" & hex.Substring(16, 8) & "-" & hex.Substring(24, 8)
    End Function

    Private Shared Function NewSet(servers As Integer) As SfoConfig.ServerSet
        Dim definition As New SfoConfig.ServerSet With {.ID = Guid.NewGuid(), .Name = "set"}
        For i As Integer = 1 To servers
            Dim address As IpAddress = IpAddress.Parse("127.0.0." & CStr(i))
            definition.Servers.Add(New SfoConfig.Server With {.PublicIP = address, .PollIP = address})
        Next
        Return definition
    End Function

    <Fact>
    Public Sub StartsUnlicensedWithItsLimits()
        UseEmptyDataFolder()
        LicenseActivator.LoadLicense()
        Assert.Equal(LicenseActivator.LicenseKind.Unlicensed, LicenseActivator.Kind)
        Assert.Equal(1, LicenseActivator.GetMaxMonitors())
        Dim msg As String = Nothing
        Assert.True(LicenseActivator.ValidateMonitor(NewSet(2), msg))
        Assert.False(LicenseActivator.ValidateMonitor(NewSet(3), msg))
        Assert.False(String.IsNullOrEmpty(msg))
    End Sub

    <Fact>
    Public Sub MalformedKeyIsRefusedWithoutRequest()
        Dim good As String = WellFormedKey()
        ' Not hex, too short, and one digit changed (the check byte no longer fits).
        Dim flipped As String = If(good(0) = "0"c, "1", "0") & good.Substring(1)
        For Each key As String In {"not a key", good.Substring(0, 30), flipped}
            Dim result As ValidationResult = LicenseActivator.ValidateLicenseAsync(key).Result
            Assert.False(result.Success)
            Assert.False(result.Retry)
            Assert.Null(result.Hash)
        Next
    End Sub

    <Fact>
    Public Sub ActivationAndWellFormedKeyFailAndLeaveItUnlicensed()
        UseEmptyDataFolder()
        LicenseActivator.LoadLicense()
        Dim result As ValidationResult = LicenseActivator.ValidateLicenseAsync(WellFormedKey()).Result
        Assert.False(result.Success)
        Assert.True(result.Retry)
        Assert.False(String.IsNullOrEmpty(result.Message))
        Assert.NotNull(result.Hash)

        Dim activation As OperationResult = LicenseActivator.DownloadLicenseAsync().Result
        Assert.False(activation.qb())
        Assert.False(String.IsNullOrEmpty(activation.pz))
        Assert.Equal(LicenseActivator.LicenseKind.Unlicensed, LicenseActivator.Kind)

        ' A licence file whose lock does not verify is not taken at the start either.
        LicenseActivator.SaveLicense(WellFormedKey(), Convert.ToBase64String(New Byte(66) {}))
        LicenseActivator.LoadLicense()
        Assert.Equal(LicenseActivator.LicenseKind.Unlicensed, LicenseActivator.Kind)
        Assert.Equal(1, LicenseActivator.GetMaxMonitors())
    End Sub

End Class
