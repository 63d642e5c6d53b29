Imports System.Net.Sockets

''' <summary>
''' An IPv4 (4 bytes) or IPv6 (16 bytes) address. All IPv4 addresses sort before all IPv6
''' addresses; within one version the bytes are compared in order.
''' </summary>
Friend NotInheritable Class IpAddress
    Implements IComparable(Of IpAddress)
    Implements IEquatable(Of IpAddress)

    Private ReadOnly _bytes As Byte()

    Private Sub New(ByVal bytes As Byte())
        _bytes = bytes
    End Sub

    Public Shared Function Parse(ByVal text As String) As IpAddress
        Dim result As IpAddress = Nothing
        If Not TryParse(text, result) Then
            Throw New FormatException("Not a valid IP address: " & text)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Accepts a dotted quad, or IPv6 text with at most one "::" and an optional dotted quad as the
    ''' last 32 bits. On False, result is left unchanged.
    ''' </summary>
    Public Shared Function TryParse(ByVal text As String, ByRef result As IpAddress) As Boolean
        If String.IsNullOrEmpty(text) Then Return False
        Dim bytes As Byte()
        If text.IndexOf(":"c) < 0 Then
            bytes = ParseV4(text)
        Else
            bytes = ParseV6(text)
        End If
        If bytes Is Nothing Then Return False
        result = New IpAddress(bytes)
        Return True
    End Function

    Private Shared Function ParseV4(ByVal text As String) As Byte()
        Dim parts As String() = text.Split("."c)
        If parts.Length <> 4 Then Return Nothing
        Dim bytes(3) As Byte
        For i As Integer = 0 To 3
            Dim part As String = parts(i)
            If part.Length = 0 OrElse part.Length > 3 Then Return Nothing
            Dim value As Integer = 0
            For Each c As Char In part
                If c < "0"c OrElse c > "9"c Then Return Nothing
                value = value * 10 + (AscW(c) - 48)
            Next
            If value > 255 Then Return Nothing
            bytes(i) = CByte(value)
        Next
        Return bytes
    End Function

    Private Shared Function ParseV6(ByVal text As String) As Byte()
        Dim head As String = text
        Dim tail As String = Nothing
        Dim gap As Integer = text.IndexOf("::", StringComparison.Ordinal)
        If gap >= 0 Then
            If text.IndexOf("::", gap + 1, StringComparison.Ordinal) >= 0 Then Return Nothing
            head = text.Substring(0, gap)
            tail = text.Substring(gap + 2)
        End If

        Dim first As List(Of Integer) = ParseGroups(head, tail Is Nothing)
        If first Is Nothing Then Return Nothing
        Dim last As New List(Of Integer)
        If tail IsNot Nothing Then
            last = ParseGroups(tail, True)
            If last Is Nothing Then Return Nothing
            If first.Count + last.Count > 7 Then Return Nothing
        ElseIf first.Count <> 8 Then
            Return Nothing
        End If

        Dim bytes(15) As Byte
        For i As Integer = 0 To first.Count - 1
            bytes(i * 2) = CByte(first(i) >> 8)
            bytes(i * 2 + 1) = CByte(first(i) And 255)
        Next
        Dim start As Integer = 8 - last.Count
        For i As Integer = 0 To last.Count - 1
            bytes((start + i) * 2) = CByte(last(i) >> 8)
            bytes((start + i) * 2 + 1) = CByte(last(i) And 255)
        Next
        Return bytes
    End Function

    ' Groups of 1 to 4 hex digits split by ":"; the last group may be a dotted quad (two groups).
    Private Shared Function ParseGroups(ByVal text As String, ByVal mayEndWithV4 As Boolean) As List(Of Integer)
        Dim groups As New List(Of Integer)
        If text.Length = 0 Then Return groups
        Dim parts As String() = text.Split(":"c)
        For i As Integer = 0 To parts.Length - 1
            Dim part As String = parts(i)
            If i = parts.Length - 1 AndAlso mayEndWithV4 AndAlso part.IndexOf("."c) >= 0 Then
                Dim v4 As Byte() = ParseV4(part)
                If v4 Is Nothing Then Return Nothing
                groups.Add((CInt(v4(0)) << 8) + v4(1))
                groups.Add((CInt(v4(2)) << 8) + v4(3))
                Exit For
            End If
            If part.Length = 0 OrElse part.Length > 4 Then Return Nothing
            Dim value As Integer = 0
            For Each c As Char In part
                Dim digit As Integer
                If Not ByteUtils.TryParseHexDigit(c, digit) Then Return Nothing
                value = value * 16 + digit
            Next
            groups.Add(value)
        Next
        If groups.Count > 8 Then Return Nothing
        Return groups
    End Function

    Public Shared Function FromBytes(ByVal bytes As Byte()) As IpAddress
        If bytes Is Nothing OrElse (bytes.Length <> 4 AndAlso bytes.Length <> 16) Then
            Throw New ArgumentException("An IP address has 4 or 16 bytes.")
        End If
        Return New IpAddress(CType(bytes.Clone(), Byte()))
    End Function

    Public Shared Function FromIPAddress(ByVal ip As System.Net.IPAddress) As IpAddress
        Return FromBytes(ip.GetAddressBytes())
    End Function

    Public Function GetIpVersion() As Integer
        Return If(_bytes.Length = 4, 4, 6)
    End Function

    Public ReadOnly Property IpVersion As Integer
        Get
            Return GetIpVersion()
        End Get
    End Property

    Public Function GetBytes() As Byte()
        Return CType(_bytes.Clone(), Byte())
    End Function

    Public Function GetAddressFamily() As AddressFamily
        Return If(_bytes.Length = 4, AddressFamily.InterNetwork, AddressFamily.InterNetworkV6)
    End Function

    Public Function ToIPAddress() As System.Net.IPAddress
        Return New System.Net.IPAddress(_bytes)
    End Function

    ''' <summary>
    ''' IPv6 is written in lower case with the longest run of two or more zero groups (the first
    ''' one on a tie) replaced by "::".
    ''' </summary>
    Public Overrides Function ToString() As String
        If _bytes.Length = 4 Then
            Return String.Join(".", _bytes.Select(Function(b) CStr(b)))
        End If

        Dim groups(7) As Integer
        For i As Integer = 0 To 7
            groups(i) = (CInt(_bytes(i * 2)) << 8) + _bytes(i * 2 + 1)
        Next
        Dim bestStart As Integer = -1, bestLength As Integer = 1
        Dim i2 As Integer = 0
        While i2 < 8
            If groups(i2) = 0 Then
                Dim j As Integer = i2
                While j < 8 AndAlso groups(j) = 0
                    j += 1
                End While
                If j - i2 > bestLength Then
                    bestStart = i2
                    bestLength = j - i2
                End If
                i2 = j
            Else
                i2 += 1
            End If
        End While

        If bestStart < 0 Then
            Return String.Join(":", groups.Select(Function(g) g.ToString("x")))
        End If
        Dim left As String = String.Join(":", groups.Take(bestStart).Select(Function(g) g.ToString("x")))
        Dim right As String = String.Join(":", groups.Skip(bestStart + bestLength).Select(Function(g) g.ToString("x")))
        Return left & "::" & right
    End Function

    Public Function CompareTo(ByVal other As IpAddress) As Integer Implements IComparable(Of IpAddress).CompareTo
        If other Is Nothing Then Return 1
        If _bytes.Length <> other._bytes.Length Then
            Return If(_bytes.Length < other._bytes.Length, -1, 1)
        End If
        For i As Integer = 0 To _bytes.Length - 1
            If _bytes(i) <> other._bytes(i) Then
                Return If(_bytes(i) < other._bytes(i), -1, 1)
            End If
        Next
        Return 0
    End Function

    Public Overloads Function Equals(ByVal other As IpAddress) As Boolean Implements IEquatable(Of IpAddress).Equals
        Return other IsNot Nothing AndAlso CompareTo(other) = 0
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return Equals(TryCast(obj, IpAddress))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Dim hash As Integer = _bytes.Length
        For Each b As Byte In _bytes
            hash = (hash * 31 + b) And &HFFFFFF
        Next
        Return hash
    End Function

    Public Shared Operator =(ByVal first As IpAddress, ByVal second As IpAddress) As Boolean
        If first Is Nothing Then Return second Is Nothing
        Return first.Equals(second)
    End Operator

    Public Shared Operator <>(ByVal first As IpAddress, ByVal second As IpAddress) As Boolean
        Return Not (first = second)
    End Operator
End Class
