''' <summary>
''' Walks the direct child elements of the element the reader is on when the marker is made.
''' Whatever the caller reads of a child in between, the next call goes on to the next child.
''' </summary>
Friend Class XmlReaderMarker
    Private _rdr As Xml.XmlReader
    Private _depth As Integer
    Private _done As Boolean

    Friend Sub New(rdr As Xml.XmlReader)
        _rdr = rdr
        _rdr.MoveToElement()
        _depth = rdr.Depth
        _done = rdr.IsEmptyElement
    End Sub

    Friend Function MoveToNextChildElement() As Boolean
        Return MoveToNextChildElement(Nothing)
    End Function

    Friend Function MoveToNextChildElement(name As String) As Boolean
        _rdr.MoveToElement()
        Do Until _done
            If Not _rdr.Read() OrElse _rdr.Depth <= _depth Then
                _done = True
            ElseIf _rdr.NodeType = Xml.XmlNodeType.Element AndAlso _rdr.Depth = _depth + 1 AndAlso (name Is Nothing OrElse _rdr.Name = name) Then
                Return True
            End If
        Loop
        Return False
    End Function
End Class

Friend Module JhXmlRdrWtr

    Friend Function ReadAttrStr(rdr As Xml.XmlReader, name As String, defaultValue As String) As String
        Dim s As String = rdr.GetAttribute(name)
        Return If(s Is Nothing, defaultValue, s)
    End Function

    Friend Function ReadAttrInt(rdr As Xml.XmlReader, name As String, defaultValue As Integer) As Integer
        Dim i As Integer
        If Integer.TryParse(rdr.GetAttribute(name), i) Then Return i
        Return defaultValue
    End Function

    Friend Function ReadAttrBool(rdr As Xml.XmlReader, name As String, defaultValue As Boolean) As Boolean
        Select Case If(rdr.GetAttribute(name), "").Trim.ToLowerInvariant
            Case "true", "1" : Return True
            Case "false", "0" : Return False
            Case Else : Return defaultValue
        End Select
    End Function

    ''' <summary>
    ''' The element's text; the reader stays on the element's end tag (or on an empty element).
    ''' </summary>
    Friend Function ReadInnerString(rdr As Xml.XmlReader) As String
        rdr.MoveToElement()
        Return rdr.ReadString
    End Function

End Module
