''' <summary>
''' The HTTP API's index page. The route replaces the version placeholder with the program's version.
''' </summary>
Friend NotInheritable Class ProductInfo

    Friend Shared Function GetIndexHtml() As String
        Return "<!DOCTYPE html>" & vbCrLf &
            "<html><head><meta charset=""utf-8""><title>DNS failover service</title></head>" & vbCrLf &
            "<body><h1>DNS failover service</h1>" & vbCrLf &
            "<p>Version " & StringResolver.ResolveString(1776940483) & "</p>" & vbCrLf &
            "<p>This HTTP API gives the status of the server sets and controls them.</p>" & vbCrLf &
            "</body></html>" & vbCrLf
    End Function

End Class
