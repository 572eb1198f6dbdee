' Stand-in for the USB serial dongle: socat joins it to a pty linked as COM3 (stubs/hub). Each HCI
' command line it gets, "01" and an opcode, is answered with a Command Complete event for that
' opcode, as a CRLF-ended line.
Module dongle

    Sub Main()

        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            line = line.Trim()
            If line.Length >= 6 AndAlso line.StartsWith("01") Then
                Console.Write("040E0401" & line.Substring(2, 4).ToUpper & "00" & vbCrLf)
            End If
            line = Console.ReadLine()
        Loop

    End Sub

End Module
