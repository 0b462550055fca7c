Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.IO
Imports System.ComponentModel

Public Class StateObject
	Public workSocket As Socket = Nothing
	Public buffer(1024) As Byte
	Public sb As New StringBuilder
	Public decoder As Decoder = Encoding.Default.GetDecoder
End Class 'StateObject

Partial Public Class Form1

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call

	End Sub

	Private MREvent As New ManualResetEvent(False)
	Private ListenThread As Thread

#Region "Accept"
	Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
		ListenThread = New Thread(AddressOf Accept)
		ListenThread.Start()
		Button1.Enabled = False
	End Sub

	Private Sub Accept()
		Dim ipAddress As IPAddress = Dns.Resolve(Dns.GetHostName).AddressList(0)
		Dim localEndPoint As New IPEndPoint(ipAddress, 11000)
		Dim listener As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

		listener.Bind(localEndPoint)
		listener.Listen(100)

		While True
			' Only one accept is pending at a time; the loop waits here until a connection
			' arrives.
			MREvent.Reset()
			listener.BeginAccept(AddressOf CallbackAccept, listener)
			MREvent.WaitOne()
		End While
	End Sub

	Private Sub CallbackAccept(ByVal ar As System.IAsyncResult)
		' Signal first so the accept loop can post the next BeginAccept while this client is still
		' being set up.
		MREvent.Set()
		Dim handler As Socket = ar.AsyncState.EndAccept(ar)

		Dim state As New StateObject
		state.workSocket = handler
		handler.BeginReceive(state.buffer, 0, 1024, 0, AddressOf CallbackReceive, state)
	End Sub
#End Region

	Private Sub CallbackReceive(ByVal ar As System.IAsyncResult)
		Dim state As StateObject = ar.AsyncState
		Dim handler As Socket = state.workSocket
		Dim read As Int32
		Try
			read = handler.EndReceive(ar)
		Catch ex As SocketException
			read = 0
		End Try

		' Zero bytes means the client closed or reset its side, so no further receive is posted.
		If read = 0 Then
			handler.Close()
			Return
		End If

		If read > 0 Then
			' The decoder keeps the bytes of a character that the read split until the next read.
			Dim chars(state.decoder.GetCharCount(state.buffer, 0, read) - 1) As Char
			state.decoder.GetChars(state.buffer, 0, read, chars, 0)
			state.sb.Append(chars)
			' InStr is 1-based, so "hi[messageend]" gives 3: the first 2 characters, "hi", are
			' echoed and the first 14, through the marker, are removed.
			Dim index As Integer = InStr(state.sb.ToString, "[messageend]")
			While index > 0
				Send(handler, Mid(state.sb.ToString, 1, index - 1))
				state.sb.Remove(0, index + 11)
				index = InStr(state.sb.ToString, "[messageend]")
			End While
		End If

		handler.BeginReceive(state.buffer, 0, 1024, 0, New AsyncCallback(AddressOf CallbackReceive), state)
	End Sub

	Private Shared Sub Send(ByVal handler As Socket, ByVal data As String)
		Dim byteData() As Byte = Encoding.Default.GetBytes(data)
		' Waits until the echo is handed to the system, so a close on the client's end of input
		' cannot drop it.
		handler.BeginSend(byteData, 0, byteData.Length, 0, AddressOf CallbackSend, handler).AsyncWaitHandle.WaitOne()
	End Sub

	Private Shared Sub CallbackSend(ByVal ar As IAsyncResult)
		' EndSend fails when the client reset its side, or its socket was closed before this callback ran.
		Try
			ar.AsyncState.EndSend(ar)
		Catch ex As SocketException
		Catch ex As ObjectDisposedException
		End Try
	End Sub

	Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
		' A disabled button means the listen thread was started; before that ListenThread is
		' Nothing.
		If Not Button1.Enabled Then ListenThread.Abort()
	End Sub
End Class
