Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Partial Module VarIntReader

	Friend Structure ReceiveResult
		Friend ReceivedBytes As Integer
		Friend RemoteEndPoint As EndPoint
	End Structure

	Friend Async Function ConnectAsync(socket As Socket, endPoint As EndPoint) As Task
		Await Task.Factory.FromAsync(socket.BeginConnect(endPoint, Nothing, Nothing), AddressOf socket.EndConnect)
	End Function

	' a stream closed by the other end throws, as a failed receive does
	Friend Async Function ReceiveAsync(socket As Socket, buffer As Byte()) As Task(Of Integer)
		Dim count As Integer = Await ReceiveAtAsync(socket, buffer, 0, buffer.Length)
		If count = 0 AndAlso socket.SocketType = SocketType.Stream Then
			Throw New EndOfStreamException()
		End If
		Return count
	End Function

	Private Function ReceiveAtAsync(socket As Socket, buffer As Byte(), offset As Integer, count As Integer) As Task(Of Integer)
		Return Task.Factory.FromAsync(Of Integer)(socket.BeginReceive(buffer, offset, count, SocketFlags.None, Nothing, Nothing), Function(r) socket.EndReceive(r))
	End Function

	' sends all count bytes
	Friend Async Function SendAsync(socket As Socket, buffer As Byte(), offset As Integer, count As Integer) As Task
		Do While count > 0
			Dim sent As Integer = Await Task.Factory.FromAsync(Of Integer)(socket.BeginSend(buffer, offset, count, SocketFlags.None, Nothing, Nothing), Function(r) socket.EndSend(r))
			offset += sent
			count -= sent
		Loop
	End Function

	Friend Async Function ReceiveFromAsync(socket As Socket, buffer As Byte()) As Task(Of ReceiveResult)
		Dim anyEndPoint As EndPoint = New IPEndPoint(If(socket.AddressFamily = AddressFamily.InterNetworkV6, System.Net.IPAddress.IPv6Any, System.Net.IPAddress.Any), 0)
		Return Await Task.Factory.FromAsync(Of ReceiveResult)(socket.BeginReceiveFrom(buffer, 0, buffer.Length, SocketFlags.None, anyEndPoint, Nothing, Nothing),
			Function(r)
				Dim remote As EndPoint = New IPEndPoint(If(socket.AddressFamily = AddressFamily.InterNetworkV6, System.Net.IPAddress.IPv6Any, System.Net.IPAddress.Any), 0)
				Dim count As Integer = socket.EndReceiveFrom(r, remote)
				Return New ReceiveResult With {.ReceivedBytes = count, .RemoteEndPoint = remote}
			End Function)
	End Function

	Friend Async Function AcceptAsync(socket As Socket) As Task(Of Socket)
		Return Await Task.Factory.FromAsync(Of Socket)(socket.BeginAccept(Nothing, Nothing), Function(r) socket.EndAccept(r))
	End Function

	' receives exactly count bytes
	Friend Async Function ReceiveExactAsync(socket As Socket, count As Integer) As Task(Of Byte())
		Dim b As Byte() = New Byte(count - 1) {}
		Dim d As Integer = 0
		Do While d < count
			Dim e As Integer = Await ReceiveAtAsync(socket, b, d, count - d)
			If e = 0 Then
				Throw New EndOfStreamException()
			End If
			d += e
		Loop
		Return b
	End Function

	Friend Function ReadChunkAsync(input As Stream, buffer As Byte(), offset As Integer, count As Integer) As Task(Of Integer)
		Return input.ReadAsync(buffer, offset, count)
	End Function

End Module
