' Ties each websocket session to one back end, chosen by the path the client connects with: /csr
' starts the external tool, and /com opens a serial port. WebsocketConnect sets Mode and attaches
' the matching ReceivedData handler. WebsocketDisconnect detaches it and resets Mode.
' NoInterfaceAck stays attached for the whole run and answers only while Mode is NONE.
Imports System.IO.Ports
Partial Module Module1

    Private ws As New Global.ws.WebsocketServer

    Public Sub WebsocketConnect(ByVal arg As String)

        Console.ForegroundColor = ConsoleColor.White
        Console.WriteLine(vbNewLine)
        Console.WriteLine("Connected")

        ' arg is the request path, such as "/com5"; anything shorter than four characters names no
        ' back end.
        If arg.Length < 4 Then
            Mode = Modes.NONE
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("Not specified interface !")
            ws.Disconnect()
            Exit Sub
        End If

        Select Case arg.Substring(0, 4).ToLower
            Case "/csr"
                ' On failure Mode keeps its previous value, NONE after a disconnect, so
                ' NoInterfaceAck still answers.
                If StartCsrAutomate() = False Then
                    Exit Sub
                End If

                Mode = Modes.CSR
                AddHandler ws.ReceivedData, AddressOf HandleCsrCommand

            Case "/com"
                ' For "/com5" the tail "5" passes IsNumeric and ToUpper.Substring(1) gives "COM5";
                ' "/com" alone or with a non-numeric tail searches for the device.
                If arg.Length > 4 Then
                    If IsNumeric(arg.Substring(4)) Then
                        If SerialOpen(arg.ToUpper.Substring(1)) = False Then Exit Sub
                    Else
                        If SerialOpen("") = False Then Exit Sub
                    End If
                Else
                    If SerialOpen("") = False Then Exit Sub
                End If

                Mode = Modes.COM
                AddHandler ws.ReceivedData, AddressOf serialSend

            Case Else
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine("Bad interface")
                Mode = Modes.NONE

        End Select

    End Sub

    Public Sub WebsocketDisconnect()

        Select Case Mode
            Case Modes.CSR
                RemoveHandler ws.ReceivedData, AddressOf HandleCsrCommand
            Case Modes.COM
                RemoveHandler ws.ReceivedData, AddressOf serialSend
                SerialClose()
            Case Else

        End Select
        ' No back end is active until the next client opens one, so NoInterfaceAck answers again.
        Mode = Modes.NONE

    End Sub

    Public Sub NoInterfaceAck(ByVal cmd As String)

        If Mode <> Modes.NONE Then Exit Sub

        If cmd.ToUpper = "01030C00" Then
            ws.SendData("040F0401030C03")
            ws.Disconnect()
        End If

    End Sub

End Module
