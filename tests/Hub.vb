Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The hub started as the README does (stubs/hub), in a temporary working folder with its own
''' XDG_CONFIG_HOME; stopped, with its stand-ins, on Dispose.
''' </summary>
Public Class Hub
    Implements IDisposable

    ''' <summary>
    ''' Four folders above the directory that holds the test assembly.
    ''' </summary>
    Public Shared ReadOnly Repo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    ''' <summary>
    ''' A fresh folder per Hub, deleted again by Dispose.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "hub-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Config As String = Path.Combine(Folder, "config")
    Private ReadOnly process As New Process
    Private ReadOnly output As New StringBuilder

    ''' <summary>setup gets the working folder before the hub starts.</summary>
    Public Sub New(Optional setup As Action(Of String) = Nothing)

        Directory.CreateDirectory(Folder)
        ' Runs before the process starts, so files such as interfaces.txt or the registry tree are
        ' present when the hub starts up.
        If setup IsNot Nothing Then setup(Folder)
        process.StartInfo = New ProcessStartInfo("bash", Path.Combine(Repo, "stubs/hub")) With {
            .WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        ' The hub's configuration is read from and written to this temporary folder.
        process.StartInfo.EnvironmentVariables("XDG_CONFIG_HOME") = Config
        ' A value inherited from the test runner's environment does not reach the hub.
        process.StartInfo.EnvironmentVariables.Remove("MONO_REGISTRY_PATH")
        ' Output arrives on another thread, hence the lock; at end of stream e.Data is Nothing,
        ' which adds an empty line.
        AddHandler process.OutputDataReceived, Sub(s, e)
                                                   SyncLock output
                                                       output.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        process.Start()
        process.BeginOutputReadLine()

        ' Ready when the WebSocket port takes a connection; the HTTP server starts before it.
        Dim deadline As Date = Now.AddSeconds(20)
        ' Port 8000 refuses with a SocketException until the hub listens; after 20 seconds the
        ' error carries everything printed so far.
        Do
            Try
                Using probe As New Sockets.TcpClient("127.0.0.1", 8000)
                End Using
                Exit Do
            Catch ex As Sockets.SocketException
                If Now > deadline Then Throw New TimeoutException("hub did not start: " & Printed)
                Thread.Sleep(100)
            End Try
        Loop

    End Sub

    Public ReadOnly Property Printed As String
        Get
            SyncLock output
                Return output.ToString()
            End SyncLock
        End Get
    End Property

    ''' <summary>Waits up to five seconds for the hub to print text.</summary>
    Public Function Prints(text As String) As Boolean
        Dim deadline As Date = Now.AddSeconds(5)
        ' Polls every 50 ms over the whole output, so text printed before the call also counts.
        Do Until Printed.Contains(text)
            If Now > deadline Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    Public Shared Function Http(method As String, path As String, Optional body As Byte() = Nothing) As (Status As Integer, Text As String)
        ' Port 8001, the hub's HTTP server.
        Dim request As HttpWebRequest = WebRequest.Create("http://127.0.0.1:8001/" & path)
        request.Method = method
        request.Timeout = 10000
        ' Every request uses a new connection.
        request.KeepAlive = False
        If body IsNot Nothing Then
            request.ContentLength = body.Length
            Using stream = request.GetRequestStream()
                stream.Write(body, 0, body.Length)
            End Using
        End If
        Try
            Using response As HttpWebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                Return (response.StatusCode, reader.ReadToEnd())
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            ' An error status comes back with empty text; a WebException with no response, such as
            ' a timeout, is not caught.
            Return (CType(ex.Response, HttpWebResponse).StatusCode, "")
        End Try
    End Function

    Public Shared Function Query(database As String, sql As String) As String
        ' The SQL is the POST body, the database name goes in the query string, and the response
        ' body is returned.
        Return Http("POST", "query.php?name=" & database, Encoding.ASCII.GetBytes(sql)).Text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends SIGTERM to the bash process running the hub script and waits for kill itself to
        ' finish.
        Using kill = Diagnostics.Process.Start("kill", "-TERM " & process.Id)
            kill.WaitForExit()
        End Using
        ' Waits at most ten seconds for the hub to exit.
        process.WaitForExit(10000)
        Thread.Sleep(300)
        Directory.Delete(Folder, True)
    End Sub

End Class

''' <summary>A WebSocket client of the hub; what it receives is queued, Nothing once it is dropped.</summary>
Public Class Client
    Implements IDisposable

    Private ReadOnly socket As New ClientWebSocket
    ''' <summary>
    ''' Filled only by ReceiveLoop; a Nothing entry marks that the connection has ended.
    ''' </summary>
    Private ReadOnly received As New BlockingCollection(Of String)

    Public Sub New(path As String)
        socket.ConnectAsync(New Uri("ws://127.0.0.1:8000" & path), CancellationToken.None).Wait()
        Dim reader As New Thread(AddressOf ReceiveLoop) With {.IsBackground = True}
        reader.Start()
    End Sub

    Private Sub ReceiveLoop()
        Dim buffer(65535) As Byte
        Try
            Do
                Dim result = socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None).Result
                If result.MessageType = WebSocketMessageType.Close Then Exit Do
                ' Each receive result is queued as one string; EndOfMessage is not checked.
                received.Add(Encoding.UTF8.GetString(buffer, 0, result.Count))
            Loop
        Catch ex As Exception
        End Try
        ' Added after a close frame or any error, so Receive returns Nothing from then on.
        received.Add(Nothing)
    End Sub

    Public Sub Send(text As String)
        socket.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(text)), WebSocketMessageType.Text, True, CancellationToken.None).Wait()
    End Sub

    ''' <summary>The next message, Nothing when dropped, "timeout" after the wait.</summary>
    Public Function Receive(Optional milliseconds As Integer = 5000) As String
        Dim message As String = Nothing
        ' Example: Receive(2000) with nothing queued returns "timeout" after two seconds.
        If received.TryTake(message, milliseconds) Then Return message
        Return "timeout"
    End Function

    ''' <summary>Sends text and gives the first message whose start is expected, or the last one seen.</summary>
    Public Function Ask(text As String, expected As String) As String
        Send(text)
        Dim message As String
        ' Messages that do not start with expected are discarded: Ask(cmd, "04") skips ACL lines
        ' starting "02". Nothing or "timeout" ends the wait and is returned as is.
        Do
            message = Receive()
        Loop Until message Is Nothing OrElse message = "timeout" OrElse message.StartsWith(expected)
        Return message
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Waits at most two seconds; errors are ignored because the hub may already have
            ' closed the connection.
            socket.CloseAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None).Wait(2000)
        Catch ex As Exception
        End Try
        socket.Dispose()
    End Sub

End Class
