Imports System.IO
Imports System.Web
Imports System.Net
Imports System.Text

''' <summary>
''' HttpFileServer answers requests on loopback port 8001, handling each one on its own callback.
''' Each callback takes the next request and cuts the query into parameters. The path goes through
''' tuneUrl, and the method and name pick a modSqlite call whose text result, if any, becomes the
''' UTF-8 body.
''' </summary>
Module modHttp
    Public Class HttpFileServer
        Implements IDisposable

        ''' <summary>
        ''' 512 KiB (524288 bytes), the size of the chunk returnFile reads from disk and writes to
        ''' the response per pass.
        ''' </summary>
        Const bufferSize = 1024 * 512

        Private ReadOnly http As HttpListener
        ''' <summary>
        ''' Only returnDirContents reads this; it is the prefix removed from full paths to build
        ''' links.
        ''' </summary>
        Public rootPath As String

        Public Sub New(rootPath As String)
            Me.rootPath = rootPath
            http = New HttpListener()
            ' Only loopback requests to this host and port reach the listener.
            http.Prefixes.Add("http://127.0.0.1:8001/")

            http.Start()
            ' Only one accept is pending at a time; each callback starts the next one, so this
            ' first call begins the chain.
            http.BeginGetContext(AddressOf requestWait, Nothing)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' After Stop, the pending accept still completes, and requestWait then returns at its
            ' IsListening check instead of accepting more.
            http.[Stop]()
        End Sub

        Private Sub requestWait(ar As IAsyncResult)
            Dim queryStart As Integer
            Dim parameters As String()
            parameters = Nothing
            ' When the listener has been stopped, EndGetContext cannot produce a context, so the
            ' callback ends before calling it and the chain stops.
            If Not http.IsListening Then
                Return
            End If
            Dim context As HttpListenerContext = http.EndGetContext(ar)
            ' The next accept starts before this request is handled, so other requests can run at
            ' the same time on other callbacks.
            http.BeginGetContext(AddressOf requestWait, Nothing)
            Try
                Dim url = context.Request.RawUrl
                Debug.WriteLine(url)
                ' InStr is 1-based: for "/query.php?a=1&b=2" it gives 11, so Substring(11) yields
                ' "a=1&b=2" and Substring(0, 10) gives "/query.php". With no "?", parameters stays
                ' Nothing and is passed on as Nothing.
                queryStart = InStr(url, "?")
                If queryStart > 0 Then
                    ' Split before decoding, and each parameter decoded once, so an encoded "&", "+" or "%" stays in its value.
                    parameters = url.Substring(queryStart).Split("&"c).Select(Function(p) HttpUtility.UrlDecode(p)).ToArray()
                    url = url.Substring(0, queryStart - 1)
                End If
                ' tuneUrl turns "/query.php" into "query.php", the form matched by the cases
                ' below; a nested path such as "/a/b.php" becomes "a\b.php" and matches none of
                ' them.
                url = tuneUrl(url)
                ' Lets a page from any origin read these responses.
                context.Response.AddHeader("Access-Control-Allow-Origin", "*")

                context.Response.ContentType = "text/html"
                If context.Request.HttpMethod = "POST" Then
                    Dim rs = New StreamReader(context.Request.InputStream, context.Request.ContentEncoding)

                    context.Response.StatusCode = 200

                    ' POST names are compared in lower case, so "Query.PHP" matches; the GET names
                    ' below are compared exactly.
                    Select Case url.ToLower
                        Case "query.php"
                            ' The request body is read in full and handed to modSqlite.Query with
                            ' the parameters, and its string result is sent with an exact length.
                            Dim sendBuffer = Encoding.UTF8.GetBytes(modSqlite.Query(parameters, rs.ReadToEnd))
                            context.Response.ContentLength64 = sendBuffer.Length
                            context.Response.OutputStream.Write(sendBuffer, 0, sendBuffer.Length)
                        ' A POST here gets status 200 with an empty body.
                        Case "nonquery.cgi"

                        Case "insert.php"
                            ' Insert runs when the referrer contains Refstr, or else only when
                            ' IsLicensed is true. The red console message is written in every case
                            ' without that referrer, and the console colour is not reset here.
                            If context.Request.UrlReferrer IsNot Nothing AndAlso InStr(context.Request.UrlReferrer.ToString(), Refstr) > 0 Then
                                modSqlite.Insert(parameters, rs.ReadToEnd)
                            Else
                                If IsLicensed Then
                                    modSqlite.Insert(parameters, rs.ReadToEnd)
                                End If
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine("HTTP Server error")
                            End If

                        Case Else
                            context.Response.StatusCode = 404
                    End Select
                    context.Response.ContentEncoding = Encoding.UTF8
                    ' The connection is not reused; Close finishes the response with whatever
                    ' status and body were set above.
                    context.Response.KeepAlive = False
                    context.Response.Close()
                Else
                    If url = "hub.php" Then
                        ' The reply is plain text, although the content type set earlier is
                        ' text/html.
                        Dim sendBuffer = Encoding.UTF8.GetBytes("Windows " & Version)
                        context.Response.StatusCode = 200
                        context.Response.OutputStream.Write(sendBuffer, 0, sendBuffer.Length)
                        context.Response.OutputStream.Close()

                    ElseIf url = "dir.php" Then

                        ' Dir is sent on every GET of this name, with no referrer or licence
                        ' condition.
                        Dim sendBuffer = Encoding.UTF8.GetBytes(modSqlite.Dir())
                        context.Response.StatusCode = 200
                        context.Response.OutputStream.Write(sendBuffer, 0, sendBuffer.Length)
                        context.Response.OutputStream.Close()

                    ElseIf url = "rename.php" Then
                        ' This is the same rule as insert.php: the referrer contains Refstr, or
                        ' otherwise IsLicensed is checked.
                        If context.Request.UrlReferrer IsNot Nothing AndAlso InStr(context.Request.UrlReferrer.ToString(), Refstr) > 0 Then
                            modSqlite.Rename(parameters)
                        Else
                            If IsLicensed Then
                                modSqlite.Rename(parameters)
                            End If
                            Console.ForegroundColor = ConsoleColor.Red
                            Console.WriteLine("HTTP Server error")
                        End If

                        ' The listing is sent whether or not the rename ran, so the caller always
                        ' gets the current Dir result.
                        Dim sendBuffer = Encoding.UTF8.GetBytes(modSqlite.Dir())
                        context.Response.StatusCode = 200
                        context.Response.OutputStream.Write(sendBuffer, 0, sendBuffer.Length)
                        context.Response.OutputStream.Close()

                    ElseIf url = "delete.php" Then
                        ' This is the same referrer-then-licence rule as rename.php.
                        If context.Request.UrlReferrer IsNot Nothing AndAlso InStr(context.Request.UrlReferrer.ToString(), Refstr) > 0 Then
                            modSqlite.Delete(parameters)
                        Else
                            If IsLicensed Then
                                modSqlite.Delete(parameters)
                            End If
                            Console.ForegroundColor = ConsoleColor.Red
                            Console.WriteLine("HTTP Server error")
                        End If

                        Dim sendBuffer = Encoding.UTF8.GetBytes(modSqlite.Dir())
                        context.Response.StatusCode = 200
                        context.Response.OutputStream.Write(sendBuffer, 0, sendBuffer.Length)
                        context.Response.OutputStream.Close()

                    Else
                        return404(context)
                    End If
                End If
            Catch ex As Exception
                ' A failed call or a dropped client ends this request alone, with 500 where the status can still be set.
                Debug.WriteLine(ex.Message)
                Try
                    ' Setting the status fails once headers have gone out, so the inner Catch
                    ' aborts the connection instead of closing it.
                    context.Response.StatusCode = 500
                    context.Response.Close()
                Catch
                    context.Response.Abort()
                End Try
            End Try
        End Sub


        ''' <summary>
        ''' Subdirectories come first, then files, each as one line. Each link is the full path with
        ''' every occurrence of rootPath removed and backslashes turned into slashes, for example
        ''' root "C:\www" and "C:\www\img\a.png" give "/img/a.png".
        ''' </summary>
        Private Sub returnDirContents(context As HttpListenerContext, dirPath As String)

            context.Response.ContentType = "text/html"
            context.Response.ContentEncoding = Encoding.UTF8
            ' Disposing the writer flushes the buffered text into the output stream before the
            ' explicit Close below.
            Using sw As New StreamWriter(context.Response.OutputStream)
                sw.WriteLine("html")
                sw.WriteLine("head meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8""/head")
                sw.WriteLine("body ul")
                For Each file In Directory.GetDirectories(dirPath)
                    Dim fpath = file.Replace(rootPath, "").Replace("\"c, "/"c)
                    sw.WriteLine("<li>&lt;DIR&gt; a href=""" + fpath + """ " + Path.GetFileName(file) + " /a  /li ")
                Next
                For Each file In Directory.GetFiles(dirPath)
                    Dim fpath = file.Replace(rootPath, "").Replace("\"c, "/"c)
                    sw.WriteLine(" li <a href=""" + fpath + """ " + Path.GetFileName(file) + " /a  /li ")
                Next

                sw.WriteLine(" /ul  /body  /html ")
            End Using

            context.Response.OutputStream.Close()
        End Sub

        ''' <summary>
        ''' ContentLength64 is set from the file length before the first write, so the body must be
        ''' exactly that many bytes.
        ''' </summary>
        Private Shared Sub returnFile(context As HttpListenerContext, filePath As String)
            context.Response.ContentType = getcontentType(Path.GetExtension(filePath))

            Dim count As Integer
            ' The VB upper bound bufferSize - 1 gives exactly bufferSize elements.
            Dim buffer(bufferSize - 1) As Byte
            Using fs = File.OpenRead(filePath)
                context.Response.ContentLength64 = fs.Length

                Do
                    ' The loop ends on the first read that returns 0, which is end of file; a
                    ' short read before that still writes its count bytes.
                    count = fs.Read(buffer, 0, buffer.Length)
                    If count > 0 Then
                        context.Response.OutputStream.Write(buffer, 0, count)
                    End If
                Loop While count > 0
            End Using

            context.Response.OutputStream.Close()
        End Sub

        Private Shared Sub return404(context As HttpListenerContext)
            context.Response.StatusCode = 404
            ' Close sends the 404 with an empty body.
            context.Response.Close()
        End Sub

        Private Shared Function tuneUrl(url As [String]) As [String]
            ' Slashes are replaced before decoding, so an encoded "%2F" decodes into a "/" that
            ' stays a forward slash.
            url = url.Replace("/"c, "\"c)

            url = HttpUtility.UrlDecode(url)
            ' This removes the leading separator; for "/" the result is an empty string, which
            ' matches no route.
            url = url.Substring(1) 'remove root
            Return url
        End Function

        Private Shared Function getcontentType(extension As [String]) As [String]
            ' The match is case-sensitive and includes the dot that Path.GetExtension returns, so
            ' ".JPG" falls through to application/octet-stream.
            Select Case extension
                Case ".avi"
                    Return "video/x-msvideo"
                Case ".css"
                    Return "text/css"
                Case ".doc"
                    Return "application/msword"
                Case ".gif"
                    Return "image/gif"
                Case ".htm", ".html"
                    Return "text/html"
                Case ".jpg", ".jpeg"
                    Return "image/jpeg"
                Case ".js"
                    Return "application/x-javascript"
                Case ".mp3"
                    Return "audio/mpeg"
                Case ".png"
                    Return "image/png"
                Case ".pdf"
                    Return "application/pdf"
                Case ".ppt"
                    Return "application/vnd.ms-powerpoint"
                Case ".zip"
                    Return "application/zip"
                Case ".txt"
                    Return "text/plain"
                Case Else
                    Return "application/octet-stream"
            End Select
        End Function
    End Class
End Module
