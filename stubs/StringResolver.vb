''' <summary>
''' Stand-in for the program's string table: the real strings are hidden, so this returns the
''' number's decimal text and nothing else.
''' </summary>
Friend NotInheritable Class StringResolver
    Friend Shared Function ResolveString(ByVal n As Integer) As String
        Return CStr(n)
    End Function
End Class
