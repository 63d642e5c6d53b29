Imports System.Net

Partial Public NotInheritable Class HttpApiServer

	Private Async Sub HandleRequestAsync(context As HttpListenerContext)

		Dim basePath As String = GetBasePath(context)

		Dim path As String = context.Request.RawUrl
		path = path.Substring(basePath.Length).ToLowerInvariant()
		path = path.Substring(1)

		If path.EndsWith(StringResolver.ResolveString(1776940069)) Then
			path = path.Substring(0, path.Length - 1)
		End If

		Dim body As String = Nothing

		If AppConfig.AppConfig.HttpLog Then
			TraceLog.Write(TraceLog.LogLevel.Information, context.Request.HttpMethod & StringResolver.ResolveString(1776940531) & context.Request.RemoteEndPoint.Address.ToString() & StringResolver.ResolveString(1776940526) & path & StringResolver.ResolveString(1776933543) & context.Request.ContentLength64 & StringResolver.ResolveString(1776940497), Nothing)
		End If

		If Not Authenticate(context) Then
			Exit Sub
		End If

		If (context.Request.HttpMethod = StringResolver.ResolveString(1776934239) OrElse context.Request.HttpMethod = StringResolver.ResolveString(1776934212)) AndAlso context.Request.ContentLength64 > 0 Then

			Dim buffer As Byte() = New Byte(CInt(context.Request.ContentLength64) - 1) {}
			Dim offset As Integer = 0

			While offset < context.Request.ContentLength64
				Try
					offset += Await context.Request.InputStream.ReadAsync(buffer, offset, CInt(context.Request.ContentLength64) - offset)
				Catch
					If _stopped Then
						Exit Sub
					End If
					Exit Sub
				End Try

				If _stopped Then
					Exit Sub
				End If
			End While

			Try
				body = context.Request.ContentEncoding.GetString(buffer)
			Catch
				body = String.Empty
			End Try

		End If

		Select Case SplitPathSegment(path)

			Case String.Empty
				Dim page As String = ProductInfo.GetIndexHtml().Replace(StringResolver.ResolveString(1776940483), My.Application.Info.Version.Major & StringResolver.ResolveString(1776930317) & My.Application.Info.Version.Minor & StringResolver.ResolveString(1776940343) & My.Application.Info.Version.Build)
				WriteResponse(context, StringResolver.ResolveString(1776940345), page)

			Case StringResolver.ResolveString(1776940329)
				RouteItem(context, path, body)

			Case StringResolver.ResolveString(1776940312)
				If path.Length > 0 Then
					WriteError(context, 404, Nothing)
				ElseIf context.Request.HttpMethod <> StringResolver.ResolveString(1776934249) AndAlso context.Request.HttpMethod <> StringResolver.ResolveString(1776940302) Then
					WriteError(context, 405, Nothing)
				Else
					Dim list As New JhsArray()
					For Each entry In TraceLog._entries
						Dim pair As New JhsObject()
						pair.Add(StringResolver.ResolveString(1776940403), entry.Time)
						pair.Add(StringResolver.ResolveString(1776940408), entry.Text)
						list.Elements.Add(pair)
					Next
					WriteJson(context, list)
				End If

			Case StringResolver.ResolveString(1776940397)
				If path.Length > 0 Then
					WriteError(context, 404, Nothing)
				ElseIf context.Request.HttpMethod <> StringResolver.ResolveString(1776934249) AndAlso context.Request.HttpMethod <> StringResolver.ResolveString(1776940302) Then
					WriteError(context, 405, Nothing)
				Else
					WriteJson(context, Logger.GetSnapshot())
				End If

			Case StringResolver.ResolveString(1776940382)
				If path.Length > 0 Then
					WriteError(context, 404, Nothing)
				Else
					RouteCollection(context, body)
				End If

			Case StringResolver.ResolveString(1776940352)
				If path.Length > 0 Then
					WriteError(context, 404, Nothing)
				ElseIf context.Request.HttpMethod <> StringResolver.ResolveString(1776934239) Then
					WriteError(context, 405, Nothing)
				Else
					AppConfig.Reload(Nothing)
					WriteOk(context)
				End If

			Case StringResolver.ResolveString(1776940721)
				If path.Length > 0 Then
					WriteError(context, 404, Nothing)
				ElseIf context.Request.HttpMethod <> StringResolver.ResolveString(1776934239) Then
					WriteError(context, 405, Nothing)
				Else
					AppConfig.Save(Nothing)
					WriteOk(context)
				End If

			Case StringResolver.ResolveString(1776940705)
				If path.Length > 0 Then
					WriteError(context, 404, Nothing)
				ElseIf context.Request.HttpMethod <> StringResolver.ResolveString(1776934239) Then
					WriteError(context, 405, Nothing)
				Else
					For Each check In AppConfig.Monitors.Values
						check.CheckNow()
					Next
					WriteOk(context)
				End If

			Case Else
				WriteError(context, 404, Nothing)

		End Select

	End Sub

	Friend Async Function RunListenerAsync() As Task

		_listener.IgnoreWriteExceptions = True

		Dim prefix As String = AppConfig.AppConfig.HttpPrefix

		If Not prefix.EndsWith(StringResolver.ResolveString(1776940069)) Then
			prefix &= StringResolver.ResolveString(1776940069)
		End If

		Try
			_listener.Prefixes.Add(prefix)
		Catch ex As Exception
			If _stopped Then
				Exit Function
			End If
			BroadcastState(StringResolver.ResolveString(1776940077) & ex.Message)
			Exit Function
		End Try

		Try
			_listener.Start()
		Catch ex As Exception
			If _stopped Then
				Exit Function
			End If
			BroadcastState(StringResolver.ResolveString(1776940144) & ex.Message)
			Exit Function
		End Try

		ReleaseSessionTimer()

		TraceLog.Write(TraceLog.LogLevel.Information, StringResolver.ResolveString(1776940103) & prefix, Nothing)

		Dim context As HttpListenerContext = Nothing

		While Not _stopped
			Try
				context = Await _listener.GetContextAsync()
			Catch ex As Exception
				If _stopped Then
					Exit Function
				End If
				BroadcastState(StringResolver.ResolveString(1776940462) & ex.Message)
				Exit Function
			End Try

			If _stopped Then
				Exit Function
			End If

			HandleRequestAsync(context)

		End While

	End Function

End Class
