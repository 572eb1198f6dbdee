' Runs a loopback websocket server that turns the client's hex packets into command lines for an
' external command-line Bluetooth tool, and turns the tool's output back into hex packets. Main
' attaches the handlers and starts the server, and StartCsrAutomate launches the tool and checks
' it with a reset. HandleCsrCommand, Command, SendCmd, Connect and ReadBlob write to the tool's
' standard input and block on ReplySignal. InterProcOutputHandler runs on the output thread, sets
' Result, ReturnString and CurrConnection, and releases that semaphore.
Imports System
Imports System.Threading
Imports System.IO
Imports System.ComponentModel.Design

Partial Module Module1

    Public Const Version = "1.14"
    Public Refstr As String
    Public IsLicensed As Boolean

    Private Const REF As String = "huvs>*)t}yzd~y f~~vv:ez"

    Private usbInterface As Integer
    Private CMDThread As System.Threading.Thread
    Private writer As StreamWriter

    Private Result As Integer
    Public Const ERROR_CMD As Integer = -2
    Public Const ERROR_BAD_ARG As Integer = -3
    Public Const ERROR_RESP As Integer = -4
    Public Const ERROR_TIMEOUT As Integer = -5


    ''' <summary>
    ''' Set once the tool process starts; later calls to StartCsrAutomate return True at once
    ''' instead of launching it again.
    ''' </summary>
    Private CSRProcessRun As Boolean
    Private ReturnString As String
    ''' <summary>
    ''' Command and SendCmd replace this before each write; InterProcOutputHandler releases it when
    ''' a reply line arrives.
    ''' </summary>
    Private ReplySignal As SemaphoreSlim
    ''' <summary>
    ''' Handle from the last successful connection line; acl lines carrying any other handle are
    ''' ignored.
    ''' </summary>
    Private CurrConnection As String
    Private ErrorString As String


    Public Event EvnNotify(ByVal data As String)

    Private Enum Modes
        NONE
        CSR
        COM
        LAN
    End Enum

    Private Mode As Modes

    Public CsrFound As Boolean


    Private HttpServer = New modHttp.HttpFileServer("")

    Sub Main()

        Console.ForegroundColor = ConsoleColor.White

        Console.WriteLine(vbNewLine)
        Console.WriteLine("------------------------------")
        Console.WriteLine("  iNode Hub Server ver. " & Version)
        Console.WriteLine("    (C) 2017 Example Ltd.")
        Console.WriteLine("     http://hub.example/")
        Console.WriteLine("------------------------------")
        Console.WriteLine(vbNewLine)

        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            Linux = True
            Console.WriteLine("OS Linux")
        End If

        Dim b() As Byte = Text.Encoding.ASCII.GetBytes(REF)

        ' Refstr is REF with each byte XORed with its own index.
        For i As Integer = 0 To b.Length - 1
            b(i) = b(i) Xor i
        Next

        Refstr = Text.Encoding.ASCII.GetString(b)

        Dim nis As Net.NetworkInformation.NetworkInterface() = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces

        ' IsLicensed is set when the second network interface's physical address matches one of
        ' two fixed values.
        If nis(1).GetPhysicalAddress.ToString = "D0534915AC2C" Then IsLicensed = True
        If nis(1).GetPhysicalAddress.ToString = "665A044C337F" Then IsLicensed = True

        Debug.Print(nis(1).GetPhysicalAddress.ToString)

        ' Notification packets raised in InterProcOutputHandler go straight to the client through
        ' this.
        AddHandler EvnNotify, AddressOf ws.SendData

        Call modSqlite.Init()

        AddHandler ws.EvnConnect, AddressOf WebsocketConnect
        AddHandler ws.EvnDisconnect, AddressOf WebsocketDisconnect
        ' Attached for the whole run, unlike the per-mode handlers that WebsocketConnect adds and
        ' removes.
        AddHandler ws.ReceivedData, AddressOf NoInterfaceAck


        If File.Exists("interfaces.txt") Then
            Dim line1 As String
            Try
                Dim reader As StreamReader = File.OpenText("interfaces.txt")
                Do While Not reader.EndOfStream
                    line1 = reader.ReadLine()
                    ' Each line starting with "COM" overwrites ComPort, so the last such line
                    ' wins; SerialOpen uses it when the client names no port.
                    If line1.StartsWith("COM", StringComparison.Ordinal) Then
                        ComPort = line1
                        Console.ForegroundColor = ConsoleColor.White
                        Console.WriteLine("Port from 'interfaces.txt': " & ComPort)
                    End If
                Loop
                reader.Close()
            Catch e As Exception
            End Try
        End If


        ' Listens on loopback only; the endless sleep loop keeps Main, and so the process,
        ' running.
        Call ws.Start("127.0.0.1", 8000)
        Do While True
            Thread.Sleep(100)
        Loop

    End Sub


    Private Function StartCsrAutomate() As Boolean

        If CSRProcessRun Then Return True

        ' A nonzero maximum lets the tool's start-up line release the semaphore whether or not
        ' anyone is waiting yet.
        ReplySignal = New SemaphoreSlim(0, 3)

        CMDThread = New System.Threading.Thread(AddressOf CMDAutomate)
        CMDThread.Start()

        ' Waits for the "usb on" line; if none arrives within a second, the device counts as
        ' absent.
        If ReplySignal.Wait(1000) = False Then
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("Not found CSR USB")
            Return False
        End If

        ' The reset must come back 1, set by a successful command_complete line, before CsrFound
        ' is set.
        If Command("reset") <> 1 Then
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("CSR USB: Error")
            Return False
        Else
            Console.ForegroundColor = ConsoleColor.White
            Console.WriteLine("CSR USB: OK")

            CsrFound = True
            Return True

        End If

    End Function

    Private Sub CMDAutomate()

        Dim toolProcess As New Process()
        Dim startInfo As New ProcessStartInfo
        startInfo.FileName = "btcli.exe"
        startInfo.Arguments = " /K usb \\.\csr" & usbInterface.ToString & " -t"
        startInfo.RedirectStandardInput = True
        startInfo.RedirectStandardOutput = True
        startInfo.UseShellExecute = False
        startInfo.CreateNoWindow = True

        AddHandler toolProcess.OutputDataReceived, AddressOf InterProcOutputHandler

        toolProcess.StartInfo = startInfo
        toolProcess.Start()

        ' Command and SendCmd write their requests to this stdin stream; replies come back through
        ' InterProcOutputHandler.
        writer = toolProcess.StandardInput

        CSRProcessRun = True

        ' Starts asynchronous line reading; each output line raises OutputDataReceived.
        toolProcess.BeginOutputReadLine()

    End Sub

    Private outputLine As String

    ''' <summary>
    ''' Runs on the output-reader thread. Result and ReturnString are set here before ReplySignal
    ''' is released, so a waiting Command or SendCmd reads them after it wakes.
    ''' </summary>
    Public Sub InterProcOutputHandler(ByVal sendingProcess As Object,
    ByVal outLine As DataReceivedEventArgs)

        If String.IsNullOrEmpty(outLine.Data) Then Exit Sub

        outputLine = outLine.Data
        ' Result is set without a release, so a waiting Command still times out and returns
        ' ERROR_TIMEOUT.
        If InStr(outputLine, "HCI TRANSPORT FAILED") > 0 Then
            Result = ERROR_CMD
            Exit Sub
        ElseIf Left(outputLine, 6) = "usb on" Then
            Result = 1
            ReplySignal.Release()
            Exit Sub
        ElseIf InStr(outputLine, "Adieu!") > 0 Then
            Result = 1
            ReplySignal.Release()
            Exit Sub
        End If

        ' Tokens are split on single spaces, and tokens(1) holds the event name.
        Dim tokens() As String = outputLine.Split(New Char() {" "c})
        If tokens.Length < 2 Then Exit Sub

        Dim eventName As String = tokens(1)

        Select Case eventName
            Case "LE_advertising_report"
                FrameLeScan(outputLine)


            Case "LE_connection_complete"
                ' tokens(2) holds the status and tokens(3) the handle that later acl lines are
                ' matched against.
                If tokens(2) = "success" Then
                    CurrConnection = tokens(3)
                    Result = 1
                Else
                    Result = -1
                End If
                ReplySignal.Release()
            Case "command_complete"
                ' tokens(4) holds the status and tokens(5), when present, a value kept in
                ' ReturnString.
                If tokens(4) = "success" Then
                    If tokens.Length > 5 Then ReturnString = tokens(5)
                    Result = 1
                Else
                    Result = -1
                End If
                ReplySignal.Release()

            Case "disconnection_complete"
                ReplySignal.Release()

            Case "acl"

                If tokens(2) = CurrConnection Then
                    ' tokens(7) is the payload wrapped in one character on each side, which this
                    ' strips. For example, a 10-character token gives its middle 8 hex digits.
                    ReturnString = tokens(7).Substring(1, tokens(7).Length - 2)
                    ' Payloads starting "02" return early, without a release.
                    If ReturnString.Substring(0, 2) = "02" Then Exit Sub
                    If ReturnString.Length > 6 Then
                        ' A 1B or 1D payload longer than three bytes goes to the client as a
                        ' packet, and a 1D is also answered by writing the single byte 1E on the
                        ' same connection.
                        If ReturnString.Substring(0, 2).ToUpper = "1B" Then

                            ' The length byte counts payload bytes, so a 10-character payload
                            ' gives "05" and the packet starts "0201000500".
                            RaiseEvent EvnNotify("020100" & NewHex(ReturnString.Length >> 1) & "00" & ReturnString.ToUpper)

                        ElseIf ReturnString.Substring(0, 2).ToUpper = "1D" Then

                            RaiseEvent EvnNotify("020100" & NewHex(ReturnString.Length >> 1) & "00" & ReturnString.ToUpper)

                            writer.WriteLine("aclr " & CurrConnection & " s ptp 0x0001 les " & Chr(34) & "\x1e" & Chr(34))

                        End If
                    End If

                    ReplySignal.Release()

                    Result = 1

                End If

        End Select


    End Sub

    ''' <summary>
    ''' Rebuilds one tool advertising line as an HCI LE Meta event (043E). Lines with fewer than 16
    ''' tokens, empty data, or a data length that disagrees with tokens(11) are dropped.
    ''' </summary>
    Private Sub FrameLeScan(ByVal inData As String)

        Dim tokens() As String = inData.Split(New Char() {" "c})
        If tokens.Length < 16 Then Exit Sub

        If tokens(1) <> "LE_advertising_report" Then Exit Sub

        Dim data As String

        ' tokens(9) carries a 2-character prefix and 12 address digits. The byte order is reversed,
        ' so "0x112233445566" becomes "665544332211".
        Dim addr As String = tokens(9).Substring(12, 2)
        addr += tokens(9).Substring(10, 2)
        addr += tokens(9).Substring(8, 2)
        addr += tokens(9).Substring(6, 2)
        addr += tokens(9).Substring(4, 2)
        addr += tokens(9).Substring(2, 2)

        ' tokens(13) is wrapped in one character on each side, like the acl payload.
        data = tokens(13).Substring(1, tokens(13).Length - 2)
        If data.Length = 0 Then Exit Sub
        ' Val(tokens(11)) is the byte count, so "10" requires exactly 20 hex digits.
        If data.Length <> 2 * Val(tokens(11)) Then Exit Sub

        Dim rssi As Integer = Val(tokens(15))
        ' Converts to a two's-complement byte: -60 becomes 196, which is written as "C4".
        If rssi < 0 Then rssi = 256 + rssi
        data &= "00" & NewHex(rssi And 255)

        ' An "sr" anywhere in the line, not just in one token, sets the event-type byte to 04
        ' instead of 00.
        If InStr(inData, "sr") > 0 Then
            data = "02010400" & addr & NewHex(Len(data) >> 1) & data
        Else
            data = "02010000" & addr & NewHex(Len(data) >> 1) & data
        End If

        ' Worked sizes: 10 data bytes plus "00" and RSSI make 12 ("0C"). Adding 4 prefix bytes, 6
        ' address bytes and that length byte gives 23 ("17"), so the packet starts "043E17".
        data = "043E" & NewHex(Len(data) >> 1) & data

        data = data.ToUpper

        ws.SendData(data)


    End Sub

    Public Function Command(ByVal cmd As String, Optional TimeOut As UInteger = 4000) As Integer

        ' The semaphore is made before the line goes out, so a quick reply cannot release the old one.
        ReplySignal = New SemaphoreSlim(0)
        writer.WriteLine(cmd)

        If ReplySignal.Wait(TimeOut) Then

            ' Result is whatever the output handler last set; a release that sets no status, such
            ' as disconnection_complete, returns the earlier value.
            Return Result

        Else

            Return ERROR_TIMEOUT

        End If


    End Function

    Private Function NewHex(ByVal b As Byte)

        ' Hex adds no leading zero, so 10 gives "A", padded here to "0A". The Byte parameter means
        ' callers must pass 0 to 255, or the conversion fails.
        Dim NHex = Hex(b)
        If Len(NHex) < 2 Then NHex = "0" & NHex

        NewHex = NHex

    End Function

    Private Sub Notify(ByVal data As String)

        ws.SendData("020100" & NewHex(data.Length >> 1) & "00" & data)

    End Sub


    Public Sub HandleCsrCommand(ByVal cmd As String)

        Dim cmd_origin As String = cmd
        ' cmd_origin keeps the client's case and full length, while cmd is upper-cased and cut to
        ' the 12-character header only for matching. An empty string passes IsHexString and
        ' matches no case.
        If Not IsHexString(cmd_origin) Then Exit Sub
        cmd = cmd.ToUpper

        If cmd.Length > 12 Then cmd = cmd.Substring(0, 12)
        Select Case cmd
            Case "01030C00"
                Debug.WriteLine("Reset")
                If CsrFound Then
                    ws.SendData("040E0401030C00")
                Else
                    ws.SendData("040F0401030C03")
                End If


            Case "010B20070140", "010B20070040"
                Debug.WriteLine("Scan param")
                ws.SendData("040E04010B2000")

            Case "010C20020100"
                Debug.WriteLine("Scan on")
                If Command("le_scan") = 1 Then ws.SendData("040E04010C2000")

            Case "010C20020000"
                Debug.WriteLine("Scan off")
                If Command("lesse d d") = 1 Then ws.SendData("040E04010C2000")


            Case "010D20192800"
                ' Characters 20 to 31 hold the peer address, least significant byte first, and are
                ' reversed for Connect: "665544332211" there becomes "112233445566".
                If cmd_origin.Length >= 32 AndAlso Connect(cmd_origin.Substring(30, 2) & cmd_origin.Substring(28, 2) & cmd_origin.Substring(26, 2) & cmd_origin.Substring(24, 2) & cmd_origin.Substring(22, 2) & cmd_origin.Substring(20, 2)) = 1 Then ws.SendData("043E0401000100")


            Case "020100150008"
                ' Substring(10) skips the five-byte header; exactly 42 characters (21 bytes) go
                ' out as the payload.
                If cmd_origin.Length >= 52 AndAlso SendCmd(CurrConnection, cmd_origin.Substring(10, 42)) = 1 Then ws.SendData("020100" & NewHex(ReturnString.Length >> 1) & "00" & ReturnString)


            Case "020100070008"
                If cmd_origin.Length >= 24 AndAlso SendCmd(CurrConnection, cmd_origin.Substring(10, 14)) = 1 Then ws.SendData("020100" & NewHex(ReturnString.Length >> 1) & "00" & ReturnString)


            Case "02010003000A"
                ' A 23-byte reply starting with lowercase "0b" is joined with ReadBlob's chunks
                ' for the handle in characters 12 to 15. Its length byte also counts "0b": 44 plus
                ' 44 characters give (88+2)>>1 = 45, written "2D".
                If cmd_origin.Length >= 16 AndAlso SendCmd(CurrConnection, cmd_origin.Substring(10, 6)) = 1 Then
                    If ReturnString.Length = 46 Then
                        If ReturnString.Substring(0, 2) = "0b" Then
                            Dim rstr As String = ReturnString.Substring(2)
                            rstr &= ReadBlob(cmd_origin.Substring(12, 4))
                            ws.SendData("020100" & NewHex(rstr.Length + 2 >> 1) & "000b" & rstr)
                        Else
                            ws.SendData("020100" & NewHex(ReturnString.Length >> 1) & "00" & ReturnString)
                        End If
                    Else
                        ws.SendData("020100" & NewHex(ReturnString.Length >> 1) & "00" & ReturnString)
                    End If
                End If

            Case "010604030100"
                ' The disconnect is sent only when a handle is known, but the client gets its
                ' reply either way.
                If CurrConnection <> "" Then Command("d " & CurrConnection)
                ws.SendData("04050400010016")


            Case "02010005000C"
                If cmd_origin.Length >= 20 AndAlso SendCmd(CurrConnection, cmd_origin.Substring(10, 10)) = 1 Then ws.SendData("020100" & NewHex(ReturnString.Length >> 1) & "00" & ReturnString)

            Case Else
                ' Other packets are forwarded only when their header ends in 0012 or 0052. A 0052
                ' packet is sent with NoAck, so the client is answered with whatever ReturnString
                ' held before.
                If cmd.Length = 12 Then
                    If cmd.Substring(0, 6) = "020100" Then
                        If cmd.Substring(8, 4) = "0012" Then
                            If SendCmd(CurrConnection, cmd_origin.Substring(10)) = 1 Then ws.SendData("020100" & NewHex(ReturnString.Length >> 1) & "00" & ReturnString)

                        ElseIf cmd.Substring(8, 4) = "0052" Then
                            If SendCmd(CurrConnection, cmd_origin.Substring(10), True) = 1 Then ws.SendData("020100" & NewHex(ReturnString.Length >> 1) & "00" & ReturnString)

                        End If
                    End If
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Reads further 22-byte chunks from offset 22, sending the offset little-endian (22 as "1600",
    ''' 44 as "2C00"). It stops after the first "0d" reply shorter than 46 characters, and at any
    ''' other reply, such as an ATT error, with "".
    ''' </summary>
    Private Function ReadBlob(ByVal handle As String) As String

        Dim offset As Short = 22

        ReadBlob = ""
        Do While SendCmd(CurrConnection, "0C" & handle & NewHex(offset And 255) & NewHex(offset >> 8)) = 1

            If ReturnString.Substring(0, 2) = "0d" Then
                ReadBlob &= ReturnString.Substring(2)
                If ReturnString.Length = 46 Then
                    offset += 22
                Else
                    Exit Function
                End If
            Else
                Exit Do
            End If

        Loop

        Return ""

    End Function


    Private Function IsHexString(ByVal s As String) As Boolean

        ' An odd length is rejected because each byte takes two hex characters.
        If s Is Nothing OrElse s.Length Mod 2 <> 0 Then Return False
        For Each ch As Char In s
            If Not Uri.IsHexDigit(ch) Then Return False
        Next
        Return True

    End Function

    Private Function HexToByte(ByVal s As String) As Byte

        Return Convert.ToByte(s, 16)

    End Function

    Private Function SendCmd(ByVal connection As String, ByVal cmd As String, Optional ByVal NoAck As Boolean = False, Optional TimeOut As UInteger = 4000) As Integer

        ' For cmd "0A0300" (3 bytes) this builds aclr h s ptp 0x0003 les "\x0a\x03\x00", and the
        ' whole line, handle included, is lower-cased before writing.
        Dim str As String = "aclr " & connection & " s ptp 0x" & (cmd.Length >> 1).ToString("X4") & " les " & """"
        For i As Integer = 0 To cmd.Length - 1 Step 2
            str &= "\x" & cmd.Substring(i, 2)
        Next
        str &= """"

        Result = 0
        CurrConnection = connection
        ReplySignal = New SemaphoreSlim(0)
        writer.WriteLine(str.ToLower)
        ' NoAck returns before any reply, leaving ReturnString from the last reply received.
        If NoAck Then
            Return 1
        End If

        If ReplySignal.Wait(TimeOut) = False Then
            Return ERROR_TIMEOUT
        Else

            ' Only replies to requests starting "12" are checked: a reply starting "01" is kept in
            ' ErrorString and gives -1, and any other reply gives 1.
            If cmd.Substring(0, 2) <> "12" Then Return 1

            If ReturnString.Substring(0, 2) = "01" Then
                ErrorString = ReturnString
                Return -1
            Else
                Return 1
            End If

        End If


    End Function


    Public Function Connect(ByVal addr As String) As Integer

        CurrConnection = ""
        ' If the mask command returns 0, Exit Function returns Connect's default of 0 without
        ' trying to connect.
        If Module1.Command("set_event_mask 0x20001fffffffffff") = 0 Then Exit Function

        Result = 0
        ' If the connect command does not return 1, leccc is sent and ERROR_TIMEOUT is returned;
        ' otherwise Result is still the 1 that Command returned.
        If Module1.Command("le_create_connection 40 40 peer pub 0x" & addr & " pub 6 6 0 200 2 24") <> 1 Then
            Module1.Command("leccc")
            Result = ERROR_TIMEOUT
        End If

        Connect = Result

    End Function


End Module
