Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.ws

    ''' <summary>
    ''' One WebSocket client at a time on a TcpListener: the opening handshake is written here,
    ''' the frames by WebSocketProtocol (Mono's HttpListener has no WebSocket support).
    ''' </summary>
    Public Class WebsocketServer

        ''' <summary>
        ''' Raised with the path from the request line, after the 101 response is written and before
        ''' any frame is read.
        ''' </summary>
        Public Event EvnConnect(ByVal path As String)
        ''' <summary>
        ''' Raised once per complete message, decoded as UTF-8, on the accept thread; the next frame
        ''' is not read until every handler returns.
        ''' </summary>
        Public Event ReceivedData(ByVal data As String)
        Public Event EvnDisconnect()

        Private listener As TcpListener
        ''' <summary>
        ''' The current connection's WebSocket, replaced by each new handshake.
        ''' </summary>
        Private socket As WebSocket
        ''' <summary>
        ''' Set by Disconnect and cleared at each handshake; the receive loop checks it before every
        ''' read.
        ''' </summary>
        Private closing As Boolean
        ''' <summary>
        ''' Serializes SendData and the close frame, so they never write to the stream at the same
        ''' time.
        ''' </summary>
        Private ReadOnly sendLock As New Object

        Public Sub Start(ByVal ip As String, ByVal port As Integer)

            listener = New TcpListener(IPAddress.Parse(ip), port)
            listener.Start()

            ' Clients are served on this same thread, so a second client waits in the listener's
            ' backlog until Serve returns for the first.
            Dim acceptThread As New Threading.Thread(AddressOf AcceptLoop)
            acceptThread.IsBackground = True
            acceptThread.Start()

        End Sub

        Private Sub AcceptLoop()

            Do While True
                Dim client As TcpClient = listener.AcceptTcpClient()
                Try
                    Serve(client)
                Catch ex As Exception
                    Debug.WriteLine(ex.Message)
                End Try
                ' Runs whether Serve returned or threw, ending the TCP connection before the next
                ' accept.
                client.Close()
            Loop

        End Sub

        Private Sub Serve(ByVal client As TcpClient)

            Dim stream As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            Dim line As String = reader.ReadLine()
            If line Is Nothing Then Exit Sub

            ' "GET /csr HTTP/1.1": the path picks the interface.
            Dim path As String = line.Split(" "c)(1)
            Dim key As String = Nothing
            Do
                line = reader.ReadLine()
                If line Is Nothing Then Exit Sub
                ' 18 is the length of "Sec-WebSocket-Key:". Headers are read up to the blank line
                ' that ends them.
                If line.StartsWith("Sec-WebSocket-Key:", StringComparison.OrdinalIgnoreCase) Then key = line.Substring(18).Trim()
            Loop While line <> ""
            ' Without a key this is no WebSocket upgrade, and the connection is closed without any
            ' reply.
            If key Is Nothing Then Exit Sub

            ' RFC 6455: SHA-1 of the key joined to the fixed GUID, then base64.
            Dim accept As String = Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(key & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
            Dim response As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols" & vbCrLf & "Upgrade: websocket" & vbCrLf & "Connection: Upgrade" & vbCrLf & "Sec-WebSocket-Accept: " & accept & vbCrLf & vbCrLf)
            stream.Write(response, 0, response.Length)

            closing = False
            ' isServer True; a keep-alive ping every 30 seconds.
            socket = WebSocketProtocol.CreateFromStream(stream, True, Nothing, TimeSpan.FromSeconds(30))

            Try
                ' Inside the Try, so an exception from a connect handler ends the session just as
                ' a receive error does.
                RaiseEvent EvnConnect(path)

                Dim buffer(4095) As Byte
                Dim message As New MemoryStream
                Do While Not closing
                    ' Blocks for each frame; partial frames pile up in message until EndOfMessage.
                    Dim result As WebSocketReceiveResult = socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), Threading.CancellationToken.None).Result
                    If result.MessageType = WebSocketMessageType.Close Then Exit Do
                    message.Write(buffer, 0, result.Count)
                    If result.EndOfMessage Then
                        Dim text As String = Encoding.UTF8.GetString(message.ToArray())
                        ' Empties the buffer for the next message while keeping its capacity.
                        message.SetLength(0)
                        RaiseEvent ReceivedData(text)
                    End If
                Loop
            Catch ex As Exception
                Debug.WriteLine(ex.Message)
            End Try

            ' Does nothing when a handler already called Disconnect; otherwise sends the close
            ' frame before EvnDisconnect is raised.
            Disconnect()
            RaiseEvent EvnDisconnect()

        End Sub

        Public Sub SendData(ByVal data As String)

            SyncLock sendLock
                Try
                    ' The whole string goes out as one text message; a send failure only reaches
                    ' the debug output.
                    socket.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(data)), WebSocketMessageType.Text, True, Threading.CancellationToken.None).Wait()
                Catch ex As Exception
                    Debug.WriteLine(ex.Message)
                End Try
            End SyncLock

        End Sub

        ''' <summary>
        ''' Sends the close frame; the receive loop ends after the handler that called this returns.
        ''' </summary>
        Public Sub Disconnect()

            ' Makes Disconnect act once per connection: both a handler and Serve may call it.
            If closing Then Exit Sub
            closing = True
            SyncLock sendLock
                Try
                    socket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", Threading.CancellationToken.None).Wait()
                Catch ex As Exception
                    Debug.WriteLine(ex.Message)
                End Try
            End SyncLock

        End Sub

    End Class

End Namespace
