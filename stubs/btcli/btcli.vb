' Stand-in for btcli.exe, the command-line tool that drives a USB Bluetooth dongle, together
' with the dongle and the LE devices around it. It reads the tool's commands on stdin and prints
' its events on stdout, each reply computed from the command and a small table of its own: two
' advertisers, one of them connectable with a few GATT attributes.
Module btcli

    Private Class Advertiser
        Public Address As String
        Public Connectable As Boolean
        Public Data As String
        Public ScanResponse As String
        Public Rssi As Integer
    End Class

    Private Class Attribute
        Public Handle As Integer
        Public Type As String      ' the UUID as it stands in an ATT PDU: hex, little-endian
        Public Value As Byte()
    End Class

    Private ReadOnly Advertisers As Advertiser() = {
        New Advertiser With {.Address = "d0f01a2b3c4d", .Connectable = True, .Data = "02010609ff90820400e3050000", .ScanResponse = "070953656e736f72", .Rssi = -60},
        New Advertiser With {.Address = "5a5a00112233", .Connectable = False, .Data = "0201040503aabbccdd", .Rssi = -75}}

    Private ReadOnly CustomType As String = "9e140f7a5e7c4cb8a6a4f37e2c7c9bd1"
    Private ReadOnly LongType As String = "9e140f7a5e7c4cb8a6a4f37e2c7c9bd2"
    Private Const NotifyHandle As Integer = 3
    Private Const ConfigHandle As Integer = 4

    Private ReadOnly Attributes As Attribute() = {
        New Attribute With {.Handle = 1, .Type = "002a", .Value = Text.Encoding.ASCII.GetBytes("Sensor")},
        New Attribute With {.Handle = 2, .Type = CustomType, .Value = {&H12, &H34}},
        New Attribute With {.Handle = NotifyHandle, .Type = "192a", .Value = {&H64}},
        New Attribute With {.Handle = ConfigHandle, .Type = "0229", .Value = {0, 0}},
        New Attribute With {.Handle = 5, .Type = LongType, .Value = Text.Encoding.ASCII.GetBytes("a value longer than one ATT_MTU can carry")},
        New Attribute With {.Handle = 6, .Type = "242a", .Value = Text.Encoding.ASCII.GetBytes("twenty-two bytes long!")}}

    Private Const ConnectionHandle As String = "0x0040"
    Private Connection As String = ""
    Private Unconfirmed As Boolean ' an indication waits for its confirmation, and no other is sent

    Sub Main()

        Console.WriteLine("usb on")

        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            Dim tokens() As String = line.Trim().Split(" "c)
            Select Case tokens(0)
                Case "reset", "set_event_mask", "lesse", "leccc"
                    Console.WriteLine("evt command_complete 0x0000 " & tokens(0) & " success")
                Case "le_scan"
                    Console.WriteLine("evt command_complete 0x0000 le_scan success")
                    For Each adv In Advertisers
                        Report(adv, If(adv.Connectable, "adv_ind", "adv_nonconn_ind"), adv.Data)
                        If adv.ScanResponse IsNot Nothing Then Report(adv, "sr_rsp", adv.ScanResponse)
                    Next
                Case "le_create_connection"
                    Dim peer As String = tokens.FirstOrDefault(Function(t) t.StartsWith("0x") AndAlso t.Length = 14)
                    If Advertisers.Any(Function(a) a.Connectable AndAlso "0x" & a.Address = LCase(peer)) Then
                        Connection = ConnectionHandle
                        Console.WriteLine("evt LE_connection_complete success " & Connection & " peer " & peer)
                    Else
                        Console.WriteLine("evt LE_connection_complete page_timeout 0x0000 peer " & peer)
                    End If
                Case "d"
                    If tokens.Length > 1 AndAlso tokens(1) = Connection Then
                        Connection = ""
                        Console.WriteLine("evt disconnection_complete " & tokens(1) & " reason 0x16")
                    End If
                Case "aclr"
                    ' A request on a link that is not open gets a short error line.
                    If tokens.Length > 1 AndAlso tokens(1) = Connection Then Att(line) Else Console.WriteLine("error")
            End Select
            line = Console.ReadLine()
        Loop

    End Sub

    ' Token 9 the address, 11 the data length, 13 the data wrapped in quotes, 15 the RSSI.
    Private Sub Report(ByVal adv As Advertiser, ByVal kind As String, ByVal data As String)
        Console.WriteLine("evt LE_advertising_report num 1 evt " & kind & " type pub addr 0x" & adv.Address & " len " & (data.Length \ 2) & " data """ & data & """ rssi " & adv.Rssi)
    End Sub

    ' An acl line: the connection in token 2, the ATT PDU in token 7, lowercase hex in quotes.
    Private Sub Acl(ByVal pdu As String)
        Console.WriteLine("evt acl " & Connection & " r ptp 0x" & (pdu.Length \ 2).ToString("x4") & " les """ & pdu.ToLower & """")
    End Sub

    Private Function ToHex(ByVal bytes As IEnumerable(Of Byte)) As String
        Return String.Concat(bytes.Select(Function(b) b.ToString("x2")))
    End Function

    Private Function Le16(ByVal value As Integer) As String
        Return (value And 255).ToString("x2") & (value >> 8).ToString("x2")
    End Function

    ' aclr CONN s ptp 0xLLLL les "\x..\x..": the ATT request, answered as a peer would.
    Private Sub Att(ByVal line As String)

        Dim quoted As String = line.Substring(line.IndexOf(""""c) + 1).TrimEnd(""""c)
        Dim pdu() As Byte = quoted.Split({"\x"}, StringSplitOptions.RemoveEmptyEntries).Select(Function(h) Convert.ToByte(h, 16)).ToArray()
        If pdu.Length = 0 Then Exit Sub

        Dim op As Byte = pdu(0)
        If op = &H1E Then ' confirmation of an indication
            Unconfirmed = False
            Exit Sub
        End If
        If pdu.Length < 3 Then
            Acl("01" & op.ToString("x2") & "000006")
            Exit Sub
        End If

        Dim handle As Integer = pdu(1) Or (CInt(pdu(2)) << 8)
        Dim attr As Attribute = Attributes.FirstOrDefault(Function(a) a.Handle = handle)

        Select Case op
            Case &H8 ' read by type: start, end, 16- or 128-bit type
                Dim last As Integer = pdu(3) Or (CInt(pdu(4)) << 8)
                Dim type As String = ToHex(pdu.Skip(5))
                Dim found As Attribute = Attributes.FirstOrDefault(Function(a) a.Handle >= handle AndAlso a.Handle <= last AndAlso a.Type = type)
                If found Is Nothing Then
                    Acl("0108" & Le16(handle) & "0a")
                Else
                    Dim value() As Byte = found.Value.Take(19).ToArray()
                    Acl("09" & (value.Length + 2).ToString("x2") & Le16(found.Handle) & ToHex(value))
                End If
            Case &HA, &HC ' read, read blob
                Dim offset As Integer = If(op = &HC AndAlso pdu.Length >= 5, pdu(3) Or (CInt(pdu(4)) << 8), 0)
                If attr Is Nothing Then
                    Acl("01" & op.ToString("x2") & Le16(handle) & "01")
                ElseIf op = &HC AndAlso attr.Value.Length <= 22 Then ' one read holds it all: not a long attribute
                    Acl("010c" & Le16(handle) & "0b")
                ElseIf offset > attr.Value.Length Then
                    Acl("01" & op.ToString("x2") & Le16(handle) & "07")
                Else
                    Acl((op + 1).ToString("x2") & ToHex(attr.Value.Skip(offset).Take(22)))
                End If
            Case &H12, &H52 ' write request, write command
                If attr Is Nothing Then
                    If op = &H12 Then Acl("0112" & Le16(handle) & "01")
                    Exit Sub
                End If
                attr.Value = pdu.Skip(3).ToArray()
                If op = &H12 Then Acl("13")
                If handle = ConfigHandle AndAlso attr.Value.Length = 2 AndAlso attr.Value(1) = 0 AndAlso (attr.Value(0) = 1 OrElse (attr.Value(0) = 2 AndAlso Not Unconfirmed)) Then
                    Unconfirmed = attr.Value(0) = 2
                    ' The peer sends its value a moment later, over the air.
                    Dim pdu2 As String = If(attr.Value(0) = 1, "1b", "1d") & Le16(NotifyHandle) & ToHex(Attributes(NotifyHandle - 1).Value)
                    Threading.Tasks.Task.Delay(200).ContinueWith(Sub(t) Acl(pdu2))
                End If
            Case Else
                Acl("01" & op.ToString("x2") & Le16(handle) & "06")
        End Select

    End Sub

End Module
