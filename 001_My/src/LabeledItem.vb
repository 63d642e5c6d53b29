''' <summary>
''' Holds one label string, set through SetLabel and read back through GetLabel, and always reports
''' its category as OpCode.Label.
''' </summary>
Friend NotInheritable Class LabeledItem
    Inherits ItemBase

    Private label As String
    Public Function GetLabel() As String
        Return label
    End Function

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub SetLabel(ByVal value As String)
        label = value
    End Sub

    Public Overrides Function GetCategory() As OpCode
        Return OpCode.Label
    End Function
End Class
