Imports JhSerializer

Public Interface IConfig
    Function Serialize() As JhsValue
End Interface

Public Interface IConfigNotes
    Property Notes As String
End Interface

''' <summary>
''' Settings of a method that has none (PING polling, event log notification).
''' </summary>
Friend Class EmptyConfig
    Implements IConfig

    Friend Function Serialize() As JhsValue Implements IConfig.Serialize
        Return New JhsObject
    End Function
End Class
