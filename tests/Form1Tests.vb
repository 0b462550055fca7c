Public Class Form1Tests
	' The listener binds port 11000 once per process, so one form serves the whole flow.
	<Fact>
	Public Sub StartEchoesEachClientAndClosingEndsTheListenThread()
		Dim form As New AsyncServer.Form1
		form.Show()
		Dim button As Button = form.Controls(0)
		button.PerformClick()
		Assert.False(button.Enabled)

		Dim first As New TcpClient
		For tries As Integer = 1 To 50
			Try
				first.Connect(Dns.GetHostName, 11000)
				Exit For
			Catch ex As SocketException
				Thread.Sleep(100)
			End Try
		Next
		Assert.True(first.Connected)
		Dim second As New TcpClient(Dns.GetHostName, 11000)

		Dim send = Sub(client As TcpClient, text As String)
			           Dim data() As Byte = Encoding.Default.GetBytes(text)
			           client.GetStream.Write(data, 0, data.Length)
		           End Sub
		Dim receive = Function(client As TcpClient, length As Integer) As String
			              client.ReceiveTimeout = 5000
			              Dim data(length - 1) As Byte, count As Integer = 0
			              While count < length
				              Dim read As Integer = client.GetStream.Read(data, count, length - count)
				              If read = 0 Then Exit While
				              count += read
			              End While
			              Return Encoding.Default.GetString(data, 0, count)
		              End Function

		send(first, "hel")
		Thread.Sleep(200)
		send(second, "other client[messageend]")
		send(first, "lo[messageend]")
		Assert.Equal("hello", receive(first, 5))
		Assert.Equal("other client", receive(second, 12))
		send(first, "again[messageend]")
		Assert.Equal("again", receive(first, 5))

		' A message of only the marker is empty: nothing comes back before the next one.
		send(first, "[messageend]")
		Thread.Sleep(200)
		send(first, "next[messageend]")
		Assert.Equal("next", receive(first, 4))

		' Messages that share one read are each echoed, and what follows the last marker is kept.
		send(first, "one[messageend]two[messageend]thr")
		Thread.Sleep(200)
		send(first, "ee[messageend]")
		Assert.Equal("onetwothree", receive(first, 11))

		' A character whose bytes are split between two reads comes back whole.
		Dim split As String = New String("a"c, 1023) & "é"
		send(first, split & "[messageend]")
		Assert.Equal(split, receive(first, 1025))

		' A client that closes its side right after its message still gets the echo.
		For tries As Integer = 1 To 10
			Dim closing As New TcpClient(Dns.GetHostName, 11000)
			send(closing, "bye[messageend]")
			closing.Client.Shutdown(SocketShutdown.Send)
			Assert.Equal("bye", receive(closing, 3))
			closing.Close()
		Next

		' A client that closes its side has its connection closed by the server.
		second.Client.Shutdown(SocketShutdown.Send)
		Assert.Equal(0, second.GetStream.Read(New Byte(0) {}, 0, 1))

		Dim listenThread As Thread = GetType(AsyncServer.Form1).GetField("ListenThread",
			Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form)
		form.Close()
		Assert.True(listenThread.Join(5000))
	End Sub
End Class
