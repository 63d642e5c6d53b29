''' <summary>
''' A DNS name kept as its labels, leftmost first; the root has none. Letter case is kept for
''' display and ignored when comparing.
''' </summary>
Friend NotInheritable Class DnsName
    Implements IComparable(Of DnsName)
    Implements IEquatable(Of DnsName)

    Private ReadOnly _labels As String()

    Friend Sub New(ByVal labels As String())
        _labels = labels
    End Sub

    Public Shared Function Parse(ByVal text As String, ByVal lenient As Boolean) As DnsName
        Dim result As DnsName = Nothing
        If Not TryParse(text, result, lenient) Then
            Throw New FormatException("Not a valid DNS name: " & text)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Labels of 1 to 63 letters, digits and hyphens (lenient: also "_" and "*"), at most 255
    ''' bytes in wire form; the trailing dot is optional and "." alone is the root. On False,
    ''' result is left unchanged.
    ''' </summary>
    Public Shared Function TryParse(ByVal text As String, ByRef result As DnsName, ByVal lenient As Boolean) As Boolean
        If String.IsNullOrEmpty(text) Then Return False
        If text = "." Then
            result = New DnsName(New String() {})
            Return True
        End If
        If text.EndsWith(".", StringComparison.Ordinal) Then text = text.Substring(0, text.Length - 1)

        Dim labels As String() = text.Split("."c)
        Dim wireLength As Integer = 1
        For Each label As String In labels
            If label.Length = 0 OrElse label.Length > 63 Then Return False
            For Each c As Char In label
                If Not ((c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse c = "-"c OrElse (lenient AndAlso (c = "_"c OrElse c = "*"c))) Then
                    Return False
                End If
            Next
            wireLength += label.Length + 1
        Next
        If wireLength > 255 Then Return False

        result = New DnsName(labels)
        Return True
    End Function

    Public Overrides Function ToString() As String
        Return ToString(False)
    End Function

    Public Overloads Function ToString(ByVal full As Boolean) As String
        If _labels.Length = 0 Then Return "."
        Return String.Join(".", _labels) & If(full, ".", "")
    End Function

    Public Function ToFullName() As String
        Return ToString(True)
    End Function

    Public Function LabelCount() As Integer
        Return _labels.Length
    End Function

    Public Function GetLabel(ByVal i As Integer) As String
        Return _labels(i)
    End Function

    ''' <summary>The name made of count labels from label index start, e.g. SubName(0, 1) of a.b.c is a.</summary>
    Public Function SubName(ByVal start As Integer, ByVal count As Integer) As DnsName
        Dim labels(count - 1) As String
        Array.Copy(_labels, start, labels, 0, count)
        Return New DnsName(labels)
    End Function

    Public Function IsSubNameOf(ByVal zone As DnsName) As Boolean
        Dim offset As Integer = _labels.Length - zone._labels.Length
        If offset < 0 Then Return False
        For i As Integer = 0 To zone._labels.Length - 1
            If Not String.Equals(_labels(offset + i), zone._labels(i), StringComparison.OrdinalIgnoreCase) Then Return False
        Next
        Return True
    End Function

    Public Function ToWire() As Byte()
        Dim writer As New PacketWriter()
        For Each label As String In _labels
            writer.WriteByte(CByte(label.Length))
            writer.WriteBytes(System.Text.Encoding.ASCII.GetBytes(label))
        Next
        writer.WriteByte(0)
        Return writer.ToArray()
    End Function

    ''' <summary>Writes the wire form, which PacketReader.ReadDnsName reads back.</summary>
    Public Sub WriteTo(ByVal writer As PacketWriter)
        writer.WriteBytes(ToWire())
    End Sub

    ''' <summary>
    ''' DNS canonical order: labels are compared from the rightmost, each as lower-case bytes, and
    ''' a name that runs out of labels first sorts first.
    ''' </summary>
    Public Function CompareTo(ByVal other As DnsName) As Integer Implements IComparable(Of DnsName).CompareTo
        If other Is Nothing Then Return 1
        Dim i As Integer = _labels.Length - 1
        Dim j As Integer = other._labels.Length - 1
        While i >= 0 AndAlso j >= 0
            Dim result As Integer = String.CompareOrdinal(_labels(i).ToLowerInvariant(), other._labels(j).ToLowerInvariant())
            If result <> 0 Then Return Math.Sign(result)
            i -= 1
            j -= 1
        End While
        Return _labels.Length.CompareTo(other._labels.Length)
    End Function

    Public Overloads Function Equals(ByVal other As DnsName) As Boolean Implements IEquatable(Of DnsName).Equals
        Return other IsNot Nothing AndAlso CompareTo(other) = 0
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return Equals(TryCast(obj, DnsName))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return String.Join(".", _labels).ToLowerInvariant().GetHashCode()
    End Function

    Public Shared Operator =(ByVal first As DnsName, ByVal second As DnsName) As Boolean
        If first Is Nothing Then Return second Is Nothing
        Return first.Equals(second)
    End Operator

    Public Shared Operator <>(ByVal first As DnsName, ByVal second As DnsName) As Boolean
        Return Not (first = second)
    End Operator
End Class
