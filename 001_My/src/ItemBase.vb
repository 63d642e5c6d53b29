Friend Enum OpCode
    Label
End Enum

Friend MustInherit Class ItemBase
    Public MustOverride Function GetCategory() As OpCode
End Class
