''' <summary>
''' Refers to a server either by IP address or by DNS name, and each constructor sets one of the two
''' fields. TryParse prefers the address form, and comparison orders address references before name
''' references. WriteTo and Read carry a one-byte tag that selects the form.
''' </summary>
Friend NotInheritable Class ObjectReference
    Implements IEquatable(Of ObjectReference)
    Implements IComparable(Of ObjectReference)

    Private _location As DnsName
    Private _handle As IpAddress
    Public Sub New(ByVal address As IpAddress)
        _handle = address
    End Sub
    Public Sub New(ByVal location As DnsName)
        _location = location
    End Sub

    Public Function GetLocation() As DnsName
        Return _location
    End Function
    Public Function GetHandle() As IpAddress
        Return _handle
    End Function

    ''' <summary>
    ''' The handle field decides the form throughout: when it is Nothing, display, comparison and
    ''' serialization use the name.
    ''' </summary>
    Public Function HasHandle() As Boolean
        Return _handle IsNot Nothing
    End Function

    Public Shared Function Parse(ByVal text As String) As ObjectReference
        Dim result As ObjectReference = Nothing
        If TryParse(text, result) Then
        Else
            Throw New System.Exception(StringResolver.ResolveString(1776940205))
        End If

        Return result
    End Function
    ''' <summary>
    ''' Text that parses as an IP address is always taken as one, so the DNS name parse is tried
    ''' only afterwards. On failure, result is left unchanged and False is returned.
    ''' </summary>
    Public Shared Function TryParse(ByVal text As String, ByRef result As ObjectReference) As Boolean
        Dim address As IpAddress = Nothing
        If IpAddress.TryParse(text, address) Then
            result = New ObjectReference(address)
            Return True
        End If

        Dim location As DnsName = Nothing
        If DnsName.TryParse(text, location, True) Then
            result = New ObjectReference(location)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' ToString always throws; use ToDisplayName or ToFullName for text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Throw New System.Exception(StringResolver.ResolveString(1776940279))
    End Function

    Public Function ToDisplayName(ByVal full As Boolean) As String
        If _handle IsNot Nothing Then
            Return _handle.ToString
        Else
            Return _location.ToString(full)
        End If
    End Function
    Public Function ToFullName() As String
        If _handle IsNot Nothing Then
            Return _handle.ToString
        Else
            Return _location.ToFullName()
        End If
    End Function

    Public Shared Function Compare(ByVal first As ObjectReference, ByVal second As ObjectReference) As Integer
        Return first.CompareTo(second)
    End Function
    ''' <summary>
    ''' Equality means CompareTo returns 0, so both operands must be non-Nothing; two name
    ''' references are equal when DnsName.CompareTo gives 0.
    ''' </summary>
    Public Shared Operator =(ByVal first As ObjectReference, ByVal second As ObjectReference) As Boolean
        Return first.CompareTo(second) = 0
    End Operator
    Public Shared Operator <>(
                              ByVal first As ObjectReference, ByVal second As ObjectReference) As Boolean
        Return first.CompareTo(second) <> 0
    End Operator
    Private Function EqualsReference(ByVal other As ObjectReference) As Boolean Implements IEquatable(Of ObjectReference).Equals
        Return (Me = other)
    End Function
    ''' <summary>
    ''' Addresses sort before names: an address against a name gives -1 and a name against an
    ''' address gives 1, while like forms defer to their own CompareTo.
    ''' </summary>
    Public Function CompareTo(ByVal other As ObjectReference) As Integer Implements IComparable(Of ObjectReference).CompareTo
        ' Are we an Internet address?
        If HasHandle() Then
            ' Is the other an Internet address?
            If other.HasHandle() Then
                Return _handle.CompareTo(other._handle)
            End If

            Return -1
        Else
            ' Is the other an Internet address?
            If other.HasHandle Then
                Return 1
            End If

            Return _location.CompareTo(other._location)
        End If
    End Function

    Public Sub WriteTo(ByVal writer As PacketWriter)
        ' Is this an Internet address?
        If _handle IsNot Nothing Then
            writer.WriteByte(1)
            writer.WriteAddress(_handle)
        Else
            writer.WriteByte(2)
            GetLocation.WriteTo(writer)
        End If
    End Sub
    Public Shared Function Read(ByVal reader As PacketReader) As ObjectReference
        Dim kind As Byte = reader.ReadByte
        ' Tag 1 reads an address; any other tag byte, not only 2, is read as a DNS name.
        If kind = 1 Then
            Return New ObjectReference(reader.ReadAddress)
        Else
            Return New ObjectReference(reader.ReadDnsName)
        End If
    End Function
End Class
