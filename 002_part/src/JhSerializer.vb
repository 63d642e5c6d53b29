Imports System.Globalization
Imports System.Text

Namespace JhSerializer

    Public MustInherit Class JhsValue

        Public Shared Function TryParse(text As String, ByRef value As JhsValue) As Boolean
            Try
                value = Parse(text)
                Return True
            Catch ex As FormatException
                Return False
            End Try
        End Function

        Public Shared Function Parse(text As String) As JhsValue
            If text Is Nothing Then Throw New FormatException("JSON text is empty")
            Dim pos As Integer = 0
            Dim v As JhsValue = ParseValue(text, pos)
            SkipSpace(text, pos)
            If pos < text.Length Then Throw ParseError(text, pos)
            Return v
        End Function

        Public Function Serialize(indent As Boolean, level As Integer) As String
            Dim sb As New StringBuilder
            Write(sb, Me, indent, level)
            Return sb.ToString
        End Function

        Private Shared Sub Write(sb As StringBuilder, v As JhsValue, indent As Boolean, level As Integer)
            Dim nl As String = If(indent, vbCrLf & New String(" "c, 2 * (level + 1)), "")
            Dim nlEnd As String = If(indent, vbCrLf & New String(" "c, 2 * level), "")
            If TypeOf v Is JhsObject Then
                Dim o As JhsObject = DirectCast(v, JhsObject)
                If o.Members.Count = 0 Then sb.Append("{}") : Return
                sb.Append("{")
                Dim first As Boolean = True
                For Each kv As KeyValuePair(Of String, JhsValue) In o.Members
                    If Not first Then sb.Append(",")
                    first = False
                    sb.Append(nl)
                    WriteString(sb, kv.Key)
                    sb.Append(If(indent, ": ", ":"))
                    Write(sb, kv.Value, indent, level + 1)
                Next
                sb.Append(nlEnd).Append("}")
            ElseIf TypeOf v Is JhsArray Then
                Dim a As JhsArray = DirectCast(v, JhsArray)
                If a.Elements.Count = 0 Then sb.Append("[]") : Return
                sb.Append("[")
                For i As Integer = 0 To a.Elements.Count - 1
                    If i > 0 Then sb.Append(",")
                    sb.Append(nl)
                    Write(sb, a.Elements(i), indent, level + 1)
                Next
                sb.Append(nlEnd).Append("]")
            ElseIf TypeOf v Is JhsString Then
                WriteString(sb, DirectCast(v, JhsString).Value)
            ElseIf TypeOf v Is JhsNumber Then
                Dim d As Double = DirectCast(v, JhsNumber).Value
                If d = Math.Floor(d) AndAlso Math.Abs(d) < 1.0E+15 Then
                    sb.Append(CLng(d).ToString(CultureInfo.InvariantCulture))
                Else
                    sb.Append(d.ToString("R", CultureInfo.InvariantCulture))
                End If
            ElseIf TypeOf v Is JhsBool Then
                sb.Append(If(DirectCast(v, JhsBool).Value, "true", "false"))
            Else
                sb.Append("null")
            End If
        End Sub

        Private Shared Sub WriteString(sb As StringBuilder, s As String)
            sb.Append(""""c)
            For Each c As Char In s
                Select Case c
                    Case """"c : sb.Append("\""")
                    Case "\"c : sb.Append("\\")
                    Case ControlChars.Lf : sb.Append("\n")
                    Case ControlChars.Cr : sb.Append("\r")
                    Case ControlChars.Tab : sb.Append("\t")
                    Case Else
                        If AscW(c) < 32 Then sb.Append("\u").Append(AscW(c).ToString("x4")) Else sb.Append(c)
                End Select
            Next
            sb.Append(""""c)
        End Sub

        Private Shared Function ParseError(text As String, pos As Integer) As FormatException
            Return New FormatException("Invalid JSON at position " & pos)
        End Function

        Private Shared Sub SkipSpace(text As String, ByRef pos As Integer)
            While pos < text.Length AndAlso Char.IsWhiteSpace(text(pos))
                pos += 1
            End While
        End Sub

        Private Shared Function ParseValue(text As String, ByRef pos As Integer) As JhsValue
            SkipSpace(text, pos)
            If pos >= text.Length Then Throw ParseError(text, pos)
            Select Case text(pos)
                Case "{"c
                    Dim o As New JhsObject
                    pos += 1
                    SkipSpace(text, pos)
                    If pos < text.Length AndAlso text(pos) = "}"c Then pos += 1 : Return o
                    Do
                        SkipSpace(text, pos)
                        If pos >= text.Length OrElse text(pos) <> """"c Then Throw ParseError(text, pos)
                        Dim key As String = ParseString(text, pos)
                        SkipSpace(text, pos)
                        If pos >= text.Length OrElse text(pos) <> ":"c Then Throw ParseError(text, pos)
                        pos += 1
                        o.Add(key, ParseValue(text, pos))
                        SkipSpace(text, pos)
                        If pos >= text.Length Then Throw ParseError(text, pos)
                        If text(pos) = "}"c Then pos += 1 : Return o
                        If text(pos) <> ","c Then Throw ParseError(text, pos)
                        pos += 1
                    Loop
                Case "["c
                    Dim a As New JhsArray
                    pos += 1
                    SkipSpace(text, pos)
                    If pos < text.Length AndAlso text(pos) = "]"c Then pos += 1 : Return a
                    Do
                        a.Elements.Add(ParseValue(text, pos))
                        SkipSpace(text, pos)
                        If pos >= text.Length Then Throw ParseError(text, pos)
                        If text(pos) = "]"c Then pos += 1 : Return a
                        If text(pos) <> ","c Then Throw ParseError(text, pos)
                        pos += 1
                    Loop
                Case """"c
                    Return New JhsString(ParseString(text, pos))
                Case Else
                    For Each w As String In {"true", "false", "null"}
                        If String.CompareOrdinal(text, pos, w, 0, w.Length) = 0 Then
                            pos += w.Length
                            If w = "null" Then Return New JhsNull
                            Return New JhsBool(w = "true")
                        End If
                    Next
                    Dim start As Integer = pos
                    While pos < text.Length AndAlso "+-0123456789.eE".IndexOf(text(pos)) >= 0
                        pos += 1
                    End While
                    Dim d As Double
                    If pos = start OrElse Not Double.TryParse(text.Substring(start, pos - start), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Throw ParseError(text, start)
                    Return New JhsNumber(d)
            End Select
        End Function

        Private Shared Function ParseString(text As String, ByRef pos As Integer) As String
            Dim sb As New StringBuilder
            pos += 1
            While pos < text.Length
                Dim c As Char = text(pos)
                pos += 1
                If c = """"c Then Return sb.ToString
                If c <> "\"c Then sb.Append(c) : Continue While
                If pos >= text.Length Then Exit While
                c = text(pos)
                pos += 1
                Select Case c
                    Case "n"c : sb.Append(ControlChars.Lf)
                    Case "r"c : sb.Append(ControlChars.Cr)
                    Case "t"c : sb.Append(ControlChars.Tab)
                    Case "b"c : sb.Append(ControlChars.Back)
                    Case "f"c : sb.Append(ControlChars.FormFeed)
                    Case "u"c
                        Dim code As Integer
                        If pos + 4 > text.Length OrElse Not Integer.TryParse(text.Substring(pos, 4), NumberStyles.HexNumber, CultureInfo.InvariantCulture, code) Then Throw ParseError(text, pos)
                        sb.Append(ChrW(code))
                        pos += 4
                    Case """"c, "\"c, "/"c : sb.Append(c)
                    Case Else : Throw ParseError(text, pos - 1)
                End Select
            End While
            Throw ParseError(text, pos)
        End Function

    End Class

    Public Class JhsObject
        Inherits JhsValue

        Public Members As New Dictionary(Of String, JhsValue)

        Public Sub Add(key As String, value As JhsValue)
            Members(key) = If(value, New JhsNull)
        End Sub
        Public Sub Add(key As String, value As String)
            Add(key, If(value Is Nothing, CType(New JhsNull, JhsValue), New JhsString(value)))
        End Sub
        Public Sub Add(key As String, value As Boolean)
            Add(key, New JhsBool(value))
        End Sub
        Public Sub Add(key As String, value As Integer)
            Add(key, New JhsNumber(value))
        End Sub
        Public Sub Add(key As String, value As Long)
            Add(key, New JhsNumber(value))
        End Sub
        Public Sub Add(key As String, value As Double)
            Add(key, New JhsNumber(value))
        End Sub
        Public Sub Add(key As String, value As Date)
            Add(key, New JhsString(value.ToString("o", CultureInfo.InvariantCulture)))
        End Sub

        Private Function GetValue(key As String) As JhsValue
            Dim v As JhsValue = Nothing
            If Not Members.TryGetValue(key, v) Then Throw New KeyNotFoundException("Missing JSON member '" & key & "'")
            Return v
        End Function

        Public Function GetString(key As String) As String
            Dim v As JhsValue = GetValue(key)
            If TypeOf v Is JhsNull Then Return Nothing
            Return DirectCast(v, JhsString).Value
        End Function
        Public Function GetString(key As String, defaultValue As String) As String
            Return If(Members.ContainsKey(key), GetString(key), defaultValue)
        End Function
        Public Function GetLong(key As String) As Long
            Return CLng(DirectCast(GetValue(key), JhsNumber).Value)
        End Function
        Public Function GetLong(key As String, defaultValue As Long) As Long
            Return If(Members.ContainsKey(key), GetLong(key), defaultValue)
        End Function
        Public Function GetInt(key As String) As Integer
            Return CInt(GetLong(key))
        End Function
        Public Function GetInt(key As String, defaultValue As Integer) As Integer
            Return If(Members.ContainsKey(key), GetInt(key), defaultValue)
        End Function
        Public Function GetBool(key As String) As Boolean
            Return DirectCast(GetValue(key), JhsBool).Value
        End Function
        Public Function GetBool(key As String, defaultValue As Boolean) As Boolean
            Return If(Members.ContainsKey(key), GetBool(key), defaultValue)
        End Function
        Public Function GetDate(key As String) As Date
            Return Date.Parse(GetString(key), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
        End Function
        Public Function GetObject(key As String) As JhsObject
            Return DirectCast(GetValue(key), JhsObject)
        End Function
        Public Function GetArray(key As String) As JhsArray
            Return DirectCast(GetValue(key), JhsArray)
        End Function
    End Class

    Public Class JhsArray
        Inherits JhsValue
        Public Elements As New List(Of JhsValue)
    End Class

    Public Class JhsString
        Inherits JhsValue
        Public Value As String
        Public Sub New(value As String)
            Me.Value = value
        End Sub
    End Class

    Public Class JhsNumber
        Inherits JhsValue
        Public Value As Double
        Public Sub New(value As Double)
            Me.Value = value
        End Sub
    End Class

    Public Class JhsBool
        Inherits JhsValue
        Public Value As Boolean
        Public Sub New(value As Boolean)
            Me.Value = value
        End Sub
    End Class

    Public Class JhsNull
        Inherits JhsValue
    End Class

End Namespace
