Imports System.IO

Partial Module VarIntReader

	' decodes and returns an integer using variable-length encoding
	Friend Async Function ReadVarIntAsync(input As Stream) As Task(Of Integer)

		Dim val As Integer = 0
		Dim oct As Byte() = New Byte(0) {}
		Dim shift As Integer = 0

		Do
			Dim read As Integer = Await ReadChunkAsync(input, oct, 0, 1)
			If read = 0 Then
				Throw New EndOfStreamException()
			End If

			val += (oct(0) And 127) << shift
			shift += 7

			If (oct(0) And 128) = 0 Then
				Return val
			End If
		Loop

	End Function

	Friend Async Function ReadBytesAsync(input As Stream, count As Integer) As Task(Of Byte())

		Dim b As Byte() = New Byte(count - 1) {}
		Dim d As Integer = 0

		Do
			Dim e As Integer = Await ReadChunkAsync(input, b, d, count)
			If e = 0 Then
				Throw New EndOfStreamException()
			End If

			If e = count Then
				Return b
			End If

			d += e
			count -= e
		Loop

	End Function

	Friend Async Function ReadByteAsync(input As Stream) As Task(Of Byte)

		Dim b As Byte() = New Byte(0) {}

		Dim e As Integer = Await ReadChunkAsync(input, b, 0, 1)
		If e = 0 Then
			Throw New EndOfStreamException()
		End If

		Return b(0)

	End Function

End Module
