Partial Friend NotInheritable Class MonitorService

    ''' <summary>
    ''' Hands the event to the set's notifiers and, when the set uses them, to the default ones.
    ''' </summary>
    Friend Sub NotifyEvent(ByVal evt As LogEvent)
        For Each handler As SfoConfig.NotifyHandler In Definition.Notifiers
            MacroProcessor.Dispatch(evt, handler)
        Next
        If Definition.UseDefaultNotify Then
            For Each handler As SfoConfig.NotifyHandler In AppConfig.AppConfig.DefaultNotifiers
                MacroProcessor.Dispatch(evt, handler)
            Next
        End If
    End Sub
End Class
