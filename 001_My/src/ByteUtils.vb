Friend Module ByteUtils
    ''' <summary> Converts an array of bytes to a string, where each character pair represents one byte. </summary>
    ''' <param name="bytes"> Bytes to convert. </param>
    Public Function BytesToHex(ByVal bytes() As Byte) As String
        ' Create a StringBuilder to hold the result.
        Dim result As New System.Text.StringBuilder(bytes.Length * 2)

        ' Add each byte to the StringBuilder.
        For X As Integer = 0 To bytes.Length - 1
            ' Shifting right by 4 keeps the high nibble, 0 to 15, which indexes the resolved
            ' lookup string. For byte 171 this picks index 10 here and index 11 on the next line.
            result.Append(StringResolver.ResolveString(1776934476)(bytes(X) >> 4))
            ' And 15 keeps the low nibble, so every byte adds exactly two characters, high nibble
            ' first.
            result.Append(StringResolver.ResolveString(1776934476)(bytes(X) And 15))
        Next X

        ' Return the result as a string.
        Return result.ToString
    End Function
    ''' <summary> Converts an array of bytes to a string, where each character pair represents one byte. </summary>
    ''' <param name="bytes"> Bytes to convert. </param>
    Public Function BytesToHexRepeat(ByVal bytes() As Byte) As String
        ' Create a StringBuilder to hold the result.
        Dim result As New System.Text.StringBuilder(bytes.Length * 2)

        ' Add each byte to the StringBuilder.
        For X As Integer = 0 To bytes.Length - 1
            ' This produces the same text as BytesToHex for the same input.
            result.Append(StringResolver.ResolveString(1776934476)(bytes(X) >> 4))
            result.Append(StringResolver.ResolveString(1776934476)(bytes(X) And 15))
        Next X

        ' Return the result as a string.
        Return result.ToString
    End Function
    ''' <summary>
    ''' The result length is the sum of both lengths. Two empty arrays give an empty result, and a
    ''' Nothing argument fails on its Length.
    ''' </summary>
    Public Function ConcatArrays(Of T)(ByVal first() As T, ByVal second() As T) As T()
        ' Prepare the result array.
        Dim result(0 To first.Length + second.Length - 1) As T

        ' Fill with the first array's items.
        first.CopyTo(result, 0)

        ' Copy the second array to the end of the result.
        second.CopyTo(result, first.Length)

        ' Return the result.
        Return result
    End Function
    ''' <summary>
    ''' Items keep their order: the second starts at first.Length and the third at first.Length +
    ''' second.Length.
    ''' </summary>
    Public Function ConcatThreeArrays(Of T)(ByVal first() As T, ByVal second() As T, ByVal third() As T) As T()
        ' Prepare the result array.
        Dim result(0 To first.Length + second.Length + third.Length - 1) As T

        ' Fill with the first array's items.
        first.CopyTo(result, 0)

        ' Copy the second array to the end of the result.
        second.CopyTo(result, first.Length)

        ' Copy the third array to the end of the result.
        third.CopyTo(result, first.Length + second.Length)

        ' Return the result.
        Return result
    End Function
    ''' <summary>
    ''' A length of 0 returns an empty array. Array.Copy throws when firstIndex + length runs past
    ''' the end of input.
    ''' </summary>
    Public Function Slice(Of T)(ByVal input() As T, ByVal firstIndex As Integer, ByVal length As Integer) As T()
        ' Prepare the result array.
        Dim result(0 To length - 1) As T

        ' Copy the items from the existing array.
        Array.Copy(input, firstIndex, result, 0, length)

        ' Return the result.
        Return result
    End Function
    ''' <summary>
    ''' Reads a base-128 number with the low 7 bits first, where a set high bit means another byte
    ''' follows. For bytes 172, 2 the result is 44 + (2 &lt;&lt; 7) = 300 and index advances by 2.
    ''' Reading past the end of input throws.
    ''' </summary>
    Public Function ReadVarInt(ByVal input() As Byte, ByRef index As Integer) As Integer
        ' Read the next byte from the input.
        Dim value As Integer = input(index)

        ' Increase the index.
        index += 1

        ' Is the value finished?
        If (value And 128) = 0 Then
            Return value
        End If

        ' The recursive call reads the later byte, so its value lands in the higher bits.
        Return (value And 127) + (ReadVarInt(input, index) << 7)
    End Function
    ''' <summary>
    ''' Returns True only when both arrays have the same length and equal bytes. Two empty arrays
    ''' are equal, and the loop stops at the first difference.
    ''' </summary>
    Public Function BytesEqual(ByVal bytes1() As Byte, ByVal bytes2() As Byte) As Boolean
        ' Compare the bytes.
        For X As Integer = 0 To Math.Min(bytes1.Length, bytes2.Length) - 1
            ' Is the current byte not the same?
            If bytes1(X) <> bytes2(X) Then
                Return False
            End If
        Next X

        ' Are the arrays not the same size?
        If bytes1.Length <> bytes2.Length Then
            ' This is reached only when the shorter array is a prefix of the longer one.
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Both letter cases are accepted, so "0aFF" gives bytes 10, 255. On any False result, bytes is
    ''' left unchanged. Pairs combine as high * 16 + low, so "7f" is 7 * 16 + 15 = 127.
    ''' </summary>
    Public Function TryHexToBytes(ByVal input As String, ByRef bytes() As Byte) As Boolean
        ' Ensure that the string is not empty.
        If input.Length = 0 Then
            Return False
        End If

        ' Ensure that the string length is a multiple of 2.
        If input.Length Mod 2 = 1 Then
            Return False
        End If

        ' Prepare the result array.
        Dim result(0 To input.Length \ 2 - 1) As Byte

        ' Convert all of the characters to bytes.
        For X As Integer = 0 To result.Length - 1
            ' Convert both the upper and lower nibbles.
            Dim upperValue, lowerValue As Integer

            ' Convert the upper character to hex.
            If Not TryParseHexDigit(input(X * 2), upperValue) Then
                Return False
            End If

            ' Convert the lower character to hex.
            If Not TryParseHexDigit(input(X * 2 + 1), lowerValue) Then
                Return False
            End If

            ' Store the byte.
            result(X) = (upperValue << 4) + lowerValue
        Next X

        ' Store the output.
        bytes = result

        ' Return a success result.
        Return True
    End Function
    ''' <summary>
    ''' Only ASCII hex digits are accepted. On False, value is left unchanged.
    ''' </summary>
    Public Function TryParseHexDigit(ByVal character As Char, ByRef value As Integer) As Boolean
        ' Convert the character to numeric. 
        Dim asInt As Integer = AscW(character)

        Dim asUInt As Integer = asInt

        ' Detect the value of the character. 
        Select Case asUInt
            Case Asc("0"c) To Asc("9"c)
                ' These characters convert from 48 to 57, so subtract 48 to get the actual number. 
                value = CByte(asInt - 48)
                Return True
            Case Asc("a"c) To Asc("f"c)
                ' These characters convert from 97 to 102, so subtract 87 to get the actual number. 
                value = (asInt - 87)
                Return True
            Case Asc("A"c) To Asc("F"c)
                ' These characters convert from 65 to 70, so subtract 55 to get the actual number. 
                value = (asInt - 55)
                Return True
            Case Else
                ' Any other character returns False, including non-ASCII digits.
                Return False
        End Select
    End Function
End Module
