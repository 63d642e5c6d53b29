Imports System.Threading

''' <summary>
''' One poll method: checks one server address and tells whether it responds.
''' </summary>
Friend MustInherit Class CheckBase
    Public MustOverride Function DisplayName() As String
    Public MustOverride Function ExecuteAsync(ByVal address As IpAddress, ByVal token As CancellationToken) As Task(Of CheckOutcome)
End Class

Public Structure CheckOutcome
    Public Successful As Boolean
    Public Info As String
    Public Message As String
End Structure

''' <summary>
''' The state of one server of a server set.
''' </summary>
Friend Class ItemState
    Friend Enum AlertLevel
        Unknown
        Normal
        Critical
    End Enum

    Friend _state As AlertLevel = AlertLevel.Unknown
    Friend _source As SfoConfig.Server
    Friend _outcome As CheckOutcome
    ' The state last handed to EvaluateAsync, to find the changes of a round.
    Friend _reported As AlertLevel = AlertLevel.Unknown

    Friend Sub New(ByVal source As SfoConfig.Server)
        _source = source
    End Sub

    Friend Function IsResponding() As Boolean
        Return _state = AlertLevel.Normal AndAlso Not _source.Disabled
    End Function
End Class

Friend Enum ProbeStatus
    Idle
    Running
    Disabled
End Enum

Friend Enum ProbeResult
    Unknown
    Success
    Failure
End Enum
